''' <summary>
''' Stock, GST and tax jobs on the base seed's April and May 2024: opening
''' stock Paracetamol (1) 100 and Cough Syrup (2) 50; purchase P1 05/04 200 x 1 at 8; sale SA1 10/04
''' 50 (+5 free) x 1 at 12 and 10 x 2 at 60 less 30; credit CN1 18/04 5 x 1; transfer in TI1 20/04 50 x 1;
''' transfer out TO1 25/04 5 x 2 at 60; purchase P2 10/05 20 x 2 at 40; sale SA2 15/05 100 x 1 at 12;
''' debit DN1 20/05 10 x 1. Tax plan GST12 puts 6% on each of the accounts 21, 22 (output) and 23, 24
''' (input). tests/seed/50_stock.sql adds the product groups, orders and quotations, August's stock-only
''' documents, product levels and the tax plan CMP10.
''' </summary>
Public Class StockTaxTests
    Inherits ReportTest


    ''' <summary>The n-th row (from 1) whose column 0 starts with caption.</summary>
    Private Function RowOf(ByVal caption As String, Optional ByVal n As Integer = 1) As Integer
        For r = 1 To Grid.Rows - 1
            If Grid.TextMatrix(r, 0).StartsWith(caption) Then
                n -= 1
                If n = 0 Then Return r
            End If
        Next
        Throw New Xunit.Sdk.XunitException("no row " & caption & " in:" & vbLf & Dump())
    End Function

    Private Function ColOf(ByVal heading As String) As Integer
        For c = 0 To Grid.Cols - 1
            If Grid.TextMatrix(0, c).Replace(vbCr, " ") = heading Then Return c
        Next
        Throw New Xunit.Sdk.XunitException("no column " & heading & " in:" & vbLf & Dump())
    End Function

    Private Function Cell(ByVal rowCaption As String, ByVal heading As String, Optional ByVal n As Integer = 1) As String
        Return Grid.TextMatrix(RowOf(rowCaption, n), ColOf(heading))
    End Function

    ' Input tax of April (purchase 1600 + transfer in 400 + credit note 60 on each of the four
    ' GST12 accounts), output tax (sale 600 + 570, transfer out 300), and the month's payable.
    <Fact>
    Public Sub MonthlyGstInputOutput()
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        report.RG_GstInputOutput(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("4120.00", Cell("GRAND TOTAL", "ON AMT-APR 24"))
        Assert.Equal("494.40", Cell("GRAND TOTAL", "TAX-APR 24"))
        Assert.Equal("1470.00", Cell("Output CGST", "ON AMT-APR 24", 2))
        Assert.Equal("88.20", Cell("Output CGST", "TAX-APR 24", 2))
        Assert.Equal("352.80", Cell("GRAND TOTAL", "TAX-APR 24", 2))
        Assert.Equal("-141.60", Cell("MONTHLY TAX PAYABLE ", "TAX-APR 24"))
        Assert.Equal("0.00", Cell("MONTHLY TAX PAYABLE (NET)", "TAX-APR 24"))
    End Sub

    ' Over one month: each tax structure's accounts close with its TOTAL row, as over several
    ' months; April's input tax 494.40 falls half on the SGST and half on the CGST accounts.
    <Fact>
    Public Sub MonthlyGstInputOutput_OneMonthHasGroupTotals()
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        report.RG_GstInputOutput(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("247.20", Cell("SGST TOTAL : ", "TAX-APR 24"))
        Assert.Equal("247.20", Cell("CGST TOTAL : ", "TAX-APR 24"))
    End Sub

    ' From the last day of December: the month columns start at January of the next year.
    <Fact>
    Public Sub MonthlyGstInputOutput_StartOn31December()
        DialogAnswers.Dates("31/12/2023", "30/04/2024")
        report.RG_GstInputOutput(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("ON AMT-JAN 24", Grid.TextMatrix(0, 2))
        Assert.Equal("494.40", Cell("GRAND TOTAL", "TAX-APR 24"))
    End Sub

    ' In a month with an advance receipt (1000 on plan GST12, 6% on each of its four accounts) and
    ' no sale: the output tax still holds the advance's tax.
    <Fact>
    Public Sub MonthlyGstInputOutput_AdvanceWithoutSales()
        Execute("insert into [money] (mno, csno, mdate, type, mop, isadvancepayment, taxplanadvance, advancetaxonamount) " &
                "values ('AD1', 21, '2024-06-10 00:00:00', 1, 'C', 1, 'GST12', 1000)")
        DialogAnswers.Dates("01/06/2024", "30/06/2024")
        report.RG_GstInputOutput(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("240.00", Cell("GRAND TOTAL", "TAX-JUN 24", 2))
    End Sub

    ' A database that cannot be opened is an error to the caller, not a month grid of zeros, nor a
    ' temp4 filled from nothing (the report, its body, its earlier form and the input and output
    ' tax steps with their earlier forms).
    <Fact>
    Public Sub MonthlyGstInputOutput_DatabaseThatCannotOpen_Raises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Function() report.RG_GstInputOutput(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_GstInputOutputSub(form, missing, "04/01/2024", "04/30/2024", #4/1/2024#, #4/30/2024#, "admin"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_GstInputOutput_Original(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_PrepareInputTax(missing, "04/01/2024", "04/30/2024"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_PrepareInputTax_Original(missing, "04/01/2024", "04/30/2024"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_PrepareOutputTax_Original(missing, "04/01/2024", "04/30/2024"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_PrepareOutputTax(missing, "04/01/2024", "04/30/2024"))
    End Sub

    ' A purchase line with no tax plan gives no input tax rows, and the other lines give theirs
    ' (April's 12), instead of either input tax step never ending on it.
    <Fact>
    Public Sub MonthlyGstInputOutput_PurchaseLineWithoutTaxPlan()
        Execute("insert into purchasedetail (sno, pno1, qtybilled, purchaserate) values ('P1', 2, 1, 10)")
        report.RG_PrepareInputTax_Original(con, "04/01/2024", "04/30/2024")
        Assert.Equal(12, Query("select string1 from temp4 where string2='P'").Count)
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        report.RG_GstInputOutput(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("494.40", Cell("GRAND TOTAL", "TAX-APR 24"))
    End Sub

    ' Output tax lines with fields left empty: a sale line with no discount counts in full (10 x 12
    ' on GST12, 6% on Output CGST), a line on CMP10 with no free quantity is taxed on its sold units
    ' (5 x 12, 10% on Output CGST), and a reverse charge line with no tax plan gives no rows,
    ' instead of rows of nothing or of the line before, or a report that never ends (the output
    ' tax step and its earlier form).
    <Fact>
    Public Sub MonthlyGstInputOutput_OutputLinesWithEmptyFields()
        Execute("insert into saledetail (invno, recpos, pno1, quantity, rate, amount, taxper) values ('SA1', 3, 1, 10, 12, 120, 'GST12')")
        Execute("insert into saledetail (invno, recpos, pno1, quantity, rate, amount, discount, discountper, taxper) values ('SA1', 4, 1, 5, 12, 60, 0, 0, 'CMP10')")
        Execute("insert into purrevchargedetail (sno, pno1, quantity, purchaserate, total, invtype) values ('P1', 1, 1, 10, 10, 'PUR')")
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        report.RG_GstInputOutput(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1650.00", Cell("Output CGST", "ON AMT-APR 24", 2))
        Assert.Equal("101.40", Cell("Output CGST", "TAX-APR 24", 2))
        Execute("delete from temp4")
        report.RG_PrepareOutputTax_Original(con, "04/01/2024", "04/30/2024")
        Assert.Equal({"1650|101.4"}, Query("select sum(double2), round(sum(double3), 2) from temp4 where double1=21"))
    End Sub

    ' The sale based report of one file, with detail: per month the output tax, the input tax at
    ' 10% profit (352.80 * 100 / 110) and the rest to pay. The taxable value counts once for each SGST
    ' account (22 and 24: 2 x 1470), not again for the CGST accounts that carry the same base.
    <Fact>
    Public Sub GstSaleBasedSingleYear()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Show Detail"}, text1:="10")
        report.MR_GstInputOutput_Main_SingleYear(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("88.20", Cell("Output CGST", "TAX-APR 24"))
        Assert.Equal("176.40", Cell("CGST TOTAL : ", "TAX-APR 24"))
        Assert.Equal("2940.00", Cell("TOTAL OUTPUT TAX", "ON AMT-APR 24"))
        Assert.Equal("307.20", Cell("TOTAL OUTPUT TAX", "TAX-MAY 24"))
        Assert.Equal("320.73", Cell("INPUT TAX (PROFIT ON 10%)", "TAX-APR 24"))
        Assert.Equal("32.07", Cell("TAX PAYABLE", "TAX-APR 24"))
    End Sub

    ' With a sub-company file chosen, its sales count too (here a copy of the same data), and
    ' without detail only the totals rows are shown; no profit percent given counts as 1%.
    <Fact>
    Public Sub GstSaleBasedAddsTheSubCompanyFile()
        Dim file As String = con.Split(";"c).First(Function(p) p.StartsWith("Data Source=")).Substring(12).Replace("\"c, "/"c)
        IO.File.Copy(file, IO.Path.Combine(Application.StartupPath, "stocksub.accdb"), True)
        Execute("insert into companysub (cname, sno, dbname) values ('SUB COMPANY', 1, 'stocksub')")
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        DialogAnswers.PickGrids()
        DialogAnswers.PickGrids()
        report.MR_GstInputOutput_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("5880.00", Cell("TOTAL OUTPUT TAX", "ON AMT-APR 24"))
        Assert.Equal("705.60", Cell("TOTAL OUTPUT TAX", "TAX-APR 24"))
        Assert.Equal("6.99", Cell("TAX PAYABLE", "TAX-APR 24"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("Output CGST"))
    End Sub

    ' Of two sub-companies, the one checked in the last row is the file taken, not row 1 again
    ' (here a file that is missing).
    <Fact>
    Public Sub GstSaleBasedTakesTheLastSubCompanyChecked()
        Dim file As String = con.Split(";"c).First(Function(p) p.StartsWith("Data Source=")).Substring(12).Replace("\"c, "/"c)
        IO.File.Copy(file, IO.Path.Combine(Application.StartupPath, "stocksub.accdb"), True)
        Execute("insert into companysub (cname, sno, dbname) values ('A SUB', 1, 'missingsub')")
        Execute("insert into companysub (cname, sno, dbname) values ('SUB COMPANY', 2, 'stocksub')")
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        DialogAnswers.PickGrids(grid1:={"SUB COMPANY"})
        DialogAnswers.PickGrids()
        report.MR_GstInputOutput_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("5880.00", Cell("TOTAL OUTPUT TAX", "ON AMT-APR 24"))
    End Sub

    ' A company file that cannot be opened, the main one or a chosen sub-company's, is an error to
    ' the caller, not a report that never ends.
    <Fact>
    Public Sub GstSaleBasedOnAFileThatCannotOpenRaises()
        Execute("insert into companysub (cname, sno, dbname) values ('SUB COMPANY', 1, 'missingsub')")
        DialogAnswers.Dates("01/04/2024", "30/04/2024")
        DialogAnswers.PickGrids()
        DialogAnswers.PickGrids()
        Assert.Throws(Of InvalidOperationException)(Function() report.MR_GstInputOutput_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
        Assert.Throws(Of InvalidOperationException)(Function() report.MR_GstInputOutput_Main_SingleYear(form, con.Replace("pms17.accdb", "missing.accdb"), False, Nothing, Nothing, 0, records, "admin"))
    End Sub

    ' The purchase lots of GST12 with their closing quantities and input tax (and BatchName for
    ' the batch heading).
    <Fact>
    Public Sub VatWiseProductInputCredit()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.RG_VatWise_ProductInputCredit_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("BATCH", Grid.TextMatrix(0, 7))
        Assert.Equal("90", Cell("1", "CL QTY", 2))
        Assert.Equal("86.40", Cell("1", "TAX AMT", 2))
        Dim total As Integer = Enumerable.Range(1, Grid.Rows - 1).First(Function(r) Grid.TextMatrix(r, 9) = "G TOTAL")
        Assert.Equal("245", Grid.TextMatrix(total, ColOf("PUR QTY")))
        Assert.Equal("441.60", Grid.TextMatrix(total, ColOf("TAX AMT")))
    End Sub

    ' The tax of a line for the chosen accounts; a deduction row (taxsur 3) adds no tax of its own.
    <Fact>
    Public Sub ReturnTaxValue_DeductionRowAddsNothing()
        Execute("insert into taxplan (taxname, account, [percent], orderby, afterbefore, calculateon, taxonrate, taxonfree, lessperonamt, taxsur, applicablefor) values ('DED', 23, 5, '1', 1, 2, 1, 0, 0, 1, 2), ('DED', 24, 2, '2', 1, 2, 1, 0, 0, 3, 2)")
        Assert.Equal(50.0, CDbl(report.RG_ReturnTaxValue(con, 100, 0, 10, 0, 0, "DED", "23,24")))
    End Sub

    ' The tax of a line, and the input credit report, asked of a database (or company file) that
    ' cannot be opened are an error to the caller, not a zero tax or an endless loop.
    <Fact>
    Public Sub ReturnTaxValue_DatabaseThatCannotOpen_Raises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Function() report.RG_ReturnTaxValue(missing, 100, 0, 10, 0, 0, "GST12", "23,24"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_VatWise_ProductInputCredit(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "23,24", ""))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_VatWise_ProductInputCredit(form, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "23,24", missing))
    End Sub

    ' The stock register of a product, day by day: purchases in, credit note and transfer in
    ' as other in, sales out (the 5 free of SA1 too) and the debit note as other out.
    <Fact>
    Public Sub StockRegister()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"})
        DialogAnswers.PickGrids(grid2:={"Transacted"})
        report.MR_STOCKRegister_Main_g20062019(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("100.00", Cell("05/04/24", "OP STOCK"))
        Assert.Equal("200.00", Cell("05/04/24", "IN QTY"))
        Assert.Equal("50.00", Cell("20/04/24", "OTHER IN "))
        Assert.Equal("10.00", Cell("20/05/24", "OTHER OUT"))
        Assert.Equal("190.00", Cell("31/05/24", "CLOSING STOCK"))
    End Sub

    ' With a challan beside the purchase P1, a pack beside the sale SA2 and a transfer out beside
    ' the debit note DN1: each day's rows are all summed.
    <Fact>
    Public Sub StockRegisterSumsAllOfADaysRows()
        Execute("insert into challan (sno, sdate, pcode, invdate) values ('CH8', '2024-04-05 00:00:00', 201, '2024-04-05 00:00:00')")
        Execute("insert into challandetail (sno, pno1, batchno, qtybilled, qtyfree, convqty) values ('CH8', 1, 'B2', 7, 0, 0)")
        Execute("insert into pack (invno, invdate, pcode, [convert]) values ('PK8', '2024-05-15 00:00:00', 101, 0)")
        Execute("insert into packdetail (invno, pno1, batchno, quantity, freequantity, repqty, convqty) values ('PK8', 1, 'B2', 20, 0, 0, 0)")
        Execute("insert into transferout (invno, invdate, pcode) values ('TO8', '2024-05-20 00:00:00', 102)")
        Execute("insert into transferoutdetail (invno, pno1, batchno, quantity, freequantity, repqty) values ('TO8', 1, 'B2', 3, 0, 0)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"})
        DialogAnswers.PickGrids(grid2:={"Transacted"})
        report.MR_STOCKRegister_Main_g20062019(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("207.00", Cell("05/04/24", "IN QTY"))
        Assert.Equal("120.00", Cell("15/05/24", "OUT QTY"))
        Assert.Equal("13.00", Cell("20/05/24", "OTHER OUT"))
    End Sub

    ' The register of the PHYSICAL products: GLOVES came in by the transfer TI9 of
    ' tests/seed/50_stock.sql.
    <Fact>
    Public Sub StockRegisterOfPhysicalProducts()
        DialogAnswers.Dates("01/08/2024", "31/08/2024")
        DialogAnswers.PickGrids(grid1:={"GLOVES"}, grid2:={"Transacted"})
        report.MR_STOCKRegister_Main_Original(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("0.00", Cell("05/08/24", "OP STOCK"))
        Assert.Equal("40.00", Cell("05/08/24", "OTHER IN "))
        Assert.Equal("40.00", Cell("31/08/24", "CLOSING STOCK"))
    End Sub

    ' The register body MR_STOCKRegister: on 20/08 Paracetamol goes out by a sale (5 and 1 free)
    ' and a pack (7); both count, the free quantity too.
    <Fact>
    Public Sub StockRegister_SaleAndPackOnOneDay()
        Execute("insert into sale (invno, invdate, pcode, type) values ('SA8', '2024-08-20 00:00:00', 101, 'SALE')")
        Execute("insert into saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, godownname) values ('SA8', 1, 'B1', 5, 1, 0, 12, 'MAIN')")
        Execute("insert into pack (invno, invdate, pcode, [convert]) values ('PK8', '2024-08-20 00:00:00', 101, 0)")
        Execute("insert into packdetail (invno, pno1, batchno, quantity, freequantity, repqty, convqty, rate, godownname) values ('PK8', 1, 'B1', 7, 0, 0, 0, 12, 'MAIN')")
        report.MR_STOCKRegister(form, con, "08/01/2024", "08/31/2024", #8/1/2024#, #8/31/2024#, "1", "'Paracetamol 500 Tab'", 1, False, "1", "", "'MAIN'", "admin")
        Assert.Equal("13.00", Cell("20/08/24", "OUT QTY"))
    End Sub

    ' The sale SA1 billed against quotation Q8 of order OI8 (tests/seed/50_stock.sql): 60
    ' ordered, 50 of Paracetamol billed from MAIN.
    <Fact>
    Public Sub LcRegister()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"}, grid2:={"MAIN"})
        DialogAnswers.PickGrids(grid1:={"Paracetamol 500 Tab"}, grid2:={"Alpha Traders"}, grid3:={"Transacted"})
        report.MR_LCRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("SA1", Cell("10/04/24", "INV NO"))
        Assert.Equal("Alpha Traders", Cell("10/04/24", "PARTY"))
        Assert.Equal("Q8", Cell("10/04/24", "QRO NO"))
        Assert.Equal("OI8", Cell("10/04/24", "MRO NO"))
        Assert.Equal("60", Cell("10/04/24", "QTY"))
        Assert.Equal("50", Cell("10/04/24", "Paracetamol 500 Tab"))
        Dim total As Integer = Enumerable.Range(1, Grid.Rows - 1).First(Function(r) Grid.TextMatrix(r, 2) = "TOTAL")
        Assert.Equal("50", Grid.TextMatrix(total, ColOf("Paracetamol 500 Tab")))
    End Sub

    ' With both of SA1's products picked: the order line of Paracetamol meets its own bill line only.
    <Fact>
    Public Sub LcRegisterJoinsEachOrderLineToItsOwnProduct()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS", "SYRUPS"}, grid2:={"MAIN"})
        DialogAnswers.PickGrids(grid1:={"Paracetamol 500 Tab", "Cough Syrup 100ml"}, grid2:={"Alpha Traders"}, grid3:={"Transacted"})
        report.MR_LCRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("60", Cell("10/04/24", "QTY"))
        Assert.Equal("50", Cell("10/04/24", "Paracetamol 500 Tab"))
    End Sub

    ' Order OI8 also holds 10 Cough Syrup, billed on SA1 too; with Paracetamol alone picked, only
    ' Paracetamol gets a column.
    <Fact>
    Public Sub LcRegisterGivesOnlyThePickedProductOfAnOrderAColumn()
        Execute("insert into orderindetail (sno, pno1, quantity) values ('8', 2, 10)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"}, grid2:={"MAIN"})
        DialogAnswers.PickGrids(grid1:={"Paracetamol 500 Tab"}, grid2:={"Alpha Traders"}, grid3:={"Transacted"})
        report.MR_LCRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("50", Cell("10/04/24", "Paracetamol 500 Tab"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() ColOf("Cough Syrup 100ml"))
    End Sub

    ' The register's earlier bodies, as the caller may call them: each order line meets the bill
    ' or pack line of its own product (OI9 also orders 5 Cough Syrup, not packed on PK9), and
    ' Paracetamol, billed and packed, gets one column; OI8's date 30/04 is shown day first. The
    ' old body lists the group VERTUAL.
    <Fact>
    Public Sub LcRegisterEarlierBodiesJoinEachOrderLineToItsOwnProduct()
        Execute("insert into orderindetail (sno, pno1, quantity) values ('9', 2, 5)")
        report.MR_LCRegister_g26042018(form, con, "04/01/2024", "08/31/2024", #4/1/2024#, #8/31/2024#, "101", 1, "", "'TABLETS','SYRUPS'", "1,2", "", "", False, "admin")
        Assert.Equal({"30/04/24", "60", "50.00"}, {Cell("10/04/24", "MRO DATE"), Cell("10/04/24", "QTY"), Cell("10/04/24", "Paracetamol 500 Tab")})
        Assert.Equal({"25", "20.00"}, {Cell("12/08/24", "QTY"), Cell("12/08/24", "Paracetamol 500 Tab")})
        Assert.Equal(1, Enumerable.Range(0, Grid.Cols).Count(Function(c) Grid.TextMatrix(0, c) = "Paracetamol 500 Tab"))
        Execute("update product set groupname = 'VERTUAL'")
        Dim original As Example.ReportForm = TestDb.NewForm()
        report.MR_LCRegister_Original(original, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "101", 1, "admin")
        Dim col As Integer = Enumerable.Range(0, original.MSHFlexGrid1.Cols).First(Function(c) original.MSHFlexGrid1.TextMatrix(0, c) = "QTY")
        Assert.Equal({"30/04/24", "60", "50.00"}, {original.MSHFlexGrid1.TextMatrix(1, col - 1), original.MSHFlexGrid1.TextMatrix(1, col), original.MSHFlexGrid1.TextMatrix(1, col + 1)})
    End Sub

    ' A database that cannot be opened is reported to the caller; the register does not go on without it.
    <Fact>
    Public Sub LcRegisterOnAMissingDatabaseRaises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.Throws(Of InvalidOperationException)(Sub() report.MR_LCRegister(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "101", 1, "", "'TABLETS'", "1", "", "", False, "", "'MAIN'", "admin"))
        Assert.Throws(Of InvalidOperationException)(Sub() report.MR_LCRegister_g26042018(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "101", 1, "", "'TABLETS'", "1", "", "", False, "admin"))
        Assert.Throws(Of InvalidOperationException)(Sub() report.MR_LCRegister_Original(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "101", 1, "admin"))
    End Sub

    ' From April to August: Paracetamol was billed (SA1) and packed (PK9), and gets one column.
    <Fact>
    Public Sub LcRegisterGivesABilledAndPackedProductOneColumn()
        DialogAnswers.Dates("01/04/2024", "31/08/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"}, grid2:={"MAIN"})
        DialogAnswers.PickGrids(grid1:={"Paracetamol 500 Tab"}, grid2:={"Alpha Traders"}, grid3:={"Transacted"})
        report.MR_LCRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal(1, Enumerable.Range(0, Grid.Cols).Count(Function(c) Grid.TextMatrix(0, c) = "Paracetamol 500 Tab"))
        Dim total As Integer = Enumerable.Range(1, Grid.Rows - 1).First(Function(r) Grid.TextMatrix(r, 2) = "TOTAL")
        Assert.Equal("70", Grid.TextMatrix(total, ColOf("Paracetamol 500 Tab")))
    End Sub

    ' The pack PK9 issued against quotation Q9 of order OI9 (tests/seed/50_stock.sql) takes its
    ' 20 off the balance.
    <Fact>
    Public Sub ExtractOfWarehouseStockRegister()
        DialogAnswers.Dates("01/08/2024", "31/08/2024")
        DialogAnswers.PickGrids()
        DialogAnswers.PickGrids()
        report.MR_ExtractRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("Q9", Cell("12/08/24", "QRO NO"))
        Assert.Equal("OI9", Cell("12/08/24", "MRO NO"))
        Assert.Equal("PK9", Cell("12/08/24", "INV NO"))
        Assert.Equal("20", Cell("12/08/24", "QTY"))
        Assert.Equal(Val(Cell("12/08/24", "OP BAL")) - 20, Val(Cell("12/08/24", "CLOSING QTY")))
        Assert.Equal("MAIN", Cell("12/08/24", "GODOWN"))
    End Sub

    ' From April: PK9's row counts no receipt twice; the purchases of June are in its opening balance.
    <Fact>
    Public Sub ExtractOfWarehouseStockRegisterOverSeveralDates()
        DialogAnswers.Dates("01/04/2024", "31/08/2024")
        DialogAnswers.PickGrids()
        DialogAnswers.PickGrids()
        report.MR_ExtractRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("0", Cell("12/08/24", "IN QTY"))
        Assert.Equal(Val(Cell("12/08/24", "OP BAL")) - 20, Val(Cell("12/08/24", "CLOSING QTY")))
    End Sub

    ' Orders OI8 and OI9 also hold Cough Syrup: each order line meets the bill (SA1) or pack
    ' (PK9) line of its own product, so Cough Syrup goes out 10 and Paracetamol 50 and 20,
    ' each once.
    <Fact>
    Public Sub ExtractOfWarehouseStockRegisterJoinsEachOrderLineToItsOwnProduct()
        Execute("insert into orderindetail (sno, pno1, quantity) values ('8', 2, 10), ('9', 2, 5)")
        DialogAnswers.Dates("01/04/2024", "31/08/2024")
        DialogAnswers.PickGrids()
        DialogAnswers.PickGrids()
        report.MR_ExtractRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("70", Cell("Total", "QTY"))
        Assert.Equal({"40", "182"}, {Cell("31/08/24", "CLOSING QTY"), Cell("31/08/24", "CLOSING QTY", 3)})
    End Sub

    ' The register's other body, as the caller may call it, on the same orders: products in the
    ' order given, Paracetamol's SA1 and PK9 counted once each.
    <Fact>
    Public Sub ExtractOfWarehouseStockRegisterOtherBodyJoinsEachOrderLineToItsOwnProduct()
        Execute("insert into orderindetail (sno, pno1, quantity) values ('8', 2, 10), ('9', 2, 5)")
        report.MR_ExtractRegister_G(form, con, "04/01/2024", "08/31/2024", #4/1/2024#, #8/31/2024#, "1,2", "'Paracetamol 500 Tab','Cough Syrup 100ml'", "TABLETS,SYRUPS", "'TABLETS','SYRUPS'", False, "1,1", False, "1", "'MAIN'", "admin")
        Assert.Equal("70", Cell("Total", "QTY"))
        Assert.Equal({"182", "40"}, {Cell("31/08/24", "CLOSING QTY"), Cell("31/08/24", "CLOSING QTY", 2)})
    End Sub

    ' A database that cannot be opened is reported to the caller, from the entry and from both
    ' register bodies, not shown as an empty register.
    <Fact>
    Public Sub ExtractOfWarehouseStockRegisterOnAMissingDatabaseRaises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.Throws(Of InvalidOperationException)(Function() report.MR_ExtractRegister_Main(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.Throws(Of InvalidOperationException)(Sub() report.MR_ExtractRegister(form, missing, "04/01/2024", "08/31/2024", #4/1/2024#, #8/31/2024#, "1,2", "'Paracetamol 500 Tab','Cough Syrup 100ml'", "TABLETS,SYRUPS", "'TABLETS','SYRUPS'", False, "1,1", False, "1", "'MAIN'", "admin"))
        Assert.Throws(Of InvalidOperationException)(Sub() report.MR_ExtractRegister_G(form, missing, "04/01/2024", "08/31/2024", #4/1/2024#, #8/31/2024#, "1,2", "'Paracetamol 500 Tab','Cough Syrup 100ml'", "TABLETS,SYRUPS", "'TABLETS','SYRUPS'", False, "1,1", False, "1", "'MAIN'", "admin"))
    End Sub

    ' The breakage BK9 (3 Paracetamol at 8) of tests/seed/50_stock.sql.
    <Fact>
    Public Sub SalesReturnAndStockStatement()
        DialogAnswers.Dates("01/08/2024", "31/08/2024")
        DialogAnswers.PickGrids()
        report.StockReconciliationAllBreakage_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("3", Cell(" 1", "G.EX/BR QTY"))
        Assert.Equal("24.00", Cell(" 1", "G.EX/BR AMT"))
        Assert.Equal("3", Cell(" 1", "CLOSING QTY"))
        Assert.Equal("0", Cell(" 2", "CLOSING QTY"))
    End Sub

    ' A breakage's free units (BK9 given 2) count in a later run's opening as they do in
    ' the period column, plain and batch-wise; the plain run pushes one stack entry.
    <Fact>
    Public Sub SalesReturnAndStockStatement_FreeBreakageInOpening_OneStackEntry()
        Execute("update breakagedetail set freequantity = 2 where invno = 'BK9'")
        DialogAnswers.Dates("01/09/2024", "30/09/2024")
        DialogAnswers.PickGrids()
        Dim ret As ListDictionary = report.StockReconciliationAllBreakage_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("5", Cell(" 1", "OP. QTY"))
        Assert.Equal(1, ret("1"))
        DialogAnswers.Dates("01/09/2024", "30/09/2024")
        DialogAnswers.PickGrids(grid1:={"Batchwise"})
        report.retval11 = New ListDictionary
        report.StockReconciliationAllBreakage_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("5", Grid.TextMatrix(Enumerable.Range(1, Grid.Rows - 1).First(Function(r) Grid.TextMatrix(r, 2) = "B1"), ColOf("OP. QTY")))
    End Sub

    ' A database that cannot be opened is reported to the caller, from the entry and from both
    ' statement bodies, not shown and logged as an empty statement.
    <Fact>
    Public Sub SalesReturnAndStockStatementOnAMissingDatabaseRaises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.Throws(Of InvalidOperationException)(Function() report.StockReconciliationAllBreakage_Main(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.Throws(Of InvalidOperationException)(Sub() report.StockReconciliationAllBreakage(form, missing, "08/01/2024", "08/31/2024", #8/1/2024#, #8/31/2024#, "admin", "", ""))
        Assert.Throws(Of InvalidOperationException)(Sub() report.StockReconciliationAllBreakage_batch(form, missing, "08/01/2024", "08/31/2024", #8/1/2024#, #8/31/2024#, True, "admin", "", ""))
    End Sub

    ' Each product's closing stock on every day of the range (free units included).
    <Fact>
    Public Sub ProductWiseDayWiseStock()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"})
        DialogAnswers.PickGrids(grid2:={"Transacted"})
        report.MR_ProductWiseStock_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("100", Cell("Paracetamol", "01 Apr 24"))
        Assert.Equal("245", Cell("Paracetamol", "10 Apr 24"))
        Assert.Equal("300", Cell("Paracetamol", "20 Apr 24"))
        Assert.Equal("190", Cell("TOTAL:1", "31 May 24"))
    End Sub

    ' In cases of 10: each day's running stock is divided by the case size once.
    <Fact>
    Public Sub ProductWiseDayWiseStockInCases()
        Execute("update product set noofcase = 10 where pno1 = 1")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TABLETS"})
        DialogAnswers.PickGrids(grid2:={"Transacted"}, check1:=True)
        report.MR_ProductWiseStock_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("24.500", Cell("Paracetamol", "10 Apr 24"))
        Assert.Equal("30.000", Cell("Paracetamol", "20 Apr 24"))
    End Sub

    ' The report's earlier body on a database that cannot be opened is reported to the caller, not
    ' shown as an empty grid.
    <Fact>
    Public Sub ProductWiseDayWiseStockOnAMissingDatabaseRaises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.Throws(Of InvalidOperationException)(Sub() report.MR_ProductWiseStock_Original(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 0, "", "'TABLETS'", "1", "", "", False, "admin"))
    End Sub

    ' The chosen kinds only (transfer out, credit note), free units counted; each row opens with
    ' the closing of the row above.
    <Fact>
    Public Sub StockProductWiseDateWise()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TRANSFEROUT", "CREDIT"}, grid2:={"INCLUDE FREE"})
        report.RG_StockDetailProductMonth_DateWise(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("300", Cell("10/04/24", "Paracetamol 500 Tab OP BALANCE"))
        Assert.Equal("55", Cell("10/04/24", "Paracetamol 500 Tab SALE"))
        Assert.Equal("5", Cell("18/04/24", "Paracetamol 500 Tab CREDIT NOTE"))
        Assert.Equal("35", Cell("25/04/24", "Cough Syrup 100ml CL BALANCE"))
        Assert.Equal("150", Cell("15/05/24", "Paracetamol 500 Tab CL BALANCE"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() ColOf("Paracetamol 500 Tab TRANSFERIN"))
    End Sub

    ' Without free units, with transfer in and debit note: the other kinds leave the balance.
    <Fact>
    Public Sub StockProductWiseDateWiseLeavesFreeAndUnchosenKindsOut()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TRANSFERIN", "DEBIT"}, grid2:={"-"})
        report.RG_StockDetailProductMonth_DateWise(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("50", Cell("10/04/24", "Paracetamol 500 Tab SALE"))
        Assert.Equal("50", Cell("20/04/24", "Paracetamol 500 Tab TRANSFERIN"))
        Assert.Equal("300", Cell("20/04/24", "Paracetamol 500 Tab CL BALANCE"))
        Assert.Equal("190", Cell("20/05/24", "Paracetamol 500 Tab CL BALANCE"))
    End Sub

    ' Opening, in and out per product at the transacted rates.
    <Fact>
    Public Sub StockSummaryOnTransactedRate()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"GROUP WISE"})
        DialogAnswers.PickGrids(grid1:={"TABLETS"})
        report.RG_StockSummaryTransactedRateWise(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("100.0", Cell("Paracetamol", "OP QTY"))
        Assert.Equal("255.0", Cell("Paracetamol", "IN QTY"))
        Assert.Equal("2060.00", Cell("Paracetamol", "IN Amt"))
        Assert.Equal("165.0", Cell("Paracetamol", "OUT QTY"))
        Assert.Equal("190.00", Cell("Paracetamol", "CL QTY"))
    End Sub

    ' A database that cannot be opened is reported to the caller, from the entry and from the
    ' summary body, not shown and logged as an empty summary.
    <Fact>
    Public Sub StockSummaryOnTransactedRateOnAMissingDatabaseRaises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.Throws(Of InvalidOperationException)(Function() report.RG_StockSummaryTransactedRateWise(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.Throws(Of InvalidOperationException)(Sub() report.RG_StockSummaryTransactedRate(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 1, "'TABLETS'", "", "admin"))
    End Sub

    ' A row per date with a movement; each product's opening balance is counted afresh
    ' (RG_ReturnPnoBal: billed units of purchases, sales, transfers out and credit notes).
    <Fact>
    Public Sub DateWiseProductStock()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        report.RG_DateWiseProductStock(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("50", Cell("10/04/24", "Paracetamol 500 Tab SALE"))
        Assert.Equal("250", Cell("18/04/24", "Paracetamol 500 Tab OP BALANCE"))
        Assert.Equal("5", Cell("18/04/24", "Paracetamol 500 Tab CREDIT NOTE"))
        Assert.Equal("35", Cell("25/04/24", "Cough Syrup 100ml CL BALANCE"))
        Assert.Equal("155", Cell("15/05/24", "Paracetamol 500 Tab CL BALANCE"))
    End Sub

    ' The day's opening stock of all products (RG_GetStockDayWise), valued at the purchase rate
    ' of each product's last stock batch: 100 x 100 (B7) + 50 x 200 (C5) + the opening SOAP 100 x 60
    ' and OIL 100 x 70 of tests/seed/10_sales.sql; then the day's in and out.
    <Fact>
    Public Sub SalesAndStockStatementDateWise()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"PURCHASE RATE"}, check1:=True)
        report.RG_StockSummaryDateWise(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("350.00", Cell("05/04/24", "OP QTY"))
        Assert.Equal("33000.00", Cell("05/04/24", "OP AMT"))
        Assert.Equal("550.00", Cell("10/04/24", "OP QTY"))
        Assert.Equal("65.0", Cell("10/04/24", "OUT QTY"))
        Assert.Equal("455.00", Cell("20/05/24", "OP QTY"))
        Assert.Equal("445", Cell("TOTAL : 8", "CL QTY"))
    End Sub

    ' The same at the trade rate, which no document of the seed holds: the stock view gives it as
    ' NULL, so the opening stock counts at 0.
    <Fact>
    Public Sub SalesAndStockStatementDateWise_AtTheTradeRate()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"TRADE RATE"}, check1:=True)
        report.RG_StockSummaryDateWise(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("350.00", Cell("05/04/24", "OP QTY"))
        Assert.Equal("0.00", Cell("05/04/24", "OP AMT"))
    End Sub

    ' The tax of a line over its plan: one account, all accounts, a line discount, and a plan on
    ' MRP x quantity (PUR12M of tests/seed/15_purchase.sql).
    <Fact>
    Public Sub TaxOfALine()
        Assert.Equal(36.0, CDbl(report.TaxCal(12, 15, 50, 5, 0, "GST12", 0, 21, 0, 0, 0, 0, 0, con)))
        Assert.Equal(144.0, CDbl(report.TaxCal(12, 15, 50, 5, 0, "GST12", 0, 0, 0, 0, 0, 0, 0, con)))
        Assert.Equal(32.4, CDbl(report.TaxCal(12, 15, 50, 5, 10, "GST12", 0, 21, 0, 0, 0, 0, 0, con)), 6)
        Assert.Equal(90.0, CDbl(report.TaxCal(12, 15, 50, 5, 0, "PUR12M", 0, 24, 0, 0, 0, 0, 0, con)), 6)
        Assert.Equal(0.0, CDbl(report.TaxCal(12, 15, 50, 5, 0, "GST12", 0, 31, 0, 0, 0, 0, 0, con)))
    End Sub

    ' The plan's rows in order: CMP10 of tests/seed/50_stock.sql taxes the free units on its first
    ' row (660 x 10%) and the tax of that row on its second ((600 + 66) x 10%).
    <Fact>
    Public Sub TaxPlanRowsInOrderWithFreeUnitsAndTaxOnTax()
        Assert.Equal(66.0, CDbl(report.TaxCal(12, 15, 50, 5, 0, "CMP10", 0, 21, 0, 0, 0, 0, 0, con)), 6)
        Assert.Equal(132.6, CDbl(report.TaxCal(12, 15, 50, 5, 0, "CMP10", 0, 0, 0, 0, 0, 0, 0, con)), 6)
        Assert.Equal(66.6, CDbl(report.TaxCal(12, 15, 50, 5, 0, "CMP10", 0, 22, 0, 0, 0, 0, 0, con)), 6)
    End Sub

    ' The free units' base plus tax of CMP10, row by row with no deduction: 60 + 6, then 6 + 0.6.
    <Fact>
    Public Sub TaxOnFreeUnitsAddsEachRowsTax()
        Assert.Equal(72.6, CDbl(report.TaxCalFreeOnAmount(con, 12, 15, 50, 5, 0, "CMP10", 0, 0, 0)), 6)
    End Sub

    ' The invoice tax breakdown rebuilt for SA1: one row per tax account on 600 + 570.
    <Fact>
    Public Sub InvoiceTaxBreakdown()
        report.SK_InvTaxDetail("SA1", con, 1)
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim rs As New ADODB.Recordset
        rs.Open("select account, taxonamt, taxamt from invtaxdetail where invno='SA1' order by account", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal(4, rs.RecordCount)
        Assert.Equal(21, CInt(rs.Fields("account").Value))
        Assert.Equal(1170.0, CDbl(rs.Fields("taxonamt").Value), 6)
        Assert.Equal(70.2, CDbl(rs.Fields("taxamt").Value), 6)
        cn.Close()
    End Sub

    ' The item summary strings of a sale.
    <Fact>
    Public Sub InvoiceItemSummary()
        Assert.Equal("Paracetamol 500 Tab-50,Cough Syrup 100ml-10", report.Sk_InvSummaryAsString_p("SA1", "sale", Nothing, con))
        Assert.Equal("Paracetamol 500 Tab,Cough Syrup 100ml", report.Nk_InvSummaryAsString("SA1", 1, "sale", Nothing, con))
        Assert.Equal("50,10", report.Nk_InvSummaryAsString("SA1", 2, "sale", Nothing, con))
        Assert.Equal("12,60", report.Nk_InvSummaryAsString("SA1", 3, "sale", Nothing, con))
        ' A database that cannot be opened raises instead of giving an empty summary, and a line
        ' with no quantity shows none instead of the line before's.
        Assert.ThrowsAny(Of Exception)(Function() report.Sk_InvSummaryAsString_p("SA1", "sale", Nothing, con.Replace("pms17.accdb", "missing.accdb")))
        Execute("update saledetail set quantity = NULL where invno = 'SA1' and pno1 = 2")
        Assert.Equal("Paracetamol 500 Tab-50,Cough Syrup 100ml-", report.Sk_InvSummaryAsString_p("SA1", "sale", Nothing, con))
    End Sub

    ' The original rate counts only under a scheme-wise tax plan.
    <Fact>
    Public Sub EffectiveSaleRate()
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim plain As New ADODB.Recordset
        plain.Open("select * from taxplan where taxname='GST12'", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal(12.0, report.RG_GetSaleRate(10, 12, plain))
        Dim scheme As New ADODB.Recordset
        scheme.Open("select 2 as schemewisetaxplan", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal(10.0, report.RG_GetSaleRate(10, 12, scheme))
        cn.Close()
    End Sub

    ' A table check through the schema and through the catalog.
    <Fact>
    Public Sub TableCheck()
        Assert.True(report.MR_CheckTableExistance("sale", con))
        Assert.False(report.MR_CheckTableExistance("nosuchtable", con))
        Assert.True(report.MR_PMSCheckTable("SALE", con))
        Assert.False(report.MR_PMSCheckTable("nosuchtable", con))
    End Sub

    ' The products of the ticked level-4 rows, when USE LEVEL is ticked.
    <Fact>
    Public Sub ProductsByLevel()
        DialogAnswers.PickGrids(grid1:={"PHARMA"}, grid2:={"MEDICINE"}, grid3:={"ORAL"}, grid4:={"TABLET FORM"}, check1:=True)
        Assert.Equal("1", report.NK_CHECK_LEVEL_DIALOG(con))
        DialogAnswers.PickGrids(grid1:={"PHARMA"}, grid2:={"MEDICINE"}, grid3:={"ORAL"}, grid4:={"TABLET FORM", "LIQUID FORM"})
        Assert.Equal("", report.NK_CHECK_LEVEL_DIALOG(con))
        ' Each level lists only the rows under the level ticked before it: with no level 4 ticked, every
        ' form under ORAL is taken, and not HCL under CHEM's STRONG.
        DialogAnswers.PickGrids(grid1:={"PHARMA"}, grid2:={"MEDICINE"}, grid3:={"ORAL"}, check1:=True)
        Assert.Equal("1,2", report.NK_CHECK_LEVEL_DIALOG(con))
        Assert.Empty(DialogAnswers.Unanswered)
    End Sub

    ' The opening stock of a product on a date: 100 + 200 + 50 - 55 + 5 before 1 May.
    <Fact>
    Public Sub OpeningStockOfAProduct()
        Assert.Equal(300.0, CDbl(report.ReturnOpeningStock(1, #5/1/2024#, con)))
        Assert.Equal(100.0, CDbl(report.ReturnOpeningStock(1, #4/1/2024#, con)))
        ' The same under a culture that writes dates month first.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Dim monthFirst As Object = report.ReturnOpeningStock(1, #5/1/2024#, con)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal(300.0, CDbl(monthFirst))
    End Sub

    ' A database that cannot be opened is an error to the caller, not an opening stock of 0.
    <Fact>
    Public Sub OpeningStockOnAMissingDatabaseRaises()
        Assert.Throws(Of InvalidOperationException)(Function() report.ReturnOpeningStock(1, #5/1/2024#, con.Replace("pms17.accdb", "missing.accdb")))
    End Sub
End Class
