''' <summary>
''' Bank, cash and voucher books, run from their
''' entry points on tests/seed/00_base.sql and 40_bank.sql. April and May 2024: cash (1, opening 2000 Dr)
''' receives R1 1000 from Alpha Traders on 20/04 and pays V1 1000 to Gamma Pharma on 05/05; State Bank
''' (11, opening 10000 Dr) receives the cheque R2 500 from Beta Stores on 25/05 (dated 24/05, cleared
''' 27/05) and pays the uncleared cheque V2 250 for rent on 28/05; journal J1 20 (discount to Alpha) on
''' 31/05; mjournal M1 100 (freight from Delta Distributors, type '1') on 30/04. July 2024: the EMI loan E1.
''' </summary>
Public Class BankCashTests
    Inherits ReportTest


    ''' <summary>The first row showing text in column col.</summary>
    Private Function RowOf(ByVal text As String, Optional ByVal col As Integer = 1, Optional ByVal after As Integer = 0) As Integer
        For r = after + 1 To Grid.Rows - 1
            If Grid.TextMatrix(r, col).Trim() = text Then Return r
        Next
        Throw New Xunit.Sdk.XunitException("no row " & text & " in:" & vbLf & Dump())
    End Function

    ''' <summary>The heading row of a party's block in the reconcile report.</summary>
    Private Function Block(ByVal party As String) As Integer
        Return Enumerable.Range(1, Grid.Rows - 2).First(Function(r) Grid.TextMatrix(r, 1) = party AndAlso Grid.TextMatrix(r + 1, 1) = "OPENING BALANCE")
    End Function

    Private Function ColOf(ByVal heading As String) As Integer
        For c = 0 To Grid.Cols - 1
            If Grid.TextMatrix(0, c).Trim() = heading Then Return c
        Next
        Throw New Xunit.Sdk.XunitException("no column " & heading & " in:" & vbLf & Dump())
    End Function

    ''' <summary>The cells of a row under the given headings.</summary>
    Private Function Cells(ByVal row As Integer, ParamArray headings() As String) As String()
        Return headings.Select(Function(h) CStr(Grid.TextMatrix(row, ColOf(h))).Trim()).ToArray()
    End Function

    ' The OK run lists the bank's entries with the book balance carried from its opening and
    ' pushes the run; a cancelled date or account dialog runs nothing.
    <Fact>
    Public Sub BankReconciliation_OkRunsTheReport_CancelRunsNothing()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("State Bank")
        Dim ret As ListDictionary = report.BankRecon_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("10000.00 Dr", Grid.TextMatrix(RowOf("OP BALANCE :"), ColOf("BALANCE")))
        Assert.Equal({"Beta Stores", "500.00", "", "10500.00 Dr", "27/05/24", "123456"}, Cells(RowOf("MRT-R2", ColOf("NO")), "PARTICULLARS", "DEBIT AMT", "CREDIT AMT", "BALANCE", "CLEAR DT", "CH NO"))
        Assert.Equal({"Rent", "250.00", "10250.00 Dr"}, Cells(RowOf("VHR-V2", ColOf("NO")), "PARTICULLARS", "CREDIT AMT", "BALANCE"))
        Assert.Equal({"500.00", "250.00", "10250.00 Dr"}, Cells(RowOf("TOTAL :"), "DEBIT AMT", "CREDIT AMT", "BALANCE"))
        Assert.Equal(1, ret("1"))
        Assert.Equal("Bank Reconcilliation|PMS|5", records(1, 0))
        Assert.Equal("11", records(1, 7))

        Dim other As New PmsRenrevia4 With {.retval11 = New ListDictionary}
        DialogAnswers.CancelDates()
        Assert.Null(other.BankRecon_Main(TestDb.NewForm(), con, False, Nothing, Nothing, 1, records, "admin"))
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.CancelPick()
        Assert.Null(other.BankRecon_Main(TestDb.NewForm(), con, False, Nothing, Nothing, 1, records, "admin"))
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Null(records(2, 0))
    End Sub

    ' A cheque counts as uncleared from its cheque date until its clear date, when the
    ' bank balance takes it; the up-country flag (Check1) leaves the uncleared totals out.
    <Fact>
    Public Sub BankReconciliation_ChequeIsUnclearedUntilItsClearDate_UpcountryFlagSkipsUnclearedTotals()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("State Bank")
        report.BankRecon_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Dim dateCol = ColOf("DATE")
        Assert.Equal({"0.00", "10000.00 Dr", "500.00", "0.00"}, Cells(RowOf("24/05/24", dateCol), "CLEARED(DR)", "BAL(BANK)", "UNCL(DR)", "UNCL(CR)"))
        Assert.Equal({"500.00", "10500.00 Dr", "0.00", "MRT-R2(500),"}, Cells(RowOf("500.00", ColOf("CLEARED(DR)")), "CLEARED(DR)", "BAL(BANK)", "UNCL(DR)", "CLEAR(DR) DETAIL"))

        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"State Bank"}, check1:=True)
        report.BankRecon_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("2", records(1, 8))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("24/05/24", dateCol))
        Assert.Equal("10500.00 Dr", Grid.TextMatrix(RowOf("500.00", ColOf("CLEARED(DR)")), ColOf("BAL(BANK)")))
    End Sub

    ' With two banks: the second is read from the period's start too, not from the day after it.
    <Fact>
    Public Sub BankReconciliation_EveryBankStartsFromThePeriodStart()
        Execute("insert into party (pcode, pname, accounttype, dropening, cropening, status) values (12, 'Canara Bank', 17, 0, 0, 'A')")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("Canara Bank", "State Bank")
        report.BankRecon_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Dim state = RowOf("State Bank")
        Assert.Equal("10000.00 Dr", Grid.TextMatrix(RowOf("OP BALANCE :", after:=state), ColOf("BALANCE")))
        Assert.Equal({"500.00", "250.00", "10250.00 Dr"}, Cells(RowOf("TOTAL :", after:=state), "DEBIT AMT", "CREDIT AMT", "BALANCE"))
    End Sub

    ' The bank reconciliation body with the party's city column, which nothing calls yet, reads a
    ' second bank from the period's start too: its opening and its entries.
    <Fact>
    Public Sub BankReconciliationWithCity_EveryBankStartsFromThePeriodStart()
        Execute("insert into party (pcode, pname, accounttype, dropening, cropening, status) values (12, 'Canara Bank', 17, 0, 0, 'A')")
        report.BankRecon_GCityColumnAddedForParty04022021(form, con, "01/04/2024", "31/05/2024", #4/1/2024#, #5/31/2024#, "12,11", 1, #4/1/2024#, "admin")
        Dim state = RowOf("State Bank")
        Assert.Equal({"10000.00 Dr", "10000.00 Dr"}, Cells(RowOf("OP BALANCE :", after:=state), "BALANCE", "BAL(BANK)"))
        Assert.Equal({"500.00", "250.00", "10250.00 Dr"}, Cells(RowOf("TOTAL :", after:=state), "DEBIT AMT", "CREDIT AMT", "BALANCE"))
    End Sub

    ' The bank's opening stands under BAL(BANK); a cheque not cleared yet (no clear date)
    ' counts as uncleared; a day with entries but no clearing takes rows of its own, below the
    ' figures of the last cleared day, which keep their date.
    <Fact>
    Public Sub BankReconciliation_BankOpeningUnderBankBalance_ChequeWithoutClearDateIsUncleared_DaysKeepTheirRows()
        Execute("insert into [money] (mno, csno, mdate, type, mop, mopno, mopdate, cleardate, narration) values ('R3', 3, '2024-05-30 00:00:00', 1, 'Q', '777', '2024-05-30 00:00:00', NULL, 'Cheque in hand')")
        Execute("insert into moneydetail (mno, mdate, type, pcode, acctype, dramount, cramount, autoinc) values ('R3', '2024-05-30 00:00:00', 'MRT', 11, 'Dr', 300, 0, 5), ('R3', '2024-05-30 00:00:00', 'MRT', 102, 'Cr', 0, 300, 6)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("State Bank")
        report.BankRecon_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"", "10000.00 Dr"}, Cells(RowOf("OP BALANCE :"), "CLEARED(CR)", "BAL(BANK)"))
        Assert.Equal("300.00", Grid.TextMatrix(RowOf("31/05/24", ColOf("DATE")), ColOf("UNCL(DR)")))

        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"State Bank"}, check1:=True)
        report.BankRecon_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("27/05/24", Grid.TextMatrix(RowOf("500.00", ColOf("CLEARED(DR)")), ColOf("DATE")))
    End Sub

    ' One row per bank copy line, entry columns only on the first line of an entry and party,
    ' a total for an entry with several lines, and the grand total.
    <Fact>
    Public Sub BankCopyReport()
        report.bankreport(form, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "101,102", "admin")
        Assert.Equal({"1", "Alpha Traders", "State Bank", "1360.00", "Sent by post"}, Cells(RowOf("SA1", 8), "SNO", "PARTY NAME", "BANK NAME", "GROSS", "REMARKS"))
        Assert.Equal({"", "", "640.50"}, Cells(RowOf("SA9", 8), "SNO", "PARTY NAME", "GROSS"))
        Assert.Equal({"2000.50", "3", "5"}, Cells(RowOf("Total :", 2), "GROSS", "CASES", "ITEMS"))
        Assert.Equal({"Beta Stores", "336.00"}, Cells(RowOf("TO1", 8), "PARTY NAME", "GROSS"))
        Assert.Equal({"2336.50", "4", "6"}, Cells(RowOf("G Total :", 2), "GROSS", "CASES", "ITEMS"))
    End Sub

    ' The bank's entries by clear date, the balance carried from the party's opening through
    ' both sides, and the party total.
    <Fact>
    Public Sub PartyWiseReconcile()
        report.SK_Reconcile(form, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "Party = 'State Bank'", "admin")
        Assert.Equal("10000.00 DR", Grid.TextMatrix(RowOf("OPENING BALANCE"), 5))
        Assert.Equal({"27/05/24", "Beta Stores", "500.00", "", "10500.00 DR", "123456-DT:24/05/24 -HDFC"}, Cells(RowOf("1-R2", 2), "CLEAR DATE", "PARTY / PARTICULARS", "DEBIT AMT", "CREDIT AMT", "BALANCE", "DD/CH DETAILS"))
        Assert.Equal({"Rent", "250.00", "10250.00 DR"}, Cells(RowOf("1-V2", 2), "PARTY / PARTICULARS", "CREDIT AMT", "BALANCE"))
        Assert.Equal({"500.00", "250.00", "10250.00 DR"}, Cells(RowOf("TOTAL :"), "DEBIT AMT", "CREDIT AMT", "BALANCE"))
    End Sub

    ' A debit entry followed by a credit one keeps the running balance (cash 2000 Dr,
    ' +1000, -1000), and a credit opening (Gamma 300 Cr) is carried into the first entry.
    <Fact>
    Public Sub PartyWiseReconcile_RunningBalanceKeepsOpeningAndBothSides()
        report.SK_Reconcile(form, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "", "admin")
        Dim cash = Block("Cash")
        Assert.Equal("2000.00 DR", Grid.TextMatrix(cash + 1, 5))
        Assert.Equal({"1000.00", "3000.00 DR"}, Cells(RowOf("1-R1", 2, cash), "DEBIT AMT", "BALANCE"))
        Assert.Equal({"1000.00", "2000.00 DR"}, Cells(RowOf("1-V1", 2, cash), "CREDIT AMT", "BALANCE"))
        Assert.Equal({"1000.00", "1000.00", "2000.00 DR"}, Cells(RowOf("TOTAL :", after:=cash), "DEBIT AMT", "CREDIT AMT", "BALANCE"))
        Dim gamma = Block("Gamma Pharma")
        Assert.Equal("300.00 CR", Grid.TextMatrix(gamma + 1, 5))
        Assert.Equal({"1000.00", "700.00 DR"}, Cells(RowOf("1-V1", 2, gamma), "DEBIT AMT", "BALANCE"))
    End Sub

    ' The cash book from its entry point, per-entry receipts and payments.
    <Fact>
    Public Sub CashBook()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Detail"}, grid2:={"DR Detail", "CR Detail"})
        Dim ret As ListDictionary = report.CashBookNew_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("2000.00 Dr", Grid.TextMatrix(RowOf("OP BALANCE :"), ColOf("BALANCE")))
        Assert.Equal({"20/04/24", "Alpha Traders", "1000.00", "3000.00 Dr.", "Pune"}, Cells(RowOf("MRT-R1", 2), "DATE", "PARTICULARS", "DEBIT AMT", "BALANCE", "CITY"))
        Assert.Equal({"Gamma Pharma", "1000.00", "2000.00 Dr."}, Cells(RowOf("VHR-V1", 2), "PARTICULARS", "CREDIT AMT", "BALANCE"))
        Assert.Equal({"1000.00", "1000.00", "2000.00 Dr."}, Cells(RowOf("TOTAL :"), "DEBIT AMT", "CREDIT AMT", "BALANCE"))
        Assert.Equal("ACCOUNT CASHBOOK NEW|PMS|5", records(1, 0))
        Assert.Equal(1, ret("1"))
    End Sub

    ' With the details unticked each day's receipts and payments become one day total.
    <Fact>
    Public Sub CashBook_WithoutDetailShowsDayTotals()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Detail"}, grid2:={"none"})
        report.CashBookNew_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"20/04/24", "1000.00", "3000.00 Dr."}, Cells(RowOf("Day Total"), "DATE", "DEBIT AMT", "BALANCE"))
        Dim second = Enumerable.Range(RowOf("Day Total") + 1, Grid.Rows - RowOf("Day Total") - 1).First(Function(r) Grid.TextMatrix(r, 1).Trim() = "Day Total")
        Assert.Equal({"05/05/24", "1000.00", "2000.00 Dr."}, Cells(second, "DATE", "CREDIT AMT", "BALANCE"))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("MRT-R1", 2))
    End Sub

    ' The cash book of May opens with the receipt R1 of April, though no payment came before May
    ' and R1's cash line leaves its credit column blank.
    <Fact>
    Public Sub CashBookOpeningWithReceiptsOnlyBeforeTheStart()
        Execute("update moneydetail set cramount = null where mno = 'R1' and pcode = 1")
        report.CashBookNew_g27092018_part2(form, con, "05/01/2024", "05/31/2024", #5/1/2024#, #5/31/2024#, True, True, False, #4/1/2024#, "admin")
        Assert.Equal("3000.00 Dr", Grid.TextMatrix(1, 6))
    End Sub

    ' The book goes on past its first day: the payment V1 of 05/05 follows the receipt R1 of 20/04.
    <Fact>
    Public Sub CashBookListsEveryDayOfTheRange()
        report.CashBookNew_g27092018_part2(form, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, True, True, False, #4/1/2024#, "admin")
        Assert.Equal({"05/05/2024", "1000.00", "2000.00 Dr."}, Cells(RowOf("VHR-V1", 2), "Date", "Credit Amt.", "Balance"))
    End Sub

    ' The original cash book goes on past its first day too.
    <Fact>
    Public Sub CashBookOriginalListsEveryDayOfTheRange()
        report.CashBookNew_Original(form, con, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, True, True, False, #4/1/2024#, "admin")
        Assert.NotEqual(0, RowOf("VHR-V1", 2))
    End Sub

    ' A cash book asked of a database that cannot be opened is an error to the caller, not an
    ' empty book: from each body and from both entry points that call the first.
    <Fact>
    Public Sub CashBook_DatabaseThatCannotOpen_Raises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Sub() report.CashBookNew(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, True, True, False, #4/1/2024#, "admin"))
        Assert.ThrowsAny(Of Exception)(Sub() report.CashBookNew_g27092018_part2(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, True, True, False, #4/1/2024#, "admin"))
        Assert.ThrowsAny(Of Exception)(Sub() report.CashBookNew_Original(form, missing, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, True, True, False, #4/1/2024#, "admin"))
        Assert.ThrowsAny(Of Exception)(Function() report.CashBookNew_main(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.ThrowsAny(Of Exception)(Function() report.Sk_CashDaybook_NOV2009_Main(form, missing, False, Nothing, Nothing, 0, records, "admin"))
    End Sub

    ' A cash book or company query that cannot run is an error to the caller of either entry, not
    ' a book shown empty or ended as if the dates were cancelled.
    <Fact>
    Public Sub CashBook_QueryThatCannotRun_Raises()
        Execute("alter table voucherdetail rename to voucherdetail_old")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        Assert.ThrowsAny(Of Exception)(Function() report.Sk_CashDaybook_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Detail"}, grid2:={"DR Detail", "CR Detail"})
        Assert.ThrowsAny(Of Exception)(Function() report.CashBookNew_main(form, con, False, Nothing, Nothing, 0, records, "admin"))
        Execute("alter table company rename to company_old")
        Assert.ThrowsAny(Of Exception)(Function() report.Sk_CashDaybook_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
        Assert.ThrowsAny(Of Exception)(Function() report.CashBookNew_main(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub

    ' The cash book register runs through the same cash book with per-entry rows.
    <Fact>
    Public Sub CashDaybookRegister()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        Dim ret As ListDictionary = report.Sk_CashDaybook_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"Alpha Traders", "1000.00", "3000.00 Dr."}, Cells(RowOf("MRT-R1", 2), "PARTICULARS", "DEBIT AMT", "BALANCE"))
        Assert.Equal({"1000.00", "1000.00", "2000.00 Dr."}, Cells(RowOf("TOTAL :"), "DEBIT AMT", "CREDIT AMT", "BALANCE"))
        Assert.Equal("CASH BOOK REGISTER|PMS|5", records(1, 0))
        Assert.Equal(1, ret("1"))
    End Sub

    ' The printed cash book: one temp3 row per entry, with the opening and the totals.
    <Fact>
    Public Sub CashBookPreview()
        DialogAnswers.PickGrids(grid1:={"Detail"}, grid2:={"DrDetail", "CrDetail"})
        report.RG_CashBookPreview(con, #4/1/2024#, #5/31/2024#)
        Assert.Equal({"MRT-R1|Alpha Traders|1000.00| |3000.00 Dr.|2000.00 Dr|1000|1000", "VHR-V1|Gamma Pharma| |1000.00|2000.00 Dr.|2000.00 Dr|1000|1000"},
                     Query("select adjbillno, string5, string2, string3, string4, curbal, double1, double2 from temp3 order by rate"))
    End Sub

    ' With debit detail only, a day without credits gets no credit day total (no "Day Total"
    ' row with no credit after R1).
    <Fact>
    Public Sub CashBookPreview_DebitDetailOnly()
        DialogAnswers.PickGrids(grid1:={"Detail"}, grid2:={"DrDetail"})
        report.RG_CashBookPreview(con, #4/1/2024#, #4/30/2024#)
        Assert.Equal({"MRT-R1|1000.00| |3000.00 Dr."}, Query("select adjbillno, string2, string3, string4 from temp3 order by rate"))
    End Sub

    ' The day book: documents with their tax in temp3, cash/bank/journal entries in temp1.
    <Fact>
    Public Sub DayBook()
        report.RG_DayBook(con, #4/1/2024#, #5/31/2024#)
        Assert.Equal({"Alpha Traders|SALE|1360|140.40", "Alpha Traders|CDT|67|7.20", "Gamma Pharma|PURCHASE|1792|192.00"},
                     Query("select string1, string2, adjbillgross, string5 from temp3 where adjbillno in ('SA1', 'P1', 'CN1') order by rate"))
        Assert.Equal({"V2|Rent|State Bank|250|250", "R1|Cash|Alpha Traders|1000|1000", "M1|Freight|Delta Distributors|100|100"},
                     Query("select dstring3, dstring1, dstring5, dlong, dlong1 from temp1 where dstring3 in ('R1', 'V2', 'M1') order by dstring3 desc"))
    End Sub

    ' A day book asked of a database that cannot be opened is an error to the caller, not empty
    ' tables.
    <Fact>
    Public Sub DayBook_DatabaseThatCannotOpen_Raises()
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_DayBook(con.Replace("pms17.accdb", "missing.accdb"), #4/1/2024#, #5/31/2024#))
    End Sub

    ' Cash flow by month.
    <Fact>
    Public Sub CashFlow()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        Dim ret As ListDictionary = report.Sk_CashFlow_240310_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"1000.00", "0.00", "1000.00"}, Cells(RowOf("Apr 24", 0), "IN FLOW", "OUT FLOW", "NET FLOW"))
        Assert.Equal({"0.00", "1000.00", "-1000.00"}, Cells(RowOf("May 24", 0), "IN FLOW", "OUT FLOW", "NET FLOW"))
        Assert.Equal({"1000.00", "1000.00", "0.00"}, Cells(RowOf("GRAND TOTAL :", 0), "IN FLOW", "OUT FLOW", "NET FLOW"))
        Assert.Equal(" CASH FLOW ACCOUNT SPECIAL|PMS|3", records(1, 0))
        Assert.True(form.Visible)
    End Sub

    ' The mjournal register of voucher type 1, both sides (entype 3), with totals.
    <Fact>
    Public Sub MultiTypeVoucherRegister()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.SK_VoucherTypeMnodetail_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"M1", "30/04/24", "100.00", "0.00", "Freight bill"}, Cells(RowOf("Delta Distributors", 2), "VOUCHER TYPE / NO", "DATE", "CR AMT", "DR AMT", "REMARKS"))
        Assert.Equal({"0.00", "100.00"}, Cells(RowOf("Freight", 2), "CR AMT", "DR AMT"))
        Assert.Equal({"100.00", "100.00"}, Cells(RowOf("G TOTAL :", 0), "CR AMT", "DR AMT"))
    End Sub

    ' The dated copy of the register: the same lines and totals from its own body.
    <Fact>
    Public Sub MultiTypeVoucherRegister_DatedCopy()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.SK_VoucherTypeMnodetail_Main_g31072019(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"M1", "100.00", "0.00"}, Cells(RowOf("Delta Distributors", 2), "VOUCHER TYPE / NO", "CR AMT", "DR AMT"))
        Assert.Equal({"100.00", "100.00"}, Cells(RowOf("GRAND TOTAL :", 0), "CR AMT", "DR AMT"))
    End Sub

    ' Both registers: type '2' (entype 0) lists nothing, not type 1's lines again; the last
    ' type '3' (entype 1: Cr lines) has a single line, and the grand total still comes.
    <Fact>
    Public Sub MultiTypeVoucherRegister_TypeWithoutEntryTypeAndSingleLineLastType()
        Execute("insert into vchtype (vchname, [type], entype) values ('2', 1, '0'), ('3', 1, '1')")
        Execute("insert into mjournal (mno, csno, mdate, type, vouchertype, narration) values ('M2', 2, '2024-05-10 00:00:00', '2', 'MJ', 'Loading'), ('M3', 3, '2024-05-12 00:00:00', '3', 'MJ', 'Unloading')")
        Execute("insert into mjournaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, postinginaccount, autoinc) values " &
                "('M2', '2024-05-10 00:00:00', '2', 10, 'Dr', 40, 0, 0, 0, -1, 3), ('M2', '2024-05-10 00:00:00', '2', 202, 'Cr', 0, 40, 0, 0, -1, 4), " &
                "('M3', '2024-05-12 00:00:00', '3', 10, 'Dr', 30, 0, 0, 0, -1, 5), ('M3', '2024-05-12 00:00:00', '3', 202, 'Cr', 0, 30, 0, 0, -1, 6)")
        For Each dated In {False, True}
            DialogAnswers.Dates("01/04/2024", "31/05/2024")
            DialogAnswers.PickGrids()
            If dated Then
                report.SK_VoucherTypeMnodetail_Main_g31072019(form, con, False, Nothing, Nothing, 0, records, "admin")
            Else
                report.SK_VoucherTypeMnodetail_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
            End If
            Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("M1", 0, RowOf("2", 0)))
            Assert.Equal({"M3", "30.00"}, Cells(RowOf("M3", 0), "VOUCHER TYPE / NO", "CR AMT"))
            Assert.Equal({"130.00", "100.00"}, Cells(RowOf(If(dated, "GRAND TOTAL :", "G TOTAL :"), 0), "CR AMT", "DR AMT"))
        Next
    End Sub

    ' The payment (Dr lines) and receipt (Cr lines) statements by account group head, each with
    ' the head's brought-forward opening (Cr 50 / Dr 30).
    <Fact>
    Public Sub PaymentAndReceiptStatements()
        report.MR_PaymentMjournalStatement(con, "01/04/2024", "31/05/2024")
        Assert.Equal({"M1|Freight|TRANSPORT|100", "|BBF|TRANSPORT|50"}, Query("select dstring, dstring2, dstring3, ddouble from temp1 order by dstring desc"))
        Assert.Equal({"TRANSPORT|50"}, Query("select accname, totaltaxamt from temp3"))
        report.MR_PaymentMjournalReceiptStatement(con, "01/04/2024", "31/05/2024")
        Assert.Equal({"M1|Delta Distributors|TRANSPORT|100", "|BBF|TRANSPORT|30"}, Query("select dstring, dstring2, dstring3, ddouble from temp1 order by dstring desc"))
    End Sub

    ' The income and expense statement by month: sales of the series, collections not
    ' adjusted against bills, what is still due, expense bills and payments.
    <Fact>
    Public Sub IncomeAndExpense()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Dim ret As ListDictionary = report.MR_IncomeExpense(con)
        Assert.Equal({"01Sale bills|Apr 24|1360", "01Sale bills|May 24|1364", "05Other Collection|Apr 24|1000", "05Other Collection|May 24|500",
                      "07Outstanding Of Sale bills|Apr 24|360", "07Outstanding Of Sale bills|May 24|1364", "10Bills For Expense|Apr 24|100"},
                     Query("select dstring, dstring1, ddouble from temp1 where dstring in ('01Sale bills', '05Other Collection', '07Outstanding Of Sale bills', '10Bills For Expense') order by dstring, ddate1"))
        Assert.Equal({"1000", "250"}, Query("select ddouble from temp1 where dstring = '13Total Expense' order by ddate1"))
        Assert.Equal(#5/31/2024#, ret("2"))
    End Sub

    ' A database that cannot be opened is an error to the caller, not an empty statement.
    <Fact>
    Public Sub IncomeAndExpense_DatabaseThatCannotOpen_Raises()
        Assert.ThrowsAny(Of Exception)(Function() report.MR_IncomeExpense(con.Replace("pms17.accdb", "missing.accdb")))
    End Sub

    ' Without multi-journal entries and with no voucher type ticked, the expense bill query
    ' cannot run: an error to the caller with the culture set back, not a run that never ends.
    <Fact>
    Public Sub IncomeAndExpense_ExpenseBillQueryThatCannotRun_RaisesWithCultureSetBack()
        Execute("delete from mjournaldetail")
        Execute("delete from mjournal")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Assert.ThrowsAny(Of Exception)(Function() report.MR_IncomeExpense(con))
        Assert.Equal(",", Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
    End Sub

    ' Under a culture that writes decimals with a comma, a sale bill with paise keeps its row.
    <Fact>
    Public Sub IncomeAndExpense_DecimalCommaCulture()
        Execute("update sale set gross = 1360.5 where invno = 'SA1'")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        report.MR_IncomeExpense(con)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"1360.5", "1364"}, Query("select ddouble from temp1 where dstring = '01Sale bills' order by ddate1"))
    End Sub

    ' Two series of different prefix lengths: each series finds its own bills and dues.
    <Fact>
    Public Sub IncomeAndExpense_SeriesOfDifferentPrefixLengths()
        Execute("insert into billseries (seriesname, serialno, billtype, seriesdese) values ('EXP/', 5, 'SALE', 'Export bills')")
        Execute("insert into sale (invno, seriesname, invdate, pcode, gross, paid) values ('EXP/1', 'EXP/', '2024-05-20 00:00:00', 101, 500, 0)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Sale bills", "Export bills"})
        report.MR_IncomeExpense(con)
        Assert.Equal({"01Sale bills|Apr 24|1360", "01Sale bills|May 24|1364", "02Export bills|May 24|500", "09Outstanding Of Sale bills|Apr 24|360",
                      "09Outstanding Of Sale bills|May 24|1364", "10Outstanding Of Export bills|May 24|500"},
                     Query("select dstring, dstring1, ddouble from temp1 where dstring like '%bills' and ddouble > 0 order by dstring, ddate1"))
    End Sub

    ' Payments of equal amount on one day, against two bills or by two vouchers, are each counted.
    <Fact>
    Public Sub IncomeAndExpense_EqualPaymentsOnOneDay()
        Execute("insert into mjournal (mno, csno, mdate, type, vouchertype, narration) values ('M2', 2, '2024-04-30 00:00:00', '1', 'MJ', 'Loading bill')")
        Execute("insert into mjournaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, postinginaccount, autoinc) values ('M2', '2024-04-30 00:00:00', '1', 202, 'Cr', 0, 100, 0, 0, -1, 4)")
        Execute("insert into voucher (mno, csno, mdate, type, mop, narration) values ('V3', 3, '2024-05-10 00:00:00', 1, 'C', 'Bills paid'), ('V4', 4, '2024-05-12 00:00:00', 1, 'C', 'Rent'), ('V5', 5, '2024-05-12 00:00:00', 1, 'C', 'Rent')")
        Execute("insert into voucherdetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, autoinc) values ('V3', '2024-05-10 00:00:00', 'VHR', 202, 'Dr', 200, 0, 200, 0, 5), " &
                "('V4', '2024-05-12 00:00:00', 'VHR', 31, 'Dr', 70, 0, 0, 0, 7), ('V5', '2024-05-12 00:00:00', 'VHR', 31, 'Dr', 70, 0, 0, 0, 9)")
        Execute("insert into adjustvalue (amount, tono, fromno, [type], totype) values (100, 'M1', 'V3', 4, 'MJournal'), (100, 'M2', 'V3', 4, 'MJournal')")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_IncomeExpense(con)
        Assert.Equal({"100", "100"}, Query("select ddouble from temp1 where dstring = '11Expense Paid Against Bill'"))
        Assert.Equal({"05/05/2024|1000", "10/05/2024|0", "12/05/2024|140", "28/05/2024|250"}, Query("select ddate1, ddouble from temp1 where dstring = '12Other Expense' order by ddate1"))
    End Sub

    ' The detail statement: opening cash, collections and expenses split into cash and bank.
    <Fact>
    Public Sub IncomeAndExpenseDetail()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_IncomeExpenseDetail(con)
        Assert.Equal({"2000"}, Query("select pdouble2 from temp1 where dstring = '00OP CASH IN HAND'"))
        Assert.Equal({"CASH|1000|", "BANK||500"}, Query("select dstring1, pdouble2, pdouble4 from temp1 where dstring = '06Total Collection' order by dstring1 desc"))
        Assert.Equal({"1000|0|250"}, Query("select pdouble5, pdouble6, pdouble7 from temp1 where dstring3 = '13GRAND TOTAL'"))
    End Sub

    ' A database that cannot be opened is an error to the caller, not an empty statement.
    <Fact>
    Public Sub IncomeAndExpenseDetail_DatabaseThatCannotOpen_Raises()
        Assert.ThrowsAny(Of Exception)(Function() report.MR_IncomeExpenseDetail(con.Replace("pms17.accdb", "missing.accdb")))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_IncomeExpenseDetail_G(con.Replace("pms17.accdb", "missing.accdb")))
    End Sub

    ' Under a culture that writes decimals with a comma, an opening cash balance with paise keeps
    ' its row.
    <Fact>
    Public Sub IncomeAndExpenseDetail_DecimalCommaCulture()
        Execute("update party set dropening = 2000.5 where pcode = 1")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        report.MR_IncomeExpenseDetail(con)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"2000.5"}, Query("select pdouble2 from temp1 where dstring = '00OP CASH IN HAND'"))
    End Sub

    ' Two cash accounts: each opening row holds its own balance, not the ones before it added.
    <Fact>
    Public Sub IncomeAndExpenseDetail_TwoCashAccounts()
        Execute("insert into party (pcode, pname, accounttype, dropening, cropening, status) values (5, 'Petty Cash', 16, 300, 0, 'A')")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_IncomeExpenseDetail(con)
        Assert.Equal({"2000", "300"}, Query("select pdouble2 from temp1 where dstring = '00OP CASH IN HAND' order by pdouble2 desc"))
    End Sub

    ' The statement with the expense bills listed one by one.
    <Fact>
    Public Sub IncomeAndExpenseDetailByBill()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_IncomeExpenseDetail_G(con)
        Assert.Equal({"M1|Apr 24|Freight bill|100"}, Query("select dstring3, dstring1, dstring4, ddouble from temp1 where dstring = '10Bills For Expense'"))
        Assert.Equal({"01Sale bills|Apr 24|1360", "01Sale bills|May 24|1364"}, Query("select dstring, dstring1, ddouble from temp1 where dstring = '01Sale bills' order by ddate1"))
    End Sub

    ' By bill, under a culture that writes decimals with a comma: a sale bill with paise keeps its row.
    <Fact>
    Public Sub IncomeAndExpenseDetailByBill_DecimalCommaCulture()
        Execute("update sale set gross = 1360.5 where invno = 'SA1'")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        report.MR_IncomeExpenseDetail_G(con)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"1360.5", "1364"}, Query("select ddouble from temp1 where dstring = '01Sale bills' order by ddate1"))
    End Sub

    ' By bill: two bills of one party paid with equal amounts on one day are both counted.
    <Fact>
    Public Sub IncomeAndExpenseDetailByBill_EqualPaymentsOnOneDay()
        Execute("insert into mjournal (mno, csno, mdate, type, vouchertype, narration) values ('M2', 2, '2024-04-30 00:00:00', '1', 'MJ', 'Loading bill')")
        Execute("insert into mjournaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, postinginaccount, autoinc) values " &
                "('M2', '2024-04-30 00:00:00', '1', 10, 'Dr', 100, 0, 0, 0, -1, 3), ('M2', '2024-04-30 00:00:00', '1', 202, 'Cr', 0, 100, 0, 0, -1, 4)")
        Execute("insert into voucher (mno, csno, mdate, type, mop, narration) values ('V3', 3, '2024-05-10 00:00:00', 1, 'C', 'Bills paid')")
        Execute("insert into adjustvalue (amount, tono, fromno, [type], totype) values (100, 'M1', 'V3', 4, 'MJournal'), (100, 'M2', 'V3', 4, 'MJournal')")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_IncomeExpenseDetail_G(con)
        Assert.Equal({"100", "100"}, Query("select ddouble from temp1 where dstring like '%Expense Paid Against Bill'"))
    End Sub

    ' The date-wise expense statement: one row per expense bill with what is still to pay; a
    ' database that cannot be opened raises.
    <Fact>
    Public Sub DateWiseExpense()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Dim ret As ListDictionary = report.MR_DateWiseExpenseDetail(con)
        Assert.Equal({"Delta Distributors|M1|Apr 24|Paid4|Freight bill|100|0|100"}, Query("select dstring, dstring3, dstring1, dstring2, dstring4, ddouble, ddouble1, pdouble1 from temp1"))
        Assert.Equal(#4/1/2024#, ret("1"))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_DateWiseExpenseDetail(con.Replace("pms17.accdb", "missing.accdb")))
    End Sub

    ' A bill with no payment shows no payment date, mode or number, not those of the paid bill before it.
    <Fact>
    Public Sub DateWiseExpense_UnpaidBillAfterAPaidOneShowsNoPayment()
        Execute("insert into journal (mno, csno, mdate, type, narration) values ('J2', 2, '2024-04-10 00:00:00', 1, 'Repairs')")
        Execute("insert into journaldetail (mno, mdate, type, pcode, acctype, dramount, cramount) values ('J2', '2024-04-10 00:00:00', 'JRL', 31, 'Dr', 60, 0), ('J2', '2024-04-10 00:00:00', 'JRL', 201, 'Cr', 0, 60)")
        Execute("insert into voucher (mno, csno, mdate, type, mop, mopno, narration) values ('V3', 3, '2024-04-12 00:00:00', 1, 'Q', '777', 'Repairs paid')")
        Execute("insert into voucherdetail (mno, mdate, type, pcode, acctype, dramount, cramount) values ('V3', '2024-04-12 00:00:00', 'VHR', 201, 'Dr', 60, 0), ('V3', '2024-04-12 00:00:00', 'VHR', 1, 'Cr', 0, 60)")
        Execute("insert into adjustvalue (amount, tono, fromno, [type], totype) values (60, 'J2', 'V3', 4, 'Journal')")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_DateWiseExpenseDetail(con)
        Assert.Equal({"JRL-J2|12/04/2024|Q|777|0", "M1||||100"}, Query("select dstring3, ddate2, dstring5, dstring6, pdouble1 from temp1 order by ddate1"))
    End Sub

    ' Two bills of one party, each paid in two parts: each bill's first row shows its bill number and credit.
    <Fact>
    Public Sub DateWiseExpense_TwoPaidInPartsBillsOfOneParty()
        Execute("insert into mjournal (mno, csno, mdate, type, vouchertype, narration) values ('M2', 2, '2024-05-01 00:00:00', '1', 'MJ', 'Loading'), ('M3', 3, '2024-05-02 00:00:00', '1', 'MJ', 'Unloading')")
        Execute("insert into mjournaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, postinginaccount, autoinc) values " &
                "('M2', '2024-05-01 00:00:00', '1', 10, 'Dr', 100, 0, 0, 0, -1, 3), ('M2', '2024-05-01 00:00:00', '1', 202, 'Cr', 0, 100, 0, 0, -1, 4), " &
                "('M3', '2024-05-02 00:00:00', '1', 10, 'Dr', 100, 0, 0, 0, -1, 5), ('M3', '2024-05-02 00:00:00', '1', 202, 'Cr', 0, 100, 0, 0, -1, 6)")
        Execute("insert into voucher (mno, csno, mdate, type, mop, mopno, narration) values ('V3', 3, '2024-05-10 00:00:00', 1, 'C', '', 'Part 1'), ('V4', 4, '2024-05-12 00:00:00', 1, 'Q', '55', 'Part 2')")
        Execute("insert into voucherdetail (mno, mdate, type, pcode, acctype, dramount, cramount) values ('V3', '2024-05-10 00:00:00', 'VHR', 202, 'Dr', 90, 0), ('V3', '2024-05-10 00:00:00', 'VHR', 1, 'Cr', 0, 90), " &
                "('V4', '2024-05-12 00:00:00', 'VHR', 202, 'Dr', 110, 0), ('V4', '2024-05-12 00:00:00', 'VHR', 1, 'Cr', 0, 110)")
        Execute("insert into adjustvalue (amount, tono, fromno, [type], totype) values (50, 'M2', 'V3', 4, 'MJournal'), (40, 'M3', 'V3', 4, 'MJournal'), (50, 'M2', 'V4', 4, 'MJournal'), (60, 'M3', 'V4', 4, 'MJournal')")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_DateWiseExpenseDetail(con)
        Assert.Equal({"M1|100|0|100", "M2|100|50|50", "|0|50|0", "M3|100|40|60", "|0|60|0"}, Query("select dstring3, ddouble, ddouble1, pdouble1 from temp1 order by ddate1, ddate2"))
    End Sub

    ' The monthly expense statement: the expense credited to Delta Distributors in April.
    <Fact>
    Public Sub MonthlyExpense()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        Dim ret As ListDictionary = report.MR_MonthlyExpense(con)
        Assert.Equal({"Delta Distributors|Apr 24|Paid244|100|0"}, Query("select dstring, dstring1, dstring2, ddouble, ddouble1 from temp1"))
        Assert.Equal(#4/1/2024#, ret("1"))
        ' A database that cannot be opened is an error to the caller, not an empty statement.
        Assert.ThrowsAny(Of Exception)(Function() report.MR_MonthlyExpense(con.Replace("pms17.accdb", "missing.accdb")))
    End Sub

    ' Under a culture that writes decimals with a comma: the fractional expense and its payment are kept.
    <Fact>
    Public Sub MonthlyExpense_DecimalCommaCulture()
        Execute("update mjournaldetail set cramount = 100.5 where mno = 'M1'")
        Execute("insert into voucher (mno, csno, mdate, type, mop, mopno, narration) values ('V3', 3, '2024-05-12 00:00:00', 1, 'Q', '777', 'Freight paid')")
        Execute("insert into voucherdetail (mno, mdate, type, pcode, acctype, dramount, cramount) values ('V3', '2024-05-12 00:00:00', 'VHR', 202, 'Dr', 60.25, 0)")
        Execute("insert into adjustvalue (amount, tono, fromno, [type], totype) values (60.25, 'M1', 'V3', 4, 'MJournal')")
        DialogAnswers.Dates("01.04.2024", "31.05.2024")
        DialogAnswers.PickGrids()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        report.MR_MonthlyExpense(con)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"Delta Distributors|100.5|60.25"}, Query("select dstring, ddouble, ddouble1 from temp1"))
    End Sub

    ' The dated copy of the monthly statement; a database that cannot be opened raises from both
    ' dated copies.
    <Fact>
    Public Sub MonthlyExpense_DatedCopy()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids()
        report.MR_MonthlyExpense_g20072019(con)
        Assert.Equal({"Delta Distributors|Apr 24|Paid244|100|0"}, Query("select dstring, dstring1, dstring2, ddouble, ddouble1 from temp1"))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_MonthlyExpense_g20072019(con.Replace("pms17.accdb", "missing.accdb")))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_MonthlyExpense_G19072019(con.Replace("pms17.accdb", "missing.accdb")))
    End Sub

    ' On a machine whose numbers use a decimal comma: both dated monthly copies and the date-wise
    ' statement still list an amount with paise.
    <Fact>
    Public Sub ExpenseStatements_DecimalComma()
        Execute("update mjournaldetail set cramount = 100.5 where mno = 'M1' and acctype = 'Cr'")
        Execute("update party set accounttype = 10 where pcode = 202")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim listed As New List(Of String)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            DialogAnswers.Dates("01/04/2024", "31/05/2024")
            DialogAnswers.PickGrids()
            report.MR_MonthlyExpense_g20072019(con)
            listed.AddRange(Query("select ddouble from temp1"))
            DialogAnswers.Dates("01/04/2024", "31/05/2024")
            DialogAnswers.PickGrids()
            report.MR_MonthlyExpense_G19072019(con)
            listed.AddRange(Query("select ddouble from temp1"))
            DialogAnswers.Dates("01/04/2024", "31/05/2024")
            DialogAnswers.PickGrids()
            report.MR_DateWiseExpenseDetail(con)
            listed.AddRange(Query("select ddouble from temp1"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal({"100,5", "100,5", "100,5"}, listed)
    End Sub

    ' Claims by supplier: a claim's lines, its total row with the settlement, the grand total;
    ' the settled / unsettled choices keep only those claims.
    <Fact>
    Public Sub ClaimRegister()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Gamma Pharma", "Delta Distributors"}, grid2:={"ALL"})
        report.SK_ClaimRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"GP/101", "PUR-P1", "24.00"}, Cells(RowOf("Damaged", 7), "PUR INVNO", "PUR SNO", "CLAIM AMT"))
        Assert.Equal({"40.00", "Leaking strips", "40.00", "Credit note"}, Cells(RowOf("Leaking strips", 9), "CLAIM AMT", "CLAIM REMARKS", "SETTLED AMT", "SETTLED REMARKS"))
        Assert.Equal({"TIN-TI1", "80.00", "Short supply"}, Cells(RowOf("Short", 7), "PUR SNO", "CLAIM AMT", "CLAIM REMARKS"))
        Assert.Equal({"120.00", "40.00"}, Cells(RowOf("GRAND TOTAL :", 0), "CLAIM AMT", "SETTLED AMT"))

        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Gamma Pharma", "Delta Distributors"}, grid2:={"SETTLED"})
        report.SK_ClaimRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("40.00", Grid.TextMatrix(RowOf("Leaking strips", 9), ColOf("SETTLED AMT")))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("Short", 7))
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Gamma Pharma", "Delta Distributors"}, grid2:={"UNSETTLED"})
        report.SK_ClaimRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("80.00", Grid.TextMatrix(RowOf("Short", 7), ColOf("CLAIM AMT")))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf("Damaged", 7))
    End Sub

    ' The dated copy (no push): the SETTLED choice lists the settled claim.
    <Fact>
    Public Sub ClaimRegister_DatedCopySettled()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Gamma Pharma", "Delta Distributors"}, grid2:={"SETTLED"})
        report.SK_ClaimRegister_Main_g170318(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"40.00", "Leaking strips", "40.00"}, Cells(RowOf("Leaking strips", 9), "CLAIM AMT", "CLAIM REMARKS", "SETTLED AMT"))
    End Sub

    ' EMI profit: principal and interest of the instalments, interest earned in proportion to
    ' the amount received.
    <Fact>
    Public Sub EmiProfit()
        DialogAnswers.Dates("01/07/2024", "31/07/2024")
        DialogAnswers.PickGrids()
        report.MR_EmiProfit_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"E1", "Iota Finance Client", "Camp Road", "10000.00", "1800.00", "200.00", "150.00"}, Cells(1, "EMINO", "PARTY", "ADDRESS", "LOAN AMT", "P AMOUNT", "INTEREST", "PAID"))
        Assert.Equal("EMI PROFIT REPORT|PMS|5", records(1, 0))
    End Sub

    ' Money receipts by month, Dr and Cr sides, and the grand total.
    <Fact>
    Public Sub MoneyReceiptRegister()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"DATE WISE"}, grid2:={"MONTHLY"})
        report.Sk_MoneyReceiptRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"1000.00", "1000.00"}, Cells(RowOf("APR 24", 0), "DR AMT", "CR AMT"))
        Assert.Equal({"500.00", "500.00"}, Cells(RowOf("MAY 24", 0), "DR AMT", "CR AMT"))
        Assert.Equal({"1500.00", "1500.00"}, Cells(RowOf("GRAND TOTAL :", 0), "DR AMT", "CR AMT"))
        Assert.Equal("MONEY RECEIPT REGISTER|PMS|5", records(1, 0))
    End Sub

    ' Bill-wise, each receipt shows its Dr and Cr lines under its day, with the cheque.
    <Fact>
    Public Sub MoneyReceiptRegister_BillWiseShowsBothSides()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"BILL WISE"}, grid2:={"DAILY"})
        report.Sk_MoneyReceiptRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Dim r2 = RowOf("MRT-R2", 0)
        Assert.Equal("25/05/24", Grid.TextMatrix(r2 - 1, 0))
        Assert.Equal({"State Bank", "500.00", "0.00", "NO-123456,DT-24/05/24,HDFC,Beta Stores"}, Cells(r2, "PARTY / DESCRIPTION", "DR AMT", "CR AMT", "CH/DD DETAIL"))
        Assert.Equal({"Beta Stores", "0.00", "500.00"}, Cells(r2 + 1, "PARTY / DESCRIPTION", "DR AMT", "CR AMT"))
        Assert.Equal({"1500.00", "1500.00"}, Cells(RowOf("GRAND TOTAL :", 0), "DR AMT", "CR AMT"))
    End Sub

    ' A cheque receipt saved without its cheque details, whose lines leave the other side's
    ' amount empty, shows blank details and each line's own amount, not the previous receipt's.
    <Fact>
    Public Sub MoneyReceiptRegister_EmptyChequeFieldsAndAmountsStayEmpty()
        Execute("insert into [money] (mno, csno, mdate, type, mop, narration) values ('R3', 3, '2024-05-28 00:00:00', 1, 'Q', 'Cheque received')")
        Execute("insert into moneydetail (mno, mdate, type, pcode, acctype, dramount, autoinc) values ('R3', '2024-05-28 00:00:00', 'MRT', 11, 'Dr', 300, 5)")
        Execute("insert into moneydetail (mno, mdate, type, pcode, acctype, cramount, autoinc) values ('R3', '2024-05-28 00:00:00', 'MRT', 102, 'Cr', 300, 6)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"BILL WISE"}, grid2:={"DAILY"})
        report.Sk_MoneyReceiptRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Dim r3 = RowOf("MRT-R3", 0)
        Assert.Equal({"300.00", "0.00", "NO-,DT-,,"}, Cells(r3, "DR AMT", "CR AMT", "CH/DD DETAIL"))
        Assert.Equal({"0.00", "300.00"}, Cells(r3 + 1, "DR AMT", "CR AMT"))
        Assert.Equal({"1800.00", "1800.00"}, Cells(RowOf("GRAND TOTAL :", 0), "DR AMT", "CR AMT"))
    End Sub

    ' On a database without a company row the register still asks for the dates and runs.
    <Fact>
    Public Sub MoneyReceiptRegister_WithoutACompanyRow()
        Execute("delete from company")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"DATE WISE"}, grid2:={"MONTHLY"})
        report.Sk_MoneyReceiptRegister_NOV2009_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal({"1500.00", "1500.00"}, Cells(RowOf("GRAND TOTAL :", 0), "DR AMT", "CR AMT"))
    End Sub
End Class
