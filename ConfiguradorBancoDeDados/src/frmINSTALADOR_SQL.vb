' Installs SQL Server Express and then creates or updates the application database by running a
' SQL script file on a worker thread, pumping UI messages while it waits. Clicking Iniciar runs
' the installer first, and ExecutarScripts runs only if the installer reports success.
' ExecutarScripts runs the creation script and, if that raised no error, runs the update script
' through a recursive call. Messages from both the installer and Consultas go to one shared
' results form. Three Boolean flags, reset on every click, decide whether the run counts as
' successful and the connection data is saved.
Imports Galnelia.Folha
Imports System.IO

Public Class frmINSTALADOR_SQL


    ''' <summary>
    ''' Built with Sessao when the form is created; WithEvents binds its MensagemInstalador event to
    ''' the handler below.
    ''' </summary>
    Private WithEvents _instalador As New InstalacaoSQL(Sessao)

    ''' <summary>
    ''' Reassigned in Load and again on every ExecutarScripts call; because the field is WithEvents,
    ''' the Mensagem handler moves to each new instance.
    ''' </summary>
    Private WithEvents _consultas As Galnelia.Folha.Consultas

    ''' <summary>
    ''' One results window is reused for the whole form's life and is cleared at the start of each
    ''' run.
    ''' </summary>
    Private _telaResultados As New frmRESULTADOS

    Private _operacao As Acao
    Private _conexao As ConexaoBancoDeDados.stuCONFIG_BANCO
    ''' <summary>
    ''' Set when the creation script starts and kept True through the nested update call, so only
    ''' the outermost call can report success.
    ''' </summary>
    Private _criandoOBanco As Boolean = False
    Private _ocorreuErro As Boolean = False
    ''' <summary>
    ''' Marks a blocking error: any error while creating, but while updating only a connection
    ''' failure or an error after Cancel was pressed.
    ''' </summary>
    Private _falhouExecucao As Boolean = False

    Private Sub AjustarTela()
        Sessao.TraduzTela(Me)
    End Sub

    Private Sub CarregarDadosPadroes()

        If File.Exists(caminhoApp & "SqlServerEx2008-setup.exe") Then
            txtINSTALADOR.Text = "SqlServerEx2008-setup.exe"
        Else
            txtINSTALADOR.Text = Sessao.TraduzPalavra("(Necessita Download)")
        End If

        txtSERVIDOR.Text = "(local)\SQLExpress"
        txtUSUARIO.Text = "sa"
        txtSENHA.Text = "<SENHA_SA>"
        txtNOME_BANCO.Text = NomeBancoPadrao()

    End Sub

    Private Sub _instalador_MensagemInstalador(ByVal erro As Boolean, ByVal mensagem As String) Handles _instalador.MensagemInstalador

        _telaResultados.AdicionaLinha("", mensagem)

    End Sub

    Public Sub ExecutarScripts()

        Dim caminho As String = ""
        Dim Script As String
        Dim NomeBanco As String
        Dim th As Threading.Thread

        btnVER_RESULTADOS.Image = My.Resources.iJUST

        ' Executa Script
        _consultas = New Consultas(Sessao, False)
        _consultas.TimeOutResposta = 300

        If Not _criandoOBanco Then
            _telaResultados.LimparResultados()
        End If

        ' After a successful creation _operacao is left at AtualizarBanco, so a later run in the
        ' same form executes only the update script.
        If _operacao = Acao.CriarBanco Then
            caminho = (caminhoApp & "scripts\SQL Server\1 - criacao SQL SERVER.sql")
            _criandoOBanco = True
        Else
            caminho = (caminhoApp & "scripts\SQL Server\2 - atualiza SQL SERVER.sql")
        End If

        If Not File.Exists(caminho) Then
            _telaResultados.AdicionaLinha("", "Arquivo de script não encontrado")
            btnVER_RESULTADOS.Image = My.Resources.erro
            Exit Sub
        End If
        ' Faz a leitura do arquivo de script
        Using sr As StreamReader = New StreamReader(caminho, System.Text.Encoding.Default)
            Script = sr.ReadToEnd()
        End Using

        ' Line breaks are stripped from the name before it is passed to the script.
        NomeBanco = txtNOME_BANCO.Text.Replace(Chr(10), "").Replace(Chr(13), "")

        th = New Threading.Thread(Sub() _consultas.ExecutaScripts(Script, NomeBanco))
        th.Start()

        ' Enquanto o processo não terminar, evita bloquear a tela
        While th.IsAlive
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While

        ' Trace: creation succeeds, so _operacao becomes AtualizarBanco and the nested call runs
        ' the update script without clearing results. That call sees _criandoOBanco True, resets
        ' it and returns. This outer call then saves the connection and shows the message.
        If (_operacao = Acao.CriarBanco) And (Not _ocorreuErro) Then
            _operacao = Acao.AtualizarBanco
            ExecutarScripts()
        End If

        ' Processo finalizado com exito
        If Not _criandoOBanco And Not _falhouExecucao Then
            ' Processo de atualização finalizado com exito

            _conexao.NomeBanco = NomeBanco
            _instalador.SalvarDadosConexao(_conexao)

            MsgBox(Sessao.TraduzPalavra("Processo concluído com êxito"), MsgBoxStyle.Information)
        Else
            _criandoOBanco = False
        End If

    End Sub

    Private Sub _consultas_Mensagem(Comando As String, Descricao As String, Erro As Boolean) Handles _consultas.Mensagem

        _telaResultados.AdicionaLinha(Comando, Descricao)

        If Erro Then
            _ocorreuErro = True

            ' Other update errors are only logged and still let the connection be saved, unless
            ' Cancel had already disabled its button.
            If ((_operacao = Acao.AtualizarBanco) And (Descricao.ToLower.Contains(Sessao.TraduzPalavra("falha ao conectar")))) Or
                 _operacao = Acao.CriarBanco Or btnCANCELAR.Enabled = False Then

                _falhouExecucao = True
                ' This runs on the script worker; the button belongs to the UI thread.
                Invoke(New CallFunction(Sub() btnVER_RESULTADOS.Image = My.Resources.erro))
            End If
        End If

    End Sub

    Private Sub btnCANCELAR_Click(sender As Object, e As EventArgs) Handles btnCANCELAR.Click

        btnCANCELAR.Enabled = False
        btnINICIAR.Enabled = True
        ' The DoEvents loop in ExecutarScripts is what lets this click run while a script is
        ' executing.
        _consultas.CancelaExecucaoScript()
        btnVER_RESULTADOS.Image = My.Resources.erro
        Application.DoEvents()

    End Sub

    Private Sub btnFECHAR_Click(sender As Object, e As EventArgs) Handles btnFECHAR.Click
        Me.Close()
    End Sub

    Private Sub btnVER_RESULTADOS_Click(sender As Object, e As EventArgs) Handles btnVER_RESULTADOS.Click

        _telaResultados.ShowDialog()

    End Sub

    Private Sub cmdEXECUTA(sender As Object, e As EventArgs) Handles btnINICIAR.Click

        btnVER_RESULTADOS.Enabled = False
        btnCANCELAR.Enabled = True
        btnINICIAR.Enabled = False
        _ocorreuErro = False : _criandoOBanco = False : _falhouExecucao = False
        _telaResultados.LimparResultados()

        prbPROGRESSO.Style = ProgressBarStyle.Marquee
        prbPROGRESSO.MarqueeAnimationSpeed = 50

        ' When the installer process fails, no script runs and only the error icon is set.
        If _instalador.ExecutarProcessoInstalacao Then

            ExecutarScripts()

        Else
            btnVER_RESULTADOS.Image = My.Resources.erro
        End If


        prbPROGRESSO.Style = ProgressBarStyle.Blocks
        prbPROGRESSO.MarqueeAnimationSpeed = 0
        btnCANCELAR.Enabled = False
        btnVER_RESULTADOS.Enabled = True
        ' Iniciar stays disabled once the default connection test succeeds.
        btnINICIAR.Enabled = Not _instalador.TestarConexaoPadrao

    End Sub

    Private Sub frmINSTALADOR_SQL_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        _operacao = Acao.CriarBanco
        _conexao = _instalador.CarregarDadosPadroesDeConexao()
        ' Session connection, path, language and database type are set before AjustarTela and
        ' CarregarDadosPadroes translate the screen texts.
        Sessao.ConexaoBancoDeDados = New ConexaoBancoDeDados(Sessao).RetornaStringConexao(_conexao, True)
        Sessao.CaminhoApp = My.Application.Info.DirectoryPath + "\"
        Sessao.LerArquivoIdioma()
        Sessao.TipoBancoDeDados = TiposBancoDeDados.SQLServer
        ' Not connected yet: the default server is what is about to be installed.
        _consultas = New Consultas(Sessao, False)

        AjustarTela()
        CarregarDadosPadroes()

    End Sub


    Public Enum Acao
        CriarBanco
        AtualizarBanco
    End Enum

End Class
