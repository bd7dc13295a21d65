' Builds a table of warnings for scheduled tasks that last ran before today and whose recorded
' result is neither empty nor "OK". A task that never ran is judged by its scheduled date instead.
' RetornarAvisosPendentes first defines the five columns of the instance's table. It then calls
' PreencherAvisosTarefasAgendadas, which reads the unread agenda_tarefas rows and appends one row
' per failing task. In each row the task and moment texts are translated through the session, and
' the schedule text comes from RetornarDescricaoDataAgendada.
Imports Galnelia.DBA

Public Class AvisoTarefa

    Private _sessao As Sessao
    ''' <summary>
    ''' RetornarAvisosPendentes defines this table's columns and PreencherAvisosTarefasAgendadas
    ''' adds its rows, so the columns must exist before filling starts.
    ''' </summary>
    Private _dataTableAvisos As DataTable

    Public Sub New(sessao As Sessao)
        _sessao = sessao
        _dataTableAvisos = New DataTable
    End Sub

    Public Function RetornarAvisosPendentes() As DataTable
        Try
            _dataTableAvisos.Columns.Add("id", GetType(Integer))
            _dataTableAvisos.Columns.Add("tarefa", GetType(String))
            _dataTableAvisos.Columns.Add("momento", GetType(String))
            _dataTableAvisos.Columns.Add("ultimaExecucao", GetType(String))
            _dataTableAvisos.Columns.Add("resultado", GetType(String))

            PreencherAvisosTarefasAgendadas()

            Return _dataTableAvisos
        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Sub PreencherAvisosTarefasAgendadas()
        Try
            Dim db As IDBConnection = Cria_Database(_sessao)
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT id, data, hora, ultima_execucao, resultado_execucao, ")
            sql.Append("tipo_tarefa AS tarefa, tipo_momento AS momento FROM agenda_tarefas ")
            sql.Append("WHERE lido = ")
            ' BooleanSQL renders False in the connected database's own syntax, so only rows not
            ' yet marked as read are returned.
            sql.Append(db.BooleanSQL(False))

            For Each row As DataRow In db.RetornaTabela(sql.ToString(), 0).Rows

                Dim ultimaExecucao As Date

                ' A task that never ran is judged by its scheduled date instead.
                If IsDBNull(row("ultima_execucao")) Then
                    ultimaExecucao = CDate(row("data"))
                Else
                    ultimaExecucao = CDate(row("ultima_execucao"))
                End If

                ' Only calendar days are compared. A run earlier today gives 0 and is skipped,
                ' while a run yesterday gives 1 and is kept.
                If Date.Now.Date.Subtract(ultimaExecucao.Date).Days > 0 Then

                    ' An empty result means no outcome was recorded, so only recorded outcomes
                    ' other than "OK" become warnings.
                    If Not String.IsNullOrEmpty(row("resultado_execucao").ToString) AndAlso row("resultado_execucao").ToString <> "OK" Then

                        Dim dr As DataRow = _dataTableAvisos.NewRow
                        dr("id") = CInt(row("id"))

                        ' The stored byte codes are cast to the enums, and each enum's description
                        ' is then passed through the session's translation.
                        dr("tarefa") = _sessao.TraduzPalavra(
                            RetornaDescricaoValorEnum(CType(CByte(row("tarefa")), AgendaTarefas.TipoTarefa)), False, False)

                        dr("momento") =
                            RetornarDescricaoDataAgendada(CType(CByte(row("momento")), AgendaTarefas.TipoMomento), row("data").ToString, row("hora").ToString)

                        dr("ultimaExecucao") = row("ultima_execucao")
                        dr("resultado") = row("resultado_execucao")
                        _dataTableAvisos.Rows.Add(dr)

                    End If

                End If


            Next

        Catch ex As Exception
            Throw

        End Try

    End Sub

    Public Function RetornarDescricaoDataAgendada(momento As AgendaTarefas.TipoMomento, data As String, hora As String) As String
        Try
            Dim txt As New System.Text.StringBuilder

            txt.Append(_sessao.TraduzPalavra(RetornaDescricaoValorEnum(momento), False, False))

            ' The comma is added only when both parts follow. Day 5 of month 3 with hour "08:00"
            ' gives the moment text, ", ", the translated "a partir de", " 05/03/" plus the year,
            ' then the translated "às" and "08:00".
            If Not String.IsNullOrEmpty(data) And Not String.IsNullOrEmpty(hora) Then
                txt.Append(", ")
            End If

            If Not String.IsNullOrEmpty(data) Then
                txt.Append(_sessao.TraduzPalavra("a partir de", False, False))
                txt.Append(" ")
                ' Day and month are padded to two digits, the year is appended unpadded, and the
                ' hour is appended exactly as stored.
                txt.Append(CDate(data).Day.ToString("00"))
                txt.Append("/")
                txt.Append(CDate(data).Month.ToString("00"))
                txt.Append("/")
                txt.Append(CDate(data).Year)
            End If

            If Not String.IsNullOrEmpty(hora) Then
                txt.Append(" ")
                txt.Append(_sessao.TraduzPalavra("às", False, False))
                txt.Append(" ")

                txt.Append(hora)
            End If

            Return txt.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
