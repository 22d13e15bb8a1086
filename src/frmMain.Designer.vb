Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lstStatus As System.Windows.Forms.ListBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents AxvaSpread2 As AxFPSpread.AxvaSpread
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents lstEvents As System.Windows.Forms.ListBox
    Friend WithEvents axvaSpreadConnections As AxFPSpread.AxvaSpread
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents PassThroughText As System.Windows.Forms.TextBox
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem14 As System.Windows.Forms.MenuItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem16 As System.Windows.Forms.MenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents FpSpread1 As FarPoint.Win.Spread.FpSpread
    Friend WithEvents FpSpread1_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents TabPage8 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage9 As System.Windows.Forms.TabPage
    Friend WithEvents MenuItem17 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem21 As System.Windows.Forms.MenuItem
    Friend WithEvents frmServerLocal As System.Windows.Forms.MenuItem
    Friend WithEvents frmServerRemote As System.Windows.Forms.MenuItem
    Friend WithEvents frmServerNetGPS As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem18 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem19 As System.Windows.Forms.MenuItem
    Friend WithEvents Server5001 As Dart.PowerTCP.Sockets.Server
    Friend WithEvents Server8001 As Dart.PowerTCP.Sockets.Server
    Friend WithEvents WebServer80 As Dart.PowerTCP.Sockets.Server
    Friend WithEvents Tcp1 As Dart.PowerTCP.Sockets.Tcp
    Friend WithEvents MenuItem20 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem22 As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents ErrorIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents MenuItem23 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUpdateHardware As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUpdateVehicle As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUpdateDriver As System.Windows.Forms.MenuItem
    Friend WithEvents fpspreadconnections As FarPoint.Win.Spread.FpSpread
    Friend WithEvents fpspreadconnections_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents dgdVehicles As FarPoint.Win.Spread.FpSpread
    Friend WithEvents dgdVehicles_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents dgdUsers As FarPoint.Win.Spread.FpSpread
    Friend WithEvents dgdUsers_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents dgdCallsignTranslation As FarPoint.Win.Spread.FpSpread
    Friend WithEvents dgdCallsignTranslation_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents fpPositions As FarPoint.Win.Spread.FpSpread
    Friend WithEvents fpPositions_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents fpOutgoingMessageQueue As AxFPSpread.AxvaSpread
    Friend WithEvents PauseButton As System.Windows.Forms.Button

