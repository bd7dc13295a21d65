' Manages tax-profile records in the tributacao table: it creates, alters, deletes and looks them
' up by description or by ID. Inclusion and alteration first run the RestricoesCadastros check and
' then share IncluiAlteraTributacao. That routine validates through Checa_Dados and rejects
' descriptions that already exist regardless of case. It then builds an insert or update with the
' IDBConnection builder (Inicia_*, Insere_Campo, Insere_Where, then Atualiza) and writes a log
' entry. Deletion refuses when any company references the profile, and it removes the profile's
' rows in tributacao_itens before the profile itself. Each method opens its own connection through
' Cria_Database with the session kept from the constructor.
Imports Galnelia.DBA
Imports Galnelia.Traducao

Public Class Tributacoes

    ''' <summary>
    ''' Session given to the constructor; its user ID feeds the restriction checks, audit columns
    ''' and logs, and it is passed to Cria_Database for every connection.
    ''' </summary>
    Private minhaSessao As Sessao

    Sub New(ByVal DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Byte-backed result codes that callers compare against; 0 (OK) is the only success value.
    ''' </summary>
    Public Enum ResultadoExclusaoTributacao As Byte
        OK = 0
        RegistrosEmEmpresas = 1
        RegistroNaoEncontrado = 2
        UsuarioNaoEncontrado = 3
    End Enum

    Public Enum ResultadoGravacaoTributacao As Byte
        OK = 0
        DescricaoVazio = 1
        DescricaoJaExistente = 2
        DescricaoCaracsInvalidos = 3
        RegistroNaoEncontrado = 4
        UsuarioNaoEncontrado = 5
    End Enum

    ''' <summary>
    ''' One tributacao row; ControleReg carries the creator/alterer user IDs and dates that LoadData
    ''' fills from the audit columns.
    ''' </summary>
    Public Structure stuTRIBUTACAO
        Dim ID As Integer
        Dim Descricao As String
        Dim ControleReg As ControleDeRegistro
    End Structure

    ''' <summary>
    ''' No ID is passed, so IncluiAlteraTributacao keeps its Integer.MinValue default and takes the
    ''' insert path.
    ''' </summary>
    Public Function IncluiTributacao(ByVal DadosTributos As stuTRIBUTACAO) As ResultadoGravacaoTributacao
        Dim restricoesCadastro As New RestricoesCadastros(minhaSessao)
        'Caso possua restrição, será retornado OK.
        If restricoesCadastro.VerificaRestricaoCadastro(minhaSessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Tributacoes, RestricoesCadastros.TiposAcao.Incluir) Then
            Return ResultadoGravacaoTributacao.OK
        Else
            Return IncluiAlteraTributacao(DadosTributos)
        End If
    End Function

    ''' <summary>
    ''' ID must be greater than 0 to reach the update path; any other value makes the shared routine
    ''' insert a new record instead.
    ''' </summary>
    Public Function AlteraTributacao(ByVal DadosTributo As stuTRIBUTACAO, ByVal ID As Integer) As ResultadoGravacaoTributacao
        Dim restricoesCadastro As New RestricoesCadastros(minhaSessao)
        'Caso possua restrição, será retornado OK.
        If restricoesCadastro.VerificaRestricaoCadastro(minhaSessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Tributacoes, RestricoesCadastros.TiposAcao.Alterar) Then
            Return ResultadoGravacaoTributacao.OK
        Else
            Return IncluiAlteraTributacao(DadosTributo, ID)
        End If
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: restriction check, user check, company-reference check, item
    ''' rows, then the profile row; any early return leaves the database untouched.
    ''' </summary>
    Public Function ExcluirTributacao(ByVal ID As Integer) As Tributacoes.ResultadoExclusaoTributacao
        Dim DBX As IDBConnection

        Try
            Dim restricoesCadastro As New RestricoesCadastros(minhaSessao)
            'Caso possua restrição, será retornado OK.
            If restricoesCadastro.VerificaRestricaoCadastro(minhaSessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Tributacoes, RestricoesCadastros.TiposAcao.Excluir) Then
                Return ResultadoExclusaoTributacao.OK
            End If

            DBX = Cria_Database(minhaSessao)

            ' A user ID of 0 means no identified user in the session.
            If minhaSessao.DadosUsuario.ID = 0 Then
                Return ResultadoExclusaoTributacao.UsuarioNaoEncontrado
            End If

            ' A single company pointing at this profile is enough to block deletion, and nothing
            ' is removed in that case.
            If DBX.TemRegistros("select id from empresas where tributacao_id = " & ID, 0) Then
                Return ResultadoExclusaoTributacao.RegistrosEmEmpresas
            End If

            'Exclui registro de ITENS de tributacao_ITENS do banco de dados.
            DBX.Inicia_Delete("tributacao_itens")
            DBX.Insere_Where("tributacao_id", ID, TiposCampos.Inteiro, "=")

            ' The affected count for the item rows is ignored, so a profile with no items still
            ' goes on to the parent delete.
            DBX.Atualiza()

            'Exclui registro de tributacao do banco de dados.
            DBX.Inicia_Delete("tributacao")
            DBX.Insere_Where("id", ID, TiposCampos.Inteiro, "=")

            ' Atualiza returns the affected row count; 0 means no profile had this ID, which is
            ' reported without writing a log entry.
            If DBX.Atualiza() = 0 Then
                Return ResultadoExclusaoTributacao.RegistroNaoEncontrado
            Else
                GeraLog(minhaSessao, TiposLogs.ExclusaoTributacao, "ID " & ID)
                Return ResultadoExclusaoTributacao.OK
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Matches the description exactly as the database compares it; returns False without querying
    ''' when AntiSQLIn flags the text, and DadosTrib is left unchanged whenever False is returned.
    ''' </summary>
    Public Function LocalizarTributacao(ByVal Descricao As String, ByRef DadosTrib As stuTRIBUTACAO) As Boolean
        Dim xDB As IDBConnection
        Dim DtRes As DataTable

        Try
            xDB = Cria_Database(minhaSessao)

            If xDB.AntiSQLIn(Descricao) Then
                Return False
            Else
                ' When several rows match, LoadData takes only the first.
                DtRes = xDB.RetornaTabela("SELECT * FROM tributacao WHERE descricao = '" & Descricao & "'", 0)

                'Atualiza variaveis de retorno.
                If DtRes.Rows.Count <> 0 Then
                    LoadData(DtRes, DadosTrib)
                    DtRes.Dispose()
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same lookup keyed by primary key; an ID with no row returns False and leaves DadosTrib as it
    ''' was.
    ''' </summary>
    Public Function LocalizarTributacao(ByVal ID As Integer, ByRef DadosTrib As stuTRIBUTACAO) As Boolean
        Dim DtRes As DataTable

        Try
            DtRes = Cria_Database(minhaSessao).RetornaTabela("SELECT * FROM tributacao WHERE id = " & ID, 0)

            'Atualiza variaveis de retorno.
            If DtRes.Rows.Count <> 0 Then
                LoadData(DtRes, DadosTrib)
                DtRes.Dispose()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 both for flagged text and for no match, so 0 serves as the "not found" value for
    ''' callers.
    ''' </summary>
    Public Function RetornaID(ByVal Descricao As String) As Integer
        Dim xDB As IDBConnection
        Dim DtRes As DataTable
        Dim IntTributacaoID As Integer = 0

        Try
            xDB = Cria_Database(minhaSessao)

            If xDB.AntiSQLIn(Descricao) Then
                Return 0
            End If

            DtRes = xDB.RetornaTabela("SELECT ID FROM tributacao WHERE descricao = '" & Descricao & "'", 0)

            If DtRes.Rows.Count <> 0 Then
                ' Reads the first column of the first row, which is ID given the SELECT above.
                IntTributacaoID = CInt(DtRes.Rows(0)(0))
            End If
            DtRes.Dispose()

            Return IntTributacaoID
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Expects at least one row, as both callers check. The audit fields are assigned only when
    ''' their column is not DBNull; otherwise they keep whatever the caller's ByRef struct already
    ''' held.
    ''' </summary>
    Private Sub LoadData(ByVal dt As DataTable, ByRef Dados As stuTRIBUTACAO)
        'Carrega a estrutura com os dados da tabela.
        With dt.Rows(0)
            Dados.Descricao = .Item("descricao").ToString()
            Dados.ID = CInt(.Item("id"))
            'Carrega estrutura de Controle de Registro
            If IsDBNull(.Item("criacao_usu_id")) = False Then : Dados.ControleReg.CriacaoIDUsuario = CInt(.Item("criacao_usu_id")) : End If
            If IsDBNull(.Item("criacao_data")) = False Then : Dados.ControleReg.CriacaoData = CDate(.Item("criacao_data")) : End If
            If IsDBNull(.Item("alteracao_usu_id")) = False Then : Dados.ControleReg.AlteracaoIDUsuario = CInt(.Item("alteracao_usu_id")) : End If
            If IsDBNull(.Item("alteracao_data")) = False Then : Dados.ControleReg.AlteracaoData = CDate(.Item("alteracao_data")) : End If
        End With
    End Sub

    ''' <summary>
    ''' DadosTributos is ByRef, so the trim is written back to the caller's copy and
    ''' IncluiAlteraTributacao stores the trimmed text. For example, "  ICMS  " becomes "ICMS",
    ''' while "   " trims to an empty string and yields DescricaoVazio.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosTributos As stuTRIBUTACAO, ByRef xDB As IDBConnection) As ResultadoGravacaoTributacao

        If String.IsNullOrEmpty(DadosTributos.Descricao) = False Then
            DadosTributos.Descricao = DadosTributos.Descricao.Trim
        End If

        If String.IsNullOrEmpty(DadosTributos.Descricao) Then             'Nome vazio.
            Return ResultadoGravacaoTributacao.DescricaoVazio
        ElseIf xDB.AntiSQLIn(DadosTributos.Descricao) Then
            Return ResultadoGravacaoTributacao.DescricaoCaracsInvalidos
        ElseIf minhaSessao.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoTributacao.UsuarioNaoEncontrado
        Else
            Return ResultadoGravacaoTributacao.OK
        End If
    End Function

    Private Function IncluiAlteraTributacao(ByVal DadosTributacao As stuTRIBUTACAO, Optional ByVal ID As Integer = Integer.MinValue) As ResultadoGravacaoTributacao
        Dim xDB As IDBConnection
        Dim RetornoChecagem As ResultadoGravacaoTributacao

        Try
            xDB = Cria_Database(minhaSessao)

            'Checa a validade dos dados para inclusão/alteração.
            RetornoChecagem = Checa_Dados(DadosTributacao, xDB)
            If RetornoChecagem <> ResultadoGravacaoTributacao.OK Then Return RetornoChecagem

            'Checa a existencia de um cadastro com o mesmo nome.   
            If xDB.TemRegistros("SELECT ID FROM tributacao WHERE ID <> " & ID & " AND ucase(descricao) = '" & DadosTributacao.Descricao.Trim().ToUpper & "'", 0) Then
                Return ResultadoGravacaoTributacao.DescricaoJaExistente

            End If

            ' Only the update branch sets the alteracao_* columns and only the insert branch sets
            ' the criacao_* columns, so an update leaves the creation audit data as it was.
            If ID > 0 Then
                'Altera dados de tributacao no banco de dados.                
                xDB.Inicia_Update("tributacao")
                xDB.Insere_Campo("alteracao_usu_id", minhaSessao.DadosUsuario.ID, TiposCampos.Inteiro)
                xDB.Insere_Campo("alteracao_data", Now, TiposCampos.Data)
                xDB.Insere_Where("id", ID, TiposCampos.Inteiro, "=")
            Else
                'Insere registro de nova tributacao no banco de dados.
                xDB.Inicia_Insert("tributacao")
                xDB.Insere_Campo("criacao_usu_id", minhaSessao.DadosUsuario.ID, TiposCampos.Inteiro)
                xDB.Insere_Campo("criacao_data", Now, TiposCampos.Data)
            End If

            ' Added after the branch so both the insert and the update write the validated
            ' description.
            xDB.Insere_Campo("descricao", DadosTributacao.Descricao, TiposCampos.Texto)
            xDB.Atualiza()

            If ID > 0 Then
                ' The ID for the log is fetched again by description after the write, because the
                ' insert path never learns the generated key; the duplicate check above is what
                ' makes that lookup resolve to this record.
                GeraLog(minhaSessao, TiposLogs.AlteracaoTributacao, "ID " & RetornaID(DadosTributacao.Descricao))
            Else
                GeraLog(minhaSessao, TiposLogs.InclusaoTributacao, "ID " & RetornaID(DadosTributacao.Descricao))
            End If

            Return ResultadoGravacaoTributacao.OK

        Catch Ex As Exception
            Throw
        End Try
    End Function

End Class
