Imports Galnelia.DBA

''' <summary>
''' Wraps the Funcoes table. Each public method opens its own connection through Cria_Database from
''' the stored session, and the Catch blocks rethrow database exceptions unchanged to the caller.
''' </summary>
Public Class Funcoes

    ''' <summary>
    ''' Session shared by every method. It supplies the connection, the current user's ID checked
    ''' before writes, and the context passed to GeraLog.
    ''' </summary>
    Private minhaSESSAO As Sessao

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Outcomes of IncluirFuncao and AlterarFuncao. A value other than OK means nothing was
    ''' written. OK is also returned, with nothing written, when the restriction check answers True.
    ''' </summary>
    Public Enum ResultadoGravacaoFuncao As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Outcomes of ExcluirFuncao. The two Registros values mean the role is still referenced and
    ''' its row was kept.
    ''' </summary>
    Public Enum ResultadoExclusaoFuncao As Byte
        OK
        RegistrosEmFuncionarios
        RegistrosEmHistorico
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' ID is filled from the table by lookups. IncluirFuncao ignores it and uses only Descricao.
    ''' </summary>
    Public Structure stuFuncao
        Public ID As Int32
        Public Descricao As String
    End Structure

    Public Function IncluirFuncao(ByVal DadosFuncao As stuFuncao) As ResultadoGravacaoFuncao
        Try
            ' A True answer from the restriction check ends the call with OK, before any insert or
            ' log.
            If (New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Funcoes, RestricoesCadastros.TiposAcao.Incluir)) Then
                Return ResultadoGravacaoFuncao.OK
            End If
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            ' Checa_Dados takes DadosFuncao ByRef, so the trimmed text replaces this local copy.
            ' For example, " Caixa " becomes "Caixa", and both the duplicate test and the insert
            ' use "Caixa". The caller's structure is unchanged because it came in ByVal.
            Dim xResultadoGravacao As ResultadoGravacaoFuncao = Checa_Dados(DadosFuncao, xDB)

            If xResultadoGravacao <> ResultadoGravacaoFuncao.OK Then
                Return xResultadoGravacao
            End If

            ' Verifica se descricao jah existe
            If xDB.TemRegistros("SELECT ID FROM Funcoes WHERE descricao = '" & DadosFuncao.Descricao & "'") Then
                xResultadoGravacao = ResultadoGravacaoFuncao.DescricaoJaExistente
                Return xResultadoGravacao
            End If

            ' The insert sends only descricao and leaves the ID to the table.
            xDB.Inicia_Insert("Funcoes")
            xDB.Insere_Campo("descricao", DadosFuncao.Descricao)
            xDB.Atualiza()

            xResultadoGravacao = ResultadoGravacaoFuncao.OK

            ' The new ID is read back by description. This finds the right row because the
            ' duplicate check above keeps descriptions unique. Log event 7 records it.
            GeraLog(minhaSESSAO, 7, "ID " & RetornaID(DadosFuncao.Descricao))

            Return xResultadoGravacao
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function AlterarFuncao(ByVal FuncaoID As Int32, ByVal DadosFuncao As stuFuncao) As ResultadoGravacaoFuncao
        Try
            If (New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Funcoes, RestricoesCadastros.TiposAcao.Alterar)) Then
                Return ResultadoGravacaoFuncao.OK
            End If
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            ' Same validation and trimming as IncluirFuncao. Each later check runs only while the
            ' result is still OK, so the first failure found is the one returned.
            Dim xResultadoGravacao As ResultadoGravacaoFuncao = Checa_Dados(DadosFuncao, xDB)

            If xResultadoGravacao <> ResultadoGravacaoFuncao.OK Then
                Return xResultadoGravacao
            End If

            ' Verifica se ID jah existe
            If xDB.TemRegistros("SELECT ID FROM Funcoes WHERE ID = " & FuncaoID) Then
                ' Nao faz nada, tudo OK
            Else
                xResultadoGravacao = ResultadoGravacaoFuncao.RegistroNaoEncontrado
            End If

            ' Verifica se descricao jah existe
            If (xResultadoGravacao = ResultadoGravacaoFuncao.OK) Then
                ' ID <> excludes the row being edited. Saving ID 5 with its current description
                ' "Caixa" passes, while "Caixa" held by ID 7 gives DescricaoJaExistente.
                If xDB.TemRegistros("SELECT ID FROM Funcoes WHERE ID <> " & FuncaoID & " AND descricao = '" & DadosFuncao.Descricao & "'") Then
                    xResultadoGravacao = ResultadoGravacaoFuncao.DescricaoJaExistente
                End If
            End If

            If xResultadoGravacao = ResultadoGravacaoFuncao.OK Then
                xDB.Inicia_Update("Funcoes")
                xDB.Insere_Campo("descricao", DadosFuncao.Descricao)
                xDB.Insere_Where("id", FuncaoID)
                xDB.Atualiza()

                ' Log event 8 is written only after the update has run.
                GeraLog(minhaSESSAO, 8, "ID " & FuncaoID)

                xResultadoGravacao = ResultadoGravacaoFuncao.OK
            End If

            Return xResultadoGravacao
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function ExcluirFuncao(ByVal FuncaoID As Int32) As ResultadoExclusaoFuncao
        ' The user is checked before the restriction check and outside Try. In the write methods,
        ' Checa_Dados checks the user after the restriction check instead.
        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoFuncao.UsuarioNaoEncontrado
        End If
        ' A True answer returns OK without deleting or logging.
        If (New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Funcoes, RestricoesCadastros.TiposAcao.Excluir)) Then
            Return ResultadoExclusaoFuncao.OK
        End If
        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            ' Verificar se existem registros em funcionarios
            If xDB.TemRegistros("select id from funcionarios where Funcao_id = " & FuncaoID) Then
                ' Current employees are checked first. History references are only looked at when
                ' no employee uses the role.
                Return ResultadoExclusaoFuncao.RegistrosEmFuncionarios
            End If

            ' Verificar se existem registros em hitsorico
            If xDB.TemRegistros("select id from funcionarios_historico where funcao_id = " & FuncaoID) Then
                Return ResultadoExclusaoFuncao.RegistrosEmHistorico
            End If

            ' apago um registro
            xDB.Inicia_Delete("Funcoes")
            xDB.Insere_Where("id", FuncaoID)
            ' The return of Atualiza is treated as the count of deleted rows. Zero means no role
            ' had this ID, and no log is written.
            If xDB.Atualiza() = 0 Then
                Return ResultadoExclusaoFuncao.RegistroNaoEncontrado
            End If

            GeraLog(minhaSESSAO, 9, "ID " & FuncaoID)

            Return ResultadoExclusaoFuncao.OK
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function LocalizarFuncao(ByVal Descricao As String, ByRef DadosFuncao As stuFuncao) As Boolean
        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            ' Text flagged by AntiSQLIn is reported as not found rather than as an error.
            If xDB.AntiSQLIn(Descricao) Then
                Return False
            End If
            Dim xDT As DataTable = xDB.RetornaTabela("SELECT * FROM Funcoes WHERE descricao = '" & Descricao & "'")

            ' Rows.Count is used as a Boolean, so any nonzero count means found. LoadData reads
            ' only the first row.
            If xDT.Rows.Count Then
                LoadData(xDT, DadosFuncao)
                LocalizarFuncao = True
                xDT.Dispose()
            Else
                LocalizarFuncao = False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function RetornaID(ByVal Descricao As String) As Int32
        Try
            ' 0 is the not-found answer. It is also returned when AntiSQLIn flags the text, so
            ' callers cannot tell the two cases apart.
            RetornaID = 0
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            If xDB.AntiSQLIn(Descricao) Then
                Return 0
            End If
            Dim xDT As DataTable = xDB.RetornaTabela("SELECT ID FROM Funcoes WHERE descricao = '" & Descricao & "'")
            If xDT.Rows.Count Then
                ' The first column of the first row is the ID. Only one row is expected, since the
                ' write methods keep descriptions unique.
                RetornaID = CInt(xDT.Rows(0)(0))
            End If
            xDT.Dispose()
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function RetornaDescricao(ByVal FuncaoID As Int32) As String
        Try
            Dim xDT As DataTable
            ' An empty string means no row has that ID. The ID is an integer, so no AntiSQLIn
            ' check precedes the query.
            RetornaDescricao = ""
            xDT = Cria_Database(minhaSESSAO).RetornaTabela("SELECT Descricao FROM Funcoes WHERE id = " & FuncaoID)
            If xDT.Rows.Count Then
                RetornaDescricao = CStr(xDT.Rows(0)(0))
            End If
            xDT.Dispose()
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function LocalizarFuncao(ByVal FuncaoID As Int32, ByRef DadosFuncao As stuFuncao) As Boolean
        Try
            ' Integer counterpart of the description lookup. It returns False and leaves
            ' DadosFuncao untouched when the ID has no row.
            Dim xDT As DataTable = Cria_Database(minhaSESSAO).RetornaTabela("SELECT * FROM Funcoes WHERE ID = " & FuncaoID)

            If xDT.Rows.Count Then
                LoadData(xDT, DadosFuncao)
                LocalizarFuncao = True
                xDT.Dispose()
            Else
                LocalizarFuncao = False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads columns by name from row 0 using implicit conversion from Object. Callers invoke it
    ''' only after finding at least one row.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFuncao)
        With xDT
            Data.ID = .Rows(0)("id")
            Data.Descricao = .Rows(0)("descricao")
        End With
    End Sub

    Private Function Checa_Dados(ByRef DadosFuncao As stuFuncao, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoFuncao
        ' retira espacos no comeco e fim
        If Not String.IsNullOrEmpty(DadosFuncao.Descricao) Then
            ' Trim runs only when text exists, since calling it on Nothing would throw.
            DadosFuncao.Descricao = DadosFuncao.Descricao.Trim()
        End If

        ' Order matters here: an all-blank value such as "   " trims to "" and returns
        ' DescricaoVazia before the character check or the user check runs.
        If String.IsNullOrEmpty(DadosFuncao.Descricao) Then
            Return ResultadoGravacaoFuncao.DescricaoVazia
        End If

        If xDB.AntiSQLIn(DadosFuncao.Descricao) Then
            Return ResultadoGravacaoFuncao.DescricaoCaracsInvalidos
        End If

        ' User ID 0 means no identified user. It is checked last, so bad text is reported ahead of
        ' a missing user.
        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoFuncao.UsuarioNaoEncontrado
        End If

        Return ResultadoGravacaoFuncao.OK
    End Function


End Class
