' Stand-in for the Microsoft Jet OLE DB provider (OleDbConnection, OleDbDataAdapter,
' OleDbCommandBuilder): the Data Source file is a SQLite database, and the work is
' handed on to Mono.Data.Sqlite. Jet's Yes/No literals are read as 1/0, and "?"
' parameters are bound in order, whatever name they are given.
Imports System.Text
Imports Mono.Data.Sqlite

Namespace OleDb

    Public Class OleDbConnection
        Implements IDbConnection

        Private mConnectionString As String
        Private mSqlite As SqliteConnection

        Public Sub New(ByVal connString As String)
            SetConnectionString(connString)
        End Sub

        ' The SQLite connection the adapters use; lock on this object around its use.
        Friend ReadOnly Property Sqlite() As SqliteConnection
            Get
                Return mSqlite
            End Get
        End Property

        ' "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=<file>" -> a SQLite connection on <file>.
        Private Sub SetConnectionString(ByVal connString As String)
            Dim fileName As String = ""
            Dim part As String
            For Each part In Split(connString, ";")
                Dim i As Integer = InStr(part, "=")
                If i > 0 AndAlso String.Compare(Trim(Left(part, i - 1)), "Data Source", True) = 0 Then
                    fileName = Trim(Mid(part, i + 1))
                End If
            Next
            If Not mSqlite Is Nothing Then mSqlite.Dispose()
            mConnectionString = connString
            ' Like Jet, a missing (or unnamed) database file is an error, when the connection is
            ' first used, rather than a new empty database.
            mSqlite = New SqliteConnection("Data Source=" & fileName & ";Version=3;FailIfMissing=True")
        End Sub

        ''' <summary>
        ''' Open, Close, State and the other IDbConnection members are private in this stub, so they
        ''' can be reached only through an IDbConnection reference; the real OleDbConnection has
        ''' them as public members.
        ''' </summary>
        Private Property ConnectionString() As String Implements IDbConnection.ConnectionString
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                SetConnectionString(value)
            End Set
        End Property

        Private ReadOnly Property ConnectionTimeout() As Integer Implements IDbConnection.ConnectionTimeout
            Get
                Return mSqlite.ConnectionTimeout
            End Get
        End Property

        Private ReadOnly Property Database() As String Implements IDbConnection.Database
            Get
                Return mSqlite.Database
            End Get
        End Property

        Private ReadOnly Property State() As ConnectionState Implements IDbConnection.State
            Get
                Return mSqlite.State
            End Get
        End Property

        Private Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
            Return mSqlite.BeginTransaction()
        End Function

        Private Function BeginTransaction(ByVal il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
            Return mSqlite.BeginTransaction(il)
        End Function

        Private Sub ChangeDatabase(ByVal databaseName As String) Implements IDbConnection.ChangeDatabase
            mSqlite.ChangeDatabase(databaseName)
        End Sub

        Private Sub Close() Implements IDbConnection.Close
            SyncLock Me
                mSqlite.Close()
            End SyncLock
        End Sub

        Private Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
            Return mSqlite.CreateCommand()
        End Function

        Private Sub Open() Implements IDbConnection.Open
            SyncLock Me
                mSqlite.Open()
            End SyncLock
        End Sub

        Private Sub Dispose() Implements IDisposable.Dispose
            SyncLock Me
                mSqlite.Dispose()
            End SyncLock
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDbDataAdapter, IDisposable

        Private mConnection As OleDbConnection
        Private mAdapter As SqliteDataAdapter
        Private mSelectCommand As OleDbCommand

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            mConnection = connection
            Dim command As New SqliteCommand(JetToSqlite(sql), connection.Sqlite)
            mAdapter = New SqliteDataAdapter(command)
            mSelectCommand = New OleDbCommand(command)
        End Sub

        Public Sub New(ByVal sql As String, ByVal connString As String)
            Me.New(sql, New OleDbConnection(connString))
        End Sub

        Friend ReadOnly Property Sqlite() As SqliteDataAdapter
            Get
                Return mAdapter
            End Get
        End Property

        Public ReadOnly Property SelectCommand() As OleDbCommand
            Get
                Return mSelectCommand
            End Get
        End Property

        Public Function Fill(ByVal dataSet As DataSet) As Integer Implements IDataAdapter.Fill
            SyncLock mConnection
                Return mAdapter.Fill(dataSet)
            End SyncLock
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal tableName As String) As Integer
            SyncLock mConnection
                Return mAdapter.Fill(dataSet, tableName)
            End SyncLock
        End Function

        Public Function Update(ByVal dataTable As DataTable) As Integer
            SyncLock mConnection
                Return mAdapter.Update(dataTable)
            End SyncLock
        End Function

        Public Function Update(ByVal dataRows() As DataRow) As Integer
            SyncLock mConnection
                Return mAdapter.Update(dataRows)
            End SyncLock
        End Function

        Public Function Update(ByVal dataSet As DataSet, ByVal tableName As String) As Integer
            SyncLock mConnection
                Return mAdapter.Update(dataSet, tableName)
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mAdapter.Dispose()
        End Sub

        ' The rest of IDbDataAdapter, handed on as it is.
        Private Function UpdateDataSet(ByVal dataSet As DataSet) As Integer Implements IDataAdapter.Update
            SyncLock mConnection
                Return mAdapter.Update(dataSet)
            End SyncLock
        End Function

        Private Function FillSchema(ByVal dataSet As DataSet, ByVal schemaType As SchemaType) As DataTable() Implements IDataAdapter.FillSchema
            SyncLock mConnection
                Return mAdapter.FillSchema(dataSet, schemaType)
            End SyncLock
        End Function

        Private Function GetFillParameters() As IDataParameter() Implements IDataAdapter.GetFillParameters
            Return mAdapter.GetFillParameters()
        End Function

        Private Property MissingMappingAction() As MissingMappingAction Implements IDataAdapter.MissingMappingAction
            Get
                Return mAdapter.MissingMappingAction
            End Get
            Set(ByVal value As MissingMappingAction)
                mAdapter.MissingMappingAction = value
            End Set
        End Property

        Private Property MissingSchemaAction() As MissingSchemaAction Implements IDataAdapter.MissingSchemaAction
            Get
                Return mAdapter.MissingSchemaAction
            End Get
            Set(ByVal value As MissingSchemaAction)
                mAdapter.MissingSchemaAction = value
            End Set
        End Property

        Private ReadOnly Property TableMappings() As ITableMappingCollection Implements IDataAdapter.TableMappings
            Get
                Return mAdapter.TableMappings
            End Get
        End Property

        Private Property IDbSelectCommand() As IDbCommand Implements IDbDataAdapter.SelectCommand
            Get
                Return mAdapter.SelectCommand
            End Get
            Set(ByVal value As IDbCommand)
                mAdapter.SelectCommand = value
                mSelectCommand = New OleDbCommand(mAdapter.SelectCommand)
            End Set
        End Property

        Private Property IDbInsertCommand() As IDbCommand Implements IDbDataAdapter.InsertCommand
            Get
                Return mAdapter.InsertCommand
            End Get
            Set(ByVal value As IDbCommand)
                mAdapter.InsertCommand = value
            End Set
        End Property

        Private Property IDbUpdateCommand() As IDbCommand Implements IDbDataAdapter.UpdateCommand
            Get
                Return mAdapter.UpdateCommand
            End Get
            Set(ByVal value As IDbCommand)
                mAdapter.UpdateCommand = value
            End Set
        End Property

        Private Property IDbDeleteCommand() As IDbCommand Implements IDbDataAdapter.DeleteCommand
            Get
                Return mAdapter.DeleteCommand
            End Get
            Set(ByVal value As IDbCommand)
                mAdapter.DeleteCommand = value
            End Set
        End Property

        ' Jet SQL to SQLite: the words Yes and No outside quotes and brackets become 1 and 0.
        Friend Shared Function JetToSqlite(ByVal sql As String) As String
            Dim result As New StringBuilder
            Dim i As Integer = 0
            Dim closer As Char = ChrW(0)    ' the quote or bracket that ends the literal we are in
            While i < sql.Length
                Dim c As Char = sql(i)
                If closer <> ChrW(0) Then
                    result.Append(c)
                    If c = closer Then closer = ChrW(0)
                    i = i + 1
                ElseIf c = "'"c OrElse c = """"c Then
                    closer = c
                    result.Append(c)
                    i = i + 1
                ElseIf c = "["c Then
                    closer = "]"c
                    result.Append(c)
                    i = i + 1
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                    Dim start As Integer = i
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                        i = i + 1
                    End While
                    Dim word As String = sql.Substring(start, i - start)
                    Dim afterDot As Boolean = start > 0 AndAlso sql(start - 1) = "."c
                    If afterDot Then
                        result.Append(word)
                    ElseIf String.Compare(word, "Yes", True) = 0 Then
                        result.Append("1")
                    ElseIf String.Compare(word, "No", True) = 0 Then
                        result.Append("0")
                    Else
                        result.Append(word)
                    End If
                Else
                    result.Append(c)
                    i = i + 1
                End If
            End While
            Return result.ToString()
        End Function
    End Class

    ' An adapter's SelectCommand, for binding its "?" parameters.
    Public Class OleDbCommand
        Private mParameters As OleDbParameterCollection

        Friend Sub New(ByVal command As SqliteCommand)
            mParameters = New OleDbParameterCollection(command)
        End Sub

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return mParameters
            End Get
        End Property
    End Class

    Public Class OleDbParameterCollection
        Private mCommand As SqliteCommand

        Friend Sub New(ByVal command As SqliteCommand)
            mCommand = command
        End Sub

        ' Like Jet, "?" placeholders take the values in the order they were added; the name is not used.
        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            ' Unlike the real AddWithValue, which returns the new OleDbParameter, this gives
            ' nothing back, and the name is not kept on the parameter.
            Dim p As New SqliteParameter()
            p.Value = value
            mCommand.Parameters.Add(p)
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Private mBuilder As SqliteCommandBuilder

        ' From now on the adapter's Update writes the inserts, updates and deletes.
        Public Sub New(ByVal adapter As OleDbDataAdapter)
            mBuilder = New SqliteCommandBuilder(adapter.Sqlite)
        End Sub
    End Class

End Namespace
