' Stand-in for the FarPoint Spread for Windows Forms grid (namespace FarPoint.Win.Spread): only the members iServ calls, drawn with a DataGridView.
' Cell texts live in the SheetView (or in its bound DataTable) under the sheet's lock, so any thread may read and write them;
' the DataGridView is only touched on the UI thread, where a timer redraws it when the sheet has changed.
Imports System.ComponentModel

Namespace FarPoint.Win.SuperEdit

    Public Enum AcceptsArrowKeys
        No
        Yes
    End Enum

End Namespace

Namespace FarPoint.Win.Spread.CellType

    Public Class TextCellType
        ''' <summary>
        ''' Stored, but it has no effect on editing in this stub, unlike the real text cell type,
        ''' where it decides how arrow keys act in the editor.
        ''' </summary>
        Public Property AcceptsArrowKeys As Global.FarPoint.Win.SuperEdit.AcceptsArrowKeys
    End Class

    Public Class ButtonCellType
        ' Caption shown on the column's buttons.
        Public Property Text As String = ""
    End Class

End Namespace

Namespace FarPoint.Win.Spread

    Public Class EditorNotifyEventArgs
        Inherits EventArgs

        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer

        Public Sub New(row As Integer, column As Integer)
            Me.Row = row
            Me.Column = column
        End Sub
    End Class

    ' Only named as a parameter type by iServ.
    Public Class CellClickEventArgs
        Inherits EventArgs
    End Class

    ' One cell of a sheet (0-based); Text reads and writes the sheet.
    Public Class Cell
        Private ReadOnly sheet As SheetView
        Private ReadOnly row As Integer
        Private ReadOnly column As Integer

        Friend Sub New(sheet As SheetView, row As Integer, column As Integer)
            Me.sheet = sheet
            Me.row = row
            Me.column = column
        End Sub

        Public Property Text As String
            Get
                Return sheet.GetText(row, column)
            End Get
            Set(value As String)
                sheet.SetText(row, column, value)
            End Set
        End Property
    End Class

    ' Settings of one column, kept by index whatever the sheet's ColumnCount is.
    Public Class Column
        Private ReadOnly sheet As SheetView
        Private mCellType As Object
        Private mWidth As Single
        ''' <summary>
        ''' Headers start blank in this stub; the real Spread shows column letters (A, B, C and so
        ''' on) until a label is set.
        ''' </summary>
        Private mLabel As String = ""

        Friend Sub New(sheet As SheetView)
            Me.sheet = sheet
        End Sub

        Public Property CellType As Object
            Get
                Return mCellType
            End Get
            Set(value As Object)
                mCellType = value
                sheet.Changed()
            End Set
        End Property

        Public Property Width As Single
            Get
                Return mWidth
            End Get
            Set(value As Single)
                mWidth = value
                sheet.Changed()
            End Set
        End Property

        Public Property Label As String
            Get
                Return mLabel
            End Get
            Set(value As String)
                mLabel = If(value, "")
                sheet.Changed()
            End Set
        End Property
    End Class

    Public Class ColumnCollection
        Private ReadOnly sheet As SheetView
        Private ReadOnly items As New Dictionary(Of Integer, Column)

        Friend Sub New(sheet As SheetView)
            Me.sheet = sheet
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Column
            Get
                SyncLock sheet.Lock
                    If Not items.ContainsKey(index) Then items(index) = New Column(sheet)
                    Return items(index)
                End SyncLock
            End Get
        End Property

        Public Function [Get](index As Integer) As Column
            Return Item(index)
        End Function

        Friend Sub Clear()
            SyncLock sheet.Lock
                items.Clear()
            End SyncLock
        End Sub
    End Class

    Public Class ColumnHeader
        Public ReadOnly Property Columns As ColumnCollection

        Friend Sub New(columns As ColumnCollection)
            Me.Columns = columns
        End Sub
    End Class

    Public Class SheetView
        Implements ISupportInitialize

        Friend ReadOnly Lock As New Object
        ' Goes up on every change, so the grid knows when to redraw.
        Friend Version As Integer
        Private ReadOnly texts As New List(Of String())
        Private mColumnCount As Integer
        Private table As DataTable
        Private mDataSource As Object

        Public ReadOnly Property Columns As ColumnCollection
        Public ReadOnly Property ColumnHeader As ColumnHeader
        Public Property SheetName As String = ""

        Public Sub New()
            Columns = New ColumnCollection(Me)
            ColumnHeader = New ColumnHeader(Columns)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Sub Reset()
            SyncLock Lock
                texts.Clear()
                mColumnCount = 0
                table = Nothing
                mDataSource = Nothing
                Columns.Clear()
                Version += 1
            End SyncLock
        End Sub

        Public Property RowCount As Integer
            Get
                SyncLock Lock
                    If table IsNot Nothing Then Return table.Rows.Count
                    Return texts.Count
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock Lock
                    If table IsNot Nothing Then Return
                    value = Math.Max(value, 0)
                    Do While texts.Count < value
                        texts.Add(New String(mColumnCount - 1) {})
                    Loop
                    If texts.Count > value Then texts.RemoveRange(value, texts.Count - value)
                    Version += 1
                End SyncLock
            End Set
        End Property

        Public Property ColumnCount As Integer
            Get
                SyncLock Lock
                    If table IsNot Nothing Then Return table.Columns.Count
                    Return mColumnCount
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock Lock
                    If table IsNot Nothing Then Return
                    mColumnCount = Math.Max(value, 0)
                    For i As Integer = 0 To texts.Count - 1
                        Dim rowTexts As String() = texts(i)
                        Array.Resize(rowTexts, mColumnCount)
                        texts(i) = rowTexts
                    Next
                    Version += 1
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property Cells(row As Integer, column As Integer) As Cell
            Get
                Return New Cell(Me, row, column)
            End Get
        End Property

        ' The object given to FpSpread.DataSource; a DataTable is shown and edited in place.
        Friend Property DataSource As Object
            Get
                Return mDataSource
            End Get
            Set(value As Object)
                SyncLock Lock
                    mDataSource = value
                    ' Any source other than a DataTable, a DataSet or DataView included, leaves
                    ' the sheet unbound here, still showing its own texts; the real FpSpread binds
                    ' those sources as well.
                    table = TryCast(value, DataTable)
                    Version += 1
                End SyncLock
            End Set
        End Property

        Friend Sub Changed()
            SyncLock Lock
                Version += 1
            End SyncLock
        End Sub

        Friend Function GetText(row As Integer, column As Integer) As String
            SyncLock Lock
                If row < 0 OrElse column < 0 OrElse row >= RowCount OrElse column >= ColumnCount Then Return ""
                If table IsNot Nothing Then Return Convert.ToString(table.Rows(row)(column))
                Return If(texts(row)(column), "")
            End SyncLock
        End Function

        ' Writes outside the sheet are ignored.
        Friend Sub SetText(row As Integer, column As Integer, value As String)
            value = If(value, "")
            SyncLock Lock
                If row < 0 OrElse column < 0 OrElse row >= RowCount OrElse column >= ColumnCount Then Return
                If GetText(row, column) = value Then Return
                If table Is Nothing Then
                    texts(row)(column) = value
                ElseIf value = "" AndAlso table.Columns(column).DataType IsNot GetType(String) Then
                    table.Rows(row)(column) = DBNull.Value
                Else
                    table.Rows(row)(column) = value
                End If
                Version += 1
            End SyncLock
        End Sub

        Friend Function HeaderText(column As Integer) As String
            SyncLock Lock
                If table IsNot Nothing Then Return table.Columns(column).ColumnName
                Return Columns(column).Label
            End SyncLock
        End Function
    End Class

    Public Class FpSpread
        Inherits Control
        Implements ISupportInitialize

        Private WithEvents grid As New DataGridView
        ''' <summary>
        ''' A change to the sheet reaches the screen only on the next tick of this timer, up to 300
        ''' ms later, whereas the real FpSpread repaints on its own when a cell or column changes.
        ''' </summary>
        Private WithEvents timer As New System.Windows.Forms.Timer With {.Interval = 300}
        Private shownVersion As Integer = -1
        Private shownSheet As SheetView

        Public Event ButtonClicked(sender As Object, e As EditorNotifyEventArgs)

        Public ReadOnly Property Sheets As New List(Of SheetView)

        Public Sub New()
            grid.Dock = DockStyle.Fill
            grid.VirtualMode = True
            grid.AllowUserToAddRows = False
            grid.AllowUserToDeleteRows = False
            Controls.Add(grid)
            timer.Start()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>
        ''' Always the first sheet in this stub, added on first use when the list is empty; the real
        ''' FpSpread returns the sheet chosen by ActiveSheetIndex, which this stub does not have.
        ''' </summary>
        Public ReadOnly Property ActiveSheet As SheetView
            Get
                SyncLock Sheets
                    If Sheets.Count = 0 Then Sheets.Add(New SheetView)
                    Return Sheets(0)
                End SyncLock
            End Get
        End Property

        Public Property DataSource As Object
            Get
                Return ActiveSheet.DataSource
            End Get
            Set(value As Object)
                ActiveSheet.DataSource = value
            End Set
        End Property

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then timer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ' UI thread: bring the grid's columns, headers and row count up to date with the sheet and repaint.
        Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
            Dim sheet As SheetView = ActiveSheet
            Dim rows, cols As Integer
            Dim headers As String()
            Dim types As Object()
            Dim widths As Single()
            SyncLock sheet.Lock
                If sheet Is shownSheet AndAlso sheet.Version = shownVersion Then Return
                shownSheet = sheet
                shownVersion = sheet.Version
                rows = sheet.RowCount
                cols = sheet.ColumnCount
                ReDim headers(cols - 1), types(cols - 1), widths(cols - 1)
                For c As Integer = 0 To cols - 1
                    headers(c) = sheet.HeaderText(c)
                    types(c) = sheet.Columns(c).CellType
                    widths(c) = sheet.Columns(c).Width
                Next
            End SyncLock

            Dim rebuild As Boolean = grid.ColumnCount <> cols
            For c As Integer = 0 To Math.Min(cols, grid.ColumnCount) - 1
                If (TypeOf types(c) Is CellType.ButtonCellType) <> (TypeOf grid.Columns(c) Is DataGridViewButtonColumn) Then rebuild = True
            Next
            If rebuild Then
                grid.RowCount = 0
                grid.Columns.Clear()
                For c As Integer = 0 To cols - 1
                    If TypeOf types(c) Is CellType.ButtonCellType Then
                        grid.Columns.Add(New DataGridViewButtonColumn With {.UseColumnTextForButtonValue = True})
                    Else
                        grid.Columns.Add(New DataGridViewTextBoxColumn)
                    End If
                    grid.Columns(c).SortMode = DataGridViewColumnSortMode.NotSortable
                Next
            End If
            For c As Integer = 0 To cols - 1
                grid.Columns(c).HeaderText = headers(c)
                If widths(c) > 0 Then grid.Columns(c).Width = CInt(widths(c))
                If TypeOf types(c) Is CellType.ButtonCellType Then
                    CType(grid.Columns(c), DataGridViewButtonColumn).Text = CType(types(c), CellType.ButtonCellType).Text
                End If
            Next
            If cols = 0 Then rows = 0
            If grid.RowCount <> rows Then grid.RowCount = rows
            grid.Invalidate()
        End Sub

        Private Sub grid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles grid.CellValueNeeded
            e.Value = ActiveSheet.GetText(e.RowIndex, e.ColumnIndex)
        End Sub

        ' An edit by the user goes to the sheet (and so to the bound DataRow, which becomes Modified).
        Private Sub grid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs) Handles grid.CellValuePushed
            Try
                ActiveSheet.SetText(e.RowIndex, e.ColumnIndex, Convert.ToString(e.Value))
            Catch ex As Exception
                ' A value the bound column cannot take: the cell keeps its old value.
            End Try
        End Sub

        Private Sub grid_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles grid.CellClick
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            If TypeOf ActiveSheet.Columns(e.ColumnIndex).CellType Is CellType.ButtonCellType Then
                RaiseEvent ButtonClicked(Me, New EditorNotifyEventArgs(e.RowIndex, e.ColumnIndex))
            End If
        End Sub
    End Class

End Namespace
