/*
 * Declares the interop for the Ponto4 calculation class. The class has no managed code: each
 * extern member is forwarded through COM by the runtime. Callers create it with new clsCALCULOS(),
 * which CoClass maps to clsCALCULOSClass. They then read the column and event lists, the
 * decimal-totals flag, and the per-period values.
 */
namespace Ponto4DLL
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// 0x10d0 combines FHidden, FDual, FNonExtensible and FOleAutomation, so the interface can be
    /// called through its vtable or through IDispatch by DispId.
    /// </summary>
    [ComImport, TypeLibType((short) 0x10d0), Guid("567c670d-1a60-4e32-8407-16ffe00397a0")]
    public interface _clsCALCULOS
    {
        [DispId(0x60030000)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string RetornaColunasMiniFolhaNet();
        [DispId(0x60030001)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string RetornaEventosMiniFolhaNet();
        /// <summary>
        /// With no MarshalAs, the bool return is marshalled as a 4-byte Win32 BOOL, where any
        /// nonzero value reads as true.
        /// </summary>
        [DispId(0x60030002)]
        bool TotaisDecimaisMiniFolha();
        // Rows of name, unit value, quantity and total (String(,)) of the employee's columns (TipoColuna 0) or events (1) in the period.
        [DispId(0x60030003)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object RetornaValoresMiniFolhaNet([In, MarshalAs(UnmanagedType.BStr)] string NFolha, [In] DateTime DataInicial, [In] DateTime DataFinal, [In] short TipoColuna);
    }

    [ComImport, Guid("567c670d-1a60-4e32-8407-16ffe00397a0"), CoClass(typeof(clsCALCULOSClass))]
    public interface clsCALCULOS : _clsCALCULOS
    {
    }

    /// <summary>
    /// ClassInterfaceType.None exposes no class interface of its own, and TypeLibType 2 is
    /// FCanCreate. The Guid is the CLSID that CoClass creation passes to COM.
    /// </summary>
    [ComImport, Guid("b07d2876-b732-4423-b912-3f4511477ba7"), ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2)]
    public class clsCALCULOSClass : _clsCALCULOS, clsCALCULOS
    {
        /// <summary>
        /// Each DispId must equal the one on _clsCALCULOS, or late-bound calls by DispId would
        /// reach a different member than vtable calls do.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030000)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string RetornaColunasMiniFolhaNet();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030001)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string RetornaEventosMiniFolhaNet();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        public virtual extern bool TotaisDecimaisMiniFolha();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object RetornaValoresMiniFolhaNet([In, MarshalAs(UnmanagedType.BStr)] string NFolha, [In] DateTime DataInicial, [In] DateTime DataFinal, [In] short TipoColuna);
    }
}
