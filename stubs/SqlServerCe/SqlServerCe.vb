' Stand-in for the vendor provider System.Data.SqlServerCe (SQL Server Compact), which is not available here: only the members Galnelia.DBA uses.
Imports System.Data
Imports System.Data.Common

Namespace System.Data.SqlServerCe

    Friend Module Indisponivel
        Public Function Erro() As NotSupportedException
            Return New NotSupportedException("SQL Server Compact (System.Data.SqlServerCe) is not available on this machine.")
        End Function
    End Module

    Public Class SqlCeConnection
        Inherits DbConnection

        Private _connectionString As String

        Public Sub New(ByVal ConnectionString As String)
            _connectionString = ConnectionString
        End Sub

        Public Overrides Sub Open()
            Throw Erro()
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String = ""
        Public Overrides ReadOnly Property ServerVersion As String = ""
        Public Overrides ReadOnly Property State As ConnectionState = ConnectionState.Closed

        Public Overrides Sub Close()
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw Erro()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Throw Erro()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Throw Erro()
        End Function
    End Class

    Public Class SqlCeDataAdapter
        Inherits DbDataAdapter
    End Class

    Public Class SqlCeEngine
        Implements IDisposable

        Public Sub New(ByVal ConnectionString As String)
        End Sub

        Public Sub CreateDatabase()
            Throw Erro()
        End Sub

        Public Sub Compact(ByVal ConnectionString As String)
            Throw Erro()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
