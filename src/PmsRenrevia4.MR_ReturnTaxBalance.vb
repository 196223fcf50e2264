' Computes one account's tax ledger balance over a date range and returns it as a string with two
' decimals. It first finds the account's party row and the company's year start, either from
' recordsets the caller passes in or by querying. If the year starts after the end date, it
' returns only the opening balance. Otherwise it walks the purchase, transfer-in, sale,
' transfer-out, credit-note and debit-note lines whose tax name taxplan maps to the account,
' passes each line to TaxCal, and adds the money, voucher, journal and mjournal amounts posted to
' the account. Every query shares one connection opened from Constring, and that connection is
' closed before each of the three returns.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' acc is both the party code whose ledger rows are summed and the taxplan account that decides
    ''' which tax names count. cdtt and cdtt2 bound the period, and between includes both ends. The
    ''' optional recordsets let a caller reuse already loaded party and company tables instead of
    ''' querying them again. The result is the balance as a string, or Nothing when acc has no party
    ''' row.
    ''' </summary>
    Function MR_ReturnTaxBalance(ByVal acc As Integer, ByVal Constring As String, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A connection or query that cannot open raises to the caller. A missing company row, a
        ' NULL opening or a NULL field of a bill line is skipped.
        On Error GoTo 0
        Dim saletax, opbal, s, mtax, mtaxable, linetax, sgtot, sr, dgtot As Object
        Dim mjcramount, jcramount, jdramount, mjdramount As Object
        Dim conn As New ADODB.Connection
        ' The connection opens before any lookup. Each query below, including the party and
        ' company fallbacks, reads through it.
        conn.Open(Constring)
        Dim YearFrom, yearto As Date
        Dim qhistory, qp As New ADODB.Recordset
        Dim loop1 As Integer = 0
        Dim mtaxamt, moneyamo, cashamo, currentbalance As Double
        Dim taxtype As String
        Dim q2 As New ADODB.Recordset
        Dim qm As New ADODB.Recordset
        Dim qv As New ADODB.Recordset
        Dim q As New ADODB.Recordset
        Dim qjo As New ADODB.Recordset
        Dim qj As New ADODB.Recordset
        Dim qmjo As New ADODB.Recordset
        Dim qmj As New ADODB.Recordset
        Dim qtax As New ADODB.Recordset
        Dim qp2 As New ADODB.Recordset
        Dim qcompany2 As New ADODB.Recordset
        Dim qs As New ADODB.Recordset
        mtaxamt = 0.0
        moneyamo = 0.0
        cashamo = 0.0
        currentbalance = 0.0
        saletax = 0
        opbal = 0
        If IsNothing(xMytablep333) = False Then
            qp2 = Nothing
            qp2 = New ADODB.Recordset
            ' A clone has its own cursor and filter, so filtering it leaves the caller's recordset
            ' unchanged.
            qp2 = xMytablep333.Clone
            ' acc is numeric, so the filter compares pcode to a bare number with no quotes.
            qp2.Filter = "pcode =" & acc & ""
        Else
            s = "select * from party where pcode=" & acc & " order by pname"
            qp2 = Nothing
            qp2 = New ADODB.Recordset
            qp2.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If

        If IsNothing(xMytablec11000) = False Then
            qcompany2 = Nothing
            qcompany2 = New ADODB.Recordset
            ' The company clone is not filtered, so yearfrom is read from whichever row the clone
            ' starts on.
            qcompany2 = xMytablec11000.Clone
        Else
            s = "select * from company"
            qcompany2 = Nothing
            qcompany2 = New ADODB.Recordset
            qcompany2.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        ' With a filtered clone, RecordCount counts only the rows that pass the filter. The
        ' function exits here without assigning its result, so the caller gets Nothing rather than
        ' a zero balance.
        If qp2.RecordCount <= 0 Then
            conn.Close()
            Exit Function
        End If

        ' The end of the period always comes from cdtt2.
        yearto = cdtt2
        On Error Resume Next
        ' If the company read fails, YearFrom keeps its default date. That date is earlier than
        ' any real cdtt2, so the code goes on to the full calculation.
        YearFrom = qcompany2.Fields("yearfrom").Value
        opbal = qp2.Fields("dropening").Value - qp2.Fields("cropening").Value
        On Error GoTo 0

        ' The company year start is used only for this test. When the books begin after the
        ' requested end date, no transactions can fall in range, so the opening balance alone is
        ' returned.
        If (YearFrom > cdtt2) Then
            currentbalance = opbal
            If conn.State = ConnectionState.Open Then
                conn.Close()

                conn = Nothing
            End If

            MR_ReturnTaxBalance = VB.Strings.Format((currentbalance), "#########0.00")
            Exit Function

        Else
            ' From here on, the period start is cdtt, not the company year start.
            YearFrom = cdtt
        End If

            mtax = 0
            mtaxable = 0
            linetax = 0
            '-------------------------------------------------------------------------------------------------------------------

qstk:
            ' Each date literal is written #mm-dd-yyyy#, whatever the machine's short date
            ' layout. Only lines whose taxper is a tax name mapped to this account in taxplan are
            ' counted.
            s = "select purchasedetail.* from  purchasedetail where sno in (select purchase.sno from  purchase where sdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
             & "#) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            qp = Nothing
            qp = New ADODB.Recordset
            qp.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Resume Next stays in force for the whole loop, so a field that cannot be read or
            ' converted does not stop the summing.
            On Error Resume Next
            Dim mrp As Object
            Dim mrpamount, taxrateas As Double
            While qp.EOF = False
                taxtype = (qp.Fields("taxper").Value)
                mrp = 0
                mrp = qp.Fields("orgmrp").Value
                ' orgmrp is preferred; mrp is used only when orgmrp is 0.
                If mrp <> 0 Then
                    mrpamount = mrp
                Else
                    mrpamount = qp.Fields("mrp").Value
                End If
                ' Purchase lines pass purchaserate, billed and free quantities, discount percent,
                ' the tax name, and excise plus cstsuffered as a combined extra amount. The
                ' trailing arguments are fixed at 0 and an empty string.
                linetax = TaxCal(qp.Fields("purchaserate").Value, mrpamount, qp.Fields("qtybilled").Value, qp.Fields("qtyfree").Value, qp.Fields("discountper").Value, taxtype, qp.Fields("excise").Value + qp.Fields("cstsuffered").Value, acc, 0, 0, 0, 0, 0, "")
                ' Val turns TaxCal's result into a number. Purchase tax accumulates in mtax, which
                ' raises the final balance.
                mtax = mtax + Val(linetax)

                qp.MoveNext()
            End While

        '-------------------------------------------------------------------
        linetax = 0
ptirawak:
        ' Only transfers-in flagged postinginaccount are read. Their tax goes into the same mtax
        ' total as purchases, so both raise the balance alike.
        s = "select transferindetail.* from  transferindetail where sno in (select transferin.sno from  transferin where sdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
         & "# and postinginaccount=true ) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        qp = Nothing
        qp = New ADODB.Recordset
        ' Errors are switched back on just for the Open, so a bad query raises to the caller.
        ' Per-row errors are tolerated again from the next statement.
        On Error GoTo 0
        qp.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        While qp.EOF = False
            taxtype = (qp.Fields("taxper").Value)
            mrp = 0
            mrp = qp.Fields("orgmrp").Value
            If mrp <> 0 Then
                mrpamount = mrp
            Else
                mrpamount = qp.Fields("mrp").Value
            End If
            linetax = TaxCal(qp.Fields("purchaserate").Value, mrpamount, qp.Fields("qtybilled").Value, qp.Fields("qtyfree").Value, qp.Fields("discountper").Value, taxtype, qp.Fields("excise").Value + qp.Fields("cstsuffered").Value, acc, 0, 0, 0, 0, 0, "")
            mtax = mtax + Val(linetax)
            qp.MoveNext()
        End While

        '-------------------------------------------------------------------
        mtaxable = 0
        linetax = 0
ptstawak:
        ' Sales have no postinginaccount condition, unlike transfers. Their tax goes into saletax,
        ' which is subtracted in the final balance.
        s = "select saledetail.* from  saledetail where invno in (select sale.invno from  sale where invdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
         & "# ) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        qs = Nothing
        qs = New ADODB.Recordset
        On Error GoTo 0
        qs.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        While qs.EOF = False
            mrp = 0
            mrp = qs.Fields("orgmrp").Value
            If mrp <> 0 Then
                mrpamount = mrp
            Else
                mrpamount = qs.Fields("mrp").Value
            End If
            ' taxrateas is never assigned, so this Double passes 0 in the slot that purchases fill
            ' with excise plus cstsuffered. Sales also pass disfornet plus discountrs and orgrate,
            ' which purchases leave at 0.
            linetax = TaxCal(qs.Fields("rate").Value, mrpamount, qs.Fields("quantity").Value, qs.Fields("freequantity").Value, qs.Fields("discountper").Value, qs.Fields("taxper").Value, taxrateas, acc, 0, (qs.Fields("disfornet").Value + qs.Fields("discountrs").Value), qs.Fields("orgrate").Value, 0, 0, "")
            saletax = saletax + Val(linetax)
            qs.MoveNext()
        End While

        '-------------------------------------------------
        linetax = 0

        ' Outward transfers with postinginaccount set are subtracted together with sales, through
        ' saletax.
        s = "select transferoutdetail.* from  transferoutdetail where invno in (select transferout.invno from  transferout where invdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
         & "# and postinginaccount=true) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        qs = Nothing
        qs = New ADODB.Recordset
        On Error GoTo 0
        qs.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next

        While qs.EOF = False
            mrp = 0
            mrp = qs.Fields("orgmrp").Value
            If mrp <> 0 Then
                mrpamount = mrp
            Else
                mrpamount = qs.Fields("mrp").Value
            End If
            linetax = TaxCal(qs.Fields("rate").Value, mrpamount, qs.Fields("quantity").Value, qs.Fields("freequantity").Value, qs.Fields("discountper").Value, (qs.Fields("taxper").Value), taxrateas, acc, 0, (qs.Fields("disfornet").Value + qs.Fields("discountrs").Value), qs.Fields("orgrate").Value, 0, 0, "")
            saletax = saletax + Val(linetax)
            qs.MoveNext()
        End While


        '-----------------------SALES RETURN
        sgtot = 0
        sr = 0

        ' Credit notes filter on a taxtype column, not taxper, and count only notes flagged
        ' postinginaccount.
        s = "select creditdetail.*  from  creditdetail where creditno in (select credit.creditno  from  credit where creditdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
            & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        qs = Nothing
        qs = New ADODB.Recordset
        On Error GoTo 0
        qs.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        Dim scheme As Object
        Dim reportrate As Double
        Dim schemebilled, schemefree, lineamt As Double
        Dim pluspos, schemelen, schemetotal As Object
        While qs.EOF = False
            ' Statuses F, B and E tax a per-unit rate derived from rate1 and any scheme. Status P
            ' taxes rate2 minus rate1. Any other status taxes a rate of 0.
            If qs.Fields("status").Value = "F" Or qs.Fields("status").Value = "B" Or qs.Fields("status").Value = "E" Then
                scheme = qs.Fields("scheme").Value
                If scheme = "" Then
                    lineamt = qs.Fields("rate1").Value * qs.Fields("quantity").Value
                Else
                    ' A scheme "a+b" charges a units in every a+b. For example, scheme "10+2" with
                    ' rate1 12 and quantity 6 gives lineamt = 10*12/12*6 = 60, so reportrate = 60/6
                    ' = 10.
                    pluspos = InStr(scheme, "+")
                    ' Mid starting just after the plus sign with the trimmed full length as count
                    ' takes everything to the end of the text, so the free part may have any
                    ' number of digits.
                    schemelen = Len(LTrim(RTrim(scheme)))
                    schemebilled = VB.Strings.Format(VB.Val(Mid(scheme, 1, pluspos - 1)), "########0.00")
                    schemefree = VB.Strings.Format(VB.Val(Mid(scheme, pluspos + 1, schemelen)), "#######0.00")
                    schemetotal = schemebilled + schemefree

                    ' A scheme whose parts add to 0 gives a line amount of 0 rather than dividing
                    ' by zero.
                    If schemetotal <> 0 Then
                        lineamt = (((schemebilled) * (qs.Fields("rate1").Value)) / schemetotal) * (qs.Fields("quantity").Value)
                    Else
                        lineamt = 0
                    End If

                End If
                ' Dividing the line amount back by quantity gives a per-unit rate. With no scheme
                ' this is just rate1.
                reportrate = ((lineamt) / qs.Fields("quantity").Value)

            Else
                reportrate = 0
                If qs.Fields("status").Value = "P" Then
                    ' For status P only the rate difference is taxed. For example, rate2 15 and
                    ' rate1 12 gives a reportrate of 3.
                    reportrate = qs.Fields("rate2").Value - qs.Fields("rate1").Value
                End If

            End If


            mrp = 0
            mrp = qs.Fields("orgmrp").Value
            If mrp <> 0 Then
                mrpamount = mrp
            Else
                mrpamount = qs.Fields("mrp").Value
            End If
            sr = 0
            ' Credit lines pass 0 for the extra amount and use quantityfree as the free quantity.
            sr = TaxCal(reportrate, mrpamount, qs.Fields("quantity").Value, qs.Fields("quantityfree").Value, qs.Fields("discountper").Value, qs.Fields("taxtype").Value, 0, acc, 0, 0, 0, 0, 0, "")
            If sr <> 0 Then
                ' Each nonzero line tax is rounded to two decimals before it is added. sgtot later
                ' raises the balance.
                sgtot = sgtot + VB.Strings.Format(sr, "#########0.00")
            End If
            qs.MoveNext()
        End While
        '-----------------------------------------------------
        dgtot = 0
        sr = 0

        ' Debit notes are read the same way as credit notes, but their tax total dgtot is
        ' subtracted from the balance.
        s = "select debitdetail.*  from  debitdetail where creditno in (select debit.creditno  from  debit where creditdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
        & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        qs = Nothing
        qs = New ADODB.Recordset
        On Error GoTo 0
        qs.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        loop1 = 0
        While qs.EOF = False
            If qs.Fields("status").Value = "F" Or qs.Fields("status").Value = "B" Or qs.Fields("status").Value = "E" Then
                scheme = qs.Fields("scheme").Value
                If scheme = "" Then
                    lineamt = qs.Fields("rate1").Value * qs.Fields("quantity").Value
                Else
                    pluspos = InStr(scheme, "+")
                    schemelen = Len(LTrim(RTrim(scheme)))
                    ' Here the scheme parts are taken with Val directly. The credit-note loop
                    ' instead rounds them to two decimals through Format.
                    schemebilled = Val(Mid(scheme, 1, pluspos - 1))
                    schemefree = Val(Mid(scheme, pluspos + 1, schemelen))
                    schemetotal = schemebilled + schemefree
                    If schemetotal <> 0 Then
                        lineamt = (((schemebilled) * (qs.Fields("rate1").Value)) / schemetotal) * (qs.Fields("quantity").Value)
                    Else
                        lineamt = 0
                    End If


                End If
                reportrate = ((lineamt) / qs.Fields("quantity").Value)
            Else
                reportrate = 0
                If qs.Fields("status").Value = "P" Then
                    reportrate = qs.Fields("rate2").Value - qs.Fields("rate1").Value
                End If

            End If

            mrp = 0
            mrp = qs.Fields("orgmrp").Value
            If mrp <> 0 Then
                mrpamount = mrp
            Else
                mrpamount = qs.Fields("mrp").Value
            End If
            sr = TaxCal(reportrate, mrpamount, qs.Fields("quantity").Value, qs.Fields("quantityfree").Value, qs.Fields("discountper").Value, qs.Fields("taxtype").Value, 0, acc, 0, 0, 0, 0, 0, "")
            If sr <> 0 Then
                ' As with credit notes, only nonzero line taxes are added, each rounded to two
                ' decimals.
                dgtot = dgtot + VB.Strings.Format(sr, "#########0.00")
            End If
            qs.MoveNext()
        End While
        '------------------------------------------------------------

        '----------------REST---------------------------------------
        Dim MONEY_MONEYDETAIL_STRING, VOUCHER_VOUCHERDETAIL_STRING, JOURNAL_JOURNALDETAIL_STRING As Object
        ' These three stay 0, so their terms in the final sum add nothing.
        MONEY_MONEYDETAIL_STRING = 0
        VOUCHER_VOUCHERDETAIL_STRING = 0
        JOURNAL_JOURNALDETAIL_STRING = 0
        Dim money_cr_string, voucher_cr_string, money_dr_string, voucher_dr_string, journal_cr_string, journal_dr_string, mjournal_cr_string, mjournal_dr_string As Object
        ' From here to the end, any error raises to the caller.
        On Error GoTo 0
        ' Unlike the tax queries, which choose lines by the tax names mapped to acc in taxplan,
        ' the ledger sums choose detail rows whose own pcode equals acc.
        s = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
           & "#) and pcode = " & LTrim(Str(acc)) & ""
        q2 = Nothing
        q2 = New ADODB.Recordset
        q2.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ''
        s = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
            & "#) and pcode = " & LTrim(Str(acc)) & ""
        qm = Nothing
        qm = New ADODB.Recordset
        qm.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ''
        s = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
           & "#) and pcode = " & LTrim(Str(acc)) & ""
        qv = Nothing
        qv = New ADODB.Recordset
        qv.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ''
        s = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
            & "#) and pcode = " & LTrim(Str(acc)) & ""
        q = Nothing
        q = New ADODB.Recordset
        q.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' The journal and mjournal sums reuse the vfromtot and vtotot aliases. They never clash
        ' because each query has its own recordset.
        s = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
           & "#) and pcode = " & LTrim(Str(acc)) & ""
        qjo = Nothing
        qjo = New ADODB.Recordset
        qjo.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ''
        s = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
            & "#) and pcode = " & LTrim(Str(acc)) & ""
        qj = Nothing
        qj = New ADODB.Recordset
        qj.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ''
        s = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
           & "#) and pcode = " & LTrim(Str(acc)) & ""
        qmjo = Nothing
        qmjo = New ADODB.Recordset
        qmjo.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ''
        s = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & VB.Strings.Format(YearFrom, "MM-dd-yyyy") & "# and #" & VB.Strings.Format(yearto, "MM-dd-yyyy") _
            & "#) and pcode = " & LTrim(Str(acc)) & ""
        qmj = Nothing
        qmj = New ADODB.Recordset
        qmj.Open((s), conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' SUM over no matching rows returns NULL, which is read as 0. Otherwise the sum is
        ' formatted to two decimals and converted back with CDbl in the final sum.
        If IsDBNull(q2.Fields("mfromtot").Value) = True Then
            money_cr_string = 0
        Else
            money_cr_string = VB.Strings.Format((q2.Fields("mfromtot").Value), "##########0.00")
        End If
        If IsDBNull(qv.Fields("vfromtot").Value) = True Then
            voucher_cr_string = 0
        Else
            voucher_cr_string = VB.Strings.Format((qv.Fields("vfromtot").Value), "############0.00")
        End If
        If IsDBNull(qm.Fields("mtotot").Value) = True Then
            money_dr_string = 0
        Else
            money_dr_string = VB.Strings.Format((qm.Fields("mtotot").Value), "############0.00")
        End If
        If IsDBNull(q.Fields("vtotot").Value) = True Then
            voucher_dr_string = 0
        Else
            voucher_dr_string = VB.Strings.Format((q.Fields("vtotot").Value), "#########0.00")

        End If
        If IsDBNull(qjo.Fields("vfromtot").Value) = True Then
            journal_cr_string = 0
        Else
            journal_cr_string = VB.Strings.Format((qjo.Fields("vfromtot").Value), "##########0.00")

        End If
        If IsDBNull(qj.Fields("vtotot").Value) = True Then
            journal_dr_string = 0
        Else
            journal_dr_string = VB.Strings.Format((qj.Fields("vtotot").Value), "############0.00")

        End If
        If IsDBNull(qmjo.Fields("vfromtot").Value) = True Then
            mjournal_cr_string = 0

        Else

            mjournal_cr_string = VB.Strings.Format((qmjo.Fields("vfromtot").Value), "############0.00")

        End If

        If IsDBNull(qmj.Fields("vtotot").Value) = True Then
            mjournal_dr_string = 0
        Else

            mjournal_dr_string = VB.Strings.Format((qmj.Fields("vtotot").Value), "############0.00")
        End If


        ' Debits, the opening balance, credit-note tax and purchase plus transfer-in tax go on the
        ' plus side. Credits, sale plus transfer-out tax and debit-note tax go on the minus side.
        ' For example, opbal 100, mtax 30, sgtot 5 and a money credit of 20, less saletax 50 and
        ' dgtot 3, gives 100+30+5-(20+50+3) = 62.
        currentbalance = ((CDbl(money_dr_string)) + (CDbl(voucher_dr_string)) + (CDbl(journal_dr_string)) + (CDbl(mjournal_dr_string)) + (Val(mjcramount)) + (Val(jcramount)) + Val(opbal) + (Val(JOURNAL_JOURNALDETAIL_STRING)) + (Val(sgtot)) + (Val(mtax))) - ((CDbl(money_cr_string)) + (CDbl(voucher_cr_string)) + (CDbl(journal_cr_string)) + (CDbl(mjournal_cr_string)) + (Val(saletax)) + (Val(jdramount)) + (Val(mjdramount)) + (Val(VOUCHER_VOUCHERDETAIL_STRING)) + (Val(MONEY_MONEYDETAIL_STRING)) + (Val(dgtot)))

        ' The connection is closed and released only if it is still open.
        If conn.State = ConnectionState.Open Then
            conn.Close()

            conn = Nothing
        End If
        ' The balance is returned as text with two decimals and no thousands separators. For
        ' example, 62 becomes "62.00" and -7.5 becomes "-7.50".
        MR_ReturnTaxBalance = VB.Strings.Format((currentbalance), "##########0.00")
    End Function
End Class
