' Works out a net debit balance for the parties of one account type (acc) over a date range. It
' adds the summed party opening balances, the group's ledger debits and a sale-side discount
' total, then subtracts the group's ledger credits and purchase-side discount total. The caller
' may pass preloaded party and company recordsets, which are cloned; otherwise both are queried
' over a connection opened from constring, which is closed on each normal way out. The company's
' yearfrom value decides whether any movement is counted at all. Every total is one SQL query,
' with #-delimited date literals, that adds per-table sums joined by union all.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The result is two-decimal text on the main path, an unformatted Double on the early exit,
    ''' and Nothing when the account type has no parties. cdtt is the start of the movement range
    ''' and cdtt2 its end, and both ends count because every query uses between.
    ''' </summary>
    Public Function MR_ExpenseInDirectOpng(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A failing statement raises its error to the caller, so no total built from partial sums
        ' is returned in its place. A missing company row is skipped.
        On Error GoTo 0

        ' All of these are late-bound Object variables. Several hold either 0 or formatted text,
        ' and the final CDbl calls turn both back into numbers.
        Dim saledisc, xpurchasedisc, xpurchaseexpense, xsaleexpense, saledisctot, purdisctot, xpurchasediscol, xpurchasediscocl, xsaleexpensecl, xsaleexpensecol, xadd, ledgercr, ledgerdr As Object
        Dim mainfromtot, mainfromtot2, maintotot, maintotot2, sfrdate, fromtot, fromtot2, totot, totot2, mfromdr, mfromcr, mcrdr, mcommondr, mcommoncr As Object
        Dim fromdt As DateTime
        Dim todt As DateTime
        Dim errlog As New clsPmsErrorLog
        Dim mss As Object
        ' One connection serves every query below.
        Dim mycn As New ADODB.Connection
        mycn.Open(constring)
        Dim Mytable As New ADODB.Recordset
        Dim Mytable2 As New ADODB.Recordset
        Dim Mytable3 As New ADODB.Recordset
        Dim Mytable5 As New ADODB.Recordset
        Dim Mytable6 As New ADODB.Recordset
        Dim Mytable7 As New ADODB.Recordset
        Dim Mytable8 As New ADODB.Recordset
        Dim Mytable9 As New ADODB.Recordset
        Dim Mytable10 As New ADODB.Recordset
        Dim Mytable11 As New ADODB.Recordset
        Dim Mytable12 As New ADODB.Recordset
        Dim Mytable13 As New ADODB.Recordset
        Dim Mytable14 As New ADODB.Recordset
        Dim Mytable15 As New ADODB.Recordset
        Dim Mytable16 As New ADODB.Recordset
        Dim Mytable17 As New ADODB.Recordset
        Dim Mytable18 As New ADODB.Recordset
        Dim Mytable19 As New ADODB.Recordset
        Dim Mytable20 As New ADODB.Recordset
        Dim Mytable22 As New ADODB.Recordset
        Dim Mytable23 As New ADODB.Recordset
        Dim xcdtt As Double = 0
        Dim xcdttp333 As Double = 0
        Dim xpcdtt As Double = 0
        Dim xpcdttcc11000 As Double = 0

        ' Holds the result before it is formatted.
        Dim lop As Double = 0

        Dim opng As Object
        Dim sql1 As Object
        Dim sql2 As Object
        Dim sql3 As Object

        saledisctot = 0
        opng = 0

        ' A recordset passed in by the caller is cloned, so the filter below applies only to the
        ' clone. Without one, the party table is queried for this account type.
        If IsNothing(xMytablep333) = False Then
            Mytable20 = Nothing
            Mytable20 = New ADODB.Recordset
            Mytable20 = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            ' For acc 11 the filter text is "accounttype =11".
            Mytable20.Filter = "accounttype =" & acc
        Else
            mss = "select * from party where accounttype=" & acc & " order by pname"
            Mytable20 = Nothing
            Mytable20 = New ADODB.Recordset
            Mytable20.Open(mss, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        End If

        ' The company clone gets no filter, and only the yearfrom field of its current row is
        ' read.
        If IsNothing(xMytablec11000) = False Then
            Mytable8 = Nothing
            Mytable8 = New ADODB.Recordset
            Mytable8 = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            mss = "select * from company"
            Mytable8 = Nothing
            Mytable8 = New ADODB.Recordset
            Mytable8.Open(mss, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' With no party of this type, nothing is computed and the Else branch only closes the open
        ' objects.
        If Mytable20.RecordCount > 0 Then

            ' fromdt holds the financial year start for the check below and is only later reset to
            ' the range start.
            todt = cdtt2
            ' If there is no current company row or yearfrom is null, the read fails silently.
            ' fromdt then keeps its default, the earliest DateTime, and the early exit below
            ' cannot fire.
            On Error Resume Next
            fromdt = Mytable8.Fields("yearfrom").Value
            On Error GoTo 0
            ' Openings are stored as separate debit and credit columns. For example, parties with
            ' dr 500/cr 200 and dr 0/cr 100 give a net debit opening of 200.
            mss = "select sum(dropening-cropening) as opng from party where accounttype=" & CStr(acc)
            Mytable7 = Nothing
            Mytable7 = New ADODB.Recordset
            Mytable7.Open(mss, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The invariant culture gives a period decimal point, which Val reads. A null sum
            ' becomes an empty string, which Val turns into 0.
            opng = Val(Convert.ToString(Mytable7.Fields("opng").Value, System.Globalization.CultureInfo.InvariantCulture))
            If Mytable7.State = 1 Then Mytable7.Close()
            ' A range that ends before the financial year starts has no movement to add, so the
            ' opening sum alone is returned.
            If fromdt > cdtt2 Then
                lop = opng
                If mycn.State = 1 Then
                    mycn.Close()
                    mycn = Nothing
                End If
                MR_ExpenseInDirectOpng = lop
                Exit Function
            End If
            ' From here fromdt is the start of the range and todt is its end.
            fromdt = cdtt
            ' The sale discount column name is set only for account type 11.
            If acc = 11 Then
                saledisc = "cashdiscount"
            End If

            ' The dates are written as #MM-dd-yyyy# date literals, whatever the machine's short
            ' date setting.
            sql1 = "select sum(sale." + saledisc + ") as billtot from  sale where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# "
            ' Transfers count only when postinginaccount is true, the same rule applied to
            ' transfers in and credits below.
            sql2 = "select sum(transferout." + saledisc + ") as billtot from  transferout where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and postinginaccount = true"
            sql3 = "select sum(wholesale." + saledisc + ") as billtot from  wholesale where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "#"

            ' Each inner select yields one sum row, and the outer sum skips nulls. For example,
            ' 200, null and 50 give 250, and the result is null only when all three are null.
            mss = "select sum(billtot) as billtot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & ")"

            If Mytable18.State = 1 Then Mytable18.Close()
            Mytable18 = Nothing
            Mytable18 = New ADODB.Recordset
            Mytable18.Open(mss, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' Purchase-side cash discounts come from purchases, transfers in and credits. Credits
            ' are dated by creditdate and the other two by sdate.
            sql1 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# "
            sql2 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and postinginaccount = true"
            sql3 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and postinginaccount = true"

            mss = "select sum(billtot) as billtot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & ")"

            If Mytable15.State = 1 Then Mytable15.Close()
            Mytable15 = Nothing
            Mytable15 = New ADODB.Recordset
            Mytable15.Open(mss, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            ' A null sum means no discounts in the range and counts as 0.
            If IsDBNull(Mytable18.Fields("billtot2").Value) = True Then
                saledisctot = 0
            Else
                ' Format returns text with two decimals, for example 1234.5 becomes "1234.50" (or
                ' "1234,50" where the culture writes a decimal comma). CDbl reads it back in the total.
                saledisctot = Format(Mytable18.Fields("billtot2").Value, "#########0.00")
            End If


            If IsDBNull(Mytable15.Fields("billtot2").Value) = True Then
                purdisctot = 0
            Else
                purdisctot = Format(Mytable15.Fields("billtot2").Value, "#########0.00")
            End If

            xpurchasediscol = 0

            xsaleexpensecl = 0
            xpurchasediscocl = 0

            xsaleexpensecol = 0
            mainfromtot = 0
            maintotot = 0
            ' Credits come from five sources: money, voucher and journal details joined to their
            ' headers by mno, footer details dated on their own rows, and mjournal details.
            ' Because groupaccount.groupaccno is tested in the where clause, detail rows whose
            ' party is outside the group are dropped, so these left joins keep only matching rows.
            ' Str puts a leading space before a non-negative number, and LTrim removes it.
            sql1 = "select sum(moneydetail.cramount) as mfromtot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            sql2 = "select sum(voucherdetail.cramount) as mfromtot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            sql3 = "select sum(journaldetail.cramount) as mfromtot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            mfromcr = "select sum(footerdetail.cramount) as mfromtot from  (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            mcommoncr = "select sum(mjournaldetail.cramount) as mfromtot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))


            ' The five credit sums are added the same way as the discount totals, so a source with
            ' no rows adds nothing.
            mss = "select sum(mfromtot) as mfromtot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & " union all " & mfromcr & " union all " & mcommoncr & ")"
            If Mytable17.State = 1 Then Mytable17.Close()
            Mytable17 = Nothing
            Mytable17 = New ADODB.Recordset
            Mytable17.Open(mss, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The debit queries mirror the credit ones source for source, reading dramount instead
            ' of cramount.
            sql1 = "select sum(moneydetail.dramount) as mtotot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            sql2 = "select sum(voucherdetail.dramount) as mtotot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            sql3 = "select sum(journaldetail.dramount) as mtotot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            mfromdr = "select sum(footerdetail.dramount) as mtotot from  (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            mcommondr = "select sum(mjournaldetail.dramount) as mtotot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between " & "#" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            mss = "select sum(mtotot) as mtotot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & " union all " & mfromdr & " union all " & mcommondr & ")"
            If Mytable16.State = 1 Then Mytable16.Close()
            Mytable16 = Nothing
            Mytable16 = New ADODB.Recordset
            Mytable16.Open(mss, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A null ledger sum means no entries in the range and counts as 0.
            If IsDBNull(Mytable16.Fields("mtotot2").Value) = True Then
                ledgerdr = 0
            Else
                ledgerdr = Format(Mytable16.Fields("mtotot2").Value, "#########0.00")
            End If
            If IsDBNull(Mytable17.Fields("mfromtot2").Value) = True Then
                ledgercr = 0
            Else
                ledgercr = Format(Mytable17.Fields("mfromtot2").Value, "#########0.00")
            End If

            ' For example, opening 1000, debits 500, sale discounts 200, credits 300 and purchase
            ' discounts 100 give 1000 + 500 + 200 - (300 + 100) = 1300.
            lop = CDbl(ledgerdr) + CDbl(opng) + CDbl(saledisctot) - (CDbl(ledgercr) + CDbl(purdisctot))

            ' Every recordset opened here is closed before the connection.
            If Mytable17.State = 1 Then Mytable17.Close()
            If Mytable16.State = 1 Then Mytable16.Close()

            If Mytable18.State = 1 Then Mytable18.Close()
            If Mytable15.State = 1 Then Mytable15.Close()

            If Mytable20.State = 1 Then Mytable20.Close()
            If Mytable8.State = 1 Then Mytable8.Close()
            If mycn.State = 1 Then
                mycn.Close()
                mycn = Nothing
            End If
            ' The result goes back as text, so 1300 becomes "1300.00", with the culture's decimal
            ' separator.
            MR_ExpenseInDirectOpng = Format(lop, "#########0.00")

            Exit Function
        Else
            ' No result is assigned on this path, so the caller receives Nothing.
            If Mytable20.State = 1 Then Mytable20.Close()
            If Mytable8.State = 1 Then Mytable8.Close()
            If mycn.State = 1 Then mycn.Close()
        End If

    End Function

End Class
