Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns the party's balance from its opening figure through the end date, as text with two
    ''' decimals. The optional recordsets let a caller pass party and company rows it already holds
    ''' instead of querying them again.
    ''' </summary>
    Public Function MR_ReturnRoundBalance(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A failing statement raises its error to the caller, so no partial balance is returned
        ' in its place. A missing company row or a NULL opening is skipped.
        On Error GoTo 0

        Dim mess, sqlstring, roundedoff, mvar, mfromtot1, m4totot2, mtotot1, mC11000, tcramt2, tdramt2, cramt0, dramt0, mcramt0, mdramt0, tcramt0, tdramt0 As Object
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
        Dim mhtempc1 As New ADODB.Recordset
        Dim phtempc1 As New ADODB.Recordset
        Dim mhtempd1 As New ADODB.Recordset
        Dim phtempd1 As New ADODB.Recordset
        Dim mhd4000 As New ADODB.Recordset
        Dim mhtd400 As New ADODB.Recordset
        Dim phtd400 As New ADODB.Recordset
        Dim mhc11000 As New ADODB.Recordset
        Dim mhc2000 As New ADODB.Recordset
        Dim mhm71000 As New ADODB.Recordset
        Dim temp1, Temp2 As New ADODB.Recordset
        netmamount1 = 0
        netmamount2 = 0
        netmamount3 = 0
        netmamount = 0
        cheqamount = 0
        mess = 0
        tcramt2 = 0
        If Not IsNothing(xMytablep333) Then
            mhd4000 = Nothing
            mhd4000 = New ADODB.Recordset
            mhd4000 = xMytablep333.Clone
            ' The filter is set on the clone, which has its own cursor, so the caller's recordset
            ' keeps its own view.
            mhd4000.Filter = "pcode =" & acc
        Else
            sqlstring = "select * from party where pcode=" & acc & " order by pname"
            mhd4000 = Nothing
            mhd4000 = New ADODB.Recordset
            mhd4000.Open(sqlstring, Con, 3)
        End If
        If Not IsNothing(xMytablec11000) Then
            mhc11000 = Nothing
            mhc11000 = New ADODB.Recordset
            mhc11000 = xMytablec11000.Clone
        Else
            sqlstring = "select * from company"
            mhc11000 = Nothing
            mhc11000 = New ADODB.Recordset
            mhc11000.Open(sqlstring, Con, 3)
        End If

        ' With no matching party row, the function exits before assigning a result, so it returns
        ' Nothing.
        If mhd4000.RecordCount <= 0 Then
            If mhd4000.State = 1 Then
                mhd4000.Close()
            End If
            If mhc11000.State = 1 Then
                mhc11000.Close()
            End If
            If Con.State = 1 Then
                Con.Close()
                Con = Nothing
            End If
            Exit Function
        End If
        m4 = cdtt2
        ' The year start is taken from the current company row, normally the first one.
        On Error Resume Next
        m3 = mhc11000.Fields("yearfrom").Value
        ' Opening balance as debit minus credit. For example, a debit opening of 500 and a credit
        ' opening of 200 give 300.
        mess = mhd4000.Fields("dropening").Value - mhd4000.Fields("cropening").Value
        On Error GoTo 0

        ' If the books start after the end date, no transaction can fall in the range, so only the
        ' opening balance is returned and no sums are run.
        If m3 > cdtt2 Then
            netmamount1 = mess

            If Con.State = 1 Then
                Con.Close()
                Con = Nothing
            End If

            MR_ReturnRoundBalance = Format(netmamount1, "#########0.00")
            Exit Function
        End If
        ' From here the start of the range is the caller's start date, not the year start.
        m3 = cdtt

        If acc = 8 Then
            roundedoff = "roundedoff"
        End If
        ' The Mid calls read characters 4-5, 1-2 and 7-10 of the date's text form. This expects
        ' day/month/year text and rebuilds it as month-day-year inside # delimiters for Access.
        ' BETWEEN includes both end dates.
        mvar = "select sum(purchase." & roundedoff & ") as billtot from  purchase where sdate between " & "#" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "#" & " and " & "#" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# "

        mtotot1 = "select sum(transferin." & roundedoff & ") as billtot from  transferin where sdate between " & "#" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "#" & " and " & "#" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and postinginaccount = true"
        mC11000 = "select sum(credit." & roundedoff & ") as billtot from credit where creditdate between " & "#" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "#" & " and " & "#" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and postinginaccount = true"
        ' UNION ALL keeps two equal subtotals as separate rows so both are added. SUM skips null
        ' subtotals, and it gives null only when every part is empty.
        sqlstring = "select sum(billtot) as billtot2 from (" & mvar & " union all " & mtotot1 & " union all " & mC11000 & ")"

        If mhm71000.State = 1 Then
            mhm71000.Close()
        End If
        mhm71000 = Nothing
        mhm71000 = New ADODB.Recordset
        mhm71000.Open(sqlstring, Con, 3)
        ' Sales, transfers out, wholesale and debit notes make up the credit side of the bill
        ' totals.
        mvar = "select sum(sale." & roundedoff & ") as billtot from  sale where invdate between " & "#" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "#" & " and " & "#" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# "
        mtotot1 = "select sum(transferout." & roundedoff & ") as billtot from  transferout where invdate between " & "#" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "#" & " and " & "#" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and postinginaccount = true"
        mC11000 = "select sum(wholesale." & roundedoff & ") as billtot from  wholesale where invdate between " & "#" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "#" & " and " & "#" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "#"
        mfromtot1 = "select sum(debit." & roundedoff & ") as billtot from  debit where creditdate between " & "#" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "#" & " and " & "#" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and postinginaccount = true"
        sqlstring = "select sum(billtot) as billtot2 from (" & mvar & " union all " & mtotot1 & " union all " & mC11000 & " union all " & mfromtot1 & ")"
        If mhc2000.State = 1 Then
            mhc2000.Close()
        End If
        mhc2000 = Nothing
        mhc2000 = New ADODB.Recordset
        mhc2000.Open(sqlstring, Con, 3)
        If acc = 8 Then
            roundedoff = "roundedoff"
        End If


        ' A null total means no bills fell in the range, so it counts as zero.
        If IsDBNull(mhm71000.Fields("billtot2").Value) Then
            tdramt2 = 0
        Else
            ' Format gives a string rounded to two decimals. Val turns it back into a number for
            ' the final sum.
            tdramt2 = Format(mhm71000.Fields("billtot2").Value, "##########0.00")

        End If
        If IsDBNull(mhc2000.Fields("billtot2").Value) Then
            tcramt2 = 0
        Else
            tcramt2 = Format(mhc2000.Fields("billtot2").Value, "#########0.00")
        End If
        cramt0 = 0
        dramt0 = 0
        mcramt0 = 0
        mdramt0 = 0
        ' The WHERE test on the detail line's pcode drops header rows that have no detail. Only
        ' lines posted to this party are counted.
        mvar = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and moneydetail.pcode = " & LTrim(Str(acc))
        mtotot1 = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and voucherdetail.pcode = " & LTrim(Str(acc))
        mC11000 = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and journaldetail.pcode = " & LTrim(Str(acc))
        m4totot2 = "select sum(mjournaldetail.cramount) as mfromtot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
        ' Footer lines carry their own date, so no header table is joined.
        mfromtot1 = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where footerdetail.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and footerdetail.pcode = " & LTrim(Str(acc))
        sqlstring = "select sum(mfromtot) as mfromtot2 from (" & mvar & " union all " & mtotot1 & " union all " & mC11000 & " union all " & m4totot2 & " union all " & mfromtot1 & ")"

        If mhtempc1.State = 1 Then
            mhtempc1.Close()
        End If
        mhtempc1 = Nothing
        mhtempc1 = New ADODB.Recordset
        mhtempc1.Open(sqlstring, Con, 3)
        mvar = "select sum(moneydetail.dramount) as mtotot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and moneydetail.pcode = " & LTrim(Str(acc))
        mtotot1 = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and voucherdetail.pcode = " & LTrim(Str(acc))
        mC11000 = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and journaldetail.pcode = " & LTrim(Str(acc))
        m4totot2 = "select sum(mjournaldetail.dramount) as mtotot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
        mfromtot1 = "select sum(footerdetail.dramount) as mtotot from  footerdetail where footerdetail.mdate between #" & Mid(m3, 4, 2) & "-" & Mid(m3, 1, 2) & "-" & Mid(m3, 7, 4) & "# and #" & Mid(m4, 4, 2) & "-" & Mid(m4, 1, 2) & "-" & Mid(m4, 7, 4) & "# and footerdetail.pcode = " & LTrim(Str(acc))
        sqlstring = "select sum(mtotot) as mtotot2 from (" & mvar & " union all " & mtotot1 & " union all " & mC11000 & " union all " & m4totot2 & " union all " & mfromtot1 & ")"
        If mhtd400.State = 1 Then
            mhtd400.Close()
        End If
        mhtd400 = Nothing
        mhtd400 = New ADODB.Recordset
        mhtd400.Open(sqlstring, Con, 3)
        If IsDBNull(mhtempc1.Fields("mfromtot2").Value) Then
            tcramt0 = 0
        Else
            tcramt0 = Format(mhtempc1.Fields("mfromtot2").Value, "##########0.00")
        End If
        If IsDBNull(mhtd400.Fields("mtotot2").Value) Then
            tdramt0 = 0
        Else
            tdramt0 = Format(mhtd400.Fields("mtotot2").Value, "##########0.00")
        End If
        ' Opening plus debits minus credits. For example, opening 300, entry debits 200, bill
        ' debits 1000, entry credits 700 and bill credits 50 give 300 + 200 + 1000 - 750 = 750.
        netmamount = Val(tdramt0) + Val(mess) + Val(tdramt2) - (Val(tcramt0) + Val(tcramt2))

        If mhtempc1.State = 1 Then
            mhtempc1.Close()
        End If
        If mhtd400.State = 1 Then
            mhtd400.Close()
        End If
        If mhc2000.State = 1 Then
            mhc2000.Close()
        End If
        If mhm71000.State = 1 Then
            mhm71000.Close()
        End If
        If mhd4000.State = 1 Then
            mhd4000.Close()
        End If
        If mhc11000.State = 1 Then
            mhc11000.Close()
        End If
        If Con.State = 1 Then
            Con.Close()
            Con = Nothing
        End If
        ' The result is text without thousands separators, so 750 becomes "750.00".
        MR_ReturnRoundBalance = Format(netmamount, "#########0.00")

    End Function


End Class
