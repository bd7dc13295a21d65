Imports FirebirdSql.Data.FirebirdClient

Public Class clsFIREBIRD
    Inherits clsBASE_DBA

    Public Sub New(ByVal ConnectionString As String, Optional ByVal AbrirConexao As Boolean = False)
        MyBase.New(CaminhoNoServidor(ConnectionString), AbrirConexao)
    End Sub

    ' Os programas montam o caminho do banco com "\" (pasta do programa); num cliente Unix ele vai
    ' ao servidor com "/".
    Private Shared Function CaminhoNoServidor(ByVal ConnectionString As String) As String
        If IO.Path.DirectorySeparatorChar = "\"c Then Return ConnectionString
        Dim csb As New FbConnectionStringBuilder(ConnectionString)
        csb.Database = csb.Database.Replace("\"c, "/"c)
        Return csb.ToString()
    End Function

    Protected Overrides Function CriaConexao() As DbConnection
        Return New FbConnection(ConnectionString)
    End Function

    Protected Overrides Function CriaAdaptador() As DbDataAdapter
        Return New FbDataAdapter()
    End Function

    Public Overrides Sub LimparPoolDeConexoes()
        FbConnection.ClearAllPools()
    End Sub

    Protected Overrides Function FuncoesSQL() As Dictionary(Of String, String)
        Return Mapa("ucase", "UPPER(", "len", "CHAR_LENGTH(", "day", "EXTRACT(DAY FROM ", "month", "EXTRACT(MONTH FROM ")
    End Function

    Protected Overrides Function LimitaRegistros(ByVal ComandoSQL As String, ByVal TopRegs As Integer) As String
        Return New Regex("^\s*select\s+", RegexOptions.IgnoreCase).Replace(ComandoSQL, "$0FIRST " & TopRegs & " ", 1)
    End Function

    ' O cliente .NET corta um Decimal na escala da coluna NUMERIC (95,9395 grava 95,93); convertido
    ' no servidor ele é arredondado (95,94), como nos outros motores.
    Protected Overrides Function MarcaDecimal(ByVal Marca As String) As String
        Return "CAST(" & Marca & " AS DOUBLE PRECISION)"
    End Function

    ' As colunas lógicas do Firebird 3 são BOOLEAN.
    Public Overrides Function BooleanSQL(ByVal Valor As Boolean) As String
        Return If(Valor, "TRUE", "FALSE")
    End Function

    ' Na criação, o arquivo do banco (WIN1252) é criado quando ainda não existe: nem nesta máquina
    ' nem no servidor (um banco remoto ou um apelido só se vê abrindo a conexão).
    Protected Overrides Function CriaBancoDeDados(ByVal Nome As String) As Boolean
        If IO.Path.DirectorySeparatorChar = "/"c Then Nome = Nome.Replace("\"c, "/"c)
        If IO.File.Exists(Nome) Then Return False
        Dim csb As New FbConnectionStringBuilder(ConnectionString) With {.Database = Nome, .Charset = "WIN1252"}
        Try
            Using conn As New FbConnection(csb.ToString())
                conn.Open()
            End Using
            Return False
        Catch ex As FbException
        End Try
        FbConnection.CreateDatabase(csb.ToString())
        Return True
    End Function

End Class
