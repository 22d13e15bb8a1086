''' <summary>
''' Builds ADO.NET connection and data-adapter objects for a provider chosen by a numeric code (1
''' for OleDb, 2 for SQL Server) and returns them through the provider-neutral interfaces. Each
''' factory method also stores its result in a field, so a later call replaces the earlier object.
''' </summary>
Public Class GenericAdoNetComp

#Region " Declartion of Variables "
    ''' <summary>
    ''' Holds the connection most recently built by GetConnection; the caller receives this same
    ''' object.
    ''' </summary>
    Private idbConn As System.Data.IDbConnection = Nothing
    ''' <summary>
    ''' Holds the adapter most recently built by GetDataAdapter.
    ''' </summary>
    Private idbAdapter As System.Data.IDbDataAdapter = Nothing
    Private dbAdapter As System.Data.Common.DbDataAdapter = Nothing
    Private iReader As IDataReader = Nothing

#End Region

#Region " Functions for internal Computation "

    Public Function GetConnection(ByVal connType As Integer, ByVal connString As String) As IDbConnection
        Select Case connType
            Case 1 ' For OleDb
                ' The connection is only constructed, not opened.
                idbConn = New OleDb.OleDbConnection(connString)
            Case 2 ' For SqlConnection
                idbConn = New System.Data.SqlClient.SqlConnection(connString)
            Case 3 ' For ODBC
        End Select
        Return idbConn
    End Function
    Public Function GetDataAdapter(ByVal connType As Integer, ByVal connString As String, ByVal sql As String) As IDbDataAdapter
        Select Case connType
            Case 1 ' For OleDb
                ' This constructor gives the adapter its own connection built from connString,
                ' separate from any connection made by GetConnection.
                idbAdapter = New OleDb.OleDbDataAdapter(sql, connString)
            Case 2 ' For SqlConnection
                idbAdapter = New SqlClient.SqlDataAdapter(sql, connString)
            Case 3 ' For ODBC
        End Select
        Return idbAdapter
    End Function
#End Region
End Class
