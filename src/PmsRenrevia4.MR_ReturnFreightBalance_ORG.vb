' Computes one party account's balance up to an end date and returns it as two-decimal text. It
' reads the party row and the company row, either from recordsets the caller passes in or by
' querying the open connection, and starts from the party's dropening minus cropening. If the
' company's yearfrom falls after the end date, that opening alone is returned. Otherwise it runs
' one SUM query per source table over the date range, adds the dramount, purchase, transfer-in and
' credit totals, and subtracts the cramount, sale, wholesale, transfer-out and debit totals. Each
' of the three return paths closes the connection first.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Takes a connection string, a party code acc and a start and end date (cdtt, cdtt2). The two
    ''' optional recordsets replace the party and company queries, so a caller that already holds
    ''' those tables saves two round trips. The Object result is left as Nothing when no party row
    ''' matches acc; otherwise it is a formatted balance string.
    ''' </summary>
    Function MR_ReturnFreightBalance_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A bad connection string or a failed query raises its error to the caller, so no balance
        ' built from zero totals is returned in its place. A missing company row or a NULL opening
        ' is skipped.
        On Error GoTo 0
        Dim clserr As New clsPmsErrorLog
        Dim consql As Object
        Dim cn As New ADODB.Connection
        ' The connection opens before the code knows whether the passed recordsets make it
        ' unneeded, so each return path below closes it again.
        cn.Open(constring)
        Dim delt, delt2 As Date
        Dim totalsaleamount, totalpurchaseamount, totaltransferinamount, blbalance, clbalance As Double
        Dim rsacc, rscompany, rspurchase, rssale, rscredit, rsdebit, rstransferout, rstransferin, rswholesale As New Recordset
        Dim rsmoneydetail, rsmoneydetail1, rsvoucherdetail, rsvoucherdetail1, rsfooterdetail, rsfooterdetail1, rsmjournaldetail, rsmjournaldetail1, rsjournaldetail, rsjournaldetail1 As New Recordset
        Dim mqlbamount, mqlb, vqlbamount, vqlb, prevamount, ftrpreviousbalance As Object
        Dim saleamount, accopening, dropening, cropening As Object
        Dim purchaseamount As Object
        Dim transferinamount As Object
        Dim transferoutamount As Object
        Dim wholesaleamount As Object
        Dim debitamount, creditamount, tinamount As Object
        Dim memberamount As Object
        Dim journalamount As Object
        Dim mfromamount, mtotamount, vfromamount, vtotamount, jfromamount, jtotamount As Object
        Dim mfromamount1, mtotamount1, vfromamount1, vtotamount1, jfromamount1, jtotamount1 As Object
        Dim sna, bal As Object
        Dim bal1, bal2, pct, field1, field2 As Object
        Dim nar As String
        Dim dt1, dt2 As Date
        Dim dt As Date
        Dim cldate As Object

        Dim mdate As Date

        totalsaleamount = 0
        totalpurchaseamount = 0
        totaltransferinamount = 0
        blbalance = 0
        clbalance = 0
        saleamount = 0
        ' Because accopening starts at zero, a failed opening read followed by the year-start
        ' branch still returns "0.00".
        accopening = 0


        ' IsNothing only tests whether a recordset was passed. A passed recordset with no row for
        ' acc still reaches the zero-count exit below.
        If Not IsNothing(xMytablep333) Then
            rsacc = Nothing
            rsacc = New ADODB.Recordset
            ' Clone gives a separate cursor over the caller's rows, so the Filter set next narrows
            ' only this copy and leaves the caller's own filter and position as they were.
            rsacc = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            ' After filtering, RecordCount counts only rows whose pcode equals acc, which the
            ' check below relies on. For acc 10 the filter text is "pcode =10".
            rsacc.Filter = "pcode =" & acc
        Else
            consql = "select * from party where pcode=" & acc & " order by pname"

            rsacc = Nothing
            rsacc = New ADODB.Recordset
            ' A static cursor is used so RecordCount reports a real count for the check below; a
            ' forward-only cursor would report -1.
            rsacc.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        If Not IsNothing(xMytablec11000) Then
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            ' No filter is applied here, so the fields are read from the clone's first row, just
            ' as the query branch reads the first company row.
            rscompany = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            consql = "select * from company"

            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If


        ' The test uses <= 0, so both zero and -1 end the call with cn closed and no value
        ' returned.
        If rsacc.RecordCount <= 0 Then
            If cn.State = 1 Then cn.Close() : cn = Nothing
            Exit Function
        End If

        ' mdate is the range end in every query below, and cdtt becomes the range start.
        mdate = cdtt2
        On Error Resume Next
        ' If the company recordset has no row, delt2 keeps Date's default of year 1. The
        ' comparison below is then false and the range branch runs.
        delt2 = rscompany.Fields.Item("yearfrom").Value
        ' If dropening is 500 and cropening is 200, accopening becomes 300. A Null on either side
        ' makes the subtraction fail, so the value stays 0.
        accopening = rsacc.Fields.Item("dropening").Value - rsacc.Fields.Item("cropening").Value
        On Error GoTo 0

        ' When yearfrom is later than the end date, nothing in the range is summed and the opening
        ' is the whole balance. An end date one day before yearfrom, for example, returns only the
        ' opening.
        If delt2 > cdtt2 Then
            clbalance = accopening

            If cn.State = 1 Then cn.Close() : cn = Nothing
            ' An opening of 300 is returned as "300.00". A negative opening keeps its sign, so
            ' -45.5 becomes "-45.50".
            MR_ReturnFreightBalance_ORG = Format(clbalance, "#########0.00")
        Else

            ' The range starts at the caller's cdtt and not at yearfrom, so transactions before
            ' cdtt are left out even within the year.
            delt = cdtt
            If acc = 10 Then 'only frieght party hs expense effect
                sna = "frieght"

            End If

            ' The date range is written as #MM-dd-yyyy# Access date literals, which Access reads
            ' month first. BETWEEN includes both end dates.
            consql = "select sum(sale." + sna + ") as billtot from  sale where invdate between " + "#" + Format(delt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(mdate, "MM-dd-yyyy") + "# "
            rssale = Nothing
            rssale = New ADODB.Recordset
            rssale.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            ' Purchase and transferin filter on their sdate column, while sale, transferout and
            ' wholesale filter on invdate.
            consql = "select sum(purchase." + sna + ") as billtot from  purchase where sdate between " + "#" + Format(delt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(mdate, "MM-dd-yyyy") + "# "

            rspurchase = Nothing
            rspurchase = New ADODB.Recordset
            rspurchase.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Only the transferout and transferin sums require postinginaccount = true. The sale,
            ' purchase and wholesale sums count every row in range.
            consql = "select sum(transferout." + sna + ") as billtot from  transferout where invdate between " + "#" + Format(delt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(mdate, "MM-dd-yyyy") + "# and postinginaccount = true"

            rstransferout = Nothing
            rstransferout = New ADODB.Recordset
            rstransferout.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            consql = "select sum(transferin." + sna + ") as billtot from  transferin where sdate between " + "#" + Format(delt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(mdate, "MM-dd-yyyy") + "# and postinginaccount = true"

            rstransferin = Nothing
            rstransferin = New ADODB.Recordset
            rstransferin.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            consql = "select sum(wholesale." + sna + ") as billtot from  wholesale where invdate between " + "#" + Format(delt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(mdate, "MM-dd-yyyy") + "#"

            rswholesale = Nothing
            rswholesale = New ADODB.Recordset
            rswholesale.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Credit sums its freight column and debit sums otheradj whatever sna holds, and both
            ' filter on a creditdate column and on postinginaccount = true.
            consql = "select sum(credit.freight) as billtot from  credit where creditdate between " & "#" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "# and postinginaccount = true"

            rscredit = Nothing
            rscredit = New ADODB.Recordset
            rscredit.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            consql = "select sum(debit.otheradj) as billtot from  debit where creditdate between " & "#" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "# and postinginaccount = true"


            rsdebit = Nothing
            rsdebit = New ADODB.Recordset
            rsdebit.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' SUM over no matching rows gives one row holding Null, so Null is read as zero. Other
            ' totals are kept as two-decimal text in the culture's decimal form and turned back
            ' into numbers with CDbl when the balance is worked out.
            If IsDBNull(rssale.Fields.Item("billtot").Value) Then
                saleamount = 0
            Else
                saleamount = Format(rssale.Fields.Item("billtot").Value, "#########0.00")
            End If

            If IsDBNull(rspurchase.Fields.Item("billtot").Value) Then
                purchaseamount = 0
            Else
                purchaseamount = Format(rspurchase.Fields.Item("billtot").Value, "########0.00")
            End If

            If IsDBNull(rstransferin.Fields.Item("billtot").Value) Then
                tinamount = 0
            Else
                tinamount = Format(rstransferin.Fields.Item("billtot").Value, "##########0.00")
            End If

            If IsDBNull(rscredit.Fields.Item("billtot").Value) Then
                creditamount = 0
            Else
                creditamount = Format(rscredit.Fields.Item("billtot").Value, "##########0.00")
            End If

            If IsDBNull(rsdebit.Fields.Item("billtot").Value) Then
                debitamount = 0
            Else
                debitamount = Format(rsdebit.Fields.Item("billtot").Value, "##########0.00")
            End If


            If IsDBNull(rswholesale.Fields.Item("billtot").Value) Then
                wholesaleamount = 0
            Else
                wholesaleamount = Format(rswholesale.Fields.Item("billtot").Value, "#########0.00")
            End If

            If IsDBNull(rstransferout.Fields.Item("billtot").Value) Then
                transferoutamount = 0
            Else
                transferoutamount = Format(rstransferout.Fields.Item("billtot").Value, "#########0.00")
            End If

            mfromamount = 0
            mtotamount = 0

            ' Each detail query sums one column over the detail rows whose mno belongs to a header
            ' row dated in range and whose pcode is the account. LTrim(Str(acc)) removes the
            ' leading space Str puts before a positive number, so 10 becomes "10".
            consql = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsmoneydetail = Nothing
            rsmoneydetail = New ADODB.Recordset
            rsmoneydetail.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            consql = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsmoneydetail1 = Nothing
            rsmoneydetail1 = New ADODB.Recordset
            rsmoneydetail1.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            consql = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsvoucherdetail = Nothing
            rsvoucherdetail = New ADODB.Recordset
            rsvoucherdetail.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            consql = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

            rsvoucherdetail1 = Nothing
            rsvoucherdetail1 = New ADODB.Recordset
            rsvoucherdetail1.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            ' The journal, footer and mjournal queries reuse the vfromtot and vtotot aliases, so
            ' the field names read below must match those aliases and not the table names.
            consql = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

            rsjournaldetail = Nothing
            rsjournaldetail = New ADODB.Recordset
            rsjournaldetail.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            consql = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsjournaldetail1.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' The footer subquery takes mno from footerdetail itself, so the date test runs
            ' against the detail rows' own mdate column.
            consql = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsfooterdetail = Nothing
            rsfooterdetail = New ADODB.Recordset
            rsfooterdetail.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            consql = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsfooterdetail1.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            consql = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

            rsmjournaldetail = Nothing
            rsmjournaldetail = New ADODB.Recordset
            rsmjournaldetail.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            consql = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(delt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(mdate, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

            rsmjournaldetail1 = Nothing
            rsmjournaldetail1 = New ADODB.Recordset
            rsmjournaldetail1.Open(consql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Each Null check below maps a sum with no matching rows to 0, so an account with no
            ' movement in one table adds nothing from it.
            If IsDBNull(rsmoneydetail.Fields.Item("mfromtot").Value) Then
                mfromamount = 0
            Else
                mfromamount = Format(rsmoneydetail.Fields.Item("mfromtot").Value, "##########0.00")
            End If

            If IsDBNull(rsvoucherdetail.Fields.Item("vfromtot").Value) Then
                vfromamount = 0
            Else
                vfromamount = Format(rsvoucherdetail.Fields.Item("vfromtot").Value, "#########0.00")
            End If

            If IsDBNull(rsmoneydetail1.Fields.Item("mtotot").Value) Then
                mtotamount = 0
            Else
                mtotamount = Format(rsmoneydetail1.Fields.Item("mtotot").Value, "#########0.00")
            End If

            If IsDBNull(rsvoucherdetail1.Fields.Item("vtotot").Value) Then
                vtotamount = 0
            Else
                vtotamount = Format(rsvoucherdetail1.Fields.Item("vtotot").Value, "##########0.00")
            End If

            If IsDBNull(rsjournaldetail.Fields.Item("vfromtot").Value) Then
                jfromamount = 0
            Else
                jfromamount = Format(rsjournaldetail.Fields.Item("vfromtot").Value, "##########0.00")
            End If

            If IsDBNull(rsjournaldetail1.Fields.Item("vtotot").Value) Then
                jtotamount = 0
            Else
                jtotamount = Format(rsjournaldetail1.Fields.Item("vtotot").Value, "##########0.00")
            End If

            ' The footerdetail totals go into mfromamount1 and mtotamount1, and the mjournaldetail
            ' totals into vfromamount1 and vtotamount1. The balance formula uses them with that
            ' same pairing.
            If IsDBNull(rsfooterdetail.Fields.Item("vfromtot").Value) Then
                mfromamount1 = 0
            Else
                mfromamount1 = Format(rsfooterdetail.Fields.Item("vfromtot").Value, "##########0.00")
            End If

            If IsDBNull(rsfooterdetail1.Fields.Item("vtotot").Value) Then
                mtotamount1 = 0
            Else
                mtotamount1 = Format(rsfooterdetail1.Fields.Item("vtotot").Value, "#########0.00")
            End If


            If IsDBNull(rsmjournaldetail.Fields.Item("vfromtot").Value) Then
                vfromamount1 = 0
            Else
                vfromamount1 = Format(rsmjournaldetail.Fields.Item("vfromtot").Value, "#########0.00")
            End If

            If IsDBNull(rsmjournaldetail1.Fields.Item("vtotot").Value) Then
                vtotamount1 = 0
            Else
                vtotamount1 = Format(rsmjournaldetail1.Fields.Item("vtotot").Value, "#########0.00")
            End If


            ' CDbl turns each formatted text total back into a number, and totals held as plain 0
            ' convert directly. With an opening of 300, dramount totals of 150, purchases of 1000,
            ' sales of 1200 and every other total zero, the result is 300 + 150 + 1000 - 1200 =
            ' 250.
            clbalance = CDbl(mtotamount) + CDbl(vtotamount) + CDbl(jtotamount) + CDbl(mtotamount1) + CDbl(vtotamount1) + CDbl(accopening) + CDbl(transferinamount) + CDbl(purchaseamount) + CDbl(tinamount) + CDbl(creditamount) - (CDbl(mfromamount) + CDbl(vfromamount) + CDbl(jfromamount) + CDbl(mfromamount1) + CDbl(vfromamount1) + CDbl(saleamount) + CDbl(wholesaleamount) + CDbl(transferoutamount) + CDbl(debitamount))

            ' The connection is closed before the result is formatted, matching the two earlier
            ' exits.
            If cn.State = 1 Then cn.Close() : cn = Nothing

            ' The result is text, so 250 comes back as "250.00". A caller that needs a number has
            ' to convert it back.
            MR_ReturnFreightBalance_ORG = Format(clbalance, "########0.00")
        End If
        Exit Function
    End Function
End Class
