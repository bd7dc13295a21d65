''' <summary>
''' Maintains the filtro2 table of descriptions for the session held in minhaSESSAO: it inserts,
''' renames and deletes rows, and looks them up by ID or by description. Each write method first
''' asks RestricoesCadastros about the action, then lets Checa_Dados trim and validate the
''' description, then runs existence and uniqueness queries before writing, and calls GeraLog after
''' each successful write. Every method opens its own connection through Cria_Database. Lookups fill
''' a stuFILTRO2 from the first returned row through LoadData. Exceptions are rethrown unchanged.
''' </summary>
Public Class Filtro2

    ''' <summary>
    ''' Session given to the constructor; its DadosUsuario.ID drives the access and user checks, and
    ''' the session itself is passed to Cria_Database and GeraLog.
    ''' </summary>
    Private minhaSESSAO As Sessao

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Each member takes its value from the matching ResultadoGravacao member, so both enums share
    ''' numeric codes.
    ''' </summary>
    Public Enum ResultadoGravacaoFiltro2 As Byte
        OK = ResultadoGravacao.OK
        DescricaoVazia = ResultadoGravacao.DescricaoVazia
        DescricaoJaExistente = ResultadoGravacao.DescricaoJaExistente
        DescricaoCaracsInvalidos = ResultadoGravacao.DescricaoCaracsInvalidos
        RegistroNaoEncontrado = ResultadoGravacao.RegistroNaoEncontrado
        UsuarioNaoEncontrado = ResultadoGravacao.UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Values come from ResultadoExclusao; RegistrosEmFuncionarios is returned when a Funcionarios
    ''' row still refers to the record.
    ''' </summary>
    Public Enum ResultadoExclusaoFiltro2 As Byte
        OK = ResultadoExclusao.OK
        RegistrosEmFuncionarios = ResultadoExclusao.TemRegistrosEmFuncionarios
        RegistroNaoEncontrado = ResultadoExclusao.RegistroNaoEncontrado
        UsuarioNaoEncontrado = ResultadoExclusao.UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Steps run in a fixed order: access check, validation, duplicate check on the trimmed text,
    ''' insert, then log. Example: " Norte " is trimmed to "Norte"; if a row "Norte" already exists,
    ''' the result is DescricaoJaExistente and nothing is written.
    ''' </summary>
    Public Function IncluirFiltro2(DadosFiltro2 As stuFILTRO2) As ResultadoGravacaoFiltro2

        Try

            Dim testeAcesso As New RestricoesCadastros(minhaSESSAO)
            Dim resAcesso = testeAcesso.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro2, RestricoesCadastros.TiposAcao.Incluir)
            ' When VerificaRestricaoCadastro returns True, the method returns OK without
            ' validating or writing anything.
            If resAcesso Then Return ResultadoGravacaoFiltro2.OK

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' Checa_Dados takes the structure ByRef, so it trims this local copy, and every query
            ' below uses the trimmed text; the caller's own structure is left unchanged.
            Dim resultado As ResultadoGravacaoFiltro2 = Checa_Dados(DadosFiltro2, dbTrab)
            If resultado <> ResultadoGravacaoFiltro2.OK Then Return resultado

            If dbTrab.TemRegistros("SELECT ID FROM filtro2 WHERE descricao = '" & DadosFiltro2.Descricao & "'") Then
                resultado = ResultadoGravacaoFiltro2.DescricaoJaExistente
            Else
                dbTrab.Inicia_Insert("filtro2")
                dbTrab.Insere_Campo("descricao", DadosFiltro2.Descricao)
                dbTrab.Atualiza()

                resultado = ResultadoGravacaoFiltro2.OK
                ' The new ID is read back by description through RetornaID, which returns the
                ' first match; the duplicate check above keeps that match unique.
                GeraLog(minhaSESSAO, TiposLogs.InclusaoFiltro2, "ID " & RetornaID(DadosFiltro2.Descricao)) 'Nova linha - log
            End If

            Return resultado

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each check runs only while resultado is still OK: validation, then the ID must exist, then
    ''' no other row may hold the same description. A row that keeps its own text passes because the
    ''' query excludes ID = Filtro2ID. Example: renaming ID 5 to "Sul" while ID 8 is "Sul" returns
    ''' DescricaoJaExistente.
    ''' </summary>
    Public Function AlterarFiltro2(Filtro2ID As Integer, DadosFiltro2 As stuFILTRO2) As ResultadoGravacaoFiltro2

        Try

            Dim testeAcesso As New RestricoesCadastros(minhaSESSAO)
            Dim resAcesso = testeAcesso.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro2, RestricoesCadastros.TiposAcao.Alterar)
            ' As in IncluirFiltro2, a True restriction answer yields OK with no change made.
            If resAcesso Then Return ResultadoGravacaoFiltro2.OK

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            Dim resultado As ResultadoGravacaoFiltro2 = Checa_Dados(DadosFiltro2, dbTrab)
            If resultado <> ResultadoGravacaoFiltro2.OK Then Return resultado

            If Not dbTrab.TemRegistros("SELECT ID FROM filtro2 WHERE ID = " & Filtro2ID) Then
                resultado = ResultadoGravacaoFiltro2.RegistroNaoEncontrado
            End If

            If resultado = ResultadoGravacaoFiltro2.OK Then
                If dbTrab.TemRegistros("SELECT ID FROM filtro2 WHERE ID <> " & Filtro2ID & " AND descricao = '" & DadosFiltro2.Descricao & "'") Then
                    resultado = ResultadoGravacaoFiltro2.DescricaoJaExistente
                End If
            End If

            If resultado = ResultadoGravacaoFiltro2.OK Then

                dbTrab.Inicia_Update("filtro2")
                dbTrab.Insere_Campo("descricao", DadosFiltro2.Descricao)
                dbTrab.Insere_Where("id", Filtro2ID)
                dbTrab.Atualiza()
                GeraLog(minhaSESSAO, TiposLogs.AlteracaoFiltro2, "ID " & Filtro2ID) 'Nova linha - log

                resultado = ResultadoGravacaoFiltro2.OK
            End If

            Return resultado

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A user ID of 0 is rejected before the access check. A record still referenced by
    ''' Funcionarios.filtro2_id is kept, and no log is written unless a row was actually deleted.
    ''' </summary>
    Public Function ExcluirFiltro2(Filtro2ID As Integer) As ResultadoExclusaoFiltro2
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoExclusaoFiltro2.UsuarioNaoEncontrado

        Try

            Dim testeAcesso As New RestricoesCadastros(minhaSESSAO)
            Dim resAcesso = testeAcesso.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro2, RestricoesCadastros.TiposAcao.Excluir)
            ' A True restriction answer returns OK although nothing is deleted.
            If resAcesso Then Return ResultadoExclusaoFiltro2.OK

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            'tratar chave estrangeira aqui
            If dbTrab.TemRegistros("select id from Funcionarios where filtro2_id = " & Filtro2ID) Then Return ResultadoExclusaoFiltro2.RegistrosEmFuncionarios

            dbTrab.Inicia_Delete("filtro2")
            dbTrab.Insere_Where("id", Filtro2ID)
            ' A return of 0 from Atualiza is taken to mean that no row had this ID.
            If dbTrab.Atualiza = 0 Then Return ResultadoExclusaoFiltro2.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, TiposLogs.ExclusaoFiltro2, "ID " & Filtro2ID) 'Nova linha - log

            Return ResultadoExclusaoFiltro2.OK

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Matches the exact description without trimming. It returns False, leaving DadosFiltro2 as it
    ''' was, when AntiSQLIn returns True or no row matches.
    ''' </summary>
    Public Function LocalizarFiltro2(Descricao As String, ByRef DadosFiltro2 As stuFILTRO2) As Boolean

        Try

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            If dbTrab.AntiSQLIn(Descricao) Then Return False

            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT * FROM filtro2 WHERE descricao = '" & Descricao & "'")

            If xDT.Rows.Count <> 0 Then

                LoadData(xDT, DadosFiltro2)
                LocalizarFiltro2 = True
                xDT.Dispose()

            Else

                LocalizarFiltro2 = False

            End If

            Exit Function

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 both when nothing matches and when AntiSQLIn returns True, so 0 means "not found"
    ''' to callers.
    ''' </summary>
    Public Function RetornaID(Descricao As String) As Integer

        Try

            Dim ID As Integer = 0

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            If dbTrab.AntiSQLIn(Descricao) Then Return 0

            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT ID FROM filtro2 WHERE descricao = '" & Descricao & "'")

            If xDT.Rows.Count <> 0 Then

                ' Column 0 is ID; it is converted implicitly to Integer.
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
    ''' Returns an empty string when no row has this ID.
    ''' </summary>
    Public Function RetornaDescricao(Filtro2ID As Integer) As String

        Try

            Dim Desc As String = ""
            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT Descricao FROM filtro2 WHERE id = " & Filtro2ID)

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
    ''' Same result rules as the description overload, matched on ID instead.
    ''' </summary>
    Public Function LocalizarFiltro2(Filtro2ID As Integer, ByRef DadosFiltro2 As stuFILTRO2) As Boolean

        Try

            Dim dbTrab As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = dbTrab.RetornaTabela("SELECT * FROM filtro2 WHERE ID = " & Filtro2ID)

            If xDT.Rows.Count <> 0 Then

                LoadData(xDT, DadosFiltro2)
                LocalizarFiltro2 = True
                xDT.Dispose()

            Else

                LocalizarFiltro2 = False

            End If

            Exit Function

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row, so it needs at least one; both callers check Rows.Count first.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFILTRO2)
        With xDT
            Data.ID = .Rows(0).Item("id")
            Data.Descricao = .Rows(0).Item("descricao")
        End With
    End Sub

    Public Structure stuFILTRO2
        Dim ID As Int32
        Dim Descricao As String
    End Structure

    ''' <summary>
    ''' Rejections come in this order: empty after trimming, AntiSQLIn True, session user ID 0.
    ''' Example: "   " trims to "" and returns DescricaoVazia even when the user ID is also 0.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosFiltro2 As stuFILTRO2, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoFiltro2

        ' Trim is skipped for Nothing, which would otherwise throw, and for an empty string, where
        ' it would change nothing.
        If Not String.IsNullOrEmpty(DadosFiltro2.Descricao) Then DadosFiltro2.Descricao = DadosFiltro2.Descricao.Trim

        If String.IsNullOrEmpty(DadosFiltro2.Descricao) Then Return ResultadoGravacaoFiltro2.DescricaoVazia

        If xDB.AntiSQLIn(DadosFiltro2.Descricao) Then Return ResultadoGravacaoFiltro2.DescricaoCaracsInvalidos

        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoGravacaoFiltro2.UsuarioNaoEncontrado

        Return ResultadoGravacaoFiltro2.OK
    End Function

End Class
