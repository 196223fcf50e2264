' Computes a tax-account balance as at a given date: the combined opening balance of every party
' with account type 20, plus or minus tax and ledger totals posted from the financial year start
' up to the day before that date. The party code passed in is only looked up to decide whether to
' compute at all; none of the sums is limited to that party. The party and company rows come
' either from recordsets the caller passes in, which are cloned, or from fresh queries on the
' connection the sums also use. Each sum comes back as a one-row recordset, is turned into
' two-decimal text and is then added to or subtracted from one Double.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' There are three results. It returns Nothing when no party row matches acc. It returns only
    ''' the opening sum when the year starts on or after cdtt. Otherwise it returns the full
    ''' balance. The connection opened from constring is closed on each of these paths before
    ''' returning.
    ''' </summary>
    Function MR_ReturnBalanceTaxSumm_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A connection or query that cannot open raises to the caller, so no balance built from
        ' skipped sums is returned in its place.
        On Error GoTo 0

        Dim Mycnn As New clsPmsErrorLog
        Dim Mycnn1 As New ADODB.Connection
        Mycnn1.Open(constring)
        Dim iyf As Date
        Dim enddt As Date
        Dim temp As Double
        Dim Mycompany As ADODB.Recordset
        Dim mytableop As New ADODB.Recordset
        Dim mytable As New ADODB.Recordset
        Dim mytable1 As New ADODB.Recordset
        Dim mytable2 As New ADODB.Recordset
        Dim mytable3 As New ADODB.Recordset
        Dim mytable4 As New ADODB.Recordset
        Dim mytable13 As New ADODB.Recordset
        Dim mytable14 As New ADODB.Recordset
        Dim mytable15 As New ADODB.Recordset
        Dim mytable16 As New ADODB.Recordset
        Dim mytable17 As New ADODB.Recordset
        Dim mytable18 As New ADODB.Recordset
        Dim mytable19 As New ADODB.Recordset
        Dim mytablexxx As New ADODB.Recordset
        Dim mytable1xxx As New ADODB.Recordset
        Dim iy1 As Double = 0
        Dim op3 As Double = 0
        Dim op5 As Double = 0
        Dim pramount As Double = 0
        Dim tempstr
        Dim sstr As String
        Dim ast As Object
        Dim bst As Object
        Dim cst As Object
        Dim xtr As Object = 0
        Dim xtr1 As Object
        Dim xtr2 As Object
        Dim xtr3 As Object
        Dim xtr4 As Object
        Dim xtr5 As Object
        Dim xtr6 As Object
        Dim xtr7 As Object
        Dim xtr8 As Object
        Dim xtr9 As Object
        Dim xtr10 As Object
        Dim xtr11 As Object
        Dim op9 As Object = 0
        ' A party recordset passed in is cloned instead of being filtered in place, so the pcode
        ' filter applies to the copy and the caller's recordset keeps its own filter and current
        ' row.
        If IsNothing(xMytablep333) = False Then
            mytablexxx = Nothing
            mytablexxx = New ADODB.Recordset
            mytablexxx = xMytablep333.Clone(ADODB.LockTypeEnum.adLockUnspecified)
            ' After this filter, RecordCount below counts only the rows whose pcode equals acc.
            mytablexxx.Filter = "pcode =" & acc
        Else
            ' acc is an Integer joined straight into the SQL text, so pcode is compared as a
            ' number.
            tempstr = "select * from party where pcode=" & acc & " order by pname"
            mytablexxx = Nothing
            mytablexxx = New ADODB.Recordset
            mytablexxx.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        End If
        ' The company recordset is cloned without a filter; only the yearfrom of its current,
        ' first row is read below.
        If IsNothing(xMytablec11000) = False Then
            mytable1xxx = Nothing
            mytable1xxx = New ADODB.Recordset
            mytable1xxx = xMytablec11000.Clone(ADODB.LockTypeEnum.adLockUnspecified)
        Else
            tempstr = "select * from company"
            mytable1xxx = Nothing
            mytable1xxx = New ADODB.Recordset
            mytable1xxx.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        End If
        ' With no matching party the function exits without assigning a result, so the caller
        ' receives Nothing. The static cursor makes RecordCount an actual count rather than -1.
        If mytablexxx.RecordCount <= 0 Then
            If Mycnn1.State = ADODB.ObjectStateEnum.adStateOpen Then
                Mycnn1.Close()
                Mycnn1 = Nothing
            End If
            Exit Function
        End If

        xtr10 = mytablexxx.Fields("accounttype").Value
        ' The period ends the day before cdtt, and the between ranges include both ends. For
        ' example, yearfrom 1 April and cdtt 10 April cover 1 April through 9 April, so postings
        ' dated cdtt itself are left out.
        enddt = cdtt.AddDays(-1)
        ' An empty company recordset raises here when the field is read, and that error reaches
        ' the caller.
        iyf = CDate(mytable1xxx.Fields("yearfrom").Value)


        ' The opening is debit minus credit summed over all type-20 parties, so a net credit
        ' opening comes out negative.
        tempstr = "select sum(dropening-cropening) as op1 from  party where accounttype = 20"
        mytableop = Nothing
        mytableop = New ADODB.Recordset
        mytableop.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Sum over no rows gives DBNull, in which case op9 keeps its starting value of 0.
        If IsDBNull(mytableop.Fields("op1").Value) = False Then
            op9 = mytableop.Fields("op1").Value

        End If
        '/////////////////////////////populate


        If iyf >= cdtt Then
            ' When the year starts on or after cdtt there is no in-year period before cdtt, so the
            ' balance is just the opening. For example, yearfrom equal to cdtt returns op9 without
            ' running any period query. Assigning op9 to the Double temp converts it.
            temp = op9
            If Mycnn1.State = ADODB.ObjectStateEnum.adStateOpen Then
                Mycnn1.Close()
                Mycnn1 = Nothing
            End If
            MR_ReturnBalanceTaxSumm_ORG = temp
            Exit Function
        End If
        ast = 0
        '///////////sales

        bst = 0
        cst = 0

        ' The dates are written as #MM-dd-yyyy# literals, which Access reads month first. The sale
        ' and purchase totals take every row in the range, while the transfer, debit and credit
        ' totals only count rows with postinginaccount = true.
        tempstr = "select sum(sale.prodwisetax) as billtot from  sale where invdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "# "
        mytable = Nothing
        mytable = New ADODB.Recordset
        ' Each aggregate query returns exactly one row, so its field is read below without moving
        ' or checking the cursor.
        mytable.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        'c-form
        tempstr = "select sum(transferout.prodwisetax) as billtot from  transferout where invdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "# and postinginaccount = true "
        mytable1 = Nothing
        mytable1 = New ADODB.Recordset

        mytable1.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        'purchase inv2500/////////////////////////////

        tempstr = "select sum(debit.prodtax) as purtot from  debit where creditdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "# and postinginaccount = true "

        mytable2 = Nothing
        mytable2 = New ADODB.Recordset
        ' Debit notes are selected by creditdate, the same date column that the credit-note query
        ' uses.
        mytable2.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        tempstr = "select sum(purchase.prodtax) as purtot from  purchase where sdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "# "
        mytable3 = Nothing
        mytable3 = New ADODB.Recordset
        mytable3.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        'stin-form
        tempstr = "select sum(transferin.prodtax) as purtot from  transferin where sdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "# and postinginaccount = true "
        mytable4 = Nothing
        mytable4 = New ADODB.Recordset
        mytable4.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        '.................credit note

        tempstr = "select sum(credit.prodtax) as purtot from  credit where creditdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "# and postinginaccount = true"


        mytable19 = Nothing
        mytable19 = New ADODB.Recordset
        mytable19.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        '.............................money
        tempstr = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "#) and pcode in (select party.pcode from  party where accounttype=20)"

        mytable13 = Nothing
        mytable13 = New ADODB.Recordset
        ' The money, voucher and journal totals share one shape. They sum detail rows whose mno
        ' belongs to a header dated within the range and whose pcode belongs to a type-20 party.
        mytable13.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        tempstr = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "#) and pcode in (select party.pcode from  party where accounttype=20)"

        mytable14 = Nothing
        mytable14 = New ADODB.Recordset
        mytable14.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        '...........................vouch
        tempstr = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "#) and pcode in (select party.pcode from  party where accounttype=20)"

        mytable15 = Nothing
        mytable15 = New ADODB.Recordset
        mytable15.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        tempstr = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "#) and pcode in (select party.pcode from  party where accounttype=20)"

        mytable16 = Nothing
        mytable16 = New ADODB.Recordset
        mytable16.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        '////////////////////////jrnl
        tempstr = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "#) and pcode in (select party.pcode from  party where accounttype=20)"

        mytable17 = Nothing
        mytable17 = New ADODB.Recordset
        ' The journal queries reuse the voucher column aliases. Each sits in its own recordset, so
        ' the names do not clash.
        mytable17.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        tempstr = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(iyf, "MM-dd-yyyy") _
                  & "# and #" & Format(enddt, "MM-dd-yyyy") _
                  & "#) and pcode in (select party.pcode from  party where accounttype=20)"

        mytable18 = Nothing
        mytable18 = New ADODB.Recordset
        mytable18.Open(tempstr, Mycnn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' An empty sum comes back as DBNull and is treated as 0. A non-empty sum is rounded to two
        ' decimals as text without thousands separators, so CDbl below can read it back in full.
        If IsDBNull(mytable.Fields("billtot").Value) = True Then
            ' The variable numbers do not follow query order. xtr is sale, xtr3 transfer-out, xtr4
            ' debit note, xtr2 purchase, xtr5 transfer-in and xtr6 credit note. xtr7 and xtr8 are
            ' money credit and debit, xtr9 and xtr10 voucher credit and debit, and xtr11 and xtr1
            ' journal credit and debit.
            xtr = 0
        Else
            xtr = Format(mytable.Fields("billtot").Value, "#########0.00")
        End If


        If IsDBNull(mytable1.Fields("billtot").Value) = True Then
            xtr3 = 0
        Else
            xtr3 = Format(mytable1.Fields("billtot").Value, "#########0.00")
        End If


        ' purchase

        If IsDBNull(mytable2.Fields("purtot").Value) = True Then
            xtr4 = 0
        Else
            xtr4 = Format(mytable2.Fields("purtot").Value, "#########0.00")
        End If

        If IsDBNull(mytable3.Fields("purtot").Value) = True Then
            xtr2 = 0
        Else
            xtr2 = Format(mytable3.Fields("purtot").Value, "#########0.00")
        End If

        '//////////////////receipt

        If IsDBNull(mytable4.Fields("purtot").Value) = True Then
            xtr5 = 0
        Else
            xtr5 = Format(mytable4.Fields("purtot").Value, "#########0.00")
        End If

        If IsDBNull(mytable19.Fields("purtot").Value) = True Then
            xtr6 = 0
        Else
            xtr6 = Format(mytable19.Fields("purtot").Value, "#########0.00")
        End If

        '///////////////money

        If IsDBNull(mytable13.Fields("mfromtot").Value) = True Then
            xtr7 = 0
        Else
            ' This pattern has one more leading # than the others. Integer digits beyond the
            ' placeholders are still printed, so the text comes out the same.
            xtr7 = Format(mytable13.Fields("mfromtot").Value, "##########0.00")
        End If

        If IsDBNull(mytable15.Fields("vfromtot").Value) = True Then
            xtr9 = 0
        Else
            xtr9 = Format(mytable15.Fields("vfromtot").Value, "#########0.00")
        End If

        If IsDBNull(mytable14.Fields("mtotot").Value) = True Then
            xtr8 = 0
        Else
            xtr8 = Format(mytable14.Fields("mtotot").Value, "#########0.00")
        End If

        If IsDBNull(mytable16.Fields("vtotot").Value) = True Then
            ' xtr10 held the party's account type from the start of the function. Both branches
            ' overwrite it, so from here on it is the voucher debit total.
            xtr10 = 0
        Else
            xtr10 = Format(mytable16.Fields("vtotot").Value, "#########0.00")
        End If

        If IsDBNull(mytable17.Fields("vfromtot").Value) = True Then
            xtr11 = 0
        Else
            xtr11 = Format(mytable17.Fields("vfromtot").Value, "#########0.00")
        End If


        If IsDBNull(mytable18.Fields("vtotot").Value) = True Then
            xtr1 = 0
        Else
            xtr1 = Format(mytable18.Fields("vtotot").Value, "#########0.00")
        End If

        ' Added: opening, purchase tax, transfer-in tax, credit-note tax, money credit, voucher
        ' debit and journal debit. Subtracted: sale tax, transfer-out tax, debit-note tax, money
        ' debit, voucher credit and journal credit. Example: opening 100, purchase tax 50, sale
        ' tax 80 and everything else 0 gives 100 + 50 - 80 = 70. CDbl reads the text in the
        ' culture that Format wrote it in.
        temp = (CDbl(op9) + CDbl(xtr2) +
                        CDbl(xtr5) + CDbl(xtr6) + CDbl(xtr7) +
                        CDbl(xtr10) + CDbl(xtr1)) - (CDbl(xtr) +
                                        CDbl(xtr3) + CDbl(xtr4) +
                                        CDbl(xtr8) + CDbl(xtr9) + CDbl(xtr11))


        ' This is the last of the three places that close the connection, covering the normal
        ' return.
        If Mycnn1.State = ADODB.ObjectStateEnum.adStateOpen Then
            Mycnn1.Close()
            Mycnn1 = Nothing
        End If
        ' Each term was rounded to two decimals, but their sum is returned as a Double with no
        ' further rounding.
        MR_ReturnBalanceTaxSumm_ORG = temp

    End Function

End Class
