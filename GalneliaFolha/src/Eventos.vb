' Manages event records in the eventos table: it reads them into stEvento, validates and saves
' them, deletes them once nothing references them, and keeps their display order and their links
' to tributos_func entries. Every database call builds its connection from the shared minhaSessao,
' which also supplies the current user ID checked before an event is saved or deleted, and the
' session passed to GeraLog. IncluirEvento and AlterarEvento both lead into IncluiAlteraEvento,
' which consults RestricoesCadastros, runs ChecaDados, checks uniqueness and then writes every
' column. LocalizarEvento goes the other way through LoadData. Validation and reference failures
' come back as values of ResultadoGravacaoEvento and ResultadoExclusaoEvento.
Imports Galnelia.DBA

Public Class Eventos

    ' Objetos
    Private minhaSessao As Sessao

    ''' <summary>
    ''' Stored in tipo_coluna_p4; a null column loads as Calculos, and Eventos cannot be combined
    ''' with ImportarColunaEmDias (see ChecaDados).
    ''' </summary>
    Public Enum TipoColunaP4 As Byte
        Calculos = 0
        Eventos = 1
    End Enum

    Public Enum TipoValor As Byte
        Numerico = 0
        Horas = 1
    End Enum

    Public Enum TipoUsoMensalista As Byte
        SalarioBase = 0
        ProporcionalHoraTrabalho = 1
    End Enum

    ''' <summary>
    ''' Stored in import_modo_calculo; when that column is null, LoadData leaves the field as it
    ''' already was.
    ''' </summary>
    Public Enum ModoCalculoImportacao As Byte
        ValorExato = 0
        TabelaEquivalencia = 1
    End Enum

    ''' <summary>
    ''' In-memory copy of one eventos row; ID 0 means a new event for IncluiAlteraEvento, and the
    ''' nullable ImportMultiplicador and PercentualMaximoDesconto correspond to columns that may be
    ''' null.
    ''' </summary>
    Public Structure stEvento
        Public ID As Integer
        Public Numero As String
        Public NomeReduzido As String
        Public Descricao As String
        Public Tipo As TipoEvento
        Public TipoValor As TipoValor
        Public Agrupar As Boolean
        Public IncluirAuto As Boolean
        Public ColunaP4 As String
        Public TipoColunaP4 As TipoColunaP4
        ''' <summary>
        ''' Not a column of its own: LoadData sets it True exactly when import_multiplicador is not
        ''' null, and ChecaDados requires a positive ImportMultiplicador whenever it is True.
        ''' </summary>
        Public UsaImportMultiplicador As Boolean
        Public ImportMultiplicador As Double?
        Public ImportUsoMensalista As TipoUsoMensalista
        Public Ordem As Integer
        Public IgnorarCustoMensal As Boolean
        Public PermiteLancamentoFuturo As Boolean
        Public IgnorarImpressaoHolerite As Boolean
        Public ImportarColunaEmDias As Boolean
        Public PercentualMaximoDesconto As Double?
        Public ImportModoCalculo As ModoCalculoImportacao
    End Structure

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Passes True, so no filter on ignorar_impressao_holerite is applied and every event linked to
    ''' the employee is returned.
    ''' </summary>
    Public Function RetornaEventosFuncionario(ByVal funcionarioID As Integer) As Integer()
        Return RetornaEventosFuncionario(funcionarioID, True)
    End Function

    Public Function RetornaEventosFuncionario(ByVal funcionarioID As Integer, ignorarImpressaoHolerite As Boolean) As Integer()
        Dim myCnfg As New Consultas(minhaSessao)
        Dim qryTab As DataTable
        Dim mySQL As System.Text.StringBuilder
        Dim RetVal() As Integer

        mySQL = New System.Text.StringBuilder
        mySQL.Append("select evento_id from funcionarios_eventos ")
        ' Only when the flag is False is eventos joined in, and then only events whose
        ' ignorar_impressao_holerite is False are kept; passing True skips the join instead of
        ' filtering for True.
        If Not ignorarImpressaoHolerite Then
            mySQL.Append(", eventos ")
        End If
        mySQL.Append(" where funcionario_id = ")
        mySQL.Append(funcionarioID)

        If Not ignorarImpressaoHolerite Then
            mySQL.Append(" and eventos.id = funcionarios_eventos.evento_id")
            mySQL.Append(" and eventos.ignorar_impressao_holerite =")
            mySQL.Append(myCnfg.BooleanSQL(ignorarImpressaoHolerite))
        End If

        qryTab = myCnfg.RetornaTabela(mySQL.ToString, 0, False)
        ' With no rows this ReDims to -1, which yields an empty array rather than Nothing.
        ReDim RetVal(qryTab.Rows.Count - 1)
        For i = 0 To qryTab.Rows.Count - 1
            RetVal(i) = CInt(qryTab.Rows(i).Item(0))
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Members after OK number up from 1 in declaration order, so inserting a member in the middle
    ''' renumbers every member below it for any caller that keeps the integer.
    ''' </summary>
    Public Enum ResultadoGravacaoEvento As Integer
        OK = 0
        DescricaoVazia
        DescricaoCaracsInvalidos
        DescricaoJaExiste
        NomeReduzidoVazio
        NomeReduzidoCaracsInvalidos
        NomeReduzidoJaExiste
        NumeroCaracsInvalidos
        ColunaP4CaracsInvalidos
        ImportMultiplicadorInvalido
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
        EventoNaoPodeSerEmDias
        ColunaEmDiasDeveSerNumerico
        PercentualMaximoDescontoInvalido
    End Enum

    Public Function IncluirEvento(ByVal Evento As stEvento) As ResultadoGravacaoEvento
        ' Forcing ID to 0 makes IncluiAlteraEvento take the insert branch whatever ID the caller
        ' left in the structure.
        Evento.ID = 0
        Return IncluiAlteraEvento(Evento)
    End Function

    Public Function AlterarEvento(ByVal EventoID As Integer, ByVal Evento As stEvento) As ResultadoGravacaoEvento
        ' A non-positive EventoID would be treated as an insert, because IncluiAlteraEvento
        ' decides by ID > 0.
        Evento.ID = EventoID
        Return IncluiAlteraEvento(Evento)
    End Function

    Public Enum ResultadoExclusaoEvento As Integer
        OK = 0
        RegistroEmLancamentosFuturos
        RegistroEmFolha
        RegistrosEmFuncionarios
        RegistrosEmPlanoSaude
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Function ExcluirEvento(ByVal EventoID As Integer) As ResultadoExclusaoEvento
        Dim myDB As IDBConnection

        ' The current user must have a positive ID before any restriction or reference check runs.
        If minhaSessao.DadosUsuario.ID <= 0 Then Return ResultadoExclusaoEvento.UsuarioNaoEncontrado

        Dim restricoes As New RestricoesCadastros(minhaSessao)
        ' When VerificaRestricaoCadastro returns True, the method returns OK without deleting
        ' anything.
        If restricoes.VerificaRestricaoCadastro(minhaSessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Eventos, RestricoesCadastros.TiposAcao.Excluir) Then
            Return ResultadoExclusaoEvento.OK
        End If

        myDB = Cria_Database(minhaSessao)

        ' Reference checks run in a fixed order and return at the first hit: items without a
        ' folha_id, then items with one, then funcionarios_eventos, then the plano saúde tables.
        ' Nothing is deleted unless all of them pass.
        If myDB.TemRegistros("select id from folha_itens where folha_id is null and evento_id = " & EventoID.ToString, 0) Then
            Return ResultadoExclusaoEvento.RegistroEmLancamentosFuturos
        End If

        If myDB.TemRegistros("select id from folha_itens where folha_id is not null and evento_id = " & EventoID.ToString, 0) Then
            Return ResultadoExclusaoEvento.RegistroEmFolha
        End If

        If myDB.TemRegistros("select evento_id from funcionarios_eventos where evento_id = " & EventoID.ToString, 0) Then
            Return ResultadoExclusaoEvento.RegistrosEmFuncionarios
        End If

        ' OrElse stops at the first table with rows. des_cond_plano_saude is checked only when
        ' ESPECIAL_WELLELIX_PHD is set.
        If myDB.TemRegistros("SELECT evento_id FROM plano_saude_faixas WHERE evento_id = " & EventoID, 0) OrElse
           (ESPECIAL_WELLELIX_PHD AndAlso myDB.TemRegistros("SELECT evento_id FROM des_cond_plano_saude WHERE evento_id = " & EventoID, 0)) Then
            Return ResultadoExclusaoEvento.RegistrosEmPlanoSaude
        End If

        ' Child rows in eventos_tributos and eventos_equivalencia are removed before the eventos
        ' row itself; these two deletes run even when no event has this ID.
        myDB.Inicia_Delete("eventos_tributos")
        myDB.Insere_Where("evento_id", EventoID, TiposCampos.Inteiro, "=")
        myDB.Atualiza()

        myDB.Inicia_Delete("eventos_equivalencia")
        myDB.Insere_Where("evento_id", EventoID, TiposCampos.Inteiro, "=")
        myDB.Atualiza()

        myDB.Inicia_Delete("eventos")
        myDB.Insere_Where("id", EventoID, TiposCampos.Inteiro, "=")
        ' Atualiza returns the affected row count; zero means no event had this ID, and in that
        ' case no log is written.
        If myDB.Atualiza() = 0 Then
            Return ResultadoExclusaoEvento.RegistroNaoEncontrado
        End If
        GeraLog(minhaSessao, TiposLogs.ExclusaoEvento, "ID = " & EventoID.ToString)

        Return ResultadoExclusaoEvento.OK
    End Function

    Public Function RetornaID(ByVal Descricao As String) As Integer
        Dim RetVal As Integer = 0
        Dim myDB As IDBConnection

        myDB = Cria_Database(minhaSessao)
        ' Returns 0 both when AntiSQLIn flags the text and when no event matches, so callers see 0
        ' as not found.
        If myDB.AntiSQLIn(Descricao) Then Return 0
        ' The comparison is case-insensitive, because the column is upper-cased with ucase and the
        ' argument with ToUpper: 'Bonus' matches a stored 'BONUS'. IncluiAlteraEvento keeps
        ' descriptions unique the same way, so the first row is the only one expected.
        Using myTab As DataTable = myDB.RetornaTabela("select id from eventos where ucase(descricao) = '" & Descricao.ToUpper & "'", 0)
            If myTab.Rows.Count > 0 Then
                RetVal = CType(myTab.Rows(0).Item("id"), Integer)
            End If
        End Using
        Return RetVal
    End Function

    Public Function RetornaDescricao(ByVal EventoID As Integer) As String
        Dim RetVal As String = ""
        Dim myConsultas As New Consultas(minhaSessao)

        ' Returns an empty string when no event has this ID.
        Using myTab As DataTable = myConsultas.RetornaTabela("select descricao from eventos where id = " & EventoID.ToString, 0, False)
            If myTab.Rows.Count > 0 Then
                RetVal = myTab.Rows(0).Item("descricao").ToString
            End If
        End Using
        Return RetVal
    End Function

    Public Function LocalizarEvento(ByVal EventoID As Integer, ByRef Dados As stEvento) As Boolean
        Dim myDB As IDBConnection

        myDB = Cria_Database(minhaSessao)
        ' Dados is filled only when the row exists; on False it keeps whatever the caller passed
        ' in.
        Using myTab As DataTable = myDB.RetornaTabela("select * from eventos where id = " & EventoID.ToString, 0)
            If myTab.Rows.Count > 0 Then
                LoadData(myTab.Rows(0), Dados)
                LocalizarEvento = True
            Else
                LocalizarEvento = False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Copies one eventos row into Dados; nullable text columns become empty strings, while columns
    ''' such as tipo, agrupar and ordem are converted directly.
    ''' </summary>
    Private Sub LoadData(ByVal dr As DataRow, ByRef Dados As stEvento)
        Dados.ID = CInt(dr("id"))
        Dados.Numero = If(dr("numero") Is DBNull.Value, "", dr("numero").ToString)
        Dados.NomeReduzido = If(dr("nome_reduzido") Is DBNull.Value, "", dr("nome_reduzido").ToString)
        Dados.Descricao = dr("descricao").ToString
        Dados.Tipo = CType(CByte(dr("tipo")), TipoEvento)
        Dados.Agrupar = CBool(dr("agrupar"))
        Dados.IncluirAuto = CBool(dr("incluir_auto"))
        Dados.ColunaP4 = If(dr("coluna_p4") Is DBNull.Value, "", dr("coluna_p4").ToString)
        Dados.TipoColunaP4 = If(dr("tipo_coluna_p4") Is DBNull.Value, TipoColunaP4.Calculos, CType(CByte(dr("tipo_coluna_p4")), TipoColunaP4))
        If (dr("import_multiplicador") Is DBNull.Value) Then
            Dados.UsaImportMultiplicador = False
            Dados.ImportMultiplicador = Nothing
        Else
            Dados.UsaImportMultiplicador = True
            Dados.ImportMultiplicador = CDbl(dr("import_multiplicador"))
        End If
        Dados.ImportUsoMensalista = CType(CByte(dr("import_uso_mensalista")), TipoUsoMensalista)
        Dados.TipoValor = CType(CByte(dr("tipo_valor")), TipoValor)
        Dados.Ordem = CInt(dr("ordem"))
        Dados.PermiteLancamentoFuturo = CBool(dr("permite_lanc_futuro"))
        Dados.IgnorarCustoMensal = CBool(dr("ignorar_custo_mensal"))
        Dados.IgnorarImpressaoHolerite = CBool(dr("ignorar_impressao_holerite"))
        Dados.ImportarColunaEmDias = CBool(dr("coluna_p4_dias"))
        ' Reset first, so a null percentual_desc_salario_base yields Nothing even when Dados
        ' already held a value.
        Dados.PercentualMaximoDesconto = Nothing
        If dr("percentual_desc_salario_base") IsNot DBNull.Value Then Dados.PercentualMaximoDesconto = CDbl(dr("percentual_desc_salario_base"))
        ' Unlike the line above there is no reset: a null import_modo_calculo leaves
        ' ImportModoCalculo as it was in Dados, which is ValorExato for a fresh structure.
        If (dr("import_modo_calculo") IsNot DBNull.Value) Then Dados.ImportModoCalculo = CType(CByte(dr("import_modo_calculo")), ModoCalculoImportacao)
    End Sub

    ''' <summary>
    ''' Trims the text fields in place and returns the first rule that fails, or OK; because Dados
    ''' is ByRef, IncluiAlteraEvento then saves the trimmed values.
    ''' </summary>
    Private Function ChecaDados(ByRef Dados As stEvento, ByRef xDB As IDBConnection) As ResultadoGravacaoEvento
        If Not String.IsNullOrEmpty(Dados.NomeReduzido) Then
            Dados.NomeReduzido = Dados.NomeReduzido.Trim
        End If
        If Not String.IsNullOrEmpty(Dados.Descricao) Then
            Dados.Descricao = Dados.Descricao.Trim
        End If
        If Not String.IsNullOrEmpty(Dados.Numero) Then
            Dados.Numero = Dados.Numero.Trim
        End If
        If Not String.IsNullOrEmpty(Dados.ColunaP4) Then
            Dados.ColunaP4 = Dados.ColunaP4.Trim
        End If

        ' Checks run in this order and stop at the first failure; Descricao and NomeReduzido are
        ' required, while Numero and ColunaP4 are only screened by AntiSQLIn.
        If String.IsNullOrEmpty(Dados.Descricao) Then Return ResultadoGravacaoEvento.DescricaoVazia
        If xDB.AntiSQLIn(Dados.Descricao) Then Return ResultadoGravacaoEvento.DescricaoCaracsInvalidos
        If String.IsNullOrEmpty(Dados.NomeReduzido) Then Return ResultadoGravacaoEvento.NomeReduzidoVazio
        If xDB.AntiSQLIn(Dados.NomeReduzido) Then Return ResultadoGravacaoEvento.NomeReduzidoCaracsInvalidos
        If xDB.AntiSQLIn(Dados.Numero) Then Return ResultadoGravacaoEvento.NumeroCaracsInvalidos
        If xDB.AntiSQLIn(Dados.ColunaP4) Then Return ResultadoGravacaoEvento.ColunaP4CaracsInvalidos
        ' Multiplier rule: with UsaImportMultiplicador False anything passes; with it True,
        ' Nothing or a value <= 0 fails. For example, 1.5 passes, while 0 and -2 fail.
        If If(Not Dados.UsaImportMultiplicador, False, If(Dados.ImportMultiplicador.HasValue, Dados.ImportMultiplicador <= 0, True)) Then Return ResultadoGravacaoEvento.ImportMultiplicadorInvalido
        ' The user check comes after the field checks, so a missing user is reported only when the
        ' fields are valid.
        If minhaSessao.DadosUsuario.ID <= 0 Then Return ResultadoGravacaoEvento.UsuarioNaoEncontrado
        ' Importing the column in days requires TipoColunaP4 Calculos and TipoValor Numerico;
        ' these two lines reject the other combinations.
        If Dados.ImportarColunaEmDias AndAlso Dados.TipoColunaP4 = TipoColunaP4.Eventos Then Return ResultadoGravacaoEvento.EventoNaoPodeSerEmDias
        If Dados.ImportarColunaEmDias AndAlso Dados.TipoValor = TipoValor.Horas Then Return ResultadoGravacaoEvento.ColunaEmDiasDeveSerNumerico
        ' Only a present value <= 0 is rejected; Nothing passes.
        If Dados.PercentualMaximoDesconto.HasValue AndAlso Dados.PercentualMaximoDesconto <= 0 Then Return ResultadoGravacaoEvento.PercentualMaximoDescontoInvalido

        Return ResultadoGravacaoEvento.OK
    End Function

    ''' <summary>
    ''' Shared save path: an ID &gt; 0 updates that row, and any other ID inserts a new one.
    ''' </summary>
    Private Function IncluiAlteraEvento(ByVal Evento As stEvento) As ResultadoGravacaoEvento
        Dim ResultadoChecaCampos As ResultadoGravacaoEvento = ResultadoGravacaoEvento.OK
        Dim myDB As IDBConnection

        Dim restricoes As New RestricoesCadastros(minhaSessao)
        Dim targetAction As RestricoesCadastros.TiposAcao = If(Evento.ID > 0, RestricoesCadastros.TiposAcao.Alterar, RestricoesCadastros.TiposAcao.Incluir)

        ' When the restriction applies, the initial OK is returned and nothing is validated or
        ' saved.
        If restricoes.VerificaRestricaoCadastro(minhaSessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Eventos, targetAction) Then
            Return ResultadoChecaCampos
        End If

        myDB = Cria_Database(minhaSessao)

        ResultadoChecaCampos = ChecaDados(Evento, myDB)
        If ResultadoChecaCampos <> ResultadoGravacaoEvento.OK Then Return ResultadoChecaCampos

        ' For an update the row must already exist; this runs after ChecaDados, so field errors
        ' are reported first.
        If Evento.ID > 0 AndAlso Not myDB.TemRegistros("select id from eventos where id = " & Evento.ID.ToString, 0) Then
            Return ResultadoGravacaoEvento.RegistroNaoEncontrado
        End If
        ' Duplicate checks exclude the event's own ID, so an update may keep its own description
        ' and short name; on insert the ID is 0, so every existing row is compared. Both
        ' comparisons are case-insensitive.
        If myDB.TemRegistros("select id from eventos where ucase(descricao) = '" & Evento.Descricao.ToUpper & "' and id <> " & Evento.ID.ToString, 0) Then
            Return ResultadoGravacaoEvento.DescricaoJaExiste
        End If
        If myDB.TemRegistros("select id from eventos where ucase(nome_reduzido) = '" & Evento.NomeReduzido.ToUpper & "' and id <> " & Evento.ID.ToString, 0) Then
            Return ResultadoGravacaoEvento.NomeReduzidoJaExiste
        End If

        If (Not Evento.UsaImportMultiplicador) Then Evento.UsaImportMultiplicador = False
        If Evento.ID > 0 Then
            myDB.Inicia_Update("eventos")
            myDB.Insere_Where("id", Evento.ID, TiposCampos.Inteiro, "=")
        Else
            ' New events go to the end of the order, since NovaOrdem returns the highest ordem
            ' plus one; updates write back Evento.Ordem as supplied.
            Evento.Ordem = NovaOrdem()
            myDB.Inicia_Insert("eventos")
        End If
        ' Insert and update share the same field list, so on update every column is overwritten
        ' with the structure's values.
        myDB.Insere_Campo("nome_reduzido", Evento.NomeReduzido, TiposCampos.Texto)
        myDB.Insere_Campo("numero", Evento.Numero, TiposCampos.Texto)
        myDB.Insere_Campo("descricao", Evento.Descricao, TiposCampos.Texto)
        myDB.Insere_Campo("tipo", CType(Evento.Tipo, Byte), TiposCampos.Inteiro)
        myDB.Insere_Campo("tipo_valor", CType(Evento.TipoValor, Byte), TiposCampos.Inteiro)
        myDB.Insere_Campo("agrupar", Evento.Agrupar, TiposCampos.Booleano)
        myDB.Insere_Campo("incluir_auto", Evento.IncluirAuto, TiposCampos.Booleano)
        myDB.Insere_Campo("coluna_p4", Evento.ColunaP4, TiposCampos.Texto)
        myDB.Insere_Campo("import_multiplicador", Evento.ImportMultiplicador, TiposCampos.Decimal)
        myDB.Insere_Campo("import_uso_mensalista", CType(Evento.ImportUsoMensalista, Byte), TiposCampos.Inteiro)
        myDB.Insere_Campo("ordem", Evento.Ordem, TiposCampos.Inteiro)
        myDB.Insere_Campo("ignorar_custo_mensal", Evento.IgnorarCustoMensal, TiposCampos.Booleano)
        myDB.Insere_Campo("tipo_coluna_p4", CByte(Evento.TipoColunaP4), TiposCampos.Booleano)
        myDB.Insere_Campo("permite_lanc_futuro", Evento.PermiteLancamentoFuturo, TiposCampos.Booleano)
        myDB.Insere_Campo("ignorar_impressao_holerite", Evento.IgnorarImpressaoHolerite, TiposCampos.Booleano)
        myDB.Insere_Campo("coluna_p4_dias", Evento.ImportarColunaEmDias, TiposCampos.Booleano)
        myDB.Insere_Campo("percentual_desc_salario_base", Evento.PercentualMaximoDesconto, TiposCampos.Decimal)
        myDB.Insere_Campo("import_modo_calculo", CByte(Evento.ImportModoCalculo), TiposCampos.Inteiro)

        myDB.Atualiza()

        If Evento.ID > 0 Then
            GeraLog(minhaSessao, TiposLogs.AlteracaoEvento, "ID = " & Evento.ID.ToString)
        Else
            ' The new ID is looked up by description, which the DescricaoJaExiste check above
            ' keeps unique.
            GeraLog(minhaSessao, TiposLogs.InclusaoEvento, "ID = " & RetornaID(Evento.Descricao).ToString)
        End If

        Return ResultadoChecaCampos
    End Function

    ''' <summary>
    ''' Sets one event's ordem without adjusting any other event's ordem; the change is logged only
    ''' when a row was actually updated.
    ''' </summary>
    Public Sub AlteraOrdem(ByVal EventoID As Integer, ByVal NovaOrdem As Integer)
        Dim myDB As IDBConnection

        myDB = Cria_Database(minhaSessao)
        myDB.Inicia_Update("eventos")
        myDB.Insere_Campo("ordem", NovaOrdem, TiposCampos.Inteiro)
        myDB.Insere_Where("id", EventoID, TiposCampos.Inteiro, "=")
        If myDB.Atualiza > 0 Then
            GeraLog(minhaSessao, TiposLogs.AlteracaoEvento, "ID = " & EventoID.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Returns the highest ordem plus one, or 1 when eventos is empty. For example, existing orders
    ''' 3, 7 and 5 give 8.
    ''' </summary>
    Public Function NovaOrdem() As Integer
        Dim myDB As IDBConnection
        Dim RetVal As Integer = 1

        myDB = Cria_Database(minhaSessao)
        ' The descending sort puts the highest ordem in the first row, which is the only row read.
        Using myTAB As DataTable = myDB.RetornaTabela("select ordem from eventos order by ordem desc", 1)
            If myTAB.Rows.Count > 0 Then
                RetVal = CInt(myTAB.Rows(0).Item("ordem")) + 1
            End If
        End Using
        Return RetVal
    End Function

    ''' <summary>
    ''' Cria DataTable contendo a descrição e id dos tipos de Evento suportados pelo sistema.
    ''' DataTable composta por:
    ''' 1. Coluna "{Id}" do tipo System.Byte. Idntificador em Byte do Tipo do Evento
    ''' 2. Coluna "{Descricao}" do tipo System.String. Descricao do Tipo do Evento
    ''' </summary>
    Public Function RetornaDatatableTipoEventos() As DataTable
        Dim tipoEventos As DataTable
        tipoEventos = New DataTable
        'Cria estrutura da tabela
        With tipoEventos.Columns
            .Add("id", GetType(Byte))
            .Add("descricao", GetType(String))
        End With
        'Adiciona tipos de evento
        With tipoEventos.Rows
            ' Only the descriptions go through TraduzPalavra; the ids are the raw TipoEvento
            ' bytes, added in this fixed order.
            .Add(CByte(TipoEvento.Credito), minhaSessao.TraduzPalavra("Crédito", False, False))
            .Add(CByte(TipoEvento.Debito), minhaSessao.TraduzPalavra("Débito", False, False))
            .Add(CByte(TipoEvento.Beneficio), minhaSessao.TraduzPalavra("Benefício", False, False))
            .Add(CByte(TipoEvento.AdiantamentoDespesas), minhaSessao.TraduzPalavra("Adiantamento de Despesas", False, False))
            .Add(CByte(TipoEvento.Outros), minhaSessao.TraduzPalavra("Outros", False, False))
        End With

        Return tipoEventos
    End Function

    ''' <summary>
    ''' Removes every eventos_tributos link for one event; used together with
    ''' IncluirTributoFuncionario, it lets a caller replace an event's whole set of links.
    ''' </summary>
    Public Sub ExcluirTributosFuncionarios(ByVal eventoId As Integer)
        Dim db = Cria_Database(minhaSessao)

        db.Inicia_Delete("eventos_tributos")
        db.Insere_Where("evento_id", eventoId, TiposCampos.Inteiro, "=")
        db.Atualiza()
    End Sub

    ''' <summary>
    ''' Adds one event–tributo link; no check for an existing pair is made here.
    ''' </summary>
    Public Sub IncluirTributoFuncionario(ByVal eventoId As Integer, ByVal tributoId As Integer)
        Dim db = Cria_Database(minhaSessao)

        db.Inicia_Insert("eventos_tributos")
        db.Insere_Campo("evento_id", eventoId, TiposCampos.Inteiro)
        db.Insere_Campo("tributos_func_id", tributoId, TiposCampos.Inteiro)
        db.Atualiza()
    End Sub

    ''' <summary>
    ''' Reads the links by event, the reverse direction of RetornaEventosIncidemTributacao on the
    ''' same table, and returns an empty array when there are none.
    ''' </summary>
    Public Function RetornaTributosFuncionarios(ByVal eventoId As Integer) As Integer()
        Dim db = Cria_Database(minhaSessao)
        Dim tributoLista = New List(Of Integer)
        Dim sql As New System.Text.StringBuilder

        sql.Append("SELECT tributos_func_id ")
        sql.Append("FROM eventos_tributos ")
        sql.Append("WHERE evento_id = ")
        sql.Append(eventoId)

        Using table = db.RetornaTabela(sql.ToString, 0)
            For Each linha As DataRow In table.Rows
                tributoLista.Add(CInt(linha("tributos_func_id")))
            Next
        End Using

        Return tributoLista.ToArray
    End Function

    ''' <summary>
    ''' Retorna os códigos IDs de eventos que incidem determinado tributo
    ''' </summary>
    Public Function RetornaEventosIncidemTributacao(ByVal tributacaoId As Integer) As Integer()
        ' Returns an empty array when no event is linked to tributacaoId.
        Dim consultas = New Consultas(minhaSessao)
        Dim sql As New System.Text.StringBuilder
        Dim eventosList = New List(Of Integer)()

        sql.Append("select evento_id from eventos_tributos ")
        sql.Append("where tributos_func_id = ")
        sql.Append(tributacaoId)

        Using table = consultas.RetornaTabela(sql.ToString, 0, False)
            For Each linha As DataRow In table.Rows
                eventosList.Add(CType(linha("evento_id"), Integer))
            Next
        End Using

        Return eventosList.ToArray
    End Function
End Class
