' Manages payroll sheets stored in the folha table, along with their per-employee items
' (folha_itens) and tax rows (folha_tributos_func). Creating and altering a sheet both go through
' IncluiAlteraFolha, which validates with ChecaDados, checks that the record exists, that it is
' still open and that its description is unique, then writes and logs. A sheet counts as closed
' while encerrado_em is non-null: FecharFolha stamps it, ReabreFolha clears it, and deletion and
' alteration refuse closed sheets. InsereFuncionarioFolha builds an employee's items and then
' recalculates taxes, and RetornaTabelaResumoFolha combines item sums, taxes and TemPendencia into
' a per-employee summary.
Imports System.Text
Imports System.Collections.Generic
Imports Galnelia.DBA

Public Class Folha
    ''' <summary>
    ''' Session given to the constructor. It supplies the connection for Cria_Database and
    ''' Consultas, and the current user ID used for validation, logging and company/department
    ''' restrictions.
    ''' </summary>
    Private _sessao As Sessao

    ''' <summary>
    ''' Status returned by ExcluirFolha; checks run in the order user, closed, then row existence.
    ''' </summary>
    Public Enum ResultadoExclusaoFolha As Integer
        OK = 0
        FolhaEncerrada = 1
        RegistroNaoEncontrado = 2
        UsuarioNaoEncontrado = 3
    End Enum

    ''' <summary>
    ''' Status returned by IncluirFolha and AlterarFolha. FolhaEncerrada and RegistroNaoEncontrado
    ''' can only arise on the alteration path, where the ID is greater than 0.
    ''' </summary>
    Public Enum ResultadoGravacaoFolha As Integer
        OK = 0
        DescricaoVazia = 1
        DescricaoCaracsInvalidos = 2
        DescricaoJaExiste = 3
        FolhaEncerrada = 4
        RegistroNaoEncontrado = 5
        UsuarioNaoEncontrado = 6
    End Enum

    ''' <summary>
    ''' Status returned by InsereFuncionarioFolha; OK means the items were generated and taxes
    ''' recalculated.
    ''' </summary>
    Public Enum ResultadoInserirFuncionarioFolha As Integer
        OK = 0
        FolhaNaoEncontrada = 1
        FuncionarioNaoEncontrado = 2
        FuncionarioNaoAdmitido = 3
        FuncionarioDemitido = 4
    End Enum

    ''' <summary>
    ''' In-memory copy of one folha row, filled by LoadData. ControleReg is read back but ignored
    ''' when saving, because IncluiAlteraFolha writes the audit columns from the session and Now.
    ''' </summary>
    Structure stFolha
        Dim ID As Integer
        Dim PeriodoInicio As Date
        Dim PeriodoFim As Date
        Dim Descricao As String
        ''' <summary>
        ''' Nothing means the sheet is open; any value marks it closed.
        ''' </summary>
        Dim EncerradoEm As System.Nullable(Of Date)
        Dim DecimoTerceiro As Boolean
        Dim DataPagamento As System.Nullable(Of Date)

        Dim ControleReg As ControleDeRegistro
    End Structure

    Public Sub New(ByVal DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Clears the closing stamp so FolhaEncerrada reports the sheet as open again. Returns False
    ''' when no row matched the ID.
    ''' </summary>
    Public Function ReabreFolha(ByVal FolhaID As Integer) As Boolean
        Dim DB As IDBConnection = Cria_Database(_sessao)

        DB.Inicia_Update("folha")
        DB.Insere_Campo("encerrado_em", DBNull.Value, TiposCampos.data)
        DB.Insere_Where("id", FolhaID, TiposCampos.Inteiro, "=")

        Return DB.Atualiza > 0
    End Function

    Public Function IncluirFolha(ByVal Dados As stFolha) As ResultadoGravacaoFolha
        ' Forcing the ID to 0 sends IncluiAlteraFolha down the insert path, whatever ID the
        ' caller's struct carried.
        Dados.ID = 0
        IncluirFolha = IncluiAlteraFolha(Dados)
    End Function

    Public Function AlterarFolha(ByVal FolhaID As Integer, ByVal Dados As stFolha) As ResultadoGravacaoFolha
        ' A FolhaID of 0 or less makes IncluiAlteraFolha insert instead of update, because it
        ' branches on ID > 0.
        Dados.ID = FolhaID
        AlterarFolha = IncluiAlteraFolha(Dados)
    End Function

    Public Function ExcluirFolha(ByVal FolhaID As Integer) As ResultadoExclusaoFolha
        ' The session must carry a positive user ID before anything is touched.
        If _sessao.DadosUsuario.ID <= 0 Then
            Return ResultadoExclusaoFolha.UsuarioNaoEncontrado
        End If

        ' Closed sheets are refused before any delete runs, so nothing is partially removed.
        If FolhaEncerrada(FolhaID) Then
            Return ResultadoExclusaoFolha.FolhaEncerrada
        End If

        Dim DB As IDBConnection = Cria_Database(_sessao)

        ' Items and tax rows are deleted before the sheet row. Their affected-row counts are
        ' ignored, so a sheet with no items still proceeds.
        DB.Inicia_Delete("folha_itens")
        DB.Insere_Where("folha_id", FolhaID, TiposCampos.Inteiro, "=")
        DB.Atualiza()

        'Tributações
        DB.Inicia_Delete("folha_tributos_func")
        DB.Insere_Where("folha_id", FolhaID, TiposCampos.Inteiro, "=")
        DB.Atualiza()

        'Exclusão da folha
        DB.Inicia_Delete("folha")
        DB.Insere_Where("id", FolhaID, TiposCampos.Inteiro, "=")

        ' Only the count from the sheet-row delete decides the result. An unknown ID deletes
        ' nothing anywhere and yields RegistroNaoEncontrado.
        If DB.Atualiza > 0 Then
            modPUBLICO.GeraLog(_sessao, 64, "ID = " & FolhaID.ToString)
            Return ResultadoExclusaoFolha.OK
        Else
            Return ResultadoExclusaoFolha.RegistroNaoEncontrado
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive lookup: both sides are upper-cased. Returns 0 when AntiSQLIn rejects the
    ''' text or nothing matches, and the first row when several match. IncluiAlteraFolha relies on
    ''' this to find a newly inserted sheet, which works because duplicate descriptions are refused
    ''' there.
    ''' </summary>
    Public Function RetornaID(ByVal Descricao As String) As Integer
        Dim DB As IDBConnection = Cria_Database(_sessao)
        Dim ID As Integer = 0

        If DB.AntiSQLIn(Descricao) Then Return 0

        Using TabelaDados As DataTable = DB.RetornaTabela("select id from folha where ucase(descricao) = '" & _
                                                          Descricao.ToUpper & "'", 0)
            If TabelaDados.Rows.Count > 0 Then
                ID = CInt(TabelaDados.Rows(0).Item("id"))
            End If
        End Using

        Return ID
    End Function

    ''' <summary>
    ''' Returns an empty string when the ID has no row.
    ''' </summary>
    Public Function RetornaDescricao(ByVal FolhaID As Integer) As String
        RetornaDescricao = String.Empty

        Dim oConsultas As New Consultas(_sessao)

        Using Tabela As DataTable = oConsultas.RetornaTabela("select descricao from folha " & _
                                                             "where id = " & FolhaID.ToString, 0, False)
            If Tabela.Rows.Count > 0 Then
                RetornaDescricao = Tabela.Rows(0).Item("descricao").ToString
            End If
        End Using
    End Function

    ''' <summary>
    ''' Dados is overwritten only when the row exists; on False the caller's struct keeps whatever
    ''' it held.
    ''' </summary>
    Public Function LocalizarFolha(ByVal FolhaID As Integer, ByRef Dados As stFolha) As Boolean
        Dim DB As IDBConnection = Cria_Database(_sessao)

        Using tabela As DataTable = DB.RetornaTabela("select * from folha where id = " & FolhaID.ToString, 0)
            If tabela.Rows.Count > 0 Then
                LoadData(tabela.Rows(0), Dados)
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' A FuncionarioID of 0 checks every employee in the sheet; any other value, including
    ''' negatives, filters to that single employee.
    ''' </summary>
    Public Function TemFuncionarioSemEmailCadastrado(ByVal FolhaID As Integer, ByVal FuncionarioID As Integer) As Boolean

        If FuncionarioID = 0 Then
            Return TemFuncionarioSemEmail(FolhaID)
        Else
            Return TemFuncionarioSemEmail(FolhaID, FuncionarioID)
        End If

    End Function

    ''' <summary>
    ''' Adds one employee to a sheet by moving matching future entries into it, generating items
    ''' from the employee's automatic events, adding the health-plan item, then recalculating taxes.
    ''' Validation failures return before anything is written.
    ''' </summary>
    Public Function InsereFuncionarioFolha(ByVal FuncionarioID As Integer, _
                                           ByVal FolhaID As Integer) As ResultadoInserirFuncionarioFolha
        Dim DB As IDBConnection = Cria_Database(_sessao)
        Dim oFuncionarios As New Funcionarios(_sessao)
        Dim dadosFuncionario As New Funcionarios.stuFuncionario
        Dim oEventos As New Eventos(_sessao)
        Dim dadosEvento As New Eventos.stEvento
        Dim oFolhaItens As New FolhaItens(_sessao)
        Dim dadosFolha As New stFolha
        Dim rn As Calculos = New Calculos(_sessao)

        If Not LocalizarFolha(FolhaID, dadosFolha) Then
            Return ResultadoInserirFuncionarioFolha.FolhaNaoEncontrada
        End If

        If Not oFuncionarios.LocalizarFuncionario(FuncionarioID, dadosFuncionario) Then
            Return ResultadoInserirFuncionarioFolha.FuncionarioNaoEncontrado
        End If

        ' Admission after the period end is rejected; for example, a sheet ending on day 31 and an
        ' admission on day 1 of the next month gives FuncionarioNaoAdmitido.
        If dadosFuncionario.Admissao > dadosFolha.PeriodoFim Then
            Return ResultadoInserirFuncionarioFolha.FuncionarioNaoAdmitido
        End If

        ' Nothing for a Date is its minimum value, so an unset dismissal skips this check. A
        ' dismissal on the period start day itself is not earlier than the start and is still
        ' accepted.
        If dadosFuncionario.Demissao > Nothing AndAlso dadosFuncionario.Demissao < dadosFolha.PeriodoInicio Then
            Return ResultadoInserirFuncionarioFolha.FuncionarioDemitido
        End If

        ' Turned off on this FolhaItens instance; taxes for the employee are computed once at the
        ' end by CalcularTributacoesFuncionarios, after every item is in place.
        oFolhaItens.RecalcularTributos = False

        'Coloca os lançamentos futuros dentro do período da Folha atual se existirem
        Dim ids As String = oFolhaItens.RetornaIDsLancamentosFuturos(FuncionarioID, dadosFolha.PeriodoInicio, dadosFolha.PeriodoFim)
        ' ids is a list usable in an SQL in clause; an empty result means no future entries, so
        ' the update is skipped.
        If Not String.IsNullOrEmpty(ids) Then
            DB.Inicia_Update("folha_itens")
            DB.Insere_Campo("folha_id", FolhaID, TiposCampos.Inteiro)
            DB.Insere_Where("id", ids, TiposCampos.Inteiro, "in")
            DB.Atualiza()
        End If

        'Inclui os eventos automáticos
        Dim itens As FolhaItens.stuFolhaItens

        ' Loads the employee's configured events together with contract type, hours, salary and
        ' the event's column type. The employee must not be flagged invisivel.
        Using tabela As DataTable = DB.RetornaTabela("select fe.*, f.carga_horaria, f.salario, f.tipo_contrato, " & _
                                                     "e.tipo_coluna_p4 " & _
                                                     "from funcionarios_eventos fe " & _
                                                     "inner join funcionarios f on fe.funcionario_id = f.id " & _
                                                     " inner join eventos e on fe.evento_id = e.id " & _
                                                     "where f.invisivel = " & DB.BooleanSQL(False) & _
                                                     " and f.id = " & FuncionarioID.ToString, 0)
            Dim temMensalista As Boolean
            Dim dia As Integer
            Dim ProxData As Date
            Dim CalculoMensalista As Boolean

            For Each itemEventoAuto As DataRow In tabela.Rows
                ' Reset on each row so a skipped date from the previous event does not suppress
                ' this one.
                temMensalista = False

                ' A fresh struct per row keeps values from the previous event from leaking into
                ' this item.
                itens = New FolhaItens.stuFolhaItens
                itens.FolhaID = FolhaID
                itens.EventoID = CInt(itemEventoAuto.Item("evento_id"))
                itens.FuncionarioID = CInt(itemEventoAuto.Item("funcionario_id"))

                ' Events that no longer exist are skipped silently.
                If Not oEventos.LocalizarEvento(itens.EventoID, dadosEvento) Then
                    Continue For
                End If

                ' The lancamento byte picks how the item is dated and valued. Values other than
                ' the two handled cases leave the fresh struct's defaults, though the salary rule
                ' below may still fill them.
                Select Case CType(CByte(itemEventoAuto.Item("lancamento")),  _
                                  FuncionariosEventos.TipoFuncionarioEventoLancamento)

                    ' Dated at the period start with quantity, unit and total left as Nothing;
                    ' TemPendencia treats items with null values as pending.
                    Case FuncionariosEventos.TipoFuncionarioEventoLancamento.PreenchidoFolhaPagamento
                        itens.Data = dadosFolha.PeriodoInicio
                        itens.Quantidade = Nothing
                        itens.Unitario = Nothing
                        itens.Total = Nothing

                    ' Places the event on its configured day at or after the period start.
                    ' Example: the period starts on day 16 and dia is 5, so 5 < 16 moves to the
                    ' next month, and AddDays(5 − 16) lands on day 5 there. A dia of 31 in a
                    ' 30-day month is clamped to 30.
                    Case FuncionariosEventos.TipoFuncionarioEventoLancamento.ValorFixo
                        ProxData = dadosFolha.PeriodoInicio
                        dia = CInt(itemEventoAuto.Item("dia"))

                        If dia < ProxData.Day Then 'Já passou o dia então é para o próximo mês
                            ProxData = ProxData.AddMonths(1)
                        End If

                        If dia > Date.DaysInMonth(ProxData.Year, ProxData.Month) Then
                            dia = Date.DaysInMonth(ProxData.Year, ProxData.Month)
                        End If

                        ProxData = ProxData.AddDays(dia - ProxData.Day)

                        ' Only dates inside the period produce an item; a later date sets
                        ' temMensalista, which suppresses the insert at the end of the loop.
                        If ProxData <= dadosFolha.PeriodoFim Then
                            itens.Data = ProxData

                            ' Hour-based events store their quantity in the unit Minutos returns
                            ' for one hour; other events use a quantity of 1.
                            If dadosEvento.TipoValor = Eventos.TipoValor.Horas Then
                                itens.Quantidade = Minutos("01:00")
                            Else
                                itens.Quantidade = 1
                            End If

                            itens.Unitario = CDbl(itemEventoAuto.Item("valor"))
                            itens.Total = CDbl(itemEventoAuto.Item("valor"))
                        Else
                            temMensalista = True
                        End If
                End Select

                ' When all three codes are 0, salary data replaces whatever the Select Case set.
                ' Example: carga_horaria 220 and salario 2200 give a unit of 10. For hour events
                ' the quantity then becomes 13200 while the unit stays 10, because the
                ' multiplication happens after the division.
                CalculoMensalista = dadosEvento.ImportUsoMensalista = 0 AndAlso _
                                    CByte(itemEventoAuto.Item("tipo_contrato")) = 0 AndAlso _
                                    CByte(itemEventoAuto.Item("tipo_coluna_p4")) = 0

                If CalculoMensalista Then
                    itens.Quantidade = CDbl(itemEventoAuto.Item("carga_horaria"))
                    itens.Total = CDbl(itemEventoAuto.Item("salario"))

                    ' Zero contracted hours would divide by zero, so the unit is set to 0 instead.
                    If itens.Quantidade = 0 Then
                        itens.Unitario = 0
                    Else
                        itens.Unitario = itens.Total / itens.Quantidade
                    End If

                    If dadosEvento.TipoValor = Eventos.TipoValor.Horas Then
                        itens.Quantidade *= 60
                    End If
                End If

                ' The flag is set only when a fixed-value date fell beyond the period end.
                If Not temMensalista Then
                    oFolhaItens.IncluiFolhaItem(itens)
                End If
            Next
        End Using

        ' Added after the event items, so the tax calculation below sees it too.
        AdicionaEventoPlanoSaude(FolhaID, dadosFolha.PeriodoInicio, FuncionarioID)

        rn.CalcularTributacoesFuncionarios(FolhaID, FuncionarioID)

        Return ResultadoInserirFuncionarioFolha.OK
    End Function

    ''' <summary>
    ''' Adds one item, dated at the period start, with quantity 1 and the plan's total value. It
    ''' runs only when the employee is set for automatic health-plan calculation, and the event
    ''' comes from the first entry of the plan's ListaFaixas.
    ''' </summary>
    Private Sub AdicionaEventoPlanoSaude(ByVal FolhaID As Integer, _
                                         ByVal PeriodoInicioFolha As Date, _
                                         ByVal FuncionarioID As Integer)
        Dim oFuncionario As Funcionarios = New Funcionarios(_sessao)
        Dim dadosPlano As PlanoSaude.stuDADOS_PLANO_SAUDE = New PlanoSaude.stuDADOS_PLANO_SAUDE
        Dim itemFolha As FolhaItens.stuFolhaItens = New FolhaItens.stuFolhaItens

        Dim oPlanoSaude As PlanoSaude = New PlanoSaude(_sessao)
        Dim oFolhaItens As FolhaItens = New FolhaItens(_sessao)

        If oFuncionario.RetornaCalculoAutomaticoPlanoSaude(FuncionarioID) Then
            dadosPlano = oPlanoSaude.RetornarDadosPlanoSaude(FuncionarioID)
            itemFolha.FolhaID = FolhaID
            itemFolha.EventoID = dadosPlano.ListaFaixas.Item(0).EventoID
            itemFolha.FuncionarioID = FuncionarioID
            itemFolha.Unitario = dadosPlano.ValorTotalPlano
            itemFolha.Quantidade = 1
            itemFolha.Total = dadosPlano.ValorTotalPlano
            itemFolha.Data = PeriodoInicioFolha

            oFolhaItens.IncluiFolhaItem(itemFolha)
        End If

    End Sub

    ''' <summary>
    ''' Deletes the employee's tax rows and then their items for this sheet. Nothing is returned, so
    ''' the caller cannot tell whether any rows existed.
    ''' </summary>
    Public Sub RemoveFuncionarioFolha(ByVal FuncionarioID As Integer, ByVal FolhaID As Integer)
        Dim DB As IDBConnection = Cria_Database(_sessao)

        DB.Inicia_Delete("folha_tributos_func")
        DB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
        DB.Insere_Where("folha_id", FolhaID, TiposCampos.Inteiro, "=")
        DB.Atualiza()

        DB.Inicia_Delete("folha_itens")
        DB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
        DB.Insere_Where("folha_id", FolhaID, TiposCampos.Inteiro, "=")
        DB.Atualiza()
    End Sub

    ''' <summary>
    ''' Returns False for an unknown ID as well as for an open sheet, so callers treat a missing
    ''' sheet as open.
    ''' </summary>
    Public Function FolhaEncerrada(ByVal FolhaID As Integer) As Boolean
        Dim oConsultas As New Consultas(_sessao)

        FolhaEncerrada = False

        Using Tabela As DataTable = oConsultas.RetornaTabela("select encerrado_em from folha " & _
                                                             "where id = " & FolhaID.ToString, 0, False)
            If Tabela.Rows.Count > 0 Then
                If Tabela.Rows(0).Item("encerrado_em") IsNot DBNull.Value Then
                    FolhaEncerrada = True
                End If
            End If
        End Using
    End Function

    ''' <summary>
    ''' Stamps the current local time. Deletion and alteration then refuse the sheet until
    ''' ReabreFolha clears the stamp.
    ''' </summary>
    Public Sub FecharFolha(ByVal FolhaID As Integer)
        Dim DB As IDBConnection = Cria_Database(_sessao)

        DB.Inicia_Update("folha")
        DB.Insere_Campo("encerrado_em", Now, TiposCampos.data)
        DB.Insere_Where("id", FolhaID, TiposCampos.Inteiro, "=")
        DB.Atualiza()
    End Sub

    ''' <summary>
    ''' Builds an SQL in-list of distinct employees with items, for example "(3, 7, 12)". Returns an
    ''' empty string when the sheet has no items.
    ''' </summary>
    Public Function RetornaIDsFuncionariosFolha(ByVal FolhaID As Integer) As String
        Dim oConsultas As New Consultas(_sessao)
        Dim TextoSB As New StringBuilder

        Using Tabela As DataTable = oConsultas.RetornaTabela("select distinct funcionario_id from folha_itens " & _
                                                             "where folha_id = " & FolhaID.ToString, 0, False)

            For Each Linha As DataRow In Tabela.Rows

                If TextoSB.Length > 0 Then
                    TextoSB.Append(", ")
                End If

                TextoSB.Append(Linha.Item("funcionario_id"))

            Next

        End Using

        If TextoSB.Length > 0 Then
            TextoSB.Insert(0, "(")
            TextoSB.Append(")")
        End If

        Return TextoSB.ToString
    End Function

    ''' <summary>
    ''' One row per visible employee with items in the sheet, within the user's company and
    ''' department restrictions. saldo is earnings (tipo 0) minus deductions (tipo 1); total is
    ''' every non-deduction type minus deductions; both then lose the employee's taxes. Saldo and
    ''' Total are reset here, but TemPendencia is only ever set to True, so the caller must start it
    ''' at False.
    ''' </summary>
    Public Function RetornaTabelaResumoFolha(ByVal FolhaID As Integer, ByRef Saldo As Double, _
                                             ByRef Total As Double, ByRef TemPendencia As Boolean) As DataTable
        Dim oConsultas As New Consultas(_sessao)
        Dim Tabela As DataTable

        Dim SQLBuilder As New StringBuilder
        Dim oUsuario As New Usuarios(_sessao)

        Dim IDsFuncionarios As String
        Dim rn As New Calculos(_sessao)

        Dim TotalTributacoes As Double

        Saldo = 0
        Total = 0

        SQLBuilder.Append("select f.id, f.nome, dpto.descricao as departamento,")
        SQLBuilder.Append(" case when c.total is null then 0 else c.total end - case when d.total is null then 0 else d.total end as saldo,")
        SQLBuilder.Append(" case when t.total is null then 0 else t.total end - case when d.total is null then 0 else d.total end as total")

        SQLBuilder.Append(" from funcionarios f")
        SQLBuilder.Append(" inner join departamentos dpto on f.departamento_id = dpto.id")

        'Resultado
        SQLBuilder.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        SQLBuilder.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo <> 1")
        SQLBuilder.Append(" and fi.folha_id = " & FolhaID.ToString)
        SQLBuilder.Append(" and fi.total is not null group by fi.funcionario_id) t on t.funcionario_id = f.id")

        'Deduções
        SQLBuilder.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        SQLBuilder.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo = 1")
        SQLBuilder.Append(" and fi.folha_id = " & FolhaID.ToString)
        SQLBuilder.Append(" and fi.total is not null group by fi.funcionario_id) d on d.funcionario_id = f.id")

        'Proventos
        SQLBuilder.Append(" left join (select fi.funcionario_id, sum(fi.total) as total from folha_itens fi ")
        SQLBuilder.Append(" inner join eventos e on fi.evento_id = e.id where e.tipo = 0")
        SQLBuilder.Append(" and fi.folha_id = " & FolhaID.ToString)
        SQLBuilder.Append(" and fi.total is not null group by fi.funcionario_id) c on c.funcionario_id = f.id")

        SQLBuilder.Append(" where f.invisivel = ")
        SQLBuilder.Append(oConsultas.BooleanSQL(False))

        IDsFuncionarios = RetornaIDsFuncionariosFolha(FolhaID)

        ' With no employees in the sheet, an f.id = 0 condition replaces an empty in-list that
        ' would be invalid SQL.
        If Not String.IsNullOrEmpty(IDsFuncionarios) Then
            SQLBuilder.Append(" and f.id in ")
            SQLBuilder.Append(IDsFuncionarios)
        Else
            SQLBuilder.Append(" and f.id = 0")
        End If

        'Restrições da tabela funcionarios
        IDsFuncionarios = oUsuario.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
        ' Empty restriction strings mean no company or department limit for this user.
        If Not String.IsNullOrEmpty(IDsFuncionarios) Then
            SQLBuilder.Append(" and f.empresa_id in ")
            SQLBuilder.Append(IDsFuncionarios)
        End If

        IDsFuncionarios = oUsuario.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
        If Not String.IsNullOrEmpty(IDsFuncionarios) Then
            SQLBuilder.Append(" and f.departamento_id in ")
            SQLBuilder.Append(IDsFuncionarios)
        End If

        ' Example for one row: earnings 3000, another non-deduction type 200, deductions 500 and
        ' taxes 300 give saldo 3000 − 500 − 300 = 2200 and total 3200 − 500 − 300 = 2400.
        Tabela = oConsultas.RetornaTabela(SQLBuilder.ToString, 0, False)

        ' The query's computed columns are made writable so the loop can subtract taxes in place.
        Tabela.Columns("saldo").ReadOnly = False
        Tabela.Columns("total").ReadOnly = False
        Tabela.Columns.Add("pendente", GetType(Boolean))

        For Each Linha As DataRow In Tabela.Rows

            TotalTributacoes = rn.RetornaTotalTributacoesFuncionario(FolhaID, CInt(Linha.Item("id")))
            Linha.Item("saldo") = CDbl(Linha.Item("saldo")) - TotalTributacoes
            Linha.Item("total") = CDbl(Linha.Item("total")) - TotalTributacoes

            'Totais do rodapé
            Saldo += CDbl(Linha.Item("saldo"))
            Total += CDbl(Linha.Item("total"))

            ' Me. is needed because the ByRef parameter TemPendencia hides the method of the same
            ' name.
            If Me.TemPendencia(FolhaID, CInt(Linha.Item("id"))) Then
                Linha.Item("pendente") = True
                TemPendencia = True
            Else
                Linha.Item("pendente") = False
            End If
        Next

        Dim view As DataView = Tabela.DefaultView
        ' Pending employees sort first, then by name; ToTable returns a sorted copy rather than
        ' the original table.
        view.Sort = "pendente desc, nome asc"

        Return view.ToTable
    End Function

    Public Function TemPendencia(ByVal FolhaID As Integer) As Boolean
        ' Integer.MinValue fails the FuncionarioID > 0 test, so the whole sheet is checked.
        Return TemPendencia(FolhaID, Integer.MinValue)
    End Function

    Public Function TemPendencia(ByVal FolhaID As Integer, ByVal FuncionarioID As Integer) As Boolean
        Dim oConsultas As New Consultas(_sessao)
        Dim SQLBuilder As New StringBuilder

        ' An item is pending when any of quantity, unit or total is null, as happens with items
        ' generated for PreenchidoFolhaPagamento events.
        SQLBuilder.Append("select id from folha_itens where (quantidade is null or unitario is null or total is null) ")
        SQLBuilder.Append("and folha_id = " & FolhaID.ToString)

        If FuncionarioID > 0 Then
            SQLBuilder.Append(" and funcionario_id = ")
            SQLBuilder.Append(FuncionarioID.ToString)
        End If

        If oConsultas.TemRegistros(SQLBuilder.ToString, 1) Then
            TemPendencia = True
        Else
            TemPendencia = False
        End If
    End Function

    ''' <summary>
    ''' IDs of every sheet whose encerrado_em is null, in the order the query returns them; an empty
    ''' array when all are closed.
    ''' </summary>
    Public Function RetornaFolhasEmAberto() As Integer()
        Dim lista As New List(Of Integer)

        Dim oConsultas As New Consultas(_sessao)

        Using tabela As DataTable = oConsultas.RetornaTabela("select id from folha where encerrado_em is null", 0, False)
            For Each linha As DataRow In tabela.Rows
                lista.Add(CInt(linha.Item("id")))
            Next
        End Using

        Return lista.ToArray
    End Function

    ''' <summary>
    ''' Maps a folha row into the struct. Null closing and payment dates become Nothing, and a
    ''' never-altered record gets AlteracaoIDUsuario = Integer.MinValue.
    ''' </summary>
    Private Sub LoadData(ByVal dr As DataRow, ByRef Dados As stFolha)
        Dados.ID = CInt(dr.Item("id"))
        Dados.PeriodoInicio = CDate(dr.Item("periodo_inicio"))
        Dados.PeriodoFim = CDate(dr.Item("periodo_fim"))
        Dados.Descricao = dr.Item("descricao").ToString
        Dados.DecimoTerceiro = CBool(dr.Item("decimo_terceiro"))

        If dr.Item("encerrado_em") Is DBNull.Value Then
            Dados.EncerradoEm = Nothing
        Else
            Dados.EncerradoEm = CDate(dr.Item("encerrado_em"))
        End If

        If dr.Item("data_pagamento") Is DBNull.Value Then
            Dados.DataPagamento = Nothing
        Else
            Dados.DataPagamento = CDate(dr.Item("data_pagamento"))
        End If

        Dados.ControleReg.CriacaoIDUsuario = CInt(dr.Item("criacao_usu_id"))
        Dados.ControleReg.CriacaoData = CDate(dr.Item("criacao_data"))

        If dr.Item("alteracao_usu_id") Is DBNull.Value Then
            Dados.ControleReg.AlteracaoIDUsuario = Integer.MinValue
        Else
            Dados.ControleReg.AlteracaoIDUsuario = CInt(dr.Item("alteracao_usu_id"))
        End If

        If dr.Item("alteracao_data") Is DBNull.Value Then
            Dados.ControleReg.AlteracaoData = Nothing
        Else
            Dados.ControleReg.AlteracaoData = CDate(dr.Item("alteracao_data"))
        End If

    End Sub

    ''' <summary>
    ''' Dados is ByRef so the trimmed description is the one that is saved and compared for
    ''' duplicates. A description of only spaces trims to empty and yields DescricaoVazia. The
    ''' checks stop at the first failure.
    ''' </summary>
    Private Function ChecaDados(ByRef Dados As stFolha, _
                                ByVal xDB As IDBConnection) As ResultadoGravacaoFolha

        If Not String.IsNullOrEmpty(Dados.Descricao) Then
            Dados.Descricao = Dados.Descricao.Trim
        End If

        If String.IsNullOrEmpty(Dados.Descricao) Then
            Return ResultadoGravacaoFolha.DescricaoVazia

        ElseIf xDB.AntiSQLIn(Dados.Descricao) Then
            Return ResultadoGravacaoFolha.DescricaoCaracsInvalidos

        ElseIf _sessao.DadosUsuario.ID <= 0 Then
            Return ResultadoGravacaoFolha.UsuarioNaoEncontrado

        End If

        Return ResultadoGravacaoFolha.OK
    End Function
    ''' <summary>
    ''' Shared insert/update path, chosen by Dados.ID &gt; 0. All checks finish before any write,
    ''' and the write is followed by a log entry.
    ''' </summary>
    Private Function IncluiAlteraFolha(ByVal Dados As stFolha) As ResultadoGravacaoFolha
        'Retorno da rotina
        Dim Retorno As ResultadoGravacaoFolha = ResultadoGravacaoFolha.OK

            'Conexão com o Banco
            Dim DB As IDBConnection = Cria_Database(_sessao)

            'Checa os dados
            Retorno = ChecaDados(Dados, DB)
            If Retorno <> ResultadoGravacaoFolha.OK Then
                Return Retorno
            End If

            ' The existence and closed-state checks apply only to alterations; inserts skip them.
            If Dados.ID > 0 Then
                'Verifica se o registro existe
                If Not DB.TemRegistros("select id from folha where id = " & Dados.ID.ToString, 0) Then
                    Return ResultadoGravacaoFolha.RegistroNaoEncontrado
                End If

                'Verifica se a folha está encerrada
                If FolhaEncerrada(Dados.ID) Then
                    Return ResultadoGravacaoFolha.FolhaEncerrada
                End If
            End If

            'Verifica se a descrição já existe
            If DB.TemRegistros("select id from folha where " & _
                               "ucase(descricao) = '" & Dados.Descricao.ToUpper & _
                               "' and id <> " & Dados.ID.ToString, 0) Then

                ' Reached when another sheet has the same description, ignoring case. The id <>
                ' clause excludes the sheet being altered; on insert the ID is 0, so every row
                ' counts.
                Return ResultadoGravacaoFolha.DescricaoJaExiste
            End If

            'Prepara a gravação da folha
            If Dados.ID > 0 Then
                DB.Inicia_Update("folha")
                DB.Insere_Where("id", Dados.ID, TiposCampos.Inteiro, "=")
            Else
                DB.Inicia_Insert("folha")
            End If

            DB.Insere_Campo("periodo_inicio", Dados.PeriodoInicio, TiposCampos.data)
            DB.Insere_Campo("periodo_fim", Dados.PeriodoFim, TiposCampos.data)
            DB.Insere_Campo("descricao", Dados.Descricao, TiposCampos.Texto)
            DB.Insere_Campo("decimo_terceiro", Dados.DecimoTerceiro, TiposCampos.Booleano)

            ' The dates come straight from the struct, so a save can carry a closing date.
            ' Alterations reach this point only for sheets that were open at the check above.
            If Dados.EncerradoEm Is Nothing Then
                DB.Insere_Campo("encerrado_em", Nothing, TiposCampos.data)
            Else
                DB.Insere_Campo("encerrado_em", Dados.EncerradoEm, TiposCampos.data)
            End If

            If Dados.DataPagamento Is Nothing Then
                DB.Insere_Campo("data_pagamento", Nothing, TiposCampos.data)
            Else
                DB.Insere_Campo("data_pagamento", Dados.DataPagamento, TiposCampos.data)
            End If

            ' The audit columns use the session user and the current time: alteration fields on
            ' update, creation fields on insert.
            If Dados.ID > 0 Then
                DB.Insere_Campo("alteracao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
                DB.Insere_Campo("alteracao_data", Now, TiposCampos.data)
            Else
                DB.Insere_Campo("criacao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
                DB.Insere_Campo("criacao_data", Now, TiposCampos.data)
            End If

            'Executa a gravação da folha
            DB.Atualiza()

            'Gera o log
            If Dados.ID > 0 Then
                ' Log code 63 is used for alterations and 62 for inserts, each with the sheet ID.
                modPUBLICO.GeraLog(_sessao, 63, "ID = " & Dados.ID.ToString)
            Else
                ' The new ID is found again by description, which the duplicate check keeps
                ' unique. It is used only in the log text, since the function returns just the
                ' status.
                Dados.ID = RetornaID(Dados.Descricao)
                modPUBLICO.GeraLog(_sessao, 62, "ID = " & Dados.ID.ToString)
            End If

            'Finaliza sem erros
            Return Retorno
    End Function

    ''' <summary>
    ''' True when any visible employee with items in the sheet, optionally only xID_FUNCIONARIO, has
    ''' a null email, within the user's department and company restrictions. An empty-string email
    ''' does not count as missing here.
    ''' </summary>
    Private Function TemFuncionarioSemEmail(ByVal FolhaID As Integer, _
                                            Optional ByVal xID_FUNCIONARIO As Integer? = Nothing) As Boolean

        Dim oConsultas As New Consultas(_sessao)
        Dim SQLBuilder As New StringBuilder


        SQLBuilder.Append("select f.id from funcionarios f, folha_itens fi where f.email is null ")

        SQLBuilder.Append(" and fi.folha_id = ")
        SQLBuilder.Append(FolhaID)

        If xID_FUNCIONARIO IsNot Nothing Then
            SQLBuilder.Append(" and f.id = ")
            SQLBuilder.Append(xID_FUNCIONARIO.Value)
        End If

        SQLBuilder.Append(" and fi.funcionario_id = f.id ")

        SQLBuilder.Append(" and f.invisivel = ")
        SQLBuilder.Append(oConsultas.BooleanSQL(False))

        Dim ids As String = ""
        Dim oUsuario As New Usuarios(_sessao)

        ids = oUsuario.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)
        If ids <> "" Then
            SQLBuilder.Append(" and f.departamento_id in ")
            SQLBuilder.Append(ids)
        End If

        ids = oUsuario.RetornaRestricoesEmpresas(_sessao.DadosUsuario.ID)
        If ids <> "" Then
            SQLBuilder.Append(" and f.empresa_id in ")
            SQLBuilder.Append(ids)
        End If

        If oConsultas.TemRegistros(SQLBuilder.ToString, 0) Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
