Imports Positions = iServ.frmMain.Positions
Imports MT = iServ.APRSlib2.MessageType

''' <summary>
''' What reads and writes the database: the Refresh and Update menus, MessageQueue's database calls
''' and GenericAdoNetComp, against the program's database made from src/iServ.sql.
''' </summary>
<Collection("program")>
Public Class DatabaseTests
    ''' <summary>
    ''' The single RunningProgram that xUnit shares across the "program" collection, so every test
    ''' works on the same window, ports and database, and must leave them usable for the others.
    ''' </summary>
    Private ReadOnly P As RunningProgram
    Private ReadOnly F As frmMain

    ''' <summary>
    ''' xUnit passes in the collection fixture here.
    ''' </summary>
    Public Sub New(ByVal program As RunningProgram)
        P = program
        F = program.Form
    End Sub

    <Fact> Public Sub RefreshReadsTheTablesAgain()
        ' The rows are written straight into the database file behind the form, so only the
        ' Refresh menu items can bring them into the grids.
        P.Sql("INSERT INTO HardwareCallsigns VALUES ('006BBF','VAN9'); INSERT INTO VehicleDetails VALUES (9,'Van nine','VAN9','AB9',0); INSERT INTO DriverDetails VALUES (9,'Jo Bloggs',2,'9999','Jo');")
        Try
            P.UIDo(Sub()
                       ' Together the three Refresh items must reload the callsign, vehicle and
                       ' user grids, which the three FindRow checks then confirm.
                       F.MenuItem13.PerformClick()
                       F.MenuItem15.PerformClick()
                       F.MenuItem16.PerformClick()
                   End Sub)
            Assert.True(RunningProgram.FindRow(F.dgdCallsignTranslation, 1, "VAN9") >= 0)
            Assert.True(RunningProgram.FindRow(F.dgdVehicles, 2, "VAN9") >= 0)
            Assert.True(RunningProgram.FindRow(F.dgdUsers, 1, "Jo Bloggs") >= 0)
        Finally
            ' Removing the new callsign row and refreshing again puts the callsign grid back to
            ' the seeded rows for the tests that follow.
            P.Sql("DELETE FROM HardwareCallsigns WHERE Callsign = 'VAN9'")
            P.UIDo(Sub() F.MenuItem13.PerformClick())
        End Try
    End Sub

    ' Clicks Update > Vehicle Details and answers its password prompt; returns whether editing is on.
    Private Function AnswerPassword(ByVal answer As String) As Boolean
        ' On each call this looks, on the UI thread, for an open form that has a label with the
        ' password prompt text, and returns Nothing until one exists.
        Dim prompt = Function() P.UI(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Controls.OfType(Of Label).Any(Function(l) l.Text = "Please enter Password")))
        ' BeginInvoke is used because the click shows a modal prompt; Invoke would block this
        ' thread until the prompt closed, so the code that answers it could never run.
        F.BeginInvoke(New Action(Sub() F.mnuUpdateVehicle.PerformClick()))
        RunningProgram.WaitUntil(Function() prompt() IsNot Nothing)
        Dim box As Form = prompt()
        P.UIDo(Sub()
                   ' Single() requires the prompt to hold exactly one TextBox.
                   box.Controls.OfType(Of TextBox).Single().Text = answer
                   box.AcceptButton.PerformClick()
               End Sub)
        ' Waiting for the prompt to be disposed lets the menu's Checked state reflect the finished
        ' check before it is read.
        RunningProgram.WaitUntil(Function() box.IsDisposed)
        Return P.UI(Function() F.mnuUpdateVehicle.Checked)
    End Function

    <Fact> Public Sub UpdateVehicleDetailsAsksTheSetPasswordAndWritesAnEditOnTheSecondClick()
        ' The stored password setting is saved here and restored in Finally, so the machine's own
        ' value survives the test.
        Dim old As String = GetSetting("iServ", "Update", "Password", "")
        SaveSetting("iServ", "Update", "Password", "Depot7")
        Try
            ' A wrong word leaves editing off, and "depot7" is accepted against the stored
            ' "Depot7", so the comparison ignores case at least for this pair.
            Assert.False(AnswerPassword("password"))
            Assert.True(AnswerPassword("depot7"))
        Finally
            If old = "" Then DeleteSetting("iServ", "Update", "Password") Else SaveSetting("iServ", "Update", "Password", old)
        End Try
        ' With editing now on, the registration cell (column 3) of VAN6's row is changed, and the
        ' second click writes it to VehicleDetails and turns editing off.
        Dim r As Integer = RunningProgram.FindRow(F.dgdVehicles, 2, "VAN6")
        F.dgdVehicles.ActiveSheet.Cells(r, 3).Text = "NEW123"
        P.UIDo(Sub() F.mnuUpdateVehicle.PerformClick())
        Assert.Equal("NEW123", P.Sql("SELECT Registration FROM VehicleDetails WHERE VehicleCallsign = 'VAN6'"))
        Assert.False(P.UI(Function() F.mnuUpdateVehicle.Checked))
    End Sub

    <Fact> Public Sub LatestPositionsFromTheDatabaseAreLinesAndFillThePositionsTab()
        ' The seeded LatestPositions row becomes one line: -33.5/151.25 as "3330.00S/15115.00E",
        ' its 90 and 10 as course/speed "090/010", its 100 as "A=000100", and the driver's name as
        ' the comment.
        Dim lines As String = P.UI(Function() CStr(P.Queue.GetLatestPositionsDb()))
        Assert.Equal("VAN1>APRS:!3330.00S/15115.00E>090/010/A=000100 Fred Smith" & vbCrLf, lines)
        Dim r As Integer = RunningProgram.FindRow(F.fpPositions, Positions.Callsign, "VAN1")
        ' The same call also fills the positions tab, where the longitude cell's text is "151.25".
        Assert.Equal("151.25", F.fpPositions.ActiveSheet.Cells(r, Positions.Lon).Text)
    End Sub

    <Fact> Public Sub LogUpdateJobInsertsUpdatesAndAnswersADecline()
        ' JobAdd for an unknown job ID inserts an open Jobs row with status 98 and vehicle 5.
        P.UIDo(Sub() P.Queue.LogUpdateJob("J600", MT.JobAdd, 7, 5))
        Assert.Equal(True, P.Sql("SELECT IsOpen FROM Jobs WHERE JobID = 'J600' AND Status = 98 AND Vehicle = 5"))
        ' JobComplete on the same job changes it to status 104 and closes it.
        P.UIDo(Sub() P.Queue.LogUpdateJob("J600", MT.JobComplete, 7, 5))
        Assert.Equal(False, P.Sql("SELECT IsOpen FROM Jobs WHERE JobID = 'J600' AND Status = 104"))
        ' A client on the Local port receives the decline notice, which is addressed to IMSG.
        Using dispatch As New LineClient(5001)
            P.UIDo(Sub() P.Queue.LogUpdateJob("J100", MT.JobDecline, 7, 1))
            dispatch.WaitFor(">IMSG:UIaISERV   IMSG    ")
            ' The notice text is "Declined job " plus J100's message text from Messages, then '|'
            ' and a generated sequence, so the pattern accepts any ten digits.
            Assert.Matches("ISERV>IMSG:UIaISERV   IMSG    ISERV\d{10}Declined job Pick up at depot\|ISERV\d{10}\r\n", dispatch.WaitFor("Declined job Pick up at depot|"))
        End Using
        ' A decline leaves J100 open, with its status set to 100.
        Assert.Equal(True, P.Sql("SELECT IsOpen FROM Jobs WHERE JobID = 'J100' AND Status = 100"))
    End Sub

    <Fact> Public Sub GetAllJobsKeepsToTheCallersJobsWhenItsTextIsLongAndAllUsersGetEveryOpenJob()
        ' Both calls add rows to the outgoing queue, and the rows are read inside the same UI
        ' call.
        Dim rows = P.UI(Function()
                            P.Queue.GetAllJobs("VAN1", "mine")
                            P.Queue.GetAllJobsAllUsers("VAN4")
                            Return P.QueueRows()
                        End Function)
        ' VAN1 gets exactly one ISERVD job line: J100 is its open job, J300 is closed, and J200
        ' belongs to VAN2.
        Dim toVan1 = rows.Where(Function(q) q(2) = "VAN1" And q(3).StartsWith("ISERVD>VAN1:UIb")).ToList()
        Assert.Single(toVan1)
        Assert.Contains("J100 Pick up at depot", toVan1(0)(3))
        ' Every open job (J100 and J200) goes to VAN4, so it gets two rows, whatever vehicle each
        ' job belongs to.
        Dim toVan4 = rows.Where(Function(q) q(2) = "VAN4").Select(Function(q) q(3)).ToList()
        Assert.Equal(2, toVan4.Count)
        Assert.Contains(toVan4, Function(m) m.StartsWith("ISERVD>VAN4:UIbIMSG    VAN2    ") And m.EndsWith("J200 Deliver to dock"))
    End Sub

    <Fact> Public Sub GenericAdoNetCompGivesAWorkingOleDbConnectionAndAdapter()
        ' The first argument picks the provider: 1 gives an OleDbConnection, while 2 and 3 both
        ' give a SqlConnection, 3 even with an empty connection string.
        Dim g As New GenericAdoNetComp
        Dim connString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & P.Database
        Assert.IsType(Of OleDb.OleDbConnection)(g.GetConnection(1, connString))
        Dim ds As New DataSet
        ' The adapter's query runs through the Jet OLE DB provider against the fixture's database
        ' file.
        g.GetDataAdapter(1, connString, "SELECT * FROM DriverDetails").Fill(ds)
        Assert.Contains(ds.Tables(0).Rows.Cast(Of DataRow), Function(d) d("DriverName") = "Fred Smith")
        Assert.IsType(Of SqlClient.SqlConnection)(g.GetConnection(2, "Server=localhost"))
        Assert.IsType(Of SqlClient.SqlConnection)(g.GetConnection(3, ""))
    End Sub
End Class
