/*
 * Declares the COM proxy registered under this Guid, and every member is an extern stub resolved
 * through COM interop, so all behavior lives in the native component. It offers a batch send
 * taking a VARIANT object, a single send by integer plus BSTR, and a removal by BSTR, each
 * returning a ResultadoEnvio interface. Beside these are void methods for the client code,
 * clearing and cancelling.
 */
namespace Ponto4DLL
{
    using Galnelia.Ponto4Web.Cliente;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("3BD07FF3-D086-447B-9D39-D596DED0CB51"), ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2), ComSourceInterfaces("Ponto4DLL.__Ponto4WebEnvioHorarios\0\0")]
    public class Ponto4WebEnvioHorariosClass : _Ponto4WebEnvioHorarios, Ponto4WebEnvioHorarios, __Ponto4WebEnvioHorarios_Event
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030007)]
        public virtual extern void CancelarEnvio();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio ExcluirHorario([In, MarshalAs(UnmanagedType.BStr)] string Numero);
        /// <summary>
        /// Funcionarios is marshalled as a VARIANT, so the runtime wraps a managed array in a
        /// SAFEARRAY inside it, and a null reference arrives as an empty variant.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030004)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarHorarios([MarshalAs(UnmanagedType.Struct), In] object Funcionarios);
        /// <summary>
        /// Numero is an int here, whereas ExcluirHorario takes Numero as a BSTR, so callers convert
        /// between the two forms themselves.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030005)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ResultadoEnvio EnviarHorario([In] int Numero, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        public virtual extern void InformarClienteCodigo([In] int codigo);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        public virtual extern void LimparItensEnviados();
    }
}
