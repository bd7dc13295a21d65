' Computes each employee's tax amounts for one payroll sheet and writes them to
' folha_tributos_func, and reads those results and the payroll items back for display.
' CalcularTributacoesFuncionarios first loads and caches the tax definitions, their incident
' events and their rate bands. For each tax it then takes per-employee net bases from
' RetornaBaseCalculoFolhaItens. Each base passes through deductions, the band rate, then floor and
' ceiling. Every result goes into a single list, which replaces the sheet's stored rows at the
' end.
Imports System.Text
Imports Galnelia.DBA
Imports Galnelia.DBA.Extensoes

Public Class Calculos

    Private _sessao As Sessao
    ''' <summary>
    ''' Set after the first load, so the three caches below are filled only once per instance; later
    ''' changes to tax definitions are not seen by the same object.
    ''' </summary>
    Private _carregouTabelasTributacoesFuncionarios As Boolean = False
    Private _listaTributacoesFuncionarios() As TributacoesFuncionarios.stTributacoesFuncionarios
    ''' <summary>
    ''' Keyed by tax id; holds the event ids whose payroll items make up that tax's base.
    ''' </summary>
    Private _listaEventosTributacoes As New Dictionary(Of Integer, Integer())
    ''' <summary>
    ''' Keyed by tax id; the rate bands in the order returned by the loader, which matters because
    ''' the first band reached wins.
    ''' </summary>
    Private _listaFaixasTributacoes As New Dictionary(Of Integer, TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas())

    Public Sub New(DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub

    ''' <summary>
    ''' One computed tax line per employee; Aliquota is a percentage, and Aliquota and Total stay 0
    ''' when no band applies.
    ''' </summary>
    Public Structure stCalculoTributosFuncionario
        Public FolhaId As Integer
        Public TributoFuncionarioId As Integer
        Public FuncionarioId As Integer
        Public BaseCalculo As Double
        Public Aliquota As Double
        Public Total As Double
    End Structure

    Public Sub CalcularTributacoesFuncionarios(ByVal folhaId As Integer)
        ' Integer.MinValue is not positive, so it turns off the employee filter and recalculates
        ' the whole sheet.
        CalcularTributacoesFuncionarios(folhaId, Integer.MinValue)
    End Sub

    ''' <summary>
    ''' Taxes are handled in list order, and every result is appended to listaCalculos, so a tax can
    ''' deduct another only if that one was computed earlier in this loop.
    ''' </summary>
    Public Sub CalcularTributacoesFuncionarios(ByVal folhaId As Integer, ByVal funcionarioId As Integer)

        Dim listaCalculos As New List(Of stCalculoTributosFuncionario)

        CarregarTabelasTributacoesFuncionarios()

        Dim eventosId() As Integer
        Dim listaFaixas() As TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas

        For Each tributacao As TributacoesFuncionarios.stTributacoesFuncionarios In _listaTributacoesFuncionarios

            ' Every loaded tax has an entry in both caches, so these lookups find a key; a tax
            ' with no incident events yields no lines.
            eventosId = _listaEventosTributacoes(tributacao.Id)
            If eventosId Is Nothing OrElse eventosId.Length = 0 Then Continue For

            listaFaixas = _listaFaixasTributacoes(tributacao.Id)

            For Each dr As DataRow In RetornaBaseCalculoFolhaItens(eventosId, folhaId, funcionarioId).Rows

                Dim calculoFuncionario As New stCalculoTributosFuncionario
                calculoFuncionario.FolhaId = folhaId
                calculoFuncionario.FuncionarioId = CInt(dr("funcionario_id"))
                calculoFuncionario.TributoFuncionarioId = tributacao.Id
                calculoFuncionario.BaseCalculo = CDbl(dr("total"))

                VerificaDescontosTributacaoFuncionario(tributacao,
                                                       listaCalculos,
                                                       calculoFuncionario)

                VerificaDescontosDependentesFuncionario(tributacao.DescontoDependentes,
                                                        calculoFuncionario)

                ' Deductions can push the base below zero; it is clamped before banding so a
                ' negative base cannot produce a negative tax.
                If calculoFuncionario.BaseCalculo < 0 Then
                    calculoFuncionario.BaseCalculo = 0
                End If

                AplicaAliquotaTributacaoFuncionario(listaFaixas, calculoFuncionario)

                VerificaPisoTetoTributacaoFuncionario(tributacao, calculoFuncionario)

                ' A band's fixed discount can exceed the computed amount, so the final total is
                ' clamped after floor and ceiling.
                If calculoFuncionario.Total < 0 Then
                    calculoFuncionario.Total = 0
                End If

                listaCalculos.Add(calculoFuncionario)

            Next

        Next

        ' Runs once after all taxes, replacing stored rows in a single pass.
        SalvaCalculosTributacoesFuncionarios(folhaId, funcionarioId, listaCalculos)

    End Sub

    Public Function RetornaCalculosTributacoesFuncionario(ByVal folhaId As Integer, ByVal funcionarioId As Integer) As DataTable

        Dim Sql As String
        Dim Consulta As New Consultas(_sessao)

        Dim _SQL As New StringBuilder

        _SQL.Append("SELECT t.nome as tributacao, c.base, c.aliquota, c.total ")
        _SQL.Append("FROM folha_tributos_func c ")
        _SQL.Append("INNER JOIN tributacoes_func t on c.tributo_func_id = t.id ")
        _SQL.Append("WHERE c.folha_id = @folha_id ")
        _SQL.Append("AND c.funcionario_id = @funcionario_id ")
        _SQL.Append("ORDER BY t.nome")
        Sql = _SQL.ToString

        Consulta.PreparaSelectComando(Sql, 0)
        Consulta.Insere_Parametro("@folha_id", folhaId, TiposCampos.Inteiro)
        Consulta.Insere_Parametro("@funcionario_id", funcionarioId, TiposCampos.Inteiro)

        Return Consulta.RetornaSelectComando

    End Function

    ''' <summary>
    ''' Adds up the stored totals for one employee on one sheet; returns 0 when nothing is stored.
    ''' </summary>
    Public Function RetornaTotalTributacoesFuncionario(ByVal folhaId As Integer, ByVal funcionarioId As Integer) As Double

        Dim total As Double

        For Each dr As DataRow In RetornaCalculosTributacoesFuncionario(folhaId, funcionarioId).Rows
            total += CDbl(dr("total"))
        Next

        Return total

    End Function

    ''' <summary>
    ''' Only items with a positive total are returned, and the join to funcionarios_eventos keeps
    ''' just events assigned to that employee.
    ''' </summary>
    Public Function RetornaCalculosEventosFuncionario(ByVal folhaId As Integer, ByVal funcionarioId As Integer) As DataTable

        Dim Sql As String
        Dim Consulta As New Consultas(_sessao)

        Dim _SQL As New StringBuilder

        _SQL.Append("SELECT ")
        _SQL.Append(vbTab & "fi.quantidade, fi.total, ev.tipo as tipo_evento, ev.tipo_valor, ev.descricao as evento, ev.numero, ev.ignorar_impressao_holerite ")
        _SQL.Append("FROM ")
        _SQL.Append(vbTab & "folha_itens fi ")
        _SQL.Append(vbTab & "INNER JOIN eventos ev on ev.id = fi.evento_id ")
        _SQL.Append(vbTab & "INNER JOIN funcionarios_eventos fe on fe.funcionario_id = fi.funcionario_id and fe.evento_id = fi.evento_id ")
        _SQL.Append("WHERE ")
        _SQL.Append(vbTab & "fi.funcionario_id =  @funcionario_id ")
        _SQL.Append("    and fi.folha_id =  @folha_id")
        _SQL.Append("    and fi.total > 0 ")
        Sql = _SQL.ToString

        Consulta.PreparaSelectComando(Sql, 0)
        Consulta.Insere_Parametro("@folha_id", folhaId, TiposCampos.Inteiro)
        Consulta.Insere_Parametro("@funcionario_id", funcionarioId, TiposCampos.Inteiro)

        Return Consulta.RetornaSelectComando

    End Function

