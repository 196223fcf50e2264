' Builds a per-product stock statement for a date range and stores it in the temp3 table, one row
' per product with opening, inward and outward quantities and values.
' RG_PrepareSalesAndStockStatement can first show a picker form to choose product groups or
' companies, and turns the choice into a filter that every query shares. It then builds two UNION
' ALL sets of Jet SQL over more than twenty document tables: one for balances before the start
' date and one for movements inside the range. An outer query sums both sets per product, and each
' result row is inserted into temp3. ToJetDateText makes the date literals independent of the
' machine's regional format, and ToNumberList turns the selected company codes into a plain
' numeric list.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Math
Imports System.Globalization


Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' QTP selects the filter: 1 filters by product group, 2 by company (party with accounttype 2),
    ''' and 3 applies no filter and skips the picker. The function has no return statement; its only
    ''' output is the contents of temp3.
    ''' </summary>
    Function RG_PrepareSalesAndStockStatement(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal QTP As Integer)
        ' Every runtime error is skipped and the next statement runs, so a failed connection,
        ' query or insert does not reach the caller.
        On Error Resume Next
        Dim CN As ADODB.Connection
        Dim RH As ADODB.Recordset
        Dim stockqry As String, stockqrybef As String, limi As String, invqry As String, purqry As String
        Dim credqry As String, sureqry As String, saleqry As String, toutqry As String, sampleqry As String
        Dim debitqry As String, shortageqry As String, breakageqry As String, holdqry As String, cha1qry As String
        Dim salesretqry As String, topurqry As String, rleqry As String, repinqry As String, pack1qry As String
        Dim repoutqry As String, tinqry As String, tinreturqry As String, purreturqry As String, packreturqry As String, wherecond As String
        Dim i As Integer, slctqry As String, exstr As String, gpby As String, selstr As String, j As Integer, pname As String
        Dim fld1 As String, fld2 As String, retstr As String
        Dim invqrynew As String, purqrynew As String, credqrynew As String, sureqrynew As String, saleqrynew As String, toutqrynew As String
        Dim sampleqrynew As String, debitqrynew As String, shortageqrynew As String, breakageqrynew As String, holdqrynew As String, cha1qrynew As String
        Dim salesretqrynew As String, topurqrynew As String, rleqrynew As String, repinqrynew As String, pack1qrynew As String
        Dim repoutqrynew As String, tinreturqrynew As String, purreturqrynew As String, packreturqrynew As String, fccode As Double
        Dim trno As Long, irate As Double, irateopen As Double, inrate As Double, inrateopen As Double, grlast As String
        Dim iamount As Double, iamountopen As Double, inamount As Double, inamountopen As Double, icaseqty As Double, icaseqtyopen As Double
        Dim moutamount As Double, moutqty As Double, minamount As Double, minqty As Double, SQL As String, i1 As Integer, mrpval1 As Double, mrpval As Double

        Dim Aa As New clsPmsErrorLog

        CN = New ADODB.Connection
        RH = New ADODB.Recordset
        ' Every exit path after this line closes CN: the reject exit, the empty-grid exit and the
        ' normal end.
        CN.Open(constring)
        ' fld1 holds the column captions for the picker, and slctqry lists the rows to choose
        ' from. In both cases the picker grid later holds the name in column 2 and the code in
        ' column 3.
        If QTP = 1 Then
            fld1 = "GROUP,CODE"
            slctqry = "SELECT groupname,gno FROM [group] order by groupname"
        ElseIf QTP = 2 Then
            fld1 = "COMPANY,CODE"
            slctqry = "SELECT PNAME,pcode FROM party where accounttype=2 order by pname"
        End If
        ' Closing SK_FrmCusparty before loading it makes the picker start from a fresh form
        ' instance on each run. Its grid is read back afterwards to find what was ticked.
        If QTP <> 3 Then
            Call SK_FrmCusparty.Close()
            Call Sk_LoadCusparty(slctqry, 0, fld1, "3000", "1", 1, CN, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            ' If the reject checkbox is ticked, the function stops before temp3 is touched, so the
            ' table keeps its previous contents.
            If SK_FrmCusparty.cbCheckReject.CheckState Then CN.Close() : Exit Function
            ' One row means the grid holds only its header row and there is nothing to filter on,
            ' so the report is abandoned.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Call SK_FrmCusparty.Close()
                CN.Close()
                Exit Function
            End If
            j = 0
            stockqrybef = ""
            retstr = ""
            ' Row 0 is the header, so the loop starts at 1. A value of 1 in column 1 marks a
            ' ticked row. Group names are wrapped in quotes, with embedded apostrophes doubled, so
            ' they form valid SQL literals. For example, ticked rows "Tabs" and "Baby's Care" give
            ' 'Tabs','Baby''s Care'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    If QTP = 1 Then
                        If stockqrybef = "" Then
                            stockqrybef = "'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            stockqrybef = stockqrybef & ",'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                        End If
                    Else
                        If retstr = "" Then
                            retstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            retstr = retstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        End If
                    End If
                    j = j + 1
                End If
            Next
            ' When nothing is ticked, every listed row is taken, so an empty selection means "all
            ' groups" or "all companies" rather than none.
            If j = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If QTP = 1 Then
                        If stockqrybef = "" Then
                            stockqrybef = "'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            stockqrybef = stockqrybef & ",'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                        End If
                    Else
                        If retstr = "" Then
                            retstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            retstr = retstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        End If
                    End If
                Next
            End If
        End If
        limi = ""
        If QTP = 1 Then
            limi = " and product.groupname in (" & stockqrybef & ") "
        ElseIf QTP = 2 Then
            ' Company codes go through ToNumberList, so each item inside IN (...) is a bare
            ' number.
            limi = " and product.company in (" & ToNumberList(retstr) & ") "
        ElseIf QTP = 3 Then
            limi = ""
        End If
        ' Both dates are rewritten as month-first text, so the #...# literals mean the same date
        ' whatever the user's regional format is.
        P_Dt1 = ToJetDateText(P_Dt1)
        P_Dt2 = ToJetDateText(P_Dt2)

        ' This is the opening-stock leg. Each prodstockopening batch is matched to the STOCK row
        ' with the same pno1 and batchno. Because the WHERE clause tests STOCK.batchno, unmatched
        ' batches drop out. Quantity is quantity plus free quantity. OAMT prices that quantity at
        ' the last STOCK purchase rate, and mrpvalue prices it at the last STOCK MRP. Every query
        ' in both sets returns the same ten columns in the same order (mrp, mrpvalue, OQTY, OAMT,
        ' INQTY, INAMT, OUTQTY, OUTAMT, pno1, pname), because UNION ALL matches columns by
        ' position.
        stockqrybef = "select last(prodstockopening.mrp) as mrp,sum((prodstockopening.quantity+prodstockopening.quantityfree))*LAST(STOCK.mrp) as mrpvalue, sum(prodstockopening.quantity+prodstockopening.quantityfree) as OQTY,sum((prodstockopening.quantity+prodstockopening.quantityfree))*LAST(STOCK.PURCHASERATE) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((prodstockopening left join product on product.pno1=prodstockopening.pno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1) LEFT JOIN party ON product.company = party.pcode  WHERE STOCK.batchno=prodstockopening.batchno " & limi & "  GROUP BY product.pno1,product.pname"
        ' The pre-period legs cover documents dated strictly before P_Dt1 and fill only OQTY and
        ' OAMT. Inward documents are positive and outward ones are multiplied by -1, so their sum
        ' is the opening balance. For example, opening stock 100, a purchase of 50 and a sale of
        ' 30, all before the start date, give OQTY 100+50-30 = 120.
        purqry = "select last(purchasedetail.mrp) as mrp,sum(qtybilled)*last(purchasedetail.mrp) as mrpvalue, sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN PRODUCT ON purchasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where purchase.sdate < #" & P_Dt1 & "#  " & limi & " GROUP BY product.pno1,product.pname"
        ' Transfer documents count only when postinginreport is true. This flag also appears on
        ' the transfer-out, transfer-out-return and transfer-in-return legs.
        tinqry = "select last(transferindetail.mrp) as mrp,sum(qtybilled)*last(transferindetail.mrp) as mrpvalue, sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN PRODUCT ON transferindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate < #" & P_Dt1 & "#  " & limi & " and  postinginreport=true   GROUP BY product.pno1,product.pname"
        ' Credit, debit, replace-in and all return detail lines count only with status 'F'. For
        ' these legs the amount column is taken as stored, not computed from a rate.
        credqry = "select last(creditdetail.mrp) as mrp,sum(quantity)*last(creditdetail.mrp) as mrpvalue, sum(creditdetail.quantity+quantityfree) as OQTY,sum(creditdetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN PRODUCT ON creditdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where creditdate < #" & P_Dt1 & "#  " & limi & " and creditdetail.status='F'  GROUP BY product.pno1,product.pname"
        sureqry = "select last(surplusdetail.mrp) as mrp,sum(quantity)*last(surplusdetail.mrp) as mrpvalue, sum(surplusdetail.quantity+freequantity) as OQTY,sum(surplusdetail.quantity*surplusdetail.rate) as OAMT ,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((surplus LEFT JOIN surplusdetail ON surplus.invno = surplusdetail.invno) LEFT JOIN PRODUCT ON surplusdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & P_Dt1 & "#  " & limi & "  GROUP BY product.pno1,product.pname"
        ' The sale quantity includes free and replacement quantity. The sale amount is billed
        ' quantity times rate only. Both are negated because a sale reduces stock.
        saleqry = "select last(saledetail.mrp) as mrp,sum(quantity)*last(saledetail.mrp) as mrpvalue, sum(saledetail.quantity+freequantity+repqty)*(-1) as OQTY,sum(saledetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN PRODUCT ON saledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & P_Dt1 & "#  " & limi & "   GROUP BY product.pno1,product.pname"
        toutqry = "select last(transferoutdetail.mrp) as mrp,sum(quantity)*last(transferoutdetail.mrp) as mrpvalue, sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty)*(-1) as OQTY,sum(transferoutdetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN PRODUCT ON transferoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & P_Dt1 & "#  " & limi & " and  postinginreport=true   GROUP BY product.pno1,product.pname"
        sampleqry = "select last(sampledetail.mrp) as mrp,sum(quantity)*last(sampledetail.mrp) as mrpvalue,sum(sampledetail.quantity+sampledetail.freequantity+repqty)*(-1) as OQTY,sum(sampledetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((sample LEFT JOIN sampledetail ON sample.invno = sampledetail.invno) LEFT JOIN PRODUCT ON sampledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where  invdate < #" & P_Dt1 & "#  " & limi & "   GROUP BY product.pno1,product.pname"
        debitqry = "select last(debitdetail.mrp) as mrp,sum(quantity)*last(debitdetail.mrp) as mrpvalue,sum(debitdetail.quantity+quantityfree)*(-1) as OQTY,sum(debitdetail.amount)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN PRODUCT ON debitdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate < #" & P_Dt1 & "#  " & limi & " and debitdetail.status='F'  GROUP BY product.pno1,product.pname"
        shortageqry = "select last(shortagedetail.mrp) as mrp,sum(quantity)*last(shortagedetail.mrp) as mrpvalue,sum(shortagedetail.quantity+freequantity)*(-1) AS OQTY,sum(shortagedetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname   from ((shortage LEFT JOIN shortagedetail ON shortage.invno = shortagedetail.invno) LEFT JOIN PRODUCT ON shortagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & P_Dt1 & "#  " & limi & "   GROUP BY product.pno1,product.pname"
        breakageqry = "select last(breakagedetail.mrp) as mrp,sum(quantity)*last(breakagedetail.mrp) as mrpvalue,sum(breakagedetail.quantity+freequantity)*(-1) as OQTY,sum(breakagedetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((breakage LEFT JOIN breakagedetail ON breakage.invno = breakagedetail.invno) LEFT JOIN PRODUCT ON breakagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & P_Dt1 & "#  " & limi & "   GROUP BY product.pno1,product.pname"
        holdqry = "select last(holddetail.mrp) as mrp,sum(quantity)*last(holddetail.mrp) as mrpvalue,sum(holddetail.quantity+freequantity)*(-1) as OQTY,sum(holddetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((hold LEFT JOIN holddetail ON hold.invno = holddetail.invno) LEFT JOIN PRODUCT ON holddetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & P_Dt1 & "#  " & limi & "   GROUP BY product.pno1,product.pname"
        ' For challans, the converted quantity (convqty) is taken off both the quantity and the
        ' valued quantity. The value uses the challan's purchase rate.
        cha1qry = "select last(challandetail.mrp) as mrp,sum(qtybilled)*last(challandetail.mrp) as mrpvalue,sum(qtybilled+qtyfree-convqty) as OQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((challan LEFT JOIN challandetail ON challan.sno = challandetail.sno) LEFT JOIN PRODUCT ON challandetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate < #" & P_Dt1 & "#  " & limi & "  GROUP BY product.pno1,product.pname"
        ' Sales returns are joined to the sale whose invno equals the return's creditno, and they
        ' are dated by that sale's invdate. The transfer-out, transfer-in, purchase and pack
        ' return legs below are dated the same way, by their parent document.
        salesretqry = "select last(salesreturndetail.mrp) as mrp,sum(quantity)*last(salesreturndetail.mrp) as mrpvalue,sum(salesreturndetail.quantity+quantityfree) as OQTY,sum(salesreturndetail.amount) as OAMT ,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((sale LEFT JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN PRODUCT ON salesreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & P_Dt1 & "#  " & limi & " and salesreturndetail.status='F'   GROUP BY product.pno1,product.pname"
        topurqry = "select last(toutreturndetail.mrp) as mrp,sum(quantity)*last(toutreturndetail.mrp) as mrpvalue,sum(toutreturndetail.quantity+quantityfree) as OQTY,sum(toutreturndetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((transferout LEFT JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT JOIN PRODUCT ON toutreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & P_Dt1 & "#  " & limi & " and toutreturndetail.status='F' and  postinginreport=true  GROUP BY product.pno1,product.pname"
        rleqry = "select last(releasedetail.mrp) as mrp,sum(quantity)*last(releasedetail.mrp) as mrpvalue,sum(releasedetail.quantity+freequantity) as OQTY,sum(releasedetail.quantity*rate) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((release LEFT JOIN releasedetail ON release.invno = releasedetail.invno) LEFT JOIN PRODUCT ON releasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & P_Dt1 & "#  " & limi & "   GROUP BY product.pno1,product.pname"
        repinqry = "select last(replaceindetail.mrp) as mrp,sum(quantity)*last(replaceindetail.mrp) as mrpvalue, sum(replaceindetail.quantity+quantityfree) as OQTY,sum(replaceindetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN PRODUCT ON replaceindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate < #" & P_Dt1 & "#  " & limi & " and replaceindetail.status='F'  GROUP BY product.pno1,product.pname"
        ' Only pack rows with convert = false count. Their quantity adds replacement quantity and
        ' subtracts converted quantity, and the result is negated as an outflow.
        pack1qry = "select last(packdetail.mrp) as mrp,sum(quantity)*last(packdetail.mrp) as mrpvalue,sum(packdetail.quantity+freequantity+repqty-convqty)*(-1) as OQTY,sum(packdetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((pack LEFT JOIN packdetail ON pack.invno = packdetail.invno) LEFT JOIN PRODUCT ON packdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & P_Dt1 & "#  " & limi & " and convert=false   GROUP BY product.pno1,product.pname"
        repoutqry = "select last(replaceoutdetail.mrp) as mrp,sum(quantity)*last(replaceoutdetail.mrp) as mrpvalue,sum(replaceoutdetail.quantity+freequantity)*(-1) as OQTY,sum(replaceoutdetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN PRODUCT ON replaceoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & P_Dt1 & "#  " & limi & "   GROUP BY product.pno1,product.pname"
        tinreturqry = "select last(TinReturnDetail.mrp) as mrp,sum(quantity)*last(TinReturnDetail.mrp) as mrpvalue,SUM(TinReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount) *(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((transferin LEFT JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN PRODUCT ON TinReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where transferin.sdate < #" & P_Dt1 & "#  " & limi & " and TinReturnDetail.status='F' and postinginreport=true GROUP BY product.pno1,product.pname"
        purreturqry = "select last(PurReturnDetail.mrp) as mrp,sum(quantity)*last(PurReturnDetail.mrp) as mrpvalue, SUM(PurReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname   from ((purchase LEFT JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN PRODUCT ON PurReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where purchase.sdate < #" & P_Dt1 & "#  " & limi & " and PurReturnDetail.status='F' GROUP BY product.pno1,product.pname"
        packreturqry = "select last(packreturndetail.mrp) as mrp,sum(quantity)*last(packreturndetail.mrp) as mrpvalue, sum(packreturndetail.quantity+quantityfree) as OQTY, sum(packreturndetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((pack LEFT JOIN packreturndetail ON pack.invno = packreturndetail.creditno) LEFT JOIN PRODUCT ON packreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where pACK.INVDATE < #" & P_Dt1 & "#  " & limi & " and packreturndetail.status='F' and convert=false   GROUP BY product.pno1,product.pname"
        invqrynew = stockqrybef & " UNION ALL " & purqry & " UNION ALL " & tinqry & " UNION ALL " & credqry & " UNION ALL " & sureqry & " UNION ALL " & saleqry & " UNION ALL " & toutqry & " UNION ALL " & sampleqry _
                    & " UNION ALL " & debitqry & " UNION ALL " & shortageqry & " UNION ALL " & breakageqry & " UNION ALL " & holdqry & " UNION ALL " & cha1qry & " UNION ALL " & salesretqry & " UNION ALL " & topurqry _
                    & " UNION ALL " & rleqry & " UNION ALL " & repinqry & " UNION ALL " & pack1qry & " UNION ALL " & repoutqry & " UNION ALL " & tinreturqry & " UNION ALL " & purreturqry & " UNION ALL " & packreturqry
        ' The in-period legs use BETWEEN, which is inclusive at both ends. A document dated
        ' exactly P_Dt1 therefore lands here and not in the opening set, which uses a strict "<".
        ' Inward document types fill INQTY and INAMT, outward types fill OUTQTY and OUTAMT, and
        ' all values stay positive.
        purqry = "select last(purchasedetail.mrp) as mrp,sum(qtybilled)*last(purchasedetail.mrp) as mrpvalue, 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN PRODUCT ON purchasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where purchase.sdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " GROUP BY product.pno1,product.pname"
        tinqry = "select last(transferindetail.mrp) as mrp,sum(qtybilled)*last(transferindetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN PRODUCT ON transferindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and  postinginreport=true   GROUP BY product.pno1,product.pname"
        credqry = "select last(creditdetail.mrp) as mrp,sum(quantity)*last(creditdetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN PRODUCT ON creditdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and creditdetail.status='F'  GROUP BY product.pno1,product.pname"
        sureqry = "select last(surplusdetail.mrp) as mrp,sum(quantity)*last(surplusdetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((surplus LEFT JOIN surplusdetail ON surplus.invno = surplusdetail.invno) LEFT JOIN PRODUCT ON surplusdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "  GROUP BY product.pno1,product.pname"
        ' Sales, transfers out, samples, debits, shortages, breakages, holds, packs and
        ' replace-outs go to the OUT columns without the -1 used in their opening counterparts.
        saleqry = "select last(saledetail.mrp) as mrp,sum(quantity)*last(saledetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,sum(saledetail.quantity*rate) as OUTAMT,product.pno1,product.pname  from ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN PRODUCT ON saledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "   GROUP BY product.pno1,product.pname"
        toutqry = "select last(transferoutdetail.mrp) as mrp,sum(quantity)*last(transferoutdetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT,product.pno1,product.pname  from  ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN PRODUCT ON transferoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and  postinginreport=true   GROUP BY product.pno1,product.pname"
        sampleqry = "select last(sampledetail.mrp) as mrp,sum(quantity)*last(sampledetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT,product.pno1,product.pname  from  ((sample LEFT JOIN sampledetail ON sample.invno = sampledetail.invno) LEFT JOIN PRODUCT ON sampledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where  invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "   GROUP BY product.pno1,product.pname"
        debitqry = "select last(debitdetail.mrp) as mrp,sum(quantity)*last(debitdetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT,product.pno1,product.pname  from ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN PRODUCT ON debitdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and debitdetail.status='F'  GROUP BY product.pno1,product.pname"
        shortageqry = "select last(shortagedetail.mrp) as mrp,sum(quantity)*last(shortagedetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT,product.pno1,product.pname   from ((shortage LEFT JOIN shortagedetail ON shortage.invno = shortagedetail.invno) LEFT JOIN PRODUCT ON shortagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "   GROUP BY product.pno1,product.pname"
        breakageqry = "select last(breakagedetail.mrp) as mrp,sum(quantity)*last(breakagedetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT,product.pno1,product.pname  from ((breakage LEFT JOIN breakagedetail ON breakage.invno = breakagedetail.invno) LEFT JOIN PRODUCT ON breakagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "   GROUP BY product.pno1,product.pname"
        holdqry = "select last(holddetail.mrp) as mrp,sum(quantity)*last(holddetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT,product.pno1,product.pname  from  ((hold LEFT JOIN holddetail ON hold.invno = holddetail.invno) LEFT JOIN PRODUCT ON holddetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "   GROUP BY product.pno1,product.pname"
        ' Challans, sales returns, transfer-out returns, releases, replace-ins, surplus and
        ' credits go to the IN columns, as do purchases and transfers in.
        cha1qry = "select last(challandetail.mrp) as mrp,sum(qtybilled)*last(challandetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((challan LEFT JOIN challandetail ON challan.sno = challandetail.sno) LEFT JOIN PRODUCT ON challandetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "  GROUP BY product.pno1,product.pname"
        salesretqry = "select last(salesreturndetail.mrp) as mrp,sum(quantity)*last(salesreturndetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((sale LEFT JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN PRODUCT ON salesreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and salesreturndetail.status='F'   GROUP BY product.pno1,product.pname"
        topurqry = "select last(toutreturndetail.mrp) as mrp,sum(quantity)*last(toutreturndetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((transferout LEFT JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT JOIN PRODUCT ON toutreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and toutreturndetail.status='F' and  postinginreport=true  GROUP BY product.pno1,product.pname"
        rleqry = "select last(releasedetail.mrp) as mrp,sum(quantity)*last(releasedetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((release LEFT JOIN releasedetail ON release.invno = releasedetail.invno) LEFT JOIN PRODUCT ON releasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "   GROUP BY product.pno1,product.pname"
        repinqry = "select last(replaceindetail.mrp) as mrp,sum(quantity)*last(replaceindetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from ((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN PRODUCT ON replaceindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and replaceindetail.status='F'  GROUP BY product.pno1,product.pname"
        pack1qry = "select last(packdetail.mrp) as mrp,sum(quantity)*last(packdetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,sum(packdetail.quantity*rate) as OUTAMT,product.pno1,product.pname  from ((pack LEFT JOIN packdetail ON pack.invno = packdetail.invno) LEFT JOIN PRODUCT ON packdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and convert=false   GROUP BY product.pno1,product.pname"
        repoutqry = "select last(replaceoutdetail.mrp) as mrp,sum(quantity)*last(replaceoutdetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT,product.pno1,product.pname  from ((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN PRODUCT ON replaceoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & "   GROUP BY product.pno1,product.pname"
        ' Transfer-in returns and purchase returns count as outward movement here, which matches
        ' their negative sign in the opening set.
        tinreturqry = "select last(TinReturnDetail.mrp) as mrp,sum(quantity)*last(TinReturnDetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,product.pno1,product.pname  from ((transferin LEFT JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN PRODUCT ON TinReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where transferin.sdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and TinReturnDetail.status='F' and postinginreport=true GROUP BY product.pno1,product.pname"
        purreturqry = "select last(PurReturnDetail.mrp) as mrp,sum(quantity)*last(PurReturnDetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,product.pno1,product.pname   from ((purchase LEFT JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN PRODUCT ON PurReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where purchase.sdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and PurReturnDetail.status='F' GROUP BY product.pno1,product.pname"
        packreturqry = "select last(packreturndetail.mrp) as mrp,sum(quantity)*last(packreturndetail.mrp) as mrpvalue,0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,product.pno1,product.pname  from  ((pack LEFT JOIN packreturndetail ON pack.invno = packreturndetail.creditno) LEFT JOIN PRODUCT ON packreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where pACK.INVDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# " & limi & " and packreturndetail.status='F' and convert=false   GROUP BY product.pno1,product.pname"
        ' invqry holds the 21 in-period document legs. There is no stock-opening leg here, because
        ' opening stock belongs only to the balance before the range.
        invqry = purqry & " UNION ALL " & tinqry & " UNION ALL " & credqry & " UNION ALL " & sureqry & " UNION ALL " & saleqry & " UNION ALL " & toutqry & " UNION ALL " & sampleqry _
                & " UNION ALL " & debitqry & " UNION ALL " & shortageqry & " UNION ALL " & breakageqry & " UNION ALL " & holdqry & " UNION ALL " & cha1qry & " UNION ALL " & salesretqry & " UNION ALL " & topurqry _
                & " UNION ALL " & rleqry & " UNION ALL " & repinqry & " UNION ALL " & pack1qry & " UNION ALL " & repoutqry & " UNION ALL " & tinreturqry & " UNION ALL " & purreturqry & " UNION ALL " & packreturqry
        i = 0
        fccode = 0
        mrpval1 = 0
        irate = 0
        irateopen = 0
        iamount = 0
        iamountopen = 0
        mrpval = 0
        icaseqty = 0
        icaseqtyopen = 0

        ' Both sets are summed per pname and pno1, so each product gets one row. For example, rows
        ' OQTY 100 and -30, INQTY 40 and OUTQTY 25 become OPQTY 70, INQTY 40 and OUTQTY 25. mrp1
        ' is the highest MRP found across all legs. The amount totals are returned as two-decimal
        ' text by FORMAT and turned back into numbers with Val when read. No closing balance is
        ' computed here.
        selstr = "SELECT pname, pno1,max(val(mrp)) as mrp1,FORMAT(SUM(mrpvalue),'#########0.00') AS [mrpval], SUM(OQTY) AS [OPQTY]," _
                     & "FORMAT(SUM(OAMT),'#########0.00') AS [OPAMT],SUM(INQTY) AS [INQTY]," _
                     & " FORMAT(SUM(INAMT),'#########0.00') AS [INAMT],SUM(OUTQTY) AS [OUTQTY]," _
                     & " FORMAT(SUM(OUTAMT),'########0.00') AS [OUTAMT] FROM ( " & invqrynew & " UNION ALL " & invqry & ") GROUP BY pname, pno1 order by pname"

        ' temp3 is emptied first, so after a full run it holds only this statement's products.
        CN.Execute("delete from temp3")
        exstr = ""


        RH = Nothing
        RH = New ADODB.Recordset
        ' A static cursor is opened on the aggregate query. Each row read from it becomes one
        ' insert into temp3 through the same connection.
        RH.Open(selstr, CN, CursorTypeEnum.adOpenStatic)
        While RH.EOF = False

            ' Val reads the leading number from each field, which also turns the FORMAT text back
            ' into Double values.
            trno = VB.Val(RH.Fields("pno1").Value)
            irate = VB.Val(RH.Fields("mrp1").Value)
            mrpval = VB.Val(RH.Fields("mrpval").Value)
            icaseqtyopen = VB.Val(RH.Fields("OPQTY").Value)
            iamountopen = VB.Val(RH.Fields("OPAMT").Value)

            ' Despite its name, inrate carries the inward quantity (INQTY). Likewise, minqty and
            ' minamount carry the outward quantity and amount.
            inrate = VB.Val(RH.Fields("INQTY").Value)
            inamount = VB.Val(RH.Fields("INAMT").Value)

            minqty = VB.Val(RH.Fields("OUTQTY").Value)
            minamount = VB.Val(RH.Fields("OUTAMT").Value)

            ' The temp3 columns are reused as follows: pcode = product number, rate = highest MRP,
            ' qty = MRP value, amount = opening quantity, caseqty = opening amount,
            ' double1/double2 = inward quantity/amount, double3/double4 = outward quantity/amount.
            ' Any reader of temp3 must follow this mapping. Invariant-culture formatting writes
            ' '.' as the decimal point, so the SQL numbers parse in any locale.
            exstr = "insert into temp3(pcode,rate,qty,amount,caseqty,double1,double2,double3,double4) values (" & trno & "," & irate.ToString(CultureInfo.InvariantCulture) & "," & mrpval.ToString(CultureInfo.InvariantCulture) & "," & icaseqtyopen.ToString(CultureInfo.InvariantCulture) & "," & iamountopen.ToString(CultureInfo.InvariantCulture) & "," & inrate.ToString(CultureInfo.InvariantCulture) & "," & inamount.ToString(CultureInfo.InvariantCulture) & "," & minqty.ToString(CultureInfo.InvariantCulture) & "," & minamount.ToString(CultureInfo.InvariantCulture) & ")"

            CN.Execute(exstr)

            RH.MoveNext()

        End While

        ' A State of 1 is adStateOpen, so the recordset is closed only if it is still open before
        ' the reference is dropped.
        If Not IsNothing(RH) Then

            If RH.State = 1 Then RH.Close()
            RH = Nothing

        End If

        ' The COM references are dropped and a full garbage collection is forced once the
        ' connection is closed.
        CN.Close()
        RH = Nothing
        GC.Collect()

    End Function

    ''' <summary>
    ''' Tries the user's culture first, then the invariant culture, and writes MM/dd/yyyy HH:mm:ss.
    ''' </summary>
    Private Shared Function ToJetDateText(ByVal value As String) As String
        ' The user's culture is tried first, so text typed in the local format is read as the user
        ' meant it. The invariant culture is the fallback for month-first text.
        Dim d As DateTime
        If DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.None, d) _
            OrElse DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            ' The quoted '/' and ':' are written literally instead of using the culture's
            ' separators, which gives the month-first form that Jet #...# literals expect.
            Return d.ToString("MM'/'dd'/'yyyy HH':'mm':'ss", CultureInfo.InvariantCulture)
        End If
        ' When neither culture can parse the input, empty text is returned and embedded as it is
        ' in the date literals.
        Return ""
    End Function

    ''' <summary>
    ''' Splits the comma list and turns each item into a number with Val, then back to text with
    ''' Str. Str puts a leading space before positive numbers, which Trim removes. Text that is not
    ''' numeric becomes 0, and anything after a leading number is dropped. For example, "12, 7x,abc"
    ''' becomes "12,7,0".
    ''' </summary>
    Private Shared Function ToNumberList(ByVal list As String) As String
        Dim parts As String() = Split(list, ",")
        For k As Integer = 0 To parts.Length - 1
            parts(k) = VB.Str(VB.Val(parts(k))).Trim()
        Next
        Return Join(parts, ",")
    End Function



End Class
