' Stand-in for the ComponentOne grid C1.Win.C1FlexGrid.Classic.C1FlexGridClassic (no registry serves it).
' A small WinForms control that holds its cells as text, draws them, and has only the members AP306 uses.
Imports System.ComponentModel

Namespace C1.Win.C1FlexGrid
    Public Enum AggregateEnum
        Sum
    End Enum
    Public Enum FileFormatEnum
        TextComma
    End Enum
    <Flags> Public Enum FileFlags
        None = 0
        IncludeFixedCells = 1
    End Enum
    Public Enum VisualStyle
        Custom = 0
    End Enum
End Namespace

Namespace C1.Win.C1FlexGrid.Classic
    Public Enum AlignmentSettings
        flexAlignLeftCenter = 1
    End Enum
    Public Enum SelModeSettings
        [Default] = 0
        ByRow = 3
    End Enum

    Public Class C1FlexGridClassic
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly mCells As New List(Of List(Of String))
        Private ReadOnly mRowData As New List(Of Object)
        Private ReadOnly mRowHidden As New List(Of Boolean)
        Private ReadOnly mSelected As New List(Of Boolean)
        Private ReadOnly mColWidth As New Dictionary(Of Integer, Integer)
        Private ReadOnly mColHidden As New Dictionary(Of Integer, Boolean)
        Private mCols As Integer = 10
        Private mTopRow As Integer = 1
        Private mRow As Integer = -1
        Private mMouseRow As Integer = -1
        ''' <summary>
        ''' Only a vertical scroll bar exists here, so a wide grid cannot be scrolled sideways even
        ''' when ScrollBars includes Horizontal.
        ''' </summary>
        Private ReadOnly mVScroll As New VScrollBar With {.Dock = DockStyle.Right, .Visible = False}

        Public Property FixedRows As Integer = 1
        Public Property FixedCols As Integer = 1
        Public Property ClipSeparators As String = vbTab & vbCr
        ''' <summary>
        ''' StyleInfo, ExtendLastCol, OutlineCol, TreeColor, GridColorFixed, the node pictures,
        ''' BackColorAlternate, ForeColorSel and VisualStyle are only stored: OnPaint draws with
        ''' none of them, unlike the ComponentOne grid.
        ''' </summary>
        Public Property StyleInfo As String
        Public Property ExtendLastCol As Boolean
        Public Property RowHeightMin As Integer = 20
        Public Property OutlineCol As Integer
        Public Property TreeColor As Color
        Public Property GridColorFixed As Color
        Public Property NodeOpenPicture As Image
        Public Property NodeClosedPicture As Image
        Public Property BackColorAlternate As Color
        Public Property BackColorSel As Color = SystemColors.Highlight
        Public Property ForeColorSel As Color = SystemColors.HighlightText
        Public Property ScrollBars As ScrollBars = ScrollBars.Both
        Public Property SelectionMode As SelModeSettings
        Public Property VisualStyle As C1.Win.C1FlexGrid.VisualStyle

        Public Sub New()
            DoubleBuffered = True
            BackColor = SystemColors.Window
            Rows = 1
            Controls.Add(mVScroll)
            AddHandler mVScroll.ValueChanged, Sub() TopRow = FixedRows + mVScroll.Value
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>"n,..." : the first number is the column count.</summary>
        Public Property ColumnInfo As String
            Get
                Return mCols & ",0,0,0,0," & RowHeightMin & ",Columns:"
            End Get
            Set(value As String)
                Cols = CInt(Val(value))
            End Set
        End Property

        Public Property Rows As Integer
            Get
                Return mCells.Count
            End Get
            Set(value As Integer)
                While mCells.Count > value
                    Dim i = mCells.Count - 1
                    mCells.RemoveAt(i) : mRowData.RemoveAt(i) : mRowHidden.RemoveAt(i) : mSelected.RemoveAt(i)
                End While
                While mCells.Count < value
                    mCells.Add(New List(Of String)) : mRowData.Add(Nothing) : mRowHidden.Add(False) : mSelected.Add(False)
                End While
                Invalidate()
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return mCols
            End Get
            Set(value As Integer)
                mCols = value
                For Each r In mCells
                    If r.Count > value Then r.RemoveRange(value, r.Count - value)
                Next
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Cells hold text here. The setter turns any value into a string, with Nothing and DBNull
        ''' becoming an empty one, so reading a cell gives a String rather than the value that was
        ''' stored, as the ComponentOne grid would give.
        ''' </summary>
        Default Public Property Item(row As Integer, col As Integer) As Object
            Get
                If row < 0 OrElse row >= Rows OrElse col < 0 OrElse col >= mCols Then Throw New IndexOutOfRangeException()
                Dim r = mCells(row)
                Return If(col < r.Count, r(col), "")
            End Get
            Set(value As Object)
                If row < 0 OrElse row >= Rows OrElse col < 0 OrElse col >= mCols Then Throw New IndexOutOfRangeException()
                Dim r = mCells(row)
                While r.Count <= col
                    r.Add("")
                End While
                r(col) = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
                Invalidate()
            End Set
        End Property

        ''' <summary>Appends a row; its text is split into columns by the first ClipSeparators character.</summary>
        Public Sub AddItem(text As String)
            Rows += 1
            Dim parts = CStr(text).Split(ClipSeparators.Chars(0))
            For c = 0 To Math.Min(parts.Length, mCols) - 1
                Item(Rows - 1, c) = parts(c)
            Next
        End Sub

        Public Function FindRow(value As Object, rowStart As Integer, col As Integer, Optional caseSensitive As Boolean = True) As Integer
            For r = Math.Max(rowStart, 0) To Rows - 1
                If String.Compare(CStr(Item(r, col)), CStr(value), Not caseSensitive) = 0 Then Return r
            Next
            Return -1
        End Function

        ''' <summary>
        ''' func is ignored and the cells are always summed. Commas are removed first, so "1,200"
        ''' counts as 1200, and cells that are not numbers add nothing.
        ''' </summary>
        Public Function Aggregate(func As C1.Win.C1FlexGrid.AggregateEnum, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer) As Double
            Dim total As Double = 0
            For r = row1 To row2
                For c = col1 To col2
                    Dim s = CStr(Item(r, c)).Replace(",", "")
                    If IsNumeric(s) Then total += CDbl(s)
                Next
            Next
            Return total
        End Function

        ''' <summary>Writes the cells as comma separated lines (quoted where needed).</summary>
        Public Sub SaveGrid(fileName As String, format As C1.Win.C1FlexGrid.FileFormatEnum, flags As C1.Win.C1FlexGrid.FileFlags, encoding As System.Text.Encoding)
            Dim fixedToo = (flags And C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells) <> 0
            Using w As New IO.StreamWriter(fileName, False, encoding)
                For r = If(fixedToo, 0, FixedRows) To Rows - 1
                    Dim cells As New List(Of String)
                    For c = If(fixedToo, 0, FixedCols) To mCols - 1
                        Dim s = CStr(Item(r, c))
                        If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
                        cells.Add(s)
                    Next
                    w.WriteLine(String.Join(",", cells))
                Next
            End Using
        End Sub

        Public Property ColHidden(col As Integer) As Boolean
            Get
                Return mColHidden.ContainsKey(col) AndAlso mColHidden(col)
            End Get
            Set(value As Boolean)
                mColHidden(col) = value : Invalidate()
            End Set
        End Property

        Public Property ColWidth(col As Integer) As Integer
            Get
                Return If(mColWidth.ContainsKey(col), mColWidth(col), 80)
            End Get
            Set(value As Integer)
                mColWidth(col) = value : Invalidate()
            End Set
        End Property

        Private ReadOnly mColAlign As New Dictionary(Of Integer, AlignmentSettings)
        ''' <summary>
        ''' ColAlignment is only stored here; OnPaint draws every cell left-aligned.
        ''' </summary>
        Public Property ColAlignment(col As Integer) As AlignmentSettings
            Get
                Return If(mColAlign.ContainsKey(col), mColAlign(col), AlignmentSettings.flexAlignLeftCenter)
            End Get
            Set(value As AlignmentSettings)
                mColAlign(col) = value
            End Set
        End Property

        Public Property RowData(row As Integer) As Object
            Get
                Return mRowData(row)
            End Get
            Set(value As Object)
                mRowData(row) = value
            End Set
        End Property

        Public Property RowHidden(row As Integer) As Boolean
            Get
                Return mRowHidden(row)
            End Get
            Set(value As Boolean)
                mRowHidden(row) = value : Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Every row has the same height here, whatever row is asked for, where the ComponentOne
        ''' grid keeps a height for each row.
        ''' </summary>
        Public ReadOnly Property RowHeight(row As Integer) As Integer
            Get
                Return Math.Max(RowHeightMin, Font.Height + 4)
            End Get
        End Property

        ''' <summary>Widens columns col1..col2 to their longest text.</summary>
        Public Shadows Sub AutoSize(col1 As Integer, Optional col2 As Integer = -1)
            If col2 < col1 Then col2 = col1
            For c = col1 To Math.Min(col2, mCols - 1)
                Dim w = 20
                For r = 0 To Rows - 1
                    w = Math.Max(w, TextRenderer.MeasureText(CStr(Item(r, c)), Font).Width + 8)
                Next
                ColWidth(c) = w
            Next
        End Sub

        Public Property Row As Integer
            Get
                Return mRow
            End Get
            Set(value As Integer)
                mRow = value : Invalidate()
            End Set
        End Property

        Public Property TopRow As Integer
            Get
                Return mTopRow
            End Get
            Set(value As Integer)
                mTopRow = Math.Max(FixedRows, value) : Invalidate()
            End Set
        End Property

        Public ReadOnly Property MouseRow As Integer
            Get
                Return mMouseRow
            End Get
        End Property

        Public ReadOnly Property IsSelected(row As Integer) As Boolean
            Get
                Return row >= 0 AndAlso row < Rows AndAlso mSelected(row)
            End Get
        End Property

        Private Function RowAt(y As Integer) As Integer
            Dim h = RowHeight(0), top = 0
            For r = 0 To Rows - 1
                If mRowHidden(r) OrElse (r >= FixedRows AndAlso r < mTopRow) Then Continue For
                If y >= top AndAlso y < top + h Then Return r
                top += h
            Next
            Return -1
        End Function

        ''' <summary>A click makes the row current; in ByRow mode it also toggles the row's selection.</summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            ' Only the mouse changes the current row here; there is no keyboard navigation and no
            ' cell editing as in the ComponentOne grid.
            mMouseRow = RowAt(e.Y)
            If mMouseRow >= FixedRows Then
                mRow = mMouseRow
                If SelectionMode = SelModeSettings.ByRow Then mSelected(mRow) = Not mSelected(mRow)
                Invalidate()
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            If mVScroll.Visible Then mVScroll.Value = Math.Max(0, Math.Min(mVScroll.Maximum - mVScroll.LargeChange + 1, mVScroll.Value - Math.Sign(e.Delta) * 3))
            MyBase.OnMouseWheel(e)
        End Sub

        ''' <summary>A vertical scroll bar, where ScrollBars allows it, when the rows pass the height.</summary>
        Private Sub SetScrollBar(h As Integer)
            Dim page = Math.Max(1, (ClientSize.Height - FixedRows * h) \ h), n = Rows - FixedRows
            mVScroll.Visible = (ScrollBars And ScrollBars.Vertical) <> 0 AndAlso n > page
            If Not mVScroll.Visible Then Exit Sub
            mVScroll.LargeChange = page
            mVScroll.Maximum = n - 1
            mVScroll.Value = Math.Min(mVScroll.Value, n - page)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics, h = RowHeight(0), y = 0
            SetScrollBar(h)
            For r = 0 To Rows - 1
                If mRowHidden(r) OrElse (r >= FixedRows AndAlso r < mTopRow) Then Continue For
                If y > Height Then Exit For
                Dim x = 0
                For c = 0 To mCols - 1
                    If ColHidden(c) Then Continue For
                    Dim w = ColWidth(c)
                    Dim rc As New Rectangle(x, y, w, h)
                    If r < FixedRows OrElse c < FixedCols Then
                        g.FillRectangle(SystemBrushes.Control, rc)
                    ElseIf mSelected(r) OrElse r = mRow Then
                        Using b As New SolidBrush(BackColorSel) : g.FillRectangle(b, rc) : End Using
                    End If
                    TextRenderer.DrawText(g, CStr(Item(r, c)), Font, rc, ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                    g.DrawRectangle(Pens.Gray, rc)
                    x += w
                Next
                y += h
            Next
        End Sub
    End Class
End Namespace
