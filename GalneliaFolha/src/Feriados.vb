Option Strict On

Imports System.Text
Imports Galnelia.DBA

''' <summary>
''' Every public method gets its connection from Cria_Database with the stored session instead of
''' keeping one in a field, so the session is the only state the class holds.
''' </summary>
Public Class Feriados

#Region "Estruturas e Enumerados Públicos"

    ''' <summary>
    ''' One holiday row: ID is the key in feriados, Data is the date the write methods keep unique,
    ''' and Descricao is free text that LoadData leaves untouched when the column is null.
    ''' </summary>
    Public Structure stuFERIADO
        Dim ID As Integer
        Dim Data As Date
        Dim Descricao As String
    End Structure

    ''' <summary>
    ''' Returned by IncluirFeriado and AlterarFeriado; each value except OK is returned before
    ''' anything is written, and OK is also returned when the restriction check ends the method
    ''' early.
    ''' </summary>
    Public Enum ResultadoGravacaoFeriado As Byte
        OK
        DataVazia
        DataJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoFeriado As Byte
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region "Variaveis"

    Private minhaSESSAO As Sessao

#End Region

#Region "Construtores"

    ''' <summary>
    ''' The session supplies both the connection, through Cria_Database, and the user ID that the
    ''' write methods check and log under.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

#End Region

#Region "Metodos Publicos"

    Public Function IncluirFeriado(ByVal DadosFeriado As stuFERIADO) As ResultadoGravacaoFeriado

        Try

            ' When VerificaRestricaoCadastro returns True for this user, screen and action, the
            ' method returns OK at once, with no validation, insert or log.
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
                (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Feriados, RestricoesCadastros.TiposAcao.Incluir) Then

                Return ResultadoGravacaoFeriado.OK
            End If

            Dim xDB = Cria_Database(minhaSESSAO)

            ' Validation runs before any query, so an unset date, a description flagged by
            ' AntiSQLIn or a user ID of 0 returns early without touching the table.
            Dim VerificaDados = Checa_Dados(DadosFeriado, xDB)
            If VerificaDados <> ResultadoGravacaoFeriado.OK Then Return VerificaDados

            'Verifica se já existe, não vou usar a função ainda com cache de código, porquê
            'como já fiz os métodos de select muito antes de fazer este cadastro não vou ter
            'preguiça de listar um por um, assim quando criar a chamada neles me lembro de
            'checar se altero

            If xDB.TemRegistros("SELECT ID FROM feriados WHERE data = " & xDB.DataSQL(DadosFeriado.Data), 0) Then
                ' A date already in feriados is refused, which keeps one row per date for rows
                ' written through this class; RetornaID, LocalizarFeriado and EFeriado read only
                ' the first row for a date and rely on that.
                Return ResultadoGravacaoFeriado.DataJaExistente
            End If

            'Inicio
            xDB.Inicia_Insert("feriados")

            'Insiro os campos
            xDB.Insere_Campo("data", DadosFeriado.Data, Galnelia.DBA.TiposCampos.Data)
            xDB.Insere_Campo("descricao", DadosFeriado.Descricao, Galnelia.DBA.TiposCampos.Texto)

            'Atualizo e descarrego
            xDB.Atualiza()

            ' The insert gives back no key, so the new ID is read back by date; the duplicate
            ' check above means that date matches only the row just inserted.
            Dim FeriadoID As Integer = RetornaID(DadosFeriado.Data)

            ' If the read-back found nothing, RetornaID gives 0 and the log entry reads "ID 0".
            GeraLog(minhaSESSAO, TiposLogs.InclusaoFeriado, "ID " & CStr(FeriadoID))

            Return ResultadoGravacaoFeriado.OK

        Catch

            Throw

        End Try

    End Function

    Public Function AlterarFeriado(ByVal FeriadoID As Integer, ByVal DadosFeriado As stuFERIADO) As ResultadoGravacaoFeriado

        Try

            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
                (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Feriados, RestricoesCadastros.TiposAcao.Alterar) Then

                Return ResultadoGravacaoFeriado.OK
            End If

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            Dim VerificaDados = Checa_Dados(DadosFeriado, xDB)
            If VerificaDados <> ResultadoGravacaoFeriado.OK Then Return VerificaDados

            ' Existence is checked after validation, so an invalid payload for a missing ID
            ' reports the validation result, not RegistroNaoEncontrado.
            If Not xDB.TemRegistros("SELECT ID FROM feriados WHERE ID = " & FeriadoID, 0) Then
                Return ResultadoGravacaoFeriado.RegistroNaoEncontrado
            End If

            'Verifica se já existe outro registro, que não seja o que está sendo alterado, usando a mesma data
            If xDB.TemRegistros("SELECT ID FROM feriados WHERE ID <> " & FeriadoID & " AND data = " & xDB.DataSQL(DadosFeriado.Data), 0) Then
                ' Excluding the row's own ID lets a holiday keep its date: editing ID 4 with its
                ' date unchanged finds no other row and goes on, while moving it onto a date held
                ' by ID 7 returns here.
                Return ResultadoGravacaoFeriado.DataJaExistente
            End If

            'Inicio
            xDB.Inicia_Update("feriados")

            'Insiro os campos
            xDB.Insere_Campo("descricao", DadosFeriado.Descricao, Galnelia.DBA.TiposCampos.Texto)
            ' Both columns are rewritten on every change, even when only one of them differs.
            xDB.Insere_Campo("data", DadosFeriado.Data, Galnelia.DBA.TiposCampos.Data)

            'Insiro o Where
            xDB.Insere_Where("id", FeriadoID, Galnelia.DBA.TiposCampos.Inteiro, "=")

            'Atualizo e descarrego
            xDB.Atualiza()

            GeraLog(minhaSESSAO, TiposLogs.AlteracaoFeriado, "ID " & CStr(FeriadoID))

            Return ResultadoGravacaoFeriado.OK

        Catch

            Throw

        End Try

    End Function

    Public Function ExcluirFeriado(ByVal FeriadoID As Integer) As ResultadoExclusaoFeriado

        Try

            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
                (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Feriados, RestricoesCadastros.TiposAcao.Excluir) Then

                Return ResultadoExclusaoFeriado.OK
            End If

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            ' Here the user check comes after the restriction check, and no data validation is
            ' needed because only an ID is given.
            If minhaSESSAO.DadosUsuario.ID = 0 Then
                Return ResultadoExclusaoFeriado.UsuarioNaoEncontrado
            End If

            ' Company links are deleted first, so no feriados_empresas row is left pointing at the
            ' removed holiday; their count is not checked, since a holiday with no links is
            ' normal.
            xDB.Inicia_Delete("feriados_empresas")
            xDB.Insere_Where("feriado_id", FeriadoID, Galnelia.DBA.TiposCampos.Inteiro, "=")
            xDB.Atualiza()

            xDB.Inicia_Delete("feriados")
            xDB.Insere_Where("id", FeriadoID, Galnelia.DBA.TiposCampos.Inteiro, "=")

            ' Only the count from this second delete decides RegistroNaoEncontrado; for a missing
            ' ID the link delete above has already run.
            If xDB.Atualiza() = 0 Then Return ResultadoExclusaoFeriado.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, TiposLogs.ExclusaoFeriado, "ID " & CStr(FeriadoID))

            Return ResultadoExclusaoFeriado.OK

        Catch

            Throw

        End Try

    End Function

