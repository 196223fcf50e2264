Partial Public Class PmsRenrevia4
    Public Sub RG_StockSummaryTransactedRate(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal QTP As Integer, ByVal grpnm As Object, ByVal COMPNM As Object, ByVal LoginOperator As String)
        ' A connection or summary query that cannot open is raised to the caller, so no empty
        ' summary is shown and logged; a failing step while the grid is filled (a NULL group) is skipped.
        On Error GoTo 0
        Dim objError As New clsPmsErrorLog
        Dim cn As New ADODB.Connection

        ' The connection is opened from the caller's connection string and stays open through the
        ' query and the grid fill. It is closed on the normal path at the end, or early when the
        ' progress dialog check stops the run inside the loop.
        cn.Open(constring)
        Dim REC As String, msg As String, strsql As String
        ' opiamt0 holds the combined opening-balance SQL and opiamt00 the combined in-period SQL.
        ' Both are spliced as text into the outer summing query, so they hold SQL statements, not
        ' results.
        Dim opiamt0, opiamt00 As String
        Dim dr As Integer
        Dim Da, Db As String
        Dim ROW, TOTAL, id As Integer
        ' CP and selling_rate only carry the grand-total closing quantity and closing value, which
        ' are computed after the loop from the grand-total accumulators.
        Dim CP, selling_rate As Double
        Dim sql1, sql2, sql3, sql4, sql5, sql6, sql7, sql8, sql9, sql10, sql11, sql12, sql13, sql14, sql15, sql16, sql17, sql18, sql19, sql20, sql21, sql22 As String
        Dim rec3 As New ADODB.Recordset

        ' Label3 is set to bold at its current face and size before its text is set. Its text,
        ' with the dd/MM/yy dates from cdt1 and cdt2, is also what gets written to the user log at
        ' the end, cut to 200 characters.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Stock Summary On Transacted Rate Accounts Register ||"
        myform.Label3.Text = "Stock Summary On Transacted Rate From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' strfiltr is appended to the WHERE of every branch query below, so one filter applies to
        ' opening and period figures alike. QTP = 1 limits rows to the listed product groups and
        ' QTP = 2 to the listed product.company codes. Any other value leaves it empty, so all
        ' products are included. It begins with " and ", so each WHERE it follows must already
        ' hold a condition.
        Dim strfiltr As String
        strfiltr = ""
        If QTP = 1 Then
            strfiltr = " and product.groupname in (" & (grpnm) & ") "
        ElseIf QTP = 2 Then
            strfiltr = " and product.company in (" & (COMPNM) & ") "
        End If

        ' Opening-stock branch: quantity is paid plus free opening quantity, valued at
        ' LAST(STOCK.PURCHASERATE) of the joined stock rows in the group. The WHERE on
        ' STOCK.batchno requires a stock row with the same batch as the opening row, so opening
        ' rows without one drop out despite the LEFT JOIN. Every branch returns the same ten
        ' columns in the same order, because UNION ALL matches columns by position. The pack
        ' column joins pack1 and pack2 as text, so 10 and 15 give "10 X 15".
        sql1 = "select sum(prodstockopening.quantity+prodstockopening.quantityfree) as OQTY," _
    & "sum((prodstockopening.quantity+prodstockopening.quantityfree))*LAST(STOCK.PURCHASERATE) as OAMT," _
     & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
     & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
     & " ((prodstockopening left join product on product.pno1=prodstockopening.pno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1) LEFT JOIN party ON product.company = party.pcode  " _
     & "WHERE STOCK.batchno=prodstockopening.batchno " & strfiltr & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Opening branches sql2 to sql22 take every document dated strictly before p_Dt1, so p_Dt1
        ' itself belongs to the period. Receipts add to OQTY/OAMT as positive values. Purchases
        ' count billed, free and replacement quantity, but value only the billed quantity at
        ' purchase rate plus excise. For example, qtybilled 10, qtyfree 2, qtyrepl 0, purchaserate
        ' 5 and excise 1 give OQTY 12 and OAMT 10 × 6 = 60.
        sql2 = "select sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as OAMT," _
             & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
             & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack FROM ((purchase " _
             & "LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN PRODUCT ON purchasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode " _
    & "where purchase.sdate < #" & p_Dt1 & "#  " & strfiltr & " GROUP BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname"

        ' Transfers in count only headers with postinginreport true. The same flag gates transfers
        ' out (sql7), their returns (sql15) and transfer-in returns (sql20), in both the opening
        ' and the period sets.
        sql3 = "select sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as OAMT," _
            & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
            & " ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN PRODUCT ON transferindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
    & "where sdate < #" & p_Dt1 & "#  " & strfiltr & " and  postinginreport=true  GROUP BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Credit lines count only with status 'F'. The same status test applies to the debit,
        ' sales return, transfer-out return, replace-in, transfer-in return, purchase return and
        ' pack return branches. Those branches value a line by its stored amount rather than
        ' quantity × rate.
        sql4 = "select sum(creditdetail.quantity+quantityfree) as OQTY,sum(creditdetail.amount) as OAMT," _
            & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
            & "((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN PRODUCT ON creditdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode " _
    & "where creditdate < #" & p_Dt1 & "#  " & strfiltr & " and creditdetail.status='F' GROUP BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Surplus adds to stock, but its value uses paid quantity only, so free quantity raises
        ' OQTY without raising OAMT.
        sql5 = "select sum(surplusdetail.quantity+freequantity) as OQTY,sum(surplusdetail.quantity*surplusdetail.rate) as OAMT ," _
            & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
            & "((surplus LEFT JOIN surplusdetail ON surplus.invno = surplusdetail.invno) LEFT JOIN PRODUCT ON surplusdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode " _
    & " where invdate < #" & p_Dt1 & "#  " & strfiltr & " GROUP BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Issues before p_Dt1 are multiplied by -1, so once the outer query sums them with
        ' receipts, OQTY and OAMT give the net opening balance. For example, 12 received and 5
        ' sold before p_Dt1 give OQTY 12 + (-5) = 7. Sale value counts the paid quantity only;
        ' free and replacement quantity lower stock without lowering OAMT.
        sql6 = "select sum(saledetail.quantity+freequantity+repqty)*(-1) as OQTY,sum(saledetail.quantity*rate)*(-1) as OAMT," _
            & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
            & "((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN PRODUCT ON saledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
    & " where invdate < #" & p_Dt1 & "#  " & strfiltr & "  GROUP BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Transfers out reduce opening stock the same way sales do, but only for headers flagged
        ' postinginreport.
        sql7 = "select sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty)*(-1) as OQTY,sum(transferoutdetail.quantity*rate)*(-1) as OAMT," _
            & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
            & "((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN PRODUCT ON transferoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
    & "where invdate < #" & p_Dt1 & "#  " & strfiltr & " and  postinginreport=true  GROUP BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Samples, debit notes (sql9), shortages (sql10), breakages (sql11) and holds (sql12) all
        ' reduce opening stock through the same -1 factor. Apart from debit notes, which use the
        ' stored amount, each values only its paid quantity at the line rate.
        sql8 = "select sum(sampledetail.quantity+sampledetail.freequantity+repqty)*(-1) as OQTY,sum(sampledetail.quantity*rate)*(-1) as OAMT," _
            & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
            & "((sample LEFT JOIN sampledetail ON sample.invno = sampledetail.invno) LEFT JOIN PRODUCT ON sampledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
      & " where  invdate < #" & p_Dt1 & "#  " & strfiltr & "  GROUP BY  PRODUCT.pname, " _
      & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql9 = "select sum(debitdetail.quantity+quantityfree)*(-1) as OQTY,sum(debitdetail.amount)*(-1) as OAMT," _
        & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
        & "((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN PRODUCT ON debitdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & "where creditdate < #" & p_Dt1 & "#  " & strfiltr & " and debitdetail.status='F' GROUP BY  PRODUCT.pname, " _
        & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql10 = "select sum(shortagedetail.quantity+freequantity)*(-1) AS OQTY,sum(shortagedetail.quantity*rate)*(-1) as OAMT," _
       & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
       & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from " _
       & "((shortage LEFT JOIN shortagedetail ON shortage.invno = shortagedetail.invno) LEFT JOIN PRODUCT ON shortagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & " where invdate < #" & p_Dt1 & "#  " & strfiltr & "  GROUP BY  PRODUCT.pname, " _
        & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql11 = "select sum(breakagedetail.quantity+freequantity)*(-1) as OQTY,sum(breakagedetail.quantity*rate)*(-1) as OAMT," _
       & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
       & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
       & "((breakage LEFT JOIN breakagedetail ON breakage.invno = breakagedetail.invno) LEFT JOIN PRODUCT ON breakagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
         & " where invdate < #" & p_Dt1 & "#  " & strfiltr & "  GROUP BY  PRODUCT.pname, " _
         & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql12 = "select sum(holddetail.quantity+freequantity)*(-1) as OQTY,sum(holddetail.quantity*rate)*(-1) as OAMT," _
         & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
         & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
         & " ((hold LEFT JOIN holddetail ON hold.invno = holddetail.invno) LEFT JOIN PRODUCT ON holddetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
          & "where invdate < #" & p_Dt1 & "#  " & strfiltr & "  GROUP BY  PRODUCT.pname, " _
          & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Challan receipts subtract convqty from both quantity and value. For example, qtybilled
        ' 10, qtyfree 1, convqty 4 and purchaserate 2 give OQTY 10 + 1 − 4 = 7 and OAMT (10 − 4) ×
        ' 2 = 12.
        sql13 = "select sum(qtybilled+qtyfree-convqty) as OQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as OAMT," _
            & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
            & "((challan LEFT JOIN challandetail ON challan.sno = challandetail.sno) LEFT JOIN PRODUCT ON challandetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
           & "where sdate < #" & p_Dt1 & "#  " & strfiltr & " GROUP BY  PRODUCT.pname, " _
           & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Sales-return lines are tied to sale headers through creditno = invno, and the WHERE
        ' tests the sale's invdate. The transfer-out return, transfer-in return, purchase return
        ' and pack return branches follow the same pattern with their own header tables. So each
        ' of these returns is placed before or inside the period by the date of the header it
        ' joins.
        sql14 = "select sum(salesreturndetail.quantity+quantityfree) as OQTY,sum(salesreturndetail.amount) as OAMT ," _
  & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
  & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
  & "((sale LEFT JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN PRODUCT ON salesreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
   & " where invdate < #" & p_Dt1 & "#  " & strfiltr & " and salesreturndetail.status='F' " _
             & " GROUP BY  PRODUCT.pname, " _
  & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql15 = "select sum(toutreturndetail.quantity+quantityfree) as OQTY,sum(toutreturndetail.amount) as OAMT," _
           & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
           & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
           & "((transferout LEFT JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT JOIN PRODUCT ON toutreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & "where invdate < #" & p_Dt1 & "#  " & strfiltr & " and toutreturndetail.status='F' and  postinginreport=true" _
              & " GROUP BY  PRODUCT.pname, " _
        & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Release lines add back to stock as positive values, valued at paid quantity × rate.
        sql16 = "select sum(releasedetail.quantity+freequantity) as OQTY,sum(releasedetail.quantity*rate) as OAMT," _
  & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
  & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
  & "((release LEFT JOIN releasedetail ON release.invno = releasedetail.invno) LEFT JOIN PRODUCT ON releasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
  & "where invdate < #" & p_Dt1 & "#  " & strfiltr & "  GROUP BY  PRODUCT.pname, " _
  & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql17 = "select sum(replaceindetail.quantity+quantityfree) as OQTY,sum(replaceindetail.amount) as OAMT," _
        & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
        & "((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN PRODUCT ON replaceindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
    & "where creditdate < #" & p_Dt1 & "#  " & strfiltr & " and replaceindetail.status='F' GROUP" _
                 & " BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Pack lines count only where convert is false. convqty lowers the quantity, but the value
        ' still uses the full quantity × rate. With quantity 10, no free or replacement quantity,
        ' convqty 4 and rate 3, the branch gives OQTY -(10 − 4) = -6 and OAMT -30.
        sql18 = "select sum(packdetail.quantity+freequantity+repqty-convqty)*(-1) as OQTY,sum(packdetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
        & "((pack LEFT JOIN packdetail ON pack.invno = packdetail.invno) LEFT JOIN PRODUCT ON packdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
    & "where invdate < #" & p_Dt1 & "#  " & strfiltr & " and convert=false  " _
                 & "GROUP BY  PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql19 = "select sum(replaceoutdetail.quantity+freequantity)*(-1) as OQTY,sum(replaceoutdetail.quantity*rate)*(-1) as OAMT," _
           & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
           & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
           & "((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN PRODUCT ON replaceoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
    & "where invdate < #" & p_Dt1 & "#  " & strfiltr & "  GROUP BY " _
    & " PRODUCT.pname, " _
    & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Transfer-in returns here and purchase returns (sql21) are issues and carry the -1
        ' factor. The pack return branch (sql22) is a receipt and stays positive.
        sql20 = "select  SUM(TinReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount) *(-1) as OAMT," _
         & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
         & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
        & "((transferin LEFT JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN PRODUCT ON TinReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
      & " where transferin.sdate < #" & p_Dt1 & "#  " & strfiltr & " and TinReturnDetail.status='F' and postinginreport=true" _
                  & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "

        sql21 = "select  SUM(PurReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount)*(-1) as OAMT," _
        & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from " _
        & "((purchase LEFT JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN PRODUCT ON PurReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & "where purchase.sdate < #" & p_Dt1 & "#  " & strfiltr & " and PurReturnDetail.status='F'" _
                 & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "

        sql22 = "select  sum(packreturndetail.quantity+quantityfree) as OQTY, sum(packreturndetail.amount) as OAMT," _
           & "0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
           & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
           & "((pack LEFT JOIN packreturndetail ON pack.invno = packreturndetail.creditno) LEFT JOIN PRODUCT ON packreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
          & "where pACK.INVDATE < #" & p_Dt1 & "#  " & strfiltr & " and packreturndetail.status='F' and convert=false  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' All 22 opening branches, opening stock included, are joined with UNION ALL. Identical
        ' rows coming from different sources are therefore kept and both counted; a plain UNION
        ' would merge them and lose quantity.
        opiamt0 = sql1 & " UNION ALL " & sql2 & " UNION ALL " & sql3 & " UNION ALL " & sql4 & " UNION ALL " & sql5 & " UNION ALL " & sql6 & " UNION ALL " & sql7 & " UNION ALL " & sql8 & " UNION ALL " & sql9 & " UNION ALL " & sql10 & " UNION ALL " & sql11 & " UNION ALL " & sql12 & " UNION ALL " & sql13 & " UNION ALL " & sql14 & " UNION ALL " & sql15 & " UNION ALL " & sql16 & " UNION ALL " & sql17 & " UNION ALL " & sql18 & " UNION ALL " & sql19 & " UNION ALL " & sql20 & " UNION ALL " & sql21 & " UNION ALL " & sql22

        ' The same variables are reused for the period. sql2 to sql22 are rebuilt with BETWEEN,
        ' which is inclusive at both ends, so a document dated p_Dt2 is counted. sql1 is not
        ' rebuilt because the opening stock table only feeds the opening columns. Receipts now
        ' fill INQTY/INAMT and issues fill OUTQTY/OUTAMT, both positive, with the same quantity,
        ' value, status and flag rules as the opening set.
        sql2 = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as INAMT," _
              & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
              & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN PRODUCT ON purchasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode" _
            & " where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname"

        sql3 = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT," _
            & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
            & "((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN PRODUCT ON transferindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
            & "where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and  postinginreport=true  " _
             & "GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql4 = "select 0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT," _
            & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack " _
            & "from ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) " _
            & "LEFT JOIN PRODUCT ON creditdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode" _
            & " where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and creditdetail.status='F'" _
            & " GROUP BY  PRODUCT.pname, " _
            & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql5 = "select 0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ," _
            & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from" _
            & " ((surplus LEFT JOIN surplusdetail ON surplus.invno = surplusdetail.invno) LEFT JOIN PRODUCT ON surplusdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
            & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Period sales go to OUTQTY/OUTAMT without the -1 factor. The closing figures later
        ' subtract OUT from OP + IN instead.
        sql6 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,sum(saledetail.quantity*rate) as OUTAMT," _
            & "PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
            & "((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN PRODUCT ON saledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
            & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & "  GROUP BY " _
            & " PRODUCT.pname, " _
            & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql7 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
            & "((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN PRODUCT ON transferoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
            & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and  postinginreport=true  " _
           & "GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql8 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT," _
            & "PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
            & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
            & "((sample LEFT JOIN sampledetail ON sample.invno = sampledetail.invno) LEFT JOIN PRODUCT ON sampledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
            & "where  invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & "  GROUP BY " _
          & " PRODUCT.pname, " _
          & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql9 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT," _
        & "PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack " _
        & "from ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) " _
        & "LEFT JOIN PRODUCT ON debitdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode" _
        & "  where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and debitdetail.status='F' GROUP BY  PRODUCT.pname," _
        & " PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql10 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY," _
       & "sum(shortagedetail.quantity*rate) as OUTAMT," _
       & "PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
       & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from " _
       & "((shortage LEFT JOIN shortagedetail ON shortage.invno = shortagedetail.invno) LEFT JOIN PRODUCT ON shortagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
        & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & "  GROUP BY " _
          & " PRODUCT.pname, " _
     & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql11 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT," _
         & "PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
         & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
         & "((breakage LEFT JOIN breakagedetail ON breakage.invno = breakagedetail.invno) LEFT JOIN PRODUCT ON breakagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
         & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & "  GROUP BY " _
           & " PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql12 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT," _
       & "PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
       & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
       & "((hold LEFT JOIN holddetail ON hold.invno = holddetail.invno) LEFT JOIN PRODUCT ON holddetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
       & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & "  GROUP BY " _
         & " PRODUCT.pname, " _
         & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' In the period, challan receipts still subtract convqty from both the quantity and the
        ' value, exactly as in the opening set.
        sql13 = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
        & "((challan LEFT JOIN challandetail ON challan.sno = challandetail.sno) LEFT JOIN PRODUCT ON challandetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & "where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql14 = "select 0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ," _
      & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
      & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
      & "((sale LEFT JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN PRODUCT ON salesreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
      & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and salesreturndetail.status='F'  GROUP BY  PRODUCT.pname, " _
         & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql15 = "select 0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT," _
      & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
      & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
      & "((transferout LEFT JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT JOIN PRODUCT ON toutreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
      & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and toutreturndetail.status='F' and  postinginreport=true" _
                & " GROUP BY  PRODUCT.pname, " _
      & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql16 = "select 0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT," _
              & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
              & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
              & "((release LEFT JOIN releasedetail ON release.invno = releasedetail.invno) LEFT JOIN PRODUCT ON releasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
       & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & "  GROUP BY  PRODUCT.pname, " _
              & "PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql17 = "select 0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT," _
      & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
      & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from" _
      & " ((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN PRODUCT ON replaceindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & "where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and replaceindetail.status='F' GROUP BY  PRODUCT.pname," _
           & " PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Period pack lines are issues. convqty lowers OUTQTY while OUTAMT still uses the full
        ' quantity × rate, matching the opening rule.
        sql18 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,sum(packdetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
        & "((pack LEFT JOIN packdetail ON pack.invno = packdetail.invno) LEFT JOIN PRODUCT ON packdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and convert=false " _
              & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        sql19 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT," _
           & "PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
           & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from " _
           & "((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN PRODUCT ON replaceoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
            & "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "

        ' Transfer-in returns and purchase returns (sql21) count as issues, and pack returns
        ' (sql22) as receipts, matching their signs in the opening set.
        sql20 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
         & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from" _
        & " ((transferin LEFT JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN PRODUCT ON TinReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   " _
      & "where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and TinReturnDetail.status='F' and postinginreport=true" _
        & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "


        sql21 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
        & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from" _
        & " ((purchase LEFT JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN PRODUCT ON PurReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
        & "where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and PurReturnDetail.status='F'" _
        & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "
        sql22 = "select 0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT," _
           & "0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, " _
           & "ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  " _
           & "((pack LEFT JOIN packreturndetail ON pack.invno = packreturndetail.creditno) LEFT JOIN PRODUCT ON packreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  " _
          & "where pACK.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & strfiltr & " and packreturndetail.status='F' and convert=false " _
          & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Only 21 period branches, sql2 to sql22, are unioned here, since opening stock has no
        ' period counterpart.
        opiamt00 = sql2 & " UNION ALL " & sql3 & " UNION ALL " & sql4 & " UNION ALL " & sql5 & " UNION ALL " & sql6 & " UNION ALL " & sql7 & " UNION ALL " & sql8 & " UNION ALL " & sql9 & " UNION ALL " & sql10 & " UNION ALL " & sql11 & " UNION ALL " & sql12 & " UNION ALL " & sql13 & " UNION ALL " & sql14 & " UNION ALL " & sql15 & " UNION ALL " & sql16 & " UNION ALL " & sql17 & " UNION ALL " & sql18 & " UNION ALL " & sql19 & " UNION ALL " & sql20 & " UNION ALL " & sql21 & " UNION ALL " & sql22

        ' The grid gets one fixed header row and ten columns. Rows starts at 3 and the write
        ' pointer dr starts at 2, so row 1 stays blank under the header. After each write Rows
        ' grows by one, keeping row dr available for the next write.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(10)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT / GROUP / COMPANY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "PACK")
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "OP QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "OP AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "IN QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "IN Amt")
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "OUT QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "OUT AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "CL QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "CL AMT")

        ' Column 0 holds product, group or company names and is left-aligned at 3200 twips.
        ' Alignment values 1 and 7 are the flex grid's left-center and right-center settings, so
        ' pack and the eight figure columns sit right-aligned at 1500 twips each.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 3200)

        myform.MSHFlexGrid1.set_ColAlignment(1, 7) '-----For Pack------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 7)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(2, 7) '-----For OP QTY------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(3, 7) '-----For OP AMT------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(4, 7) '-----For IN QTY------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(5, 7) '-----For IN AMT------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(6, 7) '-----For OUT QTY------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(7, 7) '-----For OUT AMT------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(8, 7) '-----For CL QTY------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(9, 7) '-----For CL AMT------
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        ' The sort must match the key the loop groups on: groupname for QTP = 1 and party name
        ' otherwise. A header and subtotal are emitted whenever that key changes between
        ' consecutive rows, so rows must arrive grouped. When QTP is neither 1 nor 2, no ORDER BY
        ' is added and rows come in the database's own order.
        Dim strord As String = ""
        If QTP = 1 Then
            strord = " ORDER BY groupname,product "
        ElseIf QTP = 2 Then
            strord = " ORDER BY pname,product "
        End If
        ' Da holds the current row's group key and Db the previous one. Both start empty, so the
        ' first row with a non-empty key opens a header.
        Da = ""
        Db = ""
        ' OPQTY through OUTAMT and TOTAL are per-group subtotals, reset at each header. OIQTY,
        ' OIAMT, IQTY, IAMT, OQTY and OAMT are grand totals kept for the whole run. CNT1 takes the
        ' recordset position.
        Dim OIQTY, OIAMT, IQTY, IAMT, OQTY, OAMT As Double, OPQTY, OPAMT As Double, INQTY, OUTQTY As Double, INAMT, OUTAMT As Double, CNT1 As Long
        TOTAL = 0
        OPQTY = 0 : OPAMT = 0 : INQTY = 0 : INAMT = 0 : OUTQTY = 0 : OUTAMT = 0
        ' The outer query sums the union per party name, product, pack and group, so a product's
        ' opening, in and out rows collapse into one result row. FORMAT returns each sum as text
        ' with one decimal for quantities and two for values; for example, 7 becomes "7.0" and 60
        ' becomes "60.00". The loop turns these back into numbers with Val. The period set comes
        ' first, but the grouping makes the order of the two halves irrelevant.
        strsql = "SELECT pname,pack,product,groupname, FORMAT(SUM(OQTY),'#########0.0') AS[OPQTY]," _
       & "FORMAT(SUM(OAMT),'#########0.00') AS [OPAMT]," _
        & "FORMAT(SUM(INQTY),'#########0.0') AS [INQTY], FORMAT(SUM(INAMT),'#########0.00') AS [INAMT]," _
        & "FORMAT(SUM(OUTQTY),'########0.0') AS [OUTQTY], FORMAT(SUM(OUTAMT),'########0.00') AS [OUTAMT] FROM (" _
        & " " & opiamt00 & " UNION ALL " & opiamt0 & ") GROUP BY  pname, product,pack,groupname " & strord

        ' ROW counts product rows for the grand-total label. dr is the grid row written next, and
        ' it advances for headers, product rows and subtotals alike.
        ROW = 0
        dr = 2
        IAMT = 0 : OAMT = 0 : IQTY = 0 : OQTY = 0 : OIQTY = 0 : OIAMT = 0
        ' A fresh recordset replaces the one created at its declaration before the summary query
        ' is opened.
        rec3 = Nothing
        rec3 = New ADODB.Recordset

        ' The static cursor lets AbsolutePosition return the 1-based row number that the progress
        ' handling below tests.
        rec3.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' From here to the end of the method, a failing statement resumes at the next one. This
        ' also covers the subtotals, the grand total, showing the form and writing the log.
        On Error Resume Next
        Do While Not rec3.EOF

            ' On the first record a progress dialog is opened and its id kept. On every later
            ' record pmsProcessStatus is polled for that id. When it returns True, the recordset,
            ' the connection and the dialog are closed and the method returns without showing the
            ' form or writing the log.
            CNT1 = rec3.AbsolutePosition
            REC = "Stock Summary On Transacted Rate From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(CNT1) = 1 Then
                id = pmsSetProcess("Please Wait !!! Preparing Report.....", REC)
            Else
                If pmsProcessStatus(id, "") = True Then rec3.Close() : cn.Close() : Call pmsCloseProcess(id) : Exit Sub
            End If
            msg = "Gathering Information....."
            ' The group key follows QTP: the product group name for 1, otherwise the company's
            ' party name. This must agree with the ORDER BY chosen above.
            If QTP = 1 Then
                Da = rec3.Fields("groupname").Value
            Else
                Da = rec3.Fields("pname").Value
            End If

            ' A key change closes the previous group first. Its subtotal row is written only when
            ' the group held more than one product, so a one-product group goes straight to the
            ' next header. For example, a group with two products of OP QTY 7 and 3 gets "TOTAL :
            ' 2" with OP QTY 10, then the next group's header.
            If Da <> Db Then
                If TOTAL > 1 Then
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 0, "TOTAL : " & CStr(TOTAL))
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 2
                    myform.MSHFlexGrid1.cellfontbold = True
                    ' Subtotal quantities are written as the raw Double value, while subtotal
                    ' amounts are formatted to two decimals.
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 2, OPQTY)
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 3
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 3, Format(Val(OPAMT), "########0.00"))
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 4
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 4, INQTY)
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 5
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 5, Format(Val(INAMT), "########0.00"))
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 6
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 6, OUTQTY)
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 7, Format(Val(OUTAMT), "########0.00"))

                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 8
                    myform.MSHFlexGrid1.cellfontbold = True
                    ' Closing subtotal quantity is OP + IN − OUT, so 10 + 4 − 6 = 8. The closing
                    ' value in column 9 follows the same rule on the amounts.
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 8, (Val(OPQTY + INQTY) - OUTQTY))
                    myform.MSHFlexGrid1.row = dr
                    myform.MSHFlexGrid1.col = 9
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(dr, 9, Format(Val(OPAMT + INAMT - OUTAMT), "########0.00"))
                    ' The grid grows by one after the subtotal row so that row dr exists for the
                    ' header written next.
                    dr += 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                End If

                ' The header row carries the new group's name in a yellow cell in column 0. The
                ' subtotals and product count then restart for this group.
                myform.MSHFlexGrid1.Row = dr
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(dr, 0, Da)
                dr += 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                TOTAL = 0
                OPQTY = 0 : OPAMT = 0 : INQTY = 0 : INAMT = 0 : OUTQTY = 0 : OUTAMT = 0
            End If
            ' Db is updated only after the header logic, so the next record is compared with this
            ' one.
            If QTP = 1 Then
                Db = rec3.Fields("groupname").Value
            Else
                Db = rec3.Fields("pname").Value
            End If
            ' Subtotals accumulate from the formatted text fields through Val; "7.0" adds 7, for
            ' example.
            OPQTY += Val(rec3.Fields("OPQTY").Value)
            OPAMT += Val(rec3.Fields("OPAMT").Value)
            INQTY += Val(rec3.Fields("INQTY").Value)
            INAMT += Val(rec3.Fields("INAMT").Value)
            OUTQTY += Val(rec3.Fields("OUTQTY").Value)
            OUTAMT += Val(rec3.Fields("OUTAMT").Value)
            ' TOTAL counts the products in the current group and decides whether a subtotal row is
            ' written.
            TOTAL += 1

            ' Each product row shows its name, its pack and the six query figures as text. Columns
            ' 8 and 9 are computed closing figures. The leading Val makes each expression numeric,
            ' so the remaining text fields are converted by the addition and subtraction. For
            ' example, "7.0" + "4.0" − "6.0" gives 5, shown as "5.00".
            myform.MSHFlexGrid1.set_TextMatrix(dr, 0, rec3.Fields("product").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 1, rec3.Fields("pack").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 2, rec3.Fields("OPQTY").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 3, rec3.Fields("OPAMT").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 4, rec3.Fields("INQTY").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 5, rec3.Fields("INAMT").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 6, rec3.Fields("OUTQTY").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 7, rec3.Fields("OUTAMT").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dr, 8, Format(Val(rec3.Fields("OPQTY").Value) + rec3.Fields("INQTY").Value - rec3.Fields("OUTQTY").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(dr, 9, Format(Val(rec3.Fields("OPAMT").Value) + rec3.Fields("INAMT").Value - rec3.Fields("OUTAMT").Value, "########0.00"))
            ' Grand totals accumulate from every product row, independent of the group subtotals.
            ' They therefore include products from one-product groups that never get a subtotal
            ' row.
            OIQTY = Val(OIQTY) + Val(rec3.Fields("OPQTY").Value)
            OIAMT = Val(OIAMT) + Val(rec3.Fields("OPAMT").Value)
            IAMT += Val(rec3.Fields("INAMT").Value)
            OAMT += Val(rec3.Fields("OUTAMT").Value)
            IQTY += Val(rec3.Fields("INQTY").Value)
            OQTY += Val(rec3.Fields("OUTQTY").Value)

            ' Each product row advances ROW and dr, grows the grid by one, and moves to the next
            ' record.
            ROW += 1
            dr += 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rec3.MoveNext()
        Loop

        ' The last group has no following key change, so its subtotal is written here, under the
        ' same more-than-one-product rule.
        If TOTAL > 1 Then
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 0, "TOTAL : " & CStr(TOTAL))
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 2, OPQTY)
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 3, Format(Val(OPAMT), "########0.00"))
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 4, INQTY)
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 5, Format(Val(INAMT), "########0.00"))
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 6, OUTQTY)
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 7
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 7, Format(Val(OUTAMT), "########0.00"))

            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 8
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 8, (Val(OPQTY + INQTY) - OUTQTY))
            myform.MSHFlexGrid1.row = dr
            myform.MSHFlexGrid1.col = 9
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(dr, 9, Format(Val(OPAMT + INAMT - OUTAMT), "########0.00"))
            dr += 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        ' The recordset is closed only if still open (State 1 is the open state) and then
        ' released; the connection is closed later.
        If Not IsNothing(rec3) Then
            If rec3.State = 1 Then rec3.Close()
            rec3 = Nothing
        End If

        ' One extra row is added and dr advanced, leaving a blank row between the last product or
        ' subtotal and the grand total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        dr += 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The GRAND TOTAL label shows ROW, the count of product rows across all groups. Every
        ' grand-total cell gets the same yellow back colour as the group headers.
        myform.MSHFlexGrid1.set_TextMatrix(dr, 0, "GRAND TOTAL : " & CStr(ROW))
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The opening grand quantity is written as the raw Double. The in and out grand quantities
        ' are formatted to two decimals.
        myform.MSHFlexGrid1.set_TextMatrix(dr, 2, OIQTY)
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dr, 3, Format(Val(OIAMT), "########0.00"))
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dr, 4, Format(Val(IQTY), "########0.00"))
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dr, 5, Format(Val(IAMT), "########0.00"))
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dr, 6, Format(Val(OQTY), "########0.00"))
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dr, 7, Format(Val(OAMT), "########0.00"))

        ' Closing grand quantity is opening + in − out over all products; for example, 120 + 40 −
        ' 55 gives 105, shown as "105.00".
        CP = 0
        CP = Val(OIQTY) + Val(IQTY) - Val(OQTY)
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dr, 8, Format(Val(CP), "########0.00"))
        selling_rate = 0
        ' Closing grand value uses the same rule on the amounts: 800 + 300 − 450 gives 650, shown
        ' as "650.00".
        selling_rate = Val(OIAMT) + Val(IAMT) - Val(OAMT)
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.Row = dr
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dr, 9, Format(Val(selling_rate), "########0.00"))

        ' The grid grows once more after the grand-total row, leaving a trailing empty row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        dr += 1

        ' The form is shown only after the grid is fully built, and the progress dialog opened on
        ' the first record is closed afterwards.
        myform.Show()
        Call pmsCloseProcess(id)

        ' The log entry uses the window title and the first 200 characters of Label3, along with
        ' the connection string and operator. It is written only on the normal path, never when
        ' the progress check stops the run.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The connection is closed here on the normal path. GC.Collect then forces a garbage
        ' collection, so the released ADO wrappers can be finalised.
        cn.Close()
        rec3 = Nothing
        System.GC.Collect()


    End Sub

End Class
