' Builds the data for a payroll cost report as a pivot: one row per employee, one column per
' event, tax item or fixed figure, and a value table keyed by both. RetornarDados drives the whole
' process. CriarWhere and the two CriarSelect methods build the SQL text for the chosen payroll,
' and the credit/debit results fill the rows, columns and values. Tax items, provisions, other
' events, a per-employee grand total and a final totals row are then added in that order, since
' each later step sums the values already present. ProcurarIdColuna and the two Calcular helpers
' share the DefaultView row filter of the table they receive and reset it to empty before
' returning.
Imports System.Text

''' <summary>
''' Classe responsável por preparar os dados do Relatório de Custo da Folha
''' </summary>
Public Class RelatorioCustoFolha

    ''' <summary>
    ''' Session passed to every helper object created here and used for word translation and config
    ''' lookups.
    ''' </summary>
    Private _sessao As Sessao

    Public Sub New(sessao As Sessao)
        _sessao = sessao
    End Sub

    ''' <summary>
    ''' Report filters; an ID of zero or less, or a TipoContrato with no value, leaves that
    ''' criterion out of both the SQL where clause and the subtitle.
    ''' </summary>
    Public Class Filtros

        Public Property FolhaID() As Integer
        Public Property EmpresaID() As Integer
        Public Property TipoContrato() As TipoContrato?
        Public Property FuncaoID() As Integer
        Public Property DepartamentoID() As Integer
        Public Property Filtro1ID() As Integer
        Public Property Filtro2ID() As Integer
        Public Property Filtro3ID() As Integer
        Public Property Filtro4ID() As Integer
        Public Property Filtro5ID() As Integer

    End Class

    ''' <summary>
    ''' Result handed to the report: the DataSet with the linhas, colunas and valores tables linked
    ''' by relations, the caption text and the logo, which stays Nothing when no company filter is
    ''' set and the query returns no rows.
    ''' </summary>
    Public Class Dados

        Public Property TabelasRelatorio As DataSet
        Public Property Subtitulo As String
        Public Property Logo As Image

    End Class

    ''' <summary>
    ''' Stored as an integer in the tipo column of the colunas table, so an event and a tax item
    ''' with the same name become distinct columns.
    ''' </summary>
    Private Enum TipoColuna
        Evento
        Tributacao
        Fixa
    End Enum

    ''' <summary>
    ''' Step order matters: the tax step reads totals of event values only, the provision step reads
    ''' totals that already include taxes, and the grand total reads everything except the provision
    ''' total column; moving a step changes every figure after it.
    ''' </summary>
    Public Function RetornarDados(filtros As Filtros) As Dados
        Dim _consultas = New Consultas(_sessao)
        Dim _empresas = New Empresas(_sessao, False)
        ' The three tables form the pivot; valores holds one value per (linha_id, coluna_id) pair
        ' because of its composite primary key.
        Dim tabelaLinhas As DataTable = CriarTabelaLinhas()
        Dim tabelaColunas As DataTable = CriarTabelaColunas()
        Dim tabelaValores As DataTable = CriarTabelaValores()

        Dim logo As Image = Nothing
        Dim subtitulo = RetornarSubtitulo(filtros)
        ' The clause starts with "where" and is appended after the joins in both selects, which
        ' must therefore alias employees as f and events as e.
        Dim where = CriarWhere(filtros)

        Using dtCreditoDebito = _consultas.RetornaTabela(CriarSelectCreditoDebito(filtros.FolhaID, where), 0, False)

            ' With no company filter the logo comes from the company of the first row returned,
            ' that is, the first employee by name.
            If filtros.EmpresaID = 0 AndAlso dtCreditoDebito.Rows.Count > 0 Then
                logo = _empresas.RetornaLogo(CInt(dtCreditoDebito.Rows(0)("empresa_id")))
            ElseIf (filtros.EmpresaID > 0) Then
                logo = _empresas.RetornaLogo(filtros.EmpresaID)
            End If

            ' Processa o resultado do SQL
            ' Monta as tabelas Colunas, Linhas e Valores
            Dim funcionarioId As Integer = 0

            ' Rows arrive ordered by employee name then id, so all rows of one employee are
            ' consecutive and a change of id marks a new employee row.
            For Each totalFuncDataRow As DataRow In dtCreditoDebito.Rows
                If funcionarioId <> CInt(totalFuncDataRow("id")) Then
                    funcionarioId = CInt(totalFuncDataRow("id"))
                    tabelaLinhas.Rows.Add(totalFuncDataRow("id"), totalFuncDataRow("n_folha"), totalFuncDataRow("nome"))
                End If
                Dim colunaId As Integer = ProcurarIdColuna(tabelaColunas, totalFuncDataRow("evento").ToString, TipoColuna.Evento)
                If Not totalFuncDataRow("total") Is DBNull.Value Then
                    Dim valor = CDec(totalFuncDataRow("total"))
                    ' Tipo 1 amounts are stored negative so the employee totals below subtract
                    ' them; earnings of 3000 and a tipo 1 event of 500 give a total of 2500.
                    If CByte(totalFuncDataRow("tipo")) = 1 Then valor = valor * -1
                    tabelaValores.Rows.Add(funcionarioId, colunaId, valor)
                Else
                    ' A null sum still creates the cell for that column, with zero.
                    tabelaValores.Rows.Add(funcionarioId, colunaId, 0)
                End If
            Next

            ' Total das colunas de tributação
            ' Calcula a tributação para cada funcionário(linha) 
            For Each funcRow As DataRow In tabelaLinhas.Rows
                Dim colunaFuncionarioId = CInt(funcRow("id"))
                ' Sums only the event values added above, since this employee's tax rows are added
                ' after this call; a negative balance comes back as 0.
                Dim totalFunc = CalcularTotalFuncionario(tabelaValores, colunaFuncionarioId)
                ' The tax table id comes from the employee's company, read from the first matching
                ' row of the credit/debit result.
                Dim tributacaoId = ProcurarTributacaoIdFuncionario(dtCreditoDebito, colunaFuncionarioId)

                Using tributacaoItens = _consultas.RetornaTabela("select nome, base, aliquota from tributacao_itens where tributacao_id = " & tributacaoId, 0, False)

                    For Each TbItensDataRow As DataRow In tributacaoItens.Rows
                        Dim colunaTributacaoId As Integer = ProcurarIdColuna(tabelaColunas, TbItensDataRow("nome").ToString, TipoColuna.Tributacao)
                        ' The tax is the base percentage of the total, then the rate percentage of
                        ' that: a total of 1000 with base 80 and aliquota 20 gives 800, then 160.
                        Dim valor = (totalFunc / 100) * CDec(TbItensDataRow("base"))
                        valor = (valor / 100) * CDec(TbItensDataRow("aliquota"))

                        tabelaValores.Rows.Add(colunaFuncionarioId, colunaTributacaoId, valor)
                    Next

                End Using

            Next
        End Using

        ' Processa fixas de 13 e ferias
        Dim total_prov_colId = ProcurarIdColuna(tabelaColunas, _sessao.TraduzPalavra("Total", False, False), TipoColuna.Fixa)
        ' Fixed columns are looked up by translated name, so their ids follow all event and tax
        ' columns created so far.
        Dim dezTres_prov_colId = ProcurarIdColuna(tabelaColunas, _sessao.TraduzPalavra("Prov", False, False) & " 13º", TipoColuna.Fixa)
        Dim umTras_prov_colId = ProcurarIdColuna(tabelaColunas, _sessao.TraduzPalavra("Prov", False, False) & " ⅓", TipoColuna.Fixa)
        For Each totalFuncDataRow As DataRow In tabelaLinhas.Rows
            Dim funcionarioId = CInt(totalFuncDataRow("id"))
            ' This total now includes the tax values as well as the signed event values.
            Dim total As Decimal = CalcularTotalFuncionario(tabelaValores, funcionarioId)
            ' A total of 1200 gives 100 for the 13th provision and 33.33... for the one-third
            ' provision, a third of that monthly twelfth.
            Dim dezTres_prov As Decimal = total / 12
            Dim umTres_prov As Decimal = dezTres_prov / 3

            tabelaValores.Rows.Add(funcionarioId, total_prov_colId, total)
            tabelaValores.Rows.Add(funcionarioId, dezTres_prov_colId, dezTres_prov)
            tabelaValores.Rows.Add(funcionarioId, umTras_prov_colId, umTres_prov)
        Next

        ' Events of any tipo other than 0 and 1, under the same where clause; this select does not
        ' join companies, so no tax id is read here.
        Using dtOutrosEventos = _consultas.RetornaTabela(CriarSelectOutrosEventos(filtros.FolhaID, where), 0, False)
            For Each eventoDataRow As DataRow In dtOutrosEventos.Rows
                Dim eventoColId As Integer = ProcurarIdColuna(tabelaColunas, eventoDataRow("evento").ToString, TipoColuna.Evento)
                ' An employee who has only these other events gets a row here; Find searches by
                ' the id primary key.
                If tabelaLinhas.Rows.Find(eventoDataRow("id")) Is Nothing Then
                    tabelaLinhas.Rows.Add(eventoDataRow("id"), eventoDataRow("n_folha"), eventoDataRow("nome"))
                End If

                If Not eventoDataRow("total") Is DBNull.Value Then
                    ' Unlike the credit/debit loop, these totals keep their stored sign.
                    tabelaValores.Rows.Add(eventoDataRow("id"), eventoColId, eventoDataRow("total"))
                Else
                    tabelaValores.Rows.Add(eventoDataRow("id"), eventoColId, 0)
                End If

            Next
        End Using
        ' Criar Coluna de total Geral de Custo
        Dim total_geral_colId = ProcurarIdColuna(tabelaColunas, _sessao.TraduzPalavra("Geral", False, False), TipoColuna.Fixa)
        For Each totalFuncDataRow As DataRow In tabelaLinhas.Rows
            Dim funcId = CInt(totalFuncDataRow("id"))
            ' Sums every column of the employee except the provision total, which would otherwise
            ' count events and taxes twice; a negative sum becomes 0.
            Dim total As Decimal = CalcularTotalFuncionario(tabelaValores, funcId, total_prov_colId)
            tabelaValores.Rows.Add(funcId, total_geral_colId, total)
        Next

        ' Todos os valores negativos serão exibidos como positivos
        For Each valorDataRow As DataRow In tabelaValores.Rows
            ' Debits were negated only so totals subtract them; from here values are shown as
            ' absolute amounts, except in the two total columns, which are already floored at
            ' zero.
            If Not {total_geral_colId, total_prov_colId}.Contains(CInt(valorDataRow("coluna_id"))) Then
                Dim valor = CDec(valorDataRow("valor"))
                If valor < 0 Then
                    valorDataRow("valor") = (valor * -1)
                End If
            End If
        Next

        ' The totals row uses id -1 and puts the translated word in uppercase in the payroll
        ' number field, with an empty name.
        Dim linhaId As Integer = -1
        ' Criar Linha de total Geral de Custo
        tabelaLinhas.Rows.Add(linhaId, _sessao.TraduzPalavra("Total", False, False).ToUpper(), "")
        '     Adiciona Total de todos os funcionários
        For Each colunaDataRow As DataRow In tabelaColunas.Rows
            Dim colunaId = CInt(colunaDataRow("id"))
            ' Summed after the sign flip, so each column total adds absolute amounts across all
            ' employees.
            Dim valor As Decimal = CalcularTotalColuna(tabelaValores, colunaId)
            tabelaValores.Rows.Add(linhaId, colunaId, valor)
        Next

        Dim ds = New DataSet("source")
        ds.Tables.Add(tabelaLinhas)
        ds.Tables.Add(tabelaColunas)
        ds.Tables.Add(tabelaValores)

        ' Adding relations this way also creates foreign key constraints, so every valores row
        ' must point to an existing column id and row id, including the -1 totals row.
        ds.Relations.Add("coluna", tabelaColunas.Columns("id"), tabelaValores.Columns("coluna_id"))
        ds.Relations.Add("linha", tabelaLinhas.Columns("id"), tabelaValores.Columns("linha_id"))

        Return New Dados() With {
            .TabelasRelatorio = ds,
            .Subtitulo = subtitulo,
            .Logo = logo
        }
    End Function

    Private Function CriarTabelaLinhas() As DataTable
        Dim _tabelaLinhas = New DataTable("source.linhas_pessoas")

        With _tabelaLinhas
            .Columns.Add("id", GetType(Integer)).AllowDBNull = True
            .Columns.Add("n_folha", GetType(String))
            .Columns.Add("nome", GetType(String))

            ' The key lets Rows.Find locate an employee and rejects a second row with the same id.
            .PrimaryKey = New DataColumn() {.Columns("id")}
        End With

        Return _tabelaLinhas
    End Function

    Private Function CriarTabelaColunas() As DataTable
        Dim _tabelaColunas = New DataTable("source.colunas_eventos")

        With _tabelaColunas
            .Columns.Add("id", GetType(Integer))
            .Columns.Add("nome", GetType(String))
            .Columns.Add("tipo", GetType(Integer))

            ' Ids are assigned by ProcurarIdColuna.
            .PrimaryKey = New DataColumn() {.Columns("id")}
        End With

        Return _tabelaColunas
    End Function

    Private Function CriarTabelaValores() As DataTable
        Dim _tabelaValores = New DataTable("source.valores")

        With _tabelaValores
            .Columns.Add("linha_id", GetType(Integer))
            .Columns.Add("coluna_id", GetType(Integer))
            .Columns.Add("valor", GetType(Decimal))

            ' A second value for the same row and column raises a constraint error, so each step
            ' writes only to columns of its own.
            .PrimaryKey = New DataColumn() {.Columns("linha_id"), .Columns("coluna_id")}
        End With

        Return _tabelaValores
    End Function

    ''' <summary>
    ''' Finds a column by name and type, creating it on first use; repeated calls with the same pair
    ''' return the same id.
    ''' </summary>
    Private Function ProcurarIdColuna(tabelaColunas As DataTable, nomeColuna As String, tipo As TipoColuna) As Integer
        ' Single quotes are doubled so names containing apostrophes still filter correctly.
        tabelaColunas.DefaultView.RowFilter = "nome = '" & nomeColuna.Replace("'", "''") & "' AND tipo = " & CInt(tipo)
        Dim id As Integer

        If tabelaColunas.DefaultView.Count = 0 Then
            ' Rows are never removed, so ids run 1, 2, 3... in creation order; the third new
            ' column gets 3.
            id = tabelaColunas.Rows.Count + 1
            tabelaColunas.Rows.Add(id, nomeColuna, CInt(tipo))
        Else
            id = CInt(tabelaColunas.DefaultView(0)("id"))
        End If

        ' Clearing the filter leaves the shared DefaultView unfiltered for the next caller.
        tabelaColunas.DefaultView.RowFilter = ""

        Return id
    End Function

    ''' <summary>
    ''' Sums one row's values, skipping the columns in colunasIgnoradas, and floors the result at 0:
    ''' values of 500 and -800 give 0, not -300.
    ''' </summary>
    Private Function CalcularTotalFuncionario(tabelaValores As DataTable, funcionarioId As Integer, ParamArray colunasIgnoradas() As Integer) As Decimal
        Dim totalFunc As Decimal = 0

        tabelaValores.DefaultView.RowFilter = "linha_id = " & funcionarioId

        For Each colId In colunasIgnoradas
            ' Each ignored id adds one "and coluna_id <>" term to the filter.
            tabelaValores.DefaultView.RowFilter &= " and coluna_id <> " & colId
        Next

        For i = 0 To tabelaValores.DefaultView.Count - 1
            totalFunc += CDec(tabelaValores.DefaultView(i)("valor"))
        Next

        tabelaValores.DefaultView.RowFilter = ""
        If totalFunc < 0 Then
            totalFunc = 0
        End If
        Return totalFunc
    End Function

    ''' <summary>
    ''' Unlike the employee total, this sum is not floored; it runs after the values have been made
    ''' positive.
    ''' </summary>
    Private Function CalcularTotalColuna(tabelaValores As DataTable, colunaId As Integer) As Decimal
        Dim totalFunc As Decimal = 0
        tabelaValores.DefaultView.RowFilter = "coluna_id = " & colunaId

        For i = 0 To tabelaValores.DefaultView.Count - 1
            totalFunc += CDec(tabelaValores.DefaultView(i)("valor"))
        Next

        tabelaValores.DefaultView.RowFilter = ""
        Return totalFunc
    End Function

    ''' <summary>
    ''' Takes the first row for the employee, which exists because employee rows at this stage are
    ''' only created from the credit/debit table.
    ''' </summary>
    Private Function ProcurarTributacaoIdFuncionario(tabelaCreditoDebito As DataTable, funcionarioId As Integer) As Integer
        tabelaCreditoDebito.DefaultView.RowFilter = "id = " & funcionarioId
        Dim tributacaoId As Integer = CInt(tabelaCreditoDebito.DefaultView(0)("tributacao_id"))

        tabelaCreditoDebito.DefaultView.RowFilter = ""
        Return tributacaoId
    End Function

    ''' <summary>
    ''' Builds a caption of "Label: value. " segments for the payroll and each active filter in
    ''' fixed order, with labels translated through the session.
    ''' </summary>
    Private Function RetornarSubtitulo(filtros As Filtros) As String
        Dim sb = New StringBuilder
        Dim _folha = New Folha(_sessao)
        Dim _empresas = New Empresas(_sessao, False)
        Dim _departamentos = New Departamentos(_sessao)
        Dim _funcoes = New Funcoes(_sessao)
        Dim _filtro1 = New Filtro1(_sessao)
        Dim _filtro2 = New Filtro2(_sessao)
        Dim _filtro3 = New Filtro3(_sessao)
        Dim _filtro4 = New Filtro4(_sessao)
        Dim _filtro5 = New Filtro5(_sessao)

        sb.Append(_sessao.TraduzPalavra("Folha", False, False)) : sb.Append(": ")
        sb.Append(_folha.RetornaDescricao(filtros.FolhaID)) : sb.Append(". ")

        If filtros.EmpresaID > 0 Then
            sb.Append(_sessao.TraduzPalavra("Empresa", False, False)) : sb.Append(": ")
            sb.Append(_empresas.RetornaNome(filtros.EmpresaID)) : sb.Append(". ")
        End If
        If filtros.DepartamentoID > 0 Then
            sb.Append(_sessao.TraduzPalavra("Departamento", False, False)) : sb.Append(": ")
            sb.Append(_departamentos.RetornaDescricao(filtros.DepartamentoID)) : sb.Append(". ")
        End If
        If filtros.TipoContrato.HasValue Then
            sb.Append(_sessao.TraduzPalavra("Tipo Contrato", False, False)) : sb.Append(": ")
            ' Contract type 1 is shown as Horista, any other value as Mensalista.
            If CType(filtros.TipoContrato, Byte?) = 1 Then
                sb.Append(_sessao.TraduzPalavra("Horista", False, False))
            Else
                sb.Append(_sessao.TraduzPalavra("Mensalista", False, False))
            End If
            sb.Append(". ")
        End If
        If filtros.FuncaoID > 0 Then
            sb.Append(_sessao.TraduzPalavra("Função", False, False)) : sb.Append(": ")
            sb.Append(_funcoes.RetornaDescricao(filtros.FuncaoID)) : sb.Append(". ")
        End If
        If filtros.Filtro1ID > 0 Then
            ' Labels of the five generic filters come from config entries rather than from
            ' translation.
            sb.Append(_sessao.LerConfig("Nome_Filtro1")) : sb.Append(": ")
            sb.Append(_filtro1.RetornaDescricao(filtros.Filtro1ID)) : sb.Append(". ")
        End If
        If filtros.Filtro2ID > 0 Then
            sb.Append(_sessao.LerConfig("Nome_Filtro2")) : sb.Append(": ")
            sb.Append(_filtro2.RetornaDescricao(filtros.Filtro2ID)) : sb.Append(". ")
        End If
        If filtros.Filtro3ID > 0 Then
            sb.Append(_sessao.LerConfig("Nome_Filtro3")) : sb.Append(": ")
            sb.Append(_filtro3.RetornaDescricao(filtros.Filtro3ID)) : sb.Append(". ")
        End If
        If filtros.Filtro4ID > 0 Then
            sb.Append(_sessao.LerConfig("Nome_Filtro4")) : sb.Append(": ")
            sb.Append(_filtro4.RetornaDescricao(filtros.Filtro4ID)) : sb.Append(". ")
        End If
        If filtros.Filtro5ID > 0 Then
            sb.Append(_sessao.LerConfig("Nome_Filtro5")) : sb.Append(": ")
            sb.Append(_filtro5.RetornaDescricao(filtros.Filtro5ID)) : sb.Append(". ")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Hidden employees and events flagged to skip the monthly cost are always excluded, then one
    ''' equality is added per active filter.
    ''' </summary>
    Private Function CriarWhere(filtros As Filtros) As String
        Dim _consultas = New Consultas(_sessao)
        Dim sb = New StringBuilder
        Dim _usuarios = New Usuarios(_sessao)

        sb.Append(" where f.invisivel = ")
        sb.Append(_consultas.BooleanSQL(False))
        sb.Append(" and e.ignorar_custo_mensal = ")
        sb.Append(_consultas.BooleanSQL(False))

        Dim restricoes As String

        If filtros.EmpresaID > 0 Then
            sb.Append(" and f.empresa_id = ")
            sb.Append(filtros.EmpresaID.ToString)
        Else
            ' With no company chosen, the user's company restrictions, if any, are appended as
            ' returned after "in"; departments follow the same rule.
            restricoes = _usuarios.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricoes) Then
                sb.Append(" and f.empresa_id in ")
                sb.Append(restricoes)
            End If
        End If
        If filtros.DepartamentoID > 0 Then
            sb.Append(" and f.departamento_id = ")
            sb.Append(filtros.DepartamentoID.ToString)
        Else
            restricoes = _usuarios.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
            If Not String.IsNullOrEmpty(restricoes) Then
                sb.Append(" and f.departamento_id in ")
                sb.Append(restricoes)
            End If
        End If
        If filtros.TipoContrato.HasValue Then
            sb.Append(" and f.tipo_contrato = ")
            ' The enum is written as its numeric byte value.
            sb.Append(CByte(filtros.TipoContrato.Value).ToString)
        End If
        If filtros.FuncaoID > 0 Then
            sb.Append(" and f.funcao_id = ")
            sb.Append(filtros.FuncaoID.ToString)
        End If
        If filtros.Filtro1ID > 0 Then
            sb.Append(" and f.filtro1_id = ")
            sb.Append(filtros.Filtro1ID.ToString)
        End If
        If filtros.Filtro2ID > 0 Then
            sb.Append(" and f.filtro2_id = ")
            sb.Append(filtros.Filtro2ID.ToString)
        End If
        If filtros.Filtro3ID > 0 Then
            sb.Append(" and f.filtro3_id = ")
            sb.Append(filtros.Filtro3ID.ToString)
        End If
        If filtros.Filtro4ID > 0 Then
            sb.Append(" and f.filtro4_id = ")
            sb.Append(filtros.Filtro4ID.ToString)
        End If
        If filtros.Filtro5ID > 0 Then
            sb.Append(" and f.filtro5_id = ")
            sb.Append(filtros.Filtro5ID.ToString)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Select for event types 0 and 1, with amounts summed per employee and event for the payroll,
    ''' along with the company's tax table id.
    ''' </summary>
    Private Function CriarSelectCreditoDebito(folhaId As Integer, where As String) As String
        Dim sb As New StringBuilder

        sb.Append("select f.id, f.n_folha, f.nome, f.empresa_id, emp.tributacao_id, e.nome_reduzido as evento, e.tipo, t.total")
        sb.Append(" from (select fi.funcionario_id, fi.evento_id, sum(fi.total) as total from folha_itens fi where fi.folha_id = ")
        sb.Append(folhaId)
        sb.Append(" group by fi.funcionario_id, fi.evento_id) t")
        sb.Append(" inner join funcionarios f on t.funcionario_id = f.id")
        sb.Append(" inner join eventos e on t.evento_id = e.id")
        sb.Append(" inner join empresas emp on f.empresa_id = emp.id")
        sb.Append(where)
        sb.Append(" and e.tipo in (")
        ' Produces the literal list "0, 1".
        sb.Append(String.Join(", ", New String() {CByte(0).ToString(), CByte(1).ToString()}))
        sb.Append(")")
        ' Ordering by name then id keeps each employee's rows together, which the id-change test
        ' in RetornarDados depends on; e.ordem shapes the order in which event columns are first
        ' created.
        sb.Append(" order by f.nome, f.id, e.ordem")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Counterpart select for every other event type, under the same where clause; it returns no
    ''' company or tax id.
    ''' </summary>
    Private Function CriarSelectOutrosEventos(folhaId As Integer, where As String) As String
        Dim sb As New StringBuilder
        sb.Append("select f.id, f.n_folha, f.nome, e.nome_reduzido as evento, e.tipo, t.total")
        sb.Append(" from (select fi.funcionario_id, fi.evento_id, sum(fi.total) as total from folha_itens fi where fi.folha_id = ")
        sb.Append(folhaId.ToString)
        sb.Append(" group by fi.funcionario_id, fi.evento_id) t")
        sb.Append(" inner join eventos e on t.evento_id = e.id")
        sb.Append(" inner join funcionarios f on t.funcionario_id = f.id")
        sb.Append(where)
        sb.Append(" and not e.tipo in (")
        sb.Append(String.Join(", ", New String() {CByte(0).ToString(), CByte(1).ToString()}))
        sb.Append(")")
        sb.Append(" order by f.nome, f.id, e.ordem")

        Return sb.ToString
    End Function

End Class
