/*
 * Wraps a second COM coclass in the same way. Its members are extern stubs that the runtime
 * dispatches to the native object, results return as ResultadoEnvio interface pointers, and an
 * event interface is declared for subscribers. Two of its methods take a BSTR string, one
 * alongside an integer id and one on its own.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("C2A339D3-27EE-4C75-A619-C56DA5A9048D"), ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2), ComSourceInterfaces("Ponto4DLL.__Ponto4WebEnvioEstruturas\0\0")]
    public class Ponto4WebEnvioEstruturasClass : _Ponto4WebEnvioEstruturas, Ponto4WebEnvioEstruturas, __Ponto4WebEnvioEstruturas_Event
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030004)]
        public virtual extern void CancelarEnvio();
        /// <summary>
        /// Strings cross as BSTR. The DispId values are not in declaration order; late-bound
        /// IDispatch calls pick the member by DispId, not by its position here.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030007)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio ExcluirEstrutura([In, MarshalAs(UnmanagedType.BStr)] string estruturaCodigo);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030005)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarEstruturas([MarshalAs(UnmanagedType.Struct), In] object Funcionarios);
        /// <summary>
        /// EstruturaID goes by value as a 32-bit integer and chaveAnterior as a BSTR, in the
        /// parameter order the COM signature expects.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarEstrutura([In] int EstruturaID, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        public virtual extern void LimparItensEnviados();
    }
}
