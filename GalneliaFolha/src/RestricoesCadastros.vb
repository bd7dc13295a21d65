Imports Galnelia.DBA

Public Class RestricoesCadastros

    ''' <summary>
    ''' Screens a restriction can target. IncluirRestricao stores these numeric values in the tela
    ''' column and VerificaRestricaoCadastro matches on them, so renumbering a member would make
    ''' existing rows point at a different screen.
    ''' </summary>
    Enum TiposTelasCadastro
        Empresas = 0
        Funcionarios = 1
        Funcoes = 2
        Departamentos = 3
        Filtro1 = 4
        Filtro2 = 5
        Filtro3 = 6
        Filtro4 = 7
        Filtro5 = 8
        Estruturas = 9
        Bancos = 10
        Feriados = 11
        Usuarios = 12
        AgendamentoAtualizacaoAutomatica = 13
        AgendamentoCopiaSeguranca = 14
        PerguntasAdicionais = 15
        TiposFotosCadastro = 16
        Eventos = 17
        Tributacoes = 18
        Folha = 19
        LancamentosFuturos = 20
        TributacoesFuncionarios = 21
        RelatoriosPersonalizados = 22
        ContasCorrentes = 23
        AgendamentoImportacaoFuncionarios = 24
    End Enum

    ''' <summary>
    ''' Actions on a screen, stored as integers in the acao column just like the screen type, so
    ''' these values must also stay stable.
    ''' </summary>
    Enum TiposAcao
        Incluir = 0
        Alterar = 1
        Excluir = 2
    End Enum

    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' Set after the first log entry written by this instance and never reset. Only one log line is
    ''' produced per instance, however many deletions and inserts follow, even when they are for
    ''' different users.
    ''' </summary>
    Private ja_gerou_log As Boolean

    ''' <summary>
    ''' The session is kept for every later call: each method opens its own database handle from it,
    ''' and RetornaDtTelasCadastro reads configuration and translations through it.
    ''' </summary>
    Public Sub New(ByRef DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

    ''' <summary>
    ''' Returns True when a restriction row exists for this exact user, screen and action, meaning
    ''' the user is barred from that action; with no row it returns False. For example, user 5 with
    ''' a stored row (5, Funcionarios=1, Excluir=2) gets True for Funcionarios/Excluir but False for
    ''' Funcionarios/Alterar.
    ''' </summary>
    Public Function VerificaRestricaoCadastro(ByVal UsuarioID As Integer, ByVal Tela As TiposTelasCadastro, ByVal Acao As TiposAcao) As Boolean

        Dim bd As IDBConnection = Cria_Database(minhaSESSAO)

        bd.PreparaSelectComando("select usuario_id from restricoes_cadastros where usuario_id = @usuario_id and tela = @tela and acao = @acao", 0)
        bd.Insere_Parametro("@usuario_id", UsuarioID, TiposCampos.Inteiro)
        bd.Insere_Parametro("@tela", CInt(Tela), TiposCampos.Inteiro)
        bd.Insere_Parametro("@acao", CInt(Acao), TiposCampos.Inteiro)

        ' Only the row count matters; the selected column is never read.
        Using itens As DataTable = bd.RetornaSelectComando()
            If itens.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Using

    End Function
    ''' <summary>
    ''' Removes all of the user's restrictions in one statement, so a caller can reset the set and
    ''' re-add rows with IncluirRestricao. A user with no rows deletes nothing but still goes
    ''' through the logging step.
    ''' </summary>
    Public Sub ExcluirRestricoes(ByVal UsuarioID As Integer)
        Dim bd As IDBConnection = Cria_Database(minhaSESSAO)
        bd.Inicia_Delete("restricoes_cadastros")
        bd.Insere_Where("usuario_id", UsuarioID, TiposCampos.Inteiro, "=")
        bd.Atualiza()

        GeraLogRestricoes(UsuarioID)
    End Sub

    ''' <summary>
    ''' Inserts one row per call without looking for an identical row, so adding the same screen and
    ''' action twice leaves two rows; VerificaRestricaoCadastro answers True either way.
    ''' </summary>
    Public Sub IncluirRestricao(ByVal UsuarioID As Integer, ByVal Tela As TiposTelasCadastro, ByVal Acao As TiposAcao)

        Dim bd As IDBConnection = Cria_Database(minhaSESSAO)
        bd.Inicia_Insert("restricoes_cadastros")
        bd.Insere_Campo("usuario_id", UsuarioID, TiposCampos.Inteiro)
        bd.Insere_Campo("tela", CInt(Tela), TiposCampos.Inteiro)
        bd.Insere_Campo("acao", CInt(Acao), TiposCampos.Inteiro)
        bd.Atualiza()

        GeraLogRestricoes(UsuarioID)

    End Sub

    ''' <summary>
    ''' Builds the list of screens a restriction can be set on. Each row holds the enum id and a
    ''' translated menu path whose levels are joined by "|", and rows follow menu order rather than
    ''' enum order.
    ''' </summary>
    Public Function RetornaDtTelasCadastro() As DataTable

        Dim dt As DataTable = New DataTable

        ' The plural names of the five employee filters come from configuration. A filter whose
        ' configured name is empty gets no row, so it cannot be chosen.
        Dim N_FILTRO_1 As String = minhaSESSAO.LerConfig("Nome_Filtro1_Plural")
        Dim N_FILTRO_2 As String = minhaSESSAO.LerConfig("Nome_Filtro2_Plural")
        Dim N_FILTRO_3 As String = minhaSESSAO.LerConfig("Nome_Filtro3_Plural")
        Dim N_FILTRO_4 As String = minhaSESSAO.LerConfig("Nome_Filtro4_Plural")
        Dim N_FILTRO_5 As String = minhaSESSAO.LerConfig("Nome_Filtro5_Plural")

        dt.Columns.Add("id", GetType(TiposTelasCadastro))
        dt.Columns.Add("caminho", GetType(String))

        dt.Rows.Add(TiposTelasCadastro.Empresas, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Empresas", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Funcionarios, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Funcionários", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Funcoes, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Funções", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Departamentos, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Departamentos", False, False)}))
        ' Length is used as the condition: zero is False and any positive length is True.
        If N_FILTRO_1.Length Then
            ' The configured filter name becomes the last path level as it is, untranslated, after
            ' the two translated levels.
            dt.Rows.Add(TiposTelasCadastro.Filtro1, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Filtro de funcionários", False, False), N_FILTRO_1}))
        End If
        If N_FILTRO_2.Length Then
            dt.Rows.Add(TiposTelasCadastro.Filtro2, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Filtro de funcionários", False, False), N_FILTRO_2}))
        End If
        If N_FILTRO_3.Length Then
            dt.Rows.Add(TiposTelasCadastro.Filtro3, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Filtro de funcionários", False, False), N_FILTRO_3}))
        End If
        If N_FILTRO_4.Length Then
            dt.Rows.Add(TiposTelasCadastro.Filtro4, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Filtro de funcionários", False, False), N_FILTRO_4}))
        End If
        If N_FILTRO_5.Length Then
            dt.Rows.Add(TiposTelasCadastro.Filtro5, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Filtro de funcionários", False, False), N_FILTRO_5}))
        End If
        dt.Rows.Add(TiposTelasCadastro.Estruturas, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Estruturas", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Bancos, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Bancos", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Tributacoes, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Tributações", False, False), minhaSESSAO.TraduzPalavra("Empresas", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.TributacoesFuncionarios, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Tributações", False, False), minhaSESSAO.TraduzPalavra("Funcionários", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Eventos, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Eventos", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Feriados, RetornaCaminho({minhaSESSAO.TraduzPalavra("Cadastros", False, False), minhaSESSAO.TraduzPalavra("Feriados", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.LancamentosFuturos, RetornaCaminho({minhaSESSAO.TraduzPalavra("Movimentações", False, False), minhaSESSAO.TraduzPalavra("Lançamentos Futuros", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Folha, RetornaCaminho({minhaSESSAO.TraduzPalavra("Movimentações", False, False), minhaSESSAO.TraduzPalavra("Folhas de Pagamento", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.Usuarios, RetornaCaminho({minhaSESSAO.TraduzPalavra("Manutenções", False, False), minhaSESSAO.TraduzPalavra("Usuários", False, False), minhaSESSAO.TraduzPalavra("Cadastro", False, False)}))
        ' The last level joins two translated words into one level, such as "Atualizações
        ' Automáticas (Agendamento)".
        dt.Rows.Add(TiposTelasCadastro.AgendamentoAtualizacaoAutomatica, RetornaCaminho({minhaSESSAO.TraduzPalavra("Manutenções", False, False), minhaSESSAO.TraduzPalavra("Serviços Online", False, False), minhaSESSAO.TraduzPalavra("Atualizações Automáticas", False, False) & " (" & minhaSESSAO.TraduzPalavra("Agendamento", False, False) & ")"}))
        dt.Rows.Add(TiposTelasCadastro.AgendamentoCopiaSeguranca, RetornaCaminho({minhaSESSAO.TraduzPalavra("Manutenções", False, False), minhaSESSAO.TraduzPalavra("Banco de Dados", False, False), minhaSESSAO.TraduzPalavra("Cópia de Segurança", False, False) & " (" & minhaSESSAO.TraduzPalavra("Agendamento", False, False) & ")"}))
        ' This path has two levels, unlike the other two scheduling entries, which have three.
        dt.Rows.Add(TiposTelasCadastro.AgendamentoImportacaoFuncionarios, RetornaCaminho({minhaSESSAO.TraduzPalavra("Manutenções", False, False), minhaSESSAO.TraduzPalavra("Importação de Funcionários", False, False) & " (" & minhaSESSAO.TraduzPalavra("Agendamento", False, False) & ")"}))
        dt.Rows.Add(TiposTelasCadastro.PerguntasAdicionais, RetornaCaminho({minhaSESSAO.TraduzPalavra("Manutenções", False, False), minhaSESSAO.TraduzPalavra("Perguntas Adicionais", False, False)}))
        dt.Rows.Add(TiposTelasCadastro.TiposFotosCadastro, RetornaCaminho({minhaSESSAO.TraduzPalavra("Manutenções", False, False), minhaSESSAO.TraduzPalavra("Tipos de Fotos de Cadastro", False, False)}))
        ' 22 is the value of RelatoriosPersonalizados, so this row identifies that screen like the
        ' others do.
        dt.Rows.Add(22, RetornaCaminho({minhaSESSAO.TraduzPalavra("Relatórios", False, False), minhaSESSAO.TraduzPalavra("Personalizados", False, False), minhaSESSAO.TraduzPalavra("Cadastros", False, False)}))

        Return dt

    End Function

    ''' <summary>
    ''' Joins the levels with "|", so {"Cadastros", "Bancos"} gives "Cadastros|Bancos". A single
    ''' level comes back unchanged and an empty array gives an empty string.
    ''' </summary>
    Private Function RetornaCaminho(locais() As String) As String
        Return String.Join("|", locais)
    End Function

    ''' <summary>
    ''' Writes a RestricoesCadastros log entry naming the user id, but only on the first call for
    ''' this instance (see ja_gerou_log).
    ''' </summary>
    Private Sub GeraLogRestricoes(ByVal UsuarioID As Integer)

        If Not ja_gerou_log Then
            GeraLog(minhaSESSAO, TiposLogs.RestricoesCadastros, minhaSESSAO.TraduzPalavra("Usuário", False, False) & " ID: " & UsuarioID.ToString)
            ja_gerou_log = True
        End If

    End Sub

End Class
