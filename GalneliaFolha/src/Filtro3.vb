''' <summary>
''' Keeps the filtro3 table of descriptions for the session stored in minhaSESSAO, with insert,
''' rename, delete and lookups by ID or description. Writes go through a RestricoesCadastros check,
''' then Checa_Dados trims and validates the text, then queries confirm existence and uniqueness
''' before the write, and GeraLog records each write that succeeds. Every method creates its own
''' connection with Cria_Database. Lookups copy the first returned row into a stuFILTRO3 through
''' LoadData. Any exception is rethrown as is.
''' </summary>
Public Class Filtro3

    ''' <summary>
    ''' Session from the constructor; DadosUsuario.ID feeds the access and user checks, and the
    ''' session is passed to Cria_Database and GeraLog.
    ''' </summary>
    Private minhaSESSAO As Sessao

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Members copy the values of the matching ResultadoGravacao members, keeping the same numeric
    ''' codes.
    ''' </summary>
    Public Enum ResultadoGravacaoFiltro3 As Byte
        OK = ResultadoGravacao.OK
        DescricaoVazia = ResultadoGravacao.DescricaoVazia
        DescricaoJaExistente = ResultadoGravacao.DescricaoJaExistente
        DescricaoCaracsInvalidos = ResultadoGravacao.DescricaoCaracsInvalidos
        RegistroNaoEncontrado = ResultadoGravacao.RegistroNaoEncontrado
        UsuarioNaoEncontrado = ResultadoGravacao.UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Backed by ResultadoExclusao values; RegistrosEmFuncionarios signals that a Funcionarios row
    ''' still uses the record.
    ''' </summary>
    Public Enum ResultadoExclusaoFiltro3 As Byte
        OK = ResultadoExclusao.OK
        RegistrosEmFuncionarios = ResultadoExclusao.TemRegistrosEmFuncionarios
        RegistroNaoEncontrado = ResultadoExclusao.RegistroNaoEncontrado
        UsuarioNaoEncontrado = ResultadoExclusao.UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Order is access check, validation, duplicate check, insert, log. Example: "Centro" arriving
    ''' as "Centro  " is stored as "Centro", unless a row "Centro" exists, in which case
    ''' DescricaoJaExistente is returned and no insert runs.
    ''' </summary>
    Public Function IncluirFiltro3(DadosFiltro3 As stuFILTRO3) As ResultadoGravacaoFiltro3

        Try

            Dim testeAcesso As New RestricoesCadastros(minhaSESSAO)
            Dim resAcesso = testeAcesso.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro3, RestricoesCadastros.TiposAcao.Incluir)
            ' A True answer from VerificaRestricaoCadastro returns OK before any validation or
            ' write.
            If resAcesso Then Return ResultadoGravacaoFiltro3.OK

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' Checa_Dados trims this local copy through its ByRef parameter, so the queries below
            ' see the trimmed text while the caller's copy stays as it was.
            Dim resultado As ResultadoGravacaoFiltro3 = Checa_Dados(DadosFiltro3, dbTrab)
            If resultado <> ResultadoGravacaoFiltro3.OK Then Return resultado

            If dbTrab.TemRegistros("SELECT ID FROM filtro3 WHERE descricao = '" & DadosFiltro3.Descricao & "'") Then
                resultado = ResultadoGravacaoFiltro3.DescricaoJaExistente
            Else
                dbTrab.Inicia_Insert("filtro3")
                dbTrab.Insere_Campo("descricao", DadosFiltro3.Descricao)
                dbTrab.Atualiza()

                resultado = ResultadoGravacaoFiltro3.OK
                ' The ID for the log is looked up again by description through RetornaID;
                ' uniqueness, enforced above, makes that lookup find the new row.
                GeraLog(minhaSESSAO, TiposLogs.InclusaoFiltro3, "ID " & RetornaID(DadosFiltro3.Descricao)) 'Nova linha - log
            End If

            Return resultado

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Later checks run only while resultado is OK: validation, the ID must exist, then no other ID
    ''' may already use the description. Keeping the same text passes, since the query excludes ID =
    ''' Filtro3ID. Example: ID 3 renamed to "Leste" while ID 7 is "Leste" gives
    ''' DescricaoJaExistente.
    ''' </summary>
    Public Function AlterarFiltro3(Filtro3ID As Integer, DadosFiltro3 As stuFILTRO3) As ResultadoGravacaoFiltro3

        Try

            Dim testeAcesso As New RestricoesCadastros(minhaSESSAO)
            Dim resAcesso = testeAcesso.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro3, RestricoesCadastros.TiposAcao.Alterar)
            ' A True restriction answer returns OK and leaves the row unchanged.
            If resAcesso Then Return ResultadoGravacaoFiltro3.OK

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            Dim resultado As ResultadoGravacaoFiltro3 = Checa_Dados(DadosFiltro3, dbTrab)
            If resultado <> ResultadoGravacaoFiltro3.OK Then Return resultado

            If Not dbTrab.TemRegistros("SELECT ID FROM filtro3 WHERE ID = " & Filtro3ID) Then
                resultado = ResultadoGravacaoFiltro3.RegistroNaoEncontrado
            End If

            If resultado = ResultadoGravacaoFiltro3.OK Then
                If dbTrab.TemRegistros("SELECT ID FROM filtro3 WHERE ID <> " & Filtro3ID & " AND descricao = '" & DadosFiltro3.Descricao & "'") Then
                    resultado = ResultadoGravacaoFiltro3.DescricaoJaExistente
                End If
            End If

            If resultado = ResultadoGravacaoFiltro3.OK Then

                dbTrab.Inicia_Update("filtro3")
                dbTrab.Insere_Campo("descricao", DadosFiltro3.Descricao)
                dbTrab.Insere_Where("id", Filtro3ID)
                dbTrab.Atualiza()
                GeraLog(minhaSESSAO, TiposLogs.AlteracaoFiltro3, "ID " & Filtro3ID) 'Nova linha - log

                resultado = ResultadoGravacaoFiltro3.OK
            End If

            Return resultado

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' User ID 0 is refused before the access check. A record referenced by Funcionarios.filtro3_id
    ''' is not deleted, and the log is written only after a row is removed.
    ''' </summary>
    Public Function ExcluirFiltro3(Filtro3ID As Integer) As ResultadoExclusaoFiltro3
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoExclusaoFiltro3.UsuarioNaoEncontrado

        Try

            Dim testeAcesso As New RestricoesCadastros(minhaSESSAO)
            Dim resAcesso = testeAcesso.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro3, RestricoesCadastros.TiposAcao.Excluir)
            ' Returns OK without deleting when the restriction check answers True.
            If resAcesso Then Return ResultadoExclusaoFiltro3.OK

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            'tratar chave estrangeira aqui
            If dbTrab.TemRegistros("select id from Funcionarios where filtro3_id = " & Filtro3ID) Then Return ResultadoExclusaoFiltro3.RegistrosEmFuncionarios

            dbTrab.Inicia_Delete("filtro3")
            dbTrab.Insere_Where("id", Filtro3ID)
            ' Atualiza returning 0 is treated as "no row with this ID".
            If dbTrab.Atualiza = 0 Then Return ResultadoExclusaoFiltro3.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, TiposLogs.ExclusaoFiltro3, "ID " & Filtro3ID) 'Nova linha - log

            Return ResultadoExclusaoFiltro3.OK

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Exact match on the untrimmed argument. It returns False, leaving DadosFiltro3 untouched, if
    ''' AntiSQLIn returns True or no row is found.
    ''' </summary>
    Public Function LocalizarFiltro3(Descricao As String, ByRef DadosFiltro3 As stuFILTRO3) As Boolean

        Try

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            If dbTrab.AntiSQLIn(Descricao) Then Return False

            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT * FROM filtro3 WHERE descricao = '" & Descricao & "'")

            If xDT.Rows.Count <> 0 Then

                LoadData(xDT, DadosFiltro3)
                LocalizarFiltro3 = True
                xDT.Dispose()

            Else

                LocalizarFiltro3 = False

            End If

            Exit Function

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gives 0 for no match and also when AntiSQLIn returns True; callers read 0 as "not found".
    ''' </summary>
    Public Function RetornaID(Descricao As String) As Integer

        Try

            Dim ID As Integer = 0

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            If dbTrab.AntiSQLIn(Descricao) Then Return 0

            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT ID FROM filtro3 WHERE descricao = '" & Descricao & "'")

            If xDT.Rows.Count <> 0 Then

                ' The first column is ID, converted implicitly to Integer.
                ID = xDT.Rows(0).Item(0)

            End If

            xDT.Dispose()

            RetornaID = ID

            Exit Function

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Yields an empty string if the ID has no row.
    ''' </summary>
    Public Function RetornaDescricao(Filtro3ID As Integer) As String

        Try

            Dim Desc As String = ""
            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT Descricao FROM filtro3 WHERE id = " & Filtro3ID)

            If xDT.Rows.Count <> 0 Then

                Desc = xDT.Rows(0).Item(0)

            End If

            xDT.Dispose()
            RetornaDescricao = Desc

            Exit Function

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same result rules as the description overload, but matches on ID.
    ''' </summary>
    Public Function LocalizarFiltro3(Filtro3ID As Integer, ByRef DadosFiltro3 As stuFILTRO3) As Boolean

        Try

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT * FROM filtro3 WHERE ID = " & Filtro3ID)

            If xDT.Rows.Count <> 0 Then

                LoadData(xDT, DadosFiltro3)
                LocalizarFiltro3 = True
                xDT.Dispose()

            Else

                LocalizarFiltro3 = False

            End If

            Exit Function

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses row 0 only, so the table must have a row; both callers test Rows.Count beforehand.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFILTRO3)
        With xDT
            Data.ID = .Rows(0).Item("id")
            Data.Descricao = .Rows(0).Item("descricao")
        End With
    End Sub

    Public Structure stuFILTRO3
        Dim ID As Int32
        Dim Descricao As String
    End Structure

    ''' <summary>
    ''' Rejections come in this order: empty after trim, AntiSQLIn True, user ID 0. Example: a
    ''' Descricao of Nothing returns DescricaoVazia before the user is checked.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosFiltro3 As stuFILTRO3, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoFiltro3

        ' Nothing is not trimmed, because calling Trim on it would throw.
        If Not String.IsNullOrEmpty(DadosFiltro3.Descricao) Then DadosFiltro3.Descricao = DadosFiltro3.Descricao.Trim

        If String.IsNullOrEmpty(DadosFiltro3.Descricao) Then Return ResultadoGravacaoFiltro3.DescricaoVazia

        If xDB.AntiSQLIn(DadosFiltro3.Descricao) Then Return ResultadoGravacaoFiltro3.DescricaoCaracsInvalidos

        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoGravacaoFiltro3.UsuarioNaoEncontrado

        Return ResultadoGravacaoFiltro3.OK
    End Function

End Class
