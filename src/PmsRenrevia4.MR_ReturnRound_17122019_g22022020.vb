' Computes, for one party code, a net rounded-off total over an inclusive date range and returns
' it as a two-decimal text number. The method first checks that the party exists and that the
' company year starts no later than the range start. Depending on DC, it then sums either credit
' amounts (DC = 2) or debit amounts (DC = 1) from five posting tables for that party. In the same
' branch it sums the column named by chk on sales-type and purchase-type documents, choosing each
' document's side by the sign of that column. The ledger total and the two document totals are
' combined into the result, and the connection is closed after the year check or at the end.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' constring opens a connection used only by this call; acc is the party code, cdtt and cdtt2
    ''' bound the date range, and DC picks debit (1) or credit (2). When passed, the two optional
    ''' recordsets replace the party and company queries. With no As clause the result is an Object,
    ''' which holds the formatted string.
    ''' </summary>
    Public Function MR_ReturnRound_17122019_g22022020(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object,
    Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)

        ' Every runtime error is skipped and the next statement runs. A failed query or field read
        ' therefore leaves the affected variable at its earlier value, and the calculation carries
        ' on.
        On Error Resume Next
        Dim ledgercr, openingamt, ledgerdr, rno3, saleside, purchaseside, Vrno As Object
        Dim s, smfrom, chk, ro222 As Object
        Dim svoucher22, sjournal, footerdetail, mjournaldetail As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim jk22 As New ADODB.Recordset
        Dim rsound As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rscredit As New ADODB.Recordset
        Dim rswhole As New ADODB.Recordset
        Dim rstransin As New ADODB.Recordset
        Dim rsdebit As New ADODB.Recordset
        Dim rsvouch As New ADODB.Recordset
        Dim rsjour As New ADODB.Recordset
        Dim rspurch As New ADODB.Recordset
        Dim rstransout As New ADODB.Recordset
        Dim rsopen As New ADODB.Recordset
        Dim rsexp As New ADODB.Recordset
        Dim rsfooter As New ADODB.Recordset
        Dim rsjournal As New ADODB.Recordset
        Dim rsmoney As New ADODB.Recordset
        Dim rsvoucher As New ADODB.Recordset
        Dim rsbill As New ADODB.Recordset
        Dim rsreturn As New ADODB.Recordset
        Dim rsledger As New ADODB.Recordset

        Dim rsopenc As New ADODB.Recordset
        Dim rsfrom As New ADODB.Recordset
        Dim rsopenc2000 As New ADODB.Recordset
        Dim dt, dt2, smdatef As Date
        Dim mtot3, sqtot, mopentot, newmacno, newmacno2, newtot2, newtot3 As Double
        Dim newbroughttot, newbroughttot2, mclosingnewtot As Double

        Dim returnnewtot1, mfromtot, mbilltot, billtot1, mtot2, mbtot, openfromtot, billfromtot As Double

        mtot3 = 0
        saleside = 0
        openingamt = 0
        If rsopenc.State = ADODB.ObjectStateEnum.adStateOpen Then rsopenc.Close()
        If rsfrom.State = ADODB.ObjectStateEnum.adStateOpen Then rsfrom.Close()
        ' A supplied party table is cloned so the filter applies only to the copy. The caller's
        ' recordset keeps its own filter and current record, and closing the clone at the end does
        ' not close it.
        If Not IsNothing(xMytablep333) Then
            rsfrom = Nothing
            rsfrom = New ADODB.Recordset
            rsfrom = xMytablep333.Clone
            ' The filter narrows the clone to rows with this party code, so the RecordCount test
            ' below counts only that party, as the pcode query in the other branch does.
            rsfrom.Filter = "pcode =" & acc
        Else
            s = "select * from party where pcode=" & acc & " order by pname"
            rsfrom = Nothing
            rsfrom = New ADODB.Recordset
            rsfrom.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If

        ' Only the first company row is read, for its yearfrom date. A supplied table is cloned,
        ' and the clone starts at its own first record without moving the caller's position.
        If Not IsNothing(xMytablec11000) Then
            rsopenc = Nothing
            rsopenc = New ADODB.Recordset
            rsopenc = xMytablec11000.Clone
        Else
            s = "select * from company"
            rsopenc = Nothing
            rsopenc = New ADODB.Recordset
            rsopenc.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If



        ' With no matching party the function leaves before any sums are built, and its result is
        ' never set.
        If Not rsfrom.RecordCount > 0 Then
            Exit Function
        End If
        dt2 = cdtt2
        ' When the company year starts after cdtt, the result is 0, because openingamt is still 0 at
        ' this point.
        dt = rsopenc.Fields("yearfrom").Value
        If dt > cdtt Then
            returnnewtot1 = openingamt
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
                cn.Close()
                cn = Nothing
            End If
            MR_ReturnRound_17122019_g22022020 = returnnewtot1
            Exit Function
        End If
        ' From here on dt is the range start; it held the company year start only for the check
        ' above.
        dt = cdtt

        ' chk names the column that is summed from the document tables and tested for sign. It is
        ' set only for account 8, where it is roundedoff.
        If acc = 8 Then
            chk = "roundedoff"
        End If

        ' Only DC values 1 and 2 build and run queries. Each branch opens its ledger recordset
        ' plus rssale and rspurch, which are read after the If.
        If DC = 2 Then


            ' Each date literal is rebuilt from the Date's string form by taking characters 4-5,
            ' then 1-2, then 7-10. A string form of 25/03/2019 gives #03-25-2019#, the month-first
            ' order that # literals are read in. BETWEEN includes both end dates. A detail row
            ' counts when its header mno has an mdate in range and the row carries the party code.
            smfrom = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
            svoucher22 = "select sum(voucherdetail.cramount) as mfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
            sjournal = "select sum(journaldetail.cramount) as mfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            ' footerdetail has its own mdate, so its subquery reads mno from the same table rather
            ' than from a header table.
            footerdetail = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            mjournaldetail = "select sum(mjournaldetail.cramount) as mfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))


            ' UNION ALL keeps equal subtotals from different tables, where a plain UNION would
            ' drop a second 50.00. The outer SUM skips the NULL from a table with no matching rows
            ' and is NULL only when all five are.
            s = "select sum(mfromtot) as mfromtot2 from (" & smfrom & " union all " & svoucher22 & " union all " & sjournal & " union all " & footerdetail & " union all " & mjournaldetail & ")"
            If rsound.State = ADODB.ObjectStateEnum.adStateOpen Then rsound.Close()
            rsound = Nothing
            rsound = New ADODB.Recordset
            rsound.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            '***************************** sale ************************************
            smfrom = "select sum(sale." & chk & ") as billtot from  sale where invdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " >=0 "
            svoucher22 = "select sum(transferout." & chk & ") as billtot from  transferout where invdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " >=0 and postinginaccount = true"
            sjournal = "select sum(wholesale." & chk & ") as billtot from  wholesale where invdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " >= 0"
            footerdetail = "select sum(debit." & chk & ") as billtot from  debit where creditdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & "> 0 and postinginaccount = true"

            s = "select sum(billtot) as billtot2 from (" & smfrom & " union all " & svoucher22 & " union all " & sjournal & " union all " & footerdetail & ")"

            If rssale.State = ADODB.ObjectStateEnum.adStateOpen Then rssale.Close()
            rssale = Nothing
            rssale = New ADODB.Recordset
            rssale.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' The purchase side mirrors the sale side. It takes purchase, transferin and credit
            ' rows with chk zero or less, and the last two count only when posted in accounts.
            smfrom = "select sum(purchase." & chk & ") as billtot from  purchase where sdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " <=0 "
            svoucher22 = "select sum(transferin." & chk & ") as billtot from  transferin where sdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " <=0 and postinginaccount = true"
            ' The credit table always sums its roundedoff column while its sign test uses chk.
            ' When chk is roundedoff, as for account 8, both name the same column.
            sjournal = "select sum(credit.roundedoff) as billtot from  credit where creditdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and " & chk & "<= 0 and postinginaccount = true"
            s = "select sum(billtot) as billtot2 from (" & smfrom & " union all " & svoucher22 & " union all " & sjournal & ")"

            If rspurch.State = ADODB.ObjectStateEnum.adStateOpen Then rspurch.Close()
            rspurch = Nothing
            rspurch = New ADODB.Recordset
            rspurch.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If IsDBNull(rsound.Fields("mfromtot2").Value) Then
                ledgercr = 0
            Else
                ' Format turns the sum into text such as 1234.50, with no group separator, so Val
                ' later reads the whole number back. A NULL total means no rows matched and is
                ' taken as 0.
                ledgercr = Format(rsound.Fields("mfromtot2").Value, "##########0.00")
            End If


        ElseIf DC = 1 Then


            ' The debit branch repeats the five ledger sums with dramount in place of cramount,
            ' under the same date and party rules.
            smfrom = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
            svoucher22 = "select sum(voucherdetail.dramount) as mtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
            sjournal = "select sum(journaldetail.dramount) as mtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
            footerdetail = "select sum(footerdetail.dramount) as mtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
            mjournaldetail = "select sum(mjournaldetail.dramount) as mtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
            s = "select sum(mtotot) as mtotot2 from (" & smfrom & " union all " & svoucher22 & " union all " & sjournal & " union all " & footerdetail & " union all " & mjournaldetail & ")"
            If rsexp.State = ADODB.ObjectStateEnum.adStateOpen Then rsexp.Close()
            rsexp = Nothing
            rsexp = New ADODB.Recordset
            rsexp.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            '***************************** sale ************************************

            smfrom = "select sum(sale." & chk & ") as billtot from  sale where invdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " <0 "
            ' Here the signs flip: sales-type documents count when chk is negative and
            ' purchase-type ones when it is positive. Together with the >= and <= tests of the
            ' credit branch, each document falls on exactly one side for a given sign.
            svoucher22 = "select sum(transferout." & chk & ") as billtot from  transferout where invdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " <0 and postinginaccount = true"
            sjournal = "select sum(wholesale." & chk & ") as billtot from  wholesale where invdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " < 0"

            footerdetail = "select sum(debit." & chk & ") as billtot from  debit where creditdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & "< 0 and postinginaccount = true"

            s = "select sum(billtot) as billtot2 from (" & smfrom & " union all " & svoucher22 & " union all " & sjournal & " union all " & footerdetail & ")"

            rssale = Nothing
            rssale = New ADODB.Recordset
            ' rssale is replaced without a State check; at this point it has not been opened,
            ' since only the DC = 2 branch opens it.
            rssale.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            smfrom = "select sum(purchase." & chk & ") as billtot from  purchase where sdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " >0 "

            svoucher22 = "select sum(transferin." & chk & ") as billtot from  transferin where sdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "#" & " and " & "#" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#" & " and " & chk & " >0 and postinginaccount = true"

            sjournal = "select sum(credit.roundedoff) as billtot from  credit where creditdate between " & "#" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and " & chk & "> 0 and postinginaccount = true"

            s = "select sum(billtot) as billtot2 from (" & smfrom & " union all " & svoucher22 & " union all " & sjournal & ")"
            If rspurch.State = ADODB.ObjectStateEnum.adStateOpen Then rspurch.Close()
            rspurch = Nothing
            rspurch = New ADODB.Recordset
            rspurch.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' As in the credit branch, a NULL total means no posting in range and becomes 0.
            If IsDBNull(rsexp.Fields("mtotot2").Value) Then
                ledgerdr = 0
            Else
                ledgerdr = Format(rsexp.Fields("mtotot2").Value, "##########0.00")
            End If

        End If
        ' These reads run after either branch. A NULL total on either side means no matching
        ' document and becomes 0.
        If IsDBNull(rspurch.Fields("billtot2").Value) Then
            purchaseside = 0
        Else
            purchaseside = Format(rspurch.Fields("billtot2").Value, "###########0.00")
        End If


        If IsDBNull(rssale.Fields("billtot2").Value) Then
            saleside = 0
        Else
            saleside = Format(rssale.Fields("billtot2").Value, "##########0.00")
        End If

        ' Only one of ledgercr and ledgerdr is set in a call, and openingamt is 0. For example,
        ' with DC = 1, ledgerdr = 100.00, purchaseside = 2.50 and saleside = -1.20, the result is
        ' 100 + 0 + 2.50 - (0 - 1.20) = 103.70.
        returnnewtot1 = Val(ledgerdr) + Val(openingamt) + Val(purchaseside) - (Val(ledgercr) + Val(saleside))

        ' Close on an ADO recordset that is already closed raises an error, hence the State
        ' checks. Closing the clones here leaves the caller's supplied tables open.
        If rssale.State = ADODB.ObjectStateEnum.adStateOpen Then rssale.Close()
        If rsound.State = ADODB.ObjectStateEnum.adStateOpen Then rsound.Close()
        If rsexp.State = ADODB.ObjectStateEnum.adStateOpen Then rsexp.Close()
        If rspurch.State = ADODB.ObjectStateEnum.adStateOpen Then rspurch.Close()
        If rsfrom.State = ADODB.ObjectStateEnum.adStateOpen Then rsfrom.Close()
        If rsopenc.State = ADODB.ObjectStateEnum.adStateOpen Then rsopenc.Close()

        ' cn is closed and released here, as it is on the early exit after the year check.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
            cn = Nothing
        End If
        ' The result leaves as text, not a Double. For example, with DC = 2, ledgercr = 50.00,
        ' purchaseside = -3.00 and saleside = 4.00, the sum is 0 + 0 - 3.00 - (50.00 + 4.00) =
        ' -57.00, returned as "-57.00".
        MR_ReturnRound_17122019_g22022020 = Format(returnnewtot1, "##########0.00")


    End Function

End Class
