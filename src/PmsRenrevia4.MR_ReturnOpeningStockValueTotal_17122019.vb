' Computes one stock value over a date range from a Jet/Access database reached through ADODB,
' using a connection opened from the supplied string for the length of the call. An optional
' opening-stock total comes from a single query over prodstockopening with no date filter.
' Movements in the range come from two combined queries: nine receipt-side tables are summed into
' recvalue and nine issue-side tables into issuevalue, each row valued as quantity times rate. The
' mode argument then picks which figure to return, and every normal exit closes the connection
' first.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns a stock value for cdtt1 to cdtt2. Opy 1 gives opening stock plus received minus
    ''' issued. 2 gives received value only. 3 gives issued value as a negative number. Any other
    ''' value gives received minus issued, with no opening stock. A failed connection or query
    ''' raises its error to the caller.
    ''' </summary>
    Function MR_ReturnOpeningStockValueTotal_17122019(ByVal constring As String, ByVal cdtt1 As Date, ByVal cdtt2 As Date, ByVal Opy As Object) As Object
        On Error GoTo 0

        Dim objUpgrade As New clsPmsErrorLog
        Dim myconUpgrade As New ADODB.Connection
        ' Opened before any branch, so each of the exits below has to close it.
        myconUpgrade.Open(constring)
        Dim myrs As New ADODB.Recordset
        Dim tempstr, tm7, tm8 As Object
        Dim cdt1, cdt2 As Date
        Dim stockvalue As Double
        cdt2 = cdtt2
        cdt1 = cdtt1
        stockvalue = 0
        Dim recvalue, issuevalue As Object
        recvalue = 0
        issuevalue = 0
        ' Opy is an Object compared with late binding under Option Strict Off, so a numeric string
        ' such as "1" also selects this mode.
        If Opy = 1 Then
            ' The left join starts from product, so products with no opening row give Null
            ' products, which SUM skips. There is no date filter, so the whole opening table is
            ' counted.
            tempstr = "select sum( prodstockopening.quantity* prodstockopening.purchaserate) as temp from product left join prodstockopening on product.pno1=prodstockopening.pno1  "
            If myrs.State = ObjectStateEnum.adStateOpen Then myrs.Close()
            myrs = Nothing
            myrs = New ADODB.Recordset
            ' A static cursor lets the single summary row be read straight after opening.
            myrs.Open(tempstr, myconUpgrade, CursorTypeEnum.adOpenStatic)
            If IsDBNull(myrs("Temp").Value) = True Then
            Else
                ' Format rounds to two decimals and returns a string with no grouping separator,
                ' which late binding turns back into a number for the addition. For example,
                ' 1234.567 becomes "1234.57" and adds 1234.57.
                stockvalue = stockvalue + VB.Format(myrs("Temp").Value, "#########0.00")
            End If
        End If
        '============================== fro query adding ===============
        If cdt2 < cdt1 Then
            ' With a reversed range no movement query runs. Mode 1 returns the opening total alone
            ' and every other mode returns 0. For example, cdtt1 of 10 March and cdtt2 of 1 March
            ' ends here.
            If myconUpgrade.State = ObjectStateEnum.adStateOpen Then
                myconUpgrade.Close()
                myconUpgrade = Nothing
            End If
            MR_ReturnOpeningStockValueTotal_17122019 = stockvalue
            Exit Function
        End If
        ' The dates are written month first for the # literal. For example, 5 March 2019 becomes
        ' #03-05-2019#.
        tempstr = "select sum(purchasedetail.qtybilled*purchasedetail.purchaserate) as temp from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join product on purchasedetail.pno1=product.pno1 where purchase.sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        ' Credit rows count only when the header is posted in account and the detail status is
        ' 'F'.
        tm7 = "select sum(creditdetail.quantity*creditdetail.rate1) as temp from  (credit left join creditdetail on credit.creditno=creditdetail.creditno)left join product on creditdetail.pno1=product.pno1 where credit.creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and credit.postinginaccount = true and creditdetail.status='F' "
        ' Transfer-in rows count only when the header is marked for posting in report.
        tm8 = "select sum(transferindetail.qtybilled*transferindetail.purchaserate) as temp from (transferin left join transferindetail on transferin.sno=transferindetail.sno)left join product on transferindetail.pno1=product.pno1 where transferin.sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and transferin.postinginreport=true "
        Dim tm1, tm2, tm3, tm4, tm5, tm6 As Object
        tm1 = "select sum(surplusdetail.quantity*surplusdetail.rate) as temp from (surplus left join surplusdetail on surplus.invno=surplusdetail.invno)left join product on surplusdetail.pno1=product.pno1 where surplus.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        tm2 = "select sum(replaceindetail.quantity*replaceindetail.rate1) as temp from (replacein left join replaceindetail on replacein.creditno=replaceindetail.creditno)left join product on replaceindetail.pno1=product.pno1 where replacein.creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and replaceindetail.status='F' "
        tm3 = "select sum(releasedetail.quantity*releasedetail.rate) as temp from (release left join releasedetail on release.invno=releasedetail.invno)left join product on releasedetail.pno1=product.pno1 where release.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        ' Challan value uses the unconverted part of each line. For example, 10 billed with 4
        ' converted at a rate of 25 gives (10 - 4) * 25 = 150.
        tm4 = "select sum((challandetail.qtybilled-challandetail.convqty)*challandetail.purchaserate) as temp from (challan left join challandetail on challan.sno=challandetail.sno)left join product on challandetail.pno1=product.pno1 where challan.sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        ' Sales-return lines are matched to sale headers by invno = creditno, and the range is
        ' taken from the sale's invdate rather than a return date.
        tm5 = "select sum(salesreturndetail.quantity*salesreturndetail.rate1) as temp from (sale left join salesreturndetail on sale.invno=salesreturndetail.creditno)left join product on salesreturndetail.pno1=product.pno1 where sale.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and salesreturndetail.status='F' "
        ' Transfer-out return lines are matched the same way, with the range taken from
        ' transferout.invdate.
        tm6 = "select sum(toutreturndetail.quantity*toutreturndetail.rate1) as temp from (transferout left join toutreturndetail on transferout.invno=toutreturndetail.creditno)left join product on toutreturndetail.pno1=product.pno1 where transferout.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and toutreturndetail.status='F' "
        ' Each inner select yields one row. UNION ALL keeps equal totals from different tables.
        ' With UNION, a purchase total of 200 and a surplus total of 200 would merge into one row,
        ' and the result would be 200 instead of 400. The outer SUM skips inner Nulls, so a table
        ' with no rows in range adds nothing.
        tempstr = "select sum(temp) as temp2 from (" & tempstr & vbCr & " UNION ALL " & vbCr & tm7 & " UNION ALL " & vbCr & _
                   tm8 & " UNION ALL " & vbCr & _
                   tm1 & " UNION ALL " & vbCr & tm2 & " UNION ALL " & vbCr & tm3 & " UNION ALL " & vbCr & tm4 & " UNION ALL " & vbCr & tm5 & " UNION ALL " & vbCr & tm6 & ") "
        myrs = Nothing
        myrs = New ADODB.Recordset
        myrs.Open(tempstr, myconUpgrade, CursorTypeEnum.adOpenStatic)
        ' If every source is Null, the outer sum is Null and recvalue stays 0.
        If IsDBNull(myrs("Temp2").Value) = True Then
        Else
            ' The same two-decimal rounding as the opening total applies here, added late-bound
            ' into the Object recvalue.
            recvalue = recvalue + VB.Format(myrs("Temp2").Value, "#########0.00")
        End If
        ' Closed before the recordset is replaced for the issue-side query.
        If myrs.State = ObjectStateEnum.adStateOpen Then myrs.Close()
        '===================================================================================================
        tempstr = "select sum(holddetail.quantity*holddetail.rate) as temp from (hold LEFT JOIN holddetail ON hold.invno=holddetail.invno)left join product on holddetail.pno1=product.pno1 where hold.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        ' The sale header here feeds saledetail as an issue, while the receipt side joins the same
        ' header to salesreturndetail.
        tm7 = "select sum(saledetail.quantity*saledetail.rate) as temp from (sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1 where sale.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        ' Sample rows count only when the header is marked for posting in report.
        tm8 = "select sum(sampledetail.quantity*sampledetail.rate) as temp from (sample left join sampledetail on sample.invno=sampledetail.invno)left join product on sampledetail.pno1=product.pno1 where sample.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and sample.postinginreport=true "
        ' Transfer-out rows carry the same posting-in-report condition.
        tm1 = "select sum(transferoutdetail.quantity*transferoutdetail.rate) as temp from  (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno)left join product on transferoutdetail.pno1=product.pno1 where transferout.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and transferout.postinginreport=true "
        ' Debit lines count only with status 'F', like the credit lines on the receipt side.
        tm2 = "select sum(debitdetail.quantity*debitdetail.rate1) as temp from (debit left join debitdetail on debit.creditno=debitdetail.creditno)left join product on debitdetail.pno1=product.pno1 where debit.creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and debitdetail.status='F' "
        tm3 = "select sum(breakagedetail.quantity*breakagedetail.rate) as temp from (breakage left join breakagedetail on breakage.invno=breakagedetail.invno)left join product on breakagedetail.pno1=product.pno1 where breakage.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        tm4 = "select sum(shortagedetail.quantity*shortagedetail.rate) as temp from (shortage left join shortagedetail on shortage.invno=shortagedetail.invno)left join product on shortagedetail.pno1=product.pno1 where shortage.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        tm5 = "select sum(replaceoutdetail.quantity*replaceoutdetail.rate) as temp from (replaceout left join replaceoutdetail on replaceout.invno=replaceoutdetail.invno)left join product on replaceoutdetail.pno1=product.pno1 where replaceout.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        ' Pack value, like challan, uses quantity minus convqty. For example, 8 packed with 3
        ' converted at a rate of 10 gives 50.
        tm6 = "select sum((packdetail.quantity-packdetail.convqty)*packdetail.rate) as temp from (pack left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1 where pack.invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# "
        ' Built the same way as the receipt union, so the same UNION ALL and Null rules apply.
        tempstr = "select sum(temp) as temp2 from (" & tempstr & vbCr & " UNION ALL " & vbCr & tm7 & " UNION ALL " & vbCr & _
                   tm8 & " UNION ALL " & vbCr & _
                   tm1 & " UNION ALL " & vbCr & tm2 & " UNION ALL " & vbCr & tm3 & " UNION ALL " & vbCr & tm4 & " UNION ALL " & vbCr & tm5 & " UNION ALL " & vbCr & tm6 & ") "
        If myrs.State = ObjectStateEnum.adStateOpen Then myrs.Close()
        myrs = Nothing
        myrs = New ADODB.Recordset
        ' Both unions run whatever the mode, so modes 2 and 3 still pay for the other side's
        ' query.
        myrs.Open(tempstr, myconUpgrade, CursorTypeEnum.adOpenStatic)
        If IsDBNull(myrs("Temp2").Value) = True Then
        Else

            ' Issued value is stored negated, so issuevalue is zero or negative from here on.
            issuevalue = issuevalue - VB.Format(myrs("Temp2").Value, "#########0.00")
        End If
        ' Mode 2 returns receipts only. The opening total was never queried outside mode 1, so it
        ' plays no part here.
        If Opy = 2 Then
            If myrs.State = ObjectStateEnum.adStateOpen Then myrs.Close()
            If myconUpgrade.State = ObjectStateEnum.adStateOpen Then myconUpgrade.Close()
            MR_ReturnOpeningStockValueTotal_17122019 = recvalue
            Exit Function
        End If
        ' Mode 3 returns the issued value still negated. For example, 300 of issues comes back as
        ' -300.
        If Opy = 3 Then
            If myrs.State = ObjectStateEnum.adStateOpen Then myrs.Close()
            If myconUpgrade.State = ObjectStateEnum.adStateOpen Then myconUpgrade.Close()
            MR_ReturnOpeningStockValueTotal_17122019 = issuevalue
            Exit Function
        End If
        ' issuevalue * -1 is the positive issued value, so this is opening + received - issued. For
        ' example, 1000 + 500 - (-300 * -1) = 1200. Outside mode 1, stockvalue is still 0 here.
        stockvalue = stockvalue + recvalue - (issuevalue * -1)
        ' Reached for mode 1 and for any mode value other than 1, 2 or 3.
        If myrs.State = ObjectStateEnum.adStateOpen Then myrs.Close()
        If myconUpgrade.State = ObjectStateEnum.adStateOpen Then
            myconUpgrade.Close()
            myconUpgrade = Nothing
        End If
        ' Outside mode 1 this is received minus issued over the range. For example, 500 received
        ' and 300 issued gives 200.
        MR_ReturnOpeningStockValueTotal_17122019 = stockvalue
        Exit Function

    End Function
End Class
