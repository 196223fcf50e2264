''' <summary>
''' Sales registers and sales reports, run from their entry points on the seed of
''' tests/seed/10_sales.sql: October 2024 holds the sales A001 (KAPPA, 1000 less 100 discount, CGST 81 + SGST 81,
''' 2 free at 100), A002 (OMEGA, 500, 45 + 45), B001 (KAPPA, series B, 200, 18 + 18), the posted transfer out T001
''' (OMEGA, 300, IGST 54), the unposted T002 (700, IGST 126) and the credit note C001 (KAPPA, 100, 9 + 9); November holds
''' A003 (OMEGA, 400, 36 + 36).
''' </summary>
Public Class SalesTests
    Inherits ReportTest


    ''' <summary>The first row whose column col starts with caption.</summary>
    Private Function RowOf(ByVal caption As String, Optional ByVal col As Integer = 0) As Integer
        For r = 1 To Grid.Rows - 1
            If Grid.TextMatrix(r, col).StartsWith(caption) Then Return r
        Next
        Throw New Xunit.Sdk.XunitException("no row " & caption & " in:" & vbLf & Dump())
    End Function

    ''' <summary>The n-th column (from 1) whose heading is heading.</summary>
    Private Function ColOf(ByVal heading As String, Optional ByVal n As Integer = 1) As Integer
        For c = 0 To Grid.Cols - 1
            If Grid.TextMatrix(0, c) = heading Then
                n -= 1
                If n = 0 Then Return c
            End If
        Next
        Throw New Xunit.Sdk.XunitException("no column " & heading & " in:" & vbLf & Dump())
    End Function

    Private Function Cell(ByVal rowCaption As String, ByVal heading As String, Optional ByVal n As Integer = 1) As String
        Return Grid.TextMatrix(RowOf(rowCaption), ColOf(heading, n))
    End Function

    ' The monthly register, date-wise, on amount: April and May rows per tax account.
    <Fact>
    Public Sub SaleRegisterMonthly()
        DialogAnswers.Dates("01/10/2024", "30/11/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION", "TRANSFEROUT"}, grid2:={"DATE WISE"}, grid3:={"MONTHLY"}, grid4:={"ON AMOUNT"})
        report.Sk_SaleRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("2700.00", Cell("OCT 24", "TOTAL"))
        Assert.Equal("144.00", Cell("OCT 24", "OUTPUT CGST 9%"))
        Assert.Equal("1744.00", Cell("OCT 24", "ON AMT+OUTPUT CGST 9%"))
        Assert.Equal("180.00", Cell("OCT 24", "OUTPUT IGST 18%"))
        Assert.Equal("180.00", Cell("OCT 24", "IGST"))
        Assert.Equal("72.00", Cell("NOV 24", "TAX(T)"))
        Assert.Equal("540.00", Cell("GRAND TOTAL", "TAX(T)"))
    End Sub

    ' The tax-wise register: one row per document, type totals, credit notes negative.
    <Fact>
    Public Sub SalesRegisterTaxWise()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale", "Transferout", "Credit Return"}, grid3:={"ON AMT"})
        DialogAnswers.PickGrids()
        report.SalesRegisterR_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1000.00", Cell("SALE-A001", "Sales"))
        Assert.Equal("81.00", Cell("SALE-A001", "OUTPUT CGST 9%"))
        Assert.Equal("981.00", Cell("SALE-A001", "On Amt.+OUTPUT CGST 9%"))
        Assert.Equal("-9.00", Cell("CDT-C001", "OUTPUT CGST 9%"))
        Assert.Equal("144.00", Cell("SALE TOTAL", "OUTPUT CGST 9%"))
        Assert.Equal("300.00", Cell("GRAND TOTAL", "Stock Trs."))
        Assert.Equal("135.00", Cell("GRAND TOTAL", "OUTPUT CGST 9%"))
    End Sub

    ' The accounts posted through the bill footers are named in each array the register is handed,
    ' and each account of a bill gets its own amount, one with no debit amount too.
    <Fact>
    Public Sub SalesRegisterFooterAccountNames()
        Execute("update footerdetail set dramount = 15, cramount = 0")
        Execute("insert into footerdetail (mno, mdate, type, pcode, dramount, cramount) values ('SA2', '2024-05-15 00:00:00', 'SALE', 31, NULL, 25)")
        Dim names, sman, gtot, day, tot As Object
        report.Sk_AcNameInFooterdetail(con, "'SALE','TOUT'", "05/01/2024", "05/31/2024", names, sman, gtot, day, tot)
        Assert.Equal("Packing Charges", gtot(0, 0))
        report.Sk_AcValueInFooterdetail_SR(con, "SA2", "SALE", 1, gtot)
        Assert.Equal({"15.00", "-25.00"}, {gtot(0, 1), gtot(1, 1)})
    End Sub

    ' The multi-discount register: sales and transfers out, tax per tax account; the second tax row of a
    ' plan is worked on the amount plus the first row's tax (SGST 9% of 1000 + 81 - 100 = 88.29).
    <Fact>
    Public Sub SalesRegisterMultiDiscount()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.Pick("SALE", "TRANSFEROUT")
        report.SalesRegister_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1000.00", Cell("SALE-TPA001", "SALES"))
        Assert.Equal("81.00", Cell("SALE-TPA001", "OUTPUT CGST 9%"))
        Assert.Equal("88.29", Cell("SALE-TPA001", "OUTPUT SGST 9%"))
        Assert.Equal("300.00", Cell("TRANSFER OUT-TPT001", "STOCK TRS"))
        Dim total = RowOf("TOTAL : 4", 2)
        Assert.Equal("1700.00", Grid.TextMatrix(total, ColOf("SALES")))
        Assert.Equal("144.00", Grid.TextMatrix(total, ColOf("OUTPUT CGST 9%")))
    End Sub

    ' With three discounts on, the five discount names head the discount columns and DISC follows them.
    <Fact>
    Public Sub SalesRegisterThreeDiscountHeadings()
        Execute("update parameter set threediscount = -1")
        Execute("insert into distributionparameter (recordname, discount1print, discount2print, discount3print, discount4print, discount5print) values ('DISTRIBUTION', 'DIS1', 'DIS2', 'DIS3', 'DIS4', 'DIS5')")
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.Pick("SALE", "TRANSFEROUT")
        report.SalesRegister_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("100.00", Cell("SALE-TPA001", "DIS1"))
        Assert.Equal("81.00", Cell("SALE-TPA001", "OUTPUT CGST 9%"))
    End Sub

    ' The sale credit register keeps the bills of the series ticked.
    <Fact>
    Public Sub SaleCreditRegister()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"SALE"}, grid2:={"B"})
        report.SalesCreditRegister_MAIN(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("200.00", Cell("SALE-TPB001", "SALES"))
        Assert.Equal("18.00", Cell("SALE-TPB001", "OUTPUT CGST 9%"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("SALE-TPA001"))
    End Sub

    ' One row per day, sales and transfers out of the series ticked, transacted tax accounts only.
    <Fact>
    Public Sub SalesRegisterDateWise()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale", "Transferout"}, grid2:={"A", "B", "T"}, grid3:={"On Amt"}, grid4:={"Transacted Tax Only"})
        DialogAnswers.Pick("ALL")
        report.SalesRegisterDateWise_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1500.00", Cell("05/10/24", "SALES"))
        Assert.Equal("126.00", Cell("05/10/24", "OUTPUT CGST 9%"))
        Assert.Equal("1526.00", Cell("05/10/24", "ON AMT +OUTPUT CGST 9%"))
        Assert.Equal("300.00", Cell("07/10/24", "STOCK TRS"))
        Assert.Equal("54.00", Cell("07/10/24", "OUTPUT IGST 18%"))
        Assert.Equal("1700.00", Cell("TOTAL", "SALES"))
        Assert.Equal("144.00", Cell("TOTAL", "OUTPUT CGST 9%"))
        Assert.Equal(Grid.Cols, 6 + 3 * 5 + 10)
    End Sub

    ' Under a culture that writes decimals with a comma, a bill line with paise keeps them in the day's
    ' tax and the total (A002 at 100.25: 501.25, CGST 45.11).
    <Fact>
    Public Sub SalesRegisterDateWise_DecimalCommaCulture()
        Execute("update saledetail set rate = 100.25, amount = 501.25 where invno = 'A002'")
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale", "Transferout"}, grid2:={"A", "B", "T"}, grid3:={"On Amt"}, grid4:={"Transacted Tax Only"})
        DialogAnswers.Pick("ALL")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        report.SalesRegisterDateWise_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal("126,11", Cell("05/10/24", "OUTPUT CGST 9%"))
        Assert.Equal("144,11", Cell("TOTAL", "OUTPUT CGST 9%"))
    End Sub

    ' The date-wise register kept from November 2020, on a database that cannot be opened: it raises instead
    ' of spinning over its unopened queries.
    <Fact>
    Public Sub SalesRegisterDateWise_Works28112020_DatabaseThatCannotOpen_Raises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.Throws(Of InvalidOperationException)(Sub() report.SalesRegisterDateWise_Works28112020(form, missing, "10/01/2024", "10/31/2024", #10/1/2024#, #10/31/2024#, 1, "'A','B','T'", 3, 1, #10/1/2024#, True, "admin"))
    End Sub

    ' The sales-due report that Sales Outstanding runs, on a database that cannot be opened: it raises instead
    ' of spinning over its unopened queries.
    <Fact>
    Public Sub SalesDueReport_DatabaseThatCannotOpen_Raises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.Throws(Of InvalidOperationException)(Sub() report.MR_Salesduereport(form, missing, "08/01/2024", "10/31/2024", #8/1/2024#, #10/31/2024#, "3001,3002", "admin"))
    End Sub

    ' One row per party with its sales, transfers out (posted only) and tax per tax account.
    <Fact>
    Public Sub SalesRegisterPartyWise()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Registered", "Un Registered"}, grid2:={"On Amt"}, grid4:={"OUTPUT CGST 9%", "OUTPUT SGST 9%", "OUTPUT IGST 18%"}, text1:="0")
        report.SalesRegisterParty_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1200.00", Cell("KAPPA TRADERS", "Sales"))
        Assert.Equal("99.00", Cell("KAPPA TRADERS", "OUTPUT CGST 9%"))
        Assert.Equal("2", Cell("KAPPA TRADERS", "No of Bills"))
        Assert.Equal("300.00", Cell("OMEGA STORES", "Stock Trs"))
        Assert.Equal("54.00", Cell("OMEGA STORES", "OUTPUT IGST 18%"))
        Assert.Equal("342.00", Cell("GRAND TOTAL", "Tax(T)"))
    End Sub

    ' The bills of each party under its name, with a party total.
    <Fact>
    Public Sub SalesRegisterPartyDetail()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Distribution", "Transferout"}, grid2:={"KAPPA TRADERS"}, grid3:={"On Amt"})
        DialogAnswers.PickGrids()
        report.SalesRegisterPartyDetail_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.True(RowOf("KAPPA TRADERS") < RowOf("SALE-A001"))
        Assert.Equal("81.00", Cell("SALE-A001", "OUTPUT CGST 9%"))
        Assert.Equal("1200.00", Cell("TOTAL", "Sales"))
        Assert.Equal("99.00", Cell("TOTAL", "OUTPUT CGST 9%"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("OMEGA STORES"))
    End Sub

    ' Products under their company; the credit note counts off, the unposted transfer is left out.
    <Fact>
    Public Sub CompanyWiseSaleRegister()
        DialogAnswers.Dates("01/10/2024", "30/11/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION", "TRANSFEROUT", "INCLUDE CREDIT NOTE"}, grid2:={"HINDCO", "TATCO"}, grid4:={"ON AMT"})
        report.Sk_CompanyWiseSaleRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("11", Cell("  SOAP", "QTY"))
        Assert.Equal("1000.00", Cell("  SOAP", "ON AMT"))
        Assert.Equal("180.00", Cell("  SOAP", "TAX"))
        Assert.Equal("12", Cell("  OIL", "QTY"))
        Assert.Equal("216.00", Cell("  OIL", "TAX"))
        Assert.Equal("396.00", Cell("GRAND TOTAL", "TAX"))
    End Sub

    ' Party-wise sales of one salesman, grouped under him.
    <Fact>
    Public Sub SalesmanPartyProduct()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION", "TRANSFEROUT"}, grid2:={"RAMESH"}, grid4:={"PARTY WISE"}, check1:=True)
        DialogAnswers.PickGrids(grid1:={"KAPPA TRADERS", "OMEGA STORES"})
        report.SK_SalemanPartyProdReport_250310_Main_g210318(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.True(RowOf("SALESMAN : RAMESH") < RowOf("KAPPA TRADERS"))
        Assert.Equal("12", Cell("KAPPA TRADERS", "QTY"))
        Assert.Equal("1100.00", Cell("KAPPA TRADERS", "NET AMOUNT"))
        Assert.Equal("300.00", Cell("OMEGA STORES", "AMOUNT"))
        Assert.Equal("1400.00", Cell("GRAND TOTAL", "NET AMOUNT"))
    End Sub

    ' Two runs one after the other: the caller's stack counter grows, so each run keeps its own row.
    <Fact>
    Public Sub SalesmanPartyProductRunsStackUp()
        Dim stack As Integer = 0
        For Each run In {1, 2}
            DialogAnswers.Dates("01/10/2024", "31/10/2024")
            DialogAnswers.PickGrids(grid1:={"DISTRIBUTION", "TRANSFEROUT"}, grid4:={"PARTY WISE"})
            DialogAnswers.PickGrids(grid1:={"KAPPA TRADERS", "OMEGA STORES"})
            report.SK_SalemanPartyProdReport_250310_Main_g210318(form, con, False, Nothing, Nothing, stack, records, "admin")
        Next
        Assert.Equal(2, stack)
        Assert.Equal("Salesman Party  product", records(2, 0))
    End Sub

    ' Party wise without the salesman grouping, the grand total still adds the party rows.
    <Fact>
    Public Sub SalesmanPartyGrandTotalWithoutSalesmen()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION", "TRANSFEROUT"}, grid4:={"PARTY WISE"})
        DialogAnswers.PickGrids(grid1:={"KAPPA TRADERS", "OMEGA STORES"})
        report.SK_SalemanPartyProdReport_250310_Main_g210318(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1100.00", Cell("KAPPA TRADERS", "NET AMOUNT"))
        Assert.Equal("27|2|2700.00|100.00|2600.00", String.Join("|", {1, 2, 3, 4, 5}.Select(Function(c) Grid.TextMatrix(RowOf("GRAND TOTAL"), c))))
    End Sub

    ' The older entry hands the register the same arguments (the login name no longer lands in the SQL).
    <Fact>
    Public Sub SalesRegisterTaxWiseOriginal()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale"}, grid3:={"ON AMT"})
        DialogAnswers.PickGrids()
        report.SalesRegisterR_Main_OriginalRunning28082019(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("81.00", Cell("SALE-A001", "OUTPUT CGST 9%"))
        Assert.Equal("144.00", Cell("SALE TOTAL", "OUTPUT CGST 9%"))
    End Sub

    ' Products sold in the period with purchase and sale value, margin and the month's sale so far;
    ' the history record keeps the products picked.
    <Fact>
    Public Sub DailySaleSummary()
        DialogAnswers.Dates("05/10/2024", "31/10/2024")
        DialogAnswers.Pick("SOAP", "OIL")
        report.RG_DailySalesummary(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("12.00", Cell("0002", "DL SALE"))
        Assert.Equal("60.00", Cell("0002", "P PRICE"))
        Assert.Equal("480.00", Cell("0002", "MARGIN"))
        Assert.Equal("150.00", Cell("0001", "MARGIN"))
        Assert.Equal("630.00", Grid.TextMatrix(RowOf("TOTAL", 2), ColOf("MARGIN")))
        Assert.Equal("2002,2001", records(1, 7))
    End Sub

    ' The monthly summary: purchase and sale rate and the quantity sold per product.
    <Fact>
    Public Sub MonthlySaleSummary()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.Pick("SOAP", "OIL")
        report.RG_MonthlySalesummary(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("60.00", Cell("0002", "P PRICE"))
        Assert.Equal("100.00", Cell("0002", "S PRICE"))
        Assert.Equal("12.00", Cell("0002", "DL SALE"))
        Assert.Equal("17.00", Grid.TextMatrix(RowOf("TOTAL", 2), ColOf("DL SALE")))
    End Sub

    ' Commodity-wise sales: per bill its commodity codes with quantity, taxable value and tax.
    <Fact>
    Public Sub CommodityWiseSales()
        report.RG_CommodityWiseSaler(form, con, "10/01/2024", "10/31/2024", #10/1/2024#, #10/31/2024#, "admin")
        Assert.Equal("3401", Cell("A001", "COMMODITY CODE"))
        Assert.Equal("10", Cell("A001", "QTY"))
        Assert.Equal("900.00", Cell("A001", "TAXABLE GOODS"))
        Assert.Equal("1512", Cell("A002", "COMMODITY CODE"))
        Assert.Equal({"KAPPA TRADERS", "MG ROAD", "GST111"}, {Cell("A001", "NAME"), Cell("A001", "ADDRESS"), Cell("A001", "CUSTOMER TIN VAT")})
        Dim total = RowOf("GRAND TOTAL", 2)
        Assert.Equal("1600.00", Grid.TextMatrix(total, ColOf("TAXABLE GOODS")))
        Assert.Equal("288.00", Grid.TextMatrix(total, ColOf("VAT CHARGE")))
        ' A line added to A002 after B001's stands under A002, whose gross counts once.
        Execute("insert into saledetail (invno, pno1, batchno, recpos, quantity, rate, mrp, amount, taxper) values ('A002', 2001, 'B1', 15, 2, 100, 150, 200, 'GST 18%')")
        report.RG_CommodityWiseSaler(form, con, "10/01/2024", "10/31/2024", #10/1/2024#, #10/31/2024#, "admin")
        Assert.Equal("7", Grid.TextMatrix(RowOf("TOTAL : 2", 2), ColOf("QTY")))
        Assert.Equal("1888.00", Grid.TextMatrix(RowOf("GRAND TOTAL", 2), ColOf("GROSS")))
    End Sub

    ' Points per party and product: points a case times the whole cases of each bill line.
    <Fact>
    Public Sub PartyWiseProductPoints()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"KAPPA TRADERS", "OMEGA STORES"}, grid2:={"HINDCO", "TATCO"})
        report.RG_PartyWiseProductPointReport(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("10.00", Cell("SOAP", "POINTS"))
        Assert.Equal("6.00", Cell("OIL", "POINTS"))
    End Sub

    ' Product rows: a party whose first product is the previous party's last still gets its
    ' product row, and a last party with one product gets no second copy of it.
    <Fact>
    Public Sub PartyWiseProductPoints_SameProductForTheNextParty()
        Execute("insert into sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, gross, amount) values ('A004', '2024-10-20 00:00:00', 1012, 'A', 'SALE', 2, 800, 944, 800)")
        Execute("insert into saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, amount, taxper, godownname) values ('A004', 2001, 'B1', 15, 1, 8, 0, 100, 800, 'GST 18%', 'MAIN')")
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"KAPPA TRADERS", "OMEGA STORES"}, grid2:={"HINDCO"})
        report.RG_PartyWiseProductPointReport(form, con, False, Nothing, Nothing, 0, records, "admin")
        Dim shown = Enumerable.Range(1, Grid.Rows - 1).Select(Function(r) Grid.TextMatrix(r, 0) & "|" & Grid.TextMatrix(r, 1)).Where(Function(t) t <> "|")
        Assert.Equal({"KAPPA TRADERS|", "SOAP|10.00", "OMEGA STORES|", "SOAP|10.00", "GRAND TOTAL : 2|20.00"}, shown)
    End Sub

    ' Party summary: each party's row holds the points of all its products.
    <Fact>
    Public Sub PartyWiseProductPoints_PartySummary()
        Execute("insert into sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, gross, amount) values ('A004', '2024-10-20 00:00:00', 1011, 'A', 'SALE', 2, 400, 472, 400)")
        Execute("insert into saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, amount, taxper, godownname) values ('A004', 2002, 'B2', 15, 1, 4, 0, 100, 400, 'GST 18%', 'MAIN')")
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"KAPPA TRADERS", "OMEGA STORES"}, grid2:={"HINDCO", "TATCO"}, check1:=True)
        report.RG_PartyWiseProductPointReport(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("16.00", Cell("KAPPA TRADERS", "POINTS"))
        Assert.Equal("6.00", Cell("OMEGA STORES", "POINTS"))
        Assert.Equal("22.00", Cell("GRAND TOTAL : 2", "POINTS"))
    End Sub

    ' The van loading sheet of the quotations picked.
    <Fact>
    Public Sub QuotationVanLoading()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"RAMESH"})
        DialogAnswers.PickGrids()
        report.RG_QuotationVanLoading(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("826.00", Cell("QUOT-Q001", "GROSS"))
        ' The product part of the sheet has its own heading row: QTY in column 5, CASES 9, NET AMT 11.
        Assert.Equal("5", Grid.TextMatrix(RowOf("SOAP"), 5))
        Assert.Equal("1-1", Grid.TextMatrix(RowOf("SOAP"), 9))
        Assert.Equal("590.00", Grid.TextMatrix(RowOf("SOAP"), 11))
    End Sub

    ' Bills with a road permit, sale side and purchase side.
    <Fact>
    Public Sub RoadPermitReports()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        report.SaleRoadPermitRpt_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("RP-101", Cell("A001", "ROAD PERMIT NO"))
        Assert.Equal("1062.00", Cell("A001", "GROSS"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("A002"))
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        report.PurchaseRoadPermitRpt_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("PRP-7", Cell("PR01", "ROAD PERMIT NO"))
        Assert.Equal("590.00", Grid.TextMatrix(RowOf("TOTAL", 4), ColOf("GROSS")))
    End Sub

    ' Registered parties only (KAPPA has a TIN, OMEGA none), a day total after each day, cases
    ' (10 SOAP at 4 a case: 2 cases 2 loose) and product names.
    <Fact>
    Public Sub TaxWiseRegisteredPartiesAndDayTotals()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale", "Transferout", "Credit Return"}, grid3:={"ON AMT"}, check1:=True)
        DialogAnswers.PickGrids(grid2:={"REGISTER PARTY", "SHOW NO OF CASE", "SHOW PRODUCT DETAIL"})
        report.SalesRegisterR_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("2-2", Cell("SALE-A001", "NoOfCase"))
        Assert.Equal("SOAP", Cell("SALE-A001", "Product Details"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("SALE-A002"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("TOUT-T001"))
        Assert.Equal("1000.00", Cell("DAY TOTAL : 05/10/24", "Sales"))
        Assert.Equal("-100.00", Cell("DAY TOTAL : 12/10/24", "Sales"))
        Assert.Equal("1100.00", Cell("GRAND TOTAL", "Sales"))
    End Sub

    ' The sale amount basis, one bill series, and one tax account (its lines only).
    <Fact>
    Public Sub TaxWiseBasisSeriesAndTaxAccount()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale", "Transferout"}, grid2:={"A", "T"}, grid3:={"SALE AMT"})
        DialogAnswers.PickGrids()
        report.SalesRegisterR_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1081.00", Cell("SALE-A001", "Sale Amt.+OUTPUT CGST 9%"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("SALE-B001"))
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale", "Transferout"}, grid3:={"ON AMT"})
        DialogAnswers.PickGrids(grid1:={"OUTPUT IGST 18%"})
        report.SalesRegisterR_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("54.00", Cell("TOUT-T001", "OUTPUT IGST 18%"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("SALE-A001"))
    End Sub

    ' Bill-wise, credit notes count off under their own heading; party-wise summary of
    ' registered parties only.
    <Fact>
    Public Sub SaleRegisterBillWiseAndPartyWise()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION", "INCLUDE CREDIT NOTE"}, grid2:={"BILL WISE"}, grid3:={"DAILY"}, grid4:={"NET AMOUNT"})
        DialogAnswers.Pick("A", "B")
        report.Sk_SaleRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.True(RowOf("05/10/24") < RowOf("SALE-A001"))
        Assert.Equal("-18.00", Cell("CDT-C001", "TAX(T)"))
        Assert.Equal("1600.00", Cell("GRAND TOTAL", "TOTAL"))
        Assert.Equal("1500.00", Cell("GRAND TOTAL", "NET AMT(T)"))
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION"}, grid2:={"PARTY WISE"}, grid3:={"DAILY"}, grid4:={"ON AMOUNT"})
        DialogAnswers.PickGrids(grid1:={"REGISTERED"}, grid2:={"SUMMARY"})
        DialogAnswers.PickGrids()
        report.Sk_SaleRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("GST111", Cell("KAPPA TRADERS", "TIN NO"))
        Assert.Equal("198.00", Cell("KAPPA TRADERS", "TAX(T)"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("OMEGA STORES"))
    End Sub

    ' A tax account that only the credit notes carry still gets its columns.
    <Fact>
    Public Sub SaleRegisterCreditNoteTaxAccount()
        Execute("update creditdetail set taxtype = 'IGST 18%' where creditno = 'C001'")
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION", "INCLUDE CREDIT NOTE"}, grid2:={"BILL WISE"}, grid3:={"DAILY"}, grid4:={"NET AMOUNT"})
        DialogAnswers.Pick("A", "B")
        report.Sk_SaleRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("-18.00", Cell("CDT-C001", "OUTPUT IGST 18%"))
    End Sub

    ' Registered parties only, and the sales value a party must exceed.
    <Fact>
    Public Sub PartyWiseRegisteredAndThreshold()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Un Registered"}, grid2:={"On Amt"}, text1:="0")
        report.SalesRegisterParty_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("500.00", Cell("OMEGA STORES", "Sales"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("KAPPA TRADERS"))
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Registered", "Un Registered"}, grid2:={"On Amt"}, text1:="1000")
        report.SalesRegisterParty_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1200.00", Cell("KAPPA TRADERS", "Sales"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("OMEGA STORES"))
        Assert.Equal("1200.00", Cell("GRAND TOTAL", "Sales"))
    End Sub

    ' Head quarter and product wise, without the salesman grouping, all salesmen.
    <Fact>
    Public Sub SalesmanHeadQuarterProduct()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"DISTRIBUTION"}, grid3:={"PUNE HQ"}, grid4:={"HEAD QTR/PRODUCT WISE"})
        DialogAnswers.PickGrids(grid1:={"SOAP", "OIL"})
        report.SK_SalemanPartyProdReport_250310_Main_g210318(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.True(RowOf("HEAD QTR : PUNE HQ") < RowOf("SOAP"))
        Assert.Equal("12", Cell("SOAP", "QTY"))
        Assert.Equal("5", Cell("OIL", "QTY"))
        Assert.Equal("1600.00", Cell("TOTAL", "NET AMOUNT"))
    End Sub

    ' The print path: with Window Preview ticked the tax of each bill goes to temp3 (for the printed register).
    <Fact>
    Public Sub TaxWisePrintPath()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale"}, grid3:={"ON AMT"})
        DialogAnswers.PickGrids(check1:=True)
        report.SalesRegisterR_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim rs As New ADODB.Recordset
        rs.Open("select invno, totalontaxamt, totaltaxamt, string1 from temp3 order by invno", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal(3, rs.RecordCount)
        Assert.Equal("A001", rs.Fields("invno").Value)
        Assert.Equal(1800.0, CDbl(rs.Fields("totalontaxamt").Value))
        Assert.Equal(162.0, CDbl(rs.Fields("totaltaxamt").Value))
        cn.Close()
        ' Sale and Transferout picked together list the transfers beside the sales.
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"Sale", "Transferout"}, grid3:={"ON AMT"})
        DialogAnswers.PickGrids(check1:=True)
        report.SalesRegisterR_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        cn.Open(con)
        rs = New ADODB.Recordset
        rs.Open("select invno from temp3 where string1 = 'TOUT' order by invno", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal("T001", rs.Fields("invno").Value)
        cn.Close()
    End Sub

    ' Document types through the entry that offers them all: a debit note counts like a sale, the reverse
    ' charge on a purchase adds its tax.
    <Fact>
    Public Sub TaxWiseDebitNotesAndReverseCharge()
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"RCM", "Debit"}, grid3:={"ON AMT"})
        DialogAnswers.PickGrids()
        report.SalesRegisterR_Main_Org(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("9.00", Cell("DEBIT-D001", "OUTPUT CGST 9%"))
        Assert.Equal("45.00", Cell("RCM-PR01", "OUTPUT CGST 9%"))
        Assert.Equal("54.00", Cell("GRAND TOTAL", "OUTPUT CGST 9%"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("SALE-A001"))
    End Sub
End Class
