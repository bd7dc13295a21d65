' Creates yearly vacation acquisition periods for active employees on their admission
' anniversaries, catching up on each day since the last run. GerarPeriodosAquisicaoDeFerias reads
' the last generation date from session config, calls LancarPeriodosFerias once per missed day,
' and then saves today's date back. LancarPeriodosFerias selects the eligible employees and passes
' each anniversary match to FuncionariosFerias.IncluirFerias.
Imports Galnelia.DBA
Imports System.Text

Public Class Ferias

    Private _sessao As Sessao

    Public Sub New(ByVal sessao As Sessao)
        Me._sessao = sessao
    End Sub

    Public Sub GerarPeriodosAquisicaoDeFerias()
        Try
            Dim dataUltimaGeracao As Date

            ' With no readable saved date, only today is processed; otherwise each day after the
            ' saved one up to today. Example: a saved date three days back gives Days = 3, so the
            ' dates +1, +2 and +3 are processed, the last being today.
            If Not Date.TryParse(Me._sessao.LerConfig("UltimaDataCriacaoFerias"), dataUltimaGeracao) Then
                Me.LancarPeriodosFerias(Now.Date)
            ElseIf (dataUltimaGeracao < Now.Date) Then

                For intervalo As Integer = 1 To CInt(Now.Date.Subtract(dataUltimaGeracao).Days)
                    Me.LancarPeriodosFerias(dataUltimaGeracao.AddDays(intervalo))
                Next
            End If

            ' Reached even when no day was processed; an exception skips it, so the saved date
            ' stays where it was.
            Me._sessao.SalvarConfig("UltimaDataCriacaoFerias", Now.Date.ToString())
        Catch ex As Exception
            modPUBLICO.GravaErro(Me._sessao, ex)
        End Try
    End Sub

    Private Sub LancarPeriodosFerias(ByVal dataGeracao As Date)
        Dim gerenciadorFerias = New FuncionariosFerias(Me._sessao)

        ' One request object per day, reused for every employee with only FuncionarioID changed: a
        ' 30-day period from dataGeracao to one year later.
        Dim dadosFerias As New FuncionariosFerias.DadosFerias With {.Data1 = dataGeracao,
                                                                    .Data2 = dataGeracao.AddYears(1),
                                                                    .TipoLancamento = FuncionariosFerias.TipoLancamentoFerias.Aquisicao,
                                                                    .GeracaoAutomatica = True,
                                                                    .Dias = 30}
        Dim query As New StringBuilder
        Dim bancoDados As IDBConnection = modPUBLICO.Cria_Database(Me._sessao)

        ' Only employees admitted before the date who are not dismissed and not hidden.
        query.Append("select id, admissao from funcionarios where admissao < ")
        query.Append(bancoDados.DataSQL(dataGeracao))
        query.Append(" and demissao is null and invisivel = ")
        query.Append(bancoDados.BooleanSQL(False))

        Using tabela As DataTable = bancoDados.RetornaTabela(query.ToString(), 0)
            For Each linha As DataRow In tabela.Rows
                'Checa se possui período de férias
                If Me.DeveGerarFerias(linha("admissao"), dataGeracao) Then
                    dadosFerias.FuncionarioID = linha("id")
                    gerenciadorFerias.IncluirFerias(dadosFerias)
                End If
            Next
        End Using

    End Sub

    ''' <summary>
    ''' True only on the day and month of admission in a later year. Someone admitted on 29 February
    ''' matches 28 February in non-leap years and 29 February in leap years.
    ''' </summary>
    Private Function DeveGerarFerias(ByVal dataAdmissao As Date, ByVal dataGeracao As Date) As Boolean

        If dataGeracao.Year = dataAdmissao.Year Then Return False
        If dataAdmissao.Day = 29 AndAlso dataAdmissao.Month = 2 AndAlso Not Date.IsLeapYear(dataGeracao.Year) Then
            Return dataGeracao.Day = 28 AndAlso dataGeracao.Month = 2
        End If

        Return dataAdmissao.Day = dataGeracao.Day AndAlso dataAdmissao.Month = dataGeracao.Month
    End Function

End Class
