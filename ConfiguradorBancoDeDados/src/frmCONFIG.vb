' Edits, saves and tests the database connection settings, and offers a password-protected panel
' for running ad-hoc SQL. The shared dadosArquivo structure is refilled from the controls by
' SalvarDados or CarregaVariavelConexao before each action. CarregaVariavelConexao also publishes
' the database type and connection string on Sessao, so it must run before any database work such
' as Cria_Database, frmEXEC_SCRIPT or Consultas. CarregarArquivo maps the ini file onto the
' controls, and SalvarDados maps the controls back into the file. Scripts run on a worker thread
' while the UI thread pumps messages, and results return through Consultas events that are
' marshalled back with Invoke.
Imports Galnelia.Folha
Imports Galnelia.ControlsNet
Imports Galnelia.DBA

Public Class frmCONFIG
    ''' <summary>
    ''' Joined directly to Sessao.CaminhoApp with no separator, both when loading and when saving.
    ''' </summary>
    Private Const ARQUIVO_CONFIG As String = "conexao_db.ini"
    Private Const USUARIO_FIREBIRD As String = "sysdba"
    ''' <summary>
    ''' Replaced with a new instance on every script run. ExecutaScripts runs on the worker thread,
    ''' so the handlers for its events marshal to the UI thread with Invoke.
    ''' </summary>
    Private WithEvents consultas As Consultas
    ''' <summary>
    ''' Holds the single settings structure for this form. Only the fields set from the controls
    ''' change on each refill, so VersaoDataAccess keeps the value read from the file or set by the
    ''' Oracle version check.
    ''' </summary>
    Private dadosArquivo As New ConexaoBancoDeDados.stuCONFIG_BANCO
    ''' <summary>
    ''' Kept for the form's lifetime, so the technical password dialog appears only until it is
    ''' answered correctly once.
    ''' </summary>
    Private acertou_senha_tecnica As Boolean = False

    Private Sub frmCONFIG_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Ctrl+F opens the result search only while the query panel is showing.
        If e.Control And e.KeyCode = Keys.F And pnlCONSULTAS.Visible Then
            btnPESQUISAR_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub frmCONFIG_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        pnlCONFIG.Location = New Point(195, 12) : pnlCONSULTAS.Location = New Point(195, 12) : pnlCONFIG.Visible = True 'Obs: para aparecer centralizado quando selecionar a opção para executar apenas comandos SQL
        CentralizaObjeto(pnlPROCESSANDO, Me)

        Sessao.TraduzTela(Me, Me.ToolTip1)

        ' The order of this list defines the meaning of every SelectedIndex test in the form: 0 is
        ' SQL Server, 1 Oracle, 2 Firebird and 3 SQL Server CE.
        cboTIPO_DB.DataSource = {"SQL Server", "Oracle", "Firebird", "SQL Server CE"}
        cboTIPO_DB.SelectedIndex = 0

        ' Fills the controls from the ini file and builds an initial connection string that names
        ' no database.
        Me.CarregarArquivo()

        ' With "-s" as the first argument, the form updates an existing database with no user
        ' interaction and ends the process before the form is shown.
        If My.Application.CommandLineArgs.Count > 0 Then
            Select Case My.Application.CommandLineArgs(0).ToLower
                Case "-s"
                    'Neste caso assumi que o banco já existia e está apenas precisando ser atualizado.
                    CarregaVariavelConexao(False)
                    Using frmESPERA As New frmAGUARDE
                        frmESPERA.Show()
                        Using frmScripts As New frmEXEC_SCRIPT
                            frmScripts.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.AtualizarBanco, Me.dadosArquivo)
                            frmScripts.cmdEXECUTA(Nothing, Nothing, True)
                        End Using
                        frmESPERA.Close()
                    End Using
                    ' End stops the process right away, so nothing after the update runs.
                    Application.Exit() : End
            End Select
        End If

    End Sub
    Private Sub btnCONCLUIR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCONCLUIR.Click
        ' Saving here only writes the file; no connection test is done.
        If SalvarDados() Then
            MsgBox(Sessao.TraduzPalavra("Dados foram salvos com êxito"), MsgBoxStyle.Information)
        Else
            MsgBox(Sessao.TraduzPalavra("Erro ao salvar arquivo"), MsgBoxStyle.Critical)
        End If
    End Sub
    Private Function SalvarDados() As Boolean
        Return SalvarDados(False)
    End Function
    ''' <summary>Returns whether the settings file was written.</summary>
    Private Function SalvarDados(ByVal TestarConexao As Boolean) As Boolean

        ' Copies the controls into dadosArquivo, maps the two combos to a TiposBancoDeDados value
        ' and writes the ini file. When asked, it then tests the connection. The return value is
        ' only the result of the file write; test results are reported only through message boxes.
        Dim teste_ok As Boolean
        Dim ObjConfigConexao As New ConexaoBancoDeDados(Sessao)

        'ATUALIZANDO A CLASSE PARA USAR E GRAVAR OS DADOS NO ARQUIVO DE CONFIGURACAO
        dadosArquivo.NomeBanco = txtNOME_BANCO.Text
        dadosArquivo.NomeServidor = txtSERVIDOR.Text
        dadosArquivo.Senha = txtSENHA.Text
        dadosArquivo.Usuario = txtUSUARIO.Text

        ' SQL Server uses Windows authentication for entry 0. For Oracle, entry 0 ("Microsoft")
        ' maps to OracleMS and entry 1 ("Oracle Client") maps to NativeOracle10.
        If cboTIPO_DB.SelectedIndex = 0 Then
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServer
            dadosArquivo.SQLServerAutenticacaoWindows = cboAUTENTICACAO.SelectedIndex = 0
        ElseIf cboTIPO_DB.SelectedIndex = 1 Then
            dadosArquivo.SQLServerAutenticacaoWindows = False
            If cboAUTENTICACAO.SelectedIndex = 0 Then
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.OracleMS
            Else
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.NativeOracle10
            End If
        ElseIf cboTIPO_DB.SelectedIndex = 2 Then
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.FirebirdServer
            ' The nbackup path is stored only for Firebird; for other types the field keeps its
            ' previous value in dadosArquivo.
            dadosArquivo.CaminhoNBackup = txtCAMINHO_NBACKUP.Text
        ElseIf cboTIPO_DB.SelectedIndex = 3 Then
            ' For SQL Server CE the database file name is stored as the server name.
            ' CarregarArquivo reverses this by reading NomeServidor back into txtNOME_BANCO.
            dadosArquivo.NomeServidor = dadosArquivo.NomeBanco
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServerCE
        End If

        ' The file is written before any test, so the new settings stay saved even if the
        ' connection test later fails.
        SalvarDados = ObjConfigConexao.SalvaArquivo(dadosArquivo, Sessao.CaminhoApp & ARQUIVO_CONFIG)

        'Verifica se deve criar o arquivo de config e grava as opções do tipo de oracle 
        Dim dba As IDBConnection = Nothing
        Dim atualizaArquivoConfig As Boolean

        If TestarConexao = True Then
            ' Builds a connection string that includes the database name, so the test reaches the
            ' configured database rather than just the server.
            CarregaVariavelConexao(False)

            Try
                'verifica se a versão é diferente da padrao do DataAccess.dll
                If Me.cboTIPO_DB.SelectedIndex = 1 AndAlso Me.cboAUTENTICACAO.SelectedIndex = 1 Then
                    Dim VersaoDataAccessOracle As String = ObjConfigConexao.RetornarVersaoDataAccessOracle(Me.dadosArquivo)

                    If Not String.IsNullOrEmpty(VersaoDataAccessOracle) AndAlso ObjConfigConexao.VersaoPadraoDataAccess <> VersaoDataAccessOracle Then
                        dadosArquivo.VersaoDataAccess = VersaoDataAccessOracle
                        ObjConfigConexao.GerarArquivoConfig(dadosArquivo)

                        atualizaArquivoConfig = True
                    End If
                End If

                dba = modPUBLICO.Cria_Database(Sessao)
                ' The connection counts as working if this query against the configs table runs
                ' without throwing.
                dba.RetornaTabela("select valor from configs", 1)
                MsgBox(Sessao.TraduzPalavra("Teste de conexão realizado com êxito"), MsgBoxStyle.Information)
                teste_ok = True

                If atualizaArquivoConfig Then
                    MsgBox(Sessao.TraduzPalavra("Para que as configurações sejam aplicadas é necessário reiniciar o sistema"), MsgBoxStyle.Information)
                End If

            Catch ex As Exception
                MsgBox(Sessao.TraduzPalavra("Falha ao conectar com o banco de dados"), MsgBoxStyle.Critical)
            End Try
        End If

        ' The extra provider check runs only after a successful test, so dba has been created.
        ' teste_ok is reset, which means the warning appears both when the blob query fails and
        ' when the column does not come back as Byte().
        If teste_ok And Me.dadosArquivo.TipoBancoDados = TiposBancoDeDados.OracleMS Then
            'Para exibir um aviso, tenta-se ler uma coluna do tipo blob usando o provedor e, se for retornado
            'um byte e não string, significa que ele está utilizando o provedor correto
            teste_ok = False
            Try
                Dim dt As DataTable = dba.RetornaTabela("select dados from arquivo_fotos", 0)
                If dt.Columns(0).DataType Is GetType(Byte()) Then teste_ok = True
            Catch ex As Exception
            End Try
            If Not teste_ok Then
                MsgBox(Sessao.TraduzPalavra("O provedor escolhido para o banco de dados pode não funcionar corretamente para armazenamento de fotos no sistema. Crie o banco de dados com os scripts atualizados"), MsgBoxStyle.Exclamation)
            End If
        End If

    End Function

    Public Sub CarregarArquivo()

        ' Does the reverse of the mapping in SalvarDados.
        Dim config As ConexaoBancoDeDados.stuCONFIG_BANCO = New ConexaoBancoDeDados(Sessao).CarregaArquivo(Sessao.CaminhoApp & ARQUIVO_CONFIG)

        ' The combos are set before the text boxes for a reason. Changing cboTIPO_DB runs its
        ' handler, which replaces the authentication list and overwrites txtNOME_BANCO with
        ' defaults (empty for Oracle, default file names for Firebird and CE). Filling the texts
        ' afterwards keeps the loaded values.
        If config.TipoBancoDados = TiposBancoDeDados.SQLServer Then
            cboTIPO_DB.SelectedIndex = 0
            If config.SQLServerAutenticacaoWindows Then
                cboAUTENTICACAO.SelectedIndex = 0
            Else
                cboAUTENTICACAO.SelectedIndex = 1
            End If
        ElseIf config.TipoBancoDados = TiposBancoDeDados.NativeOracle10 Then
            cboTIPO_DB.SelectedIndex = 1
            cboAUTENTICACAO.SelectedIndex = 1
        ElseIf config.TipoBancoDados = TiposBancoDeDados.OracleMS Then
            cboTIPO_DB.SelectedIndex = 1
            cboAUTENTICACAO.SelectedIndex = 0
        ElseIf config.TipoBancoDados = TiposBancoDeDados.FirebirdServer Then
            cboTIPO_DB.SelectedIndex = 2
        ElseIf config.TipoBancoDados = TiposBancoDeDados.SQLServerCE Then
            cboTIPO_DB.SelectedIndex = 3
        End If

        ' For SQL Server CE the file name was saved in NomeServidor, so it goes back into the
        ' database-name box and the server box is cleared.
        If config.TipoBancoDados = TiposBancoDeDados.SQLServerCE Then
            txtSERVIDOR.Text = String.Empty
            txtNOME_BANCO.Text = config.NomeServidor
        Else
            txtSERVIDOR.Text = config.NomeServidor
            txtNOME_BANCO.Text = config.NomeBanco
        End If
        txtUSUARIO.Text = config.Usuario
        txtSENHA.Text = config.Senha
        txtCAMINHO_NBACKUP.Text = config.CaminhoNBackup
        dadosArquivo.VersaoDataAccess = config.VersaoDataAccess
        ' An empty database name falls back to NomeBancoPadrao.
        If txtNOME_BANCO.Text = String.Empty Then txtNOME_BANCO.Text = NomeBancoPadrao()
        Me.CarregaVariavelConexao()

    End Sub

    ''' <summary>
    ''' Rebuilds dadosArquivo from the controls and publishes the resulting type and connection
    ''' string on Sessao. It leaves CaminhoNBackup untouched. Callers pass False when the database
    ''' must already exist (update, script run, test) and keep the default True when creating one.
    ''' </summary>
    Private Sub CarregaVariavelConexao(Optional ByVal SemBancoDefinido As Boolean = True)

        ' Reset first so that only SQL Server with entry 0 ends up using Windows authentication.
        dadosArquivo.SQLServerAutenticacaoWindows = False
        dadosArquivo.NomeServidor = txtSERVIDOR.Text
        dadosArquivo.NomeBanco = Me.txtNOME_BANCO.Text
        dadosArquivo.Usuario = Me.txtUSUARIO.Text
        dadosArquivo.Senha = Me.txtSENHA.Text

        If cboTIPO_DB.SelectedIndex = 0 Then 'SQL Server
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServer
            If cboAUTENTICACAO.SelectedIndex = 0 Then dadosArquivo.SQLServerAutenticacaoWindows = True
        ElseIf cboTIPO_DB.SelectedIndex = 1 Then 'Oracle
            If cboAUTENTICACAO.SelectedIndex = 0 Then
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.OracleMS
            Else
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.NativeOracle10
            End If
        ElseIf cboTIPO_DB.SelectedIndex = 2 Then 'Firebird
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.FirebirdServer
        ElseIf cboTIPO_DB.SelectedIndex = 3 Then 'SQL Server CE
            dadosArquivo.NomeServidor = txtNOME_BANCO.Text
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServerCE
        End If

        Sessao.TipoBancoDeDados = dadosArquivo.TipoBancoDados
        Sessao.ConexaoBancoDeDados = New ConexaoBancoDeDados(Sessao).RetornaStringConexao(dadosArquivo, SemBancoDefinido)

    End Sub

    Private Sub cboAUTENTICACAO_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAUTENTICACAO.SelectedIndexChanged

        Dim DesabilitarSenhaUsuario As Boolean = False

        ' And binds tighter than Or, so this reads as (Windows mode and SQL Server) or SQL Server
        ' CE. For example, SQL Server with SQL authentication keeps the fields enabled, while CE
        ' disables them whatever is selected.
        If Me.cboAUTENTICACAO.SelectedIndex = 0 And Me.cboTIPO_DB.SelectedIndex = 0 Or Me.cboTIPO_DB.SelectedIndex = 3 Then
            DesabilitarSenhaUsuario = True
        End If

        ' The Oracle options link is enabled only for the Oracle Client provider.
        If Me.cboTIPO_DB.SelectedIndex = 1 AndAlso Me.cboAUTENTICACAO.SelectedIndex = 1 Then
            Me.lnkOPCOES.Enabled = True
        Else
            Me.lnkOPCOES.Enabled = False
        End If

        If DesabilitarSenhaUsuario Then
            ' Disabling the fields also clears them, so stored credentials are lost when switching
            ' to Windows mode or CE.
            txtSENHA.Enabled = False : txtSENHA.Text = ""
            txtUSUARIO.Enabled = False : txtUSUARIO.Text = ""
        Else
            txtSENHA.Enabled = True
            txtUSUARIO.Enabled = True
        End If

    End Sub

    Private Sub btnLISTA_DB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLISTA_DB.Click
        Dim form As New frmLISTA_DB
        If form.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Produces "server\instance", or just the server name when the chosen entry has no
            ' instance.
            If form.NomeInstancia.Length = 0 Then
                txtSERVIDOR.Text = form.NomeServidor
            Else
                txtSERVIDOR.Text = form.NomeServidor & "\" & form.NomeInstancia
            End If
        End If
        form.Dispose()
    End Sub

    Private Sub cboTIPO_DB_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTIPO_DB.SelectedIndexChanged

        ' Resets the controls shared by all types before the branches below adjust them.
        lblNOME_BANCO.Text = Sessao.TraduzPalavra("Nome do banco")
        txtNOME_BANCO.Width = txtUSUARIO.Width  'As telas tinham sido dimensionadas pelo SQL Server, configurando o Oracle aparentemente o 
        btnPROCURAR_BANCO.Visible = False       'nome do banco desloca meio centimetro a mais pra esquerda. Então, para manter a aparência
        cboAUTENTICACAO.Enabled = True          'visual da tela, diminuimos o tamanho da caixa de texto em meio centimetro.

        If cboTIPO_DB.SelectedIndex = 3 Then    'SQL Server Compact Edition --- Não existe exibição via rede, então ao selecionar o CE, todas as opções ficam desabilitadas
            pnlSQLCE.Visible = True

            txtSERVIDOR.Text = ""
            ' Called directly so the CE credential fields are cleared and disabled. The condition
            ' in that handler treats index 3 as disabling no matter which authentication entry is
            ' selected.
            Me.cboAUTENTICACAO_SelectedIndexChanged(Nothing, Nothing)
            txtSERVIDOR.Enabled = False : txtNOME_BANCO.ReadOnly = True

        Else                                    'qualquer outra base de dados
            pnlSQLCE.Visible = False
            txtSERVIDOR.Enabled = True : txtUSUARIO.Enabled = True
            txtNOME_BANCO.ReadOnly = False : txtSENHA.Enabled = True
        End If

        If cboTIPO_DB.SelectedIndex = 0 Then    'selecionou o SQL Server
            lblSERVIDOR.Text = Sessao.TraduzPalavra("Servidor") & "\" & Sessao.TraduzPalavra("Instância")
            lblAUTENTICACAO.Text = Sessao.TraduzPalavra("Autenticação")
            ' Replacing the list resets the authentication choice to its first entry.
            cboAUTENTICACAO.DataSource = {Sessao.TraduzPalavra("Modo Windows"), Sessao.TraduzPalavra("Modo SQL Server")}
            ' A Firebird (.fdb) or CE (.sdf) file name, or a blank name, is swapped for the
            ' default database name when switching to SQL Server.
            If txtNOME_BANCO.Text.EndsWith(".fdb", StringComparison.CurrentCultureIgnoreCase) Or _
               txtNOME_BANCO.Text.EndsWith(".sdf", StringComparison.CurrentCultureIgnoreCase) Or _
               txtNOME_BANCO.Text.Trim = "" Then
                txtNOME_BANCO.Text = NomeBancoPadrao()
            End If
            txtNOME_BANCO.Enabled = True
            btnLISTA_DB.Enabled = True
            pnlAUTENTICACAO.Visible = True
            txtCAMINHO_NBACKUP.Visible = False

        ElseIf cboTIPO_DB.SelectedIndex = 1 Then    'selecionou o Oracle
            lblSERVIDOR.Text = Sessao.TraduzPalavra("Servidor") & "\" & Sessao.TraduzPalavra("Nome")
            lblAUTENTICACAO.Text = Sessao.TraduzPalavra("Provedor")
            cboAUTENTICACAO.DataSource = {"Microsoft", "Oracle Client"}
            If txtNOME_BANCO.Text.EndsWith(".fdb", StringComparison.CurrentCultureIgnoreCase) Or _
               txtNOME_BANCO.Text.EndsWith(".sdf", StringComparison.CurrentCultureIgnoreCase) Or _
               txtNOME_BANCO.Text.Trim = "" Then
                txtNOME_BANCO.Text = NomeBancoPadrao()
            End If
            ' For Oracle the database-name box ends up disabled and empty, replacing the default
            ' name set just above.
            txtNOME_BANCO.Enabled = False
            txtNOME_BANCO.Text = ""
            btnLISTA_DB.Enabled = False
            pnlAUTENTICACAO.Visible = True
            txtCAMINHO_NBACKUP.Visible = False

        ElseIf cboTIPO_DB.SelectedIndex = 2 Or cboTIPO_DB.SelectedIndex = 3 Then
            'selecionou Firebird ou SQL Server Compact Edition
            lblNOME_BANCO.Text = Sessao.TraduzPalavra("Caminho do banco")
            lblSERVIDOR.Text = Sessao.TraduzPalavra("Servidor") & "\" & Sessao.TraduzPalavra("Nome")
            cboAUTENTICACAO.DataSource = Nothing : cboAUTENTICACAO.Enabled = False

            ' Only Firebird gets a file browse button, a wider path box and the nbackup field; CE
            ' keeps the authentication panel visible and its box read-only.
            If cboTIPO_DB.SelectedIndex = 2 Then txtNOME_BANCO.Enabled = True
            If cboTIPO_DB.SelectedIndex = 2 Then
                btnPROCURAR_BANCO.Visible = True
                txtNOME_BANCO.Width = txtSERVIDOR.Width : pnlAUTENTICACAO.Visible = False
                txtCAMINHO_NBACKUP.Visible = True
            Else
                pnlAUTENTICACAO.Visible = True
                txtCAMINHO_NBACKUP.Visible = False
            End If

            ' The default file name is chosen by EhSistemaPersonalizado. Firebird gets a full path
            ' under CaminhoApp, while CE gets only the file name. Either one overwrites whatever
            ' the box held before.
            If EhSistemaPersonalizado() Then
                If cboTIPO_DB.SelectedIndex = 3 Then
                    Me.txtNOME_BANCO.Text = "SistemaDeMiniFolha.sdf"
                Else
                    Me.txtNOME_BANCO.Text = Sessao.CaminhoApp & "SistemaDeMiniFolha.fdb"
                End If
            Else
                If cboTIPO_DB.SelectedIndex = 3 Then
                    Me.txtNOME_BANCO.Text = "Galnelia" & Sessao.TraduzPalavra("MiniFolhaNet") & ".sdf"
                Else
                    Me.txtNOME_BANCO.Text = Sessao.CaminhoApp & "Galnelia" & Sessao.TraduzPalavra("MiniFolhaNet") & ".fdb"
                End If
            End If

            btnLISTA_DB.Enabled = False

        End If

    End Sub

    Private Sub btnPROCURAR_BANCO_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPROCURAR_BANCO.Click
        ProcuraArquivoBanco(cboTIPO_DB, txtNOME_BANCO)
    End Sub

    Private Sub lnkTESTAR_CONEXAO_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkTESTAR_CONEXAO.LinkClicked
        ' Disabling the link and pumping messages repaints it before the blocking save and test,
        ' and also blocks a second click until they finish.
        lnkTESTAR_CONEXAO.Enabled = False
        System.Windows.Forms.Application.DoEvents()
        SalvarDados(True)
        lnkTESTAR_CONEXAO.Enabled = True
    End Sub

    Private Sub btnABRIR_SCRIPT_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnABRIR_SCRIPT.Click
        Using openFile As New OpenFileDialog
            openFile.Filter = "Scripts SQL|*.sql|" & Sessao.TraduzPalavra("Todos os arquivos") & "|*.*"
            If openFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    ' Encoding.Default is the system ANSI code page; the save handler uses the
                    ' same encoding, so scripts round-trip unchanged.
                    Using sr As New IO.StreamReader(openFile.FileName, System.Text.Encoding.Default)
                        txtSCRIPT.Text = sr.ReadToEnd()
                        sr.Close()
                    End Using
                Catch ex As Exception
                    MsgBox(Sessao.TraduzPalavra("Falha ao carregar arquivo"), MsgBoxStyle.Critical)
                End Try
            End If
        End Using
    End Sub

    Private Sub btnSALVAR_SCRIPT_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSALVAR_SCRIPT.Click
        Using saveFile As New SaveFileDialog
            saveFile.Filter = "Scripts SQL|*.sql|" & Sessao.TraduzPalavra("Todos os arquivos") & "|*.*"
            If saveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    Using sw As New IO.StreamWriter(saveFile.FileName, False, System.Text.Encoding.Default)
                        ' Bare line feeds are written as CRLF pairs.
                        sw.Write(txtSCRIPT.Text.Replace(vbLf, vbCrLf))
                        sw.Close()
                    End Using
                Catch ex As Exception
                    MsgBox(Sessao.TraduzPalavra("Falha ao salvar arquivo"), MsgBoxStyle.Critical)
                End Try
            End If
        End Using
    End Sub

    Private Sub lnkCRIAR_BANCO_DE_DADOS_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkCRIAR_BANCO_DE_DADOS.LinkClicked
        ' Uses the default connection string with no database, since the database is about to be
        ' created. The settings are saved only if the script form reports that creation succeeded.
        CarregaVariavelConexao()
        Dim frm As New frmEXEC_SCRIPT
        frm.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.CriarBanco, dadosArquivo)
        frm.ShowDialog()
        If frm.CriouBancoComSucesso Then Me.SalvarDados()
        frm.Dispose()
        frm = Nothing
    End Sub

    Private Sub lnkATUALIZAR_BANCO_DE_DADOS_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkATUALIZAR_BANCO_DE_DADOS.LinkClicked
        Dim frm As New frmEXEC_SCRIPT
        ' The update connects to the named database, so that database must already exist.
        CarregaVariavelConexao(False)
        frm.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.AtualizarBanco, dadosArquivo)
        frm.ShowDialog()
        frm.Dispose()
        frm = Nothing
    End Sub

    Private Sub btnSALVAR_RESULTADO_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSALVAR_RESULTADO.Click
        Dim frm As New SaveFileDialog

        ' A visible grid means the last result was a table, which is saved as XML; otherwise the
        ' message log is saved as RTF.
        If dgvRESULTADO.Visible = True Then
            frm.Filter = Sessao.TraduzPalavra("Arquivos XML") & "|*.xml|" & Sessao.TraduzPalavra("Todos os arquivos") & "|*.*"
            Dim xDT As DataTable = CType(dgvRESULTADO.DataSource, DataTable)
            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Try
                    ' DataTable.WriteXml refuses to serialize a table with an empty TableName, so
                    ' a name is always set first.
                    xDT.TableName = "ConfiguradorBancoDeDados"
                    xDT.WriteXml(frm.FileName, System.Data.XmlWriteMode.IgnoreSchema)
                Catch ex As Exception
                    MsgBox(Sessao.TraduzPalavra("Erro ao salvar arquivo") & " XML", MsgBoxStyle.Critical)
                End Try
            End If
        Else
            frm.Filter = Sessao.TraduzPalavra("Arquivo RTF") & "|*.rtf|" & Sessao.TraduzPalavra("Todos os arquivos") & "|*.*"
            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Try
                    txtRESULTADO.SaveFile(frm.FileName, RichTextBoxStreamType.RichText)
                Catch ex As Exception
                    MsgBox(Sessao.TraduzPalavra("Erro ao salvar arquivo") & " RTF", MsgBoxStyle.Critical)
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Disables the controls that could start another run, then runs the script on a worker thread.
    ''' The loop pumps messages until the thread ends, so the UI keeps painting and Cancel stays
    ''' usable; btnEXECUTAR stays disabled so DoEvents cannot start a second run.
    ''' </summary>
    Private Sub btnEXECUTAR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEXECUTAR.Click

        btnPESQUISAR.Enabled = False
        btnSALVAR_RESULTADO.Enabled = False
        lblPROC.Visible = True
        imgPROC.Visible = True
        btnCANCELAR.Enabled = True
        dgvRESULTADO.Visible = False
        btnEXECUTAR.Enabled = False

        CarregaVariavelConexao(False)
        txtRESULTADO.Text = ""
        ' In VB this declares two elements: 0 holds the script and 1 no database name (a name creates it).
        Dim parametros(1) As String

        ' When text is selected in the script box, only the selection runs.
        If txtSCRIPT.SelectedText <> "" Then
            parametros(0) = txtSCRIPT.SelectedText
        Else
            parametros(0) = txtSCRIPT.Text
        End If

        parametros(1) = ""
        ' A new instance is made for each run, before the worker starts, so Cancelar always reaches
        ' the running one. Assigning the WithEvents field connects Mensagem and RecebeTabela to it.
        consultas = New Consultas(Sessao, False)

        ' A parameterized thread receives the array as Object; ExecutaScriptPersonalizado casts it
        ' back to String().
        Dim prc As New System.Threading.Thread(AddressOf ExecutaScriptPersonalizado)
        prc.Start(parametros)

        While prc.IsAlive
            Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        End While

        btnEXECUTAR.Enabled = True
        lblPROC.Visible = False
        imgPROC.Visible = False
        btnCANCELAR.Enabled = False

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Element 0 holds the script and element 1 the database name.
    ''' </summary>
    Private Sub ExecutaScriptPersonalizado(ByVal objeto As Object)
        consultas.ExecutaScripts(CType(objeto, String())(0), CType(objeto, String())(1))
    End Sub


    Private Sub objConsulta_Mensagem(ByVal Comando As String, ByVal Descricao As String, ByVal Erro As Boolean) Handles consultas.Mensagem
        ' Invoke is synchronous, so the worker waits until the message has been written on the UI
        ' thread.
        Invoke(New dlgEscreveMensagem(AddressOf EscreveMensagem), New Object() {Comando, Descricao, Erro})
    End Sub

    Private Sub objConsulta_RecebeTabela(ByVal xDT As DataTable) Handles consultas.RecebeTabela
        Invoke(New dlgMostraTabela(AddressOf MostraTabela), New Object() {xDT})
    End Sub

    ''' <summary>
    ''' Binary columns cannot be shown as text directly, so each one is replaced by a string column
    ''' with the same name holding a hex preview. For example, bytes 0A FF become "0x0AFF". The new
    ''' columns are added at the end, so binary columns appear after the others.
    ''' </summary>
    Private Sub MostraTabela(ByVal xDT As DataTable)

        ' Columns are sized once to their contents while binding, and sizing is switched back to
        ' None at the end so it is not recalculated later.
        Me.dgvRESULTADO.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

        Dim vcolumnsBINARY As List(Of String) = New List(Of String)
        Dim lista_image As New List(Of String)
        Dim conteudo_coluna_novo As String = ""

        For Each xCol As DataColumn In xDT.Columns
            If xCol.DataType.Name = "Byte[]" Then vcolumnsBINARY.Add(xCol.ColumnName)
        Next

        If vcolumnsBINARY.Count > 0 Then
            For i As Integer = 0 To vcolumnsBINARY.Count - 1
                'Renomeia as colunas binary na coleção original
                xDT.Columns(vcolumnsBINARY(i)).ColumnName = vcolumnsBINARY(i) + "_"
                'Adiciona uma segunda coluna binary
                xDT.Columns.Add(vcolumnsBINARY(i), GetType(String))
            Next

            For Each xRow As DataRow In xDT.Rows
                For i As Integer = 0 To vcolumnsBINARY.Count - 1
                    Dim String_Array() As Byte = TryCast(xRow(vcolumnsBINARY(i) & "_"), Byte())
                    ' A NULL value is not a Byte() array, so its new cell stays empty.
                    If String_Array Is Nothing Then Continue For ' NULL fica vazio
                    conteudo_coluna_novo = "0x"
                    For iStr As Integer = 0 To String_Array.Length - 1
                        ' Only the first 100 bytes are shown, giving at most "0x" plus 200 hex
                        ' digits.
                        If iStr >= 100 Then Exit For
                        ' Hex drops leading zeros, so padding keeps every byte at two digits, with
                        ' 10 written as "0A".
                        conteudo_coluna_novo += Hex(String_Array(iStr)).PadLeft(2, "0"c)
                    Next
                    xRow(vcolumnsBINARY(i)) = conteudo_coluna_novo
                Next
            Next

            For i As Integer = 0 To vcolumnsBINARY.Count - 1
                xDT.Columns.Remove(vcolumnsBINARY(i) + "_")
            Next
        End If

        dgvRESULTADO.DataSource = xDT
        dgvRESULTADO.Visible = True : btnPESQUISAR.Enabled = True : btnSALVAR_RESULTADO.Enabled = True

        Me.dgvRESULTADO.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

    End Sub

    ''' <summary>
    ''' Appends each message to the log. For errors it searches backwards for the trimmed text and
    ''' selects it so the red color applies to that message. If the text is not found, the color
    ''' applies to the current selection instead.
    ''' </summary>
    Private Sub EscreveMensagem(ByVal comando As String, ByVal descricao As String, ByVal erro As Boolean)
        txtRESULTADO.AppendText(descricao & vbNewLine)
        btnPESQUISAR.Enabled = False : btnSALVAR_RESULTADO.Enabled = True
        If erro Then
            If txtRESULTADO.Find(descricao.Trim, RichTextBoxFinds.Reverse) > -1 Then
                txtRESULTADO.SelectionStart = txtRESULTADO.Find(descricao.Trim, RichTextBoxFinds.Reverse)
                txtRESULTADO.SelectionLength = descricao.Length
            End If

            txtRESULTADO.SelectionColor = Color.Red
        End If
    End Sub

    Private Sub btnCANCELAR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCANCELAR.Click
        btnCANCELAR.Enabled = False
        ' Cancels on the instance created for the current run; the button is enabled only while a
        ' run is in progress.
        consultas.CancelaExecucaoScript()
    End Sub

    Private Sub txtSCRIPT_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSCRIPT.KeyDown
        ' F5 runs the script only while Execute is enabled, so it cannot start a run during
        ' another.
        If e.KeyCode = Keys.F5 And btnEXECUTAR.Enabled Then
            btnEXECUTAR_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub btnPESQUISAR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPESQUISAR.Click
        ' The search dialog opens only when a table result is loaded and shown.
        If dgvRESULTADO.DataSource IsNot Nothing AndAlso dgvRESULTADO.Visible Then
            Using procura As New frmPROCURA(dgvRESULTADO)
                procura.ShowDialog()
            End Using
        End If
    End Sub

    Private Sub btnVER_RESULTADOS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnVER_RESULTADOS.Click
        pnlCONSULTAS.Visible = False
        pnlCONFIG.Visible = True
    End Sub

    Private Sub SecFLATBOTAO1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SecFLATBOTAO1.Click

        ' The technical password is asked for only until it has been entered correctly once; then
        ' the SQL query panel is shown.
        If Not acertou_senha_tecnica Then
            Using frm As New frmSENHA_TECNICA

                frm.ShowDialog()

                If frm.LoginSucceeded Then
                    acertou_senha_tecnica = True
                End If
            End Using

        End If

        If acertou_senha_tecnica Then
            pnlCONFIG.Visible = False
            pnlCONSULTAS.Visible = True
            txtSCRIPT.Focus()
        End If


    End Sub

    Private Sub SecFLATBOTAO2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SecFLATBOTAO2.Click
        Me.Close()
    End Sub

    Private Sub btnPROCURAR_NBACKUP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPROCURAR_NBACKUP.Click
        Dim frm As New OpenFileDialog
        ' The nbackup executable filter is set only for Firebird. Turning off the existence check
        ' lets a path be typed that does not exist yet.
        If cboTIPO_DB.SelectedIndex = 2 Then
            frm.Filter = Sessao.TraduzPalavra("Arquivo de backup NBackup.exe") & "|*.exe|" & Sessao.TraduzPalavra("Todos os arquivos") & "|*.*"
        End If
        frm.CheckFileExists = False
        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then txtCAMINHO_NBACKUP.Text = frm.FileName

    End Sub

    Private Sub lnkOPCOES_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkOPCOES.LinkClicked
        Dim opcoes_oracle As New frmCONFIGURACAO_ORACLE

        opcoes_oracle.ShowDialog()
    End Sub

    Private Sub lnkINSTALADOR_SQL_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkINSTALADOR_SQL.LinkClicked
        ' Shows the processing overlay while the default SQL Server connection is tested. The
        ' installer opens only when that test fails, and the settings file is reloaded afterwards
        ' to pick up anything it wrote.
        Me.HabilitarControle(True)
        If Not Me.TestarConexaoPadrao() Then
            Me.HabilitarControle(False)
            Dim frm As frmINSTALADOR_SQL = New frmINSTALADOR_SQL()
            frm.ShowDialog()
            Me.CarregarArquivo()
        Else
            Me.HabilitarControle(False)
            MsgBox(Sessao.TraduzPalavra("Não é possível instalar novamente o Microsoft SQL Server") + vbCrLf + Sessao.TraduzPalavra("pois você já possui uma instalação dentro dos padrões do fabricante"), MsgBoxStyle.Information)
        End If
    End Sub

    ''' <summary>
    ''' Runs the test on a separate thread and pumps messages until it ends. The result is captured
    ''' by the lambda and read only after the thread has finished.
    ''' </summary>
    Private Function TestarConexaoPadrao() As Boolean
        Dim instalador As InstalacaoSQL = New InstalacaoSQL(Sessao)
        Dim conectou As Boolean
        Dim contThread As New Threading.Thread(Sub() conectou = instalador.TestarConexaoPadrao())

        contThread.Start()

        Do While (contThread.IsAlive)
            System.Threading.Thread.Sleep(50)
            System.Windows.Forms.Application.DoEvents()
        Loop

        Return conectou
    End Function

    Private Sub HabilitarControle(ByVal habilitar As Boolean)
        ' Brought to the front so the overlay covers the other panels while it is visible.
        pnlPROCESSANDO.Visible = habilitar
        pnlPROCESSANDO.BringToFront()
    End Sub

    ''' <summary>
    ''' Delegate types used with Invoke to run the result and message handlers on the UI thread.
    ''' </summary>
    Private Delegate Sub dlgMostraTabela(ByVal xDT As DataTable)
    Private Delegate Sub dlgEscreveMensagem(ByVal comando As String, ByVal descricao As String, ByVal erro As Boolean)
End Class
