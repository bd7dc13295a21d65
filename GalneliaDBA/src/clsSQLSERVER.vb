Imports System.Data.SqlClient

Public Class clsSQLSERVER
    Inherits clsBASE_DBA

    Public Sub New(ByVal ConnectionString As String, Optional ByVal AbrirConexao As Boolean = False)
        MyBase.New(ConnectionString, AbrirConexao)
    End Sub

    Protected Overrides Function CriaConexao() As DbConnection
        Return New SqlConnection(ConnectionString)
    End Function

    Protected Overrides Function CriaAdaptador() As DbDataAdapter
        Return New SqlDataAdapter()
    End Function

    Public Overrides Sub LimparPoolDeConexoes()
        SqlConnection.ClearAllPools()
    End Sub

    Protected Overrides Function FuncoesSQL() As Dictionary(Of String, String)
        ' Only ucase is put in the map here.
        Return Mapa("ucase", "UPPER(")
    End Function

    Protected Overrides Function LimitaRegistros(ByVal ComandoSQL As String, ByVal TopRegs As Integer) As String
        ' TOP is inserted once, after SELECT and an optional DISTINCT, because SQL Server requires
        ' TOP to follow DISTINCT. With 5, "select distinct nome from t" becomes "select distinct
        ' TOP (5) nome from t".
        Return New Regex("^\s*select\s+(distinct\s+)?", RegexOptions.IgnoreCase).Replace(ComandoSQL, "$0TOP (" & TopRegs & ") ", 1)
    End Function

    Public Overrides Function DataSQL(ByVal Data As Date) As String
        ' Uses the unseparated yyyyMMdd form with the invariant culture, so the literal does not
        ' depend on regional settings. The time part "HH:mm:ss" is added only when the time is not
        ' midnight.
        Return "'" & Data.ToString(If(Data.TimeOfDay.Ticks <> 0, "yyyyMMdd HH:mm:ss", "yyyyMMdd"), Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

End Class
