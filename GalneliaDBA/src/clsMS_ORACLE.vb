Imports System.Data.OracleClient

' Oracle pelo provedor da Microsoft (System.Data.OracleClient).
Public Class clsMS_ORACLE
    Inherits clsBASE_DBA

    Public Sub New(ByVal ConnectionString As String, Optional ByVal AbrirConexao As Boolean = False)
        MyBase.New(ConnectionString, AbrirConexao)
    End Sub

    Protected Overrides Function CriaConexao() As DbConnection
        Return New OracleConnection(ConnectionString)
    End Function

    Protected Overrides Function CriaAdaptador() As DbDataAdapter
        Return New OracleDataAdapter()
    End Function

    Public Overrides Sub LimparPoolDeConexoes()
        OracleConnection.ClearAllPools()
    End Sub

    Protected Overrides Function FuncoesSQL() As Dictionary(Of String, String)
        Return Mapa("ucase", "UPPER(", "len", "LENGTH(", "day", "EXTRACT(DAY FROM ", "month", "EXTRACT(MONTH FROM ")
    End Function

    ''' <summary>
    ''' Wraps the whole query as a subquery cut by ROWNUM, so any ORDER BY inside it is applied
    ''' before the cut. With TopRegs 10 the result is "SELECT * FROM (&lt;query&gt;) WHERE ROWNUM
    ''' &lt;= 10".
    ''' </summary>
    Protected Overrides Function LimitaRegistros(ByVal ComandoSQL As String, ByVal TopRegs As Integer) As String
        Return "SELECT * FROM (" & ComandoSQL & ") WHERE ROWNUM <= " & TopRegs
    End Function

    ''' <summary>
    ''' Oracle marks parameters with a colon, so a parameter named id is referenced as ":id".
    ''' </summary>
    Protected Overrides Function MarcaParametro(ByVal Nome As String) As String
        Return ":" & Nome
    End Function

    ''' <summary>
    ''' Logical values go to Oracle as the numbers 1 and 0.
    ''' </summary>
    Protected Overrides Function ValorBooleano(ByVal Valor As Boolean) As Object
        Return If(Valor, 1, 0)
    End Function

    ''' <summary>
    ''' A value whose time of day is exactly midnight gets the DATE prefix before the base literal.
    ''' Any other time gets no prefix.
    ''' </summary>
    Public Overrides Function DataSQL(ByVal Data As Date) As String
        Return If(Data.TimeOfDay.Ticks <> 0, "", "DATE ") & MyBase.DataSQL(Data)
    End Function

End Class
