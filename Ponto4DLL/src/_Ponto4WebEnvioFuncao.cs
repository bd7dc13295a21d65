/*
 * COM interface that takes a client code, sends one function by integer ID with a chaveAnterior
 * string, and removes one by description, each call returning a ResultadoEnvio interface.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [TypeLibType((short) 0x10d0), Guid("c880ea56-def0-4064-907b-68c56d6b8ad1"), ComImport]
    public interface _Ponto4WebEnvioFuncao
    {
        [DispId(0x60070800)]
        void InformarClienteCodigo([In] int codigo);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070801)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarFuncao([In] int FuncaoID, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        /// <summary>
        /// Removal is keyed by the Descricao string rather than by FuncaoID, so the caller passes
        /// the text and not the ID.
        /// </summary>
        [DispId(0x60070802)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ExcluirFuncao([In, MarshalAs(UnmanagedType.BStr)] string Descricao);
    }
}
