' Manages photo-type records in fotos_cadastro: insert, update, delete, reorder and lookups by
' description or ID, each call opening its own connection through Cria_Database. Insert and update
' first pass through Checa_Dados, which trims the description in place and rejects empty text,
' text flagged by AntiSQLIn, or a session user ID of 0, before the duplicate-description check
' runs. Delete refuses ID 1 and any type that still has photo files named "*-<ID>.jpg" in the
' photo folder. Successful writes are logged through GeraLog with a different code for each
' action, and exceptions are rethrown unchanged.
Option Strict Off
Option Explicit On

Imports System.IO

Public Class TiposFotos

#Region "Variaveis"

    ''' <summary>
    ''' Session shared by every method; it supplies the user, config values, the app path and the
    ''' connection.
    ''' </summary>
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' One fotos_cadastro row (id, descricao, ordem), filled by LoadData.
    ''' </summary>
    Public Structure stuFOTO
        Dim ID As Integer
        Dim Descricao As String
        Dim Ordem As Integer
    End Structure

    ''' <summary>
    ''' Only the first failing check is reported, in the order Checa_Dados and the callers test
    ''' them.
    ''' </summary>
    Public Enum ResultadoGravacaoTiposFotos As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoTiposFotos As Byte
        OK
        ExcluirID1
        FotosJaCadastradas
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region "Eventos do Objeto"

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

#End Region

#Region "Métodos Públicos"

    Public Function IncluirTipoFoto(ByVal DadosTipoFoto As stuFOTO) As ResultadoGravacaoTiposFotos
        Try
            ' When VerificaRestricaoCadastro returns True the method ends here with OK and nothing
            ' is inserted.
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.TiposFotosCadastro, RestricoesCadastros.TiposAcao.Incluir) Then Return ResultadoGravacaoTiposFotos.OK

            Dim xDB As DBA.IDBConnection = Cria_Database(minhaSESSAO)
            ' Checa_Dados gets the struct ByRef, so the trimmed description is what is checked for
            ' duplicates and inserted: "  Rosto " is stored as "Rosto".
            Dim efe = Checa_Dados(DadosTipoFoto, xDB)

            ' Sai da funcao se nao passou na checagem anterior
            If efe <> ResultadoGravacaoTiposFotos.OK Then Return efe

            ' Verifica se descricao nao esta repetida
            If xDB.TemRegistros("SELECT ID FROM fotos_cadastro WHERE descricao = '" & DadosTipoFoto.Descricao & "'", 0) Then Return ResultadoGravacaoTiposFotos.DescricaoJaExistente

            ' Faz o Insert
            xDB.Inicia_Insert("fotos_cadastro")
            xDB.Insere_Campo("descricao", DadosTipoFoto.Descricao, DBA.TiposCampos.Texto)
            xDB.Insere_Campo("ordem", DadosTipoFoto.Ordem, DBA.TiposCampos.Inteiro)
            xDB.Atualiza()

            ' The insert does not return the new ID, so it is read back by description; duplicate
            ' descriptions are rejected above, so this finds the row just written.
            GeraLog(minhaSESSAO, 25, "ID " & RetornaID(DadosTipoFoto.Descricao))

            Return ResultadoGravacaoTiposFotos.OK
        Catch
            Throw
        End Try
    End Function

    Public Function AlterarTipoFoto(ByVal TipoFotoID As Integer, ByVal DadosTipoFoto As stuFOTO) As ResultadoGravacaoTiposFotos
        Try
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.TiposFotosCadastro, RestricoesCadastros.TiposAcao.Alterar) Then Return ResultadoGravacaoTiposFotos.OK

            Dim xDB As DBA.IDBConnection = Cria_Database(minhaSESSAO)
            Dim efe = Checa_Dados(DadosTipoFoto, xDB)

            ' Sai da funcao se nao passou na checagem anterior
            If efe <> ResultadoGravacaoTiposFotos.OK Then Return efe

            ' Verifica se registro existe
            If Not xDB.TemRegistros("SELECT ID FROM fotos_cadastro WHERE ID = " & TipoFotoID, 0) Then efe = ResultadoGravacaoTiposFotos.RegistroNaoEncontrado

            ' Verifica se descricao nao esta repetida
            If efe = ResultadoGravacaoTiposFotos.OK AndAlso xDB.TemRegistros("SELECT ID FROM fotos_cadastro WHERE ID <> " & TipoFotoID & " AND descricao = '" & DadosTipoFoto.Descricao & "'", 0) Then efe = ResultadoGravacaoTiposFotos.DescricaoJaExistente

            ' Faz o Update
            If efe = ResultadoGravacaoTiposFotos.OK Then
                ' Reached only when the row exists and no other row (ID <> TipoFotoID) has the
                ' same description, so saving a record with its own unchanged description is
                ' allowed.
                xDB.Inicia_Update("fotos_cadastro")
                xDB.Insere_Campo("descricao", DadosTipoFoto.Descricao, DBA.TiposCampos.Texto)
                xDB.Insere_Campo("ordem", DadosTipoFoto.Ordem, DBA.TiposCampos.Inteiro)
                xDB.Insere_Where("id", TipoFotoID, DBA.TiposCampos.Inteiro, "=")
                xDB.Atualiza()

                GeraLog(minhaSESSAO, 26, "ID " & TipoFotoID)

                efe = ResultadoGravacaoTiposFotos.OK
            End If

            Return efe
        Catch
            Throw
        End Try
    End Function

    Public Function ExcluirTipoFoto(ByVal TipoFotoID As Integer) As ResultadoExclusaoTiposFotos
        Try
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.TiposFotosCadastro, RestricoesCadastros.TiposAcao.Excluir) Then Return ResultadoExclusaoTiposFotos.OK

            Dim xDB As DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' An ID of 0 means the session has no user; this check runs after the restriction
            ' check.
            If minhaSESSAO.DadosUsuario.ID = 0 Then
                Return ResultadoExclusaoTiposFotos.UsuarioNaoEncontrado
            End If

            ' Não deve excluir ID 1
            If TipoFotoID = 1 Then
                Return ResultadoExclusaoTiposFotos.ExcluirID1
            End If

            'Verifica se existem fotos cadastradas com este tipo
            Dim PastaFotos = minhaSESSAO.LerConfig("PastaFotos")
            ' An empty "PastaFotos" setting falls back to a "fotos" folder under the app path; no
            ' separator is added, so CaminhoApp must already end with one.
            If PastaFotos = "" Then
                PastaFotos = minhaSESSAO.CaminhoApp & "fotos\"
            End If

            If Directory.Exists(PastaFotos) Then
                ' Photo files carry the type ID after a hyphen: for ID 7 the pattern "*-7.jpg"
                ' matches "123-7.jpg" but not "123-17.jpg"; subfolders are not searched.
                Dim fotos = My.Computer.FileSystem.GetFiles(PastaFotos, FileIO.SearchOption.SearchTopLevelOnly, "*-" & TipoFotoID & ".jpg")
                ' With Option Strict Off a non-zero count converts to True, so a single matching
                ' file blocks the delete; a missing folder skips this check.
                If fotos.Count Then
                    Return ResultadoExclusaoTiposFotos.FotosJaCadastradas
                End If
            End If

            ' Faz o Delete
            xDB.Inicia_Delete("fotos_cadastro")
            xDB.Insere_Where("id", TipoFotoID, DBA.TiposCampos.Inteiro, "=")
            ' A result of 0 from Atualiza is treated as no row deleted, so an unknown ID is
            ' reported after the file check has passed.
            If xDB.Atualiza() = 0 Then
                Return ResultadoExclusaoTiposFotos.RegistroNaoEncontrado
            End If

            GeraLog(minhaSESSAO, 27, "ID " & TipoFotoID)

            Return ResultadoExclusaoTiposFotos.OK
        Catch
            Throw
        End Try
    End Function

    Public Function LocalizarTipoFoto(ByVal Descricao As String, ByRef DadosTipoFoto As stuFOTO) As Boolean
        Try
            Dim xDB As DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' Anti-SQLIn
            If xDB.AntiSQLIn(Descricao) Then Return False

            ' Carrega o Datatable
            Dim xDT As DataTable = xDB.RetornaTabela("SELECT * FROM fotos_cadastro WHERE descricao = '" & Descricao & "'", 0)

            ' Caso tenha registros
            If xDT.Rows.Count Then
                ' Only the first row is loaded; uniqueness of descriptions comes from the checks
                ' in insert and update.
                LoadData(xDT, DadosTipoFoto)
                xDT.Dispose()
                Return True
            End If

            Return False
        Catch
            Throw
        End Try
    End Function

    Public Function ConfigurarOrdem(TipoFotoID As Integer, NovaOrdem As Integer) As Boolean
        Try
            Dim db As DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' Verifica se registro existe
            If Not db.TemRegistros("SELECT ID FROM fotos_cadastro WHERE ID = " & TipoFotoID, 0) Then Return False

            ' Only ordem changes, and neither the restriction check nor Checa_Dados runs here,
            ' unlike AlterarTipoFoto.
            db.Inicia_Update("fotos_cadastro")
            db.Insere_Campo("ordem", NovaOrdem, DBA.TiposCampos.Inteiro)
            db.Insere_Where("id", TipoFotoID, DBA.TiposCampos.Inteiro, "=")
            ' The Atualiza result is not checked here, since the row's existence was confirmed
            ' above.
            db.Atualiza()

            GeraLog(minhaSESSAO, 38, "ID " & TipoFotoID)

            Return True
        Catch
            Throw
        End Try
    End Function

    'Retorna o ID de um Tipo de Foto a partir de sua descrição
    Public Function RetornaID(ByVal Descricao As String) As Integer
        Try
            Dim xDB As DBA.IDBConnection
            Dim xDT As DataTable
            Dim idEncontrado As Integer = 0

            xDB = Cria_Database(minhaSESSAO)
            ' Flagged text returns 0, the same value the caller gets when nothing matches.
            If xDB.AntiSQLIn(Descricao) Then Return 0
            xDT = xDB.RetornaTabela("SELECT ID FROM fotos_cadastro WHERE descricao = '" & Descricao & "'", 0)

            'Carga do dataset
            If xDT.Rows.Count Then
                idEncontrado = CInt(xDT.Rows(0).Item(0))
            End If

            xDT.Dispose()
            Return idEncontrado

        Catch
            Throw
        End Try
    End Function
    'Retorna a descrição de um tipo de Foto a partir do ID
    Public Function RetornaDescricao(TipoFotoID As Integer) As String
        Try
            Dim xDB As DBA.IDBConnection
            Dim xDT As DataTable
            Dim desc As String = ""
            xDB = Cria_Database(minhaSESSAO)
            ' An ID with no row yields an empty string.
            xDT = xDB.RetornaTabela("SELECT Descricao FROM fotos_cadastro WHERE id = " & TipoFotoID, 0)
            If (xDT.Rows.Count) Then
                desc = xDT.Rows(0).Item(0)
            End If
            xDT.Dispose()
            Return desc

        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Overload that looks up by ID; when no row matches it returns False and leaves DadosTipoFoto
    ''' untouched.
    ''' </summary>
    Public Function LocalizarTipoFoto(ByVal TipoFotoID As Integer, ByRef DadosTipoFoto As stuFOTO) As Boolean
        Try
            Dim xDT As DataTable

            xDT = Cria_Database(minhaSESSAO).RetornaTabela("SELECT * FROM fotos_cadastro WHERE ID = " & TipoFotoID, 0)

            'Carga do dataset
            If xDT.Rows.Count Then
                LoadData(xDT, DadosTipoFoto)
                xDT.Dispose()
                Return True
            Else
                Return False
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads row 0 only, so callers must confirm Rows.Count first; otherwise Rows(0) throws.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFOTO)
        With xDT
            Data.ID = CInt(.Rows(0).Item("id"))
            Data.Descricao = .Rows(0).Item("descricao")
            Data.Ordem = CInt(.Rows(0).Item("ordem"))
        End With
    End Sub

    ''' <summary>
    ''' Checks run in order (trim, empty, AntiSQLIn, user ID) and the first failure is returned;
    ''' because trimming comes first, "   " yields DescricaoVazia.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosTipoFoto As stuFOTO, ByRef xDB As DBA.IDBConnection) As ResultadoGravacaoTiposFotos

        'Faz o Trim na Descrição, caso não seja vazio
        If Not String.IsNullOrEmpty(DadosTipoFoto.Descricao) Then
            ' Trim runs only on non-null text, since Nothing.Trim would throw before the empty
            ' check.
            DadosTipoFoto.Descricao = DadosTipoFoto.Descricao.Trim
        End If

        'Valida Descrição
        If String.IsNullOrEmpty(DadosTipoFoto.Descricao) Then
            Return ResultadoGravacaoTiposFotos.DescricaoVazia
        End If

        ' Anti-sql-in
        If xDB.AntiSQLIn(DadosTipoFoto.Descricao) Then
            Return ResultadoGravacaoTiposFotos.DescricaoCaracsInvalidos
        End If

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoTiposFotos.UsuarioNaoEncontrado
        End If

        Return ResultadoGravacaoTiposFotos.OK

    End Function
#End Region

End Class
