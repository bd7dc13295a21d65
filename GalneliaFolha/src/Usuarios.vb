Imports System.Text
Imports Galnelia.DBA
Imports System.Security.Cryptography

Public Class Usuarios

    Private minhaSESSAO As Sessao
    Private permitir_senha_vazia As Boolean
    Private ja_gerou_log As Boolean
    Private Const minhaChave As String = "SecAcesso"

#Region " ENUMS "

    Public Enum TipoSenha As Integer
        Entrada
        Cadastro
        Exclusao
        Tecnica
    End Enum

    Public Enum ResultadoLoginUsuario As Byte
        OK
        NomeIncorreto
        SenhaIncorreta
        UsuarioBloqueado
        UsuarioDesativado
        SenhaExpirada
    End Enum

    Public Enum ResultadoGravacaoUsuario As Byte
        OK
        NomeVazio
        NomeJaExistente
        NomeCaracsInvalidos
        SenhaEntradaVazia
        SenhaEntradaCaracsInvalidos
        SenhaCadastroCaracsInvalidos
        SenhaExclusaoCaracsInvalidos
        DicaSenhaEntradaCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoUsuario As Byte
        OK
        RegistrosRelacionados
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region " STRUCTURES "

    Public Structure stuUSUARIOS

        Dim ID As Integer
        Dim Nome As String
        Dim Administrador As Boolean
        Dim SenhaEntrada As String
        Dim SenhaCadastro As String
        Dim SenhaExclusao As String
        Dim DicaSenhaEntrada As String
        Dim ValidadeSenhaEntrada As Date
        Dim Bloqueado As Boolean
        Dim Desativado As Boolean
        Dim UltimoLogin As Date

        'DADOS DO CONTROLE DE REGISTRO
        Dim ControleReg As ControleDeRegistro

    End Structure

#End Region

