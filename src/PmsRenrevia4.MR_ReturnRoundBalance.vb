' Computes one party account's running balance up to an end date and returns it as a two-decimal
' string. The party row, looked up by pcode, gives the opening balance as debit opening minus
' credit opening. The company row gives the year start. If the year starts after the end date,
' only the opening balance is returned. Otherwise, bill totals and ledger debit and credit totals
' between cdtt and cdtt2 are added to it. Callers may pass preloaded party and company recordsets,
' which are cloned, or let the method query them over its own connection.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns a string such as "1030.00", or Nothing when no party row matches acc. Debits count
    ''' as positive. With opening 800, ledger debits 500, ledger credits 300, purchase-side bills 50
    ''' and sale-side bills 20, the result is 800 + 500 + 50 - (300 + 20) = 1030.
    ''' </summary>
    Public Function MR_ReturnRoundBalance(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A failing statement raises its error to the caller, so no partial balance is returned
        ' in its place. A missing company row or a NULL opening is skipped.
        On Error GoTo 0

        ' These hold numbers or formatted strings in turn, so they are declared Object. The totals
        ' are turned back to Double only in the final sum.
        Dim openingbal, sqlstring, roundedoff, sql1, sql4, sql5, sql2, sql3, tcramt2, tdramt2, cramt0, dramt0, mcramt0, mdramt0, tcramt0, tdramt0 As Object
        Dim clsPmsErrorLog1 As New clsPmsErrorLog
        Dim Con As New ADODB.Connection
        Con.Open(constring)
        Dim m3, m4 As Date
        Dim cheqamount, netmamount, netmamount1, netmamount2, netmamount3 As Double
        Dim Mhtotot As New ADODB.Recordset
        Dim Phtotot As New ADODB.Recordset
        Dim Mhfromtot As New ADODB.Recordset
        Dim Phfromtot As New ADODB.Recordset
        Dim mhramt0 As New ADODB.Recordset
        Dim phramt0 As New ADODB.Recordset
        Dim mhcramt0 As New ADODB.Recordset
        Dim phcramt0 As New ADODB.Recordset
        Dim rsledgercr As New ADODB.Recordset
        Dim phtempc1 As New ADODB.Recordset
        Dim mhtempd1 As New ADODB.Recordset
        Dim phtempd1 As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim rsledgerdr As New ADODB.Recordset
        Dim phtd400 As New ADODB.Recordset
        Dim rscompany As New ADODB.Recordset
        Dim rssaleside As New ADODB.Recordset
        Dim rspurchaseside As New ADODB.Recordset
        Dim temp1, Temp2 As New ADODB.Recordset
        netmamount1 = 0
        netmamount2 = 0
        netmamount3 = 0
        netmamount = 0
        cheqamount = 0
        openingbal = 0
        tcramt2 = 0
        ' A clone keeps its own cursor and filter, so filtering it by pcode leaves the caller's
        ' recordset position and filter unchanged.
        If Not IsNothing(xMytablep333) Then
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            rsparty = xMytablep333.Clone
            rsparty.Filter = "pcode =" & acc
        Else
            sqlstring = "select * from party where pcode=" & acc & " order by pname"
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' Cursor type 3 is a static cursor, which makes RecordCount give a real count for the
            ' check below.
            rsparty.Open(sqlstring, Con, 3)
        End If
        ' Unlike the party recordset, the company clone is not filtered, and yearfrom is read from
        ' its current row.
        If Not IsNothing(xMytablec11000) Then
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany = xMytablec11000.Clone
        Else
            sqlstring = "select * from company"
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany.Open(sqlstring, Con, 3)
        End If

        ' With no party row, the function exits before assigning its result, so the caller gets
        ' Nothing rather than a zero balance.
        If rsparty.RecordCount <= 0 Then
            If rsparty.State = 1 Then
                rsparty.Close()
            End If
            If rscompany.State = 1 Then
                rscompany.Close()
            End If
            If Con.State = 1 Then
                Con.Close()
                Con = Nothing
            End If
            Exit Function
        End If
        ' m4 is the end date for every query below. m3 holds the year start only until the next
        ' check.
        m4 = cdtt2
        On Error Resume Next
        m3 = rscompany.Fields("yearfrom").Value
        openingbal = rsparty.Fields("dropening").Value - rsparty.Fields("cropening").Value
        On Error GoTo 0

        ' A year start later than the end date means no transactions of this year can fall in the
        ' range, so the opening balance is returned unchanged, formatted to two decimals.
        If m3 > cdtt2 Then
            netmamount1 = openingbal

            If Con.State = 1 Then
                Con.Close()
                Con = Nothing
            End If

            MR_ReturnRoundBalance = Format(netmamount1, "#########0.00")
            Exit Function
        End If
        ' From here the range starts at cdtt, not at the year start, and ends at cdtt2.
        m3 = cdtt

        ' Every bill query below takes the name of its summed column from roundedoff, which is set
        ' here for account 8.
        If acc = 8 Then
            roundedoff = "roundedoff"
        End If
        ' The dates are written month-day-year inside # delimiters for Access, whatever the
        ' culture.
        ' BETWEEN includes both end dates.
        sql1 = "select sum(purchase." & roundedoff & ") as billtot from  purchase where sdate between " & "#" & Format(m3, "MM-dd-yyyy") & "#" & " and " & "#" & Format(m4, "MM-dd-yyyy") & "# "

        ' Transfers in and credit notes count only when postinginaccount is true. These bill
        ' queries have no party filter, so they total every bill in the range.
        sql2 = "select sum(transferin." & roundedoff & ") as billtot from  transferin where sdate between " & "#" & Format(m3, "MM-dd-yyyy") & "#" & " and " & "#" & Format(m4, "MM-dd-yyyy") & "# and postinginaccount = true"
        sql3 = "select sum(credit." & roundedoff & ") as billtot from credit where creditdate between " & "#" & Format(m3, "MM-dd-yyyy") & "#" & " and " & "#" & Format(m4, "MM-dd-yyyy") & "# and postinginaccount = true"
        ' Each inner SUM yields one row, which is NULL when its table has nothing in range. The
        ' outer SUM skips NULLs and is itself NULL only if all of them are, a case the IsDBNull
        ' checks below turn into 0.
        sqlstring = "select sum(billtot) as billtot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & ")"

        If rspurchaseside.State = 1 Then
            rspurchaseside.Close()
        End If
        rspurchaseside = Nothing
        rspurchaseside = New ADODB.Recordset
        rspurchaseside.Open(sqlstring, Con, 3)
        sql1 = "select sum(sale." & roundedoff & ") as billtot from  sale where invdate between " & "#" & Format(m3, "MM-dd-yyyy") & "#" & " and " & "#" & Format(m4, "MM-dd-yyyy") & "# "
        sql2 = "select sum(transferout." & roundedoff & ") as billtot from  transferout where invdate between " & "#" & Format(m3, "MM-dd-yyyy") & "#" & " and " & "#" & Format(m4, "MM-dd-yyyy") & "# and postinginaccount = true"
        sql3 = "select sum(wholesale." & roundedoff & ") as billtot from  wholesale where invdate between " & "#" & Format(m3, "MM-dd-yyyy") & "#" & " and " & "#" & Format(m4, "MM-dd-yyyy") & "#"
        sql4 = "select sum(debit." & roundedoff & ") as billtot from  debit where creditdate between " & "#" & Format(m3, "MM-dd-yyyy") & "#" & " and " & "#" & Format(m4, "MM-dd-yyyy") & "# and postinginaccount = true"
        ' Sale-side bills (sales, transfers out, wholesale and posted debit notes) form the credit
        ' total tcramt2. Purchase-side bills form the debit total tdramt2.
        sqlstring = "select sum(billtot) as billtot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & " union all " & sql4 & ")"
        If rssaleside.State = 1 Then
            rssaleside.Close()
        End If
        rssaleside = Nothing
        rssaleside = New ADODB.Recordset
        rssaleside.Open(sqlstring, Con, 3)
        If acc = 8 Then
            roundedoff = "roundedoff"
        End If


        If IsDBNull(rspurchaseside.Fields("billtot2").Value) Then
            tdramt2 = 0
        Else
            ' Format gives a string rounded to two decimals. CDbl turns it back into a number for
            ' the final sum.
            tdramt2 = Format(rspurchaseside.Fields("billtot2").Value, "##########0.00")

        End If
        If IsDBNull(rssaleside.Fields("billtot2").Value) Then
            tcramt2 = 0
        Else
            tcramt2 = Format(rssaleside.Fields("billtot2").Value, "#########0.00")
        End If
        cramt0 = 0
        dramt0 = 0
        mcramt0 = 0
        mdramt0 = 0
        ' Ledger credits for the party come from five detail tables. Str puts a leading space
        ' before a positive number, and LTrim removes it. The WHERE on the detail pcode keeps only
        ' rows that matched the left join.
        sql1 = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))
        sql2 = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
        sql3 = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
        sql5 = "select sum(mjournaldetail.cramount) as mfromtot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
        sql4 = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where footerdetail.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
        sqlstring = "select sum(mfromtot) as mfromtot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & " union all " & sql5 & " union all " & sql4 & ")"

        If rsledgercr.State = 1 Then
            rsledgercr.Close()
        End If
        rsledgercr = Nothing
        rsledgercr = New ADODB.Recordset
        rsledgercr.Open(sqlstring, Con, 3)
        sql1 = "select sum(moneydetail.dramount) as mtotot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))
        sql2 = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
        sql3 = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
        sql5 = "select sum(mjournaldetail.dramount) as mtotot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
        sql4 = "select sum(footerdetail.dramount) as mtotot from  footerdetail where footerdetail.mdate between #" & Format(m3, "MM-dd-yyyy") & "# and #" & Format(m4, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
        ' Debits use the same five tables with dramount in place of cramount, so both totals cover
        ' the same entries.
        sqlstring = "select sum(mtotot) as mtotot2 from (" & sql1 & " union all " & sql2 & " union all " & sql3 & " union all " & sql5 & " union all " & sql4 & ")"
        If rsledgerdr.State = 1 Then
            rsledgerdr.Close()
        End If
        rsledgerdr = Nothing
        rsledgerdr = New ADODB.Recordset
        rsledgerdr.Open(sqlstring, Con, 3)
        If IsDBNull(rsledgercr.Fields("mfromtot2").Value) Then
            tcramt0 = 0
        Else
            ' A NULL total, meaning no ledger credits in range, is taken as 0 so that the sum
            ' below still works.
            tcramt0 = Format(rsledgercr.Fields("mfromtot2").Value, "##########0.00")
        End If
        If IsDBNull(rsledgerdr.Fields("mtotot2").Value) Then
            tdramt0 = 0
        Else
            tdramt0 = Format(rsledgerdr.Fields("mtotot2").Value, "##########0.00")
        End If
        ' Ledger and purchase-side debits raise the balance, and ledger and sale-side credits
        ' lower it. Each total was already rounded to two decimals before this sum.
        netmamount = CDbl(tdramt0) + CDbl(openingbal) + CDbl(tdramt2) - (CDbl(tcramt0) + CDbl(tcramt2))

        ' Every recordset still open and the connection are closed before the result is set.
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
        If Con.State = 1 Then
            Con.Close()
            Con = Nothing
        End If
        ' The result is a string, not a number. A negative balance comes out with a leading minus,
        ' such as "-45.50".
        MR_ReturnRoundBalance = Format(netmamount, "#########0.00")

    End Function


End Class
