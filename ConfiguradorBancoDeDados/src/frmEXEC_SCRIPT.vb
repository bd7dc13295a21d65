' Runs a database creation or update SQL script against the connection it is given, shows the
' target details and collects each reported statement in a results window. InformaAcao stores the
' session, operation and connection; cmdEXECUTA, from the start button or a direct call, then
' calls FazExecucao, which reads the script file and runs it on a worker thread while the UI
' thread keeps pumping events. Messages raised by the query object arrive in
' objConsultas_Mensagem, which records them and sets the error flags that FazExecucao and
' CriouBancoComSucesso read. A creation pass that reports no error chains straight into the update
' pass.
Imports Galnelia.Folha.Consultas
Imports Galnelia.Folha.ConexaoBancoDeDados
Imports System.Text
Imports Galnelia.Folha

Imports System.IO
Imports System.Threading
Imports System.ComponentModel

Public Class frmEXEC_SCRIPT
  ''' <summary>
  ''' ocorreu_erro_criacao starts True, so CriouBancoComSucesso reports failure until a run has
  ''' reset it; silencioso suppresses message boxes.
  ''' </summary>
  Private silencioso As Boolean, ocorreu_erro_criacao As Boolean = True
  Private WithEvents objConsultas As Consultas
  Dim j As New frmRESULTADOS
  Dim oper As TAcao
  Dim conexao As stuCONFIG_BANCO
  Dim CaminhoAPP As String
  Dim mSessao As Sessao

  ''' <summary>
  ''' primeira_acao_silenciosa is set during the creation pass so the chained update pass neither
  ''' clears results nor shows the success box; ocorreu_erro records any error in the current pass.
  ''' </summary>
  Dim primeira_acao_silenciosa, ocorreu_erro As Boolean

  ReadOnly Property CriouBancoComSucesso() As Boolean
    Get
      CriouBancoComSucesso = Not (ocorreu_erro_criacao)
    End Get
  End Property


  ''' <summary>
  ''' Must run before the form loads: Load uses mSessao, and the "#" prefixes set here are stripped
  ''' only by RemoveSharps in Load.
  ''' </summary>
  Public Sub InformaAcao(ByVal DLLSessao As Sessao, ByVal TipoOperacao As TAcao, ByVal DadosConexao As stuCONFIG_BANCO)
    ' The scripts folder is beside the program, in the session's application folder.
    CaminhoAPP = DLLSessao.CaminhoApp

    oper = TipoOperacao
    conexao = DadosConexao
    mSessao = DLLSessao

    ' Any type not listed is shown as Oracle, matching the Else branch that picks the Oracle
    ' script in FazExecucao.
    Select Case conexao.TipoBancoDados
      Case Galnelia.Folha.TiposBancoDeDados.SQLSERVER : lblTipo.Text = "#SQL Server"
      Case Galnelia.Folha.TiposBancoDeDados.ADONET : lblTipo.Text = "#ADO.Net"
      Case Galnelia.Folha.TiposBancoDeDados.FirebirdServer : lblTipo.Text = "#Firebird"
      Case Galnelia.Folha.TiposBancoDeDados.SQLSERVERCE : lblTipo.Text = "#SQL Server CE"
      Case Else : lblTipo.Text = "#Oracle"
    End Select

    If conexao.TipoBancoDados = TiposBancoDeDados.SQLSERVERCE Then
      lblServidor.Visible = False
    End If
    lblServidor.Text = "#" & conexao.NomeServidor
    lblUsuario.Text = "#" & conexao.Usuario
    lblNomeBanco.Text = "#" & conexao.NomeBanco

    ' The loop bounds are fixed when the loop starts, and each insert shifts the text by two
    ' characters; an 80-character text gets breaks at 34 and 68, so the second line holds 32
    ' original characters.
    If lblNomeBanco.Text.Length > 34 Then
      For l = 34 To lblNomeBanco.Text.Length - 1 Step 34
        lblNomeBanco.Text = lblNomeBanco.Text.Insert(l, vbCrLf)
      Next
    End If

    If TipoOperacao = TAcao.AtualizarBanco Then
      Me.Text = "#" & mSessao.TraduzPalavra("Atualização de Banco de Dados", False, False)
      lblTITULO.Text = "#" & mSessao.TraduzPalavra("Atualizar Banco de Dados", False, False)
    Else
      Me.Text = "#" & mSessao.TraduzPalavra("Criação de Banco de Dados", False, False)
      lblTITULO.Text = "#" & mSessao.TraduzPalavra("Criar Banco de Dados", False, False)
    End If

  End Sub

  Private Sub objConsultas_Mensagem(ByVal Comando As String, ByVal Descricao As String, ByVal Erro As Boolean) Handles objConsultas.Mensagem
    j.AdicionaLinha(Comando, Descricao)
    If Erro Then
      ocorreu_erro = True
      ' An update error counts as a failed run only when it is a connection failure; other update
      ' errors set just ocorreu_erro. Once cancel has been pressed, which disables that button,
      ' any error counts.
      If (oper = TAcao.AtualizarBanco And Descricao.ToLower.Contains(mSessao.TraduzPalavra("falha ao conectar", False, False))) Or oper = TAcao.CriarBanco Or btnCANCELAR.Enabled = False Then
        ocorreu_erro_criacao = True
        ' This runs on the script worker; the button belongs to the UI thread.
        If InvokeRequired Then Invoke(New CallFunction(Sub() btnVER_RESULTADOS.Image = My.Resources.erro)) Else btnVER_RESULTADOS.Image = My.Resources.erro
      End If
    End If
  End Sub

  Public Sub FazExecucao()
    Dim parametros(1) As String
    Dim stSql As StreamReader
    Dim atualiza As Boolean
    Dim caminho As String = ""

    ' Both flags are reset per pass; the chained pass loses nothing, since it only starts when the
    ' creation pass had no error.
    ocorreu_erro_criacao = False : ocorreu_erro = False
    btnVER_RESULTADOS.Image = My.Resources.iJUST

    ' A new query object each pass; assigning the WithEvents field moves the Mensagem handler to
    ' it.
    objConsultas = New Consultas(mSessao, False)
    objConsultas.TimeOutResposta = 300

    ' Only the outer call clears earlier results, so one list holds both passes.
    If primeira_acao_silenciosa = False Then
      j.LimparResultados()
    End If

    If oper = TAcao.CriarBanco Then
      atualiza = False
      Select Case conexao.TipoBancoDados
        Case Galnelia.Folha.TiposBancoDeDados.SQLSERVER : caminho = CaminhoAPP & "scripts\SQL Server\1 - criacao SQL SERVER.sql"
        Case Galnelia.Folha.TiposBancoDeDados.SQLSERVERCE : caminho = CaminhoAPP & "scripts\SQL Server\1 - criacao SQL SERVER.sql"
        Case Galnelia.Folha.TiposBancoDeDados.FirebirdServer : caminho = CaminhoAPP & "scripts\Firebird\1 - criacao FIREBIRD.sql"
        Case Else : caminho = CaminhoAPP & "scripts\Oracle\1 - criacao ORACLE.sql"
      End Select

      primeira_acao_silenciosa = True
    Else
      atualiza = True
      Select Case conexao.TipoBancoDados
        ' GoTo proximo only skips to the label just past the If block.
        Case Galnelia.Folha.TiposBancoDeDados.SQLSERVER : caminho = CaminhoAPP & "scripts\SQL Server\2 - atualiza SQL SERVER.sql" : GoTo proximo
        Case Galnelia.Folha.TiposBancoDeDados.SQLSERVERCE : caminho = CaminhoAPP & "scripts\SQL Server\2 - atualiza SQL SERVER.sql" : GoTo proximo
        Case Galnelia.Folha.TiposBancoDeDados.FirebirdServer : caminho = CaminhoAPP & "scripts\Firebird\2 - atualiza FIREBIRD.sql" : GoTo proximo
        Case Else : caminho = CaminhoAPP & "scripts\Oracle\2 - atualiza ORACLE.sql"
      End Select
    End If