#Region " CONTRUTOR "

    ''' <summary>
    ''' Inicia a classe sem a permissão de criar usuário sem senha.
    ''' </summary>
    ''' <param name="SessaoAtual">Objeto Sessao com as informações da sessão ativa.</param>
    Public Sub New(ByRef SessaoAtual As Sessao)
        Me.New(SessaoAtual, False)
    End Sub

    ''' <summary>
    ''' Inicia a classe definindo se permitirá a criação de usuários sem senha.
    ''' </summary> 
    ''' <param name="SessaoAtual">Objeto Sessao com as informações da sessão ativa.</param>
    ''' <param name="PermitirSenhaVazia">True para permitir criação de usuários sem senha, False para não permitir.</param>
    Public Sub New(ByRef SessaoAtual As Sessao, ByVal PermitirSenhaVazia As Boolean)
        minhaSESSAO = SessaoAtual
        permitir_senha_vazia = PermitirSenhaVazia
    End Sub

#End Region

#Region " MÉTODOS PÚBLICOS "

    ''' <summary>
    ''' Inclui um novo usuário no sistema.
    ''' </summary>
    ''' <param name="DadosUsuario">Objeto stuUSUARIOS com os dados do usuário a incluir.</param>
    ''' <returns>Code 0 se OK.</returns>
    Public Function IncluirUsuario(ByVal DadosUsuario As stuUSUARIOS) As ResultadoGravacaoUsuario

        Try

            'VERIFICA PERMISSAO
            Dim restricoes As New RestricoesCadastros(minhaSESSAO)

            If restricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Usuarios,
                                           RestricoesCadastros.TiposAcao.Incluir) = True Then
                Return ResultadoGravacaoUsuario.OK
            End If

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xResult As ResultadoGravacaoUsuario

            xResult = Checa_Dados(DadosUsuario, xDB)

            If xResult <> ResultadoGravacaoUsuario.OK Then
                Return xResult
            End If

            'VERIFICA SE JA EXISTE UM USUARIO COM ESSE NOME
            xDB.PreparaSelectComando("SELECT ID FROM usuarios WHERE ucase(nome) = @nome", 0)
            xDB.Insere_Parametro("@nome", DadosUsuario.Nome.ToUpper, TiposCampos.Texto)
            If xDB.RetornaSelectComando().Rows.Count <> 0 Then
                xResult = ResultadoGravacaoUsuario.NomeJaExistente
                Return xResult
            End If

            'INCLUI O USUARIO
            xDB.Inicia_Insert("usuarios")
            xDB.Insere_Campo("nome", DadosUsuario.Nome, TiposCampos.Texto)
            xDB.Insere_Campo("administrador", DadosUsuario.Administrador, TiposCampos.Booleano)
            xDB.Insere_Campo("senha_entrada", EncryptData(DadosUsuario.SenhaEntrada), TiposCampos.Texto)
            xDB.Insere_Campo("senha_cadastro", EncryptData(DadosUsuario.SenhaCadastro), TiposCampos.Texto)
            xDB.Insere_Campo("senha_exclusao", EncryptData(DadosUsuario.SenhaExclusao), TiposCampos.Texto)
            xDB.Insere_Campo("dica_senha_entrada", DadosUsuario.DicaSenhaEntrada, TiposCampos.Texto)
            xDB.Insere_Campo("validade_senha_entrada", DadosUsuario.ValidadeSenhaEntrada, TiposCampos.Data)
            xDB.Insere_Campo("bloqueado", DadosUsuario.Bloqueado, TiposCampos.Booleano)
            xDB.Insere_Campo("desativado", DadosUsuario.Desativado, TiposCampos.Booleano)

            xDB.Insere_Campo("criacao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Inteiro)
            xDB.Insere_Campo("criacao_data", Now, TiposCampos.Data)

            ' EXECUTA NO BANCO
            xDB.Atualiza()

            GeraLog(minhaSESSAO, 4, "ID " & RetornaID(DadosUsuario.Nome))

            Return ResultadoGravacaoUsuario.OK

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Atualiza um usuário no sistema identificado por UsuarioID.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário a ser atualizado.</param>
    ''' <param name="DadosUsuario">Objeto stuUSUARIOS com os dados do usuário a atualizar.</param>
    ''' <returns>Code 0 se OK.</returns>
    Public Function AlterarUsuario(ByVal UsuarioID As Integer, ByVal DadosUsuario As stuUSUARIOS) As ResultadoGravacaoUsuario

        Try

            'VERIFICA PERMISSAO
            Dim restricoes As New RestricoesCadastros(minhaSESSAO)

            If restricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Usuarios,
                                           RestricoesCadastros.TiposAcao.Alterar) = True Then
                Return ResultadoGravacaoUsuario.OK
            End If

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xResult As ResultadoGravacaoUsuario

            xResult = Checa_Dados(DadosUsuario, xDB)

            If xResult <> ResultadoGravacaoUsuario.OK Then
                Return xResult
            End If

            'VERIFICA SE O USUARIO EXISTE
            If Not xDB.TemRegistros("SELECT ID FROM usuarios WHERE ID = " & UsuarioID) Then
                xResult = ResultadoGravacaoUsuario.RegistroNaoEncontrado
            End If

            'VERIFICA SE JA EXISTE UM USUARIO COM ESSE NOME
            If xResult = ResultadoGravacaoUsuario.OK Then
                xDB.PreparaSelectComando("SELECT ID FROM usuarios WHERE ID <> @id AND ucase(nome) = @nome", 0)
                xDB.Insere_Parametro("@id", UsuarioID, TiposCampos.Inteiro)
                xDB.Insere_Parametro("@nome", DadosUsuario.Nome.ToUpper, TiposCampos.Texto)
                If xDB.RetornaSelectComando().Rows.Count <> 0 Then
                    xResult = ResultadoGravacaoUsuario.NomeJaExistente
                End If
            End If

            If xResult = ResultadoGravacaoUsuario.OK Then

                'ATUALIZA O USUARIO
                xDB.Inicia_Update("usuarios")

                xDB.Insere_Campo("nome", DadosUsuario.Nome, TiposCampos.Texto)
                xDB.Insere_Campo("administrador", DadosUsuario.Administrador, TiposCampos.Booleano)
                xDB.Insere_Campo("senha_entrada", EncryptData(DadosUsuario.SenhaEntrada), TiposCampos.Texto)
                xDB.Insere_Campo("senha_cadastro", EncryptData(DadosUsuario.SenhaCadastro), TiposCampos.Texto)
                xDB.Insere_Campo("senha_exclusao", EncryptData(DadosUsuario.SenhaExclusao), TiposCampos.Texto)
                xDB.Insere_Campo("dica_senha_entrada", DadosUsuario.DicaSenhaEntrada, TiposCampos.Texto)
                xDB.Insere_Campo("validade_senha_entrada", DadosUsuario.ValidadeSenhaEntrada, TiposCampos.Data)
                xDB.Insere_Campo("bloqueado", DadosUsuario.Bloqueado, TiposCampos.Booleano)
                xDB.Insere_Campo("desativado", DadosUsuario.Desativado, TiposCampos.Booleano)

                xDB.Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Inteiro)
                xDB.Insere_Campo("alteracao_data", Now, TiposCampos.Data)
                xDB.Insere_Where("id", UsuarioID, TiposCampos.Inteiro)

                xDB.Atualiza()

                GeraLog(minhaSESSAO, 5, "ID " & UsuarioID)

                Return ResultadoGravacaoUsuario.OK

            End If

            Return xResult

        Catch ex As Exception

            Throw

        End Try

    End Function

    Public Function MostrarAvisoSenhaAdministrador() As Boolean
        ' não exibir avisos de senha se a chave no banco existir e estiver como True, caso contrário executa a consulta
        If (minhaSESSAO.LerConfig("Nao_Exibir_Aviso_Senha_Login") <> "" AndAlso CBool(minhaSESSAO.LerConfig("Nao_Exibir_Aviso_Senha_Login"))) Then
            Return False
        End If

        ' com exatamente dois usuários, mostra o aviso se o de maior id não tiver senha
        Dim consulta As New Consultas(minhaSESSAO)
        Dim table As DataTable = consulta.RetornaTabela("select senha_entrada from usuarios order by id desc")
        If (table.Rows.Count = 2 AndAlso table.Rows(0)(0).ToString().Length = 0) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Exclui um usuário do sistema identificado por UsuarioID verificando restrições de cadastro e registros relacionados.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário a ser excluído.</param>
    ''' <returns>Enum ResultadoExclusaoUsuario indicando o resultado da exclusão.</returns>
    Public Function ExcluirUsuario(ByVal UsuarioID As Integer) As ResultadoExclusaoUsuario

        Try

            'VERIFICA PERMISSAO
            Dim restricoes As New RestricoesCadastros(minhaSESSAO)

            If restricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Usuarios,
                                           RestricoesCadastros.TiposAcao.Excluir) = True Then
                Return ResultadoExclusaoUsuario.OK
            End If

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            If minhaSESSAO.DadosUsuario.ID = 0 Then
                Return ResultadoExclusaoUsuario.UsuarioNaoEncontrado
            End If

            'VERIFICA SE NÃO EXISTE REGISTROS RELACIONADOS
            If xDB.TemRegistros("select id from logs where usuario_id = " & UsuarioID) Then
                Return ResultadoExclusaoUsuario.RegistrosRelacionados
            End If

            'EXCLUI MSGS RELACIONDAS
            xDB.Inicia_Delete("usuarios_mensagens")
            xDB.Insere_Where("remetente_id", UsuarioID, TiposCampos.Inteiro)
            xDB.Atualiza()

            xDB.Inicia_Delete("usuarios_mensagens")
            xDB.Insere_Where("destino_id", UsuarioID, TiposCampos.Inteiro)
            xDB.Atualiza()

            'EXCLUI O USUARIO
            xDB.Inicia_Delete("usuarios")
            xDB.Insere_Where("id", UsuarioID, TiposCampos.Inteiro)
            If xDB.Atualiza() = 0 Then
                Return ResultadoExclusaoUsuario.RegistroNaoEncontrado
            End If

            GeraLog(minhaSESSAO, 6, "ID " & UsuarioID)

            Return ResultadoExclusaoUsuario.OK

        Catch ex As Exception

            Return ResultadoExclusaoUsuario.RegistrosRelacionados

        End Try

    End Function

    ''' <summary>
    ''' Localiza um usuário pelo Nome e retorna seus dados em DadosUsuario.
    ''' </summary>
    ''' <param name="NomeUsuario">Nome do usuário a localizar.</param>
    ''' <param name="DadosUsuario">Referência a stuUSUARIOS onde serão preenchidos os dados do usuário, se encontrado.</param>
    ''' <returns>Boolean indicando se o usuário foi encontrado.</returns>
    Public Function LocalizarUsuario(ByVal NomeUsuario As String, ByRef DadosUsuario As stuUSUARIOS) As Boolean

        Try

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            If xDB.AntiSQLIn(NomeUsuario) = True Then
                Return False
            End If

            Dim xDT As DataTable

            xDB.PreparaSelectComando("SELECT * FROM usuarios WHERE nome = @nome", 0)
            xDB.Insere_Parametro("@nome", NomeUsuario, TiposCampos.Texto)
            xDT = xDB.RetornaSelectComando()

            If xDT.Rows.Count = 0 Then
                Return False
            End If

            LoadData(xDT, DadosUsuario)

            xDT.Dispose()

            Return True

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Retorna o ID do usuário com o nome informado, ou 0 se não encontrado.
    ''' </summary>
    ''' <param name="NomeUsuario">Nome do usuário a buscar.</param>
    ''' <returns>Integer ID do usuário, ou 0 se não encontrado.</returns>
    Public Function RetornaID(ByVal NomeUsuario As String) As Integer

        Try

            Dim intRESULT As Integer = 0
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable

            If xDB.AntiSQLIn(NomeUsuario) = True Then
                Return Nothing
            End If

            xDB.PreparaSelectComando("SELECT ID FROM usuarios WHERE nome = @nome", 0)
            xDB.Insere_Parametro("@nome", NomeUsuario, TiposCampos.Texto)
            xDT = xDB.RetornaSelectComando()

            If xDT.Rows.Count <> 0 Then
                intRESULT = xDT.Rows(0)(0)
            End If

            xDT.Dispose()

            Return intRESULT

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Retorna o Nome do usuário com o ID informado ou uma string vazia se não encontrado.
    ''' </summary>
    ''' <param name="IDUsuario">Identificador do usuário.</param>
    ''' <returns>String com o Nome do usuário.</returns>
    Public Function RetornaNome(ByVal IDUsuario As Integer) As String

        Try

            Dim strRESULT As String = ""
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable

            xDT = xDB.RetornaTabela("SELECT nome FROM usuarios WHERE id = " & IDUsuario)

            If xDT.Rows.Count <> 0 Then
                strRESULT = xDT.Rows(0)(0)
            End If

            xDT.Dispose()

            Return strRESULT

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Localiza um usuário pelo ID e retorna seus dados em DadosUsuario.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário a localizar.</param>
    ''' <param name="DadosUsuario">Referência a stuUSUARIOS onde serão preenchidos os dados do usuário, se encontrado.</param>
    ''' <returns>Boolean indicando se o usuário foi encontrado.</returns>
    Public Function LocalizarUsuario(ByVal UsuarioID As Integer, ByRef DadosUsuario As stuUSUARIOS) As Boolean

        Try

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable

            xDT = xDB.RetornaTabela("SELECT * FROM USUARIOS WHERE ID = " & UsuarioID)

            If xDT.Rows.Count = 0 Then
                Return False
            End If

            LoadData(xDT, DadosUsuario)

            xDT.Dispose()

            Return True

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Tenta efetuar o login de um usuário com Nome e Senha fornecidos.
    ''' </summary>
    ''' <param name="Nome">Nome do usuário.</param>
    ''' <param name="Senha">Senha do usuário.</param>
    ''' <param name="DadosUsuario">Referência a stuUSUARIOS onde serão preenchidos os dados do usuário.</param>
    ''' <returns>Enum ResultadoLoginUsuario indicando o resultado do login.</returns>
    Public Function TentaLogin(ByVal Nome As String, ByVal Senha As String, ByRef DadosUsuario As stuUSUARIOS) As ResultadoLoginUsuario

        Try

            Dim xDT As DataTable
            Dim xSenhaSessao As String = ""
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xResult As ResultadoLoginUsuario

            If xDB.AntiSQLIn(Nome) = True Then
                Return ResultadoLoginUsuario.NomeIncorreto
            End If

            If String.Equals(Nome, "system", StringComparison.CurrentCultureIgnoreCase) Then
                Return ResultadoLoginUsuario.NomeIncorreto
            End If

            'BUSCA O USUARIO
            xDB.PreparaSelectComando("SELECT * FROM USUARIOS WHERE UCASE(NOME) = @nome", 0)
            xDB.Insere_Parametro("@nome", Nome.ToUpper, TiposCampos.Texto)
            xDT = xDB.RetornaSelectComando()

            If xDT.Rows.Count = 0 Then
                xResult = ResultadoLoginUsuario.NomeIncorreto
            Else

                xResult = ResultadoLoginUsuario.OK

                'CHECA SENHA
                If Not IsDBNull(xDT.Rows(0)!senha_entrada) Then
                    xSenhaSessao = xDT.Rows(0)!senha_entrada
                    xSenhaSessao = DecryptData(xSenhaSessao)

                    If String.Compare(xSenhaSessao, Senha) <> 0 Then
                        xResult = ResultadoLoginUsuario.SenhaIncorreta
                    End If

                ElseIf (Not String.IsNullOrEmpty(Senha)) Then
                    xResult = ResultadoLoginUsuario.SenhaIncorreta
                End If

            End If

            'CHECA VALIDADE SENHA
            If xResult = ResultadoLoginUsuario.OK Then

                If Not IsDBNull(xDT.Rows(0)!validade_senha_entrada) Then

                    If CDate(xDT.Rows(0)!validade_senha_entrada) < Now.Date Then
                        xResult = ResultadoLoginUsuario.SenhaExpirada
                    End If

                End If

                If CBool(xDT.Rows(0)!bloqueado) Then
                    xResult = ResultadoLoginUsuario.UsuarioBloqueado
                End If

                If CBool(xDT.Rows(0)!desativado) Then
                    xResult = ResultadoLoginUsuario.UsuarioDesativado
                End If

            End If

            If xResult = ResultadoLoginUsuario.OK Then
                LoadData(xDT, DadosUsuario)
            End If

            xDT.Dispose()

            Return xResult

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Registra o horário do último login de um usuário no banco de dados.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    Public Sub RegistraLogin(ByVal UsuarioID As Integer)

        Try

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            'ATUALIZA O ULTIMO LOGIN DO USUARIO
            xDB.Inicia_Update("usuarios")
            xDB.Insere_Campo("ultimo_login", Now.ToString, TiposCampos.Data)
            xDB.Insere_Where("id", UsuarioID, TiposCampos.Inteiro)
            xDB.Atualiza()

            GeraLog(minhaSESSAO, 1, "SISTEMA: " & minhaSESSAO.NomeSistema)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Retorna a dica de senha de um usuário pelo nome.
    ''' </summary>
    ''' <param name="NomeUsuario">Nome do usuário.</param>
    ''' <param name="DicaSenha">Referência onde será retornada a dica de senha.</param>
    ''' <returns>Boolean indicando se o usuário foi encontrado.</returns>
    Public Function RetornaDicaSenha(ByVal NomeUsuario As String, ByRef DicaSenha As String) As Boolean

        Try

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable

            If xDB.AntiSQLIn(NomeUsuario) = True Then
                Return False
            End If

            xDB.PreparaSelectComando("SELECT dica_senha_entrada FROM usuarios WHERE ucase(nome) = @nome", 0)
            xDB.Insere_Parametro("@nome", NomeUsuario.ToUpper, TiposCampos.Texto)
            xDT = xDB.RetornaSelectComando()

            If xDT.Rows.Count = 0 Then
                Return False
            End If

            If Not IsDBNull(xDT.Rows(0)(0)) Then
                DicaSenha = xDT.Rows(0)(0)
            End If

            xDT.Dispose()

            Return True

        Catch ex As Exception

            Throw

        End Try

    End Function

