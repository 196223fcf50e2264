''' <summary>
''' Trial balance, balance sheet, trading and P&amp;L, group ledger summary and account balances
''' on the base seed's April and May 2024. Alpha Traders (101):
''' opening 500 Dr, sale SA1 1360, credit note CN1 67, receipt R1 1000, journal J1 20 (31/05).
''' Gamma Pharma (201): opening 300 Cr, purchase P1 1792, payment V1 1000, debit note DN1 90.
''' </summary>
Public Class AccountsTests
    Inherits ReportTest

    ''' <summary>The cells of columns cols in the first row (from start) whose column col reads text, joined by "|".</summary>
    Private Function Cells(ByVal col As Integer, ByVal text As String, ByVal cols() As Integer, Optional ByVal start As Integer = 1) As String
        For r = start To Grid.Rows - 1
            If Grid.TextMatrix(r, col) = text Then Return String.Join("|", cols.Select(Function(c) Grid.TextMatrix(r, c)))
        Next
        Throw New Xunit.Sdk.XunitException("no row " & text & " in:" & vbLf & Dump())
    End Function

    Private Shared ReadOnly TrialCols() As Integer = {3, 4, 5, 6, 7, 8}

    ' Under its group each account shows opening Dr/Cr, the period's debits and credits and
    ' the closing Dr/Cr; a group total follows. Alpha: 1360 = SA1, 1087 = CN1 67 + R1 1000 + J1 20.
    ' Gamma: 1090 = DN1 90 + V1 1000, 1792 = P1.
    <Fact>
    Public Sub TrialBalanceGroupWise_ShowsEachAccountsOpeningPeriodAndClosing()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"With Stock Value"})
        report.TrailBalanceAllWithGroup(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("500.00|0.00|1360.00|1087.00|773.00|0.00", Cells(1, "Alpha Traders", TrialCols))
        Assert.Equal("0.00|300.00|1090.00|1792.00|0.00|1002.00", Cells(1, "Gamma Pharma", TrialCols))
        Dim debtors As Integer = Enumerable.Range(1, Grid.Rows - 1).First(Function(r) Grid.TextMatrix(r, 1) = "Sundry Debtors")
        Assert.Equal("500.00|0.00|3060.00|1587.00|1973.00|0.00", Cells(1, "Group Total:", TrialCols, debtors))
    End Sub

    ' The fixed accounts take the period's document totals: purchase 2 = P1 1600 + P2 800 - 40 +
    ' TI1 400, sales 3 = SA1 1200 - 30 + SA2 1200 + TO1 300, returns 6 = DN1 80 and 7 = CN1 60;
    ' the stock account opens at the saved opening stock value, and only with "With Stock Value".
    ' The difference row makes the closing columns agree.
    <Fact>
    Public Sub TrialBalanceGroupWise_FixedAccountsStockAndDifferenceRow()
        Execute("update parameter set opstockvalue = 2800")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"With Stock Value"})
        report.TrailBalanceAllWithGroup(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("0.00|0.00|2760.00|0.00|2760.00|0.00", Cells(1, "Purchase A/c", TrialCols))
        Assert.Equal("0.00|0.00|0.00|2670.00|0.00|2670.00", Cells(1, "Sales A/c", TrialCols))
        Assert.Equal("0.00|0.00|0.00|80.00|0.00|80.00", Cells(1, "Purchase Return A/c", TrialCols))
        Assert.Equal("0.00|0.00|60.00|0.00|60.00|0.00", Cells(1, "Sales Return A/c", TrialCols))
        Assert.Equal("2800.00|0.00|0.00|0.00|2800.00|0.00", Cells(1, "Stock", TrialCols))
        Dim closingDr, closingCr As Double
        For r = 1 To Grid.Rows - 1
            If Grid.TextMatrix(r, 1) = "Group Total:" Then
                closingDr += Val(Grid.TextMatrix(r, 7))
                closingCr += Val(Grid.TextMatrix(r, 8))
            End If
        Next
        Assert.Equal(Format(Math.Abs(closingDr - closingCr), "0.00"), Cells(1, "Diff. In Trial", {If(closingDr > closingCr, 8, 7)}))
        Assert.Equal(Format(Math.Max(closingDr, closingCr), "0.00") & "|" & Format(Math.Max(closingDr, closingCr), "0.00"), Cells(1, "As on 31/05/2024", {7, 8}))

        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalanceAllWithGroup(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.DoesNotContain("4", Enumerable.Range(1, Grid.Rows - 1).Select(Function(r) CStr(Grid.TextMatrix(r, 0))))
    End Sub

    ' Window mode hands the rows to the print format the user picks (here the drill-down one,
    ' whose file is in the work area's Report_Rpt): the first picker lists the formats and offers
    ' "Show Drill Down", which brings the drill-down formats into the second. temp3 holds each line
    ' under its group (opening Dr, opening Cr, debit, credit, closing with debit positive), temp1
    ' the group totals for the drill-down.
    <Fact>
    Public Sub TrialBalanceGroupWise_WindowModeFillsThePrintTable()
        Dim folder As String = IO.Path.GetDirectoryName(con.Split(";"c).First(Function(p) p.StartsWith("Data Source=")).Substring(12).Replace("\"c, "/"c))
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "Report_Rpt"))
        IO.File.WriteAllText(IO.Path.Combine(folder, "Report_Rpt", "Trial_DrillDown.rpt"), "rpt")
        Execute("update parameter set opstockvalue = 2800")
        Execute("delete from distributionparameter where remarksstyle = 9006")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        DialogAnswers.PickGrids(grid1:={"Trial_DrillDown.rpt"}, grid2:={"Show Drill Down"})
        DialogAnswers.Pick("Trial_DrillDown.rpt")
        report.TrailBalanceAllWithGroup(form, con, False, Nothing, Nothing, 0, records, "admin", True)
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.DoesNotContain(DialogAnswers.Messages, Function(m) m.StartsWith("Report File Not Found"))
        Assert.Equal("101|Sundry Debtors|500|0|1360|1087|773", Query("select pcode,string1,double1,double2,double3,double4,double5 from temp3 where accname = 'Alpha Traders'").Single())
        Assert.Equal("0|Sundry Creditors|0|300|1090|3191|-2401", Query("select pcode,string1,double1,double2,double3,double4,double5 from temp3 where accname = 'Group Total:' and string1 = 'Sundry Creditors'").Single())
        Assert.Equal("0|300|1090|3191|-2401", Query("select pdouble1,pdouble2,pdouble3,pdouble4,pdouble5 from temp1 where dstring = 'Sundry Creditors'").Single())
        ' A database without the grouped format's row has it seeded again.
        Assert.Equal("TrialPrint|TrialBalance.rpt", Query("select recordname,headline10 from distributionparameter where remarksstyle = 9006").Single())
    End Sub

    ' The optimised body's openings come from the tables it loads once for the year start to the
    ' day before the period (1 to 30 April): Alpha 500 + SA1 1360 - CN1 67 - R1 1000 = 793; Delta
    ' -(TI1 448 + M1 100); purchase 2 = P1 1600 + TI1 400; sales 3 = SA1 1170 + TO1 300;
    ' sales return 7 = CN1 60; cash 2000 + R1 1000.
    <Fact>
    Public Sub TrialBalanceGroupWiseOrg_OpeningsFromTheYearStartTables()
        Execute("update parameter set opstockvalue = 2800")
        DialogAnswers.Dates("01/05/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"With Stock Value"})
        report.TrailBalanceAllWithGroup_ORG(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("793.00|0.00|0.00|20.00|773.00|0.00", Cells(1, "Alpha Traders", TrialCols))
        Assert.Equal("0.00|548.00|0.00|851.00|0.00|1399.00", Cells(1, "Delta Distributors", TrialCols))
        Assert.Equal("2000.00|0.00|760.00|0.00|2760.00|0.00", Cells(1, "Purchase A/c", TrialCols))
        Assert.Equal("0.00|1470.00|0.00|1200.00|0.00|2670.00", Cells(1, "Sales A/c", TrialCols))
        Assert.Equal("60.00|0.00|0.00|0.00|60.00|0.00", Cells(1, "Sales Return A/c", TrialCols))
        Assert.Equal("3000.00|0.00|0.00|1000.00|2000.00|0.00", Cells(1, "Cash", TrialCols))
        Assert.Equal("0.00|0.00|20.00|0.00|20.00|0.00", Cells(1, "Discount", TrialCols))
    End Sub

    ' Under a culture that writes decimals with a comma, the tax accounts keep the paise of their
    ' openings (35.40) and of the period's sides (45.60 and 76.80), as under a decimal point.
    <Fact>
    Public Sub TrialBalanceGroupWiseOrg_DecimalCommaCulture()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        DialogAnswers.Dates("01/05/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalanceAllWithGroup_ORG(form, con, False, Nothing, Nothing, 0, records, "admin")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal("35,40|0,00|45,60|76,80|4,20|0,00", Cells(1, "Output CGST", TrialCols))
        Assert.Equal("35,40|0,00|45,60|76,80|4,20|0,00", Cells(1, "Input CGST", TrialCols))
    End Sub

    ' With the stock value and Stock-in-hand ticked (a group not shown party by party), the stock
    ' account's row carries the group's only header, and the opening stock value offered and
    ' accepted is saved for the next run.
    <Fact>
    Public Sub TrialBalanceGroupWiseOrg_StockHeaderOnceAndOpeningValueSaved()
        DialogAnswers.Dates("01/05/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"With Stock Value"}, grid2:={"Stock-in-hand"})
        report.TrailBalanceAllWithGroup_ORG(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal(1, Enumerable.Range(1, Grid.Rows - 1).Count(Function(r) Grid.TextMatrix(r, 1) = "Stock-in-hand"))
        Assert.Equal(Cells(1, "Stock", {3}), Format(Val(Query("select opstockvalue from parameter").Single()), "0.00"))
    End Sub

    <Fact>
    Public Sub TrialBalanceOptimisedEntry_RunsTheGroupWiseBody()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalanceAllWithGroup_OPtimMizedOriginal_19102020(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("0.00|300.00|1090.00|1792.00|0.00|1002.00", Cells(1, "Gamma Pharma", TrialCols))
    End Sub

    ' The optimised entry keeps its window mode: the rows shown go to temp3 for the print format.
    <Fact>
    Public Sub TrialBalanceOptimisedEntry_WindowModeFillsThePrintTable()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalanceAllWithGroup_OPtimMizedOriginal_19102020(form, con, False, Nothing, Nothing, 0, records, "admin", True)
        Assert.Equal("201|Sundry Creditors|0|300|1090|1792|-1002", Query("select pcode,string1,double1,double2,double3,double4,double5 from temp3 where accname = 'Gamma Pharma'").Single())
    End Sub

    <Fact>
    Public Sub TrialBalance_ShowsOpeningPeriodAndClosingWithTheirSide()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalance_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("500.00 Dr.|1360.00|1087.00|773.00 Dr.", Cells(1, "Alpha Traders", {5, 6, 7, 8}))
    End Sub

    <Fact>
    Public Sub TrialBalanceOrg_ShowsOpeningPeriodAndClosingWithTheirSide()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalance_Main_Org(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("300.00 Cr.|1090.00|1792.00|1002.00 Cr.", Cells(1, "Gamma Pharma", {5, 6, 7, 8}))
    End Sub

    ' Salaries, listed after Round Off (an account counted apart, with no entries of its
    ' own), keeps its own entries.
    <Fact>
    Public Sub TrialBalanceOrg_AccountAfterOneCountedApartKeepsItsEntries()
        Execute("insert into party (pcode, pname, accounttype, partydistrict, dropening, cropening, status) values (33, 'Salaries', 10, 1, 0, 0, 'A')")
        Execute("insert into voucherdetail (mno, mdate, type, pcode, acctype, dramount, cramount) values ('V3', '2024-05-15 00:00:00', 'VHR', 33, 'Dr', 340, 0)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalance_Main_Org(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("0.00 Cr.|340.00|0.00|340.00 Dr.", Cells(1, "Salaries", {5, 6, 7, 8}))
    End Sub

    ' A posted transfer in with a 5% cash discount of -15.00 adds its amount, not its
    ' rate, to the discount account's debits: J1 20 + 15.
    <Fact>
    Public Sub TrialBalanceOrg_TransferInCashDiscountCountsItsAmount()
        Execute("insert into transferin (sno, sdate, pcode, cashdiscount, cashdiscountamount, postinginaccount) values ('TI9', '2024-05-20 00:00:00', 102, 5, -15, -1)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.TrailBalance_Main_Org(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("35.00|0.00|35.00 Dr.", Cells(1, "Discount", {6, 7, 8}))
    End Sub

    ' The trial balances asked of a database that cannot be opened are an error to the caller,
    ' not an empty grid or no report: from their entries, and run again as the caller's report
    ' stack records them.
    <Fact>
    Public Sub TrialBalancesOrg_DatabaseThatCannotOpen_Raise()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Function() report.TrailBalanceAllWithGroup_ORG(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.ThrowsAny(Of Exception)(Sub() report.TrailBalanceAllWithGroupSub_ORG(form, missing, "05/01/2024", "05/31/2024", #5/1/2024#, #5/31/2024#, #4/1/2024#, 0, {""}, 1, 0, 0, Nothing))
        Assert.ThrowsAny(Of Exception)(Function() report.FillTable("select * from party", missing))
        Assert.ThrowsAny(Of Exception)(Sub() report.TrailBalance_Org(form, missing, "05/01/2024", "05/31/2024", #5/1/2024#, #5/31/2024#, 0, "1", #4/1/2024#, 1, 1, "admin"))
    End Sub

    ' The balance sheet with saved stock values 2800 / 3000. Creditors 1399 + 1002; bank 10000 + 500 - 250;
    ' debtors 773 + 1200. The loss is the profit and loss groups' result: sales 2610 + incomes 20 +
    ' closing stock 3000 - (opening 2800 + purchases 2680 + expenses 319.60 (discount 20, freight
    ' 100 - 50, rent 250, round off -0.40) + the stock account at closing 3000) = -3169.60.
    ' Each GST12 tax account, recomputed through the program's connection, is 6% of the purchase
    ' side less the sale side: 165.60 - 4.80 - 160.20 + 3.60 = 4.20 Dr, so the credit group shows
    ' (-)16.80; liabilities 2401 - 16.80 fall short of the assets by 15008.40.
    <Fact>
    Public Sub BalanceSheet_SidesGroupsByTypeAndAddsTheProfitOrLoss()
        Execute("update parameter set opstockvalue = 2800, clstockvalue = 3000")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.BalanceSheet_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("2401.00", Cells(0, "Sundry Creditors", {1}))
        Assert.Equal("10250.00", Cells(3, "Bank Accounts", {4}))
        Assert.Equal("2000.00", Cells(3, "Cash-in-hand", {4}))
        Assert.Equal("1973.00", Cells(3, "Sundry Debtors", {4}))
        Assert.Equal("3169.60", Cells(3, "Profit & Loss A/c", {4}))
        Assert.Equal("(-)16.80", Cells(0, "Duties & Taxes", {1}))
        Assert.Equal("15008.40", Cells(0, "Diff. In Balance Sheet", {1}))
        Assert.Equal("17392.60||17392.60", Cells(0, "Total", {1, 2, 4}))
    End Sub

    ' The profit or loss called directly with a period and the same stock values, no date dialog
    ' opened first (Module1's period unset): the loss of the period given, as on the sheet.
    <Fact>
    Public Sub ProfitOrLoss_ReadsThePeriodItIsGiven()
        Module1.cdt1 = Nothing
        Module1.cdt2 = Nothing
        Assert.Equal("-3169.60", report.MR_ReturnProfitLossAc(form, con, #4/1/2024#, #4/1/2024#, #5/31/2024#, 2800.0, 3000.0, New ADODB.Recordset, New ADODB.Recordset, New ADODB.Recordset))
    End Sub

    ' Picked groups only: the others stay off the sheet.
    <Fact>
    Public Sub BalanceSheet_ShowsOnlyThePickedGroups()
        Execute("update parameter set opstockvalue = 2800, clstockvalue = 3000")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("Sundry Debtors")
        report.BalanceSheet_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1973.00", Cells(3, "Sundry Debtors", {4}))
        Assert.DoesNotContain("Bank Accounts", Enumerable.Range(1, Grid.Rows - 1).Select(Function(r) CStr(Grid.TextMatrix(r, 3))))
    End Sub

    ' Trading and P&L with the stock values offered 2800 / 3000. Trading: 2800 + purchases 2680 + direct
    ' expenses 320 (ledger debits 370 - sale freight 50) against sales 2610 + closing 3000, a gross
    ' loss of 190; then incomes 20 (packing) and 0.40 (round off) leave a net loss of 169.60.
    <Fact>
    Public Sub TradingAndProfitLoss_CarriesTheGrossResultToTheNet()
        Execute("update parameter set opstockvalue = 2800, clstockvalue = 3000")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        report.ProfitLossAc_MAIN(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("2800.00", Cells(0, "To Opening Stock", {1}))
        Assert.Equal("2680.00", Cells(0, "To Purchase Accounts", {1}))
        Assert.Equal("320.00", Cells(0, "To Indirect Expenses", {1}))
        Assert.Equal("2610.00", Cells(3, "By Sales Accounts", {4}))
        Assert.Equal("3000.00", Cells(3, "By Closing Stock", {4}))
        Assert.Equal("190.00", Cells(3, "By Gross Loss c/d", {4}))
        Assert.Equal("5800.00||5800.00", Cells(0, "Total", {1, 2, 4}))
        Assert.Equal("190.00", Cells(0, "To Gross Loss b/d", {1}))
        Assert.Equal("20.00", Cells(3, "By Indirect Incomes", {4}))
        Assert.Equal("169.60", Cells(3, "By Net Loss", {4}))
    End Sub

    ' Every group's parties with opening, period debit and credit and closing.
    <Fact>
    Public Sub AccountLedgerGroupSummary_ListsEveryGroupsParties()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        report.AccountLedgerGroupSumm_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("500.00 DR|1360.00|1087.00|773.00 DR", Cells(0, "Alpha Traders", {3, 4, 5, 6}))
        Assert.Equal("10000.00 DR|500.00|250.00|10250.00 DR", Cells(0, "State Bank", {3, 4, 5, 6}))
    End Sub

    ' The group account ledger shows only the picked groups; here a debit note counts on the
    ' party's credit side: Gamma 300 Cr + V1 1000 - (P1 1792 + DN1 90) = 1182 Cr.
    <Fact>
    Public Sub GroupAccountLedger_ShowsOnlyThePickedGroups()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Sundry Creditors"})
        report.SK_GroupLedger_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("300.00 CR|1000.00|1882.00|1182.00 CR", Cells(0, "Gamma Pharma", {3, 4, 5, 6}))
        Assert.DoesNotContain("Alpha Traders", Enumerable.Range(1, Grid.Rows - 1).Select(Function(r) CStr(Grid.TextMatrix(r, 0))))
    End Sub

    ' With the tax group picked, the ledger reads the tax accounts' columns of the *_taxac views,
    ' which the database stand-in makes from the tax accounts (no view is written by hand).
    <Fact>
    Public Sub GroupAccountLedger_WithTheTaxGroup_ListsItsAccountsBesideTheParties()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Duties & Taxes", "Sundry Creditors"})
        report.SK_GroupLedger_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("300.00 CR|1000.00|1882.00|1182.00 CR", Cells(0, "Gamma Pharma", {3, 4, 5, 6}))
        Assert.Equal({"Input CGST", "Input SGST", "Output CGST", "Output SGST"}, Enumerable.Range(1, Grid.Rows - 1).Select(Function(r) CStr(Grid.TextMatrix(r, 0))).Where(Function(t) t.Contains("GST")).ToArray())
    End Sub

    ' A run from the year's first day (here SA1's 10/04) counts that day's tax in the period only.
    <Fact>
    Public Sub GroupAccountLedger_FromTheYearStart_CountsTheFirstDaysTaxOnce()
        Execute("update company set yearfrom = '2024-04-10 00:00:00'")
        DialogAnswers.Dates("10/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Duties & Taxes"})
        report.SK_GroupLedger_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("0.00 CR", Cells(0, "Output CGST", {3}))
    End Sub

    ' Balance at the start of a day, debit positive: a party's bills and ledger postings, the
    ' fixed accounts' document totals, the bank by cleared cheques only (V2 250 not cleared).
    <Fact>
    Public Sub AccountBalances_PartiesFixedAccountsAndBank()
        Assert.Equal(793.0, CDbl(report.MR_ReturnBalance(con, 101, #5/1/2024#)))
        Assert.Equal(-1002.0, CDbl(report.MR_ReturnBalance(con, 201, #6/1/2024#)))
        Assert.Equal(-2670.0, CDbl(report.MR_ReturnBalance(con, 3, #6/1/2024#)))
        Assert.Equal(-80.0, CDbl(report.MR_ReturnBalance(con, 6, #6/1/2024#)))
        Assert.Equal(793.0, CDbl(report.ReturnBalance(101, #5/1/2024#, con)))
        Assert.Equal(10500.0, CDbl(report.ReturnBankBalance(11, #6/1/2024#, con)))
        Assert.Equal(-2610.0, CDbl(report.MR_ReturnSalePurchaseBalance_17122019(con, 3, #4/1/2024#, #5/31/2024#)))
        Assert.Equal(2680.0, CDbl(report.MR_ReturnSalePurchaseBalance_17122019(con, 2, #4/1/2024#, #5/31/2024#)))
        ' A party without a name still has its balance.
        Execute("update party set pname = NULL where pcode = 3")
        Assert.Equal(-2610.0, CDbl(report.MR_ReturnSalePurchaseBalance_17122019(con, 3, #4/1/2024#, #5/31/2024#)))
        ' Under a culture that writes dates month first, the party's balance keeps its period.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Dim monthFirst As String = String.Join("|", report.MR_ReturnBalance(con, 101, #5/1/2024#), report.ReturnBalance_p(101, #5/1/2024#, Nothing, con), report.ReturnBalance(101, #5/1/2024#, con), report.MR_ReturnBalance_Org(101, #5/1/2024#, 1, 1, con))
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal("793|793|793|793", monthFirst)
    End Sub

    ' Balances asked of a database that cannot be opened are an error to the caller, not a total
    ' built from no sums.
    <Fact>
    Public Sub Balances_DatabaseThatCannotOpen_Raise()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnSalePurchaseBalance_17122019(missing, 3, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnRound(missing, 8, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ExpenseDirect(missing, 10, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ExpenseInDirectOpng(missing, 11, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ExpenseInDirect(missing, 11, #4/1/2024#, #5/31/2024#, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ExpenseDirectOpng(missing, 10, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnRoundBalance_ORG(missing, 8, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnTaxBalance(23, missing, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnTaxBalance_ORG(missing, 23, #4/1/2024#, #5/31/2024#, Nothing, Nothing))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnTaxBalance(23, #4/1/2024#, #5/31/2024#, , , missing))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnDiscountBalance_ORG(missing, 9, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnFreight(10, #4/1/2024#, #5/31/2024#, 1, , , missing))
        Assert.ThrowsAny(Of Exception)(Function() New PmsRenrevia4.clsReturnBalanceTable(missing, #5/1/2024#, "05/01/2024", "05/31/2024"))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnTaxSumm(missing, 21, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnBalanceTaxSumm(missing, 21, #6/1/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnTaxSumm_ORG(missing, 21, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnBalanceTaxSumm_ORG(missing, 21, #6/1/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnTax(21, #4/1/2024#, #5/31/2024#, 2, , , missing))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnOpeningStockValueTotal(missing, #4/1/2024#, #5/31/2024#, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnOpeningStockValueTotal_17122019(missing, #4/1/2024#, #5/31/2024#, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnFreight_17122019_g22022020(missing, 10, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_INCOMEACNT(missing, 15, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_INCOMEACNTOpng(missing, 15, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnFreightBalance_ORG(missing, 10, #4/1/2024#, #5/31/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnRound_ORG(missing, 8, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnFreight_ORG(missing, 10, #4/1/2024#, #5/31/2024#, 1))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnFreightBalance(10, #4/1/2024#, #5/31/2024#, , , missing))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnBalance(missing, 101, #5/1/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_ReturnBalanceAccntGrp(missing, 1, #6/1/2024#))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnBalance_p(101, #5/1/2024#, Nothing, missing))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnRound(8, #4/1/2024#, #5/31/2024#, 1, , , missing))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnRoundBalance(8, #4/1/2024#, #5/31/2024#, , , missing))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnRoundBalance_p(8, #4/1/2024#, #5/31/2024#, Nothing, missing))
    End Sub

    ' Under a culture that writes decimals with a comma, the balances keep their paise: round off
    ' 0.40, packing 20.50 (SA2) against an opening of 0.25, freight 100.50 (M1), SA1's first line
    ' 600.50.
    <Fact>
    Public Sub Balances_DecimalCommaCulture()
        Execute("update footerdetail set cramount = 20.5 where mno = 'SA2' and pcode = 32")
        Execute("update party set dropening = 0.25 where pcode = 32")
        Execute("update mjournaldetail set dramount = 100.5 where mno = 'M1' and pcode = 10")
        Execute("update saledetail set amount = 600.5 where invno = 'SA1' and productpos = 1")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Dim balances As String() = {report.MR_ReturnRound(con, 8, #4/1/2024#, #5/31/2024#, 1), report.MR_ExpenseInDirectOpng(con, 11, #4/1/2024#, #5/31/2024#), report.MR_ExpenseDirect(con, 10, #4/1/2024#, #5/31/2024#, 1), CStr(report.MR_ReturnSalePurchaseBalance_17122019(con, 3, #4/1/2024#, #5/31/2024#))}
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"0,40", "-20,25", "370,50", "-2610,5"}, balances)
    End Sub

    ' Under a culture that writes decimals with a comma, the balances keep their paise: DN1 80.25
    ' on the debit note account and the purchase group, Gamma's opening 300.25 in the creditors'
    ' group, SA1's first line 600.50.
    <Fact>
    Public Sub AccountBalances_DecimalCommaCulture()
        Execute("update debit set amount = 80.25 where creditno = 'DN1'")
        Execute("update party set cropening = 300.25 where pcode = 201")
        Execute("update saledetail set amount = 600.5 where invno = 'SA1' and productpos = 1")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Dim balances As Double() = {CDbl(report.MR_ReturnBalance(con, 6, #6/1/2024#)), CDbl(report.MR_ReturnBalanceAccntGrp(con, 12, #6/1/2024#)), CDbl(report.MR_ReturnBalanceAccntGrp(con, 2, #6/1/2024#)), CDbl(report.MR_ReturnSalePurchaseBalance_17122019_ORIGINAL(con, 3, #4/1/2024#, #5/31/2024#))}
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({-80.25, 2679.75, -2401.25, -2610.5}, balances)
    End Sub

    ' The debit note account's balance counts DN1 (80), though the period's purchases carry
    ' an other-adjustment total (0).
    <Fact>
    Public Sub ReturnBalance_DebitNoteAccountCountsItsDebitNotes()
        Assert.Equal(-80.0, CDbl(report.ReturnBalance(6, #6/1/2024#, con)))
    End Sub

    ' A bank account entered without opening balances (NULL) still gets its cleared entries.
    <Fact>
    Public Sub BankBalance_WithoutOpeningBalances()
        Execute("update party set dropening = NULL, cropening = NULL where pcode = 11")
        Assert.Equal(500.0, CDbl(report.ReturnBankBalance(11, #6/1/2024#, con)))
    End Sub

    ' The tax accounts together: debits 331.20 input tax on P1, P2, TI1 + 7.20 output tax
    ' back on CN1; credits 320.40 output tax on SA1, SA2, TO1 + 9.60 input tax back on DN1.
    <Fact>
    Public Sub TaxBalances_DebitAndCreditSidesAndNet()
        Assert.Equal("338.40", report.MR_ReturnTaxSumm(con, 21, #4/1/2024#, #5/31/2024#, 1))
        Assert.Equal("-330.00", report.MR_ReturnTaxSumm(con, 21, #4/1/2024#, #5/31/2024#, 2))
        Assert.Equal("8.40", Format(CDbl(report.MR_ReturnBalanceTaxSumm(con, 21, #6/1/2024#)), "0.00"))
    End Sub

    ' With a journal of 30.25 to the tax account (J9), the tax sides and balances keep their paise
    ' under a culture that writes decimals with a comma, and their period under one that writes
    ' dates month first: debits 338.40 + 30.25, credits -330.00, balance 8.40 + 30.25; with the
    ' input tax on MRP, debit note DN1's MRP 12.50 on account 23.
    <Fact>
    Public Sub TaxBalances_UnderOtherCultures()
        Execute("insert into journal (mno, csno, mdate, type, narration) values ('J9', 9, '2024-04-20 00:00:00', 1, 'Tax')")
        Execute("insert into journaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, autoinc) values ('J9', '2024-04-20 00:00:00', 'JRL', 21, 'Dr', 30.25, 0, 0, 0, 3), ('J9', '2024-04-20 00:00:00', 'JRL', 101, 'Cr', 0, 30.25, 0, 0, 4)")
        Execute("update taxplan set taxonrate = 2 where account = 23")
        Execute("update debitdetail set orgmrp = 12.5 where creditno = 'DN1'")
        Dim balances As New List(Of String)
        For Each culture In {"fr-FR", "en-US"}
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
            balances.Add(String.Join("|", report.MR_ReturnTaxSumm(con, 21, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnTaxSumm_ORG(con, 21, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnTaxSumm_ORG(con, 21, #4/1/2024#, #5/31/2024#, 2), Format(CDbl(report.MR_ReturnBalanceTaxSumm(con, 21, #6/1/2024#)), "0.00"), Format(CDbl(report.MR_ReturnBalanceTaxSumm_ORG(con, 21, #6/1/2024#)), "0.00"), report.ReturnTax(23, #4/1/2024#, #5/31/2024#, 2, , , con)))
        Next
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"368,65|368,65|-330,00|38,65|38,65|-210,00", "368.65|368.65|-330.00|38.65|38.65|-210.00"}, balances)
    End Sub

    ' Freight 100 (M1) on the debit side and SA1's freight 50 on the credit side; round off
    ' SA1 -0.40 on the debit side, DN1 0.40, P2 -0.20 and CN1 -0.20 on the credit side; discount
    ' J1 20.
    <Fact>
    Public Sub FreightRoundOffAndDiscountBalances_BySide()
        Assert.Equal("100.00|-50.00|50.00", String.Join("|", report.MR_ReturnFreight(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnFreight(con, 10, #4/1/2024#, #5/31/2024#, 2), report.MR_ReturnFreightBalance(con, 10, #4/1/2024#, #5/31/2024#)))
        Assert.Equal("0.40|-0.80|-0.40", String.Join("|", report.MR_ReturnRound(con, 8, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnRound(con, 8, #4/1/2024#, #5/31/2024#, 2), report.MR_ReturnRoundBalance(con, 8, #4/1/2024#, #5/31/2024#)))
        Assert.Equal("20.00|0.00|20.00", String.Join("|", report.MR_ReturnDiscount(con, 9, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnDiscount(con, 9, #4/1/2024#, #5/31/2024#, 2), report.MR_ReturnDiscountBalance(con, 9, #4/1/2024#, #5/31/2024#)))
        ' A transfer in with a 5% cash discount of -15.00 counts its amount, not its rate.
        Execute("insert into transferin (sno, sdate, pcode, cashdiscount, cashdiscountamount, postinginaccount) values ('TI9', '2024-05-20 00:00:00', 102, 5, -15, -1)")
        Assert.Equal("35.00", report.MR_ReturnDiscount(con, 9, #4/1/2024#, #5/31/2024#, 1))
    End Sub

    ' A transfer out whose round off (-0.40) and cash discount (25) equal SA1's counts in the
    ' ledgers' balances, and so do P2's and CN1's equal round offs: (-0.20 - 0.20) - (-0.40 - 0.40 + 0.40) and 20 + 25 + 25.
    <Fact>
    Public Sub RoundOffAndDiscountBalancesWithEqualParts()
        Execute("update sale set cashdiscount = 25 where invno = 'SA1'")
        Execute("insert into transferout (invno, invdate, pcode, cashdiscount, roundedoff, postinginaccount) values ('TO9', '2024-04-12 00:00:00', 101, 25, -0.4, -1)")
        Assert.Equal("0.00|70.00", String.Join("|", report.ReturnRoundBalance_p(8, #4/1/2024#, #5/31/2024#, Nothing, con), report.ReturnDiscountBalance_p(9, #4/1/2024#, #5/31/2024#, Nothing, con)))
    End Sub

    ' The year-start discount balance (J1 20, here 20.25) keeps its period under a month-first
    ' culture and its paise under a decimal-comma culture; so does the GST12 input tax account's
    ' balance (4.20 and a journal's 0.25), also as the two trial balances take it.
    <Fact>
    Public Sub DiscountAndTaxBalances_UnderOtherCultures()
        Execute("update journaldetail set dramount = 20.25 where mno = 'J1' and pcode = 9")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Assert.Equal("20.25", report.MR_ReturnDiscountBalance_ORG(con, 9, #4/1/2024#, #5/31/2024#))
        Assert.Equal("20.25", report.MR_ReturnDiscountBalance(con, 9, #4/1/2024#, #5/31/2024#))
        Execute("insert into journaldetail (mno, pcode, dramount, cramount) values ('J1', 23, 0.25, 0)")
        Assert.Equal("4.45", report.MR_ReturnTaxBalance(23, con, #4/1/2024#, #5/31/2024#))
        Assert.Equal("4.45", report.ReturnTaxBalance(23, #4/1/2024#, #5/31/2024#, , , con))
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim parameter As New ADODB.Recordset, taxplan As New ADODB.Recordset
        parameter.Open("select * from parameter", cn, ADODB.CursorTypeEnum.adOpenStatic)
        taxplan.Open("select taxplan.* from taxplan  order by orderby", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal("4.45", report.MR_ReturnTaxBalance_ORG(con, 23, #4/1/2024#, #5/31/2024#, parameter, taxplan))
        cn.Close()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Assert.Equal("20,25", report.MR_ReturnDiscountBalance_ORG(con, 9, #4/1/2024#, #5/31/2024#))
        Assert.Equal("4,45", report.MR_ReturnTaxBalance(23, con, #4/1/2024#, #5/31/2024#))
    End Sub

    ' Under a culture that writes decimals with a comma, the freight and round off balances keep
    ' their paise: freight M1 100.50 (the debit side) less SA1's 50, round off -0.40 (SA1's 0.40
    ' on the debit side).
    <Fact>
    Public Sub FreightAndRoundOffBalances_DecimalCommaCulture()
        Execute("update mjournaldetail set dramount = 100.5 where mno = 'M1' and pcode = 10")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Dim balances As String() = {report.MR_ReturnFreightBalance(con, 10, #4/1/2024#, #5/31/2024#), report.MR_ReturnFreight_ORG(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnFreight(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnRoundBalance(con, 8, #4/1/2024#, #5/31/2024#), report.MR_ReturnFreight_17122019_g22022020(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnFreightBalance_ORG(con, 10, #4/1/2024#, #5/31/2024#), report.MR_ReturnRound_ORG(con, 8, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnRoundBalance_ORG(con, 8, #4/1/2024#, #5/31/2024#)}
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"50,50", "100,50", "100,50", "-0,40", "100,50", "50,50", "0,40", "-0,40"}, balances)
    End Sub

    ' Under a culture that writes dates month first without leading zeros, the freight side and
    ' balances keep their period: M1 100 less SA1's 50; so do the round off's debit side, 0.40,
    ' and balance, -0.40.
    <Fact>
    Public Sub FreightBalances_UnderAMonthFirstCulture()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Assert.Equal("100.00|50.00|50.00", String.Join("|", report.MR_ReturnFreight_17122019_g22022020(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnFreightBalance_ORG(con, 10, #4/1/2024#, #5/31/2024#), report.ReturnFreightBalance_p(10, #4/1/2024#, #5/31/2024#, Nothing, con)))
        Assert.Equal("100.00|50.00|0.40", String.Join("|", report.MR_ReturnFreight_ORG(con, 10, #4/1/2024#, #5/31/2024#, 1), report.ReturnFreightBalance(10, #4/1/2024#, #5/31/2024#, , , con), report.MR_ReturnRound_ORG(con, 8, #4/1/2024#, #5/31/2024#, 1)))
        Assert.Equal("0.40|100.00|-0.40|-0.40|100.00|0.40|-0.40|-0.40", String.Join("|", report.MR_ReturnRound(con, 8, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnFreight(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ReturnRoundBalance(con, 8, #4/1/2024#, #5/31/2024#), report.MR_ReturnRoundBalance_ORG(con, 8, #4/1/2024#, #5/31/2024#), report.ReturnFreight(10, #4/1/2024#, #5/31/2024#, 1, , , con), report.ReturnRound(8, #4/1/2024#, #5/31/2024#, 1, , , con), report.ReturnRoundBalance(8, #4/1/2024#, #5/31/2024#, , , con), report.ReturnRoundBalance_p(8, #4/1/2024#, #5/31/2024#, Nothing, con)))
    End Sub

    ' Asked for a day before the books start, the round off balance is its opening alone, as text.
    <Fact>
    Public Sub RoundOffBalance_BeforeTheYearStart_IsTheOpeningAsText()
        Assert.Equal("0.00", report.MR_ReturnRoundBalance(con, 8, #3/1/2024#, #3/31/2024#))
    End Sub

    ' Group balances: debtors 500 + 1360 + 1364 + 336 - 67 - 1000 - 500 - 20; creditors
    ' -300 - 1792 - 851 - 448 - 100 + 1000 + 90; the expense group's sides and its closing.
    <Fact>
    Public Sub AccountGroupBalances_GroupsAndExpenseSides()
        Assert.Equal(1973.0, CDbl(report.MR_ReturnBalanceAccntGrp(con, 1, #6/1/2024#)))
        Assert.Equal(-2401.0, CDbl(report.MR_ReturnBalanceAccntGrp(con, 2, #6/1/2024#)))
        Assert.Equal("370.00|-50.00|320.00", String.Join("|", report.MR_ExpenseDirect(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ExpenseDirect(con, 10, #4/1/2024#, #5/31/2024#, 2), report.MR_ExpenseDirectOpng(con, 10, #4/1/2024#, #5/31/2024#)))
        Assert.Equal("-20.00", report.MR_ExpenseInDirectOpng(con, 11, #4/1/2024#, #5/31/2024#))
        Assert.Equal("-0.40", report.MR_INCOMEACNTOpng(con, 15, #4/1/2024#, #5/31/2024#))
        ' Group 8 sums the bills' round off too, as 15 does.
        Execute("insert into party (pcode, pname, accounttype, dropening, cropening, status) values (41, 'Other Income', 8, 0, 0, 'A')")
        Assert.Equal("-0.40", report.MR_INCOMEACNTOpng(con, 8, #4/1/2024#, #5/31/2024#))
        ' Under a culture that writes dates month first, the expense groups keep their period.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Assert.Equal("370.00|-50.00|320.00|-20.00", String.Join("|", report.MR_ExpenseDirect(con, 10, #4/1/2024#, #5/31/2024#, 1), report.MR_ExpenseDirect(con, 10, #4/1/2024#, #5/31/2024#, 2), report.MR_ExpenseDirectOpng(con, 10, #4/1/2024#, #5/31/2024#), report.MR_ExpenseInDirectOpng(con, 11, #4/1/2024#, #5/31/2024#)))
    End Sub

    ' Without the caller's party rows, the indirect expense group is found by its account type,
    ' also where no party has the code 11.
    <Fact>
    Public Sub IndirectExpenseOpening_WithoutAPartyCoded11()
        Execute("delete from party where pcode = 11")
        Assert.Equal("-20.00", report.MR_ExpenseInDirectOpng(con, 11, #4/1/2024#, #5/31/2024#))
    End Sub

    ' Under a culture that writes decimals with a comma, the group balances keep their paise: the
    ' expense group's M1 100.50 and openings of 0.25 (Freight, Rent), the indirect expense group's
    ' credit side packing 20.50 (SA2), the stock group's round off -0.40 against an opening of 0.25,
    ' and its debit side SA1's 0.40.
    <Fact>
    Public Sub AccountGroupBalances_DecimalCommaCulture()
        Execute("update mjournaldetail set dramount = 100.5 where mno = 'M1' and pcode = 10")
        Execute("update party set dropening = 0.25 where pcode in (4, 10, 31)")
        Execute("update footerdetail set cramount = 20.5 where mno = 'SA2' and pcode = 32")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Dim balances As String() = {report.MR_ExpenseDirectOpng(con, 10, #4/1/2024#, #5/31/2024#), report.MR_ExpenseInDirect(con, 11, #4/1/2024#, #5/31/2024#, 2), report.MR_INCOMEACNTOpng(con, 15, #4/1/2024#, #5/31/2024#), report.MR_INCOMEACNT(con, 15, #4/1/2024#, #5/31/2024#, 1)}
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"321,00", "-20,50", "-0,15", "0,40"}, balances)
    End Sub

    ' Stock value in (2) = P1 1600 + P2 800 + TI1 400 + CN1 60, out (3) = SA1 1200 + SA2 1200
    ' + TO1 300 + DN1 80, opening (1) = the products' opening stock plus in less out.
    <Fact>
    Public Sub StockValue_InOutAndClosing()
        Dim opening As Double = CDbl(Query("select sum((quantity + quantityfree) * purchaserate) from prodstockopening").Single())
        Assert.Equal(2860.0, CDbl(report.MR_ReturnOpeningStockValueTotal(con, #4/1/2024#, #5/31/2024#, 2)))
        Assert.Equal(-2780.0, CDbl(report.MR_ReturnOpeningStockValueTotal(con, #4/1/2024#, #5/31/2024#, 3)))
        Assert.Equal(opening + 2860 - 2780, CDbl(report.MR_ReturnOpeningStockValueTotal(con, #4/1/2024#, #5/31/2024#, 1)))
        Assert.Equal(opening + 2860 - 2780, CDbl(report.ReturnOpeningStockValueTotal(#4/1/2024#, #5/31/2024#, 1, con)))
    End Sub

    ' Under a culture that writes dates month first without leading zeros, the same in and out values.
    <Fact>
    Public Sub StockValue_UnderAMonthFirstCulture()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Assert.Equal(2860.0, CDbl(report.MR_ReturnOpeningStockValueTotal(con, #4/1/2024#, #5/31/2024#, 2)))
        Assert.Equal(-2780.0, CDbl(report.MR_ReturnOpeningStockValueTotal(con, #4/1/2024#, #5/31/2024#, 3)))
        Assert.Equal(2860.0, CDbl(report.MR_ReturnOpeningStockValueTotal_17122019(con, #4/1/2024#, #5/31/2024#, 2)))
        Assert.Equal(-2780.0, CDbl(report.MR_ReturnOpeningStockValueTotal_17122019(con, #4/1/2024#, #5/31/2024#, 3)))
    End Sub
End Class
