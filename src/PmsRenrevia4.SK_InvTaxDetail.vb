' Computes and stores per-account tax totals for one document in the Invtaxdetail table. One
' function picks one of ten query shapes by document type. Each query joins the document header
' and detail rows to the Taxplan rows named by each detail line's tax name, and the function walks
' the result line by line in plan order. Each plan row gives a taxable base and a rounded tax
' amount, which may build on earlier taxes of the same line through running totals kept across
' rows. The amounts are added onto one Invtaxdetail row per account after the document's old rows
' for that type are deleted, so a rerun replaces the totals rather than doubling them; credit and
' debit notes first stage an effective rate per line in the temp table, which their query then
' joins.
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' P_Invno is the document key and P_Type selects the tables: 1 Sale, 2 Transferout, 3
    ''' Purchase, 4 Transferin, 5 Credit, 6 Debit, 7 Sample, 8 Challan, 9 Pack, 10 Quotation. Any
    ''' other value, including the default 0, leaves strsql unset, so the main query cannot open.
    ''' Results are written to Invtaxdetail, and nothing is assigned to the return value.
    ''' </summary>
    Public Function SK_InvTaxDetail(ByVal P_Invno As String, ByVal constring As String, Optional ByVal P_Type As Long = 0) As Object
        ' Every runtime error is ignored and execution resumes at the next statement, so a failed
        ' open, a missing column or a bad conversion silently skips that step instead of reaching
        ' the caller.
        On Error Resume Next
        Dim adcn As ADODB.Connection
        Dim adrsSale As ADODB.Recordset
        Dim adrsPlan As New ADODB.Recordset
        Dim adrsqty As ADODB.Recordset
        Dim adrstemp As ADODB.Recordset
        Dim adrsCreditDetail As ADODB.Recordset
        Dim adrsme As ADODB.Recordset
        Dim strsql As Object
        ' Most working values are late-bound Object, so the loop keeps passing them through Val to
        ' force numbers and through Format to round them as text.
        Dim taxrecord, Recordcount As Object, strhelp As Object, Tdrec As Object, helpnew As Object, LStaxper As Object, LSTaxOnrate As Object, lsrate As Object, LSPercent As Object, LSLessper As Object, LSQty As Object, LSFree As Object, LsAccno As Object, LSAccname As Object, LsLessperAmt As Object
        Dim LSDis As Object, LSLineno As Object, LSLineno1 As Object
        Dim LsTaxonAmt As Object, LSTaxAmt As Object, LSTaxamton As Object, LsType As Object, LSPno1 As Object, lsBatchno As Object, lsMrp As Object, LsTaxtotal As Object, Lsdirectfree As Object, LSValue As Double, LsAutoinc As Object, lslinenoheading As Object
        Dim LsTaxoFree As Object, ls1 As Object, ls2 As Object, ls3 As Object, ls4 As Object, ls5 As Object, LsRecPos As Object, LsRecHide1 As Object, LsFA As Object, LsTaxBas As Object, LsTaxAmt1 As Object
        Dim LsA As Object, LsB As Object, LsC As Object, LsCGSTAMT As Object, LsTaxon As Object, LsTaxper1 As Object, LSTaxOnAmt1 As Object, Lsrevtaxon As Object, LsRevMrp As Object
        Dim lLoopCount As Integer
        Dim LarrAllDis() As String
        Dim lL As Integer
        Dim adrsdebitdetail As ADODB.Recordset
        Dim adrsTemp1 As New ADODB.Recordset
        Dim adrsme1 As New ADODB.Recordset
        Dim adrsqty1 As ADODB.Recordset
        Dim pmsErrorLog As New clsPmsErrorLog
        ' Single quotes are doubled so the key can sit inside the quoted SQL literals below; every
        ' query and the delete use this escaped form, while the stored Invno comes from the raw
        ' parameter.
        Dim LsInvnoSql As String = Replace(P_Invno, "'", "''")


        adcn = New ADODB.Connection
        ' This one connection is shared by every recordset in the function and is closed at the
        ' end.
        adcn.Open(constring)

        adrsSale = New ADODB.Recordset
        If P_Type = 1 Then
            ' Sale lines are keyed by Saledetail.RecPos, and quantities, free quantities and
            ' discounts are summed within each group of line, product, batch, tax and plan
            ' attributes. orgrate is selected because types 1, 2 and 9 may derive the rate from
            ' it. Ordering by line, then tax name, then Taxplan.orderby makes each line's plan
            ' rows arrive together and in plan order, which the running totals in the loop depend
            ' on.
            strsql = "SELECT Saledetail.RecPos As RecPos,Saledetail.Pno1 As Pno1,Saledetail.Batchno As Batchno,Saledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Saledetail.Quantity) AS Qty, Sum(Saledetail.freequantity) AS Free, Saledetail.rate As Rate, Saledetail.mrp As Mrp, Sum(Saledetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,saledetail.orgrate as orgrate " & _
                      " FROM (((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                      " Where Sale.Invno = '" & LsInvnoSql & "'" & _
                      " GROUP BY Saledetail.RecPos,Saledetail.Pno1,Saledetail.Batchno,Saledetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Saledetail.rate, Saledetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno,saledetail.orgrate" & _
                      " Order By Saledetail.RecPos,Saledetail.taxper,Taxplan.orderby "
        ElseIf P_Type = 2 Then
            ' Here RecPos is taken from the detail row's RecPos, so each detail row counts as its
            ' own line for the running totals.
            strsql = "SELECT Transferoutdetail.RecPos As RecPos,Transferoutdetail.Pno1 As Pno1,Transferoutdetail.Batchno As Batchno,Transferoutdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Transferoutdetail.Quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Transferoutdetail.rate As Rate, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,Transferoutdetail.orgrate as orgrate " & _
                   " FROM (((Transferout INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Taxplan ON Transferoutdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                   " Where Transferout.Invno = '" & LsInvnoSql & "'" & _
                   " GROUP BY Transferoutdetail.RecPos,Transferoutdetail.Pno1,Transferoutdetail.Batchno,Transferoutdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Transferoutdetail.rate, Transferoutdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno,Transferoutdetail.orgrate" & _
                   " Order By Transferoutdetail.RecPos,Transferoutdetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 3 Then
            ' Purchase uses AutoInc as the line key, matches the document on Sno and maps
            ' qtybilled, qtyfree, purchaserate and discountamount onto the same aliases as the
            ' sales query, so the loop reads every type the same way.
            strsql = "SELECT Purchasedetail.AutoInc As RecPos,Purchasedetail.Pno1 As Pno1,Purchasedetail.Batchno As Batchno,purchasedetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(purchasedetail.qtybilled) AS Qty, Sum(purchasedetail.qtyfree) AS Free, purchasedetail.purchaserate As Rate, purchasedetail.mrp As Mrp, Sum(purchasedetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & _
                     " FROM (((purchase INNER JOIN party ON purchase.pcode = party.pcode) INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN Taxplan ON purchasedetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                     " Where Purchase.Sno = '" & LsInvnoSql & "'" & _
                     " GROUP BY Purchasedetail.AutoInc,Purchasedetail.Pno1,Purchasedetail.Batchno,purchasedetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, purchasedetail.purchaserate, purchasedetail.Excise, purchasedetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno" & _
                     " Order By purchasedetail.AutoInc,purchasedetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 4 Then
            ' Transferin mirrors the purchase query column for column, keyed on Sno with AutoInc
            ' as the line.
            strsql = "SELECT Transferindetail.AutoInc As RecPos,Transferindetail.Pno1 As Pno1,Transferindetail.Batchno As Batchno,Transferindetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Transferindetail.qtybilled) AS Qty, Sum(Transferindetail.qtyfree) AS Free, Transferindetail.purchaserate As Rate, Transferindetail.mrp As Mrp, Sum(Transferindetail.discountamount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & _
                     " FROM (((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN Taxplan ON Transferindetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                     " Where Transferin.Sno = '" & LsInvnoSql & "'" & _
                     " GROUP BY Transferindetail.AutoInc,Transferindetail.Pno1,Transferindetail.Batchno,Transferindetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Transferindetail.purchaserate, Transferindetail.Excise, Transferindetail.mrp, Taxplan.[percent], Taxplan.CalculateOn, Taxplan.afterbefore,TaxPlan.reimbursable, Taxplan.LessPerOnAmt,Taxplan.taxsur, party.bstno" & _
                      " Order By Transferindetail.AutoInc,Transferindetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 5 Then
            ' The whole temp table is emptied, not just this note's rows, and is then refilled
            ' with one effective rate per detail line of this note. Two credit or debit calculations
            ' running at once on the same database overwrite each other's temp rows.
            adcn.Execute("delete FROM temp")
            adrstemp = New ADODB.Recordset
            adrsCreditDetail = New ADODB.Recordset
            ' temp is opened with an updatable cursor because rows are added to it; the note's
            ' detail rows are only read.
            adrstemp.Open("select * from temp", adcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            adrsCreditDetail.Open("select * from creditdetail where creditno='" & LsInvnoSql & "'", adcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            While Not adrsCreditDetail.EOF
                adrstemp.AddNew()
                adrstemp.Fields("dstring").Value = P_Invno
                ' dstring and dlong hold the note number and the detail AutoInc, which are exactly
                ' the keys the credit query joins on to attach this rate to its line.
                adrstemp.Fields("dlong").Value = adrsCreditDetail.Fields("AutoInc").Value

                ' A blank scheme keeps rate1 unchanged as the line's rate.
                If adrsCreditDetail.Fields("scheme").Value = "" Or IsDBNull(adrsCreditDetail.Fields("scheme").Value) Then
                    adrstemp.Fields("ddouble").Value = adrsCreditDetail.Fields("rate1").Value
                Else
                    ' A scheme without a plus sign also keeps rate1, as a number.
                    LSValue = Val(adrsCreditDetail.Fields("rate1").Value)
                    lL = InStr(adrsCreditDetail.Fields("scheme").Value, "+")
                    If lL > 0 Then
                        LarrAllDis = Split(adrsCreditDetail.Fields("scheme").Value, "+")
                        ' For a scheme "a+b" the rate is spread over paid plus free units. With
                        ' rate1 120 and scheme "10+2", lLoopCount becomes 12 and the value is 120
                        ' * 10 / 12 = 100.000.
                        lLoopCount = LarrAllDis(0)
                        lLoopCount = lLoopCount + LarrAllDis(1)
                        LSValue = Val(adrsCreditDetail.Fields("rate1").Value) * LarrAllDis(0) / lLoopCount
                        ' The value is rounded to three decimals through a text format and stored
                        ' back in the Double.
                        LSValue = Format(LSValue, "########0.000")

                    End If
                    adrstemp.Fields("ddouble").Value = LSValue
                End If
                adrstemp.Update()
                adrsCreditDetail.MoveNext()
            End While
            ' The credit query takes Rate from temp.ddouble through the join on note number and
            ' AutoInc, so a detail line without a temp row is dropped by the inner join; the tax
            ' name comes from taxtype.
            strsql = "SELECT Creditdetail.AutoInc As RecPos,Creditdetail.Pno1 As Pno1,Creditdetail.Batchno As Batchno,Creditdetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Creditdetail.Quantity) AS Qty, Sum(Creditdetail.quantityfree) AS Free, temp.ddouble As Rate, Creditdetail.mrp As Mrp, Sum(Creditdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & _
                      " FROM ((((Credit INNER JOIN party ON Credit.pcode = party.pcode) INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN Taxplan ON Creditdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode) INNER JOIN temp ON creditdetail.creditno = temp.dstring and creditdetail.AutoInc = temp.dlong" & _
                      " Where Credit.Creditno = '" & LsInvnoSql & "'" & _
                      " GROUP BY Creditdetail.AutoInc,Creditdetail.Pno1,Creditdetail.Batchno,Creditdetail.taxtype,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, temp.ddouble, Creditdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno" & _
                      " Order By Creditdetail.AutoInc,Creditdetail.taxtype,Taxplan.orderby"
        ElseIf P_Type = 6 Then
            ' Staging matches the credit branch but reads debitdetail, whose note key column is
            ' also named creditno; the whole temp table is emptied here too.
            adcn.Execute("delete FROM temp")
            adrstemp = New ADODB.Recordset
            adrsdebitdetail = New ADODB.Recordset
            adrstemp.Open("select * from temp", adcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            adrsdebitdetail.Open("select * from debitdetail where creditno='" & LsInvnoSql & "'", adcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            While Not adrsdebitdetail.EOF
                adrstemp.AddNew()
                adrstemp.Fields("dstring").Value = P_Invno
                adrstemp.Fields("dlong").Value = adrsdebitdetail.Fields("AutoInc").Value

                If adrsdebitdetail.Fields("scheme").Value = "" Or IsDBNull(adrsdebitdetail.Fields("scheme").Value) Then
                    adrstemp.Fields("ddouble").Value = adrsdebitdetail.Fields("rate1").Value
                Else
                    LSValue = Val(adrsdebitdetail.Fields("rate1").Value)
                    lL = InStr(adrsdebitdetail.Fields("scheme").Value, "+")
                    If lL > 0 Then
                        LarrAllDis = Split(adrsdebitdetail.Fields("scheme").Value, "+")
                        lLoopCount = LarrAllDis(0)
                        lLoopCount = lLoopCount + LarrAllDis(1)
                        LSValue = Val(adrsdebitdetail.Fields("rate1").Value) * LarrAllDis(0) / lLoopCount
                        LSValue = Format(LSValue, "########0.000")

                    End If
                    adrstemp.Fields("ddouble").Value = LSValue
                End If
                adrstemp.Update()
                adrsdebitdetail.MoveNext()
            End While
            ' Same shape as the credit query over Debit and Debitdetail, again taking the rate
            ' from the staged temp row.
            strsql = "SELECT Debitdetail.AutoInc As RecPos,Debitdetail.Pno1 As Pno1,Debitdetail.Batchno As Batchno,Debitdetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Debitdetail.Quantity) AS Qty, Sum(Debitdetail.quantityfree) AS Free, temp.ddouble As Rate, Debitdetail.mrp As Mrp, Sum(Debitdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & _
                     " FROM ((((Debit INNER JOIN party ON Debit.pcode = party.pcode) INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) INNER JOIN Taxplan ON Debitdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)INNER JOIN temp ON Debitdetail.creditno = temp.dstring and Debitdetail.AutoInc = temp.dlong" & _
                     " Where Debit.Creditno = '" & LsInvnoSql & "'" & _
                     " GROUP BY Debitdetail.AutoInc,Debitdetail.Pno1,Debitdetail.Batchno,Debitdetail.taxtype,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, temp.ddouble, Debitdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno" & _
                     " Order By Debitdetail.AutoInc,Debitdetail.taxtype,Taxplan.orderby"
        ElseIf P_Type = 7 Then
            ' Sample follows the sales shape but selects no orgrate, so its rate always comes from
            ' the stored rate column.
            strsql = "SELECT Sampledetail.RecPos As RecPos,Sampledetail.Pno1 As Pno1,Sampledetail.Batchno As Batchno,Sampledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Sampledetail.Quantity) AS Qty, Sum(Sampledetail.freequantity) AS Free, Sampledetail.rate As Rate, Sampledetail.mrp As Mrp, Sum(Sampledetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & _
                         " FROM (((Sample INNER JOIN party ON Sample.pcode = party.pcode) INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN Taxplan ON Sampledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                         " Where Sample.Invno = '" & LsInvnoSql & "'" & _
                         " GROUP BY Sampledetail.RecPos,Sampledetail.Pno1,Sampledetail.Batchno,Sampledetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Sampledetail.rate, Sampledetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno" & _
                         " Order By Sampledetail.RecPos,Sampledetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 8 Then
            ' Challan follows the purchase shape: Sno as document key, AutoInc as line key,
            ' purchaserate as rate.
            strsql = "SELECT Challandetail.AutoInc As RecPos,Challandetail.Pno1 As Pno1,Challandetail.Batchno As Batchno,Challandetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Challandetail.qtybilled) AS Qty, Sum(Challandetail.qtyfree) AS Free, Challandetail.Purchaserate As Rate, Challandetail.mrp As Mrp, Sum(Challandetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & _
                     " FROM (((Challan INNER JOIN party ON Challan.pcode = party.pcode) INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN Taxplan ON Challandetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                     " Where Challan.Sno = '" & LsInvnoSql & "'" & _
                     " GROUP BY Challandetail.AutoInc,Challandetail.Pno1,Challandetail.Batchno,Challandetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Challandetail.purchaserate, Challandetail.Excise, Challandetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno" & _
                     " Order By Challandetail.AutoInc,Challandetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 9 Then
            ' Pack selects orgrate like Sale, making it one of the three types whose rate may be
            ' derived.
            strsql = "SELECT Packdetail.RecPos As RecPos,Packdetail.Pno1 As Pno1,Packdetail.Batchno As Batchno,Packdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Packdetail.Quantity) AS Qty, Sum(Packdetail.freequantity) AS Free, Packdetail.rate As Rate, Packdetail.mrp As Mrp, Sum(Packdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,Packdetail.orgrate as orgrate " & _
                      " FROM (((Pack INNER JOIN party ON Pack.pcode = party.pcode) INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN Taxplan ON Packdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                      " Where Pack.Invno = '" & LsInvnoSql & "'" & _
                      " GROUP BY Packdetail.RecPos,Packdetail.Pno1,Packdetail.Batchno,Packdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Packdetail.rate, Packdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno,Packdetail.orgrate" & _
                      " Order By Packdetail.RecPos,Packdetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 10 Then
            ' Quotation uses AutoInc as the line key but sales-style quantity, rate and discount
            ' columns.
            strsql = "SELECT Quotationdetail.AutoInc As RecPos,Quotationdetail.Pno1 As Pno1,Quotationdetail.Batchno As Batchno,Quotationdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Quotationdetail.Quantity) AS Qty, Sum(Quotationdetail.freequantity) AS Free, Quotationdetail.rate As Rate, Quotationdetail.mrp As Mrp, Sum(Quotationdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " & _
                      " FROM (((Quotation INNER JOIN party ON Quotation.pcode = party.pcode) INNER JOIN Quotationdetail ON Quotation.Invno = Quotationdetail.Invno) INNER JOIN Taxplan ON Quotationdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode" & _
                      " Where Quotation.Invno = '" & LsInvnoSql & "'" & _
                      " GROUP BY Quotationdetail.AutoInc,Quotationdetail.Pno1,Quotationdetail.Batchno,Quotationdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Quotationdetail.rate, Quotationdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno" & _
                      " Order By Quotationdetail.AutoInc,Quotationdetail.taxper,Taxplan.orderby"
        End If
        adrsqty = New ADODB.Recordset
        adrsqty1 = New ADODB.Recordset
        ' The document's existing Invtaxdetail rows for this type are removed first because the
        ' loop adds onto whatever row it finds per account; without this, a second run would
        ' double every total. The delete is issued through Recordset.Open on the shared
        ' connection.
        adrsqty1.Open("Delete * From Invtaxdetail Where Invno = '" & LsInvnoSql & "' And Val(Type) = '" & P_Type & "'", adcn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        ' A static cursor is used so RecordCount is known before the loop.
        adrsSale.Open(strsql, adcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        taxrecord = 0
        Tdrec = 0
        Recordcount = adrsSale.RecordCount
        LStaxper = 0
        LSTaxOnrate = 0
        lsrate = 0
        LSPercent = 0
        LSLessper = 0
        LSQty = 0
        LSFree = 0
        LsAccno = 0
        LSAccname = 0
        LsLessperAmt = 0
        LSDis = 0
        If Recordcount > 0 Then
            While Not adrsSale.EOF
                ' Tdrec holds the current line's first tax amount and LsTaxtotal the sum of its
                ' taxes so far; they reset only when RecPos changes, so all plan rows of one line
                ' share them.
                If LSLineno <> adrsSale.Fields("RecPos").Value Then
                    Tdrec = 0
                    LsTaxtotal = 0
                End If
                ' Values for a single plan row start from zero on every row.
                LsTaxOnAmt = 0
                LSTaxAmt = 0
                LSTaxamton = 0
                LsA = 0
                LsB = 0
                LsC = 0
                LsLessperAmt = 0
                LsCGSTAMT = 0
                LsTaxBas = 0
                LsTaxAmt1 = 0
                LsTaxon = 0
                ' The line key is kept so the next row can tell whether it starts a new line.
                LSLineno = adrsSale.Fields("RecPos").Value
                ' A blank product code becomes 0, and a blank batch becomes an empty string.
                If adrsSale.Fields("Pno1").Value <> "" Then
                    LSPno1 = adrsSale.Fields("Pno1").Value
                Else
                    LSPno1 = 0
                End If
                If adrsSale.Fields("Batchno").Value <> "" Then
                    lsBatchno = adrsSale.Fields("Batchno").Value
                Else
                    lsBatchno = ""
                End If
                ' For Sale, Transferout and Pack, a positive orgrate makes the rate come from
                ' RG_GetSaleRate, given orgrate, the stored rate and this tax name's Taxplan rows
                ' in orderby order; all other cases use the stored rate.
                If P_Type = 1 Or P_Type = 2 Or P_Type = 9 Then
                    If adrsSale.Fields("orgrate").Value > 0 Then
                        ' adrsPlan is reused across rows, so any earlier open is closed before it
                        ' is reopened.
                        If adrsPlan.State = 1 Then adrsPlan.Close()
                        LsTaxper1 = adrsSale.Fields("Taxper").Value
                        If adrsPlan.State = 1 Then adrsPlan.Close()
                        adrsPlan.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(LsTaxper1)), "'", "''") & "') order by orderby asc", adcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        LSRate = RG_GetSaleRate(adrsSale.Fields("orgrate").Value, adrsSale.Fields("rate").Value, adrsPlan)
                    Else
                        If adrsSale.Fields("Rate").Value <> "" Then
                            ' Format rounds to between two and four decimals as text; Val turns it
                            ' back into a number where it is used.
                            LSRate = Format(adrsSale.Fields("Rate").Value, "########0.00##")
                        Else
                            LSRate = 0
                        End If
                    End If
                Else
                    If adrsSale.Fields("Rate").Value <> "" Then
                        LSRate = Format(adrsSale.Fields("Rate").Value, "########0.00##")
                    Else
                        LSRate = 0
                    End If
                End If
                If adrsSale.Fields("Mrp").Value <> "" Then
                    LsMrp = Format(adrsSale.Fields("Mrp").Value, "########0.00##")
                Else
                    LsMrp = 0
                End If
                ' Product, batch, rate and MRP are joined into a key; when it or the tax name
                ' differs from the previous row, LSTaxOnAmt1 and LsTaxAmt1 restart at zero. The
                ' key uses MRP rounded to four decimals.
                LS1 = LSPno1 & lsBatchno & LSRate & LsMrp
                If LS1 <> LS2 Then
                    LSTaxOnAmt1 = 0
                    LSTaxAmt1 = 0
                End If
                LS2 = LSPno1 & lsBatchno & LSRate & LsMrp
                LS3 = adrsSale.Fields("Taxper").Value
                If LS3 <> LS4 Then
                    LSTaxOnAmt1 = 0
                    LSTaxAmt1 = 0
                End If
                LS4 = adrsSale.Fields("Taxper").Value
                If adrsSale.Fields("Accname").Value <> "" Then
                    LsAccname = adrsSale.Fields("Accname").Value
                Else
                    LsAccname = ""
                End If
                If adrsSale.Fields("Accno").Value <> "" Then
                    LsAccno = adrsSale.Fields("Accno").Value
                Else
                    LsAccno = ""
                End If
                If adrsSale.Fields("Qty").Value <> "" Then
                    LSQty = Format(adrsSale.Fields("Qty").Value, "########0.00####")
                Else
                    LSQty = 0
                End If
                If adrsSale.Fields("Free").Value <> "" Then
                    LSFree = Format(adrsSale.Fields("Free").Value, "########0.00####")
                Else
                    LSFree = 0
                End If
                If adrsSale.Fields("Discount").Value <> "" Then
                    LSDis = Format(adrsSale.Fields("Discount").Value, "########0.00####")
                Else
                    LSDis = 0
                End If
                ' MRP is read again with up to six decimals, and this value, not the four-decimal
                ' one in the key, feeds the tax math.
                If adrsSale.Fields("Mrp").Value <> "" Then
                    LsMrp = Format(adrsSale.Fields("Mrp").Value, "########0.00####")
                Else
                    LsMrp = 0
                End If
                If adrsSale.Fields("Percent").Value <> "" Then
                    LSPercent = adrsSale.Fields("Percent").Value
                Else
                    LSPercent = 0
                End If
                If adrsSale.Fields("LessPerOnAmt").Value <> "" Then
                    LsLessperAmt = Format(adrsSale.Fields("LessPerOnAmt").Value, "########0.00####")
                Else
                    LsLessperAmt = 0
                End If
                ' When the plan taxes free goods, the free quantity joins the taxed quantity: 10
                ' billed plus 2 free taxes 12 units.
                If adrsSale.Fields("TaxonFree").Value = True Then LSQty = Val(LSQty) + Val(LSFree)
                LSTaxamton = 0
                ' TaxOnRate "1" taxes quantity times rate, and when afterbefore is 1 the summed
                ' discount comes off first: 10 x 50 - 20 = 480.
                If adrsSale.Fields("TaxOnRate").Value = "1" Then
                    LSTaxOnAmt = Val(LSQty) * Val(LSRate)
                    LSTaxOnAmt1 = Val(LSQty) * Val(LsMrp)
                    LsTaxBas = Val(LSQty) * Val(LSRate)
                    If adrsSale.Fields("afterbefore").Value = 1 Then
                        LSTaxOnAmt = Val(LSTaxOnAmt) - Val(LSDis)
                    End If
                ElseIf adrsSale.Fields("TaxOnRate").Value = "2" Then
                    ' TaxOnRate "2" taxes quantity times MRP, with no discount taken off.
                    LSTaxOnAmt = Val(LSQty) * Val(LsMrp)
                    LSTaxOnAmt1 = Val(LSQty) * Val(LsMrp)
                    LsTaxBas = Val(LSQty) * Val(LSRate)
                ElseIf adrsSale.Fields("TaxOnRate").Value = "3" Then
                    ' TaxOnRate "3" treats MRP as tax-inclusive and backs the tax out. With
                    ' quantity 2, MRP 118 and percent 18, the base is 236 / 118 * 100 = 200. A
                    ' zero amount or divisor leaves the base at 0.
                    LSTaxper = 100 + Val(LSPercent)
                    Lsrevtaxon = 0
                    LSTaxOnAmt = 0
                    LSTaxOnAmt = Val(LSQty) * Val(LsMrp)
                    LsA = 0
                    ' This abatement is replaced by the later one whenever LessPerOnAmt is
                    ' positive.
                    If Val(LsLessperAmt) > 0 Then
                        LsA = Val(LSTaxOnAmt) * Val(LsLessperAmt) / 100
                    End If
                    If Val(LSTaxOnAmt) > 0 Then
                        If Val(LSTaxper) > 0 Then
                            Lsrevtaxon = Val(LSTaxOnAmt) / Val(LSTaxper) * 100
                        End If
                    End If
                    LSTaxOnAmt = Val(Lsrevtaxon)
                    LsTaxBas = Val(Lsrevtaxon)
                    LsTaxon = Val(LSQty) * Val(LSRate)
                    LsRevMrp = Format(Val(Lsrevtaxon), "########0.00####")
                End If
                ' LessPerOnAmt is a percentage taken off the base: a base of 500 with 20 gives LsA
                ' = 100.
                If Val(LsLessperAmt) > 0 Then
                    LsA = Val(LSTaxOnAmt) * Val(LsLessperAmt) / 100
                    LsA = Format(Val(LsA), "########0.00####")
                End If
                ' The abatement is subtracted only when TaxOnRate is not "3", giving 400 in that
                ' example; LSTaxamton is zero at this point, so adding it changes nothing.
                If adrsSale.Fields("TaxOnRate").Value <> "3" Then
                    LSTaxOnAmt = Val(LSTaxOnAmt) - Val(LsA) + Val(LSTaxamton)
                End If
                ' With taxsur 2 the row is levied on the line's earlier taxes, not on the goods:
                ' the first tax alone when CalculateOn is "2", otherwise all taxes so far. Without
                ' it, CalculateOn "2" keeps the goods base alone and any other value adds the
                ' taxes so far. Example: 5% on 1000 gives 50, and a following taxsur 2 row at 10%
                ' with CalculateOn "2" gives 5.
                If adrsSale.Fields("taxsur").Value = 2 Then
                    If adrsSale.Fields("CalculateOn").Value = "2" Then
                        LSTaxOnAmt = Val(Tdrec)
                    Else
                        LSTaxOnAmt = Val(LsTaxtotal)
                    End If
                Else
                    If adrsSale.Fields("CalculateOn").Value = "2" Then
                        LSTaxOnAmt = Val(LSTaxOnAmt)
                    Else
                        LSTaxOnAmt = Val(LSTaxOnAmt) + Val(LsTaxtotal)
                    End If
                End If
                ' Tax equals base times percent over 100, rounded to two decimals through Format:
                ' a base of 400 at 9% gives 36.00.
                LsCGSTAMT = Val(LSTaxOnAmt) * Val(LSPercent) / 100
                LsCGSTAMT = Format(Val(LsCGSTAMT), "########0.00")
                LSTaxamton = Val(LSTaxamton) + Val(LsCGSTAMT)
                ' Tdrec keeps the line's first nonzero tax amount; if the first tax is zero, the
                ' next one takes its place.
                If Tdrec = 0 Then Tdrec = Val(LsCGSTAMT)
                ' The line's running tax total feeds the base of its later plan rows.
                LsTaxtotal = Val(LsTaxtotal) + Val(LsCGSTAMT)

                ' One Invtaxdetail row per document, type and account collects every line's
                ' amounts; Account is compared as a number, matching the Val of the code stored on
                ' insert.
                adrsqty1.Open("Select * From Invtaxdetail Where Invno = '" & LsInvnoSql & "' And Val(Type) = '" & P_Type & "' And Val(Account) = '" & Val(LsAccno) & "'", adcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
                Recordcount = adrsqty1.RecordCount
                Dim ltaxbas, lTaxAmt As Object
                Dim tbase, tamt As Object
                If Recordcount > 0 Then
                    ltaxbas = adrsqty1.Fields("TaxOnAmt").Value
                Else
                    ltaxbas = 0
                End If
                If Recordcount > 0 Then
                    lTaxAmt = adrsqty1.Fields("TaxAmt").Value
                Else
                    lTaxAmt = 0
                End If
                ' This row's base and tax are added to the account's existing totals, and a new
                ' account starts from zero.
                tbase = Val(ltaxbas) + Val(LSTaxOnAmt)
                tamt = Val(lTaxAmt) + Val(LsCGSTAMT)
                If Recordcount = 0 Then
                    adrsqty1.AddNew()
                    ' A new row stores the key in upper case, the type and the numeric account,
                    ' where an empty code becomes 0. The account name is stored only when it is
                    ' not blank.
                    adrsqty1.Fields("Invno").Value = UCase(P_Invno)
                    adrsqty1.Fields("Type").Value = P_Type
                    adrsqty1.Fields("Account").Value = Val(LsAccno)
                    If LTrim(RTrim(LsAccname)) <> "" Then
                        adrsqty1.Fields("Accountname").Value = LsAccname
                    End If
                End If
                adrsqty1.Fields("TaxOnAmt").Value = Val(tbase)
                adrsqty1.Fields("TaxAmt").Value = Val(tamt)
                ' A row from AddNew is committed with Update, and an existing row is written back
                ' with UpdateBatch for the current record only.
                If Recordcount = 0 Then
                    adrsqty1.Update()
                Else
                    adrsqty1.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                End If
                If Recordcount = 0 Then
                    adrsqty1.Update()
                Else
                    adrsqty1.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                End If
                ' The recordset is closed on each pass because the same object is reopened for the
                ' next row's account, and Open fails on a recordset that is already open.
                adrsqty1.Close()
                adrsSale.MoveNext()
            End While
        End If
        adrsSale.Close()

        ' The connection is closed only if it is open.
        If adcn.State = 1 Then
            adcn.Close()
        End If
    End Function
End Class
