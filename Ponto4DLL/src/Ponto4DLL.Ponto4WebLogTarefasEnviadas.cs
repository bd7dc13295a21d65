/*
 * Proxies a COM coclass that accepts log entries and returns ADODB Recordset objects, so the file
 * depends on the ADODB interop assembly as well as COM marshalling. Write methods take integer
 * ids, BSTR strings and values of the Ponto4WebTipoPendencia and TipoTarefa enums, which cross as
 * integers. Read methods return a BSTR or a Recordset interface. No event interface is declared.
 */
namespace Ponto4DLL
{
    using ADODB;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("A2AC7109-D664-4990-AD91-C644BDFC5B52"), ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2)]
    public class Ponto4WebLogTarefasEnviadasClass : _Ponto4WebLogTarefasEnviadas, Ponto4WebLogTarefasEnviadas
    {
        /// <summary>
        /// Ponto4WebTipoPendencia crosses COM as its integer value, so that enum's declaration
        /// order fixes what the native side receives; BatidaManual arrives as 3, for example.
        /// dataHoraBatida is a string rather than a DateTime, so its text format is entirely up to
        /// the caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000F)]
        public virtual extern void GravarLogBatidaManual([In] int funcionarioId, [In, MarshalAs(UnmanagedType.BStr)] string dataHoraBatida, [In] Ponto4WebTipoPendencia tipo, [MarshalAs(UnmanagedType.BStr), In] string erro);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030010)]
        public virtual extern void GravarLogErro([In, MarshalAs(UnmanagedType.BStr)] string erro);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000E)]
        public virtual extern void GravarLogPendencia([In] int funcionarioId, [In] Ponto4WebTipoPendencia tipo, [MarshalAs(UnmanagedType.BStr), In] string erro);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000D)]
        public virtual extern void GravarLogPeriodo([In] int funcionarioId, [In, MarshalAs(UnmanagedType.BStr)] string periodo, [In, MarshalAs(UnmanagedType.BStr)] string erro);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000C)]
        public virtual extern void GravarLogTarefa([In] TipoTarefa tarefa, [In] int tarefaId, [In, MarshalAs(UnmanagedType.BStr)] string erro);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030007)]
        public virtual extern void GravarUltimaExecucao();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030009)]
        public virtual extern void LimparUltimoId();
        /// <summary>
        /// The timestamp comes back as a BSTR, not a DateTime, so any parsing happens in the
        /// caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030008)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string RetornarUltimaExecucao();
        /// <summary>
        /// The Recordset comes back as an interface pointer held by a runtime callable wrapper, so
        /// rows are read through the ADODB API rather than a managed collection.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000A)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Recordset RetornarTarefasAEnviar();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000B)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Recordset RetornarTarefasRealizadas();
    }
}