proximo:
    ' A missing update script ends quietly with no error flag set; a missing creation script marks
    ' failure, warns unless silent and closes the form.
    If Not File.Exists(caminho) Then
      If atualiza = False Then
        ocorreu_erro_criacao = True
        If silencioso = False Then MsgBox(mSessao.TraduzPalavra("Arquivo de script não encontrado", False, False), MsgBoxStyle.Critical)
        Me.Close()
      End If
      Exit Sub
    Else
      stSql = New StreamReader(caminho, Encoding.Default)

      parametros(0) = stSql.ReadToEnd()
      ' For these two types the script gets the user name; the rest get the database name only to create it.
      If conexao.TipoBancoDados = CType(3, TiposBancoDeDados) Or conexao.TipoBancoDados = CType(2, TiposBancoDeDados) Then
        parametros(1) = conexao.Usuario
      Else
        parametros(1) = If(atualiza, "", conexao.NomeBanco)
      End If

      stSql.Close()

      ' The array travels as Object and is unpacked in executar_script.
      Dim thr As New Thread(New ParameterizedThreadStart(AddressOf executar_script))
      thr.Start(parametros)

      ' Polling every 50 ms with DoEvents keeps the form painting and the cancel button clickable,
      ' and makes FazExecucao return only after the script ends.
      Do While thr.IsAlive
        Application.DoEvents()
        Thread.Sleep(50)
      Loop

      ' A creation pass with no errors runs the update script straight away.
      ' primeira_acao_silenciosa keeps the results list from being cleared and holds the success
      ' message until the outer call, so it appears once, after both passes, and only when they
      ' did not fail.
      If oper = TAcao.CriarBanco And ocorreu_erro = False Then
        oper = TAcao.AtualizarBanco
        FazExecucao()
      End If

      ' In a creation run the inner update call sees the flag True and resets it; back in the
      ' outer call the flag is False, so the success box appears once, if nothing failed. If
      ' creation failed, no chaining happens and the Else branch just resets the flag.
      If primeira_acao_silenciosa = False And silencioso = False And Me.IniciarExecucaoAutomatica = False And ocorreu_erro_criacao = False Then
        MsgBox(mSessao.TraduzPalavra("Processo concluído com êxito", False, False), MsgBoxStyle.Information)
      Else
        primeira_acao_silenciosa = False
      End If
    End If
  End Sub

  ''' <summary>
  ''' Runs on the worker thread; element 1 may be an empty string for an update.
  ''' </summary>
  Private Sub executar_script(ByVal objeto As Object)
    Dim script As String
    Dim usuario As String

    script = CType(objeto, String())(0).ToString
    usuario = CType(objeto, String())(1).ToString

    objConsultas.ExecutaScripts(script, usuario)
  End Sub

  ''' <summary>
  ''' Disabling cancel first is what makes any later error mark the run as failed in
  ''' objConsultas_Mensagem.
  ''' </summary>
  Private Sub btnCANCELAR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCANCELAR.Click
    btnCANCELAR.Enabled = False
    btnINICIAR.Enabled = True
    objConsultas.CancelaExecucaoScript()
    btnVER_RESULTADOS.Image = My.Resources.erro

    Application.DoEvents()
  End Sub

  Private Sub btnFECHAR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFECHAR.Click
    Me.Close()
  End Sub

  Private Sub btnVER_RESULTADOS_Click(sender As Object, e As EventArgs) Handles btnVER_RESULTADOS.Click
    j.ShowDialog()
  End Sub

  ''' <summary>
  ''' Public with an optional silent flag so it can be called without the button; it blocks until
  ''' the run ends because FazExecucao waits for the worker.
  ''' </summary>
  Public Sub cmdEXECUTA(ByVal sender As System.Object, ByVal e As System.EventArgs, Optional ByVal silent As Boolean = False) Handles btnINICIAR.Click
    silencioso = silent

    btnVER_RESULTADOS.Enabled = False
    btnCANCELAR.Enabled = True
    btnINICIAR.Enabled = False

    prbPROGRESSO.Style = ProgressBarStyle.Marquee
    prbPROGRESSO.MarqueeAnimationSpeed = 50

    FazExecucao()

    prbPROGRESSO.Style = ProgressBarStyle.Blocks
    prbPROGRESSO.MarqueeAnimationSpeed = 0

    btnCANCELAR.Enabled = False
    btnVER_RESULTADOS.Enabled = True
  End Sub

  ''' <summary>
  ''' Refresh and DoEvents paint the form before the blocking run starts.
  ''' </summary>
  Private Sub frmEXEC_SCRIPT_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    Me.Refresh()

    Application.DoEvents()

    If Me.IniciarExecucaoAutomatica Then
      ' PerformClick runs the whole execution before returning, so the form closes only after the
      ' run ends, and only when it succeeded; after a failure it stays open.
      btnINICIAR.PerformClick()
      Thread.Sleep(1000)
      If CriouBancoComSucesso Then Me.Close()
    End If
  End Sub

  ''' <summary>
  ''' When True, Shown starts the run by itself and the success box is suppressed.
  ''' </summary>
  Public IniciarExecucaoAutomatica As Boolean = False

  Private Sub frmEXEC_SCRIPT_Load(sender As Object, e As EventArgs) Handles Me.Load
    mSessao.TraduzTela(Me, Nothing, False, False)

    lblTIPO_BANCO.Text = mSessao.TraduzPalavra("Tipo de Banco", False, False) & ":"
    lblSERVIDOR1.Text = mSessao.TraduzPalavra("Servidor", False, False) & ":"
    lblUSUARIO1.Text = mSessao.TraduzPalavra("Usuário", False, False) & ":"
    lblSENHA.Text = mSessao.TraduzPalavra("Nome do banco", False, False) & ":"

    RemoveSharps(Me)
  End Sub

  ''' <summary>
  ''' Recurses only into secPANEL controls, so labels inside other containers keep their "#"; the
  ''' form's own text is checked only when a Form is passed in.
  ''' </summary>
  Private Sub RemoveSharps(ByVal ctrl As Control)
    If TypeOf ctrl Is Form Then
      If ctrl.Text.StartsWith("#") Then
        ctrl.Text = ctrl.Text.Substring(1)
      End If
    End If

    Dim c As Control
    For Each c In ctrl.Controls
      If TypeOf c Is Label Then
        If c.Text.StartsWith("#") Then
          c.Text = c.Text.Substring(1)
        End If
      ElseIf TypeOf c Is Galnelia.ControlsNet.secPANEL Then
        RemoveSharps(c)
      End If
    Next
  End Sub

  Public Enum TAcao
    CriarBanco
    AtualizarBanco
  End Enum
End Class
