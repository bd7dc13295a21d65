/*
 * COM interface that takes a client code, receives web requests, and changes the status of a
 * request list named by an integer Id; both calls return ResultadoEnvio interfaces marshalled as
 * COM pointers.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [TypeLibType((short) 0x10d0), Guid("eefeffa4-15f4-4c28-a1f0-4287db58241c"), ComImport]
    public interface _Ponto4WebSolicitacoes
    {
        [DispId(0x60070800)]
        void InformarClienteCodigo([In] int codigo);
        [DispId(0x60070801)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ReceberSolicitacoesWeb();
        [DispId(0x60070802)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio AlterarStatusListaSolicitacoes([In] int Id);
    }
}
