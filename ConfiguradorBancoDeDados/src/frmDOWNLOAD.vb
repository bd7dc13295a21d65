' Shows the progress of one file download in a window that starts the transfer when it loads,
' mirrors progress events in a bar and labels, and closes itself when the download finishes.
' Callers set the source and destination properties before showing the form, then read
' ResultadoDownload after it closes. Handlers that may run off the UI thread re-enter themselves
' through Invoke. The shared _podeFechar flag decides whether a close request is honoured or
' turned into a cancel.
Imports Galnelia.Folha
Public Class frmDOWNLOAD
    Private _sessao As New Galnelia.Folha.Sessao
    Private _resultadoDownload As Galnelia.Folha.Download.RespostaDownloadArquivo
    ''' <summary>
    ''' Stays True until the first progress event arrives; FormClosing reads it to choose between
    ''' closing and cancelling.
    ''' </summary>
    Private _podeFechar As Boolean = True
    Private WithEvents _download As New Galnelia.Folha.Download
    ''' <summary>
    ''' Enabled from construction, so the KB label refreshes every 300 ms from the progress bar's
    ''' values rather than on each progress event.
    ''' </summary>
    Private WithEvents _timerProgresso As New Timer() With {.Interval = 300, .Enabled = True}
    Private _ArquivoParaDownload As String
    Private _ArquivoDestino As String

    ''' <summary>
    ''' Nothing until TerminouTodoDownload delivers a result.
    ''' </summary>
    ReadOnly Property ResultadoDownload As Galnelia.Folha.Download.RespostaDownloadArquivo
        Get
            Return Me._resultadoDownload
        End Get
    End Property

    WriteOnly Property ArquivoParaDownload As String
        Set(ByVal value As String)
            Me._ArquivoParaDownload = value
        End Set
    End Property

    WriteOnly Property ArquivoDestino As String
        Set(ByVal value As String)
            Me._ArquivoDestino = value
        End Set
    End Property

    'Pode fechar a janela?
    'qdo esta fazendo o download N PODE
    'Pode, qdo esta cancelando o download  OU qdo terminou
    Private Sub _download_Progresso(ByVal totalBytes As Long, ByVal bytesBaixados As Long, ByVal porcentagem As Integer) Handles _download.Progresso
        ' Set before the thread check, so it is cleared on whichever thread raises the event.
        Me._podeFechar = False

        If (Me.InvokeRequired) Then
            Dim invoker As New CallFunction(Sub() Me._download_Progresso(totalBytes, bytesBaixados, porcentagem))
            Me.Invoke(invoker)
        Else
            Me.lblTITULO.Text = Me._sessao.TraduzPalavra("Baixando arquivo", False, False) & "..."
            ' The bar works in KB. For example, 2,560,000 total bytes and 1,024,000 received give
            ' Maximum 2500 and Value 1000, converted to Integer on assignment.
            Me.prbPROGRESSO.Maximum = totalBytes / 1024
            Me.prbPROGRESSO.Value = bytesBaixados / 1024
            Me.lblPorcentagem.Text = porcentagem & "%"
            Me.lblKB.Visible = True
        End If
    End Sub

    Private Sub _download_TerminouTodoDownload(ByVal resultado As Download.RespostaDownloadArquivo) Handles _download.TerminouTodoDownload
        ' Writes the KB label one last time; the tick re-enables the timer, so it is disabled
        ' again afterwards.
        Me._timerProgresso_Tick()
        ' Must come before FecharForm, otherwise FormClosing would cancel both the close and the
        ' download.
        Me._podeFechar = True
        Me._timerProgresso.Enabled = False
        Me._resultadoDownload = resultado
        Me.FecharForm()
    End Sub

    Private Sub btnCANCELAR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCANCELAR.Click
        Me._download.Cancelar()
        Me.btnCANCELAR.Enabled = False
    End Sub

    Private Sub _timerProgresso_Tick() Handles _timerProgresso.Tick
        If (Me.InvokeRequired) Then
            Dim invoker As New CallFunction(Sub() Me._timerProgresso_Tick())
            Me.Invoke(invoker)
        Else
            ' The timer is stopped while DoEvents pumps messages, so a pending tick can't re-enter
            ' this handler.
            Me._timerProgresso.Enabled = False
            Me.lblKB.Text = Me.prbPROGRESSO.Value & " de " & Me.prbPROGRESSO.Maximum & " KB"
            System.Windows.Forms.Application.DoEvents()
            Me._timerProgresso.Enabled = True
        End If
    End Sub

    Private Sub FecharForm()
        If (Me.InvokeRequired) Then
            Dim invoker As New CallFunction(Sub() Me.FecharForm())
            Me.Invoke(invoker)
        Else
            Me.Close()
        End If
    End Sub

    Private Sub frmDOWNLOAD_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If (Me._podeFechar = False) Then
            ' While a transfer is running, a close request becomes a cancel request and the window
            ' stays open.
            Me.btnCANCELAR_Click(Nothing, Nothing)
            e.Cancel = True
        ElseIf (Me._resultadoDownload = Nothing) Then
            ' Closing before the first progress event: stop the download and detach from it.
            Me._timerProgresso.Enabled = False
            Me._download.Cancelar()
            RemoveHandler Me._download.Progresso, AddressOf Me._download_Progresso
            RemoveHandler Me._download.TerminouTodoDownload, AddressOf Me._download_TerminouTodoDownload
        End If
    End Sub

    ''' <summary>
    ''' Starts the download from the values set through ArquivoParaDownload and ArquivoDestino, so
    ''' both must be assigned before the form loads; the destination is appended directly to
    ''' caminhoApp.
    ''' </summary>
    Private Sub frmDOWNLOAD_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblTITULO.Text = Me._sessao.TraduzPalavra("Conectando ao servidor", False, False) & "..."
        Me.lblKB.Text = "0 " & Me._sessao.TraduzPalavra("de", False, False) & " 0 KB"
        Me.lblPorcentagem.Text = "0%"

        Me.btnCANCELAR.Text = Me._sessao.TraduzPalavra("Cancelar", False, False)

        Me.Icon = My.Resources.download
        Me.Text = Me._sessao.TraduzPalavra("Download do Instalador", False, False)

        'INICIA DOWNload
        Me._download.IniciaDownload(Me._ArquivoParaDownload, caminhoApp & _ArquivoDestino)
    End Sub

End Class
