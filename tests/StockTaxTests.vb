Public Class StockTaxTests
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

    Private Function Dump() As String
        Dim g = form.MSHFlexGrid1
        Dim sb As New Text.StringBuilder
        sb.AppendLine(form.Text & " / " & form.Label3.Text)
        For r = 0 To Math.Min(g.Rows, 80) - 1
            For c = 0 To g.Cols - 1
                sb.Append(g.TextMatrix(r, c).Replace(vbCr, "~")).Append("|")
            Next
            sb.AppendLine()
        Next
        Return sb.ToString() & "UNANSWERED:" & String.Join(vbLf, DialogAnswers.Unanswered) & vbLf & "MSG:" & String.Join(vbLf, DialogAnswers.Messages)
    End Function

    Private Sub Save(ByVal name As String)
        IO.File.WriteAllText("/tmp/stockdump/" & name & ".txt", Dump())
    End Sub

    <Fact> Public Sub X51()
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        report.RG_GstInputOutput(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J51")
    End Sub
    <Fact> Public Sub X52()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Show Detail"}, text1:="10")
        report.MR_GstInputOutput_Main_SingleYear(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J52")
    End Sub
    <Fact> Public Sub X59()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TRANSFEROUT", "CREDIT"}, grid2:={"INCLUDE FREE"})
        report.RG_StockDetailProductMonth_DateWise(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J59")
    End Sub
    <Fact> Public Sub X61()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        report.RG_DateWiseProductStock(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J61")
    End Sub
    <Fact> Public Sub X62()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"PURCHASE RATE"}, check1:=True)
        report.RG_StockSummaryDateWise(form, con, False, Nothing, Nothing, 0, records, "admin")
        Save("J62")
    End Sub
    Private Sub Explore(ByVal name As String, ByVal run As Action)
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"}, grid2:={"All"}) : DialogAnswers.PickGrids(grid2:={"Transacted"}) : DialogAnswers.PickGrids()
        run()
        Save(name)
    End Sub
    <Fact> Public Sub X53()
        Explore("J53", Sub() report.RG_VatWise_ProductInputCredit_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
    <Fact> Public Sub X54a()
        Explore("J54a", Sub() report.MR_STOCKRegister_Main_g20062019(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
    <Fact> Public Sub X54b()
        Explore("J54b", Sub() report.MR_STOCKRegister_Main_Original(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
    <Fact> Public Sub X55()
        Explore("J55", Sub() report.MR_ProductWiseStock_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
    <Fact> Public Sub X56()
        Explore("J56", Sub() report.MR_LCRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
    <Fact> Public Sub X57()
        Explore("J57", Sub() report.MR_ExtractRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
    <Fact> Public Sub X58()
        Explore("J58", Sub() report.StockReconciliationAllBreakage_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
    <Fact> Public Sub X60()
        Explore("J60", Sub() report.RG_StockSummaryTransactedRateWise(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub
End Class
