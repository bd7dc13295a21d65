Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ConfiguradorBancoDeDados
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

' As telas rodam numa thread STA; um timer dessa thread responde às janelas modais que elas abrem
' (caixas de mensagem são fechadas e o texto guardado).
Public Class ConfiguradorTests

    ''' <summary>
    ''' Texts of the message boxes Responde closed, in order; NaTela also appends them to timeout
    ''' and failure exceptions.
    ''' </summary>
    Private ReadOnly mensagens As New List(Of String)
    ''' <summary>
    ''' Queued form answers; Responde serves only the head, so they run in the order Responder added
    ''' them.
    ''' </summary>
    Private ReadOnly respostas As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))

    ''' <summary>
    ''' Runs the action on a new STA thread that owns a WinForms timer. The timer ticks only while
    ''' that thread pumps messages, as inside ShowDialog or a message box, which is when Responde
    ''' answers. Exceptions are caught on that thread and rethrown on the test thread so xunit sees
    ''' them.
    ''' </summary>
    Private Sub NaTela(acao As Action)
        Dim erro As Exception = Nothing
        Dim t As New Thread(Sub()
                                Using tmr As New Windows.Forms.Timer With {.Interval = 150, .Enabled = True}
                                    AddHandler tmr.Tick, AddressOf Responde
                                    Try
                                        acao()
                                    Catch ex As Exception
                                        erro = ex
                                    End Try
                                End Using
                            End Sub)
        ' Must be set before Start, since WinForms expects STA.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' A modal window that nobody answers would block forever, so after three minutes the test
        ' fails with the messages seen so far.
        If Not t.Join(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException(String.Join(vbLf, mensagens))
        If erro IsNot Nothing Then Throw New Exception(erro.Message & vbLf & String.Join(vbLf, mensagens), erro)
    End Sub

    ''' <summary>
    ''' Each tick closes at most one message box, or else starts the head answer if its form is
    ''' visible; otherwise it waits for the next tick.
    ''' </summary>
    Private Sub Responde(sender As Object, e As EventArgs)
        Dim abertas As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
        ' MessageBoxForm and msgbox_text are internal names of the WinForms implementation the
        ' tests run on, reached by type name and reflection.
        Dim caixa As Form = abertas.Find(Function(f) f.GetType().Name = "MessageBoxForm")
        If caixa IsNot Nothing Then
            mensagens.Add(CStr(caixa.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(caixa)))
            caixa.Close()
        ElseIf respostas.Count > 0 Then
            ' Peek keeps the answer queued until a visible form of exactly that type appears.
            Dim tela As Form = abertas.Find(Function(f) f.Visible AndAlso f.GetType() Is respostas.Peek().Key)
            ' Depois do Tick, para que o timer siga respondendo às janelas que a ação abrir.
            If tela IsNot Nothing Then tela.BeginInvoke(respostas.Dequeue().Value, tela)
        End If
    End Sub

    Private Sub Responder(Of T As Form)(acao As Action(Of T))
        ' The cast holds because Responde matches the exact type with Is, never a subclass.
        respostas.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) acao(DirectCast(f, T))))
    End Sub

    ' A sessão global na pasta dos testes, onde ficam os scripts (a do testhost é outra).
    Private Shared Sub IniciaSessao(Optional comBanco As Boolean = False)
        ' With comBanco, NovaSessao creates a new Firebird database and rewrites conexao_db.ini;
        ' without it only CaminhoApp is set, so the test must build its own connection.
        Sessao = If(comBanco, BancoDeTeste.NovaSessao(), New Sessao With {.CaminhoApp = AppDomain.CurrentDomain.BaseDirectory})
        caminhoApp = Sessao.CaminhoApp
    End Sub

    <Fact>
    Public Sub Assistente_cria_banco_Firebird_pelos_scripts_e_depois_atualiza()
        Dim arquivo As String = "/tmp/conf_" & Guid.NewGuid().ToString("N") & ".fdb"
        NaTela(Sub()
                   IniciaSessao()
                   Dim asst As New frmASSISTENTE
                   asst.Show()
                   ' The first click comes before the fields are filled; the assertion expects the
                   ' second click to create the database and dispose the wizard.
                   asst.btnINICIAR.PerformClick()
                   ' Index 2 is Firebird: the saved file must hold FirebirdServer below, and the
                   ' configuration form shows this index for a saved Firebird database.
                   asst.cboTIPO_DB.SelectedIndex = 2
                   asst.txtSERVIDOR.Text = "localhost"
                   asst.txtNOME_BANCO.Text = arquivo
                   asst.btnINICIAR.PerformClick()
                   Assert.True(asst.IsDisposed, "o assistente fecha depois de criar")

                   Dim cfg = New ConexaoBancoDeDados(Sessao).CarregaArquivo(caminhoApp & "conexao_db.ini")
                   Assert.Equal(TiposBancoDeDados.FirebirdServer, cfg.TipoBancoDados)
                   Assert.Equal(arquivo, cfg.NomeBanco)
                   Assert.Equal("masterkey", cfg.Senha)
                   ' With 1 = 0 no row matches, yet count(*) still returns one row; the query
                   ' succeeds only if the configs table exists.
                   Assert.Equal(1, New Consultas(Sessao).RetornaTabela("select count(*) from configs where 1 = 0").Rows.Count)

                   Using frm As New frmEXEC_SCRIPT
                       frm.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.AtualizarBanco, cfg)
                       ' The update starts by itself inside ShowDialog's modal loop, where the
                       ' timer can still close message boxes.
                       frm.IniciarExecucaoAutomatica = True
                       frm.ShowDialog()
                       Assert.True(frm.CriouBancoComSucesso)
                   End Using
               End Sub)
        Assert.Empty(mensagens)
    End Sub

    <Fact>
    Public Sub Execucao_sem_tela_como_no_menos_s_cria_o_banco_e_acusa_falha()
        Dim cfg As New ConexaoBancoDeDados.stuCONFIG_BANCO With {.TipoBancoDados = TiposBancoDeDados.FirebirdServer,
            .NomeServidor = "localhost", .Usuario = "SYSDBA", .Senha = "masterkey", .NomeBanco = "/tmp/conf_" & Guid.NewGuid().ToString("N") & ".fdb"}
        NaTela(Sub()
                   IniciaSessao()
                   ' The first name can be created in /tmp; the second lies in a folder that does
                   ' not exist, so creation there must fail.
                   For Each nome As String In {cfg.NomeBanco, "/nao_existe/x.fdb"}
                       cfg.NomeBanco = nome
                       Sessao.TipoBancoDeDados = cfg.TipoBancoDados
                       Sessao.ConexaoBancoDeDados = New ConexaoBancoDeDados(Sessao).RetornaStringConexao(cfg)
                       Using frm As New frmEXEC_SCRIPT
                           frm.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.CriarBanco, cfg)
                           frm.cmdEXECUTA(Nothing, Nothing, True)
                           ' The flag must match whether the file exists: True for the /tmp name,
                           ' False for the missing folder.
                           Assert.Equal(File.Exists(nome), frm.CriouBancoComSucesso)
                       End Using
                   Next
               End Sub)
        Assert.Empty(mensagens)
    End Sub

    <Fact>
    Public Sub Atualizacao_como_no_menos_s_nao_cria_o_banco_que_nao_existe()
        Dim cfg As New ConexaoBancoDeDados.stuCONFIG_BANCO With {.TipoBancoDados = TiposBancoDeDados.FirebirdServer,
            .NomeServidor = "localhost", .Usuario = "SYSDBA", .Senha = "masterkey", .NomeBanco = "/tmp/conf_" & Guid.NewGuid().ToString("N") & ".fdb"}
        NaTela(Sub()
                   IniciaSessao()
                   Sessao.TipoBancoDeDados = cfg.TipoBancoDados
                   Sessao.ConexaoBancoDeDados = New ConexaoBancoDeDados(Sessao).RetornaStringConexao(cfg, False)
                   Using frm As New frmEXEC_SCRIPT
                       frm.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.AtualizarBanco, cfg)
                       frm.cmdEXECUTA(Nothing, Nothing, True)
                       Assert.False(frm.CriouBancoComSucesso)
                       ' Pelo botão Iniciar, a falha não é anunciada como êxito.
                       frm.cmdEXECUTA(Nothing, Nothing)
                   End Using
               End Sub)
        ' Neither call may create the file, and the empty list requires the button path to show no
        ' message box.
        Assert.False(File.Exists(cfg.NomeBanco))
        Assert.Empty(mensagens)
    End Sub

    <Fact>
    Public Sub Config_salva_recarrega_e_testa_a_conexao()
        NaTela(Sub()
                   IniciaSessao(True)
                   Dim banco As String = New ConexaoBancoDeDados(Sessao).CarregaArquivo(caminhoApp & "conexao_db.ini").NomeBanco
                   ' The handler is private, so it is invoked by reflection with Nothing for
                   ' sender and arguments.
                   Dim testar As MethodInfo = GetType(frmCONFIG).GetMethod("lnkTESTAR_CONEXAO_LinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance)
                   Dim frm As New frmCONFIG
                   frm.Show()
                   Assert.Equal(2, frm.cboTIPO_DB.SelectedIndex)
                   Assert.Equal(banco, frm.txtNOME_BANCO.Text)
                   frm.txtCAMINHO_NBACKUP.Text = "/usr/bin/nbackup"
                   frm.btnCONCLUIR.PerformClick()
                   testar.Invoke(frm, {Nothing, Nothing})
                   ' Typed but not saved; the next connection test reads the field and gives the
                   ' failure message.
                   frm.txtNOME_BANCO.Text = "/tmp/nao_existe.fdb"
                   testar.Invoke(frm, {Nothing, Nothing})
                   frm.Close()

                   frm = New frmCONFIG
                   frm.Show()
                   ' The test requires the reopened form to read back the name typed after the
                   ' save.
                   Assert.Equal("/tmp/nao_existe.fdb", frm.txtNOME_BANCO.Text)
                   Assert.Equal("/usr/bin/nbackup", frm.txtCAMINHO_NBACKUP.Text)
                   Assert.Equal("SYSDBA", frm.txtUSUARIO.Text)
                   frm.Close()
               End Sub)
        Assert.Equal({"Dados foram salvos com êxito", "Teste de conexão realizado com êxito", "Falha ao conectar com o banco de dados"}, mensagens)
    End Sub

    <Fact>
    Public Sub Senha_tecnica_libera_o_console_SQL_que_mostra_a_grade()
        NaTela(Sub()
                   IniciaSessao(True)
                   Dim frm As New frmCONFIG
                   frm.Show()
                   ' Two answers are queued: a wrong password, then Cancel. The dialog must still
                   ' be open after the wrong one for Cancel to find it.
                   Responder(Of frmSENHA_TECNICA)(Sub(s)
                       s.txtSENHA.Text = "1234"
                       s.btnOK.PerformClick()
                   End Sub)
                   Responder(Of frmSENHA_TECNICA)(Sub(s) s.btnCANCELAR.PerformClick())
                   frm.SecFLATBOTAO1.PerformClick()
                   Assert.False(frm.pnlCONSULTAS.Visible)
                   Responder(Of frmSENHA_TECNICA)(Sub(s)
                       s.txtSENHA.Text = "43690"
                       s.btnOK.PerformClick()
                   End Sub)
                   frm.SecFLATBOTAO1.PerformClick()
                   Assert.True(frm.pnlCONSULTAS.Visible)

                   ' A blob from a hex literal plus a null row: the grid's table must show the
                   ' text 0xFF80 and keep DBNull. Firebird upper-cases the unquoted alias to B.
                   frm.txtSCRIPT.Text = "select cast(x'FF80' as blob) as b, 'abc' as t from rdb$database union all select null, 'xyz' from rdb$database"
                   frm.btnEXECUTAR.PerformClick()
                   Dim dt As DataTable = CType(frm.dgvRESULTADO.DataSource, DataTable)
                   Assert.Equal("0xFF80", dt.Rows(0)("B"))
                   Assert.True(IsDBNull(dt.Rows(1)("B")))
                   ' The search is typed in upper case and must still land on the cell holding
                   ' xyz.
                   Responder(Of frmPROCURA)(Sub(p)
                       p.txtPROCURA.Text = "XYZ"
                       p.btnPROCURAR.PerformClick()
                       p.Close()
                   End Sub)
                   frm.btnPESQUISAR.PerformClick()
                   Assert.Equal("xyz", frm.dgvRESULTADO.CurrentCell.Value)

                   frm.txtSCRIPT.Text = "select * from nao_existe"
                   frm.btnEXECUTAR.PerformClick()
                   Assert.False(frm.dgvRESULTADO.Visible)
                   ' Upper-cased so the check does not depend on the letter case the server uses
                   ' for the table name.
                   Assert.Contains("NAO_EXISTE", frm.txtRESULTADO.Text.ToUpper())
                   frm.Close()
               End Sub)
        Assert.Equal({"Senha incorreta"}, mensagens)
    End Sub

End Class
