' Computes a net freight balance for one account between two dates and returns it as a two-decimal
' string. It gets there by summing ledger postings and bill freight columns through ADO queries. A
' caller can pass preloaded party and company recordsets, which are cloned, or let the method
' query them on its own connection. The method first checks that the account exists and that the
' company year start is not after the from date. DC then picks a credit (2) or debit (1) pass that
' fills one ledger total plus the purchase-side and sale-side freight totals. Those totals meet in
' one formula at the end, and the connection is closed on every exit path, including errors.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns Nothing when acc has no party row, a numeric 0 when the company year starts after
    ''' cdtt, and otherwise the net as a string such as "650.00". cdtt and cdtt2 bound the summed
    ''' range, both days included. Only DC values 1 and 2 open the side recordsets; any other value
    ''' leaves them closed, so the shared field reads below raise an error that goes to ErrHandler.
    ''' </summary>
    Public Function MR_ReturnFreight(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' Any failed open or field read closes the connection and is raised to the caller, but a
        ' missing company row is skipped.
        On Error GoTo ErrHandler
        ' With As Object at the end of the list every name here is Object, so the totals are late
        ' bound. One left unassigned stays Nothing, which CDbl reads as 0 in the final formula.
        Dim saleside, openingamt, sql, dummy, sqlt11, sqlt20, sqlt3, sqlt4, sqlt6, ledgercr, totdebit, purchaseside, totcredit, totcreditb, mygrad As Object
        Dim l_errbug As New clsPmsErrorLog
        ' One connection serves every query and is opened first, so a bad constring goes straight
        ' to ErrHandler before any recordset exists.
        Dim mycn As New ADODB.Connection
        mycn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim err_purchase As New ADODB.Recordset
        Dim err_sale As New ADODB.Recordset
        Dim err_wholesale1 As New ADODB.Recordset
        Dim err_wholesale2 As New ADODB.Recordset
        Dim err_transferin1 As New ADODB.Recordset
        Dim err_transferout1 As New ADODB.Recordset
        Dim err_giftout1 As New ADODB.Recordset
        Dim rsledgerdr As New ADODB.Recordset
        Dim rsledgercr As New ADODB.Recordset
        Dim err_stktran1 As New ADODB.Recordset
        Dim err_stktran2 As New ADODB.Recordset
        Dim err_mmstktran As New ADODB.Recordset
        Dim err_stktransell As New ADODB.Recordset
        Dim err_mtsstkout As New ADODB.Recordset
        Dim rspurchaseside As New ADODB.Recordset
        Dim rssaleside As New ADODB.Recordset
        Dim saletot As New ADODB.Recordset
        Dim salebtot As New ADODB.Recordset
        Dim rscompany As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim fromdate, todate As Date
        Dim tottd As Double = 0
        Dim tott As Double = 0
        Dim netfreight As Double = 0

        saleside = 0
        openingamt = 0

        ' These recordsets were just created, so the checks only guard the close; State 1 is
        ' adStateOpen.
        If rscompany.State = 1 Then
            rscompany.Close()
        End If
        If rsparty.State = 1 Then
            rsparty.Close()
        End If

        ' Clone gives a separate cursor over the caller's rows, so the Filter set here does not
        ' move or filter the caller's recordset; it keeps only rows whose pcode equals acc.
        If Not IsNothing(xMytablep333) Then
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            rsparty = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            rsparty.Filter = "pcode =" & acc
        Else
            ' acc is an Integer, so concatenating it into the SQL yields only digits and an
            ' optional sign.
            sql = "select * from party where pcode=" & acc & " order by pname"
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            rsparty.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' The company recordset is not filtered; the yearfrom read below takes its current row,
        ' which is the first row of a fresh clone or a fresh open.
        If Not IsNothing(xMytablec11000) Then
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            sql = "select * from company"
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' With a Filter set, RecordCount counts only matching rows, and the static cursor used
        ' otherwise gives a real count. This exit assigns no result, so the caller gets Nothing.
        If rsparty.RecordCount <= 0 Then
            If rsparty.State = 1 Then
                rsparty.Close()
            End If
            If rscompany.State = 1 Then
                rscompany.Close()
            End If
            If mycn.State = 1 Then
                mycn.Close()
                mycn = Nothing
            End If
            Exit Function
        End If

        '----------period to, include this day
        todate = cdtt2
        '------------period from
        On Error Resume Next
        ' Resume Next lets a missing company row or field pass: fromdate then keeps the smallest
        ' Date value, which is never after cdtt, so the check below falls through.
        fromdate = rscompany.Fields("yearfrom").Value
        On Error GoTo ErrHandler

        ' The year start only gates the call. A cdtt before it returns openingamt, which is still
        ' the integer 0 rather than a formatted string.
        If fromdate > cdtt Then
            netfreight = openingamt
            If mycn.State = 1 Then
                mycn.Close()
                mycn = Nothing
            End If
            MR_ReturnFreight = netfreight
            Exit Function
        End If

        ' From here the summed range is cdtt through cdtt2; the company year start plays no
        ' further part.
        fromdate = cdtt

        ' dummy supplies the freight column name for the sale, transferout, wholesale, purchase
        ' and transferin queries, and it is set only when acc is 10.
        If acc = 10 Then
            dummy = "frieght"
        End If

        If DC = 2 Then
            ' Dates go in as #mm-dd-yyyy# text, the order the # literal reads, whatever the
            ' culture. Between includes both end days.
            sqlt11 = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))
            sqlt20 = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
            sqlt3 = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
            sqlt4 = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where footerdetail.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
            sqlt6 = "select sum(mjournaldetail.cramount) as mfromtot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
            ' Each union branch is a single-row sum that is Null when it matches nothing, and the
            ' outer sum skips Nulls. Credits of 200 in money, none in voucher and 50 in journal
            ' give 250; the total is Null only when every branch is Null.
            sql = "select sum(mfromtot) as mfromtot2 from (" & sqlt11 & " union all " & sqlt20 & " union all " & sqlt3 & " union all " & sqlt4 & " union all " & sqlt6 & ")"

            If rsledgercr.State = 1 Then
                rsledgercr.Close()
            End If
            rsledgercr = Nothing
            rsledgercr = New ADODB.Recordset
            rsledgercr.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Credit-pass sale side: non-negative freight on sales, wholesales and posted
            ' transfers out, plus positive otheradj on posted debit rows. Only the transferout and
            ' debit branches filter on postinginaccount.
            sqlt11 = "select sum(sale." & dummy & ") as billtot from " & _
                  " sale where invdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " >=0 "
            sqlt20 = "select sum(transferout." & dummy & ") as billtot from " & _
                  " transferout where invdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " >=0 and postinginaccount = true"
            sqlt3 = "select sum(wholesale." & dummy & ") as billtot from " & _
                  " wholesale where invdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " >=0"
            sqlt4 = "select sum(debit.otheradj) as billtot from " & _
                  " debit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and otheradj > 0 and postinginaccount = true"

            ' Debit-row adjustments join the sale side, while credit-row freight below joins the
            ' purchase side; the debit pass keeps the same split with the signs reversed.
            sql = "select sum(billtot) as billtot2 from (" & sqlt11 & " union all " & sqlt20 & " union all " & sqlt3 & " union all " & sqlt4 & ")"

            If rssaleside.State = 1 Then
                rssaleside.Close()
            End If
            rssaleside = Nothing
            rssaleside = New ADODB.Recordset
            rssaleside.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Credit-pass purchase side takes only negative freight from purchases, posted
            ' transfers in and posted credit rows, the mirror of the debit pass, which takes
            ' positive values.
            sqlt11 = "select sum(purchase." & dummy & ") as billtot from " & _
                           " purchase where sdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " < 0"
            sqlt20 = "select sum(transferin." & dummy & ") as billtot from " & _
                           " transferin where sdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " <0 and postinginaccount = true"
            sqlt3 = "select sum(credit.freight) as billtot from " & _
                           " credit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and freight < 0 and postinginaccount = true "

            sql = "select sum(billtot) as billtot2 from (" & sqlt11 & " union all " & sqlt20 & " union all " & sqlt3 & ")"
            If rspurchaseside.State = 1 Then
                rspurchaseside.Close()
            End If
            rspurchaseside = Nothing
            rspurchaseside = New ADODB.Recordset
            rspurchaseside.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' ledgercr is read only after all three queries are open. totdebit stays Nothing in
            ' this pass and counts as 0 in the net.
            If IsDBNull(rsledgercr.Fields("mfromtot2").Value) = True Then
                ledgercr = 0
            Else
                ' Format returns a string in the culture's decimal form, and CDbl reads it back
                ' below in the same culture.
                ledgercr = Format(rsledgercr.Fields("mfromtot2").Value, "#########0.00")
            End If
        Else
            If DC = 1 Then
                ' The debit pass sums the same five ledger tables on dramount instead of cramount,
                ' under the alias mtotot.
                sqlt11 = "select sum(moneydetail.dramount) as mtotot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))
                sqlt20 = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
                sqlt3 = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
                sqlt4 = "select sum(footerdetail.dramount) as mtotot from  footerdetail where footerdetail.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
                sqlt6 = "select sum(mjournaldetail.dramount) as mtotot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
                sql = "select sum(mtotot) as mtotot2 from (" & sqlt11 & " union all " & sqlt20 & " union all " & sqlt3 & " union all " & sqlt4 & _
                    " union all " & sqlt6 & ")"

                If rsledgerdr.State = 1 Then
                    rsledgerdr.Close()
                End If
                rsledgerdr = Nothing
                rsledgerdr = New ADODB.Recordset
                rsledgerdr.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                ' Purchase side here keeps only positive freight. A zero freight row falls in
                ' neither pass's purchase sum, which leaves the totals unchanged either way.
                sqlt11 = "select sum(purchase." & dummy & ") as billtot from " & _
                         " purchase where sdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " > 0 "
                sqlt20 = "select sum(transferin." & dummy & ") as billtot from " & _
                           " transferin where sdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " > 0 and postinginaccount = true"
                sqlt3 = "select sum(credit.freight) as billtot from " & _
                         " credit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and freight > 0 and postinginaccount = true"
                sql = "select sum(billtot) as billtot2 from (" & sqlt11 & " union all " & sqlt20 & " union all " & sqlt3 & ")"

                If rspurchaseside.State = 1 Then
                    rspurchaseside.Close()
                End If
                rspurchaseside = Nothing
                rspurchaseside = New ADODB.Recordset

                rspurchaseside.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                ' Sale side here keeps negative freight and otheradj of zero or less. Against the
                ' credit pass's >= 0 and > 0 filters, every sale-side row lands in exactly one of
                ' the two passes.
                sqlt11 = "select sum(sale." & dummy & ") as billtot from " & _
                      " sale where invdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " < 0 "
                sqlt20 = "select sum(transferout." & dummy & ") as billtot from " & _
                      " transferout where invdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " < 0 and postinginaccount = true"
                sqlt3 = "select sum(wholesale." & dummy & ") as billtot from " & _
                      " wholesale where invdate between " & Chr(35) & Format(fromdate, "MM-dd-yyyy") & Chr(35) & " and " & Chr(35) & Format(todate, "MM-dd-yyyy") & Chr(35) & " and " & dummy & " < 0"
                sqlt4 = "select sum(debit.otheradj) as billtot from " & _
                      " debit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and otheradj <= 0 and postinginaccount = true"
                sql = "select sum(billtot) as billtot2 from (" & sqlt11 & " union all " & sqlt20 & " union all " & sqlt3 & " union all " & sqlt4 & ")"

                If rssaleside.State = 1 Then
                    rssaleside.Close()
                End If
                rssaleside = Nothing
                rssaleside = New ADODB.Recordset
                rssaleside.Open(sql, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' ledgercr stays Nothing in this pass, so only debits and the two side totals
                ' enter the net.
                If IsDBNull(rsledgerdr.Fields("mtotot2").Value) = True Then
                    totdebit = 0
                Else
                    totdebit = Format(rsledgerdr.Fields("mtotot2").Value, "##########0.00")
                End If
            End If
        End If

        ' Both cases fill rspurchaseside and rssaleside, so these reads are shared. A Null sum
        ' counts as zero.
        If IsDBNull(rspurchaseside.Fields("billtot2").Value) = True Then
            purchaseside = 0
        Else
            purchaseside = Format(rspurchaseside.Fields("billtot2").Value, "#########0.00")
        End If

        If IsDBNull(rssaleside.Fields("billtot2").Value) = True Then
            saleside = 0
        Else
            saleside = Format(rssaleside.Fields("billtot2").Value, "#########0.00")
        End If

        totcredit = 0
        totcreditb = 0
        mygrad = 0
        ' The net is debits plus purchase side minus credits plus sale side. For example, in the
        ' debit case debits 500.00, purchase side 120.00 and sale side -30.00 give 500 + 120 - (0
        ' + -30) = 650. openingamt is always 0 here.
        netfreight = CDbl(totdebit) + CDbl(openingamt) + CDbl(purchaseside) - (CDbl(ledgercr) + CDbl(saleside))

        ' The State checks matter because one of rsledgercr and rsledgerdr was never opened in
        ' this call, and closing a closed recordset raises an error.
        If rsledgercr.State = 1 Then
            rsledgercr.Close()
        End If
        If rsledgerdr.State = 1 Then
            rsledgerdr.Close()
        End If

        If rssaleside.State = 1 Then
            rssaleside.Close()
        End If
        If rspurchaseside.State = 1 Then
            rspurchaseside.Close()
        End If
        If rsparty.State = 1 Then
            rsparty.Close()
        End If
        If rscompany.State = 1 Then
            rscompany.Close()
        End If
        If mycn.State = 1 Then
            mycn.Close()
            mycn = Nothing
        End If

        ' A netfreight of 650 returns "650.00" and -12.5 returns "-12.50". The pattern has no
        ' group separator, so 12345.6 comes back as "12345.60".
        MR_ReturnFreight = Format(netfreight, "########0.00")
        Exit Function

ErrHandler:
        ' Err.GetException recovers the exception behind the current Err state. Rethrowing that
        ' same object gives the caller its original type and message once the connection is
        ' closed.
        Dim l_ex As Exception = Err.GetException()
        If mycn IsNot Nothing AndAlso mycn.State = 1 Then
            mycn.Close()
        End If
        Throw l_ex

    End Function

End Class
