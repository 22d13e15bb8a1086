Imports Connections = iServ.frmMain.connections

''' <summary>
''' The window, its menus and its timer's jobs, with the program started as its Main starts it.
''' </summary>
<Collection("program")>
Public Class ProgramTests
    ''' <summary>
    ''' This is the same shared RunningProgram used by the other "program" test classes.
    ''' </summary>
    Private ReadOnly P As RunningProgram
    Private ReadOnly F As frmMain

    Public Sub New(ByVal program As RunningProgram)
        P = program
        F = program.Form
    End Sub

    ''' <summary>
    ''' A connect succeeds only if something accepts on the port, and a refused connect raises
    ''' SocketException; Using closes the probe connection straight away.
    ''' </summary>
    Private Shared Function Listening(ByVal port As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This reads Application.OpenForms on the UI thread and returns Nothing when no form of that
    ''' type is open.
    ''' </summary>
    Private Function OpenForm(Of T As Form)() As T
        Return P.UI(Function() Application.OpenForms.OfType(Of T).FirstOrDefault())
    End Function

    <Fact> Public Sub StartOpensTheWindowWithItsMenusTabsHeadersAndTheDatabaseFromItsSettings()
        P.UIDo(Sub()
                   Assert.True(F.Visible)
                   ' The top-level menus must appear in exactly this order.
                   Assert.Equal({"&File", "&Network", "&Database", "&Servers", "&Refresh", "&Update", "&Help", "&Test"}, F.Menu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text))
                   Assert.Equal(9, F.TabControl1.TabPages.Count)
               End Sub)
        ' The connections sheet is read directly from the test thread.
        With F.fpspreadconnections.ActiveSheet
            Assert.Equal(11, .ColumnCount)
            Assert.Equal("Local Port", .ColumnHeader.Columns(0).Label)
            Assert.Equal("Disconnect", .ColumnHeader.Columns(10).Label)
        End With
        ' fpOutgoingMessageQueue is addressed through a Row/Col cursor, with headers in row 0 and
        ' data columns 1 to 9.
        Assert.Equal(9, P.UI(Function() F.fpOutgoingMessageQueue.MaxCols))
        Assert.Equal(New String() {"From Message", "To Message", "Message Text", "ID Sequence", "Expiry Date", "ACK?", "Send At", "Send Every", "Delete"},
                     P.UI(Function() Enumerable.Range(1, 9).Select(Function(c)
                                                                      ' Setting Row and Col moves the cursor and Value
                                                                      ' then reads that cell; the whole loop runs inside
                                                                      ' one UI call, so nothing else can move the cursor
                                                                      ' in between.
                                                                      F.fpOutgoingMessageQueue.Row = 0
                                                                      F.fpOutgoingMessageQueue.Col = c
                                                                      Return F.fpOutgoingMessageQueue.Value
                                                                  End Function).ToArray()))
        Assert.Equal("Date/Time", F.fpPositions.ActiveSheet.ColumnHeader.Columns(6).Label)
        ' The form's private DataBaseFileName field must hold the path the fixture saved in the
        ' settings, which shows the form read its settings at start.
        Assert.Equal(P.Database, P.Field("DataBaseFileName"))
        ' Row 0 of the callsign grid holds VAN1 because the seed data inserts it first.
        Assert.Equal("VAN1", F.dgdCallsignTranslation.ActiveSheet.Cells(0, 1).Text)
        Assert.True(RunningProgram.FindRow(F.dgdVehicles, 2, "VAN6") >= 0)
        Assert.True(RunningProgram.FindRow(F.dgdUsers, 1, "Fred Smith") >= 0)
    End Sub

    <Fact> Public Sub ServersMenuStartsAndStopsListening()
        ' The Local (5001) and Remote (8001) servers start by themselves, while NetGPS on port 80
        ' stays off until its menu item is clicked.
        Assert.True(P.UI(Function() F.frmServerLocal.Checked And F.frmServerRemote.Checked))
        Assert.True(Listening(5001) And Listening(8001))
        Assert.False(Listening(80))
        ' Each click on a server item toggles that server, as the listening checks after it show.
        P.UIDo(Sub() F.frmServerNetGPS.PerformClick())
        Assert.True(Listening(80))
        P.UIDo(Sub() F.frmServerNetGPS.PerformClick())
        Assert.False(Listening(80))
        P.UIDo(Sub() F.frmServerRemote.PerformClick())
        Assert.False(Listening(8001))
        P.UIDo(Sub() F.frmServerRemote.PerformClick())
        Assert.True(Listening(8001))
    End Sub

    <Fact> Public Sub DisconnectButtonAndSilenceOnRemoteCloseConnections()
        ' Each client sends a status line so the program puts its callsign in the User column of
        ' the connections sheet.
        Using local As New LineClient(5001), unit As New LineClient(8001)
            local.Send("VAN5>APRS:>here" & vbCr)
            unit.Send("VAN6>APRS:>here" & vbCr)
            RunningProgram.WaitUntil(Function() RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN5") >= 0 And RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN6") >= 0)
            For Each r In {RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN5"), RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN6")}
                ' LastRX is set 121 seconds in the past for both rows; after KillOldConnections
                ' only the Remote-port unit is expected to close, and the Local-port client stays
                ' open.
                F.fpspreadconnections.ActiveSheet.Cells(r, Connections.LastRX).Text = CStr(Now.AddSeconds(-121))
            Next
            P.Run("KillOldConnections")
            RunningProgram.WaitUntil(Function() unit.Closed)
            Assert.False(local.Closed)
            Dim row As Integer = RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN5")
            ' This calls the grid's button handler as a click on the Disconnect column of VAN5's
            ' row would, which closes the connection and then clears the row.
            P.Run("fpSpreadConnections_ButtonClicked", Nothing, New FarPoint.Win.Spread.EditorNotifyEventArgs(row, Connections.Disconnect))
            RunningProgram.WaitUntil(Function() local.Closed)
            RunningProgram.WaitUntil(Function() RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN5") < 0)
        End Using
    End Sub

    <Fact> Public Sub StatusNamesWaitingXMLFilesAndAMissingIMSGClient()
        ' Any waiting XML files are removed first so that CheckStatus sees no backlog.
        For Each waiting In Directory.GetFiles(P.ExportDirectory, "*.XML")
            File.Delete(waiting)
        Next
        ' With no client named IMSG connected, the tray text is a header followed by each error,
        ' every line ending in CRLF.
        P.Run("CheckStatus")
        Assert.Equal("iServ Errors" & vbCrLf & "iMessage Not Running" & vbCrLf, P.UI(Function() F.NotifyIcon1.Text))
        Using imsg As New LineClient(5001)
            ' Once an IMSG connection shows in the sheet, and with the export directory empty, the
            ' tray text goes back to the plain title.
            imsg.Send("IMSG>APRS:>here" & vbCr)
            RunningProgram.WaitUntil(Function() RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "IMSG") >= 0)
            P.Run("CheckStatus")
            Assert.Equal("iServ by Contoso Labs", P.UI(Function() F.NotifyIcon1.Text))
            ' If the export directory is missing, CheckStatus reports that XML import is not
            ' running; Finally moves the directory back so later tests can still write to it.
            Directory.Move(P.ExportDirectory, P.ExportDirectory & ".away")
            Try
                P.Run("CheckStatus")
                Assert.Equal("iServ Errors" & vbCrLf & "XML Data Import not running" & vbCrLf, P.UI(Function() F.NotifyIcon1.Text))
            Finally
                Directory.Move(P.ExportDirectory & ".away", P.ExportDirectory)
            End Try
            ' A backlog of six waiting XML files gives the same error as the missing directory.
            For i As Integer = 1 To 6
                File.WriteAllText(Path.Combine(P.ExportDirectory, "waiting" & i & ".XML"), "<Position/>")
            Next
            P.Run("CheckStatus")
            Assert.Equal("iServ Errors" & vbCrLf & "XML Data Import not running" & vbCrLf, P.UI(Function() F.NotifyIcon1.Text))
        End Using
    End Sub

    <Fact> Public Sub AboutBoxOpensAndClosesAndAFailedLookupShowsTheMessageBox()
        ' BeginInvoke is used because the about box is modal and would otherwise block this
        ' thread.
        F.BeginInvoke(New Action(Sub() F.MenuItem11.PerformClick()))
        RunningProgram.WaitUntil(Function() OpenForm(Of frmSplash)() IsNot Nothing)
        P.UIDo(Sub() OpenForm(Of frmSplash)().AcceptButton.PerformClick())
        RunningProgram.WaitUntil(Function() OpenForm(Of frmSplash)() Is Nothing)
        ' An unknown vehicle name returns 0 and opens an error box, and the Invoke returns while
        ' that box is still open.
        Assert.Equal(0, P.UI(Function() P.Queue.GetVehicleIDfromName("NOSUCH")))
        Dim box As myMessageBox = OpenForm(Of myMessageBox)()
        Assert.Equal("iServ Error", P.UI(Function() box.Text))
        P.UIDo(Sub() box.AcceptButton.PerformClick())
        Assert.Null(OpenForm(Of myMessageBox)())
    End Sub

    <Fact> Public Sub TestMenuTrayIconAndPause()
        P.UIDo(Sub() F.MenuItem22.PerformClick())
        P.UIDo(Sub() F.WindowState = FormWindowState.Minimized)
        ' Double-clicking the tray icon restores a minimized window to Normal.
        P.Run("NotifyIcon1_DoubleClick", Nothing, EventArgs.Empty)
        Assert.Equal(FormWindowState.Normal, P.UI(Function() F.WindowState))
        ' The first click pauses and turns the button text to "Resume"; status lines sent while
        ' paused are left out of lstStatus, and the second click resumes adding them.
        P.Run("PauseButton_Click", Nothing, EventArgs.Empty)
        Assert.Equal("Resume", P.UI(Function() F.PauseButton.Text))
        P.Run("UpdateStatus", "while paused")
        P.Run("PauseButton_Click", Nothing, EventArgs.Empty)
        P.Run("UpdateStatus", "after resume")
        Dim items = P.UI(Function() F.lstStatus.Items.Cast(Of String).ToList())
        Assert.DoesNotContain("while paused", items)
        Assert.Contains("after resume", items)
    End Sub

    <Fact> Public Sub ClosingStopsTheServersAndClosesTheConnections()
        Dim r As Integer
        Using c As New LineClient(5001)
            c.Send("VAN4>APRS:>here" & vbCr)
            RunningProgram.WaitUntil(Function() RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN4") >= 0)
            ' The row number is kept so that it can be cleared once the connection has closed.
            r = RunningProgram.FindRow(F.fpspreadconnections, Connections.User, "VAN4")
            ' Calling the closing handler with uncancelled arguments stops both servers and closes
            ' the client connections.
            P.Run("frmMain_Closing", F, New ComponentModel.CancelEventArgs)
            RunningProgram.WaitUntil(Function() c.Closed)
            Assert.False(Listening(5001) Or Listening(8001))
        End Using
        ' open again, with the empty row a new start would have
        GetType(frmMain).GetField("WeAreClosing", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(F, 0)
        ' Columns 0 to 9 are cleared to match the empty row a fresh start has; the Disconnect
        ' button column 10 is left as it is.
        For c As Integer = 0 To 9
            F.fpspreadconnections.ActiveSheet.Cells(r, c).Text = ""
        Next
        ' Clicking the two server items again starts the Local and Remote servers.
        P.UIDo(Sub()
                   F.frmServerLocal.PerformClick()
                   F.frmServerRemote.PerformClick()
               End Sub)
        Assert.True(Listening(5001) And Listening(8001))
    End Sub
End Class
