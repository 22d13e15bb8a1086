Imports AxFPSpread
Imports MT = iServ.APRSlib2.MessageType

''' <summary>
''' The program's own line logic: APRSlib2.aprs_decode, the line functions, and MessageQueue's calls on them.
''' </summary>
Public Class APRSTests

    Private Shared Function Decode(ByVal line As String) As APRSlib2
        Dim a As New APRSlib2
        a.aprs_decode(line)
        Return a
    End Function

    Private Shared Function Queue() As MessageQueue
        Return New MessageQueue(New AxvaSpread, New FarPoint.Win.Spread.FpSpread, New FarPoint.Win.Spread.FpSpread, New FarPoint.Win.Spread.FpSpread, New FarPoint.Win.Spread.FpSpread, Nothing)
    End Function

    <Fact> Public Sub GPRMCIsReadWithItsOwnUTCTime()
        Dim a = Decode("VAN1>APRS,WIDE1-1:$GPRMC,153012.000,A,3352.123,S,15112.345,W,12.5,270.0,161226,,")
        Assert.True(a.APRSPositionGood)
        Assert.Equal("VAN1", a.APRSPacketSource)
        Assert.Equal("APRS", a.APRSPacketDest)
        ' The latitude field 3352.123 splits into 33 degrees and 52.123 minutes, so it is 33 +
        ' 52.123 / 60 ≈ 33.868717, made negative by S; the longitude 15112.345 gives 151.205750,
        ' made negative by W.
        Assert.Equal(-(33 + 52.123 / 60), a.APRSPacketLatDouble, 6)
        Assert.Equal(-(151 + 12.345 / 60), a.APRSPacketLongDouble, 6)
        ' The expected time comes from the sentence's own date and hhmmss.sss fields, not from the
        ' clock, so it stays the same whenever the test runs.
        Assert.Equal(New Date(2026, 12, 16, 15, 30, 12), a.APRSPacketDateTime)
        Assert.Equal(12.5, a.APRSPacketSpeed)
        Assert.Equal(270.0, a.APRSPacketcourse)
        Assert.False(a.APRSMessageGood)
    End Sub

    <Fact> Public Sub PlainPositionWithCourseSpeedAndAltitude()
        Dim a = Decode("VAN2>APRS:!3330.50N/01507.25E>045/017/A=001234 Fred")
        Assert.True(a.APRSPositionGood)
        ' Here "3330.50N" gives 33 + 30.5 / 60 ≈ 33.508333, and "01507.25E" gives 15 + 7.25 / 60 ≈
        ' 15.120833, both positive for N and E.
        Assert.Equal(33 + 30.5 / 60, a.APRSPacketLatDouble, 6)
        Assert.Equal(15 + 7.25 / 60, a.APRSPacketLongDouble, 6)
        ' The "045/017" after the '>' symbol is read as course 45 and speed 17, and "/A=001234" as
        ' altitude 1234.
        Assert.Equal(45.0, a.APRSPacketcourse)
        Assert.Equal(17.0, a.APRSPacketSpeed)
        Assert.Equal(1234.0, a.APRSPacketAltitude)
        Assert.True(Math.Abs((a.APRSPacketDateTime - Date.UtcNow).TotalMinutes) < 1)
    End Sub

    <Fact> Public Sub UnreadableGPRMCSaysWhyThroughAPRSGPRMCLine()
        ' The status field V marks the fix as void, so the test expects no position and a
        ' non-empty reason in APRSPacketFailure.
        Dim line = "VAN1>APRS:$GPRMC,153012.000,V,3352.123,S,15112.345,E,0,0,161226,,"
        Dim a = Decode(line)
        Assert.False(a.APRSPositionGood)
        Assert.NotEqual("", a.APRSPacketFailure)
        ' On an unreadable sentence, APRSGPRMCLine returns the line, the word GPRMC and the
        ' decoder's reason, all joined with no separators; on a line with no $GPRMC it returns an
        ' empty string.
        Assert.Equal(line & "GPRMC" & a.APRSPacketFailure, Queue().APRSGPRMCLine(line))
        Assert.Equal("", Queue().APRSGPRMCLine("VAN1>APRS:nothing here"))
    End Sub

    <Fact> Public Sub APRSGPRMCLineWritesAnAfternoonFixOnTheTwentyFourHourClock()
        Dim line As String = Queue().APRSGPRMCLine("VAN1>APRS:$GPRMC,153012.000,A,3352.123,S,15112.345,E,12.5,270.0,161226,,")
        ' The packet header is dropped, the course 270.0 comes out as 270, the hour 15 stays 15,
        ' and the line ends in CRLF.
        Assert.Equal("$GPRMC,153012.000,A,3352.123,S,15112.345,E,12.5,270,161226,," & vbCrLf, line)
    End Sub

    <Fact> Public Sub MessageLineIsWrittenAndReadAtItsPlaces()
        Dim line As String = GenerateMessageLine("ISERV", "VAN2", MT.P2PMessage, "VAN1", "VAN2", "Hello there", "ISERV1234567890")
        ' The layout is source>dest:UI, then one type character, then From and To each padded to
        ' eight characters ("VAN1" plus four spaces), then the 15-character sequence, then the
        ' text.
        Assert.Equal("ISERV>VAN2:UIaVAN1    VAN2    ISERV1234567890Hello there", line)
        Dim q = Queue()
        q.aprs_decode(line)
        Assert.True(q.APRSMessageGood)
        ' The text is not "ACK", so the message is not read as an acknowledgement.
        Assert.False(q.APRSPacketMessageack)
        Assert.Equal("VAN1", q.APRSpacketMessageFrom)
        Assert.Equal("VAN2", q.APRSpacketMessageTo)
        Assert.Equal("ISERV1234567890", q.APRSpacketMessageSeq)
        ' A sequence that is already the full 15 characters (ISERV plus ten digits) comes back
        ' unchanged.
        Assert.Equal("ISERV1234567890", q.GetMessageIDfromLine(line))
        Dim a = Decode(line)
        Assert.Equal(MT.P2PMessage, a.APRSPacketMessageType)
        Assert.Equal("Hello there", a.APRSPacketMessageText)
        ' A person-to-person message has no job part, so the job ID is empty.
        Assert.Equal("", a.APRSPacketMessageJobID)
        Assert.Equal("P2P MESSAGE", q.MessageTypeToDescription(a.APRSPacketMessageType))
    End Sub

    <Fact> Public Sub AckJobAndUnknownTypes()
        ' A space in the type position, followed by the text "ACK", makes the message read as type
        ' Ack.
        Dim ack = Decode("APRS>VAN1:UI VAN1    ISERV   ISERV1234567890ACK")
        Assert.True(ack.APRSPacketMessageAck)
        Assert.Equal(MT.Ack, ack.APRSPacketMessageType)
        ' For a job type, the text "gJ200 On my way" is split into the first character as the
        ' result, the characters up to the first space as the job ID, and the rest as the text.
        Dim job = Decode(GenerateMessageLine("VAN2", "APRS", MT.JobAccept, "VAN2", "IMSG", "gJ200 On my way", "ISERV1234567890"))
        Assert.Equal(MT.JobAccept, job.APRSPacketMessageType)
        Assert.Equal("g", job.APRSPacketMessageJobResult)
        Assert.Equal("J200", job.APRSPacketMessageJobID)
        Assert.Equal("On my way", job.APRSPacketMessageText)
        ' '!' is not a type the decoder knows, so the message still counts as good but has type
        ' UnknownMessage.
        Dim odd = Decode("VAN1>APRS:UI!VAN1    ISERV   ISERV1234567890What")
        Assert.True(odd.APRSMessageGood)
        Assert.Equal(MT.UnknownMessage, odd.APRSPacketMessageType)
        ' A '>' status line is neither a message nor a position, so the type stays at Null.
        Dim neither = Decode("VAN1>APRS:>just status")
        Assert.False(neither.APRSMessageGood Or neither.APRSPositionGood)
        Assert.Equal(MT.Null, neither.APRSPacketMessageType)
    End Sub

    <Fact> Public Sub PositionReportCarriesAPosition()
        ' The message's text is itself a '!' position, so the message and position flags are both
        ' set; "3330.00S" gives -(33 + 30 / 60) = -33.5.
        Dim a = Decode(GenerateMessageLine("VAN1", "APRS", MT.PositionReport, "VAN1", "ISERV", "!3330.00S/15115.00E>090/010", "ISERV1234567890"))
        Assert.True(a.APRSMessageGood And a.APRSPositionGood)
        Assert.Equal(-33.5, a.APRSPacketLatDouble, 6)
    End Sub

    <Fact> Public Sub ShortSequencesAreReplacedByNewDistinctOnes()
        ' The sequence "0" is too short to use, so GetMessageIDfromLine replaces it with ISERV and
        ' ten digits, and the two calls give different IDs.
        Dim one As String = GenerateMessageLine("ISERV", "VAN1", MT.UserAdd, "ISERV", "VAN1", "VAN2", "0")
        Dim two As String = GenerateMessageLine("ISERV", "VAN1", MT.UserAdd, "ISERV", "VAN1", "VAN3", "0")
        Dim q = Queue()
        Assert.Matches("^ISERV\d{10}$", q.GetMessageIDfromLine(one))
        Assert.NotEqual(q.GetMessageIDfromLine(one), q.GetMessageIDfromLine(two))
    End Sub

    <Fact> Public Sub GeneratedPositionLineIsReadBack()
        Dim line As String = GeneratePositionLine("VAN3", "APRS", -33.5, 151.25, 12, 270, 150, "Fred Smith")
        ' -33.5 becomes 33 degrees and 0.5 × 60 = 30.00 minutes S; 151.25 becomes 151 degrees and
        ' 15.00 minutes E; 270 and 12 are written as "270/012", and 150 as the six digits
        ' "A=000150" before the comment text.
        Assert.Equal("VAN3>APRS:!3330.00S/15115.00E>270/012/A=000150 Fred Smith", line)
        Dim a = Decode(line)
        Assert.Equal(-33.5, a.APRSPacketLatDouble, 6)
        Assert.Equal(151.25, a.APRSPacketLongDouble, 6)
        Assert.Equal(150.0, a.APRSPacketAltitude)
    End Sub
End Class
