/*
 * COM interface that takes a client code and sends configuration data, either with no arguments or
 * as one configuration passed as a BSTR string, each send returning a ResultadoEnvio interface.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    /// <summary>
    /// ComImport makes the declaration order of these methods fix their vtable slots, so reordering
    /// or inserting members breaks early-bound calls into the COM object.
    /// </summary>
    [ComImport, TypeLibType((short) 0x10d0), Guid("1f8c65d8-1824-42e6-b53c-82f34c968cb6")]
    public interface _Ponto4WebEnvioConfiguracoes
    {
        [DispId(0x60070800)]
        void InformarClienteCodigo([In] int codigo);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070801)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarConfiguracoes();
        [DispId(0x60070802)]
        void CancelarEnvio();
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070803)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarConfiguracao([In, MarshalAs(UnmanagedType.BStr)] string configuracao);
    }
}
