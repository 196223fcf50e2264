' Computes one party's balance over a date range by running ADO queries and picking which
' documents count from the party's account type. For type 12 it adds purchase and transfer-in
' totals and subtracts debit notes, or, when no debit-note sum comes back, the purchases' other
' adjustments. For type 13 it subtracts sale, wholesale and transfer-out totals, adds credit
' notes, then adds debit amounts and subtracts credit amounts from five ledger detail tables.
' Document lines count only when their tax name belongs to a tax plan whose taxplanaccount is this
' party. The thread culture is switched to day/month/year before any query and restored on every
' exit, including errors.
Imports ADODB
Imports PmsRenreviaNet.PmsRenrevia
Imports PmsRenreviaNet.PmsRenrevia3
Imports PmsRenreviaNet.PmsRenrevia2
Imports PmsRenreviaNet.PmsRenrevia4
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Drawing.Text

Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Returns the balance as a Double for a party found by pcode = PC, or Nothing when no party
    ''' row matches. cdtt and cdtt2 bound every query inclusively through BETWEEN. An account type
    ''' other than 12 or 13 returns 0. The return type is Object, so callers receive either a boxed
    ''' Double or Nothing.
    ''' </summary>
    Public Function MR_ReturnSalePurchaseBalance_17122019(ByVal constring As String, ByRef PC As Integer, ByRef cdtt As Date, ByRef cdtt2 As Date)
        ' A connection or query that fails raises its error to the caller, with the culture set
        ' back, so no partial balance is returned in its place.
        On Error GoTo 0
        ' Untyped working strings that hold SQL fragments. An empty string marks a part that has
        ' no rows in range, and the combining code below tests for it.
        Dim ASONTOT, ASONTOT2, OTHERADJAMT, ASONTOTUNION, ASONTOTSALEPUR, MJOURNALSQL, FOOTERSQL
        Dim clsPmsErrorLog1 As New clsPmsErrorLog
        ' Despite its name, this is the open ADO Connection that every Recordset below uses. It is
        ' closed only on the normal and party-not-found paths.
        Dim connectionstring As New Connection
        connectionstring.Open(constring)
        Dim RSTTOTAL As New Recordset
        Dim RSTOTHERADJ As New Recordset
        Dim I As Integer
        Dim MRSTTRIAL As New Recordset
        Dim MRST1TRIAL As New Recordset
        Dim MRST0TRIAL As New Recordset
        Dim MRST7 As New Recordset
        Dim MRST6 As New Recordset
        Dim MRST2 As New Recordset
        Dim MRST1 As New Recordset
        Dim MRST As New Recordset
        Dim VFTYPE
        Dim VENNAM As String, sqlstr As String
        Dim FLAGCR As Boolean = False
        Dim INVDT As Date
        Dim ACTOT As Double = 0
        Dim WTOTCASH As Double = 0
        Dim MRST4 As New Recordset
        Dim MRST2TRIAL As New Recordset
        Dim MRST5 As New Recordset
        Dim RSTMTOTFROM As New Recordset
        Dim RSTMTOTTO As New Recordset
        Dim MRST3 As New Recordset
        Dim rst202 As New Recordset
        Dim RST201 As New Recordset
        Dim RST4 As New Recordset
        Dim RST6 As New Recordset
        ' This running total starts at 0. Each block adds or subtracts its sum, so the order of
        ' the blocks does not change the result.
        Dim TOTSALERCB As Double
        ' The caller's culture is kept here so every exit path can put it back.
        Dim savedCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        ' Dates are converted to text implicitly when they are spliced into SQL. Under this clone
        ' a date reads as dd/MM/yyyy, so the fixed Mid positions below pick out day, month and
        ' year. The "." decimal separator makes Format output readable by Val, which only accepts
        ' ".".
        Dim dmyCulture As System.Globalization.CultureInfo = CType(savedCulture.Clone(), System.Globalization.CultureInfo)
        dmyCulture.DateTimeFormat.DateSeparator = "/"
        dmyCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
        dmyCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture = dmyCulture
        ' The handler is armed only after savedCulture is set, so the handler always has a culture
        ' to restore.
        On Error GoTo BalanceErr
        If RST201.State = 1 Then RST201.Close()
        If rst202.State = 1 Then rst202.Close()
        sqlstr = "select * from parameter"
        RST201 = Nothing
        RST201 = New Recordset
        RST201.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
        ' PC is an Integer, so it is spliced in as plain digits. Every later query filters on the
        ' same code.
        sqlstr = "select * from party where pcode=" & PC
        rst202 = Nothing
        rst202 = New Recordset
        rst202.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
        ' The static cursor used for each open gives a real RecordCount, and the tests on
        ' RecordCount > 0 throughout rely on it.
        If rst202.RecordCount > 0 Then
            ' A party without a name is skipped here, as the name is not used.
            On Error Resume Next
            VENNAM = rst202.Fields("pname").Value
            On Error GoTo BalanceErr
            ' This read runs with the handler re-armed, so a failure here goes to BalanceErr
            ' rather than being skipped.
            VFTYPE = rst202.Fields("accounttype").Value
        Else
            If rst202.State = 1 Then rst202.Close()
            If RST201.State = 1 Then RST201.Close()
            If connectionstring.State = 1 Then connectionstring.Close()
            System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture
            ' Returns before any document query, so the caller gets Nothing rather than a zero
            ' balance.
            Return Nothing
        End If
        ' Only the header tables for the party's side are opened. Their row counts later decide
        ' which sum queries are built.
        If VFTYPE = 13 Then
            If MRST.State = 1 Then MRST.Close()
            MRST = Nothing
            MRST = New Recordset
            ' The # literals are built month-day-year. For example, cdtt 25/12/2019 gives
            ' Mid(4,2)="12", Mid(1,2)="25" and Mid(7,4)="2019", so the literal is #12-25-2019#.
            MRST.Open("select sale.* from  sale where invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# order by [invdate],autoinc", connectionstring, CursorTypeEnum.adOpenStatic)
            If MRST.RecordCount > 0 Then
                MRST.MoveFirst()
            End If
            If MRST1.State = 1 Then MRST1.Close()
            MRST1 = Nothing
            MRST1 = New Recordset
            MRST1.Open("select wholesale.* from  wholesale where invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# order by [invdate],[invno]", connectionstring, CursorTypeEnum.adOpenStatic)
            If MRST1.RecordCount > 0 Then
                MRST1.MoveFirst()
            End If
            If MRST2.State = 1 Then MRST2.Close()
            MRST2 = Nothing
            MRST2 = New Recordset
            ' Transfer-out and credit headers count only where postinginaccount is true, while
            ' sale and wholesale headers have no such filter.
            MRST2.Open("select transferout.* from  transferout where invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true Order by [invdate],val(invno)", connectionstring, CursorTypeEnum.adOpenStatic)
            If MRST2.RecordCount > 0 Then
                MRST2.MoveFirst()
            End If
            If MRST3.State = 1 Then MRST3.Close()
            MRST3 = Nothing
            MRST3 = New Recordset
            MRST3.Open("select credit.* from  credit where creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", connectionstring, CursorTypeEnum.adOpenStatic)
            If MRST3.RecordCount > 0 Then
                MRST3.MoveFirst()
            End If
        ElseIf VFTYPE = 12 Then
            If MRST5.State = 1 Then MRST5.Close()
            MRST5 = Nothing
            MRST5 = New Recordset
            ' Purchase headers are filtered on sdate alone, while transfer-in and debit headers
            ' also need postinginaccount = true.
            MRST5.Open("select purchase.* from  purchase where sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# order by [sdate]", connectionstring, CursorTypeEnum.adOpenStatic)
            If MRST5.RecordCount > 0 Then
                MRST5.MoveFirst()
            End If
            If MRST6.State = 1 Then MRST6.Close()
            MRST6 = Nothing
            MRST6 = New Recordset
            MRST6.Open("select transferin.* from  transferin where sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true order by [sdate],val(sno)", connectionstring, CursorTypeEnum.adOpenStatic)
            If MRST6.RecordCount > 0 Then
                MRST6.MoveFirst()
            End If
            If MRST7.State = 1 Then MRST7.Close()
            MRST7 = Nothing
            MRST7 = New Recordset
            MRST7.Open("select debit.* from  debit where creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", connectionstring, CursorTypeEnum.adOpenStatic)
            If MRST7.RecordCount > 0 Then
                MRST7.MoveFirst()
            End If
        End If
        ' These ledger queries run for every account type. Only the type 13 branch sums ledger
        ' amounts, and it does so with separate queries.
        sqlstr = "select moneydetail.* from  moneydetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC)) & " order by [mdate],val(mno)"
        MRST4 = Nothing
        MRST4 = New Recordset
        MRST4.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
        If MRST4.RecordCount > 0 Then
            MRST4.MoveFirst()
        End If
        ' Selects every line of each voucher that has at least one line for this party and whose
        ' voucher header date is in range, so the other side's lines come along too.
        sqlstr = "select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "#) order by [mdate],val(mno)"
        MRST2TRIAL = Nothing
        MRST2TRIAL = New Recordset
        MRST2TRIAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
        If MRST2TRIAL.RecordCount > 0 Then
            MRST2TRIAL.MoveFirst()
        End If
        sqlstr = "select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "#) order by [mdate],val(mno)"
        MRST0TRIAL = Nothing
        MRST0TRIAL = New Recordset
        MRST0TRIAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
        If MRST0TRIAL.RecordCount > 0 Then
            MRST0TRIAL.MoveFirst()
        End If
        MRST1TRIAL = Nothing
        MRST1TRIAL = New Recordset
        ' Unlike the voucher, journal and mjournal queries, the footer subquery applies both pcode
        ' and mdate to footerdetail itself, with no header table.
        MRST1TRIAL.Open("select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Str(PC)) & " and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "#) order by [mdate],val(mno)", connectionstring, CursorTypeEnum.adOpenStatic)
        If MRST1TRIAL.RecordCount > 0 Then
            MRST1TRIAL.MoveFirst()
        End If
        MRSTTRIAL = Nothing
        MRSTTRIAL = New Recordset
        MRSTTRIAL.Open("select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "#) order by [mdate],val(mno)", connectionstring, CursorTypeEnum.adOpenStatic)
        If MRSTTRIAL.RecordCount > 0 Then
            MRSTTRIAL.MoveFirst()
        End If
        INVDT = cdtt
        I = 0
        ' Purchase-side accounts: purchases and transfers-in raise the total and debit notes lower
        ' it.
        If VFTYPE = 12 Then
            ASONTOT = ""
            ASONTOT2 = ""
            ' The sum query is built only when purchase headers exist in range. The taxper filter
            ' can still leave it with no matching lines, which is why the result is checked for
            ' DBNull.
            If MRST5.State = 1 Then
                If MRST5.RecordCount > 0 Then
                    ASONTOT = "select sum(purchasedetail.total+purchasedetail.excisecstamt+purchasedetail.kotamount-purchasedetail.discountamount) as TSale from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join product on purchasedetail.pno1=product.pno1  where purchase.sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                End If
            End If
            If MRST6.State = 1 Then
                If MRST6.RecordCount > 0 Then
                    ' Same line formula as the purchase sum. The alias TSale is shared so the two
                    ' selects can be combined with UNION ALL.
                    ASONTOT2 = "select sum(transferindetail.total+transferindetail.excisecstamt+transferindetail.kotamount-transferindetail.discountamount) as TSale from (transferin left join transferindetail on transferin.sno=transferindetail.sno) left join product on transferindetail.pno1=product.pno1 where Transferin.sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                End If
            End If
            If RSTTOTAL.State = 1 Then RSTTOTAL.Close()
            RSTTOTAL = Nothing
            RSTTOTAL = New Recordset
            If ASONTOT <> "" And ASONTOT2 <> "" Then
                ' UNION ALL keeps equal rows. If the purchase sum and transfer-in sum were both
                ' 500, a plain UNION would drop one row and give 500 instead of 1000.
                sqlstr = "select sum(TSale) as TSale2 from (" & ASONTOT & Chr(13) & " UNION ALL " & Chr(13) & ASONTOT2 & ") "
                RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                If IsDBNull(RSTTOTAL.Fields("tsale2").Value) = False Then
                    ' Each sum is rounded to two decimals through text. For example, 1234.567
                    ' formats as "1234.57", and Val reads that back as 1234.57.
                    TOTSALERCB = TOTSALERCB + Val(Format(RSTTOTAL.Fields("tsale2").Value, "#########0.00"))
                End If
            ElseIf ASONTOT <> "" Then
                sqlstr = ASONTOT
                RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                If IsDBNull(RSTTOTAL.Fields("tsale").Value) = False Then
                    TOTSALERCB = TOTSALERCB + Val(Format(RSTTOTAL.Fields("tsale").Value, "#########0.00"))
                End If
            ElseIf ASONTOT2 <> "" Then
                sqlstr = ASONTOT2
                RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                If IsDBNull(RSTTOTAL.Fields("tsale").Value) = False Then
                    TOTSALERCB = TOTSALERCB + Val(Format(RSTTOTAL.Fields("tsale").Value, "#########0.00"))
                End If
            End If
            If MRST5.State = 1 Then MRST5.Close()
            If MRST6.State = 1 Then MRST6.Close()
            If RSTTOTAL.State = 1 Then RSTTOTAL.Close()
            RSTTOTAL = Nothing
            RSTTOTAL = New Recordset
            ' FLAGCR records whether a debit-note sum was actually applied. It decides whether
            ' other adjustments are used below.
            FLAGCR = False
            If MRST7.State = 1 Then
                If MRST7.RecordCount > 0 Then
                    ' Debit lines match on taxtype, whereas purchase lines match on taxper. The
                    ' amount subtracted is amount minus discount, rounded as above.
                    sqlstr = "Select sum(debitdetail.amount-debitdetail.discount) as TSale from (debit left join debitdetail on debit.creditno=debitdetail.creditno) LEFT join product on debitdetail.pno1=product.pno1 where debit.creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true and taxtype in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                    RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                    If IsDBNull(RSTTOTAL.Fields("tsale").Value) = False Then
                        TOTSALERCB = TOTSALERCB - Val(Format(RSTTOTAL.Fields("tsale").Value, "#########0.00"))
                        FLAGCR = True
                    End If
                End If
            End If
            ' Other adjustments are applied only when no debit-note sum was subtracted, so the two
            ' never reduce the total in the same call.
            If FLAGCR = False Then
                If RSTOTHERADJ.State = 1 Then RSTOTHERADJ.Close()
                RSTOTHERADJ = Nothing
                RSTOTHERADJ = New Recordset
                ' DISTINCT over purchase.sno and otheradj counts each purchase's header adjustment
                ' once, even though the join repeats it for every detail line. A purchase with
                ' three lines and otheradj 20 contributes 20, not 60.
                sqlstr = "Select sum(balnc) as puractot from (select distinct purchase.sno,(purchase.otheradj) as balnc from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "#  and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ")) "
                RSTOTHERADJ.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                If IsDBNull(RSTOTHERADJ.Fields("puractot").Value) = False Then
                    ' Both branches subtract the magnitude, so the sign of the sum does not
                    ' matter. A sum of -50 or +50 lowers the total by 50. OTHERADJAMT is a string and
                    ' is converted to a number in the subtraction.
                    If RSTOTHERADJ.Fields("puractot").Value > 0 Then
                        OTHERADJAMT = Format(RSTOTHERADJ.Fields("puractot").Value, "#########0.00")
                        TOTSALERCB = TOTSALERCB - OTHERADJAMT
                    Else
                        OTHERADJAMT = Format(RSTOTHERADJ.Fields("puractot").Value * (-1), "#########0.00")
                        TOTSALERCB = TOTSALERCB - OTHERADJAMT
                    End If
                End If
            End If
            If MRST7.State = 1 Then MRST7.Close()
            If RSTTOTAL.State = 1 Then RSTTOTAL.Close()
        ElseIf VFTYPE = 13 Then
            ' Sale-side accounts: sales, wholesale and transfers-out lower the total, credit notes
            ' raise it, then ledger debits and credits are applied.
            ASONTOTUNION = ""
            ASONTOT = ""
            ASONTOT2 = ""
            ASONTOTSALEPUR = ""
            If MRST.State = 1 Then
                If MRST.RecordCount > 0 Then
                    ASONTOT = "Select sum(Saledetail.amount - Saledetail.discount) as TSale from sale left join Saledetail on sale.invno=saledetail.invno  where sale.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount =" & LTrim(Str(PC)) & ")"
                End If
            End If

            If MRST1.State = 1 Then
                If MRST1.RecordCount > 0 Then
                    ASONTOT2 = "Select sum(wholesaledetail.amount - wholesaledetail.discount) as TSale from wholesale left join wholesaledetail on wholesale.invno=wholesaledetail.invno  where wholesale.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount =" & LTrim(Str(PC)) & ")"
                End If
            End If
            If MRST2.State = 1 Then
                If MRST2.RecordCount > 0 Then
                    ASONTOTSALEPUR = "Select sum(transferoutdetail.amount - transferoutdetail.discount) as TSale from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount =" & LTrim(Str(PC)) & ")"
                End If
            End If
            If RSTTOTAL.State = 1 Then RSTTOTAL.Close()
            RSTTOTAL = Nothing
            RSTTOTAL = New Recordset
            ' Sale and wholesale fragments are merged first, then joined with transfer-out, so any
            ' non-empty subset of the three still becomes a single query.
            If ASONTOT <> "" And ASONTOT2 <> "" Then
                ASONTOTUNION = ASONTOT & Chr(13) & " UNION ALL " & Chr(13) & ASONTOT2
            ElseIf ASONTOT <> "" Then
                ASONTOTUNION = ASONTOT
            ElseIf ASONTOT2 <> "" Then
                ASONTOTUNION = ASONTOT2
            End If
            If ASONTOTUNION <> "" And ASONTOTSALEPUR <> "" Then
                ' Every branch reads the outer alias TSale2, even when only one fragment exists,
                ' because each is wrapped in the same outer SUM.
                sqlstr = "select sum(TSale) as TSale2 from (" & ASONTOTUNION & Chr(13) & " UNION ALL " & Chr(13) & ASONTOTSALEPUR & ")"
                RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                If IsDBNull(RSTTOTAL.Fields("tsale2").Value) = False Then
                    TOTSALERCB = TOTSALERCB - Val(Format(RSTTOTAL.Fields("tsale2").Value, "#########0.00"))
                End If
            ElseIf ASONTOTUNION <> "" Then
                sqlstr = "select sum(TSale) as TSale2 from (" & ASONTOTUNION & ")"
                RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                If IsDBNull(RSTTOTAL.Fields("tsale2").Value) = False Then
                    TOTSALERCB = TOTSALERCB - Val(Format(RSTTOTAL.Fields("tsale2").Value, "#########0.00"))
                End If
            ElseIf ASONTOTSALEPUR <> "" Then
                sqlstr = "select sum(TSale) as TSale2 from (" & ASONTOTSALEPUR & ")"
                RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                If IsDBNull(RSTTOTAL.Fields("tsale2").Value) = False Then
                    TOTSALERCB = TOTSALERCB - Val(Format(RSTTOTAL.Fields("tsale2").Value, "#########0.00"))
                End If
            End If

            If MRST.State = 1 Then MRST.Close()
            If MRST1.State = 1 Then MRST1.Close()
            If MRST2.State = 1 Then MRST2.Close()
            If RSTTOTAL.State = 1 Then RSTTOTAL.Close()
            RSTTOTAL = Nothing
            RSTTOTAL = New Recordset
            ' Credit-note lines match on taxtype and must be posted. Their rounded sum is added
            ' back after the sales were subtracted.
            If MRST3.State = 1 Then
                If MRST3.RecordCount > 0 Then
                    sqlstr = "Select sum(creditdetail.amount-creditdetail.discount) as TSale from credit left join creditdetail on credit.creditno=creditdetail.creditno where credit.creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and postinginaccount = true and taxtype in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                    RSTTOTAL.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
                    If IsDBNull(RSTTOTAL.Fields("tsale").Value) = False Then
                        TOTSALERCB = TOTSALERCB + Val(Format(RSTTOTAL.Fields("tsale").Value, "#########0.00"))
                    End If
                End If
            End If
            If MRST3.State = 1 Then MRST3.Close()
            If RSTTOTAL.State = 1 Then RSTTOTAL.Close()
            ' These ledger sums need no header row count. Each filters its detail table directly
            ' on pcode and mdate.
            ASONTOT = "select sum(moneydetail.cramount) as mtotfrom from  moneydetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            ASONTOT2 = "select sum(voucherdetail.cramount) as mtotfrom from  voucherdetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            ASONTOTSALEPUR = "select sum(journaldetail.cramount) as mtotfrom from  journaldetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            MJOURNALSQL = "select sum(mjournaldetail.cramount) as mtotfrom from  mjournaldetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            FOOTERSQL = "select sum(footerdetail.cramount) as mtotfrom from  footerdetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            ' The outer SUM ignores a NULL inner sum, so a table with no matching rows adds
            ' nothing. mtotfrom2 is NULL only when all five inner sums are NULL.
            sqlstr = "select sum(mtotfrom) as mtotfrom2 from(" & ASONTOT & " union all " & ASONTOT2 & " union all " & ASONTOTSALEPUR & " union all " & MJOURNALSQL & " union all " & FOOTERSQL & ")"
            If RSTMTOTFROM.State = 1 Then RSTMTOTFROM.Close()
            RSTMTOTFROM = Nothing
            RSTMTOTFROM = New Recordset
            RSTMTOTFROM.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
            ASONTOT = "select sum(moneydetail.dramount) as mtotto from  moneydetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            ASONTOT2 = "select sum(voucherdetail.dramount) as mtotto from  voucherdetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            ASONTOTSALEPUR = "select sum(journaldetail.dramount) as mtotto from  journaldetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            MJOURNALSQL = "select sum(mjournaldetail.dramount) as mtotto from  mjournaldetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            FOOTERSQL = "select sum(footerdetail.dramount) as mtotto from  footerdetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid$(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid$(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC))
            sqlstr = "select sum(mtotto) as mtotto2 from(" & ASONTOT & " union all " & ASONTOT2 & " union all " & ASONTOTSALEPUR & " union all " & MJOURNALSQL & " union all " & FOOTERSQL & ")"
            If RSTMTOTTO.State = 1 Then RSTMTOTTO.Close()
            RSTMTOTTO = Nothing
            RSTMTOTTO = New Recordset
            RSTMTOTTO.Open(sqlstr, connectionstring, CursorTypeEnum.adOpenStatic)
            ' Ledger sums are applied as returned, without the Format and Val rounding used for
            ' document sums. Debits raise the total and credits lower it: debits of 300 and
            ' credits of 120 change it by +180.
            If RSTMTOTTO.State = 1 Then
                If IsDBNull(RSTMTOTTO.Fields("mtotto2").Value) = False Then
                    TOTSALERCB = TOTSALERCB + RSTMTOTTO.Fields("mtotto2").Value
                End If
            End If
            If RSTMTOTFROM.State = 1 Then
                If IsDBNull(RSTMTOTFROM.Fields("mtotfrom2").Value) = False Then
                    TOTSALERCB = TOTSALERCB - RSTMTOTFROM.Fields("mtotfrom2").Value
                End If
            End If
            If RSTMTOTFROM.State = 1 Then RSTMTOTFROM.Close()
            If RSTMTOTTO.State = 1 Then RSTMTOTTO.Close()
        End If

        ' Each close is guarded by State, so recordsets never opened on this path, or already
        ' closed in a branch, are skipped without error.
        If MRST4.State = 1 Then MRST4.Close()
        If MRST2TRIAL.State = 1 Then MRST2TRIAL.Close()
        If MRST0TRIAL.State = 1 Then MRST0TRIAL.Close()
        If MRST1TRIAL.State = 1 Then MRST1TRIAL.Close()
        If MRSTTRIAL.State = 1 Then MRSTTRIAL.Close()
        If MRST4.State = 1 Then MRST4.Close()
        If MRST2TRIAL.State = 1 Then MRST2TRIAL.Close()
        If MRST5.State = 1 Then MRST5.Close()
        If MRST3.State = 1 Then MRST3.Close()
        If MRST6.State = 1 Then MRST6.Close()
        If RSTTOTAL.State = 1 Then RSTTOTAL.Close()
        If MRST7.State = 1 Then MRST7.Close()
        If MRST1.State = 1 Then MRST1.Close()
        If MRST2.State = 1 Then MRST2.Close()
        If rst202.State = 1 Then rst202.Close()
        If RST201.State = 1 Then RST201.Close()
        ' The connection is closed only on this normal path and the party-not-found path.
        If connectionstring.State = 1 Then
            connectionstring.Close()
            connectionstring = Nothing
        End If
        ' The culture is restored before returning so the caller's formatting is unchanged.
        System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture
        Return TOTSALERCB
BalanceErr:
        ' The exception is taken from Err first. On Error GoTo 0 then disarms the handler, so the
        ' Throw leaves the function instead of jumping back to this label.
        Dim ex As Exception = Err.GetException()
        On Error GoTo 0
        ' The culture is restored before rethrowing, so a failed query does not leave the thread
        ' in dd/MM/yyyy.
        System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture
        Throw ex
    End Function
End Class
