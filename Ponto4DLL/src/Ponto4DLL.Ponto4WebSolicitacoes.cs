/*
 * Wraps a COM coclass with an integer code setter and two calls returning a ResultadoEnvio
 * interface, one parameterless and one taking an integer Id. No event interface is declared, and
 * all behavior resides in the registered native component.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("D5864136-C2A0-477A-A369-CD6B36B1AA3C"), TypeLibType((short) 2), ClassInterface(ClassInterfaceType.None)]
    public class Ponto4WebSolicitacoesClass : _Ponto4WebSolicitacoes, Ponto4WebSolicitacoes
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio AlterarStatusListaSolicitacoes([In] int Id);
        [DispId(0x60030000), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030001)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio ReceberSolicitacoesWeb();
    }
}
