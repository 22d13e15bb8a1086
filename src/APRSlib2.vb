Option Strict Off
Option Explicit On
Option Compare Binary
Imports System.Globalization
''' <summary>
''' Splits one received line into source, destination and payload, then sends a payload starting
''' with "UI" to the fixed-offset message reader and any other payload that looks like a position to
''' the position reader. A message of type PositionReport also passes its text through the position
''' reader. Every call first clears all results, so the properties only describe the latest line.
''' Position reading branches into an NMEA RMC parser and a plain APRS parser, which share one
''' coordinate reader and one digit check. The result fields are plain members with no locking, so
''' each decode overwrites what the previous one left.
''' </summary>
Public Class APRSlib2
    '================================================================
    '	Description			:Decoder for the packets iServ receives
    '	Class Outline
    '	===================
    '	aprs_decode reads  SOURCE>DEST[,PATH]:payload  where the payload is
    '	  - a message  : UI + type + from(8) + to(8) + sequence(15) + text
    '	  - a position : $GPRMC,... or the plain APRS !ddmm.mmN/dddmm.mmE>...
    '	and leaves the results in the read only properties below.
    '	Counted from the first ":" (position p) a message has its type at p+3,
    '	from at p+4..p+11, to at p+12..p+19, sequence at p+20..p+34, text from p+35.
    '================================================================

    ' Each value is the character code that stands at the type position (p+3)
    Public Enum MessageType
        ''' <summary>
        ''' The "nothing decoded" value. DecodeMessage never assigns it, even when the character at
        ''' p+3 has code 0; that case becomes UnknownMessage.
        ''' </summary>
        Null = 0
        ''' <summary>
        ''' A blank at p+3. DecodeMessage derives APRSPacketMessageAck from this value alone.
        ''' </summary>
        Ack = 32                    ' " "
        ''' <summary>
        ''' DecodeMessage also uses this value for any character at p+3 whose code is not listed in
        ''' this enum.
        ''' </summary>
        UnknownMessage = 77         ' "M"
        Version = 78                ' "N"
        UnitPowerUp = 79            ' "O"
        UnitPowerDown = 80          ' "P"
        Login = 81                  ' "Q"
        Logout = 82                 ' "R"
        BinLift = 83                ' "S"
        PhoneCallIn = 84            ' "T"
        PhoneCallOut = 85           ' "U"
        PhoneCallDuraction = 86     ' "V"
        OverSpeed = 87              ' "W"
        Accident = 88               ' "X"
        Emergency = 89              ' "Y"
        Police = 90                 ' "Z"
        Fire = 91                   ' "["
        Ambulance = 92              ' "\"
        PhoneUnlock = 93            ' "]"
        PhoneLock = 94              ' "^"
        GpsRateChange = 95          ' "_"
        FuelPurchase = 96           ' "`"
        P2PMessage = 97             ' "a"
        JobAdd = 98                 ' "b"
        JobDelete = 99              ' "c"
        JobDecline = 100            ' "d"
        DelayNotify = 101           ' "e"
        MechanicalProblem = 102     ' "f"
        ''' <summary>
        ''' JobAdd, JobDelete, JobDecline, JobAccept and JobComplete are the only types whose text
        ''' DecodeMessage splits into a status character and a JobID.
        ''' </summary>
        JobAccept = 103             ' "g"
        JobComplete = 104           ' "h"
        BinLiftSample = 105         ' "i"
        RequestPosAndSpeed = 106    ' "j"
        GotoPosition = 107          ' "k"
        ''' <summary>
        ''' The text after the sequence of this type is passed to DecodePosition, which fills the
        ''' position results.
        ''' </summary>
        PositionReport = 108        ' "l"
        SMSmessage = 109            ' "m"
        EmailMessage = 110          ' "n"
        UserAdd = 111               ' "o"
        UserGetAll = 112            ' "p"
        FileDataTransfer = 113      ' "q"
        FileDelete = 114            ' "r"
        FileRename = 115            ' "s"
        FileAttrib = 116            ' "t"
        GetAllJobs = 117            ' "u"
        MessageRead = 118           ' "v"
        FileClose = 119             ' "w"
        FileOpen = 120              ' "x"
        FileStatus = 121            ' "y"
        UserAuthorized = 122        ' "z"
    End Enum

    '================================================================================
    ' Results of the last aprs_decode
    '================================================================================
    Private mSource As String = ""
    Private mDest As String = ""
    Private mPositionGood As Boolean
    Private mLat As Double
    Private mLong As Double
    ''' <summary>
    ''' Date has no null value, so a decode that reads no position leaves this at Nothing, which is
    ''' DateTime.MinValue.
    ''' </summary>
    Private mDateTime As Date
    Private mSpeed As Double
    Private mCourse As Double
    Private mAltitude As Double
    Private mFailure As String = ""
    Private mMessageGood As Boolean
    Private mMessageType As MessageType = MessageType.Null
    Private mMessageAck As Boolean
    Private mMessageFrom As String = ""
    Private mMessageTo As String = ""
    Private mMessageSeq As String = ""
    Private mMessageText As String = ""
    ''' <summary>
    ''' Set from the local clock when the message is decoded. No date or time is read from the
    ''' packet.
    ''' </summary>
    Private mMessageDateTime As Date
    Private mMessageJobResult As String = ""
    Private mMessageJobID As String = ""

    Public ReadOnly Property APRSPacketSource() As String
        Get
            Return mSource
        End Get
    End Property
    Public ReadOnly Property APRSPacketDest() As String
        Get
            Return mDest
        End Get
    End Property
    ''' <summary>
    ''' True only after DecodePosition succeeded, whether on a direct position payload or on the
    ''' text of a PositionReport message.
    ''' </summary>
    Public ReadOnly Property APRSPositionGood() As Boolean
        Get
            Return mPositionGood
        End Get
    End Property
    ' decimal degrees, south negative
    Public ReadOnly Property APRSPacketLatDouble() As Double
        Get
            Return mLat
        End Get
    End Property
    ' decimal degrees, west negative
    Public ReadOnly Property APRSPacketLongDouble() As Double
        Get
            Return mLong
        End Get
    End Property
    ' UTC. Kind is left Unspecified: positionsAddUpdate adds the local offset
    ' itself, which TimeZone.GetUtcOffset does not give for a Utc kind.
    Public ReadOnly Property APRSPacketDateTime() As Date
        Get
            Return mDateTime
        End Get
    End Property
    ' knots
    Public ReadOnly Property APRSPacketSpeed() As Double
        Get
            Return mSpeed
        End Get
    End Property
    ''' <summary>
    ''' Whatever the packet carried, with no range check: the RMC course field, or ccc from a plain
    ''' position. It is 0 when absent.
    ''' </summary>
    Public ReadOnly Property APRSPacketcourse() As Double
        Get
            Return mCourse
        End Get
    End Property
    ' feet, as written in /A=
    Public ReadOnly Property APRSPacketAltitude() As Double
        Get
            Return mAltitude
        End Get
    End Property
    ' why a position payload could not be read ("" when it could)
    Public ReadOnly Property APRSPacketFailure() As String
        Get
            Return mFailure
        End Get
    End Property
    ''' <summary>
    ''' True whenever the line held the full message header up to the sequence, whatever the type
    ''' and even if an embedded position failed.
    ''' </summary>
    Public ReadOnly Property APRSMessageGood() As Boolean
        Get
            Return mMessageGood
        End Get
    End Property
    Public ReadOnly Property APRSPacketMessageType() As MessageType
        Get
            Return mMessageType
        End Get
    End Property
    Public ReadOnly Property APRSPacketMessageAck() As Boolean
        Get
            Return mMessageAck
        End Get
    End Property
    Public ReadOnly Property APRSPacketMessageFrom() As String
        Get
            Return mMessageFrom
        End Get
    End Property
    Public ReadOnly Property APRSPacketMessageTo() As String
        Get
            Return mMessageTo
        End Get
    End Property
    ' the 15 characters as they stand in the line (as GetMessageIDfromLine reads them)
    Public ReadOnly Property APRSPacketMessageSeq() As String
        Get
            Return mMessageSeq
        End Get
    End Property
    Public ReadOnly Property APRSPacketMessageText() As String
        Get
            Return mMessageText
        End Get
    End Property
    Public ReadOnly Property APRSPacketMessageDateTime() As Date
        Get
            Return mMessageDateTime
        End Get
    End Property
    ' job messages only: the status character in front of the JobID
    Public ReadOnly Property APRSPacketMessageJobResult() As String
        Get
            Return mMessageJobResult
        End Get
    End Property
    ' job messages only, "" for every other type
    Public ReadOnly Property APRSPacketMessageJobID() As String
        Get
            Return mMessageJobID
        End Get
    End Property

    '================================================================================
    ' Class Methods
    '================================================================================
    Private Sub ClearResults()
        ' Called first by every aprs_decode, so an early exit leaves every property at these
        ' defaults rather than at values from an earlier line.
        mSource = ""
        mDest = ""
        mPositionGood = False
        mLat = 0
        mLong = 0
        mDateTime = Nothing
        mSpeed = 0
        mCourse = 0
        mAltitude = 0
        mFailure = ""
        mMessageGood = False
        mMessageType = MessageType.Null
        mMessageAck = False
        mMessageFrom = ""
        mMessageTo = ""
        mMessageSeq = ""
        mMessageText = ""
        mMessageDateTime = Nothing
        mMessageJobResult = ""
        mMessageJobID = ""
    End Sub

    Public Sub aprs_decode(ByVal line As String)
        Dim p As Integer
        Dim gt As Integer
        Dim header As String
        Dim payload As String

        ClearResults()
        ' A null line leaves all results cleared.
        If line Is Nothing Then Exit Sub
        ' Drops trailing CR/LF so they do not end up in the message text or in the last field of a
        ' position.
        line = line.TrimEnd(ChrW(13), ChrW(10))

        ' The first colon splits header from payload, so later colons belong to the payload. InStr
        ' is 1-based and gives 0 when the colon is absent, so p < 2 rejects both a missing colon
        ' and an empty header. Example: in "N0CALL>APRS,WIDE1-1:!4903.50N/07201.75W-", p = 20.
        p = InStr(line, ":")
        If p < 2 Then Exit Sub
        header = Left(line, p - 1)
        gt = InStr(header, ">")
        ' The ">" must be inside the header with at least one source character before it.
        If gt < 2 Then Exit Sub
        mSource = Left(header, gt - 1)
        mDest = Mid(header, gt + 1)
        ' Keeps the destination only up to the first comma and drops the path. Example:
        ' "APRS,WIDE1-1" becomes "APRS".
        If InStr(mDest, ",") > 0 Then
            mDest = Left(mDest, InStr(mDest, ",") - 1)
        End If

        payload = Mid(line, p + 1)
        ' The "UI" test comes first, so a message payload never reaches the position path. A
        ' payload that is neither leaves only source and destination set, with both Good flags
        ' False.
        If Left(payload, 2) = "UI" Then
            DecodeMessage(line, p)
        ElseIf IsPositionPayload(payload) Then
            DecodePosition(payload)
        End If
    End Sub

    ''' <summary>
    ''' Takes the whole line and the colon position rather than the payload, because all offsets in
    ''' the class outline are counted from p.
    ''' </summary>
    Private Sub DecodeMessage(ByVal line As String, ByVal p As Integer)
        Dim code As Integer
        Dim text As String
        Dim blank As Integer

        ' the whole header up to the end of the sequence must be there
        If Len(line) < p + 34 Then Exit Sub

        ' The sequence ends at p+34. With p = 20, a line needs at least 54 characters, and the
        ' type character sits at position 23, just after "UI".
        code = AscW(Mid(line, p + 3, 1))
        ' Null is a defined member, so code 0 has to be excluded explicitly to keep Null meaning
        ' "not decoded".
        If code <> MessageType.Null And [Enum].IsDefined(GetType(MessageType), code) Then
            mMessageType = CType(code, MessageType)
        Else
            mMessageType = MessageType.UnknownMessage
        End If
        mMessageAck = (mMessageType = MessageType.Ack)
        ' From and To are trimmed of padding. The sequence on the next lines is kept untrimmed.
        mMessageFrom = Trim(Mid(line, p + 4, 8))
        mMessageTo = Trim(Mid(line, p + 12, 8))
        mMessageSeq = Mid(line, p + 20, 15)
        ' Empty when the line ends exactly at the sequence.
        text = Mid(line, p + 35)
        mMessageDateTime = Now

        Select Case mMessageType
            Case MessageType.JobAdd, MessageType.JobDelete, MessageType.JobDecline,
                 MessageType.JobAccept, MessageType.JobComplete
                ' status character & JobID & " " & text
                If Len(text) > 0 Then
                    mMessageJobResult = Left(text, 1)
                    text = Mid(text, 2)
                    blank = InStr(text, " ")
                    If blank > 0 Then
                        mMessageJobID = Left(text, blank - 1)
                        text = Mid(text, blank + 1)
                    Else
                        ' With no blank, the rest after the status character is the JobID and no
                        ' text remains.
                        mMessageJobID = text
                        text = ""
                    End If
                End If
            Case MessageType.PositionReport
                ' Success or failure here does not change mMessageGood. APRSPacketFailure tells
                ' why a position could not be read, and the message text below still holds the raw
                ' text.
                DecodePosition(text)
        End Select
        mMessageText = text
        mMessageGood = True
    End Sub

    ''' <summary>
    ''' Looks only at the leading characters. It is shared by aprs_decode, which routes on it, and
    ''' by DecodePosition, which re-checks text from PositionReport messages.
    ''' </summary>
    Private Shared Function IsPositionPayload(ByVal payload As String) As Boolean
        If Left(payload, 6) = "$GPRMC" Then Return True
        Select Case Left(payload, 1)
            Case "!", "=", "/", "@"
                Return True
        End Select
        Return False
    End Function

    ' Reads a position payload into the position results (cleared by aprs_decode); on
    ' failure they stay cleared and APRSPacketFailure says why.
    Private Sub DecodePosition(ByVal payload As String)
        Dim ok As Boolean
        Dim lat, lon, speed, course, altitude As Double
        Dim posTime As Date
        Dim why As String = ""

        ' The final Else ("not a position") can only be reached through a PositionReport message,
        ' because aprs_decode calls this only after IsPositionPayload returned True.
        If Left(payload, 6) = "$GPRMC" Then
            ok = ReadGPRMC(payload, lat, lon, speed, course, posTime, why)
        ElseIf IsPositionPayload(payload) Then
            ok = ReadPlainPosition(payload, lat, lon, speed, course, altitude, why)
            ' Plain positions carry no usable date. Even the timestamp of "/" and "@" is skipped
            ' by ReadPlainPosition, so the time is the decode moment in UTC, with the kind left
            ' Unspecified as the property comment requires.
            posTime = DateTime.SpecifyKind(DateTime.UtcNow, DateTimeKind.Unspecified)
        Else
            why = "not a position"
        End If

        ' Results are copied only on success. The readers may have written lat and lon before
        ' failing on a later field, and those values are discarded here.
        If ok Then
            mPositionGood = True
            mLat = lat
            mLong = lon
            mSpeed = speed
            mCourse = course
            mAltitude = altitude
            mDateTime = posTime
        Else
            mFailure = why
        End If
    End Sub

    ' $GPRMC,hhmmss[.sss],A,ddmm.mmm,N,dddmm.mmm,E,knots,course,ddmmyy,...
    Private Shared Function ReadGPRMC(ByVal sentence As String, ByRef lat As Double, ByRef lon As Double,
        ByRef speed As Double, ByRef course As Double, ByRef posTime As Date, ByRef why As String) As Boolean
        Dim fields() As String
        Dim i As Integer
        Dim hh, mi, ss, dd, mo, yy As Integer
        Dim fraction As Double

        ' The checksum is only cut off, not verified.
        If InStr(sentence, "*") > 0 Then
            sentence = Left(sentence, InStr(sentence, "*") - 1)    ' drop the checksum
        End If
        fields = Split(sentence, ",")
        For i = 0 To UBound(fields)
            fields(i) = Trim(fields(i))
        Next
        ' The date is at index 9, so fewer than 10 fields cannot be read.
        If UBound(fields) < 9 Then
            why = "too few fields"
            Return False
        End If
        ' Only status "A" is accepted; any other status, empty included, fails.
        If fields(2) <> "A" Then
            why = "status " & fields(2) & " (no fix)"
            Return False
        End If
        ' time
        If Len(fields(1)) < 6 Or Not AllDigits(Left(fields(1), 6)) Then
            why = "bad time"
            Return False
        End If
        hh = CInt(Mid(fields(1), 1, 2))
        mi = CInt(Mid(fields(1), 3, 2))
        ss = CInt(Mid(fields(1), 5, 2))
        fraction = 0
        If Len(fields(1)) > 6 Then
            ' The part after the six digits is prefixed with "0". Example: "123519.500" gives
            ' ".500", read as "0.500" = 0.5.
            If Not Double.TryParse("0" & Mid(fields(1), 7), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, fraction) Then
                why = "bad time"
                Return False
            End If
        End If
        ' Second 60 is rejected along with any hour over 23 or minute over 59.
        If hh > 23 Or mi > 59 Or ss > 59 Then
            why = "bad time"
            Return False
        End If
        ' latitude / longitude
        If Not ReadCoordinate(fields(3), fields(4), 0, 90, "N", "S", lat) Then
            why = "bad latitude"
            Return False
        End If
        If Not ReadCoordinate(fields(5), fields(6), 0, 180, "E", "W", lon) Then
            why = "bad longitude"
            Return False
        End If
        ' speed (knots) and course, empty means 0
        speed = 0
        If Len(fields(7)) > 0 Then
            If Not Double.TryParse(fields(7), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, speed) Then
                why = "bad speed"
                Return False
            End If
        End If
        course = 0
        If Len(fields(8)) > 0 Then
            If Not Double.TryParse(fields(8), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, course) Then
                why = "bad course"
                Return False
            End If
        End If
        ' date
        If Len(fields(9)) <> 6 Or Not AllDigits(fields(9)) Then
            why = "bad date"
            Return False
        End If
        dd = CInt(Mid(fields(9), 1, 2))
        mo = CInt(Mid(fields(9), 3, 2))
        yy = CInt(Mid(fields(9), 5, 2))
        ' Years are always taken as 2000 + yy, so "99" means 2099. DaysInMonth catches impossible
        ' days. Example: "290223" gives day 29 of month 2 in 2023, which has 28 days, so the date
        ' is bad.
        If mo < 1 Or mo > 12 Or dd < 1 Or dd > DateTime.DaysInMonth(2000 + yy, mo) Then
            why = "bad date"
            Return False
        End If
        posTime = New DateTime(2000 + yy, mo, dd, hh, mi, ss, DateTimeKind.Unspecified)
        ' Floor turns 0.500 into 500 ms and 0.9999 into 999 ms, never rounding up into the next
        ' second.
        posTime = posTime.AddMilliseconds(Math.Floor(fraction * 1000))
        Return True
    End Function

    ' ! or = then ddmm.mmN, table, dddmm.mmE, symbol ; / or @ have a 7 character timestamp first.
    ' Optional ccc/sss right after the symbol, /A=nnnnnn anywhere in the comment.
    Private Shared Function ReadPlainPosition(ByVal payload As String, ByRef lat As Double, ByRef lon As Double,
        ByRef speed As Double, ByRef course As Double, ByRef altitude As Double, ByRef why As String) As Boolean
        Dim body As String
        Dim comment As String
        Dim a As Integer
        Dim altText As String
        Dim altValue As Integer

        ' "/" and "@" are followed by a 7-character timestamp, so the body starts at character 9.
        ' For "!" and "=" it starts at character 2.
        If Left(payload, 1) = "/" Or Left(payload, 1) = "@" Then
            body = Mid(payload, 9)
        Else
            body = Mid(payload, 2)
        End If
        ' 19 characters are needed: latitude at 1-7, hemisphere at 8, symbol table at 9, longitude
        ' at 10-17, hemisphere at 18, symbol at 19.
        If Len(body) < 19 Then
            why = "too short"
            Return False
        End If
        ' Plain APRS fixes the integer digits at 4 for latitude and 5 for longitude. Example:
        ' "4903.50" with "N" gives 49 + 3.50/60 = 49.0583.
        If Not ReadCoordinate(Mid(body, 1, 7), Mid(body, 8, 1), 4, 90, "N", "S", lat) Then
            why = "bad latitude"
            Return False
        End If
        If Not ReadCoordinate(Mid(body, 10, 8), Mid(body, 18, 1), 5, 180, "E", "W", lon) Then
            why = "bad longitude"
            Return False
        End If

        ' Everything after the symbol character.
        comment = Mid(body, 20)
        speed = 0
        course = 0
        If Len(comment) >= 7 Then
            ' The course/speed block is only recognised at the very start of the comment. Example:
            ' "088/036" gives course 88 and speed 36.
            If Mid(comment, 4, 1) = "/" And AllDigits(Mid(comment, 1, 3)) And AllDigits(Mid(comment, 5, 3)) Then
                course = CInt(Mid(comment, 1, 3))
                speed = CInt(Mid(comment, 5, 3))
            End If
        End If
        altitude = 0
        a = InStr(comment, "/A=")
        If a > 0 Then
            ' Exactly six characters must follow "/A=". Example: "/A=001234" gives 1234, and a
            ' leading sign is accepted. Fewer characters, or text that does not parse, leaves the
            ' altitude at 0.
            altText = Mid(comment, a + 3, 6)
            If Len(altText) = 6 AndAlso Integer.TryParse(altText, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, altValue) Then
                altitude = altValue
            End If
        End If
        ' The comment part is optional, so a body of exactly 19 characters still succeeds.
        Return True
    End Function

    ' ddmm.mm / dddmm.mmm and its hemisphere letter into decimal degrees, negative for the
    ' negative letter. intDigits is the exact number of digits before the point (0 = any, at least 3).
    Private Shared Function ReadCoordinate(ByVal value As String, ByVal hemisphere As String, ByVal intDigits As Integer,
        ByVal maxDegrees As Integer, ByVal positive As String, ByVal negative As String, ByRef result As Double) As Boolean
        Dim dot As Integer
        Dim intPart As String
        Dim degrees As Integer
        Dim minutes As Double

        result = 0
        value = Trim(value)
        ' Without a dot the whole value is the integer part and the minutes have no fraction.
        dot = InStr(value, ".")
        If dot > 0 Then
            intPart = Left(value, dot - 1)
        Else
            intPart = value
        End If
        ' At least three digits are needed: two for minutes and at least one for degrees.
        If Len(intPart) < 3 Or Not AllDigits(intPart) Then Return False
        If intDigits > 0 And Len(intPart) <> intDigits Then Return False
        ' Degrees are all but the last two integer digits. The minutes text starts at those two
        ' digits, including the fraction. Example: "07201.75" gives intPart "07201", degrees 72
        ' and minutes "01.75" = 1.75, so 72 + 1.75/60 = 72.0292.
        degrees = CInt(Left(intPart, Len(intPart) - 2))
        If Not Double.TryParse(Mid(value, Len(intPart) - 1), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, minutes) Then
            Return False
        End If
        ' Minutes of 60 or more are not a valid ddmm value.
        If minutes >= 60 Then Return False
        result = degrees + minutes / 60
        ' Strictly greater, so exactly 90 or 180 passes, while 90 degrees 30 minutes fails.
        If result > maxDegrees Then
            result = 0
            Return False
        End If
        ' UCase makes a lower-case hemisphere letter acceptable. The positive case has no body, so
        ' the value stays positive.
        Select Case UCase(hemisphere)
            Case positive
            Case negative
                result = -result
            Case Else
                ' Every failure after result was computed resets it to 0, so a False return always
                ' comes with result 0.
                result = 0
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Empty is not digits. Under Option Compare Binary, the comparison lets only the ASCII
    ''' characters 0 to 9 pass.
    ''' </summary>
    Private Shared Function AllDigits(ByVal value As String) As Boolean
        Dim i As Integer
        If Len(value) = 0 Then Return False
        For i = 1 To Len(value)
            If Mid(value, i, 1) < "0" Or Mid(value, i, 1) > "9" Then Return False
        Next
        Return True
    End Function
End Class
