''' <summary>
''' Creates, renames, deletes and looks up departments for the current session and reports each
''' outcome as a Byte-based enum value instead of an exception. Each method opens its own connection
''' through Cria_Database from the shared session. Writes run in a fixed order: a
''' cadastre-restriction check, then Checa_Dados, then existence and duplicate queries, then the
''' write and a GeraLog entry. The lookups share LoadData, which copies the first returned row into
''' a stuDepartamento. Exceptions are caught only to be rethrown unchanged, so database errors reach
''' the caller.
''' </summary>
Public Class Departamentos

    ''' <summary>
    ''' Session set by the constructor and read by every method, both for the current user's ID and
    ''' to build each database connection.
    ''' </summary>
    Dim minhaSESSAO As Sessao
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Outcome of a create or rename, where 0 is success and any other value names the first check
    ''' that failed.
    ''' </summary>
    Public Enum ResultadoGravacaoDepartamento As Byte
        OK = 0
        DescricaoVazia = 1
        DescricaoJaExistente = 2
        DescricaoCaracsInvalidos = 3
        RegistroNaoEncontrado = 4
        UsuarioNaoEncontrado = 5
    End Enum

    ''' <summary>
    ''' Outcome of a delete. The two reference codes are checked in declaration order, so a
    ''' department used in both tables reports RegistrosEmFuncionarios.
    ''' </summary>
    Public Enum ResultadoExclusaoDepartamento As Byte
        OK = 0
        RegistrosEmFuncionarios = 1
        RegistrosEmHistorico = 2
        RegistroNaoEncontrado = 3
        UsuarioNaoEncontrado = 4
    End Enum

    Public Structure stuDepartamento
        Dim ID As Integer
        Dim Descricao As String
    End Structure

    Public Function IncluirDepartamento(ByVal DadosDepartamento As stuDepartamento) As ResultadoGravacaoDepartamento

        ' When the restriction check returns True, the method returns OK without writing anything,
        ' so callers cannot tell a blocked insert from a successful one.
        Try
            'Verifica restrição de cadastro
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Departamentos, RestricoesCadastros.TiposAcao.Incluir) = True Then
                Return ResultadoGravacaoDepartamento.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)


            Dim Resultado As ResultadoGravacaoDepartamento

            'Checa dados enviados
            Resultado = Checa_Dados(DadosDepartamento, xDB)
            If Resultado <> ResultadoGravacaoDepartamento.OK Then Return Resultado

            ' The duplicate test runs on the trimmed text, which keeps two descriptions from
            ' differing only by outer spaces.
            If xDB.TemRegistros("SELECT ID FROM Departamentos WHERE descricao = '" & DadosDepartamento.Descricao & "'", 0) = True Then
                Resultado = ResultadoGravacaoDepartamento.DescricaoJaExistente
                Return Resultado
            End If

            'Incluir Departamento
            xDB.Inicia_Insert("Departamentos")
            xDB.Insere_Campo("descricao", DadosDepartamento.Descricao, Galnelia.DBA.TiposCampos.Texto)
            xDB.Atualiza()
            Resultado = ResultadoGravacaoDepartamento.OK

            ' The insert does not return the new key, so it is looked up again by description for
            ' the log text.
            GeraLog(minhaSESSAO, TiposLogs.InclusaoDepartamento, "ID " & RetornaID(DadosDepartamento.Descricao))
            Return Resultado

        Catch ERRO As Exception
            Throw
        End Try


    End Function

    Public Function AlterarDepartamento(ByVal DepartamentoID As Integer, ByVal DadosDepartamento As stuDepartamento) As ResultadoGravacaoDepartamento

        Try
            'Verifica restrição de cadastro
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Departamentos, RestricoesCadastros.TiposAcao.Alterar) = True Then
                Return ResultadoGravacaoDepartamento.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)


            Dim Resultado As ResultadoGravacaoDepartamento

            Resultado = Checa_Dados(DadosDepartamento, xDB)
            ' A validation failure jumps straight to the single return point, skipping both
            ' queries and the update.
            If Resultado <> ResultadoGravacaoDepartamento.OK Then GoTo FimAlterarDepartamento

            ' The existence check comes before the duplicate check, so a missing ID reports
            ' RegistroNaoEncontrado even when the name is also taken.
            If xDB.TemRegistros("SELECT ID FROM Departamentos WHERE ID = " & DepartamentoID, 0) = False Then
                Resultado = ResultadoGravacaoDepartamento.RegistroNaoEncontrado
            End If

            If Resultado = ResultadoGravacaoDepartamento.OK Then
                ' Rows with this same ID are excluded, so saving a department under its current
                ' description is not counted as a duplicate.
                If xDB.TemRegistros("SELECT ID FROM Departamentos WHERE ID <> " & DepartamentoID & " AND descricao = '" & DadosDepartamento.Descricao & "'", 0) = True Then
                    Resultado = ResultadoGravacaoDepartamento.DescricaoJaExistente
                End If
            End If

            If Resultado = ResultadoGravacaoDepartamento.OK Then

                xDB.Inicia_Update("Departamentos")
                xDB.Insere_Campo("descricao", DadosDepartamento.Descricao, Galnelia.DBA.TiposCampos.Texto)

                xDB.Insere_Where("id", DepartamentoID, Galnelia.DBA.TiposCampos.Inteiro, "=")
                xDB.Atualiza()
                GeraLog(minhaSESSAO, TiposLogs.AlteracaoDepartamento, "ID " & DepartamentoID)
                Resultado = ResultadoGravacaoDepartamento.OK

            End If

FimAlterarDepartamento:
            Return Resultado

        Catch ERRO As Exception
            Throw
        End Try

    End Function

    Public Function ExcluirDepartamento(ByVal DepartamentoID As Integer) As ResultadoExclusaoDepartamento

        ' The user check happens before the restriction check and outside the Try, because this
        ' method does not call Checa_Dados.
        If minhaSESSAO.DadosUsuario.ID = Nothing Then
            Return ResultadoExclusaoDepartamento.UsuarioNaoEncontrado
        End If

        'Verifica restrição de cadastro
        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Departamentos, RestricoesCadastros.TiposAcao.Excluir) = True Then
            Return ResultadoExclusaoDepartamento.OK
        End If

        Try

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' Deletion is refused while any employee or history row still points at the
            ' department. Only when both tables are clear is the delete attempted.
            If xDB.TemRegistros("select id from funcionarios where Departamento_id = " & DepartamentoID, 0) = True Then
                Return ResultadoExclusaoDepartamento.RegistrosEmFuncionarios
            End If

            If xDB.TemRegistros("select id from funcionarios_historico where departamento_id = " & DepartamentoID, 0) = True Then
                Return ResultadoExclusaoDepartamento.RegistrosEmHistorico
            End If

            xDB.Inicia_Delete("Departamentos")
            xDB.Insere_Where("id", DepartamentoID, Galnelia.DBA.TiposCampos.Inteiro, "=")

            ' A zero return from Atualiza is taken to mean no row matched the ID, so nothing was
            ' deleted and no log is written.
            If xDB.Atualiza() = 0 Then

                Return ResultadoExclusaoDepartamento.RegistroNaoEncontrado

            End If

            GeraLog(minhaSESSAO, TiposLogs.ExclusaoDepartamento, "ID " & DepartamentoID)
            Return ResultadoExclusaoDepartamento.OK

        Catch ERRO As Exception
            Throw
        End Try

    End Function

    Public Function LocalizarDepartamento(ByVal Descricao As String, ByRef DadosDepartamento As stuDepartamento) As Boolean

        Try

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' Text that AntiSQLIn flags is treated as not found rather than as an error.
            If xDB.AntiSQLIn(Descricao) = True Then Return False

            Dim xDT As DataTable = xDB.RetornaTabela("SELECT * FROM Departamentos WHERE descricao = '" & Descricao & "'", 0)

            ' Rows.Count is used as a Boolean: any nonzero count means found. DadosDepartamento is
            ' left unchanged when nothing matches.
            If xDT.Rows.Count Then
                LoadData(xDT, DadosDepartamento)
                LocalizarDepartamento = True
                xDT.Dispose()
            Else
                LocalizarDepartamento = False
            End If

            xDT = Nothing

        Catch ERRO As Exception
            Throw
        End Try

    End Function

    Public Function RetornaID(ByVal Descricao As String) As Integer

        Try

            ' Returns 0 when the text is rejected or no department matches. Otherwise it returns
            ' the first column of the first row.
            RetornaID = 0

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            If xDB.AntiSQLIn(Descricao) = True Then Return 0

            Dim xDT As DataTable = xDB.RetornaTabela("SELECT ID FROM Departamentos WHERE descricao = '" & Descricao & "'", 0)

            If xDT.Rows.Count > 0 Then RetornaID = xDT.Rows(0).Item(0)
            xDT.Dispose()

        Catch ERRO As Exception
            Throw
        End Try

    End Function

    Public Function RetornaDescricao(ByVal DepartamentoID As Integer) As String

        Try

            ' Returns an empty string when no department has this ID.
            Dim Descricao As String = ""
            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = xDB.RetornaTabela("SELECT Descricao FROM Departamentos WHERE id = " & DepartamentoID, 0)

            If xDT.Rows.Count > 0 Then Descricao = xDT.Rows(0).Item(0)
            xDT.Dispose()

            Return Descricao

        Catch ERRO As Exception
            Throw
        End Try

    End Function

    Public Function LocalizarDepartamento(ByVal DepartamentoID As Integer, ByRef DadosDepartamento As stuDepartamento) As Boolean

        Try

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = xDB.RetornaTabela("SELECT * FROM Departamentos WHERE ID = " & DepartamentoID, 0)

            ' Same flow as the lookup by description, but it has no text filter because the ID is
            ' an Integer.
            If xDT.Rows.Count Then
                LoadData(xDT, DadosDepartamento)
                LocalizarDepartamento = True
                xDT.Dispose()
            Else
                LocalizarDepartamento = False
            End If


        Catch ERRO As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads only the first row, by the column names id and descricao, so the query must select
    ''' both. Callers check first that at least one row exists.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuDepartamento)
        With xDT
            Data.ID = .Rows(0).Item("id")
            Data.Descricao = .Rows(0).Item("descricao")
        End With
    End Sub

    Private Function Checa_Dados(ByRef DadosDepartamento As stuDepartamento, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoDepartamento

        ' Trims only non-null text, so a null description reaches the empty check as null, and
        ' whitespace-only text becomes "" and is also rejected there.
        If Not String.IsNullOrEmpty(DadosDepartamento.Descricao) Then DadosDepartamento.Descricao = DadosDepartamento.Descricao.Trim()

        If String.IsNullOrEmpty(DadosDepartamento.Descricao) Then
            Return ResultadoGravacaoDepartamento.DescricaoVazia
        End If

        If xDB.AntiSQLIn(DadosDepartamento.Descricao) = True Then
            Return ResultadoGravacaoDepartamento.DescricaoCaracsInvalidos
        End If

        ' Runs after the text checks, so an empty description is reported ahead of a missing user.
        If minhaSESSAO.DadosUsuario.ID = Nothing Then
            Return ResultadoGravacaoDepartamento.UsuarioNaoEncontrado
        End If

        Return ResultadoGravacaoDepartamento.OK

    End Function

End Class
