' Handles the current-account records in the contas_correntes table: it validates, inserts,
' updates and deletes them, looks them up, and lists the employees of one payroll who are tied to
' an account, with a total for each. Insert and update follow the same order. They check the
' user's restriction, normalise and validate the input in ConsistirDados, and reject a duplicate
' description. Then they build the statement field by field on _banco, run it with Atualiza and
' write a GeraLog entry. Delete checks the restriction, the session user and any employee that
' still references the account. The session given to the constructor supplies both the connection
' and the user ID these checks read.
Imports Galnelia.DBA
Imports System.Text

Public Class ContasCorrentes

    ''' <summary>
    ''' Results of ConsistirDados and of the insert and update methods. Validation stops at its
    ''' first failing check, so callers only see that one problem.
    ''' </summary>
    Public Enum ResultadoGravacaoContaCorrente
        OK 'Certo
        DescricaoVazia
        DescricaoJaExiste
        DescricaoCaracteresInvalidos
        AgenciaCaracteresInvalidos
        AgenciaVazia
        AgenciaDigitoVazio
        NumeroContaCorrenteCaracteresInvalidos
        NUmeroContaCorrenteVazio
        NumeroContaCorrenteDigitoVazio
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
        AgenciaDigitoCaracteresInvalidos
        ContaCorrenteDigitoCaracteresInvalidos
        NumeroConvenioCaracteresInvalidos
        MensagemCaracteresInvalidos
        LayoutPagamentosCaracteresInvalidos
    End Enum

    ''' <summary>
    ''' Results of ExcluirContaCorrente. The numbers are set explicitly, so reordering the members
    ''' does not change their values.
    ''' </summary>
    Public Enum ResultadoExclusaoContaCorrente
        OK = 0
        RegistrosEmFuncionarios = 1
        RegistrosEmUsuarios = 3
        RegistroNaoEncontrado = 4
        UsuarioNaoEncontrado = 5
    End Enum

    ''' <summary>
    ''' Holds one contas_correntes row. CarregarDados fills it, and the insert and update methods
    ''' read it. A string property stays Nothing when it is never set.
    ''' </summary>
    Public Class DadosContaCorrente

        Public Property ContaId As Integer
        Public Property Descricao As String
        Public Property Agencia As String
        Public Property NumeroContaCorrente As String
        Public Property BancoId As Integer
        Public Property AgenciaDigito As String
        Public Property ContaCorrenteDigito As String
        Public Property NumeroConvenio As String
        Public Property Mensagem As String
        Public Property LayoutPagamentos As String

    End Class

    ''' <summary>
    ''' Created once in the constructor from the session and shared by every method. Each write
    ''' builds its statement through successive calls on this object and ends with Atualiza.
    ''' </summary>
    Private _banco As IDBConnection

    Private _sessao As Sessao

    Public Sub New(sessao As Sessao)
        _sessao = sessao

        _banco = Cria_Database(_sessao)
    End Sub

    ''' <summary>
    ''' Inserts a new account and returns OK or the first validation problem. It also returns OK,
    ''' without writing anything, when the restriction check reports True.
    ''' </summary>
    Public Function IncluirContaCorrente(dados As DadosContaCorrente) As ResultadoGravacaoContaCorrente
        If New RestricoesCadastros(_sessao).VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.ContasCorrentes, RestricoesCadastros.TiposAcao.Incluir) Then
            Return ResultadoGravacaoContaCorrente.OK
        End If
        ' ConsistirDados trims dados in place and may cut Descricao to 50 characters. The
        ' duplicate check and the insert therefore see the normalised values.
        Dim resultado As ResultadoGravacaoContaCorrente = ConsistirDados(dados)

        If resultado <> ResultadoGravacaoContaCorrente.OK Then
            Return resultado
        End If

        ' Quotes are doubled so the description stays one SQL literal. For example, Conta D'Ouro
        ' is sent as 'Conta D''Ouro'. A match with any existing row rejects the insert.
        If _banco.TemRegistros("select id from contas_correntes where descricao = '" & Replace(dados.Descricao, "'", "''") & "'") Then
            Return ResultadoGravacaoContaCorrente.DescricaoJaExiste
        End If

        'executa a consistência antiinjection
        'The following sql statement uses a bind variable and is not subject to sql injection
        'via the bind variables. The bind variables are passed along as parameters
        _banco.Inicia_Insert("contas_correntes")
        _banco.Insere_Campo("descricao", dados.Descricao, TiposCampos.Texto)
        ' An empty Agencia or NumeroContaCorrente is stored as NULL rather than as an empty
        ' string. ConsistirDados has already required the matching digit field to be empty in that
        ' case.
        If Not String.IsNullOrEmpty(dados.Agencia) Then
            _banco.Insere_Campo("agencia", dados.Agencia, TiposCampos.Texto)
        Else
            _banco.Insere_Campo("agencia", DBNull.Value, TiposCampos.Texto)
        End If
        If Not String.IsNullOrEmpty(dados.NumeroContaCorrente) Then
            _banco.Insere_Campo("n_conta_corrente", dados.NumeroContaCorrente, TiposCampos.Texto)
        Else
            _banco.Insere_Campo("n_conta_corrente", DBNull.Value, TiposCampos.Texto)
        End If
        ' A BancoId of 0, which is the Integer default when the property is never set, or a
        ' negative BancoId stores NULL as "no bank".
        If dados.BancoId > 0 Then
            _banco.Insere_Campo("banco_id", dados.BancoId, TiposCampos.Inteiro)
        Else
            _banco.Insere_Campo("banco_id", DBNull.Value, TiposCampos.Inteiro)
        End If
        ' These text fields are passed as they are, including Nothing. Only Descricao, Agencia,
        ' AgenciaDigito, NumeroContaCorrente and ContaCorrenteDigito were trimmed.
        _banco.Insere_Campo("agencia_digito", dados.AgenciaDigito, TiposCampos.Texto)
        _banco.Insere_Campo("conta_corrente_digito", dados.ContaCorrenteDigito, TiposCampos.Texto)
        _banco.Insere_Campo("numero_convenio", dados.NumeroConvenio, TiposCampos.Texto)
        _banco.Insere_Campo("mensagem", dados.Mensagem, TiposCampos.Texto)
        _banco.Insere_Campo("layout_pagamentos", dados.LayoutPagamentos, TiposCampos.Texto)
        ' A zero result from Atualiza is reported as RegistroNaoEncontrado. On success the log
        ' looks up the new ID again by description through RetornaId, which depends on the
        ' uniqueness check above.
        If _banco.Atualiza = 0 Then Return ResultadoGravacaoContaCorrente.RegistroNaoEncontrado

        'gera log
        GeraLog(_sessao, TiposLogs.InclusaoContaCorrente, "ID " & (RetornaId(dados.Descricao).ToString))
        Return ResultadoGravacaoContaCorrente.OK
    End Function

    ''' <summary>
    ''' Updates the row with id contaId. Restriction, validation and field handling follow the same
    ''' order and rules as IncluirContaCorrente.
    ''' </summary>
    Public Function AlterarContaCorrente(contaId As Integer, dados As DadosContaCorrente) As ResultadoGravacaoContaCorrente
        If New RestricoesCadastros(_sessao).VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.ContasCorrentes, RestricoesCadastros.TiposAcao.Alterar) Then
            Return ResultadoGravacaoContaCorrente.OK
        End If
        Dim resultado As ResultadoGravacaoContaCorrente = ConsistirDados(dados)

        If resultado <> ResultadoGravacaoContaCorrente.OK Then
            Return resultado
        End If

        ' The row being edited is excluded, so keeping its own description is not a duplicate. For
        ' example, account 7 saved again under its own name passes, while another account's name
        ' is rejected.
        If _banco.TemRegistros("select id from contas_correntes where descricao = '" & Replace(dados.Descricao, "'", "''") & "' and id <> " & contaId.ToString) Then
            Return ResultadoGravacaoContaCorrente.DescricaoJaExiste
        End If

        'executa a consistência antiinjection
        'The following sql statement uses a bind variable and is not subject to sql injection
        'via the bind variables. The bind variables are passed along as parameters
        _banco.Inicia_Update("contas_correntes")
        _banco.Insere_Campo("descricao", dados.Descricao, TiposCampos.Texto)
        If Not String.IsNullOrEmpty(dados.Agencia) Then
            _banco.Insere_Campo("agencia", dados.Agencia, TiposCampos.Texto)
        Else
            _banco.Insere_Campo("agencia", DBNull.Value, TiposCampos.Texto)
        End If
        If Not String.IsNullOrEmpty(dados.NumeroContaCorrente) Then
            _banco.Insere_Campo("n_conta_corrente", dados.NumeroContaCorrente, TiposCampos.Texto)
        Else
            _banco.Insere_Campo("n_conta_corrente", DBNull.Value, TiposCampos.Texto)
        End If
        If dados.BancoId > 0 Then
            _banco.Insere_Campo("banco_id", dados.BancoId, TiposCampos.Inteiro)
        Else
            _banco.Insere_Campo("banco_id", DBNull.Value, TiposCampos.Inteiro)
        End If
        _banco.Insere_Campo("agencia_digito", dados.AgenciaDigito, TiposCampos.Texto)
        _banco.Insere_Campo("conta_corrente_digito", dados.ContaCorrenteDigito, TiposCampos.Texto)
        _banco.Insere_Campo("numero_convenio", dados.NumeroConvenio, TiposCampos.Texto)
        _banco.Insere_Campo("mensagem", dados.Mensagem, TiposCampos.Texto)
        _banco.Insere_Campo("layout_pagamentos", dados.LayoutPagamentos, TiposCampos.Texto)
        ' The WHERE clause limits the update to contaId. When no row has that id, Atualiza yields
        ' zero and the result is RegistroNaoEncontrado.
        _banco.Insere_Where("id", contaId, TiposCampos.Inteiro)

        If _banco.Atualiza = 0 Then Return ResultadoGravacaoContaCorrente.RegistroNaoEncontrado

        'gera log
        GeraLog(_sessao, TiposLogs.AlteracaoContaCorrente, "ID " & contaId.ToString)
        Return ResultadoGravacaoContaCorrente.OK
    End Function

    ''' <summary>
    ''' Deletes one account unless an employee still points to it. Like the writes above, it returns
    ''' OK without deleting when the restriction check reports True.
    ''' </summary>
    Public Function ExcluirContaCorrente(contaId As Integer) As ResultadoExclusaoContaCorrente
        If New RestricoesCadastros(_sessao).VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.ContasCorrentes, RestricoesCadastros.TiposAcao.Excluir) Then
            Return ResultadoExclusaoContaCorrente.OK
        End If
        ' A session user ID of 0 stops the delete before any query runs.
        If _sessao.DadosUsuario.ID = 0 Then Return ResultadoExclusaoContaCorrente.UsuarioNaoEncontrado
        ' Any employee whose conta_empresa_id equals contaId blocks the delete, even if only one
        ' employee matches.
        If _banco.TemRegistros("select id from funcionarios where conta_empresa_id = " & contaId.ToString) Then Return ResultadoExclusaoContaCorrente.RegistrosEmFuncionarios

        ' executa a consistência antiinjection
        ' The following sql statement uses a bind variable and is not subject to sql injection
        ' via the bind variables. The bind variables are passed along as parameters
        _banco.Inicia_Delete("contas_correntes")
        _banco.Insere_Where("id", contaId, TiposCampos.Inteiro)
        ' Zero affected rows means the id did not exist, so no log entry is written.
        If _banco.Atualiza() = 0 Then Return ResultadoExclusaoContaCorrente.RegistroNaoEncontrado

        'gera log
        GeraLog(_sessao, TiposLogs.ExclusaoContaCorrente, "ID " & contaId.ToString)
        Return ResultadoExclusaoContaCorrente.OK
    End Function

    ''' <summary>
    ''' Returns True and fills dados from the first matching row. dados must already be an instance,
    ''' because CarregarDados assigns its properties directly. Columns that are NULL leave whatever
    ''' values dados already held.
    ''' </summary>
    Public Function LocalizarContaCorrente(contaId As Integer, ByRef dados As DadosContaCorrente) As Boolean
        Using tabela = _banco.RetornaTabela("select * from contas_correntes where id = " & contaId.ToString())
            If tabela.Rows.Count > 0 Then
                CarregarDados(tabela.Rows(0), dados)
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Returns the id of the first row with exactly this description. When nothing matches, Return
    ''' Nothing yields 0 for an Integer.
    ''' </summary>
    Public Function RetornaId(descricao As String) As Integer
        Using tabela = _banco.RetornaTabela("select id from contas_correntes where descricao = '" & Replace(descricao, "'", "''") & "'")
            If tabela.Rows.Count > 0 Then
                Return CInt(tabela.Rows(0)("id"))
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string when contaId has no row.
    ''' </summary>
    Public Function RetornaDescricao(contaId As Integer) As String
        Using tabela = _banco.RetornaTabela("select descricao from contas_correntes where id = " & contaId.ToString)
            If tabela.Rows.Count > 0 Then
                Return tabela.Rows(0)("descricao").ToString()
            End If
        End Using

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns 0 when contaId has no row, because Nothing converts to 0 for Double. Otherwise the
    ''' column value goes through CDbl.
    ''' </summary>
    Public Function RetornaSaldoInicial(contaId As Integer) As Double
        Using tabela = _banco.RetornaTabela("select saldo_inicial from contas_correntes where id = " & contaId.ToString)
            If tabela.Rows.Count > 0 Then
                Return CDbl(tabela.Rows(0)("saldo_inicial"))
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only id and descricao for every account, sorted by description.
    ''' </summary>
    Public Function RetornarContasCorrentes() As DataTable
        Dim sql As New StringBuilder

        sql.Append("select id, descricao ")
        sql.Append("from contas_correntes ")
        sql.Append("order by descricao")

        Return _banco.RetornaTabela(sql.ToString())
    End Function

    ''' <summary>
    ''' Lists the employees linked to account contaEmpresaID who have items in payroll folhaID. A
    ''' total column is added to each row.
    ''' </summary>
    Public Function RetornarPessoasContaCorrente(contaEmpresaID As Integer, folhaID As Integer) As DataTable
        Dim sql As New StringBuilder
        Dim dtComTotal As New DataTable
        Dim folhaItensBO As New FolhaItens(_sessao)

        sql.Append("SELECT fu.ID, fu.n_folha, fu.nome ")
        sql.Append("FROM funcionarios fu  ")
        sql.Append("INNER JOIN folha_itens fi ON fi.funcionario_id = fu.id ")
        sql.Append("INNER JOIN folha f ON f.id = fi.folha_id ")
        sql.Append("WHERE fu.conta_empresa_id = ")
        sql.Append(contaEmpresaID.ToString)
        sql.Append(" AND f.id = ")
        sql.Append(folhaID.ToString)
        ' An employee with several folha_itens rows in the same payroll would appear once per
        ' item. GROUP BY collapses these into one row per employee.
        sql.Append(" GROUP BY fu.ID, fu.n_folha, fu.nome ORDER BY fu.nome")

        dtComTotal = _banco.RetornaTabela(sql.ToString)
        ' The column is added to the table after the query, so the database never sees it. It is
        ' filled row by row below.
        dtComTotal.Columns.Add("total", GetType(Double))

        For Each linha As DataRow In dtComTotal.Rows()
            ' Each employee row triggers a separate FolhaItens call for that payroll. A list of N
            ' employees therefore costs N extra lookups.
            linha("total") = folhaItensBO.RetornarSaldoTotalFuncionario(folhaID, CInt(linha("ID")))
        Next

        Return dtComTotal
    End Function

    ''' <summary>
    ''' Copies a contas_correntes row into dados. It reads the id and descricao columns as they are
    ''' and skips every other column that is DBNull.
    ''' </summary>
    Private Sub CarregarDados(linha As DataRow, ByRef dados As DadosContaCorrente)
        dados.ContaId = CInt(linha("id"))
        dados.Descricao = linha("descricao").ToString()
        If Not linha("agencia") Is DBNull.Value Then dados.Agencia = linha("agencia").ToString
        If Not linha("n_conta_corrente") Is DBNull.Value Then dados.NumeroContaCorrente = linha("n_conta_corrente").ToString
        If Not linha("banco_id") Is DBNull.Value Then dados.BancoId = CInt(linha("banco_id"))
        If Not linha("agencia_digito") Is DBNull.Value Then dados.AgenciaDigito = CStr(linha("agencia_digito"))
        If Not linha("conta_corrente_digito") Is DBNull.Value Then dados.ContaCorrenteDigito = CStr(linha("conta_corrente_digito"))
        If Not linha("numero_convenio") Is DBNull.Value Then dados.NumeroConvenio = CStr(linha("numero_convenio"))
        If Not linha("mensagem") Is DBNull.Value Then dados.Mensagem = CStr(linha("mensagem"))
        If Not linha("layout_pagamentos") Is DBNull.Value Then dados.LayoutPagamentos = CStr(linha("layout_pagamentos"))
    End Sub

    ''' <summary>
    ''' Works on dados by reference and changes its values as well as checking them. Fields are
    ''' trimmed first so whitespace-only input counts as empty, then rules run in a fixed order and
    ''' the first failure is returned.
    ''' </summary>
    Private Function ConsistirDados(ByRef dados As DadosContaCorrente) As ResultadoGravacaoContaCorrente
        With dados
            ' Only these five fields are trimmed. NumeroConvenio, Mensagem and LayoutPagamentos
            ' keep their spacing.
            If Not String.IsNullOrEmpty(.Descricao) Then .Descricao = .Descricao.Trim
            If Not String.IsNullOrEmpty(.Agencia) Then .Agencia = .Agencia.Trim
            If Not String.IsNullOrEmpty(.AgenciaDigito) Then .AgenciaDigito = .AgenciaDigito.Trim
            If Not String.IsNullOrEmpty(.NumeroContaCorrente) Then .NumeroContaCorrente = .NumeroContaCorrente.Trim
            If Not String.IsNullOrEmpty(.ContaCorrenteDigito) Then .ContaCorrenteDigito = .ContaCorrenteDigito.Trim

            ' A description of three spaces trims to an empty string here and returns
            ' DescricaoVazia.
            If String.IsNullOrEmpty(.Descricao) Then Return ResultadoGravacaoContaCorrente.DescricaoVazia
            If _banco.AntiSQLIn(.Descricao) Then Return ResultadoGravacaoContaCorrente.DescricaoCaracteresInvalidos
            If _banco.AntiSQLIn(.Agencia) Then Return ResultadoGravacaoContaCorrente.AgenciaCaracteresInvalidos
            If _banco.AntiSQLIn(.AgenciaDigito) Then Return ResultadoGravacaoContaCorrente.AgenciaDigitoCaracteresInvalidos
            ' Agency and its digit must be filled together or both left empty. For example,
            ' Agencia 1234 with an empty AgenciaDigito gives AgenciaDigitoVazio, and the reverse
            ' gives AgenciaVazia.
            If Not String.IsNullOrEmpty(.Agencia) And String.IsNullOrEmpty(.AgenciaDigito) Then Return ResultadoGravacaoContaCorrente.AgenciaDigitoVazio
            If String.IsNullOrEmpty(.Agencia) And Not String.IsNullOrEmpty(.AgenciaDigito) Then Return ResultadoGravacaoContaCorrente.AgenciaVazia
            If _banco.AntiSQLIn(.NumeroContaCorrente) Then Return ResultadoGravacaoContaCorrente.NumeroContaCorrenteCaracteresInvalidos
            If _banco.AntiSQLIn(.ContaCorrenteDigito) Then Return ResultadoGravacaoContaCorrente.ContaCorrenteDigitoCaracteresInvalidos
            ' The same pairing applies to the account number and its digit.
            If Not String.IsNullOrEmpty(.NumeroContaCorrente) And String.IsNullOrEmpty(.ContaCorrenteDigito) Then Return ResultadoGravacaoContaCorrente.NumeroContaCorrenteDigitoVazio
            If String.IsNullOrEmpty(.NumeroContaCorrente) And Not String.IsNullOrEmpty(.ContaCorrenteDigito) Then Return ResultadoGravacaoContaCorrente.NUmeroContaCorrenteVazio
            ' The user check comes after the field checks, so field problems are reported first
            ' even without a valid user.
            If _sessao.DadosUsuario.ID = 0 Then Return ResultadoGravacaoContaCorrente.UsuarioNaoEncontrado

            ' A longer description is cut to its first 50 characters instead of being rejected.
            ' For example, 60 characters become the first 50, and that shorter text is what the
            ' duplicate check compares.
            If dados.Descricao.Length > 50 Then
                .Descricao = .Descricao.Substring(0, 50)
            End If
            If _banco.AntiSQLIn(.ContaCorrenteDigito) Then Return ResultadoGravacaoContaCorrente.ContaCorrenteDigitoCaracteresInvalidos
            If _banco.AntiSQLIn(.AgenciaDigito) Then Return ResultadoGravacaoContaCorrente.AgenciaDigitoCaracteresInvalidos
            ' These three fields are checked only with AntiSQLIn. An empty or Nothing value is not
            ' rejected here.
            If _banco.AntiSQLIn(.NumeroConvenio) Then Return ResultadoGravacaoContaCorrente.NumeroConvenioCaracteresInvalidos
            If _banco.AntiSQLIn(.Mensagem) Then Return ResultadoGravacaoContaCorrente.MensagemCaracteresInvalidos
            If _banco.AntiSQLIn(.LayoutPagamentos) Then Return ResultadoGravacaoContaCorrente.LayoutPagamentosCaracteresInvalidos

        End With

        Return ResultadoGravacaoContaCorrente.OK
    End Function

End Class
