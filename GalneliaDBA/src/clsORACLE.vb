Imports Oracle.DataAccess.Client

' Oracle pelo provedor nativo (ODP.NET, Oracle.DataAccess); o dialeto é o de clsMS_ORACLE.
Public Class clsORACLE
    Inherits clsMS_ORACLE

    Public Sub New(ByVal ConnectionString As String, Optional ByVal AbrirConexao As Boolean = False)
        MyBase.New(ConnectionString, AbrirConexao)
    End Sub

    ''' <summary>
    ''' Only the connection, the adapter and the pool come from ODP.NET. The dialect is inherited
    ''' from clsMS_ORACLE: row limit, colon parameters, 1/0 booleans and date literals.
    ''' </summary>
    Protected Overrides Function CriaConexao() As DbConnection
        Return New OracleConnection(ConnectionString)
    End Function

    Protected Overrides Function CriaAdaptador() As DbDataAdapter
        Return New OracleDataAdapter()
    End Function

    Public Overrides Sub LimparPoolDeConexoes()
        ' Clears the ODP.NET pools, not those of System.Data.OracleClient.
        OracleConnection.ClearAllPools()
    End Sub

End Class
