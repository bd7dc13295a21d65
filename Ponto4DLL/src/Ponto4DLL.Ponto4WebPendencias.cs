/*
 * Wraps a COM coclass with just two extern members, an integer code setter and a parameterless
 * call returning a ResultadoEnvio interface pointer. The runtime dispatches both to the native
 * object by DispId.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, ClassInterface(ClassInterfaceType.None), Guid("13A03464-0D3A-45CE-99FD-C24E02CB479B"), TypeLibType((short) 2)]
    public class Ponto4WebPendenciasClass : _Ponto4WebPendencias, Ponto4WebPendencias
    {
        [DispId(0x60030001), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio ReceberPendencias();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030000)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
    }
}
