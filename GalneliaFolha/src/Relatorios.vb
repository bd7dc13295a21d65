Imports Galnelia.TraducaoPalavras
Imports System.Text

Public Class Relatorios

    ''' <summary>
    ''' Session received at construction. Every report uses it for TraduzPalavra labels, LerConfig
    ''' names and DadosUsuario.ID, and passes it on to each Consultas, Empresas, Usuarios and
    ''' similar helper it creates.
    ''' </summary>
    Private _sessao As Sessao

    ''' <summary>
    ''' Result shape shared by every report: the finished table, a subtitle listing the applied
    ''' filters, and a logo. It is a Structure, so each function fills a local copy and returns it
    ''' by value.
    ''' </summary>
    Structure stuRELATORIO
        Dim DT As DataTable
        Dim Subtitulo As String
        Dim Logo As System.Drawing.Image
    End Structure

    ''' <summary>
    ''' Filter set for the birthday, vacation and medical-exam reports. A zero EmpresaID,
    ''' DepartamentoID or FuncaoID means no filter, and FiltroNID is applied only when greater than
    ''' zero. Nome and NFolha must not be Nothing, because the reports call Trim on them.
    ''' </summary>
    Public Class DadosPessoas
        Public Property Nome As String
        Public Property NFolha As String
        Public Property DataInicialAdmissao As Date
        Public Property DataFinalAdmissao As Date
        Public Property EmpresaID As Integer
        Public Property FuncaoID As Integer
        Public Property DepartamentoID As Integer
        Public Property Filtro1ID As Integer
        Public Property Filtro2ID As Integer
        Public Property Filtro3ID As Integer
        Public Property Filtro4ID As Integer
        Public Property Filtro5ID As Integer
        ''' <summary>
        ''' Expected as day/month text such as "05/03": the reports read the day from characters 0–1
        ''' and the month from characters 3–4. The range is applied only when both strings are
        ''' non-empty.
        ''' </summary>
        Public Property DataInicialAniversario As String
        Public Property DataFinalAniversario As String
        Public Property OrdenadoPor As Integer
        Public Property OrdemDecrescente As Boolean
        ''' <summary>
        ''' Cut-off date: vacation rows with data2 and exam rows with data on or before it are
        ''' included. The birthday report does not read it.
        ''' </summary>
        Public Property Vencimento As Date
    End Class

    ''' <summary>
    ''' Only stores the session; no query runs until a report function is called.
    ''' </summary>
    Public Sub New(ByVal DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Lists each employee of one payroll with the net amount to pay. valor is the non-debit total
    ''' minus the debit total, and saldo is the credit-only total minus the debit total; both are
    ''' then reduced by the employee's taxes from Calculos. Example: credits 1200 plus a 300
    ''' benefit, debits 200, taxes 100 give valor 1500−200−100 = 1200 and saldo 1200−200−100 = 900.
    ''' Filtros is inserted verbatim into the WHERE clause, so it must be empty or begin with " and
    ''' ".
    ''' </summary>
    Public Function RelacaoPagamentos(ByVal FolhaID As Integer, ByVal FuncionarioID As Integer, ByVal Filtros As String, ByVal AgrupadoTipoPagto As Boolean) As stuRELATORIO
        Dim RET As New stuRELATORIO, DT As DataTable
        Dim Subtitulo As New StringBuilder, Cons As New Consultas(_sessao), CMD As New StringBuilder, DTFunc As DataTable
        Dim DAFunc As New Empresas(_sessao, False), FUNC As New Funcionarios(_sessao), FOL As New Folha(_sessao)
        ' EmpresaID starts at 1 so the logo lookup has a company when the query returns no rows.
        Dim EmpresaID As Integer = 1, IDs As String, Calc As New Calculos(_sessao), dblValorTributacoes As Double
        Dim DescDinheiro As String = _sessao.TraduzPalavra("Dinheiro", False, False), DescCheque As String = _sessao.TraduzPalavra("Cheque", False, False)
        Dim DescDeposito As String = _sessao.TraduzPalavra("Depósito", False, False), DescOutro As String = _sessao.TraduzPalavra("Outros", False, False)

        CMD.Append("select f.nome, f.empresa_id,")
        ' The CASE expressions turn a missing subtotal (employee with no matching items) into 0,
        ' so the subtraction never yields NULL.
        CMD.Append(" case when t.total is null then 0 else t.total end - case when d.total is null then 0 else d.total end as valor,")
        CMD.Append(" case when c.total is null then 0 else c.total end - case when d.total is null then 0 else d.total end as saldo,")
        CMD.Append(" f.especie_pagto, b.descricao as banco, f.agencia, f.agencia_digito, f.n_conta_corrente, f.conta_corrente_digito, f.id")
        CMD.Append(" from funcionarios f")

        ' Subtotal t: sum of every item in this payroll whose event type is not debit, so credits,
        ' benefits and any other non-debit type all count toward valor.
        CMD.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo <> ")
        CMD.Append(CByte(TipoEvento.Debito).ToString())
        CMD.Append(" and fi.folha_id = ")
        CMD.Append(FolhaID.ToString())
        CMD.Append(" and fi.total is not null group by fi.funcionario_id) t on t.funcionario_id = f.id")

        ' Subtotal d: the debit items of the same payroll, subtracted from both valor and saldo.
        CMD.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo = ")
        CMD.Append(CByte(TipoEvento.Debito).ToString())
        CMD.Append(" and fi.folha_id = ")
        CMD.Append(FolhaID.ToString())
        CMD.Append(" and fi.total is not null group by fi.funcionario_id) d on d.funcionario_id = f.id")

        ' Subtotal c: credit items only. It feeds saldo, which therefore leaves out the benefit
        ' and other non-debit types that valor includes.
        CMD.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo = ")
        CMD.Append(CByte(TipoEvento.Credito).ToString())
        CMD.Append(" and fi.folha_id = ")
        CMD.Append(FolhaID.ToString())
        CMD.Append(" and fi.total is not null group by fi.funcionario_id) c on c.funcionario_id = f.id")

        CMD.Append(" left join bancos b on f.banco_id = b.id")
        ' Hidden employees are excluded. BooleanSQL renders False in the literal form the database
        ' expects.
        CMD.Append(" where f.invisivel = ")
        CMD.Append(Cons.BooleanSQL(False))
        CMD.Append(Filtros)

        ' With a specific employee only that id is queried. Otherwise the list comes from the
        ' employees present in the payroll and is appended right after "in", so it must already be
        ' a parenthesised list. When that list is empty, the query is limited to id 0 instead of
        ' being left unrestricted, so an empty payroll does not list every employee.
        If FuncionarioID > 0 Then
            CMD.Append(" and f.id = ")
            CMD.Append(FuncionarioID)
        Else
            IDs = FOL.RetornaIDsFuncionariosFolha(FolhaID)

            If Not String.IsNullOrEmpty(IDs) Then
                CMD.Append(" and f.id in ")
                CMD.Append(IDs)
            Else
                CMD.Append(" and f.id = 0")
            End If
        End If

        ' Grouping puts the payment kind first. The later in-memory re-sort replaces this order
        ' when rows exist.
        CMD.Append(" order by")
        If AgrupadoTipoPagto Then
            CMD.Append(" f.especie_pagto,")
        End If
        CMD.Append(" f.nome")

        DT = Cons.RetornaTabela(CMD.ToString, 0, False)
        ' The loop below writes into valor and saldo and reads banco, which may be DBNull, so
        ' these column settings are relaxed before any row is touched.
        DT.Columns("banco").AllowDBNull = True
        DT.Columns("valor").ReadOnly = False
        DT.Columns("saldo").ReadOnly = False
        ' formapagto holds the full payment text, with account details for deposits.
        ' especie_pagto_descricao is the shorter grouping key used for the re-sort.
        DT.Columns.Add("formapagto", GetType(System.String))
        DT.Columns.Add("especie_pagto_descricao", GetType(System.String))

        For Each DR As DataRow In DT.Rows
            ' The query returns one row per employee, so Calculos is called once per employee for
            ' the tax total of this payroll.
            dblValorTributacoes = Calc.RetornaTotalTributacoesFuncionario(FolhaID, CInt(DR("id")))
            ' The database value is unboxed as Decimal and then converted, so the tax total (a
            ' Double) can be subtracted.
            DR("saldo") = Convert.ToDouble(CDec(DR("saldo"))) - dblValorTributacoes
            DR("valor") = Convert.ToDouble(CDec(DR("valor"))) - dblValorTributacoes

            ' Payment kinds not listed in the cases leave both new columns empty.
            Select Case CByte(DR("especie_pagto"))
                Case TipoFormaPagto.Dinheiro
                    DR("formapagto") = DescDinheiro
                    DR("especie_pagto_descricao") = DescDinheiro
                Case TipoFormaPagto.Cheque
                    DR("formapagto") = DescCheque
                    DR("especie_pagto_descricao") = DescCheque
                Case TipoFormaPagto.Deposito
                    ' IDs is reused here as a scratch string for the deposit text.
                    IDs = DescDeposito
                    If DR("banco") IsNot DBNull.Value Then IDs &= " " & DR("banco").ToString
                    ' Agency and account are appended only when both number and check digit are
                    ' present. Example: bank "Banco A", agency 123 digit 4, account 5678 digit 9
                    ' give "Depósito Banco A 123-4 5678-9" (with the translated word for deposit).
                    If DR("agencia") IsNot DBNull.Value And DR("agencia_digito") IsNot DBNull.Value Then IDs &= " " & DR("agencia").ToString & "-" & DR("agencia_digito").ToString
                    If DR("n_conta_corrente") IsNot DBNull.Value And DR("conta_corrente_digito") IsNot DBNull.Value Then IDs &= " " & DR("n_conta_corrente").ToString & "-" & DR("conta_corrente_digito").ToString
                    DR("formapagto") = IDs
                    ' The grouping key carries the bank name only, so deposit rows group per bank.
                    ' A DBNull bank yields "Depósito - ".
                    DR("especie_pagto_descricao") = DescDeposito & " - " & DR("banco").ToString
                Case TipoFormaPagto.Outro
                    DR("formapagto") = DescOutro
                    DR("especie_pagto_descricao") = DescOutro
            End Select
        Next

        ' The grouped sort uses the text key rather than the numeric code, so deposit rows split
        ' by bank. ToTable returns a new sorted table that replaces DT, and the logo company comes
        ' from its first row.
        If DT.Rows.Count > 0 Then

            If AgrupadoTipoPagto Then
                DT.DefaultView.Sort = " especie_pagto_descricao, nome "
                DT = DT.DefaultView.ToTable
            End If

            EmpresaID = DT.Rows(0)("empresa_id")
        End If

        ' These columns are needed by the payment-text loop, so they can only be dropped after it.
        ' The returned table keeps nome, valor, saldo, especie_pagto, id and the two text columns.
        DT.Columns.Remove("empresa_id")
        DT.Columns.Remove("banco")
        DT.Columns.Remove("agencia")
        DT.Columns.Remove("agencia_digito")
        DT.Columns.Remove("n_conta_corrente")
        DT.Columns.Remove("conta_corrente_digito")

        ' Subtitle reads "Folha: <description>. ", followed by "Funcionário: <name>. " when one
        ' employee was requested.
        Subtitulo.Append(_sessao.TraduzPalavra("Folha", False, False))
        Subtitulo.Append(": ")
        Subtitulo.Append(FOL.RetornaDescricao(FolhaID))
        Subtitulo.Append(". ")

        If FuncionarioID > 0 Then
            Subtitulo.Append(_sessao.TraduzPalavra("Funcionário", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(FUNC.RetornaNome(FuncionarioID))
            Subtitulo.Append(". ")
        End If

        RET.DT = DT
        ' Logo of the first listed employee's company, or of company 1 when no row came back.
        RET.Logo = DAFunc.RetornaLogo(EmpresaID)
        RET.Subtitulo = Subtitulo.ToString

        Return RET
    End Function

    ''' <summary>
    ''' Builds payslip-style receipt rows: one row per payroll item, each carrying its employee's
    ''' company data, payment text, receipt sentence and footer totals. Synthetic tax rows are then
    ''' appended per employee, and the table is re-sorted so each employee's items stay together.
    ''' Filtros must not be Nothing, since its Length is read, and is inserted verbatim into the
    ''' WHERE clause.
    ''' </summary>
    Public Function ReciboDetalhado(ByVal FolhaID As Integer, ByVal Filtros As String, Optional ByVal FuncionarioID As Integer = 0) As stuRELATORIO

        Dim Cons As New Consultas(_sessao), CMD As New StringBuilder, DescDinheiro As String = _sessao.TraduzPalavra("Dinheiro", False, False)
        Dim DescCheque As String = _sessao.TraduzPalavra("Cheque", False, False), DescDeposito As String = _sessao.TraduzPalavra("Depósito", False, False)
        Dim DescOutro As String = _sessao.TraduzPalavra("Outros", False, False), DescCredito As String = _sessao.TraduzPalavra("Crédito", False, False)
        Dim DescDebito As String = _sessao.TraduzPalavra("Débito", False, False), DescBeneficio As String = _sessao.TraduzPalavra("Benefício", False, False)
        Dim DescAdiantamento As String = _sessao.TraduzPalavra("Adiantamento de Despesas", False, False), DescTributos As String = _sessao.TraduzPalavra("Tributos", False, False)
        Dim Calc As New Calculos(_sessao), FuncID As Integer = 0, DR As DataRow, DataPagto As Date = Now.Date
        Dim EventosTemp As List(Of DataRow), SQL As String, RET As stuRELATORIO

        ' The outer select wraps the item query so total_saldo can use the computed totals:
        ' credits − debits − taxes. Example: 2000 − 300 − 150 = 1550. Benefit, advance and other
        ' totals are reported but do not enter the saldo.
        CMD.Append("select t.*, (t.total_creditos - t.total_debitos - t.total_tributos) as total_saldo from (")

        CMD.Append("select ")
        CMD.Append("	f.id as FuncID, f.nome as FuncNome, emp.nome as EmpresaNome, emp.cnpj as EmpresaCNPJ, emp.endereco as EmpEndereco, ")
        CMD.Append("   emp.bairro as EmpBairro, emp.uf as EmpEstado, emp.cidade as EmpCidade, emp.id as EmpresaID, ")
        ' tipo_evento_enum keeps the raw event type for sorting and for the label lookup below.
        CMD.Append("	e.tipo as tipo_evento_enum, fi.funcionario_id, fi.id, fi.data, e.descricao as evento, fi.obs, fi.total, ")
        CMD.Append("	case when xcred.total is null then 0 else xCred.total end as total_creditos, e.ordem, ")
        ' Benefit, advance and other totals are left NULL when absent, while credits, debits and
        ' taxes are turned into 0 because they feed total_saldo.
        CMD.Append("	case when xDeb.total is null then 0 else xDeb.total end as total_debitos, xBen.total as total_beneficios, xAdiant.total as total_adiantamentos, xOutro.total as total_outros, ")
        CMD.Append("	case when xTrib.total is null then 0 else xTrib.total end as total_tributos, ")
        CMD.Append("	f.especie_pagto, b.descricao as NomeBanco, f.agencia, f.agencia_digito, f.n_conta_corrente, f.conta_corrente_digito ")
        CMD.Append("from")
        CMD.Append("	folha_itens fi ")
        CMD.Append("inner join ")
        CMD.Append("	funcionarios f on f.id = fi.funcionario_id ")
        CMD.Append("inner join ")
        CMD.Append("	empresas emp on emp.id = f.empresa_id ")
        CMD.Append("inner join ")
        CMD.Append("	eventos e on fi.evento_id = e.id ")
        CMD.Append("inner join ")
        ' Inner join with the distinct employees that have items in this payroll.
        CMD.Append("   (select funcionario_id from folha_itens where folha_id = @folha_id group by funcionario_id) x on x.funcionario_id = fi.funcionario_id ")
        CMD.Append("left join ")
        CMD.Append("   bancos b on b.id = f.banco_id ")

        ' Totais para o rodapé do recibo
        CMD.Append("left join")
        ' Each left-joined subquery sums one event type per employee for this payroll and joins on
        ' the item's employee, so every item row of an employee repeats the same footer totals.
        CMD.Append("	(select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append("    inner join eventos e on fi.evento_id = e.id where fi.total is not null and e.tipo = ")
        CMD.Append(CByte(TipoEvento.Credito).ToString())
        CMD.Append("    and fi.folha_id = @folha_id group by fi.funcionario_id) xCred on xCred.funcionario_id = fi.funcionario_id ")

        CMD.Append("left join ")
        CMD.Append("	(select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append("    inner join eventos e on fi.evento_id = e.id where fi.total is not null and e.tipo = ")
        CMD.Append(CByte(TipoEvento.Debito).ToString())
        CMD.Append("    and fi.folha_id = @folha_id group by fi.funcionario_id) xDeb on xDeb.funcionario_id = fi.funcionario_id ")

        CMD.Append("left join ")
        CMD.Append("	(select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append("    inner join eventos e on fi.evento_id = e.id where fi.total is not null and e.tipo = ")
        CMD.Append(CByte(TipoEvento.Beneficio).ToString())
        CMD.Append("    and fi.folha_id = @folha_id group by fi.funcionario_id) xBen on xBen.funcionario_id = fi.funcionario_id ")

        CMD.Append("left join ")
        CMD.Append("	(select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append("    inner join eventos e on fi.evento_id = e.id where fi.total is not null and e.tipo = ")
        CMD.Append(CByte(TipoEvento.AdiantamentoDespesas).ToString())
        CMD.Append("    and fi.folha_id = @folha_id group by fi.funcionario_id) xAdiant on xAdiant.funcionario_id = fi.funcionario_id ")

        CMD.Append("left join ")
        CMD.Append("	(select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append("    inner join eventos e on fi.evento_id = e.id where fi.total is not null and e.tipo = ")
        CMD.Append(CByte(TipoEvento.Outros).ToString())
        CMD.Append("    and fi.folha_id = @folha_id group by fi.funcionario_id) xOutro on xOutro.funcionario_id = fi.funcionario_id ")

        CMD.Append("left join ")
        ' Taxes come from folha_tributos_func rather than folha_itens, summed per employee for the
        ' same payroll.
        CMD.Append("	(select c.funcionario_id, sum(c.total) as total from folha_tributos_func c ")
        CMD.Append("    where c.total is not null and c.folha_id = @folha_id group by c.funcionario_id) xTrib on xTrib.funcionario_id = fi.funcionario_id ")

        ' Condições
        CMD.Append("where ")
        CMD.Append("	fi.folha_id = @folha_id and f.invisivel = ")
        CMD.Append(New Consultas(_sessao).BooleanSQL(False))

        If Filtros.Length > 0 Then CMD.Append(Filtros)

        ' An optional employee id narrows the receipt to one person.
        If FuncionarioID > 0 Then
            CMD.Append(" and f.id = ")
            CMD.Append(FuncionarioID)
        End If

        ' Closes the derived table t, so total_saldo above can refer to its column aliases.
        CMD.Append(" ) t ")


        CMD.Append("order by ")
        ' This key (employee, event type, ordem) is applied again in memory once the tax rows have
        ' been appended.
        CMD.Append("	t.funcionario_id, t.tipo_evento_enum, ordem")

        ' @folha_id is a text placeholder. Every occurrence is replaced by the payroll id as a
        ' literal before the query runs.
        SQL = CMD.ToString.Replace("@folha_id", FolhaID.ToString)
        RET = New stuRELATORIO
        RET.DT = New Consultas(_sessao).RetornaTabela(SQL, 0, False)

        With RET.DT

            ' The columns added here are filled for every row in the loop below.
            .Columns.Add("FolhaPagtoExtenso", GetType(System.String))
            .Columns.Add("forma_pagto", GetType(System.String))
            .Columns.Add("texto", GetType(System.String))
            .Columns.Add("tipo_evento", GetType(System.String))
            .Columns.Add("EmpresaEndereco", GetType(System.String))
            .Columns.Add("FolhaDesc", GetType(System.String))
            .Columns("total_saldo").ReadOnly = False

            ' The payroll header is read once and reused for every row. The payroll must exist,
            ' because Rows(0) is read unconditionally.
            Dim DtFolha As DataTable = New Consultas(_sessao).RetornaTabela("select data_pagamento, periodo_inicio, periodo_fim, descricao from folha where id = " & FolhaID, 0, False)

            ' A missing payment date is replaced by today in this in-memory table only, so the
            ' date written out in words always has a value.
            If DtFolha.Rows(0)("data_pagamento") Is DBNull.Value Then
                DtFolha.Rows(0)("data_pagamento") = Now.Date
            End If

            For Each DR In .Rows
                DR("total_saldo") = CDbl(AcertaSeparador(DR("total_saldo")))

                ' Event types not listed here leave tipo_evento empty.
                Select Case CByte(DR("tipo_evento_enum"))
                    Case Enumerados.TipoEvento.Credito
                        DR("tipo_evento") = DescCredito
                    Case Enumerados.TipoEvento.Debito
                        DR("tipo_evento") = DescDebito
                    Case Enumerados.TipoEvento.Beneficio
                        DR("tipo_evento") = DescBeneficio
                    Case Enumerados.TipoEvento.AdiantamentoDespesas
                        DR("tipo_evento") = DescAdiantamento
                    Case Enumerados.TipoEvento.Outros
                        DR("tipo_evento") = DescOutro
                End Select

                ' Same payment text as the payment list, built with AndAlso. Example: "Depósito
                ' <bank> <agency>-<digit> <account>-<digit>".
                Select Case CByte(DR("especie_pagto"))
                    Case TipoFormaPagto.Dinheiro
                        DR("forma_pagto") = DescDinheiro
                    Case TipoFormaPagto.Cheque
                        DR("forma_pagto") = DescCheque
                    Case TipoFormaPagto.Deposito
                        SQL = DescDeposito
                        If DR("NomeBanco") IsNot DBNull.Value Then SQL &= " " & DR("NomeBanco").ToString
                        If DR("agencia") IsNot DBNull.Value AndAlso DR("agencia_digito") IsNot DBNull.Value Then SQL &= " " & DR("agencia").ToString & "-" & DR("agencia_digito").ToString
                        If DR("n_conta_corrente") IsNot DBNull.Value AndAlso DR("conta_corrente_digito") IsNot DBNull.Value Then SQL &= " " & DR("n_conta_corrente").ToString & "-" & DR("conta_corrente_digito").ToString
                        DR("forma_pagto") = SQL
                    Case TipoFormaPagto.Outro
                        DR("forma_pagto") = DescOutro
                End Select

                ' The column was added as "FolhaDesc". DataTable column lookup ignores case, so
                ' "folhadesc" finds it.
                DR("folhadesc") = DtFolha.Rows(0)("descricao").ToString

                SQL = ""

                If DR("EmpCidade").ToString IsNot DBNull.Value Then
                    SQL = DR("EmpCidade").ToString
                End If

                ' Builds "<city>, <day> de <month name> de <year>." from the payroll's first
                ' column (data_pagamento). The month name comes from the current culture through
                ' the "MMMM" format, and "de" goes through translation.
                DR("FolhaPagtoExtenso") = String.Format(SQL & ", {0} " & _sessao.TraduzPalavra("de", False, False) & " {1} " & _sessao.TraduzPalavra("de", False, False) & " {2}.", CDate(DtFolha.Rows(0)(0)).Day, CDate(DtFolha.Rows(0)(0)).ToString("MMMM"), CDate(DtFolha.Rows(0)(0)).Year)

                ' Joins street, district, city and state with " - ", skipping null parts, and the
                ' EndsWith checks prevent a doubled separator. Example: street "E", district null,
                ' city "C", state "UF" give "E - C - UF".
                SQL = ""
                If DR("EmpEndereco") IsNot DBNull.Value Then
                    SQL &= DR("EmpEndereco").ToString
                End If
                If DR("EmpBairro") IsNot DBNull.Value Then
                    If SQL.Length > 0 AndAlso Not SQL.EndsWith(" - ") Then SQL &= " - "
                    SQL &= DR("EmpBairro").ToString
                End If
                If DR("EmpCidade") IsNot DBNull.Value Then
                    If Not SQL.EndsWith(" - ") Then SQL &= " - "
                    SQL &= DR("EmpCidade").ToString
                End If
                If DR("EmpEstado") IsNot DBNull.Value Then
                    If Not SQL.EndsWith(" - ") Then SQL &= " - "
                    SQL &= DR("EmpEstado").ToString
                End If
                DR("EmpresaEndereco") = SQL


                ' Receipt sentence naming the company and its CNPJ and the payroll period from
                ' periodo_inicio to periodo_fim, both as dd/MM/yyyy, each fixed phrase translated
                ' separately.
                DR("texto") = String.Format(_sessao.TraduzPalavra("Recebi de", False, False) & " {0}, " & _sessao.TraduzPalavra("CNPJ", False, False) & " {1} " & _sessao.TraduzPalavra("a importância abaixo discriminada, referente ao período de", False, False) & " {2} " & _sessao.TraduzPalavra("até", False, False) & " {3}", _
                    DR("EmpresaNome"), DR("EmpresaCNPJ"), CDate(DtFolha.Rows(0)("periodo_inicio")).ToString("dd/MM/yyyy"), CDate(DtFolha.Rows(0)("periodo_fim")).ToString("dd/MM/yyyy") & ".")

            Next

        End With

        ' The payroll's period end becomes the date of the synthetic tax rows. It stays today if
        ' the payroll row is not found.
        Using DT As DataTable = Cons.RetornaTabela("select periodo_fim from folha where id = " & FolhaID, 0, False)
            If DT.Rows.Count > 0 Then DataPagto = CDate(DT.Rows(0)("periodo_fim"))
        End Using

        ' New tax rows are collected here and added only after the loop, because adding rows to
        ' RET.DT.Rows while For Each walks it would break the enumeration.
        EventosTemp = New List(Of DataRow)

        For Each DR In RET.DT.Rows
            ' Rows arrive sorted by employee, so a change in funcionario_id marks each employee's
            ' first row, and taxes are fetched once per employee. FuncID starts at 0.
            If FuncID <> CInt(DR("funcionario_id")) Then
                FuncID = CInt(DR("funcionario_id"))

                ' ********************************************************************************************************************************************************
                ' Buscando o Total Individualizado para cada Tributação do Funcionário
                ' ********************************************************************************************************************************************************

                For Each DR3 As DataRow In Calc.RetornaCalculosTributacoesFuncionario(FolhaID, FuncID).Rows
                    ' Taxes with a zero total produce no receipt line.
                    If CDec(DR3("total")) <> 0 Then

                        Dim novo As DataRow = RET.DT.NewRow

                        ' Every column is copied from the employee's current item row, so company,
                        ' payment, totals and receipt texts carry over. Only the fields set below
                        ' are changed for the tax line.
                        For I As Integer = 0 To RET.DT.Columns.Count - 1
                            novo(I) = DR(I)
                        Next

                        novo("tipo_evento") = DescTributos
                        novo("data") = DataPagto
                        ' 255, the largest Byte value, sorts the tax rows after the real event
                        ' types in the final sort by tipo_evento_enum.
                        novo("tipo_evento_enum") = 255
                        novo("evento") = DR3("tributacao")
                        novo("total") = DR3("total")

                        EventosTemp.Add(novo)
                    End If
                Next
            End If
        Next

        For Each NewRow In EventosTemp
            RET.DT.Rows.Add(NewRow)
        Next

        RET.DT.Columns("NomeBanco").AllowDBNull = True

        ' Re-applies the SQL order so the appended tax rows fall inside their employee's block.
        ' ToTable replaces RET.DT with the sorted copy.
        RET.DT.DefaultView.Sort = "funcionario_id, tipo_evento_enum, ordem"
        RET.DT = RET.DT.DefaultView.ToTable
        ' The logo comes from the first row's company. With no rows, Logo stays Nothing.
        If RET.DT.Rows.Count > 0 Then RET.Logo = (New Empresas(_sessao, False)).RetornaLogo(CInt(RET.DT.Rows(0)("EmpresaID")))

        Return RET
    End Function

    ''' <summary>
    ''' For one payroll, lists each employee's net over a chosen set of events only: selected
    ''' non-debit items minus selected debit items. Only employees with a positive net appear.
    ''' Example: selected credit 500 plus benefit 100 and debit 150 give 450; with debit 700 the net
    ''' is −100 and the employee is left out. Each active filter adds both a WHERE condition and a
    ''' subtitle segment, in the same order.
    ''' </summary>
    Public Function EventosPorFolha(ByVal FolhaID As Integer, ByVal Eventos() As String, ByVal EmpresaID As Integer, ByVal TipoContrato As TipoContrato?, ByVal FuncaoID As Integer, ByVal DepartamentoID As Integer, ByVal Filtro1ID As Integer, ByVal Filtro2ID As Integer, ByVal Filtro3ID As Integer, ByVal Filtro4ID As Integer, ByVal Filtro5ID As Integer) As stuRELATORIO

        Dim RET As New stuRELATORIO, DT As DataTable
        Dim Subtitulo As New StringBuilder, Cons As New Consultas(_sessao), CMD As New StringBuilder
        Dim ds As New Empresas(_sessao, False), FOL As New Folha(_sessao), FUN As New Funcoes(_sessao)
        Dim DFunc As New Departamentos(_sessao), EF1 As New Filtro1(_sessao), EF2 As New Filtro2(_sessao)
        Dim EF3 As New Filtro3(_sessao), EF4 As New Filtro4(_sessao), EF5 As New Filtro5(_sessao), EUSR As New Usuarios(_sessao)
        ' Each event id string is trimmed, parsed as a Long with the invariant culture, rendered
        ' back and joined in parentheses. Example: {" 12", "7 "} becomes "(12, 7)". A non-numeric
        ' entry throws before any query is built.
        Dim RestEmp As String, EventosQuery As String = "(" + String.Join(", ", Array.ConvertAll(Eventos, Function(ev) Long.Parse(ev.Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))) + ")"
        Dim DescDinheiro As String = _sessao.TraduzPalavra("Dinheiro", False, False), DescCheque As String = _sessao.TraduzPalavra("Cheque", False, False)
        Dim DescDeposito As String = _sessao.TraduzPalavra("Depósito", False, False), DescOutro As String = _sessao.TraduzPalavra("Outros", False, False), IDs As String

        ' The subtitle starts with the payroll description. Every active filter below appends
        ' "<label>: <value>. ".
        Subtitulo.Append(_sessao.TraduzPalavra("Folha", False, False))
        Subtitulo.Append(": ")
        Subtitulo.Append(FOL.RetornaDescricao(FolhaID))
        Subtitulo.Append(".")

        CMD.Append("select f.nome, f.empresa_id,")
        CMD.Append(" case when t.total is null then 0 else t.total end - case when d.total is null then 0 else d.total end as valor,")
        CMD.Append(" f.especie_pagto, b.descricao as banco, f.agencia, f.agencia_digito, f.n_conta_corrente, f.conta_corrente_digito")
        CMD.Append(" from funcionarios f")

        CMD.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo <> ")
        CMD.Append(CByte(TipoEvento.Debito).ToString())
        CMD.Append(" and e.id in ")
        CMD.Append(EventosQuery)
        CMD.Append(" and fi.folha_id = ")
        CMD.Append(FolhaID.ToString())
        CMD.Append(" and fi.total is not null group by fi.funcionario_id) t on t.funcionario_id = f.id")

        CMD.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        CMD.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo = ")
        CMD.Append(CByte(TipoEvento.Debito).ToString())
        CMD.Append(" and e.id in ")
        CMD.Append(EventosQuery)
        CMD.Append(" and fi.folha_id = ")
        CMD.Append(FolhaID.ToString())
        CMD.Append(" and fi.total is not null group by fi.funcionario_id) d on d.funcionario_id = f.id")

        CMD.Append(" left join bancos b on f.banco_id = b.id")
        CMD.Append(" where f.invisivel = ")
        CMD.Append(Cons.BooleanSQL(False))

        ' An explicit company both filters and labels the report. Otherwise the user's company
        ' restriction list, when non-empty, is appended after "in" and is therefore expected in
        ' parenthesised form.
        If EmpresaID > 0 Then
            Subtitulo.Append(_sessao.TraduzPalavra("Empresa", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(ds.RetornaNome(EmpresaID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.empresa_id = ")
            CMD.Append(EmpresaID.ToString)
        Else
            RestEmp = EUSR.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)

            If Not String.IsNullOrEmpty(RestEmp) Then
                CMD.Append(" and f.empresa_id in ")
                CMD.Append(RestEmp)
            End If
        End If

        ' A null TipoContrato means no filter. Any value other than Horista is labelled Mensalista
        ' in the subtitle, while the query compares the actual byte value.
        If TipoContrato.HasValue Then
            Subtitulo.Append(_sessao.TraduzPalavra("Tipo Contrato", False, False))
            Subtitulo.Append(": ")

            If CByte(TipoContrato) = CByte(Enumerados.TipoContrato.Horista) Then
                Subtitulo.Append(_sessao.TraduzPalavra("Horista", False, False))
            Else
                Subtitulo.Append(_sessao.TraduzPalavra("Mensalista", False, False))
            End If

            Subtitulo.Append(". ")

            CMD.Append(" and f.tipo_contrato = ")
            CMD.Append(CByte(TipoContrato).ToString)
        End If

        If FuncaoID > 0 Then
            Subtitulo.Append(_sessao.TraduzPalavra("Função", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(FUN.RetornaDescricao(FuncaoID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.funcao_id = ")
            CMD.Append(FuncaoID.ToString)
        End If

        ' Same pattern as company: an explicit department, or else the user's department
        ' restrictions.
        If DepartamentoID > 0 Then
            Subtitulo.Append(_sessao.TraduzPalavra("Departamento", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(DFunc.RetornaDescricao(DepartamentoID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.departamento_id = ")
            CMD.Append(DepartamentoID.ToString)
        Else
            RestEmp = EUSR.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)

            If Not String.IsNullOrEmpty(RestEmp) Then
                CMD.Append(" and f.departamento_id in ")
                CMD.Append(RestEmp)
            End If
        End If

        ' The five extra filters take their subtitle label from configuration keys Nome_Filtro1 to
        ' Nome_Filtro5.
        If Filtro1ID > 0 Then
            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro1"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF1.RetornaDescricao(Filtro1ID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.filtro1_id = ")
            CMD.Append(Filtro1ID.ToString)
        End If

        If Filtro2ID > 0 Then
            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro2"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF2.RetornaDescricao(Filtro2ID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.filtro2_id = ")
            CMD.Append(Filtro2ID.ToString)
        End If

        If Filtro3ID > 0 Then
            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro3"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF3.RetornaDescricao(Filtro3ID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.filtro3_id = ")
            CMD.Append(Filtro3ID.ToString)
        End If

        If Filtro4ID > 0 Then
            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro4"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF4.RetornaDescricao(Filtro4ID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.filtro4_id = ")
            CMD.Append(Filtro4ID.ToString)
        End If

        If Filtro5ID > 0 Then
            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro5"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF5.RetornaDescricao(Filtro5ID))
            Subtitulo.Append(". ")

            CMD.Append(" and f.filtro5_id = ")
            CMD.Append(Filtro5ID.ToString)
        End If

        ' Limits the list to employees present in the payroll. An empty list becomes id 0, so no
        ' employee outside the payroll is listed.
        IDs = FOL.RetornaIDsFuncionariosFolha(FolhaID)

        If Not String.IsNullOrEmpty(IDs) Then
            CMD.Append(" and f.id in ")
            CMD.Append(IDs)
        Else
            CMD.Append(" and f.id = 0")
        End If

        ' The net expression is repeated because a select alias cannot be used in WHERE, and only
        ' strictly positive nets are kept.
        CMD.Append(" and case when t.total is null then 0 else t.total end - case when d.total is null then 0 else d.total end > 0")
        CMD.Append(" order by f.especie_pagto, f.nome")

        DT = Cons.RetornaTabela(CMD.ToString, 0, False)
        DT.Columns("banco").AllowDBNull = True
        DT.Columns.Add("formapagto", GetType(System.String))
        DT.Columns.Add("especie_pagto_descricao", GetType(System.String))

        For Each DR As DataRow In DT.Rows

            Select Case CByte(DR("especie_pagto"))
                Case TipoFormaPagto.Dinheiro
                    DR("formapagto") = DescDinheiro
                    DR("especie_pagto_descricao") = DescDinheiro
                Case TipoFormaPagto.Cheque
                    DR("formapagto") = DescCheque
                    DR("especie_pagto_descricao") = DescCheque
                Case TipoFormaPagto.Deposito
                    IDs = DescDeposito
                    If DR("banco") IsNot DBNull.Value Then IDs &= " " & DR("banco").ToString
                    If DR("agencia") IsNot DBNull.Value And DR("agencia_digito") IsNot DBNull.Value Then IDs &= " " & DR("agencia").ToString & "-" & DR("agencia_digito").ToString
                    If DR("n_conta_corrente") IsNot DBNull.Value And DR("conta_corrente_digito") IsNot DBNull.Value Then IDs &= " " & DR("n_conta_corrente").ToString & "-" & DR("conta_corrente_digito").ToString
                    DR("formapagto") = IDs
                    DR("especie_pagto_descricao") = DescDeposito & " - " & DR("banco").ToString
                Case TipoFormaPagto.Outro
                    DR("formapagto") = DescOutro
                    DR("especie_pagto_descricao") = DescOutro
            End Select
        Next

        ' Unlike the payment list, this re-sort by payment description is unconditional. EmpresaID
        ' is overwritten with the first row's company. With no rows, the logo uses the EmpresaID
        ' argument as passed.
        If DT.Rows.Count > 0 Then
            DT.DefaultView.Sort = " especie_pagto_descricao, nome "
            DT = DT.DefaultView.ToTable
            EmpresaID = DT.Rows(0)("empresa_id")
        End If

        ' Account and company helper columns are dropped once the payment texts are built, leaving
        ' nome, valor, especie_pagto and the two text columns.
        DT.Columns.Remove("empresa_id")
        DT.Columns.Remove("banco")
        DT.Columns.Remove("agencia")
        DT.Columns.Remove("agencia_digito")
        DT.Columns.Remove("n_conta_corrente")
        DT.Columns.Remove("conta_corrente_digito")

        RET.DT = DT
        RET.Logo = ds.RetornaLogo(EmpresaID)
        RET.Subtitulo = Subtitulo.ToString

        Return RET

    End Function

    ''' <summary>
    ''' Lists visible employees with position, department, admission and company, filtered and
    ''' sorted by the caller. Nome and NFolha match as prefixes, and each filter also adds a
    ''' subtitle segment.
    ''' </summary>
    Public Function RelListaFuncionarios(ByVal Nome As String, ByVal NFolha As String, ByVal DataInicialAdmissao As Date, ByVal DataFinalAdmissao As Date, ByVal EmpresaID As Integer, ByVal FuncaoID As Integer, ByVal DepartamentoID As Integer, ByVal Filtro1ID As Integer, ByVal Filtro2ID As Integer, ByVal Filtro3ID As Integer, ByVal Filtro4ID As Integer, ByVal Filtro5ID As Integer, ByVal OrdenadoPor As Integer, ByVal OrdemDecrescente As Boolean) As stuRELATORIO

        Dim RET As New stuRELATORIO, Subtitulo As New StringBuilder, SQL As New StringBuilder, Cons As New Consultas(_sessao)
        Dim ds As New Empresas(_sessao, False), User As New Usuarios(_sessao)

        SQL.Append("SELECT f.n_folha, f.n_pis, f.nome, fu.descricao AS funcao, f.admissao, f.empresa_id, d.descricao AS departamento, e.nome AS empresa ")
        SQL.Append("FROM funcionarios f ")
        SQL.Append("INNER JOIN funcoes fu ON fu.id = f.funcao_id ")
        SQL.Append("INNER JOIN departamentos d ON d.id = f.departamento_id ")
        SQL.Append("INNER JOIN empresas e ON e.id = f.empresa_id ")
        SQL.Append("WHERE ")
        SQL.Append("f.invisivel = ")
        SQL.Append(Cons.BooleanSQL(False))

        If Not String.IsNullOrEmpty(Nome) Then
            Subtitulo.Append(_sessao.TraduzPalavra("Funcionário", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(Nome)
            Subtitulo.Append(". ")

            ' Prefix match: the typed text followed by %. Single quotes are doubled so the text
            ' stays inside the SQL string literal.
            SQL.Append(" AND f.nome LIKE '")
            SQL.Append(Nome.Replace("'", "''"))
            SQL.Append("%'")
        End If

        If Not String.IsNullOrEmpty(NFolha) Then
            ' The configured field name, when non-empty, replaces the translated "Nº Folha" label
            ' in the subtitle.
            Dim conf As String = _sessao.LerConfig("CONFIG_Nome_Pessoas_NFolha")

            If conf <> String.Empty Then
                Subtitulo.Append(conf)
            Else
                Subtitulo.Append(_sessao.TraduzPalavra("Nº Folha", False, False))
            End If

            Subtitulo.Append(": ")
            Subtitulo.Append(NFolha)
            Subtitulo.Append(". ")

            SQL.Append(" AND f.n_folha LIKE '")
            SQL.Append(NFolha.Replace("'", "''"))
            SQL.Append("%'")
        End If

        ' Both dates must be set, because an unset Date equals Nothing (Date.MinValue). BETWEEN
        ' includes both ends.
        If DataInicialAdmissao <> Nothing AndAlso DataFinalAdmissao <> Nothing Then
            Subtitulo.Append(_sessao.TraduzPalavra("Admissão", False, False))
            Subtitulo.Append(" ")
            Subtitulo.Append(_sessao.TraduzPalavra("entre", False, False).ToLower)
            Subtitulo.Append(" ")
            Subtitulo.Append(DataInicialAdmissao.ToString("dd/MM/yyyy"))
            Subtitulo.Append(" ")
            Subtitulo.Append(_sessao.TraduzPalavra("e", False, False).ToLower)
            Subtitulo.Append(" ")
            Subtitulo.Append(DataFinalAdmissao.ToString("dd/MM/yyyy"))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.admissao BETWEEN ")
            SQL.Append(Cons.DataSQL(DataInicialAdmissao))
            SQL.Append(" AND ")
            SQL.Append(Cons.DataSQL(DataFinalAdmissao))
        End If

        If EmpresaID > 0 Then
            Subtitulo.Append(_sessao.TraduzPalavra("Empresa", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(ds.RetornaNome(EmpresaID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.empresa_id = ")
            SQL.Append(EmpresaID)

        Else
            ' Without an explicit company, the user's company restriction list applies when
            ' non-empty.
            Dim RestEmp As String = User.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)

            If Not String.IsNullOrEmpty(RestEmp) Then
                SQL.Append(" AND f.empresa_id in ")
                SQL.Append(RestEmp)
            End If
        End If

        If FuncaoID > 0 Then
            Dim EF As New Funcoes(_sessao)

            Subtitulo.Append(_sessao.TraduzPalavra("Função", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF.RetornaDescricao(FuncaoID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.funcao_id = ")
            SQL.Append(FuncaoID)
        End If

        If DepartamentoID > 0 Then
            Dim EF As New Departamentos(_sessao)

            Subtitulo.Append(_sessao.TraduzPalavra("Departamento", False, False))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF.RetornaDescricao(DepartamentoID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.departamento_id = ")
            SQL.Append(DepartamentoID)
        Else
            ' Without an explicit department, the user's department restriction list applies when
            ' non-empty.
            Dim RestDepto As String = User.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)

            If Not String.IsNullOrEmpty(RestDepto) Then
                SQL.Append(" AND f.departamento_id in ")
                SQL.Append(RestDepto)
            End If
        End If

        If Filtro1ID > 0 Then
            Dim EF As New Filtro1(_sessao)

            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro1"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF.RetornaDescricao(Filtro1ID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.filtro1_id = ")
            SQL.Append(Filtro1ID)
        End If

        If Filtro2ID > 0 Then
            Dim EF As New Filtro2(_sessao)

            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro2"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF.RetornaDescricao(Filtro2ID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.filtro2_id = ")
            SQL.Append(Filtro2ID.ToString)
        End If

        If Filtro3ID > 0 Then
            Dim EF As New Filtro3(_sessao)

            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro3"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF.RetornaDescricao(Filtro3ID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.filtro3_id = ")
            SQL.Append(Filtro3ID.ToString)
        End If

        If Filtro4ID > 0 Then
            Dim EF As New Filtro4(_sessao)

            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro4"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF.RetornaDescricao(Filtro4ID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.filtro4_id = ")
            SQL.Append(Filtro4ID.ToString)
        End If

        If Filtro5ID > 0 Then
            Dim EF As New Filtro5(_sessao)

            Subtitulo.Append(_sessao.LerConfig("Nome_Filtro5"))
            Subtitulo.Append(": ")
            Subtitulo.Append(EF.RetornaDescricao(Filtro5ID))
            Subtitulo.Append(". ")

            SQL.Append(" AND f.filtro5_id = ")
            SQL.Append(Filtro5ID.ToString)
        End If

        SQL.Append(" ORDER BY ")
        ' OrdenadoPor maps 0–6 to name, sheet number, PIS, position, department, admission and
        ' company, and OrdemDecrescente picks DESC or ASC.
        Select Case OrdenadoPor
            Case 0 ' "Nome"
                SQL.Append("f.nome")
            Case 1 ' "Nº da Folha"
                SQL.Append("f.n_folha")
            Case 2 ' "Nº do PIS"
                SQL.Append("f.n_pis")
            Case 3 ' "Função"
                SQL.Append("fu.descricao")
            Case 4 ' "Departamento"
                SQL.Append("d.descricao")
            Case 5 ' "Admissão"
                SQL.Append("f.admissao")
            Case 6 ' "Empresa"
                SQL.Append("e.nome")
        End Select

        If OrdemDecrescente Then
            SQL.Append(" DESC")
        Else
            SQL.Append(" ASC")
        End If

        RET.DT = Cons.RetornaTabela(SQL.ToString, 0, False)
        ' The logo comes from the first row's company. With no rows, the EmpresaID argument is
        ' used as passed.
        If RET.DT.Rows.Count > 0 Then
            EmpresaID = RET.DT.Rows(0)("empresa_id")
        End If
        RET.Logo = ds.RetornaLogo(EmpresaID)
        RET.Subtitulo = Subtitulo.ToString

        Return RET

    End Function

    ''' <summary>
    ''' Lists visible employees with a birth date, filtered by DadosPessoas, and adds "dd/MM"
    ''' birthday text and current age. Unlike the other reports, it never fills a subtitle.
    ''' </summary>
    Public Function RelatorioAniversariantes(ByVal dadosPessoas As DadosPessoas) As stuRELATORIO

        Dim cons As New Consultas(_sessao)
        Dim USR As New Usuarios(_sessao)
        Dim EMPR As New Empresas(_sessao, False)
        Dim sql As New StringBuilder
        Dim sql1 As New StringBuilder
        Dim DT As DataTable
        Dim REL As New stuRELATORIO
        Dim dataNasc As Date
        Dim idade As Integer
        Dim EmpresaID As Integer

        sql1.Clear()

        ' No wildcard is added here, so NFolha matches only as typed, unless the caller includes
        ' LIKE wildcards.
        If dadosPessoas.NFolha.Trim <> String.Empty Then
            sql1.Append(" and f.n_folha like '")
            sql1.Append(dadosPessoas.NFolha.Trim.Replace("'", "''"))
            sql1.Append("'")
        End If

        If dadosPessoas.Nome.Trim <> String.Empty Then
            ' Case-insensitive prefix match on the name, upper-casing both sides in SQL.
            sql1.Append(" and ucase(f.nome) like ucase('")
            sql1.Append(dadosPessoas.Nome.Trim.Replace("'", "''"))
            sql1.Append("%')")
        End If

        If dadosPessoas.EmpresaID <> 0 Then
            sql1.Append(" AND f.empresa_id = ")
            sql1.Append(dadosPessoas.EmpresaID)
        End If

        If dadosPessoas.DepartamentoID <> 0 Then
            sql1.Append(" AND f.departamento_id = ")
            sql1.Append(dadosPessoas.DepartamentoID)
        End If

        If dadosPessoas.FuncaoID <> 0 Then
            sql1.Append(" AND f.funcao_id = ")
            sql1.Append(dadosPessoas.FuncaoID)
        End If


        ''''''''Filtros adicionais''''''''

        If dadosPessoas.Filtro1ID > 0 Then
            sql1.Append(" and f.filtro1_id = ")
            sql1.Append(dadosPessoas.Filtro1ID)
        End If
        If dadosPessoas.Filtro2ID > 0 Then
            sql1.Append(" and f.filtro2_id = ")
            sql1.Append(dadosPessoas.Filtro2ID)
        End If
        If dadosPessoas.Filtro3ID > 0 Then
            sql1.Append(" and f.filtro3_id = ")
            sql1.Append(dadosPessoas.Filtro3ID)
        End If
        If dadosPessoas.Filtro4ID > 0 Then
            sql1.Append(" and f.filtro4_id = ")
            sql1.Append(dadosPessoas.Filtro4ID)
        End If
        If dadosPessoas.Filtro5ID > 0 Then
            sql1.Append(" and f.filtro5_id = ")
            sql1.Append(dadosPessoas.Filtro5ID)
        End If
        ''''''''''''''''''''''''''''

        If dadosPessoas.DataInicialAniversario <> String.Empty And dadosPessoas.DataFinalAniversario <> String.Empty Then
            ' Dates are encoded as day + 100 × month, so day/month values compare in calendar
            ' order within a year. Example: "05/03" gives 305, "20/04" gives 420, and a birthday
            ' on day 15 of month 3 gives 315, which lies inside. A range that crosses the year
            ' end, such as 1220 to 110, has start above end and matches nothing.
            sql1.Append(" AND DAY(f.nascimento) + (100 * MONTH(f.nascimento)) >= ")
            sql1.Append(CInt(dadosPessoas.DataInicialAniversario.Substring(0, 2)) + (100 * CInt(dadosPessoas.DataInicialAniversario.Substring(3, 2))))
            sql1.Append(" AND DAY(f.nascimento) + (100 * MONTH(f.nascimento)) <= ")
            sql1.Append(CInt(dadosPessoas.DataFinalAniversario.Substring(0, 2)) + (100 * CInt(dadosPessoas.DataFinalAniversario.Substring(3, 2))))
        End If

        Dim restDepto As String

        restDepto = USR.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
        ' The user's department restriction applies only when no specific department was
        ' requested. The company restriction below follows the same rule.
        If restDepto.Length <> 0 And dadosPessoas.DepartamentoID = 0 Then
            sql1.Append(" and f.departamento_id in ")
            sql1.Append(restDepto)
        End If


        Dim restEmpresa As String

        restEmpresa = USR.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
        If restEmpresa.Length <> 0 And dadosPessoas.EmpresaID = 0 Then
            sql1.Append(" and f.empresa_id in ")
            sql1.Append(restEmpresa)
        End If

        sql1.Append(" ORDER BY ")

        ' This report numbers its order choices differently from the employee list: 1 sheet
        ' number, 3 department, 4 company, 5 birthday by month then day, and any other value sorts
        ' by name.
        Select Case dadosPessoas.OrdenadoPor
            Case 1
                sql1.Append("f.n_folha")
            Case 3
                sql1.Append("d.descricao")
            Case 4
                sql1.Append("e.nome")
            Case 5
                sql1.Append("month(f.nascimento), day(f.nascimento)")
            Case Else
                sql1.Append("f.nome")
        End Select

        ' The filters and ORDER BY were gathered in sql1 first, so appending them after the base
        ' query leaves ORDER BY last.
        sql.Append("select f.nome, f.email, f.nascimento as nasc, f.empresa_id ")
        sql.Append("FROM funcionarios f inner join departamentos d on f.departamento_id = d.id ")
        sql.Append("inner join funcoes fu on f.funcao_id = fu.id ")
        sql.Append("inner join empresas e on f.empresa_id = e.id ")
        sql.Append("WHERE f.nascimento is not null AND f.invisivel = ")
        sql.Append(cons.BooleanSQL(False))
        sql.Append(sql1.ToString)

        REL.DT = cons.RetornaTabela(sql.ToString, 0, True)

        ' nascimento (text) and idade are added, and the raw date nasc is dropped after the loop.
        REL.DT.Columns.Add("nascimento", GetType(String))
        REL.DT.Columns.Add("idade", GetType(Integer))

        For Each dr As DataRow In REL.DT.Rows
            dataNasc = CDate(dr("nasc"))

            dr("nascimento") = dataNasc.ToString("dd/MM")
            ' Age is the year difference minus one when this year's birthday has not yet come.
            ' Example: difference 30, birth month 8, current month 3 give 29. The same month with
            ' the birthday day still ahead also subtracts one.
            idade = Now.Date.Year - dataNasc.Year

            If Now.Date.Month < dataNasc.Month Or (Now.Date.Month = dataNasc.Month And Now.Day < dataNasc.Day) Then
                idade -= 1
            End If

            dr("idade") = idade
        Next

        REL.DT.Columns.Remove("nasc")

        ' The logo comes from the first row's company, or company 1 when empty, and the company
        ' column is then dropped.
        If REL.DT.Rows.Count > 0 Then
            EmpresaID = CInt(REL.DT.Rows(0)("empresa_id"))
        Else
            EmpresaID = 1
        End If

        REL.DT.Columns.Remove("empresa_id")
        REL.Logo = EMPR.RetornaLogo(EmpresaID)

        Return REL

    End Function

    ''' <summary>
    ''' Lists employees with vacation days still due. The first query finds distinct employees with
    ''' funcionarios_ferias rows of tipo 1 and data2 on or before Vencimento that match the filters.
    ''' Each one's balance then comes from FuncionariosFerias.CalcularSaldo, and only a positive
    ''' balance produces a row filled from that employee's most recent vacation record. OrdenadoPor
    ''' is not used, and the rows keep the order of the first query.
    ''' </summary>
    Public Function RelatorioFerias(ByVal dadosPessoas As DadosPessoas) As stuRELATORIO

        Dim cons As New Consultas(_sessao)
        Dim USR As New Usuarios(_sessao)
        Dim EMPR As New Empresas(_sessao, False)
        Dim FFerias As New FuncionariosFerias(_sessao)
        Dim sql As New StringBuilder
        Dim sql1 As New StringBuilder
        Dim DT As DataTable
        Dim REL As New stuRELATORIO
        Dim saldo As Integer
        Dim EmpresaID As Integer
        Dim rest As String

        ' The result table is built by hand because each row combines a per-employee query with a
        ' computed balance.
        REL.DT = New DataTable
        REL.DT.Columns.Add("nome", GetType(String))
        REL.DT.Columns.Add("departamento", GetType(String))
        REL.DT.Columns.Add("dias", GetType(Integer))
        REL.DT.Columns.Add("aquisicao", GetType(String))
        REL.DT.Columns.Add("vencimento", GetType(String))
        REL.DT.Columns.Add("empresa_id", GetType(Integer))

        sql1.Clear()

        If dadosPessoas.NFolha.Trim <> String.Empty Then
            sql1.Append(" and f.n_folha like '")
            sql1.Append(dadosPessoas.NFolha.Replace("'", "''"))
            sql1.Append("'")
        End If

        If dadosPessoas.Nome.Trim <> String.Empty Then
            sql1.Append(" and ucase(f.nome) like ucase('")
            sql1.Append(dadosPessoas.Nome.Replace("'", "''"))
            sql1.Append("%')")
        End If

        If dadosPessoas.EmpresaID <> 0 Then
            sql1.Append(" AND f.empresa_id = ")
            sql1.Append(dadosPessoas.EmpresaID)
        End If

        If dadosPessoas.DepartamentoID <> 0 Then
            sql1.Append(" AND f.departamento_id = ")
            sql1.Append(dadosPessoas.DepartamentoID)
        End If

        If dadosPessoas.FuncaoID <> 0 Then
            sql1.Append(" AND f.funcao_id = ")
            sql1.Append(dadosPessoas.FuncaoID)
        End If


        ''''''''Filtros adicionais''''''''

        If dadosPessoas.Filtro1ID > 0 Then
            sql1.Append(" and f.filtro1_id = ")
            sql1.Append(dadosPessoas.Filtro1ID)
        End If
        If dadosPessoas.Filtro2ID > 0 Then
            sql1.Append(" and f.filtro2_id = ")
            sql1.Append(dadosPessoas.Filtro2ID)
        End If
        If dadosPessoas.Filtro3ID > 0 Then
            sql1.Append(" and f.filtro3_id = ")
            sql1.Append(dadosPessoas.Filtro3ID)
        End If
        If dadosPessoas.Filtro4ID > 0 Then
            sql1.Append(" and f.filtro4_id = ")
            sql1.Append(dadosPessoas.Filtro4ID)
        End If
        If dadosPessoas.Filtro5ID > 0 Then
            sql1.Append(" and f.filtro5_id = ")
            sql1.Append(dadosPessoas.Filtro5ID)
        End If
        ''''''''''''''''''''''''''''

        If dadosPessoas.DataInicialAniversario <> String.Empty And dadosPessoas.DataFinalAniversario <> String.Empty Then
            sql1.Append(" AND DAY(f.nascimento) + (100 * MONTH(f.nascimento)) >= ")
            sql1.Append(CInt(dadosPessoas.DataInicialAniversario.Substring(0, 2)) + (100 * CInt(dadosPessoas.DataInicialAniversario.Substring(3, 2))))
            sql1.Append(" AND DAY(f.nascimento) + (100 * MONTH(f.nascimento)) <= ")
            sql1.Append(CInt(dadosPessoas.DataFinalAniversario.Substring(0, 2)) + (100 * CInt(dadosPessoas.DataFinalAniversario.Substring(3, 2))))
        End If

        ' Cut-off on data2, on top of the same condition already written into the base query.
        sql1.Append(" and data2 <= ")
        sql1.Append(cons.DataSQL(dadosPessoas.Vencimento))

        sql.Append("select distinct ff.funcionario_id from funcionarios_ferias ff ")
        sql.Append("inner join funcionarios f on ff.funcionario_id = f.id")
        sql.Append(" where ff.tipo = ")
        sql.Append(CByte(1))
        sql.Append(" and ff.data2 <= ")
        sql.Append(cons.DataSQL(dadosPessoas.Vencimento))
        sql.Append(" and f.invisivel = ")
        sql.Append(cons.BooleanSQL(False))

        ' Here the user's company and department restrictions apply even when a specific company
        ' or department was also chosen, so both conditions must hold.
        rest = USR.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)

        If Not String.IsNullOrEmpty(rest) Then
            sql.Append(" and f.empresa_id in ")
            sql.Append(rest)
        End If

        rest = USR.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)

        If Not String.IsNullOrEmpty(rest) Then
            sql.Append(" and f.departamento_id in ")
            sql.Append(rest)
        End If

        sql.Append(sql1.ToString)


        DT = cons.RetornaTabela(sql.ToString, 0, False)


        For Each dr As DataRow In DT.Rows
            ' CalcularSaldo runs once per candidate employee. Zero or negative balances are
            ' skipped.
            saldo = FFerias.CalcularSaldo(CInt(dr("funcionario_id")))

            If saldo > 0 Then
                sql.Clear()

                ' This query reads all of the employee's vacation rows, not only tipo 1 or those
                ' before the cut-off. Sorted by data2 descending, Rows(0) is the most recent.
                sql.Append("select f.nome, d.descricao as departamento, ff.data1, ff.data2, f.empresa_id from funcionarios_ferias ff ")
                sql.Append("inner join funcionarios f on f.id = ff.funcionario_id ")
                sql.Append("inner join departamentos d on d.id = f.departamento_id ")
                sql.Append("where ff.funcionario_id = ")
                sql.Append(dr("funcionario_id"))
                sql.Append(" order by ff.data2 desc")

                Using dt2 As DataTable = cons.RetornaTabela(sql.ToString, 1, False)
                    Dim D As DataRow = REL.DT.NewRow

                    ' Acquisition and due dates are stored as dd/MM/yyyy text, and dias is the
                    ' computed balance.
                    D("aquisicao") = CDate(dt2.Rows(0)("data1")).ToString("dd/MM/yyyy")
                    D("vencimento") = CDate(dt2.Rows(0)("data2")).ToString("dd/MM/yyyy")
                    D("departamento") = dt2.Rows(0)("departamento")
                    D("nome") = dt2.Rows(0)("nome")
                    D("dias") = saldo
                    D("empresa_id") = dt2.Rows(0)("empresa_id")

                    REL.DT.Rows.Add(D)
                End Using
            End If
        Next

        ' The logo comes from the first row's company, or company 1 when no employee qualified.
        If REL.DT.Rows.Count > 0 Then
            EmpresaID = CInt(REL.DT.Rows(0)("empresa_id"))
        Else
            EmpresaID = 1
        End If

        REL.DT.Columns.Remove("empresa_id")
        REL.Logo = EMPR.RetornaLogo(EmpresaID)

        Return REL

    End Function

    ''' <summary>
    ''' Lists medical exams whose resultado is 0 and whose date is on or before Vencimento, for
    ''' visible and filtered employees, sorted by exam date. Type codes become translated labels and
    ''' dates become dd/MM/yyyy text. OrdenadoPor is not used.
    ''' </summary>
    Public Function RelatorioExamesMedicos(ByVal dadosPessoas As DadosPessoas) As stuRELATORIO

        Dim cons As New Consultas(_sessao)
        Dim USR As New Usuarios(_sessao)
        Dim EMPR As New Empresas(_sessao, False)
        Dim sql As New StringBuilder
        Dim sql1 As New StringBuilder
        Dim REL As New stuRELATORIO
        Dim EmpresaID As Integer

        sql1.Clear()

        If dadosPessoas.NFolha.Trim <> String.Empty Then
            sql1.Append(" and f.n_folha like '")
            sql1.Append(dadosPessoas.NFolha.Replace("'", "''"))
            sql1.Append("'")
        End If

        If dadosPessoas.Nome.Trim <> String.Empty Then
            sql1.Append(" and ucase(f.nome) like ucase('")
            sql1.Append(dadosPessoas.Nome.Replace("'", "''"))
            sql1.Append("%')")
        End If

        If dadosPessoas.EmpresaID <> 0 Then
            sql1.Append(" AND f.empresa_id = ")
            sql1.Append(dadosPessoas.EmpresaID)
        End If

        If dadosPessoas.DepartamentoID <> 0 Then
            sql1.Append(" AND f.departamento_id = ")
            sql1.Append(dadosPessoas.DepartamentoID)
        End If

        If dadosPessoas.FuncaoID <> 0 Then
            sql1.Append(" AND f.funcao_id = ")
            sql1.Append(dadosPessoas.FuncaoID)
        End If


        ''''''''Filtros adicionais''''''''

        If dadosPessoas.Filtro1ID > 0 Then
            sql1.Append(" and f.filtro1_id = ")
            sql1.Append(dadosPessoas.Filtro1ID)
        End If

        If dadosPessoas.Filtro2ID > 0 Then
            sql1.Append(" and f.filtro2_id = ")
            sql1.Append(dadosPessoas.Filtro2ID)
        End If

        If dadosPessoas.Filtro3ID > 0 Then
            sql1.Append(" and f.filtro3_id = ")
            sql1.Append(dadosPessoas.Filtro3ID)
        End If

        If dadosPessoas.Filtro4ID > 0 Then
            sql1.Append(" and f.filtro4_id = ")
            sql1.Append(dadosPessoas.Filtro4ID)
        End If

        If dadosPessoas.Filtro5ID > 0 Then
            sql1.Append(" and f.filtro5_id = ")
            sql1.Append(dadosPessoas.Filtro5ID)
        End If
        ''''''''''''''''''''''''''''

        If dadosPessoas.DataInicialAniversario <> String.Empty And dadosPessoas.DataFinalAniversario <> String.Empty Then
            sql1.Append(" AND DAY(f.nascimento) + (100 * MONTH(f.nascimento)) >= ")
            sql1.Append(CInt(dadosPessoas.DataInicialAniversario.Substring(0, 2)) + (100 * CInt(dadosPessoas.DataInicialAniversario.Substring(3, 2))))
            sql1.Append(" AND DAY(f.nascimento) + (100 * MONTH(f.nascimento)) <= ")
            sql1.Append(CInt(dadosPessoas.DataFinalAniversario.Substring(0, 2)) + (100 * CInt(dadosPessoas.DataFinalAniversario.Substring(3, 2))))
        End If

        ' In this query, e is exames_medicos, so the cut-off is on the exam date.
        sql1.Append(" and e.data <= ")
        sql1.Append(cons.DataSQL(dadosPessoas.Vencimento))


        Dim restDepto As String

        restDepto = USR.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
        ' The restriction lists apply only when no explicit department or company was given, as in
        ' the birthday report.
        If restDepto.Length <> 0 And dadosPessoas.DepartamentoID = 0 Then
            sql1.Append(" and f.departamento_id in ")
            sql1.Append(restDepto)
        End If


        Dim restEmpresa As String

        restEmpresa = USR.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
        If restEmpresa.Length <> 0 And dadosPessoas.EmpresaID = 0 Then
            sql1.Append(" and f.empresa_id in ")
            sql1.Append(restEmpresa)
        End If

        sql1.Append(" ORDER BY data")

        ' The raw date and type are selected under the aliases d and t, so the text columns "data"
        ' and "tipo" can take the visible names. The raw columns are removed after conversion.
        sql.Append("select f.nome, e.data as d, e.hora, e.local, e.tipo as t, f.empresa_id ")
        sql.Append("from exames_medicos e ")
        sql.Append("inner join funcionarios f on e.funcionario_id = f.id ")
        sql.Append(" where e.resultado = ")
        sql.Append(CByte(0))
        sql.Append(sql1.ToString)

        REL.DT = cons.RetornaTabela(sql.ToString, 0, False)

        REL.DT.Columns.Add("tipo", GetType(String))
        REL.DT.Columns.Add("data", GetType(String))

        For Each dr As DataRow In REL.DT.Rows
            ' Type codes outside Periódico, Admissional and Demissional are labelled "Outros".
            Select Case CByte(dr("t"))
                Case ExamesMedicos.TipoExame.Periodico
                    dr("tipo") = _sessao.TraduzPalavra("Periódico", True, False)
                Case ExamesMedicos.TipoExame.Admissional
                    dr("tipo") = _sessao.TraduzPalavra("Admissional", True, False)
                Case ExamesMedicos.TipoExame.Demissional
                    dr("tipo") = _sessao.TraduzPalavra("Demissional", True, False)
                Case Else
                    dr("tipo") = _sessao.TraduzPalavra("Outros", True, False)
            End Select

            dr("data") = CDate(dr("d")).ToString("dd/MM/yyyy")
        Next

        REL.DT.Columns.Remove("t")
        REL.DT.Columns.Remove("d")

        ' The logo comes from the first row's company, or company 1 when no exam matched, and the
        ' company column is then dropped.
        If REL.DT.Rows.Count > 0 Then
            EmpresaID = CInt(REL.DT.Rows(0)("empresa_id"))
        Else
            EmpresaID = 1
        End If

        REL.DT.Columns.Remove("empresa_id")
        REL.Logo = EMPR.RetornaLogo(EmpresaID)

        Return REL

    End Function

End Class