#Region " Windows Form Designer generated code "

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Dim ButtonCellType1 As FarPoint.Win.Spread.CellType.ButtonCellType = New FarPoint.Win.Spread.CellType.ButtonCellType()
        Dim TextCellType1 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType5 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType6 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType4 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType3 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType7 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType2 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType9 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType8 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Dim TextCellType11 As FarPoint.Win.Spread.CellType.TextCellType = New FarPoint.Win.Spread.CellType.TextCellType()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.MenuItem4 = New System.Windows.Forms.MenuItem()
        Me.MenuItem5 = New System.Windows.Forms.MenuItem()
        Me.MenuItem6 = New System.Windows.Forms.MenuItem()
        Me.MenuItem7 = New System.Windows.Forms.MenuItem()
        Me.MenuItem8 = New System.Windows.Forms.MenuItem()
        Me.MenuItem9 = New System.Windows.Forms.MenuItem()
        Me.MenuItem14 = New System.Windows.Forms.MenuItem()
        Me.MenuItem18 = New System.Windows.Forms.MenuItem()
        Me.MenuItem19 = New System.Windows.Forms.MenuItem()
        Me.MenuItem20 = New System.Windows.Forms.MenuItem()
        Me.MenuItem17 = New System.Windows.Forms.MenuItem()
        Me.frmServerLocal = New System.Windows.Forms.MenuItem()
        Me.frmServerRemote = New System.Windows.Forms.MenuItem()
        Me.frmServerNetGPS = New System.Windows.Forms.MenuItem()
        Me.MenuItem21 = New System.Windows.Forms.MenuItem()
        Me.MenuItem12 = New System.Windows.Forms.MenuItem()
        Me.MenuItem13 = New System.Windows.Forms.MenuItem()
        Me.MenuItem15 = New System.Windows.Forms.MenuItem()
        Me.MenuItem16 = New System.Windows.Forms.MenuItem()
        Me.MenuItem23 = New System.Windows.Forms.MenuItem()
        Me.mnuUpdateHardware = New System.Windows.Forms.MenuItem()
        Me.mnuUpdateVehicle = New System.Windows.Forms.MenuItem()
        Me.mnuUpdateDriver = New System.Windows.Forms.MenuItem()
        Me.MenuItem10 = New System.Windows.Forms.MenuItem()
        Me.MenuItem11 = New System.Windows.Forms.MenuItem()
        Me.MenuItem22 = New System.Windows.Forms.MenuItem()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.fpspreadconnections = New FarPoint.Win.Spread.FpSpread()
        Me.fpspreadconnections_Sheet1 = New FarPoint.Win.Spread.SheetView()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.fpOutgoingMessageQueue = New AxFPSpread.AxvaSpread()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.dgdVehicles = New FarPoint.Win.Spread.FpSpread()
        Me.dgdVehicles_Sheet1 = New FarPoint.Win.Spread.SheetView()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.dgdUsers = New FarPoint.Win.Spread.FpSpread()
        Me.dgdUsers_Sheet1 = New FarPoint.Win.Spread.SheetView()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.lstEvents = New System.Windows.Forms.ListBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.PauseButton = New System.Windows.Forms.Button()
        Me.lstStatus = New System.Windows.Forms.ListBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.dgdCallsignTranslation = New FarPoint.Win.Spread.FpSpread()
        Me.dgdCallsignTranslation_Sheet1 = New FarPoint.Win.Spread.SheetView()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.fpPositions = New FarPoint.Win.Spread.FpSpread()
        Me.fpPositions_Sheet1 = New FarPoint.Win.Spread.SheetView()
        Me.TabPage9 = New System.Windows.Forms.TabPage()
        Me.PassThroughText = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.FpSpread1 = New FarPoint.Win.Spread.FpSpread()
        Me.FpSpread1_Sheet1 = New FarPoint.Win.Spread.SheetView()
        Me.Server5001 = New Dart.PowerTCP.Sockets.Server(Me.components)
        Me.Server8001 = New Dart.PowerTCP.Sockets.Server(Me.components)
        Me.WebServer80 = New Dart.PowerTCP.Sockets.Server(Me.components)
        Me.Tcp1 = New Dart.PowerTCP.Sockets.Tcp(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ErrorIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.fpspreadconnections, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fpspreadconnections_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage6.SuspendLayout()
        CType(Me.fpOutgoingMessageQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage7.SuspendLayout()
        CType(Me.dgdVehicles, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgdVehicles_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        CType(Me.dgdUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgdUsers_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage5.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        CType(Me.dgdCallsignTranslation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgdCallsignTranslation_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage8.SuspendLayout()
        CType(Me.fpPositions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fpPositions_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FpSpread1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FpSpread1_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem9, Me.MenuItem17, Me.MenuItem12, Me.MenuItem23, Me.MenuItem10, Me.MenuItem22})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.Text = "&File"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem3, Me.MenuItem4, Me.MenuItem5, Me.MenuItem6, Me.MenuItem7, Me.MenuItem8})
        Me.MenuItem2.Text = "&Network"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 0
        Me.MenuItem3.Text = "&APRS Listen"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 1
        Me.MenuItem4.Text = "Net&GPS Listen"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 2
        Me.MenuItem5.Text = "&Net-960"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 3
        Me.MenuItem6.Text = "&WMCS M110"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 4
        Me.MenuItem7.Text = "-"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 5
        Me.MenuItem8.Text = "&Port Settings"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 2
        Me.MenuItem9.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem14, Me.MenuItem18, Me.MenuItem19, Me.MenuItem20})
        Me.MenuItem9.Text = "&Database"
        '
        'MenuItem14
        '
        Me.MenuItem14.Index = 0
        Me.MenuItem14.Text = "&Database Filename"
        '
        'MenuItem18
        '
        Me.MenuItem18.Index = 1
        Me.MenuItem18.Text = "&Export Directory"
        '
        'MenuItem19
        '
        Me.MenuItem19.Index = 2
        Me.MenuItem19.Text = "&Backup Directory"
        '
        'MenuItem20
        '
        Me.MenuItem20.Index = 3
        Me.MenuItem20.Text = "E&rror Directory"
        '
        'MenuItem17
        '
        Me.MenuItem17.Index = 3
        Me.MenuItem17.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.frmServerLocal, Me.frmServerRemote, Me.frmServerNetGPS, Me.MenuItem21})
        Me.MenuItem17.Text = "&Servers"
        '
        'frmServerLocal
        '
        Me.frmServerLocal.Index = 0
        Me.frmServerLocal.Text = "Local Server"
        '
        'frmServerRemote
        '
        Me.frmServerRemote.Index = 1
        Me.frmServerRemote.Text = "Remote Server"
        '
        'frmServerNetGPS
        '
        Me.frmServerNetGPS.Index = 2
        Me.frmServerNetGPS.Text = "NetGPS Server"
        '
        'MenuItem21
        '
        Me.MenuItem21.Enabled = False
        Me.MenuItem21.Index = 3
        Me.MenuItem21.Text = "TNC Server"
        '
        'MenuItem12
        '
        Me.MenuItem12.Index = 4
        Me.MenuItem12.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem13, Me.MenuItem15, Me.MenuItem16})
        Me.MenuItem12.Text = "&Refresh"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 0
        Me.MenuItem13.Text = "&Callsign Hardware Translations"
        '
        'MenuItem15
        '
        Me.MenuItem15.Index = 1
        Me.MenuItem15.Text = "&VehicleDetails"
        '
        'MenuItem16
        '
        Me.MenuItem16.Index = 2
        Me.MenuItem16.Text = "&Users"
        '
        'MenuItem23
        '
        Me.MenuItem23.Index = 5
        Me.MenuItem23.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuUpdateHardware, Me.mnuUpdateVehicle, Me.mnuUpdateDriver})
        Me.MenuItem23.Text = "&Update"
        '
        'mnuUpdateHardware
        '
        Me.mnuUpdateHardware.Index = 0
        Me.mnuUpdateHardware.Text = "&Hardware Addresses"
        '
        'mnuUpdateVehicle
        '
        Me.mnuUpdateVehicle.Index = 1
        Me.mnuUpdateVehicle.Text = "&Vehicle Details"
        '
        'mnuUpdateDriver
        '
        Me.mnuUpdateDriver.Index = 2
        Me.mnuUpdateDriver.Text = "&Driver Details"
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 6
        Me.MenuItem10.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem11})
        Me.MenuItem10.Text = "&Help"
        '
        'MenuItem11
        '
        Me.MenuItem11.Index = 0
        Me.MenuItem11.Text = "&About"
        '
        'MenuItem22
        '
        Me.MenuItem22.Index = 7
        Me.MenuItem22.Text = "&Test"
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Controls.Add(Me.TabPage7)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage8)
        Me.TabControl1.Controls.Add(Me.TabPage9)
        Me.TabControl1.Location = New System.Drawing.Point(10, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(1075, 462)
        Me.TabControl1.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.fpspreadconnections)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Connections"
        Me.TabPage1.ToolTipText = "This page lists all the active Network connections"
        '
        'fpspreadconnections
        '
        Me.fpspreadconnections.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fpspreadconnections.Location = New System.Drawing.Point(0, 0)
        Me.fpspreadconnections.Name = "fpspreadconnections"
        Me.fpspreadconnections.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.fpspreadconnections_Sheet1})
        Me.fpspreadconnections.Size = New System.Drawing.Size(1067, 433)
        Me.fpspreadconnections.TabIndex = 0
        '
        'fpspreadconnections_Sheet1
        '
        Me.fpspreadconnections_Sheet1.Reset()
        TextCellType1.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(0).CellType = TextCellType1
        TextCellType5.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(1).CellType = TextCellType5
        TextCellType6.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(2).CellType = TextCellType6
        TextCellType4.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(3).CellType = TextCellType4
        TextCellType3.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(4).CellType = TextCellType3
        TextCellType7.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(5).CellType = TextCellType7
        TextCellType2.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(6).CellType = TextCellType2
        TextCellType9.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(7).CellType = TextCellType9
        TextCellType8.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(8).CellType = TextCellType8
        TextCellType11.AcceptsArrowKeys = FarPoint.Win.SuperEdit.AcceptsArrowKeys.Yes
        Me.fpspreadconnections_Sheet1.Columns.Get(9).CellType = TextCellType11
        ButtonCellType1.Text = "Disconnect"
        Me.fpspreadconnections_Sheet1.Columns.Get(10).CellType = ButtonCellType1
        Me.fpspreadconnections_Sheet1.Columns.Get(10).Width = 77.0!
        Me.fpspreadconnections_Sheet1.SheetName = "Sheet1"
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.fpOutgoingMessageQueue)
        Me.TabPage6.Location = New System.Drawing.Point(4, 25)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "Outgoing Message Queue"
        Me.TabPage6.ToolTipText = "This page lists the messages waiting to be sent"
        '
        'fpOutgoingMessageQueue
        '
        Me.fpOutgoingMessageQueue.ContainingControl = Me
        Me.fpOutgoingMessageQueue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fpOutgoingMessageQueue.Location = New System.Drawing.Point(0, 0)
        Me.fpOutgoingMessageQueue.Name = "fpOutgoingMessageQueue"
        Me.fpOutgoingMessageQueue.OcxState = CType(resources.GetObject("fpOutgoingMessageQueue.OcxState"), System.Windows.Forms.AxHost.State)
        Me.fpOutgoingMessageQueue.Size = New System.Drawing.Size(1067, 433)
        Me.fpOutgoingMessageQueue.TabIndex = 0
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.dgdVehicles)
        Me.TabPage7.Location = New System.Drawing.Point(4, 25)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage7.TabIndex = 6
        Me.TabPage7.Text = "Vehicles"
        Me.TabPage7.ToolTipText = "This page lists all the vehicle callsigns"
        '
        'dgdVehicles
        '
        Me.dgdVehicles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgdVehicles.Location = New System.Drawing.Point(0, 0)
        Me.dgdVehicles.Name = "dgdVehicles"
        Me.dgdVehicles.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.dgdVehicles_Sheet1})
        Me.dgdVehicles.Size = New System.Drawing.Size(1067, 433)
        Me.dgdVehicles.TabIndex = 0
        '
        'dgdVehicles_Sheet1
        '
        Me.dgdVehicles_Sheet1.Reset()
        Me.dgdVehicles_Sheet1.SheetName = "Sheet1"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.dgdUsers)
        Me.TabPage4.Location = New System.Drawing.Point(4, 25)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Users"
        '
        'dgdUsers
        '
        Me.dgdUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgdUsers.Location = New System.Drawing.Point(0, 0)
        Me.dgdUsers.Name = "dgdUsers"
        Me.dgdUsers.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.dgdUsers_Sheet1})
        Me.dgdUsers.Size = New System.Drawing.Size(1067, 433)
        Me.dgdUsers.TabIndex = 0
        '
        'dgdUsers_Sheet1
        '
        Me.dgdUsers_Sheet1.Reset()
        Me.dgdUsers_Sheet1.SheetName = "Sheet1"
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.lstEvents)
        Me.TabPage5.Location = New System.Drawing.Point(4, 25)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Events"
        '
        'lstEvents
        '
        Me.lstEvents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstEvents.ItemHeight = 16
        Me.lstEvents.Location = New System.Drawing.Point(0, 0)
        Me.lstEvents.Name = "lstEvents"
        Me.lstEvents.Size = New System.Drawing.Size(1067, 433)
        Me.lstEvents.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.PauseButton)
        Me.TabPage2.Controls.Add(Me.lstStatus)
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Passthrough Text"
        Me.TabPage2.ToolTipText = "This page lists all data coming in through the network"
        '
        'PauseButton
        '
        Me.PauseButton.Location = New System.Drawing.Point(960, 8)
        Me.PauseButton.Name = "PauseButton"
        Me.PauseButton.Size = New System.Drawing.Size(104, 32)
        Me.PauseButton.TabIndex = 2
        Me.PauseButton.Text = "Pause"
        '
        'lstStatus
        '
        Me.lstStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstStatus.ItemHeight = 16
        Me.lstStatus.Location = New System.Drawing.Point(0, 0)
        Me.lstStatus.Name = "lstStatus"
        Me.lstStatus.Size = New System.Drawing.Size(1067, 433)
        Me.lstStatus.TabIndex = 1
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.dgdCallsignTranslation)
        Me.TabPage3.Location = New System.Drawing.Point(4, 25)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Callsigns"
        Me.TabPage3.ToolTipText = "This page lists all the users in the database"
        '
        'dgdCallsignTranslation
        '
        Me.dgdCallsignTranslation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgdCallsignTranslation.Location = New System.Drawing.Point(0, 0)
        Me.dgdCallsignTranslation.Name = "dgdCallsignTranslation"
        Me.dgdCallsignTranslation.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.dgdCallsignTranslation_Sheet1})
        Me.dgdCallsignTranslation.Size = New System.Drawing.Size(1067, 433)
        Me.dgdCallsignTranslation.TabIndex = 0
        '
        'dgdCallsignTranslation_Sheet1
        '
        Me.dgdCallsignTranslation_Sheet1.Reset()
        Me.dgdCallsignTranslation_Sheet1.SheetName = "Sheet1"
        '
        'TabPage8
        '
        Me.TabPage8.Controls.Add(Me.fpPositions)
        Me.TabPage8.Location = New System.Drawing.Point(4, 25)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage8.TabIndex = 7
        Me.TabPage8.Text = "Positions"
        '
        'fpPositions
        '
        Me.fpPositions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fpPositions.Location = New System.Drawing.Point(0, 0)
        Me.fpPositions.Name = "fpPositions"
        Me.fpPositions.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.fpPositions_Sheet1})
        Me.fpPositions.Size = New System.Drawing.Size(1067, 433)
        Me.fpPositions.TabIndex = 0
        '
        'fpPositions_Sheet1
        '
        Me.fpPositions_Sheet1.Reset()
        Me.fpPositions_Sheet1.SheetName = "Sheet1"
        '
        'TabPage9
        '
        Me.TabPage9.Location = New System.Drawing.Point(4, 25)
        Me.TabPage9.Name = "TabPage9"
        Me.TabPage9.Size = New System.Drawing.Size(1067, 433)
        Me.TabPage9.TabIndex = 8
        Me.TabPage9.Text = "Test2"
        '
        'PassThroughText
        '
        Me.PassThroughText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PassThroughText.Location = New System.Drawing.Point(10, 489)
        Me.PassThroughText.Name = "PassThroughText"
        Me.PassThroughText.Size = New System.Drawing.Size(1075, 22)
        Me.PassThroughText.TabIndex = 4
        Me.PassThroughText.Text = "TextBox1"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'FpSpread1
        '
        Me.FpSpread1.Location = New System.Drawing.Point(0, 0)
        Me.FpSpread1.Name = "FpSpread1"
        Me.FpSpread1.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.FpSpread1_Sheet1})
        Me.FpSpread1.TabIndex = 0
        '
        'FpSpread1_Sheet1
        '
        Me.FpSpread1_Sheet1.Reset()
        Me.FpSpread1_Sheet1.SheetName = "Sheet1"
        '
        'Server5001
        '
        Me.Server5001.Editor = Me.Server5001
        '
        'Server8001
        '
        Me.Server8001.Editor = Me.Server8001
        '
        'WebServer80
        '
        Me.WebServer80.Editor = Me.WebServer80
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Text = "iServ by Contoso Labs"
        Me.NotifyIcon1.Visible = True
        '
        'ErrorIcon
        '
        Me.ErrorIcon.Icon = CType(resources.GetObject("ErrorIcon.Icon"), System.Drawing.Icon)
        Me.ErrorIcon.Text = "NotifyIcon2"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(1094, 527)
        Me.Controls.Add(Me.PassThroughText)
        Me.Controls.Add(Me.TabControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmMain"
        Me.Text = "iServ - Contoso Labs"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        CType(Me.fpspreadconnections, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fpspreadconnections_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage6.ResumeLayout(False)
        CType(Me.fpOutgoingMessageQueue, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage7.ResumeLayout(False)
        CType(Me.dgdVehicles, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgdVehicles_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        CType(Me.dgdUsers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgdUsers_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        CType(Me.dgdCallsignTranslation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgdCallsignTranslation_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage8.ResumeLayout(False)
        CType(Me.fpPositions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fpPositions_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FpSpread1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FpSpread1_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
