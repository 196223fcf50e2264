' Computes a running tax balance as of the day before a given date, pooled over every party whose
' accounttype is 20. It first checks that the party numbered acc exists, using a clone of a
' caller-supplied party recordset or a fresh query, and reads the year start from the company
' record. The balance starts from those parties' summed opening amounts. If the date is at or
' before the year start, that is the whole answer. Otherwise four Access queries sum the
' sales-side tax, the purchase-side tax, and the cash, voucher and journal amounts posted to those
' parties, and combine them with the opening amount.
Imports System.Data.OleDb
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns a Double when the party exists. When no party row matches acc, the return value is
    ''' never assigned, so the caller gets Nothing. The optional recordsets let a caller reuse party
    ''' and company tables it has already loaded instead of querying them again.
    ''' </summary>
    Public Function MR_ReturnBalanceTaxSumm(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A connection or query that cannot open raises to the caller, so no balance built from
        ' skipped sums is returned in its place.
        On Error GoTo 0

        Dim M_Error As New clsPmsErrorLog()
        Dim cnAdoCon6 As New ADODB.Connection
        ' This ADODB connection serves every query below except the account list.
        cnAdoCon6.Open(constring)
        Dim sSql As Object
        Dim rsA5 As New ADODB.Recordset
        Dim rsA7 As New ADODB.Recordset
        Dim rsA8, rsA2, rsa9, rsb2, rsa1, rsb1, rsC8, rsc9, rsc4, rsd1, rsd2, rsparty, rscompany As New ADODB.Recordset
        Dim dbt, acct, accttot As Double
        Dim qdt2, yearfrom As Date
        Dim op1, accta, s, bst, dbtbill, pur1, sal1, mfrom1, mto2, s1, s2 As Object
        sal1 = 0
        op1 = 0
        If IsNothing(xMytablep333) = False Then
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' Clone gives a separate cursor over the same rows, so the Filter on the next line
            ' leaves the caller's own filter and position untouched.
            rsparty = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            ' acc is placed unquoted, so pcode is matched as a number, and RecordCount below
            ' counts only the filtered rows.
            rsparty.Filter = "pcode =" & acc
        Else
            sSql = "select * from party where pcode=" & acc & " order by pname"
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            rsparty.Open(sSql, cnAdoCon6, CursorTypeEnum.adOpenStatic)
        End If
        If IsNothing(xMytablec11000) = False Then
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            sSql = "select * from company"
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany.Open(sSql, cnAdoCon6, CursorTypeEnum.adOpenStatic)
        End If

        ' acc only decides whether a balance is computed at all; none of the sums below filter on
        ' it.
        If rsparty.RecordCount > 0 Then
            accta = rsparty.Fields("accounttype").Value
            ' Every date range ends one day before cdtt, so the result is the balance at the start
            ' of that day and entries dated cdtt are left out.
            qdt2 = cdtt.AddDays(-1)
            ' yearfrom is read from the current record, which is the first company row for both a
            ' new clone and a freshly opened recordset.
            yearfrom = rscompany.Fields("yearfrom").Value

            ' The opening amount is dropening minus cropening summed over all type 20 parties. If
            ' there are none, the sum is null and op1 stays 0.
            sSql = "select sum(dropening-cropening) as op1 from  party where accounttype = 20"
            rsA5 = Nothing
            rsA5 = New ADODB.Recordset
            rsA5.Open(sSql, cnAdoCon6, CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsA5.Fields("op1").Value) = False Then
                op1 = rsA5.Fields("op1").Value
            Else
            End If

            ' When cdtt is at or before the year start, no entries can fall in the range. The
            ' opening amount alone is returned, and the connection is closed before the early
            ' exit.
            If yearfrom >= cdtt Then
                accttot = op1
                If cnAdoCon6.State = ConnectionState.Open Then

                    cnAdoCon6.Close()
                    cnAdoCon6 = Nothing
                End If
                MR_ReturnBalanceTaxSumm = accttot
                Exit Function
            End If

            'Second q Start pur
            s = 0
            bst = 0
            dbtbill = 0
            Dim dt As New DataTable
            Dim accountlist As String = ""
            dt = New DataTable
            sSql = "select party.pcode from  party where accounttype=20"
            ' The adapter opens and closes its own OleDb connection during Fill, apart from the
            ' ADODB connection.
            Using da As Object = New OleDbDataAdapter(sSql, New OleDbConnection(constring.ToString()))
                da.Fill(dt)
            End Using
            ' pcode values are joined with commas and no quotes, so codes 5, 9 and 12 become
            ' "5,9,12" for the IN clauses below.
            Dim myAccountlist As Object = String.Join(",", (From row In dt.Rows Select row.item("pcode")).ToArray)
            accountlist = myAccountlist.ToString
            myAccountlist = ""
            dt.Dispose()


            ' The dates are written month-day-year between # signs, as Access reads them.
            sSql = "select sum(sale.prodwisetax) as billtot from  sale where invdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# "
            ' Transfers out and debits count only when postinginaccount is true, while sales are
            ' always counted.
            s1 = "select sum(transferout.prodwisetax) as billtot from  transferout where invdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and postinginaccount = true "
            s2 = "select sum(debit.prodtax) as billtot from  debit where creditdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and postinginaccount = true "
            ' Each inner select returns one row even when nothing matches, so the union yields
            ' three rows. The outer sum skips nulls, so billtot2 is null only when all three parts
            ' are.
            sSql = "select sum(billtot) as billtot2 from (" & sSql & " union all " & s1 & " union all " & s2 & ")"
            rsd1 = Nothing
            rsd1 = New ADODB.Recordset
            rsd1.Open(sSql, cnAdoCon6, CursorTypeEnum.adOpenStatic)


            sSql = "select sum(purchase.prodtax) as purtot from  purchase where sdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# "
            s1 = "select sum(transferin.prodtax) as purtot from  transferin where sdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and postinginaccount = true "
            s2 = "select sum(credit.prodtax) as purtot from  credit where creditdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and postinginaccount = true"
            ' The purchase side is built the same way: purchase tax always counts, and transfer-in
            ' and credit tax count only when posted.
            sSql = "select sum(purtot) as purtot2 from (" & sSql & " union all " & s1 & " union all " & s2 & ")"
            rsc8 = Nothing
            rsc8 = New ADODB.Recordset
            rsc8.Open(sSql, cnAdoCon6, CursorTypeEnum.adOpenStatic)


            'openning of party party table day book start
            sSql = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and pcode in (" & accountlist & ")"
            s1 = "select sum(voucherdetail.dramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and pcode in (" & accountlist & ")"
            s2 = "select sum(journaldetail.dramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and pcode in (" & accountlist & ")"
            sSql = "select sum(mfromtot) as mfromtot2 from (" & sSql & " union all " & s1 & " union all " & s2 & ")"
            rsC9 = Nothing
            rsC9 = New ADODB.Recordset
            rsC9.Open(sSql, cnAdoCon6, CursorTypeEnum.adOpenStatic)


            ' These mirror the query above with the sides swapped: money debits plus voucher and
            ' journal credits, which lower the balance.
            sSql = "select sum(moneydetail.dramount) as mtotot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and pcode in (" & accountlist & ")"
            s1 = "select sum(voucherdetail.cramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and pcode in (" & accountlist & ")"
            s2 = "select sum(journaldetail.cramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(yearfrom, "MM-dd-yyyy") & "# and #" & Format(qdt2, "MM-dd-yyyy") & "# and pcode in (" & accountlist & ")"
            sSql = "select sum(mtotot) as mtotot2 from (" & sSql & " union all " & s1 & " union all " & s2 & ")"
            rsd2 = Nothing
            rsd2 = New ADODB.Recordset
            rsd2.Open(sSql, cnAdoCon6, CursorTypeEnum.adOpenStatic)
            'opening of party party table of day book end






            If IsDBNull(rsd1.Fields("billtot2").Value) = True Then
                sal1 = 0
            Else
                ' Rounds to two decimals as text with no thousands separator, so CDbl below can
                ' read it back in the same culture.
                sal1 = Format(rsd1.Fields("billtot2").Value, "#########0.00")
            End If
            ' Each of the following null sums is treated as 0 in the same way as sal1.
            If IsDBNull(rsc8.Fields("purtot2").Value) = True Then
                pur1 = 0
            Else
                pur1 = Format(rsc8.Fields("purtot2").Value, "#########0.00")
            End If

            If IsDBNull(rsC9.Fields("mfromtot2").Value) = True Then
                mfrom1 = 0
            Else
                mfrom1 = Format(rsC9.Fields("mfromtot2").Value, "##########0.00")
            End If
            If IsDBNull(rsd2.Fields("mtotot2").Value) = True Then
                mto2 = 0
            Else
                mto2 = Format(rsd2.Fields("mtotot2").Value, "#########0.00")
            End If
            ' With op1 1000, pur1 250.00, mfrom1 100.00, sal1 400.00 and mto2 50.00, the balance
            ' is 1000 + 250 + 100 - (400 + 50) = 900.
            accttot = CDbl(op1) + CDbl(pur1) + CDbl(mfrom1) - (CDbl(sal1) + CDbl(mto2))
            If rsC9.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsC9.Close()
            End If
            If rsd2.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsd2.Close()
            End If
            If rsd1.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsd1.Close()
            End If
            If rsc8.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsc8.Close()
            End If
            ' The connection is closed only after every recordset that read through it.
            If cnAdoCon6.State = ADODB.ObjectStateEnum.adStateOpen Then
                cnAdoCon6.Close()
                cnAdoCon6 = Nothing
            End If
            ' Closing a clone does not close the caller's original recordset.
            If rsparty.State = ADODB.ObjectStateEnum.adStateOpen Then rsparty.Close()
            If rscompany.State = ADODB.ObjectStateEnum.adStateOpen Then rscompany.Close()
            MR_ReturnBalanceTaxSumm = accttot
        End If




    End Function

End Class
