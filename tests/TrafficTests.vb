Imports Connections = iServ.frmMain.connections
Imports Positions = iServ.frmMain.Positions
Imports MT = iServ.APRSlib2.MessageType

''' <summary>
''' What comes in on the program's ports: the Local (5001), Remote (8001) and NetGPS (80) servers,
''' positions, messages and the outgoing queue, with the program started as its Main starts it.
''' </summary>
<Collection("program")>
Public Class TrafficTests
    ''' <summary>
    ''' This is the same shared RunningProgram used by the other "program" test classes.
    ''' </summary>
    Private ReadOnly P As RunningProgram
    Private ReadOnly F As frmMain

    Public Sub New(ByVal program As RunningProgram)
        P = program
        F = program.Form
    End Sub

    Private Function Row(ByVal column As Integer, ByVal text As String) As Integer
        Return RunningProgram.FindRow(F.fpspreadconnections, column, text)
    End Function

    Private Function Cell(ByVal row As Integer, ByVal column As Integer) As String
        Return F.fpspreadconnections.ActiveSheet.Cells(row, column).Text
    End Function

    ' A unit on 8001 that has made itself known with a position.
    Private Function Unit(ByVal callsign As String) As LineClient
        ' Sending a position on the Remote port makes the program record the callsign, and the
        ' wait keeps the client from being used before its row exists.
        Dim c As New LineClient(8001)
        c.Send(callsign & ">APRS:!3330.00S/15115.00E>000/000" & vbCr)
        RunningProgram.WaitUntil(Function() Row(Connections.User, callsign) >= 0)
        Return c
    End Function

    <Fact> Public Sub LocalClientGetsPositionsFirstItsLinesAreRelayedAndItsRowFillsAndClears()
        ' A position stored before any client connects is sent to each new Local client as a GPRMC
        ' line: -33.5 becomes "3330.000,S", 151.25 becomes "15115.000,E", and the speed 10 and
        ' course 90 stay as they are.
        P.UIDo(Sub() P.Queue.positionsAddUpdate("VAN5", -33.5, 151.25, 100, 10, 90, New Date(2026, 12, 16, 15, 30, 12)))
        Dim line As String = "VAN6>APRS:!3330.00S/15115.00E>090/010"
        Dim stream As String
        Using a As New LineClient(5001), b As New LineClient(5001)
            ' the fix's own UTC time, on the 24-hour clock
            a.WaitFor("VAN5>APRS:$GPRMC,153012.000,A,3330.000,S,15115.000,E,10,90,161226,,")
            ' a line ending in ':' is relayed like any other, and so are the lines after it
            a.Send("VAN6>APRS:" & vbCr & line & vbCr)
            ' What a sends reaches b, with each CR-ended input line coming out ending in CRLF.
            b.WaitFor("VAN6>APRS:" & vbCrLf & line & vbCrLf)
            RunningProgram.WaitUntil(Function() Row(Connections.User, "VAN6") >= 0)
            Dim r As Integer = Row(Connections.User, "VAN6")
            Assert.Equal("5001", Cell(r, Connections.LocalPort))
            Assert.Equal(line, Cell(r, Connections.DataLine))
            stream = Cell(r, Connections.StreamID)
            Assert.Contains("Line:" & line, P.UI(Function() F.lstStatus.Items.Cast(Of String).ToList()))
        End Using
        ' Once both clients have disconnected, no row keeps that stream ID.
        RunningProgram.WaitUntil(Function() Row(Connections.StreamID, stream) < 0)
    End Sub

    <Fact> Public Sub UnitLinesAreTranslatedProcessedAndRelayedAndAnOlderSessionIsClosed()
        Using dispatch As New LineClient(5001), unit As New LineClient(8001)
            ' 006BBC is VAN3 in the Callsigns table; VAN3's driver is 7. A long line with no '>' is passed over.
            unit.Send(New String("X"c, 200) & vbCr)
            ' The message comes from hardware ID 006BBC and carries a GPRMC sentence as a position
            ' report, so it is translated to VAN3 and relayed to the Local client as a plain GPRMC
            ' line with course 270.
            unit.Send(GenerateMessageLine("006BBC", "APRS", MT.PositionReport, "006BBC", "ISERV", "$GPRMC,153012.000,A,3352.123,S,15112.345,E,12.5,270.0,161226,,", "ISERV0000000001") & vbCr)
            dispatch.WaitFor("VAN3>APRS:$GPRMC,153012.000,A,3352.123,S,15112.345,E,12.5,270,161226,,")
            Dim r As Integer = Row(Connections.User, "VAN3")
            ' The driver comes from VAN3's vehicle row, which names driver 7.
            Assert.Equal("Fred Smith", Cell(r, Connections.Driver))
            Assert.Equal("7", Cell(r, Connections.DriverID))
            Assert.True(RunningProgram.FindRow(F.fpPositions, Positions.Callsign, "VAN3") >= 0)
            ' A second Remote connection that uses the same callsign makes the program close the
            ' older one and keep the new one.
            Using again As New LineClient(8001)
                again.Send("VAN3>APRS:!3352.12S/15112.34E>270/012" & vbCr)
                RunningProgram.WaitUntil(Function() unit.Closed)
                Assert.False(again.Closed)
            End Using
        End Using
    End Sub

    <Fact> Public Sub PositionsUpdateTheirRowAndWriteXMLFiles()
        Using c As New LineClient(5001)
            c.Send("VAN4>APRS:$GPRMC,153012.000,A,3352.123,S,15112.345,E,12.5,270.0,161226,," & vbCr)
            ' The line only has to come in for VAN4's row to appear; the XML file is checked next,
            ' with vehicle 4, speed 12 from 12.5, and heading 270.
            RunningProgram.WaitUntil(Function() RunningProgram.FindRow(F.fpPositions, Positions.Callsign, "VAN4") >= 0)
            Dim r As Integer = RunningProgram.FindRow(F.fpPositions, Positions.Callsign, "VAN4")
            ' The row count is kept to show that the next position updates VAN4's row in place
            ' rather than adding a row.
            Dim rows As Integer = F.fpPositions.ActiveSheet.RowCount
            RunningProgram.WaitUntil(Function() P.ExportFile("<Position>", "<Vehicle>4</Vehicle>", "<Speed>12</Speed>", "<Heading>270</Heading>") IsNot Nothing)
            c.Send("VAN4>APRS:!3330.00S/15115.00E>090/010/A=000100" & vbCr)
            With F.fpPositions.ActiveSheet
                ' Format(-33.5) produces the text in the current culture, the same way the cell's
                ' text is written.
                RunningProgram.WaitUntil(Function() .Cells(r, Positions.Lat).Text = Format(-33.5))
                Assert.Equal(rows, .RowCount)
                ' Columns 0 to 5 hold callsign, latitude, longitude, altitude, speed and course,
                ' so "090/010/A=000100" gives altitude 100, speed 10 and course 90.
                Assert.Equal({"VAN4", "-33.5", "151.25", "100", "10", "90"}, Enumerable.Range(0, 6).Select(Function(i) .Cells(r, i).Text))
            End With
            RunningProgram.WaitUntil(Function() P.ExportFile("<Vehicle>4</Vehicle>", "<Lat>-33.5</Lat>", "<Lon>151.25</Lon>", "<Altitude>100</Altitude>") IsNot Nothing)
        End Using
    End Sub

    <Fact> Public Sub PersonToPersonMessageIsLoggedAndSentOnceToTheUnitsItConcernsAndItsAckGoesBack()
        Using van1 = Unit("VAN1"), van2 = Unit("VAN2"), van3 = Unit("VAN3")
            ' VAN1 sends under its hardware ID 006BBA to VAN2; the program looks up both callsigns
            ' through the callsign table.
            van1.Send(GenerateMessageLine("006BBA", "APRS", MT.P2PMessage, "006BBA", "VAN2", "Hello there", "ISERV0000000101") & vbCr)
            ' VAN2 gets the message with a "#MSG," prefix, addressed to its hardware ID 006BBB,
            ' showing From as VAN1 and keeping the original sequence.
            van2.WaitFor("#MSG,ISERV>006BBB:UIaVAN1    006BBB  ISERV0000000101Hello there" & vbCrLf)
            Assert.NotNull(P.ExportFile("<Message>", "<Vehicle>1</Vehicle>", "<MessageSource>VAN1</MessageSource>", "<MessageDest>VAN2</MessageDest>", "<MessageText>Hello there</MessageText>"))
            ' The outgoing queue holds no row with this text once the message has been delivered.
            RunningProgram.WaitUntil(Function() Not P.QueueRows().Any(Function(q) q(3).Contains("Hello there")))
            van2.Send("VAN2>APRS:UI VAN1    VAN2    ISERV0000000101ACK" & vbCr)
            ' VAN2's ack goes back to VAN1's hardware ID, with the sender padded in the From
            ' field.
            van1.WaitFor("#MSG,ISERV>006BBA:UI 006BBA  VAN2    ISERV0000000101ACK")
            ' A 1.5-second pause gives any resend time to arrive; splitting on the text gives one
            ' more piece than it has occurrences, so exactly one delivery is checked.
            Threading.Thread.Sleep(1500)
            Assert.Equal(1, Split(van2.Text, "Hello there").Length - 1)
            Assert.DoesNotContain("Hello there", van3.Text)
        End Using
    End Sub

    <Fact> Public Sub LoginIsAckedAuthorizedUntilAckedAndSetsTheDriver()
        Using van1 = Unit("VAN1")
            ' The text "1234" matches the code in driver 7's seeded row.
            van1.Send(GenerateMessageLine("VAN1", "APRS", MT.Login, "VAN1", "ISERV", "1234", "ISERV0000000201") & vbCr)
            van1.WaitFor("#MSG,APRS>006BBA:UI 006BBA  ISERV   ISERV0000000201ACK")
            ' The reply has type 'z', a sequence of fifteen zeros, and then text made of the
            ' driver row's 3 followed by its short name.
            van1.WaitFor("#MSG,ISERV>006BBA:UIzISERV   006BBA  0000000000000003Fred")
            Dim r As Integer = Row(Connections.User, "VAN1")
            Assert.Equal("Fred", Cell(r, Connections.Driver))
            Assert.Equal("7", Cell(r, Connections.DriverID))
            ' The vehicle grid's column 4 for VAN1 now holds driver 7.
            Assert.Equal("7", F.dgdVehicles.ActiveSheet.Cells(RunningProgram.FindRow(F.dgdVehicles, 2, "VAN1"), 4).Text)
            ' The authorization row uses the all-zero sequence, has Send Every 30, and has its
            ' Send At more than 20 seconds ahead, so it keeps repeating until it is acked.
            Dim authorized = P.QueueRows().Single(Function(q) q(1) = "ISERV" And q(2) = "VAN1" And q(4) = "000000000000000")
            Assert.Equal("30", authorized(8))
            Assert.True(CDate(authorized(7)) > Now.AddSeconds(20))
            ' An ack that carries the all-zero sequence removes that row from the queue.
            van1.Send("VAN1>APRS:UI ISERV   VAN1    000000000000000ACK" & vbCr)
            RunningProgram.WaitUntil(Function() Not P.QueueRows().Any(Function(q) q(4) = "000000000000000"))
        End Using
    End Sub

    <Fact> Public Sub UserGetAllAndGetAllJobsAnswerFromTheDatabase()
        Using van2 = Unit("VAN2")
            van2.Send(GenerateMessageLine("VAN2", "APRS", MT.UserGetAll, "VAN2", "ISERV", "", "ISERV0000000301") & vbCr)
            ' The expected count is read from the table rather than fixed, because other tests add
            ' and remove callsign rows; the program sends one 'o' line per row.
            Dim callsigns As Integer = CInt(P.Sql("SELECT COUNT(*) FROM HardwareCallsigns"))
            RunningProgram.WaitUntil(Function() Split(van2.Text, ":UIoISERV   006BBB  ").Length - 1 = callsigns, 20)
            van2.WaitFor("VAN3" & vbCrLf)
            van2.Send(GenerateMessageLine("VAN2", "APRS", MT.GetAllJobs, "VAN2", "ISERV", "", "ISERV0000000302") & vbCr)
            ' GetAllJobs answers with each open job, J100 and J200, as ISERVD 'b' lines whose text
            ' starts with 'b', while the closed job J300 ("Old job") never appears.
            van2.WaitFor("J100 Pick up at depot" & vbCrLf)
            Assert.Matches("#MSG,ISERVD>006BBB:UIbIMSG    006BBB  ISERV\d{10}bJ200 Deliver to dock\r\n", van2.WaitFor("J200 Deliver to dock"))
            Assert.DoesNotContain("Old job", van2.Text)
        End Using
    End Sub

    <Fact> Public Sub JobMessageWritesAJobFileGoesOnToItsAddresseeAndIsAcked()
        Using dispatch As New LineClient(5001), van2 = Unit("VAN2")
            van2.Send(GenerateMessageLine("VAN2", "APRS", MT.JobAccept, "VAN2", "IMSG", "gJ200 On my way", "ISERV0000000401") & vbCr)
            ' The accept is passed on to IMSG as a 'g' line from ISERV with a newly generated
            ' ISERV sequence, while the text keeps its "gJ200" prefix.
            dispatch.WaitFor(":UIgISERV   IMSG    ISERV")
            dispatch.WaitFor("gJ200 On my way" & vbCrLf)
            ' VAN2 gets the ack with its own sequence, addressed to its hardware ID.
            van2.WaitFor("#MSG,ISERV>006BBB:UI 006BBB  IMSG    ISERV0000000401ACK")
            ' Both a job file (status 103) and a message file for J200 are expected in the export
            ' directory.
            Assert.NotNull(P.ExportFile("<Job>", "<Vehicle>2</Vehicle>", "<JobID>J200</JobID>", "<Status>103</Status>"))
            Assert.NotNull(P.ExportFile("<Message>", "<JobID>J200</JobID>", "<MessageText>On my way</MessageText>"))
        End Using
    End Sub

    <Fact> Public Sub MessageOfAnUnknownTypeIsLoggedAndAcked()
        Using van1 = Unit("VAN1")
            van1.Send("VAN1>APRS:UI!VAN1    ISERV   ISERV0000000501Odd one" & vbCr)
            van1.WaitFor("#MSG,APRS>006BBA:UI 006BBA  ISERV   ISERV0000000501ACK")
            ' A message of unknown type is still acked and is written to XML with MessageType 77.
            Assert.NotNull(P.ExportFile("<MessageType>77</MessageType>", "<MessageText>Odd one</MessageText>"))
        End Using
    End Sub

    <Fact> Public Sub AckRowsLeaveAfterOneSendOthersStayAndDeleteRemovesARow()
        Using dispatch As New LineClient(5001)
            dispatch.Send("VAN5>APRS:>here" & vbCr)
            RunningProgram.WaitUntil(Function() Row(Connections.User, "VAN5") >= 0)
            P.UIDo(Sub()
                       P.Queue.AddToOutgoing("VAN5", "ISERV", GenerateMessageLine("ISERV", "VAN5", MT.P2PMessage, "ISERV", "VAN5", "once", "0"), "", 0, "ACK", 5, 0)
                       P.Queue.AddToOutgoing("VAN5", "ISERV", GenerateMessageLine("ISERV", "VAN5", MT.P2PMessage, "ISERV", "VAN5", "until acked", "0"), "", 0, "", 60, 0)
                   End Sub)
            dispatch.WaitFor("once" & vbCrLf)
            dispatch.WaitFor("until acked")
            RunningProgram.WaitUntil(Function() Not P.QueueRows().Any(Function(q) q(3).EndsWith("once")))
            Dim rows = P.QueueRows()
            ' FindIndex is 0-based, so adding 1 gives the 1-based spread row.
            Dim kept As Integer = rows.FindIndex(Function(q) q(3).EndsWith("until acked")) + 1
            Assert.True(CDate(rows(kept - 1)(7)) > Now.AddSeconds(50))
            ' This calls the click handler as a click on that row's Cancel column would, which
            ' deletes the row.
            P.Run("fpOutgoingMessageQueue_ClickEvent", Nothing, New AxFPSpread._DSpreadEvents_ClickEvent(frmMain.MessageQueue_Cancel, kept))
            Assert.Equal(rows.Count - 1, P.QueueRows().Count)
            Assert.DoesNotContain(P.QueueRows(), Function(q) q(3).EndsWith("until acked"))
        End Using
    End Sub

    <Fact> Public Sub NetGPSAnswersPositionsXMLAndProcessesPositions()
        ' NetGPS on port 80 is switched on for this test only, and Finally switches it off again.
        P.UIDo(Sub() F.frmServerNetGPS.PerformClick())
        Try
            P.UIDo(Sub() P.Queue.positionsAddUpdate("VAN5", -33.5, 151.25, 100, 10, 90, Date.UtcNow))
            Using c As New LineClient(80)
                ' A GET for /logpositions.xml returns the positions as XML, which includes VAN5,
                ' and then the server closes the connection.
                c.Send("GET /logpositions.xml HTTP/1.0" & vbCrLf & vbCrLf)
                Assert.Contains("<Callsign>VAN5</Callsign>", c.WaitFor("</Positions>"))
                RunningProgram.WaitUntil(Function() c.Closed)
            End Using
            Using c As New LineClient(80)
                ' The un parameter names the callsign and cds carries a GPRMC sentence; the server
                ' answers GPSOK and processes the position, so "3400.000,S" gives a latitude of
                ' -34.
                c.Send("GET /?un=VAN5&cds=$GPRMC,101500.000,A,3400.000,S,15100.000,E,5.0,45.0,161226,, HTTP/1.0" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
                c.WaitFor("<html>GPSOK</html>")
            End Using
            RunningProgram.WaitUntil(Function() F.fpPositions.ActiveSheet.Cells(RunningProgram.FindRow(F.fpPositions, Positions.Callsign, "VAN5"), Positions.Lat).Text = "-34")
            Using c As New LineClient(80)
                ' A request with no cds parameter is answered with GPSERROR.
                c.Send("GET /?un=VAN5 HTTP/1.0" & vbCrLf & vbCrLf)
                c.WaitFor("<html>GPSERROR:</html>")
            End Using
        Finally
            P.UIDo(Sub() F.frmServerNetGPS.PerformClick())
        End Try
    End Sub
End Class
