' Computes a money total of stock movements between two dates by running one SUM query per
' document table over a single ADODB connection. Each query multiplies a quantity column by a rate
' column and keeps only rows whose pno1 appears in product. Purchase, credit, transfer-in,
' surplus, replace-in, release, challan, sales-return and transfer-out-return details are added
' into invalue, while hold, sale, sample, transfer-out, debit, breakage, shortage, replace-out and
' pack details are subtracted into outvalue. Opy chooses the result: 1 adds the prodstockopening
' value to the net movement, 2 returns invalue, 3 returns outvalue, and any other value returns
' the net movement alone. One recordset variable is closed and recreated before each query, and
' each return path closes the connection if it is open.
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' constring opens the connection and is also passed to erlog.CheckError after each query.
    ''' cdtt1 and cdtt2 become the inclusive start and end of every date filter, and Opy is compared
    ''' with 1, 2 and 3 to pick what is returned.
    ''' </summary>
    Public Function MR_ReturnOpeningStockValueTotal_ORG(ByVal constring As String, ByVal cdtt1 As Date, ByVal cdtt2 As Date, ByVal Opy As Object) As Object
        ' After any runtime failure, whether opening the connection, a query or a conversion,
        ' execution continues at the next statement, so the function still returns whatever totals
        ' it had reached.
        On Error Resume Next
        Dim stockvalue, MyOpenValue As Double
        Dim invalue, outvalue As Object
        Dim erlog As New clsPmsErrorLog
        Dim adoconn As New ADODB.Connection
        adoconn.Open(constring)
        Dim adorst As New ADODB.Recordset
        Dim DtEnd, DtStart As Date
        Dim strsql As Object

        ' Starting at 0 means that when Opy is not 1, stockvalue carries no opening amount into
        ' the final sum.
        MyOpenValue = 0

        ' The opening query has no date filter, so it sums quantity*purchaserate over every
        ' prodstockopening row whose pno1 exists in product.
        If Opy = 1 Then
            strsql = "select sum(quantity*purchaserate) as temp from  prodstockopening where pno1 in (select product.pno1 from  product )"
            ' State 1 is the open state; closing and replacing the recordset before each Open lets
            ' one variable be reused for every query below.
            If adorst.State = 1 Then adorst.Close()
            adorst = Nothing
            adorst = New ADODB.Recordset
            adorst.Open(strsql, adoconn, 3, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
            ' SUM over zero matching rows gives Null, so this check leaves the running value
            ' unchanged instead of adding nothing-valued data.
            If IsDBNull(adorst.Fields("Temp").Value) Then
            Else
                ' Format rounds to two decimals and returns a string, which the addition converts
                ' back to a number: a sum of 1234.567 becomes "1234.57" and MyOpenValue becomes
                ' 1234.57.
                MyOpenValue = MyOpenValue + Format(adorst.Fields("Temp").Value, "#########0.00")
            End If
        End If
        DtEnd = cdtt2
        DtStart = cdtt1

        ' stockvalue holds the opening value, invalue the incoming total and outvalue the outgoing total.
        stockvalue = MyOpenValue
        invalue = 0
        outvalue = 0

        ' An end date before the start skips every movement query. The function then returns only
        ' the opening value when Opy is 1, and 0 for any other Opy, including 2 and 3. Equal dates
        ' pass and cover a single day.
        If DtEnd < DtStart Then
            ' Both statements after Then belong to the single-line If, so the connection is
            ' released only when it is open.
            If adoconn.State = 1 Then adoconn.Close() : adoconn = Nothing
            MR_ReturnOpeningStockValueTotal_ORG = stockvalue
            Exit Function
        End If

        ' Mid takes characters from the date's string form. For "15/03/2024" it picks "03", "15"
        ' and "2024", which gives #03-15-2024#, month first. Between includes both ends. Only
        ' detail rows whose purchase header falls in range are summed.
        strsql = "select sum(qtybilled*purchaserate) as temp from  purchasedetail where sno in (select purchase.sno from  purchase where sdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        ' This uses the same static cursor as the opening query. CheckError receives the same
        ' fixed label after every query in this function.
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            ' invalue is an Object that starts as 0, and adding the formatted string yields a
            ' number: 0 + "250.00" gives 250.
            invalue = invalue + Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' Credit notes count only when the header is within range and has postinginaccount true,
        ' and the detail row has status 'F'.
        strsql = "select sum(quantity*rate1) as temp from  creditdetail where (creditno in (select credit.creditno from  credit where creditdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "# and postinginaccount = true) and (status='F' and pno1 in (select product.pno1 from  product )))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' Transfer-in headers also need postinginreport true. The detail row has no status
        ' condition.
        strsql = "select sum(qtybilled*purchaserate) as temp from  transferindetail where sno in (select transferin.sno from  transferin where ((sdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' Surplus details are valued at rate rather than a purchase rate, with only the date and
        ' product filters.
        strsql = "select sum(quantity*rate) as temp from  surplusdetail where invno in (select surplus.invno from  surplus where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "##########0.00")
        End If

        ' Replace-in details need status 'F' on the detail row. The header has no posting flag.
        strsql = "select sum(quantity*rate1) as temp from  replaceindetail where (creditno in (select replacein.creditno from  replacein where creditdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product)))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        strsql = "select sum(quantity*rate) as temp from  releasedetail where invno in (select release.invno from  release where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product)"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "##########0.00")
        End If

        ' Only the unconverted part of a challan line counts: qtybilled 10, convqty 4 and
        ' purchaserate 5 add 30.
        strsql = "select sum((qtybilled-convqty)*purchaserate) as temp from  challandetail where sno in (select challan.sno from  challan where sdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product)"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "##########0.00")
        End If

        ' Sales-return details are matched by their creditno against sale.invno, so the sale
        ' invoice date, not a return date, decides whether they fall in range. Status must be 'F'.
        strsql = "select sum(quantity*rate1) as temp from  salesreturndetail where (creditno in (select sale.invno from  sale where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' Return details here are matched to transferout invoices in range, the same table the
        ' outgoing transfer query below reads with an extra postinginreport condition.
        strsql = "select sum(quantity*rate1) as temp from  toutreturndetail where (creditno in (select transferout.invno from  transferout where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            invalue = invalue + Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' From here on every total is subtracted, so outvalue stays zero or negative while the sums
        ' are positive.
        strsql = "select sum(quantity*rate) as temp from  holddetail where invno in (select hold.invno from  hold where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            ' Subtracting the formatted sum turns it into a negative contribution: 0 - "120.00"
            ' leaves outvalue at -120.
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        strsql = "select sum(quantity*rate) as temp from  saledetail where invno in (select sale.invno from  sale where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' Sample headers must be in range and have postinginreport true for their details to count
        ' as outgoing.
        strsql = "select sum(quantity*rate) as temp from  sampledetail where invno in (select sample.invno from  sample where ((invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "##########0.00")
        End If

        ' Outgoing transfers use the same postinginreport condition as incoming ones, keeping both
        ' sides of a transfer filtered alike.
        strsql = "select sum(quantity*rate) as temp from  transferoutdetail where invno in (select transferout.invno from  transferout where ((invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "##########0.00")
        End If

        ' Debit details are matched through creditno and creditdate, mirroring the credit query,
        ' and need status 'F'.
        strsql = "select sum(quantity*rate1) as temp from  debitdetail where (creditno in (select debit.creditno from  debit where creditdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' Breakage has only the date and product filters, with no posting or status condition.
        strsql = "select sum(quantity*rate) as temp from  breakagedetail where invno in (select breakage.invno from  breakage where ((invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#)) and pno1 in (select product.pno1 from  product))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "##########0.00")
        End If

        ' Shortage is filtered the same way as breakage: date range and product membership only.
        strsql = "select sum(quantity*rate) as temp from  shortagedetail where invno in (select shortage.invno from  shortage where ((invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#)) and pno1 in (select product.pno1 from  product ))"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' Replace-out details have no status condition, unlike replace-in, which requires status
        ' 'F'.
        strsql = "select sum(quantity*rate) as temp from  replaceoutdetail where invno in (select replaceout.invno from  replaceout where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product)"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' As with challans, only quantity not yet converted is valued: quantity 8, convqty 3 and
        ' rate 2 subtract 10.
        strsql = "select sum((quantity-convqty)*rate) as temp from  packdetail where invno in (select pack.invno from  pack where invdate between #" & Mid(DtStart, 4, 2) & "-" & Mid(DtStart, 1, 2) & "-" & Mid(DtStart, 7, 4) & "# and #" & Mid(DtEnd, 4, 2) & "-" & Mid(DtEnd, 1, 2) & "-" & Mid(DtEnd, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        If adorst.State = 1 Then adorst.Close()
        adorst = Nothing
        adorst = New ADODB.Recordset
        adorst.Open(strsql, adoconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified) : erlog.CheckError(constring, "MR_ReturnOpeningStockValue")
        If IsDBNull(adorst.Fields("Temp").Value) Then
        Else
            outvalue = outvalue - Format(adorst.Fields("Temp").Value, "#########0.00")
        End If

        ' For Opy 2 the opening query never ran, so the returned invalue is the incoming total for
        ' the range alone.
        If Opy = 2 Then
            If adoconn.State = 1 Then adoconn.Close()
            MR_ReturnOpeningStockValueTotal_ORG = invalue
        ElseIf Opy = 3 Then
            If adoconn.State = 1 Then adoconn.Close()
            MR_ReturnOpeningStockValueTotal_ORG = outvalue
        Else
            ' outvalue is already negative, so subtracting outvalue * -1 adds it: opening 1000,
            ' incoming 300 and outvalue of -200 give 1000 + 300 - 200 = 1100.
            stockvalue = stockvalue + invalue - (outvalue * -1)
            ' Only this branch and the early exit also clear the connection reference after
            ' closing it.
            If adoconn.State = 1 Then adoconn.Close() : adoconn = Nothing
            MR_ReturnOpeningStockValueTotal_ORG = stockvalue
        End If

    End Function


End Class
