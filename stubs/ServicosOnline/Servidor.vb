' Stand-in for the vendor's online services (ws_so): answers from its data file and records what it receives.
Imports System.IO
Imports System.Net
Imports System.Text

Module Servidor
    Private ArquivoDados As String

    ' Uso: ServicosOnline.exe [dados.xml]. Escuta http :80 e https :443 (certificado em ~/.config/.mono/httplistener/443.cer e .pvk).
    ' O que recebe vai para recebidos.txt, ao lado do arquivo de dados, que é relido a cada pedido.
    Sub Main(args As String())
        ArquivoDados = Path.GetFullPath(If(args.Length > 0, args(0), "dados.xml"))
        Dim ouvinte As New HttpListener
        ouvinte.Prefixes.Add("http://*:80/")
        ouvinte.Prefixes.Add("https://*:443/")
        ouvinte.Start()
        Console.WriteLine("ServicosOnline: " & ArquivoDados)
        Do
            Dim ctx As HttpListenerContext = ouvinte.GetContext()
            Try
                Dim corpo As Byte() = Atender(ctx.Request, ctx.Response)
                ctx.Response.OutputStream.Write(corpo, 0, corpo.Length)
            Catch ex As Exception
                ctx.Response.StatusCode = 500
                Console.WriteLine(ex.ToString)
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Atender(req As HttpListenerRequest, resp As HttpListenerResponse) As Byte()
        Dim q = req.QueryString
        Dim corpo As String = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd()
        Dim pasta As String = Path.GetDirectoryName(ArquivoDados)
        File.AppendAllText(Path.Combine(pasta, "recebidos.txt"), Now.ToString("s") & vbTab & req.Url.AbsolutePath & vbTab & WebUtility.UrlDecode(req.Url.Query) & vbTab & WebUtility.UrlDecode(corpo) & vbLf)

        Dim dados As XElement = XElement.Load(ArquivoDados)
        Dim desloc As Integer = CInt(If(dados.@deslocamento_chave, "43"))
        Dim cnpj As String = Digitos(q("EmpresaCNPJ"))
        Dim contrato As XElement = dados.<contrato>.FirstOrDefault(Function(c) Digitos(c.@cnpj) = cnpj)
        Dim chave As String = Codifica(q("Chave"), desloc)
        ' 0 = contrato em dia, 1 = validade excedida, 2 = empresa não encontrada
        Dim situacao As String = If(contrato Is Nothing, "2", If(CDate(contrato.@validade) < Today, "1", "0"))
        Dim resposta As String

        Select Case req.Url.AbsolutePath.ToLower
            Case "/ws_so/verificapropaganda.aspx"
                Dim lista = dados.<propaganda>.Select(Function(p) String.Join("}", p.@id, p.@tela, p.@texto, p.@cor, p.@imagem, p.@link))
                resposta = If(lista.Any, String.Join("{", lista), "(SemPropaganda)")
            Case "/ws_so/verificaatualizacaoautomatica.aspx"
                resposta = chave & "|" & situacao
                If situacao = "0" Then
                    Dim v As XElement = dados.<versao>.First
                    resposta &= "|" & contrato.@servico & "|" & v.@numero & "|" & req.Url.GetLeftPart(UriPartial.Authority) & "/ws_so/arquivos/" & Uri.EscapeDataString(v.@arquivo)
                End If
            Case "/ws_so/verificabackupremoto.aspx"
                resposta = chave & "|" & situacao
                If situacao = "0" Then
                    resposta &= "|" & String.Join("|", contrato.@servico, contrato.@mbytes, contrato.@ftp, contrato.@usuario, Codifica(contrato.@senha, desloc), contrato.@pasta)
                End If
            Case "/ws_so/gravaservicolog.aspx"
                resposta = chave
            Case "/ws_so/verificadesregistro.aspx"
                resposta = If(dados.<desregistro>.Any(Function(d) Digitos(d.@cnpj) = cnpj), "1", "0")
            Case "/ws_so/gravapropagandaclick.aspx", "/ws_so/gravadc.aspx"
                resposta = "0"
            Case "/como-obter-suporte"
                resposta = "<html><body>" & WebUtility.HtmlEncode(Encoding.Default.GetString(Convert.FromBase64String(q("revenda")))) & "</body></html>"
            Case Else
                Dim arquivo As String = Path.Combine(pasta, "arquivos", Path.GetFileName(req.Url.AbsolutePath))
                If req.Url.AbsolutePath.StartsWith("/ws_so/arquivos/") AndAlso File.Exists(arquivo) Then Return File.ReadAllBytes(arquivo)
                resp.StatusCode = 404
                resposta = ""
        End Select
        resp.ContentType = "text/plain; charset=utf-8"
        Return Encoding.UTF8.GetBytes(resposta)
    End Function

    Private Function Digitos(texto As String) As String
        Return New String((If(texto, "")).Where(AddressOf Char.IsDigit).ToArray)
    End Function

    ' Cada caractere vira 3 dígitos (código + deslocamento); o cliente desfaz com 43.
    Private Function Codifica(texto As String, desloc As Integer) As String
        Return String.Concat((If(texto, "")).Select(Function(c) (AscW(c) + desloc).ToString("000")))
    End Function
End Module
