Imports Galnelia.DBA
Imports System.Data

Public Class Estruturas

    Private minhaSESSAO As Sessao

    Public Sub New(ByRef SessaoAtual As Sessao)

        minhaSESSAO = SessaoAtual

    End Sub

    Public Enum ResultadoGravacaoEstrutura As Byte
        OK
        DescricaoVazia
        DescricaoCaracsInvalidos
        CodigoCaracsInvalidos
        CodigoJaExistente
        CodEstruturaVazio
        CodEstruturaJaExistente
        CodEstruturaCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoEstrutura As Byte
        OK
        RegistrosEmFuncionarios
        EstruturaComFilhos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Structure stuESTRUTURA
        Dim ID As Integer
        Dim Codigo, Descricao As String
        Dim CodEstrutura As String
        Dim ResponsavelID As Integer
        Dim DataDesativado As DateTime
    End Structure

    ''' <summary>
    ''' Inclusão da estrutura, caso o código hierárquico já exista, retorna CodEstruturaJaExistente.
    ''' </summary>
    ''' <param name="DadosEstrutura">Estrutura completa com os dados da estrutura a ser incluída</param>
    ''' <returns>OK em caso de inclusão com sucesso, ou o motivo pelo qual a estrutura não foi incluída.</returns>
    Public Function IncluirEstrutura(ByVal DadosEstrutura As stuESTRUTURA) As ResultadoGravacaoEstrutura

        Try

            Dim xSaida As ResultadoGravacaoEstrutura
            Dim xRestricoes As New RestricoesCadastros(minhaSESSAO)

            If xRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Estruturas, RestricoesCadastros.TiposAcao.Incluir) = True Then
                'Retorno OK pois não houve erro e nem foi gravado, na prática foi ignorado pois o usuário logado não tem permissão para isso.
                Return ResultadoGravacaoEstrutura.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            xSaida = Checa_Dados(DadosEstrutura, xDB)
            If xSaida <> ResultadoGravacaoEstrutura.OK Then Return xSaida

            If Not String.IsNullOrEmpty(DadosEstrutura.Codigo) Then
                If xDB.TemRegistros("SELECT ID FROM estruturas WHERE ucase(codigo) = '" & DadosEstrutura.Codigo.ToUpper() & "'") Then
                    Return ResultadoGravacaoEstrutura.CodigoJaExistente
                End If
            End If


            If xDB.TemRegistros("SELECT ID FROM estruturas WHERE cod_estrutura = '" & DadosEstrutura.CodEstrutura & "'") Then
                xSaida = ResultadoGravacaoEstrutura.CodEstruturaJaExistente
            Else

                xDB.Inicia_Insert("estruturas")
                xDB.Insere_Campo("codigo", DadosEstrutura.Codigo, TiposCampos.texto)
                xDB.Insere_Campo("descricao", DadosEstrutura.Descricao, TiposCampos.texto)
                xDB.Insere_Campo("cod_estrutura", DadosEstrutura.CodEstrutura, TiposCampos.texto)
                If DadosEstrutura.ResponsavelID = 0 Then
                    xDB.Insere_Campo("responsavel_id", DBNull.Value, TiposCampos.Inteiro)
                Else
                    xDB.Insere_Campo("responsavel_id", DadosEstrutura.ResponsavelID, TiposCampos.Inteiro)
                End If
                xDB.Insere_Campo("data_desativado", DadosEstrutura.DataDesativado, TiposCampos.data)
                xDB.Atualiza()
                xSaida = ResultadoGravacaoEstrutura.OK

                GeraLog(minhaSESSAO, 16, "ID " & RetornaID(DadosEstrutura.CodEstrutura))
            End If

            Return xSaida

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Alteração da estrutura selecionada.
    ''' </summary>
    ''' <param name="EstruturaID">ID da estrutura</param>
    ''' <param name="DadosEstrutura">Estrutura com os novos dados da estrutura</param>
    ''' <returns>OK em caso de alteração com sucesso. Caso o registro não seja localizado, RegistroNaoEncontrado,
    ''' cuja estruturuação já exista CodEstruturaJaExistente</returns>
    Public Function AlterarEstrutura(ByVal EstruturaID As Integer, ByVal DadosEstrutura As stuESTRUTURA) As ResultadoGravacaoEstrutura

        Try

            Dim xSaida As ResultadoGravacaoEstrutura
            Dim xRestricoes As New RestricoesCadastros(minhaSESSAO)

            If xRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Estruturas, RestricoesCadastros.TiposAcao.Alterar) = True Then
                'Retorno OK pois não houve erro e nem foi gravado, na prática foi ignorado pois o usuário logado não tem permissão para isso.
                Return ResultadoGravacaoEstrutura.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            xSaida = Checa_Dados(DadosEstrutura, xDB)
            If xSaida <> ResultadoGravacaoEstrutura.OK Then Return xSaida

            If Not xDB.TemRegistros("SELECT ID FROM estruturas WHERE ID = " & EstruturaID) Then
                xSaida = ResultadoGravacaoEstrutura.RegistroNaoEncontrado
            End If

            If xSaida = ResultadoGravacaoEstrutura.OK Then
                If xDB.TemRegistros("SELECT ID FROM estruturas WHERE ID <> " & EstruturaID & " AND cod_estrutura = '" & DadosEstrutura.CodEstrutura & "'") Then
                    xSaida = ResultadoGravacaoEstrutura.CodEstruturaJaExistente
                End If
            End If

            If xSaida = ResultadoGravacaoEstrutura.OK AndAlso Not String.IsNullOrEmpty(DadosEstrutura.Codigo) Then
                If xDB.TemRegistros("SELECT ID FROM estruturas WHERE ID <> " & EstruturaID & " AND ucase(codigo) = '" & DadosEstrutura.Codigo.ToUpper() & "'") Then
                    xSaida = ResultadoGravacaoEstrutura.CodigoJaExistente
                End If
            End If

            If xSaida = ResultadoGravacaoEstrutura.OK Then

                xDB.Inicia_Update("estruturas")
                xDB.Insere_Campo("codigo", DadosEstrutura.Codigo, TiposCampos.texto)
                xDB.Insere_Campo("descricao", DadosEstrutura.Descricao, TiposCampos.texto)
                xDB.Insere_Campo("cod_estrutura", DadosEstrutura.CodEstrutura, TiposCampos.texto)
                If DadosEstrutura.ResponsavelID = 0 Then
                    xDB.Insere_Campo("responsavel_id", DBNull.Value, TiposCampos.Inteiro)
                Else
                    xDB.Insere_Campo("responsavel_id", DadosEstrutura.ResponsavelID, TiposCampos.Inteiro)
                End If
                xDB.Insere_Campo("data_desativado", DadosEstrutura.DataDesativado, TiposCampos.data)
                xDB.Insere_Where("id", EstruturaID, TiposCampos.Inteiro)
                xDB.Atualiza()

                GeraLog(minhaSESSAO, 17, "ID " & EstruturaID)

                xSaida = ResultadoGravacaoEstrutura.OK
            End If

            Return xSaida

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Excluir a estrutura selecionada.
    ''' </summary>
    ''' <param name="EstruturaID">ID da estrutura</param>
    ''' <returns>OK em caso de exclusão com sucesso. Caso o registro não seja localizado, RegistroNaoEncontrado,
    ''' caso existam funcionários RegistrosEmFuncionarios e caso existam estruturas filhas EstruturaComFilhos</returns>
    Public Function ExcluirEstrutura(ByVal EstruturaID As Integer) As ResultadoExclusaoEstrutura

        Dim xDT As DataTable

        Try

            Dim xRestricoes As New RestricoesCadastros(minhaSESSAO)

            If xRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Estruturas, RestricoesCadastros.TiposAcao.Excluir) = True Then
                'Retorno OK pois não houve erro e nem foi Excluído, na prática foi ignorado pois o usuário logado não tem permissão para isso.
                Return ResultadoExclusaoEstrutura.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoExclusaoEstrutura.UsuarioNaoEncontrado

            If xDB.TemRegistros("select id from funcionarios where estrutura_id = " & EstruturaID) Then
                Return ResultadoExclusaoEstrutura.RegistrosEmFuncionarios
            End If

            xDT = xDB.RetornaTabela("SELECT cod_estrutura FROM estruturas WHERE id = " & EstruturaID)
            If xDT.Rows.Count <> 0 Then
                If TemEstruturaFilha(xDB, CStr(xDT.Rows(0)("cod_estrutura")), EstruturaID) Then
                    Return ResultadoExclusaoEstrutura.EstruturaComFilhos
                End If
            End If

            xDT.Dispose()

            xDB.Inicia_Delete("estruturas")
            xDB.Insere_Where("id", EstruturaID, TiposCampos.Inteiro)
            If xDB.Atualiza = 0 Then
                Return ResultadoExclusaoEstrutura.RegistroNaoEncontrado
            End If

            GeraLog(minhaSESSAO, 18, "ID " & EstruturaID)

            Return ResultadoExclusaoEstrutura.OK

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Retorna os dados da estrutura selecionada
    ''' </summary>
    ''' <param name="CodEstrutura">Código hierarquico da estrutura</param>
    ''' <param name="DadosEstrutura">Estrutura a ser preenchida com os dados</param>
    ''' <returns>True para estrutura localizada e os dados retornados, ou False para estrutura não encontrada</returns>
    Public Function LocalizarEstrutura(ByVal CodEstrutura As String, ByRef DadosEstrutura As stuESTRUTURA) As Boolean

        Dim xDT As DataTable
        Dim xDB As Galnelia.DBA.IDBConnection

        Try

            xDB = Cria_Database(minhaSESSAO)

            If xDB.AntiSQLIn(CodEstrutura) Then
                Return False
            End If

            xDT = xDB.RetornaTabela("SELECT * FROM estruturas WHERE Cod_Estrutura = '" & CodEstrutura & "'")

            If xDT.Rows.Count = 0 Then
                Return False
            End If

            LoadData(xDT, DadosEstrutura)
            xDT.Dispose()
            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Retorna o ID da estrutura selecionada
    ''' </summary>
    ''' <param name="CodEstrutura">Código hierarquico da estrutura</param>
    ''' <returns>ID da estrutura localizada</returns>
    Public Function RetornaID(ByVal CodEstrutura As String) As Integer

        Dim xDT As DataTable
        Dim xDB As Galnelia.DBA.IDBConnection

        Try

            Dim mRetorno As Integer = 0

            xDB = Cria_Database(minhaSESSAO)

            If xDB.AntiSQLIn(CodEstrutura) Then
                Return 0
            End If

            xDT = xDB.RetornaTabela("SELECT ID FROM estruturas WHERE Cod_Estrutura = '" & CodEstrutura & "'")

            If xDT.Rows.Count <> 0 Then mRetorno = xDT.Rows(0)(0)

            xDT.Dispose()
            Return mRetorno

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Retorna o ID da estrutura selecionada
    ''' </summary>
    ''' <param name="Descricao">Descrição exata da estrutura</param>
    ''' <returns>ID da estrutura localizada</returns>
    Public Function RetornaIDDescricao(ByVal Descricao As String) As Integer

        Dim xDT As DataTable
        Dim xDB As Galnelia.DBA.IDBConnection

        Try

            Dim mRetorno As Integer = 0

            xDB = Cria_Database(minhaSESSAO)

            If xDB.AntiSQLIn(Descricao) Then
                Return 0
            End If

            xDT = xDB.RetornaTabela("SELECT ID FROM estruturas WHERE descricao = '" & Descricao & "'")

            If xDT.Rows.Count <> 0 Then mRetorno = xDT.Rows(0)(0)

            xDT.Dispose()
            Return mRetorno

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Retorna a descrição da estrutura
    ''' </summary>
    ''' <param name="EstruturaID">ID da estrutura</param>
    ''' <returns>String com a descrição da estrutura selecionada</returns>
    Public Function RetornaDescricao(ByVal EstruturaID As Integer) As String

        Dim xDT As DataTable

        Try

            Dim mRetorno As String = ""

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            xDT = xDB.RetornaTabela("SELECT Descricao FROM estruturas WHERE id = " & EstruturaID)
            If xDT.Rows.Count <> 0 Then mRetorno = xDT.Rows(0)(0)

            xDT.Dispose()
            Return mRetorno

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Retorna os dados da estrutura selecionada.
    ''' </summary>
    ''' <param name="EstruturaID">ID da estrutura</param>
    ''' <param name="DadosEstrutura">Estrutura com os novos dados da estrutura.</param>
    ''' <returns>True para estrutura localizada e os dados retornados, ou False para estrutura não encontrada.</returns>
    Public Function LocalizarEstrutura(ByVal EstruturaID As Integer, ByRef DadosEstrutura As stuESTRUTURA) As Boolean

        Dim xDT As DataTable

        Try

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
            xDT = xDB.RetornaTabela("SELECT * FROM estruturas WHERE ID = " & EstruturaID)

            If xDT.Rows.Count <> 0 Then
                LoadData(xDT, DadosEstrutura)
                xDT.Dispose()
                Return True
            End If

            Return False

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Carrega os dados do primeiro registro do DataTable na estrutura informada.
    ''' </summary>
    ''' <param name="xDT">DataTable com apenas um registro e as informações a serem carregadas</param>
    ''' <param name="Data">Estrutura a ser preenchida</param>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuESTRUTURA)

        With xDT

            Data.ID = .Rows(0)("id")
            If Not IsDBNull(.Rows(0)("codigo")) Then Data.Codigo = .Rows(0)("codigo")
            Data.Descricao = .Rows(0)("descricao")
            Data.CodEstrutura = .Rows(0)("cod_estrutura")
            If Not IsDBNull(.Rows(0)("responsavel_id")) Then Data.ResponsavelID = .Rows(0)("responsavel_id")
            If Not IsDBNull(.Rows(0)("data_desativado")) Then Data.DataDesativado = .Rows(0)("data_desativado")

        End With

    End Sub

    Private Function TemEstruturaFilha(ByRef xDB As Galnelia.DBA.IDBConnection, ByVal CodEstrutura As String, ByVal EstruturaID As Integer) As Boolean

        Dim xFilhos As DataTable = xDB.RetornaTabela("SELECT cod_estrutura FROM estruturas WHERE id <> " & EstruturaID)

        Try
            For Each xLinha As DataRow In xFilhos.Rows
                If Not IsDBNull(xLinha("cod_estrutura")) AndAlso CStr(xLinha("cod_estrutura")).StartsWith(CodEstrutura, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        Finally
            xFilhos.Dispose()
        End Try

    End Function

    Private Function Checa_Dados(ByRef DadosEstrutura As stuESTRUTURA, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoEstrutura

        If Not String.IsNullOrEmpty(DadosEstrutura.CodEstrutura) Then
            DadosEstrutura.CodEstrutura = DadosEstrutura.CodEstrutura.Trim
        End If
        If Not String.IsNullOrEmpty(DadosEstrutura.Descricao) Then
            DadosEstrutura.Descricao = DadosEstrutura.Descricao.Trim
        End If

        'DESCRIÇÃO
        If String.IsNullOrEmpty(DadosEstrutura.Descricao) Then
            Return ResultadoGravacaoEstrutura.DescricaoVazia
        End If

        If xDB.AntiSQLIn(DadosEstrutura.Descricao) Then
            Return ResultadoGravacaoEstrutura.DescricaoCaracsInvalidos
        End If

        'CÓDIGO
        If xDB.AntiSQLIn(DadosEstrutura.Codigo) Then
            Return ResultadoGravacaoEstrutura.CodigoCaracsInvalidos
        End If

        'COD ESTRUTURA
        If String.IsNullOrEmpty(DadosEstrutura.CodEstrutura) Then
            Return ResultadoGravacaoEstrutura.CodEstruturaVazio
        End If

        If xDB.AntiSQLIn(DadosEstrutura.CodEstrutura) Then
            Return ResultadoGravacaoEstrutura.CodEstruturaCaracsInvalidos
        End If

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoEstrutura.UsuarioNaoEncontrado
        Else
            Return ResultadoGravacaoEstrutura.OK
        End If

    End Function

End Class
