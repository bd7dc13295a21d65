/*
 * COM interface that, given a client code, sends structure data in three ways: a batch of
 * responsaveis passed as a VARIANT, everything for one responsavelId, or everything for one
 * EstruturaID; it also exposes LimparItensEnviados and CancelarEnvio.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [Guid("2054a354-702f-4550-8cfd-d40e7b76b6ea"), TypeLibType((short) 0x10d0), ComImport]
    public interface _Ponto4WebEnvioEstruRespon
    {
        [DispId(0x60070802)]
        void InformarClienteCodigo([In] int codigo);
        [DispId(0x60070803)]
        void LimparItensEnviados();
        [DispId(0x60070804)]
        void CancelarEnvio();
        /// <summary>
        /// The order of attributes on a member has no effect; only the DispId value and the
        /// method's position in the interface matter.
        /// </summary>
        [DispId(0x60070805)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarEstruturasDosResponsaveis([In, MarshalAs(UnmanagedType.Struct)] object responsaveis);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070806)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarEstruturasDoResponsavel([In] int responsavelId);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070807)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarResponsaveisPelaEstrutura([In] int EstruturaID);
    }
}
