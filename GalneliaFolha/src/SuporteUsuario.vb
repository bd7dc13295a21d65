' Decides when to show a support notice and opens the support page in the default browser, passing
' the main company's CNPJ and the system code in one query parameter. DeveExibirAvisoSuporte reads
' session config: the notice is suppressed once "UsuarioObteveSuporte" reads "True", and otherwise
' appears 30 days after the stored registration date. ObterSuporte builds the parameter through
' ObterParametrosUrlCriptografados, which Base64-encodes the text, and then URL-escapes it.
Imports System.Text

Public Class SuporteUsuario
    Dim _sessao As Sessao

    Public Sub New(sessao As Sessao)
        _sessao = sessao
    End Sub

    Public Function DeveExibirAvisoSuporte() As Boolean
        If _sessao.LerConfig("UsuarioObteveSuporte").Equals("True") Then
            Return False
        Else
            Dim dataRegistroSistema = _sessao.LerConfig("DataRegistroSistema")

            ' A registered system with no valid date gets today's date saved, but the local
            ' variable keeps the old value, so the 30-day test below fails on this call.
            If _sessao.EhSistemaRegistrado AndAlso Not IsDate(dataRegistroSistema) Then
                _sessao.SalvarConfig("DataRegistroSistema", DateTime.Now.ToShortDateString)
            End If

            ' Days counts whole days, so a date 30 days back gives 30 and True, while 29 gives
            ' False.
            If IsDate(dataRegistroSistema) AndAlso DateTime.Now.Subtract(CDate(dataRegistroSistema)).Days >= 30 Then
                Return True
            End If

            Return False
        End If
    End Function

    Public Sub ObterSuporte()
        Dim sb As StringBuilder = New StringBuilder

        sb.Append("https://www.fornecedor.example/como-obter-suporte")
        sb.Append("?")
        sb.Append("revenda=")
        ' Base64 output can contain '+', '/' and '=', which EscapeDataString turns into percent
        ' escapes.
        sb.Append(System.Uri.EscapeDataString(ObterParametrosUrlCriptografados()))

        System.Diagnostics.Process.Start(sb.ToString)
    End Sub

    Private Function ObterParametrosUrlCriptografados() As String
        Dim CNPJEmpresaPrincipal = ObterCnpjEmpresaPrincipal()
        Dim CodigoSistema = RetornarCodigoSistema()

        Dim sb As StringBuilder = New StringBuilder
        sb.Append("EmpresaCNPJ=")
        sb.Append(CNPJEmpresaPrincipal)
        sb.Append(",CodigoSistema=")
        sb.Append(CodigoSistema)

        Return ConverterParaBase64(sb.ToString)
    End Function

    Private Function ObterCnpjEmpresaPrincipal() As String
        Dim cnpj As String = String.Empty

        ' The row with the lowest id counts as the main company; with no rows the parameter
        ' becomes "EmpresaCNPJ=,CodigoSistema=...".
        Using dt = New Consultas(_sessao).RetornaTabela("select cnpj from empresas order by id", 1, False)
            If dt.Rows.Count > 0 Then
                cnpj = Somente_Numeros(dt.Rows(0)(0))
            End If
        End Using

        Return cnpj
    End Function

    Private Function ConverterParaBase64(ByVal dados As String) As String
        Dim base64Result As String = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes((dados)))
        Return base64Result
    End Function

End Class
