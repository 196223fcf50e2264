' Computes an account's balance as text up to an end date. It takes the party's opening debit
' minus credit, adds purchase-side amounts and ledger debits for the period, and subtracts
' sale-side amounts and ledger credits. The party and company rows come either from recordsets the
' caller passes in, which are cloned, or from queries on a connection opened from constring. Each
' total is one Jet/Access SQL query that adds per-table sums with union all under an outer sum.
' Dates are spliced in as #month-day-year# literals cut from each date's text, and the connection
' is closed before each return.
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Security.Cryptography
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The result is an untyped Object: a string formatted with two decimals, or Nothing when no
    ''' party row matches acc. The optional recordsets let a caller that already holds the party and
    ''' company tables skip those two queries.
    ''' </summary>
    Public Function MR_ReturnFreightBalance(ByVal constring As String, ByVal acc As Integer, cdtt As Date, cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A failing statement raises its error to the caller, so no partial balance is returned
        ' in its place. A missing company row or a NULL opening is skipped.
        On Error GoTo 0
        ' These late-bound totals hold either 0 or a formatted string, and CDbl in the final sum
        ' accepts both.
        Dim SaleTot, openingbal, mysqlstring, Pfieldname, mysqlstring1, mysqlstring2, mysqlstring3, mysqlstring4, PurTot, mdtot, mctot, mmystring5b, FromTot, Totot As Object
        Dim errlog As New clsPmsErrorLog
        Dim myconn As New ADODB.Connection
        myconn.Open(constring)
        Dim dtt, dtt2 As Date
        Dim mtctot, mfctot, mdctot, mcctot, Frtot As Double
        Dim rc1, myrectransferin2, myrecjournal, rstcredit, myreccddebit, myrecreceipt, rstpayment, rscheque, myrecledgerdr, myrecledgercr As New ADODB.Recordset
        Dim rstransferout, myrecmoney, myrecmsale, myrecwholesale, myrectransferout, myrecpurchase2, rstsale, myrecparty4, myreccomp As New ADODB.Recordset
        mtctot = 0
        mfctot = 0
        mdctot = 0
        mcctot = 0
        Frtot = 0
        SaleTot = 0
        openingbal = 0
        If Not IsNothing(xMytablep333) Then
            myrecparty4 = Nothing
            myrecparty4 = New ADODB.Recordset
            ' Cloning gives this code its own cursor and filter, so the caller's recordset keeps
            ' its position and filter.
            myrecparty4 = xMytablep333.Clone
            myrecparty4.Filter = "pcode =" & acc
        Else
            mysqlstring = "select * from party where pcode=" & acc & " order by pname"
            myrecparty4 = Nothing
            myrecparty4 = New ADODB.Recordset
            myrecparty4.Open(mysqlstring, myconn, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        If Not IsNothing(xMytablec11000) Then
            myreccomp = Nothing
            myreccomp = New ADODB.Recordset
            myreccomp = xMytablec11000.Clone
        Else
            mysqlstring = "select * from company"
            myreccomp = Nothing
            myreccomp = New ADODB.Recordset
            myreccomp.Open(mysqlstring, myconn, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        ' With no row for acc there is no opening balance to start from, so the function returns
        ' without a value after closing what it opened.
        If myrecparty4.RecordCount <= 0 Then
            If myrecparty4.State = 1 Then
                myrecparty4.Close()
            End If
            If myreccomp.State = 1 Then
                myreccomp.Close()
            End If
            If myconn.State = 1 Then
                myconn.Close()
                myconn = Nothing
            End If
            Exit Function
        End If
        dtt2 = cdtt2
        ' If either read fails, the assignment is skipped. dtt then keeps the Date default, which
        ' is never later than cdtt2, so the early return below is not taken, and openingbal stays
        ' 0.
        On Error Resume Next
        dtt = myreccomp.Fields("yearfrom").Value
        openingbal = myrecparty4.Fields("dropening").Value - myrecparty4.Fields("cropening").Value
        On Error GoTo 0
        ' A year start after the end date means no movement can fall inside the year, so only the
        ' opening balance is returned.
        If dtt > cdtt2 Then
            Frtot = openingbal
            If myconn.State = 1 Then
                myconn.Close()
                myconn = Nothing
            End If
            MR_ReturnFreightBalance = Format$(Frtot, "#########0.00")
            Exit Function
        End If
        ' dtt is reused: from here on it is the period start cdtt, not the company year start, so
        ' the queries cover cdtt through cdtt2 inclusive (between).
        dtt = cdtt
        ' Only for account 10 is the summed column of the sale, transfer-out, wholesale, purchase
        ' and transfer-in queries set, to frieght.
        If acc = 10 Then
            Pfieldname = "frieght"
        End If
        ' The literal is cut from the date's text by position. With dd/mm/yyyy text such as
        ' 05/04/2023, characters 4-5 give 04, 1-2 give 05 and 7-10 give 2023, giving #04-05-2023#,
        ' which Jet reads as month first.
        mysqlstring1 = "select sum(sale." & Pfieldname & ") as billtot from  sale where invdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "# "
        mysqlstring2 = "select sum(transferout." & Pfieldname & ") as billtot from  transferout where invdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "# and postinginaccount = true"
        mysqlstring3 = "select sum(wholesale." & Pfieldname & ") as billtot from  wholesale" & " where invdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#"
        ' Sale-side amounts also take debit.otheradj. Transfer-out and debit rows count only when
        ' postinginaccount is true.
        mysqlstring4 = "select sum(debit.otheradj) as billtot from  debit" & " where creditdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "# and postinginaccount = true"
        ' A sub-sum over no rows is NULL. The outer sum skips NULLs and is NULL only when every
        ' part is, which the IsDBNull check below turns into 0.
        mysqlstring = "select sum(billtot) as billtot2 from (" & mysqlstring1 & " union all " & mysqlstring2 & " union all " & mysqlstring3 & " union all " & mysqlstring4 & ")"
        If rstsale.State = 1 Then
            rstsale.Close()
        End If
        rstsale = Nothing
        rstsale = New ADODB.Recordset
        rstsale.Open(mysqlstring, myconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Purchase-side amounts come from purchase, posted transfer-in and the freight column of
        ' posted credit notes. They add to the balance, while sale-side amounts subtract.
        mysqlstring1 = "select sum(purchase." & Pfieldname & ") as billtot from  purchase where sdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "# "
        mysqlstring2 = "select sum(transferin." & Pfieldname & ") as billtot from  transferin where sdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "# and postinginaccount = true"
        mysqlstring3 = "select sum(credit.freight) as billtot from  credit" & " where creditdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "# and postinginaccount = true"
        mysqlstring = "select sum(billtot) as billtot2 from (" & mysqlstring1 & " union all " & mysqlstring2 & " union all " & mysqlstring3 & ")"

        If myrecpurchase2.State = 1 Then
            myrecpurchase2.Close()
        End If
        myrecpurchase2 = Nothing
        myrecpurchase2 = New ADODB.Recordset
        myrecpurchase2.Open(mysqlstring, myconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' An empty period yields NULL here, which maps to 0 so that CDbl later has a number to
        ' read.
        If IsDBNull(myrecpurchase2.Fields("billtot2").Value) Then
            PurTot = 0
        Else
            ' Totals are kept as text in the culture's decimal form, and CDbl in the final sum reads
            ' them back in the same culture.
            PurTot = Format$(myrecpurchase2.Fields("billtot2").Value, "########0.00")
        End If
        If IsDBNull(rstsale.Fields("billtot2").Value) Then
            SaleTot = 0
        Else
            SaleTot = Format$(rstsale.Fields("billtot2").Value, "#########0.00")
        End If
        mdtot = 0
        mctot = 0
        ' Credit totals for acc come from the detail rows of money, voucher, journal, footerdetail
        ' and mjournal. The where test on the detail's pcode drops headers with no matching
        ' detail, so each left join acts as an inner join. Str$ puts a leading space before a
        ' positive number (10 becomes " 10"), which LTrim$ removes.
        mysqlstring1 = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno" & " where [money].mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and moneydetail.pcode = " & LTrim$(Str$(acc))
        mysqlstring2 = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno" & " where voucher.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and voucherdetail.pcode = " & LTrim$(Str$(acc))
        mysqlstring3 = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno" & " where journal.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and journaldetail.pcode = " & LTrim$(Str$(acc))
        mysqlstring4 = "select sum(footerdetail.cramount) as mfromtot from footerdetail" & " where footerdetail.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and footerdetail.pcode = " & LTrim$(Str$(acc))
        mmystring5b = "select sum(mjournaldetail.cramount) as mfromtot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno" & " where mjournal.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and mjournaldetail.pcode = " & LTrim$(Str$(acc))
        ' The five credit sums are combined the same way as the sale sums: union all, then an
        ' outer sum that is NULL only when all parts are.
        mysqlstring = "select sum(mfromtot) as mfromtot2 from (" & mysqlstring1 & " union all " & mysqlstring2 & " union all " & mysqlstring3 & " union all " & mysqlstring4 & " union all " & mmystring5b & ")"

        If myrecledgercr.State = 1 Then
            myrecledgercr.Close()
        End If
        myrecledgercr = Nothing
        myrecledgercr = New ADODB.Recordset
        myrecledgercr.Open(mysqlstring, myconn, ADODB.CursorTypeEnum.adOpenStatic)

        ' The same five sources are summed again on dramount to get the debit total for acc.
        mysqlstring1 = "select sum(moneydetail.dramount) as mtotot from [money] left join moneydetail on [money].mno=moneydetail.mno" & " where [money].mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and moneydetail.pcode = " & LTrim$(Str$(acc))
        mysqlstring2 = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno" & " where voucher.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and voucherdetail.pcode = " & LTrim$(Str$(acc))
        mysqlstring3 = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno" & " where journal.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and journaldetail.pcode = " & LTrim$(Str$(acc))
        mysqlstring4 = "select sum(footerdetail.dramount) as mtotot from footerdetail" & " where footerdetail.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and footerdetail.pcode = " & LTrim$(Str$(acc))
        mmystring5b = "select sum(mjournaldetail.dramount) as mtotot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno" & " where mjournal.mdate between " & "#" & Mid$(dtt, 4, 2) & "-" & Mid$(dtt, 1, 2) & "-" & Mid$(dtt, 7, 4) & "#" & " and " & "#" & Mid$(dtt2, 4, 2) & "-" & Mid$(dtt2, 1, 2) & "-" & Mid$(dtt2, 7, 4) & "#" & " and mjournaldetail.pcode = " & LTrim$(Str$(acc))

        mysqlstring = "select sum(mtotot) as mtotot2 from (" & mysqlstring1 & " union all " & mysqlstring2 & " union all " & mysqlstring3 & " union all " & mysqlstring4 & " union all " & mmystring5b & ")"

        If myrecledgerdr.State = 1 Then
            myrecledgerdr.Close()
        End If
        myrecledgerdr = Nothing
        myrecledgerdr = New ADODB.Recordset
        myrecledgerdr.Open(mysqlstring, myconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Both ledger totals follow the same rule as the bill totals: NULL gives 0, otherwise
        ' two-decimal text.
        If IsDBNull(myrecledgercr.Fields("mfromtot2").Value) Then
            FromTot = 0
        Else
            FromTot = Format$(myrecledgercr.Fields("mfromtot2").Value, "##########0.00")
        End If
        If IsDBNull(myrecledgerdr.Fields("mtotot2").Value) Then
            Totot = 0
        Else
            Totot = Format$(myrecledgerdr.Fields("mtotot2").Value, "#########0.00")
        End If
        ' Debits and purchases raise the balance, and credits and sales lower it. For example, an
        ' opening of 100 (dropening 150, cropening 50), debits 20, purchases 300, credits 40 and
        ' sales 120 give 20 + 100 + 300 - (40 + 120) = 260.
        Frtot = CDbl(Totot) + CDbl(openingbal) + CDbl(PurTot) - (CDbl(FromTot) + CDbl(SaleTot))
        ' Each recordset is closed only if it is open (State 1), because closing one that is
        ' already closed raises an error.
        If myrecledgercr.State = 1 Then
            myrecledgercr.Close()
        End If
        If myrecledgerdr.State = 1 Then
            myrecledgerdr.Close()
        End If
        If rstsale.State = 1 Then
            rstsale.Close()
        End If
        If myrecpurchase2.State = 1 Then
            myrecpurchase2.Close()
        End If
        If myrecparty4.State = 1 Then
            myrecparty4.Close()
        End If
        If myreccomp.State = 1 Then
            myreccomp.Close()
        End If
        If myconn.State = 1 Then
            myconn.Close()
            myconn = Nothing
        End If
        ' The balance is returned as text with two decimals and no grouping, for example 260
        ' becomes "260.00" and -15 becomes "-15.00".
        MR_ReturnFreightBalance = Format$(Frtot, "########0.00")
    End Function


End Class
