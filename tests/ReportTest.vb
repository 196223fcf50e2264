''' <summary>
''' What every report test starts from, as the caller sets it up: a fresh seeded database, the report form, and
''' the library object with retval11 and crptdic set; no dialog answers queued.
''' </summary>
Public MustInherit Class ReportTest
    Protected ReadOnly con As String
    Protected ReadOnly form As Example.ReportForm
    Protected ReadOnly report As PmsRenrevia4
    Protected ReadOnly records(100, 30) As Object

    Protected Sub New()
        con = TestDb.NewDatabase()
        form = TestDb.NewForm()
        report = New PmsRenrevia4
        report.retval11 = New ListDictionary
        report.crptdic = New ListDictionary
        DialogAnswers.Reset()
    End Sub

    Protected ReadOnly Property Grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Get
            Return form.MSHFlexGrid1
        End Get
    End Property

    ''' <summary>The grid's first rows and the dialogs left unanswered, for a failure's message.</summary>
    Protected Function Dump() As String
        Dim sb As New Text.StringBuilder
        For r = 0 To Math.Min(Grid.Rows, 60) - 1
            For c = 0 To Grid.Cols - 1
                sb.Append(Grid.TextMatrix(r, c)).Append("|")
            Next
            sb.AppendLine()
        Next
        Return sb.ToString() & String.Join(vbLf, DialogAnswers.Unanswered) & String.Join(vbLf, DialogAnswers.Messages)
    End Function

    ''' <summary>The rows a query gives on the test's database (a work table the report filled), each as its columns joined by "|".</summary>
    Protected Function Query(ByVal sql As String) As List(Of String)
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim rs As New ADODB.Recordset
        rs.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rows As New List(Of String)
        Do While Not rs.EOF
            rows.Add(String.Join("|", Enumerable.Range(0, rs.Fields.Count).Select(Function(i) CStr(If(IsDBNull(rs.Fields(i).Value), "", rs.Fields(i).Value)))))
            rs.MoveNext()
        Loop
        cn.Close()
        Return rows
    End Function

    ''' <summary>Runs a statement on the test's database, as the caller's own rows would be entered.</summary>
    Protected Sub Execute(ByVal sql As String)
        Dim cn As New ADODB.Connection
        cn.Open(con)
        cn.Execute(sql)
        cn.Close()
    End Sub
End Class
