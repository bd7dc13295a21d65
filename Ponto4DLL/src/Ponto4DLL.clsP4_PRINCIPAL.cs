/*
 * Declares the interop for the main Ponto4 COM class: the application path property and the
 * Inicializar/Finalizar pair. Callers create it with new clsP4_PRINCIPAL(), which CoClass maps to
 * clsP4_PRINCIPALClass, and every member is forwarded to the COM object.
 */
namespace Ponto4DLL
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    // The type library GUIDs of clsP4_PRINCIPAL and clsCALCULOS are not in the repo: these are placeholders,
    // to be replaced by the ones in the installed Ponto4DLL.dll.
    [ComImport, TypeLibType((short) 0x10d0), Guid("0b0a8bcc-f468-4582-bda2-0635f52b7cf4")]
    public interface _clsP4_PRINCIPAL
    {
        /// <summary>
        /// The getter and setter share this one DispId, so IDispatch tells them apart by the
        /// property-get or property-put call flag. Both carry the string as a BSTR.
        /// </summary>
        [DispId(0x68030000)]
        string CaminhoAplicacao { [return: MarshalAs(UnmanagedType.BStr)] get; [param: In, MarshalAs(UnmanagedType.BStr)] set; }
        /// <summary>
        /// [In, Out] lets the server write OK back to the caller's variable, separately from the
        /// bool it returns.
        /// </summary>
        [DispId(0x60030002)]
        bool Inicializar([In, Out] ref bool OK);
        [DispId(0x60030003)]
        void Finalizar();
    }

    [ComImport, Guid("0b0a8bcc-f468-4582-bda2-0635f52b7cf4"), CoClass(typeof(clsP4_PRINCIPALClass))]
    public interface clsP4_PRINCIPAL : _clsP4_PRINCIPAL
    {
    }

    [ComImport, Guid("af7df5bd-4174-413b-910b-e7f1c590eccf"), ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2)]
    public class clsP4_PRINCIPALClass : _clsP4_PRINCIPAL, clsP4_PRINCIPAL
    {
        /// <summary>
        /// InternalCall is set on each accessor, not on the property, because the runtime binds the
        /// get and set methods separately.
        /// </summary>
        [DispId(0x68030000)]
        public virtual extern string CaminhoAplicacao { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [param: In, MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] set; }
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        public virtual extern bool Inicializar([In, Out] ref bool OK);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        public virtual extern void Finalizar();
    }
}
