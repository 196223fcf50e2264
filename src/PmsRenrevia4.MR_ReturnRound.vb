' Computes one account's net balance over a date range as a two-decimal string, using ADO queries
' against an Access database. It first checks that the account has a party row and that the range
' does not start before the company's year start. Depending on DC, it then sums either credit or
' debit amounts from five voucher detail tables, plus the round-off amounts of one sign from the
' sale-side bill tables and the opposite sign from the purchase-side ones. The function opens its
' own connection from constring and closes it on each normal exit. Preloaded party and company
' recordsets can be passed in to replace those two queries.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The result is a String such as "-150.70", or Nothing when acc has no party row, because that
    ''' path never assigns the function's value. DC chooses the side: 2 totals credits and 1 totals
    ''' debits. cdtt and cdtt2 bound the range, and the between clauses below include both ends.
    ''' </summary>
    Public Function MR_ReturnRound(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A failing statement raises its error to the caller, so no total built from partial sums
        ' is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        Dim pb As New clsPmsErrorLog
        Dim pCN1 As New ADODB.Connection
        Dim pRS As ADODB.Recordset
        ' Every query below runs on this one connection, and each exit that returns normally
        ' closes it again.
        pCN1.Open(constring)
        pRS = New ADODB.Recordset

        Dim Rsp As New ADODB.Recordset
        Dim Rs10 As New ADODB.Recordset
        Dim Rs11 As New ADODB.Recordset
        Dim Rs12 As New ADODB.Recordset
        Dim RsLedger As New ADODB.Recordset
        Dim Rs13 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim sql As Object
        Dim RSc11000 As New ADODB.Recordset
        Dim rs3333 As New ADODB.Recordset
        Dim dc2 As Object, saleside As Object, INDATE As Date, OUTDATE As Date
        Dim Rsp4 As New ADODB.Recordset
        Dim Rs1 As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset
        Dim Rs5 As New ADODB.Recordset
        Dim Rs6 As New ADODB.Recordset
        Dim Rs7 As New ADODB.Recordset
        Dim Rs8 As New ADODB.Recordset
        Dim Rs9 As New ADODB.Recordset
        Dim Rs14 As New ADODB.Recordset
        Dim Rs15 As New ADODB.Recordset
        Dim Rs17 As New ADODB.Recordset

        Dim FnFromTot As Object, FnToTot As Object, fnMFromTot As Object, FnMtoTot As Object, FnMJournalTot As Object
        Dim FnRoundFrom As Object, ledgercr As Object, purchaseside As Object, ledgerdr As Object
        Dim VAR1 As Double, VAR2 As Double, VAR3 As Double, VAR4 As Double, FIN As Double

        VAR1 = 0
        VAR2 = 0
        VAR3 = 0
        VAR4 = 0
        FIN = 0
        saleside = 0
        dc2 = 0

        If Rs12.State = 1 Then Rs12.Close()
        If RsLedger.State = 1 Then RsLedger.Close()

        If Not IsNothing(xMytablep333) Then
            RsLedger = Nothing
            RsLedger = New ADODB.Recordset
            ' Only the clone gets this filter, so the caller's recordset keeps its own view, and
            ' RecordCount below is read after the filter is applied.
            RsLedger = xMytablep333.Clone
            RsLedger.Filter = "pcode =" & acc
        Else
            sql = "select * from party where pcode=" & acc & " order by pname"
            RsLedger = Nothing
            RsLedger = New ADODB.Recordset
            RsLedger.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)
        End If

        If Not IsNothing(xMytablec11000) Then
            Rs12 = Nothing
            Rs12 = New ADODB.Recordset
            ' No filter is set here, so yearfrom is read from the clone's current row, which is
            ' the first row for a fresh clone.
            Rs12 = xMytablec11000.Clone
        Else
            sql = "select * from company"
            Rs12 = Nothing
            Rs12 = New ADODB.Recordset
            Rs12.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)
        End If


        ' An unknown account closes everything and leaves the function's value unassigned, so the
        ' caller gets Nothing rather than "0.00".
        If RsLedger.RecordCount <= 0 Then
            If RsLedger.State = 1 Then RsLedger.Close()
            If Rs12.State = 1 Then Rs12.Close()
            If pCN1.State = 1 Then
                pCN1.Close()
                pCN1 = Nothing
            End If

        Else

            OUTDATE = cdtt2
            On Error Resume Next
            ' With no current company row the read fails silently and INDATE keeps the minimum
            ' Date value, so the guard below can never return early.
            INDATE = Rs12.Fields("yearfrom").Value
            On Error GoTo 0

            ' A range that starts before the financial year start returns 0.00, because dc2 is still
            ' 0 here.
            If INDATE > cdtt Then
                FIN = dc2
                If pCN1.State = 1 Then
                    pCN1.Close()
                    pCN1 = Nothing
                End If
                MR_ReturnRound = Format(FIN, "##########0.00")
                Exit Function
            End If
            ' From here INDATE is the range start; the year start only served the guard above.
            INDATE = cdtt

            ' FnRoundFrom holds a column name only for account 8, and each bill-table query below
            ' splices it in both as the summed column and in its sign filter.
            If acc = 8 Then
                FnRoundFrom = "roundedoff"
            End If

            ' Each branch opens three totals: a ledger total from the voucher detail tables, a
            ' sale-side round-off total in Rs11 and a purchase-side round-off total in rs16. The
            ' branches use opposite signs of round-off.
            If DC = 2 Then
                ' The dates are written as the #mm-dd-yyyy# literal that Access SQL expects,
                ' whatever the culture. money is bracketed because it is also a type name in Access SQL.
                FnFromTot = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))   'credit 
                ' Each detail table is joined to its header table through mno, and the date range
                ' is tested on the header's mdate; the pcode test applies to the detail rows.
                FnToTot = "select sum(voucherdetail.cramount) as mfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))   'credit 

                fnMFromTot = "select sum(journaldetail.cramount) as mfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))   'credit 
                ' The footerdetail subquery reads footerdetail itself, so its mdate is taken from
                ' the detail rows.
                FnMtoTot = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))   'credit 
                FnMJournalTot = "select sum(mjournaldetail.cramount) as mfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))   'credit 

                ' Each inner select returns one row, which is NULL when nothing matches. The outer
                ' sum ignores NULLs, so mfromtot2 is NULL only when all five are empty. Union all
                ' keeps two equal totals: 100 from money and 100 from journal give 200, where a
                ' plain union would merge them into 100.
                sql = "select sum(mfromtot) as mfromtot2 from (" & FnFromTot & " union all " & FnToTot & " union all " & fnMFromTot & " union all " & FnMtoTot & " union all " & FnMJournalTot & ")"
                If Rs10.State = 1 Then Rs10.Close()
                Rs10 = Nothing
                Rs10 = New ADODB.Recordset
                Rs10.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)

                ' Sale-side round-offs count here when zero or positive. Transferout and debit
                ' rows also need postinginaccount true, and debit takes only strictly positive
                ' values.
                FnFromTot = "select sum(sale." + FnRoundFrom + ") as billtot from  sale where invdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " >=0 " 'sale
                FnToTot = "select sum(transferout." + FnRoundFrom + ") as billtot from  transferout where invdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " >=0 and postinginaccount = true"  'sale
                fnMFromTot = "select sum(wholesale." + FnRoundFrom + ") as billtot from  wholesale where invdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " >= 0"  'sale
                FnMtoTot = "select sum(debit." + FnRoundFrom + ") as billtot from  debit where creditdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + "> 0 and postinginaccount = true"  'sale

                ' As above, billtot2 is NULL only when none of the four tables has a matching
                ' bill.
                sql = "select sum(billtot) as billtot2 from (" & FnFromTot & " union all " & FnToTot & " union all " & fnMFromTot & " union all " & FnMtoTot & ")"
                If Rs11.State = 1 Then Rs11.Close()
                Rs11 = Nothing
                Rs11 = New ADODB.Recordset
                Rs11.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)

                ' Only purchase-side round-offs of zero or below are summed, so this total is
                ' never positive and lowers FIN when it is added below.
                FnFromTot = "select sum(purchase." + FnRoundFrom + ") as billtot from  purchase where sdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " <=0 " 'purchase
                FnToTot = "select sum(transferin." + FnRoundFrom + ") as billtot from  transferin where sdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " <=0 and postinginaccount = true" 'purchase
                fnMFromTot = "select sum(credit.roundedoff) as billtot from  credit where creditdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + "<= 0 and postinginaccount = true"   'purchase

                sql = "select sum(billtot) as billtot2 from (" & FnFromTot & " union all " & FnToTot & " union all " & fnMFromTot & ")"
                If rs16.State = 1 Then rs16.Close()
                rs16 = Nothing
                rs16 = New ADODB.Recordset
                rs16.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)

                ' Only this branch sets ledgercr; ledgerdr stays unassigned, and CDbl turns it
                ' into 0 in the FIN line.
                If IsDBNull(Rs10.Fields("mfromtot2").Value) = True Then
                    ledgercr = 0
                Else
                    ' Format returns a string in the culture's decimal form, and CDbl reads it back
                    ' below in the same culture.
                    ledgercr = Format(Rs10.Fields("mfromtot2").Value, "##########0.00")
                End If
            Else
                ' A DC other than 1 or 2 opens neither Rs11 nor rs16, so reading their fields
                ' below raises an error to the caller instead of returning a value.
                If DC = 1 Then
                    FnFromTot = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    FnToTot = "select sum(voucherdetail.dramount) as mtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

                    fnMFromTot = "select sum(journaldetail.dramount) as mtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    FnMtoTot = "select sum(footerdetail.dramount) as mtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    FnMJournalTot = "select sum(mjournaldetail.dramount) as mtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(INDATE, "MM-dd-yyyy") & "# and #" & Format(OUTDATE, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

                    sql = "select sum(mtotot) as mtotot2 from (" & FnFromTot & " union all " & FnToTot & " union all " & fnMFromTot & " union all " & FnMtoTot & " union all " & FnMJournalTot & ")"
                    If Rs13.State = 1 Then Rs13.Close()
                    Rs13 = Nothing
                    Rs13 = New ADODB.Recordset
                    Rs13.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)

                    ' This mirrors the credit branch with the signs reversed: strictly negative
                    ' sale-side round-offs here, and strictly positive purchase-side ones below.
                    FnFromTot = "select sum(sale." + FnRoundFrom + ") as billtot from  sale where invdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " <0 " 'sale
                    FnToTot = "select sum(transferout." + FnRoundFrom + ") as billtot from  transferout where invdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " <0 and postinginaccount = true" 'sale
                    fnMFromTot = "select sum(wholesale." + FnRoundFrom + ") as billtot from  wholesale where invdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " < 0"  'sale
                    FnMtoTot = "select sum(debit." + FnRoundFrom + ") as billtot from  debit where creditdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + "< 0 and postinginaccount = true"  'sale

                    sql = "select sum(billtot) as billtot2 from (" & FnFromTot & " union all " & FnToTot & " union all " & fnMFromTot & " union all " & FnMtoTot & ")"
                    Rs11 = Nothing
                    Rs11 = New ADODB.Recordset
                    Rs11.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)

                    FnFromTot = "select sum(purchase." + FnRoundFrom + ") as billtot from  purchase where sdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " >0 " 'purchase
                    FnToTot = "select sum(transferin." + FnRoundFrom + ") as billtot from  transferin where sdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + " >0 and postinginaccount = true" 'purchase
                    fnMFromTot = "select sum(credit.roundedoff) as billtot from  credit where creditdate between " + "#" + Format(INDATE, "MM-dd-yyyy") + "#" + " and " + "#" + Format(OUTDATE, "MM-dd-yyyy") + "# and " + FnRoundFrom + "> 0 and postinginaccount = true" 'purchase

                    sql = "select sum(billtot) as billtot2 from (" & FnFromTot & " union all " & FnToTot & " union all " & fnMFromTot & ")"
                    If rs16.State = 1 Then rs16.Close()
                    rs16 = Nothing
                    rs16 = New ADODB.Recordset
                    rs16.Open(sql, pCN1, ADODB.CursorTypeEnum.adOpenStatic)

                    ' ledgercr stays unassigned in this branch and counts as 0 in FIN.
                    If IsDBNull(Rs13.Fields("mtotot2").Value) = True Then
                        ledgerdr = 0
                    Else
                        ledgerdr = Format(Rs13.Fields("mtotot2").Value, "##########0.00")
                    End If
                End If
            End If

            ' Both round-off totals are read whichever branch ran; a NULL sum, meaning no matching
            ' bills, becomes 0.
            If IsDBNull(rs16.Fields("billtot2").Value) = True Then
                purchaseside = 0
            Else
                purchaseside = Format(rs16.Fields("billtot2").Value, "###########0.00")
            End If

            If IsDBNull(Rs11.Fields("billtot2").Value) = True Then
                saleside = 0
            Else
                saleside = Format(Rs11.Fields("billtot2").Value, "##########0.00")
            End If

            ' With DC = 2, credits of 150, sale-side round-offs of 0.40 and purchase-side ones of
            ' -0.30 give 0 + 0 + (-0.30) - (150 + 0.40) = -150.70. With DC = 1, debits of 200,
            ' sale-side -0.25 and purchase-side 0.35 give 200 + 0.35 - (0 + -0.25) = 200.60. dc2
            ' is 0 throughout.
            FIN = CDbl(ledgerdr) + CDbl(dc2) + CDbl(purchaseside) - (CDbl(ledgercr) + CDbl(saleside))

            ' The State checks are needed because, depending on the branch, either Rs10 or Rs13
            ' was never opened.
            If Rs10.State = 1 Then Rs10.Close()
            If Rs13.State = 1 Then Rs13.Close()
            If Rs11.State = 1 Then Rs11.Close()
            If rs16.State = 1 Then rs16.Close()
            If RsLedger.State = 1 Then RsLedger.Close()
            If Rs12.State = 1 Then Rs12.Close()
            If pCN1.State = 1 Then
                pCN1.Close()
                pCN1 = Nothing
            End If
            ' The pattern keeps at least one digit before the point and two after it, so 0 becomes
            ' "0.00" and -150.7 becomes "-150.70".
            MR_ReturnRound = Format(FIN, "##########0.00")
        End If
    End Function
End Class
