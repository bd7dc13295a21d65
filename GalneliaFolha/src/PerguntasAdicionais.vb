' Maintains the perguntas_adicionais table of extra questions, each with a description, group,
' print order, answer size and a no-print flag. Insert and update first ask RestricoesCadastros
' whether the current user is restricted. They then validate through Checa_Dados, reject a
' clashing description, write through the IDBConnection builder (Inicia_*, Insere_Campo,
' Insere_Where, Atualiza) and log through GeraLog. Delete refuses questions that still have
' answers in funcionarios_respostas. Every method works through the Sessao given to the
' constructor, which supplies the connection, the current user, logging and translations.
Imports Galnelia.DBA

Public Class PerguntasAdicionais

    ''--------------------------------------------------------------------------------------------------------
    ''   ESTRUTURAS, ENUMERADORES....
    ''--------------------------------------------------------------------------------------------------------
    Public Structure stuPERGUNTA
        ''' <summary>
        ''' One question as stored; ID is filled only by LoadData, since IncluirPergunta does not
        ''' write it and AlterarPergunta takes the key as a separate argument.
        ''' </summary>
        Dim ID As Integer
        Dim Descricao As String
        Dim Grupo As String
        Dim Ordem As Short
        ''' <summary>
        ''' Answer size; Checa_Dados rejects only 0 (TamanhoVazio), any other value passes.
        ''' </summary>
        Dim Tamanho As Short
        Dim NaoImprimir As Boolean
    End Structure

    ''' <summary>
    ''' Outcome of IncluirPergunta and AlterarPergunta; the first failing check wins, in Checa_Dados
    ''' order, then record existence (update only), then duplicate description.
    ''' </summary>
    Public Enum ResultadoGravacaoPergunta As Byte
        OK = 0
        DescricaoJaExiste = 1
        DescricaoVazia = 2
        DescricaoCaracsInvalidos = 3
        GrupoCaracsInvalidos = 4
        TamanhoVazio = 5
        RegistroNaoEncontrado = 6
        UsuarioNaoEncontrado = 7
    End Enum

    ''' <summary>
    ''' Outcome of ExcluirPergunta; RegistroNaoEncontrado comes from the delete affecting zero rows,
    ''' not from a prior lookup.
    ''' </summary>
    Public Enum ResultadoExclusaoPergunta As Byte
        OK = 0
        RegistrosEmFuncionariosRespostas = 1
        RegistroNaoEncontrado = 2
        UsuarioNaoEncontrado = 3
    End Enum

    ''---------------------------------------------------------------------------------------------------------
    ''   Variaveis Locais
    ''---------------------------------------------------------------------------------------------------------
    Private minhaSESSAO As Sessao

    ''---------------------------------------------------------------------------------------------------------
    ''   Construtor da CLASSE
    ''---------------------------------------------------------------------------------------------------------
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    Public Function IncluirPergunta(ByVal DadosPergunta As stuPERGUNTA) As ResultadoGravacaoPergunta
        Try
            ' When VerificaRestricaoCadastro returns True for the Incluir action, the method
            ' returns OK without validating or inserting anything.
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.PerguntasAdicionais, RestricoesCadastros.TiposAcao.Incluir) Then
                Return ResultadoGravacaoPergunta.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' Checa_Dados takes the structure ByRef, so the trimmed Descricao replaces this local
            ' copy and is what the duplicate check and the insert use; the caller's variable is
            ' untouched because the parameter is ByVal.
            Dim Resultado As ResultadoGravacaoPergunta = Checa_Dados(DadosPergunta, xDB)
            If Resultado <> ResultadoGravacaoPergunta.OK Then
                Return Resultado
            End If

            '_____Descricao exists

            If xDB.TemRegistros("SELECT ID FROM perguntas_adicionais WHERE descricao = '" & DadosPergunta.Descricao & "'") Then
                ' Another row already has exactly this trimmed description, so nothing is written.
                Resultado = ResultadoGravacaoPergunta.DescricaoJaExiste
            Else
                xDB.Inicia_Insert("perguntas_adicionais")
                xDB.Insere_Campo("descricao", DadosPergunta.Descricao, TiposCampos.Texto)
                xDB.Insere_Campo("grupo", DadosPergunta.Grupo, TiposCampos.Texto)
                xDB.Insere_Campo("ordem", DadosPergunta.Ordem, TiposCampos.Inteiro)
                xDB.Insere_Campo("tamanho", DadosPergunta.Tamanho, TiposCampos.Inteiro)
                xDB.Insere_Campo("nao_imprimir", DadosPergunta.NaoImprimir, TiposCampos.Booleano)
                xDB.Atualiza()

                Resultado = ResultadoGravacaoPergunta.OK

                ' The new row's ID is looked up again by description through RetornaID; the
                ' uniqueness check above makes that lookup land on the row just inserted. Inserts
                ' log code 28, updates 29, deletes 30.
                Call GeraLog(minhaSESSAO, 28, "ID " & RetornaID(DadosPergunta.Descricao))
            End If

            Return Resultado

        Catch ex As Exception
            ' Database exceptions are rethrown unchanged to the caller.
            Throw
        End Try
    End Function

    Public Function AlterarPergunta(ByVal PerguntaID As Integer, ByVal DadosPergunta As stuPERGUNTA) As ResultadoGravacaoPergunta
        Try
            ' Same restriction rule as IncluirPergunta, for the Alterar action: a restricted user
            ' gets OK and no change.
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.PerguntasAdicionais, RestricoesCadastros.TiposAcao.Alterar) Then
                Return ResultadoGravacaoPergunta.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            Dim Resultado As ResultadoGravacaoPergunta = Checa_Dados(DadosPergunta, xDB)
            If Resultado <> ResultadoGravacaoPergunta.OK Then
                Return Resultado
            End If

            ' Existence is checked only after validation passes, so invalid data for a missing ID
            ' reports the validation error, not RegistroNaoEncontrado.
            If Not xDB.TemRegistros("SELECT ID FROM perguntas_adicionais WHERE ID = " & PerguntaID) Then
                Resultado = ResultadoGravacaoPergunta.RegistroNaoEncontrado
            End If

            ' The duplicate test excludes this row's own ID, so saving a question with its
            ' unchanged description is allowed, while taking another question's description gives
            ' DescricaoJaExiste.
            If Resultado = ResultadoGravacaoPergunta.OK Then
                '_____Descricao exists

                If xDB.TemRegistros("SELECT ID FROM perguntas_adicionais WHERE ID <> " & PerguntaID & " AND descricao = '" & DadosPergunta.Descricao & "'") Then
                    Resultado = ResultadoGravacaoPergunta.DescricaoJaExiste
                End If
            End If

            If Resultado = ResultadoGravacaoPergunta.OK Then

                xDB.Inicia_Update("perguntas_adicionais")
                xDB.Insere_Campo("descricao", DadosPergunta.Descricao, TiposCampos.Texto)
                xDB.Insere_Campo("grupo", DadosPergunta.Grupo, TiposCampos.Texto)
                xDB.Insere_Campo("ordem", DadosPergunta.Ordem, TiposCampos.Inteiro)
                xDB.Insere_Campo("tamanho", DadosPergunta.Tamanho, TiposCampos.Inteiro)
                xDB.Insere_Campo("nao_imprimir", DadosPergunta.NaoImprimir, TiposCampos.Booleano)
                xDB.Insere_Where("id", PerguntaID, TiposCampos.Inteiro)
                xDB.Atualiza()

                Call GeraLog(minhaSESSAO, 29, "ID " & PerguntaID)

                Resultado = ResultadoGravacaoPergunta.OK
            End If

            Return Resultado

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function ExcluirPergunta(ByVal PerguntaID As Integer) As ResultadoExclusaoPergunta
        Try
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.PerguntasAdicionais, RestricoesCadastros.TiposAcao.Excluir) Then
                Return ResultadoExclusaoPergunta.OK
            End If

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            ' With no logged-in user (ID 0) nothing is checked or deleted.
            If minhaSESSAO.DadosUsuario.ID = 0 Then
                Return ResultadoExclusaoPergunta.UsuarioNaoEncontrado
            End If

            ' A question answered by any employee in funcionarios_respostas is never deleted;
            ' those answers must go first.
            If xDB.TemRegistros("SELECT pergunta_ID FROM funcionarios_respostas WHERE pergunta_ID = " & PerguntaID) Then
                Return ResultadoExclusaoPergunta.RegistrosEmFuncionariosRespostas
            End If

            xDB.Inicia_Delete("perguntas_adicionais")
            xDB.Insere_Where("id", PerguntaID, TiposCampos.Inteiro)
            ' Atualiza's result is the affected row count; 0 means no question had this ID, and no
            ' log entry is written.
            If xDB.Atualiza() = 0 Then
                Return ResultadoExclusaoPergunta.RegistroNaoEncontrado
            End If

            Call GeraLog(minhaSESSAO, 30, "ID " & PerguntaID)

            Return ResultadoExclusaoPergunta.OK

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up a question ID by exact description; returns 0 when the text is flagged by AntiSQLIn
    ''' or no row matches.
    ''' </summary>
    Public Function RetornaID(Descricao As String) As Integer
        Try
            Dim xID As Integer = 0

            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            If xDB.AntiSQLIn(Descricao) Then
                Return 0
            End If

            Dim xDT As DataTable = xDB.RetornaTabela("SELECT ID FROM perguntas_adicionais WHERE descricao = '" & Descricao & "'")
            ' Rows.Count converts implicitly to Boolean, so any non-zero count is True; only the
            ' first row's ID is used.
            If xDT.Rows.Count Then
                xID = CInt(xDT.Rows(0)(0))
            End If
            xDT.Dispose()

            Return xID

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills DadosPergunta through LoadData and returns True when the ID exists; on a miss it
    ''' returns False and DadosPergunta keeps what the caller passed.
    ''' </summary>
    Public Function LocalizarPergunta(ByVal PerguntaID As Integer, ByRef DadosPergunta As stuPERGUNTA) As Boolean
        Try
            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            Dim xDT As DataTable = xDB.RetornaTabela("SELECT * FROM perguntas_adicionais WHERE ID = " & PerguntaID)
            If xDT.Rows.Count Then
                Call LoadData(xDT, DadosPergunta)
                LocalizarPergunta = True
                xDT.Dispose()
            Else
                LocalizarPergunta = False
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Changes only the ordem column, with no restriction check or Checa_Dados validation; returns
    ''' False when the ID does not exist, and logs under the same code 29 as AlterarPergunta.
    ''' </summary>
    Public Function ConfigurarOrdem(ByVal PerguntaID As Integer, ByVal NovaOrdem As Integer) As Boolean
        Try
            Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

            '_____ local record
            If Not xDB.TemRegistros("SELECT ID FROM perguntas_adicionais WHERE ID = " & PerguntaID) Then
                Return False
            End If

            xDB.Inicia_Update("perguntas_adicionais")
            xDB.Insere_Campo("ordem", NovaOrdem, TiposCampos.Inteiro)
            xDB.Insere_Where("id", PerguntaID, TiposCampos.Inteiro)
            xDB.Atualiza()

            Call GeraLog(minhaSESSAO, 29, "ID " & PerguntaID)

            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Seeds 17 default questions in three groups with orders 1 to 17. Each text goes through
    ''' TraduzPalavra and is uppercased, so stored descriptions depend on the session language.
    ''' IncluirPergunta's results are ignored: an existing description returns DescricaoJaExiste and
    ''' is skipped, so running this again adds no duplicates, and a restricted user adds nothing.
    ''' </summary>
    Public Sub IncluirPadroes()
        ' Starts with every field at its default; NaoImprimir stays False for all entries, and one
        ' variable is reused because IncluirPergunta receives a copy.
        Dim xDADOS As stuPERGUNTA = Nothing

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("COR DA PELE").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("FISIONOMIA").ToUpper
        xDADOS.Ordem = 1
        xDADOS.Tamanho = 20
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("ALTURA").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("FISIONOMIA").ToUpper
        xDADOS.Ordem = 2
        xDADOS.Tamanho = 5
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("PESO").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("FISIONOMIA").ToUpper
        xDADOS.Ordem = 3
        xDADOS.Tamanho = 5
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("TIPO SANGÜINEO").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("INFO. MEDICA").ToUpper
        xDADOS.Ordem = 4
        xDADOS.Tamanho = 5
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("ALERGIAS").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("INFO. MEDICA").ToUpper
        xDADOS.Ordem = 5
        xDADOS.Tamanho = 50
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("MEDICAÇÃO EM USO").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("INFO. MEDICA").ToUpper
        xDADOS.Ordem = 6
        xDADOS.Tamanho = 50
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("DEFICIENCIA FISICA").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("INFO. MEDICA").ToUpper
        xDADOS.Ordem = 7
        xDADOS.Tamanho = 50
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("FUMANTE (SIM/NAO)").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("INFO. MEDICA").ToUpper
        xDADOS.Ordem = 8
        xDADOS.Tamanho = 3
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("DATA EXAME ADMISSIONAL").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("INFO. MEDICA").ToUpper
        xDADOS.Ordem = 9
        xDADOS.Tamanho = 10
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("DATA EXAME PERIÓDICO").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("INFO. MEDICA").ToUpper
        xDADOS.Ordem = 10
        xDADOS.Tamanho = 10
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("FILHOS").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("GERAL").ToUpper
        xDADOS.Ordem = 11
        xDADOS.Tamanho = 3
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("NOME DO(A) CÔNJUGE").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("GERAL").ToUpper
        xDADOS.Ordem = 12
        xDADOS.Tamanho = 50
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("GRAU DE ESCOLARIDADE").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("GERAL").ToUpper
        xDADOS.Ordem = 13
        xDADOS.Tamanho = 50
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("INDICAÇÃO").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("GERAL").ToUpper
        xDADOS.Ordem = 14
        xDADOS.Tamanho = 70
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("ADVERTÊNCIAS").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("GERAL").ToUpper
        xDADOS.Ordem = 15
        xDADOS.Tamanho = 70
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("SUSPENSÕES").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("GERAL").ToUpper
        xDADOS.Ordem = 16
        xDADOS.Tamanho = 70
        Call IncluirPergunta(xDADOS)

        xDADOS.Descricao = minhaSESSAO.TraduzPalavra("CERTIFICADOS").ToUpper
        xDADOS.Grupo = minhaSESSAO.TraduzPalavra("GERAL").ToUpper
        xDADOS.Ordem = 17
        xDADOS.Tamanho = 70
        Call IncluirPergunta(xDADOS)
    End Sub


    ''' <summary>
    ''' Copies the first row of xDT into Data, so the table must have at least one row. When grupo
    ''' is DBNull, Data.Grupo is not assigned and keeps whatever the caller's structure held.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuPERGUNTA)
        With xDT
            Data.ID = CInt(.Rows(0).Item("id"))
            Data.Descricao = CStr(.Rows(0).Item("descricao"))
            If Not IsDBNull(.Rows(0).Item("grupo")) Then
                Data.Grupo = CStr(.Rows(0).Item("grupo"))
            End If
            Data.Ordem = CShort(.Rows(0).Item("ordem"))
            Data.Tamanho = CShort(.Rows(0).Item("tamanho"))
            Data.NaoImprimir = CBool(.Rows(0).Item("nao_imprimir"))

        End With
    End Sub

    ''' <summary>
    ''' Validates a question before insert or update and trims Descricao in place (ByRef), so the
    ''' caller goes on with the trimmed text. The first failure is returned, in this order: empty
    ''' description, description flagged by AntiSQLIn, group flagged by AntiSQLIn, zero size, then
    ''' no user (ID 0).
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosPergunta As stuPERGUNTA, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoPergunta
        If Not String.IsNullOrEmpty(DadosPergunta.Descricao) Then
            DadosPergunta.Descricao = DadosPergunta.Descricao.Trim
        End If

        ' Checked after trimming, so "   " trims to "" and returns DescricaoVazia.
        If String.IsNullOrEmpty(DadosPergunta.Descricao) Then
            Return ResultadoGravacaoPergunta.DescricaoVazia
        End If

        If xDB.AntiSQLIn(DadosPergunta.Descricao) Then
            Return ResultadoGravacaoPergunta.DescricaoCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosPergunta.Grupo) Then
            Return ResultadoGravacaoPergunta.GrupoCaracsInvalidos
        End If

        If DadosPergunta.Tamanho = 0 Then
            Return ResultadoGravacaoPergunta.TamanhoVazio
        End If

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoPergunta.UsuarioNaoEncontrado
        End If

        Return ResultadoGravacaoPergunta.OK
    End Function

End Class
