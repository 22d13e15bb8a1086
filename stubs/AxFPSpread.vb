' Stand-in for the old ActiveX spread grid as wrapped for Windows Forms (namespaces AxFPSpread and FPSpread): only the members iServ calls, drawn with a DataGridView.
' Cells are addressed through a 1-based cursor (Row, Col); row 0 holds the column headers. The texts live in this class under a lock,
' so any thread may use them; the DataGridView is only touched on the UI thread, where a timer redraws it when the texts have changed.
Imports System.ComponentModel
Imports System.Linq

Namespace FPSpread

    Public Enum ActionConstants
        ActionDeleteRow
        ActionSort
    End Enum

    Public Enum SortByConstants
        SortByRow
    End Enum

    Public Enum CellTypeConstants
        CellTypeEdit
        CellTypeButton
    End Enum

End Namespace

Namespace AxFPSpread

    Public Class _DSpreadEvents_ClickEvent
        Inherits EventArgs

        Public col As Integer
        Public row As Integer

        Public Sub New(col As Integer, row As Integer)
            Me.col = col
            Me.row = row
        End Sub
    End Class

    Public Class _DSpreadEvents_AdvanceEvent
        Inherits EventArgs
    End Class

    Public Class AxvaSpread
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly lock As New Object
        ' texts(row)(col), row 0 = headers, column 0 unused; sized MaxRows + 1 by MaxCols + 1.
        Private ReadOnly texts As New List(Of String()) From {New String(0) {}}
        Private mMaxCols As Integer
        Private ReadOnly buttonCols As New HashSet(Of Integer)
        Private version As Integer
        Private shownVersion As Integer = -1
        Private WithEvents grid As New DataGridView
        Private WithEvents timer As New System.Windows.Forms.Timer With {.Interval = 300}

        Public Event ClickEvent(sender As Object, e As _DSpreadEvents_ClickEvent)
        Public Event Advance(sender As Object, e As _DSpreadEvents_AdvanceEvent)

        Public Property ContainingControl As ContainerControl
        ''' <summary>
        ''' Only stored here and never applied, whereas a Windows Forms ActiveX wrapper restores the
        ''' control's saved properties from its OcxState.
        ''' </summary>
        Public Property OcxState As AxHost.State
        Public Property Row As Integer
        Public Property Col As Integer
        Public Property Row2 As Integer
        Public Property Col2 As Integer
        Public Property SortBy As FPSpread.SortByConstants
        ''' <summary>
        ''' Stored but never applied, so cell edits in this stub have no length limit, unlike the
        ''' Spread control, where this limits the text that an edit cell accepts.
        ''' </summary>
        Public Property TypeMaxEditLen As Integer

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

        Public Property MaxRows As Integer
            Get
                SyncLock lock
                    Return texts.Count - 1
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock lock
                    value = Math.Max(value, 0)
                    Do While texts.Count < value + 1
                        texts.Add(New String(mMaxCols) {})
                    Loop
                    If texts.Count > value + 1 Then texts.RemoveRange(value + 1, texts.Count - value - 1)
                    version += 1
                End SyncLock
            End Set
        End Property

        Public Property MaxCols As Integer
            Get
                SyncLock lock
                    Return mMaxCols
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock lock
                    mMaxCols = Math.Max(value, 0)
                    For i As Integer = 0 To texts.Count - 1
                        Dim rowTexts As String() = texts(i)
                        Array.Resize(rowTexts, mMaxCols + 1)
                        texts(i) = rowTexts
                    Next
                    version += 1
                End SyncLock
            End Set
        End Property

        ' Text of the cell at (Row, Col); outside the sheet it reads "" and writes are ignored.
        Public Property Value As String
            Get
                Return GetText(Row, Col)
            End Get
            Set(value As String)
                SyncLock lock
                    If Row < 0 OrElse Col < 0 OrElse Row >= texts.Count OrElse Col > mMaxCols Then Return
                    texts(Row)(Col) = value
                    version += 1
                End SyncLock
            End Set
        End Property

        ' With Row = -1 sets the type of the whole column Col.
        Public WriteOnly Property CellType As FPSpread.CellTypeConstants
            Set(value As FPSpread.CellTypeConstants)
                ' Setting a type for a single cell, with Row not -1, is ignored here, unlike the
                ' Spread control, where Row and Col select the one cell that gets the type.
                If Row <> -1 Then Return
                SyncLock lock
                    If value = FPSpread.CellTypeConstants.CellTypeButton Then buttonCols.Add(Col) Else buttonCols.Remove(Col)
                    version += 1
                End SyncLock
            End Set
        End Property

        ' ActionDeleteRow: rows Row..Row2 go, the rows below move up and empty rows fill the end (MaxRows stays).
        ' ActionSort: rows Row..Row2 are sorted (stable) by the text of column Col.
        Public WriteOnly Property Action As FPSpread.ActionConstants
            Set(value As FPSpread.ActionConstants)
                SyncLock lock
                    Dim first As Integer = Math.Max(Row, 1)
                    Dim last As Integer = Math.Min(Math.Max(Row, Row2), texts.Count - 1)
                    If first > last Then Return
                    Dim count As Integer = last - first + 1
                    If value = FPSpread.ActionConstants.ActionDeleteRow Then
                        texts.RemoveRange(first, count)
                        For i As Integer = 1 To count
                            texts.Add(New String(mMaxCols) {})
                        Next
                    ElseIf value = FPSpread.ActionConstants.ActionSort AndAlso SortBy = FPSpread.SortByConstants.SortByRow Then
                        Dim key As Integer = Col
                        Dim sorted As List(Of String()) = texts.GetRange(first, count).OrderBy(Function(r) If(key >= 0 AndAlso key < r.Length, r(key), ""), StringComparer.Ordinal).ToList()
                        For i As Integer = 0 To count - 1
                            texts(first + i) = sorted(i)
                        Next
                    End If
                    version += 1
                End SyncLock
            End Set
        End Property

        Private Function GetText(r As Integer, c As Integer) As String
            SyncLock lock
                If r < 0 OrElse c < 0 OrElse r >= texts.Count OrElse c > mMaxCols Then Return ""
                Return If(texts(r)(c), "")
            End SyncLock
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then timer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ' UI thread: bring the grid's columns, headers and row count up to date and repaint.
        Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
            Dim rows, cols As Integer
            Dim headers As String()
            Dim buttons As Boolean()
            SyncLock lock
                If version = shownVersion Then Return
                shownVersion = version
                rows = texts.Count - 1
                cols = mMaxCols
                ReDim headers(cols - 1), buttons(cols - 1)
                For c As Integer = 0 To cols - 1
                    headers(c) = GetText(0, c + 1)
                    buttons(c) = buttonCols.Contains(c + 1)
                Next
            End SyncLock

            Dim rebuild As Boolean = grid.ColumnCount <> cols
            For c As Integer = 0 To Math.Min(cols, grid.ColumnCount) - 1
                If buttons(c) <> (TypeOf grid.Columns(c) Is DataGridViewButtonColumn) Then rebuild = True
            Next
            If rebuild Then
                grid.RowCount = 0
                grid.Columns.Clear()
                For c As Integer = 0 To cols - 1
                    If buttons(c) Then
                        grid.Columns.Add(New DataGridViewButtonColumn With {.UseColumnTextForButtonValue = True})
                    Else
                        grid.Columns.Add(New DataGridViewTextBoxColumn)
                    End If
                    grid.Columns(c).SortMode = DataGridViewColumnSortMode.NotSortable
                Next
            End If
            For c As Integer = 0 To cols - 1
                grid.Columns(c).HeaderText = headers(c)
                If buttons(c) Then CType(grid.Columns(c), DataGridViewButtonColumn).Text = headers(c)
            Next
            If cols = 0 Then rows = 0
            If grid.RowCount <> rows Then grid.RowCount = rows
            grid.Invalidate()
        End Sub

        Private Sub grid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles grid.CellValueNeeded
            e.Value = GetText(e.RowIndex + 1, e.ColumnIndex + 1)
        End Sub

        Private Sub grid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs) Handles grid.CellValuePushed
            SyncLock lock
                If e.RowIndex + 1 >= texts.Count OrElse e.ColumnIndex + 1 > mMaxCols Then Return
                texts(e.RowIndex + 1)(e.ColumnIndex + 1) = Convert.ToString(e.Value)
                version += 1
            End SyncLock
        End Sub

        Private Sub grid_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles grid.CellClick
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            RaiseEvent ClickEvent(Me, New _DSpreadEvents_ClickEvent(e.ColumnIndex + 1, e.RowIndex + 1))
        End Sub
    End Class

End Namespace
