/*
 * COM interface, with no client-code setter, for a task log: it stores and returns the last
 * execution as a string, clears a last ID, and returns tasks to send and tasks done as ADODB
 * Recordset objects. It also writes log entries through GravarLogTarefa, GravarLogPeriodo,
 * GravarLogPendencia, GravarLogBatidaManual and GravarLogErro, each taking an error string.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using ADODB;
    using System;

    [ComImport, TypeLibType((short) 0x10d0), Guid("bcf58cda-ff8d-4a62-a4f5-b1106d157be6")]
    public interface _Ponto4WebLogTarefasEnviadas
    {
        [DispId(0x60070807)]
        void GravarUltimaExecucao();
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x60070808)]
        string RetornarUltimaExecucao();
        [DispId(0x60070809)]
        void LimparUltimoId();
        /// <summary>
        /// Recordset comes from the ADODB library and is returned as a COM interface pointer, so
        /// rows are read through ADO methods on the returned object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x6007080a)]
        Recordset RetornarTarefasAEnviar();
        [DispId(0x6007080b)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Recordset RetornarTarefasRealizadas();
        [DispId(0x6007080c)]
        void GravarLogTarefa([In] TipoTarefa tarefa, [In] int tarefaId, [In, MarshalAs(UnmanagedType.BStr)] string erro);
        [DispId(0x6007080d)]
        void GravarLogPeriodo([In] int funcionarioId, [In, MarshalAs(UnmanagedType.BStr)] string periodo, [In, MarshalAs(UnmanagedType.BStr)] string erro);
        [DispId(0x6007080e)]
        void GravarLogPendencia([In] int funcionarioId, [In] Ponto4WebTipoPendencia tipo, [In, MarshalAs(UnmanagedType.BStr)] string erro);
        /// <summary>
        /// dataHoraBatida is passed as a BSTR rather than a date type, so the caller formats the
        /// date and time as text.
        /// </summary>
        [DispId(0x6007080f)]
        void GravarLogBatidaManual([In] int funcionarioId, [In, MarshalAs(UnmanagedType.BStr)] string dataHoraBatida, [In] Ponto4WebTipoPendencia tipo, [In, MarshalAs(UnmanagedType.BStr)] string erro);
        [DispId(0x60070810)]
        void GravarLogErro([In, MarshalAs(UnmanagedType.BStr)] string erro);
    }
}
