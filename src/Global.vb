Option Strict Off
Option Explicit On

''' <summary>
''' Any one-string Sub fits; Control.Invoke can run it on the UI thread.
''' </summary>
Public Delegate Sub StatusInvoker(ByVal t As String)

''' <summary>
''' Builds the lines iServ sends: messages (SOURCE>DEST:UI + type + from(8) + to(8)
''' + sequence(15) + text) and plain APRS positions, both read back by APRSlib2.aprs_decode.
''' </summary>
Public Module APRSLines
    Private ReadOnly lckSequence As New Object
    Private LastSequence As Long

    ''' <summary>
    ''' A Seq of 15 characters is kept (acks echo the original's); a shorter one
    ''' is replaced by a new GenerateMessageSequence, a longer one is cut to 15.
    ''' </summary>
    Public Function GenerateMessageLine(ByVal Source As String, ByVal Dest As String, ByVal MsgType As APRSlib2.MessageType,
        ByVal FromCall As String, ByVal ToCall As String, ByVal Text As String, ByVal Seq As String) As String
        If Len(Seq) < 15 Then
            Seq = GenerateMessageSequence()
        ElseIf Len(Seq) > 15 Then
            Seq = Left(Seq, 15)
        End If
        Return Source & ">" & Dest & ":UI" & ChrW(CInt(MsgType)) & Left(FromCall & Space(8), 8) & Left(ToCall & Space(8), 8) & Seq & Text
    End Function

    ''' <summary>
    ''' "ISERV" and 10 digits of seconds since 1970 (local clock, as LogUpdateJob
    ''' writes its MyMessageSeq); never the same twice, even within one second.
    ''' </summary>
    Public Function GenerateMessageSequence() As String
        Dim seconds As Long
        SyncLock lckSequence
            seconds = DateDiff(DateInterval.Second, DateSerial(1970, 1, 1), Now)
            If seconds <= LastSequence Then
                seconds = LastSequence + 1
            End If
            LastSequence = seconds
        End SyncLock
        Return "ISERV" & seconds.ToString("0000000000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' CALL>DEST:!ddmm.mmN/dddmm.mmE>ccc/sss/A=aaaaaa Driver
    ''' (course and speed in knots 3 digits, altitude in feet 6 digits)
    ''' </summary>
    Public Function GeneratePositionLine(ByVal Callsign As String, ByVal Dest As String, ByVal Lat As Double, ByVal Lon As Double,
        ByVal Speed As Double, ByVal Heading As Double, ByVal Altitude As Double, ByVal Driver As String) As String
        Dim myline As String

        myline = Callsign & ">" & Dest & ":!"
        myline = myline & DegreesMinutes(Math.Abs(Lat), "00") & IIf(Lat < 0, "S", "N") & "/"
        myline = myline & DegreesMinutes(Math.Abs(Lon), "000") & IIf(Lon < 0, "W", "E") & ">"
        myline = myline & Format(Heading, "000") & "/" & Format(Speed, "000") & "/A=" & Format(Altitude, "000000")
        If Len(Driver) > 0 Then
            myline = myline & " " & Driver
        End If
        Return myline
    End Function

    ' degrees (2 or 3 digits) and minutes to two decimals, with no 60.00 minutes
    Private Function DegreesMinutes(ByVal value As Double, ByVal DegreeFormat As String) As String
        Dim hundredths As Long
        Dim degrees As Long
        hundredths = CLng(Math.Round(value * 6000, MidpointRounding.AwayFromZero))
        degrees = hundredths \ 6000
        Return degrees.ToString(DegreeFormat, Globalization.CultureInfo.InvariantCulture) &
            ((hundredths - degrees * 6000) / 100).ToString("00.00", Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
