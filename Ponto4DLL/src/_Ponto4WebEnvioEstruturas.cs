/*
 * COM interface for structures that takes a client code, sends a VARIANT batch or one structure by
 * integer ID with a chaveAnterior string, removes one by code string, and exposes
 * LimparItensEnviados and CancelarEnvio.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [Guid("6c824fe1-d34c-4a78-8743-5a647b497395"), TypeLibType((short) 0x10d0), ComImport]
    public interface _Ponto4WebEnvioEstruturas
    {
        [DispId(0x60070802)]
        void InformarClienteCodigo([In] int codigo);
        [DispId(0x60070803)]
        void LimparItensEnviados();
        [DispId(0x60070804)]
        void CancelarEnvio();
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070805)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarEstruturas([In, MarshalAs(UnmanagedType.Struct)] object Funcionarios);
        [DispId(0x60070806)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarEstrutura([In] int EstruturaID, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        /// <summary>
        /// ExcluirEstrutura identifies the structure by a code string, whereas EnviarEstrutura
        /// takes an integer ID, so callers need both values.
        /// </summary>
        [DispId(0x60070807)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ExcluirEstrutura([In, MarshalAs(UnmanagedType.BStr)] string estruturaCodigo);
    }
}
