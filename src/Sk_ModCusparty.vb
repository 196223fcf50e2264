Imports AxMSHierarchicalFlexGridLib

''' <summary>
''' Fills and shows the selection dialog. SK_FrmCusparty here and the bare SK_FrmCusparty in the
''' reports are the same default instance (My.Forms), which is made afresh after a Close().
''' </summary>
Module Sk_ModCusparty

    Public ReadOnly Property SK_FrmCusparty As SK_FrmCusparty
        Get
            Return My.Forms.SK_FrmCusparty
        End Get
    End Property

    ''' <summary>
    ''' Each grid takes a block of seven arguments: the source (SELECT text run on the connection,
    ''' or a comma list where "|SL|" marks an item ticked at start), its kind (0 SQL, 1 list), the
    ''' captions, the widths in twips and the alignments (comma lists), the selection mode (1 any
    ''' number of ticks, 2 one tick) and the connection. An empty source leaves the grid unused
    ''' with Rows = 1. A source ending in " ::a=b" lists only the rows whose field a equals field b
    ''' of a row ticked in the grid before it. Shows the dialog modally; cbCheckReject is checked
    ''' when the user cancelled.
    ''' </summary>
    Public Sub Sk_LoadCusparty(ByVal Source1 As Object, ByVal Kind1 As Object, ByVal Captions1 As Object, ByVal Widths1 As Object, ByVal Aligns1 As Object, ByVal Mode1 As Object, ByVal Con1 As Object,
                               ByVal Check1Start As Object, ByVal Text1Caption As Object, ByVal Check1Caption As Object,
                               ByVal Source2 As Object, ByVal Kind2 As Object, ByVal Captions2 As Object, ByVal Widths2 As Object, ByVal Aligns2 As Object, ByVal Mode2 As Object, ByVal Con2 As Object,
                               Optional ByVal Source3 As Object = "", Optional ByVal Kind3 As Object = 0, Optional ByVal Captions3 As Object = "", Optional ByVal Widths3 As Object = "", Optional ByVal Aligns3 As Object = "", Optional ByVal Mode3 As Object = 0, Optional ByVal Con3 As Object = Nothing,
                               Optional ByVal Source4 As Object = "", Optional ByVal Kind4 As Object = 0, Optional ByVal Captions4 As Object = "", Optional ByVal Widths4 As Object = "", Optional ByVal Aligns4 As Object = "", Optional ByVal Mode4 As Object = 0, Optional ByVal Con4 As Object = Nothing,
                               Optional ByVal Source5 As Object = "", Optional ByVal Kind5 As Object = 0, Optional ByVal Captions5 As Object = 0, Optional ByVal Widths5 As Object = 0, Optional ByVal Aligns5 As Object = 0, Optional ByVal Mode5 As Object = 0, Optional ByVal Con5 As Object = 0,
                               Optional ByVal Reserved39 As Object = 0, Optional ByVal OptionFlag As Object = False, Optional ByVal Title As Object = "", Optional ByVal Title2 As Object = "",
                               Optional ByVal Reserved43 As Object = "", Optional ByVal Reserved44 As Object = False, Optional ByVal Reserved45 As Object = 0)
        Dim frm As SK_FrmCusparty = SK_FrmCusparty
        frm.Text = If(TypeOf Title Is String, Title, CStr(Title2))
        LoadGrid(frm.MSHFlexGrid1, Source1, Kind1, Captions1, Widths1, Aligns1, Mode1, Con1)
        LoadGrid(frm.MSHFlexGrid2, Source2, Kind2, Captions2, Widths2, Aligns2, Mode2, Con2)
        LoadGrid(frm.MSHFlexGrid3, Source3, Kind3, Captions3, Widths3, Aligns3, Mode3, Con3)
        LoadGrid(frm.MSHFlexGrid4, Source4, Kind4, Captions4, Widths4, Aligns4, Mode4, Con4)
        frm.ShowLinkedRows(frm.MSHFlexGrid1)
        frm.Check1.Text = CStr(Check1Caption)
        frm.Check1.Visible = CStr(Check1Caption) <> ""
        frm.Label1.Text = CStr(Text1Caption)
        frm.Label1.Visible = CStr(Text1Caption) <> ""
        frm.Text1.Visible = CStr(Text1Caption) <> ""
        frm.cbCheckReject.Checked = True
        frm.ShowDialog()
    End Sub

    Private Sub LoadGrid(ByVal grid As AxMSHFlexGrid, ByVal Source As Object, ByVal Kind As Object, ByVal Captions As Object, ByVal Widths As Object, ByVal Aligns As Object, ByVal Mode As Object, ByVal Con As Object)
        Dim link() As String = Split(CStr(Source), "::")
        Dim items As New List(Of String())
        If CStr(Source) = "" Then
        ElseIf Val(Kind) = 1 Then
            For Each item In Split(link(0), ",")
                item = Trim(Replace(item, "|CURP|", ""))
                items.Add({If(item.StartsWith("|SL|"), "1", "0"), Trim(Replace(item, "|SL|", ""))})
            Next
        Else
            Dim rs As New ADODB.Recordset
            rs.Open(link(0), Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            Do While Not rs.EOF
                Dim fields(rs.Fields.Count) As String
                fields(0) = "0"
                For i = 0 To rs.Fields.Count - 1
                    fields(i + 1) = If(IsDBNull(rs.Fields(i).Value), "", CStr(rs.Fields(i).Value))
                Next
                items.Add(fields)
                rs.MoveNext()
            Loop
            rs.Close()
        End If
        Dim heads() As String = Split(CStr(Captions), ",")
        Dim cols As Integer = 2 + heads.Length
        For Each item In items
            cols = Math.Max(cols, item.Length + 1)
        Next
        grid.Clear()
        grid.Tag = Val(Mode)
        grid.Visible = CStr(Source) <> ""
        grid.FixedCols = 0
        grid.FixedRows = 1
        grid.Cols = cols
        grid.ColWidth(0) = 0
        grid.ColWidth(1) = 400
        For i = 0 To heads.Length - 1
            grid.TextMatrix(0, i + 2) = Trim(heads(i))
        Next
        Dim w() As String = Split(CStr(Widths), ",")
        Dim a() As String = Split(CStr(Aligns), ",")
        For c = 2 To cols - 1
            If c - 2 < w.Length AndAlso Val(w(c - 2)) > 0 Then grid.ColWidth(c) = Val(w(c - 2))
            If c - 2 < a.Length AndAlso Val(a(c - 2)) > 0 Then grid.ColAlignment(c) = Val(a(c - 2))
        Next
        SK_FrmCusparty.SetRows(grid, items, If(link.Length > 1, Split(Trim(link(1)), "="), Nothing))
    End Sub
End Module
