''' <summary>
''' Ledgers, journal register and outstanding reports, run from
''' their entry points on the base seed (April and May 2024: Alpha Traders 101 opens 500 Dr, sale SA1 1360,
''' credit note CN1 67, receipt R1 1000, journal J1 20; Beta Stores 102: transfer TO1 336, sale SA2 1364,
''' receipt R2 500; Delta Distributors 202: transfer in TI1 448, mjournal M1 100, purchase P2 851) and on
''' tests/seed/30_ledgers.sql (August and September 2024: credit sales of Zeta Chemists and Eta Pharmacy,
''' credit purchases of Theta Labs).
''' </summary>
Public Class LedgerTests
    Inherits ReportTest


    ''' <summary>The first row at or below start whose column col starts with text.</summary>
    Private Function RowOf(ByVal col As Integer, ByVal text As String, Optional ByVal start As Integer = 1) As Integer
        For r = start To Grid.Rows - 1
            If Grid.TextMatrix(r, col).StartsWith(text) Then Return r
        Next
        Throw New Xunit.Sdk.XunitException("no row " & text & " in:" & vbLf & Dump())
    End Function

    ''' <summary>The cells of columns cols in the row found by RowOf, joined by "|".</summary>
    Private Function Cells(ByVal col As Integer, ByVal text As String, ByVal ParamArray cols() As Integer) As String
        Dim r As Integer = RowOf(col, text)
        Return String.Join("|", cols.Select(Function(c) Grid.TextMatrix(r, c)))
    End Function

    ' The group ledger of a debtor: opening, one row an entry with the running balance, totals.
    <Fact>
    Public Sub GroupLedgerDetail()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Sundry Debtors"}, grid2:={"ALL"})
        DialogAnswers.Pick("Alpha Traders")
        report.GroupLedger_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("500.00 Dr.", Cells(1, "Op. Bal.", 5))
        Assert.Equal("10/04/2024|To Sale|1360.00||1860.00 Dr.", Cells(2, "SALE-SA1", 0, 1, 3, 4, 5))
        Assert.Equal("By Cash||1000.00|793.00 Dr.", Cells(2, "MRT-R1", 1, 3, 4, 5))
        Assert.Equal("1360.00|1087.00|773.00 Dr.", Cells(1, "Total", 3, 4, 5))
        Assert.Equal("Group Ledger Detail|PMS|5", records(1, 0))
    End Sub

    ' Dr Only keeps the debit entries, Cr Only the credit entries.
    <Fact>
    Public Sub GroupLedgerDebitOrCreditOnly()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Sundry Debtors"}, grid2:={"Dr Only"})
        DialogAnswers.Pick("Alpha Traders")
        report.GroupLedger_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("1360.00|0.00|1860.00 Dr.", Cells(1, "Total", 3, 4, 5))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf(2, "MRT-R1"))

        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Sundry Debtors"}, grid2:={"Cr Only"})
        DialogAnswers.Pick("Alpha Traders")
        report.GroupLedger_main(form, con, False, Nothing, Nothing, 1, records, "admin")
        Assert.Equal("0.00|1087.00|587.00 Cr.", Cells(1, "Total", 3, 4, 5))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf(2, "SALE-SA1"))
    End Sub

    ' A later period opens with the earlier entries; the sales group takes the sales-account ledger.
    <Fact>
    Public Sub GroupLedgerOpeningAndLedgerKindByGroup()
        DialogAnswers.Dates("01/05/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Sundry Debtors", "Sales Accounts"}, grid2:={"ALL"})
        DialogAnswers.Pick("Alpha Traders", "Sales A/c")
        report.GroupLedger_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Dim debtors As Integer = RowOf(1, "Sundry Debtors")
        Assert.Equal("793.00 Dr.", Grid.TextMatrix(RowOf(1, "Op. Bal.", debtors), 5))
        Assert.Equal("0.00|20.00|773.00 Dr.", String.Join("|", {3, 4, 5}.Select(Function(c) Grid.TextMatrix(RowOf(1, "Total", debtors), c))))
        Assert.Equal("1470.00 Cr.", Cells(1, "Op. Bal.", 5))
        Assert.Equal("To - Beta Stores  (1364.00)|1200.00|2670.00 Cr.", Cells(2, "SALE-SA2", 1, 4, 5))
    End Sub

    ' The account ledger of the picked parties only (not Beta or Delta of their groups): opening,
    ' one row an entry with the running balance, totals; MONTHLY gives one row a month instead.
    <Fact>
    Public Sub AccountLedger()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Alpha Traders", "Gamma Pharma"}, grid2:={"DAILY"})
        report.SK_AccountLedger_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("500.00 Dr.", Cells(1, "Op. Bal.", 5))
        Assert.Equal("10/04/2024|To Sale|1360.00||1860.00 Dr.", Cells(2, "SALE-SA1", 0, 1, 3, 4, 5))
        Assert.Equal("1360.00|1087.00|773.00 Dr.", Cells(1, "Total", 3, 4, 5))
        Assert.Equal("1090.00|1792.00|1002.00 Cr.", String.Join("|", {3, 4, 5}.Select(Function(c) Grid.TextMatrix(RowOf(1, "Total", RowOf(1, "Gamma Pharma")), c))))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf(1, "Beta Stores"))
        Assert.Equal("Party = 'Alpha Traders' Or Party = 'Gamma Pharma'", records(1, 8))

        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Alpha Traders"}, grid2:={"MONTHLY"})
        report.SK_AccountLedger_Main(form, con, False, Nothing, Nothing, 1, records, "admin")
        Assert.Equal("1360.00|1067.00|793.00 Dr.", Cells(0, "Apr 2024", 3, 4, 5))
        Assert.Equal("0.00|20.00|773.00 Dr.|1360.00|1087.00|773.00 Dr.", Cells(0, "May 2024", 3, 4, 5) & "|" & Cells(1, "Total", 3, 4, 5))

        ' A tax account's journal entry names its contra account (not "To " alone: a period from
        ' 10/05 read month first ran from 5 October).
        Execute("insert into journal (mno, csno, mdate, type) values ('J2', 2, '2024-05-20', 1)")
        Execute("insert into journaldetail (mno, mdate, pcode, acctype, dramount, cramount) values ('J2', '2024-05-20', 21, 'Dr', 5, 0), ('J2', '2024-05-20', 1, 'Cr', 0, 5)")
        DialogAnswers.Dates("10/05/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Output CGST"}, grid2:={"DAILY"})
        report.SK_AccountLedger_Main(form, con, False, Nothing, Nothing, 2, records, "admin")
        Assert.Equal("To Cash|5.00", Cells(2, "JRL-J2", 1, 3))
    End Sub

    ''' <summary>A table of the test's database as the caller hands it to a ledger body (the party or company recordset).</summary>
    Private Function OpenTable(ByVal cn As ADODB.Connection, ByVal table As String) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        rs.Open("select * from " & table, cn, ADODB.CursorTypeEnum.adOpenStatic)
        Return rs
    End Function

    ' The party ledger of one account from start to 31/05/2024, by invoice date, with or without
    ' product detail, as the user picks it.
    Private Sub PartyLedger(ByVal start As String, ByVal account As String, Optional ByVal detail As Boolean = False)
        DialogAnswers.Dates(start, "31/05/2024")
        DialogAnswers.PickGrids(grid1:={account}, grid2:={"By Invoice Date"}, check1:=detail)
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
    End Sub

    ' The ledger bodies the caller runs by account kind: sales, purchase, tax, round off, discount,
    ' freight, stock. The tax ledger recomputes each bill's tax through the program's connection (ADOStrcnn).
    <Fact>
    Public Sub LedgerBodiesByAccountKind()
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim parties As ADODB.Recordset = OpenTable(cn, "party")
        Dim company As ADODB.Recordset = OpenTable(cn, "company")
        report.VLedger(form, con, #4/1/2024#, #5/31/2024#, 3, parties, company)
        Assert.Equal("To - Alpha Traders (1360.00)||1170.00|1170.00 Cr.", Cells(2, "SALE-SA1", 1, 3, 4, 5))
        Assert.Equal("60.00|2670.00|2610.00 Cr.", Cells(1, "Total", 3, 4, 5))
        report.VLedger(form, con, #4/1/2024#, #5/31/2024#, 2, parties, company)
        Assert.Equal("2760.00|80.00|2680.00 Dr.", Cells(1, "Total", 3, 4, 5))
        report.V2Ledger(form, con, #4/1/2024#, #5/31/2024#, 21, parties, company)
        Assert.Equal("3.60|160.20|156.60 Cr.", Cells(1, "Total", 3, 4, 5))
        report.V2TaxLedger(form, con, #4/1/2024#, #5/31/2024#, 21, parties, company)
        Assert.Equal("|70.20", Cells(2, "SALE-SA1", 3, 4))
        Assert.Equal("3.60|", Cells(2, "CDT - CN1", 3, 4))
        report.V3Ledger(form, con, #4/1/2024#, #5/31/2024#, 8, parties, company)
        Assert.Equal("0.40|0.80|0.40 Cr.", Cells(1, "Total", 3, 4, 5))
        report.V4Ledger(form, con, #4/1/2024#, #5/31/2024#, 9, parties, company)
        Assert.Equal("To Alpha Traders|20.00||20.00 Dr.", Cells(2, "JRL-J1", 1, 3, 4, 5))
        report.V5Ledger(form, con, #4/1/2024#, #4/29/2024#, 10, parties, company)
        Assert.Equal("To - Alpha Traders  (1360.00)||50.00|50.00 Cr.", Cells(2, "SALE-SA1", 1, 3, 4, 5))
        report.V6Ledger(form, con, #4/1/2024#, #5/31/2024#, 4, parties, company)
        Assert.Equal("1600.00|0.00", Cells(0, "05/04/2024", 3, 4))
        Assert.Equal("2860.00|2780.00", Cells(1, "Total", 3, 4))
        cn.Close()
    End Sub

    ' The tax ledger from 5 April names the other side of a journal of 20 April to the tax account.
    <Fact>
    Public Sub TaxLedger_NamesTheContraPartyOfAJournalInThePeriod()
        Execute("insert into journal (mno, csno, mdate, type, narration) values ('J9', 9, '2024-04-20 00:00:00', 1, 'Tax')")
        Execute("insert into journaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, autoinc) values ('J9', '2024-04-20 00:00:00', 'JRL', 21, 'Dr', 30, 0, 0, 0, 3), ('J9', '2024-04-20 00:00:00', 'JRL', 101, 'Cr', 0, 30, 0, 0, 4)")
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim parties As ADODB.Recordset = OpenTable(cn, "party")
        Dim company As ADODB.Recordset = OpenTable(cn, "company")
        report.V2Ledger(form, con, #4/5/2024#, #5/31/2024#, 21, parties, company)
        Assert.Equal("To Alpha Traders|30.00", Cells(2, "JRL-J9", 1, 3))
        cn.Close()
    End Sub

    ' Under a culture that writes decimals with a comma, the tax ledger keeps the paise of each bill's tax.
    <Fact>
    Public Sub TaxLedger_DecimalCommaCulture()
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim parties As ADODB.Recordset = OpenTable(cn, "party")
        Dim company As ADODB.Recordset = OpenTable(cn, "company")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        report.V2Ledger(form, con, #4/1/2024#, #5/31/2024#, 21, parties, company)
        Assert.Equal("3,60|160,20|156,60 Cr.", Cells(1, "Total", 3, 4, 5))
        cn.Close()
    End Sub

    ' A cheque entry's narration carries the cheque of its own header row (the first voucher, V1, is cash);
    ' the stock ledger keeps the paise of a day's sales value.
    <Fact>
    Public Sub LedgerBodiesChequeDetailsAndPaise()
        Execute("update voucher set cleardate = '2024-05-30 00:00:00' where mno = 'V2'")
        Execute("update saledetail set rate = 12.25 where invno = 'SA1' and pno1 = 1")
        Dim cn As New ADODB.Connection
        cn.Open(con)
        Dim parties As ADODB.Recordset = OpenTable(cn, "party")
        Dim company As ADODB.Recordset = OpenTable(cn, "company")
        report.V4Ledger(form, con, #4/1/2024#, #5/31/2024#, 31, parties, company)
        Assert.Equal("Rent for May No. 654321 Dt.28/05/24, Landlord, SBI C. Dt.30/05/24", Cells(2, "VHR-V2", 6))
        report.V6Ledger(form, con, #4/1/2024#, #5/31/2024#, 4, parties, company)
        Assert.Equal("0.00|1212.50", Cells(0, "10/04/2024", 3, 4))
        cn.Close()
    End Sub

    ' Party ledgers appended one after another; the stock account counts purchases in and sales out.
    <Fact>
    Public Sub LedgerWithProductDetailByParty()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Alpha Traders", "Stock"}, grid2:={"By Invoice Date"})
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("1360|1860.00 Dr.|Paracetamol 500 Tab-50,Cough Syrup 100ml-10", Cells(2, "SALE-SA1", 3, 5, 9))
        Assert.Equal("1360|1087|773.00 Dr.", Cells(1, "TOTAL", 3, 4, 5))
        Dim stock As Integer = RowOf(1, "Stock")
        Assert.Equal("05/04/24|1600.00|0.00", String.Join("|", {0, 3, 4}.Select(Function(c) Grid.TextMatrix(stock + 2, c))))
        Assert.Equal("0.00|80.00", String.Join("|", {3, 4}.Select(Function(c) Grid.TextMatrix(RowOf(0, "20/05/24", stock), c))))
    End Sub

    ' A party's ledger body asked of a database that cannot be opened is an error to the caller,
    ' not an empty ledger (nor a ledger that never ends).
    <Fact>
    Public Sub LedgerBodiesByParty_DatabaseThatCannotOpen_Raise()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Function() report.V2Ledger_p(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 21, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.V6Ledger_p(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 4, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.V3Ledger_withp(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 8, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.V4Ledger_withp(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 9, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.V5Ledger_p(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 10, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.VLedger_p(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 3, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.V4Ledger_p(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 9, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.V5Ledger_withp(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 10, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.VLedger_withp(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 3, missing, 2))
        Assert.ThrowsAny(Of Exception)(Function() report.ledgerpartywise_Main_p(form, missing, False, Nothing, Nothing, 0, records, "admin"))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnFreightBalance_p(10, #4/1/2024#, #5/31/2024#, Nothing, missing))
        Assert.ThrowsAny(Of Exception)(Function() report.ReturnTaxBalance_p(23, #4/1/2024#, #5/31/2024#, Nothing, missing))
        Assert.ThrowsAny(Of Exception)(Sub() report.V2Ledger(form, missing, #4/1/2024#, #5/31/2024#, 21, Nothing, Nothing))
        Assert.ThrowsAny(Of Exception)(Sub() report.V2TaxLedger(form, missing, #4/1/2024#, #5/31/2024#, 21, Nothing, Nothing))
        Assert.ThrowsAny(Of Exception)(Sub() report.V4Ledger(form, missing, #4/1/2024#, #5/31/2024#, 9, Nothing, Nothing))
        Assert.ThrowsAny(Of Exception)(Function() report.V2Ledger_withp(form, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, 21, missing, 2))
    End Sub

    ' The discount ledger from 10 April opens with the purchase discount of 5 April alone; the sale
    ' discount of 10 April is listed in the period and not counted in the opening as well.
    <Fact>
    Public Sub DiscountLedgerOpensWithTheDaysBeforeItsStart()
        Execute("update sale set cashdiscount = 5")
        Execute("update purchase set cashdiscountamount = 4")
        PartyLedger("10/04/2024", "Discount", True)
        Assert.Equal("4.00 Cr.|1.00 Dr.|22.00 Dr.", Cells(1, "Op. Bal.", 8) & "|" & Cells(2, "SALE-SA1", 8) & "|" & Cells(1, "TOTAL", 8))
        DialogAnswers.Dates("10/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Discount"}, grid2:={"By Invoice Date"})
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 1, records, "admin")
        Assert.Equal("4.00 Cr.|1.00 Dr.|22.00 Dr.", Cells(1, "OP BALANCE", 5) & "|" & Cells(2, "SALE-SA1", 5) & "|" & Cells(1, "TOTAL", 5))
    End Sub

    ' A ledger from 10 April opens with the days before it alone: the sale SA1 of 10 April (1360 to
    ' Alpha Traders, 1170 to Sales A/c, freight 50) is listed in the period and not counted in the
    ' opening as well, for a party and the sales account with and without product detail, freight,
    ' and the round off of SA1 (0.40) with and without product detail; Input CGST from 10 May opens
    ' without P2's 45.60 of that day.
    <Fact>
    Public Sub LedgersOpenWithTheDaysBeforeTheirStart()
        Execute("update groupaccount set groupname = case groupaccno when 13 then 'SALE' when 20 then 'DUTIES & TAXES' else 'PURCHASE' end where groupaccno in (12, 13, 20)")
        PartyLedger("10/04/2024", "Alpha Traders")
        Assert.Equal("500.00 Dr.|773.00 Dr.", Cells(1, "OP BALANCE", 5) & "|" & Cells(1, "TOTAL", 5))
        PartyLedger("10/04/2024", "Alpha Traders", True)
        Assert.Equal("500.00 Dr.|773.00 Dr.", Cells(2, "OP BALANCE", 8) & "|" & Cells(2, "TOTAL", 9))
        PartyLedger("10/04/2024", "Sales A/c")
        Assert.Equal("0.00 Dr.|2610.00 Cr.", Cells(1, "OP BALANCE", 5) & "|" & Cells(1, "TOTAL", 5))
        PartyLedger("10/04/2024", "Sales A/c", True)
        Assert.Equal("0.00 Dr.|2610.00 Cr.", Cells(1, "OP BALANCE", 8) & "|" & Cells(1, "TOTAL", 8))
        PartyLedger("10/04/2024", "Freight", True)
        Assert.Equal("|50.00 Dr.", Cells(1, "Op. Bal.", 8) & "|" & Cells(1, "TOTAL", 8))
        For Each col As Integer In {5, 8}
            PartyLedger("10/04/2024", "Round Off", col = 8)
            Assert.Equal("|0.40 Cr.", Cells(1, "Op. Bal. :", col) & "|" & Cells(1, "TOTAL :", col))
            PartyLedger("10/05/2024", "Input CGST", col = 8)
            Assert.Equal("35.40 Dr.|4.20 Dr.", Cells(1, "OP BALANCE", col) & "|" & Cells(1, "TOTAL", col))
        Next
    End Sub

    ' The May ledger of Alpha Traders opens with both April bills, the sale SA1 and a transfer out
    ' of the same amount: 500 + 1360 + 1360 - 67 - 1000.
    <Fact>
    Public Sub LedgerWithProductDetailOpensWithEqualBills()
        Execute("insert into transferout (invno, invdate, pcode, gross, postinginaccount) values ('TO9', '2024-04-12 00:00:00', 101, 1360, -1)")
        DialogAnswers.Dates("01/05/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Alpha Traders"}, grid2:={"By Invoice Date"})
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("2153.00 Dr.", Cells(1, "OP BALANCE", 5))
    End Sub

    ' WITH PRODUCT DETAIL lists each bill's products and quantities in their own columns.
    <Fact>
    Public Sub LedgerWithProductDetailColumns()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Alpha Traders"}, grid2:={"By Invoice Date"}, check1:=True)
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("Paracetamol 500 Tab,Cough Syrup 100ml|50,10|12,60|1360|1860.00 Dr.", Cells(3, "SALE-SA1", 4, 5, 6, 7, 9))
        Assert.Equal("1360.00|1087.00|773.00 Dr.", Cells(2, "TOTAL", 7, 8, 9))
    End Sub

    ' For accounts of the SALE and PURCHASE groups: a credit note keeps its amount, a manual journal is
    ' listed once under its own number, and a purchase names its supplier.
    <Fact>
    Public Sub LedgerWithProductDetailOfSaleAndPurchaseAccounts()
        Execute("update groupaccount set groupname = case groupaccno when 13 then 'SALE' else 'PURCHASE' end where groupaccno in (12, 13)")
        Execute("insert into mjournal (mno, csno, mdate, type, vouchertype, narration) values ('M2', 2, '2024-04-30 00:00:00', '1', 'MJ', 'Adjustment')")
        Execute("insert into mjournaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, postinginaccount, autoinc) values ('M2', '2024-04-30 00:00:00', '1', 3, 'Dr', 40, 0, 0, 0, -1, 3), ('M2', '2024-04-30 00:00:00', '1', 101, 'Cr', 0, 40, 0, 0, -1, 4)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Sales A/c"}, grid2:={"By Invoice Date"}, check1:=True)
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("60", Cells(2, "CDT - CN1", 6))
        Assert.Equal("To Alpha Traders|40", Cells(2, "M2", 1, 6))
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Purchase A/c"}, grid2:={"By Invoice Date"})
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("By - Gamma Pharma (1792 )|1600", Cells(2, "PUR-P1", 1, 3))
    End Sub

    ' A wholesale bill and a payment name their counter accounts, and a transfer in, a debit note and a
    ' credit note list all their adjustments, with and without product detail.
    <Fact>
    Public Sub LedgerWithProductDetailCounterAccountsAndAdjustments()
        Execute("insert into wholesale (invno, invdate, pcode, gross, remarks) values ('W1', '2024-04-12 00:00:00', 101, 200, 'Bulk')")
        Execute("insert into adjustvalue (amount, tono, fromno, type, totype) values (10, 'TI1', 'V5', 4, 'Purchase'), (5, 'TI1', 'J5', 21, 'Purchase'), (4, 'TO1', 'DN1', 3, 'TransferOut'), (7, 'OP1', 'CN1', 3, 'Opening')")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Alpha Traders", "Gamma Pharma", "Delta Distributors"}, grid2:={"By Invoice Date"})
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("To Sales A/c(200)|2060.00 Dr.", Cells(2, "SALE-W1", 1, 5))
        Assert.Equal("O-Dist/OP1, Amt.7,)", Cells(2, "CDT-CN1", 7))
        Assert.Equal("To Cash(1000)", Cells(2, "VHR-V1", 1))
        Assert.Equal("VHR/V5, Amt.10,JRL/J5, Amt.5,)", Cells(2, "TRANSFER IN-TI1", 7))
        Assert.Equal("TRANSFER OUT/TO1, Amt.4,)", Cells(2, "DBT-DN1", 7))
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"Alpha Traders"}, grid2:={"By Invoice Date"}, check1:=True)
        report.ledgerpartywise_Main_p(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("O-Dist/OP1, Amt.7,)", Cells(3, "CDT-CN1", 11))
    End Sub

    ' The tax account's opening that this ledger takes: with the input tax on MRP, debit note DN1's
    ' MRP 12.50 keeps its paise under a culture that writes decimals with a comma; May alone
    ' (from 01/05) leaves April's bills out, and a journal's 0.25 counts under a month-first
    ' culture.
    <Fact>
    Public Sub LedgerTaxOpening_MrpPaiseAndPeriodUnderEachCulture()
        Execute("update taxplan set taxonrate = 2 where account = 23")
        Execute("update debitdetail set orgmrp = 12.5 where creditno = 'DN1'")
        Dim balances As New List(Of String) From {report.ReturnTaxBalance_p(23, #4/1/2024#, #5/31/2024#, Nothing, con)}
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        balances.Add(report.ReturnTaxBalance_p(23, #4/1/2024#, #5/31/2024#, Nothing, con))
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Execute("insert into journaldetail (mno, pcode, dramount, cramount) values ('J1', 23, 0.25, 0)")
        balances.Add(report.ReturnTaxBalance_p(23, #5/1/2024#, #5/31/2024#, Nothing, con))
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        balances.Add(report.ReturnTaxBalance_p(23, #4/1/2024#, #5/31/2024#, Nothing, con))
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"109.50", "109,50", "-7.25", "109.75"}, balances)
    End Sub

    ' The printed party ledger and the bank pass book, written to temp3.
    <Fact>
    Public Sub PartyLedgerAndPassBookForPrinting()
        Assert.Equal("Ledger - Alpha Traders From : 01/04/2024 To 31/05/2024", report.RG_Ledger(con, #4/1/2024#, #5/31/2024#, "101", "Alpha Traders"))
        Assert.Empty(DialogAnswers.Messages)
        Assert.Equal({"SALE-SA1|Cough Syrup 100ml|1360|", "SALE-SA1|Paracetamol 500 Tab|1360|", "CDT-CN1|Paracetamol 500 Tab||67", "MRT-R1|||1000", "JRL-J1|||20"},
                     Query("select adjbillno, string2, adjbillgross, adjamt from temp3 order by rate"))
        report.RG_Ledger_G31122024(con, #4/1/2024#, #5/31/2024#, "101", "Alpha Traders")
        Assert.Equal(5, Query("select adjbillno from temp3").Count)
        report.RG_PassBookLedger(con, #4/1/2024#, #5/31/2024#, 11, "State Bank")
        Assert.Equal({"MRT-R2|500|", "VHR-V2||250"}, Query("select adjbillno, adjbillgross, adjamt from temp3 order by adjbilldate"))
    End Sub

    ' With a list of parties: every party is written, and each party's rows once, under its own name.
    <Fact>
    Public Sub PartyLedgerOfSeveralParties()
        report.RG_Ledger(con, #4/1/2024#, #5/31/2024#, "101,102", "Alpha Traders,Beta Stores")
        Assert.Empty(DialogAnswers.Messages)
        Assert.Contains("MRT-R2", Query("select adjbillno from temp3"))
        report.RG_Ledger_G31122024(con, #4/1/2024#, #5/31/2024#, "101,102", "Alpha Traders,Beta Stores")
        Assert.Equal({"Alpha Traders|5", "Beta Stores|3"}, Query("select pname, count(*) from temp3 group by pname order by pname"))
    End Sub

    ' An account that gets no name and opening rows (code 10) keeps its entries under its own
    ' name in the pass book and in both ledgers of several accounts, where the next account's totals
    ' are its own; a footer entry names its party (not: Freight's entry dropped, Alpha's amount
    ' 1460, the footer line without its party).
    <Fact>
    Public Sub LedgersOfAnAccountWithoutHeaderRows_AndAFooterEntry()
        report.RG_PassBookLedger(con, #4/1/2024#, #5/31/2024#, 10, "Freight")
        Assert.Equal({"Freight|M1|100|100.00 Dr."}, Query("select pname, adjbillno, adjbillgross, adjbalance from temp3"))
        report.RG_PassBookLedger(con, #4/1/2024#, #5/31/2024#, 32, "Packing Charges")
        Assert.Equal({"foot-SA2|By- Beta Stores|20"}, Query("select adjbillno, string1, adjamt from temp3"))
        report.RG_Ledger_G31122024(con, #4/1/2024#, #5/31/2024#, "10,101", "Freight,Alpha Traders")
        Assert.Equal({"Freight|100|0", "Alpha Traders|1360|1087"}, Query("select distinct pname, amount, qty from temp3 order by amount"))
        report.RG_Ledger(con, #4/1/2024#, #5/31/2024#, "10,101", "Freight,Alpha Traders")
        Assert.Empty(DialogAnswers.Messages)
        Assert.Equal({"Freight|100|0", "Alpha Traders|1360|1087"}, Query("select distinct pname, amount, qty from temp3 order by amount"))
    End Sub

    ' The party ledgers of one head quarter, with its total.
    <Fact>
    Public Sub DistrictPartyLedger()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("South")
        report.LedgerDistrict_main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("BY State Bank 500.00|0.00|500.00|1200.00 DR", Cells(5, "MRT-R2", 1, 6, 7, 8))
        Assert.Equal("1700.00|500.00|1200.00 DR", Cells(1, "CL BALANCE", 6, 7, 8))
        Assert.Equal("1700.00|1899.00|199.00 CR", Cells(1, "D TOTAL", 6, 7, 8))
    End Sub

    ' The head quarter ledger asked of a database that cannot be opened is an error to the caller.
    <Fact>
    Public Sub DistrictPartyLedger_DatabaseThatCannotOpen_Raises()
        Assert.ThrowsAny(Of Exception)(Sub() report.LedgerDistrict(form, con.Replace("pms17.accdb", "missing.accdb"), "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "2", "admin"))
    End Sub

    ' The party ledgers of an area, in detail.
    <Fact>
    Public Sub AreaPartyLedgerDetail()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"City"}, grid2:={"DETAIL"})
        report.RG_LedgerArea_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("500.00 DR", Grid.TextMatrix(RowOf(1, "Alpha Traders") + 1, 7))
        Assert.Equal("1360.00|1087.00|773.00 DR", Cells(1, "CL BALANCE", 5, 6, 7))
    End Sub

    ' SUMMARY gives one row a party with the same figures.
    <Fact>
    Public Sub AreaPartyLedgerSummary()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"City"}, grid2:={"SUMMARY"})
        report.RG_LedgerArea_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("Alpha Traders|500.00 DR|1360.00|1087.00|773.00 DR", Cells(0, "101", 1, 6, 7, 8, 9))
        Assert.Equal("South|0.00 DR|1700.00|500.00|1200.00 DR", Cells(0, "102", 2, 6, 7, 8, 9))
    End Sub

    ' The summary or detail asked of a database that cannot be opened is an error to the caller,
    ' not an empty report.
    <Fact>
    Public Sub AreaPartyLedgerSummary_DatabaseThatCannotOpen_Raises()
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_LedgerAreaSummary(form, con.Replace("pms17.accdb", "missing.accdb"), "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "1", "admin"))
        Assert.ThrowsAny(Of Exception)(Sub() report.RG_LedgerAreaDetail(form, con.Replace("pms17.accdb", "missing.accdb"), "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "1", "admin"))
        Assert.ThrowsAny(Of Exception)(Function() report.RG_LedgerArea_Main(form, con.Replace("pms17.accdb", "missing.accdb"), False, Nothing, Nothing, 0, records, "admin"))
    End Sub

    ' Without the fixed accounts (parties 2, 3, 6 and 7) the ledger query of the area detail and
    ' of the head quarter ledger is malformed: an error to the caller, not a report that never ends.
    <Fact>
    Public Sub AreaAndDistrictPartyLedgers_WithoutTheFixedAccounts_Raise()
        Execute("delete from party where pcode in (2, 3, 6, 7)")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"City"}, grid2:={"DETAIL"})
        Assert.ThrowsAny(Of Exception)(Function() report.RG_LedgerArea_Main(form, con, False, Nothing, Nothing, 0, records, "admin"))
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("South")
        Assert.ThrowsAny(Of Exception)(Function() report.LedgerDistrict_main(form, con, False, Nothing, Nothing, 0, records, "admin"))
    End Sub

    ' SUMMARY over two areas writes the second area's heading on its own row after the first
    ' area's total (not "Hills" on City's "TOTAL : 9" row).
    <Fact>
    Public Sub AreaPartyLedgerSummaryOfTwoAreas()
        Execute("insert into area (areano, areaname) values (2, 'Hills')")
        Execute("insert into district (districtno, districtname, areano) values (3, 'East', 2)")
        Execute("update party set partydistrict = 3 where pcode = 102")
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.PickGrids(grid1:={"City", "Hills"}, grid2:={"SUMMARY"})
        report.RG_LedgerArea_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("|4320.00", Cells(6, "TOTAL : 9", 1, 7))
        Assert.Equal("|", Cells(1, "Hills", 6, 7))
    End Sub

    ' The journal register of the chosen groups: each voucher with its debit and credit lines.
    <Fact>
    Public Sub JournalRegisterOfChosenGroups()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        DialogAnswers.Pick("Sundry Debtors")
        report.JournalRegister_Main(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Dim j1 As Integer = RowOf(0, "JRL-J1")
        Assert.Equal("31/05/24|Discount|20.00||Discount allowed", String.Join("|", {1, 2, 3, 4, 5}.Select(Function(c) Grid.TextMatrix(j1, c))))
        Assert.Equal("|Alpha Traders||20.00", String.Join("|", {0, 2, 3, 4}.Select(Function(c) Grid.TextMatrix(j1 + 1, c))))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf(0, "MJRL-M1"))
        Assert.Equal("31/05/2024|1", records(1, 7) & "|" & records(1, 8))
    End Sub

    ' Without a group choice every voucher is listed, in date order.
    <Fact>
    Public Sub JournalRegisterOfAllGroups()
        DialogAnswers.Dates("01/04/2024", "31/05/2024")
        report.JournalRegister_Main_Original(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Dim m1 As Integer = RowOf(0, "MJRL-M1")
        Assert.True(m1 < RowOf(0, "JRL-J1"))
        Assert.Equal("Freight|100.00|", Grid.TextMatrix(m1, 2) & "|" & Grid.TextMatrix(m1, 3) & "|" & Grid.TextMatrix(m1, 4))
        Assert.Equal("Delta Distributors||100.00", Grid.TextMatrix(m1 + 1, 2) & "|" & Grid.TextMatrix(m1 + 1, 3) & "|" & Grid.TextMatrix(m1 + 1, 4))
    End Sub

    ' The monthly dues of the chosen parties of the chosen head quarters, written to temp1.
    <Fact>
    Public Sub MonthlySaleOutstanding()
        Dim expected = {"Eta Pharmacy|South|Aug 24|800", "Zeta Chemists|North|Aug 24|600", "Zeta Chemists|North|Sep 24|500"}
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"SALE"}, grid2:={"North", "South"}, grid3:={"SA"})
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        Dim dates = report.MR_SaleOutstandingHqtrParty(con)
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal(#10/1/2024#, dates("1"))
        Assert.Equal(expected, Query("select dstring, dstring3, dstring2, ddouble from temp1 order by dstring, ddate1"))
        DialogAnswers.Dates("01/10/2024", "31/10/2024")
        DialogAnswers.PickGrids(grid1:={"SALE"}, grid2:={"North", "South"}, grid3:={"SA"})
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        report.MR_SaleOutstandingHqtrParty_G030821(con)
        Assert.Equal(expected, Query("select dstring, dstring3, dstring2, ddouble from temp1 order by dstring, ddate1"))
    End Sub

    ' Asked of a database that cannot be opened, the monthly dues are an error to the caller, not a
    ' report that ends as if it were done.
    <Fact>
    Public Sub MonthlySaleOutstanding_DatabaseThatCannotOpen_Raises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Function() report.MR_SaleOutstandingHqtrParty(missing))
        Assert.ThrowsAny(Of Exception)(Function() report.MR_SaleOutstandingHqtrParty_G030821(missing))
    End Sub

    ' Under a culture that writes decimals with a comma: a due amount keeps its fraction.
    <Fact>
    Public Sub MonthlySaleOutstanding_DecimalCommaCulture()
        Execute("update sale set paid = 399.5 where invno = 'L1'")
        DialogAnswers.Dates("01.10.2024", "31.10.2024")
        DialogAnswers.PickGrids(grid1:={"SALE"}, grid2:={"North", "South"}, grid3:={"SA"})
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        report.MR_SaleOutstandingHqtrParty_G030821(con)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"Eta Pharmacy|800", "Zeta Chemists|600.5", "Zeta Chemists|500"}, Query("select dstring, ddouble from temp1 order by dstring, ddate1"))
        DialogAnswers.Dates("01.10.2024", "31.10.2024")
        DialogAnswers.PickGrids(grid1:={"SALE"}, grid2:={"North", "South"}, grid3:={"SA"})
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        report.MR_SaleOutstandingHqtrParty(con)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal({"Eta Pharmacy|800", "Zeta Chemists|600.5", "Zeta Chemists|500"}, Query("select dstring, ddouble from temp1 order by dstring, ddate1"))
    End Sub

    ' Unpaid credit sales under their due dates, party totals and the grand total.
    <Fact>
    Public Sub SalesOutstanding()
        DialogAnswers.Dates("01/08/2024", "31/10/2024")
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        report.MR_Salesoutstanding(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("31 Aug 24|04 Sep 24|20 Oct 24", String.Join("|", {2, 3, 4}.Select(Function(c) Grid.TextMatrix(0, c))))
        Assert.Equal("01/08/24|800.00", Cells(0, "SALE-L3", 1, 2))
        Assert.Equal("0.00|1000.00|500.00", Cells(1, "TOTAL : 2", 2, 3, 4))
        Assert.Equal("800.00|1000.00|500.00", Cells(1, "G TOTAL : 3", 2, 3, 4))
    End Sub

    ' Over more than six due dates: every due-date column keeps its amounts and totals.
    <Fact>
    Public Sub SalesOutstanding_SevenDueDates()
        For Each d In {"05", "10", "15", "20"}
            Execute("insert into sale (invno, seriesname, invdate, duedate, pcode, type, invoicetype, total, amount, gross, paid, cancel) values ('L" & d & "', 'SA', '2024-08-01 00:00:00', '2024-08-" & d & " 00:00:00', 3001, 'SALE', 2, 100, 100, 100, 0, 'N')")
        Next
        DialogAnswers.Dates("01/08/2024", "31/10/2024")
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        report.MR_Salesoutstanding(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Equal("100.00|100.00|100.00|100.00|800.00|1000.00|500.00", Cells(1, "G TOTAL : 7", 2, 3, 4, 5, 6, 7, 8))
    End Sub

    ' Sales Outstanding on a database that cannot be opened is an error to the caller, not a report
    ' that ends with nothing shown.
    <Fact>
    Public Sub SalesOutstanding_DatabaseThatCannotOpen_Raises()
        Dim missing As String = con.Replace("pms17.accdb", "missing.accdb")
        Assert.ThrowsAny(Of Exception)(Function() report.MR_Salesoutstanding(form, missing, False, Nothing, Nothing, 0, records, "admin"))
    End Sub

    ' Unpaid credit purchases under their due dates.
    <Fact>
    Public Sub PurchaseOutstanding()
        DialogAnswers.Dates("01/08/2024", "31/10/2024")
        DialogAnswers.Pick("Theta Labs")
        report.MR_Purchaseoutstanding(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("09 Sep 24|15 Oct 24", Grid.TextMatrix(0, 2) & "|" & Grid.TextMatrix(0, 3))
        Assert.Equal("10/08/24|2000.00|", Cells(0, "TL/1", 1, 2, 3))
        Assert.Equal("2000.00|700.00", Cells(1, "G TOTAL : 2", 2, 3))
    End Sub

    ' The unpaid part of each bill in the age column it has reached on the closing date; settled bills left out.
    <Fact>
    Public Sub AgeWiseOutstanding()
        DialogAnswers.Dates("01/08/2024", "30/09/2024")
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        report.AgeOutStandingIndividual_MAIN(form, con, False, Nothing, Nothing, 0, records, "admin")
        Assert.Empty(DialogAnswers.Unanswered)
        Assert.Equal("60||800.00|800.00", Cells(0, "SALE-L3", 2, 3, 4, 8))
        Assert.Equal("56||600.00|600.00", Cells(0, "SALE-L1", 2, 3, 4, 8))
        Assert.Equal("10|500.00||500.00", Cells(0, "SALE-L2", 2, 3, 4, 8))
        Assert.Throws(Of Xunit.Sdk.XunitException)(Function() RowOf(0, "SALE-L4"))
        Assert.Equal("500.00|600.00|1100.00", Cells(1, "TOTAL : 2", 3, 4, 8))
        Assert.Equal("500.00|1400.00|0.00|1900.00", Cells(1, "G TOTAL : 3", 3, 4, 5, 8))
        Assert.Equal("AGEWISE OUTSTANDING|PMS|5", records(1, 0))
    End Sub

    ' Under a culture that writes decimals with a comma, a bill's unpaid part keeps its paise
    ' (L2 500.25).
    <Fact>
    Public Sub AgeWiseOutstanding_DecimalCommaCulture()
        Execute("update sale set gross = gross + 0.25 where invno = 'L2'")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        DialogAnswers.Dates("01/08/2024", "30/09/2024")
        DialogAnswers.Pick("Zeta Chemists", "Eta Pharmacy")
        report.AgeOutStandingIndividual_MAIN(form, con, False, Nothing, Nothing, 0, records, "admin")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Assert.Equal("500,25|500,25", Cells(0, "SALE-L2", 3, 8))
        Assert.Equal("500,25|1400,00|0,00|1900,25", Cells(1, "G TOTAL : 3", 3, 4, 5, 8))
    End Sub
End Class
