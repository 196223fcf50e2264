' Computes a party's ledger balance as it stands at the start of a given date, using ADO queries
' on one connection that the function opens itself. The balance starts from the party's Dr opening
' minus its Cr opening. Sums of bills, transfers, credit and debit notes and ledger entries dated
' from the company's year start to the day before the given date are then added or subtracted. The
' party and company rows come from clones of recordsets the caller passes in, or else from fresh
' queries. Party codes 2, 3, 4, 6 and 7 also pull totals that cover every party. All paths pass
' through the closeall label, which closes each open recordset and the connection before the
' result is set.
Imports System.Data.OleDb
Imports System.Math
Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' The function has no As clause, so it returns an Object holding a Double. acc is the party's
    ''' pcode and also picks the extra branches below. cdtt is the as-of date. showsale and showtout
    ''' switch the sale and transfer-out sums, and the two optional recordsets let a caller reuse
    ''' party and company tables that are already loaded.
    ''' </summary>
    Function MR_ReturnBalance(ByVal constring As String, ByRef acc As Integer, ByRef cdtt As Date, Optional ByRef showsale As Object = 1, Optional ByRef showtout As Object = 1, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A connection or query that cannot open raises to the caller. A missing company row or a
        ' NULL opening is skipped.
        On Error GoTo 0
        Dim sqlstr1, sqlstr2, sqlstr3, sqlstr4, sqlstr5 As Object
        Dim errlogObj As New clsPmsErrorLog
        Dim Mycn As New ADODB.Connection
        ' This one connection serves every query below, including when both recordsets are passed
        ' in, and it stays open until closeall.
        Mycn.Open(constring)

        Dim acttype As Integer
        Dim dtfrom, dtdate As Date
        Dim sqlstr As String
        Dim payable, receivable, jvcr, jvdr, openingactotbalance As Double
        Dim touttot, debittot, tinactot, creditactot, ptot, tintot, toutactot, salesactot, credittot, otheradj, others As Double
        Dim openingbalance, salectot, ledgerdr, purchaseactot, ledgercr As Double
        ' Each query has its own recordset. closeall checks and closes every recordset declared
        ' here, whichever path reaches it.
        Dim rst5 As New ADODB.Recordset
        Dim rst1 As New ADODB.Recordset
        Dim rst2 As New ADODB.Recordset
        Dim rst3 As New ADODB.Recordset
        Dim rst4 As New ADODB.Recordset
        Dim rct2pur As New ADODB.Recordset
        Dim rct2pur2 As New ADODB.Recordset
        Dim rct2slr2 As New ADODB.Recordset
        Dim rct2tin As New ADODB.Recordset
        Dim rct3 As New ADODB.Recordset
        Dim rct2cr As New ADODB.Recordset
        Dim rct1 As New ADODB.Recordset
        Dim rct2slr As New ADODB.Recordset
        Dim rct2Misc As New ADODB.Recordset
        Dim rct2MiscRet As New ADODB.Recordset
        Dim rct2jvc As New ADODB.Recordset
        Dim rct2jvc2 As New ADODB.Recordset
        Dim rct4 As New ADODB.Recordset
        Dim rct5 As New ADODB.Recordset
        Dim rct6 As New ADODB.Recordset
        Dim rct7 As New ADODB.Recordset
        Dim rct8 As New ADODB.Recordset
        Dim RsCompany As New ADODB.Recordset
        Dim rct9 As New ADODB.Recordset
        Dim RsPrimary As New ADODB.Recordset

        payable = 0
        receivable = 0
        jvcr = 0
        jvdr = 0
        openingactotbalance = 0
        salectot = 0
        openingbalance = 0
        'SENT MASTER TABLE ADODB RECORDSET PARAMETER TO INCREASE SPEED
        If Not IsNothing(xMytablep333) Then
            RsPrimary = Nothing
            RsPrimary = New ADODB.Recordset
            ' Filtering the clone restricts only the clone's own cursor, so the caller's recordset
            ' is left as it was. For example, acc 15 gives the filter "pcode =15".
            RsPrimary = xMytablep333.Clone(ADODB.LockTypeEnum.adLockUnspecified)
            RsPrimary.Filter = "pcode =" & acc
        Else
            sqlstr = "select * from party where pcode=" & acc & " order by pname"
            RsPrimary = Nothing
            RsPrimary = New ADODB.Recordset
            RsPrimary.Open(sqlstr, Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If


        If Not IsNothing(xMytablec11000) Then
            RsCompany = Nothing
            RsCompany = New ADODB.Recordset
            ' The clone is not filtered, so yearfrom is read from the row the cursor starts on.
            RsCompany = xMytablec11000.Clone(ADODB.LockTypeEnum.adLockUnspecified)
        Else
            sqlstr = "select * from company"
            RsCompany = Nothing
            RsCompany = New ADODB.Recordset
            RsCompany.Open(sqlstr, Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If


        ' With no matching party the function jumps to the closing block without summing any
        ' totals, so the caller gets 0.
        If RsPrimary.RecordCount <= 0 Then
            GoTo closeall
        End If
        ' If any read below fails, its variable keeps its default. With no company row, dtfrom
        ' stays the default Date, so the year-start check fails and the ranged sums start from
        ' that earliest date.
        On Error Resume Next
        acttype = RsPrimary.Fields!accounttype.Value
        ' Every range below ends on the day before cdtt, and Between is inclusive. Entries dated
        ' cdtt itself are therefore left out, which gives the balance at the start of that day.
        dtdate = cdtt.AddDays(-1)
        dtfrom = RsCompany.Fields!yearfrom.Value

        ' A positive result is a debit balance. For example, dropening 500 and cropening 200 give
        ' 300.
        openingbalance = RsPrimary.Fields!dropening.Value - RsPrimary.Fields!cropening.Value
        On Error GoTo 0
        ' This test is on the party code, not on the account type. Code 4 also adds the value of
        ' opening stock at purchase rate, with free quantity counted. For example, quantity 10,
        ' free 2 and rate 5.00 add 60.00.
        If acc = 4 Then
            rst5 = Nothing
            rst5 = New ADODB.Recordset
            rst5.Open("Select sum((quantity+quantityfree) *purchaserate) As ss2 from prodstockopening ", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An empty prodstockopening makes the sum NULL, and IsNumeric rejects NULL, so nothing
            ' is added.
            If IsNumeric(rst5.Fields!ss2.Value) Then
                ' Format rounds to two decimals and returns a string, which is converted back to a
                ' number on the addition. For example, 1234.567 becomes 1234.57.
                openingbalance = openingbalance + Format(rst5.Fields!ss2.Value, "#########0.00")
            End If
        End If

        ' When the year start is on or after cdtt, the range dtfrom to dtdate could hold nothing.
        ' The opening alone is returned, and the later assignment at the end gives the same value.
        If dtfrom >= cdtt Then
            openingactotbalance = openingbalance
            MR_ReturnBalance = openingactotbalance
            GoTo closeall
        End If

        'Payable
        If RsPrimary.Fields!accounttype.Value = 1 Or RsPrimary.Fields!accounttype.Value = 2 Then
            ' Only the value 1 sums the party's sales. Any other value opens the placeholder query
            ' below instead.
            If showsale = 1 Then
                If rst1.State = 1 Then rst1.Close()
                rst1 = Nothing
                rst1 = New ADODB.Recordset
                ' Access date literals are month first, so every date filter below writes its
                ' dates #mm-dd-yyyy#, whatever the machine's short date layout.
                rst1.Open("Select sum(sale.gross) As billtot from sale where invdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# And pcode = " & LTrim(Str(acc)), Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                If rst1.State = 1 Then rst1.Close()
                rst1 = Nothing
                rst1 = New ADODB.Recordset
                ' The placeholder returns the literal 0 as billtot, so the shared reading step
                ' below works for both branches unchanged.
                rst1.Open("Select 0 As billtot from sale where invno='0' and pcode = " & LTrim(Str(acc)), Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If
            If showtout = 1 Then
                If rst2.State = 1 Then rst2.Close()
                rst2 = Nothing
                rst2 = New ADODB.Recordset
                rst2.Open("select sum(transferout.gross) as billtot from transferout where invdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                If rst2.State = 1 Then rst2.Close()
                rst2 = Nothing
                rst2 = New ADODB.Recordset
                rst2.Open("select 0 as billtot from transferout where invno='0'  and postinginaccount = true and pcode = " & LTrim(Str(acc)), Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If
            If rst3.State = 1 Then rst3.Close()
            rst3 = Nothing
            rst3 = New ADODB.Recordset
            ' Purchases filter on sdate and count whatever their postinginaccount flag. Transfers
            ' in and out and credit and debit notes count only when postinginaccount is true.
            rst3.Open("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and pcode = " & LTrim(Str(acc)), Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rst4.State = 1 Then rst4.Close()
            rst4 = Nothing
            rst4 = New ADODB.Recordset
            rst4.Open("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true " & "and pcode = " & LTrim(Str(acc)), Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rct2pur.State = 1 Then rct2pur.Close()
            rct2pur = Nothing
            rct2pur = New ADODB.Recordset
            ' Credit-note gross ends up on the subtracted side of the balance as credittot.
            ' Debit-note gross is added as debittot.
            rct2pur.Open("select sum(credit.gross) as purtot from credit where creditdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rct2pur2.State = 1 Then rct2pur2.Close()
            rct2pur2 = Nothing
            rct2pur2 = New ADODB.Recordset
            rct2pur2.Open("select sum(debit.gross) as purtot from debit where creditdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Sum returns NULL when no row falls in the range, so every total read here becomes 0
            ' in that case. A non-NULL total is rounded to two decimals through Format.
            If IsDBNull(rst1.Fields!billtot.Value) Then
                salectot = 0
            Else
                salectot = Format(rst1.Fields!billtot.Value, "#########0.00")
            End If
            If IsDBNull(rst2.Fields!billtot.Value) Then
                touttot = 0
            Else
                touttot = Format(rst2.Fields!billtot.Value, "#########0.00")
            End If
            If IsDBNull(rct2pur2.Fields!purtot.Value) Then
                debittot = 0
            Else
                debittot = Format(rct2pur2.Fields!purtot.Value, "#########0.00")
            End If
            If IsDBNull(rct2pur.Fields!purtot.Value) Then
                credittot = 0
            Else
                credittot = Format(rct2pur.Fields!purtot.Value, "#########0.00")
            End If
            If IsDBNull(rst3.Fields!purtot.Value) Then
                ptot = 0
            Else
                ptot = Format(rst3.Fields!purtot.Value, "#########0.00")
            End If
            If IsDBNull(rst4.Fields!purtot.Value) Then
                tintot = 0
            Else
                tintot = Format(rst4.Fields!purtot.Value, "#########0.00")
            End If
        End If


        ' These two are reset explicitly. The other branch totals rely on the Double default of 0
        ' when their branch does not run.
        purchaseactot = 0
        salesactot = 0


        ' The queries in these party-code branches have no pcode filter, so each one totals the
        ' bills of every party in the range.
        If acc = 2 Then
            If rct2slr2.State = 1 Then rct2slr2.Close()
            rct2slr2 = Nothing
            rct2slr2 = New ADODB.Recordset
            ' Net purchase value per bill is total + exciseamt + kotamt - proddis; its sum is
            ' added to the balance as purchaseactot.
            rct2slr2.Open("select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An empty range leaves purchaseactot at 0.
            If IsDBNull(rct2slr2.Fields!puractot.Value) Then
            Else
                purchaseactot = Format(rct2slr2.Fields!puractot.Value, "#########0.00")
            End If
            If rct2tin.State = 1 Then rct2tin.Close()
            rct2tin = Nothing
            rct2tin = New ADODB.Recordset
            rct2tin.Open("select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true ", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A NULL sum leaves tinactot at its default 0.
            If IsDBNull(rct2tin.Fields!puractot.Value) Then
            Else
                tinactot = Format(rct2tin.Fields!puractot.Value, "#########0.00")
            End If
        ElseIf acc = 6 Then
            ' For code 6, net debit notes (amount minus lessdiscount) go into others, which is
            ' subtracted from the balance.
            others = 0
            If rct3.State = 1 Then rct3.Close()
            rct3 = Nothing
            rct3 = New ADODB.Recordset
            rct3.Open("select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true ", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDBNull(rct3.Fields!puractot.Value) Then
            Else
                others = CDbl(Format(rct3.Fields!puractot.Value, "#########0.00"))
            End If
            ' rct3 is closed here so that it can be replaced and reused for the purchase otheradj
            ' query.
            If rct3.State = 1 Then rct3.Close()

            ' otheradj is consulted only when the debit-note total is exactly 0, so at most one of
            ' others and otheradj is ever non-zero.
            If others = 0 Then
                rct3 = Nothing
                rct3 = New ADODB.Recordset
                rct3.Open("select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# ", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If IsDBNull(rct3.Fields!puractot.Value) Then
                Else
                    ' The sum is taken as its absolute value before it is subtracted. For example,
                    ' a sum of -25.50 becomes 25.50, and so does +25.50.
                    If rct3.Fields!puractot.Value > 0 Then
                        otheradj = Format(rct3.Fields!puractot.Value, "#########0.00")
                    Else
                        otheradj = Format(rct3.Fields!puractot.Value * -1, "#########0.00")
                    End If
                End If
            End If

        ElseIf acc = 7 Then
            If rct2cr.State = 1 Then rct2cr.Close()
            rct2cr = Nothing
            rct2cr = New ADODB.Recordset
            ' For code 7, net credit notes (amount minus lessdiscount) are added to the balance as
            ' creditactot.
            rct2cr.Open("select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDBNull(rct2cr.Fields!saleactot.Value) = False Then
                creditactot = Format(rct2cr.Fields!saleactot.Value, "#########0.00")
            End If


        ElseIf acc = 3 Then
            ' Here only 0 picks the placeholder and any other value sums. This differs from the
            ' payable block, which sums only when showsale is 1.
            If showsale = 0 Then
                If rct1.State = 1 Then rct1.Close()
                rct1 = Nothing
                rct1 = New ADODB.Recordset
                rct1.Open("select 0 as saleactot from sale where invdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                If rct1.State = 1 Then rct1.Close()
                rct1 = Nothing
                rct1 = New ADODB.Recordset
                rct1.Open("select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If
            ' For code 3, sale totals net of prodwisediscount are subtracted from the balance as
            ' salesactot.
            If IsDBNull(rct1.Fields!saleactot.Value) = False Then
                salesactot = Format(rct1.Fields!saleactot.Value, "#########0.00")
            End If
            ' The same switching applies to transfers out: only 0 gives the placeholder.
            If showtout = 0 Then
                If rct2slr.State = 1 Then rct2slr.Close()
                rct2slr = Nothing
                rct2slr = New ADODB.Recordset
                rct2slr.Open("select 0 as saleactot from transferout where invdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true ", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                If rct2slr.State = 1 Then rct2slr.Close()
                rct2slr = Nothing
                rct2slr = New ADODB.Recordset
                rct2slr.Open("select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "# and postinginaccount = true ", Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If
            If IsDBNull(rct2slr.Fields!saleactot.Value) = False Then
                toutactot = Format(rct2slr.Fields!saleactot.Value, "#########0.00")
            End If

        End If
        ' Both recordsets for the ledger sums are reset here. This is done for every party and
        ' every account type.
        If rct2misc.State = 1 Then rct2misc.Close()
        rct2misc = Nothing
        rct2misc = New ADODB.Recordset
        If rct2miscret.State = 1 Then rct2miscret.Close()
        rct2miscret = Nothing
        rct2miscret = New ADODB.Recordset

        ' Each part sums one detail table's credit amounts for the party. Four of them take the
        ' date from their header table through mno, while footerdetail carries its own mdate.
        sqlstr1 = "select sum(moneydetail.cramount) as mfromtot from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
        sqlstr2 = "select sum(voucherdetail.cramount) as mfromtot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
        sqlstr3 = "select sum(journaldetail.cramount) as mfromtot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
        sqlstr4 = "select sum(footerdetail.cramount) as mfromtot from footerdetail where (mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
        sqlstr5 = "select sum(mjournaldetail.cramount) as mfromtot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
        ' Union all keeps all five one-row subtotals. With plain union, two tables that each
        ' summed 100.00 would collapse into one row, and the total would be 100 instead of 200.
        ' The outer Sum skips NULL subtotals and gives NULL only when all five are NULL.
        sqlstr = "select sum(mfromtot) as mfromtot2 from (" & sqlstr1 & " union all " & sqlstr2 & " union all " & sqlstr3 & " union all " & sqlstr4 & " union all " & sqlstr5 & ")"

        rct2misc.Open(sqlstr, Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' These are the same five sources as above, summed on dramount instead of cramount.
        sqlstr1 = "select sum(moneydetail.dramount) as mtotot from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
        sqlstr2 = "select sum(voucherdetail.dramount) as mtotot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
        sqlstr3 = "select sum(journaldetail.dramount) as mtotot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
        sqlstr4 = "select sum(footerdetail.dramount) as mtotot from footerdetail where (mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
        sqlstr5 = "select sum(mjournaldetail.dramount) as mtotot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(dtfrom, "MM-dd-yyyy") & "# and #" & Format(dtdate, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
        sqlstr = "select sum(mtotot) as mtotot2 from (" & sqlstr1 & " union all " & sqlstr2 & " union all " & sqlstr3 & " union all " & sqlstr4 & " union all " & sqlstr5 & ")"
        rct2miscret.Open(sqlstr, Mycn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' The credit total is subtracted in the formula below and the debit total is added. Each
        ' is 0 when the party has no entries in the range.
        If IsDBNull(rct2misc.Fields!mfromtot2.Value) Then
            ledgercr = 0
        Else
            ledgercr = Format(rct2misc.Fields!mfromtot2.Value, "#########0.00")
        End If
        If IsDBNull(rct2miscret.Fields!mtotot2.Value) Then
            ledgerdr = 0
        Else
            ledgerdr = Format(rct2miscret.Fields!mtotot2.Value, "#########0.00")
        End If


        ' Net balance: debit-side amounts are added and credit-side amounts subtracted. Example:
        ' opening 1000.00, ledgerdr 500.00, salectot 2000.00, ledgercr 1500.00 and ptot 300.00
        ' give 1000 + 500 + 2000 - 1500 - 300 = 1700.00. Any term that no branch filled stays 0.
        openingactotbalance = ledgerdr + salectot + touttot + openingbalance + debittot + purchaseactot + tinactot + creditactot - (ledgercr + ptot + tintot + toutactot + salesactot + credittot + otheradj + others)


' This label is reached by falling through after the formula, or by a jump from the no-party or
' year-start paths. On the no-party path openingactotbalance is still 0.
closeall:
        If Not IsNothing(rct2misc) Then
            ' A State of 1 means the recordset is open. Recordsets that were never opened are
            ' skipped.
            If rct2misc.State = 1 Then
                rct2misc.Close()
                rct2misc = Nothing
            End If
        End If
        If Not IsNothing(rct2miscret) Then
            If rct2miscret.State = 1 Then
                rct2miscret.Close()
                rct2miscret = Nothing
            End If
        End If
        If Not IsNothing(rct2jvc) Then
            If rct2jvc.State = 1 Then
                rct2jvc.Close()
                rct2jvc = Nothing
            End If
        End If
        If Not IsNothing(rct2jvc2) Then
            If rct2jvc2.State = 1 Then
                rct2jvc2.Close()
                rct2jvc2 = Nothing
            End If
        End If
        If Not IsNothing(rct4) Then
            If rct4.State = 1 Then
                rct4.Close()
                rct4 = Nothing
            End If
        End If
        If Not IsNothing(rct5) Then
            If rct5.State = 1 Then
                rct5.Close()
                rct5 = Nothing
            End If
        End If
        If Not IsNothing(rct6) Then
            If rct6.State = 1 Then
                rct6.Close()
                rct6 = Nothing
            End If
        End If
        If Not IsNothing(rct7) Then
            If rct7.State = 1 Then
                rct7.Close()
                rct7 = Nothing
            End If
        End If
        If Not IsNothing(rct8) Then
            If rct8.State = 1 Then
                rct8.Close()
                rct8 = Nothing
            End If
        End If
        If Not IsNothing(rct9) Then
            If rct9.State = 1 Then
                rct9.Close()
                rct9 = Nothing
            End If
        End If
        If Not IsNothing(rct2slr) Then
            If rct2slr.State = 1 Then
                rct2slr.Close()
                rct2slr = Nothing
            End If
        End If
        If Not IsNothing(rct1) Then
            If rct1.State = 1 Then
                rct1.Close()
                rct1 = Nothing
            End If
        End If
        If Not IsNothing(rct2cr) Then
            If rct2cr.State = 1 Then
                rct2cr.Close()
                rct2cr = Nothing
            End If
        End If
        If Not IsNothing(rct3) Then
            If rct3.State = 1 Then
                rct3.Close()
                rct3 = Nothing
            End If
        End If
        If Not IsNothing(rct2tin) Then
            If rct2tin.State = 1 Then
                rct2tin.Close()
                rct2tin = Nothing
            End If
        End If
        If Not IsNothing(rct2slr2) Then
            If rct2slr2.State = 1 Then
                rct2slr2.Close()
                rct2slr2 = Nothing
            End If
        End If
        If Not IsNothing(rst3) Then
            If rst3.State = 1 Then
                rst3.Close()
                rst3 = Nothing
            End If
        End If
        If Not IsNothing(rst4) Then
            If rst4.State = 1 Then
                rst4.Close()
                rst4 = Nothing
            End If
        End If
        If Not IsNothing(rct2pur) Then
            If rct2pur.State = 1 Then
                rct2pur.Close()
                rct2pur = Nothing
            End If
        End If
        If Not IsNothing(rct2pur2) Then
            If rct2pur2.State = 1 Then
                rct2pur2.Close()
                rct2pur2 = Nothing
            End If
        End If
        If Not IsNothing(rst2) Then
            If rst2.State = 1 Then
                rst2.Close()
                rst2 = Nothing
            End If
        End If
        If Not IsNothing(rst1) Then
            If rst1.State = 1 Then
                rst1.Close()
                rst1 = Nothing
            End If
        End If
        If Not IsNothing(rst5) Then
            If rst5.State = 1 Then
                rst5.Close()
                rst5 = Nothing
            End If
        End If
        If Not IsNothing(RsCompany) Then
            If RsCompany.State = 1 Then
                RsCompany.Close()
                RsCompany = Nothing
            End If
        End If
        ' The party and company recordsets are closed here whether they were opened by a query or
        ' cloned from the caller's recordset.
        If Not IsNothing(RsPrimary) Then
            If RsPrimary.State = 1 Then
                RsPrimary.Close()
                RsPrimary = Nothing
            End If
        End If
        If Not IsNothing(Mycn) Then
            ' The connection reference is released in both branches, whether or not it was still
            ' open.
            If Mycn.State = 1 Then
                Mycn.Close()
                Mycn = Nothing
            Else
                Mycn = Nothing
            End If
        End If
        ' The result is assigned after cleanup.
        MR_ReturnBalance = openingactotbalance
close1:
    End Function

End Class
