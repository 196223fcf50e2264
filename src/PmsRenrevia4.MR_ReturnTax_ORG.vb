' Computes a party's tax-account balance over a date range from ledger sums and recomputed line
' taxes in an ADODB database. It opens its own connection from constring, looks the party up
' either in a clone of a caller-supplied party recordset or by query, and reads the year start
' from the company table. Depending on DC, one branch totals either the debit side (money,
' voucher, journal and mjournal debits, plus credit-note, purchase and transfer-in taxes) or the
' credit side (the matching credits, plus sale, transfer-out and debit-note taxes), taking each
' line's tax from MR_TaxCal_ORG. Both branches feed one signed formula, so debit totals come out
' positive and credit totals negative. If the connection is open, it is closed before each return.
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns the net tax-account balance between cdtt and cdtt2 for party acc. DC picks the side:
    ''' 1 for debit, 2 for credit. Any other DC value leaves every total at zero and returns "0.00".
    ''' The return type varies by path: Nothing when the party is not found or a statement failed, a numeric 0 when the
    ''' year starts after cdtt, otherwise a string with two decimals.
    ''' </summary>
    Function MR_ReturnTax_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, ByVal xMypara328 As ADODB.Recordset, ByVal mytxpln2 As Recordset, Optional ByVal xMytablep333 As Recordset = Nothing, Optional ByVal xMytablec11000 As Recordset = Nothing) As Object
        ' With Resume Next a failing statement is skipped and execution goes on; the Err.Number
        ' test near the end is what turns any such failure into an unassigned return value.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog()
        Dim MyCon As New ADODB.Connection
        ' One connection serves every query below, including those run when the caller supplies
        ' both cached recordsets.
        MyCon.Open(constring)
        Dim myTmptxrp As New ADODB.Recordset
        Dim MytTmptxrp As New ADODB.Recordset
        Dim mmfromtot As New ADODB.Recordset
        Dim vvfromtot As New ADODB.Recordset
        Dim SELVVFROMTOT15 As New ADODB.Recordset
        Dim SELMVFROMTOT11 As New ADODB.Recordset
        Dim mmtotot As New ADODB.Recordset
        Dim vtotot As New ADODB.Recordset
        Dim SELVVTOTDR15 As New ADODB.Recordset
        Dim SELMVTOTDR11 As New ADODB.Recordset
        Dim SELSAL As New ADODB.Recordset
        Dim depdatae, dbt_r As Date
        Dim finalitemamount, finaldisamount, finaltaxamount, finalsubtotval, finalTaxval As Double
        Dim tacc1 As String
        Dim purpr, itmdisrp As Double
        ' These totals are late-bound Objects: some receive two-decimal strings from Format and
        ' others numbers, and the final formula converts each with CDbl; any left unassigned is
        ' Nothing, which CDbl reads as 0.
        Dim sqlstr, cramount2, otvru, mtot, vtot, votot, mvotot, mtot1Amt, vtot1Amt, votot1Amt, frcnt As Object
        Dim mcrtot, vcrtot, jcrtot, mjcrtot, pvtot, purvru, vvtot, mmtot, cramount, ccrtot1, ddbtot As Object
        Dim cramount1, cramount11, tottaxtmp1, cnamt, ccrtot As Object
        Dim sch, itmdisamt, startposval1, lenpt, purpval, freeval, sumval As Object
        Dim Qtybill, Qtyfree, disper, tPurExc As Object
        finalitemamount = 0
        finaldisamount = 0
        finaltaxamount = 0
        finalsubtotval = 0
        finalTaxval = 0
        cramount2 = 0
        ' otvru stays 0 on every path; it is both the early return value and a zero term in the
        ' final formula.
        otvru = 0

        ' The filter is set on the clone rather than on xMytablep333 itself; RecordCount on the
        ' filtered clone then counts only rows whose pcode equals acc.
        If Not IsNothing(xMytablep333) Then
            myTmptxrp = Nothing
            myTmptxrp = New Recordset
            myTmptxrp = xMytablep333.Clone()
            myTmptxrp.Filter = "pcode =" & acc
        Else
            ' The static cursor gives a real RecordCount, which the party check below relies on.
            sqlstr = "select * from party where pcode=" & acc & " order by pname"
            myTmptxrp = Nothing
            myTmptxrp = New Recordset
            myTmptxrp.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' The company data is used only for its yearfrom field; a supplied recordset is cloned,
        ' otherwise the whole table is read.
        If Not IsNothing(xMytablec11000) Then
            MytTmptxrp = Nothing
            MytTmptxrp = New Recordset
            MytTmptxrp = xMytablec11000.Clone()
        Else
            sqlstr = "select * from company"
            MytTmptxrp = Nothing
            MytTmptxrp = New Recordset
            MytTmptxrp.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If


        ' No matching party ends the function before any ledger query, closing the connection
        ' first and leaving the return value unassigned.
        If myTmptxrp.RecordCount <= 0 Then
            If MyCon.State = 1 Then
                MyCon.Close()
                MyCon = Nothing
            End If
            Exit Function
        End If
        ' dbt_r holds the end of the range and depdatae, after the year-start test, its start;
        ' every query below filters between these two.
        dbt_r = cdtt2
        ' yearfrom is read from whichever company row the cursor is on, with no filter or search.
        depdatae = MytTmptxrp("yearfrom").Value
        ' Only cdtt is compared, so a range that starts before yearfrom is rejected even when
        ' cdtt2 lies inside the year.
        If (depdatae > cdtt) Then
            finalTaxval = otvru
            If MyCon.State = 1 Then
                MyCon.Close()
                MyCon = Nothing
            End If
            MR_ReturnTax_ORG = finalTaxval
            Exit Function
        End If
        ' From here depdatae is the range start, cdtt, not the year start.
        depdatae = cdtt
        ' Resetting these makes the terms of the branch not taken add 0 to the final formula;
        ' mjcrtot, mvotot and ddbtot are not reset here and rely on Nothing converting to 0.
        mtot = 0
        vtot = 0
        votot = 0
        mtot1Amt = 0
        vtot1Amt = 0
        votot1Amt = 0
        frcnt = 0
        mcrtot = 0
        vcrtot = 0
        jcrtot = 0
        cramount2 = 0
        pvtot = 0
        purvru = 0
        vvtot = 0
        mmtot = 0
        cramount = 0
        ccrtot1 = 0
        ' DC = 2 gathers the credit side: the four ledger credit sums and the taxes on sales,
        ' transfers out and debit notes, all later subtracted.
        If DC = 2 Then

            'oPPosit MONEY1  C
            sqlstr = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from " _
              & " [money] where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            ' Mid turns each Date into text in the current culture; characters 4-5, 1-2 and 7-10
            ' become month, day and year, so a dd/mm/yyyy rendering yields an #mm-dd-yyyy# literal
            ' for the between test. Every range below is built the same way.
            mmfromtot = Nothing
            mmfromtot = New Recordset
            ' A SUM over no matching rows still returns one row holding Null, which the IsDBNull
            ' tests further down turn into 0.
            mmfromtot.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'oPPosit VOucher1  C
            sqlstr = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from " _
              & " voucher where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            vvfromtot = Nothing
            vvfromtot = New Recordset
            vvfromtot.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            'DIDV C
            sqlstr = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from " _
              & " journal where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            SELVVFROMTOT15 = Nothing
            SELVVFROMTOT15 = New Recordset
            ' Journal and mjournal credits are read the same way into their own recordsets, each
            ' under the alias vfromtot.
            SELVVFROMTOT15.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            'DIDV C
            sqlstr = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from " _
              & " mjournal where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            SELMVFROMTOT11 = Nothing
            SELMVFROMTOT11 = New Recordset
            SELMVFROMTOT11.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' cramount2 collects the sale and transfer-out line taxes.
            cramount1 = 0
            cramount11 = 0
            tottaxtmp1 = 0
            'oppOsit sale c
            sqlstr = "select saledetail.rate,saledetail.orgrate as orgrate, " & _
            " saledetail.quantity,saledetail.freequantity,saledetail.mrp,saledetail.discountper,saledetail.taxper," & _
            "saledetail.disfornet,saledetail.discountrs,saledetail.orgmrp " & _
            " from  saledetail where invno in (select sale.invno " & _
            " from  sale where invdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "# )" & _
            " and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"
            ' Sale lines are kept only when their taxper is one of the tax names that taxplan
            ' assigns to account acc, so acc is matched against taxplan.account rather than a
            ' party code; sales carry no posting filter.
            SELSAL = Nothing
            SELSAL = New Recordset
            SELSAL.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The loop reads the recordset to EOF, and each row contributes one call to
            ' MR_TaxCal_ORG.
            Do Until SELSAL.EOF

                ' A nonzero orgmrp is used as the MRP argument, otherwise mrp; example: orgmrp 0
                ' and mrp 45 pass 45.
                cnamt = 0
                cnamt = SELSAL("orgmrp").Value
                If cnamt <> 0 Then
                    itmdisrp = cnamt
                Else
                    itmdisrp = SELSAL("mrp").Value
                End If
                ' The call gets the row's rate, the chosen MRP, billed and free quantities,
                ' discount percent and tax name, a zero seventh argument, acc, and disfornet plus
                ' discountrs as one discount amount, with orgrate passed further on.
                tottaxtmp1 = MR_TaxCal_ORG(SELSAL("rate").Value, itmdisrp, SELSAL("quantity").Value, SELSAL("freequantity").Value, SELSAL("discountper").Value, SELSAL("taxper").Value, 0, acc, 0, SELSAL("disfornet").Value + SELSAL("discountrs").Value, xMypara328, mytxpln2, SELSAL("orgrate").Value, 0, 0, constring)
                ' Each line's tax is rounded to two decimals before it is added, so the total is
                ' the sum of the rounded lines. Two lines of 0.125 each add up to 0.26, not 0.25.
                ' CDbl reads the text back in the culture Format wrote it in.
                cramount2 = cramount2 + CDbl(Format((tottaxtmp1), "###########0.00"))
                SELSAL.MoveNext()
            Loop

            ' Transfer-out lines count only when their header has postinginaccount set, and are
            ' taxed exactly as sale lines.
            sqlstr = "select transferoutdetail.rate,transferoutdetail.orgrate as orgrate, " & _
            "transferoutdetail.quantity,transferoutdetail.freequantity,transferoutdetail.mrp,transferoutdetail.discountper,transferoutdetail.taxper," & _
            "transferoutdetail.disfornet,transferoutdetail.discountrs,transferoutdetail.orgmrp " & _
            " from  transferoutdetail where invno in (select transferout.invno " & _
            " from  transferout where invdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "# and postinginaccount=true)" & _
            " and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"
            SELSAL = Nothing
            SELSAL = New Recordset
            SELSAL.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Do Until SELSAL.EOF

                cnamt = 0
                cnamt = SELSAL("orgmrp").Value
                If cnamt <> 0 Then
                    itmdisrp = cnamt
                Else
                    itmdisrp = SELSAL("mrp").Value
                End If
                tottaxtmp1 = MR_TaxCal_ORG(SELSAL("rate").Value, itmdisrp, SELSAL("quantity").Value, SELSAL("freequantity").Value, SELSAL("discountper").Value, SELSAL("taxper").Value, 0, acc, 0, SELSAL("disfornet").Value + SELSAL("discountrs").Value, xMypara328, mytxpln2, SELSAL("orgrate").Value, 0, 0, constring)
                cramount2 = cramount2 + CDbl(Format((tottaxtmp1), "###########0.00"))
                SELSAL.MoveNext()
            Loop

            ' ddbtot collects debit-note line taxes and is subtracted with the other credit-side
            ' totals.
            ddbtot = 0
            ccrtot = 0
            tottaxtmp1 = 0
            sqlstr = "select debitdetail.*  from  debitdetail where creditno in (select debit.creditno " & _
            " from  debit where creditdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#" & _
            " and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

            ' Debit notes match on taxtype instead of taxper and need postinginaccount on the
            ' header; every column is read because the rate depends on status.
            SELSAL = Nothing
            SELSAL = New Recordset
            SELSAL.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Do Until SELSAL.EOF
                ' Reset per row so a row's tax never carries over to the next.
                tottaxtmp1 = 0
                ' Statuses F, B and E derive a per-unit rate from rate1 and the scheme text; P
                ' uses the gap between rate2 and rate1.
                If SELSAL("status").Value = "F" Or SELSAL("status").Value = "B" Or SELSAL("status").Value = "E" Then

                    sch = SELSAL("scheme").Value

                    If sch = "" Then
                        itmdisamt = SELSAL("rate1").Value * SELSAL("quantity").Value
                    Else
                        ' A scheme of the form billed+free spreads rate1 over the free units too;
                        ' example: scheme 10+2 with rate1 12 gives purpval 10, freeval 2, sumval
                        ' 12, and a unit rate of 10 * 12 / 12 = 10.
                        startposval1 = InStr(sch, "+")
                        lenpt = Len(LTrim(RTrim(sch)))
                        purpval = Val(Mid(sch, 1, startposval1 - 1))
                        freeval = Val(Mid(sch, startposval1 + 1, lenpt))

                        sumval = purpval + freeval
                        itmdisamt = (((purpval * SELSAL("rate1").Value) / sumval) * SELSAL("quantity").Value)
                    End If
                    ' Multiplying by quantity and then dividing by it leaves purpr as a per-unit
                    ' rate.
                    purpr = itmdisamt / SELSAL("quantity").Value
                ElseIf SELSAL("status").Value = "P" Then

                    ' Example: rate2 15 and rate1 12 give a rate of 3.
                    purpr = SELSAL("rate2").Value - SELSAL("rate1").Value


                End If

                cnamt = 0
                cnamt = SELSAL("orgmrp").Value
                If cnamt <> 0 Then
                    itmdisrp = cnamt
                Else
                    itmdisrp = SELSAL("mrp").Value
                End If
                ' Debit-note lines pass zero for the extra-charge, discount-amount and orgrate
                ' arguments, and quantityfree supplies the free units.
                tottaxtmp1 = MR_TaxCal_ORG(purpr, itmdisrp, SELSAL("quantity").Value, SELSAL("quantityfree").Value, SELSAL("discountper").Value, SELSAL("taxtype").Value, 0, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
                ddbtot = ddbtot + CDbl(Format((tottaxtmp1), "###########0.00"))
                SELSAL.MoveNext()
            Loop
            ' A Null sum means no ledger row fell in the range, and it counts as 0.
            If IsDBNull(mmfromtot("mfromtot").Value) Then
                mcrtot = 0
            Else
                ' The totals are kept as two-decimal strings, and CDbl turns them back into numbers
                ' in the final sum.
                mcrtot = Format((mmfromtot("mfromtot").Value), "#########0.00")
            End If

            If IsDBNull(vvfromtot("vfromtot").Value) Then
                vcrtot = 0
            Else
                vcrtot = Format((vvfromtot("vfromtot").Value), "###########0.00")
            End If

            If IsDBNull(SELVVFROMTOT15("vfromtot").Value) Then
                jcrtot = 0
            Else
                jcrtot = Format((SELVVFROMTOT15("vfromtot").Value), "##########0.00")
            End If

            If IsDBNull(SELMVFROMTOT11("vfromtot").Value) Then
                mjcrtot = 0
            Else
                mjcrtot = Format((SELMVFROMTOT11("vfromtot").Value), "##########0.00")
            End If

        ElseIf DC = 1 Then
            ' DC = 1 gathers the debit side: the four ledger debit sums plus the taxes on credit
            ' notes, purchases and transfers in, all added in the final formula.
            sqlstr = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from " _
            & " [money] where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            mmtotot = Nothing
            mmtotot = New Recordset
            mmtotot.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)



            sqlstr = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from " _
              & " voucher where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            vtotot = Nothing
            vtotot = New Recordset
            vtotot.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' JOURANALDETAIL

            sqlstr = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from " _
              & " journal where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            SELVVTOTDR15 = Nothing
            SELVVTOTDR15 = New Recordset
            ' The journal and mjournal debit sums land in votot and mvotot.
            SELVVTOTDR15.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' MJOURANALDETAIL
            sqlstr = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from " _
              & " mjournal where mdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

            SELMVTOTDR11 = Nothing
            SELMVTOTDR11 = New Recordset
            SELMVTOTDR11.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'CREDITNOTE  creditdetai

            tottaxtmp1 = 0
            ccrtot = 0
            sqlstr = "select creditdetail.*  from  creditdetail where creditno in (select credit.creditno " & _
            " from  credit where creditdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#" & _
            " and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

            ' Credit notes are filtered and priced exactly as debit notes on the credit side, and
            ' their taxes are summed into ccrtot1.
            SELSAL = Nothing
            SELSAL = New Recordset
            SELSAL.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Do Until SELSAL.EOF

                If SELSAL("status").Value = "F" Or SELSAL("status").Value = "B" Or SELSAL("status").Value = "E" Then
                    sch = SELSAL("scheme").Value

                    If sch = "" Then
                        itmdisamt = SELSAL("rate1").Value * SELSAL("quantity").Value
                    Else
                        startposval1 = InStr(sch, "+")
                        lenpt = Len(LTrim(RTrim(sch)))
                        purpval = Val(Mid(sch, 1, startposval1 - 1))
                        freeval = Val(Mid(sch, startposval1 + 1, lenpt))

                        sumval = purpval + freeval
                        itmdisamt = (((purpval * SELSAL("rate1").Value) / sumval) * SELSAL("quantity").Value)
                    End If
                    purpr = itmdisamt / SELSAL("quantity").Value
                ElseIf SELSAL("status").Value = "P" Then

                    purpr = SELSAL("rate2").Value - SELSAL("rate1").Value

                End If
                cnamt = 0
                cnamt = SELSAL("orgmrp").Value
                If cnamt <> 0 Then
                    itmdisrp = cnamt
                Else
                    itmdisrp = SELSAL("mrp").Value
                End If
                tottaxtmp1 = MR_TaxCal_ORG(purpr, itmdisrp, SELSAL("quantity").Value, SELSAL("quantityfree").Value, SELSAL("discountper").Value, SELSAL("taxtype").Value, 0, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
                ccrtot1 = ccrtot1 + CDbl(Format((tottaxtmp1), "###########0.00"))
                SELSAL.MoveNext()
            Loop
            ' cramount collects purchase and transfer-in line taxes and is added, whereas
            ' cramount2 on the credit side is subtracted.
            cramount1 = 0
            cramount11 = 0
            tottaxtmp1 = 0

            sqlstr = "select purchasedetail.qtybilled,purchasedetail.qtyfree,purchasedetail.purchaserate,purchasedetail.discountper,purchasedetail.mrp,purchasedetail.excise," & _
            "purchasedetail.CstSuffered,purchasedetail.taxper,purchasedetail.orgmrp" & _
            " from  purchasedetail where sno in (select purchase.sno" & _
            " from  purchase where sdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "#)" & _
            " and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

            ' Purchase lines match taxper against acc's taxplan names, with no posting filter, and
            ' the date test is on the header's sdate.
            SELSAL = Nothing
            SELSAL = New Recordset
            SELSAL.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Do Until SELSAL.EOF

                Qtybill = SELSAL("qtybilled").Value
                Qtyfree = SELSAL("qtyfree").Value
                purpr = SELSAL("purchaserate").Value
                disper = SELSAL("discountper").Value
                cnamt = 0
                cnamt = SELSAL("orgmrp").Value
                If cnamt <> 0 Then
                    itmdisrp = cnamt
                Else
                    itmdisrp = SELSAL("mrp").Value
                End If
                tPurExc = SELSAL("Excise").Value + SELSAL("CstSuffered").Value ''sUM UP exc and cst both 
                tacc1 = SELSAL("taxper").Value
                ' Purchases pass excise plus CstSuffered as the seventh argument, where sales and
                ' notes pass 0, and pass billed quantity as the quantity.
                tottaxtmp1 = MR_TaxCal_ORG(SELSAL("purchaserate").Value, itmdisrp, SELSAL("qtybilled").Value, SELSAL("qtyfree").Value, SELSAL("discountper").Value, tacc1, SELSAL("excise").Value + SELSAL("cstsuffered").Value, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
                cramount = Val(cramount) + CDbl(Format((tottaxtmp1), "###########0.00"))
                SELSAL.MoveNext()
            Loop

            sqlstr = "select transferindetail.qtybilled,transferindetail.qtyfree,transferindetail.purchaserate,transferindetail.discountper,transferindetail.mrp,transferindetail.excise," & _
            "transferindetail.CstSuffered,transferindetail.Taxper, Transferindetail.orgmrp" & _
            " from  transferindetail where sno in (select transferin.sno" & _
            " from  transferin where sdate between #" & Mid(depdatae, 4, 2) & "-" & Mid(depdatae, 1, 2) & "-" & Mid(depdatae, 7, 4) & "# and #" _
             & Mid(dbt_r, 4, 2) & "-" & Mid(dbt_r, 1, 2) & "-" & Mid(dbt_r, 7, 4) & "# and postinginaccount = true)" & _
            " and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")"

            ' Transfers in are handled as purchases, but only when the header has postinginaccount
            ' set.
            SELSAL = Nothing
            SELSAL = New Recordset
            SELSAL.Open(sqlstr, MyCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Do Until SELSAL.EOF

                Qtybill = SELSAL("qtybilled").Value
                Qtyfree = SELSAL("qtyfree").Value
                purpr = SELSAL("purchaserate").Value
                disper = SELSAL("discountper").Value
                cnamt = 0
                cnamt = SELSAL("orgmrp").Value
                If cnamt <> 0 Then
                    itmdisrp = cnamt
                Else
                    itmdisrp = SELSAL("mrp").Value
                End If
                tPurExc = SELSAL("Excise").Value + SELSAL("CstSuffered").Value ''sUM UP exc and cst both 
                tacc1 = SELSAL("taxper").Value
                tottaxtmp1 = MR_TaxCal_ORG(SELSAL("purchaserate").Value, itmdisrp, SELSAL("qtybilled").Value, SELSAL("qtyfree").Value, SELSAL("discountper").Value, tacc1, SELSAL("excise").Value + SELSAL("cstsuffered").Value, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
                cramount = cramount + CDbl(Format((tottaxtmp1), "###########0.00"))
                SELSAL.MoveNext()
            Loop
            tottaxtmp1 = 0

            ' Each debit sum becomes a two-decimal string, or 0 when no row matched.
            If IsDBNull(mmtotot("mtotot").Value) Then
                mtot = 0
            Else
                mtot = Format((mmtotot("mtotot").Value), "##########0.00")
            End If

            If IsDBNull(vtotot("vtotot").Value) Then
                vtot = 0
            Else
                vtot = Format((vtotot("vtotot").Value), "#########0.00")
            End If
            If IsDBNull(SELVVTOTDR15("vtotot").Value) Then
                votot = 0
            Else
                votot = Format((SELVVTOTDR15("vtotot").Value), "##########0.00")
            End If

            If IsDBNull(SELMVTOTDR11("vtotot").Value) Then
                mvotot = 0
            Else
                mvotot = Format((SELMVTOTDR11("vtotot").Value), "##########0.00")
            End If

        End If
        ' mmtot, vvtot and votot1Amt are zeroed just before the formula; together with mtot1Amt,
        ' vtot1Amt, otvru, pvtot and purvru they are 0 on every path, so their terms add nothing.
        mmtot = 0
        vvtot = 0
        votot1Amt = 0

        ' Only one branch filled its totals, so the sign shows the side: DC = 1 with mtot 50.00,
        ' ccrtot1 3.00 and cramount 12.00 gives 65; DC = 2 with mcrtot 100.00, cramount2 20.00 and
        ' ddbtot 5.00 gives 0 - 125 = -125.
        finalTaxval = CDbl(mtot) + CDbl(vtot) + CDbl(votot) + CDbl(mvotot) + CDbl(mtot1Amt) + CDbl(vtot1Amt) + CDbl(otvru) + CDbl(votot1Amt) + CDbl(ccrtot1) + CDbl(cramount) - (CDbl(mcrtot) + CDbl(vcrtot) + CDbl(jcrtot) + CDbl(mjcrtot) + CDbl(cramount2) + CDbl(pvtot) + CDbl(purvru) + CDbl(vvtot) + CDbl(mmtot) + CDbl(ddbtot))

        ' The connection is closed before the error test, so it is released even when a statement
        ' failed.
        If MyCon.State = 1 Then
            MyCon.Close()
            MyCon = Nothing
        End If
        ' An error skipped by Resume Next still leaves Err.Number set, so the function leaves
        ' without assigning a result.
        If Err.Number <> 0 Then
            Exit Function
        End If
        ' Example: -125 is returned as the string -125.00, with the decimal separator of the
        ' current culture.
        MR_ReturnTax_ORG = Format(finalTaxval, "##########0.00")
    End Function

End Class
