Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Writes one temp4 row per tax component for every taxable line from sales, transfer-outs,
    ''' debits and reverse-charge purchases, vouchers and journals dated P_Dt1 to P_Dt2, then one
    ''' row per advance-payment receipt. Rows are only added here; nothing in this method clears
    ''' temp4 first. Both dates go unchanged into Jet #...# literals, so they must already be in a
    ''' form Jet reads.
    ''' </summary>
    Public Sub RG_PrepareOutputTax_Original(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
        ' A connection or query that cannot open raises to the caller; a failing step while the
        ' rows are worked out (a NULL field) is skipped.
        On Error GoTo 0
        ' A '#' inside either date would close the Jet date literal early, so such input returns
        ' before any connection is opened. Prefixing "" turns Nothing into an empty string.
        If InStr("" & P_Dt1, "#") > 0 OrElse InStr("" & P_Dt2, "#") > 0 Then Exit Sub
        Dim Conn As New ADODB.Connection
        Conn.Open(constring)
        Dim rsTemp As New ADODB.Recordset
        Dim rsTemp2 As New ADODB.Recordset
        Dim rsTemp23 As New ADODB.Recordset
        Dim accno As String = ""
        Dim rscnt As New ADODB.Recordset
        Dim query As Object
        ' The account list comes from sale lines only. A tax account used only by transfer-outs,
        ' debits or reverse-charge rows is absent from it, so the party lookup built from it later
        ' finds no match for those components.
        query = "SELECT  distinct taxplan.account FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN taxplan ON saledetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        rscnt.Open(query, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Codes are joined unquoted, so accounts 101 and 205 give "101,205". That text goes
        ' straight into IN (...) below, so the codes must be numeric.
        Do While Not rscnt.EOF
            If accno = "" Then
                accno = rscnt("account").Value
            Else
                accno = accno & "," & rscnt("account").Value
            End If
            rscnt.MoveNext()
        Loop
        ' With no sale tax account in range, the line-level pass is skipped entirely and only
        ' advance-payment rows are written.
        If accno = "" Then GoTo AdvanceTax
        Dim Recordcount As Object
        query = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & accno & ")"

        rsTemp2.Open(query, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Recordcount = rsTemp2("qq").Value
        If rsTemp2.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp2.Close()
        ' rsTemp2 stays open as a lookup list for the whole run. Each tax component rescans it
        ' from the first row to find the party whose name matches the component's account.
        rsTemp2.Open("select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & accno & ") order by pcode", Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        '20 IS FOR SUNDRY DEBTORS

        Dim query1 As Object
        Dim query2 As Object
        Dim query23 As Object
        Dim query24 As Object
        Dim query3a As Object
        Dim query3 As Object
        Dim query4 As Object
        Dim taxon As Object
        Dim taxonFree As Object
        Dim lamount As Object
        Dim ppp As Object
        Dim statusstr As Object
        Dim disc As Object
        Dim sur As Object
        Dim taxper As Object
        Dim quantity As Object
        Dim qtyfree As Object
        Dim rate As Object
        Dim disipr As Object
        Dim discr As Object
        Dim mrprate As Object
        Dim mrp As Object
        Dim partdat As Object
        Dim vatduty As Object
        Dim surcharge As Object
        Dim lsurcharge As Object
        Dim subsur As Object
        Dim nsurcharge As Object
        Dim taxtosum As Object
        Dim taxsurcode As Object
        Dim after As Object
        Dim calcon As Object
        Dim lessper As Object
        Dim value As Object
        Dim chargeable As Object
        Dim freeup As Object
        Dim schd_disc As Object
        Dim taxcalc As Object
        Dim laddv As Object
        Dim cursur As Object
        Dim i As Object
        Dim j As Object
        ' Each source query below must return the same thirteen columns in the same order, because
        ' UNION ALL pairs them by position. Sources without a column supply 0 for it, such as
        ' disfornet and discountrs for debits, and orgmrp and OrgRate for the reverse-charge rows.
        query1 = "SELECT invdate, saledetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        query2 = "SELECT invdate,transferoutdetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        query23 = "SELECT creditdate as invdate,debitdetail.amount,discount,taxtype as taxper, quantity,quantityfree as freequantity, rate1 as  rate, discountper, 0 as disfornet , 0 as discountrs, orgmrp, mrp, OrgRate FROM debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno WHERE isnull(taxtype)=false and creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        ' Reverse-charge purchases count only for product GST categories 0 and 1. The voucher and
        ' journal queries after it take ProductServe category 1 with voucherstate 2 and their own
        ' invtype tag.
        query24 = "SELECT purchase.sdate as invdate,purrevchargedetail.total AS amount,purrevchargedetail.discountamount AS discount,purrevchargedetail.taxplan AS taxper, quantity, purrevchargedetail.freequantity ,purrevchargedetail.purchaserate AS rate,purrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,purrevchargedetail.mrp,0 as  OrgRate FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno ) INNER JOIN product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and purrevchargedetail.invtype='PUR' and product.gstProdCategory in (0,1)"
        query3a = "SELECT voucher.mdate as invdate,voucherrevchargedetail.total AS amount,voucherrevchargedetail.discountamount AS discount,voucherrevchargedetail.taxplan AS taxper, quantity, voucherrevchargedetail.freequantity ,voucherrevchargedetail.purchaserate AS rate,voucherrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,voucherrevchargedetail.mrp,0 as  OrgRate FROM (voucher INNER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) INNER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and voucherrevchargedetail.invtype='VHR' "
        query3 = "SELECT Mjournal.mdate as invdate,mjournalrevchargedetail.total AS amount,mjournalrevchargedetail.discountamount AS discount,mjournalrevchargedetail.taxplan AS taxper, quantity, mjournalrevchargedetail.freequantity ,mjournalrevchargedetail.purchaserate AS rate,mjournalrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,mjournalrevchargedetail.mrp,0 as  OrgRate FROM (Mjournal INNER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) INNER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and mjournalrevchargedetail.invtype='MJRL'"
        query4 = query1 & " union all " & query2 & " union all " & query23 & " union all " & query24 _
            & " union all " & query3a & " union all " & query3
        ' A static cursor gives a real RecordCount for the empty test below and a fixed result
        ' while temp4 is written on the same connection.
        rsTemp.Open(query4, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next

        If rsTemp.RecordCount = 0 Then GoTo AdvanceTax

        Dim RecPos As Object
        Do While Not rsTemp.EOF
            Const DividebyHundred As Integer = 100
            ' The progress window is opened on the first row only. From the second row on,
            ' pmsProcessStatus is polled, and a True result jumps to CloseConn. That jump skips
            ' the advance-tax section and pmsCloseProcess but still closes the connection.
            RecPos = rsTemp.AbsolutePosition
            If Val(RecPos) = 1 Then
                ppp = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", "Output Tax Preparation.....")
            Else
                If SK_ModGlobal.pmsProcessStatus(ppp, "") Then GoTo CloseConn
            End If
            statusstr = "Gathering Information....."
            lamount = rsTemp!amount.Value
            disc = Val("" & rsTemp!discount.Value)
            sur = 0
            taxper = rsTemp!taxper.Value
            quantity = rsTemp!quantity.Value
            qtyfree = Val("" & rsTemp!freequantity.Value)
            rate = rsTemp!rate.Value
            disipr = rsTemp!discountper.Value
            ' A flat discount is the sum of the two amount columns. When positive, it replaces the
            ' percentage discount for rate-based tax.
            discr = rsTemp!disfornet.Value + rsTemp!discountrs.Value
            mrprate = 0
            mrprate = rsTemp!orgmrp.Value
            ' The original mrp wins when it is non-zero. For example, orgmrp 0 with mrp 50 gives
            ' 50, while orgmrp 48 gives 48.
            If Val(mrprate) <> 0 Then
                mrp = Val(mrprate)
            Else
                mrp = rsTemp!mrp.Value
            End If
            If rsTemp23.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp23.Close()
            ' Loads every component of the line's tax plan in orderby sequence, with the account
            ' party name as tx. The order matters because later components build on tax already
            ' added by earlier ones.
            rsTemp23.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim("" & taxper)), "'", "''") & "' order by orderby", Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' The helper receives the component recordset, so the recordset is rewound right after
            ' it so the component loop starts at the first component.
            rate = RG_GetSaleRate(CDbl(rsTemp("orgrate").Value), CDbl(rsTemp("rate").Value), rsTemp23)
            If rsTemp23.RecordCount > 0 Then rsTemp23.MoveFirst()
            ' These totals are reset for each source line, so tax from one line never flows into
            ' the next line's components.
            surcharge = 0
            vatduty = 0
            lsurcharge = 0
            partdat = 0
            subsur = 0
            taxtosum = 0
            sur = 0
            nsurcharge = 0
            Dim cummper As Object
            cummper = 0
            Do While Not rsTemp23.EOF
                cummper = cummper + partdat
                taxsurcode = rsTemp23!taxsur.Value
                after = rsTemp23!afterbefore.Value
                taxon = rsTemp23!taxonrate.Value
                taxonfree = rsTemp23!taxonfree.Value
                calcon = rsTemp23!calculateon.Value
                lessper = rsTemp23!lessperonamt.Value

                ' taxonrate picks the base. 1 is rate times quantity with discount, 2 is mrp times
                ' quantity with no discount, and 3 backs the tax out of mrp. For 3, percent 5, mrp
                ' 105 and quantity 2 give 100/105*105*2 = 200. A True taxonfree adds the free
                ' quantity to the count.
                Select Case taxon
                    Case 1
                        If taxonfree = False Then
                            value = rate * quantity
                            chargeable = rate * quantity
                        Else
                            value = rate * (quantity + qtyfree)
                            chargeable = rate * (quantity + qtyfree)
                        End If
                        If discr > 0 Then
                            disc = discr
                        Else
                            ' For example, chargeable 200 with discountper 10 gives a discount of
                            ' 20.
                            disc = (chargeable * disipr) / DividebyHundred
                        End If
                    Case 2
                        If taxonfree = False Then
                            value = mrp * quantity
                        Else
                            value = mrp * (quantity + qtyfree)
                        End If
                        disc = 0
                    Case 3
                        If taxonfree = False Then
                            value = (100 / (100 + Val(rsTemp23!percent.Value))) * mrp * quantity
                        Else
                            value = (100 / (100 + Val(rsTemp23!percent.Value))) * mrp * (quantity + qtyfree)
                        End If
                        disc = 0
                End Select
                ' Unless calculateon is 2, the tax already added by earlier components of this
                ' plan (partdat) joins the base. A value of 1000 after a first component of 50
                ' becomes 1050 for the second.
                If calcon = 2 Then
                    value = value
                Else
                    value = value + partdat
                End If
                ' lessperonamt trims the base by a percentage, so 1050 with 10 becomes 945.
                If lessper <> 0 Then
                    value = value - (value * lessper / DividebyHundred)
                End If
                If taxon = 1 Then
                    If freeup <> 0 Then
                        value = value + (freeup * quantity)
                    End If
                End If
                If schd_disc > 0 Then
                    disc = disc - ((disc * schd_disc) / DividebyHundred)
                End If
                surcharge = 0


                taxcalc = value
                taxtosum = taxcalc

                ' A component with a negative percent writes no row and changes no totals.
                If Val(rsTemp23!percent.Value) >= 0 Then
                    ' For taxsur 2 the base is tax rather than value. It is subsur, the first tax
                    ' produced for the line, when calculateon is 2, and otherwise the running tax
                    ' total sur.
                    If rsTemp23!taxsur.Value = 2 Then
                        If calcon = 2 Then
                            taxtosum = subsur
                        Else
                            taxtosum = sur
                        End If
                    End If
                    ' afterbefore 1 applies the tax after the discount; any other value taxes the
                    ' full base.
                    If rsTemp23!afterbefore.Value = 1 Then
                        laddv = taxtosum - disc
                    Else
                        laddv = taxtosum
                    End If

                    If rsTemp23!afterbefore.Value = 1 Then
                        ' A taxsur 3 component lowers taxcalc instead of adding tax. It leaves
                        ' surcharge at the 0 set above and vatduty at its last value for this
                        ' line, so the row written for it carries those.
                        If rsTemp23!taxsur.Value = 3 Then
                            nsurcharge = sur - nsurcharge + ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred
                            cursur = cursur + ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred

                            taxcalc = taxcalc - ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred
                        Else
                            ' Worked case: base 1000, discount 100 and percent 5 give (900*5)/100
                            ' = 45. So surcharge is 45, vatduty is 900, partdat grows by 45 and
                            ' taxcalc becomes 1045.
                            sur = sur - nsurcharge + ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred
                            partdat = partdat + ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred
                            surcharge = (taxtosum - disc) * rsTemp23!percent.Value / DividebyHundred
                            taxcalc = taxcalc + ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred
                            vatduty = taxtosum - disc
                        End If
                    Else
                        If rsTemp23!taxsur.Value = 3 Then
                            nsurcharge = sur - nsurcharge + ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred
                            cursur = cursur + ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred
                            taxcalc = taxcalc - ((taxtosum - disc) * rsTemp23!percent.Value) / DividebyHundred

                        Else
                            ' Same as the after-discount case, but on the undiscounted base: base
                            ' 1000 at 5 percent gives 50, with vatduty 1000.
                            sur = sur - nsurcharge + (taxtosum * rsTemp23!percent.Value) / DividebyHundred
                            partdat = partdat + (taxtosum * rsTemp23!percent.Value) / DividebyHundred
                            surcharge = (taxtosum * rsTemp23!percent.Value) / DividebyHundred
                            taxcalc = taxcalc + (taxtosum * rsTemp23!percent.Value) / DividebyHundred
                            vatduty = taxtosum
                        End If
                    End If

                    ' subsur is captured once per line, from the first component that leaves
                    ' partdat non-zero. Later taxsur 2 components with calculateon 2 use it as
                    ' their base.
                    If subsur = 0 Then subsur = partdat
                    If rsTemp23!taxsur.Value = 1 Then
                        taxtosum = taxcalc
                    Else
                        If rsTemp23!taxsur.Value = 3 Then
                            taxtosum = taxcalc
                        End If
                    End If

                    j = 0
                    i = 1
                    If rsTemp2.RecordCount > 0 Then rsTemp2.MoveFirst()
                    ' One row is inserted for every listed party whose name equals tx, so two
                    ' parties with the same name both get a row. string2 is 'S', string3 the
                    ' document date, string1 the name, double1 the party code, double2 the taxable
                    ' value and double3 the tax, both rounded to two decimals by Format.
                    Do While Not rsTemp2.EOF()
                        If rsTemp23!tx.Value = rsTemp2!pname.Value Then
                            Conn.Execute("INSERT INTO temp4(string2,string3,string1,double1,double2,double3)values('S','" & rsTemp!invdate.Value & "','" & Replace("" & rsTemp23!tx.Value, "'", "''") & "'," & rsTemp2!pcode.Value & "," & Format(Val(vatduty), "########0.00") & "," & Format(Val(surcharge), "########0.00") & ")")
                        End If
                        i = i + 1
                        rsTemp2.MoveNext()
                    Loop
                End If

                rsTemp23.MoveNext()
            Loop
            rsTemp.MoveNext()
        Loop
' Reached after the line pass, or directly when no sale tax account or no taxable line exists in
' range.
AdvanceTax:

        ' Handles advance-payment receipts from money and Mjournal. Where GSTTYPE is not 1, the
        ' tax is computed as amount*percent/100, so 10000 at 18 gives 1800. Where GSTTYPE is 1,
        ' the stored AdvanceTaxAmount is taken as is.
        query = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, (money.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        query1 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, (Mjournal.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        query2 = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, [money].AdvanceTaxAmount as taxamt  FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        query23 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, Mjournal.AdvanceTaxAmount as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
        ' Error trapping is off only while the union opens, so a bad query raises to the caller.
        ' The row inserts after it run under Resume Next again.
        On Error GoTo 0
        rsTemp.Open(query & " UNION ALL " & query1 & " UNION ALL " & query2 & " UNION ALL " & query23, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next


        Do While Not rsTemp.EOF
            vatduty = rsTemp!AdvanceTaxOnAmount.Value
            surcharge = rsTemp!taxamt.Value
            ' Uses the same temp4 layout as the line rows, with the advance base as double2 and
            ' its tax as double3.
            Conn.Execute("INSERT INTO temp4(string2,string3,string1,double1,double2,double3)values('S','" & rsTemp!mdate.Value & "','" & Replace("" & rsTemp!pname.Value, "'", "''") & "'," & rsTemp!pcode.Value & "," & Format(Val(vatduty), "########0.00") & "," & Format(Val(surcharge), "########0.00") & ")")

            rsTemp.MoveNext()
        Loop
        ' Not reached when the progress check jumps to CloseConn, though the connection is closed
        ' on both paths.
        SK_ModGlobal.pmsCloseProcess(ppp)
CloseConn:
        Conn.Close()


    End Sub

End Class
