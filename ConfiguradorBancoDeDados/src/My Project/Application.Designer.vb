Option Strict On
Option Explicit On

Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            ' O assistente abre o frmCONFIG e se fecha, por isso o programa só termina com a última tela.
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterAllFormsClose
        End Sub

        ''' <summary>
        ''' Inicia a sessão e abre o assistente quando não há conexao_db.ini ou o primeiro argumento é
        ''' -forcasqlce ou -criacao; senão abre o frmCONFIG (que trata o -s).
        ''' </summary>
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            IniciaSessao()
            Dim argumento As String = ""
            If Me.CommandLineArgs.Count > 0 Then argumento = Me.CommandLineArgs(0).ToLower.Trim
            If Not Global.System.IO.File.Exists(caminhoApp & "conexao_db.ini") OrElse argumento = "-forcasqlce" OrElse argumento = "-criacao" Then
                Me.MainForm = Global.ConfiguradorBancoDeDados.frmASSISTENTE
            Else
                Me.MainForm = Global.ConfiguradorBancoDeDados.frmCONFIG
            End If
        End Sub
    End Class
End Namespace
