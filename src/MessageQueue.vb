Option Strict Off
Option Explicit On
Option Compare Binary
Imports System.IO
''' <summary>
''' Links the host form's grids to a shared APRSlib2 decoder and an OleDb database. ProcessLine
''' decodes each incoming line and then updates the positions grid, writes XML files and queues
''' replies. Replies go through AddToOutgoing into the outgoing queue grid, and DeleteFromList
''' removes them again when an acknowledgement comes back.
''' </summary>
Public Class MessageQueue
	'================================================================
	'	Description			:Declarations for iServ Holder classes
	'	Class Outline
	'	===================
	'	Private Declarations
	'	=====================
	'	Public Declarations
	'	=====================
	'	Propery delerations
	'	=====================
	'================================================================
	' General Class Property Variables
	'================================================================================
	'================================================================================
	' Variables concerned with AX_Spread control CLass Properties
	'================================================================================
	Private APRSlib2 As New APRSlib2
	''' <summary>
	''' connType and connString are both recorded by OpenDatabase, but only connString is used here,
	''' to build DataBaseConnection.
	''' </summary>
	Private connType As Integer
	Private connString As String
	''' <summary>
	''' Directory for the XML files that ProcessLine passes to every XML logger. When set through
	''' PositionDirectory it always ends in a backslash, because the loggers append the file name
	''' directly.
	''' </summary>
	Dim txtPositionDirectory As String
	''' <summary>
	''' Grid of live connections. LoginUser reads and writes it only while holding
	''' parent.lckSpreadConnections.
	''' </summary>
	Private ConnectionsList As FarPoint.Win.Spread.FpSpread
	''' <summary>
	''' Outgoing queue grid, using 1-based rows and columns as given by the MessageQueue_ constants.
	''' AddToOutgoing appends rows and DeleteFromList removes them.
	''' </summary>
	Private messagequeue As AxFPSpread.AxvaSpread
	Private MultiObject As AxFPSpread.AxvaSpread
	Private SingleObject
	''' <summary>
	''' Driver sheet, read with 0-based columns: 0 driver ID, 1 name, 2 phone level, 3 PIN, 4
	''' display name.
	''' </summary>
	Private Driverlist As FarPoint.Win.Spread.FpSpread
	''' <summary>
	''' Vehicle sheet, read with 0-based columns: 0 vehicle ID, 2 callsign, 4 driver ID.
	''' </summary>
	Private vehiclelist As FarPoint.Win.Spread.FpSpread
	''' <summary>
	''' Latest-position grid with one row per callsign, using columns named by frmMain.Positions.
	''' positionsAddUpdate changes it under lckPositions.
	''' </summary>
	Private fpPositions As FarPoint.Win.Spread.FpSpread
	''' <summary>
	''' Created but not opened by OpenDatabase. Every query here passes it to an OleDbDataAdapter,
	''' which opens a closed connection for Fill or Update and closes it again afterwards.
	''' </summary>
	Private DataBaseConnection As OleDb.OleDbConnection
	''' <summary>
	''' Late-bound under Option Strict Off. LoginUser locks on its lckSpreadConnections member, so
	''' the object passed in must expose that member.
	''' </summary>
	Private parent		' form that called us
	'Private Enum for AXvaSpread connections spread
	Const axvaspreadconnections_LocalPort As Integer = 1
	Const axvaspreadconnections_LocalAddress As Integer = 2
	Const axvaspreadconnections_RemotePort As Integer = 3
	Const axvaspreadconnections_RemoteAddress As Integer = 4
	Const axvaspreadconnections_StreamID As Integer = 5
	Const axvaspreadconnections_DataLine As Integer = 6
	Const axvaspreadconnections_User As Integer = 7
	Const axvaSpreadConnections_Outstanding As Integer = 8
	Const axvaSpreadConnections_LastRX As Integer = 9
	Const axvaSpreadConnections_Driver As Integer = 10
	Const axvaSpreadConnections_Disconnect As Integer = 11
	'================================================================================
	' Class Methods
	'==========================================================
	Public lckPositions As New Object
	''' <summary>
	''' These read-only properties pass through the shared decoder's state. They therefore describe
	''' the line last decoded by aprs_decode or the default property. Lines decoded inside
	''' ProcessLine do not change them, because ProcessLine uses its own decoder.
	''' </summary>
	Public ReadOnly Property APRSpacketMessageFrom()
		Get
			APRSpacketMessageFrom = APRSlib2.APRSPacketMessageFrom
		End Get
	End Property
	Public ReadOnly Property APRSpacketMessageTo()
		Get
			APRSpacketMessageTo = APRSlib2.APRSPacketMessageTo
		End Get
	End Property
	Public ReadOnly Property APRSpacketMessageSeq()
		Get
			APRSpacketMessageSeq = APRSlib2.APRSPacketMessageSeq
		End Get
	End Property
	Public ReadOnly Property APRSPacketMessageack()
		Get
			APRSPacketMessageack = APRSlib2.APRSPacketMessageAck
		End Get
	End Property
	Public ReadOnly Property APRSMessageGood()
		Get
			APRSMessageGood = APRSlib2.APRSMessageGood
		End Get
	End Property
	Public ReadOnly Property APRSPositionGood()
		Get
			APRSPositionGood = APRSlib2.APRSPositionGood
		End Get
	End Property
	''' <summary>
	''' Decodes the line into the shared decoder and rebuilds the position as an RMC sentence.
	''' ProcessLine calls it as Me(InputLine). A decoded latitude and longitude that are both
	''' exactly 0 count as no position: the result is then the input followed by "GPRMC" and the
	''' failure text, or an empty string when there is no failure text.
	''' </summary>
	Default Public ReadOnly Property APRSGPRMCLine(ByVal inputline As String)
		Get
			APRSlib2.aprs_decode(inputline)
			Dim Latdirection As String
			Dim LongDirection As String
			Dim tmplat As Double
			Dim tmplong As Double
			Dim myline As String
			If APRSlib2.APRSPacketLatDouble = 0 And APRSlib2.APRSPacketLongDouble = 0 Then
				If Len(APRSlib2.APRSPacketFailure) > 0 Then
					Return inputline & "GPRMC" & APRSlib2.APRSPacketFailure
				Else
					Return ""
				End If
			Else
				myline = "$GPRMC,"
				' The time field is the decoded time as HHmmss with no time-zone conversion,
				' followed by ".000" and status A.
				myline = myline & Format(APRSlib2.APRSPacketDateTime, "HHmmss") & ".000,A,"
				tmplat = APRSlib2.APRSPacketLatDouble
				If tmplat < 0 Then
					Latdirection = "S"
				Else
					Latdirection = "N"
				End If
				tmplat = Math.Abs(tmplat)
				' break down latitude
				myline = myline & Format(Int(tmplat), "00")
				tmplat = tmplat - Int(tmplat)
				tmplat = tmplat * 60
				myline = myline & Format(tmplat, "00.000")
				myline = myline & "," & Latdirection & ","
				tmplong = APRSlib2.APRSPacketLongDouble
				If tmplong < 0 Then
					LongDirection = "W"
				Else
					LongDirection = "E"
				End If
				tmplong = Math.Abs(tmplong)
				' break down longitude
				myline = myline & Format(Int(tmplong), "000")
				tmplong = tmplong - Int(tmplong)
				tmplong = tmplong * 60
				myline = myline & Format(tmplong, "00.000")
				myline = myline & "," & LongDirection
				' Speed and course are copied as decoded, followed by the date as ddMMyy, two
				' empty fields and CR LF.
				myline = myline & "," & Format(APRSlib2.APRSPacketSpeed, "") & "," & Format(APRSlib2.APRSPacketcourse, "")
				myline = myline & "," & Format(APRSlib2.APRSPacketDateTime, "ddMMyy") & ",," & vbCr & vbLf
				Return myline
			End If
		End Get
	End Property
	Private mcolClients As New Hashtable
	''' <summary>
	''' 1-based column numbers of the outgoing queue grid. AddToOutgoing fills every column except
	''' MessageQueue_Cancel.
	''' </summary>
	Const MessageQueue_FromCall As Integer = 1
	Const MessageQueue_ToCall As Integer = 2
	Const MessageQueue_Message As Integer = 3
	Const MessageQueue_MessageID As Integer = 4
	Const MessageQueue_Expiry As Integer = 5
	Const Messagequeue_Ack As Integer = 6
	Const MessageQueue_SendAt As Integer = 7
	Const MessageQueue_SendEvery As Integer = 8
	Const MessageQueue_Cancel As Integer = 9
	''' <summary>
	''' The setter adds a trailing backslash only when it is missing: "pos" becomes "pos\", while
	''' "pos\" is kept unchanged.
	''' </summary>
	Public Property PositionDirectory()
		Get
			PositionDirectory = txtPositionDirectory
		End Get
		Set(ByVal value)
			If Right$(CStr(value), 1) <> "\" Then
				txtPositionDirectory = value & "\"
			Else
				txtPositionDirectory = CStr(value)
			End If
		End Set
	End Property
    ''' <summary>
    ''' Each grid argument is cast to its control type, so passing an object of the wrong type
    ''' throws InvalidCastException here. The parent is kept as-is for late-bound use.
    ''' </summary>
    Public Sub New(ByVal objQueue As Object, ByVal users As Object, ByVal vehicles As Object, ByVal positions As Object, ByVal connections As Object, ByVal par As Object)
		MyBase.New()
		messagequeue = CType(objQueue, AxFPSpread.AxvaSpread)
		Driverlist = CType(users, FarPoint.Win.Spread.FpSpread)
		vehiclelist = CType(vehicles, FarPoint.Win.Spread.FpSpread)
		fpPositions = CType(positions, FarPoint.Win.Spread.FpSpread)
        ConnectionsList = CType(connections, FarPoint.Win.Spread.FpSpread)
		parent = par
    End Sub
    ''' <summary>
    ''' Removes queued rows whose from-call, to-call and message-ID cells all equal the arguments
    ''' exactly. AddToOutgoing stores calls in upper case, so the caller must pass upper-case calls
    ''' for a row to match.
    ''' </summary>
    Public Sub DeleteFromList(ByVal ToCall As String, ByVal FromCall As String, ByVal MsgID As String)
        Dim row As Integer
        'messagequeue
        System.Diagnostics.Debug.WriteLine("Del " & ToCall & " " & FromCall & "  " & MsgID)
        With messagequeue
            For row = 1 To .MaxRows
                .Row = row
                .Col = MessageQueue_FromCall
                If .Value = FromCall Then
                    .Col = MessageQueue_ToCall
                    If .Value = ToCall Then
                        .Col = MessageQueue_MessageID
                        If .Value = MsgID Then
                            .Row = row
                            .Row2 = row
                            ' Deletes the single row selected by Row and Row2, then shrinks
                            ' MaxRows by one to match.
                            .Action = FPSpread.ActionConstants.ActionDeleteRow
                            .MaxRows = .MaxRows - 1
                            Debug.WriteLine("Delete Worked")
                        End If
                    End If
                End If
            Next
        End With
	End Sub
	''' <summary>
	''' Only builds the connection object and returns it. Opening is left to the data adapters that
	''' use it.
	''' </summary>
	Public Function OpenDatabase(ByVal inconnType As Integer, ByVal InConnString As String) As System.Data.IDbConnection
		connType = inconnType
		connString = InConnString
		DataBaseConnection = New OleDb.OleDbConnection(connString)
		OpenDatabase = DataBaseConnection
	End Function


	''' <summary>
	''' Finds the first vehicle row whose column 2 equals VehicleName exactly and converts column 4
	''' with Val, so "17" gives 17, "5x" gives 5 and "" gives 0. When no row matches, the result is
	''' 0.
	''' </summary>
	Public Function GetDriverfromVehiclename(ByVal VehicleName As String) As Integer
		Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
		' driverlist is a spread
		spread = vehiclelist.ActiveSheet
		For vdriver = 0 To spread.RowCount - 1
			If spread.Cells(vdriver, 2).Text = VehicleName Then
				If spread.Cells(vdriver, 4).Text Is DBNull.Value Then
					GetDriverfromVehiclename = 0
				Else
					GetDriverfromVehiclename = Val(spread.Cells(vdriver, 4).Text)
				End If
				Exit Function
			End If
		Next
        If spread.RowCount Then
            GetDriverfromVehiclename = 0
        Else
            GetDriverfromVehiclename = 0
        End If
    End Function
	''' <summary>
	''' Writes the driver number, converted to text, into column 4 of the first vehicle row whose
	''' name matches exactly. It does nothing when Driverlist is Nothing and shows a message box
	''' when no row matches.
	''' </summary>
	Public Sub SetDriverforVehiclename(ByVal VehicleName As String, ByVal Driver As Integer)
		Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
		' driverlist is a spread
		spread = vehiclelist.ActiveSheet
		If Driverlist Is Nothing Then
			Exit Sub
		Else
			For vdriver = 0 To spread.RowCount - 1
				If spread.Cells(vdriver, 2).Text = VehicleName Then
					spread.Cells(vdriver, 4).Text = Driver
					Exit Sub
				End If
			Next
			mymsgbox("Cannot set driver from vehicle name", "iServ Error")
		End If
	End Sub
	''' <summary>
	''' When the driver grid exists, compares trimmed column 0 with the number as text, so 5 matches
	''' "5". It returns the trimmed callsign from column 2, or shows a message box and returns "0"
	''' when nothing matches. When Driverlist is Nothing, it falls through to the database lookup
	''' below.
	''' </summary>
	Public Function GetVehicleNamefromID(ByVal VehicleNumber As Integer) As String
		Dim vdriver As Integer
		' driverlist is a spread sheet
        Dim spread As FarPoint.Win.Spread.SheetView
		spread = vehiclelist.ActiveSheet
		If Driverlist Is Nothing Then
		Else
			For vdriver = 0 To spread.RowCount - 1
				If Trim(spread.Cells(vdriver, 0).Text) = Trim(VehicleNumber) Then
					If spread.Cells(vdriver, 2) Is DBNull.Value Then
						GetVehicleNamefromID = 0
					Else
						GetVehicleNamefromID = Trim(spread.Cells(vdriver, 2).Text)
					End If
					Exit Function
				End If
			Next
			mymsgbox("Cannot Get Vehicle Name from ID", "iServ Error")
            If spread.RowCount = 0 Then
                GetVehicleNamefromID = 0
            Else
                GetVehicleNamefromID = 0
            End If
            Exit Function
        End If
		spread = Nothing
		Dim strSQL As String
		Dim myDataAdapter As OleDb.OleDbDataAdapter
		Dim myDataset As DataSet
		Dim rowCount As Integer

		' Loads the whole VehicleDetails table and returns VehicleCallsign from the first row
		' whose VehicleNumber matches. With no match, the Boolean False becomes the string
		' "False".
		strSQL = "Select * from VehicleDetails"
		myDataAdapter = New OleDb.OleDbDataAdapter(strSQL, DataBaseConnection)
		myDataset = New DataSet
		myDataAdapter.Fill(myDataset, "VehicleDetails")
		Dim tblChanges As DataTable
		tblChanges = myDataset.Tables("VehicleDetails")
		For rowCount = 0 To tblChanges.Rows.Count - 1 ' For each row in the updated spreadsheet
			If tblChanges.Rows(rowCount)("VehicleNumber") = VehicleNumber Then
				GetVehicleNamefromID = tblChanges.Rows(rowCount)("VehicleCallsign").ToString
				Exit Function
			End If
		Next
		tblChanges = Nothing
		GetVehicleNamefromID = False
	End Function
	''' <summary>
	''' An empty callsign returns 0 at once. Otherwise it compares trimmed callsigns and converts
	''' column 0 with CInt, which throws when that text is not numeric. When nothing matches, it
	''' shows a message box and returns 0.
	''' </summary>
	Public Function GetVehicleIDfromName(ByVal VehicleCallsign As String) As Integer
		If VehicleCallsign = "" Then
			GetVehicleIDfromName = 0
			Exit Function
		End If
		Dim vdriver As Integer
		' driverlist is a spread
        Dim spread As FarPoint.Win.Spread.SheetView
		spread = vehiclelist.ActiveSheet
		If Driverlist Is Nothing Then
			Exit Function
		Else
			For vdriver = 0 To spread.RowCount - 1
				If Trim(spread.Cells(vdriver, 2).Text) = Trim(VehicleCallsign) Then
					GetVehicleIDfromName = CInt(spread.Cells(vdriver, 0).Text)
					Exit Function
				End If
			Next
			mymsgbox("Cannot get Vehicle ID from Name - VehicleCallsign = " & VehicleCallsign, "iServ Error")
            If spread.RowCount = 0 Then
                GetVehicleIDfromName = 0
            End If
		End If
		spread = Nothing
		GetVehicleIDfromName = 0
	End Function
	''' <summary>
	''' Compares trimmed column 0 with the driver number as text and returns column 1. When no row
	''' matches, the result is the string "0".
	''' </summary>
	Public Function getDriverNamefromID(ByVal DriverNumber As Integer) As String
		Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
		spread = Driverlist.ActiveSheet
		If Driverlist Is Nothing Then
			Exit Function
		Else
			For vdriver = 0 To spread.RowCount - 1
				If Trim(spread.Cells(vdriver, 0).Text) = Trim(DriverNumber) Then
					getDriverNamefromID = spread.Cells(vdriver, 1).Text
					Exit Function
				End If
			Next
            If spread.RowCount = 0 Then
                getDriverNamefromID = 0
            End If
		End If
		spread = Nothing
		getDriverNamefromID = 0
    End Function
    Public Sub mymsgbox(ByVal MessageText As String, ByVal MessageHeader As String)
        Dim msg As New myMessageBox
        msg.Create(MessageText, MessageHeader)
        msg.Show()
    End Sub
    ''' <summary>
    ''' Has no As clause, so it returns Object: the ID text from column 0 on an exact, untrimmed
    ''' name match, and 0 for an empty name or no match.
    ''' </summary>
    Public Function getDriverIDfromNAme(ByVal DriverName As String)
        Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
        If DriverName = "" Then
            getDriverIDfromNAme = 0
            Exit Function
        End If
        spread = Driverlist.ActiveSheet
        If Driverlist Is Nothing Then
            Exit Function
        Else
            For vdriver = 0 To spread.RowCount - 1
                If spread.Cells(vdriver, 1).Text = DriverName Then
                    getDriverIDfromNAme = spread.Cells(vdriver, 0).Text
                    Exit Function
                End If
            Next
        End If
        spread = Nothing
        getDriverIDfromNAme = 0
    End Function
	''' <summary>
	''' Maps a trimmed PIN in column 3 to the display name in column 4, and returns "Unknown PIN"
	''' when no row matches. It returns Nothing when Driverlist is Nothing, because the function
	''' exits without assigning a result.
	''' </summary>
	Public Function getDriverDisplayNamefromPin(ByVal DriverPin As String) As String
        Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
		spread = Driverlist.ActiveSheet
		If Driverlist Is Nothing Then
			Exit Function
		Else
			For vdriver = 0 To spread.RowCount - 1
				If Trim(spread.Cells(vdriver, 3).Text) = Trim(DriverPin) Then
					getDriverDisplayNamefromPin = spread.Cells(vdriver, 4).Text
					Exit Function
				End If
			Next
			getDriverDisplayNamefromPin = "Unknown PIN"
		End If
		spread = Nothing
    End Function
    ''' <summary>
    ''' Returns the phone level from column 2 for the matching PIN in column 3. Otherwise it returns
    ''' the level of the first row whose ID reads as 0, and "0" when there is no such row either.
    ''' </summary>
    Public Function getphonelevelfromPin(ByVal DriverPin As String) As String
        ' first search for the pin in the list
        Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
        spread = Driverlist.ActiveSheet
        If Driverlist Is Nothing Then
            Exit Function
        Else
            For vdriver = 0 To spread.RowCount - 1
                If Trim(spread.Cells(vdriver, 3).Text) = Trim(DriverPin) Then
                    getphonelevelfromPin = spread.Cells(vdriver, 2).Text
                    Exit Function
                End If
            Next
            'if not found then return one of the dummy pins
            For vdriver = 0 To spread.RowCount - 1
                If Trim(spread.Cells(vdriver, 0).Text) = 0 Then
                    getphonelevelfromPin = spread.Cells(vdriver, 2).Text
                    Exit Function
                End If
            Next
            getphonelevelfromPin = 0
            Exit Function
        End If
        spread = Nothing
        Exit Function
    End Function
    ''' <summary>
    ''' Returns the driver ID for the first trimmed PIN match. With no match, False converts to 0.
    ''' </summary>
    Public Function getDriverIDfromPin(ByVal DriverPin As String) As Integer
        Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
        spread = Driverlist.ActiveSheet
        If Driverlist Is Nothing Then
            Exit Function
        Else
            For vdriver = 0 To spread.RowCount - 1
                If Trim(spread.Cells(vdriver, 3).Text) = Trim(DriverPin) Then
                    getDriverIDfromPin = spread.Cells(vdriver, 0).Text
                    Exit Function
                End If
            Next
        End If
        spread = Nothing
        getDriverIDfromPin = False
        Exit Function
    End Function
	''' <summary>
	''' Reads every LatestPositions row from the database. For each row it builds a position line
	''' and also refreshes the positions grid, then returns all the lines joined with CR LF.
	''' </summary>
	Public Function GetLatestPositionsDb()
        Dim strSQL As String
        Dim myDataAdapter As OleDb.OleDbDataAdapter
        Dim myDataset As DataSet
        Dim rowCount As Integer
        Dim myline As String
        strSQL = "Select * from LatestPositions"
        myDataAdapter = New OleDb.OleDbDataAdapter(strSQL, DataBaseConnection)
        myDataset = New DataSet
        Try
            myDataAdapter.Fill(myDataset, "LatestPositions")
            Dim tblChanges As DataTable
            tblChanges = myDataset.Tables("LatestPositions")
            For rowCount = 0 To tblChanges.Rows.Count - 1 ' For each row in the updated spre
                ' The stored vehicle number is turned into a callsign and the driver number into a
                ' name before the line is built.
                myline = myline & GeneratePositionLine(GetVehicleNamefromID(tblChanges.Rows(rowCount)("Vehicle")), "APRS", tblChanges.Rows(rowCount)("Lat"), tblChanges.Rows(rowCount)("Lon"), tblChanges.Rows(rowCount)("Speed"), tblChanges.Rows(rowCount)("heading"), tblChanges.Rows(rowCount)("Altitude"), getDriverNamefromID(CInt(tblChanges.Rows(rowCount)("Driver")))) & vbCrLf
                ' The same row also updates the positions grid. PosDateTime is passed unchanged,
                ' and positionsAddUpdate adds the local UTC offset.
                positionsAddUpdate(GetVehicleNamefromID(CInt(myDataset.Tables("LatestPositions").Rows(rowCount)("Vehicle"))), CDbl(myDataset.Tables("LatestPositions").Rows(rowCount)("Lat")), CDbl(myDataset.Tables("LatestPositions").Rows(rowCount)("Lon")), CInt(myDataset.Tables("LatestPositions").Rows(rowCount)("Altitude")), CInt(myDataset.Tables("LatestPositions").Rows(rowCount)("Speed")), CInt(myDataset.Tables("LatestPositions").Rows(rowCount)("Heading")), myDataset.Tables("LatestPositions").Rows(rowCount)("PosDateTime"))
            Next
            tblChanges = Nothing
            GetLatestPositionsDb = myline
        Catch ex As Exception
            ' Any failure, in Fill or in a single row, shows a message box and returns Nothing,
            ' which discards the lines already built.
            MsgBox("GetLatestPositions " + ex.Message)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Builds one "CALLSIGN&gt;APRS:$GPRMC,…" line per row of the positions grid. The
    ''' degree-and-minute split works the same way as in APRSGPRMCLine.
    ''' </summary>
    Public Function GetLatestPositions() As String
        ' returns a string of positions 
        ' to be sent to the spy over the air
        Dim fpspread As FarPoint.Win.Spread.SheetView
        Dim rowc As Integer
        Dim myline As String
        Dim Latdirection As String
        Dim LongDirection As String
        Dim tmplat As Double
        Dim tmplong As Double
        Try
            fpspread = fpPositions.ActiveSheet
            For rowc = 0 To fpspread.RowCount - 1
                myline = myline & fpspread.Cells(rowc, frmMain.Positions.Callsign).Text & ">APRS:$GPRMC,"
                ' The time cell holds local time, because positionsAddUpdate adds the offset, so
                ' ToUniversalTime converts it back. For example, at UTC+10 a stored 12:00:00
                ' becomes "020000".
                myline = myline & Format(CDate(fpspread.Cells(rowc, frmMain.Positions.Time).Text).ToUniversalTime(), "HHmmss") & ".000,A,"
                tmplat = CDbl(fpspread.Cells(rowc, frmMain.Positions.Lat).Text)
                If tmplat < 0 Then
                    Latdirection = "S"
                Else
                    Latdirection = "N"
                End If
                tmplat = Math.Abs(tmplat)
                ' break down latitude
                myline = myline & Format(Int(tmplat), "00")
                tmplat = tmplat - Int(tmplat)
                tmplat = tmplat * 60
                myline = myline & Format(tmplat, "00.000")
                myline = myline & "," & Latdirection & ","
                ' Assigned from the cell text by implicit conversion under Option Strict Off, so
                ' text that is not numeric throws and ends in the Catch block.
                tmplong = fpspread.Cells(rowc, frmMain.Positions.Lon).Text
                If tmplong < 0 Then
                    LongDirection = "W"
                Else
                    LongDirection = "E"
                End If
                tmplong = Math.Abs(tmplong)
                ' break down longitude
                myline = myline & Format(Int(tmplong), "000")
                tmplong = tmplong - Int(tmplong)
                tmplong = tmplong * 60
                myline = myline & Format(tmplong, "00.000")
                myline = myline & "," & LongDirection
                myline = myline & "," & Format(fpspread.Cells(rowc, frmMain.Positions.Speed).Text, "")
                myline = myline & "," & Format(fpspread.Cells(rowc, frmMain.Positions.Heading).Text, "")
                ' Each line ends with two empty fields and CR LF. An empty grid leaves myline
                ' unassigned, so the result is Nothing.
                myline = myline & "," & Format(CDate(fpspread.Cells(rowc, frmMain.Positions.Time).Text).ToUniversalTime(), "ddMMyy") & ",,"
                myline = myline & vbCrLf
            Next
            fpspread = Nothing
            GetLatestPositions = myline
        Catch ex As Exception
            MsgBox("GetLatestPositions " + ex.Message)
            Exit Function
        End Try
    End Function
	''' <summary>
	''' Writes one Position XML document into txtdirectory, which must already end in a separator.
	''' The result is True or False converted to Integer, that is -1 or 0.
	''' </summary>
	Public Function LogPositionsasXML(ByVal Vehicle As String, ByVal driver As Integer, ByVal lat As Double, ByVal lon As Double,
	 ByVal PosDateTime As Date, ByVal speed As Long, ByVal heading As Long, ByVal altitude As Long, ByVal txtdirectory As String) As Integer
		Dim PositionID As String
		Dim xmlX As Xml.XmlTextWriter
		' ISERVPOS_DATE_COUNTER
		VBMath.Randomize()
		' The file name is the seconds since 1970 by local time, padded to at least eight digits,
		' followed by Rnd times 1000 formatted as "000". For example, 1234567890 seconds and Rnd
		' 0.0421 give "1234567890042". Two files written in the same second differ only in the
		' random part.
		PositionID = Format(DateDiff("s", DateSerial(1970, 1, 1), Now), "00000000") & Format(VBMath.Rnd * 1000, "000")
		Try
			' A Nothing encoding makes XmlTextWriter write UTF-8. The document is written under a
			' .XOT name first.
			xmlX = New Xml.XmlTextWriter(txtdirectory & PositionID & ".XOT", Nothing)
			With xmlX
				' Start Document
				.Formatting = Xml.Formatting.Indented
				.Indentation = 4
				.IndentChar = Chr(32)
				' Begin
				.WriteStartDocument(False)
				' Comments
				.WriteComment("Generated by iServ. Copyright Northwind Telematics")
				' Set the root element
				.WriteStartElement("Position")
				' Populate with data
				.WriteElementString("Vehicle", GetVehicleIDfromName(Vehicle))
				.WriteElementString("Driver", CStr(driver))
				.WriteElementString("Lat", CStr(lat))
				.WriteElementString("Lon", CStr(lon))
				' A PosDateTime equal to the default Date value means no time was supplied, so the
				' current local time is written instead. The Vehicle element above holds the
				' numeric ID looked up from the callsign.
				If PosDateTime <> TimeSerial(0, 0, 0) Then
					.WriteElementString("posDateTime", CStr(PosDateTime))
				Else
					.WriteElementString("posDateTime", CStr(Now))
				End If
				.WriteElementString("Speed", CStr(speed))
				.WriteElementString("Heading", CStr(heading))
				.WriteElementString("Altitude", CStr(altitude))
				' Write the Xml buffer to the consumer and destroy
				.WriteEndElement()
				.Close()
				' End of Document 
			End With
			xmlX = Nothing
            ' The rename happens only after Close, so a .XML file appears under that name only
            ' once it is complete. Rename throws if the target name already exists.
            Rename(txtdirectory & PositionID & ".XOT", txtdirectory & PositionID & ".XML")
        Catch ex As Exception
            ' On failure the writer is closed so the file handle is released. A partly written
            ' .XOT file is left behind.
            If Not xmlX Is Nothing Then xmlX.Close()
            MsgBox("Get Latest Positions " + ex.Message)
            LogPositionsasXML = False
            Exit Function
        End Try
        LogPositionsasXML = True
    End Function
	''' <summary>
	''' Same write-then-rename scheme as LogPositionsasXML, with root Message and the message fields
	''' added. It has no As clause, so it returns True or False as Object.
	''' </summary>
	Public Function LogMessageToXML(ByVal vehicle As String, ByVal driver As Integer, ByVal Lat As Double,
	 ByVal Lon As Double, ByVal posDateTime As Date, ByVal speed As Integer, ByVal Course As Integer, ByVal altitude As Long,
	 ByVal MessageType As Short, ByVal FromMessageCall As String, ByVal ToMessageCall As String, ByVal MessageText As String,
	 ByVal MessageSequence As String, ByVal JobID As String, ByVal txtdirectory As String)
		Dim PositionID As String
		Dim xmlX As Xml.XmlTextWriter
		' ISERVPOS_DATE_COUNTER
		Try
			PositionID = Format(DateDiff("s", DateSerial(1970, 1, 1), Now), "00000000") & Format(VBMath.Rnd * 1000, "000")
			xmlX = New Xml.XmlTextWriter(txtdirectory & PositionID & ".XOT", Nothing)
			With xmlX
				' Start Document
				.Formatting = Xml.Formatting.Indented
				.Indentation = 4
				.IndentChar = Chr(32)
				' Begin
				.WriteStartDocument(False)
				' Comments
				.WriteComment("Generated by iServ. Copyright Northwind Telematics")
				' Set the root element
				.WriteStartElement("Message")
				' Populate with data
				.WriteElementString("Vehicle", GetVehicleIDfromName(vehicle))
				.WriteElementString("Driver", CStr(driver))
				.WriteElementString("Lat", CStr(Lat))
				.WriteElementString("Lon", CStr(Lon))
				If posDateTime <> TimeSerial(0, 0, 0) Then
					.WriteElementString("posDateTime", CStr(posDateTime))
				Else
					.WriteElementString("posDateTime", CStr(Now))
				End If
				.WriteElementString("Speed", CStr(speed))
				.WriteElementString("Heading", CStr(Course))
				.WriteElementString("Altitude", CStr(altitude))
				.WriteElementString("MessageType", CStr(MessageType))
				.WriteElementString("MessageSource", FromMessageCall)
				.WriteElementString("MessageDest", ToMessageCall)
				.WriteElementString("MessageText", MessageText)
				.WriteElementString("MessageSequence", MessageSequence)
				.WriteElementString("JobID", JobID)
				' AckTime is the text of the default time joined to a fixed date string, so it is
				' identical in every Message document.
				.WriteElementString("AckTime", CStr(TimeSerial(0, 0, 0)) + CStr(DateSerial(1990, 1, 1)))
				' Write the Xml buffer to the consumer and destroy
				.WriteEndElement()
				.Close()
				' End of Document 
			End With
			xmlX = Nothing
            Rename(txtdirectory & PositionID & ".XOT", txtdirectory & PositionID & ".XML")
            LogMessageToXML = True
        Catch ex As Exception
            If Not xmlX Is Nothing Then xmlX.Close()
            MsgBox("Log Positions " + ex.Message)
            LogMessageToXML = False
            Exit Function
        End Try
    End Function
	''' <summary>
	''' Same write-then-rename scheme, with root Job. The vehicle arrives as a number, so no
	''' callsign lookup is needed.
	''' </summary>
	Public Function LogUpdateJobAsXML(ByVal JobID As String, ByVal JobStatus As Short,
	 ByVal driver As Integer, ByVal vehicle As Integer, ByVal txtdirectory As String)
		Dim MessageID As String
		Dim xmlX As Xml.XmlTextWriter
		' ISERVPOS_DATE_COUNTER
		Try
			MessageID = Format(DateDiff("s", DateSerial(1970, 1, 1), Now), "00000000") & Format(VBMath.Rnd * 1000, "000")
			xmlX = New Xml.XmlTextWriter(txtdirectory & MessageID & ".XOT", Nothing)
			With xmlX
				' Start Document
				.Formatting = Xml.Formatting.Indented
				.Indentation = 4
				.IndentChar = Chr(32)
				' Begin
				.WriteStartDocument(False)
				' Comments
				.WriteComment("Generated by iServ. Copyright Northwind Telematics")
				' Set the root element
				.WriteStartElement("Job")
				' Populate with data
				.WriteElementString("Vehicle", CStr(vehicle))
				.WriteElementString("Driver", CStr(driver))
				.WriteElementString("JobID", JobID)
				.WriteElementString("Status", CStr(JobStatus))
				' Write the Xml buffer to the consumer and destroy
				.WriteEndElement()
				.Close()
				' End of Document 
			End With
			xmlX = Nothing
            Rename(txtdirectory & MessageID & ".XOT", txtdirectory & MessageID & ".XML")
            LogUpdateJobAsXML = True
        Catch ex As Exception
            If Not xmlX Is Nothing Then xmlX.Close()
            MsgBox("Log Job " + ex.Message)
            LogUpdateJobAsXML = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Sets the status of an existing Jobs row, or inserts a new open job. It then handles a
    ''' decline by telling the job's originator.
    ''' </summary>
    Public Function LogUpdateJob(ByVal JobID As String, ByVal JobStatus As APRSlib2.MessageType,
        ByVal driver As Integer, ByVal vehicle As Integer)
        Dim strSQL As String
        Dim myDataAdapter As OleDb.OleDbDataAdapter
        Dim myDataset As DataSet
        Dim rowCount As Integer
        Dim comm As OleDb.OleDbCommandBuilder
        Dim mytable As DataTable
        Dim myrow As DataRow
        Try
            strSQL = "SELECT * FROM Jobs"
            myDataAdapter = New OleDb.OleDbDataAdapter(strSQL, DataBaseConnection)
            ' The command builder derives UPDATE and INSERT commands from the SELECT, and Update
            ' needs them. Updating existing rows also needs the table to return a key column.
            comm = New OleDb.OleDbCommandBuilder(myDataAdapter)
            myDataset = New DataSet
            myDataAdapter.Fill(myDataset, "Jobs")
            mytable = myDataset.Tables("Jobs")
            For rowCount = 0 To mytable.Rows.Count - 1 ' For each row in the updated spreadsheet
                If JobID = mytable.Rows(rowCount)("JobID") Then
                    mytable.Rows(rowCount)("Status") = JobStatus
                    ' Delete, complete and accept close the job. A decline updates the status but
                    ' leaves IsOpen unchanged.
                    If JobStatus = APRSlib2.MessageType.JobDelete Or JobStatus = APRSlib2.MessageType.JobComplete Or JobStatus = APRSlib2.MessageType.JobAccept Then
                        mytable.Rows(rowCount)("IsOpen") = False
                    End If
                    ' Only the modified row is written. The GoTo then skips the insert of a new
                    ' row.
                    myDataAdapter.Update(mytable.GetChanges(DataRowState.Modified))
                    GoTo processmessage
                End If
            Next
            ' No Jobs row has this JobID, so a new row is added with IsOpen set to True.
            myrow = mytable.NewRow
            myrow("Status") = JobStatus
            myrow("JobID") = JobID
            myrow("Vehicle") = vehicle
            myrow("Driver") = driver
            myrow("IsOpen") = True
		' add all get changes to the table
			mytable.Rows.Add(myrow)
			' GetChanges keeps only the added row, and Update inserts it through the builder's
			' INSERT command.
			myDataset = myDataset.GetChanges()
			myDataAdapter.Update(myDataset, "Jobs")
processmessage:
            If JobStatus = APRSlib2.MessageType.JobDecline Then
                'get the job from the table
                'create an ack message and send it
                strSQL = "SELECT * FROM Messages where JobID = ? and MessageType = " & Format(APRSlib2.MessageType.JobAdd)
                myDataAdapter = New OleDb.OleDbDataAdapter(strSQL, DataBaseConnection)
                myDataAdapter.SelectCommand.Parameters.AddWithValue("@JobID", JobID)
                comm = New OleDb.OleDbCommandBuilder(myDataAdapter)
                myDataset = New DataSet

                myDataAdapter.Fill(myDataset, "Messages")
                mytable = myDataset.Tables("Messages")
                For rowCount = 0 To mytable.Rows.Count - 1
                    If JobID = mytable.Rows(rowCount)("JobID") Then
                        Dim MyNewMessage As String
                        Dim MyMessageSource As String
                        Dim MyMessageSeq As String
                        Dim MyMessageText As String
                        MyMessageSource = mytable.Rows(rowCount)("MessageSource")
                        MyMessageText = mytable.Rows(rowCount)("MessageText")
                        ' The new sequence is "ISERV" followed by the seconds since 1970, for
                        ' example "ISERV1234567890".
                        MyMessageSeq = "ISERV" & Format(DateDiff("s", DateSerial(1970, 1, 1), Now), "00000000")
                        MyNewMessage = GenerateMessageLine("ISERV", MyMessageSource, APRSlib2.MessageType.P2PMessage, "ISERV", MyMessageSource, "Declined job " & MyMessageText & "|" & MyMessageSeq, "0")
                        ' Only the first matching JobAdd message triggers a notice. The notice is
                        ' queued to that message's source, starting after 2 seconds and resent
                        ' every 60 seconds.
                        AddToOutgoing("ISERV", MyMessageSource, MyNewMessage, MyMessageSeq, 0, "64", 60, 2)
                        LogUpdateJob = True
                        Exit Function
                    End If
                Next
            End If
            LogUpdateJob = True
        Catch ex As Exception
            MsgBox("LogUpdateJob :" + ex.Message)
            LogUpdateJob = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Always returns 0 whatever the callsign.
    ''' </summary>
    Private Function GetNumberFromCallsign(ByVal Callsign As String) As Long
        Return 0
    End Function
    ''' <summary>
    ''' Decodes into the shared decoder, which is the state the pass-through properties read.
    ''' </summary>
    Public Sub aprs_decode(ByVal inputline As String)
        APRSlib2.aprs_decode(inputline)
    End Sub
    ''' <summary>
    ''' Any type not listed, such as UserAuthorized, which LoginUser sends, maps to "UNKNOWN".
    ''' </summary>
    Public Function MessageTypeToDescription(ByVal MessageType As APRSlib2.MessageType) As String
        Select Case MessageType
            Case APRSlib2.MessageType.Null
                Return "NULL"
            Case APRSlib2.MessageType.Ack
                Return "ACK"
            Case APRSlib2.MessageType.UnknownMessage
                Return "Unknown Message"
            Case APRSlib2.MessageType.Version
                Return "Version"
            Case APRSlib2.MessageType.UnitPowerUp
                Return "Unit Power Up"
            Case APRSlib2.MessageType.UnitPowerDown
                Return "Unit Power Down"
            Case APRSlib2.MessageType.Login
                Return "LOGIN"
            Case APRSlib2.MessageType.Logout
                Return "LOGOUT"
            Case APRSlib2.MessageType.BinLift
                Return "BIN LIFT"
            Case APRSlib2.MessageType.PhoneCallIn
                Return "Phone Call In"
            Case APRSlib2.MessageType.PhoneCallOut
                Return "Phone Call Out"
            Case APRSlib2.MessageType.PhoneCallDuraction
                Return "Phone Call Duration"
            Case APRSlib2.MessageType.OverSpeed
                Return "Overspeed"
            Case APRSlib2.MessageType.Accident
                Return "Accident"
            Case APRSlib2.MessageType.Emergency
                Return "EMERGENCY"
            Case APRSlib2.MessageType.Police
                Return "POLICE"
            Case APRSlib2.MessageType.Fire
                Return "FIRE"
            Case APRSlib2.MessageType.Ambulance
                Return "AMBULANCE"
            Case APRSlib2.MessageType.PhoneUnlock
                Return "PHONE UNLOCK"
            Case APRSlib2.MessageType.PhoneLock
                Return "PHONE LOCK"
            Case APRSlib2.MessageType.GpsRateChange
                Return "CHANGE GPS RATE"
            Case APRSlib2.MessageType.FuelPurchase
                Return "FUEL PURCHASE"
            Case APRSlib2.MessageType.P2PMessage
                Return "P2P MESSAGE"
            Case APRSlib2.MessageType.JobAdd
                Return "ADD JOB"
            Case APRSlib2.MessageType.JobDelete
                Return "DELETE JOB"
            Case APRSlib2.MessageType.JobDecline
                Return "DECLINE JOB"
            Case APRSlib2.MessageType.DelayNotify
                Return "DELAY NOTIFY"
            Case APRSlib2.MessageType.MechanicalProblem
                Return "MECHANICAL PROBLEM"
            Case APRSlib2.MessageType.JobAccept
                Return "ACCPTED JOB"
            Case APRSlib2.MessageType.JobComplete
                Return "JOB COMPLETE"
            Case APRSlib2.MessageType.BinLiftSample
                Return "Bin Lift Sample"
            Case APRSlib2.MessageType.RequestPosAndSpeed
                Return "Request Report Pos and Speed"
            Case APRSlib2.MessageType.GotoPosition
                Return "Goto Position"
            Case APRSlib2.MessageType.PositionReport
                Return "Position Report"
            Case APRSlib2.MessageType.SMSmessage
                Return "SMS Message"
            Case APRSlib2.MessageType.EmailMessage
                Return "Email Message"
            Case APRSlib2.MessageType.UserAdd
                Return "Add User"
            Case APRSlib2.MessageType.UserGetAll
                Return "Get All Users"
            Case APRSlib2.MessageType.FileDataTransfer
                Return "Transfer File"
            Case APRSlib2.MessageType.FileDelete
                Return "Delete File"
            Case APRSlib2.MessageType.FileRename
                Return "Rename File"
            Case APRSlib2.MessageType.FileAttrib
                Return "Change File Attributes"
            Case APRSlib2.MessageType.GetAllJobs
                Return "Get All Jobs"
            Case APRSlib2.MessageType.MessageRead
                Return "Message Read"
            Case APRSlib2.MessageType.FileClose
                Return "File Close"
            Case APRSlib2.MessageType.FileOpen
                Return "File Open"
            Case APRSlib2.MessageType.FileStatus
                Return "File Status"
            Case Else
                Return "UNKNOWN"
        End Select
    End Function
    ''' <summary>
    ''' Treats the login text as a PIN and replies with an authorisation message. It then records
    ''' the driver on the matching connection row and on the vehicle.
    ''' </summary>
    Public Sub LoginUser(ByVal from As String, ByVal UserName As String)
        Dim DriverDesc As String
        Dim Phonelevel As Integer
        Dim myLine As String
        Dim rowCount As Integer
        DriverDesc = getDriverDisplayNamefromPin(UserName)
        Phonelevel = getphonelevelfromPin(UserName)
        ' The reply text is the phone level digits followed by the display name, so level 3 and
        ' "DRIVER1" give "3DRIVER1". The reply uses a fixed fifteen-zero message ID.
        myLine = GenerateMessageLine("ISERV", from, APRSlib2.MessageType.UserAuthorized, "ISERV", from, Format(Phonelevel) & DriverDesc, "000000000000000")
        AddToOutgoing(from, "ISERV", myLine, "000000000000000", 0, "", 30, 2)
        ' add the user to the list
        Dim spread As FarPoint.Win.Spread.SheetView
        ' The parent's lock guards the connections grid while it is searched and edited.
        SyncLock parent.lckSpreadConnections
            spread = ConnectionsList.ActiveSheet
            For rowCount = 0 To spread.RowCount - 1
                ' Both the cell and from must be non-empty, so an empty call never matches an
                ' empty User cell.
                If spread.Cells(rowCount, frmMain.connections.User).Text = from And Len(spread.Cells(rowCount, frmMain.connections.User).Text) > 0 And Len(from) > 0 Then
                    spread.Cells(rowCount, frmMain.connections.Driver).Text = DriverDesc
                    spread.Cells(rowCount, frmMain.connections.DriverID).Text = getDriverIDfromPin(UserName)
                    ' The DriverID just written is read back as an Integer and stored against the
                    ' vehicle whose name equals the login call.
                    SetDriverforVehiclename(from, CInt(spread.Cells(rowCount, frmMain.connections.DriverID).Text))
                    Exit Sub
                End If
            Next
            spread = Nothing
        End SyncLock
    End Sub
    ''' <summary>
    ''' Updates the row whose callsign matches exactly, or appends a new row. The whole operation
    ''' runs under lckPositions so that concurrent callers do not both append.
    ''' </summary>
    Public Sub positionsAddUpdate(ByVal Callsign As String, ByVal Lat As Double, ByVal lon As Double, ByVal alt As Integer, ByVal speed As Integer, ByVal heading As Integer, ByVal posdatetime As Date)
        Dim vdriver As Integer
        Dim spread As FarPoint.Win.Spread.SheetView
        SyncLock lckPositions
            spread = fpPositions.ActiveSheet
            For vdriver = 0 To spread.RowCount - 1
                If spread.Cells(vdriver, frmMain.Positions.Callsign).Text = Callsign Then
                    spread.Cells(vdriver, frmMain.Positions.Lat).Text = Format(Lat)
                    spread.Cells(vdriver, frmMain.Positions.Lon).Text = Format(lon)
                    spread.Cells(vdriver, frmMain.Positions.Speed).Text = Format(speed)
                    spread.Cells(vdriver, frmMain.Positions.Heading).Text = Format(heading)
                    spread.Cells(vdriver, frmMain.Positions.Alt).Text = Format(alt)
                    ' The time is shifted by the local offset at that instant, so UTC 02:00
                    ' becomes 12:00 at UTC+10. GetLatestPositions reverses this with
                    ' ToUniversalTime.
                    spread.Cells(vdriver, frmMain.Positions.Time).Text = Format(posdatetime.Add(TimeZone.CurrentTimeZone.GetUtcOffset(posdatetime)))
                    Exit Sub
                End If
            Next
            ' No row matched, so RowCount grows by one and the new last row, at index RowCount -
            ' 1, is filled in.
            spread.RowCount = spread.RowCount + 1
            spread.Cells(spread.RowCount - 1, frmMain.Positions.Callsign).Text = Callsign
            spread.Cells(spread.RowCount - 1, frmMain.Positions.Lat).Text = Format(Lat)
            spread.Cells(spread.RowCount - 1, frmMain.Positions.Lon).Text = Format(lon)
            spread.Cells(spread.RowCount - 1, frmMain.Positions.Speed).Text = Format(speed)
            spread.Cells(spread.RowCount - 1, frmMain.Positions.Heading).Text = Format(heading)
            spread.Cells(spread.RowCount - 1, frmMain.Positions.Alt).Text = Format(alt)
            spread.Cells(spread.RowCount - 1, frmMain.Positions.Time).Text = Format(posdatetime.Add(TimeZone.CurrentTimeZone.GetUtcOffset(posdatetime)))
            spread = Nothing
        End SyncLock
    End Sub
    ''' <summary>
    ''' Queues one JobAdd line for every open job that has a type-98 message. Each line is addressed
    ''' to UserName and keeps the job's original destination in its text fields.
    ''' </summary>
    Public Sub GetAllJobsAllUsers(ByVal UserName As String)
        Dim UserID As Integer
        UserID = GetVehicleIDfromName(UserName)
        Dim strSQL As String
        Dim myDataAdapter As OleDb.OleDbDataAdapter
        Dim myDataset As DataSet
        Dim rowCount As Integer
        Dim comm As OleDb.OleDbCommandBuilder
        Dim mytable As DataTable
        Dim myLine As String
        Try
            ' Jobs is joined to Messages on JobID, keeping rows where IsOpen is Yes and
            ' MessageType is 98. GROUP BY with DISTINCT collapses duplicate job and message pairs.
            strSQL = "SELECT DISTINCT Jobs.JobID, Jobs.Vehicle, Jobs.Driver, Jobs.Status, Messages.MessageText, Messages.MessageSource, " & _
                " Messages.MessageDest" & _
                " FROM Jobs INNER JOIN Messages ON Jobs.JobID = Messages.JobID" & _
                " GROUP BY Jobs.JobID, Jobs.Vehicle, Jobs.Driver, Jobs.Status, Jobs.IsOpen," & _
                " Messages.MessageText, Messages.MessageType, Messages.MessageSource, Messages.MessageDest" & _
                " HAVING ((Jobs.IsOpen)=Yes) AND (((Messages.MessageType)=98));"
            myDataAdapter = New OleDb.OleDbDataAdapter(strSQL, DataBaseConnection)
            comm = New OleDb.OleDbCommandBuilder(myDataAdapter)
            myDataset = New DataSet
            myDataAdapter.Fill(myDataset, "Jobs")
            mytable = myDataset.Tables("Jobs")
            For rowCount = 0 To mytable.Rows.Count - 1 ' For each row in the updated spreadsheet
                System.Diagnostics.Debug.WriteLine(mytable.Rows(rowCount)("JobID"))
                If Len(UserName) > 0 Then
                    If mytable.Rows(rowCount)("MessageDest") <> UserName Then
                    End If
                End If
                ' The first character is the Status number turned into a character, for example 65
                ' becomes "A". The job ID, a space and the message text follow it.
                myLine = GenerateMessageLine("ISERVD", UserName, APRSlib2.MessageType.JobAdd, mytable.Rows(rowCount)("MessageSource"), mytable.Rows(rowCount)("MessageDest"), Chr(mytable.Rows(rowCount).Item("Status")) & mytable.Rows(rowCount).Item("JobID") & " " & mytable.Rows(rowCount).Item("MessageText"), "0")
                ' Rows are staggered: row n starts after n times 2 seconds and repeats every 60
                ' plus n times 2 seconds, so row 3 starts at 6 seconds and repeats every 66.
                AddToOutgoing(UserName, mytable.Rows(rowCount)("MessageSource"), myLine, "", 0, "", 60 + rowCount * 2, rowCount * 2)
            Next
        Catch ex As Exception
            MsgBox("LogUpdateJob :" + ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same query as GetAllJobsAllUsers, but with a per-user filter and the requester as
    ''' the destination.
    ''' </summary>
    Public Sub GetAllJobs(ByVal UserName As String, ByVal UserText As String)
        Dim UserID As Integer
        UserID = GetVehicleIDfromName(UserName)
        Dim strSQL As String
        Dim myDataAdapter As OleDb.OleDbDataAdapter
        Dim myDataset As DataSet
        Dim rowCount As Integer
        Dim comm As OleDb.OleDbCommandBuilder
        Dim mytable As DataTable
        Dim myLine As String
        Try
            strSQL = "SELECT DISTINCT Jobs.JobID, Jobs.Vehicle, Jobs.Driver, Jobs.Status, Messages.MessageText, Messages.MessageSource, " & _
                " Messages.MessageDest" & _
                " FROM Jobs INNER JOIN Messages ON Jobs.JobID = Messages.JobID" & _
                " GROUP BY Jobs.JobID, Jobs.Vehicle, Jobs.Driver, Jobs.Status, Jobs.IsOpen," & _
                " Messages.MessageText, Messages.MessageType, Messages.MessageSource, Messages.MessageDest" & _
                " HAVING ((Jobs.IsOpen)=Yes) AND (((Messages.MessageType)=98));"
            myDataAdapter = New OleDb.OleDbDataAdapter(strSQL, DataBaseConnection)
            comm = New OleDb.OleDbCommandBuilder(myDataAdapter)
            myDataset = New DataSet
            myDataAdapter.Fill(myDataset, "Jobs")
            mytable = myDataset.Tables("Jobs")
            For rowCount = 0 To mytable.Rows.Count - 1 ' For each row in the updated spreadsheet
                System.Diagnostics.Debug.WriteLine(mytable.Rows(rowCount)("JobID"))
                If Len(UserName) > 0 Then
                    ' A job addressed to someone else is skipped only when UserText is longer than
                    ' three characters after trimming. "ALL" therefore lists every open job, while
                    ' "MINE!" lists only the user's own jobs.
                    If mytable.Rows(rowCount)("MessageDest") <> UserName And Len(Trim(UserText)) > 3 Then
                        Continue For
                    End If
                End If
                ' The destination field is the requesting user, not the job's stored MessageDest.
                myLine = GenerateMessageLine("ISERVD", UserName, APRSlib2.MessageType.JobAdd, mytable.Rows(rowCount)("MessageSource"), UserName, Chr(mytable.Rows(rowCount).Item("Status")) & mytable.Rows(rowCount).Item("JobID") & " " & mytable.Rows(rowCount).Item("MessageText"), "0")
                AddToOutgoing(UserName, mytable.Rows(rowCount)("MessageSource"), myLine, "", 0, "", 60 + rowCount * 2, rowCount * 2)
            Next
        Catch ex As Exception
            MsgBox("LogUpdateJob :" + ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Sends every callsign in HardwareCallsigns to UserName as a UserAdd message. Row n starts
    ''' after 2n seconds and repeats every 30 plus 2n seconds.
    ''' </summary>
    Public Sub GetAllUsers(ByVal UserName As String)
        Dim UserID As Integer
        UserID = GetVehicleIDfromName(UserName)
        Dim strSQL As String
        Dim myDataAdapter As OleDb.OleDbDataAdapter
        Dim myDataset As DataSet
        Dim rowCount As Integer
        Dim comm As OleDb.OleDbCommandBuilder
        Dim mytable As DataTable
        Dim myLine As String
        strSQL = "SELECT Callsign from HardwareCallsigns"
        myDataAdapter = New OleDb.OleDbDataAdapter(strSQL, DataBaseConnection)
        comm = New OleDb.OleDbCommandBuilder(myDataAdapter)
        myDataset = New DataSet
        myDataAdapter.Fill(myDataset, "HardwareCallsigns")
        mytable = myDataset.Tables("HardwareCallsigns")
        For rowCount = 0 To mytable.Rows.Count - 1 ' For each row in the updated spreadsheet
            myLine = GenerateMessageLine("ISERV", UserName, APRSlib2.MessageType.UserAdd, "ISERV", UserName, mytable.Rows(rowCount)("Callsign"), "0")
            ' The message ID is cut from the generated line so the queue row carries the line's
            ' own ID.
            AddToOutgoing(UserName, "ISERV", myLine, CStr(GetMessageIDfromLine(myLine)), 0, "", 30 + rowCount * 2, rowCount * 2)
        Next
    End Sub
    ''' <summary>
    ''' Returns 15 characters starting 19 characters after the first colon. A colon at position 12
    ''' gives Mid from 32. With no colon, InStr is 0 and the slice starts at 20.
    ''' </summary>
    Public Function GetMessageIDfromLine(ByVal MyLine As String)
        Return (Mid(MyLine, InStr(MyLine, ":") + 20, 15))
    End Function
    ''' <summary>
    ''' Decodes one incoming line and sends it down one of three branches: position report message,
    ''' plain position, or other message. The result is an RMC sentence for positions, the input
    ''' unchanged for handled messages, and Nothing for early exits.
    ''' </summary>
    Public Function ProcessLine(ByVal InputLine As String, ByVal DriverID As Integer) As String
        Dim newmessageline As String
		Dim NewMessageSeq As String
		' A decoder of its own keeps this decode separate from the shared one behind the public
		' properties.
		Dim MyAPRSx As New APRSlib2

        System.Diagnostics.Debug.WriteLine("Processline " & InputLine)

        With MyAPRSx
            .aprs_decode(InputLine)
            ' A PositionReport message is acknowledged first. Its position is then logged to XML
            ' under the packet source and shown in the grid under the message sender.
            If .APRSPacketMessageType = APRSlib2.MessageType.PositionReport Then
                AckMessage(.APRSPacketSource, .APRSPacketDest, .APRSPacketMessageSeq, .APRSPacketMessageFrom,
                    .APRSPacketMessageTo, .APRSPacketMessageSeq)

                If .APRSPositionGood = True Then
                    LogPositionsasXML(.APRSPacketSource, DriverID, .APRSPacketLatDouble, .APRSPacketLongDouble,
                        .APRSPacketDateTime, .APRSPacketSpeed, .APRSPacketcourse, .APRSPacketAltitude, txtPositionDirectory)
                    positionsAddUpdate(.APRSPacketMessageFrom, .APRSPacketLatDouble, .APRSPacketLongDouble, CInt(.APRSPacketAltitude),
                        CInt(.APRSPacketSpeed), CInt(.APRSPacketcourse), .APRSPacketDateTime)
                End If
                ' The default property decodes the line again into the shared decoder and returns
                ' the RMC sentence.
                ProcessLine = Me(InputLine)
                Exit Function
            ElseIf .APRSPositionGood = True Then
                positionsAddUpdate(.APRSPacketSource, .APRSPacketLatDouble, .APRSPacketLongDouble,
                    CInt(.APRSPacketAltitude), CInt(.APRSPacketSpeed), CInt(.APRSPacketcourse), .APRSPacketDateTime)
                LogPositionsasXML(.APRSPacketSource, DriverID, .APRSPacketLatDouble, .APRSPacketLongDouble,
                    .APRSPacketDateTime, .APRSPacketSpeed, .APRSPacketcourse, .APRSPacketAltitude, txtPositionDirectory)
                ProcessLine = Me(InputLine)
                Exit Function
            ElseIf .APRSMessageGood Then
                ' Acknowledgements are not logged; every other valid message, including ones
                ' relayed below, is written to XML.
                If .APRSPacketMessageAck = False Then
                    LogMessageToXML(.APRSPacketMessageFrom, DriverID, .APRSPacketLatDouble, .APRSPacketLongDouble, .APRSPacketMessageDateTime,
                        CInt(.APRSPacketSpeed), CInt(.APRSPacketcourse), .APRSPacketAltitude, .APRSPacketMessageType,
                        .APRSPacketMessageFrom, .APRSPacketMessageTo, .APRSPacketMessageText,
                        .APRSPacketMessageSeq, .APRSPacketMessageJobID, txtPositionDirectory)
                End If
                If .APRSPacketMessageType = APRSlib2.MessageType.UnknownMessage Then
                    Debug.WriteLine("UNKNOWN : " & InputLine)
                    AckMessage(.APRSPacketSource, .APRSPacketDest, .APRSPacketMessageSeq, .APRSPacketMessageFrom, .APRSPacketMessageTo, .APRSPacketMessageSeq)
                    ' Unknown types are only acknowledged, and the function returns Nothing.
                    Exit Function
                End If
                If .APRSPacketMessageType = APRSlib2.MessageType.JobDelete Or _
                   .APRSPacketMessageType = APRSlib2.MessageType.JobAdd Or _
                   .APRSPacketMessageType = APRSlib2.MessageType.JobDecline Or
                   .APRSPacketMessageType = APRSlib2.MessageType.JobAccept Or
                   .APRSPacketMessageType = APRSlib2.MessageType.JobComplete Then
                    ' job is passed as url encoded, so let it be!
                ElseIf .APRSPacketDest <> "ISERVD" And ((.APRSPacketMessageTo <> "ISERV" And .APRSPacketMessageAck = False) _
                    Or (.APRSPacketMessageFrom <> "ISERV" And .APRSPacketMessageAck = True)) Then
                    If .APRSPacketMessageAck = True Then
                        newmessageline = GenerateMessageLine("ISERV", .APRSPacketMessageFrom, .APRSPacketMessageType, .APRSPacketMessageFrom, .APRSPacketMessageTo, FixMessageJobID(.APRSPacketMessageJobID) & .APRSPacketMessageText, .APRSPacketMessageSeq)
                        ' Both relay cases queue the rebuilt line with mode "ACK", starting after
                        ' 2 seconds and resent every 5 seconds. The job ID, if any, is prefixed to
                        ' the text.
                        AddToOutgoing(.APRSPacketMessageTo, .APRSPacketMessageFrom, newmessageline, .APRSPacketMessageSeq, 0, "ACK", 5, 2)
                    Else
                        newmessageline = GenerateMessageLine("ISERV", .APRSPacketMessageTo, .APRSPacketMessageType, .APRSPacketMessageFrom, .APRSPacketMessageTo, FixMessageJobID(.APRSPacketMessageJobID) & .APRSPacketMessageText, .APRSPacketMessageSeq)
                        AddToOutgoing(.APRSPacketMessageTo, .APRSPacketMessageFrom, newmessageline, .APRSPacketMessageSeq, 0, "ACK", 5, 2)
                    End If
                    Exit Function
                End If
                ' An ack for ISERV removes the matching queued message, so that message stops
                ' being resent.
                If .APRSPacketMessageAck = True Then
                    ' make sure that this message was correctly written to the outgoing queue
                    DeleteFromList(.APRSPacketMessageTo, .APRSPacketMessageFrom, .APRSPacketMessageSeq)
                    Exit Function
                ElseIf .APRSPacketMessageType = APRSlib2.MessageType.JobDelete Or
                        .APRSPacketMessageType = APRSlib2.MessageType.JobAdd Or
                        .APRSPacketMessageType = APRSlib2.MessageType.JobDecline Or
                        .APRSPacketMessageType = APRSlib2.MessageType.JobAccept Or
                        .APRSPacketMessageType = APRSlib2.MessageType.JobComplete Then
                    ' Job messages are logged as a Job document and forwarded under a fresh
                    ' sequence. The sender then gets its own ack through SpecialAckMessage.
                    LogUpdateJobAsXML(.APRSPacketMessageJobID, CShort(.APRSPacketMessageType), DriverID, GetVehicleIDfromName(.APRSPacketSource), txtPositionDirectory)
                    NewMessageSeq = GenerateMessageSequence()
                    ' A job addressed to ISERV keeps its original sender and is queued in "ACK"
                    ' mode. Any other destination is sent from ISERV with an empty mode.
                    If .APRSPacketMessageTo = "ISERV" Then
                        newmessageline = GenerateMessageLine("ISERV", .APRSPacketMessageTo, .APRSPacketMessageType, .APRSPacketMessageFrom, .APRSPacketMessageTo, .APRSPacketMessageJobResult & .APRSPacketMessageJobID & " " & .APRSPacketMessageText, NewMessageSeq)
                        AddToOutgoing(.APRSPacketMessageTo, "ISERV", newmessageline, NewMessageSeq, 0, "ACK", 30, 2)
                    Else
                        newmessageline = GenerateMessageLine("ISERV", .APRSPacketMessageTo, .APRSPacketMessageType, "ISERV", .APRSPacketMessageTo, .APRSPacketMessageJobResult & .APRSPacketMessageJobID & " " & .APRSPacketMessageText, NewMessageSeq)
                        AddToOutgoing(.APRSPacketMessageTo, "ISERV", newmessageline, NewMessageSeq, 0, "", 30, 2)
                    End If
                    SpecialAckMessage(.APRSPacketMessageFrom, "ISERV", .APRSPacketMessageSeq, .APRSPacketMessageFrom, .APRSPacketMessageTo, .APRSPacketMessageSeq)
                Else
                    ' Every other message type gets a plain ack.
                    AckMessage(.APRSPacketSource, .APRSPacketDest, .APRSPacketMessageSeq, .APRSPacketMessageFrom,
                        .APRSPacketMessageTo, .APRSPacketMessageSeq)
                End If
                ' Build ancillary functions if they exist
                Select Case .APRSPacketMessageType
                    ' After the ack, login, user-list and job-list requests are answered by the
                    ' helpers above. Every other type needs no reply.
                    Case APRSlib2.MessageType.Login
                        LoginUser(.APRSPacketMessageFrom, .APRSPacketMessageText)
                    Case APRSlib2.MessageType.UserGetAll
                        GetAllUsers(.APRSPacketMessageFrom)
                    Case APRSlib2.MessageType.GetAllJobs
                        GetAllJobs(.APRSPacketMessageFrom, .APRSPacketMessageText)
                    ' A decline jumps straight to the label, so it gets no extra reply here.
                    Case APRSlib2.MessageType.JobDecline, APRSlib2.MessageType.JobDecline
                        GoTo skipdecline
                    Case Else
                End Select
skipdecline:
            End If
            ' Handled messages return the input line unchanged.
            ProcessLine = InputLine
        End With
    End Function
    ''' <summary>
    ''' "42" becomes "42 ", so the ID is separated from the text that follows. An empty ID stays
    ''' empty, so no leading space is added.
    ''' </summary>
    Private Function FixMessageJobID(ByVal ID As String)
        If Len(ID) = 0 Then
            Return ""
        Else
            Return ID & " "
        End If
    End Function
    ''' <summary>
    ''' Builds an ack from FromCall to toCall. It is queued under MessageTo and MessageFrom, the
    ''' keys that DeleteFromList later matches on, and resent every 5 seconds after a 2-second
    ''' start.
    ''' </summary>
    Public Sub AckMessage(ByVal toCall As String, ByVal FromCall As String, ByVal MsgID As String, ByVal MessageFrom As String, ByVal MessageTo As String, ByVal MessageSeq As String)
        Dim tmp As String
        tmp = GenerateMessageLine(FromCall, toCall, APRSlib2.MessageType.Ack, MessageFrom, MessageTo, "ACK", MessageSeq)
        AddToOutgoing(MessageTo, MessageFrom, tmp, MessageSeq, 0, "", 5, 2)
        System.Diagnostics.Debug.WriteLine("AckMessage Send - " & tmp)
    End Sub
    ''' <summary>
    ''' Same ack line as AckMessage, but queued under toCall and FromCall, the packet-level calls.
    ''' </summary>
    Public Sub SpecialAckMessage(ByVal toCall As String, ByVal FromCall As String, ByVal MsgID As String, ByVal MessageFrom As String, ByVal MessageTo As String, ByVal MessageSeq As String)
        Dim tmp As String
        tmp = GenerateMessageLine(FromCall, toCall, APRSlib2.MessageType.Ack, MessageFrom, MessageTo, "ACK", MessageSeq)
        AddToOutgoing(toCall, FromCall, tmp, MessageSeq, 0, "", 5, 2)
        System.Diagnostics.Debug.WriteLine("AckMessage Send - " & tmp)
    End Sub
    ''' <summary>
    ''' Returns True, which is -1 as an Integer, when a row matches from-call, to-call, mode and
    ''' message ID. Otherwise, including for an empty queue, it returns 0.
    ''' </summary>
    Public Function IsItInOutgoingQueue(ByVal toCall As String, ByVal FromCall As String, ByVal MessageLine As String, ByVal MsgID As String, ByVal Expiry As Double, ByVal mode As String) As Integer
        Dim intRow As Integer
        If messagequeue.MaxRows < 1 Then
            IsItInOutgoingQueue = 0
            Exit Function
        End If
        With messagequeue
            For intRow = 1 To .MaxRows
                .Row = intRow
                .Col = MessageQueue_FromCall
                ' The stored cell is upper-cased before comparing, but the argument is not, so
                ' only upper-case calls and IDs can match.
                If UCase(.Value) = FromCall Then
                    .Col = MessageQueue_ToCall
                    If UCase(.Value) = toCall Then
                        .Col = Messagequeue_Ack
                        If .Value = mode Then
                            .Col = MessageQueue_MessageID
                            If UCase(.Value) = MsgID Then
                                IsItInOutgoingQueue = True
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next intRow
        End With
        IsItInOutgoingQueue = False
    End Function
    ''' <summary>
    ''' Decodes MessageLine, then reports whether any queued row for the same calls carries the same
    ''' job ID. A line without a job ID never counts as a duplicate.
    ''' </summary>
    Public Function IsTheJobInOutgoingQueue(ByVal toCall As String, ByVal FromCall As String, ByVal MessageLine As String, ByVal MsgID As String, ByVal Expiry As Double, ByVal mode As String) As Integer
        Dim intRow As Integer
        Dim MyAPRSX As New APRSlib2
        Dim JobNum As String
        MyAPRSX.aprs_decode(MessageLine)
        JobNum = MyAPRSX.APRSPacketMessageJobID
        If Len(JobNum) = 0 Then
            Return False
        End If
        If messagequeue.MaxRows < 1 Then
            IsTheJobInOutgoingQueue = 0
            Exit Function
        End If
        With messagequeue
            For intRow = 1 To .MaxRows
                .Row = intRow
                .Col = MessageQueue_FromCall
                If UCase(.Value) = FromCall Then
                    .Col = MessageQueue_ToCall
                    If UCase(.Value) = toCall Then
                        .Col = MessageQueue_Message
                        ' Each stored message is decoded again, so the shared MyAPRSX holds the
                        ' last row checked.
                        MyAPRSX.aprs_decode(.Value)
                        If JobNum = MyAPRSX.APRSPacketMessageJobID Then
                            Return True
                        End If
                    End If
                End If
            Next intRow
        End With
        Return False
    End Function
    ''' <summary>
    ''' Appends a row to the outgoing queue unless an identical message or the same job is already
    ''' queued for this pair of calls.
    ''' </summary>
    Public Sub AddToOutgoing(ByVal toCall As String, ByVal FromCall As String, ByVal MessageLine As String, ByVal MsgID As String, ByVal Expiry As Double, ByVal mode As String, ByVal sendevery As Integer, ByVal InitialOffset As Integer)
        If IsItInOutgoingQueue(toCall, FromCall, MessageLine, MsgID, Expiry, mode) Then
            Exit Sub
        End If
        If IsTheJobInOutgoingQueue(toCall, FromCall, MessageLine, MsgID, Expiry, mode) Then
            Exit Sub
        End If
        ' A supplied ID shorter than 15 characters is replaced by the ID cut from the line itself.
        If Len(MsgID) < 15 Then
            MsgID = GetMessageIDfromLine(MessageLine)
        End If
        ' An empty call only shows a message box; the row is still added.
        If Len(FromCall) = 0 Or Len(toCall) = 0 Then
            MsgBox("juishads")
        End If
        With messagequeue
            ' The new row always goes at the end, at index MaxRows after the increment.
            .MaxRows = .MaxRows + 1
            .Row = .MaxRows
            .Col = MessageQueue_FromCall
            .Value = UCase(FromCall)
            .Col = MessageQueue_ToCall
            .Value = UCase(toCall)
            .Col = MessageQueue_Message
            ' The message cell's edit length is raised to 256 before the value is stored in it.
            .TypeMaxEditLen = 256
            .Value = MessageLine
            .Col = MessageQueue_MessageID
            .Value = MsgID
            .Col = MessageQueue_Expiry
            .Value = CStr(Expiry)
            .Col = MessageQueue_SendEvery
            .Value = CStr(sendevery)
            .Col = MessageQueue_SendAt
            ' SendAt is the current time plus InitialOffset seconds, stored as text. For example,
            ' an offset of 2 means the message is due two seconds from now.
            .Value = CStr(Now.AddSeconds(InitialOffset))
            .Col = Messagequeue_Ack
            ' When the third character after the first colon is a space, the mode is forced to
            ' "ACK" whatever the caller passed.
            If Mid(MessageLine, InStr(MessageLine, ":") + 3, 1) = " " Then
                mode = "ACK"
            End If
            .Value = mode
        End With
    End Sub
End Class
