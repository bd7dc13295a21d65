Imports System.Data.OleDb

' Access (Jet) pelo OLE DB: parâmetros por posição.
Public Class clsACCESS
    Inherits clsBASE_DBA

    ''' <summary>
    ''' With AbrirConexao True, a connection is opened and closed once, so a bad connection string
    ''' throws here instead of on the first command.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String, Optional ByVal AbrirConexao As Boolean = False)
        MyBase.New(ConnectionString, AbrirConexao)
    End Sub

    ''' <summary>
    ''' Called for every command, because the base class opens a new connection each time.
    ''' </summary>
    Protected Overrides Function CriaConexao() As DbConnection
        Return New OleDbConnection(ConnectionString)
    End Function

    Protected Overrides Function CriaAdaptador() As DbDataAdapter
        Return New OleDbDataAdapter()
    End Function

    Public Overrides Sub LimparPoolDeConexoes()
        OleDbConnection.ReleaseObjectPool()
    End Sub

    ''' <summary>
    ''' Returning "?" makes NovoComando add one parameter for every occurrence in text order,
    ''' matching OLE DB's positional binding.
    ''' </summary>
    Protected Overrides Function MarcaParametro(ByVal Nome As String) As String
        Return "?"
    End Function

    Public Overrides Function BooleanSQL(ByVal Valor As Boolean) As String
        Return If(Valor, "True", "False")
    End Function

    ''' <summary>
    ''' The time part is dropped, and the date is written year-month-day between "#" signs with
    ''' invariant digits.
    ''' </summary>
    Public Overrides Function DataSQL(ByVal Data As Date) As String
        Return "#" & Data.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "#"
    End Function

End Class
