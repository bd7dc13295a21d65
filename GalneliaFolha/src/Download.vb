Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Baixa um arquivo (HTTP) ou envia um arquivo a um servidor FTP em segundo plano. O fim é
''' avisado por TerminouTodoDownload / TerminouTodoUpload, na thread de trabalho.
''' </summary>
Public Class Download

    ' Começa em 1: quem lê o resultado antes do fim do download encontra 0 ("não terminou").
    Public Enum RespostaDownloadArquivo
        Ok = 1
        Cancelado
        ArquivoInvalido
        FalhaTerminouTodos
        ''' <summary>
        ''' Returned without transferring anything when the local file already has the size the
        ''' server reports. Only the size is compared, not the content.
        ''' </summary>
        ArquivoAtualizado
    End Enum

    ''' <summary>
    ''' Unlike the download result, this enum starts at 0, so Ok has the value 0.
    ''' </summary>
    Public Enum RespostaUploadArquivo
        Ok
        Cancelado
        ArquivoInvalido
        ''' <summary>
        ''' Returned when the file does not fit and either the action is Cancelar or the file alone
        ''' is larger than the whole limit.
        ''' </summary>
        LimiteEsgotado
        FalhaApagarArquivos
        FalhaConectarFTP
        FalhaTerminouTodos
    End Enum

    Public Enum TipoAcaoLmiteEsgotado
        Apagar
        Cancelar
    End Enum

    Public Enum TipoAcaoArquivoExiste
        Sobrescrever
        Cancelar
    End Enum

    ''' <summary>
    ''' Raised on the worker thread after each block copied, for both download and upload.
    ''' </summary>
    Public Event Progresso(totalBytes As Long, bytesBaixados As Long, porcentagem As Integer)
    Public Event TerminouTodoDownload(resultado As RespostaDownloadArquivo)
    Public Event TerminouTodoUpload(resultado As RespostaUploadArquivo)

    ''' <summary>
    ''' Applied to every HTTP and FTP request when set; when it is Nothing, requests keep their
    ''' default credentials.
    ''' </summary>
    Private _credenciais As ICredentials
    Private _ultimoErro As Exception
    ''' <summary>
    ''' Set by Cancelar from another thread and read by Copiar before each block.
    ''' </summary>
    Private _cancelar As Boolean

    Public WriteOnly Property InformaCredenciais As ICredentials
        Set(value As ICredentials)
            _credenciais = value
        End Set
    End Property

    Public ReadOnly Property UltimoErro As Exception
        Get
            Return _ultimoErro
        End Get
    End Property

    Public Sub Cancelar()
        _cancelar = True
    End Sub

    Public Sub IniciaDownload(url As String, arquivoDestino As String)
        ' Reset before the thread starts, so a Cancelar left over from an earlier transfer does
        ' not stop this one.
        _cancelar = False
        _ultimoErro = Nothing
        ' The end event is raised on the worker thread, so handlers that touch the interface must
        ' switch threads themselves.
        Iniciar(Sub() RaiseEvent TerminouTodoDownload(Baixar(url, arquivoDestino)))
    End Sub

    ''' <summary>
    ''' destinoFtp é o endereço completo do arquivo remoto; limiteMB é o espaço da pasta remota.
    ''' </summary>
    Public Sub IniciaUpload(destinoFtp As String, arquivoLocal As String, limiteMB As Integer,
                            acaoLimite As TipoAcaoLmiteEsgotado, acaoArquivoExiste As TipoAcaoArquivoExiste)
        _cancelar = False
        _ultimoErro = Nothing
        Iniciar(Sub() RaiseEvent TerminouTodoUpload(Enviar(destinoFtp, arquivoLocal, limiteMB, acaoLimite, acaoArquivoExiste)))
    End Sub

    Private Sub Iniciar(trabalho As ThreadStart)
        ' A background thread does not keep the process alive; a transfer still running ends with
        ' the process.
        Dim t As New Thread(trabalho)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Function Baixar(url As String, arquivoDestino As String) As RespostaDownloadArquivo
        Dim resposta As WebResponse
        Try
            Dim req As WebRequest = WebRequest.Create(url)
            If _credenciais IsNot Nothing Then req.Credentials = _credenciais
            ' Any failure to get the response, such as a bad address, an HTTP error or no network,
            ' ends as ArquivoInvalido, with the exception kept in UltimoErro.
            resposta = req.GetResponse()
        Catch ex As Exception
            _ultimoErro = ex
            Return RespostaDownloadArquivo.ArquivoInvalido
        End Try

        Try
            Using resposta
                Dim total As Long = resposta.ContentLength
                ' ContentLength is -1 when the server does not send it, so the check runs only
                ' when the size is known. If the server reports 1048576 bytes and the local file
                ' has 1048576, no download is made.
                If total >= 0 AndAlso File.Exists(arquivoDestino) AndAlso New FileInfo(arquivoDestino).Length = total Then
                    Return RespostaDownloadArquivo.ArquivoAtualizado
                End If

                Dim completo As Boolean
                ' FileMode.Create truncates an existing file, so a previous copy is lost once the
                ' copy starts.
                Using origem As Stream = resposta.GetResponseStream(), destino As New FileStream(arquivoDestino, FileMode.Create)
                    completo = Copiar(origem, destino, total)
                End Using
                If completo Then Return RespostaDownloadArquivo.Ok

                ' A cancelled copy leaves a partial file, which is deleted here.
                File.Delete(arquivoDestino)
                Return RespostaDownloadArquivo.Cancelado
            End Using
        Catch ex As Exception
            _ultimoErro = ex
            ' An error in the middle of the copy also removes the partial file before returning.
            If File.Exists(arquivoDestino) Then File.Delete(arquivoDestino)
            Return RespostaDownloadArquivo.FalhaTerminouTodos
        End Try
    End Function

    Private Function Enviar(destinoFtp As String, arquivoLocal As String, limiteMB As Integer,
                            acaoLimite As TipoAcaoLmiteEsgotado, acaoArquivoExiste As TipoAcaoArquivoExiste) As RespostaUploadArquivo
        If Not File.Exists(arquivoLocal) Then Return RespostaUploadArquivo.ArquivoInvalido

        ' For a destination ending in "/pasta/arq.bak", pasta keeps everything up to and including
        ' the last slash and nome is "arq.bak".
        Dim pasta As String = destinoFtp.Substring(0, destinoFtp.LastIndexOf("/"c) + 1)
        Dim nome As String = destinoFtp.Substring(pasta.Length)
        ' Files that may be deleted to make room, with modification date and size. The file being
        ' replaced is not added.
        Dim remotos As New List(Of (Data As Date, Nome As String, Tamanho As Long))
        Dim usado As Long = 0

        Try
            ' Arquivos da pasta remota, com tamanho (listagem no formato Unix, o comando SIZE é recusado
            ' em modo texto) e data, exceto o que será substituído
            Dim listagem As String
            Using resposta = Pedir(pasta, WebRequestMethods.Ftp.ListDirectoryDetails), leitor As New StreamReader(resposta.GetResponseStream())
                listagem = leitor.ReadToEnd()
            End Using
            ' Only lines starting with "-" (regular files) match, so directories are skipped.
            ' Group 1 is the size field, and group 2 is the rest of the line after the three date
            ' fields, so names with spaces are kept.
            For Each arquivo As Match In Regex.Matches(listagem, "^-\S*\s+\d+\s+\S+\s+\S+\s+(\d+)\s+\S+\s+\S+\s+\S+\s(.+?)\r?$", RegexOptions.Multiline)
                Dim nomeRemoto As String = arquivo.Groups(2).Value
                ' The file with the same name is not added to usado because the upload will
                ' overwrite it. With Cancelar, the method returns before anything is deleted or
                ' sent.
                If nomeRemoto = nome Then
                    If acaoArquivoExiste = TipoAcaoArquivoExiste.Cancelar Then Return RespostaUploadArquivo.Cancelado
                Else
                    ' Each other file costs one extra request to read its modification date.
                    Using resposta = Pedir(pasta & nomeRemoto, WebRequestMethods.Ftp.GetDateTimestamp)
                        remotos.Add((resposta.LastModified, nomeRemoto, CLng(arquivo.Groups(1).Value)))
                    End Using
                    usado += CLng(arquivo.Groups(1).Value)
                End If
            Next
        Catch ex As Exception
            _ultimoErro = ex
            Return RespostaUploadArquivo.FalhaConectarFTP
        End Try

        ' The limit is in bytes; 100 MB gives 104857600.
        Dim limite As Long = CLng(limiteMB) * 1024 * 1024
        Dim tamanho As Long = New FileInfo(arquivoLocal).Length
        ' With a limit of 100 MB, 90 MB used and a 20 MB file, the total is 110 MB. The oldest
        ' files are then deleted until no more than 80 MB is in use.
        If usado + tamanho > limite Then
            ' If the file alone is larger than the limit, deleting everything would still not make
            ' room.
            If acaoLimite = TipoAcaoLmiteEsgotado.Cancelar OrElse tamanho > limite Then Return RespostaUploadArquivo.LimiteEsgotado

            ' Apaga os mais antigos até caber
            For Each remoto In remotos.OrderBy(Function(r) r.Data)
                ' Checked before each delete, so only as many of the oldest files as needed are
                ' removed.
                If usado + tamanho <= limite Then Exit For
                Try
                    Pedir(pasta & remoto.Nome, WebRequestMethods.Ftp.DeleteFile).Close()
                Catch ex As Exception
                    _ultimoErro = ex
                    Return RespostaUploadArquivo.FalhaApagarArquivos
                End Try
                ' usado drops only after a successful delete. Since tamanho is at most the limit,
                ' deleting every file always makes room.
                usado -= remoto.Tamanho
            Next
        End If

        Try
            Dim req As FtpWebRequest = Requisicao(destinoFtp, WebRequestMethods.Ftp.UploadFile)
            ' The request stream is opened before the local file. Copiar then writes into it block
            ' by block.
            Dim destino As Stream = req.GetRequestStream()
            Using origem As New FileStream(arquivoLocal, FileMode.Open, FileAccess.Read)
                If Not Copiar(origem, destino, tamanho) Then
                    req.Abort()
                    Return RespostaUploadArquivo.Cancelado
                End If
            End Using
            destino.Close()
            ' The server's final response confirms the transfer; a failure reported at this point
            ' falls into the Catch below.
            req.GetResponse().Close()
            Return RespostaUploadArquivo.Ok
        Catch ex As Exception
            _ultimoErro = ex
            Return RespostaUploadArquivo.FalhaTerminouTodos
        End Try
    End Function

    Private Function Requisicao(endereco As String, metodo As String) As FtpWebRequest
        ' DirectCast fails for addresses that are not FTP. Every caller runs inside a Try, so this
        ' ends as a failure result.
        Dim req As FtpWebRequest = DirectCast(WebRequest.Create(endereco), FtpWebRequest)
        req.Method = metodo
        If _credenciais IsNot Nothing Then req.Credentials = _credenciais
        Return req
    End Function

    Private Function Pedir(endereco As String, metodo As String) As FtpWebResponse
        Return DirectCast(Requisicao(endereco, metodo).GetResponse(), FtpWebResponse)
    End Function

    ''' <summary>
    ''' Copia avisando o progresso; False quando foi cancelado.
    ''' </summary>
    Private Function Copiar(origem As Stream, destino As Stream, total As Long) As Boolean
        Dim buffer(8191) As Byte
        Dim copiados As Long = 0
        Do
            ' Cancellation is checked before each read, so at most one more block is written after
            ' Cancelar.
            If _cancelar Then Return False
            Dim lidos As Integer = origem.Read(buffer, 0, buffer.Length)
            If lidos = 0 Then Return True
            destino.Write(buffer, 0, lidos)
            copiados += lidos
            ' When the total is unknown (0 or -1), the count so far is used as the total, so the
            ' percentage shows 100. With a known total of 16384, after 8192 bytes it is 50.
            Dim tamanho As Long = If(total > 0, total, copiados)
            RaiseEvent Progresso(tamanho, copiados, CInt(copiados * 100 \ tamanho))
        Loop
    End Function

End Class
