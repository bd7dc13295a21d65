Imports System.IO
Imports System.Threading

''' <summary>
''' O substituto dos serviços online (stubs/ServicosOnline) rodando nas portas 80/443 com uma cópia
''' própria de dados.xml, que cada teste muda e grava.
''' </summary>
Public Class Substituto
    Implements IDisposable

    ''' <summary>
    ''' Test binaries folder, source of the pristine dados.xml and arquivos copied into each
    ''' instance's Pasta.
    ''' </summary>
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory & "/"
    Public ReadOnly Pasta As String = ServicoDeTeste.NovaPasta() & "/"
    Public Dados As XElement
    Private _processo As Process

    Public Sub New()
        ' A listener already on port 80 would satisfy Iniciar's wait even though this stub is not
        ' running.
        If Escutando() Then Throw New InvalidOperationException("A porta 80 já está em uso: pare o substituto iniciado por iniciar.sh --servidor.")
        Directory.CreateDirectory(Pasta & "arquivos")
        For Each arquivo In Directory.GetFiles(Bin & "arquivos")
            File.Copy(arquivo, Pasta & "arquivos/" & Path.GetFileName(arquivo))
        Next
        Iniciar()
    End Sub

    ''' <summary>Volta aos dados de stubs/ServicosOnline/dados.xml.</summary>
    Public Sub Redefinir()
        ' Discards any in-memory changes to Dados, rewrites the instance copy and deletes
        ' recebidos.txt.
        Dados = XElement.Load(Bin & "dados.xml")
        Gravar()
        File.Delete(Pasta & "recebidos.txt")
    End Sub

    ''' <summary>
    ''' Tests edit Dados in memory; the file passed to the stub changes only on this save.
    ''' </summary>
    Public Sub Gravar()
        Dados.Save(Pasta & "dados.xml")
    End Sub

    Public ReadOnly Property Contrato As XElement
        Get
            Return Dados.<contrato>.First
        End Get
    End Property

    Public Function Recebidos() As String
        ' Returns an empty string when recebidos.txt does not exist, for example right after
        ' Redefinir.
        Return If(File.Exists(Pasta & "recebidos.txt"), File.ReadAllText(Pasta & "recebidos.txt"), "")
    End Function

    Public Sub Iniciar()
        Redefinir()
        ' The stub runs under mono, with this instance's dados.xml as its argument.
        _processo = Process.Start(New ProcessStartInfo("mono", """" & Bin & "ServicosOnline.exe"" """ & Pasta & "dados.xml""") With {.UseShellExecute = False})
        ' Polls port 80 up to 100 times at 100 ms (about ten seconds); a timeout returns without
        ' an error.
        For i = 1 To 100
            If Escutando() Then Exit Sub
            Thread.Sleep(100)
        Next
    End Sub

    Public Sub Parar()
        _processo.Kill()
        _processo.WaitForExit()
    End Sub

    Private Function Escutando() As Boolean
        Try
            ' Any accepted connection counts as listening; only a SocketException means not
            ' listening.
            Using New Net.Sockets.TcpClient("127.0.0.1", 80)
            End Using
            Return True
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Parar()
    End Sub
End Class
