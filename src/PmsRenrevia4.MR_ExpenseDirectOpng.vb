' Computes a closing balance for one account type over a date range from an Access database
' through ADO, and returns it as a string with two decimals. It starts from the summed opening
' balances of the parties of that type. It adds the period's debit entries from the money,
' voucher, journal, footer and mjournal details and the purchase-side totals. It then subtracts
' the matching credit entries and the sale-side totals. Party and company rows come from the
' caller's recordsets when given, and otherwise from queries on a connection the method opens
' itself and closes before each normal return.
Imports ADODB

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' acc selects the party account type. cdtt and cdtt2 bound the period, both ends included by
    ''' the BETWEEN tests. The result is Nothing when no party has that type, and otherwise a
    ''' formatted string such as "1250.00".
    ''' </summary>
    Public Function MR_ExpenseDirectOpng(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A failing statement raises its error to the caller, so no total built from partial sums
        ' is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        Dim s As Object
        ' These Object variables are reused: my333, my87, my77 and my8 hold SQL text first and
        ' later totals, and my222 holds a column name before it holds the credit total.
        Dim my77, openingbal, my87, purchaseside, saleside, my8 As Object
        Dim objmyerror As New clsPmsErrorLog
        Dim cnshop11 As New ADODB.Connection
        cnshop11.Open(constring)
        Dim fromdate, todate As Date
        Dim OpngC, OpngD, DebitCn, CreditDn, ClosingInCash As Double
        Dim rsexpense11, rsexpense12, rsexpense13 As New ADODB.Recordset
        Dim rsexpense21, rsexpense22 As New ADODB.Recordset
        Dim rsexpense31, rsexpense32 As New ADODB.Recordset
        Dim rsexpense41, rsexpense42 As New ADODB.Recordset
        Dim rsexpense51, rsexpense52 As New ADODB.Recordset
        Dim rsexpense61, rsexpense62 As New ADODB.Recordset
        Dim rspurchaseside, rssale22 As New ADODB.Recordset
        Dim rssale11, rssaleside As New ADODB.Recordset
        OpngC = 0
        OpngD = 0
        DebitCn = 0
        CreditDn = 0
        ClosingInCash = 0
        saleside = 0
        openingbal = 0
        Dim my222, my333, mymjournal As Object
        Dim myrecordset222 As New ADODB.Recordset

        ' Only a clone of the caller's recordset is filtered, so the caller's own filter stays as
        ' it was.
        If IsNothing(xMytablep333) = False Then
            myrecordset222 = Nothing
            myrecordset222 = New ADODB.Recordset
            myrecordset222 = xMytablep333.Clone
            myrecordset222.Filter = "accounttype =" & acc
        Else

            s = "select * from party where accounttype=" & acc & " order by pname"
            myrecordset222 = Nothing
            myrecordset222 = New ADODB.Recordset
            myrecordset222.Open(s, cnshop11, CursorTypeEnum.adOpenStatic)
        End If
        Dim Myrecordsetc As New ADODB.Recordset
        If IsNothing(xMytablec11000) = False Then
            Myrecordsetc = Nothing
            Myrecordsetc = New ADODB.Recordset
            Myrecordsetc = xMytablec11000.Clone
        Else
            s = "select * from company"
            Myrecordsetc = Nothing
            Myrecordsetc = New ADODB.Recordset
            Myrecordsetc.Open(s, cnshop11, CursorTypeEnum.adOpenStatic)
        End If

        ' With no party of this account type, everything is closed and the function ends without
        ' setting a value, so the caller gets Nothing.
        If myrecordset222.RecordCount <= 0 Then
            If myrecordset222.State = 1 Then myrecordset222.Close()
            If Myrecordsetc.State = 1 Then Myrecordsetc.Close()
            If cnshop11.State = 1 Then cnshop11.Close() : cnshop11 = Nothing
            Exit Function
        End If
        Dim mymdate, yfrom As Date
        todate = cdtt2
        ' The company recordset may be empty. The failed field read is then ignored, and yfrom
        ' keeps Date's lowest value, so the early return below is not taken. Only the first
        ' company row's yearfrom is read.
        On Error Resume Next
        yfrom = Myrecordsetc.Fields("yearfrom").Value
        On Error GoTo 0
        ' Opening balance is debit minus credit opening, summed over all parties of the type; with
        ' no rows the sum is null, Convert.ToString gives an empty string, and Val turns that into
        ' 0.
        s = "select sum(dropening-cropening) as opng from party where accounttype=" & acc
        Dim myOP As New ADODB.Recordset

        myOP = Nothing
        myOP = New ADODB.Recordset
        myOP.Open(s, cnshop11, CursorTypeEnum.adOpenStatic)
        openingbal = Val(Convert.ToString(myOP.Fields("opng").Value, System.Globalization.CultureInfo.InvariantCulture))
        If myOP.State = 1 Then myOP.Close()
        ' When the financial year starts after the period's end, no movement is counted and only
        ' the opening balance is returned. For example, yearfrom 1 April with cdtt2 of 31 March
        ' returns the opening total alone.
        If yfrom > cdtt2 Then
            ClosingInCash = openingbal
            If cnshop11.State = 1 Then cnshop11.Close() : cnshop11 = Nothing
            MR_ExpenseDirectOpng = Format(ClosingInCash, "#########0.00")
            Exit Function
        End If

        ' Movements are counted from cdtt, not from yfrom.
        mymdate = cdtt

        ' The column summed on both the sale and purchase side is named here; only acc 10 sets it.
        If acc = 10 Then my222 = "frieght"
        ' Dates become Access literals as #month-day-year#, whatever the machine's short date
        ' setting: 5 March 2024 gives #03-05-2024#.
        my333 = "select sum(sale." & my222 & ") as billtot from  sale where invdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# "
        my87 = "select sum(transferout." & my222 & ") as billtot from  transferout where invdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and postinginaccount = true"
        my77 = "select sum(wholesale." & my222 & ") as billtot from  wholesale where invdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "#"
        my8 = "select sum(debit.otheradj) as billtot from  debit where creditdate between #" & Format(mymdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and postinginaccount = true"
        ' Each inner query yields one row with one sum. SQL SUM skips nulls, so the outer total is
        ' null only when all four sources have no rows in the period.
        s = "select sum(billtot) as billtot2 from (" & my333 & " union all " & my87 & " union all " & my77 & " union all " & my8 & ")"
        If rssaleside.State = 1 Then rssaleside.Close()
        rssaleside = Nothing
        rssaleside = New ADODB.Recordset
        rssaleside.Open(s, cnshop11, CursorTypeEnum.adOpenStatic)
        ' Purchase and transfer-in rows are dated by sdate. The credit table contributes its
        ' freight column, matched on creditdate like the debit table above.
        my333 = "select sum(purchase." & my222 & ") as billtot from  purchase where sdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# "
        my87 = "select sum(transferin." & my222 & ") as billtot from  transferin where sdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and postinginaccount = true"
        my8 = "select sum(credit.freight) as billtot from  credit where creditdate between #" & Format(mymdate, "MM-dd-yyyy") & "# and #" & Format(todate, "MM-dd-yyyy") & "# and postinginaccount = true"
        s = "select sum(billtot) as billtot2 from (" & my333 & " union all " & my87 & " union all " & my8 & ")"

        If rspurchaseside.State = 1 Then rspurchaseside.Close()
        rspurchaseside = Nothing
        rspurchaseside = New ADODB.Recordset
        rspurchaseside.Open(s, cnshop11, CursorTypeEnum.adOpenStatic)
        ' A null total means no rows, so it is treated as 0. Otherwise the value is rounded to two
        ' decimals as a string in the culture's decimal form and read back by CDbl later.
        If IsDBNull(rspurchaseside.Fields("billtot2").Value) = True Then
            purchaseside = 0
        Else
            ' Both sides are formatted with at least one integer digit and two decimals, for
            ' example 12.345 gives "12.35", and then read back by CDbl.
            purchaseside = Format(rspurchaseside.Fields("billtot2").Value, "########0.00")
        End If

        If IsDBNull(rssaleside.Fields("billtot2").Value) = True Then
            saleside = 0
        Else
            saleside = Format(rssaleside.Fields("billtot2").Value, "#########0.00")
        End If

        ' The variables are cleared before they are reused for the journal queries.
        my333 = 0
        my87 = 0
        ' The filter on groupaccount.groupaccno sits in the WHERE clause, so detail rows without a
        ' party or group match are dropped, much as an inner join would do. LTrim removes the
        ' leading space Str puts before a positive number.
        my333 = "select sum(moneydetail.cramount) as mfromtot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        my87 = "select sum(voucherdetail.cramount) as mfromtot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        my77 = "select sum(journaldetail.cramount) as mfromtot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        my8 = "select sum(footerdetail.cramount) as mfromtot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        mymjournal = "select sum(mjournaldetail.cramount) as mfromtot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        ' Credit amounts from the five journal-like sources are added in one query, with the same
        ' null handling as the sale side.
        s = "select sum(mfromtot) as mfromtot2 from (" & my333 & " union all " & my87 & " union all " & my77 & " union all " & my8 & " union all " & mymjournal & ")"
        If rsexpense32.State = 1 Then rsexpense32.Close()
        rsexpense32 = Nothing
        rsexpense32 = New ADODB.Recordset
        rsexpense32.Open(s, cnshop11, CursorTypeEnum.adOpenStatic)
        ' The debit-side queries mirror the credit ones above, with the same joins, dates and
        ' account filter but summing dramount.
        my333 = "select sum(moneydetail.dramount) as mtotot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        my87 = "select sum(voucherdetail.dramount) as mtotot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        my77 = "select sum(journaldetail.dramount) as mtotot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        my8 = "select sum(footerdetail.dramount) as mtotot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        mymjournal = "select sum(mjournaldetail.dramount) as mtotot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between " & "#" & Format(mymdate, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todate, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        s = "select sum(mtotot) as mtotot2 from (" & my333 & " union all " & my87 & " union all " & my77 & " union all " & my8 & " union all " & mymjournal & ")"
        If rsexpense42.State = 1 Then rsexpense42.Close()
        rsexpense42 = Nothing
        rsexpense42 = New ADODB.Recordset
        rsexpense42.Open(s, cnshop11, CursorTypeEnum.adOpenStatic)

        ' my222 no longer needs the column name, so it now takes the credit total; a null total
        ' becomes 0.
        If IsDBNull(rsexpense32.Fields("mfromtot2").Value) = True Then
            my222 = 0
        Else
            my222 = Format(rsexpense32.Fields("mfromtot2").Value, "##########0.00")
        End If


        If IsDBNull(rsexpense42.Fields("mtotot2").Value) = True Then
            my333 = 0
        Else
            my333 = Format(rsexpense42.Fields("mtotot2").Value, "#########0.00")
        End If

        ' The balance is debits + opening + purchases − (credits + sales). For example, 500 + 1000
        ' + 200 − (300 + 150) gives 1250.
        ClosingInCash = CDbl(my333) + CDbl(openingbal) + CDbl(purchaseside) - (CDbl(my222) + CDbl(saleside))
        ' Every recordset is closed before the connection, which is closed last.
        If rsexpense32.State = 1 Then rsexpense32.Close()
        If rsexpense42.State = 1 Then rsexpense42.Close()
        If rssaleside.State = 1 Then rssaleside.Close()
        If rspurchaseside.State = 1 Then rspurchaseside.Close()
        If myrecordset222.State = 1 Then myrecordset222.Close()
        If Myrecordsetc.State = 1 Then Myrecordsetc.Close()

        If cnshop11.State = 1 Then cnshop11.Close() : cnshop11 = Nothing
        ' The result is a string, not a number. A negative balance keeps its sign, as in "-75.50".
        MR_ExpenseDirectOpng = Format(ClosingInCash, "########0.00")


    End Function

End Class
