/*
 * Exposes a COM coclass with three extern members: an integer code setter, a call taking an
 * integer id plus a BSTR, and a call taking a single BSTR. Both calls return a ResultadoEnvio
 * interface. No ComSourceInterfaces attribute appears, so this class declares no event interface
 * for .NET subscribers.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("25E256C3-8FCD-43D9-B0DC-F2F8525EB8D5"), ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2)]
    public class Ponto4WebEnvioFuncaoClass : _Ponto4WebEnvioFuncao, Ponto4WebEnvioFuncao
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio ExcluirFuncao([MarshalAs(UnmanagedType.BStr), In] string Descricao);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030001)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarFuncao([In] int FuncaoID, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030000)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
    }
}
