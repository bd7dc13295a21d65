/*
 * Declares a managed proxy for a COM coclass, identified by its Guid, whose methods are extern
 * InternalCall stubs: the runtime forwards each call to the native COM object, and no C# body
 * runs. Results come back as ResultadoEnvio interface pointers. Collections are passed as a
 * VARIANT-marshalled object. Callers can also subscribe to the event interface named in
 * ComSourceInterfaces.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ClassInterfaceType.None means no class interface is generated, so COM clients reach these
    /// members only through the implemented interfaces. The ComSourceInterfaces string is a
    /// null-separated list that here holds one event interface.
    /// </summary>
    [ComImport, Guid("46E33091-2A2C-47B7-AC00-0873ACE9BD61"), ComSourceInterfaces("Ponto4DLL.__Ponto4WebEnvioEstruRespon\0\0"), ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2)]
    public class Ponto4WebEnvioEstruResponClass : _Ponto4WebEnvioEstruRespon, Ponto4WebEnvioEstruRespon, __Ponto4WebEnvioEstruRespon_Event
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030004)]
        public virtual extern void CancelarEnvio();
        /// <summary>
        /// The object parameter is marshalled as a VARIANT, so an array or other variant-compatible
        /// value can be passed. The DispId must match the type library entry for late-bound
        /// callers.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030005)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarEstruturasDosResponsaveis([MarshalAs(UnmanagedType.Struct), In] object responsaveis);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarEstruturasDoResponsavel([In] int responsavelId);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030007)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarResponsaveisPelaEstrutura([In] int EstruturaID);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        public virtual extern void LimparItensEnviados();
    }
}
