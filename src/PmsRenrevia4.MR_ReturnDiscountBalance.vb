' Computes an account's balance up to an end date, with cash discounts added into it.
' MR_ReturnDiscountBalance gets the party and company rows either from recordsets the caller
' passes or by querying party and company over a connection it opens from constring. From the
' party row it takes the opening balance, debit minus credit. If the company's year start lies
' after the end date, it returns that opening alone. Otherwise it sums sale-side and purchase-side
' cash discounts and the account's credit and debit postings across five ledger sources between
' cdtt and cdtt2, and returns the net as a two-decimal string.
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient


Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' The result is untyped. The early exit returns a Double, and the main path returns a string
    ''' formatted to two decimals. When no party row matches acc, nothing is assigned, so the caller
    ''' gets Nothing. When they are passed, the optional recordsets take the place of the party and
    ''' company queries.
    ''' </summary>
    Public Function MR_ReturnDiscountBalance(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A failing statement closes the connection and raises its error to the caller. A missing
        ' company row or a NULL opening is skipped.
        On Error GoTo ErrHandler

        Dim unionsql, xquery As String
        Dim errlog As New clsPmsErrorLog
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)

        Dim fdt, tdt As Date
        Dim xMytablec, xMytablep, xDescription, xDescription1, xDescription2, xDescription3, xDescription4, xDescription5, rsledgerdr, rssaledisc As New ADODB.Recordset
        Dim rspurdisc, rsledgercr As New ADODB.Recordset
        Dim xDescription10, xDescription11, xDescription12, xDescription13, xDescription14, xDescription15, xDescription16, xDescription17 As New ADODB.Recordset
        Dim DR, CR, xcropening, xdropening, xnetbalance As Double
        Dim disccol, ctot, saledisc, openingbal As Object
        Dim ledgerdr, dramount, cramount As Object
        Dim drtotal, crtotal, drclosing, crclosing, ledgercr As Object
        DR = 0
        CR = 0
        saledisc = 0
        openingbal = 0

        If IsNothing(xMytablep333) = False Then
            xMytablep = Nothing
            xMytablep = New ADODB.Recordset
            ' Clone gives a second cursor on the caller's rows, and the Filter limits that cursor
            ' to this account. RecordCount below then counts only rows whose pcode equals acc.
            xMytablep = xMytablep333.Clone()
            xMytablep.Filter = "pcode =" & acc
        Else
            xquery = "select * from party where pcode=" & acc & " order by pname"
            xMytablep = Nothing
            xMytablep = New ADODB.Recordset
            xMytablep.Open(xquery, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        If IsNothing(xMytablec11000) = False Then
            xMytablec = Nothing
            xMytablec = New ADODB.Recordset
            ' This recordset is not filtered. Only its current row, the first after cloning or
            ' opening, is read for yearfrom.
            xMytablec = xMytablec11000.Clone()
        Else
            xquery = "select * from company"
            xMytablec = Nothing
            xMytablec = New ADODB.Recordset
            xMytablec.Open(xquery, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        ' A count of zero means the account is absent from party, and then only cleanup runs.
        If xMytablep.RecordCount > 0 Then
            tdt = cdtt2
            On Error Resume Next
            fdt = xMytablec.Fields("yearfrom").Value
            ' The opening is kept as one signed figure, debit minus credit. For example, dropening
            ' 500 and cropening 200 give 300, a net debit.
            openingbal = xMytablep.Fields("dropening").Value - xMytablep.Fields("cropening").Value
            On Error GoTo ErrHandler
            ' For example, a year starting 01-04-2024 with cdtt2 of 31-03-2024 takes this branch
            ' and returns the opening balance alone. If yearfrom could not be read, fdt keeps
            ' Date's default minimum value, so this test is false and the full calculation runs.
            If fdt > cdtt2 Then
                xdropening = CDbl(openingbal)

                If cnn.State = 1 Then cnn.Close() : cnn = Nothing
                MR_ReturnDiscountBalance = xdropening
                Exit Function

            End If
            ' From here the sums start at cdtt, not at yearfrom. The year start served only the
            ' early-exit test.
            fdt = cdtt
            ' disccol names the column summed in the three sale-side queries.
            disccol = "cashdiscount"
            ' Each date literal is written #mm-dd-yyyy#, the month-first form Access reads,
            ' whatever the machine's short date layout. For example, 25/03/2024 becomes #03-25-2024#.
            unionsql = "select sum(sale." & disccol & ") as billtot from  sale where invdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# "
            ' Only transfers posted in account are counted. The sale and wholesale branches have
            ' no such condition.
            unionsql = unionsql + " union all " + "select sum(transferout." & disccol & ") as billtot from  transferout where invdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true"
            unionsql = unionsql + " union all " + "select sum(wholesale." & disccol & ") as billtot from  wholesale where invdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "#"
            ' Each branch yields one row holding its table's sum, which is NULL when no invoice
            ' falls in range. The outer sum skips NULL branches and is NULL only when all three
            ' are, and the IsDBNull checks below turn that into 0. These discount sums carry no
            ' pcode condition, so they cover every party's invoices in the range.
            xquery = "select sum(billtot) as billtot2 from (" + unionsql + ")"
            If rssaledisc.State = 1 Then rssaledisc.Close()
            rssaledisc = Nothing
            rssaledisc = New ADODB.Recordset
            rssaledisc.Open(xquery, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' The purchase-side discounts read cashdiscountamount, and credit reads
            ' cashdiscountamt. Each table is filtered on its own date column.
            unionsql = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# "
            unionsql = unionsql + " union all " + "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true"

            unionsql = unionsql + " union all " + "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true"
            xquery = "select sum(billtot) as billtot2 from (" + unionsql + ")"

            If rspurdisc.State = 1 Then rspurdisc.Close()
            rspurdisc = Nothing
            rspurdisc = New ADODB.Recordset
            rspurdisc.Open(xquery, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If IsDBNull(rssaledisc.Fields("billtot2").Value) = True Then
                saledisc = 0
            Else
                ' Format returns a two-decimal string, so saledisc and ctot hold text. Val turns
                ' them back into numbers in the balance formula.
                saledisc = Format(rssaledisc.Fields("billtot2").Value, "#########0.00")
            End If
            If IsDBNull(rspurdisc.Fields("billtot2").Value) = True Then
                ctot = 0
            Else
                ctot = Format(rspurdisc.Fields("billtot2").Value, "#########0.00")
            End If
            dramount = 0
            cramount = 0
            drtotal = 0
            crtotal = 0
            drclosing = 0
            crclosing = 0

            ' LTrim strips the leading space that Str puts before a non-negative number. For
            ' example, Str(42) gives " 42" and LTrim makes it "42", so the SQL reads pcode = 42.
            unionsql = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))

            unionsql = unionsql + " union all " + "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
            unionsql = unionsql + " union all " + "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
            unionsql = unionsql + " union all " + "select sum(footerdetail.cramount) as mfromtot from  footerdetail where footerdetail.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
            unionsql = unionsql + " union all " + "select sum(mjournaldetail.cramount) as mfromtot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))

            ' The account's credit postings from money, voucher, journal, footerdetail and
            ' mjournal are combined the same way as the discount sums. A source with no matching
            ' row gives NULL, which the outer sum skips.
            xquery = "select sum(mfromtot) as mfromtot2 from (" + unionsql + ")"
            If rsledgercr.State = 1 Then rsledgercr.Close()
            rsledgercr = Nothing
            rsledgercr = New ADODB.Recordset
            rsledgercr.Open(xquery, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            unionsql = "select sum(moneydetail.dramount) as mtotot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))
            unionsql = unionsql + " union all " + "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
            unionsql = unionsql + " union all " + "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
            unionsql = unionsql + " union all " + "select sum(footerdetail.dramount) as mtotot from  footerdetail where footerdetail.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
            unionsql = unionsql + " union all " + "select sum(mjournaldetail.dramount) as mtotot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between " & "#" & Format(fdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(tdt, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))


            ' The debit query mirrors the credit query source for source, reading dramount instead
            ' of cramount.
            xquery = "select sum(mtotot) as mtotot2 from (" + unionsql + ")"
            If rsledgerdr.State = 1 Then rsledgerdr.Close()
            rsledgerdr = Nothing
            rsledgerdr = New ADODB.Recordset
            rsledgerdr.Open(xquery, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If IsDBNull(rsledgerdr.Fields("mtotot2").Value) = True Then
                ledgerdr = 0
            Else
                ledgerdr = Format(rsledgerdr.Fields("mtotot2").Value, "#########0.00")
            End If

            If IsDBNull(rsledgercr.Fields("mfromtot2").Value) = True Then
                ledgercr = 0
            Else
                ledgercr = Format(rsledgercr.Fields("mfromtot2").Value, "#########0.00")
            End If
            ' For example, with opening 300, debits 150, sale discounts 80, credits 100 and
            ' purchase discounts 50, the balance is 300 + 150 + 80 - (100 + 50) = 380.
            xnetbalance = Val(ledgerdr) + Val(openingbal) + Val(saledisc) - (Val(ledgercr) + Val(ctot))
            ' Everything is closed before returning. When the party and company recordsets came
            ' from the caller, these are clones, and closing an ADO clone leaves the original
            ' open.
            If rsledgercr.State = 1 Then rsledgercr.Close()
            If rsledgerdr.State = 1 Then rsledgerdr.Close()
            If rssaledisc.State = 1 Then rssaledisc.Close()
            If rspurdisc.State = 1 Then rspurdisc.Close()
            If xMytablep.State = 1 Then xMytablep.Close()
            If xMytablec.State = 1 Then xMytablec.Close()
            If cnn.State = 1 Then
                cnn.Close()
                cnn = Nothing
            End If
            ' Format rounds to two decimals, so 380.456 is returned as "380.46".
            MR_ReturnDiscountBalance = Format(xnetbalance, "#########0.00")
        Else
            ' With no matching account, only the party and company recordsets and the connection
            ' were opened, and they are released here.
            If xMytablep.State = 1 Then xMytablep.Close()
            If xMytablec.State = 1 Then xMytablec.Close()
            If cnn.State = 1 Then cnn.Close() : cnn = Nothing
        End If
        Exit Function
ErrHandler:
        If cnn IsNot Nothing AndAlso cnn.State = 1 Then cnn.Close()
        Throw Err.GetException()

    End Function

End Class
