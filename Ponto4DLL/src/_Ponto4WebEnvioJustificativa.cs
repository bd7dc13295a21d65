/*
 * COM interface that takes a client code, sends justifications through a call with no arguments
 * that returns a ResultadoEnvio interface, and exposes CancelarEnvio.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [Guid("6397fe42-7cbf-4c54-ad71-f18494d0eb00"), TypeLibType((short) 0x10d0), ComImport]
    public interface _Ponto4WebEnvioJustificativa
    {
        [DispId(0x60070800)]
        void InformarClienteCodigo([In] int codigo);
        [DispId(0x60070801)]
        void CancelarEnvio();
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070802)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarJustificativas();
    }
}
