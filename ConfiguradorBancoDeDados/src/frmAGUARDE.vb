''' <summary>
''' Janela de espera mostrada durante a atualização silenciosa (-s).
''' </summary>
Public Class frmAGUARDE

    Private Sub frmAGUARDE_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Sessao.TraduzTela(Me)
    End Sub

    Private Sub frmAGUARDE_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' A atualização segue na mesma thread; a janela é pintada antes de ela começar.
        Me.Refresh()
    End Sub

End Class
