' Stores and reads three notice settings (birthdays, medical exams, vacations) as session config
' values. A number means the notice is on with that many days of lead time, and an empty value
' means it is off. SalvarAvisos runs ValidarDados before writing anything, and LerAvisos turns the
' stored text back into flags and day counts. Each Verificar method reads the settings through
' LerAvisos and returns an all-zero result when its notice is off. Otherwise it builds a query
' over visible employees, narrowed by the user's company and department restrictions, and fills
' the count and the days only when something was found.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Data
Imports Galnelia.DBA

Public Class AvisosSistema

    Dim _sessao As Galnelia.Folha.Sessao

    Public Sub New(sessao As Galnelia.Folha.Sessao)
        _sessao = sessao
    End Sub

    ''' <summary>
    ''' Returned by SalvarAvisos. When several checks fail, the value comes from the first one in
    ''' ValidarDados' order.
    ''' </summary>
    Public Enum ResultadoGravacaoAvisos As Integer
        OK = 0
        DiasAnivesarioInvalido = 1
        DiasExamexMedicosInvalido = 2
        DiasFeriasInvalido = 3
        UsuarioNaoEncontrado = 4
    End Enum

    ''' <summary>
    ''' Each flag is paired with a lead time in days. A lead time matters only while its flag is on.
    ''' </summary>
    Public Class DadosConfigAvisos

        Public Property AvisarAniversarios As Boolean
        Public Property AvisarAniversariosDiasAntecedencia As Integer

        Public Property AvisarExamesMedicos As Boolean
        Public Property AvisarExamesMedicosDiasAntecedencia As Integer

        Public Property AvisarFerias As Boolean
        Public Property AvisarFeriasDiasAntecedencias As Integer

    End Class

    ''' <summary>
    ''' In all three result classes, both fields stay 0 when the notice is off or nothing was found,
    ''' so 0 means there is nothing to show.
    ''' </summary>
    Public Class Aniversariantes
        Public Property QuantidadeAniversariantes As Integer
        Public Property QuantidadeDiasAviso As Integer
    End Class

    Public Class ExamesMedicos
        Public Property QuantidadeExamesMedicos As Integer
        Public Property QuantidadeDiasAviso As Integer
    End Class

    Public Class Ferias
        Public Property QuantidadePessoas As Integer
        Public Property QuantidadeDiasAviso As Integer
    End Class

    ''' <summary>
    ''' Nothing is written when validation fails. A notice that is off is stored as an empty string,
    ''' which LerAvisos cannot parse and therefore reads back as off.
    ''' </summary>
    Public Function SalvarAvisos(dadosAvisos As DadosConfigAvisos) As ResultadoGravacaoAvisos
        Dim resultado As ResultadoGravacaoAvisos = ValidarDados(dadosAvisos)
        If resultado <> ResultadoGravacaoAvisos.OK Then
            Return resultado
        Else


            If dadosAvisos.AvisarAniversarios Then
                _sessao.SalvarConfig("AvisoAniversario", dadosAvisos.AvisarAniversariosDiasAntecedencia.ToString())
            Else
                _sessao.SalvarConfig("AvisoAniversario", String.Empty)
            End If

            If dadosAvisos.AvisarExamesMedicos Then
                _sessao.SalvarConfig("AvisoExamesMedicos", dadosAvisos.AvisarExamesMedicosDiasAntecedencia.ToString())
            Else
                _sessao.SalvarConfig("AvisoExamesMedicos", String.Empty)
            End If

            If dadosAvisos.AvisarFerias Then
                _sessao.SalvarConfig("AvisoFerias", dadosAvisos.AvisarFeriasDiasAntecedencias.ToString())
            Else
                _sessao.SalvarConfig("AvisoFerias", String.Empty)
            End If

            Return ResultadoGravacaoAvisos.OK
        End If
    End Function

    ''' <summary>
    ''' TryParse writes straight into the days property and leaves 0 there when it fails. A stored
    ''' "7" becomes flag on with 7 days, while a stored empty value becomes flag off with 0 days.
    ''' </summary>
    Public Function LerAvisos() As DadosConfigAvisos

        Dim dadosAvisos As New DadosConfigAvisos

        Dim avisoAniversario As String = _sessao.LerConfig("AvisoAniversario")
        If Int32.TryParse(avisoAniversario, dadosAvisos.AvisarAniversariosDiasAntecedencia) Then
            dadosAvisos.AvisarAniversarios = True
        Else
            dadosAvisos.AvisarAniversarios = False
        End If

        Dim avisoExamesMedicos As String = _sessao.LerConfig("AvisoExamesMedicos")
        If Int32.TryParse(avisoExamesMedicos, dadosAvisos.AvisarExamesMedicosDiasAntecedencia) Then
            dadosAvisos.AvisarExamesMedicos = True
        Else
            dadosAvisos.AvisarExamesMedicos = False
        End If

        Dim avisoFerias As String = _sessao.LerConfig("AvisoFerias")
        If Int32.TryParse(avisoFerias, dadosAvisos.AvisarFeriasDiasAntecedencias) Then
            dadosAvisos.AvisarFerias = True
        Else
            dadosAvisos.AvisarFerias = False
        End If

        Return dadosAvisos
    End Function

    Public Function VerificarAniversariantes() As Aniversariantes

        Dim resultado As New Aniversariantes

        Dim dadosAvisos As DadosConfigAvisos = LerAvisos()
        If Not dadosAvisos.AvisarAniversarios Then
            Return resultado
        Else
            Dim cs As New Consultas(_sessao)
            Dim sql As New System.Text.StringBuilder
            Dim us As New Usuarios(_sessao)
            Dim restricao As String

            Dim dataAtual As Date = Now.Date
            ' The window's last day is today plus the configured lead time. With 10 days, the
            ' window runs from today to ten days ahead.
            Dim dataFinal As Date = dataAtual.AddDays(dadosAvisos.AvisarAniversariosDiasAntecedencia)

            sql.Append("select count(p.id) as c from funcionarios p ")
            sql.Append("where p.nascimento is not null and p.invisivel = ")
            sql.Append(cs.BooleanSQL(False))

            ' The restriction text is appended right after IN, so it must already be a SQL list.
            ' An empty string applies no restriction.
            restricao = us.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricao) Then
                sql.Append(" and p.empresa_id in ")
                sql.Append(restricao)
            End If

            restricao = us.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricao) Then
                sql.Append(" and p.departamento_id in ")
                sql.Append(restricao)
            End If

            ' Birthdays are compared as month times 100 plus day, ignoring the year. For example,
            ' 5 March becomes 305, so a ten-day window starting that day matches values 305
            ' through 315. A window that runs into the next year takes from today to 31 December or
            ' from 1 January to its last day.
            sql.Append(" AND (DAY(p.nascimento) + (100 * MONTH(p.nascimento)) >= ")
            ' With 10 days of lead time starting on 25 December, the lower bound is 1225 and the
            ' upper bound is 4 January, giving 104.
            sql.Append(dataAtual.Day + (100 * dataAtual.Month))

            ' The window in that example crosses the year, so the condition becomes ">= 1225 OR <=
            ' 104". Inside one year it would be AND.
            sql.Append(If(dataFinal.Year > dataAtual.Year, " OR ", " AND ") & "DAY(p.nascimento) + (100 * MONTH(p.nascimento)) <= ")
            sql.Append(dataFinal.Day + (100 * dataFinal.Month))
            sql.Append(")")

            Using cnt As DataTable = cs.RetornaTabela(sql.ToString, 0, True)
                ' A null or zero count leaves the result at its zero defaults.
                If cnt.Rows.Count > 0 AndAlso cnt.Rows(0)("c") IsNot DBNull.Value AndAlso CInt(cnt.Rows(0)("c")) > 0 Then

                    resultado.QuantidadeAniversariantes = CInt(cnt.Rows(0)("c"))
                    resultado.QuantidadeDiasAviso = dadosAvisos.AvisarAniversariosDiasAntecedencia
                    Return resultado

                Else
                    Return resultado
                End If
            End Using
        End If

    End Function

    ''' <summary>
    ''' Counts exam rows, not employees, so an employee with two pending exams adds 2. Only exams
    ''' with RESULTADO 0 are counted. There is no lower date bound, so pending exams already past
    ''' are counted too.
    ''' </summary>
    Public Function VerificarExamesMedicos() As ExamesMedicos

        Dim resultado As New ExamesMedicos

        Dim dadosAvisos As DadosConfigAvisos = LerAvisos()
        If Not dadosAvisos.AvisarExamesMedicos Then
            Return resultado
        Else

            Dim cs As New Consultas(_sessao)
            Dim sql As New System.Text.StringBuilder
            Dim us As New Usuarios(_sessao)
            Dim dataAtual As Date = Now.Date
            Dim restricao As String

            sql.Append("select count(e.id) as c from exames_medicos e, funcionarios p ")
            sql.Append("where e.funcionario_id = p.id and e.data < ")
            ' Round-tripping through ToShortDateString drops the time, so the cut-off is the start
            ' of the target day. With 7 days from day 10, exams dated day 16 count but those dated
            ' day 17 do not, because the comparison is strictly less than.
            sql.Append(cs.DataSQL(CDate(Now.AddDays(dadosAvisos.AvisarExamesMedicosDiasAntecedencia).ToShortDateString)))
            sql.Append(" and e.RESULTADO  = 0 ")
            sql.Append("and p.invisivel = ")
            sql.Append(cs.BooleanSQL(False))

            restricao = us.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricao) Then
                sql.Append(" and p.empresa_id in ")
                sql.Append(restricao)
            End If

            restricao = us.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricao) Then
                sql.Append(" and p.departamento_id in ")
                sql.Append(restricao)
            End If

            Using cnt As DataTable = cs.RetornaTabela(sql.ToString, 0, True)
                If cnt.Rows.Count > 0 AndAlso cnt.Rows(0)("c") IsNot DBNull.Value AndAlso CInt(cnt.Rows(0)("c")) > 0 Then

                    resultado.QuantidadeExamesMedicos = CInt(cnt.Rows(0)("c"))
                    resultado.QuantidadeDiasAviso = dadosAvisos.AvisarExamesMedicosDiasAntecedencia
                    Return resultado

                Else
                    Return resultado
                End If
            End Using

        End If

    End Function

    ''' <summary>
    ''' Counts distinct visible employees with an Aquisicao entry whose data2 is on or before now plus
    ''' the configured days. Only those whose CalcularSaldo is above zero are kept.
    ''' </summary>
    Public Function VerificarFerias() As Ferias

        Dim resultado As New Ferias

        Dim dadosAvisos As DadosConfigAvisos = LerAvisos()
        If Not dadosAvisos.AvisarFerias Then
            Return resultado
        Else
            Dim sql As New System.Text.StringBuilder
            Dim cs As New Consultas(_sessao)
            Dim us As New Usuarios(_sessao)
            Dim funcferias As New FuncionariosFerias(_sessao)
            Dim restricao As String
            Dim funcionariosLista As Integer = 0

            sql.Append("select distinct f.funcionario_id from funcionarios_ferias f ")
            sql.Append("inner join funcionarios p on f.funcionario_id = p.id")
            sql.Append(" where f.tipo =")
            ' The enum value is emitted as its numeric byte code.
            sql.Append(CByte(FuncionariosFerias.TipoLancamentoFerias.Aquisicao))
            sql.Append(" and f.data2 <= ")
            ' Unlike the exam check, the time of day is kept here, so the cut-off is now plus the
            ' lead time.
            sql.Append(cs.DataSQL(Now.AddDays(dadosAvisos.AvisarFeriasDiasAntecedencias)))
            sql.Append(" and p.invisivel = ")
            sql.Append(cs.BooleanSQL(False))

            restricao = us.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricao) Then
                sql.Append(" and p.empresa_id in ")
                sql.Append(restricao)
            End If

            restricao = us.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricao) Then
                sql.Append(" and p.departamento_id in ")
                sql.Append(restricao)
            End If
            ' DISTINCT yields one row per employee, so CalcularSaldo runs once per employee who
            ' has a qualifying entry.
            Using cnt As DataTable = cs.RetornaTabela(sql.ToString(), 0, False)
                If cnt.Rows.Count > 0 Then

                    For Each row As DataRow In cnt.Rows
                        If funcferias.CalcularSaldo(CInt(row("funcionario_id"))) > 0 Then

                            funcionariosLista += 1

                        End If
                    Next
                    ' The fields stay 0 when no employee had a positive balance, matching the
                    ' empty result returned when the notice is off.
                    If Not funcionariosLista = 0 Then

                        resultado.QuantidadePessoas = funcionariosLista
                        resultado.QuantidadeDiasAviso = dadosAvisos.AvisarFeriasDiasAntecedencias

                    End If
                    Return resultado
                Else
                    Return resultado

                End If
            End Using

        End If

    End Function

    ''' <summary>
    ''' The checks run in a fixed order: the user check comes first, then birthdays, exams and
    ''' vacations. Days are checked only while their flag is on, so a notice that is off passes even
    ''' with 0 days.
    ''' </summary>
    Private Function ValidarDados(dadosAvisos As DadosConfigAvisos) As ResultadoGravacaoAvisos

        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoAvisos.UsuarioNaoEncontrado

        ElseIf (dadosAvisos.AvisarAniversarios = True AndAlso dadosAvisos.AvisarAniversariosDiasAntecedencia <= 0) Then
            Return ResultadoGravacaoAvisos.DiasAnivesarioInvalido

        ElseIf (dadosAvisos.AvisarExamesMedicos = True AndAlso dadosAvisos.AvisarExamesMedicosDiasAntecedencia <= 0) Then
            Return ResultadoGravacaoAvisos.DiasExamexMedicosInvalido

        ElseIf (dadosAvisos.AvisarFerias = True AndAlso dadosAvisos.AvisarFeriasDiasAntecedencias <= 0) Then
            Return ResultadoGravacaoAvisos.DiasFeriasInvalido

        Else
            Return ResultadoGravacaoAvisos.OK

        End If

    End Function

End Class
