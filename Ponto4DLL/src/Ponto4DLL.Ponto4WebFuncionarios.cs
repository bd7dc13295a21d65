/*
 * Proxies a COM coclass whose extern members send one or many items, remove one by BSTR and fetch
 * with ReceberFucionarios. InformarClienteCodigo, LimparItensEnviados and CancelarEnvio are the
 * void members alongside them. The runtime dispatches every call to the native object registered
 * under the Guid. Calls that produce a result return a ResultadoEnvio interface pointer, and the
 * class also advertises an event interface.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("FE63AD06-D107-4DAA-B6A6-05C09E05FDCC"), TypeLibType((short) 2), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces("Ponto4DLL.__Ponto4WebFuncionarios\0\0")]
    public class Ponto4WebFuncionariosClass : _Ponto4WebFuncionarios, Ponto4WebFuncionarios, __Ponto4WebFuncionarios_Event
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030005)]
        public virtual extern void CancelarEnvio();
        /// <summary>
        /// chaveAnterior follows the integer id and crosses as a BSTR, so a null managed string
        /// arrives as a null BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarFuncionario([In] int funcionarioId, [MarshalAs(UnmanagedType.BStr), In] string chaveAnterior);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030004)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarFuncionarios([MarshalAs(UnmanagedType.Struct), In] object Funcionarios);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030009)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio ExcluirFuncionario([MarshalAs(UnmanagedType.BStr), In] string NFolha);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        public virtual extern void LimparItensEnviados();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030008)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio ReceberFucionarios();
    }
}
