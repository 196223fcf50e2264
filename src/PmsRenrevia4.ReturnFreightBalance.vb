' Computes one account's freight balance up to an end date and returns it as a two-decimal string.
' ReturnFreightBalance opens its own connection from constring. It reads the account's party row
' and the company row, either from recordsets the caller passes or by querying. It starts from the
' party's debit opening minus its credit opening. If the company year starts after the end date,
' that opening is the whole answer. Otherwise it adds purchase, transfer-in, credit-note and
' ledger debit totals for the date range, subtracts sale, wholesale, transfer-out, debit-note and
' ledger credit totals, and closes the connection before returning.
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.Office.Interop
Imports ADODB
Imports System.Data.OleDb

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' acc is the party code, and cdtt and cdtt2 are the inclusive period start and end. The result
    ''' is a String held in an Object, such as "280.00" or "-45.50", or Nothing when no party row
    ''' matches acc. The optional recordsets let a caller that already holds the party and company
    ''' tables skip those two queries.
    ''' </summary>
    Function ReturnFreightBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional ByVal constring As String = "") As Object
        ' A failed open or query raises its error to the caller, so no balance that leaves a
        ' source out is returned in its place. A missing company row or a NULL opening is skipped.
        On Error GoTo 0
        Dim cm3 As New ADODB.Connection
        ' The connection is opened before the optional recordsets are checked, so constring must
        ' work even when both recordsets are passed.
        cm3.Open(constring)
        ' In VB.NET both s and ddd are Dates. s first holds the company year start and is later
        ' reused as the period start.
        Dim s, ddd As Date
        Dim cb, acbtot As Double
        ' Each of these Doubles receives one summed column, and the names do not say which one.
        ' The formula at the addaccount line shows whether each term is added or subtracted.
        Dim frghtotcd, frghtotc1, frghtotc2, opbal, totcredit, totdebit As Double
        Dim fldq As String
        Dim obtot, frighttot, dramrates, cramrates, amountx, crnotetot, debitnotetot, expot As Double
        Dim adjust, tinvadjust, rrate, ramount, tramount, addaccount, purchretexcise As Double
        Dim rs333 As New ADODB.Recordset
        Dim rs11000 As New ADODB.Recordset
        Dim rsjr As New ADODB.Recordset
        Dim rsjr3 As New ADODB.Recordset
        Dim rsjr4 As New ADODB.Recordset
        Dim rsjr5 As New ADODB.Recordset
        Dim rsf As New ADODB.Recordset
        Dim rsf3 As New ADODB.Recordset
        Dim rsfr As New ADODB.Recordset
        Dim rsfr0 As New ADODB.Recordset
        Dim rsfr1 As New ADODB.Recordset
        Dim rsfr2 As New ADODB.Recordset
        Dim rsfr3 As New ADODB.Recordset
        Dim rsfr4 As New ADODB.Recordset
        Dim rsfr5 As New ADODB.Recordset
        Dim rsfr6 As New ADODB.Recordset
        Dim rsfr7 As New ADODB.Recordset
        Dim rsfr8 As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        cb = 0
        acbtot = 0
        totcredit = 0
        addaccount = 0
        tinvadjust = 0
        frighttot = 0
        ' A clone has its own filter and current record, so filtering it leaves the caller's
        ' recordset unchanged.
        If Not IsNothing(xMytablep333) Then
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            rs1 = xMytablep333.Clone
            ' The pcode filter narrows the clone to this account, and its first matching row
            ' supplies the opening amounts.
            rs1.Filter = "pcode =" & acc
        Else
            ' Without a supplied recordset, the same single party row is fetched directly by
            ' pcode.
            fldq = "select * from party where pcode=" & acc & " order by pname"
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            rs1.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        If Not IsNothing(xMytablec11000) Then
            rs11000 = Nothing
            rs11000 = New ADODB.Recordset
            ' The company clone is not filtered, so its first row supplies yearfrom.
            rs11000 = xMytablec11000.Clone
        Else
            fldq = "select * from company"
            If rs11000.State = 1 Then rs11000.Close()
            rs11000 = Nothing
            rs11000 = New ADODB.Recordset
            rs11000.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        ' With no party row the function returns without setting a value, so the caller gets
        ' Nothing.
        If rs1.RecordCount <= 0 Then cm3.Close() : Exit Function
        ddd = cdtt2
        On Error Resume Next
        ' If yearfrom cannot be read, s keeps Date's default of 1 January of year 1. The test
        ' below is then false and the period sums run.
        s = rs11000.Fields("yearfrom").Value
        ' Example: dropening 500 and cropening 200 give an opening of 300.
        frighttot = rs1.Fields("dropening").Value - rs1.Fields("cropening").Value
        On Error GoTo 0
        ' When the company year begins after cdtt2, no period query runs and the result is just
        ' the opening difference.
        If s > cdtt2 Then
            addaccount = frighttot
            ' The connection is closed before the early return as well as before the final one.
            If cm3.State = 1 Then cm3.Close() : cm3 = Nothing
            ' The early result uses the same two-decimal format, so 300 becomes "300.00".
            ReturnFreightBalance = Format(addaccount, "#########0.00")
        Else
            ' From here s is the period start passed in, not the company year start.
            s = cdtt

            Dim amtfield As String

            ' The column summed in the five document tables depends on the account number, and
            ' account 10 uses the frieght column.
            If acc = 10 Then
                amtfield = "frieght"

            End If


            ' The dates are written month-day-year for the # literal, which Access reads month
            ' first, whatever the culture. BETWEEN includes both end dates.
            fldq = "select sum(sale." & amtfield & ") as billtot from  sale where invdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "# "
            ' The five document queries sum the whole table over the dates and have no pcode
            ' condition, unlike the ledger queries further down.
            If rs333.State = 1 Then rs333.Close()
            rs333 = Nothing
            rs333 = New ADODB.Recordset
            rs333.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Purchases and transfer-ins are dated by sdate, while sales, wholesales and
            ' transfer-outs are dated by invdate.
            fldq = "select sum(purchase." & amtfield & ") as billtot from  purchase where sdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "# "
            If rsfr1.State = 1 Then rsfr1.Close()
            rsfr1 = Nothing
            rsfr1 = New ADODB.Recordset
            rsfr1.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Transfers and credit and debit notes count only rows with postinginaccount set.
            ' Sale, purchase and wholesale rows count whatever that flag holds.
            fldq = "select sum(transferout." & amtfield & ") as billtot from  transferout where invdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "# and postinginaccount = true"
            If rsfr3.State = 1 Then rsfr3.Close()
            rsfr3 = Nothing
            rsfr3 = New ADODB.Recordset
            rsfr3.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            fldq = "select sum(transferin." & amtfield & ") as billtot from  transferin where sdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "# and postinginaccount = true"
            If rsfr4.State = 1 Then rsfr4.Close()
            rsfr4 = Nothing
            rsfr4 = New ADODB.Recordset
            rsfr4.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            fldq = "select sum(wholesale." & amtfield & ") as billtot from  wholesale where invdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#"
            If rsfr7.State = 1 Then rsfr7.Close()
            rsfr7 = Nothing
            rsfr7 = New ADODB.Recordset
            rsfr7.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            ' Credit notes always sum their freight column and debit notes their otheradj column,
            ' whatever amtfield holds.
            fldq = "select sum(credit.freight) as billtot from  credit where creditdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "# and postinginaccount = true"
            If rsfr6.State = 1 Then rsfr6.Close()
            rsfr6 = Nothing
            rsfr6 = New ADODB.Recordset
            rsfr6.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            fldq = "select sum(debit.otheradj) as billtot from  debit where creditdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "# and postinginaccount = true"
            If rsfr5.State = 1 Then rsfr5.Close()
            rsfr5 = Nothing
            rsfr5 = New ADODB.Recordset
            rsfr5.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            ' A SUM over no rows is NULL, which becomes zero here. Otherwise Format rounds to two
            ' decimals as a string that converts back to Double, so 12.346 becomes 12.35.
            If IsDBNull(rs333.Fields("billtot").Value) = True Then
                tinvadjust = 0
            Else
                tinvadjust = Format(rs333.Fields("billtot").Value, "#########0.00")
            End If
            If IsDBNull(rsfr1.Fields("billtot").Value) = True Then
                expot = 0
            Else
                expot = Format(rsfr1.Fields("billtot").Value, "########0.00")
            End If
            If IsDBNull(rsfr4.Fields("billtot").Value) = True Then
                frghtotcd = 0
            Else
                frghtotcd = Format(rsfr4.Fields("billtot").Value, "##########0.00")
            End If
            If IsDBNull(rsfr6.Fields("billtot").Value) = True Then
                amountx = 0
            Else
                amountx = Format(rsfr6.Fields("billtot").Value, "##########0.00")
            End If
            If IsDBNull(rsfr5.Fields("billtot").Value) = True Then
                cramrates = 0
            Else
                cramrates = Format(rsfr5.Fields("billtot").Value, "##########0.00")
            End If
            If IsDBNull(rsfr7.Fields("billtot").Value) = True Then
                adjust = 0
            Else
                adjust = Format(rsfr7.Fields("billtot").Value, "#########0.00")
            End If
            If IsDBNull(rsfr3.Fields("billtot").Value) = True Then
                frghtotc2 = 0
            Else
                frghtotc2 = Format(rsfr3.Fields("billtot").Value, "#########0.00")
            End If
            Dim reclamt As Double, retramt As Double

            reclamt = 0
            retramt = 0


            ' Each ledger pair sums the credit column and then the debit column of detail rows
            ' whose mno belongs to a header dated in the period and whose pcode is this account.
            ' Str puts a leading space before a non-negative number, and LTrim removes it.
            fldq = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsfr8.State = 1 Then rsfr8.Close()
            rsfr8 = Nothing
            rsfr8 = New ADODB.Recordset
            rsfr8.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            fldq = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsfr2.State = 1 Then rsfr2.Close()
            rsfr2 = Nothing
            rsfr2 = New ADODB.Recordset
            rsfr2.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            fldq = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsfr.State = 1 Then rsfr.Close()
            rsfr = Nothing
            rsfr = New ADODB.Recordset
            rsfr.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            fldq = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsfr0.State = 1 Then rsfr0.Close()
            rsfr0 = Nothing
            rsfr0 = New ADODB.Recordset
            rsfr0.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            fldq = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsjr3.State = 1 Then rsjr3.Close()
            rsjr3 = Nothing
            rsjr3 = New ADODB.Recordset
            rsjr3.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            fldq = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsjr4.State = 1 Then rsjr4.Close()
            rsjr4 = Nothing
            rsjr4 = New ADODB.Recordset
            rsjr4.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            ' Footer entries have no separate header table here, so both the mno subquery and the
            ' date test use footerdetail itself.
            fldq = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsf3.State = 1 Then rsf3.Close()
            rsf3 = Nothing
            rsf3 = New ADODB.Recordset
            rsf3.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            fldq = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            ' rsf was created at its declaration and opened nowhere before this, so it needs no
            ' close or renewal.
            rsf.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            fldq = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsjr.State = 1 Then rsjr.Close()
            rsjr = Nothing
            rsjr = New ADODB.Recordset
            rsjr.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            fldq = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(s, "MM-dd-yyyy") & "# and #" & Format(ddd, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc)) & ""
            If rsjr5.State = 1 Then rsjr5.Close()
            rsjr5 = Nothing
            rsjr5 = New ADODB.Recordset
            rsjr5.Open(fldq, cm3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' The ledger totals get the same NULL-to-zero handling and two-decimal rounding as the
            ' document totals.
            If IsDBNull(rsfr8.Fields("mfromtot").Value) = True Then
                frghtotc1 = 0
            Else
                frghtotc1 = Format(rsfr8.Fields("mfromtot").Value, "##########0.00")
            End If
            If IsDBNull(rsfr.Fields("vfromtot").Value) = True Then
                opbal = 0
            Else
                opbal = Format(rsfr.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(rsfr2.Fields("mtotot").Value) = True Then
                tramount = 0
            Else
                tramount = Format(rsfr2.Fields("mtotot").Value, "#########0.00")
            End If
            If IsDBNull(rsfr0.Fields("vtotot").Value) = True Then
                dramrates = 0
            Else
                dramrates = Format(rsfr0.Fields("vtotot").Value, "##########0.00")
            End If
            If IsDBNull(rsjr3.Fields("vfromtot").Value) = True Then
                purchretexcise = 0
            Else
                purchretexcise = Format(rsjr3.Fields("vfromtot").Value, "##########0.00")
            End If
            If IsDBNull(rsjr4.Fields("vtotot").Value) = True Then
                crnotetot = 0
            Else
                crnotetot = Format(rsjr4.Fields("vtotot").Value, "##########0.00")
            End If
            If IsDBNull(rsf3.Fields("vfromtot").Value) = True Then
                rrate = 0
            Else
                rrate = Format(rsf3.Fields("vfromtot").Value, "##########0.00")
            End If
            If IsDBNull(rsf.Fields("vtotot").Value) = True Then
                ramount = 0
            Else
                ramount = Format(rsf.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(rsjr.Fields("vfromtot").Value) = True Then
                debitnotetot = 0
            Else
                debitnotetot = Format(rsjr.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(rsjr5.Fields("vtotot").Value) = True Then
                totdebit = 0
            Else
                totdebit = Format(rsjr5.Fields("vtotot").Value, "#########0.00")
            End If

            ' Debit-side terms are added and credit-side terms subtracted. Added are the opening
            ' difference, purchase, transfer-in, credit-note freight and the debit columns of
            ' money, voucher, journal, footer and mjournal. Subtracted are sale, wholesale,
            ' transfer-out, debit-note otheradj and the matching credit columns. Example: opening
            ' 300, purchase 100 and money debit 50, less sale 150 and money credit 20, gives 280.
            addaccount = Val(tramount) + Val(dramrates) + Val(crnotetot) + Val(ramount) + Val(totdebit) + Val(frighttot) + Val(obtot) + Val(expot) + Val(frghtotcd) + Val(amountx) - (Val(frghtotc1) + Val(opbal) + Val(purchretexcise) + Val(rrate) + Val(debitnotetot) + Val(tinvadjust) + Val(adjust) + Val(frghtotc2) + Val(cramrates))

            If cm3.State = 1 Then cm3.Close() : cm3 = Nothing
            ' The balance is returned as a String such as "280.00", and a negative balance keeps
            ' its minus sign, as in "-45.50".
            ReturnFreightBalance = Format(addaccount, "########0.00")
        End If

    End Function
End Class
