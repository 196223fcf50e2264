' Computes a party's net freight figure over a date range from an ADODB database, using one
' function that opens and owns its own connection. It finds the party row by code and the company
' row, cloning caller-supplied recordsets when they are given and querying otherwise. DC then
' picks a credit-side or debit-side set of queries, each summing per-table amounts and joined by
' UNION ALL into one row. The ledger money total and the purchase-side and sale-side freight
' totals are combined into one figure, returned as two-decimal text. Every exit path closes the
' connection before it returns.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' The return type is Object: the normal path returns formatted text, the early date check
    ''' returns the number 0, and the no-party path leaves the result at Nothing. acc is the party
    ''' code matched against pcode. cdtt and cdtt2 bound the period. DC = 2 selects credit totals
    ''' and DC = 1 selects debit totals.
    ''' </summary>
    Function MR_ReturnFreight_17122019_g22022020(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A failed open or query raises its error to the caller, so no freight total built from
        ' zero or partial sums is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        Dim Myerror As New clsPmsErrorLog

        Dim mycon As New ADODB.Connection
        ' The -1 option is adConnectUnspecified, so the connection opens synchronously before any
        ' query below runs.
        mycon.Open(constring, "", "", -1)
        ' Each variable in a "Dim a, b As New ..." list gets its own new Recordset. The Object
        ' variables ledgerdr and ledgercr start as Nothing, and the branch that is not taken
        ' leaves one of them that way.
        Dim ledgerdr, ledgercr As Object,
            MyRecordSet10, MyRecordSet11, MyRecordSet12,
            MyRecordSet13, MyRecordSet14, MyRecordSet15 As New ADODB.Recordset,
            WR4, WR5, WR6 As New ADODB.Recordset,
            WR7, WR8, WR9, WR10, WR11, WR12 As New ADODB.Recordset,
            WR13, WR14, WR15, WR16, WR17, WR18 As New ADODB.Recordset
        Dim d1, d2, d3, d4 As Double
        Dim FreightTotal As Double
        Dim saleside, openingamt, purchaseside As Object
        Dim fromdt As Date
        Dim todt As Date
        Dim sqlstr As Object
        d1 = 0
        d2 = 0
        d3 = 0
        d4 = 0
        FreightTotal = 0
        saleside = 0
        openingamt = 0

        ' Both recordsets were just created by As New, so these checks find them closed and only
        ' guard the reassignment below.
        If WR14.State = 1 Then
            WR14.Close()
        End If
        If WR18.State = 1 Then
            WR18.Close()
        End If
        If Not IsNothing(xMytablep333) Then
            WR18 = Nothing
            WR18 = New ADODB.Recordset
            ' The clone has its own cursor over the caller's data, so setting Filter here changes
            ' the rows WR18 sees without moving the caller's recordset.
            WR18 = xMytablep333.Clone(ADODB.LockTypeEnum.adLockUnspecified)
            ' For acc = 10 the filter becomes "pcode =10", so the RecordCount test below counts
            ' only that party's rows.
            WR18.Filter = "pcode =" & acc
        Else
            sqlstr = "select * from party where pcode=" & acc & " order by pname"
            WR18 = Nothing
            WR18 = New ADODB.Recordset
            WR18.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        End If
        If Not IsNothing(xMytablec11000) Then
            WR14 = Nothing
            WR14 = New ADODB.Recordset
            ' The company clone is left unfiltered, and only its current row is read for yearfrom.
            WR14 = xMytablec11000.Clone(ADODB.LockTypeEnum.adLockUnspecified)
        Else
            sqlstr = "select * from company"
            WR14 = Nothing
            WR14 = New ADODB.Recordset
            WR14.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        End If

        ' When no party row matches acc, the function closes the connection and returns without
        ' setting a value.
        If WR18.RecordCount <= 0 Then
            If mycon.State = 1 Then
                mycon.Close()
                mycon = Nothing
            End If
            Exit Function
        End If

        ' todt is the end of the period and is not changed again. Each BETWEEN below includes both
        ' end dates.
        todt = cdtt2
        On Error Resume Next
        ' If the company recordset has no current row, or yearfrom is null, the read fails and the
        ' error is swallowed. fromdt then keeps Date's default minimum, so the year-start check
        ' below never exits early.
        fromdt = WR14.Fields("yearfrom").Value
        On Error GoTo 0

        ' A period starting before the year start returns 0 (openingamt is still 0 here), not "0.00"
        ' text. The connection is closed first because this path skips the cleanup at the end.
        If fromdt > cdtt Then
            FreightTotal = openingamt
            If mycon.State = 1 Then
                mycon.Close()
                mycon = Nothing
            End If
            MR_ReturnFreight_17122019_g22022020 = FreightTotal
            Exit Function
        End If
        ' From here fromdt is the requested start date, not the year start.
        fromdt = cdtt

        Dim freightcol As Object
        ' freightcol names the freight column exactly as the queries use it, and it is assigned
        ' only when acc is 10.
        If acc = 10 Then
            freightcol = "frieght"
        End If

        Dim m1, m2, m3, m4, m5 As Object
        If DC = 2 Then
            ' Each date literal is written as #MM-dd-yyyy#, which Access reads month first. For
            ' example 5 September 2017 becomes #09-05-2017#.
            m1 = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))
            m2 = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
            m3 = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
            m4 = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where footerdetail.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
            m5 = "select sum(mjournaldetail.cramount) as mfromtot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))


            ' UNION ALL keeps duplicate rows. If two tables each sum to 200, the outer sum is 400,
            ' where UNION would collapse them to one 200. A table with no matching rows yields a
            ' null sum, and SUM skips it. If every part is null, mfromtot2 is null, which is
            ' handled when ledgercr is set.
            sqlstr = "select sum(mfromtot) as mfromtot2 from (" & m1 & " union all " & m2 & " union all " & m3 & " union all " & m4 & " union all " & m5 & ")"
            If MyRecordSet12.State = 1 Then
                MyRecordSet12.Close()
            End If
            MyRecordSet12 = Nothing
            MyRecordSet12 = New ADODB.Recordset
            ' A static cursor opens a one-row result whose field can be read directly after Open.
            MyRecordSet12.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)

            'made on 11/09/2017

            m1 = "select sum(sale." + freightcol + ") as billtot from  sale where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " >=0 "
            m2 = "select sum(transferout." + freightcol + ") as billtot from  transferout where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " >=0 and postinginaccount = true"
            m3 = "select sum(wholesale." + freightcol + ") as billtot from  wholesale where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " >=0"
            m4 = "select sum(debit.otheradj) as billtot from  debit where creditdate between #" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and otheradj > 0 and postinginaccount = true"


            sqlstr = "select sum(billtot) as billtot2 from (" & m1 & " union all " & m2 & " union all " & m3 & " union all " & m4 & ")"
            If WR12.State = 1 Then
                WR12.Close()
            End If
            WR12 = Nothing
            WR12 = New ADODB.Recordset
            WR12.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)


            ' 06/09/2017

            m1 = "select sum(purchase." + freightcol + ") as billtot from  purchase where sdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " < 0"
            m2 = "select sum(transferin." + freightcol + ") as billtot from  transferin where sdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " <0 and postinginaccount = true"
            m3 = "select sum(credit.freight) as billtot from  credit where creditdate between #" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and freight < 0 and postinginaccount = true "
            sqlstr = "select sum(billtot) as billtot2 from (" & m1 & " union all " & m2 & " union all " & m3 & ")"
            If WR16.State = 1 Then
                WR16.Close()
            End If
            WR16 = Nothing
            WR16 = New ADODB.Recordset
            WR16.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)



            ' Only the credit branch sets ledgercr. It is kept as formatted text in the culture's
            ' decimal form and turned back into a number with CDbl in the final sum.
            If IsDBNull(MyRecordSet12.Fields("mfromtot2").Value) Then ledgercr = 0 Else ledgercr = Format(MyRecordSet12.Fields("mfromtot2").Value, "#########0.00")
        Else
            ' The debit branch mirrors the credit branch: debit amounts go to ledgerdr and the
            ' freight signs are swapped.
            If DC = 1 Then
                ' Same five-table union as the credit branch, summing dramount under the alias
                ' mtotot.
                m1 = "select sum(moneydetail.dramount) as mtotot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and moneydetail.pcode = " & LTrim(Str(acc))
                m2 = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(acc))
                m3 = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and journaldetail.pcode = " & LTrim(Str(acc))
                m4 = "select sum(footerdetail.dramount) as mtotot from  footerdetail where footerdetail.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and footerdetail.pcode = " & LTrim(Str(acc))
                m5 = "select sum(mjournaldetail.dramount) as mtotot from mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(fromdt, "MM-dd-yyyy") & "# and #" & Format(todt, "MM-dd-yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(acc))


                sqlstr = "select sum(mtotot) as mtotot2 from (" & m1 & " union all " & m2 & " union all " & m3 & " union all " & m4 & " union all " & m5 & ")"
                If MyRecordSet10.State = 1 Then
                    MyRecordSet10.Close()
                End If
                MyRecordSet10 = Nothing
                MyRecordSet10 = New ADODB.Recordset
                MyRecordSet10.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)

                ' 06/09/2017
                m1 = "select sum(purchase." + freightcol + ") as billtot from  purchase where sdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " > 0 "
                m2 = "select sum(transferin." + freightcol + ") as billtot from  transferin where sdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " > 0 and postinginaccount = true"

                m3 = "select sum(credit.freight) as billtot from  credit where creditdate between #" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and freight > 0 and postinginaccount = true"


                sqlstr = "select sum(billtot) as billtot2 from (" & m1 & " union all " & m2 & " union all " & m3 & ")"
                If WR16.State = 1 Then
                    WR16.Close()
                End If
                WR16 = Nothing
                WR16 = New ADODB.Recordset
                WR16.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)


                ' 29/08/2017
                m1 = "select sum(sale." + freightcol + ") as billtot from  sale where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " < 0 "
                m2 = "select sum(transferout." + freightcol + ") as billtot from  transferout where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " < 0 and postinginaccount = true"
                m3 = "select sum(wholesale." + freightcol + ") as billtot from  wholesale where invdate between " + "#" + Format(fromdt, "MM-dd-yyyy") + "#" + " and " + "#" + Format(todt, "MM-dd-yyyy") + "# and " + freightcol + " < 0"
                ' otheradj here is the complement of the credit branch's "> 0" test, so each
                ' posted debit row falls into exactly one of the two branches.
                m4 = "select sum(debit.otheradj) as billtot from  debit where creditdate between #" & Format(fromdt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(todt, "MM-dd-yyyy") & "# and otheradj <= 0 and postinginaccount = true"


                sqlstr = "select sum(billtot) as billtot2 from (" & m1 & " union all " & m2 & " union all " & m3 & " union all " & m4 & ")"
                If WR12.State = 1 Then
                    WR12.Close()
                End If
                WR12 = Nothing
                WR12 = New ADODB.Recordset
                WR12.Open(sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)

                ' Only the debit branch sets ledgerdr.
                If IsDBNull(MyRecordSet10.Fields("mtotot2").Value) Then ledgerdr = 0 Else ledgerdr = Format(MyRecordSet10.Fields("mtotot2").Value, "##########0.00")
            End If
        End If

        ' These fields come from whichever WR16 and WR12 the chosen branch opened. A null sum
        ' becomes the number 0. Any other sum becomes two-decimal text, for example 1234.5 becomes
        ' "1234.50".
        If IsDBNull(WR16.Fields("billtot2").Value) Then purchaseside = 0 Else purchaseside = Format(WR16.Fields("billtot2").Value, "#########0.00")
        If IsDBNull(WR12.Fields("billtot2").Value) Then saleside = 0 Else saleside = Format(WR12.Fields("billtot2").Value, "#########0.00")
        Dim C1, C2, C3 As Object
        C1 = 0
        C2 = 0
        C3 = 0

        ' Net freight is debit money plus purchaseside minus credit money and saleside;
        ' openingamt is always 0. For example, with DC = 1, ledgerdr = 500.00, purchaseside =
        ' 120.00 and saleside = -30.00, the result is 500 + 0 + 120 - (-30) = 650.
        FreightTotal = CDbl(ledgerdr) + CDbl(openingamt) + CDbl(purchaseside) - (CDbl(ledgercr) + CDbl(saleside))
        ' Only the recordsets a branch opened are open here, so the State checks skip the others,
        ' for example MyRecordSet10 on the credit path.
        If MyRecordSet12.State = 1 Then
            MyRecordSet12.Close()
        End If
        If MyRecordSet10.State = 1 Then
            MyRecordSet10.Close()
        End If
        If WR12.State = 1 Then
            WR12.Close()
        End If
        If WR16.State = 1 Then
            WR16.Close()
        End If
        ' The connection is released last, after every recordset that used it has been closed.
        If mycon.State = 1 Then
            mycon.Close()
            mycon = Nothing
        End If
        ' The result is rounded to two decimals as text, so 650 becomes "650.00" and -415 becomes
        ' "-415.00".
        MR_ReturnFreight_17122019_g22022020 = Format(FreightTotal, "########0.00")
        Exit Function
    End Function
End Class
