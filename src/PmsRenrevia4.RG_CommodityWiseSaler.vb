' Builds a commodity-wise sale register for a date range in two passes over the database. The
' first pass reads one row per sale line per tax plan, works out the taxable amount and tax for
' each row, and adds them into Invtaxdetail scratch rows of Type 99 keyed by invoice, tax account
' and product pack, after deleting the Type 99 rows of earlier runs. The second pass reads those
' rows back in invoice order and fills the form's grid with a header row per invoice, a row per
' product, a yellow subtotal for invoices with more than one product, and a grand total. Many
' running variables carry values from one row to the next (prevRecPos, Prev_Pno1,
' taxableAmt12charge, Prevtaxableamt12), so both passes depend on the row order of their queries.
' Tax rows whose account name starts with "SAT" go to the SAT column and all others to the VAT
' column.
Partial Public Class PmsRenrevia4
    Public Sub RG_CommodityWiseSaler(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String)
        ' With this in force, any runtime error, such as a failed open or a null field compared
        ' with "", makes execution carry on with the next statement instead of leaving the method,
        ' so the grid can be filled from partial data.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim Ucon As New ADODB.Connection

        ' This one connection serves the delete, both queries and every per-row lookup and write,
        ' and it is closed only at the end of the method.
        Ucon.Open(constring)

        Dim str, PrevAccname, PrevInvno, PrevPrdName, Prv_Prdname, Prv_InvDate, Inv_no, prv_partyphone, Chk_Taxper, Taxper_Tax As String
        Dim Cur_invno, Prev_Pno1, prev_invno1, chk_invno, Chk_Pno1, prv_batch, x, Prv_rate5, prevacccat As String
        Dim Totalsum, taxableAmt12charge, PrevPercComp, prevLessPerOnAmt, Prevaccno, Crnt_taxamt, Crnt_taxonamt, prevRecPos, prevStpTaxAmt, taxonamt6 As Double
        Dim taxableamt6charge, Prevtaxableamt12, taxamtA, Prv_TotalSaleQty, prv_taxon12, prv_taxon11, taxonamtA, prv_taxable, prv_mrpnew, Prv_taxon13 As Double
        Dim prevTotDiscAmt, taxl, NewTaxOnAMt, PNetValue, prv_taxsur, prv_afterbefore, prv_taxon_rate, prevtaxonfree, prv_calculateon, prv_lessperonamt As Double
        Dim Prv_prodno As String, Prv_Salequantity, Prv_prate1, PSchDisc, NetPercent, TaxPercent, Prv_Mrp As Double, prv_prdcode, prv_name, prv_partyadd1, tmphsn As String, prevgrossamt As Double
        Dim qty5, PrdCount, taxonamt5, InvQty, taxamt5, Prv_GrandTotal_taxonamt, Prev_vatamt5, grand_totalpracno_Qty, Prev_staxamt5, prevvatamt6, TotalSaleAmount As Double
        Dim Type1, RCnt, prv_srno1, Rowcnt As Integer
        Dim opqty As Long

        Dim Prd_Rec, rs_GST As New ADODB.Recordset

        ' Type 99 marks the scratch rows this report owns in Invtaxdetail; the delete, the lookup
        ' in the loop, the inserted rows and the second query must all use the same value.
        Type1 = 99
        str = ""
        ' Each row is one tax plan applied to one sale line (RecPos). The loop depends on the
        ' ORDER BY: the lines of an invoice arrive together, and all tax rows of a line together,
        ' in Taxplan.orderby order. That way a surcharge row comes after the tax it is based on.
        ' The dates go inside # delimiters, so p_Dt1 and p_Dt2 must be in a date form the database reads.
        str = "SELECT Batchno,Sale.invno, Sale.pcode, Sale.invdate, Saledetail.RecPos AS RecPos, product.ProdPack AS Pno1, Saledetail.taxper AS Taxper, Taxplan.account AS Accno, party_1.pname AS Accname, Taxplan.orderby AS Slno, Taxplan.TaxOnRate AS TaxOnRate, Taxplan.TaxOnFree AS TaxonFree, Sum(Saledetail.quantity) AS Qty, Sum(Saledetail.freequantity) AS Free, Saledetail.rate AS Rate, Saledetail.mrp AS Mrp, Sum(Saledetail.discount) AS Discount, Taxplan.percent AS [percent], Taxplan.afterbefore AS afterbefore, Taxplan.LessPerOnAmt AS LessPerOnAmt, Taxplan.CalculateOn AS CalculateOn, Taxplan.reimbursable AS reimbursable, Taxplan.taxsur AS taxsur, party.bstno, party_1.accountorder, party.pname, party.address1, party.phone1, Sale.gross FROM ((((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.invno = Saledetail.invno) INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode) LEFT JOIN product ON Saledetail.pno1 = product.pno1 WHERE (((Sale.invdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "#)) and product.ProdPack<> '' GROUP BY Batchno,Sale.invno, Sale.pcode, Sale.invdate, Saledetail.RecPos, product.ProdPack, Saledetail.taxper, Taxplan.account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Saledetail.rate, Saledetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.LessPerOnAmt, Taxplan.CalculateOn, Taxplan.reimbursable, Taxplan.taxsur, party.bstno, party_1.accountorder, party.pname, party.address1, party.phone1, Sale.gross ORDER BY Sale.invno, Saledetail.RecPos, Saledetail.taxper, Taxplan.orderby"

        Prd_Rec = Nothing
        Prd_Rec = New ADODB.Recordset
        ' A static cursor is opened so the whole result can be walked with MoveNext until EOF.
        Prd_Rec.Open(str, Ucon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Totalsum = 0
        taxableAmt12charge = 0
        prv_taxon11 = 0
        prv_taxable = 0
        prv_taxon12 = 0
        prv_mrpnew = 0
        Prv_taxon13 = 0
        prevTotDiscAmt = 0
        taxl = 0
        NewTaxOnAMt = 0
        PNetValue = 0
        prevRecPos = 0
        Prv_TotalSaleQty = 0
        opqty = 0

        rs_GST = Nothing
        rs_GST = New ADODB.Recordset
        ' Old Type 99 rows must go first, because the lookup in the loop adds new amounts onto any
        ' row it finds; without the delete, totals from a previous run would be added in again.
        rs_GST.Open("Delete * From Invtaxdetail Where Type = 99", Ucon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)

        While Prd_Rec.EOF = False
            Cur_invno = Prd_Rec.Fields("invno").Value
            chk_invno = Prd_Rec.Fields("invno").Value
            ' A new invoice resets the pack's running quantity and forgets the previous pack, so
            ' the first line of an invoice always starts a new pack even if the last invoice ended
            ' with the same pack.
            If chk_invno <> prev_invno1 Then
                Prv_TotalSaleQty = 0
                Prev_Pno1 = ""
            End If
            prev_invno1 = Prd_Rec.Fields("invno").Value
            Chk_Pno1 = Prd_Rec.Fields("Pno1").Value
            ' When the pack changes, the amounts read from an existing scratch row and the running
            ' quantity start again from zero.
            If Chk_Pno1 <> Prev_Pno1 Then
                taxonamtA = 0
                taxamtA = 0
                Prv_TotalSaleQty = 0
            End If
            ' A change of RecPos means a new sale line. Its quantity is added once, not once per
            ' tax row: a line of 10 with a VAT and a SAT row adds 10, and a following line of 5
            ' for the same pack makes 15. The surcharge bases are cleared so a surcharge never
            ' uses the tax of an earlier line.
            If prevRecPos <> Prd_Rec.Fields("RecPos").Value Then
                taxableAmt12charge = 0
                Prevtaxableamt12 = 0
                prevStpTaxAmt = 0
                Prv_TotalSaleQty = Prv_TotalSaleQty + Prd_Rec.Fields("Qty").Value
            End If

            ' Despite the prv and prev prefixes, these variables hold values of the current row.
            prv_taxsur = Prd_Rec.Fields("taxsur").Value
            prv_afterbefore = Prd_Rec.Fields("afterbefore").Value
            prv_taxon_rate = Prd_Rec.Fields("taxonrate").Value
            prevtaxonfree = Prd_Rec.Fields("taxonfree").Value
            prv_calculateon = Prd_Rec.Fields("calculateon").Value
            prv_lessperonamt = Prd_Rec.Fields("LessPerOnAmt").Value
            prevacccat = Prd_Rec.Fields("accountorder").Value

            ' Per-row working amounts are cleared so nothing from the previous tax row leaks into
            ' this one.
            prv_taxon11 = 0
            prv_taxable = 0
            prv_taxon12 = 0
            prv_mrpnew = 0
            Prv_taxon13 = 0
            prevTotDiscAmt = 0
            taxl = 0
            NewTaxOnAMt = 0
            PNetValue = 0
            ' prevRecPos is updated here, after the check above, so the next row compares against
            ' this row's line.
            prevRecPos = Prd_Rec.Fields("RecPos").Value

            If Prd_Rec.Fields("Pno1").Value <> "" Then
                Prv_prodno = Prd_Rec.Fields("Pno1").Value
            Else
                Prv_prodno = 0
            End If

            If Prd_Rec.Fields("Batchno").Value <> "" Then
                prv_batch = Prd_Rec.Fields("Batchno").Value
            Else
                prv_batch = ""
            End If

            If Prd_Rec.Fields("Rate").Value <> "" Then
                Prv_prate1 = Format(Prd_Rec.Fields("Rate").Value, "########0.00##")
            Else
                Prv_prate1 = 0
            End If

            If Prd_Rec.Fields("Mrp").Value <> "" Then
                Prv_Mrp = Format(Prd_Rec.Fields("Mrp").Value, "########0.00##")
            Else
                Prv_Mrp = 0
            End If

            ' x joins pack, batch, rate and MRP into one key; a change of this key, or of the tax
            ' name below, clears taxableamt6charge and taxonamt6.
            x = Prv_prodno & prv_batch & Prv_prate1 & Prv_Mrp

            If x <> Prv_rate5 Then
                taxableamt6charge = 0
                taxonamt6 = 0
            End If
            Prv_rate5 = Prv_prodno & prv_batch & Prv_prate1 & Prv_Mrp

            Taxper_Tax = Prd_Rec.Fields("Taxper").Value

            If Taxper_Tax <> Chk_Taxper Then
                taxableamt6charge = 0
                taxonamt6 = 0
            End If
            Chk_Taxper = Prd_Rec.Fields("Taxper").Value
            ' Invoice date, gross, bstno, party address, name and phone are kept so a newly added
            ' scratch row can carry them into the second pass.
            Prv_InvDate = Prd_Rec.Fields("invdate").Value
            prevgrossamt = Prd_Rec.Fields("gross").Value
            tmphsn = Prd_Rec.Fields("bstno").Value
            prv_partyadd1 = Prd_Rec.Fields("address1").Value
            prv_name = Prd_Rec.Fields("PNAME").Value
            prv_prdcode = Prv_prodno
            prv_partyphone = Prd_Rec.Fields("PHONE1").Value

            If Prd_Rec.Fields("Accname").Value <> "" Then
                PrevAccname = Prd_Rec.Fields("Accname").Value
            Else
                PrevAccname = ""
            End If

            If Prd_Rec.Fields("Accno").Value <> "" Then
                Prevaccno = Prd_Rec.Fields("Accno").Value
            Else
                Prevaccno = ""
            End If

            If Prd_Rec.Fields("Qty").Value <> "" Then
                ' Format returns text with up to six decimals, which is stored into a Double
                ' again, so the quantity is rounded to six places.
                Prv_Salequantity = Format(Prd_Rec.Fields("Qty").Value, "########0.00####")
            Else
                Prv_Salequantity = 0
            End If

            If Prd_Rec.Fields("Free").Value <> "" Then
                PSchDisc = Format(Prd_Rec.Fields("Free").Value, "########0.00####")
            Else
                PSchDisc = 0
            End If

            If Prd_Rec.Fields("Discount").Value <> "" Then
                PNetValue = Format(Prd_Rec.Fields("Discount").Value, "########0.00####")
            Else
                PNetValue = 0
            End If

            ' Rate and MRP are read a second time with up to six decimals; these values, not the
            ' four-decimal ones used in the key x, feed the amounts below.
            If Prd_Rec.Fields("Rate").Value <> "" Then
                Prv_prate1 = Format(Prd_Rec.Fields("Rate").Value, "########0.00####")
            Else
                Prv_prate1 = 0
            End If

            If Prd_Rec.Fields("Mrp").Value <> "" Then
                Prv_Mrp = Format(Prd_Rec.Fields("Mrp").Value, "########0.00####")
            Else
                Prv_Mrp = 0
            End If

            If Prd_Rec.Fields("Percent").Value <> "" Then
                PrevPercComp = Prd_Rec.Fields("Percent").Value
            Else
                PrevPercComp = 0
            End If

            If Prd_Rec.Fields("LessPerOnAmt").Value <> "" Then
                prevLessPerOnAmt = Format(Prd_Rec.Fields("LessPerOnAmt").Value, "########0.00####")
            Else
                prevLessPerOnAmt = 0
            End If

            ' When the tax plan taxes free goods, free quantity is added to sold quantity, so 10
            ' sold and 2 free are taxed as 12.
            If Prd_Rec.Fields("TaxonFree").Value = True Then
                Prv_Salequantity = Val(Prv_Salequantity) + Val(PSchDisc)
            End If

            taxonamt6 = 0
            ' TaxOnRate "1" taxes on the sale rate: 12 × 50 gives 600, and when afterbefore is 1
            ' the line discount comes off first, so a discount of 30 leaves 570.
            If Prd_Rec.Fields("TaxOnRate").Value = "1" Then
                prv_taxable = Val(Prv_Salequantity) * Val(Prv_prate1)
                taxl = Val(Prv_Salequantity) * Val(Prv_Mrp)
                NewTaxOnAMt = Val(Prv_Salequantity) * Val(Prv_prate1)

                If Prd_Rec.Fields("afterbefore").Value = 1 Then
                    prv_taxable = Val(prv_taxable) - Val(PNetValue)
                End If

            ElseIf Prd_Rec.Fields("TaxOnRate").Value = "2" Then
                ' TaxOnRate "2" taxes on MRP, and the line discount is not taken off.
                prv_taxable = Val(Prv_Salequantity) * Val(Prv_Mrp)
                taxl = Val(Prv_Salequantity) * Val(Prv_Mrp)
                NewTaxOnAMt = Val(Prv_Salequantity) * Val(Prv_prate1)

            ElseIf Prd_Rec.Fields("TaxOnRate").Value = "3" Then
                ' TaxOnRate "3" treats MRP as tax-inclusive and backs the tax out: 10 × 112 with a
                ' 12 percent plan gives 1120 / 112 × 100 = 1000 as the taxable amount.
                NetPercent = 100 + Val(PrevPercComp)
                TaxPercent = 0
                prevTotDiscAmt = 0
                prv_taxable = Val(Prv_Salequantity) * Val(Prv_Mrp)

                If Val(prevLessPerOnAmt) > 0 Then
                    prevTotDiscAmt = (Val(prv_taxable) * Val(prevLessPerOnAmt)) / 100
                End If

                If Val(prv_taxable) > 0 Then
                    If Val(NetPercent) > 0 Then
                        TaxPercent = (Val(prv_taxable) / Val(NetPercent)) * 100
                    End If
                End If
                prv_taxable = Val(TaxPercent)
                taxl = Val(TaxPercent)
                NewTaxOnAMt = Val(Prv_Salequantity) * Val(Prv_prate1)
                Prv_taxon13 = Format(Val(TaxPercent), "########0.00####")

            End If

            ' LessPerOnAmt is a percent taken off the taxable amount; for TaxOnRate "3" it is
            ' worked out from the backed-out amount, so 1000 with 5 gives 50.
            If Val(prevLessPerOnAmt) > 0 Then
                prevTotDiscAmt = (Val(prv_taxable) * Val(prevLessPerOnAmt)) / 100
                prevTotDiscAmt = Format(Val(prevTotDiscAmt), "########0.00####")
            End If

            ' For rate modes other than "3" the discount is subtracted, so 570 less 5 percent
            ' (28.5) leaves 541.5; taxonamt6 was set to zero above, so only the discount changes
            ' the amount here.
            If Prd_Rec.Fields("TaxOnRate").Value <> "3" Then
                prv_taxable = Val(prv_taxable) - Val(prevTotDiscAmt) + Val(taxonamt6)
            End If

            ' taxsur 2 marks a surcharge row whose base is tax already worked out on this sale
            ' line. CalculateOn "2" uses the first tax of the line, "3" adds prevStpTaxAmt to it,
            ' and any other value uses the sum of all earlier taxes of the line.
            If Prd_Rec.Fields("taxsur").Value = 2 Then
                If Prd_Rec.Fields("CalculateOn").Value = "2" Then
                    prv_taxable = Val(taxableAmt12charge)
                ElseIf Prd_Rec.Fields("CalculateOn").Value = "3" Then
                    prv_taxable = Val(taxableAmt12charge) + Val(prevStpTaxAmt)
                Else
                    prv_taxable = Val(Prevtaxableamt12)
                End If
            Else
                ' For an ordinary tax row, CalculateOn "2" keeps the goods amount, "3" adds
                ' prevStpTaxAmt, and any other value adds the taxes already worked out on this
                ' line. For example, VAT at 12 percent on 1000 gives 120, and a following SAT row
                ' with taxsur 2, CalculateOn "2" and 10 percent is based on 120 and gives 12.
                If Prd_Rec.Fields("CalculateOn").Value = "2" Then
                    prv_taxable = Val(prv_taxable)
                ElseIf Prd_Rec.Fields("CalculateOn").Value = "3" Then
                    prv_taxable = Val(prv_taxable) + Val(prevStpTaxAmt)
                Else
                    prv_taxable = Val(prv_taxable) + Val(Prevtaxableamt12)
                End If
            End If

            ' Tax is base × percent / 100, and Format rounds it to at most four decimals.
            Prv_taxon13 = (Val(prv_taxable) * Val(PrevPercComp)) / 100
            Prv_taxon13 = Format(Val(Prv_taxon13), "########0.00##")
            taxonamt6 = Val(taxonamt6) + Val(Prv_taxon13)
            ' taxableAmt12charge keeps the first nonzero tax of the sale line, while
            ' Prevtaxableamt12 sums every tax of the line; the surcharge rules above read these
            ' two values.
            If taxableAmt12charge = 0 Then
                taxableAmt12charge = Val(Prv_taxon13)
            End If
            Prevtaxableamt12 = Val(Prevtaxableamt12) + Val(Prv_taxon13)

            rs_GST = Nothing
            rs_GST = New ADODB.Recordset
            ' Looks for a scratch row of this report for the same invoice, tax account and pack;
            ' single quotes in the invoice number and pack are doubled so they stay inside the SQL
            ' strings.
            rs_GST.Open("Select * From Invtaxdetail Where Invno = '" & Replace(Cur_invno, "'", "''") & "' And Val(Type) = '" & Type1 _
                & "' And Val(Account) = '" & Val(Prevaccno) & "'   AND prdname='" & Replace(Prd_Rec.Fields("Pno1").Value & "", "'", "''") & "' ", Ucon, _
                ADODB.CursorTypeEnum.adOpenStatic, _
                ADODB.LockTypeEnum.adLockPessimistic)

            ' RecordCount gives a real count here because the cursor is static.
            RCnt = rs_GST.RecordCount

            Crnt_taxonamt = 0
            Crnt_taxamt = 0
            ' An existing row's totals are read so that later lines of the same pack and account
            ' add onto them.
            If RCnt > 0 Then
                taxonamtA = rs_GST.Fields("TaxOnAmt").Value
            Else
                taxonamtA = 0
            End If

            If RCnt > 0 Then
                taxamtA = rs_GST.Fields("TaxAmt").Value
            Else
                taxamtA = 0
            End If

            ' On a pack change the found totals are ignored and a new row is added below, even
            ' when a row for this invoice, account and pack already exists.
            If Chk_Pno1 <> Prev_Pno1 Then
                taxonamtA = 0
                taxamtA = 0
            End If

            ' Running totals for the scratch row: a row holding 1000 and 120 plus a new line of
            ' 500 taxed 60 becomes 1500 and 180.
            Crnt_taxonamt = Val(taxonamtA) + Val(prv_taxable)
            Crnt_taxamt = Val(taxamtA) + Val(Prv_taxon13)

            ' A new row takes the invoice-level data. Several columns are reused: prdname holds
            ' the pack code, prdunit the party phone, productpackname the party address, and
            ' salepurInvno the party's bstno. The second pass reads them back from these same
            ' columns.
            If Chk_Pno1 <> Prev_Pno1 Or RCnt = 0 Then
                rs_GST.AddNew()
                rs_GST.Fields("Invno").Value = UCase(Cur_invno)
                rs_GST.Fields("Type").Value = Type1
                rs_GST.Fields("Account").Value = Val(Prevaccno)
                If LTrim(RTrim(PrevAccname)) <> "" Then
                    rs_GST.Fields("Accountname").Value = PrevAccname
                End If
                rs_GST.Fields("TotalSaleAmount").Value = prevgrossamt
                rs_GST.Fields("prdname").Value = prv_prdcode
                rs_GST.Fields("prdunit").Value = prv_partyphone
                rs_GST.Fields("productpackname").Value = prv_partyadd1
                rs_GST.Fields("partyname").Value = prv_name
                rs_GST.Fields("salepurInvno").Value = tmphsn
                rs_GST.Fields("salepurDate").Value = Prv_InvDate
            End If
            ' Quantity is overwritten rather than added, because Prv_TotalSaleQty already sums the
            ' lines of this pack.
            rs_GST.Fields("quantity").Value = Prv_TotalSaleQty
            rs_GST.Fields("TaxOnAmt").Value = Val(Crnt_taxonamt)
            rs_GST.Fields("TaxAmt").Value = Val(Crnt_taxamt)

            ' A newly added row is saved with Update, while a found row has its current record
            ' written back with UpdateBatch.
            If RCnt = 0 Then
                rs_GST.Update()
            Else
                rs_GST.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            End If
            If RCnt = 0 Then
                rs_GST.Update()
            Else
                rs_GST.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            End If

            ' Prev_Pno1 is set only after the write, so the pack-change checks in this row compare
            ' against the previous row's pack.
            Prev_Pno1 = Prd_Rec.Fields("Pno1").Value

            ' The lookup recordset is closed and released on every row, and a fresh one is opened
            ' for the next.
            If Not IsNothing(rs_GST) Then
                If rs_GST.State = 1 Then
                    rs_GST.Close()
                End If
                rs_GST = Nothing
            End If

            Prd_Rec.MoveNext()
        End While

        If Not IsNothing(Prd_Rec) Then
            If Prd_Rec.State = 1 Then
                Prd_Rec.Close()
            End If
            Prd_Rec = Nothing
        End If

        With myform
            ' Two rows give a fixed header row 0 and an empty row 1, which the first invoice
            ' fills.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(12)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "INV NO")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "COMMODITY CODE")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "QTY")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "TAXABLE GOODS")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "VAT CHARGE")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "SAT CHARGE")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "GROSS")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "CUSTOMER TIN VAT")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 10, "ADDRESS")
            .MSHFlexGrid1.set_TextMatrix(0, 11, "PHONE")

            .MSHFlexGrid1.set_ColWidth(0, 1000)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColWidth(2, 1800)
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColWidth(4, 1700)
            .MSHFlexGrid1.set_ColWidth(5, 1300)
            .MSHFlexGrid1.set_ColWidth(6, 1300)
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColWidth(8, 2000)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 2000)
            .MSHFlexGrid1.set_ColWidth(11, 1500)

            ' Columns 0, 1, 9 and 10 get alignment 1 and all other columns get 7, set the same way
            ' for fixed and data cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 7)

            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(9, 1)

            .MSHFlexGrid1.set_ColAlignment(10, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(10, 1)

            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(11, 7)

            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            ' The heading is built from cdt1 and cdt2, while the query used p_Dt1 and p_Dt2, so
            ' the caller must pass matching dates.
            .Label3.Text = "Sale Register Commodity Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "|| Sale Register Commodity Wise Accounts||"
            .Show()

            Prd_Rec = Nothing
            Prd_Rec = New ADODB.Recordset
            ' Subtotals are cut whenever Invno changes, so all rows of one invoice are read
            ' together, in Invno order.
            Prd_Rec.Open("SELECT * FROM Invtaxdetail where Type=99 Order By Invno", Ucon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Rowcnt is the last grid row written; starting at 0 makes the first invoice land on
            ' row 1.
            Rowcnt = 0
            taxonamt5 = 0
            prv_srno1 = 0
            PrdCount = 0
            qty5 = 0

            While Prd_Rec.EOF = False
                Inv_no = Prd_Rec.Fields("Invno").Value

                ' When the invoice changes, the previous invoice is closed with a subtotal row if
                ' needed, and then a new row takes this invoice's header data.
                If Inv_no <> PrevInvno Then
                    ' Subtotals appear only for invoices with more than one product, for example
                    ' "TOTAL : 3" for an invoice with three products.
                    If PrdCount > 1 Then
                        Rowcnt = Rowcnt + 1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                        ' Setting Col and Row selects the cell, which is what CellBackColor then
                        ' colours.
                        .MSHFlexGrid1.Col = 2
                        .MSHFlexGrid1.Row = Rowcnt
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(Rowcnt, 2, "TOTAL : " & PrdCount)

                        .MSHFlexGrid1.Col = 3
                        .MSHFlexGrid1.Row = Rowcnt
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(Rowcnt, 3, InvQty)

                        .MSHFlexGrid1.Col = 4
                        .MSHFlexGrid1.Row = Rowcnt
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(Rowcnt, 4, Format(taxonamt5, "########0.00"))

                        .MSHFlexGrid1.Col = 5
                        .MSHFlexGrid1.Row = Rowcnt
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(Rowcnt, 5, Format(Prev_vatamt5, "########0.00"))

                        .MSHFlexGrid1.Col = 6
                        .MSHFlexGrid1.Row = Rowcnt
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(Rowcnt, 6, Format(taxamt5, "########0.00"))
                    End If

                    ' The first product of an invoice shares the invoice's header row, because
                    ' prv_srno1 becomes 1 below and no extra row is added for it.
                    Rowcnt = Rowcnt + 1
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 0, Prd_Rec.Fields("Invno").Value)
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 1, Prd_Rec.Fields("salepurDate").Value)
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 7, Format(Val(Prd_Rec.Fields("TotalSaleAmount").Value), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 8, Prd_Rec.Fields("salepurInvno").Value)
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 9, Prd_Rec.Fields("partyname").Value)
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 10, Prd_Rec.Fields("productpackname").Value)
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 11, Prd_Rec.Fields("prdunit").Value)

                    ' Gross is stored on every scratch row of an invoice but is added here only
                    ' once per invoice.
                    TotalSaleAmount += Val(Prd_Rec.Fields("TotalSaleAmount").Value)

                    prv_srno1 = 0
                    PrdCount = 0
                    taxonamt5 = 0
                    InvQty = 0
                    Prev_vatamt5 = 0
                    taxamt5 = 0
                    PrevPrdName = ""
                End If

                ' Only Invno is in the ORDER BY, so row order within an invoice is up to the
                ' database; a pack counts as a new product whenever its name differs from the row
                ' just before.
                Prv_Prdname = Prd_Rec.Fields("prdname").Value
                If Prv_Prdname <> PrevPrdName Then
                    prv_srno1 = prv_srno1 + 1

                    ' The second and later products of an invoice each get a new grid row.
                    If prv_srno1 > 1 Then
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        Rowcnt = Rowcnt + 1
                    End If

                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 2, Prd_Rec.Fields("prdname").Value)
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 3, Prd_Rec.Fields("quantity").Value)
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 4, Format(Prd_Rec.Fields("TaxOnAmt").Value, "########0.00"))

                    PrdCount += 1
                    qty5 += 1
                    ' Only the first row of each product adds quantity and TaxOnAmt to the invoice
                    ' and grand totals, so the taxable column shows that row's base and not a sum
                    ' over the tax accounts.
                    InvQty = InvQty + Prd_Rec.Fields("quantity").Value
                    grand_totalpracno_Qty = grand_totalpracno_Qty + Prd_Rec.Fields("quantity").Value
                    taxonamt5 = taxonamt5 + Prd_Rec.Fields("TaxOnAmt").Value
                    Prv_GrandTotal_taxonamt = Prv_GrandTotal_taxonamt + Prd_Rec.Fields("TaxOnAmt").Value
                End If
                PrevPrdName = Prd_Rec.Fields("prdname").Value

                ' Any account name beginning with "SAT" puts the tax in column 6 and the SAT
                ' totals; every other account goes to column 5 and the VAT totals.
                If Left(Prd_Rec.Fields("Accountname").Value, 3) = "SAT" Then
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 6, Format(Prd_Rec.Fields("TaxAmt").Value, "########0.00"))

                    taxamt5 += Val(Prd_Rec.Fields("TaxAmt").Value)
                    Prev_staxamt5 += Val(Prd_Rec.Fields("TaxAmt").Value)
                Else
                    .MSHFlexGrid1.set_TextMatrix(Rowcnt, 5, Format(Prd_Rec.Fields("TaxAmt").Value, "########0.00"))

                    Prev_vatamt5 += Val(Prd_Rec.Fields("TaxAmt").Value)
                    prevvatamt6 += Val(Prd_Rec.Fields("TaxAmt").Value)
                End If

                ' PrevInvno is updated at the end of the row, so the next row's invoice check
                ' compares against this one.
                PrevInvno = Prd_Rec.Fields("Invno").Value

                Prd_Rec.MoveNext()
            End While

            ' The last invoice never meets an invoice change inside the loop, so its subtotal is
            ' written here.
            If PrdCount > 1 Then
                Rowcnt = Rowcnt + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                .MSHFlexGrid1.Col = 2
                .MSHFlexGrid1.Row = Rowcnt
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(Rowcnt, 2, "TOTAL : " & PrdCount)

                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.Row = Rowcnt
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(Rowcnt, 3, InvQty)

                .MSHFlexGrid1.Col = 4
                .MSHFlexGrid1.Row = Rowcnt
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(Rowcnt, 4, Format(taxonamt5, "########0.00"))

                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.Row = Rowcnt
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(Rowcnt, 5, Format(Prev_vatamt5, "########0.00"))

                .MSHFlexGrid1.Col = 6
                .MSHFlexGrid1.Row = Rowcnt
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(Rowcnt, 6, Format(taxamt5, "########0.00"))
            End If

            If Not IsNothing(Prd_Rec) Then
                If Prd_Rec.State = 1 Then
                    Prd_Rec.Close()
                End If
                Prd_Rec = Nothing
            End If

            ' Two rows are added: one stays blank as a spacer, and the grand total goes in the
            ' second.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2

            Rowcnt = Rowcnt + 2

            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.Row = Rowcnt
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Rowcnt, 2, "GRAND TOTAL : ")

            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.Row = Rowcnt
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The grand totals are summed over every invoice in the second pass and are never
            ' reset inside it.
            .MSHFlexGrid1.set_TextMatrix(Rowcnt, 3, grand_totalpracno_Qty)

            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.Row = Rowcnt
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Rowcnt, 4, Format(Prv_GrandTotal_taxonamt, "########0.00"))

            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.Row = Rowcnt
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Rowcnt, 5, Format(prevvatamt6, "########0.00"))

            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.Row = Rowcnt
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Rowcnt, 6, Format(Prev_staxamt5, "########0.00"))

            .MSHFlexGrid1.Col = 7
            .MSHFlexGrid1.Row = Rowcnt
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Rowcnt, 7, Format(TotalSaleAmount, "########0.00"))
        End With

        ' The connection is closed only after both passes and every scratch-row write are done.
        Ucon.Close()
        Prd_Rec = Nothing
        rs_GST = Nothing
        GC.Collect()
    End Sub
End Class
