' Works out an account's balance as it stands at the start of a given date. It takes the party's
' opening balance, adds each debit and subtracts each credit posted between the day before the
' financial year start and the day before that date. It opens its own ADODB connection and reads
' the year start from the company table. It then loads the party row and runs SUM queries over
' sales, transfers, purchases, credit and debit notes and five ledger tables. Account codes 2, 3,
' 6 and 7 also add totals across all parties, and code 4 adds the opening stock value. Each sum is
' rounded to two decimals before the final debits-minus-credits step.
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' No return type is declared, so the result is an Object. acc is matched against Party.pcode
    ''' and each pcode column, and cdtt is the date whose start the balance is taken at. When no
    ''' Party row matches, the function returns without assigning a value, so the caller gets
    ''' Nothing.
    ''' </summary>
    Public Function ReturnBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal constring As String)
        ' With this in force, a statement that raises an error is skipped and execution moves on
        ' to the next line, so the function still returns whatever totals it had reached.
        On Error Resume Next
        Dim db1 As Object
        Dim fromdate, todt1 As Date
        Dim objerr As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        Dim rsMdb As New ADODB.Recordset
        db1 = "SELECT yearfrom, yearto,prefix From company"
        rsMdb.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        ' Only the first company row is read. cdt1 becomes the day before yearfrom, and it later
        ' becomes the start of every date window. For example, a yearfrom of 1 April gives 31
        ' March.
        cdt1 = CDate(rsMdb.Fields("yearfrom").Value).AddDays(-1)
        cdt2 = CDate(rsMdb.Fields("yearto").Value).AddDays(1)
        rsMdb.Close()

        Dim rsEmp As New ADODB.Recordset
        Dim accmode As Object
        Dim creditTot, dbtot, ob, closebalance As Double
        Dim purtot, grwpurtot, gflpurtot, cshsaletot, cshpurtot, transindbtot, transoutcrtot, purextot, cshpur, saleretot, drptot, transoutb2btot As Double
        Dim difftot, gpreceipttot, gppaytot, otherpaytot, otherreceipttot, breceipttot, bpaytot, mreceipttot, mpaytot, ctrtot, retAmt, reAmt As Double
        dbtot = 0
        creditTot = 0
        grwpurtot = 0
        gflpurtot = 0
        closebalance = 0
        ctrtot = 0
        ob = 0
        ' The party code is joined into the SQL text as a number with no quotes.
        db1 = "select * from Party where party.pcode = " & acc & ""
        rsEmp.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        If rsEmp.RecordCount < 1 Then
            cn1.Close()
            Exit Function
        End If
        accmode = rsEmp.Fields("accounttype").Value

        ' The window ends the day before cdtt, so entries dated on cdtt itself are left out. For
        ' example, a cdtt of 10 May sums entries up to and including 9 May, because Access BETWEEN
        ' includes both ends.
        todt1 = cdtt.AddDays(-1)
        fromdate = CDate(cdt1)
        ' The opening balance is taken as debit minus credit. For example, a dropening of 500 and
        ' a cropening of 200 give 300.
        ob = rsEmp.Fields("dropening").Value - rsEmp.Fields("cropening").Value
        ' Account code 4 also counts the value of opening stock, where free quantity is priced at
        ' the purchase rate too. The sum covers every prodstockopening row and is not filtered by
        ' party.
        If acc = 4 Then
            Dim rsopenstk As New ADODB.Recordset
            db1 = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
            rsopenstk.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' SUM over no rows comes back as Null, which IsNumeric rejects, so an empty stock
            ' table leaves ob unchanged.
            If IsNumeric(rsopenstk.Fields("ss2").Value) Then
                ob = ob + (Format(rsopenstk.Fields("ss2").Value, "#########0.00"))
            End If
        End If
        ' When cdtt is not after the day before the year start, there is no period to sum, so only
        ' the opening balance is returned. With yearfrom on 1 April, a cdtt of 31 March or earlier
        ' takes this path.
        If fromdate >= cdtt Then
            closebalance = ob
            ReturnBalance = closebalance
            cn1.Close()
            Exit Function
        End If
        ' Account types 1 and 2 also count the party's own trading documents. Gross sales, gross
        ' outward transfers and gross debit notes go to the debit side. Purchase invoice amounts,
        ' inward transfers and gross credit notes go to the credit side.
        If (rsEmp.Fields("accounttype").Value = 1 Or rsEmp.Fields("accounttype").Value = 2) Then
            Dim rsMsale As New ADODB.Recordset
            ' Each date is written as an mm-dd-yyyy literal between # signs, whatever the
            ' machine's short date layout.
            rsMsale.Open("select sum(sale.gross) as billtot from sale where invdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and pcode = " & LTrim(Str(acc)), cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Dim rstrans1out As New ADODB.Recordset
            ' Transfers count only when postinginaccount is true. The credit and debit note
            ' queries below apply the same filter, but sales and purchases do not.
            rstrans1out.Open("select sum(transferout.gross) as billtot from transferout where invdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Dim rsMpurchase As New ADODB.Recordset
            rsMpurchase.Open("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and pcode = " & LTrim(Str(acc)), cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Dim rsMtransin As New ADODB.Recordset
            rsMtransin.Open("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Dim rsMcredit As New ADODB.Recordset
            rsMcredit.Open("select sum(credit.gross) as purtot from credit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true", cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Dim rsMcshdr As New ADODB.Recordset
            ' Debit notes are dated by their creditdate column, the same column the credit note
            ' query uses.
            rsMcshdr.Open("select sum(debit.gross) as purtot from debit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' Each Null sum becomes zero. Otherwise Format rounds it to two decimals and the
            ' string converts back to Double on assignment. For example, 1234.567 becomes
            ' "1234.57" and then 1234.57.
            If IsDBNull(rsMsale.Fields("billtot").Value) Then
                ctrtot = 0
            Else
                ctrtot = Format(rsMsale.Fields("billtot").Value, "#########0.00")
            End If
            If IsDBNull(rsMcredit.Fields("purtot").Value) Then
                saleretot = 0
            Else
                saleretot = Format(rsMcredit.Fields("purtot").Value, "#########0.00")
            End If
            If IsDBNull(rsMcshdr.Fields("purtot").Value) Then
                cshpurtot = 0
            Else
                cshpurtot = Format(rsMcshdr.Fields("purtot").Value, "#########0.00")
            End If
            If IsDBNull(rstrans1out.Fields("billtot").Value) Then
                transoutb2btot = 0
            Else
                transoutb2btot = Format(rstrans1out.Fields("billtot").Value, "#########0.00")
            End If
            If IsDBNull(rsMpurchase.Fields("purtot").Value) Then
                purtot = 0
            Else
                purtot = Format(rsMpurchase.Fields("purtot").Value, "#########0.00")
            End If
            If IsDBNull(rsMtransin.Fields("purtot").Value) Then
                cshpur = 0
            Else
                cshpur = Format(rsMtransin.Fields("purtot").Value, "#########0.00")
            End If

        End If
        ' These two are reset here because the closing formula always adds purextot and subtracts
        ' difftot, even when acc matches none of the codes below.
        purextot = 0
        difftot = 0
        ' Codes 2, 6, 7 and 3 are summed across every party, because these queries have no pcode
        ' filter. For code 2, net purchases (total plus excise plus kotamt less product discount)
        ' and net inward transfers go to the debit side.
        If acc = 2 Then
            Dim rsMpuract As New ADODB.Recordset
            db1 = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#"
            rsMpuract.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsMpuract.Fields("puractot").Value) Then
            Else
                purextot = Format(rsMpuract.Fields("puractot").Value, "#########0.00")
            End If
            Dim rsMtransinout As New ADODB.Recordset
            rsMtransinout.Open("select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and postinginaccount = true ", cn1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsMtransinout.Fields("puractot").Value) Then
            Else
                transindbtot = Format(rsMtransinout.Fields("puractot").Value, "#########0.00")
            End If
        ElseIf acc = 6 Then
            Dim rsMpuract As New ADODB.Recordset
            ' For code 6, debit note amounts less discount go to the credit side through drptot.
            db1 = "select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and postinginaccount = true "
            rsMpuract.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsMpuract.Fields("puractot").Value) Then
            Else
                drptot = Format(rsMpuract.Fields("puractot").Value, "#########0.00")
            End If
            ' A fresh Recordset is created so the second query does not reuse the one already
            ' opened.
            rsMpuract = Nothing
            rsMpuract = New ADODB.Recordset
            db1 = "select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# "
            rsMpuract.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' The otheradj sum counts only when the period has no debit note, as in
            ' MR_ReturnBalance. It is used as a positive amount whatever its sign. For example,
            ' -50.00 and 50.00 both give 50.00.
            If IsDBNull(rsMpuract.Fields("puractot").Value) Or drptot <> 0 Then
            Else
                If rsMpuract.Fields("puractot").Value > 0 Then
                    drptot = Format(rsMpuract.Fields("puractot").Value, "#########0.00")
                Else
                    drptot = Format((rsMpuract.Fields("puractot").Value) * -1, "#########0.00")

                End If
            End If
        ElseIf acc = 7 Then
            Dim rsMsaleact As New ADODB.Recordset
            ' For code 7, credit note amounts less discount go to the debit side through
            ' cshsaletot.
            db1 = "select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and postinginaccount = true"
            rsMsaleact.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsMsaleact.Fields("saleactot").Value) Then
            Else
                cshsaletot = Format(rsMsaleact.Fields("saleactot").Value, "#########0.00")
            End If
        ElseIf acc = 3 Then
            Dim rsMsaleact As New ADODB.Recordset
            ' For code 3, sales and posted outward transfers, each net of product-wise discount,
            ' go to the credit side.
            db1 = "select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#"
            rsMsaleact.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsMsaleact.Fields("saleactot").Value) Then
            Else
                difftot = Format(rsMsaleact.Fields("saleactot").Value, "#########0.00")
            End If
            Dim rsMtranout As New ADODB.Recordset
            rsMtranout.Open("select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "# and postinginaccount = true ", cn1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsMtranout.Fields("saleactot").Value) Then
            Else
                transoutcrtot = Format(rsMtranout.Fields("saleactot").Value, "#########0.00")
            End If
        End If
        Dim rsMfromtot As New ADODB.Recordset
        ' Because the WHERE clause tests [money].mdate, detail rows with no matching header have a
        ' Null date and drop out, so the left join behaves like an inner join. The voucher,
        ' journal and mjournal queries work the same way.
        db1 = "select sum(moneydetail.cramount) as mfromtot from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
        rsMfromtot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsMtotot As New ADODB.Recordset
        db1 = "select sum(moneydetail.dramount) as mtotot from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
        rsMtotot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsVfromtot As New ADODB.Recordset
        db1 = "select sum(voucherdetail.cramount) as vfromtot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
        rsVfromtot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsVtotot As New ADODB.Recordset
        db1 = "select sum(voucherdetail.dramount) as vtotot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
        rsVtotot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsJfromtot As New ADODB.Recordset
        db1 = "select sum(journaldetail.cramount) as vfromtot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
        rsJfromtot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsJtotot As New ADODB.Recordset
        db1 = "select sum(journaldetail.dramount) as vtotot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
        rsJtotot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        Dim rsffrom As New ADODB.Recordset
        ' footerdetail carries its own mdate, so no header join is needed.
        db1 = "select sum(footerdetail.cramount) as vfromtot from footerdetail where (mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
        rsffrom.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsftot As New ADODB.Recordset
        db1 = "select sum(footerdetail.dramount) as vtotot from footerdetail where (mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
        rsftot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsMJfromtot As New ADODB.Recordset
        ' In the mjournal pair, the cramount sum goes into gppaytot on the credit side and the
        ' dramount sum into gpreceipttot on the debit side, the same pattern as the other ledgers.
        db1 = "select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
        rsMJfromtot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rsMJtotot As New ADODB.Recordset
        db1 = "select sum(mjournaldetail.dramount) as vtotot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(fromdate, "MM-dd-yyyy") & "# and #" & Format(todt1, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
        rsMJtotot.Open(db1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        ' In every ledger, dramount sums are added and cramount sums are subtracted. A Null sum
        ' from an empty period counts as zero.
        If IsDBNull(rsMfromtot.Fields("mfromtot").Value) Then
            mreceipttot = 0
        Else
            mreceipttot = Format(rsMfromtot.Fields("mfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rsVfromtot.Fields("vfromtot").Value) Then
            breceipttot = 0
        Else
            breceipttot = Format(rsVfromtot.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rsMtotot.Fields("mtotot").Value) Then
            mpaytot = 0
        Else
            mpaytot = Format(rsMtotot.Fields("mtotot").Value, "#########0.00")
        End If
        If IsDBNull(rsVtotot.Fields("vtotot").Value) Then
            bpaytot = 0
        Else
            bpaytot = Format(rsVtotot.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(rsJfromtot.Fields("vfromtot").Value) Then
            otherreceipttot = 0
        Else
            otherreceipttot = Format(rsJfromtot.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rsJtotot.Fields("vtotot").Value) Then
            otherpaytot = 0
        Else
            otherpaytot = Format(rsJtotot.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(rsffrom.Fields("vfromtot").Value) Then
            retAmt = 0
        Else
            retAmt = Format(rsffrom.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rsftot.Fields("vtotot").Value) Then
            reAmt = 0
        Else
            reAmt = Format(rsftot.Fields("vtotot").Value, "##########0.00")
        End If
        If IsDBNull(rsMJfromtot.Fields("vfromtot").Value) Then
            gppaytot = 0
        Else
            gppaytot = Format(rsMJfromtot.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rsMJtotot.Fields("vtotot").Value) Then
            gpreceipttot = 0
        Else
            gpreceipttot = Format(rsMJtotot.Fields("vtotot").Value, "##########0.00")
        End If
        ' The closing balance is the debits minus the credits. For example, an ob of 1000 plus
        ' sales of 500, less money receipts (cramount) of 300, gives 1200. Each term goes through
        ' Val, so every Double is turned into a string and parsed back as a number.
        closebalance = Val(mpaytot) + Val(bpaytot) + Val(otherpaytot) + Val(reAmt) + Val(gpreceipttot) + Val(ctrtot) + Val(transoutb2btot) + Val(ob) + Val(cshpurtot) + Val(purextot) + Val(transindbtot) + Val(cshsaletot) - (Val(mreceipttot) + Val(breceipttot) + Val(otherreceipttot) + Val(retAmt) + Val(gppaytot) + Val(purtot) + Val(cshpur) + Val(transoutcrtot) + Val(difftot) + Val(saleretot) + Val(drptot))
        ReturnBalance = closebalance
        ' A state of 1 means the connection is open. The earlier Exit Function paths close it
        ' before returning.
        If cn1.State = 1 Then
            cn1.Close()
        End If
    End Function
End Class
