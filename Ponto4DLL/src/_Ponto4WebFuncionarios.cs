/*
 * COM interface for employees that takes a client code, sends a VARIANT batch or one employee by
 * ID with a chaveAnterior string, receives employees through ReceberFucionarios, removes one by
 * NFolha string, and exposes LimparItensEnviados and CancelarEnvio; each send, receive and removal
 * returns a ResultadoEnvio.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [ComImport, TypeLibType((short) 0x10d0), Guid("b4ad5ad1-b06d-4303-a227-696404f9d4ca")]
    public interface _Ponto4WebFuncionarios
    {
        [DispId(0x60070802)]
        void InformarClienteCodigo([In] int codigo);
        [DispId(0x60070803)]
        void LimparItensEnviados();
        [DispId(0x60070804)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarFuncionarios([In, MarshalAs(UnmanagedType.Struct)] object Funcionarios);
        [DispId(0x60070805)]
        void CancelarEnvio();
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070806)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarFuncionario([In] int funcionarioId, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        /// <summary>
        /// Dispatch IDs move from 0x60070806 to 0x60070808; late-bound callers match by value, not
        /// position, so these numbers must stay as the type library defines them.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070808)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ReceberFucionarios();
        [DispId(0x60070809)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ExcluirFuncionario([In, MarshalAs(UnmanagedType.BStr)] string NFolha);
    }
}
