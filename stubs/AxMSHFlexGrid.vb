' Stand-in for the MSHFlexGrid ActiveX control (AxMSHierarchicalFlexGridLib.AxMSHFlexGrid and
' MSHierarchicalFlexGridLib.AlignmentSettings), which cannot be had here: a WinForms control that
' keeps the cell matrix and paints the visible cells. Only the members that the library calls.
Imports System.Runtime.CompilerServices

Namespace Global.MSHierarchicalFlexGridLib
    Public Enum AlignmentSettings
        flexAlignLeftCenter = 1
        flexAlignRightCenter = 7
    End Enum
End Namespace

Namespace Global.AxMSHierarchicalFlexGridLib
    ' AxMSHFlexGrid adds the one-argument set_ColAlignmentFixed that the library calls too.
    Public Class AxMSHFlexGrid
        Inherits FlexGrid

#Disable Warning BC40014
        ' The alignment alone applies to every fixed column.
        Public Overloads Sub set_ColAlignmentFixed(ByVal value As Integer)
#Enable Warning BC40014
            ColAlignmentFixed(-1) = value
        End Sub
    End Class

    ' The grid itself.
    Public Class FlexGrid
        Inherits ScrollableControl

        Private Class Cell
            Public Text As String = ""
            Public Back As Color = Color.Empty
            Public Bold, Underline As Boolean
        End Class

        Private Const DefaultWidth As Integer = 960, General As Integer = 9
        Private cells As New List(Of Cell())
        Private nCols As Integer
        Private widths As New List(Of Integer), aligns As New List(Of Integer), alignsFixed As New List(Of Integer)
        Private heights As New Dictionary(Of Integer, Integer)
        Private pending As Boolean

        Public Event CellClick(ByVal row As Integer, ByVal col As Integer)

        Public Property FixedRows As Integer = 1
        Public Property FixedCols As Integer = 1
        ''' <summary>
        ''' Row and Col take any value in this stub, while the real control raises an error for a
        ''' row or column outside the grid.
        ''' </summary>
        Public Property Row As Integer
        Public Property Col As Integer
        Public Property RowSel As Integer
        Public Property ColSel As Integer
        Public Property FillStyle As Integer

        Public Sub New()
            DoubleBuffered = True
            AutoScroll = True
            BackColor = SystemColors.Window
            Cols = 2
            Rows = 2
        End Sub

        ''' <summary>
        ''' Typed as Object in this stub, while the real control's cell text is a String.
        ''' </summary>
        Public Property TextMatrix(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                Dim x = cells(row)(col)
                Return If(x Is Nothing, "", x.Text)
            End Get
            Set(ByVal value As Object)
                At(row, col).Text = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
                Changed()
            End Set
        End Property

        Public Property Rows As Integer
            Get
                Return cells.Count
            End Get
            Set(ByVal value As Integer)
                If value < cells.Count Then cells.RemoveRange(value, cells.Count - value)
                Do While cells.Count < value
                    cells.Add(New Cell(nCols - 1) {})
                Loop
                Changed()
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return nCols
            End Get
            Set(ByVal value As Integer)
                For i = 0 To cells.Count - 1
                    Dim a = cells(i)
                    ReDim Preserve a(value - 1)
                    cells(i) = a
                Next
                For Each l In {widths, aligns, alignsFixed}
                    If value < l.Count Then l.RemoveRange(value, l.Count - value)
                    Do While l.Count < value
                        l.Add(If(l Is widths, DefaultWidth, General))
                    Loop
                Next
                nCols = value
                Changed()
            End Set
        End Property

        ' Width in twips; 0 hides the column.
        Public WriteOnly Property ColWidth(ByVal col As Integer) As Integer
            Set(ByVal value As Integer)
                ' ColWidth, ColAlignment and RowHeight can only be set in this stub, while the
                ' real control can also read them back.
                widths(col) = value
                Changed()
            End Set
        End Property

        ' Alignment: 0-2 left, 3-5 centre, 6-8 right, 9 general (numbers right, text left).
        Public WriteOnly Property ColAlignment(ByVal col As Integer) As Integer
            Set(ByVal value As Integer)
                aligns(col) = value
                Changed()
            End Set
        End Property

        ' Column -1 stands for every column.
        Public WriteOnly Property ColAlignmentFixed(ByVal col As Integer) As Integer
            Set(ByVal value As Integer)
                For i = 0 To nCols - 1
                    If col = -1 OrElse col = i Then alignsFixed(i) = value
                Next
                Changed()
            End Set
        End Property

        ' Moves a column (cells, width and alignments) to another position.
        Public WriteOnly Property ColPosition(ByVal col As Integer) As Integer
            Set(ByVal value As Integer)
                For Each a In cells
                    Dim x = a(col)
                    Dim l = a.ToList()
                    l.RemoveAt(col)
                    l.Insert(value, x)
                    l.CopyTo(a)
                Next
                For Each l In {widths, aligns, alignsFixed}
                    Dim x = l(col)
                    l.RemoveAt(col)
                    l.Insert(value, x)
                Next
                Changed()
            End Set
        End Property

        ' Height in twips.
        Public WriteOnly Property RowHeight(ByVal row As Integer) As Integer
            Set(ByVal value As Integer)
                heights(row) = value
                Changed()
            End Set
        End Property

        Public Property WordWrap As Boolean

        ''' <summary>
        ''' CellBackColor, CellFontBold and CellFontUnderline can only be set in this stub, while
        ''' the real control also reads back the current cell's value.
        ''' </summary>
        Public WriteOnly Property CellBackColor As Color
            Set(ByVal value As Color)
                ForSelected(Sub(x) x.Back = value)
            End Set
        End Property

        Public WriteOnly Property CellFontBold As Boolean
            Set(ByVal value As Boolean)
                ForSelected(Sub(x) x.Bold = value)
            End Set
        End Property

        Public WriteOnly Property CellFontUnderline As Boolean
            Set(ByVal value As Boolean)
                ForSelected(Sub(x) x.Underline = value)
            End Set
        End Property

        ' Empties every cell (text and cell formats); rows and columns stay.
        Public Sub Clear()
            For Each a In cells
                Array.Clear(a, 0, a.Length)
            Next
            Changed()
        End Sub

        ' Column widths, alignments and row heights go back to their defaults.
        Public Sub ClearStructure()
            For i = 0 To nCols - 1
                widths(i) = DefaultWidth
                aligns(i) = General
                alignsFixed(i) = General
            Next
            heights.Clear()
            Changed()
        End Sub

        ' Raises CellClick as a user's click on the cell does.
        Public Sub PerformCellClick(ByVal row As Integer, ByVal col As Integer)
            Me.Row = row
            Me.Col = col
            RaiseEvent CellClick(row, col)
        End Sub

        Private Function At(ByVal row As Integer, ByVal col As Integer) As Cell
            Dim a = cells(row)
            If a(col) Is Nothing Then a(col) = New Cell
            Return a(col)
        End Function

        ' Changes the current cell, or with FillStyle 1 (repeat) every cell from Row, Col to RowSel, ColSel.
        Private Sub ForSelected(ByVal change As Action(Of Cell))
            If FillStyle <> 1 Then
                change(At(Row, Col))
            Else
                For r = Math.Min(Row, RowSel) To Math.Max(Row, RowSel)
                    For c = Math.Min(Col, ColSel) To Math.Max(Col, ColSel)
                        change(At(r, c))
                    Next
                Next
            End If
            Changed()
        End Sub

        ' Painting waits for the next paint message, so that filling many cells stays fast.
        Private Sub Changed()
            If IsHandleCreated AndAlso Not pending Then
                pending = True
                Invalidate()
            End If
        End Sub

        Private Function ColSizes() As Integer()
            Return widths.Select(Function(w) w \ 15).ToArray()
        End Function

        Private Function RowSizes() As Integer()
            Dim h(cells.Count - 1) As Integer, t As Integer
            For r = 0 To cells.Count - 1
                h(r) = If(heights.TryGetValue(r, t), t \ 15, Font.Height + 6)
            Next
            Return h
        End Function

        ' Where each column (or row) starts on screen: the fixed ones stay in place, the others scroll.
        Private Shared Function Starts(ByVal sizes As Integer(), ByVal fixedCount As Integer, ByVal offset As Integer) As Integer()
            Dim s(sizes.Length - 1) As Integer, sum = 0
            For i = 0 To sizes.Length - 1
                s(i) = sum + If(i < fixedCount, 0, offset)
                sum += sizes(i)
            Next
            Return s
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            pending = False
            Dim w = ColSizes(), h = RowSizes()
            Dim full As New Size(w.Sum(), h.Sum())
            If AutoScrollMinSize <> full Then AutoScrollMinSize = full
            Dim x = Starts(w, FixedCols, AutoScrollPosition.X), y = Starts(h, FixedRows, AutoScrollPosition.Y)
            Dim fixedRight = w.Take(FixedCols).Sum(), fixedBottom = h.Take(FixedRows).Sum()
            ' Scrolling cells first, then the fixed ones over them.
            For Each fixedRow In {False, True}
                For r = 0 To h.Length - 1
                    If (r < FixedRows) <> fixedRow OrElse h(r) = 0 OrElse y(r) + h(r) <= If(fixedRow, 0, fixedBottom) OrElse y(r) >= Height Then Continue For
                    For Each fixedCol In {False, True}
                        For c = 0 To w.Length - 1
                            If (c < FixedCols) <> fixedCol OrElse w(c) = 0 OrElse x(c) + w(c) <= If(fixedCol, 0, fixedRight) OrElse x(c) >= Width Then Continue For
                            DrawCell(e.Graphics, r, c, New Rectangle(x(c), y(r), w(c), h(r)), fixedRow OrElse fixedCol)
                        Next
                    Next
                Next
            Next
            MyBase.OnPaint(e)
        End Sub

        ' The fixed rows and columns stay in place, so the whole grid is painted again.
        Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
            MyBase.OnScroll(se)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            Invalidate()
        End Sub

        Private Sub DrawCell(ByVal g As Graphics, ByVal r As Integer, ByVal c As Integer, ByVal rect As Rectangle, ByVal isFixed As Boolean)
            Dim cell = cells(r)(c)
            Dim back = If(isFixed, SystemColors.Control, BackColor)
            If cell IsNot Nothing AndAlso Not cell.Back.IsEmpty Then back = cell.Back
            Using b As New SolidBrush(back)
                g.FillRectangle(b, rect)
            End Using
            g.DrawRectangle(Pens.DarkGray, rect.X, rect.Y, rect.Width - 1, rect.Height - 1)
            If cell Is Nothing OrElse cell.Text = "" Then Return
            Dim a = If(r < FixedRows, alignsFixed(c), aligns(c))
            If a = General Then a = If(IsNumeric(cell.Text), MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            Dim style = If(cell.Bold, FontStyle.Bold, FontStyle.Regular) Or If(cell.Underline, FontStyle.Underline, FontStyle.Regular)
            Using f As New Font(Font, style), sf As New StringFormat
                sf.Alignment = CType(a \ 3, StringAlignment)
                sf.LineAlignment = StringAlignment.Center
                sf.Trimming = StringTrimming.EllipsisCharacter
                If Not WordWrap Then sf.FormatFlags = StringFormatFlags.NoWrap
                rect.Inflate(-2, 0)
                g.DrawString(cell.Text, f, Brushes.Black, rect, sf)
            End Using
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim w = ColSizes(), h = RowSizes()
            Dim x = Starts(w, FixedCols, AutoScrollPosition.X), y = Starts(h, FixedRows, AutoScrollPosition.Y)
            If e.Y < h.Take(FixedRows).Sum() Then Return
            For r = FixedRows To h.Length - 1
                If e.Y < y(r) OrElse e.Y >= y(r) + h(r) Then Continue For
                For c = 0 To w.Length - 1
                    If e.X >= x(c) AndAlso e.X < x(c) + w(c) Then PerformCellClick(r, c)
                Next
            Next
        End Sub
    End Class
End Namespace

' Serves the typed calls grid.get_TextMatrix(r, c) / grid.set_TextMatrix(r, c, v); late-bound calls
' reach the TextMatrix property's own accessors.
Public Module AxMSHFlexGridTextMatrix
    <Extension()>
    Public Function get_TextMatrix(ByVal grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal row As Integer, ByVal col As Integer) As String
        Return grid.TextMatrix(row, col)
    End Function

    <Extension()>
    Public Sub set_TextMatrix(ByVal grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal row As Integer, ByVal col As Integer, ByVal value As Object)
        grid.TextMatrix(row, col) = value
    End Sub
End Module
