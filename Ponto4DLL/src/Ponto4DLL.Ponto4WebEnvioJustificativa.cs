/*
 * Binds a small COM coclass with an integer code setter, a parameterless call returning a
 * ResultadoEnvio interface and a void cancel method. It also declares the event interface named in
 * ComSourceInterfaces.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("A22A200F-885D-402D-84ED-B33C0C52E7EC"), TypeLibType((short) 2), ComSourceInterfaces("Ponto4DLL.__Ponto4WebEnvioJustificativa\0\0"), ClassInterface(ClassInterfaceType.None)]
    public class Ponto4WebEnvioJustificativaClass : _Ponto4WebEnvioJustificativa, Ponto4WebEnvioJustificativa, __Ponto4WebEnvioJustificativa_Event
    {
        /// <summary>
        /// These DispIds repeat numbers used by other classes without conflict, because each
        /// coclass has its own dispatch table.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030001)]
        public virtual extern void CancelarEnvio();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarJustificativas();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030000)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
    }
}
