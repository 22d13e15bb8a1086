Imports System.Threading.Thread
Imports System.IO
Imports System.String
Imports System.Guid
Imports System.BitConverter
Imports System.Text.UTF8Encoding
Imports Dart.PowerTCP.Sockets
Public Class frmMain

    ''' <summary>
    ''' Guards the outgoing message queue grid while Tick_Process2 sorts it and walks its rows, so
    ''' rows are not deleted or reordered partway through a pass.
    ''' </summary>
    Public lckMessagequeue As New Object
    ''' <summary>
    ''' Guards the connections sheet. Connection threads, the timer and the UI all read and write
    ''' its cells, and stream IDs and callsigns are matched by scanning its rows.
    ''' </summary>
    Public lckSpreadConnections As New Object
    ''' <summary>
    ''' Guards mcolClients and the ConnectionText/ConnectionTextStreams slot arrays. Connection
    ''' threads append to these buffers, and Tick_Process drains them.
    ''' </summary>
    Public lckMCol As New Object

    ''' <summary>
    ''' Opened once at load by DoDatabaseOpen. Every grid population and every write-back of edited
    ''' rows uses this connection.
    ''' </summary>
    Private DataBaseConnection As OleDb.OleDbConnection
    Private DataBaseFileName As String
    Private ExportDirectory As String
    Private BackupExportDirectory As String
    Private ErrorDirectory As String

    ''' <summary>
    ''' Zero-based column indexes of the FarPoint connections sheet. Each live TCP connection owns
    ''' one row, and StreamID (the socket handle text) is the key that links the row to mcolClients
    ''' and to the slot arrays.
    ''' </summary>
    Enum connections
        LocalPort = 0
        LocalAddress = 1
        RemotePort = 2
        RemoteAddress = 3
        StreamID = 4
        DataLine = 5
        User = 6
        LastRX = 7
        Driver = 8
        DriverID = 9
        Disconnect = 10
    End Enum

    ''' <summary>
    ''' Zero-based column indexes of the positions sheet. GenerateXMLofPositions reads these columns
    ''' to build its XML.
    ''' </summary>
    Enum Positions
        Callsign = 0
        Lat = 1
        Lon = 2
        Alt = 3
        Speed = 4
        Heading = 5
        Time = 6
    End Enum

    ''' <summary>
    ''' One-based column numbers of the ActiveX outgoing queue grid. Row 0 of that grid holds the
    ''' headers, so message rows start at 1.
    ''' </summary>
    Public Const MessageQueue_FromCall As Integer = 1
    Public Const MessageQueue_ToCall As Integer = 2
    Public Const MessageQueue_Message As Integer = 3
    Public Const MessageQueue_MessageID As Integer = 4
    Public Const MessageQueue_Expiry As Integer = 5
    Public Const MessageQueue_Ack As Integer = 6
    Public Const MessageQueue_SendAt As Integer = 7
    Public Const MessageQueue_SendEvery As Integer = 8
    Public Const MessageQueue_Cancel As Integer = 9

    Public Const CallsignTranslation_Hardware As Integer = 1
    Public Const CallsignTranslation_Callsign As Integer = 2

    ''' <summary>
    ''' Entry point. It runs the message loop on this form, which owns all listeners and grids.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(New frmMain())
    End Sub
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        Try
            InitializeComponent()
        Catch ex As Exception

            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Counts Timer1 ticks from start-up. Timer1_Tick uses it to cycle the tabs and to start the
    ''' two listeners at ticks 8 and 9.
    ''' </summary>
    Dim uptime = 0
    Dim firsttime = True
    ''' <summary>
    ''' Re-entry guard for the periodic work in Timer1_Tick. It holds True while that work is
    ''' running, so an overlapping tick skips the work.
    ''' </summary>
    Private InTick As Integer = 0
    Private mobjThread1 As System.Threading.Thread
    Private mobjThread2 As System.Threading.Thread
    Private mobjWebserver As Object
    ''' <summary>
    ''' Wraps the grids and the database. Parsed lines, driver lookups and the latest-position text
    ''' all come from it.
    ''' </summary>
    Private MessageQueue As MessageQueue

    ''' <summary>
    ''' The order matters here. The grids must exist before MessageQueue is built around them, and
    ''' the settings must be read before DoDatabaseOpen builds its connection string from
    ''' DataBaseFileName.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            WeAreClosing = 0
            SetUpSpreads()

            GetRegistrySettings()

            ' MessageQueue receives the grids and this form, so its processing of lines fills the
            ' same position and queue sheets that this form reads.
            MessageQueue = New MessageQueue(fpOutgoingMessageQueue, dgdUsers, dgdVehicles, fpPositions, fpspreadconnections, Me)
            DoDatabaseOpen()
            Dim m As Integer
            ' "NULL" marks a free receive slot. TCP_Listening claims the first one it finds and
            ' resets it to "NULL" on disconnect, and Tick_Process skips free slots.
            For m = 0 To ConnectionTextCount - 1
                ConnectionText(m) = "NULL"
                ConnectionTextStreams(m) = ""
            Next
            NotifyIcon1.Icon = Me.Icon

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets up the shape and headers of the three grids. The connections sheet gets a fixed 100
    ''' rows, and findnewconnectionsrow hands these rows out to new connections.
    ''' </summary>
    Private Sub SetUpSpreads()
        With fpspreadconnections.ActiveSheet
            ' There are 11 columns, one for each connections enum value. Disconnect is last, so
            ' the cleanup in TCP_Listening can clear every column except that one.
            .ColumnCount = 11
            .RowCount = 100
            .ColumnHeader.Columns(connections.LocalPort).Label = "Local Port"
            .ColumnHeader.Columns(connections.LocalAddress).Label = "Local Address"
            .ColumnHeader.Columns(connections.RemotePort).Label = "Remote Port"
            .ColumnHeader.Columns(connections.RemoteAddress).Label = "Remote Address"
            .ColumnHeader.Columns(connections.StreamID).Label = "Stream ID"
            .ColumnHeader.Columns(connections.DataLine).Label = "DataLine"
            .ColumnHeader.Columns(connections.User).Label = "Callsign"
            .ColumnHeader.Columns(connections.LastRX).Label = "Last RX"
            .ColumnHeader.Columns(connections.DriverID).Label = "Driver ID"
            .ColumnHeader.Columns(connections.Driver).Label = "Driver"
            .ColumnHeader.Columns(connections.Disconnect).Label = "Disconnect"

        End With
        ' The ActiveX queue grid starts with no data rows. The MaxRows value grows as messages are
        ' queued and shrinks as rows are deleted in Tick_Process2 or by the Delete button.
        With fpOutgoingMessageQueue
            .MaxRows = 0
            .MaxCols = 9
            .Row = 0
            .Col = MessageQueue_FromCall
            .Value = "From Message"
            .Col = MessageQueue_ToCall
            .Value = "To Message"
            .Col = MessageQueue_Message
            .Value = "Message Text"
            .Col = MessageQueue_MessageID
            .Value = "ID Sequence"
            .Col = MessageQueue_Expiry
            .Value = "Expiry Date"
            .Col = MessageQueue_Ack
            .Value = "ACK?"
            .Col = MessageQueue_SendAt
            .Value = "Send At"
            .Col = MessageQueue_SendEvery
            .Value = "Send Every"
            .Col = MessageQueue_Cancel
            .Value = "Delete"
            ' With Row set to -1 and Col still on the Delete column, the button cell type applies
            ' to that whole column. Clicking it raises fpOutgoingMessageQueue_ClickEvent.
            .Row = -1
            .CellType = FPSpread.CellTypeConstants.CellTypeButton
        End With
        ' The positions sheet starts empty. It is filled outside this form through the
        ' MessageQueue object, which was given this sheet.
        With fpPositions.ActiveSheet
            .ColumnCount = 7
            .RowCount = 0
            .ColumnHeader.Columns(Positions.Callsign).Label = "Callsign"
            .ColumnHeader.Columns(Positions.Lat).Label = "Lat"
            .ColumnHeader.Columns(Positions.Lon).Label = "Lon"
            .ColumnHeader.Columns(Positions.Alt).Label = "Alt"
            .ColumnHeader.Columns(Positions.Speed).Label = "Spd"
            .ColumnHeader.Columns(Positions.Heading).Label = "Hdg"
            .ColumnHeader.Columns(Positions.Time).Label = "Date/Time"
            ' Makes Callsign a text cell, so callsign values are kept as typed strings.
            Dim TextCellType1 As FarPoint.Win.Spread.CellType.TextCellType
            TextCellType1 = New FarPoint.Win.Spread.CellType.TextCellType
            .Columns.Item(Positions.Callsign).CellType = TextCellType1
        End With

    End Sub
    ''' <summary>
    ''' Reads the stored settings. An unset value comes back as an empty string, and LoggingWorking
    ''' then treats the export directory as missing.
    ''' </summary>
    Private Sub GetRegistrySettings()
        DataBaseFileName = GetSetting("iServ", "Database", "Filename")
        ExportDirectory = GetSetting("iServ", "Export", "Directory")
        BackupExportDirectory = GetSetting("iServ", "Export", "BackupDirectory")
        ErrorDirectory = GetSetting("iServ", "Export", "ErrorDirectory")
    End Sub

    ''' <summary>
    ''' Opens the Jet database and gives the export directory to MessageQueue. It then loads the
    ''' three lookup grids, which later lookups such as translate and GetCallsignFromHardwareAddress
    ''' depend on.
    ''' </summary>
    Private Sub DoDatabaseOpen()
        DataBaseConnection = MessageQueue.OpenDatabase(MessageQueue_FromCall, "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DataBaseFileName)
        MessageQueue.PositionDirectory = ExportDirectory
        populateCallsignTranslation()
        populateVehicles()
        populateUsers()
    End Sub

    ''' <summary>
    ''' Binds the HardwareCallsigns table to its grid. If the query fails, the grid keeps whatever
    ''' it showed before, because the exception is swallowed. The same pattern applies to
    ''' populateVehicles and populateUsers.
    ''' </summary>
    Private Sub populateCallsignTranslation()
        Dim s As OleDb.OleDbDataAdapter
        s = New OleDb.OleDbDataAdapter("Select * from HardwareCallsigns", DataBaseConnection)
        Dim ds As New DataSet
        Try
            Dim dt As DataTable

            ' Fill opens and closes the connection as needed. The adapter is disposed as soon as
            ' the table has been copied into the DataSet.
            s.Fill(ds)
            s.Dispose()
            dt = ds.Tables(0)

            dgdCallsignTranslation.DataSource = dt
        Catch ex As Exception

        End Try
    End Sub

    Private Sub populateVehicles()
        Dim s As OleDb.OleDbDataAdapter
        s = New OleDb.OleDbDataAdapter("Select * from VehicleDetails", DataBaseConnection)
        Dim ds As New DataSet
        Try
            Dim dt As DataTable

            s.Fill(ds)
            s.Dispose()
            dt = ds.Tables(0)

            dgdVehicles.DataSource = dt
        Catch ex As Exception

        End Try
    End Sub

    Private Sub populateUsers()
        Dim s As OleDb.OleDbDataAdapter
        s = New OleDb.OleDbDataAdapter("Select * from DriverDetails", DataBaseConnection)
        Dim ds As New DataSet
        Try
            Dim dt As DataTable

            s.Fill(ds)
            s.Dispose()
            dt = ds.Tables(0)

            dgdUsers.DataSource = dt
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts the port 5001 listener, which serves the local position clients that Tick_Process
    ''' routes to OnLineReceived.
    ''' </summary>
    Private Sub DoListen5001()
        Server5001.Listen(5001)
    End Sub

    Private Sub DoListen8001()
        Server8001.Listen(8001)
    End Sub
    ''' <summary>
    ''' Linear search over the slot arrays. It returns the first slot whose stream ID matches, and 0
    ''' when none matches, so an unknown stream resolves to slot 0.
    ''' </summary>
    Private Function GetIndexfromStreamID(ByVal StreamID As String) As Integer
        Dim i As Integer
        GetIndexfromStreamID = 0
        For i = 0 To ConnectionTextCount - 1
            If ConnectionTextStreams(i) = StreamID Then
                GetIndexfromStreamID = i

                Exit Function
            End If
        Next
    End Function
    Private WeAreClosing As Integer
    ''' <summary>
    ''' Maps the socket handle text of each connection to its ConnectionEventArgs. Relays,
    ''' disconnects and sends look up live sockets here by the StreamID stored in the sheet.
    ''' </summary>
    Private mcolClients As New Hashtable
    Private mcolText As New Hashtable
    Private mcoltextraw As Hashtable

    ''' <summary>
    ''' Runs once per accepted connection on ports 5001 and 8001. It stays in the read loop for the
    ''' whole life of the connection and only buffers text. Complete lines are parsed later by
    ''' Tick_Process on the timer. On disconnect it frees the slot, the client entry and the sheet
    ''' row.
    ''' </summary>
    Private Sub TCP_Listening(ByVal sender As Object, ByVal e As Dart.PowerTCP.Sockets.ConnectionEventArgs) Handles Server5001.Connection, Server8001.Connection
        'When someone wants to connect
        Dim FoundMark As Boolean = False
        System.Diagnostics.Debug.WriteLine("aaaaa")
        Dim linetoprocess As String
        Dim row As Integer

        ' The sheet row and the client registration are set up under separate locks. A line parsed
        ' before the row exists would find no StreamID to match.
        SyncLock lckSpreadConnections
            With fpspreadconnections.ActiveSheet
                ' findnewconnectionsrow takes the same lock again. The same thread can re-enter a
                ' SyncLock it already holds, so this does not block.
                row = findnewconnectionsrow()
                .Cells(row, connections.LocalPort).Text = e.Tcp.LocalEndPoint.Port
                .Cells(row, connections.LocalAddress).Text = e.Tcp.LocalEndPoint.Address.ToString
                .Cells(row, connections.RemotePort).Text = e.Tcp.RemoteEndPoint.Port
                .Cells(row, connections.RemoteAddress).Text = e.Tcp.RemoteEndPoint.Address.ToString
                ' The socket handle text becomes the connection's key everywhere: in the StreamID
                ' cell, in the mcolClients key and in ConnectionTextStreams.
                .Cells(row, connections.StreamID).Text = e.Tcp.Socket.Handle.ToString
                linetoprocess = e.Tcp.Socket.Handle.ToString

                .Cells(row, connections.LastRX).Text = Now()

            End With
        End SyncLock
        System.Diagnostics.Debug.WriteLine("bbbbb")
        ' A 250 ms send timeout keeps relays to a stalled client from holding lckMCol for long.
        e.Tcp.SendTimeout = 250
        ' This claims the first free "NULL" slot and sets it to "" so that received text can be
        ' appended. If all slots are taken, no slot records this stream.
        SyncLock lckMCol
            mcolClients.Add(linetoprocess, e)

            Dim j As Integer
            For j = 0 To ConnectionTextCount - 1
                If ConnectionText(j) = "NULL" Then
                    ConnectionText(j) = ""
                    ConnectionTextStreams(j) = linetoprocess
                    Exit For
                End If
            Next
        End SyncLock

        'Why yes we have!  Send them the latest positions
        If e.Tcp.LocalEndPoint.Port = 5001 Then
            ' Port 5001 clients get the current positions on connect, before any live updates.
            ' Write errors are ignored, and the read loop still starts.
            Try
                e.Tcp.Stream.Write(MessageQueue.GetLatestPositions)
            Catch
            End Try
        End If
        System.Diagnostics.Debug.WriteLine("ffff")

        ' Each pass appends one CR-delimited chunk to this stream's slot, followed by a CR.
        ' Tick_Process later splits the buffer on CR and dispatches each line by port.
        While e.Tcp.Connected
            Dim line As String
            Try
                ' Reads up to the next CR. If the read throws, line stays unset for this pass.
                line = e.Tcp.Stream.Read(vbCr, 256, FoundMark)
            Catch
            End Try

            ' Concatenating "" turns an unset line into an empty string, so the Replace calls do
            ' not fail. Stray CR and LF characters are removed before a single CR terminator is
            ' added back.
            line = line + ""
            line = line.Replace(vbCr, "")
            line = line.Replace(vbLf, "")

            SyncLock lckMCol
                ConnectionText(GetIndexfromStreamID(linetoprocess)) = ConnectionText(GetIndexfromStreamID(linetoprocess)) + line + vbCr
            End SyncLock
            line = ""
        End While
        ' This runs on the connection's thread, so the status update is marshalled to the UI
        ' thread through Invoke.
        Invoke(New StatusInvoker(AddressOf UpdateStatus), "Disconnected - " & fpspreadconnections.ActiveSheet.Cells(row, connections.LocalPort).Text())
        ' The slot is found before it is reset. Each call to GetIndexfromStreamID repeats the
        ' lookup, so the stream ID is cleared last, after the text is marked "NULL".
        SyncLock lckMCol
            mcolClients.Remove(linetoprocess)
            ConnectionText(GetIndexfromStreamID(linetoprocess)) = "NULL"
            ConnectionTextStreams(GetIndexfromStreamID(linetoprocess)) = ""
            mcolText.Remove(linetoprocess)
        End SyncLock

        ' During shutdown, the grid rows are left as they are while the form is being torn down.
        If WeAreClosing Then
            Exit Sub

        End If

        SyncLock lckSpreadConnections
            With fpspreadconnections.ActiveSheet
                Dim i As Integer
                Dim j As Integer
                ' Clears the row owning this stream. Emptying LocalAddress makes the row free
                ' again for findnewconnectionsrow, and the Disconnect button column is kept
                ' because the loop stops at ColumnCount - 2.
                For i = 0 To .RowCount - 1

                    If .RowCount > -1 Then
                        If .Cells(i, connections.StreamID).Text() = linetoprocess Then
                            For j = 0 To .ColumnCount - 2


                                .Cells(i, j).Text = ""
                            Next
                            Exit For
                        End If
                    End If
                Next
            End With
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns the first connections row whose LocalAddress is empty. If all 100 rows are in use,
    ''' it shows a message box and returns 0, so the new connection overwrites row 0.
    ''' </summary>
    Private Function findnewconnectionsrow()
        Dim i As Integer
        SyncLock lckSpreadConnections

            With fpspreadconnections.ActiveSheet


                For i = 0 To .RowCount - 1
                    If .Cells(i, connections.LocalAddress).Text = "" Then
                        Return i
                    End If
                Next

            End With
        End SyncLock
        ' Reached only when every row has a LocalAddress, which means the connection limit has
        ' been hit.
        MsgBox("Please contact Contoso Labs for more licenses")
        Return 0
    End Function
    ''' <summary>
    ''' Drains every claimed receive slot. Each complete CR-terminated line goes to the handler for
    ''' the connection's local port: 5001 goes to OnLineReceived and 8001 goes to OnNet960Received.
    ''' The whole pass holds lckMCol.
    ''' </summary>
    Private Sub Tick_Process()
        Dim o, i As Integer
        Dim sendid
        Dim txtline As String
        SyncLock lckMCol
            For i = 0 To ConnectionTextCount - 1
                sendid = ConnectionTextStreams(i)
                txtline = ConnectionText(i)
                ' Skips free slots and slots with no owning stream.
                If txtline = "NULL" Or sendid = "" Then
                    Continue For
                End If
                ' Example: with a buffer "A" CR "B" CR, o = 2 and "A" is dispatched. The length 4
                ' is greater than 3, so the buffer becomes "B" CR. Then o = 2 again, "B" is
                ' dispatched, and the buffer becomes "".
                Do While InStr(txtline, vbCr) > 0
                    o = InStr(txtline, vbCr)
                    ' When o = 1 the line is empty, so nothing is dispatched and only the leading
                    ' CR is dropped.
                    If o > 1 Then
                        ' The port is read from the live socket through mcolClients, so a slot
                        ' whose stream has been removed from mcolClients cannot be dispatched
                        ' here.
                        Select Case mcolClients.Item(sendid).Tcp.LocalEndPoint.Port
                            Case 5001
                                OnLineReceived(CStr(sendid), (Mid(txtline, 1, o - 1)))
                            Case 8001
                                OnNet960Received(CStr(sendid), (Mid(txtline, 1, o - 1)))

                        End Select
                    End If

                    ' The remainder is kept only when it is longer than one character past the CR.
                    ' Otherwise the buffer is emptied. The result is written back to the slot on
                    ' each pass.
                    If Len(txtline) > o + 1 Then
                        txtline = Mid(txtline, o + 1)
                    Else
                        txtline = ""
                    End If
                    ConnectionText(i) = txtline
                Loop
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Handles lines from a device that identifies itself by an IMEI. It keeps one session per
    ''' device callsign, records the line on the sender's row, and relays position text to the other
    ''' non-8001 clients. The IMEI is mapped to a callsign through the translation grid.
    ''' </summary>
    Private Sub OnM110Received(ByVal senderID As String, ByVal Data As String)
        Console.WriteLine("OnM110Received")
        If Data.Length <= 2 Then Exit Sub
        UpdateStatus("Line:" & Data)

        Dim e As DictionaryEntry
        Dim M110_IMEI As String = ""
        ' "#CONNECT," is followed by the 15-character IMEI. "$IMEI," lines use the rest of the
        ' line as the IMEI.
        If Mid(Data, 1, 9) = "#CONNECT," Then
            M110_IMEI = Mid(Data, 10)
            M110_IMEI = Mid(M110_IMEI, 1, 15)
        End If
        If Mid(Data, 1, 6) = "$IMEI," Then
            M110_IMEI = Mid(Data, 7)
        End If
        ' Normalises the "#GP" and "##" prefixes to the "$" forms, so that the "$GPRMC" check
        ' below accepts them.
        If Mid(Data, 1, 3) = "#GP" Then
            Data = "$GP" & Mid(Data, 4)
        End If
        If Mid(Data, 1, 2) = "##" Then
            Data = "$" & Mid(Data, 3)
        End If

        ' Only connect, RMC position and message lines go on. Anything else is dropped after the
        ' status line has been shown.
        If (Mid(Data, 1, Len("#CONNECT")) <> "#CONNECT") And (Mid(Data, 1, Len("$GPRMC")) <> "$GPRMC") And (Mid(Data, 1, Len("#MSG")) <> "#MSG") Then
            Exit Sub
        End If
        ' If the IMEI is not in the translation grid, the IMEI itself is returned. An empty IMEI
        ' (for example on a plain RMC line) gives an empty callsign.
        Dim M110Callsign As String = GetCallsignFromHardwareAddress(M110_IMEI)

        Dim i As Integer
        Try
            'Check for duplicate M110 sessions. The M110 can only handle one session.
            SyncLock lckSpreadConnections
                ' If another row already holds this callsign under a different stream, that older
                ' socket is closed. Its own thread then cleans up its row and slot.
                With fpspreadconnections.ActiveSheet
                    If .RowCount > 0 Then
                        For i = 0 To .RowCount - 1
                            If (.Cells(i, connections.User).Text = M110Callsign And
                                Len(.Cells(i, connections.User).Text) > 0 And Len(M110Callsign) > 0) Then
                                If .Cells(i, connections.StreamID).Text() <> senderID Then
                                    SyncLock lckMCol
                                        For Each e In mcolClients
                                            If e.Key = .Cells(i, connections.StreamID).Text() Then
                                                e.Value.tcp.close()
                                            End If
                                        Next
                                    End SyncLock

                                End If
                            End If
                        Next
                    End If
                End With
            End SyncLock

            ' Stores the raw line on the sender's row and works out its callsign. If none came
            ' from an IMEI, the callsign is taken from a ">" prefix within the first 10
            ' characters, or else the row's known callsign is used.
            SyncLock lckSpreadConnections
                With fpspreadconnections.ActiveSheet
                    If .RowCount > 0 Then
                        For i = 0 To .RowCount - 1
                            If (.Cells(i, connections.StreamID).Text() = senderID) Then
                                .Cells(i, connections.DataLine).Text = Data

                                If Len(M110Callsign) > 0 Then
                                    .Cells(i, connections.User).Text = M110Callsign
                                Else
                                    If Len(.Cells(i, connections.User).Text) = 0 And Data.IndexOf(">") > 0 Then
                                        If Data.IndexOf(">") < 10 Then
                                            .Cells(i, connections.User).Text = Mid(Data, 1, Data.IndexOf(">"))
                                        End If
                                    Else
                                        ' A known-callsign line is sent to MessageQueue as
                                        ' "CALL>APRS:data". Exit Try then skips SetLastRXCallsign,
                                        ' but the relay below still runs.
                                        MessageQueue.ProcessLine(.Cells(i, connections.User).Text & ">APRS:" & Data, 0)
                                        M110Callsign = .Cells(i, connections.User).Text
                                        Exit Try
                                    End If
                                End If
                            End If
                        Next
                    End If
                End With
            End SyncLock
            ' Stamps Last RX on the first row whose callsign matches. An empty callsign leaves the
            ' sheet unchanged.
            SetLastRXCallsign(M110Callsign, Now())

        Catch ex As Exception
            MsgBox("On M110 Rx " & ex.Message)
        End Try
        If Len(Data) = 0 Then
            Exit Sub
        End If
        ' Connect and IMEI lines stay local. Only position or message text is relayed.
        If Mid(Data, 1, 1) = "#" Or Mid(Data, 1, 5) = "$IMEI" Then
            Exit Sub
        End If

        ' Relays to every other client except those on port 8001. Unlike OnLineReceived, a write
        ' failure here is not caught locally.
        SyncLock lckMCol
            For Each e In mcolClients
                If e.Key <> senderID Then
                    Dim u As Dart.PowerTCP.Sockets.ConnectionEventArgs
                    u = e.Value
                    If u.Tcp.Stream.CanWrite And u.Tcp.LocalEndPoint.Port <> 8001 Then

                        u.Tcp.Stream.Write(M110Callsign & ">APRS:" & Data & vbCrLf)

                    End If
                End If
            Next e
        End SyncLock

    End Sub

    ''' <summary>
    ''' Handles port 8001 hardware lines. It translates hardware addresses to callsigns, identifies
    ''' the sender, looks up its driver, passes the line to MessageQueue, drops older sessions for
    ''' the same callsign, and relays the result to the non-8001 clients.
    ''' </summary>
    Private Sub OnNet960Received(ByVal senderID As String, ByVal Data As String)
        Console.WriteLine("OnNet960Received " & Data)

        Dim e As DictionaryEntry
        'translate the incoming callsign to whatever is specified
        Dim NetCallsign As String = ""

        ' Translation runs first, so callsign extraction and relaying both see the translated
        ' addresses.
        Data = TranslateHardwareCallsign(Data, -1)
        ' For a connect line, the callsign is the 15 characters after "#CONNECT,". Other lines
        ' lose any "#MSG," prefix first.
        If Mid(Data, 1, 9) = "#CONNECT," Then
            NetCallsign = Mid(Data, 10)
            NetCallsign = Mid(NetCallsign, 1, 15)
        Else
            If Mid(Data, 1, 5) = "#MSG," Then
                Data = Mid(Data, 6)
            End If
            ' A line longer than 180 characters that has a ">" at position 7 or later is cut to
            ' start 6 characters before that ">". Example: with ">" at 50, the line is kept from
            ' position 44.
            If Data.Length > 180 And InStr(7, Data, ">") > 0 Then
                Data = Mid(Data, InStr(7, Data, ">") - 6)
            End If
            ' Lines of 10 characters or fewer are ignored. This also drops short connect fragments
            ' before any status is shown.
            If Data.Length <= 10 Then Exit Sub
            UpdateStatus("Line:" & Data)
            ' The callsign is the text before ">", but only when ">" is at positions 2 through 19.
            ' Example: "ABC123>APRS:..." gives "ABC123".
            If InStr(Data, ">") < 20 And InStr(Data, ">") > 1 Then NetCallsign = (Mid(Data, 1, InStr(Data, ">") - 1))
        End If

        Dim MessageText As String
        SyncLock lckSpreadConnections
            With fpspreadconnections.ActiveSheet

                If .RowCount > 0 Then
                    Dim i As Integer
                    For i = 0 To .RowCount - 1
                        If .Cells(i, connections.StreamID).Text() = senderID Then
                            .Cells(i, connections.DataLine).Text = Data

                            .Cells(i, connections.User).Text = NetCallsign
                            .Cells(i, connections.LastRX).Text = Now()

                            ' With no usable callsign the method stops here. Leaving SyncLock by
                            ' Exit Sub still releases the lock.
                            If NetCallsign.Length < 2 Then Exit Sub

                            ' A driver ID of 0 or blank means no lookup has happened yet. The ID
                            ' and driver name are then resolved once from the vehicle callsign and
                            ' cached in the row.
                            If Val(.Cells(i, connections.DriverID).Text) = 0 Then
                                .Cells(i, connections.DriverID).Text = MessageQueue.GetDriverfromVehiclename(NetCallsign)
                                .Cells(i, connections.Driver).Text = MessageQueue.getDriverNamefromID(MessageQueue.GetDriverfromVehiclename(NetCallsign))
                            End If
                            Dim DriverID As Integer = Val(.Cells(i, connections.DriverID).Text)
                            ' Rewrites the line so that it starts with the sender's callsign. The
                            ' text from ">" onward is kept as it came in.
                            If InStr(Data, ">") > 0 Then
                                Data = NetCallsign & Data.Substring(Data.IndexOf(">"))
                            End If
                            MessageText = MessageQueue.ProcessLine(Data, DriverID)
                            ' If MessageQueue returns text that contains GPRMC, that text is
                            ' relayed instead of the raw line.
                            If Len(MessageText) > 0 And InStr(MessageText, "GPRMC") > 0 Then
                                Data = MessageText
                            End If

                            Exit For
                        End If
                    Next

                End If

            End With
        End SyncLock

        'find to see if any other streams have this user, if so, disconnect them
        SyncLock lckSpreadConnections
            ' Any other row that carries this callsign belongs to an older session, so its socket
            ' is closed. Only the newest stream for a vehicle stays open.
            With fpspreadconnections.ActiveSheet
                If .RowCount > 0 Then
                    Dim i As Integer
                    For i = 0 To .RowCount - 1

                        If (.Cells(i, connections.User).Text = NetCallsign And
                                               Len(.Cells(i, connections.User).Text) > 0 And Len(NetCallsign) > 0) Then
                            If .Cells(i, connections.StreamID).Text() <> senderID Then
                                SyncLock lckMCol
                                    For Each e In mcolClients
                                        If (e.Key = .Cells(i, connections.StreamID).Text()) Then e.Value.tcp.close()

                                    Next e
                                End SyncLock

                            End If
                        End If

                    Next
                End If
            End With
        End SyncLock
        ' Connect and IMEI lines are not relayed.
        If Len(Data) = 0 Then
            Exit Sub
        End If
        If Mid(Data, 1, 1) = "#" Or Mid(Data, 1, 5) = "$IMEI" Then
            Exit Sub
        End If

        SyncLock lckMCol
            'send the update to everyone else EXCEPT THE SENDER
            Dim u As Dart.PowerTCP.Sockets.ConnectionEventArgs
            For Each e In mcolClients
                If e.Key <> senderID Then
                    u = e.Value
                    If u.Tcp.Stream.CanWrite And u.Tcp.LocalEndPoint.Port <> 8001 Then
                        ' Lines that already have a "CALL>" header are sent as they are. Otherwise
                        ' the callsign and ">APRS:" are put in front.
                        If InStr(Data, ">") > 0 And InStr(Data, ">") <> 0 Then

                            u.Tcp.Stream.Write(Data & vbCrLf)
                        Else
                            u.Tcp.Stream.Write(NetCallsign & ">APRS:" & Data & vbCrLf)

                        End If
                    End If
                End If
            Next e
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces one hardware address in a "SRC&gt;DST:UI..." packet with its mapped value.
    ''' Direction -1 maps the source from hardware to callsign, and any other value maps the
    ''' destination back from callsign to hardware. The address is replaced wherever it appears in
    ''' the source, destination and the two 8-character address fields after the colon.
    ''' </summary>
    Private Function TranslateHardwareCallsign(ByVal Packet As String, ByVal IncomingDirection As Integer)
        ' InStr is 1-based. A packet with ">" before position 4 or ":" before position 10 is
        ' returned unchanged.
        If InStr(Packet, ">") < 4 Or InStr(Packet, ":") < 10 Then
            Return Packet
        End If
        Dim Source As String = Mid(Packet, 1, InStr(Packet, ">") - 1)
        Dim Destination As String = Mid(Packet, InStr(Packet, ">") + 1, InStr(Packet, ":") - InStr(Packet, ">") - 1)
        Dim Data As String = Mid(Packet, InStr(Packet, ":") + 1)
        ' Only packets whose data starts with "UI" are rewritten. All others pass through
        ' unchanged.
        If Mid(Data, 1, 2) <> "UI" Then
            Return Packet
        End If
        '			006BBA;094077>UI(7B8*,,,10,3)

        Data = Mid(Data, 4)
        ' After the first three characters are dropped, characters 1-8 and 9-16 are the two
        ' fixed-width address fields. They are trimmed so they can be compared with the grid
        ' values.
        Dim DataLayer0 As String = Microsoft.VisualBasic.Trim(Mid(Data, 1, 8))
        Dim DataLayer1 As String = Microsoft.VisualBasic.Trim(Mid(Data, 9, 8))
        Dim NewAddress As String
        Dim OldAddress As String
        ' The direction picks which header address is the key. translate returns the key unchanged
        ' when there is no mapping, and the packet then comes out with the same addresses.
        If IncomingDirection = -1 Then
            NewAddress = translate(Source, IncomingDirection)
            OldAddress = Source
        Else
            NewAddress = translate(Destination, IncomingDirection)
            OldAddress = Destination
        End If

        ' Example: with a mapping AAAA to BBBB and direction -1, source "AAAA" becomes "BBBB",
        ' along with any header or address field that equals "AAAA".
        If Source = OldAddress Then Source = NewAddress
        If Destination = OldAddress Then Destination = NewAddress
        If DataLayer0 = OldAddress Then DataLayer0 = NewAddress
        If DataLayer1 = OldAddress Then DataLayer1 = NewAddress
        ' The packet is rebuilt from the same positions it was read from. These are the three
        ' characters after the colon, the two fields padded back to 8 characters, and the rest of
        ' the original from colon+20.
        Data = Mid(Source & ">" & Destination & ":" & Mid(Packet, InStr(Packet, ":") + 1, 3), 1) & Mid(DataLayer0 & "        ", 1, 8) & Mid(DataLayer1 & "        ", 1, 8)
        ' Next, if the third character after the colon is "C" (ASCII 67), every padded 8-character
        ' copy of the old address is replaced again across the whole rebuilt packet.
        Data = Data & Mid(Packet, InStr(Packet, ":") + 20)
        'The DL might be the target hardware. Change it to the source
        If Asc(Mid(Data, InStr(Data, ":") + 3, 1)) = 67 Then Data = Data.Replace(Mid(OldAddress & "        ", 1, 8), Mid(NewAddress & "        ", 1, 8))
        Return Data


    End Function
    ''' <summary>
    ''' Searches the translation grid. Column 0 holds the hardware address and column 1 the
    ''' callsign. Direction -1 looks up column 0 and returns column 1, and any other direction does
    ''' the reverse. The input comes back unchanged when no row matches.
    ''' </summary>
    Private Function translate(ByVal Address As String, ByVal IncomingDirection As Integer) As String
        With dgdCallsignTranslation.ActiveSheet
            Dim i As Integer
            'Translate it the other way around...
            For i = 0 To .RowCount - 1
                If IncomingDirection = -1 Then
                    If .Cells(i, 0).Text = Address Then
                        Return .Cells(i, 1).Text
                    End If
                Else
                    If .Cells(i, 1).Text = Address Then
                        Return .Cells(i, 0).Text

                    End If
                End If
            Next
        End With
        Return Address
    End Function
    ''' <summary>
    ''' Same lookup as translate with direction -1. The address itself is returned when it is not in
    ''' the grid.
    ''' </summary>
    Private Function GetCallsignFromHardwareAddress(ByVal HardwareAddress As String) As String
        Dim i As Integer
        With dgdCallsignTranslation.ActiveSheet
            For i = 0 To .RowCount - 1
                If .Cells(i, 0).Text = HardwareAddress Then
                    Return .Cells(i, 1).Text
                End If
            Next
        End With
        Return HardwareAddress

    End Function
    ''' <summary>
    ''' Handles port 5001 lines that are already in "CALL&gt;..." form. Each line goes to
    ''' MessageQueue, is recorded on the sender's row, and is relayed to the other non-8001 clients.
    ''' </summary>
    Private Sub OnLineReceived(ByVal senderID As String, ByVal Data As String)
        Dim e As DictionaryEntry
        If Data.Length <= 2 Then Exit Sub
        UpdateStatus("Line:" & Data)

        Dim NetCallsign As String
        ' Lines starting with "#" are neither processed nor relayed.
        If Mid(Data, 1, 1) = "#" Then
            Exit Sub
        End If
        MessageQueue.ProcessLine(Data, 0)
        ' IndexOf is 0-based and Mid is 1-based. The check reads the third character after the
        ' colon and skips callsign capture when it is a space. Example: "AB1CD>APRS:!..." gives
        ' "AB1CD".
        If Data.IndexOf(">") > 1 And Not Mid(Data, Data.IndexOf(":") + 4, 1) = " " Then
            NetCallsign = (Mid(Data, 1, Data.IndexOf(">")))
        End If

        Dim i As Integer
        SyncLock lckSpreadConnections
            With fpspreadconnections.ActiveSheet

                If .RowCount > 0 Then

                    For i = 0 To .RowCount - 1
                        If .Cells(i, connections.StreamID).Text() = senderID Then
                            .Cells(i, connections.DataLine).Text = Data

                            If Len(NetCallsign) > 0 Then
                                .Cells(i, connections.User).Text = NetCallsign
                            End If

                        End If
                    Next
                End If

            End With
            SetLastRXCallsign(NetCallsign, Now())
        End SyncLock

        ' Write failures to a client are swallowed, so a broken client does not stop the relay to
        ' the others.
        SyncLock lckMCol
            For Each e In mcolClients
                If e.Key <> senderID Then

                    Dim u As Dart.PowerTCP.Sockets.ConnectionEventArgs
                    u = e.Value
                    If u.Tcp.Stream.CanWrite And u.Tcp.LocalEndPoint.Port <> 8001 Then

                        Try
                            u.Tcp.Stream.Write(Data & vbCrLf)

                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next e
        End SyncLock
    End Sub
    ''' <summary>
    ''' The pass-through box always shows the latest line. The scrolling list is skipped while the
    ''' form is closing or while Pause is set.
    ''' </summary>
    Private Sub UpdateStatus(ByVal t As String)
        PassThroughText.Text = t
        If WeAreClosing Then Exit Sub
        If PauseButton.Tag = True Then
            Exit Sub
        End If
        lstStatus.Items.Add(t)
        lstStatus.SetSelected(lstStatus.Items.Count - 1, True)
        ' The list is capped at 23 entries. Adding the 24th removes the oldest.
        If lstStatus.Items.Count > 23 Then lstStatus.Items.RemoveAt(0)
    End Sub

    ''' <summary>
    ''' Shuts everything down in order. It stops whichever listeners are on, then closes every live
    ''' client. Setting WeAreClosing first makes the connection threads skip grid cleanup as they
    ''' exit.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        WeAreClosing = True

        ' The click handlers toggle the listeners, so calling them while checked closes the
        ' listener and unchecks the menu item.
        If frmServerLocal.Checked Then
            frmServerLocal_Click(Nothing, Nothing)
        End If

        If frmServerRemote.Checked Then
            frmServerRemote_Click(Nothing, Nothing)
        End If
        If frmServerNetGPS.Checked Then
            frmServerNetGPS_Click(Nothing, Nothing)
        End If

        Dim entry As DictionaryEntry
        ' Closing each socket ends that connection's read loop in TCP_Listening.
        SyncLock lckMCol
            For Each entry In mcolClients
                Dim u As Dart.PowerTCP.Sockets.ConnectionEventArgs = entry.Value
                u.Tcp.Close()
            Next entry
        End SyncLock

    End Sub

    Private Sub lstStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub

    Private Sub Panel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    ''' <summary>
    ''' ShowDialog is modal, so the form is already hidden when the loop is reached.
    ''' </summary>
    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem11.Click
        Dim frmAbout As New frmSplash
        frmAbout.ShowDialog()
        Do While frmAbout.Visible = True
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Sets Last RX on the first row whose callsign matches and then stops. Duplicate callsigns
    ''' beyond the first are not updated.
    ''' </summary>
    Private Sub SetLastRXCallsign(ByVal callsign As String, ByVal SetTime As Date)
        SyncLock lckSpreadConnections

            With fpspreadconnections.ActiveSheet
                Dim i As Integer
                If Len(callsign) = 0 Then Exit Sub
                If .RowCount > 0 Then
                    For i = 0 To .RowCount - 1


                        If callsign = .Cells(i, connections.User).Text Then

                            .Cells(i, connections.LastRX).Text = SetTime
                            Exit Sub
                        End If
                    Next
                End If
            End With
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same as SetLastRXCallsign, but the row is matched on the stream ID instead of the callsign.
    ''' </summary>
    Private Sub SetLastRXSenderID(ByVal senderid As String, ByVal SetTime As Date)
        SyncLock lckSpreadConnections

            With fpspreadconnections.ActiveSheet
                Dim i As Integer
                If Len(senderid) = 0 Then Exit Sub
                If .RowCount > 0 Then
                    For i = 0 To .RowCount - 1


                        If senderid = .Cells(i, connections.StreamID).Text Then

                            .Cells(i, connections.LastRX).Text = SetTime
                            Exit Sub
                        End If
                    Next
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the Last RX time of the first row with this callsign. It returns 1/1/1900 when there
    ''' is no such row or the cell is blank.
    ''' </summary>
    Private Overloads Function GetLastRxCallsign(ByVal callsign As String) As Date

        SyncLock lckSpreadConnections

            With fpspreadconnections.ActiveSheet
                Dim i As Integer
                If .RowCount > 0 Then
                    For i = 0 To .RowCount - 1


                        If callsign = .Cells(i, connections.User).Text Then
                            If Len(.Cells(i, connections.LastRX).Text) > 0 Then
                                Return CDate(.Cells(i, connections.LastRX).Text)
                            Else
                                Return #1/1/1900#
                            End If
                        End If
                    Next

                End If
            End With
        End SyncLock
        Return #1/1/1900#
    End Function
    ''' <summary>
    ''' Called every 30 seconds from Timer1_Tick. It closes port 8001 connections whose Last RX is
    ''' more than 120 seconds old. Their own threads then clear their rows.
    ''' </summary>
    Private Overloads Function KillOldConnections()
        Dim i As Integer
        Dim e As DictionaryEntry
        SyncLock lckSpreadConnections

            With fpspreadconnections.ActiveSheet
                If .RowCount > 0 Then
                    For i = 0 To .RowCount - 1

                        ' Only hardware connections on port 8001 are timed out. Port 5001 clients
                        ' can stay idle for any length of time.
                        If .Cells(i, connections.LocalPort).Text = "8001" Then
                            If Len(.Cells(i, connections.LastRX).Text) > 0 Then
                                If CDate(.Cells(i, connections.LastRX).Text) < Now.AddSeconds(-120) Then
                                    UpdateStatus("Killing Old Connection - " & .Cells(i, connections.StreamID).Text)
                                    SyncLock lckMCol
                                        For Each e In mcolClients
                                            If e.Key = .Cells(i, connections.StreamID).Text Then e.Value.tcp.close()
                                        Next e
                                    End SyncLock

                                End If

                            End If
                        End If
                    Next
                End If
            End With

        End SyncLock

    End Function
    ''' <summary>
    ''' Sends the text of one queue row to the connected clients. Port 8001 clients get it
    ''' translated and prefixed with "#MSG,", and only when their callsign matches the To, From or
    ''' sender prefix. All other clients get the raw text.
    ''' </summary>
    Private Sub SendMessage(Optional ByVal Index As Integer = -1)
        Dim from, dest, text, needle As String
        If Index > -1 Then
            With fpOutgoingMessageQueue
                .Row = Index

                .Col = MessageQueue_ToCall
                dest = .Value
                .Col = MessageQueue_FromCall
                from = .Value
                .Col = MessageQueue_Message
                text = .Value
                ' The needle is the sender prefix, including its ">". Example: "ABC>APRS:hi" gives
                ' "ABC>".
                needle = Mid(text, 1, InStr(text, ">"))
            End With
        End If
        SyncLock lckSpreadConnections

            With fpspreadconnections.ActiveSheet

                If .RowCount > 0 Then
                    Dim i As Integer
                    Dim callsign As String
                    Dim localport As String
                    Dim l As DictionaryEntry

                    For i = 0 To .RowCount - 1
                        callsign = .Cells(i, connections.User).Text
                        localport = .Cells(i, connections.LocalPort).Text

                        If Len(localport) > 0 Then

                            ' Text of 2 characters or fewer aborts the whole send on the first row
                            ' with a local port.
                            If text.Length <= 2 Then Exit Sub
                            ' Direction 0 maps callsigns back to hardware addresses for the
                            ' devices. The translation is redone for each connection row.
                            Dim newtext As String = CStr(TranslateHardwareCallsign(text, 0))
                            'send the text from the APRS local to the remote vehicle
                            SyncLock lckMCol
                                Debug.WriteLine("SendMessage " & text)
                                For Each l In mcolClients
                                    If l.Key = .Cells(i, connections.StreamID).Text Then
                                        Dim se As Dart.PowerTCP.Sockets.ConnectionEventArgs
                                        se = l.Value
                                        ' Hardware clients only receive messages addressed to them
                                        ' or from them. Other clients receive every message.
                                        If se.Tcp.LocalEndPoint.Port = 8001 Then

                                            Try
                                                If callsign = dest Or callsign = from Or callsign = needle Then
                                                    se.Tcp.Stream.Write("#MSG," & newtext & vbCrLf)
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        Else
                                            Try
                                                'APRS send
                                                se.Tcp.Stream.Write(text & vbCrLf)
                                            Catch ex As Exception
                                            End Try

                                        End If
                                    End If
                                Next
                            End SyncLock
                        End If

                    Next

                End If

            End With
        End SyncLock

    End Sub

    Private Sub DataGrid1_Navigate(ByVal sender As Object, ByVal ne As System.Windows.Forms.NavigateEventArgs)

    End Sub

    Private Sub MenuItem15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem15.Click
        populateVehicles()
    End Sub

    Private Sub MenuItem16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem16.Click
        populateUsers()
    End Sub
    ''' <summary>
    ''' Sends due messages from the outgoing queue once per timer pass. Rows are sorted first, then
    ''' each row whose Send At is blank or past is sent and rescheduled. A row with a non-empty ACK?
    ''' cell is deleted after sending.
    ''' </summary>
    Private Sub Tick_Process2()
        With fpOutgoingMessageQueue
            Dim AckMode As String
            Dim i As Integer
            Dim sendEvery As Integer
            ' An empty queue needs no lock or sort.
            If fpOutgoingMessageQueue.MaxRows = 0 Then
                Exit Sub
            End If
            SyncLock lckMessagequeue
                .Row = 1
                .Row2 = .MaxRows
                .Col = 1
                .Col2 = .MaxCols
                ' Sorts rows 1 to MaxRows across all columns, row by row. The header row stays in
                ' place.
                .SortBy = FPSpread.SortByConstants.SortByRow
                .Action = FPSpread.ActionConstants.ActionSort
                Dim TodayDate As Date = Now()
                i = 1
                Do
                    .Row = i

                    .Col = MessageQueue_SendEvery
                    Try
                        ' A blank or non-numeric Send Every counts as 0. The next Send At is then
                        ' the same moment, so the row goes out again on the next pass until it is
                        ' deleted.
                        sendEvery = CInt(.Value)
                    Catch ex As Exception
                        sendEvery = 0

                    End Try


                    .Col = MessageQueue_SendAt
                    ' Example: with Send Every set to 60 and Send At in the past, Send At becomes
                    ' now + 60 seconds and the row is sent now.
                    If Len(.Value) = 0 OrElse CDate(.Value) <= Now() Then
                        .Value = Now.AddSeconds(sendEvery)

                        SendMessage(i)

                        .Col = MessageQueue_Ack
                        AckMode = .Value

                        ' After deleting the row, i is stepped back so the row that moves up into
                        ' position i is not skipped. MaxRows is reduced to match.
                        If Not Len(AckMode) = 0 Then
                            .Row = i
                            .Row2 = i
                            .Action = FPSpread.ActionConstants.ActionDeleteRow
                            i = i - 1
                            fpOutgoingMessageQueue.MaxRows = fpOutgoingMessageQueue.MaxRows - 1
                        End If
                    End If

                    i = i + 1
                Loop While i <= .MaxRows
            End SyncLock
        End With
    End Sub

    ''' <summary>
    ''' Updates the tray icon and its tooltip from two health checks. The error icon is shown while
    ''' either check fails.
    ''' </summary>
    Private Sub CheckStatus()
        Dim text As String = ""
        If LoggingWorking() = False Then
            text = "XML Data Import not running" & vbCrLf & text
        End If
        If iMsgRunning() = False Then
            text = "iMessage Not Running" & vbCrLf & text
        End If
        If Len(text) > 0 Then
            NotifyIcon1.Icon = ErrorIcon.Icon
            ' The tray tooltip is cut to 63 characters, because the NotifyIcon text must be
            ' shorter than 64 characters.
            NotifyIcon1.Text = Mid("iServ Errors" & vbCrLf & text, 1, 63)
        Else
            NotifyIcon1.Icon = Me.Icon
            NotifyIcon1.Text = "iServ by Contoso Labs"
        End If
    End Sub
    ''' <summary>
    ''' True when any connection row has the callsign "IMSG".
    ''' </summary>
    Private Overloads Function iMsgRunning()
        Dim i As Integer
        SyncLock lckSpreadConnections
            With fpspreadconnections.ActiveSheet
                If .RowCount > 0 Then
                    For i = 0 To .RowCount - 1
                        If .Cells(i, connections.User).Text = "IMSG" Then
                            Return True
                        End If
                    Next
                End If

            End With

        End SyncLock
        Return False
    End Function
    ''' <summary>
    ''' Reports false when the export directory is missing or holds more than 5 .XML files. Example:
    ''' 6 files waiting gives false.
    ''' </summary>
    Private Overloads Function LoggingWorking()
        If Not System.IO.Directory.Exists(ExportDirectory) Then Return False
        Dim Files As String() = System.IO.Directory.GetFiles(ExportDirectory, "*.XML")
        If (Files.Length > 5) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Drives start-up and the periodic work. The first ticks cycle the tabs and start the 8001
    ''' listener (tick 8) and then the 5001 listener (tick 9). After that, each tick runs the
    ''' second-based jobs under the InTick guard.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        uptime = uptime + 1

        Select Case uptime
            Case 2
                TabControl1.SelectedTab = TabPage7

            Case 3
                TabControl1.SelectedTab = TabPage4

            Case 4
                TabControl1.SelectedTab = TabPage3

            Case 5
                TabControl1.SelectedTab = TabPage8

            Case 6
                TabControl1.SelectedTab = TabPage2
            Case 7
                TabControl1.SelectedTab = TabPage1
            Case 8
                ' Ports 8001 and 5001 start one tick apart. This also calls the click handlers, so
                ' the menu check marks stay in step.
                frmServerRemote_Click(Nothing, Nothing)
            Case 9
                frmServerLocal_Click(Nothing, Nothing)
                UpdateStatus("Listener started")
                TabControl1.SelectedTab = TabPage1
            Case 10
                TabControl1.SelectedTab = TabPage2
            Case 12
                TabControl1.SelectedTab = TabPage1

        End Select
        ' Skips this pass if the previous one has not finished. This keeps the buffer drain and
        ' queue sends from overlapping.
        If InTick = True Then Exit Sub
        InTick = True
        ' Runs at seconds 0 and 30, and health checks run at seconds 5, 15, 25 and so on. Any
        ' remainder Mod 1 is 0, so the two jobs below run on every pass.
        If Now.Second Mod 30 = 0 Then KillOldConnections()
        If Now.Second Mod 10 = 5 Then CheckStatus()
        If Now.Second Mod 1 = 0 Then Tick_Process()
        If Now.Second Mod 1 = 0 Then Tick_Process2()
        InTick = False
    End Sub

    ''' <summary>
    ''' The new database path is only saved. DataBaseConnection keeps using the old file until
    ''' restart.
    ''' </summary>
    Private Sub MenuItem14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem14.Click
        Dim fileDialog As New System.Windows.Forms.OpenFileDialog()
        fileDialog.FileName = DataBaseFileName
        fileDialog.Filter = "Database Files (*.mdb)|*.mdb"
        fileDialog.FilterIndex = 0
        fileDialog.RestoreDirectory = True
        If fileDialog.ShowDialog() = DialogResult.OK Then
            SaveSetting("iServ", "Database", "Filename", fileDialog.FileName)
            MsgBox("Please restart the application to have the new database details stored")

        End If
    End Sub

    ''' <summary>
    ''' Toggles the port 8001 hardware listener. The check mark follows the listener state.
    ''' </summary>
    Private Sub frmServerRemote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmServerRemote.Click

        With frmServerRemote
            If .Checked Then
                .Checked = False
                Server8001.Close()
            Else
                .Checked = True
                Server8001.Listen(8001)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Toggles the port 5001 listener in the same way as frmServerRemote_Click.
    ''' </summary>
    Private Sub frmServerLocal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmServerLocal.Click
        'The Local Server is the server for the NT clients and should be listening on port 5001
        With frmServerLocal
            If .Checked Then
                .Checked = False
                Server5001.Close()
            Else
                .Checked = True

                Server5001.Listen(5001)
            End If
        End With



    End Sub


    ''' <summary>
    ''' Minimal HTTP handler on port 80. It reads the header lines up to the blank line and accepts
    ''' only GET. It serves the positions XML for logpositions.xml. Otherwise it reads UN and CDS
    ''' from the query, feeds "UN&gt;APRS:CDS" to MessageQueue, and answers GPSOK or GPSERROR. Any
    ''' exception ends the connection silently.
    ''' </summary>
    Private Sub WebServer80_Connection(ByVal sender As Object, ByVal e As Dart.PowerTCP.Sockets.ConnectionEventArgs) Handles WebServer80.Connection

        Try
            While e.Tcp.Connected
                Dim Requesttext As String = ""
                Dim IsRequestComplete As Boolean = False
                Dim line As String

                ' The following statement reads incoming data until a 
                ' CRLF is received, or until no data is returned for 5 
                ' seconds.
                line = e.Tcp.Stream.Read(vbCrLf, 5000, IsRequestComplete)
                ' Header lines are added together until a bare CRLF, which marks the blank line
                ' ending the request, or until a read returns without its delimiter.
                While IsRequestComplete = True
                    If line = vbCrLf Then
                        Exit While
                    End If
                    Requesttext += line
                    ' The following statement reads incoming data until the 
                    ' first CRLF is returned, or until no data is returned for 
                    ' one second.
                    line = e.Tcp.Stream.Read(vbCrLf, 1000, IsRequestComplete)
                End While

                line = Requesttext

                ' The web browser request consists of a request line followed 
                ' by optional request header lines. If the connection is to 
                ' be closed, the request is terminated by a blank line. 
                ' Otherwise, an error message indicating invalid request 
                ' syntax is reported.
                If (line.Substring(0, 3) <> "GET") Then
                    ' Anything other than a GET closes the connection right away.
                    e.Tcp.Close()

                    Exit Sub
                End If

                ' The web browser request includes the requested resource, 
                ' HTTP protocol version, and host system, separated by 
                ' spaces. Process the request line received from the client.

                Dim index As Integer = line.IndexOf("HTTP", 1)
                Dim httpVersion = line.Substring(index, 8)
                ' The request line before " HTTP" is kept, including "GET ". Example: "GET
                ' /gps?UN=ABC&CDS=12.3 HTTP/1.0" gives "GET /gps?UN=ABC&CDS=12.3".
                Dim ClientRequest As String = line.Substring(0, index - 1)
                Dim ClientRequestCommand As String
                ClientRequest = ClientRequest.Replace("\\", "/")

                ' If the Web server receives a request for a directory, the 
                ' default Web page for that directory is read and returned to 
                ' the client. For example, when a request for the following 
                ' directory is made, the server returns 
                ' http://www.dartcom.com/Examples/. The Web server must be 
                ' configured to provide a default Web page.
                If ((ClientRequest.IndexOf(".") < 1) And Not (ClientRequest.EndsWith("/"))) Then
                    ' The trailing slash is added only when the request has no dot after its first
                    ' character. Query values containing a dot therefore leave the path as it is.
                    ClientRequest = ClientRequest & "/"
                End If

                ' Process the resource requested. 
                Dim index2 As Integer = ClientRequest.LastIndexOf("/") + 1
                ' The file name is everything after the last "/", including any query string. The
                ' query is removed from it below.
                Dim fileName As String = ClientRequest.Substring(index2)


                ' The positions feed is matched case-insensitively. It is sent in one response,
                ' and then the connection is closed.
                If LCase(fileName) = "logpositions.xml" Then
                    e.Tcp.Send(Webserver80_GetXMLPositions)
                    e.Tcp.Close()
                    Exit Sub
                End If
                Dim CDS1 As String

                Dim PassWord As String
                Dim UserName As String
                Dim Pnt As Integer
                If InStr(ClientRequest, "?") Then
                    index2 = ClientRequest.IndexOf("?") + 1
                    ClientRequestCommand = ClientRequest.Substring(index2)
                    fileName = Microsoft.VisualBasic.Replace(fileName, "?" & ClientRequestCommand, "")
                End If
                ' Example: in "UN=ABC&CDS=12.3", "UN=" is at position 1 and "&" at 7, so UserName
                ' is Mid(cmd, 4, 3) = "ABC". Without a following "&" the value runs to the end.
                Pnt = InStr(1, UCase(ClientRequestCommand), "UN=", CompareMethod.Text)
                If Pnt > 0 Then
                    If InStr(Pnt + 2, ClientRequestCommand, "&") - Pnt - 2 > 0 Then
                        UserName = Mid(ClientRequestCommand, Pnt + 3, InStr(Pnt + 3, ClientRequestCommand, "&") - Pnt - 3)
                    Else
                        UserName = Mid(ClientRequestCommand, Pnt + 3)
                    End If
                End If
                ' The PW value is extracted but not used when deciding the response.
                Pnt = InStr(1, UCase(ClientRequestCommand), "PW=", CompareMethod.Text)
                If Pnt > 0 Then
                    If InStr(Pnt + 2, ClientRequestCommand, "&") - Pnt - 2 > 0 Then
                        PassWord = Mid(ClientRequestCommand, Pnt + 4, InStr(Pnt + 3, ClientRequestCommand, "&") - Pnt - 3)
                    Else
                        PassWord = Mid(ClientRequestCommand, Pnt + 3)
                    End If
                End If

                ' Example: in "UN=ABC&CDS=12.3", "CDS=" is at position 8 and there is no "&" after
                ' it, so CDS1 = Mid(cmd, 12) = "12.3".
                Pnt = InStr(1, UCase(ClientRequestCommand), "CDS=", CompareMethod.Text)
                If Pnt > 0 Then
                    If InStr(Pnt + 3, ClientRequestCommand, "&") - Pnt - 3 > 0 Then
                        CDS1 = Mid(ClientRequestCommand, Pnt + 4, InStr(Pnt + 3, ClientRequestCommand, "&") - Pnt - 4)
                    Else
                        CDS1 = Mid(ClientRequestCommand, Pnt + 4)
                    End If
                End If

                ' Both values are required. The report is passed to MessageQueue in the same
                ' "CALL>APRS:data" form used for socket clients.
                If Len(UserName) > 0 And Len(CDS1) > 0 Then
                    MessageQueue.ProcessLine(UserName & ">APRS:" & CDS1, 0)
                    e.Tcp.Send(Webserver80_GetGoodGPS)
                Else
                    e.Tcp.Send(WebServer80_GetBadGPS)
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fixed HTTP/1.0 response with a "GPSERROR:" body. It is sent when the username or position
    ''' data is missing.
    ''' </summary>
    Private Function WebServer80_GetBadGPS() As String
        'Builds a generic web page sends to the client.
        Dim s As String = "HTTP/1.0 200 OK" & vbCrLf
        s = s & "Server: Dart Test Server" & vbCrLf
        s = s & "Date: " & DateTime.Now.ToString & vbCrLf
        s = s & vbCrLf
        s = s & "<html>GPSERROR:</html>"
        Return s
    End Function

    ''' <summary>
    ''' Fixed HTTP/1.0 response with a "GPSOK" body. It is sent after the report has been passed to
    ''' MessageQueue.
    ''' </summary>
    Private Function Webserver80_GetGoodGPS() As String
        'Builds a generic web page sends to the client.
        Dim s As String = "HTTP/1.0 200 OK" & vbCrLf
        s = s & "Server: Dart Test Server" & vbCrLf
        s = s & "Date: " & DateTime.Now.ToString & vbCrLf
        s = s & vbCrLf
        s = s & "<html>GPSOK</html>" & vbCrLf
        Return s
    End Function
    ''' <summary>
    ''' Wraps the current positions XML in an HTTP/1.0 header block, with a blank line separating
    ''' the headers from the body.
    ''' </summary>
    Private Function Webserver80_GetXMLPositions() As String

        'Builds a generic web page sends to the client.
        Dim s As String = "HTTP/1.0 200 OK" & vbCrLf
        s = s & "Server: Dart Test Server" & vbCrLf
        s = s & "Date: " & DateTime.Now.ToString & vbCrLf
        s = s & vbCrLf
        s = s & GenerateXMLofPositions() & vbCrLf
        Return s
    End Function
    ''' <summary>
    ''' Toggles the port 80 listener that WebServer80_Connection serves.
    ''' </summary>
    Private Sub frmServerNetGPS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmServerNetGPS.Click
        With frmServerNetGPS
            If .Checked Then
                .Checked = False
                WebServer80.Close()
            Else
                .Checked = True

                WebServer80.Listen(80)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The new export directory takes effect right away in this process, because ExportDirectory is
    ''' updated as well as saved.
    ''' </summary>
    Private Sub MenuItem18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem18.Click
        Dim myFolder As New FolderBrowserDialog

        With myFolder
            .ShowNewFolderButton = True
            .SelectedPath = ExportDirectory

            .Description = "Please select a directory to store your export files"
            If .ShowDialog() = DialogResult.OK Then
                SaveSetting("iServ", "Export", "Directory", .SelectedPath)
                ExportDirectory = .SelectedPath
                MsgBox("Please restart the application to have the new database details stored")
            End If
        End With
    End Sub

    Private Sub MenuItem19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem19.Click
        Dim myFolder As New FolderBrowserDialog

        With myFolder
            .ShowNewFolderButton = True
            .SelectedPath = BackupExportDirectory

            .Description = "Please select a directory to store your backup export files"
            If .ShowDialog() = DialogResult.OK Then
                SaveSetting("iServ", "Export", "BackupDirectory", .SelectedPath)
                BackupExportDirectory = .SelectedPath
                MsgBox("Please restart the application to have the new details stored")
            End If
        End With
    End Sub

    Private Sub fpSpreadConnections_Advance(ByVal sender As System.Object, ByVal e As AxFPSpread._DSpreadEvents_AdvanceEvent)

    End Sub

    Private Sub MenuItem13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem13.Click
        populateCallsignTranslation()
    End Sub

    ''' <summary>
    ''' Saves and applies the error export directory in the same way as the other folder menus.
    ''' </summary>
    Private Sub MenuItem20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem20.Click
        Dim myFolder As New FolderBrowserDialog

        With myFolder
            .ShowNewFolderButton = True
            .SelectedPath = ErrorDirectory

            .Description = "Please select a directory to store your Error export files"
            If .ShowDialog() = DialogResult.OK Then
                SaveSetting("iServ", "Export", "ErrorDirectory", .SelectedPath)
                ErrorDirectory = .SelectedPath
                MsgBox("Please restart the application to have the new details stored")
            End If
        End With
    End Sub
    ''' <summary>
    ''' The Delete button column removes the clicked row. MaxRows is reduced to match and is never
    ''' taken below 0.
    ''' </summary>
    Private Sub fpOutgoingMessageQueue_ClickEvent(ByVal sender As System.Object, ByVal e As AxFPSpread._DSpreadEvents_ClickEvent) Handles fpOutgoingMessageQueue.ClickEvent
        If e.col = MessageQueue_Cancel Then
            With fpOutgoingMessageQueue
                .Row = e.row
                .Row2 = e.row
                .Action = FPSpread.ActionConstants.ActionDeleteRow
                If .MaxRows > 0 Then .MaxRows = .MaxRows - 1
            End With
        End If

    End Sub

    Private Sub fpSpreadConnections_ClickEvent(ByVal sender As System.Object, ByVal e As AxFPSpread._DSpreadEvents_ClickEvent)

    End Sub

    Private Sub FpPositions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub MenuItem22_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem22.Click
        GenerateXMLofPositions()
    End Sub

    ''' <summary>
    ''' Restores the window from the tray and shows it in the taskbar again.
    ''' </summary>
    Private Sub NotifyIcon1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If

        If Not (Form.ActiveForm Is Nothing) Then
            Form.ActiveForm.ShowInTaskbar = True
        End If
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Hides the window from the taskbar when minimised, so the tray icon is the only way back to
    ''' it.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            If Not (Form.ActiveForm Is Nothing) Then
                Form.ActiveForm.ShowInTaskbar = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' A second handler on the same Closing event. It runs alongside frmMain_Closing.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Me.Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Me.Disposing)
    End Sub

    ''' <summary>
    ''' End stops the whole process once the form has closed. Connection threads still running are
    ''' stopped with it.
    ''' </summary>
    Private Sub form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        NotifyIcon1.Dispose()
        End
    End Sub

    ''' <summary>
    ''' Builds an indented XML document with one CurrentPosition element for each row of the
    ''' positions sheet. The result is served to HTTP clients for logpositions.xml.
    ''' </summary>
    Public Function GenerateXMLofPositions() As String
        Try
            Dim objMemoryStream As New System.IO.MemoryStream
            Dim objStringWriter As New System.IO.StringWriter
            Dim xmlwrite As New System.Xml.XmlTextWriter(objStringWriter)

            With xmlwrite
                .Formatting = System.Xml.Formatting.Indented  'This is the important item

                .Indentation = 4 'So is this
                .IndentChar = " "    'This too

                ' The declaration is written raw, so it says utf-8 even though the text is built
                ' in a StringWriter.
                .WriteRaw("<?xml version=" & ControlChars.Quote & "1.0" & ControlChars.Quote & " encoding=" & ControlChars.Quote & "utf-8" & ControlChars.Quote & " standalone=" & ControlChars.Quote & "no" & ControlChars.Quote & "?>")
                .WriteComment("Generated by iServ. Copyright Contoso Labs")
                .WriteStartElement("Positions")
                Dim i As Integer

                ' Rows are written in sheet order. Empty cells give empty elements.
                For i = 0 To fpPositions.ActiveSheet.RowCount - 1
                    .WriteStartElement("CurrentPosition")
                    .WriteElementString("Callsign", fpPositions.ActiveSheet.Cells(i, Positions.Callsign).Text())
                    .WriteElementString("Lat", fpPositions.ActiveSheet.Cells(i, Positions.Lat).Text())
                    .WriteElementString("Lon", fpPositions.ActiveSheet.Cells(i, Positions.Lon).Text())
                    .WriteElementString("Speed", fpPositions.ActiveSheet.Cells(i, Positions.Speed).Text())
                    .WriteElementString("Heading", fpPositions.ActiveSheet.Cells(i, Positions.Heading).Text())
                    .WriteElementString("Alt", fpPositions.ActiveSheet.Cells(i, Positions.Alt).Text())
                    .WriteElementString("Time", fpPositions.ActiveSheet.Cells(i, Positions.Time).Text())
                    .WriteEndElement()
                Next
                .WriteEndElement()

                .Close()

            End With

            Return (objStringWriter.ToString)
        Catch ex As Exception
            MsgBox("Get Latest Positions " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The first click asks for a password and enables editing. The next click writes changed
    ''' vehicle rows back to the database and reloads the grid, which discards the edit tracking.
    ''' </summary>
    Private Sub mnuUpdateVehicle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUpdateVehicle.Click
        If mnuUpdateVehicle.Checked Then
            mnuUpdateVehicle.Checked = False

            Try
                Dim dt As DataTable
                Dim row As DataRow
                dt = CType(dgdVehicles.DataSource, DataTable)
                ' Only rows that were added, modified or deleted are collected, so Update touches
                ' just those rows.
                Dim arrChanges As ArrayList = New ArrayList
                For Each row In dt.Rows
                    If row.RowState <> DataRowState.Unchanged Then
                        arrChanges.Add(row)
                    End If
                Next

                If arrChanges.Count <> 0 Then

                    Dim s As New OleDb.OleDbDataAdapter("Select * from VehicleDetails", DataBaseConnection)
                    ' The command builder has to exist before Update. It generates the insert,
                    ' update and delete commands from the select query.
                    Dim b As New OleDb.OleDbCommandBuilder(s)
                    Dim arrayLines() As DataRow = CType(arrChanges.ToArray(GetType(DataRow)), DataRow())

                    s.Update(arrayLines)
                    s.Dispose()
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            populateVehicles()
        Else
            ' The entered password and the stored setting are compared case-insensitively. A
            ' built-in default is used when no setting is stored.
            If UCase(InputBox("Please enter Password")) = UCase(GetSetting("iServ", "Update", "Password", "PASSWORD")) Then
                mnuUpdateVehicle.Checked = True
            End If


        End If
    End Sub
    ''' <summary>
    ''' Same edit-then-save toggle as mnuUpdateVehicle_Click, applied to the hardware-to-callsign
    ''' translation table.
    ''' </summary>
    Private Sub mnuUpdateHardware_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUpdateHardware.Click
        If mnuUpdateHardware.Checked Then
            mnuUpdateHardware.Checked = False

            Try
                Dim dt As DataTable
                Dim row As DataRow
                dt = CType(dgdCallsignTranslation.DataSource, DataTable)
                Dim arrChanges As ArrayList = New ArrayList
                For Each row In dt.Rows
                    If row.RowState <> DataRowState.Unchanged Then
                        arrChanges.Add(row)
                    End If
                Next

                If arrChanges.Count <> 0 Then

                    Dim s As New OleDb.OleDbDataAdapter("Select * from HardwareCallsigns", DataBaseConnection)
                    Dim b As New OleDb.OleDbCommandBuilder(s)
                    Dim arrayLines() As DataRow = CType(arrChanges.ToArray(GetType(DataRow)), DataRow())

                    s.Update(arrayLines)
                    s.Dispose()
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            populateCallsignTranslation()
        Else
            If UCase(InputBox("Please enter Password")) = UCase(GetSetting("iServ", "Update", "Password", "PASSWORD")) Then
                mnuUpdateHardware.Checked = True
            End If


        End If
    End Sub

    ''' <summary>
    ''' Same edit-then-save toggle, applied to the driver table.
    ''' </summary>
    Private Sub mnuUpdateDriver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUpdateDriver.Click
        If mnuUpdateDriver.Checked Then
            mnuUpdateDriver.Checked = False
            Try
                Dim dt As DataTable
                Dim row As DataRow
                dt = CType(dgdUsers.DataSource, DataTable)
                Dim arrChanges As ArrayList = New ArrayList
                For Each row In dt.Rows
                    If row.RowState <> DataRowState.Unchanged Then
                        arrChanges.Add(row)
                    End If
                Next

                If arrChanges.Count <> 0 Then

                    Dim s As New OleDb.OleDbDataAdapter("Select * from DriverDetails", DataBaseConnection)
                    Dim b As New OleDb.OleDbCommandBuilder(s)
                    Dim arrayLines() As DataRow = CType(arrChanges.ToArray(GetType(DataRow)), DataRow())

                    s.Update(arrayLines)
                    s.Dispose()
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            populateUsers()
        Else
            If UCase(InputBox("Please enter Password")) = UCase(GetSetting("iServ", "Update", "Password", "PASSWORD")) Then
                mnuUpdateDriver.Checked = True
            End If


        End If
    End Sub
    Private Sub FpPositions_CellClick(ByVal sender As Object, ByVal e As FarPoint.Win.Spread.CellClickEventArgs)


    End Sub
    Private Sub fpSpreadConnections_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub

    ''' <summary>
    ''' The Disconnect button closes the socket whose handle matches the row's StreamID. The
    ''' connection's own thread then clears the row.
    ''' </summary>
    Private Sub fpSpreadConnections_ButtonClicked(ByVal sender As System.Object, ByVal e As FarPoint.Win.Spread.EditorNotifyEventArgs) Handles fpspreadconnections.ButtonClicked
        If e.Column = connections.Disconnect Then
            SyncLock lckMCol
                With fpspreadconnections.ActiveSheet
                    Dim n As DictionaryEntry
                    For Each n In mcolClients
                        If n.Key = .Cells(e.Row, connections.StreamID).Text() Then
                            Dim connectionargs As ConnectionEventArgs
                            connectionargs = n.Value
                            connectionargs.Tcp.Close()
                        End If
                    Next
                End With
            End SyncLock
        End If

    End Sub

    Private Sub fpspreadconnections_ButtonClicked1(ByVal sender As System.Object, ByVal e As FarPoint.Win.Spread.EditorNotifyEventArgs)

    End Sub

    Private Sub fpOutgoingMessageQueue_Advance(ByVal sender As System.Object, ByVal e As AxFPSpread._DSpreadEvents_AdvanceEvent)

    End Sub

    ''' <summary>
    ''' The button's Tag holds the pause state that UpdateStatus checks. The button caption shows
    ''' the action the next click will take.
    ''' </summary>
    Private Sub PauseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PauseButton.Click
        If PauseButton.Tag = True Then
            PauseButton.Tag = False
            PauseButton.Text = "Pause"
        Else
            PauseButton.Tag = True
            PauseButton.Text = "Resume"
        End If

    End Sub
    Private Sub fpOutgoingMessageQueue_Advance_1(ByVal sender As System.Object, ByVal e As AxFPSpread._DSpreadEvents_AdvanceEvent) Handles fpOutgoingMessageQueue.Advance

    End Sub

    ''' <summary>
    ''' Receive buffer for each connection slot. "NULL" marks a free slot, and otherwise the slot
    ''' holds CR-terminated text waiting for Tick_Process.
    ''' </summary>
    Private ConnectionText(100) As String
    ''' <summary>
    ''' Stream ID owning each slot, matched by GetIndexfromStreamID. It is empty when the slot is
    ''' free.
    ''' </summary>
    Private ConnectionTextStreams(100) As String
    ''' <summary>
    ''' Only indexes 0 to 99 are used, although the arrays are declared with 101 elements.
    ''' </summary>
    Private ConnectionTextCount As Integer = 100

End Class