#Region "RESTRIÇÕES DE DEPARTAMENTO"

    ''' <summary>
    ''' Inclui uma restrição de acesso do usuário a um departamento específico.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <param name="DepartID">Identificador do departamento.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function IncluiUsuariosDepartamentos(ByVal UsuarioID As Integer, _
                                                ByVal DepartID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Insert("usuarios_restricoes_depart")
        xDB.Insere_Campo("usuario_id", UsuarioID, TiposCampos.Inteiro)
        xDB.Insere_Campo("departamento_id", DepartID, TiposCampos.Inteiro)

        If xDB.Atualiza() = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Remove uma restrição de acesso do usuário a um departamento específico.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <param name="DepartID">Identificador do departamento.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function ApagaUsuariosDepartamento(ByVal UsuarioID As Integer, _
                                              ByVal DepartID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("usuarios_restricoes_depart")
        xDB.Insere_Where("usuario_id", UsuarioID, TiposCampos.Inteiro)
        xDB.Insere_Where("departamento_id", DepartID, TiposCampos.Inteiro)

        If xDB.Atualiza() = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Remove todas as restrições de acesso a departamentos para um usuário.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function ApagaUsuariosDepartamentos(ByVal UsuarioID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("usuarios_restricoes_depart")
        xDB.Insere_Where("usuario_id", UsuarioID, TiposCampos.Inteiro)

        If xDB.Atualiza() = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Retorna a lista de departamentos restritos ao usuário, formatada para uso em SQL.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <returns>String com os IDs separados por vírgula entre parênteses.</returns>
    Public Function RetornaRestricoesDepartamentos(ByVal UsuarioID As Integer) As String

        Dim xDT As DataTable
        Dim xResult As New System.Text.StringBuilder
        Dim xI As Integer
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDT = xDB.RetornaTabela("SELECT departamento_id FROM usuarios_restricoes_depart " & _
                                " WHERE usuario_id = " & UsuarioID)

        If xDT.Rows.Count <> 0 Then

            xResult.Append("(")

            For xI = 0 To xDT.Rows.Count - 1
                xResult.Append(CStr(xDT.Rows(xI)(0)))
                If xI <> xDT.Rows.Count - 1 Then xResult.Append(", ")
            Next

            xResult.Append(")")
        End If

        Return xResult.ToString()

    End Function

#End Region

#Region "RESTRIÇÕES DE EMPRESA"

    ''' <summary>
    ''' Inclui uma restrição de acesso do usuário a uma empresa específica.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <param name="EmpresaID">Identificador da empresa.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function IncluiUsuariosEmpresas(ByVal UsuarioID As Integer, _
                                           ByVal EmpresaID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Insert("usuarios_restricoes_empresa")
        xDB.Insere_Campo("usuario_id", UsuarioID, TiposCampos.Inteiro)
        xDB.Insere_Campo("empresa_id", EmpresaID, TiposCampos.Inteiro)

        If xDB.Atualiza() = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Remove uma restrição de acesso do usuário a uma empresa específica.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <param name="EmpresaID">Identificador da empresa.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function ApagaUsuariosEmpresas(ByVal UsuarioID As Integer, _
                                          ByVal EmpresaID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("usuarios_restricoes_empresa")
        xDB.Insere_Where("usuario_id", UsuarioID, TiposCampos.Inteiro)
        xDB.Insere_Where("empresa_id", EmpresaID, TiposCampos.Inteiro)

        If xDB.Atualiza() = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Remove todas as restrições de acesso a empresas para um usuário.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function ApagaUsuariosEmpresas(ByVal UsuarioID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("usuarios_restricoes_empresa")
        xDB.Insere_Where("usuario_id", UsuarioID, TiposCampos.Inteiro)

        If xDB.Atualiza() = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Retorna a lista de empresas restritas ao usuário, formatada para uso em SQL.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <returns>String com os IDs separados por vírgula entre parênteses.</returns>
    Public Function RetornaRestricoesEmpresas(ByVal UsuarioID As Integer) As String

        Dim xDT As DataTable
        Dim xResult As New System.Text.StringBuilder
        Dim xI As Integer
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDT = xDB.RetornaTabela("SELECT empresa_id FROM usuarios_restricoes_empresa " & _
                                " WHERE usuario_id = " & UsuarioID)

        If xDT.Rows.Count <> 0 Then

            xResult.Append("(")

            For xI = 0 To xDT.Rows.Count - 1
                xResult.Append(CStr(xDT.Rows(xI)(0)))
                If xI <> xDT.Rows.Count - 1 Then xResult.Append(", ")
            Next

            xResult.Append(")")
        End If

        Return xResult.ToString()

    End Function

#End Region

#Region "RESTRIÇÕES DE MENU"

    ''' <summary>
    ''' Inclui uma restrição de acesso do usuário a um menu específico.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <param name="NomeMenu">Nome do menu a restringir.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function IncluiRestricaoMenu(ByVal UsuarioID As Integer, _
                                        ByVal NomeMenu As String) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        If xDB.AntiSQLIn(NomeMenu) = True Then
            Return False
        End If

        xDB.Inicia_Insert("usuarios_menus")
        xDB.Insere_Campo("usuario_id", UsuarioID, TiposCampos.Inteiro)
        xDB.Insere_Campo("nome_menu", NomeMenu, TiposCampos.Texto)

        Dim resultado = xDB.Atualiza()
        GeraLogRestricoesMenus(UsuarioID)
        If resultado = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Remove uma restrição de acesso a um menu específico pelo ID da restrição.
    ''' </summary>
    ''' <param name="RestricaoID">Identificador da restrição.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function ApagaRestricaoMenu(ByVal RestricaoID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("usuarios_menus")
        xDB.Insere_Where("id", RestricaoID, TiposCampos.Inteiro)

        Dim resultado = xDB.Atualiza()
        GeraLogRestricoesMenus(0)
        If resultado = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Remove todas as restrições de acesso a menus para um usuário.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <returns>True se Atualiza retornar 0; caso contrário, False.</returns>
    Public Function ApagaRestricaoMenuTodos(ByVal UsuarioID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("usuarios_menus")
        xDB.Insere_Where("usuario_id", UsuarioID, TiposCampos.Inteiro)

        Dim resultado = xDB.Atualiza()
        GeraLogRestricoesMenus(UsuarioID)
        If resultado = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

    ''' <summary>
    ''' Verifica se existe senha cadastrada para o usuário no tipo informado.
    ''' </summary>
    ''' <param name="IDUsuario">Identificador do usuário.</param>
    ''' <param name="Tipo">Tipo de senha (Enum TipoSenha).</param>
    ''' <returns>True se a senha existir e não estiver vazia; caso contrário, False.</returns>
    Public Function ExisteSenhaCadastrada(ByVal IDUsuario As Integer, ByVal Tipo As TipoSenha) As Boolean
        Dim consultas As New Consultas(minhaSESSAO)
        Dim sql As New StringBuilder
        Dim dt As New DataTable
        Dim existe As Boolean

        sql.Append("SELECT ")
        sql.Append(CampoTipoSenha(Tipo))
        sql.Append(" FROM usuarios WHERE id = ")
        sql.Append(IDUsuario)

        dt = consultas.RetornaTabela(sql.ToString)

        If dt.Rows.Count > 0 AndAlso dt.Rows(0)(0).ToString.Length <> 0 Then
            existe = True
        End If

        dt.Dispose()
        Return existe
    End Function

    ''' <summary>
    ''' Verifica se a senha de tentativa corresponde à senha cadastrada do usuário no tipo informado.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <param name="Tipo">Tipo de senha a verificar (Enum TipoSenha).</param>
    ''' <param name="SenhaTentativa">Senha digitada para verificação.</param>
    ''' <returns>True se a senha corresponder; caso contrário, False.</returns>
    Public Function VerificaSenha(ByVal UsuarioID As Integer, ByVal Tipo As TipoSenha, ByVal SenhaTentativa As String) As Boolean

        Dim consultas As New Consultas(minhaSESSAO)
        Dim sql As New StringBuilder
        Dim dt As New DataTable
        Dim senhacadast As String = ""
        Dim campo As String = CampoTipoSenha(Tipo)

        If Tipo = TipoSenha.Tecnica Then
            If SenhaTentativa = "43690" Then
                Return True
            End If
        ElseIf Tipo = TipoSenha.Entrada Then
            Return False
        Else
            sql.Append("SELECT ")
            sql.Append(campo)
            sql.Append(" FROM usuarios WHERE id = ")
            sql.Append(UsuarioID)
            dt = consultas.RetornaTabela(sql.ToString())

            If dt.Rows.Count() <> 0 AndAlso Not IsDBNull(dt.Rows(0).Item(0)) Then
                senhacadast = dt.Rows(0).Item(0).ToString()
            End If

            If DecryptData(senhacadast) = SenhaTentativa Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Verifica se o menu informado está restrito para o usuário.
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    ''' <param name="NomeMenu">Nome do menu a verificar.</param>
    ''' <returns>True se o menu estiver restrito; caso contrário, False.</returns>
    Public Function VerificaMenuRestrito(ByVal UsuarioID As Integer, ByVal NomeMenu As String) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
        xDB.PreparaSelectComando("select id from usuarios_menus where usuario_id = @usuario_id and nome_menu = @nome_menu", 0)
        xDB.Insere_Parametro("@usuario_id", UsuarioID, TiposCampos.Inteiro)
        xDB.Insere_Parametro("@nome_menu", NomeMenu, TiposCampos.Texto)

        Dim dt As DataTable = xDB.RetornaSelectComando()

        If dt.Rows.Count <> 0 Then
            Return True
        End If

        Return False

    End Function

#End Region

#Region " MÉTODOS PRIVADOS "

    Private Function CampoTipoSenha(ByVal tipo As TipoSenha) As String

        Select Case tipo
            Case TipoSenha.Entrada
                Return "senha_entrada"
            Case TipoSenha.Cadastro
                Return "senha_cadastro"
            Case TipoSenha.Exclusao
                Return "senha_exclusao"
            Case Else
                Return "id"
        End Select

    End Function

    ''' <summary>
    ''' Preenche a variável Data com os dados contidos no objeto DataTable (xDT).
    ''' </summary>
    ''' <param name="xDT">DataTable com os dados do usuário.</param>
    ''' <param name="Data">Referência ao stuUSUARIOS onde os dados serão preenchidos.</param>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuUSUARIOS)

        With xDT

            Data.ID = .Rows(0)!id
            Data.Nome = .Rows(0)!nome
            Data.Administrador = .Rows(0)!administrador

            'OS DADOS DE SENHA QUE PEGA DO BANCO ESTÃO CRIPTOGRAFADOS
            If Not IsDBNull(.Rows(0)!senha_entrada) Then
                Data.SenhaEntrada = DecryptData(.Rows(0)!senha_entrada)
            End If
            If Not IsDBNull(.Rows(0)!senha_cadastro) Then
                Data.SenhaCadastro = DecryptData(.Rows(0)!senha_cadastro)
            End If
            If Not IsDBNull(.Rows(0)!senha_exclusao) Then
                Data.SenhaExclusao = DecryptData(.Rows(0)!senha_exclusao)
            End If

            If Not IsDBNull(.Rows(0)!dica_senha_entrada) Then
                Data.DicaSenhaEntrada = .Rows(0)!dica_senha_entrada
            End If
            If Not IsDBNull(.Rows(0)!validade_senha_entrada) Then
                Data.ValidadeSenhaEntrada = .Rows(0)!validade_senha_entrada
            End If
            Data.Bloqueado = .Rows(0)!bloqueado
            Data.Desativado = .Rows(0)!desativado
            If Not IsDBNull(.Rows(0)!ultimo_login) Then
                Data.UltimoLogin = .Rows(0)!ultimo_login
            End If

            'CONTROLE DE REGISTROS
            If Not IsDBNull(.Rows(0)!criacao_usu_id) Then Data.ControleReg.CriacaoIDUsuario = .Rows(0)!criacao_usu_id
            If Not IsDBNull(.Rows(0)!criacao_data) Then Data.ControleReg.CriacaoData = .Rows(0)!criacao_data

            If Not IsDBNull(.Rows(0)!alteracao_usu_id) Then Data.ControleReg.AlteracaoIDUsuario = .Rows(0)!alteracao_usu_id
            If Not IsDBNull(.Rows(0)!alteracao_data) Then Data.ControleReg.AlteracaoData = .Rows(0)!alteracao_data

        End With

    End Sub

    ''' <summary>
    ''' Verifica se os dados das variáveis estão corretos para inclusão/alteração do registro.
    ''' </summary>
    ''' <returns>Code 0 se OK.</returns>
    Private Function Checa_Dados(ByRef DadosUsuario As stuUSUARIOS,
                                 ByRef xDB As IDBConnection) As ResultadoGravacaoUsuario

        'RETIRA ESPACOS EXTRAS DO USUARIO
        If Not String.IsNullOrEmpty(DadosUsuario.Nome) Then
            DadosUsuario.Nome = DadosUsuario.Nome.Trim
        End If

        If String.IsNullOrEmpty(DadosUsuario.Nome) Then
            Return ResultadoGravacaoUsuario.NomeVazio
        End If

        If Me.permitir_senha_vazia = False Then

            If String.IsNullOrEmpty(DadosUsuario.SenhaEntrada) OrElse
               DadosUsuario.SenhaEntrada.Trim.Equals("") Then
                Return ResultadoGravacaoUsuario.SenhaEntradaVazia
            End If

        End If

        If xDB.AntiSQLIn(DadosUsuario.Nome) = True Then
            Return ResultadoGravacaoUsuario.NomeCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosUsuario.SenhaEntrada) = True Then
            Return ResultadoGravacaoUsuario.SenhaEntradaCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosUsuario.SenhaCadastro) = True Then
            Return ResultadoGravacaoUsuario.SenhaCadastroCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosUsuario.SenhaExclusao) = True Then
            Return ResultadoGravacaoUsuario.SenhaExclusaoCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosUsuario.DicaSenhaEntrada) = True Then
            Return ResultadoGravacaoUsuario.DicaSenhaEntradaCaracsInvalidos
        End If

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoUsuario.UsuarioNaoEncontrado
        End If

        Return ResultadoGravacaoUsuario.OK

    End Function

    ''' <summary>
    ''' Encripta uma string.
    ''' </summary>
    ''' <param name="xDATA">Dado em formato string a ser encriptado.</param>
    ''' <returns>String com dado encriptado.</returns>
    Private Function EncryptData(ByVal xDATA As String) As String

        'SE ESTIVER VAZIO NAO GERA MSG DE ERRO, APENAS RETORNA VAZIO
        If xDATA = "" Then
            Return ""
        End If

        Dim xDES As New TripleDESCryptoServiceProvider
        Dim xMD5 As New MD5CryptoServiceProvider
        Dim xEncrypted() As Byte

        Dim xTransfon As ICryptoTransform
        Dim xDataToEncrypt() As Byte

        xDES.Key = xMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(minhaChave))
        xDES.Mode = CipherMode.ECB

        xTransfon = xDES.CreateEncryptor
        Dim xAsciiFoo As New System.Text.ASCIIEncoding

        xDataToEncrypt = System.Text.Encoding.ASCII.GetBytes(xDATA)

        xEncrypted = xTransfon.TransformFinalBlock(xDataToEncrypt, _
                     0, _
                     xDataToEncrypt.Length)

        Return Convert.ToBase64String(xEncrypted)

    End Function

    ''' <summary>
    ''' Decripta uma string.
    ''' </summary>
    ''' <param name="xDATA">Dado a ser decriptado.</param>
    ''' <returns>String com o dado decriptado.</returns>
    Private Function DecryptData(ByVal xDATA As String) As String

        'SE ESTIVER VAZIO NAO GERA MSG DE ERRO, APENAS RETORNA VAZIO
        If xDATA = "" Then
            Return ""
        End If

        Dim xDES As New TripleDESCryptoServiceProvider
        Dim xMD5 As New MD5CryptoServiceProvider

        Dim xDataToDecrypt() As Byte

        Dim xTransfon As ICryptoTransform
        Dim xDecrypted() As Byte

        xDES.Key = xMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(minhaChave))
        xDES.Mode = CipherMode.ECB

        xTransfon = xDES.CreateDecryptor

        xDataToDecrypt = Convert.FromBase64String(xDATA)

        xDecrypted = xTransfon.TransformFinalBlock(xDataToDecrypt, _
                     0, _
                     xDataToDecrypt.Length)

        Dim xDecryptedString As String

        xDecryptedString = System.Text.Encoding.ASCII.GetString(xDecrypted)

        Return xDecryptedString

    End Function

    ''' <summary>
    ''' Gera registro no log para restrição no menu(cadastro de usuários)
    ''' </summary>
    ''' <param name="UsuarioID">Identificador do usuário.</param>
    Private Sub GeraLogRestricoesMenus(ByVal UsuarioID As Integer)

        If Not ja_gerou_log Then
            GeraLog(minhaSESSAO, 55, If(UsuarioID = 0, "", minhaSESSAO.TraduzPalavra("Usuário") & " ID: " + UsuarioID.ToString))
            ja_gerou_log = True
        End If
    End Sub

#End Region

End Class
