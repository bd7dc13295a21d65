/*
 * COM interface for companies that takes a client code, sends a batch passed as a VARIANT, sends
 * one company by ID or removes one by CNPJ string, and also exposes LimparItensEnviados and
 * CancelarEnvio.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [Guid("cde85e0d-00d7-4040-9ba9-c5bb4e898c62"), TypeLibType((short) 0x10d0), ComImport]
    public interface _Ponto4WebEnvioEmpresas
    {
        /// <summary>
        /// Dispatch IDs here start at 0x60070802, unlike some sibling interfaces; late-bound
        /// callers match members by these values, so they must stay as the COM server defines them.
        /// </summary>
        [DispId(0x60070802)]
        void InformarClienteCodigo([In] int codigo);
        [DispId(0x60070803)]
        void LimparItensEnviados();
        /// <summary>
        /// MarshalAs Struct passes the argument as a COM VARIANT, so the object can carry an array
        /// or another value; the parameter name Funcionarios stands as declared.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070804)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarEmpresas([In, MarshalAs(UnmanagedType.Struct)] object Funcionarios);
        [DispId(0x60070805)]
        void CancelarEnvio();
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070806)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarEmpresa([In] int empresaId, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070807)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ExcluirEmpresa([In, MarshalAs(UnmanagedType.BStr)] string cnpj);
    }
}
