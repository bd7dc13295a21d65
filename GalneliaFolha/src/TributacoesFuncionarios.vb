' Manages employee taxation records: validating and saving them, deleting them only when nothing
' else refers to them, and reading them back with their list of discounting taxations. Public
' include and alter calls first pass the registration restriction check, then share
' IncluirAlterarTributacaoFuncionario, which runs ChecaDados before writing the main row and
' rebuilding its discount links. ChecaDados allows discount links only one level deep: a taxation
' that discounts others can neither be discounted itself nor discount one that already has
' discounts. LoadData turns a row into the structure and is shared by the single lookup and the
' full listing.
Imports Galnelia.DBA

Public Class TributacoesFuncionarios

    Private _sessao As Sessao
    ''' <summary>
    ''' Set only when ChecaDados rejects a discount target that has discounts of its own. It is not
    ''' cleared by later calls, so read it only right after a TributacaoDescontoTemDesconto result.
    ''' </summary>
    Private _tributacaoIdJaTemDesconto As Integer

    Public Enum ResultadoGravacaoTributacaoFuncionario
        OK
        NomeVazio
        NomeCaracteresInvalidos
        NomeJaExiste
        PisoInvalido
        TetoInvalido
        PisoMaiorTeto
        DescontoDependentesInvalido
        TributacaoDescontoTemDesconto
        OutraTributacaoDesconta
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoTributacaoFuncionario
        OK
        RegistrosEmDescontos
        RegistrosEmIncidencias
        RegistrosEmFolhas
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Structure stTributacoesFuncionarios
        Public Id As Integer
        Public Nome As String
        Public Piso As Decimal?
        Public Teto As Decimal?
        Public DescontoDependentes As Decimal?
        ''' <summary>
        ''' Ids of other taxations this one discounts. LoadData leaves it Nothing rather than an
        ''' empty array when there are none.
        ''' </summary>
        Public TributacoesDescontos() As Integer
        Public ControleReg As ControleDeRegistro
    End Structure

    Public Sub New(DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub

    Public Function IncluirTributacaoFuncionario(dados As stTributacoesFuncionarios) As ResultadoGravacaoTributacaoFuncionario

        Dim restricao As RestricoesCadastros

        restricao = New RestricoesCadastros(_sessao)

        ' When the restriction check returns True, the method returns OK without writing anything.
        If restricao.VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.TributacoesFuncionarios, RestricoesCadastros.TiposAcao.Incluir) Then
            Return ResultadoGravacaoTributacaoFuncionario.OK
        End If

        ' Forcing Id to 0 makes the shared routine take its insert branch.
        dados.Id = 0

        Return IncluirAlterarTributacaoFuncionario(dados)
    End Function

    Public Function AlterarTributacaoFuncionario(id As Integer, dados As stTributacoesFuncionarios) As ResultadoGravacaoTributacaoFuncionario

        Dim restricao As RestricoesCadastros

        restricao = New RestricoesCadastros(_sessao)

        If restricao.VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.TributacoesFuncionarios, RestricoesCadastros.TiposAcao.Alterar) Then
            Return ResultadoGravacaoTributacaoFuncionario.OK
        End If

        dados.Id = id

        Return IncluirAlterarTributacaoFuncionario(dados)
    End Function

    Public Function ExcluirTributacaoFuncionario(id As Integer) As ResultadoExclusaoTributacaoFuncionario

        Dim restricao As RestricoesCadastros

        restricao = New RestricoesCadastros(_sessao)

        If restricao.VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.TributacoesFuncionarios, RestricoesCadastros.TiposAcao.Excluir) Then
            Return ResultadoExclusaoTributacaoFuncionario.OK
        End If

        ' A user ID of 0 stops the delete before any query runs.
        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoTributacaoFuncionario.UsuarioNaoEncontrado
        End If

        Dim banco As IDBConnection = Cria_Database(_sessao)

        ' Deletion is refused while another taxation lists this one as a discount, while an event
        ' uses it, or while a payroll uses it. Each case has its own result code.
        If banco.TemRegistros($"select tributacao_func_id from tributacoes_func_desc where tributacao_func_id_desc = {id}") Then
            Return ResultadoExclusaoTributacaoFuncionario.RegistrosEmDescontos
        End If

        If banco.TemRegistros($"select tributos_func_id from eventos_tributos where tributos_func_id = {id}") Then
            Return ResultadoExclusaoTributacaoFuncionario.RegistrosEmIncidencias
        End If

        If banco.TemRegistros($"select tributo_func_id from folha_tributos_func where tributo_func_id = {id}") Then
            Return ResultadoExclusaoTributacaoFuncionario.RegistrosEmFolhas
        End If

        ' Child rows go before the main row: first this taxation's own discount links, then its
        ' brackets in tributacoes_func_faixa.
        banco.Inicia_Delete("tributacoes_func_desc")
        banco.Insere_Where("tributacao_func_id", id, TiposCampos.Inteiro)
        banco.Atualiza()

        banco.Inicia_Delete("tributacoes_func_faixa")
        banco.Insere_Where("tributacao_func_id", id, TiposCampos.Inteiro)
        banco.Atualiza()

        banco.Inicia_Delete("tributacoes_func")
        banco.Insere_Where("id", id, TiposCampos.Inteiro)

        ' Zero affected rows on the main delete means no taxation had this id. The child deletes
        ' above have already run by then.
        If banco.Atualiza = 0 Then
            Return ResultadoExclusaoTributacaoFuncionario.RegistroNaoEncontrado
        End If

        GeraLog(_sessao, 70, $"ID {id}")

        Return ResultadoExclusaoTributacaoFuncionario.OK
    End Function

    ''' <summary>
    ''' Returns True and fills dados from the first matching row. When nothing matches, it returns
    ''' False and leaves dados as it was.
    ''' </summary>
    Public Function LocalizarTributacaoFuncionario(id As Integer, ByRef dados As stTributacoesFuncionarios) As Boolean

        Dim banco As IDBConnection = Cria_Database(_sessao)

        Using tabela As DataTable = banco.RetornaTabela("select * from tributacoes_func where id = " & id)
            If tabela.Rows.Count > 0 Then
                LoadData(tabela.Rows(0), dados, banco)
                Return True
            End If
            Return False
        End Using

    End Function


    ''' <summary>
    ''' Returns 0 both when AntiSQLIn flags the name and when no row matches. Ids are therefore
    ''' taken as non-zero.
    ''' </summary>
    Public Function RetornaId(nome As String) As Integer

        Dim banco As IDBConnection = Cria_Database(_sessao)

        If banco.AntiSQLIn(nome) Then Return 0

        Using tabela As DataTable = banco.RetornaTabela($"select id from tributacoes_func where nome = '{nome}'")
            If tabela.Rows.Count > 0 Then
                Return CInt(tabela.Rows(0).Item("id"))
            End If
            Return 0
        End Using
    End Function

    Public Function RetornaNome(id As Integer) As String

        Dim banco As IDBConnection = Cria_Database(_sessao)

        Using tabela As DataTable = banco.RetornaTabela($"select nome from tributacoes_func where id = {id}")
            If tabela.Rows.Count > 0 Then
                Return tabela.Rows(0).Item("nome").ToString()
            End If
            Return String.Empty
        End Using
    End Function

    ''' <summary>
    ''' Exposes the id stored by the last TributacaoDescontoTemDesconto rejection.
    ''' </summary>
    Public ReadOnly Property TributacaoQueJaTemDescontoId As Integer
        Get
            Return _tributacaoIdJaTemDesconto
        End Get
    End Property

    Public Function RetornaListaTributacoesFuncionarios() As stTributacoesFuncionarios()

        Dim banco As IDBConnection = Cria_Database(_sessao)
        Dim lista As New List(Of stTributacoesFuncionarios)
        Dim tosend As stTributacoesFuncionarios

        Using tabela As DataTable = banco.RetornaTabela("select * from tributacoes_func")
            For Each dr As DataRow In tabela.Rows
                tosend = New stTributacoesFuncionarios()
                LoadData(dr, tosend, banco)
                lista.Add(tosend)
            Next
        End Using

        ' Moves taxations with no discount links ahead of those with links. The comparer returns 0
        ' within each group, and List.Sort is not stable, so the order inside a group is not
        ' guaranteed.
        lista.Sort(Function(x, y)

                       Dim xEh As Boolean = (x.TributacoesDescontos Is Nothing OrElse x.TributacoesDescontos.Length = 0)
                       Dim yEh As Boolean = (y.TributacoesDescontos Is Nothing OrElse y.TributacoesDescontos.Length = 0)

                       If xEh Xor yEh Then
                           If xEh Then
                               Return -1
                           Else
                               Return 1
                           End If
                       Else
                           Return 0
                       End If

                   End Function)

        Return lista.ToArray()

    End Function

    ''' <summary>
    ''' Receives its own copy of the structure, so the trimmed name and the new Id set here never
    ''' reach the caller.
    ''' </summary>
    Private Function IncluirAlterarTributacaoFuncionario(dados As stTributacoesFuncionarios) As ResultadoGravacaoTributacaoFuncionario

        Dim banco As IDBConnection = Cria_Database(_sessao)

        ' ChecaDados takes dados ByRef and trims Nome, so the trimmed name is what gets written
        ' below.
        Dim res As ResultadoGravacaoTributacaoFuncionario = ChecaDados(dados, banco)

        If res <> ResultadoGravacaoTributacaoFuncionario.OK Then Return res

        ' Creation fields are set only on insert and alteration fields only on update.
        If dados.Id = 0 Then
            banco.Inicia_Insert("tributacoes_func")
            banco.Insere_Campo("criacao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            banco.Insere_Campo("criacao_data", Now, TiposCampos.Data)
        Else
            banco.Inicia_Update("tributacoes_func")
            banco.Insere_Where("id", dados.Id, TiposCampos.Inteiro)
            banco.Insere_Campo("alteracao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            banco.Insere_Campo("alteracao_data", Now, TiposCampos.Data)
        End If

        banco.Insere_Campo("nome", dados.Nome, TiposCampos.Texto)
        banco.Insere_Campo("piso", dados.Piso, TiposCampos.Decimal)
        banco.Insere_Campo("teto", dados.Teto, TiposCampos.Decimal)
        banco.Insere_Campo("desconto_dependentes", dados.DescontoDependentes, TiposCampos.Decimal)

        ' On an update, zero affected rows means the id does not exist.
        If banco.Atualiza = 0 Then Return ResultadoGravacaoTributacaoFuncionario.RegistroNaoEncontrado

        If dados.Id = 0 Then
            ' After an insert the new id is read back by name. This works because ChecaDados has
            ' already rejected duplicate names.
            dados.Id = RetornaId(dados.Nome)
            GeraLog(_sessao, 68, $"ID {dados.Id}")
        Else
            GeraLog(_sessao, 69, $"ID {dados.Id}")
        End If

        ' The discount links are replaced as a whole: every existing link is deleted, then one row
        ' is inserted per id in the array. On an insert there is nothing to delete yet. A Nothing
        ' array therefore clears all links.
        banco.Inicia_Delete("tributacoes_func_desc")
        banco.Insere_Where("tributacao_func_id", dados.Id, TiposCampos.Inteiro)
        banco.Atualiza()

        If dados.TributacoesDescontos IsNot Nothing Then

            Dim desc As Integer

            For Each desc In dados.TributacoesDescontos
                banco.Inicia_Insert("tributacoes_func_desc")
                banco.Insere_Campo("tributacao_func_id", dados.Id, TiposCampos.Inteiro)
                banco.Insere_Campo("tributacao_func_id_desc", desc, TiposCampos.Inteiro)
                banco.Atualiza()
            Next

        End If

        Return ResultadoGravacaoTributacaoFuncionario.OK
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, so only one problem is reported
    ''' per call.
    ''' </summary>
    Private Function ChecaDados(ByRef dados As stTributacoesFuncionarios, banco As IDBConnection) As ResultadoGravacaoTributacaoFuncionario

        If dados.Nome IsNot Nothing Then
            dados.Nome = dados.Nome.Trim()
        End If

        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoTributacaoFuncionario.UsuarioNaoEncontrado
        End If

        If String.IsNullOrEmpty(dados.Nome) Then
            Return ResultadoGravacaoTributacaoFuncionario.NomeVazio
        End If

        ' A name flagged by AntiSQLIn is rejected before it is placed in the duplicate-name query
        ' below.
        If banco.AntiSQLIn(dados.Nome) Then
            Return ResultadoGravacaoTributacaoFuncionario.NomeCaracteresInvalidos
        End If

        ' Excluding the record's own id lets an update keep its current name. On an insert, Id is
        ' 0, so every matching row counts as a duplicate.
        If banco.TemRegistros($"select id from tributacoes_func where nome = '{dados.Nome}' and id <> {dados.Id}") Then
            Return ResultadoGravacaoTributacaoFuncionario.NomeJaExiste
        End If

        If dados.Piso.HasValue AndAlso dados.Piso.Value < 0 Then
            Return ResultadoGravacaoTributacaoFuncionario.PisoInvalido
        End If

        If dados.Teto.HasValue AndAlso dados.Teto.Value < 0 Then
            Return ResultadoGravacaoTributacaoFuncionario.TetoInvalido
        End If

        If dados.DescontoDependentes.HasValue AndAlso dados.DescontoDependentes.Value < 0 Then
            Return ResultadoGravacaoTributacaoFuncionario.DescontoDependentesInvalido
        End If

        ' With nullable operands the comparison is Nothing when either side is empty, and If
        ' treats that as False. So this check applies only when both are set: Piso 500 and Teto
        ' 100 fails, while Piso 500 and Teto Nothing passes.
        If dados.Piso > dados.Teto Then
            Return ResultadoGravacaoTributacaoFuncionario.PisoMaiorTeto
        End If

        ' Checa se já existe uma tributação que desconta essa.
        If dados.TributacoesDescontos IsNot Nothing AndAlso dados.TributacoesDescontos.Length > 0 Then

            ' If another taxation already discounts this one, this one may not discount others
            ' itself. On an insert the query looks for links to id 0.
            If banco.TemRegistros($"select tributacao_func_id_desc from tributacoes_func_desc where tributacao_func_id_desc = {dados.Id}") Then
                Return ResultadoGravacaoTributacaoFuncionario.OutraTributacaoDesconta
            End If

            For Each trib As Integer In dados.TributacoesDescontos
                ' Each chosen discount target must itself have no discount links. The first one
                ' found is remembered for TributacaoQueJaTemDescontoId.
                If banco.TemRegistros($"select tributacao_func_id from tributacoes_func_desc where tributacao_func_id = {trib}") Then
                    _tributacaoIdJaTemDesconto = trib
                    Return ResultadoGravacaoTributacaoFuncionario.TributacaoDescontoTemDesconto
                End If
            Next
        End If

        Return ResultadoGravacaoTributacaoFuncionario.OK
    End Function

    ''' <summary>
    ''' Null piso, teto and desconto_dependentes become Nothing. A null alteration user and date
    ''' become 0 and Date.MinValue. The creation columns are converted without a null check.
    ''' </summary>
    Private Sub LoadData(linha As DataRow, ByRef dados As stTributacoesFuncionarios, banco As IDBConnection)

        dados.Id = CInt(linha.Item("id"))
        dados.Nome = linha.Item("nome").ToString()

        If linha("piso") IsNot DBNull.Value Then
            dados.Piso = CDec(linha.Item("piso"))
        Else
            dados.Piso = Nothing
        End If

        If linha("teto") IsNot DBNull.Value Then
            dados.Teto = CDec(linha.Item("teto"))
        Else
            dados.Teto = Nothing
        End If

        If linha("desconto_dependentes") IsNot DBNull.Value Then
            dados.DescontoDependentes = CDec(linha.Item("desconto_dependentes"))
        Else
            dados.DescontoDependentes = Nothing
        End If

        dados.ControleReg.CriacaoIDUsuario = CInt(linha.Item("criacao_usu_id"))
        dados.ControleReg.CriacaoData = CDate(linha.Item("criacao_data"))

        If linha("alteracao_usu_id") IsNot DBNull.Value Then
            dados.ControleReg.AlteracaoIDUsuario = CInt(linha.Item("alteracao_usu_id"))
        Else
            dados.ControleReg.AlteracaoIDUsuario = 0
        End If

        If linha("alteracao_data") IsNot DBNull.Value Then
            dados.ControleReg.AlteracaoData = CDate(linha.Item("alteracao_data"))
        Else
            dados.ControleReg.AlteracaoData = Date.MinValue
        End If

        ' Runs one extra query per row, so RetornaListaTributacoesFuncionarios issues one query
        ' per taxation on top of the listing.
        Using tabela As DataTable = banco.RetornaTabela($"select tributacao_func_id_desc from tributacoes_func_desc where tributacao_func_id = {dados.Id}")

            If tabela.Rows.Count = 0 Then
                dados.TributacoesDescontos = Nothing
                Return
            End If

            ' The array is sized to exactly the number of link rows found.
            ReDim dados.TributacoesDescontos(0 To tabela.Rows.Count - 1)

            For i As Integer = 0 To tabela.Rows.Count - 1
                dados.TributacoesDescontos(i) = CInt(tabela.Rows(i).Item("tributacao_func_id_desc"))
            Next

        End Using

    End Sub

End Class