#Region "Metodos Privados"

    ''' <summary>
    ''' The helper objects are built on each call, but the queries run only on the first.
    ''' </summary>
    Private Sub CarregarTabelasTributacoesFuncionarios()

        Dim eventos As New Eventos(_sessao)
        Dim tributacoesFuncionarios As New TributacoesFuncionarios(_sessao)
        Dim tributacoesFuncionariosFaixas As New TributacoesFuncionariosFaixas(_sessao)

        If Not _carregouTabelasTributacoesFuncionarios Then

            _listaTributacoesFuncionarios = tributacoesFuncionarios.RetornaListaTributacoesFuncionarios()

            For Each tributacao As TributacoesFuncionarios.stTributacoesFuncionarios In _listaTributacoesFuncionarios
                _listaEventosTributacoes.Add(tributacao.Id, eventos.RetornaEventosIncidemTributacao(tributacao.Id))
                _listaFaixasTributacoes.Add(tributacao.Id, tributacoesFuncionariosFaixas.RetornaFaixasTributacaoFuncionario(tributacao.Id, True))
            Next

            _carregouTabelasTributacoesFuncionarios = True

        End If

    End Sub

    ''' <summary>
    ''' Nets each employee's items into one base: credits add and debits subtract. For example, a
    ''' credit of 3000 and a debit of 200 give 2800. Items of other event types are left out by the
    ''' query.
    ''' </summary>
    Private Function RetornaBaseCalculoFolhaItens(ByVal eventosId() As Integer, ByVal folhaID As Integer, ByVal funcionarioId As Integer) As DataTable

        Dim sql As String
        Dim Consulta As New Consultas(_sessao)

        Dim _SQL As New StringBuilder
        Dim _ResultadoAux As New DataTable

        _ResultadoAux.Columns.Add("funcionario_id", GetType(Int32))
        _ResultadoAux.Columns.Add("total", GetType(Double))
        ' The primary key lets Rows.Find locate an employee's running total in constant lookups
        ' while accumulating.
        _ResultadoAux.PrimaryKey = New DataColumn() {_ResultadoAux.Columns("funcionario_id")}

        _SQL.Append("select e.tipo, f.total, f.funcionario_id ")
        _SQL.Append("from folha_itens f ")
        _SQL.Append("inner join eventos e on f.evento_id = e.id ")
        _SQL.Append("where e.tipo in (")
        _SQL.Append(CByte(TipoEvento.Credito))
        _SQL.Append(", ")
        _SQL.Append(CByte(TipoEvento.Debito))
        _SQL.Append(") ")
        _SQL.Append("and f.evento_id in (")
        ' Event ids are integers written straight into the IN list; an empty array leaves the list
        ' empty, which the caller avoids by skipping taxes without events.
        For i As Integer = 0 To eventosId.Length - 1
            If i > 0 Then
                _SQL.Append(", ")
            End If
            _SQL.Append(eventosId(i))
        Next
        _SQL.Append(") ")
        _SQL.Append(" and f.folha_id = @folha_id ")
        ' The filter and its parameter are both added only for a positive id, so they stay in
        ' step.
        If (funcionarioId > 0) Then
            _SQL.Append("and f.funcionario_id = @funcionario_id ")
        End If
        _SQL.Append("order by f.funcionario_id, f.evento_id")

        sql = _SQL.ToString()

        Consulta.PreparaSelectComando(sql, 0)
        Consulta.Insere_Parametro("@folha_id", folhaID, TiposCampos.Inteiro)
        If (funcionarioId > 0) Then
            Consulta.Insere_Parametro("@funcionario_id", funcionarioId, TiposCampos.Inteiro)
        End If

        Using ResultadoBase As DataTable = Consulta.RetornaSelectComando()
            For Each dr As DataRow In ResultadoBase.Rows
                ' Items with a null total are skipped entirely and do not create an employee row.
                If dr("total") IsNot DBNull.Value Then
                    Dim RD As DataRow = _ResultadoAux.Rows.Find(dr("funcionario_id"))
                    If RD Is Nothing Then
                        RD = _ResultadoAux.NewRow
                        RD("funcionario_id") = dr("funcionario_id")
                        RD("total") = 0
                        _ResultadoAux.Rows.Add(RD)
                    End If

                    Dim total As Double = CDbl(RD("total"))

                    If CByte(dr("tipo")) = CByte(TipoEvento.Debito) Then
                        total -= CDbl(dr("total"))
                    Else
                        total += CDbl(dr("total"))
                    End If

                    RD("total") = total
                End If
            Next
        End Using

        ' Walks backwards so RemoveAt does not shift rows still to be checked; employees whose
        ' credits and debits cancel to exactly 0 get no tax line, while negative nets are kept.
        For i As Integer = (_ResultadoAux.Rows.Count - 1) To 0 Step -1
            If CDbl(_ResultadoAux.Rows(i)("total")) = 0.0 Then _ResultadoAux.Rows.RemoveAt(i)
        Next

        Return _ResultadoAux

    End Function

    ''' <summary>
    ''' Subtracts from the base the totals already computed for the same sheet and employee under
    ''' each tax id listed in TributacoesDescontos; a listed tax not yet computed contributes
    ''' nothing.
    ''' </summary>
    Private Sub VerificaDescontosTributacaoFuncionario(ByVal tributacao As TributacoesFuncionarios.stTributacoesFuncionarios,
                                                       ByVal listaCalculos As List(Of stCalculoTributosFuncionario),
                                                       ByRef calculo As stCalculoTributosFuncionario)

        Dim folhaId As Integer = calculo.FolhaId
        Dim funcionarioId As Integer = calculo.FuncionarioId

        If tributacao.TributacoesDescontos Is Nothing OrElse tributacao.TributacoesDescontos.Length = 0 Then Return

        For Each tributacaoId As Integer In tributacao.TributacoesDescontos
            ' Locals copied from the ByRef struct because a lambda cannot capture a ByRef
            ' parameter.
            Dim predicado As Predicate(Of stCalculoTributosFuncionario) = Function(x) x.FolhaId = folhaId AndAlso x.FuncionarioId = funcionarioId AndAlso x.TributoFuncionarioId = tributacaoId
            If listaCalculos.Exists(predicado) Then
                calculo.BaseCalculo -= listaCalculos.Find(predicado).Total
            End If
        Next

    End Sub

    ''' <summary>
    ''' Lowers the base by dependents times the per-dependent amount, e.g. 2 dependents at 150 take
    ''' 300 off; a null or zero amount skips the query.
    ''' </summary>
    Private Sub VerificaDescontosDependentesFuncionario(ByVal descontoPorDependente As Double?,
                                                        ByRef calculo As stCalculoTributosFuncionario)

        Dim Consulta As New Consultas(_sessao)

        If descontoPorDependente Is Nothing OrElse descontoPorDependente = 0 Then Return

        Dim totalDependentes As Integer

        Dim Sql As String

        Sql = "select count(funcionario_id) as c from funcionarios_dependentes where funcionario_id = @funcionario_id"
        Consulta.PreparaSelectComando(Sql, 0)
        Consulta.Insere_Parametro("@funcionario_id", calculo.FuncionarioId, TiposCampos.Inteiro)

        Using RD As DataTable = Consulta.RetornaSelectComando()
            ' A count query returns one row, so Rows(0) is present.
            totalDependentes = CInt(RD.Rows(0)("c"))
        End Using

        If totalDependentes > 0 Then
            calculo.BaseCalculo -= totalDependentes * descontoPorDependente.Value
        End If

    End Sub

    ''' <summary>
    ''' Picks the first band in list order whose BaseAcimaDe the base reaches. With bands 3000
    ''' (27.5%, discount 800) then 0 (7.5%) and a base of 4000, the total is 4000 × 0.275 − 800 =
    ''' 300. With no band reached, the total stays 0.
    ''' </summary>
    Private Sub AplicaAliquotaTributacaoFuncionario(ByVal listaFaixas() As TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas,
                                                    ByRef calculo As stCalculoTributosFuncionario)

        For Each faixa As TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas In listaFaixas

            If calculo.BaseCalculo >= CDbl(faixa.BaseAcimaDe) Then

                calculo.Aliquota = CDbl(faixa.Aliquota)
                ' The product is passed through Decimal before being stored back as Double.
                calculo.Total = CDbl(CDec(calculo.BaseCalculo * (calculo.Aliquota / 100)))

                If faixa.Desconto IsNot Nothing Then
                    calculo.Total -= CDbl(faixa.Desconto.Value)
                End If

                Exit For

            End If

        Next

    End Sub

    ''' <summary>
    ''' The floor is applied before the ceiling, so if a floor were above the ceiling the ceiling
    ''' would win; each limit applies only when set.
    ''' </summary>
    Private Sub VerificaPisoTetoTributacaoFuncionario(ByVal tributacao As TributacoesFuncionarios.stTributacoesFuncionarios,
                                                      ByRef calculo As stCalculoTributosFuncionario)

        If tributacao.Piso IsNot Nothing AndAlso calculo.Total < tributacao.Piso Then
            calculo.Total = CDbl(tributacao.Piso.Value)
        End If

        If tributacao.Teto IsNot Nothing AndAlso calculo.Total > tributacao.Teto Then
            calculo.Total = CDbl(tributacao.Teto.Value)
        End If

    End Sub

    ''' <summary>
    ''' Deletes the sheet's existing rows, for one employee when funcionarioId is positive and
    ''' otherwise for the whole sheet, then inserts every computed line. A recalculation therefore
    ''' replaces earlier results and does not add to them.
    ''' </summary>
    Private Sub SalvaCalculosTributacoesFuncionarios(ByVal folhaId As Integer,
                                                     ByVal funcionarioId As Integer,
                                                     ByVal listaCalculos As List(Of stCalculoTributosFuncionario))

        Dim dtb As IDBConnection = Cria_Database(_sessao)

        dtb.Inicia_Delete("folha_tributos_func")
        dtb.Insere_Where("folha_id", folhaId, TiposCampos.Inteiro, "=")
        If funcionarioId > 0 Then dtb.Insere_Where("funcionario_id", funcionarioId, TiposCampos.Inteiro, "=")
        ' Atualiza runs the pending delete before the inserts start, so new rows are not removed
        ' by it.
        dtb.Atualiza()

        For Each calculo As stCalculoTributosFuncionario In listaCalculos
            dtb.Inicia_Insert("folha_tributos_func")
            dtb.Insere_Campo("folha_id", calculo.FolhaId, TiposCampos.Inteiro)
            dtb.Insere_Campo("funcionario_id", calculo.FuncionarioId, TiposCampos.Inteiro)
            dtb.Insere_Campo("tributo_func_id", calculo.TributoFuncionarioId, TiposCampos.Inteiro)
            dtb.Insere_Campo("base", calculo.BaseCalculo, TiposCampos.Decimal)
            dtb.Insere_Campo("aliquota", calculo.Aliquota, TiposCampos.Decimal)
            dtb.Insere_Campo("total", calculo.Total, TiposCampos.Decimal)
            dtb.Atualiza()
        Next

    End Sub

#End Region

End Class
