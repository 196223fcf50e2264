Imports AxMSHierarchicalFlexGridLib

''' <summary>
''' The selection dialog that Sk_ModCusparty.Sk_LoadCusparty fills and shows. Each grid has the
''' headings in row 0, the tick ("1"/"0") in column 1 and the fields from column 2 on; a click on
''' a row toggles its tick (one tick only when the grid's Tag is 2). cbCheckReject stays checked
''' unless the user presses OK.
''' </summary>
Public Class SK_FrmCusparty
    Inherits Form

    Public MSHFlexGrid1 As New AxMSHFlexGrid With {.Left = 10, .Top = 10}
    Public MSHFlexGrid2 As New AxMSHFlexGrid With {.Left = 420, .Top = 10}
    Public MSHFlexGrid3 As New AxMSHFlexGrid With {.Left = 10, .Top = 270}
    Public MSHFlexGrid4 As New AxMSHFlexGrid With {.Left = 420, .Top = 270}
    Public Check1 As New CheckBox With {.Left = 10, .Top = 535, .Width = 250}
    Public Label1 As New Label With {.Left = 270, .Top = 538, .Width = 200, .TextAlign = ContentAlignment.MiddleRight}
    Public WithEvents Text1 As New TextBox With {.Left = 475, .Top = 535, .Width = 80}
    Public cbCheckReject As New CheckBox With {.Visible = False}
    Public WithEvents OK As New Button With {.Text = "OK", .Left = 610, .Top = 532, .Width = 90, .DialogResult = DialogResult.OK}
    Public Cancel As New Button With {.Text = "Cancel", .Left = 720, .Top = 532, .Width = 90, .DialogResult = DialogResult.Cancel}
    ' Every row each grid was loaded with, the rows it shows, and the fields a and b of a grid whose
    ' source ended in " ::a=b": it shows only its rows whose field a equals field b of a row ticked
    ' in the grid before it.
    Private ReadOnly AllRows As New Dictionary(Of AxMSHFlexGrid, List(Of String()))
    Private ReadOnly ShownRows As New Dictionary(Of AxMSHFlexGrid, List(Of String()))
    Private ReadOnly Links As New Dictionary(Of AxMSHFlexGrid, String())

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(830, 570)
        For Each grid In {MSHFlexGrid1, MSHFlexGrid2, MSHFlexGrid3, MSHFlexGrid4}
            Dim g As AxMSHFlexGrid = grid
            g.Size = New Size(400, 250)
            AddHandler g.CellClick, Sub(row, col) Grid_CellClick(g, row)
        Next
        Controls.AddRange(New Control() {MSHFlexGrid1, MSHFlexGrid2, MSHFlexGrid3, MSHFlexGrid4, Check1, Label1, Text1, cbCheckReject, OK, Cancel})
        AcceptButton = OK
        CancelButton = Cancel
    End Sub

    Private Sub Grid_CellClick(sender As AxMSHFlexGrid, row As Integer)
        If row < 1 Or row >= sender.Rows Then Exit Sub
        Dim ticked As Boolean = sender.TextMatrix(row, 1) <> "1"
        If sender.Tag = 2 Then
            If Not ticked Then Exit Sub
            For r = 1 To sender.Rows - 1
                sender.TextMatrix(r, 1) = "0"
            Next
        End If
        sender.TextMatrix(row, 1) = If(ticked, "1", "0")
        ShowLinkedRows(sender)
    End Sub

    ''' <summary>Fills a grid below its headings with the rows (tick, then fields) it was loaded with.</summary>
    Public Sub SetRows(ByVal grid As AxMSHFlexGrid, ByVal items As List(Of String()), ByVal link() As String)
        AllRows(grid) = items
        Links(grid) = link
        ShowRows(grid, items)
    End Sub

    Private Sub ShowRows(ByVal grid As AxMSHFlexGrid, ByVal items As List(Of String()))
        ShownRows(grid) = items
        grid.Rows = items.Count + 1
        For r = 0 To items.Count - 1
            For c = 0 To items(r).Length - 1
                grid.TextMatrix(r + 1, c + 1) = items(r)(c)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lists afresh each linked grid after the given one, from the rows ticked in the grid before
    ''' it. A row that stays keeps its tick; a row that goes loses it.
    ''' </summary>
    Public Sub ShowLinkedRows(ByVal first As AxMSHFlexGrid)
        Dim grids() As AxMSHFlexGrid = {MSHFlexGrid1, MSHFlexGrid2, MSHFlexGrid3, MSHFlexGrid4}
        For g = Array.IndexOf(grids, first) + 1 To grids.Length - 1
            Dim grid As AxMSHFlexGrid = grids(g)
            Dim link() As String = Links(grid)
            If link Is Nothing Then Exit Sub
            For r = 1 To grid.Rows - 1
                ShownRows(grid)(r - 1)(0) = grid.TextMatrix(r, 1)
            Next
            Dim keys As New List(Of String)
            For r = 1 To grids(g - 1).Rows - 1
                If grids(g - 1).TextMatrix(r, 1) = "1" Then keys.Add(grids(g - 1).TextMatrix(r, Val(link(1)) + 2))
            Next
            Dim items As New List(Of String())
            For Each item In AllRows(grid)
                If keys.Contains(item(Val(link(0)) + 1)) Then items.Add(item) Else item(0) = "0"
            Next
            ShowRows(grid, items)
        Next
    End Sub

    Private Sub Text1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Text1.KeyPress
        KeyValidate(e)
    End Sub

    Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
        cbCheckReject.Checked = False
    End Sub
End Class
