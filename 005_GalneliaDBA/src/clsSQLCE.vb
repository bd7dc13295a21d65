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

    ' Compacta o arquivo .sdf no próprio lugar.
    Public Shared Sub CompactaBancoDados(ByVal ConnectionString As String)
        Using motor As New SqlCeEngine(ConnectionString)
            motor.Compact(Nothing)
        End Using
    End Sub

End Class
