' Rebuilds the per-account tax summary rows in Invtaxdetail for one sale invoice or purchase
' entry, limited to detail lines whose Pno1 matches the argument. It first deletes the summary
' rows for that document and type. It then walks the grouped detail lines joined to Taxplan,
' computes a taxable base and tax for each plan row, and adds both onto the matching account's
' summary row. Surcharge plan rows take their base from tax already computed for the same detail
' record, so the query's ordering by record position, tax name and plan order drives the results.
' The connection passed in is closed before the function returns.
Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' P_Type 1 selects sale tables and 2 selects purchase tables; only those two values build a
    ''' query. P_Invno is matched against Sale.Invno or Purchase.Sno.
    ''' </summary>
    Function RG_CommodityTaxDetail(ByVal P_Invno As Object, ByVal Con As ADODB.Connection, Optional ByVal P_Type As Long = 0, Optional ByVal Pno1 As Long = 0) As Object
        ' Any failing statement is skipped and the next one runs, so a bad query or a failed
        ' update yields partial or missing summary rows rather than an exception.
        On Error Resume Next
        Dim ObjPmsErrorLog As New clsPmsErrorLog
        Dim Rs As New ADODB.Recordset
        Dim Rs1 As New ADODB.Recordset
        Dim RecPos1 As Double
        Dim ChkExcise As Double
        Dim ChkExciseOnAmt As Double
        Dim ChkRate As Double
        Dim ChkMrp As Double
        Dim TotDiscount As Double
        Dim TotBillQty As Double
        Dim TotFreeQty As Double
        Dim TotAmtwithTax As Double
        Dim TotTaxAmt As Double
        Dim TotSurAmt As Double
        Dim TotSurAmt1 As Double
        Dim Init As Object
        Dim Count As Integer
        Dim StoredTaxOnAmt As Double
        Dim StoredTaxAmt As Double
        Dim Sql As Object
        Dim accno As String
        Dim BatchNo As String
        Dim AccName As String
        Dim Pno As Long
        Dim SubTotQty As Double
        Dim SubFreeQty As Double
        Dim SubTotalAmt As Double
        Dim SubExciseAmt As Double
        Dim StaxAmt As Double
        Dim CTaxAmt As Double
        Dim HTaxAmt As Double
        Dim LessPer As Double
        Dim TotPerDisc As Double
        Dim SubDiscount As Double
        Dim TaxPer As Double
        Dim taxcode As Object
        Dim PrevTaxper As Object
        Dim RetVal As Object
        Dim str As String
        Dim Amt As Double
        Dim Amt1 As Double
        Dim insert As Double
        ' Quantities, free quantities and discounts are summed per detail record, batch, rate, mrp
        ' and tax plan row, so each plan row linked to a line's tax name gives one result row, and
        ' all plan rows of one record arrive together in plan order.
        If P_Type = 1 Then
            str = "SELECT Saledetail.RecPos As RecPos,Saledetail.Pno1 As Pno1,Saledetail.Batchno As Batchno,Saledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Saledetail.Quantity) AS Qty, Sum(Saledetail.freequantity) AS Free, Saledetail.rate As Rate, Saledetail.mrp As Mrp, Sum(Saledetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & " FROM (((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Sale.Invno = '" & Replace(P_Invno & "", "'", "''") & "' and saledetail.pno1=" & Pno1 & " GROUP BY Saledetail.RecPos,Saledetail.Pno1,Saledetail.Batchno,Saledetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Saledetail.rate, Saledetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By Saledetail.RecPos,Saledetail.taxper,Taxplan.orderby "
        ElseIf P_Type = 2 Then
            ' AutoInc is aliased as RecPos and the purchase column names are aliased to the sale
            ' names, so the loop below reads both queries the same way.
            str = "SELECT Purchasedetail.AutoInc As RecPos,Purchasedetail.Pno1 As Pno1,Purchasedetail.Batchno As Batchno,purchasedetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(purchasedetail.qtybilled) AS Qty, Sum(purchasedetail.qtyfree) AS Free, purchasedetail.purchaserate As Rate, purchasedetail.mrp As Mrp, Sum(purchasedetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & " FROM (((purchase INNER JOIN party ON purchase.pcode = party.pcode) INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN Taxplan ON purchasedetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Purchase.Sno = '" & Replace(P_Invno & "", "'", "''") & "' and purchasedetail.pno1=" & Pno1 & "  GROUP BY Purchasedetail.AutoInc,Purchasedetail.Pno1,Purchasedetail.Batchno,purchasedetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, purchasedetail.purchaserate, purchasedetail.Excise, purchasedetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By purchasedetail.AutoInc,purchasedetail.taxper,Taxplan.orderby"
        End If
        Rs1 = Nothing
        Rs1 = New ADODB.Recordset
        ' The delete must run before the loop because each iteration adds onto any existing row
        ' for its account; without it a second run would double the stored totals. It removes
        ' every row for the document and type, whatever Pno1 is.
        Rs1.Open("Delete * From Invtaxdetail Where Invno = '" & Replace(P_Invno & "", "'", "''") & "' And Val(Type) = '" & P_Type & "'", Con, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        Rs = Nothing
        Rs = New ADODB.Recordset
        ' A static cursor is used so that RecordCount gives a real count for the emptiness check
        ' below.
        Rs.Open(str, Con, ADODB.CursorTypeEnum.adOpenStatic)
        TotTaxAmt = 0
        TotSurAmt = 0
        Count = Rs.RecordCount
        SubTotQty = 0
        SubTotalAmt = 0
        SubFreeQty = 0
        TotAmtwithTax = 0
        HTaxAmt = 0
        TotPerDisc = 0
        SubExciseAmt = 0
        SubDiscount = 0
        TotDiscount = 0
        RecPos1 = 0
        If Count > 0 Then
            Do While Not Rs.EOF
                ' Surcharge accumulators reset only when the detail record changes, so tax from
                ' one line never feeds the surcharge base of another. RecPos1 starts at 0, so the
                ' first row always resets them.
                If RecPos1 <> Rs.Fields("RecPos").Value Then
                    TotSurAmt = 0
                    TotSurAmt1 = 0
                End If
                ' All per-row working amounts restart at zero on every row, so nothing but the
                ' surcharge accumulators carries between plan rows.
                SubTotQty = 0
                SubTotalAmt = 0
                SubFreeQty = 0
                TotAmtwithTax = 0
                HTaxAmt = 0
                TotPerDisc = 0
                SubExciseAmt = 0
                SubDiscount = 0
                TotDiscount = 0
                RecPos1 = Rs.Fields("RecPos").Value
                If Not IsDBNull(Rs.Fields("Pno1").Value) Then
                    Pno = Rs.Fields("Pno1").Value
                Else
                    Pno = 0
                End If
                If Not IsDBNull(Rs.Fields("Batchno").Value) Then
                    BatchNo = Rs.Fields("Batchno").Value
                Else
                    BatchNo = ""
                End If
                If Not IsDBNull(Rs.Fields("Rate").Value) Then
                    ' Formatting to two decimals and assigning back to a Double rounds the value,
                    ' e.g. 10.456 becomes 10.46.
                    ChkRate = Format(Rs.Fields("Rate").Value, "########0.00")
                Else
                    ChkRate = 0
                End If

                If Not IsDBNull(Rs.Fields("Mrp").Value) Then
                    ChkMrp = Format(Rs.Fields("Mrp").Value, "########0.00")
                Else
                    ChkMrp = 0
                End If
                ' The key joins product, batch, rate and mrp; a change of key, or of tax name just
                ' below, clears CTaxAmt and StaxAmt.
                Sql = CStr(Pno) & BatchNo & CStr(ChkRate) & CStr(ChkMrp)
                If Sql <> Init Then
                    CTaxAmt = 0
                    StaxAmt = 0
                End If
                Init = CStr(Pno) & BatchNo & CStr(ChkRate) & CStr(ChkMrp)
                taxcode = Rs.Fields("Taxper").Value
                If taxcode <> PrevTaxper Then
                    CTaxAmt = 0
                    StaxAmt = 0
                End If
                PrevTaxper = Rs.Fields("Taxper").Value
                If Not IsDBNull(Rs.Fields("Accname").Value) Then
                    AccName = Rs.Fields("Accname").Value
                Else
                    AccName = ""
                End If
                If Not IsDBNull(Rs.Fields("Accno").Value) Then
                    accno = Rs.Fields("Accno").Value
                Else
                    accno = ""
                End If

                If Not IsDBNull(Rs.Fields("Qty").Value) Then
                    TotBillQty = Format(Rs.Fields("Qty").Value, "########0.00")
                Else
                    TotBillQty = 0
                End If
                If Not IsDBNull(Rs.Fields("Free").Value) Then
                    TotFreeQty = Format(Rs.Fields("Free").Value, "########0.00")
                Else
                    TotFreeQty = 0
                End If
                If Not IsDBNull(Rs.Fields("Discount").Value) Then
                    TotDiscount = Format(Rs.Fields("Discount").Value, "########0.00")
                Else
                    TotDiscount = 0
                End If
                ' Rate and mrp are read again with the same rounding and zero default used for the
                ' key above.
                If Not IsDBNull(Rs.Fields("Rate").Value) Then
                    ChkRate = Format(Rs.Fields("Rate").Value, "########0.00")
                Else
                    ChkRate = 0
                End If
                If Not IsDBNull(Rs.Fields("Mrp").Value) Then
                    ChkMrp = Format(Rs.Fields("Mrp").Value, "########0.00")
                Else
                    ChkMrp = 0
                End If

                If Not IsDBNull(Rs.Fields("Percent").Value) Then
                    TaxPer = Rs.Fields("Percent").Value
                Else
                    TaxPer = 0
                End If
                If Not IsDBNull(Rs.Fields("LessPerOnAmt").Value) Then
                    LessPer = Format(Rs.Fields("LessPerOnAmt").Value, "########0.00")
                Else
                    LessPer = 0
                End If
                ' With TaxOnFree set, free goods are taxed too, e.g. 10 billed plus 2 free gives a
                ' taxable quantity of 12.
                If Rs.Fields("TaxonFree").Value = True Then
                    TotBillQty = Val(TotBillQty) + Val(TotFreeQty)
                End If
                StaxAmt = 0
                ' TaxOnRate "1" bases tax on rate times quantity, subtracting the summed discount
                ' only when afterbefore is 1. "2" bases it on mrp times quantity. "3" treats mrp
                ' as tax-inclusive and backs the tax out.
                If Rs.Fields("TaxOnRate").Value = "1" Then
                    SubTotalAmt = Val(TotBillQty) * Val(ChkRate)
                    SubExciseAmt = Val(TotBillQty) * Val(ChkMrp)
                    SubDiscount = Val(TotBillQty) * Val(ChkRate)
                    If Rs.Fields("afterbefore").Value = 1 Then
                        SubTotalAmt = Val(SubTotalAmt) - Val(TotDiscount)
                    End If
                Else
                    If Rs.Fields("TaxOnRate").Value = "2" Then
                        SubTotalAmt = Val(TotBillQty) * Val(ChkMrp)
                        SubExciseAmt = Val(TotBillQty) * Val(ChkMrp)
                        SubDiscount = Val(TotBillQty) * Val(ChkRate)
                    Else
                        If Rs.Fields("TaxOnRate").Value = "3" Then
                            ' Worked example for mode 3: quantity 10 at mrp 112 with percent 12
                            ' gives 1120 / 112 * 100 = 1000 as the taxable base, and later 120 as
                            ' the tax.
                            ChkExciseOnAmt = 100 + Val(TaxPer)
                            ChkExcise = 0
                            TotPerDisc = 0
                            SubTotalAmt = Val(TotBillQty) * Val(ChkMrp)
                            ' If the base is zero or the divisor is not positive, ChkExcise stays
                            ' 0, so the row contributes nothing.
                            If Val(LessPer) > 0 Then
                                TotPerDisc = Val(SubTotalAmt) * Val(LessPer) / 100
                            End If
                            If Val(SubTotalAmt) > 0 Then
                                If Val(ChkExciseOnAmt) > 0 Then
                                    ChkExcise = Val(SubTotalAmt) / Val(ChkExciseOnAmt) * 100
                                End If
                            End If
                            SubTotalAmt = Val(ChkExcise)
                            SubExciseAmt = Val(ChkExcise)
                            SubDiscount = Val(TotBillQty) * Val(ChkRate)
                            HTaxAmt = Format(Val(ChkExcise), "########0.00")
                        End If
                    End If
                End If
                ' LessPerOnAmt is a percentage taken off the base, e.g. 5 on 1000 gives 50. It is
                ' recomputed here from the current SubTotalAmt, which for mode 3 is already the
                ' backed-out amount.
                If Val(LessPer) > 0 Then
                    TotPerDisc = Val(SubTotalAmt) * Val(LessPer) / 100
                    TotPerDisc = Format(Val(TotPerDisc), "########0.00")
                End If
                ' The percentage reduction is subtracted only in modes 1 and 2, e.g. 1000 - 50 =
                ' 950; a mode 3 base is left as backed out.
                If Rs.Fields("TaxOnRate").Value <> "3" Then
                    SubTotalAmt = Val(SubTotalAmt) - Val(TotPerDisc) + Val(StaxAmt)
                End If
                ' When taxsur is 2 the row is a surcharge, and its base becomes earlier tax on
                ' this record. With CalculateOn "2" the base is the first non-zero tax, otherwise
                ' it is the sum of all earlier tax. E.g. 12% on 1000 gives 120, then a 10%
                ' surcharge on 120 gives 12.
                If Rs.Fields("taxsur").Value = 2 Then
                    If Rs.Fields("CalculateOn").Value = "2" Then
                        SubTotalAmt = Val(TotSurAmt)
                    Else
                        SubTotalAmt = Val(TotSurAmt1)
                    End If
                Else
                    ' For ordinary rows, CalculateOn other than "2" adds the tax already computed
                    ' on this record to the base, giving tax on tax.
                    If Rs.Fields("CalculateOn").Value = "2" Then
                        SubTotalAmt = Val(SubTotalAmt)
                    Else
                        SubTotalAmt = Val(SubTotalAmt) + Val(TotSurAmt1)
                    End If
                End If
                ' The tax is rounded to two decimals before it is accumulated or stored.
                HTaxAmt = Val(SubTotalAmt) * Val(TaxPer) / 100
                HTaxAmt = Format(Val(HTaxAmt), "########0.00")
                StaxAmt = Val(StaxAmt) + Val(HTaxAmt)
                '&& Accound commodity Detail Surcharge
                If TotSurAmt = 0 Then
                    TotSurAmt = Val(HTaxAmt)
                End If
                ' TotSurAmt1 is the running total of all tax on this record, used by later
                ' surcharge and tax-on-tax rows.
                TotSurAmt1 = Val(TotSurAmt1) + Val(HTaxAmt)
                Rs1 = Nothing
                Rs1 = New ADODB.Recordset
                ' Looks up the summary row for this document, type and account. Val turns an empty
                ' account into 0.
                Rs1.Open("Select * From invtaxdetail Where Invno = '" & Replace(P_Invno & "", "'", "''") & "' And Type = " & P_Type & " And Account = " & Val(accno) & "", Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
                Count = Rs1.RecordCount
                If Count > 0 Then
                    StoredTaxOnAmt = Val(Rs1.Fields("TaxOnAmt").Value)
                Else
                    StoredTaxOnAmt = 0
                End If
                If Count > 0 Then
                    StoredTaxAmt = Val(Rs1.Fields("TaxAmt").Value)
                Else
                    StoredTaxAmt = 0
                End If
                ' New amounts are added to what is stored, so every plan row posting to the same
                ' account is summed into one row.
                Amt = Val(StoredTaxOnAmt) + Val(SubTotalAmt)
                Amt1 = Val(StoredTaxAmt) + Val(HTaxAmt)

                If Count = 0 Then
                    Rs1.AddNew()
                    ' A new row gets the uppercased document number, while the delete and the
                    ' lookup compare against the value as passed. TaxPer and the account name come
                    ' from the first row that creates the account's entry.
                    Rs1.Fields("Invno").Value = UCase(P_Invno)
                    Rs1.Fields("Type").Value = P_Type
                    Rs1.Fields("Account").Value = Val(accno)
                    Rs1.Fields("TaxPer").Value = TaxPer
                    If LTrim(RTrim(AccName)) <> "" Then
                        Rs1.Fields("Accountname").Value = AccName
                    End If
                End If
                Rs1.Fields("TaxOnAmt").Value = Val(Amt)
                Rs1.Fields("TaxAmt").Value = Val(Amt1)
                ' A newly added row is committed with Update, and an existing row is written back
                ' through UpdateBatch.
                If Count = 0 Then
                    Rs1.Update()
                Else
                    Rs1.UpdateBatch(insert)
                End If
                If Count = 0 Then
                    Rs1.Update()
                Else
                    Rs1.UpdateBatch(insert)
                End If
                ' Each iteration opens its own lookup recordset, so it is closed here before the
                ' next row.
                If Not IsNothing(Rs1) Then
                    If Rs1.State = 1 Then Rs1.Close()
                    Rs1 = Nothing
                End If
                Rs.MoveNext()
            Loop
        End If
        If Not IsNothing(Rs) Then
            If Rs.State = 1 Then Rs.Close()
            Rs = Nothing
        End If
        ' The caller's connection is closed here, so a caller must reopen it before using it
        ' again.
        Con.Close()
        Rs1 = Nothing
        Rs = Nothing
        GC.Collect()
        Return RetVal
    End Function
End Class