#Region "Localizar"

    ''' <summary>
    ''' DadosFeriado is filled only when a row matches; on False the caller's structure is left as
    ''' it was, so callers must test the return value before reading it.
    ''' </summary>
    Public Function LocalizarFeriado(ByVal Data As Date, ByRef DadosFeriado As stuFERIADO) As Boolean

        Try

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable

            xDT = xDB.RetornaTabela("SELECT * FROM feriados WHERE data = " & xDB.DataSQL(Data), 0)

            If xDT.Rows.Count <> 0 Then
                LoadData(xDT, DadosFeriado)
                xDT.Dispose()
                xDT = Nothing
                Return True
            Else
                Return False
            End If

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when no holiday has this date; IncluirFeriado uses it to learn the ID of the row
    ''' it just inserted.
    ''' </summary>
    Public Function RetornaID(ByVal Data As Date) As Integer

        Try

            Dim xDT As DataTable
            Dim FeriadoID As Integer = 0

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            xDT = xDB.RetornaTabela("SELECT ID FROM feriados WHERE data = " & xDB.DataSQL(Data), 0)
            If (xDT.Rows.Count <> 0) Then FeriadoID = CInt(xDT.Rows(0).Item(0))
            xDT.Dispose()
            xDT = Nothing

            Return FeriadoID

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' When the ID is not found, FeriadoData keeps the default Date value, the same value
    ''' Checa_Dados treats as an empty date.
    ''' </summary>
    Public Function RetornaData(ByVal FeriadoID As Integer) As Date

        Try

            Dim xDT As DataTable
            Dim FeriadoData As Date

            xDT = Cria_Database(minhaSESSAO).RetornaTabela("SELECT data FROM feriados WHERE id = " & CStr(FeriadoID), 0)
            If (xDT.Rows.Count <> 0) Then FeriadoData = CDate(xDT.Rows(0).Item(0))
            xDT.Dispose()
            xDT = Nothing

            Return FeriadoData

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Same fill-only-on-True contract as the date overload, keyed by ID.
    ''' </summary>
    Public Function LocalizarFeriado(ByVal FeriadoID As Integer, ByRef DadosFeriado As stuFERIADO) As Boolean

        Try

            Dim xDT As DataTable = Cria_Database(minhaSESSAO).RetornaTabela("SELECT * FROM feriados WHERE ID = " & FeriadoID, 0)

            If xDT.Rows.Count <> 0 Then
                LoadData(xDT, DadosFeriado)
                xDT.Dispose()
                xDT = Nothing
                Return True
            Else
                Return False
            End If

        Catch

            Throw

        End Try

    End Function

#End Region

    ''' <summary>
    ''' The pair is inserted as given, without looking up either ID or an existing identical link;
    ''' True means Atualiza reported a nonzero count.
    ''' </summary>
    Public Function IncluiFeriadosEmpresas(ByVal FeriadoID As Integer, ByVal EmpresaID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Insert("feriados_empresas")
        xDB.Insere_Campo("feriado_id", FeriadoID, Galnelia.DBA.TiposCampos.Inteiro)
        xDB.Insere_Campo("empresa_id", EmpresaID, Galnelia.DBA.TiposCampos.Inteiro)

        If xDB.Atualiza() = 0 Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Removes one holiday-company link; False means no row matched the pair.
    ''' </summary>
    Public Function ApagaFeriadosEmpresas(ByVal FeriadoID As Integer, ByVal EmpresaID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("feriados_empresas")
        xDB.Insere_Where("feriado_id", FeriadoID, Galnelia.DBA.TiposCampos.Inteiro, "=")
        xDB.Insere_Where("empresa_id", EmpresaID, Galnelia.DBA.TiposCampos.Inteiro, "=")

        If xDB.Atualiza() = 0 Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Removes every link of the holiday; False when it had none, which is also the state EFeriado
    ''' reads as applying to every company.
    ''' </summary>
    Public Function ApagaFeriadosEmpresas(ByVal FeriadoID As Integer) As Boolean

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Delete("feriados_empresas")
        xDB.Insere_Where("feriado_id", FeriadoID, Galnelia.DBA.TiposCampos.Inteiro, "=")

        If xDB.Atualiza() = 0 Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Builds a parenthesised, comma-separated list of linked company IDs: rows 3 and 5 give "(3,
    ''' 5)", while no links give an empty string rather than "()".
    ''' </summary>
    Public Function RetornaLigacoesEmpresas(ByVal FeriadoID As Integer) As String

        Dim xDT As DataTable
        Dim xI As Integer

        Dim xSQL As New StringBuilder

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDT = xDB.RetornaTabela("SELECT empresa_id FROM feriados_empresas " & _
        " WHERE feriado_id = " & CStr(FeriadoID), 0)

        If xDT.Rows.Count <> 0 Then

            xSQL.Append("(")

            For xI = 0 To xDT.Rows.Count - 1

                xSQL.Append(CStr(xDT.Rows(xI).Item(0)))

                ' The separator is skipped after the last row, so a single link 3 gives "(3)".
                If xI <> (xDT.Rows.Count - 1) Then xSQL.Append(", ")

            Next

            xSQL.Append(")")

        End If

        Return xSQL.ToString

    End Function

    ''' <summary>
    ''' Inserts eight fixed holidays for the given year through IncluirFeriado and ignores each
    ''' result: a date already present returns DataJaExistente and is skipped, so rerunning for the
    ''' same year adds nothing.
    ''' </summary>
    Public Sub IncluirFeriadosPadroes(ByVal Ano As Integer)

        Dim DadosFeriado As stuFERIADO

        ' CDate parses these strings with the current culture, so the day-first order holds only
        ' where that culture reads the day before the month.
        DadosFeriado.Data = CDate("01/01/" & CStr(Ano)) 'Confraternização Universal
        DadosFeriado.Descricao = "Confraternização Universal"

        IncluirFeriado(DadosFeriado)

        DadosFeriado.Data = CDate("21/04/" & CStr(Ano)) 'Tiradentes
        DadosFeriado.Descricao = "Tiradentes"

        IncluirFeriado(DadosFeriado)

        DadosFeriado.Data = CDate("01/05/" & CStr(Ano)) 'Dia do Trabalho
        DadosFeriado.Descricao = "Dia do Trabalho"

        IncluirFeriado(DadosFeriado)

        DadosFeriado.Data = CDate("07/09/" & CStr(Ano)) 'Independência
        DadosFeriado.Descricao = "Independência"

        IncluirFeriado(DadosFeriado)

        DadosFeriado.Data = CDate("12/10/" & CStr(Ano)) 'Nossa Senhora de Aparecida
        DadosFeriado.Descricao = "Nossa Senhora de Aparecida"

        IncluirFeriado(DadosFeriado)

        DadosFeriado.Data = CDate("02/11/" & CStr(Ano)) 'Finados
        DadosFeriado.Descricao = "Finados"

        IncluirFeriado(DadosFeriado)

        DadosFeriado.Data = CDate("15/11/" & CStr(Ano)) 'Proclamação da República
        DadosFeriado.Descricao = "Proclamação da República"

        IncluirFeriado(DadosFeriado)

        DadosFeriado.Data = CDate("25/12/" & CStr(Ano)) 'Natal
        DadosFeriado.Descricao = "Natal"

        IncluirFeriado(DadosFeriado)

    End Sub

    ''' <summary>
    ''' A date counts as a holiday when a feriados row has it and either that holiday has no company
    ''' links, meaning it applies to all, or one of its links equals EmpresaID.
    ''' </summary>
    Public Function EFeriado(ByVal Data As Date, Optional ByVal EmpresaID As Integer = 0) As Boolean

        Try

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable

            Dim xI As Integer

            xDT = xDB.RetornaTabela("SELECT id FROM feriados WHERE data = " & xDB.DataSQL(Data), 0)

            If xDT.Rows.Count <> 0 Then

                Dim Feriado As Boolean = True

                ' Only the first matching holiday's ID is used; the date uniqueness kept by the
                ' write methods makes it the only one.
                xDT = xDB.RetornaTabela("SELECT empresa_id FROM feriados_empresas " & _
                                        "WHERE feriado_id = " & CStr(xDT.Rows(0).Item(0)), 0)


                If xDT.Rows.Count <> 0 Then

                    ' Worked case: links to companies 3 and 5 give True for EmpresaID 5 but False
                    ' for 7 and for the default 0, since 0 only matches a link whose empresa_id is
                    ' 0.
                    Feriado = False

                    For xI = 0 To xDT.Rows.Count - 1
                        If CInt(xDT.Rows(xI).Item(0)) = EmpresaID Then
                            Feriado = True
                            Exit For
                        End If
                    Next

                End If

                xDT.Dispose()
                xDT = Nothing

                Return Feriado

            Else

                Return False

            End If

        Catch

            Throw

        End Try

    End Function

#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Copies the first row into the ByRef structure; a null descricao leaves Data.Descricao
    ''' holding whatever the caller's structure already had.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFERIADO)

        With xDT
            Data.ID = CInt(.Rows(0).Item("id"))
            Data.Data = CDate(.Rows(0).Item("data"))
            If Not IsDBNull(.Rows(0).Item("descricao")) Then Data.Descricao = CStr(.Rows(0).Item("descricao"))
        End With

    End Sub

    ''' <summary>
    ''' The first failing check wins, in this order: a Date equal to the literal, which is the value
    ''' of an unset Date, then AntiSQLIn on the description, then a user ID of 0; an empty
    ''' description is not rejected here.
    ''' </summary>
    Private Function Checa_Dados _
        (ByVal DadosFeriado As stuFERIADO, ByRef xDB As IDBConnection) As ResultadoGravacaoFeriado

        If DadosFeriado.Data = #12:00:00 AM# Then
            Return ResultadoGravacaoFeriado.DataVazia
        ElseIf xDB.AntiSQLIn(DadosFeriado.Descricao) Then
            Return ResultadoGravacaoFeriado.DescricaoCaracsInvalidos
        ElseIf minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoFeriado.UsuarioNaoEncontrado
        Else
            Return ResultadoGravacaoFeriado.OK
        End If

    End Function

#End Region

End Class
