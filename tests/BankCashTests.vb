''' <summary>
''' Bank, cash and voucher books (issue 7).
''' </summary>
Public Class BankCashTests
    Private ReadOnly con As String
    Private ReadOnly form As Example.ReportForm
    Private ReadOnly report As PmsRenrevia4
    Private ReadOnly records(100, 30) As Object

    Public Sub New()
        con = TestDb.NewDatabase()
        form = TestDb.NewForm()
        report = New PmsRenrevia4
        report.retval11 = New ListDictionary
        report.crptdic = New ListDictionary
        DialogAnswers.Reset()
    End Sub

    Private ReadOnly Property Grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Get
            Return form.MSHFlexGrid1
        End Get
    End Property

    Private Function Dump() As String
        Dim sb As New Text.StringBuilder
        sb.AppendLine(form.Text & " / " & form.Label3.Text)
        For r = 0 To Math.Min(Grid.Rows, 80) - 1
            sb.Append(r).Append(": ")
            For c = 0 To Grid.Cols - 1
                sb.Append(Grid.TextMatrix(r, c)).Append("|")
            Next
            sb.AppendLine()
        Next
        Return sb.ToString() & String.Join(vbLf, DialogAnswers.Unanswered) & vbLf & String.Join(vbLf, DialogAnswers.Messages)
    End Function

    Private Function Table(ByVal sql As String) As String
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim rs As New ADODB.Recordset
        rs.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim sb As New Text.StringBuilder
        Do While Not rs.EOF
            For i = 0 To rs.Fields.Count - 1
                sb.Append(rs.Fields(i).Value).Append("|")
            Next
            sb.AppendLine()
            rs.MoveNext()
        Loop
        cn.Close()
        Return sb.ToString()
    End Function

    Private Sub Save(ByVal name As String, ByVal text As String)
        IO.Directory.CreateDirectory("/tmp/bankdump")
        IO.File.WriteAllText("/tmp/bankdump/" & name & ".txt", text)
    End Sub

    <Fact>
    Public Sub X01_BankRecon()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("State Bank")
        Dim ret = report.BankRecon_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J01", Dump() & vbLf & (ret Is Nothing))
    End Sub

    <Fact>
    Public Sub X14_CashBook()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Dim ret = report.CashBookNew_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J14", Dump() & vbLf & (ret Is Nothing))
    End Sub

    <Fact>
    Public Sub X14_CashDaybook()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        Dim ret = report.Sk_CashDaybook_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J14b", Dump() & vbLf & (ret Is Nothing))
    End Sub

    <Fact>
    Public Sub X03_Reconcile()
        report.SK_Reconcile(form, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "", "admin")
        Save("J03", Dump())
    End Sub

    <Fact>
    Public Sub X16_CashFlow()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        Dim ret = report.Sk_CashFlow_240310_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J16", Dump() & vbLf & (ret Is Nothing))
    End Sub

    <Fact>
    Public Sub X18_VoucherType()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Dim ret = report.SK_VoucherTypeMnodetail_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J18", Dump() & vbLf & (ret Is Nothing))
    End Sub

    <Fact>
    Public Sub X50_MoneyReceipt()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Dim ret = report.Sk_MoneyReceiptRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J50", Dump() & vbLf & (ret Is Nothing))
    End Sub

    <Fact>
    Public Sub X15_DayBook()
        report.RG_DayBook(con, #4/1/2024#, #5/31/2024#)
        Save("J15", Table("select * from temp3") & vbLf & "---" & vbLf & Table("select * from temp1") & String.Join(vbLf, DialogAnswers.Unanswered))
    End Sub

    <Fact>
    Public Sub X14_CashBookPreview()
        DialogAnswers.PickGrids()
        report.RG_CashBookPreview(con, #4/1/2024#, #5/31/2024#)
        Save("J14c", Table("select * from temp3") & String.Join(vbLf, DialogAnswers.Unanswered))
    End Sub
End Class
