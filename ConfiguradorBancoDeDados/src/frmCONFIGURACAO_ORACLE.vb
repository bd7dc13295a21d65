''' <summary>
''' Form that reads the Oracle connection settings from conexao_db.ini in the application folder,
''' shows the data access version and path, and lets the user type the version by hand before
''' saving. On load it sets the session path, reads the language file, translates the screen, and
''' then loads the settings. The version comes from the ini file when it is filled there, otherwise
''' from RetornarVersaoDataAccessOracle. When no version is found, a translated "not found"
''' placeholder is shown instead. OK saves the ini file, generates the config file and reloads
''' frmCONFIG.
''' </summary>
Public Class frmCONFIGURACAO_ORACLE

    Private _sessao As New Galnelia.Folha.Sessao
    Private _conexaoBanco As New Galnelia.Folha.ConexaoBancoDeDados(_sessao)
    Private _dadosConexao As Galnelia.Folha.ConexaoBancoDeDados.stuCONFIG_BANCO
    Private _versaoDataAccess As String

    Private Sub CarregarConfiguracoesOracle()

        ' The result is kept in _dadosConexao, which btnOK edits and writes back to the same file.
        _dadosConexao = (New Galnelia.Folha.ConexaoBancoDeDados(_sessao)).CarregaArquivo(_sessao.CaminhoApp & "conexao_db.ini")

        If String.IsNullOrEmpty(_dadosConexao.VersaoDataAccess) Then
            'Se não definir a versão manualmente, verificar automaticamente
            _versaoDataAccess = _conexaoBanco.RetornarVersaoDataAccessOracle(_dadosConexao)
        Else
            'Se for definido manualmente é apenas carregado do arquivo de ini e atribuido a variável _versaoDataAccess
            _versaoDataAccess = _dadosConexao.VersaoDataAccess
            ' Checking the box raises CheckedChanged when its value changes, which makes txtVERSAO
            ' editable.
            chkINFORMAR_VERSAO.Checked = True
        End If

        'Depois que as informações foram retornadas deve conferir se foi encontrada ou não a versão
        VerificarVersaoDataAccess()

    End Sub

    Private Sub VerificarVersaoDataAccess()
        ' btnOK later looks for this placeholder text to decide what to save.
        If String.IsNullOrEmpty(_versaoDataAccess) Then
            txtCAMINHO.Text = "(" & _sessao.TraduzPalavra("Não encontrado") & ")"
            txtVERSAO.Text = "(" & _sessao.TraduzPalavra("Não encontrado") & ")"
        Else
            txtVERSAO.Text = _versaoDataAccess
            txtCAMINHO.Text = _conexaoBanco.CaminhoOracleDataAccess
        End If
    End Sub

    Private Sub SalvarArquivo()

        _conexaoBanco.SalvaArquivo(_dadosConexao, _sessao.CaminhoApp & "conexao_db.ini")

    End Sub

    Private Sub frmCONFIGURACAO_ORACLE_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The path must be set before the ini path is built, and it needs a trailing backslash
        ' because the file name is appended directly.
        _sessao.CaminhoApp = Application.StartupPath & "\"
        _sessao.LerArquivoIdioma()
        _sessao.TraduzTela(Me)
        CarregarConfiguracoesOracle()

    End Sub

    Private Sub btnCANCELAR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCANCELAR.Click
        Me.Close()
    End Sub

    Private Sub chkINFORMAR_VERSAO_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkINFORMAR_VERSAO.CheckedChanged
        If chkINFORMAR_VERSAO.Checked Then
            txtVERSAO.ReadOnly = False
            txtVERSAO.BackColor = Color.White
            txtVERSAO.Focus()
        Else
            ' Unchecking discards any typed text and shows the stored version again.
            VerificarVersaoDataAccess()
            txtVERSAO.ReadOnly = True
            txtVERSAO.BackColor = Color.WhiteSmoke
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' For example, checked with "12.1" saves "12.1", while unchecked or placeholder text saves
        ' empty, so the next load detects the version automatically.
        If chkINFORMAR_VERSAO.Checked AndAlso Not txtVERSAO.Text.Contains(_sessao.TraduzPalavra("Não encontrado")) Then
            _dadosConexao.VersaoDataAccess = txtVERSAO.Text
        Else
            _dadosConexao.VersaoDataAccess = String.Empty
        End If

        SalvarArquivo()

        _conexaoBanco.GerarArquivoConfig(_dadosConexao)

        'MSG sobre reinicializar o sistema
        If Not txtVERSAO.Text.Contains(_sessao.TraduzPalavra("Não encontrado")) Then
            MsgBox(_sessao.TraduzPalavra("Para que as configurações sejam aplicadas é necessário reiniciar o sistema"), vbInformation)
        End If

        ' Reloads frmCONFIG so it shows the file just saved.
        frmCONFIG.CarregarArquivo()

        Me.Close()
    End Sub
End Class
