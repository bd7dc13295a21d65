Imports System.Data.SqlServerCe

Public Class clsSQLCE
    Inherits clsSQLSERVER

    Public Sub New(ByVal ConnectionString As String, Optional ByVal AbrirConexao As Boolean = False)
        MyBase.New(ConnectionString, AbrirConexao)
    End Sub

    Protected Overrides Function CriaConexao() As DbConnection
        Return New SqlCeConnection(ConnectionString)
    End Function

    Protected Overrides Function CriaAdaptador() As DbDataAdapter
        Return New SqlCeDataAdapter()
    End Function

    ' O SQL Server CE não mantém pool de conexões: não há o que limpar.
    Public Overrides Sub LimparPoolDeConexoes()
    End Sub

    Protected Overrides Function FuncoesSQL() As Dictionary(Of String, String)
        Return Mapa("ucase", "UPPER(", "day", "DATEPART(day, ", "month", "DATEPART(month, ")
    End Function

    ' Na criação, o arquivo .sdf da conexão é criado quando ainda não existe.
    Protected Overrides Function CriaBancoDeDados(ByVal Nome As String) As Boolean
        Dim csb As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        If IO.File.Exists(csb("Data Source").ToString()) Then Return False
        Using motor As New SqlCeEngine(ConnectionString)
            motor.CreateDatabase()
        End Using
        Return True
    End Function

    ' O CE roda os scripts do SQL Server: o banco é o próprio arquivo, sem CREATE DATABASE nem USE.
    Protected Overrides Function SeparaComandos(ByVal Script As String) As List(Of String)
        Return MyBase.SeparaComandos(Script).FindAll(Function(c) Not Regex.IsMatch(c, "^(\s*--[^\n]*\n)*\s*(create\s+database|use)\b", RegexOptions.IgnoreCase))
    End Function

    ' Compacta o arquivo .sdf no próprio lugar.
    Public Shared Sub CompactaBancoDados(ByVal ConnectionString As String)
        Using motor As New SqlCeEngine(ConnectionString)
            motor.Compact(Nothing)
        End Using
    End Sub

End Class
