Imports System.Reflection
Imports System.Threading
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts iServ as its Main does, frmMain under Application.Run on an STA thread, after saving
''' as its settings a database made from src/iServ.sql with a few rows and an Export Directory.
''' The Local and Remote servers then start by themselves on 5001 and 8001.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder, named with a new GUID, so runs never share a database or
    ''' an export directory.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "iServTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly ExportDirectory As String = Path.Combine(Folder, "export")
    ''' <summary>
    ''' The file has an .mdb name but is created and seeded with SQLite commands through Sql.
    ''' </summary>
    Public ReadOnly Database As String = Path.Combine(Folder, "iServ.mdb")
    Public Form As frmMain
    ''' <summary>
    ''' The iServ settings that were in place before the run, keyed by section, so Dispose can write
    ''' them back.
    ''' </summary>
    Private ReadOnly OldSettings As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each pair is a section and key under the "iServ" application settings.
    ''' </summary>
    Private Shared ReadOnly Settings()() As String = {New String() {"Database", "Filename"}, New String() {"Export", "Directory"}}

    Public Sub New()
        Directory.CreateDirectory(ExportDirectory)
        ' The schema and the seed rows run as one batch; the tests rely on these rows, such as
        ' VAN3's driver 7, the open jobs J100 and J200, the closed job J300, and VAN1's latest
        ' position.
        Sql(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "iServ.sql")) & "
            INSERT INTO HardwareCallsigns VALUES ('006BBA','VAN1'), ('006BBB','VAN2'), ('006BBC','VAN3');
            INSERT INTO VehicleDetails VALUES (1,'Van one','VAN1','AB1',0), (2,'Van two','VAN2','AB2',0), (3,'Van three','VAN3','AB3',7),
                (4,'Van four','VAN4','AB4',0), (5,'Van five','VAN5','AB5',0), (6,'Van six','VAN6','AB6',0);
            INSERT INTO DriverDetails VALUES (0,'Nobody',1,'0000','Unknown'), (7,'Fred Smith',3,'1234','Fred');
            INSERT INTO Jobs VALUES ('J100',1,7,98,1), ('J200',2,7,98,1), ('J300',1,7,104,0);
            INSERT INTO Messages (Vehicle, Driver, MessageType, MessageSource, MessageDest, MessageText, JobID) VALUES
                (1,7,98,'IMSG','VAN1','Pick up at depot','J100'), (2,7,98,'IMSG','VAN2','Deliver to dock','J200'), (1,7,98,'IMSG','VAN1','Old job','J300');
            INSERT INTO LatestPositions VALUES (1,7,-33.5,151.25,10,90,100,'2026-12-16 15:30:12');")
        ' The previous values are read before they are overwritten, and an absent setting reads as
        ' an empty string.
        For Each s In Settings
            OldSettings(s(0)) = GetSetting("iServ", s(0), s(1))
        Next
        SaveSetting("iServ", "Database", "Filename", Database)
        SaveSetting("iServ", "Export", "Directory", ExportDirectory)

        ' The event is set from Form.Load, so the constructor waits until the form's own load code
        ' has run.
        Dim loaded As New ManualResetEvent(False)
        ' The form is created on the thread that runs its message loop, so every control must be
        ' touched from that thread, which is why UI and UIDo exist.
        Dim uiThread As New Thread(Sub()
                                 Form = New frmMain
                                 AddHandler Form.Load, Sub() loaded.Set()
                                 Application.Run(Form)
                             End Sub)
        ' WinForms and the ActiveX spread control need a single-threaded apartment.
        uiThread.SetApartmentState(ApartmentState.STA)
        ' As a background thread it does not keep the test process alive once the tests end.
        uiThread.IsBackground = True
        uiThread.Start()
        loaded.WaitOne(60000)
        ' The Local server item being checked shows the servers have started; the wait allows up
        ' to 30 seconds.
        WaitUntil(Function() UI(Function() Form.frmServerLocal.Checked), 30)
    End Sub

    ''' <summary>
    ''' Only the two settings are put back; the form's background thread is left to end with the
    ''' process.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In Settings
            SaveSetting("iServ", s(0), s(1), OldSettings(s(0)))
        Next
    End Sub

    Public Function UI(Of T)(ByVal f As Func(Of T)) As T
        ' Form.Invoke runs f synchronously on the UI thread and hands back its result, which is
        ' then cast to T.
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub UIDo(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ' Runs one of frmMain's own handlers or routines on the UI thread, as its events and timer do.
    Public Function Run(ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' NonPublic is included so private handlers can be called; the name must identify a single
        ' method, since GetMethod cannot choose between overloads.
        Dim m As MethodInfo = GetType(frmMain).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return UI(Function() m.Invoke(Form, args))
    End Function

    Public Function Field(ByVal name As String) As Object
        ' Only private and other non-public instance fields are found here, because the flags
        ' leave out Public.
        Return GetType(frmMain).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
    End Function

    ' The MessageQueue that frmMain_Load joined to the form's grids.
    Public ReadOnly Property Queue As MessageQueue
        Get
            ' This reads frmMain's private MessageQueue field.
            Return CType(Field("MessageQueue"), MessageQueue)
        End Get
    End Property

    ''' <summary>
    ''' The condition is checked every 100 ms on the calling thread, and a TimeoutException is
    ''' thrown once the time limit has passed.
    ''' </summary>
    Public Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10)
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Throw New TimeoutException("Waited " & seconds & " s")
            Thread.Sleep(100)
        Loop
    End Sub

    ' The outgoing queue's rows, 1-based columns (From, To, Message, ID, Expiry, ACK?, Send At, Send Every).
    Public Function QueueRows() As List(Of String())
        ' All cursor moves happen in one UI call; each row has indices 0 to 8 with index 0 left
        ' Nothing, so row(c) matches spread column c.
        Return UI(Function()
                      Dim rows As New List(Of String())
                      With Form.fpOutgoingMessageQueue
                          For r As Integer = 1 To .MaxRows
                              Dim row(8) As String
                              .Row = r
                              For c As Integer = 1 To 8
                                  .Col = c
                                  row(c) = .Value
                              Next
                              rows.Add(row)
                          Next
                      End With
                      Return rows
                  End Function)
    End Function

    ' The first row of a sheet whose column holds the text, or -1.
    Public Shared Function FindRow(ByVal grid As FarPoint.Win.Spread.FpSpread, ByVal column As Integer, ByVal text As String) As Integer
        ' The sheet's cells are read from the calling thread, and rows are scanned from the top.
        With grid.ActiveSheet
            For r As Integer = 0 To .RowCount - 1
                If .Cells(r, column).Text = text Then Return r
            Next
        End With
        Return -1
    End Function

    ' The text of the first XML file in the Export Directory that holds all the parts, or Nothing.
    Public Function ExportFile(ByVal ParamArray parts() As String) As String
        ' Every .XML file is read in the order GetFiles returns them, so the first file holding
        ' all the parts wins.
        For Each f In Directory.GetFiles(ExportDirectory, "*.XML")
            Dim text As String = File.ReadAllText(f)
            If parts.All(Function(p) text.Contains(p)) Then Return text
        Next
        Return Nothing
    End Function

    Public Function Sql(ByVal command As String) As Object
        ' Each call opens its own connection; ExecuteScalar runs the whole batch and returns the
        ' first column of the first row, or Nothing when there is none.
        Using connection As New SqliteConnection("Data Source=" & Database)
            connection.Open()
            Using c As New SqliteCommand(command, connection)
                Return c.ExecuteScalar()
            End Using
        End Using
    End Function
End Class

''' <summary>
''' Classes marked with the "program" collection share one RunningProgram, and the assembly
''' attribute stops tests from running in parallel against the same form and ports.
''' </summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of RunningProgram)
End Class

