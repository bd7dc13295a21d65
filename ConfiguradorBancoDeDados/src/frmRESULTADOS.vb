''' <summary>
''' Lista dos comandos executados e seus resultados. AdicionaLinha é chamada pelas threads que
''' executam os scripts, por isso as linhas ficam numa lista e só a tela as mostra.
''' </summary>
Public Class frmRESULTADOS

    Private _linhas As New List(Of String())

    Public Sub AdicionaLinha(ByVal comando As String, ByVal descricao As String)
        SyncLock _linhas
            _linhas.Add({comando, descricao})
        End SyncLock
        If Me.IsHandleCreated Then Me.BeginInvoke(New CallFunction(AddressOf MostraLinhas))
    End Sub

    Public Sub LimparResultados()
        SyncLock _linhas
            _linhas.Clear()
        End SyncLock
        If Me.IsHandleCreated Then Me.BeginInvoke(New CallFunction(AddressOf MostraLinhas))
    End Sub

    Private Sub MostraLinhas()
        dgvRESULTADOS.Rows.Clear()
        SyncLock _linhas
            For Each linha As String() In _linhas
                dgvRESULTADOS.Rows.Add(linha)
            Next
        End SyncLock
    End Sub

    Private Sub frmRESULTADOS_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Sessao.TraduzTela(Me)
    End Sub

    Private Sub frmRESULTADOS_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then MostraLinhas()
    End Sub

End Class
