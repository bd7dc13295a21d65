' Sends one e-mail over SMTP, reading the sender, server, credentials, SSL flag and port from the
' session's configuration, and attaches files given either as paths or as memory streams. Any
' exception is logged through GravaErro and reported as a False return instead of propagating.
Imports System.Net.Mail

Public Class Emails
    ''' <summary>
    ''' Every configuration read and error log in Enviar goes through this session.
    ''' </summary>
    Private minhaSESSAO As Sessao

    Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    Function Enviar(Endereco As String, Assunto As String, Texto As String, ArquivosAnexos As Object()) As Boolean

        Dim NoErro As Boolean = False
        Dim Origem, Servidor, User, Senha As String

        ' Created up front so the Finally block can dispose a message even if a configuration read
        ' throws first.
        Dim mensagem As New System.Net.Mail.MailMessage
        Dim Smtp As SmtpClient = Nothing
        Try
            Origem = minhaSESSAO.LerConfig("Email_Endereco_Origem")
            Servidor = minhaSESSAO.LerConfig("Email_Servidor_SMTP")
            User = minhaSESSAO.LerConfig("Email_Credencial_Usuario")
            Senha = minhaSESSAO.LerConfig("Email_Credencial_Senha")

            mensagem = New System.Net.Mail.MailMessage(Origem, Endereco)
            Smtp = New SmtpClient(Servidor)

            If ArquivosAnexos IsNot Nothing Then
                Dim cont As Integer

                For cont = 0 To ArquivosAnexos.Length - 1
                    ' String items are file paths; paths that don't exist are skipped without
                    ' error.
                    If TypeOf ArquivosAnexos(cont) Is String Then
                        Dim SourceFile As String = ArquivosAnexos(cont)

                        If System.IO.File.Exists(SourceFile) Then
                            mensagem.Attachments.Add(New System.Net.Mail.Attachment(SourceFile))
                        End If
                    Else
                        ' Any other item is treated as a MemoryStream and attached with an empty
                        ' name; an item of another type throws, so nothing is sent.
                        Dim Stream As System.IO.MemoryStream = ArquivosAnexos(cont)
                        mensagem.Attachments.Add(New System.Net.Mail.Attachment(Stream, String.Empty))
                    End If
                Next
            End If

            mensagem.Subject = Assunto
            mensagem.Body = Texto

            ' The comparison is case-sensitive, so only the exact text "True" enables SSL.
            Smtp.EnableSsl = minhaSESSAO.LerConfig("Email_Usar_SSL").Equals("True")

            Dim Porta As String = minhaSESSAO.LerConfig("Email_Porta_SMTP")
            Dim PortaNumerica As Integer = 0

            ' An empty or non-numeric port keeps the client's default port; "587" sets 587, while
            ' "abc" is ignored.
            If Porta <> "" AndAlso Integer.TryParse(Porta, PortaNumerica) Then
                Smtp.Port = PortaNumerica
            End If

            Smtp.Credentials = New System.Net.NetworkCredential(User, Senha)
            Smtp.Send(mensagem)
        Catch ex As System.Exception
            modPUBLICO.GravaErro(minhaSESSAO, ex)
            NoErro = True
        Finally
            ' Disposing the attachments releases open file handles and streams.
            mensagem.Attachments.Dispose()
            mensagem.Dispose()
            If Smtp IsNot Nothing Then Smtp.Dispose()

            mensagem = Nothing
        End Try

        ' True only when Send completed without an exception.
        Return (NoErro = False)
    End Function

End Class
