Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns a tax balance for account acc from cdtt to cdtt2, with the side chosen by DC. DC = 2
    ''' sums the credit amounts posted to acc and the per-line tax on sales, on postable transfers
    ''' out and on postable debit notes. DC = 1 sums the debit amounts and the per-line tax on
    ''' postable credit notes, on purchases and on postable transfers in. Bill lines count only when
    ''' their tax name maps to acc in taxplan. The optional party and company recordsets replace the
    ''' two lookup queries, but constring is always opened.
    ''' </summary>
    Function ReturnTax(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Integer, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional ByVal constring As String = "")
        ' A connection or query that cannot open raises to the caller, so no total built from
        ' skipped sums is returned in its place. A missing company row, and a NULL field read while
        ' the bill lines are summed, are skipped.
        On Error GoTo 0
        Dim clsPmsErrorLogObj As New clsPmsErrorLog
        ' connInner belongs to this call alone. It is closed and released on each of the three
        ' paths that return normally: no party row, year start after the range, and the final sum.
        Dim connInner As New ADODB.Connection
        ' The connection is opened even when both recordsets are supplied, because every query
        ' below runs on connInner.
        connInner.Open(constring)

        Dim payreceived, papfdr, papfcr, purchaseaddchallan, purchasertota, salechallanstax, disfn, papdr, papdrt, payreturned As Double
        Dim saleaddtaxseven, saleaddtaxfifteen, saleaddmllgop, saleaddmlley, purchaseta, purtaxsumall, fqty11, purchasechallctax, salerasum, salechallanctax As Double
        Dim tbsevenm As New ADODB.Recordset, tbthirteen As New ADODB.Recordset, tbthirteenm As New ADODB.Recordset, tbseventeen As New ADODB.Recordset
        Dim tbfifteenmj As New ADODB.Recordset, tbseventeenjm As New ADODB.Recordset, tbsevenmj As New ADODB.Recordset, tbseventeenm As New ADODB.Recordset
        Dim tbseven As New ADODB.Recordset, tbfifteenm As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset, rs2 As New ADODB.Recordset, rs3 As New ADODB.Recordset, rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset, rs6 As New ADODB.Recordset, rs7 As New ADODB.Recordset, rs8 As New ADODB.Recordset
        Dim rs20 As New ADODB.Recordset, rs21 As New ADODB.Recordset, tbseventeenj As New ADODB.Recordset, tbsevent As New ADODB.Recordset
        Dim fvaramtf, lvaramtf, debitsumtxper, debitsumtaxpper, salertotadis As Double, scheme As String, pluspos, schemelen As Object
        Dim debittx, spdis, purchasecctax, journaldebitsum, pafcr, pqty11, papcr As Double
        ' sacc and sacc2 are the range start and end used in every query. sacc first holds the
        ' company year start, which is used only for the check that can return early.
        Dim sacc, sacc2 As Date, fromgrp, togrp, Targetgrp, cortax, acTaxSum As Double, param2 As String
        Dim rs10 As New ADODB.Recordset, rs11 As New ADODB.Recordset, rs12 As New ADODB.Recordset, rs13 As New ADODB.Recordset
        Dim debitrate As Double, strQueryshow As String, Targetsum, ledtotal, mrp As Double
        fromgrp = 0
        togrp = 0
        Targetgrp = 0
        cortax = 0
        acTaxSum = 0
        ledtotal = 0
        Targetsum = 0
        If Not IsNothing(xMytablep333) Then
            rs21 = Nothing
            rs21 = New ADODB.Recordset
            ' The Filter goes on a clone, so the caller's recordset stays unfiltered.
            rs21 = xMytablep333.Clone(ADODB.LockTypeEnum.adLockUnspecified)
            ' Once the filter is set, RecordCount counts only the rows whose pcode equals acc. The
            ' empty-party check below then sees zero when the supplied table has no such party.
            rs21.Filter = "pcode =" & acc
        Else
            strQueryshow = "select * from party where pcode=" & acc & " order by pname"
            ' rs21 was only just created with New and is not open, so State is checked first,
            ' because closing a recordset that is not open raises an error in ADO.
            If rs21.State = 1 Then rs21.Close()
            rs21 = Nothing
            rs21 = New ADODB.Recordset
            ' rs21 is used only for its RecordCount, so the sort order of this query does not
            ' change the result.
            rs21.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        If Not IsNothing(xMytablec11000) Then
            rs20 = Nothing
            rs20 = New ADODB.Recordset
            ' An ADO clone starts at its first record whatever the caller's position is, so
            ' yearfrom is read from the first company row even when a recordset is supplied.
            rs20 = xMytablec11000.Clone(ADODB.LockTypeEnum.adLockUnspecified)
        Else
            strQueryshow = "select * from company"
            If rs20.State = 1 Then rs20.Close()
            rs20 = Nothing
            rs20 = New ADODB.Recordset
            ' The whole company table is read, but only the yearfrom field of its first row is
            ' used, in the check below.
            rs20.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        ' No party row for acc means ReturnTax is never assigned, so the caller receives Nothing.
        If rs21.RecordCount <= 0 Then
            If connInner.State = 1 Then connInner.Close() : connInner = Nothing
        Else
            On Error Resume Next
            ' sacc2 is set before the read that might fail. If the company recordset has no rows,
            ' reading yearfrom raises, the error is ignored, and sacc keeps its initial Date
            ' value. That value is earlier than any real cdtt, so the early exit is not taken.
            sacc2 = cdtt2 : sacc = rs20!yearfrom
            On Error GoTo 0
            ' If the company's year start from the first company row falls after the range start,
            ' the function returns Targetsum without running any query. Targetsum is always 0 at
            ' this point.
            If sacc > cdtt Then
                acTaxSum = Targetsum
                If connInner.State = 1 Then connInner.Close() : connInner = Nothing
                ' This exit returns the Double acTaxSum, not the two-decimal String that the
                ' normal path returns.
                ReturnTax = acTaxSum
                Exit Function
            End If
            ' Both query ranges run from cdtt to cdtt2. The range starts at cdtt, not at the
            ' company year start.
            sacc = cdtt
            ' Every total is reset for each call, so the branch that is not taken contributes
            ' zero.
            payreceived = 0
            papfdr = 0
            papfcr = 0
            purchaseaddchallan = 0
            purchasertota = 0
            salechallanstax = 0
            disfn = 0
            papdr = 0
            papdrt = 0
            payreturned = 0
            ledtotal = 0
            saleaddtaxseven = 0
            saleaddtaxfifteen = 0
            saleaddmllgop = 0
            saleaddmlley = 0
            purchaseta = 0
            purtaxsumall = 0
            ' Credit side: this branch sums credit amounts from cash, voucher, journal and
            ' mjournal entries. It adds the tax on sales, on transfers out and on debit notes, all
            ' of which are subtracted at the end.
            If DC = 2 Then
                ' The dates are written month first for the Jet # literal, so 5 March 2024
                ' becomes #03-05-2024#. BETWEEN includes both end dates.
                strQueryshow = "select sum(moneydetail.cramount) as mfromtot from " & _
                        " moneydetail where mno in (select [money].mno from " & " [money] where mdate" & _
                        " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                        " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                        " and pcode = " & LTrim(Str(acc))
                ' A SUM query with no GROUP BY always returns exactly one row, so mfromtot and the
                ' other totals are read later without any EOF check. This money credit total
                ' becomes papdr.
                If tbfifteenm.State = 1 Then tbfifteenm.Close()
                tbfifteenm = Nothing
                tbfifteenm = New ADODB.Recordset
                tbfifteenm.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


                ' The voucher credit total becomes papdrt. Each recordset is closed if open and
                ' then recreated before it is opened, so no result is left over from an earlier
                ' query.
                strQueryshow = "select sum(voucherdetail.cramount) as vfromtot from " & _
                                " voucherdetail where mno in (select voucher.mno from " & " voucher where mdate" & _
                                " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                                " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                                " and pcode = " & LTrim(Str(acc))
                If tbseventeenm.State = 1 Then tbseventeenm.Close()
                tbseventeenm = Nothing
                tbseventeenm = New ADODB.Recordset
                tbseventeenm.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


                ' The journal credit total becomes payreturned, despite its name. It is subtracted
                ' in the final sum like the other credit totals.
                strQueryshow = "select sum(journaldetail.cramount) as vfromtot from " & _
                        " journaldetail where mno in (select journal.mno from " & " journal where mdate" & _
                        " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                        " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                        " and pcode = " & LTrim(Str(acc))
                If tbseventeenjm.State = 1 Then tbseventeenjm.Close()
                tbseventeenjm = Nothing
                tbseventeenjm = New ADODB.Recordset
                tbseventeenjm.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


                ' The mjournal credit total becomes papcr. Detail rows are selected through an IN
                ' subquery on the header mno, rather than through a join as in
                ' ReturnRoundBalance_p.
                strQueryshow = "select sum(mjournaldetail.cramount) as vfromtot from " & _
                        " mjournaldetail where mno in (select mjournal.mno from " & " mjournal where mdate" & _
                        " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                        " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                        " and pcode = " & LTrim(Str(acc))
                If tbseventeenj.State = 1 Then tbseventeenj.Close()
                tbseventeenj = Nothing
                tbseventeenj = New ADODB.Recordset
                tbseventeenj.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                salechallanctax = 0
                purchasechallctax = 0
                salerasum = 0

                'for sale not out of account --- account payable

                strQueryshow = "select saledetail.rate,saledetail.orgrate as orgrate, " & " saledetail.quantity," & _
                        "saledetail.freequantity,saledetail.mrp,saledetail.discountper,saledetail.taxper," & _
                        "saledetail.disfornet,saledetail.discountrs,saledetail.orgmrp " & _
                        " from " & " saledetail where invno in (select sale.invno " & " from " & " sale where " & _
                        "invdate" & " between #" & Format(sacc, "MM-dd-yyyy") & _
                        "# and #" & Format(sacc2, "MM-dd-yyyy") & "# )" & _
                        " and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

                ' rs12 is reused for every line-level query in both branches. Each use closes it
                ' first, so only one line recordset is open at a time.
                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
                rs12 = New ADODB.Recordset
                ' This Open still runs under On Error GoTo 0, so a query that fails raises to the
                ' caller. The switch to Resume Next comes only after the recordset is open.
                rs12.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                On Error Resume Next

                ' A static cursor that has just been opened sits on its first row, or at EOF when
                ' no line matches, so the loop needs no MoveFirst and an empty result adds
                ' nothing.
                While Not rs12.EOF
                    ' fqty11 is cleared before the read. If reading a NULL orgmrp fails under
                    ' Resume Next, the zero stays, and mrp falls back to the current mrp.
                    fqty11 = 0
                    ' A non-zero original MRP takes priority over the current MRP. The same rule
                    ' is used in every loop below.
                    fqty11 = rs12!orgmrp
                    If fqty11 <> 0 Then
                        mrp = fqty11
                    Else
                        mrp = rs12!mrp
                    End If

                    ' Both discount columns are passed together as one argument to TaxCal.
                    salerasum = TaxCal(rs12!rate, mrp, rs12!quantity, rs12!freequantity, rs12!discountper, rs12!taxper, 0, acc, 0, rs12!disfornet + rs12!discountrs, rs12!orgrate, 0, 0, "")
                    ' Each line's tax is rounded to two decimals before it is added. The total is
                    ' therefore the sum of rounded amounts: two lines of 0.004 add up to 0.00, not
                    ' 0.01.
                    ledtotal = ledtotal + Format(salerasum, "##########0.00")
                    rs12.MoveNext()
                End While

                ' As with sales, a transfer-out line counts only when its taxper names a tax
                ' mapped to acc in taxplan. Here its header must also be flagged postinginaccount.
                strQueryshow = "select transferoutdetail.rate,transferoutdetail.orgrate as orgrate, transferoutdetail.quantity," & _
                       "transferoutdetail.freequantity,transferoutdetail.mrp,transferoutdetail.discountper,transferoutdetail.taxper," & _
                       "transferoutdetail.disfornet,transferoutdetail.discountrs,transferoutdetail.orgmrp " & _
                       " from " & " transferoutdetail where invno in (select transferout.invno " & " from " & " transferout where " & _
                       "invdate" & " between #" & Format(sacc, "MM-dd-yyyy") & _
                       "# and #" & Format(sacc2, "MM-dd-yyyy") & "# and postinginaccount=true)" & _
                       " and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
                rs12 = New ADODB.Recordset
                ' Error handling is switched to GoTo 0 around each Open, here and in the later
                ' queries. A failing query therefore raises, while field reads inside the loops
                ' keep running under Resume Next.
                On Error GoTo 0
                rs12.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                On Error Resume Next

                While Not rs12.EOF

                    fqty11 = 0
                    fqty11 = rs12!orgmrp
                    If fqty11 <> 0 Then
                        mrp = fqty11
                    Else
                        mrp = rs12!mrp
                    End If
                    salerasum = TaxCal(rs12!rate, mrp, rs12!quantity, rs12!freequantity, rs12!discountper, rs12!taxper, 0, acc, 0, rs12!disfornet + rs12!discountrs, rs12!orgrate, 0, 0, "")
                    ' Transfer-out tax goes into the same ledtotal as sale tax, so both are
                    ' subtracted together in the final sum.
                    ledtotal = ledtotal + Format(salerasum, "##########0.00")
                    rs12.MoveNext()
                End While
                ' sales end

                'debit start :
                debitsumtxper = 0
                debittx = 0
                salerasum = 0
                ' Debit notes store the tax name in taxtype rather than taxper. Only notes flagged
                ' for posting are read.
                strQueryshow = "select debitdetail.*  from " & " debitdetail where creditno in (select debit.creditno " & " from " & " debit where " & "creditdate" & " between #" & Format(sacc, "MM-dd-yyyy") & "# and #" & Format(sacc2, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"
                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
                rs12 = New ADODB.Recordset
                On Error GoTo 0
                rs12.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                On Error Resume Next

                While Not rs12.EOF
                    salerasum = 0
                    ' Statuses F, B and E derive a per-unit rate from rate1 and the optional
                    ' scheme. Status P uses the difference between the two rates.
                    If rs12!status = "F" Or rs12!status = "B" Or rs12!status = "E" Then
                        scheme = rs12!scheme
                        If scheme = "" Then
                            salertotadis = rs12!rate1 * rs12!quantity
                        Else
                            ' The scheme is split at the plus sign. For "10+2", pluspos is 3, so
                            ' Mid(scheme, 1, 2) gives 10, and Mid(scheme, 4, 4) runs to the end
                            ' and gives 2.
                            pluspos = InStr(scheme, "+")
                            schemelen = Len(LTrim(RTrim(scheme)))
                            fvaramtf = Val(Mid(scheme, 1, pluspos - 1))
                            lvaramtf = Val(Mid(scheme, pluspos + 1, schemelen))
                            debitsumtaxpper = fvaramtf + lvaramtf
                            ' A scheme such as "10+2" means 10 paid units plus 2 free ones. The
                            ' paid value is spread over every unit. With rate1 100 and quantity
                            ' 12, salertotadis is 10 * 100 / 12 * 12 = 1000, and debitrate is 1000
                            ' / 12, about 83.33.
                            salertotadis = ((fvaramtf * rs12!rate1) / debitsumtaxpper) * rs12!quantity
                        End If
                        ' With an empty scheme this is rate1 * quantity / quantity, which is just
                        ' rate1. With a scheme it is the paid value spread over every unit.
                        debitrate = salertotadis / rs12!quantity
                    Else
                        If rs12!status = "P" Then
                            ' Status P uses the gap between the two rates as the rate for this
                            ' line.
                            debitrate = rs12!rate2 - rs12!rate1
                        End If
                    End If
                    fqty11 = 0
                    ' Going through invariant text and Val turns a DBNull orgmrp into 0. A null
                    ' original MRP then falls back to mrp instead of failing the assignment.
                    fqty11 = Val(Convert.ToString(rs12.Fields("orgmrp").Value, System.Globalization.CultureInfo.InvariantCulture))

                    If fqty11 <> 0 Then
                        mrp = fqty11
                    Else
                        mrp = rs12!mrp
                    End If
                    ' For notes, the discounts and the original rate are passed as zero. debitrate
                    ' replaces the stored rate.
                    salerasum = TaxCal(debitrate, mrp, rs12!quantity, rs12!quantityfree, rs12!discountper, rs12!taxtype, 0, acc, 0, 0, 0, 0, 0, "")
                    ' Debit-note tax builds up in debitsumtxper, rounded per line like the sales
                    ' totals, and is subtracted in the final sum.
                    debitsumtxper = debitsumtxper + Format(salerasum, "###########0.00")
                    rs12.MoveNext()
                End While

                ' SUM yields NULL when no rows match the account and dates. This check turns that
                ' case into 0.
                If IsDBNull(tbfifteenm!mfromtot) Then
                    papdr = 0
                Else
                    ' Format produces a String such as "123.46", and assigning it to the Double
                    ' converts it back. papdr therefore holds the total rounded to two decimals,
                    ' so 123.456 becomes 123.46.
                    papdr = Format(tbfifteenm!mfromtot, "#########0.00")
                End If
                If IsDBNull(tbseventeenm!vfromtot) Then
                    papdrt = 0
                Else
                    papdrt = Format(tbseventeenm!vfromtot, "###########0.00")
                End If
                If IsDBNull(tbseventeenjm!vfromtot) Then
                    payreturned = 0
                Else
                    payreturned = Format(tbseventeenjm!vfromtot, "##########0.00")
                End If

                If IsDBNull(tbseventeenj!vfromtot) Then
                    papcr = 0
                Else
                    papcr = Format(tbseventeenj!vfromtot, "##########0.00")
                End If

            ElseIf DC = 1 Then

                ' On the debit side the four dramount totals land in payreceived (money), papfdr
                ' (voucher), papfcr (journal) and journaldebitsum (mjournal). All four are added
                ' in the final sum.
                strQueryshow = "select sum(moneydetail.dramount) as mtotot from " & _
                        " moneydetail where mno in (select [money].mno from " & " [money] where mdate" & _
                        " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                        " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                        " and pcode = " & LTrim(Str(acc))
                If tbseven.State = 1 Then tbseven.Close()
                tbseven = Nothing
                tbseven = New ADODB.Recordset
                tbseven.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                strQueryshow = "select sum(voucherdetail.dramount) as vtotot from " & _
                                " voucherdetail where mno in (select voucher.mno from " & " voucher where mdate" & _
                                " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                                " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                                " and pcode = " & LTrim(Str(acc))
                If tbsevenmj.State = 1 Then tbsevenmj.Close()
                tbsevenmj = Nothing
                tbsevenmj = New ADODB.Recordset
                tbsevenmj.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                strQueryshow = "select sum(journaldetail.dramount) as vtotot from " & _
                      " journaldetail where mno in (select journal.mno from " & " journal where mdate" & _
                      " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                      " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                      " and pcode = " & LTrim(Str(acc))
                If tbfifteenmj.State = 1 Then tbfifteenmj.Close()
                tbfifteenmj = Nothing
                tbfifteenmj = New ADODB.Recordset
                tbfifteenmj.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                strQueryshow = "select sum(mjournaldetail.dramount) as vtotot from " & _
                    " mjournaldetail where mno in (select mjournal.mno from " & " mjournal where mdate" & _
                    " between #" & Format(sacc, "MM-dd-yyyy") & "#" & _
                    " and #" & Format(sacc2, "MM-dd-yyyy") & "#)" & _
                    " and pcode = " & LTrim(Str(acc))
                If tbsevent.State = 1 Then tbsevent.Close()
                tbsevent = Nothing
                tbsevent = New ADODB.Recordset
                tbsevent.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                'for sales return in account account payabe
                salerasum = 0
                debittx = 0
                ' Credit notes go through the same status and scheme rules as debit notes. Only
                ' postable notes whose taxtype maps to acc in taxplan are read.
                strQueryshow = "select creditdetail.*  from " & " creditdetail where creditno in (select credit.creditno " & " from " & " credit where " & "creditdate" & " between #" & Format(sacc, "MM-dd-yyyy") & "# and #" & Format(sacc2, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"
                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
                rs12 = New ADODB.Recordset
                rs12.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' Resume Next is set only after this Open, so a failing credit-note query raises
                ' to the caller, while field errors inside the loop are passed over.
                On Error Resume Next

                While Not rs12.EOF

                    If rs12!status = "F" Or rs12!status = "B" Or rs12!status = "E" Then
                        scheme = rs12!scheme
                        If scheme = "" Then
                            salertotadis = rs12!rate1 * rs12!quantity
                        Else
                            pluspos = InStr(scheme, "+")
                            schemelen = Len(LTrim(RTrim(scheme)))
                            fvaramtf = Val(Mid(scheme, 1, pluspos - 1))
                            lvaramtf = Val(Mid(scheme, pluspos + 1, schemelen))
                            debitsumtaxpper = fvaramtf + lvaramtf
                            salertotadis = ((fvaramtf * rs12!rate1) / debitsumtaxpper) * rs12!quantity
                        End If
                        debitrate = salertotadis / rs12!quantity
                    Else
                        If rs12!status = "P" Then
                            debitrate = rs12!rate2 - rs12!rate1
                        End If
                    End If
                    fqty11 = 0
                    ' Here orgmrp is read directly. If it is NULL, the assignment fails under
                    ' Resume Next, fqty11 stays 0, and mrp falls back to the current mrp.
                    fqty11 = rs12!orgmrp

                    If fqty11 <> 0 Then
                        mrp = fqty11
                    Else
                        mrp = rs12!mrp
                    End If
                    salerasum = TaxCal(debitrate, mrp, rs12!quantity, rs12!quantityfree, rs12!discountper, rs12!taxtype, 0, acc, 0, 0, 0, 0, 0, "")
                    ' Tax on credit notes is added to the debit side, opposite to debit notes,
                    ' which are subtracted.
                    purtaxsumall = purtaxsumall + Format(salerasum, "###########0.00")
                    rs12.MoveNext()
                End While

                salechallanctax = 0
                purchasechallctax = 0
                salerasum = 0
                ' Purchase lines carry no postinginaccount filter, matching sales. Only transfers
                ' and notes are gated by that flag.
                strQueryshow = "select purchasedetail.qtybilled,purchasedetail.qtyfree,purchasedetail.purchaserate,purchasedetail.discountper,purchasedetail.mrp,purchasedetail.excise,purchasedetail.CstSuffered,purchasedetail.taxper,purchasedetail.orgmrp" & _
                            " from " & " purchasedetail where sno in (select purchase.sno" & _
                            " from " & " purchase where sdate" & _
                            " between #" & Format(sacc, "MM-dd-yyyy") & "# and #" & _
                            Format(sacc2, "MM-dd-yyyy") & _
                            "#) and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
                rs12 = New ADODB.Recordset
                On Error GoTo 0
                rs12.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                On Error Resume Next

                While Not rs12.EOF

                    pqty11 = rs12!qtybilled
                    pafcr = rs12!qtyfree
                    debitrate = rs12!purchaserate
                    spdis = rs12!discountper
                    fqty11 = 0
                    fqty11 = rs12!orgmrp
                    If fqty11 <> 0 Then
                        mrp = fqty11
                    Else
                        mrp = rs12!mrp
                    End If

                    purchasecctax = rs12!Excise + rs12!CstSuffered
                    param2 = rs12!taxper

                    ' Excise and CST suffered are passed to TaxCal together as one amount.
                    salerasum = TaxCal(rs12!purchaserate, mrp, rs12!qtybilled, rs12!qtyfree, rs12!discountper, param2, rs12!excise + rs12!cstsuffered, acc, 0, 0, 0, 0, 0, "")
                    ' Purchase-line tax, rounded per line, builds up in purchaseta, which is added
                    ' in the final sum.
                    purchaseta = purchaseta + Format(salerasum, "###########0.00")
                    rs12.MoveNext()
                End While


                ' Transfers in count only when their header is flagged postinginaccount, and only
                ' for lines whose taxper maps to acc in taxplan.
                strQueryshow = "select transferindetail.qtybilled,transferindetail.qtyfree,transferindetail.purchaserate,transferindetail.discountper,transferindetail.mrp," & _
                               "transferindetail.excise,transferindetail.CstSuffered,transferindetail.Taxper, Transferindetail.orgmrp" & _
                            " from " & " transferindetail where sno in (select transferin.sno" & _
                            " from " & " transferin where sdate" & _
                            " between #" & Format(sacc, "MM-dd-yyyy") & "# and #" & _
                            Format(sacc2, "MM-dd-yyyy") & _
                            "# and postinginaccount = true) and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
                rs12 = New ADODB.Recordset
                On Error GoTo 0
                rs12.Open(strQueryshow, connInner, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                On Error Resume Next

                While Not rs12.EOF
                    pqty11 = rs12!qtybilled
                    pafcr = rs12!qtyfree
                    debitrate = rs12!purchaserate
                    spdis = rs12!discountper
                    fqty11 = 0
                    fqty11 = rs12!orgmrp
                    If fqty11 <> 0 Then
                        mrp = fqty11
                    Else
                        mrp = rs12!mrp
                    End If
                    purchasecctax = rs12!Excise + rs12!CstSuffered
                    param2 = rs12!taxper

                    salerasum = TaxCal(rs12!purchaserate, mrp, rs12!qtybilled, rs12!qtyfree, rs12!discountper, param2, rs12!excise + rs12!cstsuffered, acc, 0, 0, 0, 0, 0, "")
                    ' Transfer-in tax shares purchaseta with purchase tax, so both are added
                    ' together.
                    purchaseta = purchaseta + Format(salerasum, "###########0.00")
                    rs12.MoveNext()
                End While


                salerasum = 0
                If IsDBNull(tbseven!mtotot) Then
                    payreceived = 0
                Else
                    ' As on the credit side, each debit total goes through Format, so it is
                    ' rounded to two decimals before it enters the final sum.
                    payreceived = Format(tbseven!mtotot, "##########0.00")
                End If
                If IsDBNull(tbsevenmj!vtotot) Then
                    papfdr = 0
                Else
                    papfdr = Format(tbsevenmj!vtotot, "#########0.00")
                End If
                If IsDBNull(tbfifteenmj!vtotot) Then
                    papfcr = 0
                Else
                    papfcr = Format(tbfifteenmj!vtotot, "##########0.00")
                End If
                If IsDBNull(tbsevent!vtotot) Then
                    journaldebitsum = 0
                Else
                    journaldebitsum = Format(tbsevent!vtotot, "##########0.00")
                End If

            End If
            ' These three terms are zeroed again just before the sum, so they add nothing to
            ' either side whatever DC is.
            saleaddmlley = 0
            saleaddmllgop = 0
            salechallanstax = 0
            ' Only the branch picked by DC fills its totals, so one side of this sum is always
            ' zero. DC = 1 gives a positive balance and DC = 2 a negative one. For example, DC = 1
            ' with cash debits of 500 and purchase tax of 120.40 gives 620.40. DC = 2 with credits
            ' of 300 and sale tax of 45.50 gives -345.50. Any other DC value gives 0.00.
            acTaxSum = Val(payreceived) + Val(papfdr) + Val(papfcr) + Val(journaldebitsum) + Val(purchaseaddchallan) + Val(purchasertota) + Val(Targetsum) + Val(salechallanstax) + Val(purtaxsumall) + Val(purchaseta) - (Val(papdr) + Val(papdrt) + Val(payreturned) + Val(papcr) + Val(ledtotal) + Val(saleaddtaxseven) + Val(saleaddtaxfifteen) + Val(saleaddmllgop) + Val(saleaddmlley) + Val(debitsumtxper))
            If connInner.State = 1 Then connInner.Close() : connInner = Nothing
            ' The function declares no return type, so it returns Object. This path hands back the
            ' String from Format, such as "620.40", not a Double.
            ReturnTax = Format(acTaxSum, "##########0.00")
        End If
    End Function

End Class
