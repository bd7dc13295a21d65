/*
 * COM interface that takes a client code and calls ReceberPendencias with no arguments, which
 * returns a ResultadoEnvio interface.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [ComImport, TypeLibType((short) 0x10d0), Guid("025ddbb4-30f5-41cf-beac-655b46ac9fbc")]
    public interface _Ponto4WebPendencias
    {
        [DispId(0x60070800)]
        void InformarClienteCodigo([In] int codigo);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070801)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ReceberPendencias();
    }
}
