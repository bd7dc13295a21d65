Imports Galnelia.Folha
Imports System.IO
Imports System.Configuration

''' <summary>
''' Instalação automática do Microsoft SQL Server 2008 Express nos padrões do fabricante
''' (instância SQLExpress, usuário sa). O instalador fica na pasta do programa ou é baixado do
''' endereço da chave EnderecoInstaladorSQL do .config. A instalação só roda no Windows.
''' </summary>
Public Class InstalacaoSQL

    ''' <summary>
    ''' The program folder is checked for an installer under this name, and a downloaded installer
    ''' is given the same name as its destination, so when the file is already present the download
    ''' is skipped.
    ''' </summary>
    Private Const ARQUIVO_INSTALADOR As String = "SqlServerEx2008-setup.exe"
    ''' <summary>
    ''' This same value is passed to the installer as the sa password and used in
    ''' CarregarDadosPadroesDeConexao, so the two must stay equal for TestarConexaoPadrao to connect
    ''' after installation.
    ''' </summary>
    Private Const SENHA_SA As String = "<SENHA_SA>"

    Private _sessao As Sessao

    ''' <summary>
    ''' When erro is True the message reports a failure that ends the installation; when it is False
    ''' the message reports progress.
    ''' </summary>
    Public Event MensagemInstalador(ByVal erro As Boolean, ByVal mensagem As String)

    Public Sub New(ByVal sessao As Sessao)
        _sessao = sessao
    End Sub

    ''' <summary>
    ''' These defaults point at the instance name and SQL authentication that
    ''' ExecutarProcessoInstalacao passes to the installer: the local SQLExpress instance, the sa
    ''' login and the shared password.
    ''' </summary>
    Public Function CarregarDadosPadroesDeConexao() As ConexaoBancoDeDados.stuCONFIG_BANCO
        Dim dados As New ConexaoBancoDeDados.stuCONFIG_BANCO
        dados.TipoBancoDados = TiposBancoDeDados.SQLServer
        dados.NomeServidor = "(local)\SQLExpress"
        dados.SQLServerAutenticacaoWindows = False
        dados.Usuario = "sa"
        dados.Senha = SENHA_SA
        dados.NomeBanco = NomeBancoPadrao()
        Return dados
    End Function

    ''' <summary>Diz se a conexão padrão (sem banco definido) abre.</summary>
    Public Function TestarConexaoPadrao() As Boolean
        ' Any exception, from building the connection string or from Open, is swallowed and
        ' reported as False, so the caller cannot tell a missing server from a wrong password.
        Try
            Using con As New SqlClient.SqlConnection(New ConexaoBancoDeDados(_sessao).RetornaStringConexao(CarregarDadosPadroesDeConexao(), True))
                con.Open()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub SalvarDadosConexao(ByVal dados As ConexaoBancoDeDados.stuCONFIG_BANCO)
        ' CaminhoApp ends with "\", so the file lands as conexao_db.ini inside the program folder.
        Call New ConexaoBancoDeDados(_sessao).SalvaArquivo(dados, _sessao.CaminhoApp & "conexao_db.ini")
    End Sub

    ''' <summary>
    ''' Obtém o instalador (baixando-o se preciso) e o executa sem interação.
    ''' </summary>
    Public Function ExecutarProcessoInstalacao() As Boolean
        ' caminhoApp is the module-level folder set by IniciaSessao, which must run before this
        ' method.
        Dim instalador As String = caminhoApp & ARQUIVO_INSTALADOR

        If Not File.Exists(instalador) Then
            RaiseEvent MensagemInstalador(False, _sessao.TraduzPalavra("Baixando arquivo"))
            ' ShowDialog blocks until the download form closes. Any result other than Ok returns
            ' False before an installer is started.
            Using frm As New frmDOWNLOAD
                frm.ArquivoParaDownload = ConfigurationManager.AppSettings("EnderecoInstaladorSQL")
                frm.ArquivoDestino = ARQUIVO_INSTALADOR
                frm.ShowDialog()
                If frm.ResultadoDownload <> Download.RespostaDownloadArquivo.Ok Then
                    RaiseEvent MensagemInstalador(True, _sessao.TraduzPalavra("Falha ao baixar o instalador"))
                    Return False
                End If
            End Using
        End If

        RaiseEvent MensagemInstalador(False, _sessao.TraduzPalavra("Instalando o Microsoft SQL Server"))
        Try
            ' The switches run setup with progress but no input (/QS). They install the SQLExpress
            ' instance in SQL security mode with the sa password, run the service as NETWORK
            ' SERVICE, and make the current Windows user an administrator.
            Dim parametros As String = "/QS /ACTION=Install /FEATURES=SQL /INSTANCENAME=SQLExpress /SECURITYMODE=SQL /SAPWD=""" & SENHA_SA &
                """ /SQLSVCACCOUNT=""NT AUTHORITY\NETWORK SERVICE"" /ADDCURRENTUSERASSQLADMIN"
            ' With UseShellExecute off, the installer path is started directly as an executable.
            Using processo As Process = Process.Start(New ProcessStartInfo(instalador, parametros) With {.UseShellExecute = False})
                ' A tela continua respondendo enquanto o instalador roda.
                Do While Not processo.HasExited
                    ' Polling every 100 ms with DoEvents keeps the window painting while this
                    ' thread waits for setup to exit.
                    Application.DoEvents()
                    Threading.Thread.Sleep(100)
                Loop
                ' A nonzero exit code is a failure, and the code is appended to the message: an
                ' exit code of 1 produces the translated text followed by " (1)".
                If processo.ExitCode <> 0 Then
                    RaiseEvent MensagemInstalador(True, _sessao.TraduzPalavra("Falha na instalação do Microsoft SQL Server") & " (" & processo.ExitCode & ")")
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' Errors from Process.Start, such as a missing or blocked installer, end up here and
            ' are reported with their own message.
            RaiseEvent MensagemInstalador(True, ex.Message)
            Return False
        End Try

        RaiseEvent MensagemInstalador(False, _sessao.TraduzPalavra("Instalação concluída"))
        Return True
    End Function

End Class
