' Computes a cash-discount balance for one party account over a date range, returning it as a
' two-decimal string. It loads the party row and the company row, either by querying the
' connection opened from constring or by cloning recordsets the caller passes in. DC picks the
' direction. With 1 it sums positive sale-side discounts, negative purchase-side discounts and the
' account's debit amounts. With 2 it flips the signs and sums credit amounts instead. The totals
' are combined into one figure. The connection is closed before each return path leaves the
' function.
Imports System
Imports System.Drawing.Color
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class PmsRenrevia4

 


    ''' <summary>
    ''' acc is the party code, and cdtt to cdtt2 is the requested range. DC is compared with 1 and 2
    ''' only, so any other value skips both query blocks. The function has no declared return type,
    ''' so it returns Object: 0 for a range starting before the financial year, Nothing when no
    ''' party row matches, and otherwise a formatted string.
    ''' </summary>
    Function MR_ReturnDiscount_17122019_g22022020(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)

        ' With Resume Next, a failing statement such as a bad query or a missing field is skipped
        ' silently. Execution carries on with whatever values the variables already held.
        On Error Resume Next

        Dim pErrLog As New clsPmsErrorLog
        ' This one connection serves every query below, so it must stay open until the final
        ' result is built.
        Dim tcn As New ADODB.Connection
        tcn.Open(constring)


        Dim fromdt As Date
        Dim todt As Date
        Dim xbalance As Double = 0
        Dim mtotdebit As Double = 0
        Dim mtotcredit As Double = 0
        Dim dbr As Double = 0
        Dim mbal As Double = 0
        Dim openingamt As Object = 0
        Dim bytd6 As Object
        Dim bytd7 As Object
        Dim bytd8 As Object
        Dim disccol As Object
        Dim saledisc As Object = 0
        Dim bytd2 As Object
        Dim bytd3 As Object
        Dim purdisc As Object
        Dim bytd5 As Object
        Dim billtotdr As Object
        Dim billtotcr As Object
        Dim mtotcr As Object
        Dim showcr As Object
        Dim mtotdr As Object
        Dim showdr As Object
        Dim billbal As Object
        Dim showbal As Object
        Dim ss As Object

        Dim tb33 As New ADODB.Recordset
        Dim tbma As New ADODB.Recordset
        Dim tb5 As New ADODB.Recordset
        Dim tb3 As New ADODB.Recordset
        Dim tb8 As New ADODB.Recordset

        Dim tb31 As New ADODB.Recordset
        Dim tbd11 As New ADODB.Recordset
        Dim tb4 As New ADODB.Recordset
        Dim tbm21 As New ADODB.Recordset
        Dim tb24 As New ADODB.Recordset
        Dim tb25 As New ADODB.Recordset
        Dim tbkdet1 As New ADODB.Recordset
        Dim tbm2 As New ADODB.Recordset
        Dim tbaccyn As New ADODB.Recordset
        Dim tbjaccyn As New ADODB.Recordset
        Dim tbfaccyn As New ADODB.Recordset
        Dim tbm3 As New ADODB.Recordset

        If tb33.State = 1 Then tb33.Close()
        If tbma.State = 1 Then tbma.Close()

        ' A passed-in party recordset is cloned rather than re-queried, and the filter narrows the
        ' clone to rows whose pcode equals acc. The count check below then decides whether the
        ' account exists.
        If Not IsNothing(xMytablep333) Then
            tbma = Nothing
            tbma = New ADODB.Recordset
            tbma = xMytablep333.Clone
            tbma.Filter = "pcode =" & acc
        Else
            ss = "select * from party where pcode=" & acc & " order by pname"
            tbma = Nothing
            tbma = New ADODB.Recordset
            tbma.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' The company recordset is only read for its yearfrom field, so a caller-supplied one is
        ' cloned whole without a filter.
        If Not IsNothing(xMytablec11000) Then
            tb33 = Nothing
            tb33 = New ADODB.Recordset
            tb33 = xMytablec11000.Clone
        Else
            ss = "select * from company"
            tb33 = Nothing
            tb33 = New ADODB.Recordset
            tb33.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' When no party row matches acc, the whole calculation is skipped and control falls
        ' through to the cleanup at the end.
        If tbma.RecordCount > 0 Then
            ' The end of the range is always cdtt2. The start is first taken from the company's
            ' yearfrom and then checked against cdtt.
            todt = cdtt2
            fromdt = tb33.Fields("yearfrom").Value

            ' A requested start that is earlier than the financial-year start returns openingamt,
            ' which is still 0, without running any query. Otherwise the range becomes cdtt to
            ' cdtt2. For example, with yearfrom 01/04/2019 and cdtt 01/05/2019, fromdt becomes
            ' 01/05/2019.
            If fromdt > cdtt Then
                xbalance = openingamt
                If tcn.State = 1 Then
                    tcn.Close()
                    tcn = Nothing
                End If
                Return (xbalance)
            Else
                fromdt = cdtt
            End If


            ' disccol is the column summed from sale, transferout and wholesale.
            disccol = "cashdiscount"

            ' DC = 1 builds the debit-side figure. It takes only positive discounts on outgoing
            ' documents, only negative discounts on incoming ones, and dramount from the journals.
            If DC = 1 Then

                ' Each date is rebuilt from characters 4–5, 1–2 and 7–10 of its string form and
                ' wrapped in # for the database's date literal. For a date whose string form is
                ' 05/04/2019 this yields #04-05-2019#, which is month first.
                bytd6 = "select sum(sale." & disccol & ") as billtot from  sale where invdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and " & disccol & " > 0 "

                ' Transfers count only when postinginaccount is true. Sale and wholesale rows have
                ' no such condition.
                bytd2 = "select sum(transferout." & disccol & ") as billtot from  transferout where invdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and " & disccol & " > 0 and postinginaccount = true"


                bytd3 = "select sum(wholesale." & disccol & ") as billtot from  wholesale where invdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and " & disccol & " > 0 "

                ' Each inner query yields one row holding its own sum, and the outer query adds
                ' the three. UNION ALL is needed because plain UNION would drop equal totals, for
                ' example two tables that both sum to 100. Chr(13) only adds line breaks to the
                ' SQL text.
                ss = "select sum(billtot) as temp from (" & bytd6 & Chr(13) & " UNION ALL " & Chr(13) & bytd2 & " UNION ALL " & Chr(13) & bytd3 & ") "

                tb31 = Nothing
                tb31 = New ADODB.Recordset
                tb31.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                ' If the open failed and was skipped by Resume Next, State is not 1 and saledisc
                ' keeps its initial 0.
                If tb31.State = 1 Then
                    If tb31.RecordCount > 0 Then
                        ' SUM over no matching rows returns Null, which is mapped to 0 here. Other
                        ' results are stored as two-decimal text, which Val turns back into a
                        ' number later.
                        If IsDBNull(tb31.Fields("temp").Value) Then
                            saledisc = 0
                        Else
                            saledisc = Format(tb31.Fields("temp").Value, "#########0.00")
                        End If
                    End If
                    tb31.Close()
                End If

                ' The purchase side in this branch takes only negative discount amounts. Credit
                ' notes use the cashdiscountamt column and the creditdate field, while purchase
                ' and transferin use sdate.
                bytd5 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and cashdiscountamount < 0 "

                bytd7 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and cashdiscountamount < 0 and postinginaccount = true"

                bytd8 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and cashdiscountamt < 0 and postinginaccount = true"

                ' The same sum-of-sums pattern as the sale query produces one purchase-side total.
                ss = "select sum(billtot) as temp from (" & bytd5 & " UNION ALL " & Chr(13) & bytd7 & " UNION ALL " & Chr(13) & bytd8 & ") "

                tb3 = Nothing
                tb3 = New ADODB.Recordset
                tb3.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If tb3.State = 1 Then
                    If tb3.RecordCount > 0 Then
                        If IsDBNull(tb3.Fields("temp").Value) Then
                            purdisc = 0
                        Else
                            purdisc = Format(tb3.Fields("temp").Value, "#########0.00")
                        End If
                    End If
                    tb3.Close()
                End If

                ' Each journal query sums the detail lines for this pcode whose header number mno
                ' falls in a header dated within the range. The brackets around money keep it read
                ' as a table name.
                bytd6 = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd5 = "select sum(voucherdetail.dramount) as mtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd2 = "select sum(journaldetail.dramount) as mtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd7 = "select sum(footerdetail.dramount) as mtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd3 = "select sum(mjournaldetail.dramount) as mtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                ' All five journal families are added in one statement, giving the account's total
                ' debit for the range in mtotdr.
                ss = "select sum(mtotot) as temp from (" & bytd6 & Chr(13) & " UNION ALL " & Chr(13) & bytd5 & " UNION ALL " & Chr(13) & bytd2 & " UNION ALL " & Chr(13) & bytd7 & " UNION ALL " & Chr(13) & bytd3 & ") "

                tbm2 = Nothing
                tbm2 = New ADODB.Recordset
                tbm2.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If tbm2.State = 1 Then
                    If tbm2.RecordCount > 0 Then
                        If IsDBNull(tbm2.Fields("temp").Value) Then
                            mtotdr = 0
                        Else
                            mtotdr = Format(tbm2.Fields("temp").Value, "#########0.00")
                        End If
                    End If
                    tbm2.Close()
                End If
            ElseIf DC = 2 Then


                ' Here only negative sale-side discounts are summed, the opposite of the DC = 1
                ' filter.
                bytd6 = "select sum(sale." & disccol & ") as billtot from  sale where invdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and " & disccol & " < 0 "

                bytd2 = "select sum(transferout." & disccol & ") as billtot from  transferout where invdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and " & disccol & " < 0 and postinginaccount = true"

                bytd3 = "select sum(wholesale." & disccol & ") as billtot from  wholesale where invdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and " & disccol & " < 0 "

                ss = "select sum(billtot) as temp from (" & bytd6 & Chr(13) & " UNION ALL " & Chr(13) & bytd2 & " UNION ALL " & Chr(13) & bytd3 & ") "


                tb31 = Nothing
                tb31 = New ADODB.Recordset
                tb31.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If tb31.State = 1 Then
                    If tb31.RecordCount > 0 Then
                        If IsDBNull(tb31.Fields("temp").Value) Then
                            saledisc = 0
                        Else
                            saledisc = Format(tb31.Fields("temp").Value, "#########0.00")
                        End If

                    End If
                    tb31.Close()
                End If

                ' Only positive purchase-side discounts are taken in this branch.
                bytd5 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and cashdiscountamount > 0 "

                bytd7 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " & "#" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "#" & " and " & "#" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and cashdiscountamount > 0 and postinginaccount = true"

                bytd8 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and cashdiscountamt > 0 and postinginaccount = true"

                ss = "select sum(billtot) as temp from (" & bytd5 & " UNION ALL " & Chr(13) & bytd7 & " UNION ALL " & Chr(13) & bytd8 & ") "


                tb3 = Nothing
                tb3 = New ADODB.Recordset
                tb3.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If tb3.State = 1 Then
                    If tb3.RecordCount > 0 Then
                        If IsDBNull(tb3.Fields("temp").Value) Then
                            purdisc = 0
                        Else
                            purdisc = Format(tb3.Fields("temp").Value, "#########0.00")
                        End If
                    End If
                    tb3.Close()
                End If


                ' The columns are aliased mfromtot, and the outer query below sums under that same
                ' alias. Renaming one without the other breaks the outer sum.
                bytd6 = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd5 = "select sum(voucherdetail.cramount) as mfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd2 = "select sum(journaldetail.cramount) as mfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd7 = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

                bytd3 = "select sum(mjournaldetail.cramount) as mfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and pcode = " & LTrim(Str(acc))


                ' The combined credit total for the account over the range lands in mtotcr through
                ' the same Null-to-zero handling.
                ss = "select sum(mfromtot) as temp from (" & bytd6 & Chr(13) & " UNION ALL " & Chr(13) & bytd5 & " UNION ALL " & Chr(13) & bytd2 & " UNION ALL " & Chr(13) & bytd7 & " UNION ALL " & Chr(13) & bytd3 & ") "

                tbm2 = Nothing
                tbm2 = New ADODB.Recordset
                tbm2.Open(ss, tcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If tbm2.State = 1 Then
                    If tbm2.RecordCount > 0 Then
                        If IsDBNull(tbm2.Fields("temp").Value) Then
                            mtotcr = 0
                        Else
                            mtotcr = Format(tbm2.Fields("temp").Value, "#########0.00")
                        End If
                    End If
                    tbm2.Close()
                End If


            End If

            billtotdr = 0
            billtotcr = 0
            showcr = 0
            showdr = 0

            billbal = 0
            showbal = 0

            ' The balance is debits plus sale discount, minus credits and purchase discount, and
            ' Val parses the formatted text back into numbers. For example, mtotdr 1500.00,
            ' saledisc 200.00, mtotcr 0 and purdisc -50.00 give 1500 + 200 − (0 − 50) = 1750.
            xbalance = Val(mtotdr) + Val(saledisc) - (Val(mtotcr) + Val(purdisc))

            ' Every recordset is closed before the connection, because they were opened on it.
            If tb31.State = 1 Then tb31.Close()
            If tbm21.State = 1 Then tbm21.Close()
            If tbm2.State = 1 Then tbm2.Close()
            If tb3.State = 1 Then tb3.Close()
            If tbma.State = 1 Then tbma.Close()
            If tb33.State = 1 Then tb33.Close()

            ' The connection is closed here because this Return leaves the function before the
            ' shared cleanup at the end.
            If tcn.State = 1 Then
                tcn.Close()
                tcn = Nothing
            End If

            ' The result is returned as text with two decimals, so callers that need a number must
            ' convert it.
            Return (Format(xbalance, "########0.00"))
        End If

        ' This cleanup runs only when no party row matched. Exit Function then returns the
        ' function's default value, Nothing.
        If tbma.State = 1 Then tbma.Close()
        If tb33.State = 1 Then tb33.Close()
        If tcn.State = 1 Then
            tcn.Close()
            tcn = Nothing
        End If

        Exit Function
    End Function

End Class
