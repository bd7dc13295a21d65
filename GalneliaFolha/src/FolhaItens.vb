' Validates, stores, removes and queries payroll line items in the folha_itens table. Each item
' belongs to an event, an employee and either a payroll sheet or, when folha_id is null, no sheet
' at all (a future entry). Inclusion and alteration share one path: Checa_Dados validates and
' trims, an open sheet blocks future entries for that date, the total is capped by the event's
' maximum discount, fields are written, a log is generated and, while RecalcularTributos is true,
' the employee's taxes are recalculated. Deletion reads the item's sheet and employee first, so
' the recalculation can still target them afterwards.
Imports Galnelia.DBA

Public Class FolhaItens

#Region "Types"

    ''' <summary>
    ''' One folha_itens row. A FolhaID of zero or less marks a future entry, and LoadData stores
    ''' Integer.MinValue when the column is null. Quantidade, Unitario and Total are nullable so
    ''' that an empty column stays distinct from zero.
    ''' </summary>
    Structure stuFolhaItens
        Dim ID As Integer
        Dim FolhaID As Integer
        Dim EventoID As Integer
        Dim FuncionarioID As Integer
        Dim Data As Date
        Dim Quantidade As Double?
        Dim Unitario As Double?
        Dim Total As Double?
        Dim OBS As String
        'alteração
        Dim AlteracaoUsuID As Integer
        Dim DataAlteracao As DateTime
    End Structure

    ''' <summary>
    ''' Returned by the inclusion/alteration path. The first failing check in Checa_Dados decides
    ''' the code, but LancamentoFuturoFolhaJaAberta is tested afterwards and overrides any of them.
    ''' </summary>
    Public Enum RespostaGravacaoFolhaItem
        OK
        DataVazia
        DataForaFolha
        EventoNaoEncontrado
        FuncionarioNaoEncontrado
        TotalNegativo
        UnitarioNegativo
        QuantidadeNegativo
        ObsCaracsInvalidos
        'acesso
        UsuarioNaoEncontrado
        'alteração
        RegistroNaoEncontrado
        'campos vazios
        TotalVazio
        UnitarioVazio
        QuantidadeVazio
        LancamentoFuturoFolhaJaAberta
    End Enum

    Enum RespostaExclusaoFolhaItem
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region "Variaveis e Construtor"

    Private _sessao As Sessao
    ''' <summary>
    ''' Starts as True, so every write and delete recalculates taxes unless a caller turns the
    ''' property off.
    ''' </summary>
    Private _recalcularTributos As Boolean = True

    Public Sub New(DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub

#End Region

#Region "Funções"

    ''' <summary>
    ''' Leaves xID at its Integer.MinValue default, which makes IncluiAlteraFolhaItem start an
    ''' insert.
    ''' </summary>
    Public Function IncluiFolhaItem(ByVal Dados As stuFolhaItens) As RespostaGravacaoFolhaItem
        Return IncluiAlteraFolhaItem(Dados)
    End Function

    ''' <summary>
    ''' Only an xID greater than zero produces an update; zero or a negative value falls through to
    ''' an insert.
    ''' </summary>
    Public Function AlteraFolhaItem(ByVal Dados As stuFolhaItens, ByVal xID As Integer) As RespostaGravacaoFolhaItem
        Return IncluiAlteraFolhaItem(Dados, xID)
    End Function

    ''' <summary>
    ''' Reads folha_id and funcionario_id before the delete, because the row is gone afterwards and
    ''' RecalculaTributosFuncionario needs both values. The read happens only when recalculation is
    ''' on.
    ''' </summary>
    Public Function ExcluiItem(ByVal xID As Integer) As RespostaExclusaoFolhaItem
        Try
            Dim Conta As Integer = 0
            Dim FolhaID As Integer = 0
            Dim xDB As IDBConnection = Cria_Database(_sessao)

            If RecalcularTributos Then
                Using dtRecorrencia As DataTable = xDB.RetornaTabela("select folha_id, funcionario_id from folha_itens where id = " & xID, 0)
                    If dtRecorrencia.Rows.Count > 0 Then
                        Conta = dtRecorrencia.Rows(0).Item("funcionario_id")
                        ' A future entry has no sheet (NULL) and keeps FolhaID 0.
                        If dtRecorrencia.Rows(0).Item("folha_id") IsNot DBNull.Value Then FolhaID = dtRecorrencia.Rows(0).Item("folha_id")
                    End If
                End Using
            End If

            ' This check runs after the lookup but before anything is deleted, so a session
            ' without a user changes nothing.
            If _sessao.DadosUsuario.ID = 0 Then Return RespostaExclusaoFolhaItem.UsuarioNaoEncontrado

            xDB.Inicia_Delete("folha_itens")
            xDB.Insere_Where("id", xID, TiposCampos.Inteiro, "=")

            ' A zero result from Atualiza is treated as no matching row, and the method returns
            ' before recalculation and logging.
            If xDB.Atualiza = 0 Then Return RespostaExclusaoFolhaItem.RegistroNaoEncontrado

            If RecalcularTributos Then
                ' For a future entry FolhaID is still 0 here and is passed that way.
                RecalculaTributosFuncionario(FolhaID, Conta)
            End If

            GeraLog(_sessao, TiposLogs.ExclusaoFolhaItem, "ID = " & xID.ToString)

            Return RespostaExclusaoFolhaItem.OK

        Catch ex As Exception
            ' Rethrows the original exception unchanged to the caller.
            Throw
        End Try
    End Function

    Public Function RetornaLancamentosFuturos(ByVal FuncionarioID As Integer) As DataTable
        ' Passing Nothing to the nullable date parameters leaves them without values, so no period
        ' filter is applied.
        Return RetornaLancamentosFuturosFuncionarios(FuncionarioID, Nothing, Nothing, "")
    End Function

    Public Function RetornaLancamentosFuturos(ByVal FuncionarioID As Integer, ByVal DataInicial As Date, ByVal DataFinal As Date) As DataTable
        Return RetornaLancamentosFuturosFuncionarios(FuncionarioID, DataInicial, DataFinal, "")
    End Function

    Public Function RetornaLancamentosFuturos(ByVal DataInicial As Date, ByVal DataFinal As Date, Filtros As String) As DataTable
        ' Nothing as FuncionarioID drops the employee filter, so every visible employee allowed by
        ' Filtros is listed.
        Return RetornaLancamentosFuturosFuncionarios(Nothing, DataInicial, DataFinal, Filtros)
    End Function

    ''' <summary>
    ''' Fills xDADOS from the first returned row. When nothing matches, it returns False and leaves
    ''' xDADOS as the caller passed it.
    ''' </summary>
    Public Function LocalizaFolhaItem(ByVal xID As Integer, ByRef xDADOS As stuFolhaItens) As Boolean
        Using Resultado As DataTable = Cria_Database(_sessao).RetornaTabela("select * from folha_itens where id = " & xID.ToString, 0)
            If Resultado.Rows.Count > 0 Then
                LoadData(Resultado, xDADOS)
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' If several items share the same sheet, event and employee, only the first row returned is
    ''' loaded.
    ''' </summary>
    Public Function LocalizaFolhaItemPorEventoID(ByVal FolhaID As Integer, ByVal EventoID As Integer, ByVal FuncionarioID As Integer, ByRef xDADOS As stuFolhaItens) As Boolean
        Dim Resultado = Cria_Database(_sessao).RetornaTabela("SELECT * FROM folha_itens WHERE folha_id = " & FolhaID & " AND evento_id = " & EventoID & " AND funcionario_id = " & FuncionarioID, 0)

        If Resultado.Rows.Count > 0 Then
            LoadData(Resultado, xDADOS)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds an SQL IN list of future-entry IDs for one employee, with both dates inclusive. For
    ''' example, rows 5 and 9 give "(5, 9)". When there are no rows it returns an empty string,
    ''' which a caller must not splice into an IN clause.
    ''' </summary>
    Function RetornaIDsLancamentosFuturos(FuncionarioID As Integer, DataInicio As Date, DataFim As Date) As String
        Dim listaIDs As New Text.StringBuilder
        Dim cnt As New Consultas(_sessao)

        Using dt = cnt.RetornaTabela("select id from folha_itens where folha_id is null and data >= " & cnt.DataSQL(DataInicio) & " and data <= " & cnt.DataSQL(DataFim) & " and funcionario_id = " & FuncionarioID.ToString, 0, False)
            For Each row As DataRow In dt.Rows
                If listaIDs.Length > 0 Then
                    listaIDs.Append(", ")
                End If

                listaIDs.Append(row("id").ToString)
            Next
        End Using

        If listaIDs.Length > 0 Then
            listaIDs.Insert(0, "(")
            listaIDs.Append(")")
        End If

        Return listaIDs.ToString
    End Function

    ''' <summary>
    ''' True only when a sheet that is not closed (encerrado_em null) covers Data and already holds
    ''' at least one item for this employee. An open sheet with no items for the employee does not
    ''' count.
    ''' </summary>
    Public Function TemFolhaAberta(ByVal FuncionarioID As Integer, ByVal Data As DateTime) As Boolean
        Dim cnt As New Consultas(_sessao)

        If cnt.TemRegistros("select f.id from folha f inner join folha_itens fi on fi.folha_id = f.id where fi.funcionario_id = " & FuncionarioID.ToString & " and f.periodo_inicio <= " & cnt.DataSQL(Data) & " and f.periodo_fim >= " & cnt.DataSQL(Data) & " and f.encerrado_em is null", 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Caps a discount at a percentage of the employee's monthly salary. A Mensalista uses Salario
    ''' as it is, and any other contract type multiplies Salario by CargaHoraria. For example,
    ''' Salario 20, CargaHoraria 220 and 30% give 4400 × 0.3 = 1320. It returns Nothing when the
    ''' event or employee is missing or the event has no percentage.
    ''' </summary>
    Function RetornaValorDesconto(idEvento As Integer, idFuncionario As Integer) As Double?
        Dim evento As Eventos.stEvento = Nothing
        Dim func As Funcionarios.stuFuncionario = Nothing
        Dim eventoBLL As New Eventos(_sessao)
        Dim funcBLL As New Funcionarios(_sessao)

        If eventoBLL.LocalizarEvento(idEvento, evento) AndAlso funcBLL.LocalizarFuncionario(idFuncionario, func) Then
            If evento.PercentualMaximoDesconto.HasValue Then
                'Calculando o valor máximo de desconto
                Dim salarioMensal = func.Salario * If(func.TipoContrato = TipoContrato.Mensalista, 1, func.CargaHoraria)
                Dim percentual = evento.PercentualMaximoDesconto / 100
                Dim vlrMaxDesc = salarioMensal * percentual

                Return vlrMaxDesc
            End If
        End If

        Return Nothing
    End Function
#End Region

#Region "Propriedades Públicas"

    Public Property RecalcularTributos As Boolean
        Get
            Return _recalcularTributos
        End Get
        Set(value As Boolean)
            _recalcularTributos = value
        End Set
    End Property

#End Region

#Region "Funções Privadas"

    ''' <summary>
    ''' Lists only future entries (folha_id null) of employees not marked invisivel. The user's
    ''' company and department restriction strings are appended as IN lists. Filtros is first
    ''' normalized by MontaListaIDs. The period is applied only when both dates have values; a
    ''' single date is ignored.
    ''' </summary>
    Private Function RetornaLancamentosFuturosFuncionarios(FuncionarioID As Integer?, DataInicial As Date?, DataFinal As Date?, Filtros As String) As DataTable
        Dim cnt As New Consultas(_sessao)
        Dim SQL = New Text.StringBuilder
        Dim usuBLL As New Usuarios(_sessao)

        SQL.Append("select ")
        SQL.Append("f.id as funcionarioid, fi.id as lancamentoid, f.nome, fi.data, e.descricao, fi.obs, fi.total, e.tipo ")
        SQL.Append("from funcionarios f ")
        SQL.Append("inner join folha_itens fi on fi.funcionario_id = f.id ")
        SQL.Append("inner join eventos e on e.id = fi.evento_id ")
        SQL.Append("where fi.folha_id is null and f.invisivel = " & cnt.BooleanSQL(False))

        'restringindo empresas
        Dim empresasID = usuBLL.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
        If Not String.IsNullOrEmpty(empresasID) Then
            SQL.Append(" and f.empresa_id in " & empresasID)
        End If

        'restringindo departamentos
        Dim departamentosID = usuBLL.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
        If Not String.IsNullOrEmpty(departamentosID) Then
            SQL.Append(" and f.departamento_id in " & departamentosID)
        End If

        'filtros
        If Filtros.Length > 0 Then
            ' MontaListaIDs throws ArgumentException on any part that is not an integer, so a
            ' malformed filter stops the query before it runs.
            SQL.Append(" and f.id in " & MontaListaIDs(Filtros))
        End If

        'periodo
        If DataInicial.HasValue And DataFinal.HasValue Then
            SQL.Append(" and fi.data >= " & cnt.DataSQL(DataInicial.Value))
            SQL.Append(" and fi.data <= " & cnt.DataSQL(DataFinal.Value))
        End If

        'funcionario
        If FuncionarioID.HasValue Then
            SQL.Append(" and f.id = " & FuncionarioID.Value)
        End If

        'order by
        SQL.Append(" order by fi.data, f.nome ")

        Return cnt.RetornaTabela(SQL.ToString, 0, False)
    End Function

    ''' <summary>
    ''' Shared by IncluiFolhaItem and AlteraFolhaItem. An xID greater than zero updates that row;
    ''' anything else inserts a new one.
    ''' </summary>
    Private Function IncluiAlteraFolhaItem(ByVal Dados As stuFolhaItens, Optional ByVal xID As Integer = Integer.MinValue) As RespostaGravacaoFolhaItem
        Try
            Dim xDB As IDBConnection = Cria_Database(_sessao)
            ' Checa_Dados takes Dados ByRef, so its trimming of OBS carries into the value written
            ' below.
            Dim Resposta = Checa_Dados(Dados, xDB)

            ' Tested before Resposta is returned, so for a future entry an open sheet on that date
            ' wins over any validation failure.
            If Dados.FolhaID <= 0 AndAlso TemFolhaAberta(Dados.FuncionarioID, Dados.Data) Then
                Return RespostaGravacaoFolhaItem.LancamentoFuturoFolhaJaAberta
            End If

            If Resposta <> RespostaGravacaoFolhaItem.OK Then Return Resposta

            If xID > 0 Then
                xDB.Inicia_Update("folha_itens")
                xDB.Insere_Where("id", xID, TiposCampos.Inteiro, "=")
            Else
                xDB.Inicia_Insert("folha_itens")
            End If

            'Verificando se o total é maior que o Valor de Desconto Maximo do evento
            Dim vlrMaxDesconto = RetornaValorDesconto(Dados.EventoID, Dados.FuncionarioID)
            If Dados.Total > vlrMaxDesconto Then
                Dados.Total = vlrMaxDesconto
            End If

            ' Formatting to "0.00" and converting back rounds each value to two decimals. For
            ' example, 10.456 becomes 10.46.
            If Dados.Total.HasValue Then Dados.Total = Dados.Total.Value.ToString("0.00")
            If Dados.Unitario.HasValue Then Dados.Unitario = Dados.Unitario.Value.ToString("0.00")
            If Dados.Quantidade.HasValue Then Dados.Quantidade = Dados.Quantidade.Value.ToString("0.00")

            'alteração
            xDB.Insere_Campo("alteracao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            xDB.Insere_Campo("alteracao_data", Now, TiposCampos.Data)

            'dados
            If Dados.FolhaID > 0 Then xDB.Insere_Campo("folha_id", Dados.FolhaID, TiposCampos.Inteiro) Else xDB.Insere_Campo("folha_id", DBNull.Value, TiposCampos.Inteiro)
            xDB.Insere_Campo("evento_id", Dados.EventoID, TiposCampos.Inteiro)
            xDB.Insere_Campo("funcionario_id", Dados.FuncionarioID, TiposCampos.Inteiro)
            xDB.Insere_Campo("data", Dados.Data, TiposCampos.Data)
            xDB.Insere_Campo("quantidade", Dados.Quantidade, TiposCampos.Decimal)
            xDB.Insere_Campo("unitario", Dados.Unitario, TiposCampos.Decimal)
            xDB.Insere_Campo("total", Dados.Total, TiposCampos.Decimal)
            xDB.Insere_Campo("obs", Dados.OBS, TiposCampos.Texto)

            xDB.Atualiza()

            If xID <= 0 Then
                GeraLog(_sessao, TiposLogs.InclusaoFolhaItem, "")
            Else
                GeraLog(_sessao, TiposLogs.AlteracaoFolhaItem, "ID = " & xID.ToString)
            End If

            If RecalcularTributos Then
                ' For a future entry the sheet ID passed here is zero or negative.
                RecalculaTributosFuncionario(Dados.FolhaID, Dados.FuncionarioID)
            End If

            Return RespostaGravacaoFolhaItem.OK

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Validates in a fixed order and returns at the first failure. It also trims OBS in the
    ''' caller's structure.
    ''' </summary>
    Private Function Checa_Dados(ByRef Dados As stuFolhaItens, ByVal xDB As IDBConnection) As RespostaGravacaoFolhaItem
        'obs
        If Not String.IsNullOrEmpty(Dados.OBS) Then
            Dados.OBS = Dados.OBS.Trim
        End If

        If _sessao.DadosUsuario.ID <= 0 Then Return RespostaGravacaoFolhaItem.UsuarioNaoEncontrado

        ' An unset Date (year 1) falls below this cutoff and is reported as empty.
        If Dados.Data < #1/1/1990# Then Return RespostaGravacaoFolhaItem.DataVazia
        If Not xDB.TemRegistros("select id from eventos where id = " & Dados.EventoID, 0) Then Return RespostaGravacaoFolhaItem.EventoNaoEncontrado
        If Not xDB.TemRegistros("select id from funcionarios where id = " & Dados.FuncionarioID, 0) Then Return RespostaGravacaoFolhaItem.FuncionarioNaoEncontrado

        'Verificando se o TOTAL do lançamento futuro foi preenchido.
        'Lançamento Futuro: aquele sem uma folha associada(Nulo).
        If Dados.FolhaID <= 0 Then
            'Verificando se a QUANTIDADE foi preenchida.
            If Not Dados.Quantidade.HasValue OrElse Dados.Quantidade = 0 Then Return RespostaGravacaoFolhaItem.QuantidadeVazio

            'Verificando se o UNITÁRIO foi preenchido.
            If Not Dados.Unitario.HasValue OrElse Dados.Unitario = 0 Then Return RespostaGravacaoFolhaItem.UnitarioVazio

            'Verificando se o TOTAL foi preenchido.
            If Not Dados.Total.HasValue OrElse Dados.Total = 0 Then Return RespostaGravacaoFolhaItem.TotalVazio
        End If

        ' A value without a value compares as Nothing, which is not True, so missing quantities,
        ' unit prices or totals on sheet items pass these checks.
        If Dados.Total < 0 Then Return RespostaGravacaoFolhaItem.TotalNegativo
        If Dados.Unitario < 0 Then Return RespostaGravacaoFolhaItem.UnitarioNegativo
        If Dados.Quantidade < 0 Then Return RespostaGravacaoFolhaItem.QuantidadeNegativo
        If xDB.AntiSQLIn(Dados.OBS) Then Return RespostaGravacaoFolhaItem.ObsCaracsInvalidos

        ' The item's date must fall inside the sheet period, with both ends inclusive. If no sheet
        ' has that ID, the check is skipped and OK is returned.
        If Dados.FolhaID > 0 Then
            Using dtRecorrencia As DataTable = xDB.RetornaTabela("select periodo_inicio, periodo_fim from folha where id = " & Dados.FolhaID.ToString, 0)
                If dtRecorrencia.Rows.Count > 0 Then
                    If Dados.Data < CDate(dtRecorrencia.Rows(0).Item("periodo_inicio")) Or Dados.Data > CDate(dtRecorrencia.Rows(0).Item("periodo_fim")) Then
                        Return RespostaGravacaoFolhaItem.DataForaFolha
                    End If
                End If
            End Using
        End If

        Return RespostaGravacaoFolhaItem.OK
    End Function

    ''' <summary>
    ''' Reads only the first row. The id, event, employee, date and audit columns are cast directly,
    ''' so a NULL in any of them would fail the cast. The nullable columns map DBNull to
    ''' Integer.MinValue, Nothing or an empty string.
    ''' </summary>
    Private Sub LoadData(ByVal dt As DataTable, ByRef Dados As stuFolhaItens)
        Dim dr = dt.Rows(0)

        Dados.ID = dr("id")
        Dados.EventoID = dr("evento_id")
        Dados.FuncionarioID = dr("funcionario_id")
        Dados.Data = dr("data")

        'alteração
        Dados.AlteracaoUsuID = dr("alteracao_usu_id")
        Dados.DataAlteracao = dr("alteracao_data")

        If dr("folha_id") IsNot DBNull.Value Then Dados.FolhaID = dr("folha_id") Else Dados.FolhaID = Integer.MinValue
        If dr("quantidade") IsNot DBNull.Value Then Dados.Quantidade = dr("quantidade") Else Dados.Quantidade = Nothing
        If dr("unitario") IsNot DBNull.Value Then Dados.Unitario = dr("unitario") Else Dados.Unitario = Nothing
        If dr("total") IsNot DBNull.Value Then Dados.Total = dr("total") Else Dados.Total = Nothing
        If dr("obs") IsNot DBNull.Value Then Dados.OBS = dr("obs").ToString Else Dados.OBS = ""
    End Sub

    ''' <summary>
    ''' Accepts "(3, 7)" or "3,7", strips one enclosing pair of parentheses and parses each
    ''' comma-separated part as a Long in invariant culture. It rebuilds the list as "(3, 7)". An
    ''' empty part, as in "3,,7" or a blank string, fails to parse and throws.
    ''' </summary>
    Private Shared Function MontaListaIDs(lista As String) As String
        Dim conteudo = lista.Trim
        If conteudo.StartsWith("(") AndAlso conteudo.EndsWith(")") Then
            conteudo = conteudo.Substring(1, conteudo.Length - 2)
        End If

        Dim ids As New Collections.Generic.List(Of String)
        For Each parte In conteudo.Split(","c)
            Dim id As Long
            If Not Long.TryParse(parte.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id) Then
                Throw New ArgumentException("Lista de IDs inválida.", "Filtros")
            End If
            ids.Add(id.ToString(Globalization.CultureInfo.InvariantCulture))
        Next

        Return "(" & String.Join(", ", ids) & ")"
    End Function

    ''' <summary>
    ''' Delegates to Calculos for the given sheet and employee. Callers pass a zero or negative
    ''' sheet ID for future entries.
    ''' </summary>
    Private Sub RecalculaTributosFuncionario(folhaId As Integer, funcionarioId As Integer)
        Dim calBLL As New Calculos(_sessao)
        calBLL.CalcularTributacoesFuncionarios(folhaId, funcionarioId)
    End Sub

    ''' <summary>
    ''' Sums the employee's tax calculation totals into saldoFerias. It then sums item totals for
    ''' the sheet grouped by event type, adding credits and subtracting debits, and finally
    ''' subtracts the tax sum. For example, credits 3000, debits 500 and taxes 400 give 2100. Event
    ''' types other than credit and debit are ignored.
    ''' </summary>
    Public Function RetornarSaldoTotalFuncionario(folhaId As Integer, funcionarioID As Integer) As Double
        Dim cnt As New Consultas(_sessao)
        Dim SQL As New Text.StringBuilder
        Dim saldoTotal As Double
        Dim saldoFerias As Double
        Dim dtTributacoes = New Calculos(_sessao).RetornaCalculosTributacoesFuncionario(folhaId, funcionarioID)

        'Verificando se o funcionário possui tributações e somando seus valores ao saldoTotal
        For Each tributacao As DataRow In dtTributacoes.Rows
            saldoFerias += Decimal.ToDouble(tributacao("total"))
        Next

        SQL.Append("select e.tipo as tipo_valor, sum(fi.total) as total ")
        SQL.Append("from folha_itens fi inner join eventos e on fi.evento_id = e.id ")
        SQL.Append("where fi.total is not null and fi.folha_id = ")
        SQL.Append(folhaId.ToString)
        SQL.Append(" and fi.funcionario_id = ")
        SQL.Append(funcionarioID.ToString)
        SQL.Append(" group by e.tipo order by e.tipo")

        dtTributacoes = cnt.RetornaTabela(SQL.ToString, 0, False)
        dtTributacoes.Columns.Add("tipo", GetType(String))

        'Verificando o tipo do valor retornado pela consulta e definindo o saldo retornado
        For Each valor As DataRow In dtTributacoes.Rows
            ' tipo_valor holds the event type, and it is cast to TipoEvento to choose the sign.
            Select Case CType(valor("tipo_valor"), TipoEvento)
                Case TipoEvento.Credito
                    saldoTotal += valor("total")
                Case TipoEvento.Debito
                    saldoTotal -= valor("total")
            End Select
        Next

        saldoTotal -= saldoFerias

        Return saldoTotal
    End Function

#End Region

End Class
