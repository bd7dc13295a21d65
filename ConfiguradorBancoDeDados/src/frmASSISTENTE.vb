' Runs a database setup wizard: the user picks between creating a new database and opening the
' general configuration form, and on the creation path enters the server type, server, database
' name and credentials. The combo handlers reshape the inputs for each database type.
' CarregaVariavelConexao copies the inputs into the shared dadosArquivo record and the session
' connection string before frmEXEC_SCRIPT runs. SalvaDados writes the same record to
' conexao_db.ini only after that form reports success. The "-forcasqlce" argument runs the SQL
' Server CE path with no visible window.
Imports Galnelia.Folha

Public Class frmASSISTENTE
    ''' <summary>
    ''' One connection record shared by the loading, script-running and saving steps, so each of
    ''' them must fully overwrite the fields it depends on.
    ''' </summary>
    Dim dadosArquivo As ConexaoBancoDeDados.stuCONFIG_BANCO = New ConexaoBancoDeDados.stuCONFIG_BANCO

    Private Sub frmASSISTENTE_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        pnlESCOLHA.Location = New Point(12, 12)
        pnlESCOLHA.Visible = True
        pnlCONFIG.Visible = False
        Sessao.TraduzTela(Me, ToolTip1, False, False)
        ' The handlers and both builder methods rely on this order: index 0 is SQL Server, 1 is
        ' Oracle, 2 is Firebird and 3 is SQL Server CE.
        cboTIPO_DB.DataSource = {"SQL Server", "Oracle", "Firebird", "SQL Server CE"}
        cboTIPO_DB.SelectedIndex = 0
        txtNOME_BANCO.Text = NomeBancoPadrao()

        If My.Application.CommandLineArgs.Count > 0 Then
            If My.Application.CommandLineArgs.Item(0).ToLower.Trim = "-forcasqlce" Then

                ' Hidden mode: the whole setup runs inside Load and the form closes at the end
                ' without the user doing anything.
                Me.Visible = False
                ' Switching to index 3 runs the type handler, which sets the .sdf name and clears
                ' user and password before CarregaVariavelConexao reads them.
                Me.cboTIPO_DB.SelectedIndex = 3
                Me.CarregaVariavelConexao()
                Dim frmEXEC_SCRIPT As New frmEXEC_SCRIPT

                ' An existing default .sdf file in the application folder means an update is run,
                ' otherwise a creation.
                If System.IO.File.Exists(caminhoApp & NomeBancoPadrao() & ".sdf") Then
                    frmEXEC_SCRIPT.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.AtualizarBanco, dadosArquivo)
                Else
                    frmEXEC_SCRIPT.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.CriarBanco, dadosArquivo)
                End If

                frmEXEC_SCRIPT.IniciarExecucaoAutomatica = True
                frmEXEC_SCRIPT.ShowDialog()

                If frmEXEC_SCRIPT.CriouBancoComSucesso Then
                    ' The configuration file is written only when the script form reports success,
                    ' so a failed run leaves the previous conexao_db.ini untouched.
                    SalvaDados()
                End If

                frmEXEC_SCRIPT.Dispose()
                frmEXEC_SCRIPT = Nothing

                Me.Close()
            ElseIf My.Application.CommandLineArgs.Item(0).ToLower.Trim = "-criacao" Then
                ' Acts as if the first step were confirmed: with rdbCRIAR checked this moves to
                ' the configuration panel. Hiding the back button keeps the user from returning to
                ' the choice step.
                Me.btnINICIAR.PerformClick()
                btnANTERIOR.Visible = False
            End If
        End If

    End Sub

    Private Sub btnFECHAR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFECHAR.Click
        Me.Close()
    End Sub

    Private Sub cboTIPO_DB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTIPO_DB.SelectedIndexChanged
        ' The label, the name width, the browse button and authentication are reset first, so the
        ' branches below only change what differs from SQL Server.
        lblNOME_BANCO.Text = Sessao.TraduzPalavra("Nome do banco", False, False)
        txtNOME_BANCO.Width = txtUSUARIO.Width
        btnPROCURAR_BANCO.Visible = False
        cboAUTENTICACAO.Enabled = True

        If cboTIPO_DB.SelectedIndex = 3 Then 'SQL Server CE
            pnlSQLCE.Visible = True
            txtSERVIDOR.Text = ""
            ' SQL Server CE counts as Windows authentication in the authentication handler, so
            ' this call clears and disables user and password.
            cboAUTENTICACAO_SelectedIndexChanged(Nothing, Nothing)
            txtSERVIDOR.Enabled = False
            txtNOME_BANCO.ReadOnly = True
        Else
            pnlSQLCE.Visible = False
            txtSERVIDOR.Enabled = True
            txtUSUARIO.Enabled = True
            txtNOME_BANCO.ReadOnly = False
            txtSENHA.Enabled = True
        End If
        If cboTIPO_DB.SelectedIndex = 0 Then ' SQL Server

            lblSERVIDOR.Text = Sessao.TraduzPalavra("Servidor", False, False) & "\" & Sessao.TraduzPalavra("Instância", False, False)
            lblAUTENTICACAO.Text = Sessao.TraduzPalavra("Autenticação", False, False)
            cboAUTENTICACAO.DataSource = {Sessao.TraduzPalavra("Modo Windows", False, False),
                                          Sessao.TraduzPalavra("Modo SQL Server", False, False)}
            ' A file path left over from Firebird or CE, or an empty text, is swapped for the
            ' default server database name.
            If txtNOME_BANCO.Text.EndsWith(".fdb", StringComparison.CurrentCultureIgnoreCase) _
           Or txtNOME_BANCO.Text.EndsWith(".sdf", StringComparison.CurrentCultureIgnoreCase) _
           Or (txtNOME_BANCO.Text.Trim = "") Then
                txtNOME_BANCO.Text = NomeBancoPadrao()
            End If
            txtNOME_BANCO.Enabled = True
            btnLISTA_DB.Enabled = True

        ElseIf cboTIPO_DB.SelectedIndex = 1 Then ' Oracle
            lblSERVIDOR.Text = Sessao.TraduzPalavra("Servidor", False, False) & "\" & Sessao.TraduzPalavra("Nome", False, False)
            lblAUTENTICACAO.Text = Sessao.TraduzPalavra("Provedor", False, False)
            ' For Oracle the second combo chooses the provider. SalvaDados and
            ' CarregaVariavelConexao map index 0 to OracleMS and any other index to
            ' NativeOracle10.
            cboAUTENTICACAO.DataSource = {"Microsoft",
                                          "Oracle Client"}
            If txtNOME_BANCO.Text.EndsWith(".fdb", StringComparison.CurrentCultureIgnoreCase) _
           Or txtNOME_BANCO.Text.EndsWith(".sdf", StringComparison.CurrentCultureIgnoreCase) _
           Or (txtNOME_BANCO.Text.Trim = "") Then
                txtNOME_BANCO.Text = NomeBancoPadrao()
            End If
            txtNOME_BANCO.Enabled = False
            txtNOME_BANCO.Text = ""
            btnLISTA_DB.Enabled = False
        ElseIf cboTIPO_DB.SelectedIndex = 2 Or cboTIPO_DB.SelectedIndex = 3 Then
            lblNOME_BANCO.Text = Sessao.TraduzPalavra("Caminho do banco", False, False)
            lblSERVIDOR.Text = Sessao.TraduzPalavra("Servidor", False, False) & "\" & Sessao.TraduzPalavra("Nome", False, False)
            ' Firebird and CE have no authentication choice, so the list is emptied and the combo
            ' is disabled.
            cboAUTENTICACAO.DataSource = Nothing
            cboAUTENTICACAO.Enabled = False
            If cboTIPO_DB.SelectedIndex = 2 Then
                txtNOME_BANCO.Enabled = True
                btnPROCURAR_BANCO.Visible = True
                txtNOME_BANCO.Width = txtSERVIDOR.Width
            End If
            ' CE keeps a bare file name, while Firebird gets a full path under caminhoApp. The
            ' file prefix depends on EhSistemaPersonalizado.
            If EhSistemaPersonalizado() Then
                If cboTIPO_DB.SelectedIndex = 3 Then
                    txtNOME_BANCO.Text = "SistemaDeMiniFolha.sdf"
                Else
                    txtNOME_BANCO.Text = caminhoApp & "SistemaDeMiniFolha.fdb"
                End If
            Else
                If cboTIPO_DB.SelectedIndex = 3 Then
                    txtNOME_BANCO.Text = "Galnelia" & Sessao.TraduzPalavra("MiniFolhaNet", False, False) & ".sdf"
                Else
                    txtNOME_BANCO.Text = caminhoApp & "Galnelia" & Sessao.TraduzPalavra("MiniFolhaNet", False, False) & ".fdb"
                End If
            End If
            btnLISTA_DB.Enabled = False
        End If

        If cboTIPO_DB.SelectedIndex = 2 Then 'firebird
            ' Default Firebird credentials are filled in only when the fields are empty, so values
            ' the user has typed are kept.
            If txtUSUARIO.Text = "" Then txtUSUARIO.Text = "sysdba"
            If txtSENHA.Text = "" Then txtSENHA.Text = "masterkey"
        ElseIf cboTIPO_DB.SelectedIndex = 0 Then
            cboAUTENTICACAO.SelectedIndex = 0
        End If

    End Sub

    Private Sub cboAUTENTICACAO_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAUTENTICACAO.SelectedIndexChanged
        Dim ehWindowsAuth As Boolean = False

        ' Credentials are cleared and locked for SQL Server with index 0 (Windows mode) and for CE
        ' in every case. Every other combination unlocks them without restoring old text.
        If (cboAUTENTICACAO.SelectedIndex = 0 And cboTIPO_DB.SelectedIndex = 0) Or cboTIPO_DB.SelectedIndex = 3 Then
            ehWindowsAuth = True
        End If

        If ehWindowsAuth Then
            txtSENHA.Enabled = False
            txtSENHA.Text = ""
            txtUSUARIO.Enabled = False
            txtUSUARIO.Text = ""
        Else
            txtSENHA.Enabled = True
            txtUSUARIO.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Builds the record from the current controls and writes it to conexao_db.ini in the
    ''' application folder. Unlike CarregaVariavelConexao it does not touch Sessao.
    ''' </summary>
    Private Sub SalvaDados()
        Dim confBD As New ConexaoBancoDeDados(Sessao)

        dadosArquivo.NomeBanco = txtNOME_BANCO.Text
        dadosArquivo.NomeServidor = txtSERVIDOR.Text
        dadosArquivo.Senha = txtSENHA.Text
        dadosArquivo.Usuario = txtUSUARIO.Text


        If Me.cboTIPO_DB.SelectedIndex = 0 Then
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServer
            ' Windows authentication is true only when SQL Server is selected with authentication
            ' index 0. Only the Oracle branch sets it false, so Firebird and CE keep whatever
            ' value the record already holds.
            dadosArquivo.SQLServerAutenticacaoWindows = (Me.cboAUTENTICACAO.SelectedIndex = 0)

        ElseIf Me.cboTIPO_DB.SelectedIndex = 1 Then
            dadosArquivo.SQLServerAutenticacaoWindows = False
            If Me.cboAUTENTICACAO.SelectedIndex = 0 Then
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.OracleMS
            Else
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.NativeOracle10
            End If
        ElseIf Me.cboTIPO_DB.SelectedIndex = 2 Then
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.FirebirdServer
        ElseIf Me.cboTIPO_DB.SelectedIndex = 3 Then
            ' For CE the database file name is also stored as the server name.
            dadosArquivo.NomeServidor = dadosArquivo.NomeBanco
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServerCE
        End If

        confBD.SalvaArquivo(dadosArquivo, caminhoApp & "conexao_db.ini")
    End Sub

    ''' <summary>
    ''' Must run before frmEXEC_SCRIPT, which receives Sessao and dadosArquivo. SemBancoDefinido,
    ''' True by default, is passed unchanged to RetornaStringConexao.
    ''' </summary>
    Private Sub CarregaVariavelConexao(Optional ByVal SemBancoDefinido As Boolean = True)

        ' Reset first because the record is shared, so a type other than SQL Server never keeps an
        ' earlier true value.
        dadosArquivo.SQLServerAutenticacaoWindows = False
        dadosArquivo.NomeServidor = txtSERVIDOR.Text
        dadosArquivo.NomeBanco = txtNOME_BANCO.Text
        dadosArquivo.Usuario = txtUSUARIO.Text
        dadosArquivo.Senha = txtSENHA.Text

        If Me.cboTIPO_DB.SelectedIndex = 0 Then
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServer
            If Me.cboAUTENTICACAO.SelectedIndex = 0 Then
                dadosArquivo.SQLServerAutenticacaoWindows = True
            End If

        ElseIf Me.cboTIPO_DB.SelectedIndex = 1 Then
            If Me.cboAUTENTICACAO.SelectedIndex = 0 Then
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.OracleMS
            Else
                dadosArquivo.TipoBancoDados = TiposBancoDeDados.NativeOracle10
            End If
        ElseIf Me.cboTIPO_DB.SelectedIndex = 2 Then
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.FirebirdServer
        ElseIf Me.cboTIPO_DB.SelectedIndex = 3 Then
            dadosArquivo.NomeServidor = txtNOME_BANCO.Text
            dadosArquivo.TipoBancoDados = TiposBancoDeDados.SQLServerCE
        End If

        ' The session type is set before the connection string is built, in step with the record.
        Sessao.TipoBancoDeDados = dadosArquivo.TipoBancoDados

        'carrega string de conexao
        Dim confBD As New ConexaoBancoDeDados(Sessao)
        Sessao.ConexaoBancoDeDados = confBD.RetornaStringConexao(dadosArquivo, SemBancoDefinido)

    End Sub

    ''' <summary>
    ''' Handles btnINICIAR in two stages: from the choice panel it either shows the configuration
    ''' panel or opens frmCONFIG, and from the configuration panel it runs creation with the entered
    ''' settings.
    ''' </summary>
    Private Sub btnCONCLUIR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnINICIAR.Click

        If pnlCONFIG.Visible Then

            CarregaVariavelConexao()
            Dim frmEXEC_SCRIPT As New frmEXEC_SCRIPT

            frmEXEC_SCRIPT.InformaAcao(Sessao, frmEXEC_SCRIPT.TAcao.CriarBanco, dadosArquivo)
            frmEXEC_SCRIPT.IniciarExecucaoAutomatica = True
            frmEXEC_SCRIPT.ShowDialog()

            ' On success the settings are saved and the wizard closes. On failure it stays open so
            ' the inputs can be corrected and tried again.
            If frmEXEC_SCRIPT.CriouBancoComSucesso Then
                frmEXEC_SCRIPT.Close()
                SalvaDados()
                Me.Close()
            Else
                frmEXEC_SCRIPT.Close()
            End If

            frmEXEC_SCRIPT.Dispose()
            frmEXEC_SCRIPT = Nothing

        Else

            If rdbCRIAR.Checked Then
                pnlESCOLHA.Visible = False
                pnlCONFIG.Visible = True
                pnlCONFIG.Location = New Point(12, 12)
                btnANTERIOR.Visible = True
                btnINICIAR.Visible = True
                btnINICIAR.Text = Sessao.TraduzPalavra("Iniciar", False, False)
            Else
                ' The configure option hands over to frmCONFIG and closes this wizard.
                frmCONFIG.Show()
                Me.Close()
            End If
        End If


    End Sub

    Private Sub btnANTERIOR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnANTERIOR.Click
        pnlESCOLHA.Location = New Point(12, 12)
        pnlESCOLHA.Visible = True
        pnlCONFIG.Visible = False
        btnANTERIOR.Visible = False
        btnINICIAR.Text = Sessao.TraduzPalavra("Próximo", False, False)
    End Sub

    Private Sub rdbCRIAR_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdbCRIAR.CheckedChanged
        If rdbCRIAR.Checked Then
            btnINICIAR.Text = Sessao.TraduzPalavra("Próximo", False, False)
        Else
            btnINICIAR.Text = Sessao.TraduzPalavra("Configurar", False, False)
        End If
    End Sub

    Private Sub frmASSISTENTE_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Size and centring are applied after the form is shown, which overrides any size set
        ' earlier.
        Me.Size = New Size(585, 318)
        Me.CenterToScreen()
    End Sub

    Private Sub btnLISTA_DB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLISTA_DB.Click

        Dim frmLISTA_DB As New frmLISTA_DB

        If frmLISTA_DB.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' A nonzero length counts as True, so a named instance produces "server\instance" and
            ' an empty one produces just the server name.
            If frmLISTA_DB.NomeInstancia.Length Then
                txtSERVIDOR.Text = frmLISTA_DB.NomeServidor & "\" + frmLISTA_DB.NomeInstancia
            Else
                txtSERVIDOR.Text = frmLISTA_DB.NomeServidor
            End If
        End If

        frmLISTA_DB.Dispose()
    End Sub

    Private Sub btnPROCURAR_BANCO_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPROCURAR_BANCO.Click
        ' Both controls are passed, so the browse routine can use the selected type and write the
        ' chosen path into the name field.
        ProcuraArquivoBanco(cboTIPO_DB, txtNOME_BANCO)
    End Sub
End Class
