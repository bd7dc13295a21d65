Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Galnelia.Folha
Imports Xunit

Public Class DownloadTests
    Implements IDisposable

    ''' <summary>
    ''' xunit makes a new instance per test, so each test gets its own folder, which Dispose
    ''' removes.
    ''' </summary>
    Private ReadOnly _pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "download_" & Guid.NewGuid().ToString("N"))).FullName
    Private _http As HttpListener
    Private _ftp As Process

    Private Shared Function PortaLivre() As Integer
        ' Port 0 lets the OS pick a free port; the listener is stopped so the caller can bind it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        PortaLivre = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ' /arq: 100 KB; /lento: blocos sem fim até o cliente desistir; o resto: 404.
    Private Function ServidorHttp() As String
        Dim endereco As String = "http://127.0.0.1:" & PortaLivre() & "/"
        _http = New HttpListener
        _http.Prefixes.Add(endereco)
        _http.Start()
        ' The accept loop runs in the background. GetContext throws once Dispose closes the
        ' listener, which ends the loop.
        Task.Run(Sub()
                     Do
                         Dim c As HttpListenerContext
                         Try
                             c = _http.GetContext()
                         Catch
                             Exit Do
                         End Try
                         ' Each request runs on its own task so the endless /lento reply does not
                         ' block others.
                         Task.Run(Sub()
                                      Try
                                          If c.Request.Url.AbsolutePath = "/arq" Then
                                              ' An upper bound of 102399 gives 102400 zero bytes,
                                              ' the 100 KB the download tests expect.
                                              Dim dados(102399) As Byte
                                              c.Response.ContentLength64 = dados.Length
                                              c.Response.OutputStream.Write(dados, 0, dados.Length)
                                          ElseIf c.Request.Url.AbsolutePath = "/lento" Then
                                              ' Announces 100,000,000 bytes but writes at most
                                              ' 10000 × 8192 = 81,920,000, one block every 10 ms.
                                              ' When the client gives up, Write throws and the
                                              ' Catch drops it.
                                              c.Response.ContentLength64 = 100000000
                                              For i As Integer = 1 To 10000
                                                  c.Response.OutputStream.Write(New Byte(8191) {}, 0, 8192)
                                                  c.Response.OutputStream.Flush()
                                                  Threading.Thread.Sleep(10)
                                              Next
                                          Else
                                              c.Response.StatusCode = 404
                                          End If
                                          c.Response.Close()
                                      Catch
                                      End Try
                                  End Sub)
                     Loop
                 End Sub)
        Return endereco
    End Function

    Private Function ServidorFtp() As String
        Dim porta As Integer = PortaLivre()
        ' pyftpdlib serves _pasta with write access for user u, password s. stderr is read
        ' asynchronously so its log cannot fill the pipe and stall the server.
        _ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {porta} -w -d {_pasta} -u u -P s") With {.UseShellExecute = False, .RedirectStandardError = True})
        _ftp.BeginErrorReadLine()
        ' Waits up to 50 × 100 ms, about five seconds, for the server to accept a TCP connection.
        For i As Integer = 1 To 50
            Try
                Using New TcpClient("127.0.0.1", porta)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
        Directory.CreateDirectory(Path.Combine(_pasta, "empresa"))
        Return "ftp://127.0.0.1:" & porta & "/empresa/"
    End Function

    Private Shared Function Baixar(d As Download, url As String, destino As String) As Download.RespostaDownloadArquivo
        Dim fim As New TaskCompletionSource(Of Download.RespostaDownloadArquivo)
        ' TrySetResult ignores the event if it fires again; the test fails if nothing arrives
        ' within 30 seconds.
        AddHandler d.TerminouTodoDownload, Sub(r) fim.TrySetResult(r)
        d.IniciaDownload(url, destino)
        Assert.True(fim.Task.Wait(30000))
        Return fim.Task.Result
    End Function

    Private Shared Function Enviar(destino As String, local As String, limiteMB As Integer,
                                   limite As Download.TipoAcaoLmiteEsgotado, existe As Download.TipoAcaoArquivoExiste) As Download.RespostaUploadArquivo
        ' These credentials match the FTP server's user and password.
        Dim d As New Download With {.InformaCredenciais = New NetworkCredential("u", "s")}
        Dim fim As New TaskCompletionSource(Of Download.RespostaUploadArquivo)
        AddHandler d.TerminouTodoUpload, Sub(r) fim.TrySetResult(r)
        d.IniciaUpload(destino, local, limiteMB, limite, existe)
        Assert.True(fim.Task.Wait(30000))
        ' Results from FalhaApagarArquivos upward count as failures that must leave UltimoErro
        ' set, so this check relies on the enum order.
        If fim.Task.Result >= Download.RespostaUploadArquivo.FalhaApagarArquivos Then Assert.NotNull(d.UltimoErro)
        Return fim.Task.Result
    End Function

    ''' <summary>
    ''' Writes kb × 1024 bytes of value 7. A given date sets the modification time, which the upload
    ''' test relies on to pick the oldest file.
    ''' </summary>
    Private Function CriaArquivo(nome As String, kb As Integer, Optional data As Date = Nothing) As String
        Dim caminho As String = Path.Combine(_pasta, nome)
        File.WriteAllBytes(caminho, Enumerable.Repeat(CByte(7), kb * 1024).ToArray())
        If data <> Nothing Then File.SetLastWriteTimeUtc(caminho, data)
        Return caminho
    End Function

    <Fact>
    Public Sub DownloadHttpComProgresso()
        Dim servidor As String = ServidorHttp()
        Dim destino As String = Path.Combine(_pasta, "at.exe")
        Dim d As New Download
        Dim ultimo As Long() = Nothing
        ' Keeps only the last (total, downloaded, percent) triple reported.
        AddHandler d.Progresso, Sub(total, baixados, pct) ultimo = {total, baixados, pct}

        Assert.Equal(Download.RespostaDownloadArquivo.Ok, Baixar(d, servidor & "arq", destino))
        Assert.Equal(102400L, New FileInfo(destino).Length)
        Assert.Equal({102400L, 102400L, 100L}, ultimo)
        ' O mesmo arquivo já baixado não é baixado de novo.
        Assert.Equal(Download.RespostaDownloadArquivo.ArquivoAtualizado, Baixar(New Download, servidor & "arq", destino))
        ' Requires Ok to have a nonzero value.
        Assert.NotEqual(0, CInt(Download.RespostaDownloadArquivo.Ok))
    End Sub

    <Fact>
    Public Sub DownloadCanceladoOuInexistente()
        Dim servidor As String = ServidorHttp()
        Dim destino As String = Path.Combine(_pasta, "parcial.exe")
        Dim d As New Download
        ' Cancels on the first progress event; the partial file must be removed.
        AddHandler d.Progresso, Sub(total, baixados, pct) d.Cancelar()
        Assert.Equal(Download.RespostaDownloadArquivo.Cancelado, Baixar(d, servidor & "lento", destino))
        Assert.False(File.Exists(destino))

        Dim falha As New Download
        ' The path has no handler, so the server answers 404, which is reported as ArquivoInvalido
        ' with a WebException.
        Assert.Equal(Download.RespostaDownloadArquivo.ArquivoInvalido, Baixar(falha, servidor & "nada", destino))
        Assert.IsType(Of WebException)(falha.UltimoErro)
    End Sub

    <Fact>
    Public Sub UploadFtpApagaOsMaisAntigosQuandoFaltaEspaco()
        Dim remoto As String = ServidorFtp()
        CriaArquivo("empresa/velho.fbk", 600, New Date(2020, 1, 1))
        CriaArquivo("empresa/recente.fbk", 300, New Date(2025, 1, 1))
        Dim local As String = CriaArquivo("backup.fbk", 500)

        ' The limit is 1 MB = 1024 KB. The 600 + 300 KB already there plus the 500 KB file make
        ' 1400 KB; deleting the oldest file, velho from 2020, leaves 800 KB, so recente stays.
        Assert.Equal(Download.RespostaUploadArquivo.Ok, Enviar(remoto & "backup.fbk", local, 1,
            Download.TipoAcaoLmiteEsgotado.Apagar, Download.TipoAcaoArquivoExiste.Cancelar))
        Assert.Equal({"backup.fbk", "recente.fbk"}, Directory.GetFiles(Path.Combine(_pasta, "empresa")).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        Assert.Equal(File.ReadAllBytes(local), File.ReadAllBytes(Path.Combine(_pasta, "empresa", "backup.fbk")))
    End Sub

    <Fact>
    Public Sub UploadRecusadoSemArquivoSemEspacoOuSemServidor()
        Dim cancelar = Download.TipoAcaoLmiteEsgotado.Cancelar
        ' A missing local file gives ArquivoInvalido; a free port with nothing listening gives
        ' FalhaConectarFTP.
        Assert.Equal(Download.RespostaUploadArquivo.ArquivoInvalido, Enviar("ftp://127.0.0.1/x.fbk", Path.Combine(_pasta, "nao_existe.fbk"), 10, cancelar, Download.TipoAcaoArquivoExiste.Sobrescrever))
        Dim local As String = CriaArquivo("backup.fbk", 500)
        Assert.Equal(Download.RespostaUploadArquivo.FalhaConectarFTP, Enviar("ftp://127.0.0.1:" & PortaLivre() & "/x.fbk", local, 10, cancelar, Download.TipoAcaoArquivoExiste.Sobrescrever))

        Dim remoto As String = ServidorFtp()
        CriaArquivo("empresa/antigo.fbk", 600)
        ' The 600 KB already there plus 500 KB exceeds 1024 KB. With Cancelar nothing is deleted
        ' and the upload is refused.
        Assert.Equal(Download.RespostaUploadArquivo.LimiteEsgotado, Enviar(remoto & "backup.fbk", local, 1, cancelar, Download.TipoAcaoArquivoExiste.Sobrescrever))
        CriaArquivo("empresa/backup.fbk", 1)
        ' The limit is now 10 MB, so only the existing 1 KB backup.fbk stops the upload; the
        ' asserts below show both remote files untouched.
        Assert.Equal(Download.RespostaUploadArquivo.Cancelado, Enviar(remoto & "backup.fbk", local, 10, cancelar, Download.TipoAcaoArquivoExiste.Cancelar))
        Assert.Equal(2, Directory.GetFiles(Path.Combine(_pasta, "empresa")).Length)
        Assert.Equal(1024L, New FileInfo(Path.Combine(_pasta, "empresa", "backup.fbk")).Length)
    End Sub

    ''' <summary>
    ''' Closing the listener ends the accept loop; the FTP process is killed before its folder is
    ''' deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _http IsNot Nothing Then _http.Close()
        If _ftp IsNot Nothing Then _ftp.Kill()
        Directory.Delete(_pasta, True)
    End Sub

End Class