''' <summary>
''' A TCP client on loopback that keeps all it receives.
''' </summary>
Public Class LineClient
    Implements IDisposable

    ''' <summary>
    ''' Code page 28591 is ISO-8859-1, which maps each byte to one character and back, so bytes
    ''' survive both directions unchanged.
    ''' </summary>
    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
    Private ReadOnly Client As TcpClient
    Private ReadOnly Received As New System.Text.StringBuilder
    ''' <summary>
    ''' The reader thread sets this once the stream ends or fails.
    ''' </summary>
    Public Closed As Boolean

    Public Sub New(ByVal port As Integer)
        ' The connection is opened in the constructor, and the reader thread starts at once so
        ' nothing that is sent to this client is missed.
        Client = New TcpClient("127.0.0.1", port)
        Dim reader As New Threading.Thread(AddressOf ReadLoop)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Private Sub ReadLoop()
        Dim buffer(4095) As Byte
        Try
            Do
                ' Read returns 0 when the far end closes the connection; an exception, such as
                ' after Dispose closes the client, also ends the loop.
                Dim n As Integer = Client.GetStream().Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit Do
                ' The same lock is held by Text, so a read never sees a half-finished append.
                SyncLock Received
                    Received.Append(Latin1.GetString(buffer, 0, n))
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
        Closed = True
    End Sub

    Public Sub Send(ByVal text As String)
        ' The text is sent exactly as given, so callers must add their own line ending, such as
        ' vbCr.
        Dim bytes() As Byte = Latin1.GetBytes(text)
        Client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock Received
                Return Received.ToString()
            End SyncLock
        End Get
    End Property

    ' Waits until what has come holds the text; returns all that has come.
    Public Function WaitFor(ByVal what As String, Optional ByVal seconds As Integer = 10) As String
        ' Text is polled until it contains what, and the whole buffer is returned, not just the
        ' matched part.
        RunningProgram.WaitUntil(Function() Text.Contains(what), seconds)
        Return Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the client makes the reader's pending Read fail, which ends the loop and sets
        ' Closed.
        Client.Close()
    End Sub
End Class
