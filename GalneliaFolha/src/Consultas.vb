Imports Galnelia.DBA
Imports System.Text

''' <summary>
''' Wraps an IDBConnection created by Cria_Database for the current session. Query, parameter,
''' value-formatting and script calls are passed straight through. The connection's Mensagem and
''' RecebeTabela events are raised again as this class's own events. ImportarBancoDeDados is the
''' only method with its own logic: it builds and runs a SQL Server RESTORE from a backup file and
''' reports errors through Mensagem instead of throwing.
''' </summary>
Public Class Consultas

#Region "Declaração Objetos"

    ''' <summary>
    ''' WithEvents lets the Handles clauses at the end of the class forward this connection's
    ''' events.
    ''' </summary>
    Private WithEvents xDB As IDBConnection


#End Region

#Region "Eventos Publicos"

    Public Event Mensagem(ByVal Comando As String, ByVal Descricao As String, ByVal Erro As Boolean)
    Public Event RecebeTabela(ByVal xDT As DataTable)


#End Region

#Region "Tempo maximo de espera de resposta"
    ''' <summary>
    ''' Reads and writes go straight to the connection; this class holds no copy of the value.
    ''' </summary>
    Public Property TimeOutResposta As Integer
        Get
            Return xDB.TimeOutResposta
        End Get
        Set(value As Integer)
            xDB.TimeOutResposta = value
        End Set
    End Property
#End Region

#Region "Construtores"

    Public Sub New(ByRef SessaoAtual As Sessao)
        xDB = Cria_Database(SessaoAtual)
    End Sub

    ''' <summary>
    ''' Passes on whether the connection should be opened as soon as it is created.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao, ByVal AbrirConexaoAoCriar As Boolean)
        xDB = Cria_Database(SessaoAtual, AbrirConexaoAoCriar)
    End Sub

#End Region


    ''' <summary>
    ''' The Catch only rethrows, keeping the stack trace, so errors reach the caller unchanged.
    ''' </summary>
    Public Function RetornaTabela(ByVal comandoSQL As String, Optional ByVal TopRegs As Integer = 0, Optional ByVal SinalMaisNUmero As Boolean = False) As DataTable
        Try
            Return xDB.RetornaTabela(comandoSQL, TopRegs, SinalMaisNUmero)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function DataSQL(ByVal data As Date) As String
        Return xDB.DataSQL(data)
    End Function

    Public Function ValorSQL(ByVal valor As String) As String
        Return xDB.ValorSQL(valor)
    End Function

    Public Function BooleanSQL(ByVal valor As Boolean) As String
        Return xDB.BooleanSQL(valor)
    End Function

    Public Function TemRegistros(ByVal comandoSQL As String, Optional ByVal TopRegs As Integer = 0) As Boolean
        Try
            Return xDB.TemRegistros(comandoSQL, TopRegs)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Any exception from the check is swallowed, and the result is then False, the Boolean
    ''' default.
    ''' </summary>
    Public Function TestaAntiSQLInjection(ByVal texto As String) As Boolean
        Dim Retorno As Boolean

        Try
            Retorno = xDB.AntiSQLIn(texto)
        Catch ex As Exception
        End Try

        Return Retorno
    End Function

    Public Sub PreparaSelectComando(ByVal xSQL As String, Optional ByVal TopRegs As Integer = 0)
        xDB.PreparaSelectComando(xSQL, TopRegs)
    End Sub

    Public Sub Insere_Parametro(ByVal xNOME_CAMPO As String, ByVal xVALOR As Object, ByVal xTipoCampo As TiposCampos)
        xDB.Insere_Parametro(xNOME_CAMPO, xVALOR, xTipoCampo)
    End Sub


    Public Function RetornaSelectComando() As DataTable
        Return xDB.RetornaSelectComando()
    End Function

    Public Sub CancelaExecucaoScript()
        xDB.CancelaExecucaoScript()
    End Sub

    Public Sub ExecutaScripts(ByVal Comandos As String, Optional ByVal NomeBancoCriacao As String = "")
        xDB.ExecutaScript(Comandos, NomeBancoCriacao)
    End Sub

    ''' <summary>
    ''' Runs three steps: reads the backup's logical file name, takes the folder of the current
    ''' database's first file, then restores into that folder under nomeBanco, optionally replacing
    ''' an existing database.
    ''' </summary>
    Public Sub ImportarBancoDeDados(ByVal caminhoBanco As String, ByVal nomeBanco As String, ByVal sobreporDadosAtuais As Boolean)
        Dim comando As New StringBuilder

        Try
            comando.Append("RESTORE FILELISTONLY FROM DISK = '")
            ' Single quotes are doubled so the path stays inside the T-SQL string literal.
            comando.Append(caminhoBanco.Replace("'", "''"))
            comando.Append("'")

            Dim nomeCampoArquivo As String, caminhoArquivoMdf As String

            Using TBL As DataTable = xDB.RetornaTabela(comando.ToString(), 0)
                ' Only the first row's LogicalName is used; the log file's logical name is taken
                ' as this name plus _log.
                nomeCampoArquivo = TBL.Rows(0)("LogicalName").ToString()
            End Using

            comando.Clear()
            comando.Append("SELECT filename FROM SYSFILES")

            Using TBL As DataTable = xDB.RetornaTabela(comando.ToString(), 0)
                caminhoArquivoMdf = TBL.Rows(0)("filename").ToString()
            End Using

            ' Drops the last ten characters to keep the folder, e.g. C:\Data\master.mdf becomes
            ' C:\Data\.
            caminhoArquivoMdf = caminhoArquivoMdf.Substring(0, caminhoArquivoMdf.Length - 10)
            comando.Clear()

            comando.Append("RESTORE DATABASE ")
            ' Bracketed identifier with any ] doubled, so the name cannot close the brackets
            ' early.
            comando.Append("[" & nomeBanco.Replace("]", "]]") & "]")
            comando.Append(" FROM DISK = '")
            comando.Append(caminhoBanco.Replace("'", "''"))
            comando.Append("' WITH MOVE '")
            comando.Append(nomeCampoArquivo.Replace("'", "''"))
            comando.Append("' TO '")
            comando.Append(caminhoArquivoMdf.Replace("'", "''"))
            comando.Append(nomeBanco.Replace("'", "''"))
            comando.Append(".mdf', MOVE '")
            comando.Append(nomeCampoArquivo.Replace("'", "''"))
            comando.Append("_log' TO '")
            comando.Append(caminhoArquivoMdf.Replace("'", "''"))
            comando.Append(nomeBanco.Replace("'", "''"))
            comando.Append("_log.mdf' ")
            ' REPLACE lets the restore overwrite an existing database of the same name.
            comando.Append(If(sobreporDadosAtuais, ", REPLACE", ""))

            xDB.ExecutarComando(comando.ToString())

        Catch ex As Exception
            ' The message carries the command text as far as it was built when the error happened.
            RaiseEvent Mensagem(comando.ToString(), ex.Message, True)
        End Try
    End Sub

    Private Sub xDB_Mensagem(ByVal Comando As String, ByVal Descricao As String, ByVal Erro As Boolean) Handles xDB.Mensagem
        RaiseEvent Mensagem(Comando, Descricao, Erro)
    End Sub

    Private Sub xDB_RecebeTabela(ByVal xDT As DataTable) Handles xDB.RecebeTabela
        RaiseEvent RecebeTabela(xDT)
    End Sub

    Public Sub LimparPoolDeConexoes()
        xDB.LimparPoolDeConexoes()
    End Sub

End Class
