Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Math

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns per-sno sums of the four discount amounts, each row tagged 'PUR' for purchase detail
    ''' or 'TIN' for transfer-in detail. tp 1 reads purchases for snoList, tp 2 reads transfers in
    ''' for TinSnoList, and tp 3 reads both. Each list is placed as-is inside IN(...), so the caller
    ''' passes a comma-separated list already in SQL form.
    ''' </summary>
    Private Function dmGetPurchaseDiscountForPurcahseRegister(ByVal tp As Integer, ByVal snoList As String, ByVal TinSnoList As String, ByVal constr As String) As DataTable
        Dim dt As DataTable = New DataTable("DIS")
        Dim Str As String = String.Empty

        If tp = 1 Then
            Str = "select 'PUR' as TP, sno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from purchasedetail where sno in(" + snoList + ") group by sno"
        ElseIf tp = 2 Then
            Str = "select 'TIN' as TP, sno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from transferindetail where sno in(" + TinSnoList + ") group by sno"
        ElseIf tp = 3 Then
            Str = "select 'PUR' as TP, sno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from purchasedetail where sno in(" + snoList + ") group by sno"
            ' When there are no transfer-in numbers, IN('') is used so the second branch still
            ' parses and simply matches no rows.
            If TinSnoList = "" Then TinSnoList = "''"
            ' UNION ALL keeps both result sets whole, and the TP column tells a purchase sno from
            ' a transfer-in sno with the same value.
            Str = Str + " UNION ALL select 'TIN' as TP, sno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from transferindetail where sno in(" + TinSnoList + ") group by sno"
        End If
        ' The adapter is built from the connection string, so Fill opens and closes its own
        ' connection. The result lands in the table named DIS.
        Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(Str, constr)
        da.Fill(dt)
        Return dt
    End Function

    Partial Public Class clsReturnBalanceTable

        ''' <summary>
        ''' The fields without a 2 suffix hold rows from the company year start to the day before
        ''' cdtt, and they are read by MR_ReturnBalance_ORG. dtParty, dtCompany and
        ''' dtprodstockopening are not limited by date.
        ''' </summary>
        Private dtmjournaldetail_mjournal As DataTable
        Private dtfooterdetail As DataTable, dtjournaldetail_journal As DataTable, dtvoucherdetail_voucher As DataTable, dtmoneydetail_money As DataTable
        Private dttransferout As DataTable, dtcredit As DataTable, dtpurchase As DataTable, dtdebit As DataTable, dttransferin As DataTable, dtsale As DataTable
        Private dtprodstockopening As DataTable
        Private dtParty As DataTable
        Private dtCompany As DataTable
        ''' <summary>
        ''' The year start, read from the first company row. If that row is missing it keeps its
        ''' default Date value, so the year-start range opens at the earliest possible date.
        ''' </summary>
        Private ccdt1 As Date

        ''' <summary>
        ''' These tables hold rows in the caller's P_Dt1 to P_Dt2 range, and only getAmt reads them.
        ''' Their column aliases are the names getAmt passes to Compute.
        ''' </summary>
        Private dtwholesale As DataTable, dtmoneydetail As DataTable, dtvoucherdetail As DataTable, dtjournaldetail As DataTable, dtmjournaldetail As DataTable, dtsale2 As DataTable, dtfooterdetail2 As DataTable, dtdebit2 As DataTable, dtcredit2 As DataTable, dttransferin2 As DataTable, dtpurchase2 As DataTable, dttransferout2 As DataTable

        ''' <summary>
        ''' Turns DBNull into 0 and passes any other value through unchanged. DataTable.Compute
        ''' returns DBNull when no row matches the filter, so a party with no entries adds nothing.
        ''' The result is Object, so any arithmetic on it is late bound.
        ''' </summary>
        Public Function NullHandle(ByVal obj As Object)
            If IsDBNull(obj) Then Return 0
            Return obj
        End Function

        ''' <summary>
        ''' Each call builds a fresh adapter, so every query opens its own connection. The returned
        ''' table's columns are exactly the names the SELECT gives.
        ''' </summary>
        Public Function FillTable(ByVal query As String, ByVal constr As String) As DataTable
            ' A query that cannot run raises its error to the caller instead of returning an empty
            ' table.
            On Error GoTo 0

            Dim dt As DataTable = New DataTable

            Using da = New OleDb.OleDbDataAdapter(query, constr)
                da.Fill(dt)
            End Using

            Return dt
        End Function

        ''' <summary>
        ''' All tables are loaded once, here. Afterwards getAmt and MR_ReturnBalance_ORG work only
        ''' in memory with Compute, so their results reflect the data as it stood at construction.
        ''' P_Dt1 and P_Dt2 are inserted between # marks without parsing, so they must already be in
        ''' a date form the database accepts.
        ''' </summary>
        Sub New(ByVal con As String, ByVal cdtt As Date, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
            ' A table that cannot be loaded raises its error to the caller, so no balance is worked
            ' out over an empty table. A missing company row is skipped.
            On Error GoTo 0

            dtParty = New DataTable
            dtCompany = New DataTable
            dtprodstockopening = New DataTable


            Dim Str As String = ""
            Str = "select yearfrom from company"
            dtCompany = FillTable(Str, con)

            Str = "select * from Party"
            dtParty = FillTable(Str, con)

            ' Opening stock value is the sum of (quantity + free quantity) × purchase rate over
            ' all opening rows. It comes back as a single row whose ss2 is null when the table is
            ' empty.
            Str = "Select sum((quantity+quantityfree) *purchaserate) As ss2 from prodstockopening "
            dtprodstockopening = FillTable(Str, con)

            ' Only this read tolerates a failure. With no company row the statement is skipped and
            ' ccdt1 keeps its previous value.
            On Error Resume Next
            ccdt1 = dtCompany.Rows(0).Item("yearfrom")
            On Error GoTo 0

            ' The year-start range ends the day before cdtt, so it covers only what happened
            ' before the balance date. For example, a cdtt on the 10th gives a range ending on the
            ' 9th.
            Dim cdtt1 As Date = cdtt.AddDays(-1)

            ' The invariant culture with MM-dd-yyyy writes month first whatever the machine locale
            ' is. For example, the fifth of March becomes 03-05 followed by the year, inside #
            ' marks.
            Dim dts As String = "#" & ccdt1.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture) & "# And #" & cdtt1.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture) & "#"
            Dim t As String = " # " & P_Dt1 & "# and # " & P_Dt2 & " # "

            dtmjournaldetail_mjournal = New DataTable
            dtfooterdetail = New DataTable
            dtjournaldetail_journal = New DataTable
            dtvoucherdetail_voucher = New DataTable
            dtmoneydetail_money = New DataTable
            dttransferout = New DataTable
            dtcredit = New DataTable
            dtpurchase = New DataTable
            dtdebit = New DataTable
            dttransferin = New DataTable
            dtsale = New DataTable


            Str = "select wholesale.gross as saletot,pcode from  wholesale where invdate between " & t
            dtwholesale = New DataTable
            dtwholesale = FillTable(Str, con)

            Str = "select moneydetail.cramount as mtotfrom,moneydetail.dramount as mtotto,pcode from  moneydetail where mdate between  " & t
            dtmoneydetail = New DataTable
            dtmoneydetail = FillTable(Str, con)

            Str = "select voucherdetail.cramount as mtotfrom,voucherdetail.dramount as mtotto,pcode from  voucherdetail where mdate between  " & t
            dtvoucherdetail = New DataTable
            dtvoucherdetail = FillTable(Str, con)

            Str = "select journaldetail.cramount as mtotfrom,journaldetail.dramount as mtotto,pcode from  journaldetail where mdate between  " & t
            dtjournaldetail = New DataTable
            dtjournaldetail = FillTable(Str, con)

            Str = "select mjournaldetail.cramount as mtotfrom,mjournaldetail.dramount as mtotto,pcode from  mjournaldetail where mdate between  " & t
            dtmjournaldetail = New DataTable
            dtmjournaldetail = FillTable(Str, con)

            Str = "select cramount as vfromtot, dramount as vtotot, pcode from footerdetail where mdate between " & t
            dtfooterdetail2 = New DataTable
            dtfooterdetail2 = FillTable(Str, con)

            Str = "Select sale.gross As billtot,(sale.total-sale.prodwisediscount) as saleactot,pcode from sale where invdate between " & t
            dtsale2 = New DataTable
            dtsale2 = FillTable(Str, con)


            Str = "select gross as billtot,(total-prodwisediscount) as saleactot,pcode from transferout where invdate between " & t & "and postinginaccount = true"
            dttransferout2 = New DataTable
            dttransferout2 = FillTable(Str, con)

            ' purtot is the party-side invoice amount, puractot is the net document total, and
            ' puractotOad carries otheradj for account 6.
            Str = "select (purchase.invamt) as purtot,(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot,purchase.otheradj as puractotOad,pcode from purchase where sdate between " & t
            dtpurchase2 = New DataTable
            dtpurchase2 = FillTable(Str, con)

            Str = "select (transferin.invamt) as purtot,(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot,pcode from transferin where sdate between " & t & "and postinginaccount = true"
            dttransferin2 = New DataTable
            dttransferin2 = FillTable(Str, con)

            Str = "select (credit.gross) as purtot,(credit.amount - credit.lessdiscount) as saleactot,pcode from credit where creditdate between " & t & " and postinginaccount = true"
            dtcredit2 = New DataTable
            dtcredit2 = FillTable(Str, con)

            Str = "select (debit.gross) as purtot,(debit.amount-debit.lessdiscount) as puractot,pcode from debit where creditdate between " & t & "and postinginaccount = true"
            dtdebit2 = New DataTable
            dtdebit2 = FillTable(Str, con)

            ' The year-start tables filter on the header's mdate through a left join. A detail
            ' line with no header therefore has a null date and drops out. The report-range tables
            ' above filter on the detail's own mdate instead.
            Str = "select mjournaldetail.cramount as vfromtot,mjournaldetail.dramount as vtotot, mjournaldetail.pcode from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where mjournal.mdate between " & dts
            dtmjournaldetail_mjournal = FillTable(Str, con)

            Str = "select cramount as vfromtot, dramount as vtotot, pcode from footerdetail where mdate between " & dts
            dtfooterdetail = FillTable(Str, con)

            Str = "select journaldetail.cramount as vfromtot,journaldetail.dramount as vtotot , journaldetail.pcode from journaldetail left join journal on journaldetail.mno = journal.mno where journal.mdate between " & dts
            dtjournaldetail_journal = FillTable(Str, con)

            Str = "select voucherdetail.cramount as vfromtot,voucherdetail.dramount as vtotot, voucherdetail.pcode from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where voucher.mdate between " & dts
            dtvoucherdetail_voucher = FillTable(Str, con)

            ' Money lines use the aliases mfromtot and mtotot, unlike the vfromtot and vtotot of
            ' the other voucher tables. MR_ReturnBalance_ORG picks the right pair by checking
            ' table identity.
            Str = "select moneydetail.cramount as mfromtot,moneydetail.dramount as mtotot,moneydetail.pcode from moneydetail left join [money] on moneydetail.mno = [money].mno where [money].mdate between " & dts
            dtmoneydetail_money = FillTable(Str, con)

            Str = "select gross as billtot,(total-prodwisediscount) as saleactot,pcode from transferout where invdate between " & dts & "and postinginaccount = true"
            dttransferout = FillTable(Str, con)

            Str = "select (credit.gross) as purtot,(credit.amount - credit.lessdiscount) as saleactot,pcode from credit where creditdate between " & dts & " and postinginaccount = true"
            dtcredit = FillTable(Str, con)

            Str = "select (purchase.invamt) as purtot,(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot,purchase.otheradj as puractotOad,pcode from purchase where sdate between " & dts
            dtpurchase = FillTable(Str, con)

            Str = "select (debit.gross) as purtot,(debit.amount-debit.lessdiscount) as puractot,pcode from debit where creditdate between " & dts & "and postinginaccount = true"
            dtdebit = FillTable(Str, con)

            Str = "select (transferin.invamt) as purtot,(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot,pcode from transferin where sdate between " & dts & "and postinginaccount = true"
            dttransferin = FillTable(Str, con)

            Str = "Select sale.gross As billtot,(sale.total-sale.prodwisediscount) as saleactot,pcode from sale where invdate between " & dts
            dtsale = FillTable(Str, con)

        End Sub

        ''' <summary>
        ''' Maps a source-column key to a SUM over the report-range table for the given party.
        ''' Unknown keys give 0. For example, if party 12 has sale billtot 100 and 50 and wholesale
        ''' saletot 30, "sale.gross" gives 150 and "all.gross" gives 180.
        ''' </summary>
        Public Function getAmt(ByVal TableName As String, ByVal pcode As Integer) As Double

            Dim rs As Object
            If TableName = "moneydetail.dramount" Then
                rs = dtmoneydetail.Compute("SUM(mtotto)", "pcode=" & pcode)
            ElseIf TableName = "moneydetail.cramount" Then
                rs = dtmoneydetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)
            ElseIf TableName = "voucherdetail.dramount" Then
                rs = dtvoucherdetail.Compute("SUM(mtotto)", "pcode=" & pcode)
            ElseIf TableName = "voucherdetail.cramount" Then
                rs = dtvoucherdetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)
            ElseIf TableName = "journaldetail.dramount" Then
                rs = dtjournaldetail.Compute("SUM(mtotto)", "pcode=" & pcode)
            ElseIf TableName = "mjournaldetail.dramount" Then
                rs = dtmjournaldetail.Compute("SUM(mtotto)", "pcode=" & pcode)
            ElseIf TableName = "footerdetail.dramount" Then
                rs = dtfooterdetail2.Compute("SUM(vtotot)", "pcode=" & pcode)

            ElseIf TableName = "journaldetail.cramount" Then
                rs = dtjournaldetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)
            ElseIf TableName = "mjournaldetail.cramount" Then
                rs = dtmjournaldetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)
            ElseIf TableName = "footerdetail.cramount" Then
                rs = dtfooterdetail2.Compute("SUM(vfromtot)", "pcode=" & pcode)

            ElseIf TableName = "sale.gross" Then
                rs = dtsale2.Compute("SUM(billtot)", "pcode=" & pcode)
            ElseIf TableName = "wholesale.gross" Then
                rs = dtwholesale.Compute("SUM(saletot)", "pcode=" & pcode)
            ElseIf TableName = "transferout.gross" Then
                rs = dttransferout2.Compute("SUM(billtot)", "pcode=" & pcode)

            ElseIf TableName = "purchase.invamt" Then
                rs = dtpurchase2.Compute("SUM(purtot)", "pcode=" & pcode)
            ElseIf TableName = "transferin.invamt" Then
                rs = dttransferin2.Compute("SUM(purtot)", "pcode=" & pcode)
            ElseIf TableName = "credit.gross" Then
                rs = dtcredit2.Compute("SUM(purtot)", "pcode=" & pcode)
            ElseIf TableName = "debit.gross" Then
                rs = dtdebit2.Compute("SUM(purtot)", "pcode=" & pcode)

            ElseIf TableName = "detail.cramount" Then
                ' The combined keys wrap every part in NullHandle, because a source with no rows
                ' for the party returns DBNull. NullHandle makes that source count as 0 in the
                ' sum.
                rs = NullHandle(dtmoneydetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)) + NullHandle(dtvoucherdetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)) + NullHandle(dtjournaldetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)) + NullHandle(dtmjournaldetail.Compute("SUM(mtotfrom)", "pcode=" & pcode)) + NullHandle(dtfooterdetail2.Compute("SUM(vfromtot)", "pcode=" & pcode))
            ElseIf TableName = "detail.dramount" Then
                rs = NullHandle(dtmoneydetail.Compute("SUM(mtotto)", "pcode=" & pcode)) + NullHandle(dtvoucherdetail.Compute("SUM(mtotto)", "pcode=" & pcode)) + NullHandle(dtjournaldetail.Compute("SUM(mtotto)", "pcode=" & pcode)) + NullHandle(dtmjournaldetail.Compute("SUM(mtotto)", "pcode=" & pcode)) + NullHandle(dtfooterdetail2.Compute("SUM(vtotot)", "pcode=" & pcode))

            ElseIf TableName = "all.gross" Then
                rs = NullHandle(dtsale2.Compute("SUM(billtot)", "pcode=" & pcode)) + NullHandle(dtwholesale.Compute("SUM(saletot)", "pcode=" & pcode)) + NullHandle(dttransferout2.Compute("SUM(billtot)", "pcode=" & pcode)) + NullHandle(dtdebit2.Compute("SUM(purtot)", "pcode=" & pcode))
            ElseIf TableName = "all.invamt" Then
                rs = NullHandle(dtpurchase2.Compute("SUM(purtot)", "pcode=" & pcode)) + NullHandle(dttransferin2.Compute("SUM(purtot)", "pcode=" & pcode)) + NullHandle(dtcredit2.Compute("SUM(purtot)", "pcode=" & pcode))
            Else
                rs = 0
            End If

            ' The single-key branches are not wrapped, so this check turns a no-match DBNull into
            ' 0. The Object is then converted to Double on return.
            If IsDBNull(rs) Then Return 0
            Return rs

        End Function

        ''' <summary>
        ''' Returns the balance of account acc at the start of cdtt, debit positive, by the rules of
        ''' MR_ReturnBalance_Org worked over the tables the constructor loaded for the year start to
        ''' the day before cdtt.
        ''' </summary>
        Public Function MR_ReturnBalance_ORG(ByVal acc As Integer, ByVal cdtt As Date) As Double
            ' This filter is applied to every per-party sum below. The fixed-account sums use an
            ' empty filter, which takes all rows.
            Dim f As String = "pcode=" & acc
            Dim party() As DataRow = dtParty.Select(f)
            ' An account missing from party has no opening, so it returns 0 before any other step.
            If party.Length = 0 Then Return 0
            ' Opening is debit minus credit. For example, dropening 500 and cropening 200 give
            ' 300.
            Dim balance As Double = Val(NullHandle(party(0)("dropening"))) - Val(NullHandle(party(0)("cropening")))
            ' Format rounds the stock value to two decimals before it is added. For example, ss2
            ' of 1234.567 adds 1234.57.
            If acc = 4 And dtprodstockopening.Rows.Count > 0 Then balance = balance + CDbl(Format(NullHandle(dtprodstockopening.Rows(0)("ss2")), "#########0.00"))
            ' When the year starts on or after cdtt, no movement lies before the date, so only the
            ' opening is returned.
            If ccdt1 >= cdtt Then Return balance
            ' Sales, transfers out and debit notes are debits of a party of type 1 or 2; purchases,
            ' transfers in and credit notes are its credits.
            If Val(NullHandle(party(0)("accounttype"))) = 1 Or Val(NullHandle(party(0)("accounttype"))) = 2 Then
                balance = balance + NullHandle(dtsale.Compute("SUM(billtot)", f)) + NullHandle(dttransferout.Compute("SUM(billtot)", f)) + NullHandle(dtdebit.Compute("SUM(purtot)", f))
                ' For example, a type 1 party with sales of 1000 and purchases of 400 moves by
                ' +600. The account-number checks below run independently, so one account can take
                ' both this block and a fixed-account block.
                balance = balance - NullHandle(dtpurchase.Compute("SUM(purtot)", f)) - NullHandle(dttransferin.Compute("SUM(purtot)", f)) - NullHandle(dtcredit.Compute("SUM(purtot)", f))
            End If
            ' The fixed accounts take the document totals of every party.
            If acc = 2 Then balance = balance + NullHandle(dtpurchase.Compute("SUM(puractot)", "")) + NullHandle(dttransferin.Compute("SUM(puractot)", ""))
            If acc = 3 Then balance = balance - NullHandle(dtsale.Compute("SUM(saleactot)", "")) - NullHandle(dttransferout.Compute("SUM(saleactot)", ""))
            If acc = 7 Then balance = balance + NullHandle(dtcredit.Compute("SUM(saleactot)", ""))
            If acc = 6 Then
                ' Purchase other adjustments, sign dropped, stand in for the debit notes when any exist.
                Dim adj As Object = dtpurchase.Compute("SUM(puractotOad)", "")
                ' adj is DBNull only when no purchase row in the range has an otheradj value. For
                ' example, a sum of −75 lowers the balance by 75, exactly as 75 would.
                If IsDBNull(adj) Then balance = balance - NullHandle(dtdebit.Compute("SUM(puractot)", "")) Else balance = balance - Math.Abs(adj)
            End If
            ' For each party, debits are added and credits subtracted across all five year-start
            ' voucher tables. For example, 300 debit and 120 credit raise the balance by 180.
            For Each dt As DataTable In New DataTable() {dtmoneydetail_money, dtvoucherdetail_voucher, dtjournaldetail_journal, dtmjournaldetail_mjournal, dtfooterdetail}
                ' Is compares references, which is how the money table is told apart so that its
                ' own column names are used.
                Dim money As Boolean = dt Is dtmoneydetail_money
                balance = balance + NullHandle(dt.Compute(If(money, "SUM(mtotot)", "SUM(vtotot)"), f)) - NullHandle(dt.Compute(If(money, "SUM(mfromtot)", "SUM(vfromtot)"), f))
            Next
            Return balance
        End Function

    End Class

End Class
