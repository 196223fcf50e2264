''' <summary>
''' Purchase registers, credit and debit note registers, on the June 2024 rows of
''' tests/seed/15_purchase.sql (the figures are worked out in its header).
''' </summary>
Public Class PurchaseTests
    ''' <summary>
    ''' Shared and read-only, so every test reports on the same June 2024 window; Run passes both
    ''' dates as Date values, while the direct calls to register bodies also pass them as
    ''' month-first strings.
    ''' </summary>
    Private Shared ReadOnly June1 As Date = #6/1/2024#
    Private Shared ReadOnly June30 As Date = #6/30/2024#
    ''' <summary>
    ''' These are instance fields, and xUnit makes a new class instance for each test, so each test
    ''' gets its own Form and Constring from TestDb. The tests that insert or update rows therefore
    ''' change only their own connection's data.
    ''' </summary>
    Private ReadOnly Form As Example.ReportForm = TestDb.NewForm()
    Private ReadOnly Constring As String = TestDb.NewDatabase()

    ''' <summary>Runs a _Main entry as the caller does, for June 2024, with the dialogs' answers queued by answer.</summary>
    Private Function Run(ByVal entry As String, ByVal answer As Action) As Object
        ' A fresh report object for each call, so nothing a register leaves on it carries into the
        ' next Run within the same test.
        Dim report As New PmsRenrevia4
        ' Both dictionaries are set before the entry is called. The failing-database tests set
        ' only retval11 (and the commodity one neither), so the entries reached there get by
        ' without crptdic.
        report.retval11 = New ListDictionary
        report.crptdic = New ListDictionary
        ' A 101 by 31 object array passed through to the entry as its DispRecord argument; it is
        ' never read back here.
        Dim DispRecord(100, 30) As Object
        ' Reset clears the queue before answer() fills it, so the answers of an earlier Run in the
        ' same test cannot be taken by this one.
        DialogAnswers.Reset()
        answer()
        ' Late-bound by name, so one helper serves every _Main entry that shares this argument
        ' order: form, connection string, True, the two dates, 0, the record array and the user
        ' "admin".
        Dim result As Object = CallByName(report, entry, CallType.Method, Form, Constring, True, June1, June30, 0, DispRecord, "admin")
        ' Every queued answer must have been taken. An entry that opens fewer dialogs than the
        ' test queued fails here, and one that opens more must fail inside the entry, so the picks
        ' in each test match its entry's dialogs exactly.
        Assert.Empty(DialogAnswers.Unanswered)
        Return result
    End Function

    ''' <summary>
    ''' Read through Form on each call, so the lookups below always see what the most recent Run
    ''' wrote into the grid.
    ''' </summary>
    Private Function Grid() As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Return Form.MSHFlexGrid1
    End Function

    ''' <summary>The first row whose column col reads text.</summary>
    Private Function RowOf(ByVal text As String, Optional ByVal col As Integer = 0) As Integer
        ' Row 0 holds the headings and is skipped. Cells are trimmed before comparing, so padded
        ' labels still match the exact text given.
        For r = 1 To Grid.Rows - 1
            If Trim(Grid.TextMatrix(r, col)) = text Then Return r
        Next
        ' Fails the test with the missing label in the message; the Return after it only satisfies
        ' the compiler.
        Assert.True(False, "no row " & text & " in column " & col)
        Return -1
    End Function

    ''' <summary>The first column headed heading.</summary>
    Private Function ColOf(ByVal heading As String) As Integer
        ' Headings are matched in row 0 only, left to right, so for a heading that repeats, the
        ' leftmost column wins.
        For c = 0 To Grid.Cols - 1
            If Trim(Grid.TextMatrix(0, c)) = heading Then Return c
        Next
        Assert.True(False, "no column " & heading)
        Return -1
    End Function

    ''' <summary>
    ''' Like RowOf on column 0, but it reports absence instead of failing, for the asserts that a
    ''' row was left out.
    ''' </summary>
    Private Function HasRow(ByVal text As String) As Boolean
        For r = 1 To Grid.Rows - 1
            If Trim(Grid.TextMatrix(r, 0)) = text Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Both lookups fail the test if their label is missing. The row label is searched in column
    ''' col, and the heading always in row 0.
    ''' </summary>
    Private Function Cell(ByVal row As String, ByVal heading As String, Optional ByVal col As Integer = 0) As String
        Return Grid.TextMatrix(RowOf(row, col), ColOf(heading))
    End Function

    ' ---- Purchase register A/C ----

    Private Sub AnswerPurchaseRegisterR(ByVal groups As String(), ByVal value As String, ByVal types As String(), Optional ByVal dayWise As Boolean = False,
                                        Optional ByVal options As String() = Nothing, Optional ByVal taxQty As Boolean = False, Optional ByVal docInfo As Boolean = False)
        ' The first dialog takes the account groups, the REC DATE ordering, the value column (its
        ' text comes back as that column's heading) and the purchase types; its check box turns on
        ' day totals.
        DialogAnswers.PickGrids(grid1:=groups, grid2:={"REC DATE"}, grid3:={value}, grid4:=types, check1:=dayWise)
        ' The second dialog takes the two tax accounts. A lone "-" is picked in the option and
        ' document grids when no option or document info is wanted, so both grids are always
        ' answered and Unanswered stays empty.
        DialogAnswers.PickGrids(grid1:={"Input CGST", "Input SGST"}, grid2:=If(options, {"-"}), grid3:={If(docInfo, "Document Info", "-")}, check1:=taxQty)
    End Sub

    <Fact>
    Public Sub PurchaseRegisterAc_ShowsEachBillAndNoteWithItsNetPurchaseAndTaxPerAccount()
        Run("PurchaseRegisterR_MAIN", Sub() AnswerPurchaseRegisterR({"PURCHASE", "TRANSFERIN"}, "NET PUR", {"CASH PURCHASE", "CREDIT PURCHASE"}))
        ' Named by rate: in this seed the CGST column carries the 5% bills and the SGST column the
        ' 12% ones, as the tax figures below show (47.50 is 5% of 950).
        Dim tax5 As Integer = ColOf("Input CGST"), tax12 As Integer = ColOf("Input SGST")
        ' Total labels sit in column 1 and carry the row count: P1501, P1502, P1503, T1501 and the
        ' two debit notes give 6.
        Dim p1 As Integer = RowOf("PUR-OM/1"), dn2 As Integer = RowOf("DBT-DN/1502"), total As Integer = RowOf("TOTAL : 6", 1)
        ' The heading left of each tax column reads the chosen value, NET PUR, so each tax column
        ' has its taxable amount just before it. P1501: 1000 less 50 discount is 950, and its tax
        ' is 5% of that, 47.50.
        Assert.Equal({"NET PUR", "950.00", "47.50", "1018.00", "50.00", "20.00"}, {Grid.TextMatrix(0, tax5 - 1), Grid.TextMatrix(p1, tax5 - 1), Grid.TextMatrix(p1, tax5), Grid.TextMatrix(p1, ColOf("GROSS")), Grid.TextMatrix(p1, ColOf("DISC")), Grid.TextMatrix(p1, ColOf("FREIGHT/OTHER ADJ"))})
        ' Debit notes count negative. The 12% tax of DN/1502 is on the MRP amount of 280 rather
        ' than its 190: 280 x 12% = 33.60, and -190 - 33.60 = -223.60.
        Assert.Equal({"-190.00", "-33.60", "-223.60"}, {Grid.TextMatrix(dn2, tax12 - 1), Grid.TextMatrix(dn2, tax12), Grid.TextMatrix(dn2, ColOf("GROSS"))})
        ' On 5%: 950 + 200 + 200 - 100 = 1250, and 47.50 + 10 - 5 = 52.50. On 12%: 1000 - 190 =
        ' 810, and 168 - 33.60 = 134.40. GROSS: 1018 + 1168 + 200 + 210 - 105 - 223.60 = 2267.40.
        Assert.Equal({"1250.00", "52.50", "810.00", "134.40", "2267.40"}, {Grid.TextMatrix(total, tax5 - 1), Grid.TextMatrix(total, tax5), Grid.TextMatrix(total, tax12 - 1), Grid.TextMatrix(total, tax12), Grid.TextMatrix(total, ColOf("GROSS"))})
    End Sub

    ' The tax of a line, as the register asks for it, on a database that cannot be opened: it raises instead of
    ' returning no tax; so do the register's entries, instead of never ending, and its body, instead of an empty register.
    <Fact>
    Public Sub PurchaseRegisterAc_LineTaxOnADatabaseThatCannotOpen_Raises()
        ' Only the file name in the connection string changes, so the provider and other settings
        ' stay as they were while the database file is absent.
        Dim missing As String = Constring.Replace("pms17.accdb", "missing.accdb")
        ' The tax of one line is asked for directly, with the missing database as its last
        ' argument.
        Assert.Throws(Of InvalidOperationException)(Function() New PmsRenrevia4().PmsTaxCal(100, 150, 5, 0, 0, "GST12", 0, 23, 0, 0, 0, 0, 0, missing))
        Dim report As New PmsRenrevia4
        ' crptdic is left unset here; raising does not depend on it.
        report.retval11 = New ListDictionary
        Dim DispRecord(100, 30) As Object
        DialogAnswers.Reset()
        ' The dialogs are queued exactly as in the passing test, so the only difference is the
        ' database that cannot be opened.
        AnswerPurchaseRegisterR({"PURCHASE", "TRANSFERIN"}, "NET PUR", {"CASH PURCHASE", "CREDIT PURCHASE"})
        ' Both entries and the body are each expected to raise InvalidOperationException rather
        ' than end with an empty grid.
        Assert.Throws(Of InvalidOperationException)(Function() report.PurchaseRegisterR_MAIN(Form, missing, True, June1, June30, 0, DispRecord, "admin"))
        Assert.Throws(Of InvalidOperationException)(Function() report.PurchaseRegisterR_MAIN_Org(Form, missing, True, June1, June30, 0, DispRecord, "admin"))
        ' The register body is called with its dates as month-first strings and as Date values,
        ' and "1,2" and "23,24" given as comma-separated lists.
        Assert.Throws(Of InvalidOperationException)(Sub() report.PurchaseRegisterR(Form, missing, "06/01/2024", "06/30/2024", June1, June30, 3, "sdate", 2, "1,2", False, June1, "23,24", 0, False, False, "", Nothing, "admin", False))
    End Sub

    <Fact>
    Public Sub PurchaseRegisterAc_OnAmountFollowsTheMrpPlan_AndZeroRatedLinesCanBeLeftOut()
        ' ON AMT asks for the amount each tax is levied on; taxQty puts a QTY column between that
        ' amount and its tax.
        Run("PurchaseRegisterR_MAIN", Sub() AnswerPurchaseRegisterR({"PURCHASE"}, "ON AMT", {"CASH PURCHASE", "CREDIT PURCHASE"}, options:={"WITHOUT ZERO RATED TAX"}, taxQty:=True))
        Dim tax5 As Integer = ColOf("Input CGST"), tax12 As Integer = ColOf("Input SGST")
        ' Only five rows this time: the transfer-in group is not picked.
        Dim p2 As Integer = RowOf("PUR-SG/4"), total As Integer = RowOf("TOTAL : 5", 1)
        ' 5 x MRP 280 = 1400 is the amount the 12% is on; the column before the tax is the quantity.
        Assert.Equal({"ON AMT", "QTY", "1400.00", "5.00", "168.00"}, {Grid.TextMatrix(0, tax12 - 2), Grid.TextMatrix(0, tax12 - 1), Grid.TextMatrix(p2, tax12 - 2), Grid.TextMatrix(p2, tax12 - 1), Grid.TextMatrix(p2, tax12)})
        ' Without the zero-rated P1503 (200) and the transfer-in: 950 - 100 (debit note) on 5%;
        ' on 12%: 1400 less the debit note's 280 (MRP x 1).
        Assert.Equal("0.00", Grid.TextMatrix(RowOf("PUR-OM/2"), tax5 - 2))
        ' Both totals are read from the ON AMT column, which is two left of each tax column
        ' because of the quantity column.
        Assert.Equal({"850.00", "1120.00"}, {Grid.TextMatrix(total, tax5 - 2), Grid.TextMatrix(total, tax12 - 2)})
    End Sub

    <Fact>
    Public Sub PurchaseRegisterAc_KeepsTheChosenPurchaseTypes_AddsDayTotals_AndDocumentDetails()
        ' Only the credit purchase type is kept. Document info adds the CHALLANNO column, and
        ' day-wise adds a day-total row straight after the day's bills.
        Run("PurchaseRegisterR_MAIN", Sub() AnswerPurchaseRegisterR({"PURCHASE"}, "PUR VAL", {"CREDIT PURCHASE"}, dayWise:=True, docInfo:=True))
        Dim tax12 As Integer = ColOf("Input SGST")
        Dim p2 As Integer = RowOf("PUR-SG/4")
        ' With PUR VAL chosen, the column before the 12% tax holds P1502's purchase value of 1000.
        Assert.Equal({"CH-8", "1000.00"}, {Grid.TextMatrix(p2, ColOf("CHALLANNO")), Grid.TextMatrix(p2, tax12 - 1)})
        Assert.Equal("DAY TOTAL : 1", Grid.TextMatrix(p2 + 1, 1))
        ' The day total of P1502 alone: 1000 + 168 = 1168.
        Assert.Equal("1168.00", Grid.TextMatrix(p2 + 1, ColOf("GROSS")))
        ' Only the credit purchase and the two debit notes; no cash purchases.
        Assert.False(HasRow("PUR-OM/1"))
        ' The label is its own proof: RowOf already fails if no "TOTAL : 3" row exists.
        Assert.Equal("TOTAL : 3", Grid.TextMatrix(RowOf("TOTAL : 3", 1), 1))
    End Sub

    <Fact>
    Public Sub PurchaseRegisterAcOrg_GivesTheSameRegisterThroughTheEarlierEntry()
        ' The _Org entry takes a shorter second dialog, with no document grid and no check box;
        ' queueing those answers would leave them unanswered and fail Run.
        Run("PurchaseRegisterR_MAIN_Org", Sub()
                                              DialogAnswers.PickGrids(grid1:={"PURCHASE", "TRANSFERIN"}, grid2:={"REC DATE"}, grid3:={"NET PUR"}, grid4:={"CASH PURCHASE", "CREDIT PURCHASE"})
                                              DialogAnswers.PickGrids(grid1:={"Input CGST", "Input SGST"}, grid2:={"-"})
                                          End Sub)
        Dim total As Integer = RowOf("TOTAL : 6", 1)
        ' The same tax and gross totals as the other entry gives on the same picks.
        Assert.Equal({"52.50", "134.40", "2267.40"}, {Grid.TextMatrix(total, ColOf("Input CGST")), Grid.TextMatrix(total, ColOf("Input SGST")), Grid.TextMatrix(total, ColOf("GROSS"))})
    End Sub

    ' ---- Other purchase registers ----

    <Fact>
    Public Sub PurchaseRegisterAccount_SplitsEachBillOverPurchaseAndTaxAccounts()
        ' This register opens a single dialog, with groups and ordering only.
        Run("PurchaseRegisterAccount_MAIN", Sub() DialogAnswers.PickGrids(grid1:={"PURCHASE", "TRANSFERIN"}, grid2:={"REC DATE"}))
        Dim p1 As Integer = RowOf("PUR-OM/1")
        ' P1501's line is split into its purchase account (950) and its tax account (47.50).
        Assert.Equal({"950.00", "47.50", "1018.00"}, {Grid.TextMatrix(p1, ColOf("Purchase A/c")), Grid.TextMatrix(p1, ColOf("Input CGST")), Grid.TextMatrix(p1, ColOf("GROSS"))})
        Assert.Equal({"200.00", "10.00"}, {Cell("TIN-BR/9", "Purchase A/c"), Cell("TIN-BR/9", "Input CGST")})
        ' The four bills' purchase accounts: 950 + 1000 + 200 + 200 = 2350.
        Assert.Equal("2350.00", Grid.TextMatrix(RowOf("TOTAL : 4", 1), ColOf("Purchase A/c")))
    End Sub

    <Fact>
    Public Sub PurchaseRegisterSupplierWise_SumsEachSuppliersBillsPerTaxAccount_FromTheGivenGross()
        ' text1 is the minimum gross; 0 keeps every supplier.
        Run("PurchaseRegisterParty", Sub() DialogAnswers.PickGrids(grid1:={"Rec Date"}, grid2:={"Net Purchase"}, grid3:={"Input CGST", "Input SGST"}, text1:="0"))
        Dim cgst As Integer = ColOf("Input CGST"), sgst As Integer = ColOf("Input SGST")
        Dim omega As Integer = RowOf("Omega Suppliers, Pune"), sigma As Integer = RowOf("Sigma Agencies, Satara")
        ' Omega: purchases 1000 + 200 = 1200, less 50 discount gives 1150 on which the 47.50
        ' stands, and gross 1018 + 200 = 1218.
        Assert.Equal({"1200.00", "50.00", "1150.00", "47.50", "1218.00"}, {Grid.TextMatrix(omega, ColOf("Purchase")), Grid.TextMatrix(omega, ColOf("Disc")), Grid.TextMatrix(omega, cgst - 1), Grid.TextMatrix(omega, cgst), Grid.TextMatrix(omega, ColOf("Gross Amt"))})
        ' Sigma's 12% is on the MRP amount of 1400, giving 168.
        Assert.Equal({"1400.00", "168.00"}, {Grid.TextMatrix(sigma, sgst - 1), Grid.TextMatrix(sigma, sgst)})
        ' "Having gross greater and equal to" 1200 keeps Omega (1218) and drops Sigma (1168).
        Run("PurchaseRegisterParty", Sub() DialogAnswers.PickGrids(grid1:={"Rec Date"}, grid2:={"Net Purchase"}, grid3:={"Input CGST", "Input SGST"}, text1:="1200"))
        Assert.Equal("1218.00", Grid.TextMatrix(RowOf("Omega Suppliers, Pune"), ColOf("Gross Amt")))
        Assert.False(HasRow("Sigma Agencies, Satara"))
        ' The register body of the tax accounts' form keeps the paise in Tax(T): Omega's 47.50.
        Dim report As New PmsRenrevia4
        ' The body is called directly. "23,24" are the account codes that plan SURX posts to Input
        ' CGST and Input SGST.
        report.PurchaseRegisterPartysub_g(Form, Constring, "06/01/2024", "06/30/2024", June1, June30, 0, "sdate", 2, "23,24", "admin")
        ' 1150 + 47.50 = 1197.50.
        Assert.Equal({"47.50", "1197.50"}, {Cell("Omega Suppliers, Pune", "Tax(T)"), Cell("Omega Suppliers, Pune", "On Amt+Tax")})
    End Sub

    ' On a database that cannot be opened the supplier-wise register raises, from its entry and from the
    ' register body, instead of returning an empty register or spinning over its unopened queries.
    <Fact>
    Public Sub PurchaseRegisterSupplierWise_DatabaseThatCannotOpen_Raises()
        Dim missing As String = Constring.Replace("pms17.accdb", "missing.accdb")
        Dim report As New PmsRenrevia4
        report.retval11 = New ListDictionary
        Dim DispRecord(100, 30) As Object
        DialogAnswers.Reset()
        ' Two grid answers and a threshold, as in the passing run minus the tax account grid;
        ' after the entry raises, the queue is not checked.
        DialogAnswers.PickGrids(grid1:={"Rec Date"}, grid2:={"Net Purchase"}, text1:="0")
        Assert.Throws(Of InvalidOperationException)(Function() report.PurchaseRegisterParty(Form, missing, True, June1, June30, 0, DispRecord, "admin"))
        ' The body raises too, when called without the entry.
        Assert.Throws(Of InvalidOperationException)(Sub() report.PurchaseRegisterPartysub(Form, missing, "06/01/2024", "06/30/2024", June1, June30, 0, "sdate", 2, "23,24", "admin"))
    End Sub

    ' Under a culture that writes decimals with a comma, Omega's CGST (47.50) keeps its paise.
    <Fact>
    Public Sub PurchaseRegisterSupplierWise_DecimalCommaCulture()
        ' The culture is switched only around Run, so the grid is built with comma decimals; the
        ' asserts then compare its stored text.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Run("PurchaseRegisterParty", Sub() DialogAnswers.PickGrids(grid1:={"Rec Date"}, grid2:={"Net Purchase"}, grid3:={"Input CGST", "Input SGST"}, text1:="0"))
        ' Set back before the lookups, so only the register ran under the comma culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        ' The GST columns follow the product codes.
        Dim cgst As Integer = ColOf("Product Code") + 1
        ' The supplier row and the "TOTAL : 2" row both carry 47,50, so the total did not lose the
        ' paise either.
        Assert.Equal({"47,50", "47,50"}, {Grid.TextMatrix(RowOf("Omega Suppliers, Pune"), cgst), Grid.TextMatrix(RowOf("TOTAL : 2"), cgst)})
    End Sub

    ' Plan SURX: 10% to Input CGST, a 5% deduction (taxsur 3) to Input SGST, then 10% of the tax so far
    ' (taxsur 2) to Purchase Cess: 1.00 on each of Zeta's two lines of 10 x 10, the second as the first.
    Private Sub AddZetaBillOnPlanSurx()
        Dim cn As New ADODB.Connection
        ' A separate connection on the same database; it is closed before the register opens its
        ' own.
        cn.Open(Constring)
        ' 1521 is the tax account the plan's third step posts to, and 1531 the supplier whose bill
        ' is added.
        cn.Execute("insert into party (pcode, pname, accounttype, city, dropening, cropening, status) values (1521, 'Purchase Cess', 20, 'Pune', 0, 0, 'A'), (1531, 'Zeta Traders', 2, 'Pune', 0, 0, 'A')")
        ' Three steps of one plan, ordered by orderby 1 to 3 and told apart by taxsur, as the
        ' comment above describes.
        cn.Execute("insert into taxplan (taxname, account, [percent], orderby, afterbefore, calculateon, taxonrate, taxonfree, lessperonamt, reimbursable, taxsur) values " &
                   "('SURX', 23, 10, '1', 1, 2, 1, 0, 0, 0, 1), ('SURX', 24, 5, '2', 1, 2, 1, 0, 0, 0, 3), ('SURX', 1521, 10, '3', 1, 1, 1, 0, 0, 0, 2)")
        ' A purchase of type PUR dated inside the June window, so the registers that run
        ' afterwards pick it up.
        cn.Execute("insert into purchase (sno, sdate, pcode, invno, invdate, total, cashdiscountamount, frieght, otheradj, roundedoff, exciseamt, gross, type) values ('Z1', '2024-06-20 00:00:00', 1531, 'ZT/1', '2024-06-20 00:00:00', 200, 0, 0, 0, 0, 0, 202, 'PUR')")
        ' Two identical lines on plan SURX, each 10 x 10 = 100, so any difference between their
        ' taxes would come from state kept between lines.
        cn.Execute("insert into purchasedetail (sno, productpos, pno1, qtybilled, qtyfree, purchaserate, mrp, orgmrp, actualrate, total, discountper, discountamount, taxper, excise, excisecstamt, cstsuffered) values " &
                   "('Z1', 1, 1, 10, 0, 10, 15, 0, 0, 100, 0, 0, 'SURX', 0, 0, 0), ('Z1', 2, 2, 10, 0, 10, 15, 0, 0, 100, 0, 0, 'SURX', 0, 0, 0)")
        cn.Close()
    End Sub

    <Fact>
    Public Sub PurchaseRegisterSupplierWise_EachLineStartsItsPlanAfresh()
        AddZetaBillOnPlanSurx()
        Run("PurchaseRegisterParty", Sub() DialogAnswers.PickGrids(grid1:={"Rec Date"}, grid2:={"Net Purchase"}, grid3:={"Purchase Cess"}, text1:="0"))
        ' 2.00 is 1.00 from each identical line; a second line that carried on from the first
        ' line's running tax would give more than that.
        Assert.Equal("2.00", Cell("Zeta Traders, Pune", "Purchase Cess"))
    End Sub

    ' Sigma's bill under a receipt number and a tax plan named with an apostrophe still gets its 168.00 of
    ' Input SGST (the line and plan queries failed on the quote and the register spun over them).
    <Fact>
    Public Sub PurchaseRegisterSupplierWise_ApostropheInReceiptNoAndPlanName()
        Dim cn As New ADODB.Connection
        cn.Open(Constring)
        ' The doubled quote is how SQL writes one apostrophe inside a literal, so the stored plan
        ' name contains a real quote.
        cn.Execute("update taxplan set taxname = 'PUR12 MRP''s' where taxname = 'PUR12M'")
        ' The line's plan and receipt number are renamed in the same statement, so the line still
        ' names an existing plan.
        cn.Execute("update purchasedetail set taxper = 'PUR12 MRP''s', sno = 'P''1502' where sno = 'P1502'")
        ' The bill's number changes with its lines', so the two still join.
        cn.Execute("update purchase set sno = 'P''1502' where sno = 'P1502'")
        cn.Close()
        Run("PurchaseRegisterParty", Sub() DialogAnswers.PickGrids(grid1:={"Rec Date"}, grid2:={"Net Purchase"}, grid3:={"Input CGST", "Input SGST"}, text1:="0"))
        Assert.Equal("168.00", Cell("Sigma Agencies, Satara", "Input SGST"))
    End Sub

    <Fact>
    Public Sub PurchaseRegisterSupplierDetail_EachLineStartsItsPlanAfresh()
        AddZetaBillOnPlanSurx()
        ' The third dialog picks the supplier by name.
        Run("PurchaseRegisterSingleCompany_Main", Sub() DialogAnswers.PickGrids(grid1:={"Purchase"}, grid2:={"REC DATE"}, grid3:={"Zeta Traders"}))
        ' The bill row is labelled by type prefix and invoice number: PUR-ZT/1.
        Assert.Equal("2.00", Cell("PUR-ZT/1", "Purchase Cess"))
    End Sub

    <Fact>
    Public Sub PurchaseRegisterSupplierDetail_ListsEachSuppliersBillsWithASupplierTotal()
        ' GRAND TOTAL : 4 counts Omega's three bills and Sigma's one.
        Run("PurchaseRegisterSingleCompany_Main", Sub() DialogAnswers.PickGrids(grid1:={"Purchase", "Transferin"}, grid2:={"REC DATE"}, grid3:={"Omega Suppliers", "Sigma Agencies"}))
        Dim cgst As Integer = ColOf("Input CGST"), sgst As Integer = ColOf("Input SGST")
        ' Omega's supplier total comes first, so the first "TOTAL : 3" in column 1 is his.
        Dim omegaTotal As Integer = RowOf("TOTAL : 3", 1), total As Integer = RowOf("GRAND TOTAL : 4", 1)
        Assert.Equal({"950.00", "47.50"}, {Grid.TextMatrix(RowOf("PUR-OM/1"), cgst - 1), Grid.TextMatrix(RowOf("PUR-OM/1"), cgst)})
        ' Omega: purchases 1000 + 200 and the transfer-in 200 (STOCK TRS); 5% tax 47.50 + 10.
        Assert.Equal({"200.00", "1200.00", "1350.00", "57.50"}, {Grid.TextMatrix(omegaTotal, ColOf("STOCK TRS")), Grid.TextMatrix(omegaTotal, ColOf("PURCHASE")), Grid.TextMatrix(omegaTotal, cgst - 1), Grid.TextMatrix(omegaTotal, cgst)})
        ' 1018 + 200 + 210 + 1168 = 2596.
        Assert.Equal({"1400.00", "168.00", "2596.00"}, {Grid.TextMatrix(total, sgst - 1), Grid.TextMatrix(total, sgst), Grid.TextMatrix(total, ColOf("GROSS"))})
    End Sub

    ' A bill line whose discount is keyed as an amount only (no percent) is taxed after that amount.
    <Fact>
    Public Sub PurchaseRegisterSupplierDetail_FixedLineDiscount()
        Dim cn As New ADODB.Connection
        cn.Open(Constring)
        ' Only the percent is cleared, so the line's 50 stays as an amount discount; the expected
        ' 950 and 47.50 match the percent case.
        cn.Execute("update purchasedetail set discountper = 0 where sno = 'P1501'")
        cn.Close()
        Run("PurchaseRegisterSingleCompany_Main", Sub() DialogAnswers.PickGrids(grid1:={"Purchase"}, grid2:={"REC DATE"}, grid3:={"Omega Suppliers"}))
        Dim cgst As Integer = ColOf("Input CGST")
        Assert.Equal({"950.00", "47.50"}, {Grid.TextMatrix(RowOf("PUR-OM/1"), cgst - 1), Grid.TextMatrix(RowOf("PUR-OM/1"), cgst)})
    End Sub

    <Fact>
    Public Sub SupplierWiseCommodityRegister_TotalsEachSuppliersCommodityAndItsTax()
        ' Suppliers in the first dialog grid, purchase groups in the second.
        Run("RG_SupplierWiseCommodityRegister_Main", Sub() DialogAnswers.PickGrids(grid1:={"Omega Suppliers", "Sigma Agencies"}, grid2:={"PURCHASE", "TRANSFERIN"}))
        Dim cgst As Integer = ColOf("Input CGST")
        ' The row keyed 3004 in column 0 holds Omega's commodity.
        Dim omega As Integer = RowOf("3004")
        ' Omega: P1501 1000 - 50, P1503 200 (0%), T1501 200: tax 47.50 + 10.
        Assert.Equal({"16", "1400.00", "1350.00", "1350.00", "57.50"}, {Grid.TextMatrix(omega, 1), Grid.TextMatrix(omega, 4), Grid.TextMatrix(omega, 6), Grid.TextMatrix(omega, cgst - 2), Grid.TextMatrix(omega, cgst)})
        ' Net: Omega 1350 + Sigma 1000 = 2350; tax: 57.50 + 168 = 225.50.
        Assert.Equal({"2350.00", "225.50"}, {Cell("G.Total", "NET AMT"), Cell("G.Total", "TAX(T)")})
    End Sub

    ' A purchase line with no tax plan (P1503) adds no tax, instead of taking the plan of the line before.
    <Fact>
    Public Sub SupplierWiseCommodityRegister_LineWithoutTaxPlan()
        Dim cn As New ADODB.Connection
        cn.Open(Constring)
        ' NULL rather than an empty plan name, so the line has no plan at all.
        cn.Execute("update purchasedetail set taxper = NULL where sno = 'P1503'")
        cn.Close()
        Run("RG_SupplierWiseCommodityRegister_Main", Sub() DialogAnswers.PickGrids(grid1:={"Omega Suppliers"}, grid2:={"PURCHASE", "TRANSFERIN"}))
        Dim cgst As Integer = ColOf("Input CGST")
        ' The taxable amount under the 5% column drops by P1503's 200 to 1150, while the tax stays
        ' 57.50, since P1503 carried 0% anyway.
        Assert.Equal({"1150.00", "57.50"}, {Grid.TextMatrix(RowOf("3004"), cgst - 2), Grid.TextMatrix(RowOf("3004"), cgst)})
    End Sub

    ' On a database that cannot be opened the register body raises instead of a register of zeros.
    <Fact>
    Public Sub SupplierWiseCommodityRegister_DatabaseThatCannotOpen_Raises()
        Dim missing As String = Constring.Replace("pms17.accdb", "missing.accdb")
        Dim report As New PmsRenrevia4
        ' ThrowsAny accepts any exception type here, unlike the InvalidOperationException the
        ' other failing-database tests demand.
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_SupplierWiseCommodityRegister(Form, missing, "06/01/2024", "06/30/2024", June1, June30, "1501,1502", 3, "admin"))
    End Sub

    <Fact>
    Public Sub PurchaseRegisterMonthly_DayWiseRowsCarryEachAccountsTax_AndDebitNotesCountNegative()
        Run("Sk_PurchaseRegister_NOV2009_Main", Sub() DialogAnswers.PickGrids(grid1:={"PURCHASE", "TRANSFERIN", "INCLUDE DEBIT NOTE"}, grid2:={"DATE WISE"}, grid3:={"DAILY"}, grid4:={"NET AMT"}))
        Dim d5 As Integer = RowOf("05/06/24")
        ' The dates are day-first. On 5 June: P1501 and P1502, 1000 + 1000 = 2000 total, with
        ' gross 1018 + 1168 = 2186.
        Assert.Equal({"2000.00", "47.50", "168.00", "2186.00"}, {Grid.TextMatrix(d5, ColOf("TOTAL")), Grid.TextMatrix(d5, ColOf("Input CGST")), Grid.TextMatrix(d5, ColOf("Input SGST")), Grid.TextMatrix(d5, ColOf("GROSS"))})
        ' DN/1501 on 25 June: tax -5, and gross -(100 + 5) = -105.
        Assert.Equal({"-5.00", "-105.00"}, {Grid.TextMatrix(RowOf("25/06/24"), ColOf("Input CGST")), Grid.TextMatrix(RowOf("25/06/24"), ColOf("GROSS"))})
        Dim total As Integer = RowOf("GRAND TOTAL :")
        ' 950 + 1000 + 200 + 200 - 100 - 190 = 2060, and the tax totals match the register above.
        Assert.Equal({"2060.00", "52.50", "134.40"}, {Grid.TextMatrix(total, ColOf("NET AMT(T)")), Grid.TextMatrix(total, ColOf("Input CGST")), Grid.TextMatrix(total, ColOf("Input SGST"))})
    End Sub

    <Fact>
    Public Sub PurchaseRegisterMonthly_PartySummaryKeepsTheChosenSuppliers_AndPurchaseReturnsCountNegative()
        Run("Sk_PurchaseRegister_NOV2009_Main", Sub()
                                                    DialogAnswers.PickGrids(grid1:={"PURCHASE", "INCLUDE PURCHASE RETURN"}, grid2:={"PARTY WISE"}, grid3:={"MONTHLY"}, grid4:={"PUR AMT"})
                                                    DialogAnswers.PickGrids(grid1:={"Registered"}, grid2:={"SUMMARY"})
                                                    DialogAnswers.PickGrids(grid1:={"Omega Suppliers"})
                                                End Sub)
        ' Omega: P1501 10 x 100 and P1503 4 x 50, less the return of 1 x 100 (tax 5) against P1501.
        Assert.Equal({"Pune", "TIN1501", "1200.00", "1100.00", "42.50"}, {Grid.TextMatrix(RowOf("Omega Suppliers"), 1), Grid.TextMatrix(RowOf("Omega Suppliers"), 2), Cell("Omega Suppliers", "TOTAL"), Cell("Omega Suppliers", "PUR AMT(T)"), Cell("Omega Suppliers", "Input CGST")})
        Assert.False(HasRow("Sigma Agencies"))
    End Sub

    ' GROUP BY DATE/MONTH: one summary row a supplier and day (days first), or a supplier and month.
    <Fact>
    Public Sub PurchaseRegisterMonthly_PartySummaryGroupedByDateGivesARowASupplierAndDayOrMonth()
        ' Two full Runs in one test; Run resets the queue, and the second report overwrites the
        ' grid.
        For Each period As String In {"DAILY", "MONTHLY"}
            Run("Sk_PurchaseRegister_NOV2009_Main", Sub()
                                                        DialogAnswers.PickGrids(grid1:={"PURCHASE"}, grid2:={"PARTY WISE"}, grid3:={period}, grid4:={"PUR AMT"})
                                                        DialogAnswers.PickGrids(grid1:={"Registered", "UnRegistered"}, grid2:={"SUMMARY"})
                                                        DialogAnswers.PickGrids(check1:=True)
                                                    End Sub)
            ' Blank column-0 cells are dropped before joining, so only labelled rows are compared,
            ' in grid order.
            Assert.Equal(If(period = "DAILY", "Omega Suppliers / 05/06/24|Sigma Agencies / 05/06/24|Omega Suppliers / 18/06/24", "Omega Suppliers / JUN 24|Sigma Agencies / JUN 24") & "|GRAND TOTAL :",
                         String.Join("|", Enumerable.Range(1, Grid.Rows - 1).Select(Function(r) Trim(Grid.TextMatrix(r, 0))).Where(Function(t) t <> "")))
        Next
        ' Checked after the loop, so this reads the MONTHLY grid left by the last Run.
        Assert.Equal("1200.00", Cell("Omega Suppliers / JUN 24", "TOTAL"))
    End Sub

    ' ---- Credit note registers ----

    <Fact>
    Public Sub CreditNoteRegister_ListsEachCustomersNotesWithAPartyTotal()
        Run("CreditNoteRegister_Main", Sub()
                                           ' The second grid is left unanswered; only the three
                                           ' grids given are taken.
                                           DialogAnswers.PickGrids(grid1:={"All Credit Note"}, grid3:={"-"}, grid4:={"NET SALE"})
                                           DialogAnswers.PickGrids(grid1:={"CN/", "XN/"})
                                       End Sub)
        ' Column 3 carries the chosen value heading. 200 + 10 = 210.
        Assert.Equal({"NET SALE", "200.00", "10.00", "210.00"}, {Grid.TextMatrix(0, 3), Cell("CDT-CN/1", "NET SALE"), Cell("CDT-CN/1", "TAX"), Cell("CDT-CN/1", "GROSS")})
        ' The first PARTY TOTAL row is Kappa's.
        Dim kappaTotal As Integer = RowOf("PARTY TOTAL :", 0)
        ' 200 + 135 = 335, with tax 10 because XN/3 carries none.
        Assert.Equal({"335.00", "10.00"}, {Grid.TextMatrix(kappaTotal, 3), Grid.TextMatrix(kappaTotal, 4)})
        ' 210 + (135 + 0) + (100 + 5) = 450.
        Assert.Equal("450.00", Cell("GRAND TOTAL : 3", "GROSS"))
    End Sub

    <Fact>
    Public Sub CreditNoteRegister_AdjustedNotes_TaxedNotesAndSeriesNarrowTheList_AndSalesReturnsAreAdded()
        Run("CreditNoteRegister_Main", Sub()
                                           DialogAnswers.PickGrids(grid1:={"Unadjusted Credit Note"}, grid3:={"Incl. Return(Sales)", "Transacted Tax Only"}, grid4:={"SALE AMT"})
                                           DialogAnswers.PickGrids(grid1:={"CN/"})
                                       End Sub)
        ' Unadjusted and taxed: CN/2 only (CN/1 is adjusted, XN/3 carries no tax and is of another
        ' series); returns carry no tax, so "transacted tax only" leaves them out too.
        Assert.Equal("GRAND TOTAL : 1", Grid.TextMatrix(RowOf("GRAND TOTAL : 1"), 0))
        ' CN/2's amount, read from the SALE AMT column that the pick produced.
        Assert.Equal("100.00", Cell("CDT-CN/2", "SALE AMT"))
        Run("CreditNoteRegister_Main", Sub()
                                           DialogAnswers.PickGrids(grid1:={"Adjust Credit Note"}, grid3:={"Incl. Return(Sales)"}, grid4:={"SALE AMT"})
                                           DialogAnswers.PickGrids(grid1:={"CN/", "XN/"})
                                       End Sub)
        ' The adjusted note and the added sales return, labelled SRT-S1501.
        Assert.Equal({"200.00", "80.00"}, {Cell("CDT-CN/1", "SALE AMT"), Cell("SRT-S1501", "SALE AMT")})
        ' CN/1 and the return; XN/3 is not adjusted, so it is left out.
        Assert.Equal("GRAND TOTAL : 2", Grid.TextMatrix(RowOf("GRAND TOTAL : 2"), 0))
    End Sub

    <Fact>
    Public Sub CreditNoteRegisterBillWise_DateWiseRowsSumTheDaysNotes()
        Run("Sk_CreditNoteRegister_NOV2009_Main", Sub()
                                                      DialogAnswers.PickGrids(grid1:={"DATE WISE"}, grid2:={"DAILY"}, grid3:={"NET AMT"}, grid4:={"-"})
                                                      DialogAnswers.PickGrids(grid1:={"-"}, grid2:={"-"})
                                                  End Sub)
        ' Two notes on 15 June: 300 + 15 = 315.
        Assert.Equal({"2", "300.00", "15.00", "315.00"}, {Cell("15/06/2024", "NOTES"), Cell("15/06/2024", "NET AMT"), Cell("15/06/2024", "TAX"), Cell("15/06/2024", "NET AMT + TAX")})
        ' XN/3 alone on 20 June.
        Assert.Equal("135.00", Cell("20/06/2024", "NET AMT"))
    End Sub

    <Fact>
    Public Sub CreditNoteRegisterPartyWise_PostedRegisteredAndMonthlyChoicesApply()
        Run("Sk_CreditNoteRegister_NOV2009_Main", Sub()
                                                      ' Party-wise, month totals on sale amount, with
                                                      ' transfer-out returns.
                                                      DialogAnswers.PickGrids(grid1:={"PARTY WISE"}, grid2:={"MONTHLY"}, grid3:={"SALE AMT"}, grid4:={"INCLUDE TOUT RETURN"})
                                                      DialogAnswers.PickGrids(grid1:={"UNREGISTERED"}, grid2:={"SUMMARY"}, grid3:={"UNPOSTED"}, grid4:={"-"})
                                                      DialogAnswers.PickGrids(grid1:={"Lambda Chemists"})
                                                  End Sub)
        ' Lambda: the unposted CN/2 (100) and the transfer-out return TO1501 (60).
        Assert.Equal({"Wai", "160.00", "5.00"}, {Cell("Lambda Chemists", "CITY"), Cell("Lambda Chemists", "SALE AMT"), Cell("Lambda Chemists", "TAX")})
        ' Kappa is left out by the UNREGISTERED pick and the single chosen party.
        Assert.False(HasRow("Kappa Medicals"))
    End Sub

    <Fact>
    Public Sub PartyCreditRegister_SumsEachPartysNotesAndReturns_AboveTheGivenValue()
        Run("Sk_PartyCreditRegister_NOV2009_Main", Sub()
                                                       ' A threshold of 0 keeps both parties.
                                                       DialogAnswers.PickGrids(grid1:={"REGISTER", "UNREGISTER"}, grid2:={"INCLUDING SALES RETURN"}, grid3:={"MONTHLY"}, grid4:={"NET AMT"}, text1:="0")
                                                       DialogAnswers.PickGrids(grid1:={"Kappa Medicals", "Lambda Chemists"}, grid2:={"SUMMARY"})
                                                   End Sub)
        ' Kappa: CN/1 200 + XN/3 135 + sales return 80; Lambda: CN/2 100 (no transfer-out return).
        Assert.Equal({"415.00", "100.00"}, {Cell("Kappa Medicals", "NET AMT"), Cell("Lambda Chemists", "NET AMT")})
        Run("Sk_PartyCreditRegister_NOV2009_Main", Sub()
                                                       DialogAnswers.PickGrids(grid1:={"REGISTER", "UNREGISTER"}, grid2:={"INCLUDING SALES RETURN"}, grid3:={"MONTHLY"}, grid4:={"NET AMT"}, text1:="200")
                                                       DialogAnswers.PickGrids(grid1:={"Kappa Medicals", "Lambda Chemists"}, grid2:={"DETAIL"})
                                                   End Sub)
        ' DETAIL gives a month row; Kappa's 415 passes the threshold of 200.
        Assert.Equal("415.00", Cell("Jun 2024", "NET AMT"))
        ' Lambda's 100 falls below 200.
        Assert.False(HasRow("Lambda Chemists"))
    End Sub

    ' ---- Debit note registers ----

    <Fact>
    Public Sub DebitNoteRegister_ListsEachSuppliersNotes()
        ' The pick reads "Net Pur" while the heading comes out as "NET PUR".
        Run("DebitNoteRegister_Main", Sub() DialogAnswers.PickGrids(grid1:={"All Debit Note"}, grid3:={"-"}, grid4:={"Net Pur"}))
        ' 100 + 5 = 105.
        Assert.Equal({"100.00", "5.00", "105.00"}, {Cell("DBT-DN/1501", "NET PUR"), Cell("DBT-DN/1501", "TAX"), Cell("DBT-DN/1501", "GROSS")})
        ' As in the A/C register, 33.60 is 12% of 280.
        Assert.Equal({"190.00", "33.60"}, {Cell("DBT-DN/1502", "NET PUR"), Cell("DBT-DN/1502", "TAX")})
    End Sub

    <Fact>
    Public Sub DebitNoteRegister_OnAmountIsMrpBased_AdjustedKeepsThePaidNote_AndReturnsAreAdded()
        Run("DebitNoteRegister_Main", Sub() DialogAnswers.PickGrids(grid1:={"All Debit Note"}, grid3:={"Incl. Return(Purchase)"}, grid4:={"On Amt"}))
        ' On the MRP basis DN/1502's amount is 280, not its 190.
        Assert.Equal({"280.00", "95.00"}, {Cell("DBT-DN/1502", "ON AMT"), Cell("PRT-P1501", "ON AMT")})
        Run("DebitNoteRegister_Main", Sub() DialogAnswers.PickGrids(grid1:={"Adjusted Debit Note"}, grid3:={"-"}, grid4:={"Pur Amt"}))
        Assert.Equal("100.00", Cell("DBT-DN/1501", "PUR AMT"))
        ' DN/1502 is not adjusted, so only DN/1501 remains.
        Assert.False(HasRow("DBT-DN/1502"))
    End Sub

    <Fact>
    Public Sub DebitNoteRegisterBillWise_ListsTheNotesWithADayTotal_AndTransferInReturns()
        Run("Sk_DebitNoteRegister_NOV2009_Main", Sub()
                                                     DialogAnswers.PickGrids(grid1:={"BILL WISE"}, grid2:={"MONTHLY"}, grid3:={"NET AMT"}, grid4:={"INCLUDE TIN RETURN"})
                                                     DialogAnswers.PickGrids(grid1:={"POSTED"}, grid2:={"-"})
                                                 End Sub)
        ' Posted only: DN/1501 (100) and the transfer-in return of T1501 (100); DN/1502 is unposted.
        Assert.Equal({"100.00", "Omega Suppliers"}, {Cell("DBT-DN/1501", "NET AMT"), Grid.TextMatrix(RowOf("DBT-DN/1501"), 2)})
        ' 100 + 100 = 200 for the month.
        Assert.Equal("200.00", Cell("Jun 2024 TOTAL :", "NET AMT"))
        Assert.False(HasRow("DBT-DN/1502"))
    End Sub

    ' ---- Price-difference notes ----

    <Fact>
    Public Sub PriceDifferenceCreditNotes_ListEachCustomersProductsWithPartyTotals()
        Run("Sk_PartyProdCreditRegister_NOV2009_Main", Sub() DialogAnswers.PickGrids(grid1:={"PRICEDIFF"}, grid2:={"Kappa Medicals", "Lambda Chemists"}, grid3:={"Gamma Pharma", "Delta Distributors"}, grid4:={"-"}))
        ' The row is found by customer name in column 0; column 1 holds the note and column 3 the
        ' product.
        Assert.Equal({"CDT-CN/1", "Paracetamol 500 Tab", "200.00", "PRICE DIFF"}, {Grid.TextMatrix(RowOf("Kappa Medicals"), 1), Grid.TextMatrix(RowOf("Kappa Medicals"), 3), Cell("Kappa Medicals", "AMT"), Cell("Kappa Medicals", "STATUS")})
        ' Party total 335 plus Lambda's 100 gives 435.
        Assert.Equal({"335.00", "435.00"}, {Cell("PARTY TOTAL :", "AMT"), Cell("GRAND TOTAL :", "AMT")})
    End Sub

    <Fact>
    Public Sub PriceDifferenceDebitNotes_ListEachSuppliersProductsNetOfDiscount()
        Run("Sk_PartyProdDebitRegister_NOV2009_Main", Sub() DialogAnswers.PickGrids(grid1:={"Omega Suppliers", "Sigma Agencies"}, grid2:={"PRICE DIFF"}, grid3:={"-"}))
        Assert.Equal({"DDT-DN/1502", "190.00"}, {Grid.TextMatrix(RowOf("Sigma Agencies"), 1), Cell("Sigma Agencies", "AMT")})
        ' 100 + 190 = 290.
        Assert.Equal("290.00", Cell("GRAND TOTAL :", "AMT"))
    End Sub

    ' Asked again of a database that cannot be opened, as the caller's report stack does, the register
    ' raises instead of showing its headings alone.
    <Fact>
    Public Sub PriceDifferenceDebitNotes_DatabaseThatCannotOpen_Raises()
        Dim missing As String = Constring.Replace("pms17.accdb", "missing.accdb")
        Dim report As New PmsRenrevia4
        ' Party and type are passed as already-quoted SQL values, "'Omega Suppliers'" and "'P'".
        Assert.Throws(Of InvalidOperationException)(Sub() report.Sk_PartyProdDebitRegister_NOV2009(Form, missing, "06/01/2024", "06/30/2024", June1, June30, "'Omega Suppliers'", "", "'P'", 0, 0, June1, "admin"))
    End Sub
End Class
