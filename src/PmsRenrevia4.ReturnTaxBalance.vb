' Works out the balance of an account that taxplan maps to one or more tax names, up to a closing
' date. It combines the party's opening balance with tax computed line by line from purchase,
' transfer-in, sale, transfer-out, credit-note and debit-note details, and with the account's own
' posted money, voucher, journal and mjournal amounts. The function opens its own connection and
' reads the party and company rows, either by query or from clones of recordsets the caller
' passes. It then runs one query per source, each limited to headers dated in the window and to
' detail lines whose tax name the account is mapped to. Each bill line goes through TaxCal, and
' the per-source totals are netted debit-minus-credit into one figure that is returned as text
' with two decimals.
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' With no As clause the result is an Object. Both result paths assign a String such as
    ''' "1234.50". When no party row matches acc, nothing is assigned, so the caller gets Nothing.
    ''' cdtt and cdtt2 are the inclusive ends of the window, and constring is opened even when both
    ''' recordsets are supplied.
    ''' </summary>
    Function ReturnTaxBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional constring As String = "")
        ' A connection or query that cannot open raises to the caller. A missing company row, a
        ' NULL opening or a NULL field of a bill line is skipped.
        On Error GoTo 0
        Dim errLog As clsPmsErrorLog = New clsPmsErrorLog
        Dim clsConn As ADODB.Connection = New ADODB.Connection
        ' The connection opens before any other work, and On Error GoTo 0 is in force, so an empty
        ' or bad constring raises here.
        clsConn.Open(constring)
        Dim mstringt As String
        Dim ad As Date, yearfrom As Date
        Dim taxper As String, orgmrp As Double, orgmrp1 As Double
        Dim oldtaxper As Double, cstextra As Double, cashdis As Double, retval As Double
        Dim scheme As String, mitempno As Double, p As Object, q As Object
        Dim p1 As Double, p2 As Double, p5 As Double
        Dim purchaseval As Double
        Dim jk As Integer
        Dim sql1 As String

        Dim datat4 As ADODB.Recordset = New ADODB.Recordset
        Dim datat22 As ADODB.Recordset = New ADODB.Recordset

        Dim dm1 As ADODB.Recordset = New ADODB.Recordset
        Dim dm2 As ADODB.Recordset = New ADODB.Recordset
        Dim dm3 As ADODB.Recordset = New ADODB.Recordset
        Dim dm4 As ADODB.Recordset = New ADODB.Recordset
        Dim dm5 As ADODB.Recordset = New ADODB.Recordset
        Dim dm6 As ADODB.Recordset = New ADODB.Recordset
        Dim dm7 As ADODB.Recordset = New ADODB.Recordset
        Dim dm8 As ADODB.Recordset = New ADODB.Recordset
        Dim datat44 As ADODB.Recordset = New ADODB.Recordset
        Dim datat1 As ADODB.Recordset = New ADODB.Recordset
        Dim datat2 As ADODB.Recordset = New ADODB.Recordset
        Dim datat3 As ADODB.Recordset = New ADODB.Recordset

        ' Seven of these terms are never given a value in this method: prevtotalcramount1,
        ' prevtaxbalance, totalcramount3, totaltaxs, adjdr, totaldramount11 and totalcramount11.
        ' They stay at 0 and add nothing to retval.
        Dim totalcramount, totaldramount, totalcramount1, totaldramount1, prevtotaldramount1, prevtotalcramount1, prevtaxbalance As Double
        Dim totalcramount11, totaldramount11, totalcramount3, totaltaxs, adjdr As Double
        Dim mtotot, mfromtot, vtotot, vfromtot, vtotot1, vfromtot1, vtotot2, vfromtot2 As Double

        mtotot = 0 : mfromtot = 0 : vfromtot = 0 : vtotot = 0
        retval = 0 : totaldramount = 0 : prevtotaldramount1 = 0

        ' A static cursor is used so that RecordCount holds the real row count for the emptiness
        ' test further down.
        If IsNothing(xMytablep333) = True Then
            mstringt = "select * from party where pcode=" & acc & " order by pname"
            If datat1.State = 1 Then datat1.Close()
            datat1 = Nothing
            datat1 = New ADODB.Recordset
            datat1.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            datat1 = Nothing
            datat1 = New ADODB.Recordset
            ' The filter is set on the clone, so the caller's recordset keeps its own filter and
            ' position. adLockUnspecified gives the clone the same lock type as the original, and
            ' the filter narrows the clone's RecordCount to rows with this pcode.
            datat1 = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            datat1.Filter = "pcode =" & acc
        End If

        If IsNothing(xMytablec11000) = True Then
            mstringt = "select * from company"
            If datat2.State = 1 Then datat2.Close()
            datat2 = Nothing
            datat2 = New Recordset
            datat2.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            datat2 = Nothing
            datat2 = New Recordset
            ' The company clone is not filtered, so yearfrom is read from whichever row the clone
            ' is positioned on.
            datat2 = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        End If

        '=========================================start for opening balance in the party master
        If datat1.RecordCount <= 0 Then
            GoTo jump10
        Else
            ad = cdtt2
            On Error Resume Next
            ' If the company table has no row, yearfrom keeps Date's default of year 1, so the
            ' yearfrom test below is false and the full calculation runs. A NULL opening likewise
            ' leaves prevtotaldramount1 at 0.
            yearfrom = datat2.Fields("yearfrom").Value
            ' The opening is stored debit minus credit, and the whole result keeps that sign. For
            ' example, 500 debit and 200 credit give 300.
            prevtotaldramount1 = datat1.Fields("dropening").Value - datat1.Fields("cropening").Value
            On Error GoTo 0
            ' When the window ends before the company's yearfrom, no movements are read and the
            ' opening alone is returned. For example, an opening of 300 returns "300.00".
            If yearfrom > cdtt2 Then
                retval = prevtotaldramount1
                If clsConn.State = 1 Then clsConn.Close() : clsConn = Nothing
                ReturnTaxBalance = VB.Format(retval, "#########0.00")
                GoTo jump10
            End If
            ' Movements are counted from cdtt, not from yearfrom. The result is therefore the
            ' opening plus movements from cdtt to cdtt2 only, and anything dated between yearfrom
            ' and cdtt is not counted.
            ad = cdtt
            totalcramount = 0
            cashdis = 0
            cstextra = 0
            ' Each date literal is written #mm-dd-yyyy#, whatever the machine's short date
            ' layout. Only detail lines whose tax name maps to this account in taxplan are
            ' included.
            sql1 = "select purchasedetail.* from  purchasedetail where sno in (select purchase.sno " _
            & "from  purchase where sdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            If datat22.State = 1 Then datat22.Close()
            datat22 = Nothing
            datat22 = New Recordset
            datat22.Open(sql1, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Inside the line loops, a statement that fails, such as reading a NULL field, is
            ' skipped and its variable keeps the value it held before.
            On Error Resume Next
            While datat22.EOF = False
                taxper = datat22.Fields("taxper").Value
                ' orgmrp is reset to 0 first, so a NULL orgmrp leaves 0 and the line falls back to
                ' mrp instead of reusing the previous line's value.
                orgmrp = 0
                orgmrp = datat22.Fields("orgmrp").Value
                If orgmrp <> 0 Then
                    orgmrp1 = orgmrp
                Else
                    orgmrp1 = datat22.Fields("mrp").Value
                End If
                ' Purchase lines pass excise plus cstsuffered in the seventh argument and zeros in
                ' the later numeric slots. Each result is added to totalcramount, which raises the
                ' balance.
                cstextra = TaxCal(datat22.Fields("purchaserate").Value, orgmrp1, datat22.Fields("qtybilled").Value, datat22.Fields("qtyfree").Value, datat22.Fields("discountper").Value, (taxper), datat22.Fields("excise").Value + datat22.Fields("cstsuffered").Value, acc, 0, 0, 0, 0, 0, "")
                totalcramount = totalcramount + Val(cstextra)
                datat22.MoveNext()
            End While
            cstextra = 0
            ' Only transfer-in headers marked postinginaccount = true are included. The sale query
            ' further down has no such test.
            sql1 = "select transferindetail.* from  transferindetail where sno in (select transferin.sno " _
            & "from  transferin where sdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "# and postinginaccount=true ) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            If datat22.State = 1 Then datat22.Close()
            datat22 = Nothing
            datat22 = New Recordset
            ' Error trapping is switched off around each Open so that a bad query raises instead
            ' of leaving an unopened recordset for the loop. Resume Next is restored straight
            ' after for the field reads.
            On Error GoTo 0
            datat22.Open(sql1, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            While datat22.EOF = False
                taxper = datat22.Fields("taxper").Value
                orgmrp = 0
                orgmrp = datat22.Fields("orgmrp").Value
                If orgmrp <> 0 Then
                    orgmrp1 = orgmrp
                Else
                    orgmrp1 = datat22.Fields("mrp").Value
                End If
                cstextra = TaxCal(datat22.Fields("purchaserate").Value, orgmrp1, datat22.Fields("qtybilled").Value, datat22.Fields("qtyfree").Value, datat22.Fields("discountper").Value, (taxper), datat22.Fields("excise").Value + datat22.Fields("cstsuffered").Value, acc, 0, 0, 0, 0, 0, "")
                totalcramount = totalcramount + Val(cstextra)
                datat22.MoveNext()
            End While

            cashdis = 0
            cstextra = 0

            sql1 = "select saledetail.* from  saledetail where invno in (select sale.invno " _
            & "from  sale where invdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "# ) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"

            If datat3.State = 1 Then datat3.Close()
            datat3 = Nothing
            datat3 = New Recordset
            On Error GoTo 0
            datat3.Open(sql1, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            While datat3.EOF = False
                orgmrp = 0
                orgmrp = datat3.Fields("orgmrp").Value
                If orgmrp <> 0 Then
                    orgmrp1 = orgmrp
                Else
                    orgmrp1 = datat3.Fields("mrp").Value
                End If
                ' oldtaxper is never assigned here, so 0 goes in the seventh slot. disfornet plus
                ' discountrs goes in the tenth slot and orgrate in the eleventh. Sale tax collects
                ' in totaldramount, which is subtracted.
                cstextra = TaxCal(datat3.Fields("rate").Value, orgmrp1, datat3.Fields("quantity").Value, datat3.Fields("freequantity").Value, datat3.Fields("discountper").Value, (datat3.Fields("taxper").Value), oldtaxper, acc, 0, datat3.Fields("disfornet").Value + datat3.Fields("discountrs").Value, datat3.Fields("orgrate").Value, 0, 0, "")
                totaldramount = totaldramount + Val(cstextra)
                datat3.MoveNext()
            End While
            cstextra = 0
            ' Transfer-outs are limited to posted headers, like transfer-ins, and their tax joins
            ' the sale total.
            sql1 = "select transferoutdetail.* from  transferoutdetail where invno in (select transferout.invno " _
            & "from  transferout where invdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "# and postinginaccount=true) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"

            If datat3.State = 1 Then datat3.Close()
            datat3 = Nothing
            datat3 = New Recordset
            On Error GoTo 0
            datat3.Open(sql1, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            While datat3.EOF = False
                orgmrp = 0
                orgmrp = datat3.Fields("orgmrp").Value
                If orgmrp <> 0 Then
                    orgmrp1 = orgmrp
                Else
                    orgmrp1 = datat3.Fields("mrp").Value
                End If
                cstextra = TaxCal(datat3.Fields("rate").Value, orgmrp1, datat3.Fields("quantity").Value, datat3.Fields("freequantity").Value, datat3.Fields("discountper").Value, (datat3.Fields("taxper").Value), oldtaxper, acc, 0, datat3.Fields("disfornet").Value + datat3.Fields("discountrs").Value, datat3.Fields("orgrate").Value, 0, 0, "")
                totaldramount = totaldramount + Val(cstextra)
                datat3.MoveNext()
            End While
            totalcramount1 = 0
            cstextra = 0
            ' Credit and debit details are matched on taxtype rather than taxper, and are linked
            ' to their headers by creditno.
            sql1 = "select creditdetail.* " _
            & " from  creditdetail where creditno in (select credit.creditno " _
            & " from  credit where creditdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            If datat3.State = 1 Then datat3.Close()
            datat3 = Nothing
            datat3 = New Recordset
            On Error GoTo 0
            datat3.Open(sql1, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            While datat3.EOF = False
                ' For status F, B or E, a per-unit value is derived from rate1, quantity and
                ' scheme. For P it is rate2 minus rate1. Any other status leaves purchaseval as
                ' the previous line set it, or 0 before the first line.
                If datat3.Fields("status").Value = "F" Or datat3.Fields("status").Value = "B" Or datat3.Fields("status").Value = "E" Then
                    scheme = datat3.Fields("scheme").Value
                    If scheme = "" Then
                        mitempno = (datat3.Fields("rate1").Value * datat3.Fields("quantity").Value)
                    Else
                        ' scheme is split at the "+". For "10+2" with rate1 50 and quantity 12:
                        ' p=3, q=4, p1=10, p2=2, p5=12, mitempno = 10*50/12*12 = 500. purchaseval
                        ' then becomes 500/12 ≈ 41.67, spreading the value over all units.
                        p = InStr(scheme, "+")
                        q = Len(LTrim(RTrim(scheme)))
                        ' Here p1 and p2 go through Format, so they are rounded to two decimals
                        ' before being converted back to Double. The debit loop uses Val directly.
                        p1 = Format(Val(Mid(scheme, 1, p - 1)), "########0.00")
                        p2 = Format(Val(Mid(scheme, p + 1, q)), "#######0.00")
                        p5 = p1 + p2
                        ' This guard covers a scheme such as "0+0", where p5 is 0 and mitempno is
                        ' set to 0 instead of being divided.
                        If p5 <> 0 Then
                            mitempno = p1 * datat3.Fields("rate1").Value / p5 * datat3.Fields("quantity").Value
                        Else
                            mitempno = 0
                        End If
                    End If
                    purchaseval = mitempno / datat3.Fields("quantity").Value
                Else
                    If datat3.Fields("status").Value = "P" Then
                        purchaseval = (datat3.Fields("rate2").Value - datat3.Fields("rate1").Value)
                    End If
                End If
                orgmrp = 0
                orgmrp = datat3.Fields("orgmrp").Value
                If orgmrp <> 0 Then
                    orgmrp1 = orgmrp
                Else
                    orgmrp1 = datat3.Fields("mrp").Value
                End If
                cstextra = 0
                ' Credit-note lines pass zeros from the seventh argument on. Each line's tax is
                ' rounded to two decimals before it is added, so this total sums rounded amounts,
                ' unlike the purchase and sale totals.
                cstextra = TaxCal(purchaseval, orgmrp1, (datat3.Fields("quantity").Value), (datat3.Fields("quantityfree").Value), datat3.Fields("discountper").Value, (datat3.Fields("taxtype").Value), 0, acc, 0, 0, 0, 0, 0, "")
                If cstextra <> 0 Then
                    ' totalcramount1 is added to the balance. Lines whose tax is zero are skipped.
                    totalcramount1 = totalcramount1 + CDbl(Format((cstextra), "#########0.00"))
                End If
                datat3.MoveNext()
            End While

            totaldramount1 = 0
            cstextra = 0
            sql1 = "select debitdetail.* " _
           & " from  debitdetail where creditno in (select debit.creditno " _
           & " from  debit where creditdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
           & VB.Format(cdtt2, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"

            If datat3.State = 1 Then datat3.Close()
            datat3 = Nothing
            datat3 = New Recordset
            On Error GoTo 0
            datat3.Open(sql1, clsConn, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            jk = 0

            While datat3.EOF = False
                If datat3.Fields("status").Value = "F" Or datat3.Fields("status").Value = "B" Or datat3.Fields("status").Value = "E" Then
                    scheme = datat3.Fields("scheme").Value
                    If scheme = "" Then
                        mitempno = (datat3.Fields("rate1").Value * datat3.Fields("quantity").Value)
                    Else
                        p = InStr(scheme, "+")
                        q = Len(LTrim(RTrim(scheme)))
                        p1 = Val(Mid(scheme, 1, p - 1))
                        p2 = Val(Mid(scheme, p + 1, q))
                        p5 = p1 + p2
                        If p5 <> 0 Then
                            mitempno = p1 * datat3.Fields("rate1").Value / p5 * datat3.Fields("quantity").Value
                        Else
                            mitempno = 0
                        End If
                    End If
                    purchaseval = mitempno / datat3.Fields("quantity").Value
                Else
                    If datat3.Fields("status").Value = "P" Then
                        purchaseval = (datat3.Fields("rate2").Value - datat3.Fields("rate1").Value)
                    End If
                End If
                orgmrp1 = 0
                ' This loop tests a NULL orgmrp with IsDBNull instead of relying on Resume Next.
                ' The names are swapped compared with the other loops: orgmrp1 holds the stored
                ' value, and orgmrp is what reaches TaxCal.
                If IsDBNull(datat3.Fields("orgmrp").Value) = True Then
                    orgmrp1 = 0
                Else
                    orgmrp1 = datat3.Fields("orgmrp").Value
                End If
                If orgmrp1 <> 0 Then
                    orgmrp = orgmrp1
                Else
                    orgmrp = datat3.Fields("mrp").Value
                End If
                cstextra = TaxCal(purchaseval, orgmrp, datat3.Fields("quantity").Value, datat3.Fields("quantityfree").Value, datat3.Fields("discountper").Value, (datat3.Fields("taxtype").Value), 0, acc, 0, 0, 0, 0, 0, "")
                If cstextra <> 0 Then
                    ' Debit-note tax accumulates in totaldramount1, which is subtracted from the
                    ' balance.
                    totaldramount1 = totaldramount1 + CDbl(Format((cstextra), "#########0.00"))
                End If
                datat3.MoveNext()
            End While

            totalcramount11 = 0 : totaldramount11 = 0 : totalcramount3 = 0
            ' From here on, a failure in the ledger sum queries raises to the caller.
            On Error GoTo 0

            'money
            mstringt = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno " _
            & "from  [money] where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            ' Each sum query returns one row whose value is NULL when no detail line matches, and
            ' the IsDBNull checks below turn that into 0. These rows are filtered by pcode = acc,
            ' so they are the account's own postings, not bill tax.
            If dm1.State = 1 Then dm1.Close()
            dm1 = Nothing
            dm1 = New Recordset
            dm1.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            mstringt = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno " _
            & "from  [money] where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            If dm2.State = 1 Then dm2.Close()
            dm2 = Nothing
            dm2 = New Recordset
            dm2.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            'voucher
            mstringt = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno " _
            & "from  voucher where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            If dm3.State = 1 Then dm3.Close()
            dm3 = Nothing
            dm3 = New Recordset
            dm3.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            mstringt = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno " _
            & "from  voucher where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            If dm4.State = 1 Then dm4.Close()
            dm4 = Nothing
            dm4 = New Recordset
            dm4.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            'journal
            mstringt = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno " _
            & "from  journal where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            If dm5.State = 1 Then dm5.Close()
            dm5 = Nothing
            dm5 = New Recordset
            dm5.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            mstringt = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno " _
            & "from  journal where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            If dm6.State = 1 Then dm6.Close()
            dm6 = Nothing
            dm6 = New Recordset
            dm6.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            'mjournal
            mstringt = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno " _
            & "from  mjournal where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            If dm7.State = 1 Then dm7.Close()
            dm7 = Nothing
            dm7 = New Recordset
            dm7.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            mstringt = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno " _
            & "from  mjournal where mdate between #" & VB.Format(ad, "MM-dd-yyyy") & "# and #" _
            & VB.Format(cdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            If dm8.State = 1 Then dm8.Close()
            dm8 = Nothing
            dm8 = New Recordset
            dm8.Open(mstringt, clsConn, ADODB.CursorTypeEnum.adOpenStatic)

            'money and voucher
            If IsDBNull(dm1.Fields("mfromtot").Value) = True Then
                mfromtot = 0
            Else
                ' Format rounds the sum to two places as a string, and assigning it to the Double
                ' converts it back. For example, 1234.567 becomes "1234.57" and then 1234.57.
                mfromtot = Format(dm1.Fields("mfromtot").Value, "##########0.00")
            End If

            If IsDBNull(dm3.Fields("vfromtot").Value) = True Then
                vfromtot = 0
            Else
                vfromtot = Format(dm3.Fields("vfromtot").Value, "############0.00")
            End If

            If IsDBNull(dm2.Fields("mtotot").Value) = True Then
                mtotot = 0
            Else
                mtotot = Format(dm2.Fields("mtotot").Value, "############0.00")
            End If

            If IsDBNull(dm4.Fields("vtotot").Value) = True Then
                vtotot = 0
            Else
                vtotot = Format(dm4.Fields("vtotot").Value, "#########0.00")
            End If

            'journal
            If IsDBNull(dm5.Fields("vfromtot").Value) = True Then
                vfromtot1 = 0
            Else
                vfromtot1 = Format(dm5.Fields("vfromtot").Value, "##########0.00")
            End If

            If IsDBNull(dm6.Fields("vtotot").Value) = True Then
                vtotot1 = 0
            Else
                vtotot1 = Format(dm6.Fields("vtotot").Value, "############0.00")
            End If

            'mjournal
            If IsDBNull(dm7.Fields("vfromtot").Value) = True Then
                vfromtot2 = 0
            Else
                vfromtot2 = Format(dm7.Fields("vfromtot").Value, "############0.00")
            End If

            If IsDBNull(dm8.Fields("vtotot").Value) = True Then
                vtotot2 = 0
            Else
                vtotot2 = Format(dm8.Fields("vtotot").Value, "############0.00")
            End If

            ' Debit-side terms are added: the dramount sums, the opening, purchase and transfer-in
            ' tax, and credit-note tax. Credit-side terms are subtracted: the cramount sums, sale
            ' and transfer-out tax, and debit-note tax. For example, 300 + 120 purchase + 10
            ' credit-note + 50 money dramount − 200 sale − 5 debit-note − 40 money cramount = 235,
            ' returned as "235.00".
            retval = Val(mtotot) + Val(vtotot) + Val(vtotot1) + Val(vtotot2) + Val(prevtotalcramount1) + Val(prevtaxbalance) + Val(prevtotaldramount1) + Val(totalcramount3) + Val(totalcramount1) + Val(totalcramount) - (Val(mfromtot) + Val(vfromtot) + Val(vfromtot1) + Val(vfromtot2) + Val(totaldramount) + Val(totaltaxs) + Val(adjdr) + Val(totaldramount11) + Val(totalcramount11) + Val(totaldramount1))
            '...........................close............
            If clsConn.State = 1 Then clsConn.Close() : clsConn = Nothing

            ReturnTaxBalance = VB.Format(retval, "##########0.00")
            Exit Function
        End If

' jump10 is reached directly when no party row matched, and the function then ends.
jump10:
    End Function

End Class
