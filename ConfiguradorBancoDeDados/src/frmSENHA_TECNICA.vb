Imports Galnelia.Folha

''' <summary>
''' Pede a senha técnica que libera as consultas SQL. A regra fica em Usuarios.VerificaSenha.
''' </summary>
Public Class frmSENHA_TECNICA

    ''' <summary>
    ''' This stays False until VerificaSenha succeeds; the caller reads it after the dialog closes.
    ''' </summary>
    Private _loginSucceeded As Boolean

    ReadOnly Property LoginSucceeded() As Boolean
        Get
            Return _loginSucceeded
        End Get
    End Property

    Private Sub frmSENHA_TECNICA_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Sessao.TraduzTela(Me)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' A database exception shows the connection message and leaves the form open with this
            ' flag unchanged.
            _loginSucceeded = New Usuarios(Sessao).VerificaSenha(0, Usuarios.TipoSenha.Tecnica, txtSENHA.Text)
        Catch ex As Exception
            MsgBox(Sessao.TraduzPalavra("Falha ao conectar com o banco de dados"), MsgBoxStyle.Critical)
            Exit Sub
        End Try

        If _loginSucceeded Then
            ' The form closes only on success; a wrong password clears the box and returns focus
            ' to it for another try.
            Me.Close()
        Else
            MsgBox(Sessao.TraduzPalavra("Senha incorreta"), MsgBoxStyle.Critical)
            txtSENHA.Text = ""
            txtSENHA.Focus()
        End If
    End Sub

End Class
