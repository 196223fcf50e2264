Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsRenrevia4

    '/**************************************************************************************************/
    'Function    Name           : MR_STOCKRegister_g20062019
    'Creation Date             : 23.Aug.2003
    'Description               : Daywise stock register per product
    '/***************************************************************************************************/

    Public Sub MR_STOCKRegister_g20062019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal trans As Integer, ByVal chkval As Boolean, ByVal P_TPROD3 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        'Electronic Stock Report
        On Error Resume Next
        ' With On Error Resume Next in force, a statement that fails is skipped and the next one
        ' runs. A failed open, query or grid call therefore leaves the values it would have set at
        ' their defaults or at what the previous product or day left behind.
        Dim qprcout As Object
        Dim l_lastsix As Object
        Dim s As Object
        Dim trnday As Object
        Dim K1 As Object
        ' One connection serves every query in this sub. It stays open until the end, where it is
        ' closed after the progress display is closed.
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        ' cc1 walks forward one day at a time from cdt1 to cc2. Both are reset for each product,
        ' so every product block covers the same date range.
        Dim cc1, cc2 As Date
        Dim CNT, row1, c As Integer
        Dim cnt1, cnt2 As String
        Dim strpid, l_cnt As Integer
        Dim vqty11, vcnt As Long
        ' In a Dim list such as "a, b As String", every name takes the last type, so all these
        ' query variables are Strings.
        Dim strpur, qry, qrp, qrc, qrt, qrs, qd, qsh, qpp, qledg, strinc, qsal, qouts, qrel, qrepk, qreps, qtin, qtp, qpack, qprcin As String
        ' These strings hold the parts of the opening-stock query. Each part returns a product
        ' number and a signed quantity, so the parts can be added together.
        Dim opstk, poprs1, poprs, poprepk, poprec, poprt, popch, popack, pors1, popsh3, popsh2, popsh1, pobrk, poutin, poussp, poudk, poups, popsam, pops, poppt, popph, poptin, sop1, pop, x1, sopqty As String
        ' These are per-day working totals. opst1 holds the opening for the current day and
        ' becomes the next day's opening through the closing stock.
        Dim price1, opst1, In_qty, Bsin_qty, Out_qty, p_sale, totalstk As Double
        Dim stoopdetail, l_date1, vPNO1, RECD_DATE As String
        Dim flginop, flginc As Boolean
        ' The three arrays are filled from the caller's comma lists, which are built in the same
        ' grid-row order. The same index K1 therefore gives one product's number, its quoted name
        ' and its case value.
        Dim Arr_PNO1() As String
        Dim Arr_PNO2() As String
        Dim Arr_PNO3() As String
        Dim Rs2 As New ADODB.Recordset
        Dim Rs1 As New ADODB.Recordset
        Dim Rs10 As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset
        Dim Rs11 As New ADODB.Recordset
        Dim Rs12 As New ADODB.Recordset
        Dim Rs13 As New ADODB.Recordset
        Dim Rs14 As New ADODB.Recordset
        Dim Rs15 As New ADODB.Recordset
        Dim Rs17 As New ADODB.Recordset
        Dim Rs16 As New ADODB.Recordset
        Dim Rs18 As New ADODB.Recordset
        Dim Rs19 As New ADODB.Recordset
        Dim Rs20 As New ADODB.Recordset
        Dim Rs21 As New ADODB.Recordset
        Dim Rs22 As New ADODB.Recordset
        Dim Rs23 As New ADODB.Recordset
        Dim Rs24 As New ADODB.Recordset
        Dim Rs25 As New ADODB.Recordset
        Dim Rs26 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset
        Dim Rs5 As New ADODB.Recordset
        Dim Rs6 As New ADODB.Recordset
        Dim Rs7 As New ADODB.Recordset
        Dim Rs8 As New ADODB.Recordset
        Dim Rs27 As New ADODB.Recordset
        ' This holds the header captions from index 1. The caption at index n goes to grid column
        ' n-1.
        Dim dfs1(100) As Object

        ' Each part of the in-range union returns the same six columns: opening quantity and
        ' value, in quantity and value, out quantity and value. Columns that do not apply are
        ' fixed at 0. That shared shape lets the parts be stacked with UNION ALL. The # delimiters
        ' make the dates Jet date literals read month first, which is the MM/dd/yyyy text the
        ' caller passes.
        qry = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TRANSFERINDETAIL.PNO1 IN(" & P_TPROD1 & ") and sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and STOCK.batchno=TRANSFERINDETAIL.batchno  "
        ' Credit, debit, sales-return, transfer-out-return, replace-in, transfer-in-return,
        ' purchase-return and pack-return lines count only when their status is 'F'.
        qrp = "select 0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where CREDITDETAIL.PNO1 IN(" & P_TPROD1 & ") and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno  "
        qrc = "select 0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SURPLUSDETAIL.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SURPLUSDETAIL.batchno  "
        ' The parts from here on fill OUTQTY. Transfer-outs and samples also count repqty, and
        ' shortage, breakage and hold count quantity plus free quantity.
        qrt = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TransferoutDETAIL.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and STOCK.batchno=TRANSFEROUTDETAIL.batchno  "
        qrs = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SAMPLEDETAIL.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SAMPLEDETAIL.batchno  "
        qd = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where DEBITDETAIL.PNO1 IN(" & P_TPROD1 & ") and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno  "
        qsh = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where  SHORTAGEDETAIL.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SHORTAGEDETAIL.batchno  "
        qpp = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where breakagedetail.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=breakagedetail.batchno  "
        qledg = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where holddetail.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=holddetail.batchno  "
        ' Sales returns and transfer-out returns are joined to their parent document through
        ' creditno, and the parent's invdate decides whether the line falls in the range.
        qsal = "select 0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SALESRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno  "
        qouts = "select 0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TOUTRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno    "
        qrel = "select 0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where RELEASEDETAIL.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=RELEASEDETAIL.batchno  "
        qrepk = "select 0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where REPLACEINDETAIL.PNO1 IN(" & P_TPROD1 & ") and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno  "
        qreps = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=replaceoutdetail.batchno  "
        ' Transfer-in returns and purchase returns take their date from the linked transfer-in or
        ' purchase, not from the return line.
        qtin = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TinReturnDetail.PNO1 IN(" & P_TPROD1 & ") and transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno     "
        qtp = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PurReturnDetail.PNO1 IN(" & P_TPROD1 & ") and purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno   "
        ' Pack returns count only where convert is false, so converted packs add nothing to the
        ' other-in column.
        qpack = "select 0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where packreturndetail.PNO1 IN(" & P_TPROD1 & ") and pACK.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno  "
        ' Processing works in both directions. The output product of a processing run is stock
        ' coming in, and its input product is stock going out.
        qprcin = "select 0 AS OQTY,0 AS OAMT, sum(processingoutdetail.outpno1qty) as INQTY, sum(processingoutdetail.outpno1qty*processingOUTdetail.rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGOUTDETAIL.outpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGOUTDETAIL.outpno1 IN(" & P_TPROD1 & ") and PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and STOCK.batchno=PROCESSINGOUTDETAIL.batchno   "
        qprcout = "select 0 AS OQTY,0 AS OAMT, 0 as INQTY, 0 as INAMT,sum(processingINdetail.INpno1qty) AS OUTQTY,sum(processingINdetail.INpno1qty*processingINdetail.rate) AS OUTAMT from ((processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGINDETAIL.INpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGINDETAIL.inpno1 IN(" & P_TPROD1 & ") and PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and STOCK.batchno=PROCESSINGINDETAIL.batchno   "

        ' Purchases, challans, sales and packs are left out of this union. They have their own IN
        ' QTY and OUT QTY columns, and this union feeds only the optional other-in and other-out
        ' columns.
        x1 = qry & " UNION ALL " & qrp & " UNION ALL " & qrc & " UNION ALL " & qrt & " UNION ALL " & qrs & " UNION ALL " & qd & " UNION ALL " & qsh & " UNION ALL " & qpp & " UNION ALL " & qledg & " UNION ALL " & qsal & " UNION ALL " & qouts & " UNION ALL " & qrel & " UNION ALL " & qrepk & " UNION ALL " & qreps & " UNION ALL " & qtin & " UNION ALL " & qtp & " UNION ALL " & qpack & " UNION ALL " & qprcin & " UNION ALL " & qprcout
        Rs16 = Nothing
        Rs16 = New ADODB.Recordset
        ' The outer sum adds all selected products over the whole range into a single row. That
        ' row only decides which optional columns appear.
        l_lastsix = "Select sum(INQTY) as INQTY2,sum(OUTQTY) as OUTQTY2 from(" & x1 & ")"
        Rs16.Open(l_lastsix, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        flginop = False
        flginc = False
        ' A State of 1 is adStateOpen. A query that failed under Resume Next leaves the recordset
        ' closed, so both flags stay False and neither optional column is shown.
        If Rs16.State = 1 Then
            If Rs16.RecordCount > 0 Then
                ' A flag is set only when its total is positive and not null. For example,
                ' other-in of 12 and other-out of 0 show OTHER IN but not OTHER OUT.
                If Val(Rs16.Fields("INQTY2").Value) > 0 Then
                    If Not IsDBNull(Rs16.Fields("INQTY2").Value) Then
                        flginc = True
                    End If
                End If
                If Val(Rs16.Fields("OUTQTY2").Value) > 0 Then
                    If Not IsDBNull(Rs16.Fields("OUTQTY2").Value) Then
                        flginop = True
                    End If
                End If
            Else
                Rs16.Close()
            End If
        End If
        ' The recordset is closed here, so the same variable can be reopened later with the
        ' daywise query.
        If Rs16.State = 1 Then Rs16.Close()

        ' CNT ends equal to the number of columns: 6 fixed ones, plus one for each flag that is
        ' set. For example, with only flginc set, the count is 7 and CLOSING STOCK is the seventh
        ' caption.
        CNT = 1
        dfs1(CNT) = "DATE"
        CNT += 1
        dfs1(CNT) = "OP STOCK"
        CNT += 1
        dfs1(CNT) = "IN QTY"
        If flginc = True Then
            CNT += 1
            dfs1(CNT) = "OTHER IN "
        End If
        CNT += 1
        dfs1(CNT) = "TOTAL STOCK"
        CNT += 1
        dfs1(CNT) = "OUT QTY"
        If flginop = True Then
            CNT += 1
            dfs1(CNT) = "OTHER OUT"
        End If
        CNT += 1
        dfs1(CNT) = "CLOSING STOCK"

        ' Three rows give the header at row 0, a blank row 1 and row 2, where the first product
        ' title is written.
        myform.MSHFlexGrid1.rows = 3
        myform.MSHFlexGrid1.set_Cols(CNT)
        ' Caption n goes to column n-1, because dfs1 is filled from index 1 and grid columns start
        ' at 0.
        For c = 1 To CNT
            myform.MSHFlexGrid1.set_TextMatrix(0, c - 1, dfs1(c).ToString)
        Next

        ' The width steps must advance s in the same order and under the same flags as the
        ' captions. Otherwise widths and alignments land on the wrong columns. Column 0, the date
        ' and title column, is 2800 wide and left-centred (1). Every numeric column is 1500 wide
        ' and right-centred (7).
        s = 0
        myform.MSHFlexGrid1.set_Colwidth(s, 2800)
        myform.MSHFlexGrid1.set_ColAlignment(s, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 1)
        s = (s + 1)
        myform.MSHFlexGrid1.set_Colwidth(s, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(s, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 7)
        s = (s + 1)
        myform.MSHFlexGrid1.set_Colwidth(s, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(s, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 7)
        s = (s + 1)
        If flginc = True Then
            myform.MSHFlexGrid1.set_Colwidth(s, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(s, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 7)
            s = (s + 1)
        End If
        myform.MSHFlexGrid1.set_Colwidth(s, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(s, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 7)
        s = (s + 1)
        myform.MSHFlexGrid1.set_Colwidth(s, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(s, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 7)
        s = (s + 1)
        If flginop = True Then
            myform.MSHFlexGrid1.set_Colwidth(s, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(s, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 7)
            s = (s + 1)
        End If
        myform.MSHFlexGrid1.set_Colwidth(s, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(s, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s, 7)

        ' One fixed row keeps the caption row in view while the body scrolls.
        myform.mshflexgrid1.fixedrows = (1)
        With myform
            .Show()

            ' l_cnt starts at 0 on every call, so vcnt is 1 and the progress display is always
            ' opened here. Its id in strpid is what the status check and the final close use.
            vqty11 = 1000
            trnday = trnday + 1
            l_cnt = l_cnt + 1
            vcnt = l_cnt
            ' Captions show day-first short dates. For example, 1 April 2019 appears as 01/04/19.
            cnt1 = "Stock Register From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(vcnt) = 1 Then strpid = pmsSetProcess("Please Wait !!! Preparing Report.....", cnt1)
            cnt2 = "Gathering Information....."
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Text = "STOCK REGISTER"
            myform.Label3.Text = "STOCK REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            c = 1

            Dim l_sort As String
            l_sort = "purchaserate"

            vPNO1 = P_TPROD1
            ' Split on commas turns "101,102" into two entries. An empty list gives one empty
            ' entry, so the loop below still runs once.
            Arr_PNO1 = Split(P_TPROD1, ",")
            Arr_PNO2 = Split(P_TPROD2, ",")
            Arr_PNO3 = Split(P_TPROD3, ",")
            ' row1 is the next grid row to write. Rows 0 and 1 are taken by the header and a blank
            ' line.
            row1 = 2
            ' When the status check returns True, the connection closes and the sub ends before
            ' any product rows are drawn.
            If pmsProcessStatus(strpid, "") Then Cn.Close() : Exit Sub
            ' The start date is reformatted month first with a two-digit year. The opening queries
            ' use it as an exclusive cutoff, so only movements before the first day count.
            p_Dt1 = Format(cdt1, "MM/dd/yy")

            '******************************************************************************************************'
            'Productwise opening
            sopqty = "select PNO1,sum(quantity+quantityfree) as temp from prodstockopening WHERE prodstockopening.PNO1 IN(" & P_TPROD1 & ")  GROUP BY PNO1"
            pop = "select  PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate < # " & p_Dt1 & "#  GROUP BY PNO1"
            sop1 = "select  PNO1,sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno WHERE creditdetail.PNO1 IN(" & P_TPROD1 & ") AND  credit.creditdate < # " & p_Dt1 & "#  and status='F' GROUP BY PNO1"
            poptin = "select PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno WHERE transferindetail.PNO1 IN(" & P_TPROD1 & ") AND  (sdate < # " & p_Dt1 & "#  ) GROUP BY PNO1"
            popph = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from holddetail inner join hold on holddetail.invno = hold.invno WHERE PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
            poppt = "select  PNO1,sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno WHERE surplusdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  GROUP BY PNO1"
            ' Sales, samples and transfer-outs also subtract repqty, the same quantities the
            ' daywise columns count as going out.
            pops = "select PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from saledetail inner join sale on saledetail.invno = sale.invno WHERE saledetail.PNO1 IN(" & P_TPROD1 & ") AND sale.invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
            popsam = "select  PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno WHERE sampledetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & p_Dt1 & "#  )GROUP BY PNO1"
            poups = "select  PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno WHERE transferoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#    GROUP BY PNO1"
            poudk = "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno WHERE debitdetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & p_Dt1 & "#  and status='F' GROUP BY PNO1"
            ' Purchase returns, transfer-in returns, sales returns, transfer-out returns and pack
            ' returns are dated by their parent document through a subquery on creditno, and only
            ' status 'F' lines count.
            poussp = "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail where (creditno in (select purchase.sno from purchase WHERE purreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & p_Dt1 & "#  )) and status='F' GROUP BY PNO1"
            poutin = "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin WHERE tinreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & p_Dt1 & "#  )) and status='F' GROUP BY PNO1"
            pobrk = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno WHERE breakagedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
            popsh1 = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  WHERE shortagedetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & p_Dt1 & "#  ) GROUP BY PNO1"
            popsh2 = "select PNO1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno WHERE replaceindetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & p_Dt1 & "#   and status='F' GROUP BY PNO1"
            popsh3 = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno WHERE  replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
            pors1 = "select  PNO1,sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno WHERE releasedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  GROUP BY PNO1"
            ' Packing reduces stock by the packed quantity less convqty. Challans add billed plus
            ' free less convqty, so converted quantities are not counted twice.
            popack = "select  PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from packdetail inner join pack on packdetail.invno = pack.invno WHERE packdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
            popch = "select PNO1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno WHERE challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & p_Dt1 & "#   GROUP BY PNO1"
            poprt = "select  PNO1,sum(quantity+quantityfree) as temp from salesreturndetail where creditno in (select sale.invno from sale WHERE salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  ) and status='F' GROUP BY PNO1"
            poprec = "select  PNO1,sum(quantity+quantityfree) as temp from toutreturndetail where creditno in (select transferout.invno from transferout WHERE toutreturndetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & p_Dt1 & "#  ) and status='F' GROUP BY PNO1"
            poprepk = "select  PNO1,sum(quantity+quantityfree) as temp from packreturndetail where creditno in (select pack.invno from pack WHERE  (invdate < # " & p_Dt1 & "# ) and convert=false)  and packreturndetail.PNO1 IN(" & P_TPROD1 & ") AND status='F' GROUP BY PNO1"
            ' Processing output is aliased pno1 so it lines up with the other parts. Processing
            ' input is negated as stock consumed.
            poprs = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname) WHERE processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY outPNO1"
            poprs1 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname) WHERE processingINdetail.INPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY inPNO1"

            stoopdetail = sopqty & " union all " & pop & " Union all " & sop1 & " Union all " & poptin & " Union all " & popph & " Union all " & poppt & " Union all " & pops & " Union all " & popsam & " Union all " & poups & " Union all " & poudk & " Union all " & poussp & " Union all " & poutin & " Union all " & pobrk & " Union all " & popsh1 & " Union all " & popsh2 & " Union all " & popsh3 & " Union all " & pors1 & " Union all " & popack & " Union all " & popch & " Union all " & poprt & " Union all " & poprec & " Union all " & poprepk & " Union all " & poprs & " Union all " & poprs1
            ' Summing the signed parts per product gives the opening balance. For example, an
            ' opening of 100, earlier purchases of 40 and earlier sales of 30 give 110.
            opstk = "select PNO1,sum(temp) as op_qty from (" & stoopdetail & ") GROUP BY PNO1 "

            Rs10 = Nothing
            Rs10 = New ADODB.Recordset
            ' The opening recordset is opened once for all products and narrowed with Filter
            ' inside the loop.
            Rs10.Open(opstk, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            '******************************************************************************************************'
            'Daywise other in / out
            qry = "select TRANSFERINDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,sdate as invdate from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TRANSFERINDETAIL.PNO1 IN(" & P_TPROD1 & ")    and STOCK.batchno=TRANSFERINDETAIL.batchno group by TRANSFERINDETAIL.PNO1,sdate "
            qrp = "select CREDITDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where CREDITDETAIL.PNO1 IN(" & P_TPROD1 & ")  and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno group by CREDITDETAIL.PNO1,creditdate "
            qrc = "select SURPLUSDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SURPLUSDETAIL.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=SURPLUSDETAIL.batchno group by SURPLUSDETAIL.PNO1,invdate "
            qrt = "select transferoutdetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT,invdate from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TransferoutDETAIL.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=TRANSFEROUTDETAIL.batchno group by TransferoutDETAIL.PNO1,invdate "
            qrs = "select sampledetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT,invdate from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SAMPLEDETAIL.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=SAMPLEDETAIL.batchno group by SAMPLEDETAIL.PNO1,invdate "
            qd = "select debitdetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT,creditdate as invdate from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where DEBITDETAIL.PNO1 IN(" & P_TPROD1 & ")  and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno group by DEBITDETAIL.PNO1,creditdate "
            qsh = "select shortagedetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT,invdate from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where  SHORTAGEDETAIL.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=SHORTAGEDETAIL.batchno group by SHORTAGEDETAIL.PNO1,invdate "
            qpp = "select breakagedetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT,invdate from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where breakagedetail.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=breakagedetail.batchno group by breakagedetail.PNO1,invdate "
            qledg = "select holddetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT,invdate from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where holddetail.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=holddetail.batchno group by holddetail.PNO1,invdate "
            qsal = "select SALESRETURNDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SALESRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ")  and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno group by SALESRETURNDETAIL.PNO1,invdate "
            qouts = "select TOUTRETURNDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TOUTRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ")  and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno   group by TOUTRETURNDETAIL.PNO1,invdate "
            qrel = "select releasedetail.PNO1,0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where RELEASEDETAIL.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=RELEASEDETAIL.batchno group by RELEASEDETAIL.PNO1,invdate "
            qrepk = "select replaceindetail.PNO1,0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where REPLACEINDETAIL.PNO1 IN(" & P_TPROD1 & ")  and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno group by REPLACEINDETAIL.PNO1,creditdate "
            qreps = "select replaceoutdetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT,invdate from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where replaceoutdetail.PNO1 IN(" & P_TPROD1 & ")  and STOCK.batchno=replaceoutdetail.batchno group by replaceoutdetail.PNO1,invdate "
            qtin = "select TinReturnDetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TinReturnDetail.PNO1 IN(" & P_TPROD1 & ")  and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno   group by TinReturnDetail.PNO1,sdate  "
            qtp = "select PurReturnDetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PurReturnDetail.PNO1 IN(" & P_TPROD1 & ")  and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno group by PurReturnDetail.PNO1,sdate  "
            qpack = "select packreturndetail.PNO1,0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where packreturndetail.PNO1 IN(" & P_TPROD1 & ")  and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno group by packreturndetail.PNO1,invdate "
            qprcin = "select processingoutdetail.outpno1 as pno1,0 AS OQTY,0 AS OAMT, sum(processingoutdetail.outpno1qty) as INQTY, sum(processingoutdetail.outpno1qty*processingOUTdetail.rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,dateofprocessing as invdate from ((processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGOUTDETAIL.outpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGOUTDETAIL.outpno1 IN(" & P_TPROD1 & ")   and STOCK.batchno=PROCESSINGOUTDETAIL.batchno group by PROCESSINGOUTDETAIL.outpno1,dateofprocessing  "
            qprcout = "select processingINdetail.INpno1 as pno1,0 AS OQTY,0 AS OAMT, 0 as INQTY, 0 as INAMT,sum(processingINdetail.INpno1qty) AS OUTQTY,sum(processingINdetail.INpno1qty*processingINdetail.rate) AS OUTAMT,dateofprocessing as invdate from ((processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGINDETAIL.INpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGINDETAIL.inpno1 IN(" & P_TPROD1 & ")   and STOCK.batchno=PROCESSINGINDETAIL.batchno group by PROCESSINGINDETAIL.inpno1,dateofprocessing  "

            l_lastsix = qry & " UNION ALL " & qrp & " UNION ALL " & qrc & " UNION ALL " & qrt & " UNION ALL " & qrs & " UNION ALL " & qd & " UNION ALL " & qsh & " UNION ALL " & qpp & " UNION ALL " & qledg & " UNION ALL " & qsal & " UNION ALL " & qouts & " UNION ALL " & qrel & " UNION ALL " & qrepk & " UNION ALL " & qreps & " UNION ALL " & qtin & " UNION ALL " & qtp & " UNION ALL " & qpack & " UNION ALL " & qprcin & " UNION ALL " & qprcout
            Rs16 = Nothing
            Rs16 = New ADODB.Recordset
            ' This recordset stays open for the whole product loop. Each day narrows it with
            ' Filter, and no query is sent again.
            Rs16.Open(l_lastsix, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Each pass writes one product block: a title row, one row per day, then separator
            ' rows.
            For K1 = 0 To UBound(Arr_PNO1)
                ' P_TPROD1 now holds a single product number. The pno1 filters and the IN lists
                ' below therefore match just this product.
                P_TPROD1 = Arr_PNO1(K1)
                opst1 = 0
                price1 = 0
                In_qty = 0
                Bsin_qty = 0
                Out_qty = 0
                p_sale = 0
                totalstk = 0

                p_Dt1 = Format(cdt1, "MM/dd/yy")
                ' The pno1 value goes in without quotes, so the filter compares it as a number
                ' against the opening rows.
                Rs10.Filter = "pno1=" & P_TPROD1
                opst1 = 0
                opst1 = Val(Rs10.Fields("op_qty").Value)
                cc1 = cdt1
                cc2 = cdt2
                c = 0
                ' Setting Row and Col first selects the cell that CellBackColor paints, so only
                ' the product title cell turns yellow.
                .MSHFlexGrid1.row = row1
                .MSHFlexGrid1.col = c
                .MSHFlexGrid1.cellBackcolor = Color.Yellow
                ' All single quotes are removed from the name taken from the caller's quoted list.
                ' For example, 'A''B' is shown as AB.
                .MSHFlexGrid1.set_TextMatrix(row1, c, Replace(Arr_PNO2(K1), "'", ""))
                ' The title stays on its row, and row1 moves to a newly added empty row for the
                ' first day.
                row1 = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                ' p_Dt2 starts on the first day. At the end of each day it becomes the next day,
                ' and the loop top sets p_Dt1 to that same day, so every filter and query below
                ' covers exactly one day.
                p_Dt1 = Format(cc1, "MM/dd/yy")
                p_Dt2 = Format(cc1, "MM/dd/yy")
                ' The comparison includes the end date. For example, 1 to 3 April gives three day
                ' rows.
                Do While cc1 <= cc2
                    p_Dt1 = Format(cc1, "MM/dd/yy")

                    In_qty = 0
                    Bsin_qty = 0
                    Out_qty = 0
                    p_sale = 0
                    totalstk = 0
                    ' This keeps only the current product's other-in and other-out rows dated on
                    ' this day.
                    Rs16.Filter = "pno1=" & P_TPROD1 & " and invdate>=#" & p_Dt1 & "# and invdate<=#" & p_Dt2 & "#"
                    In_qty = 0
                    Out_qty = 0
                    p_sale = 0
                    Bsin_qty = 0
                    If Rs16.State = 1 Then
                        If Rs16.RecordCount > 0 Then
                            Do While Not Rs16.EOF
                                ' Only positive, non-null quantities are added. Rows with zero in
                                ' one direction, such as an out-only part, add nothing to the
                                ' other side.
                                If Val(Rs16.Fields("INQTY").Value) > 0 Then
                                    If Not IsDBNull(Rs16.Fields("INQTY").Value) Then In_qty += Rs16.Fields("INQTY").Value
                                End If
                                If Val(Rs16.Fields("OUTQTY").Value) > 0 Then
                                    If Not IsDBNull(Rs16.Fields("OUTQTY").Value) Then Out_qty += Rs16.Fields("OUTQTY").Value
                                End If
                                Rs16.MoveNext()
                            Loop
                        End If
                    End If

                    c = 0
                    RECD_DATE = ""
                    ' The date cell is written in the row's first column before the figures, day
                    ' first, for example 05/04/19.
                    .MSHFlexGrid1.set_TextMatrix(row1, c, Format(cc1, "dd/MM/yy"))
                    RECD_DATE = Format(cc1, "MM/dd/yy")
                    l_date1 = RECD_DATE
                    ' Bought-in stock for the day is purchases (billed plus free plus replacement)
                    ' plus challans (billed plus free less converted quantity). Together they form
                    ' IN QTY, which is kept apart from the other-in column.
                    strpur = "select  0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum((qtybilled+qtyfree+qtyrepl)*Purchasedetail.purchaserate) as INAMT," &
                              "0 AS OUTQTY,0 AS OUTAMT,invdate from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate between # " & l_date1 & "# and # " & p_Dt2 & "#  GROUP BY invdate"
                    strinc = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((challandetail inner join challan on challandetail.sno=challan.sno)inner JOIN PRODUCT ON CHALLANDETAIL.PNO1=PRODUCT.PNO1)  where CHALLANDETAIL.PNO1 IN(" & P_TPROD1 & ") and challan.sdate between # " & l_date1 & "# and # " & p_Dt2 & "#  group by invdate "

                    x1 = strpur & " union all " & strinc

                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    Rs1.Open(x1, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If Rs1.State = 1 Then
                        If Rs1.RecordCount > 0 Then
                            Do While Not Rs1.EOF
                                ' Every row of the purchase and challan union for the day adds to
                                ' Bsin_qty. Null sums from days with no documents are skipped.
                                If Not IsDBNull(Rs1.Fields("INQTY").Value) Then Bsin_qty += Rs1.Fields("INQTY").Value
                                Rs1.MoveNext()
                            Loop
                        Else
                            Rs1.Close()
                        End If
                    End If
                    If Rs1.State = 1 Then Rs1.Close()

                    x1 = ""
                    ' OUT QTY for the day is sales (quantity plus free plus replacement) plus
                    ' packs (the same less converted quantity). Together they form p_sale.
                    x1 = " Select saledetail.pno1,Product.saleableno,product.pname,sum(Saledetail.quantity+freequantity+repqty) as outqty,sale.invdate  " &
                          " from (sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1" &
                          " where saledetail.pno1 in(" & P_TPROD1 & ") and sale.invdate between # " & l_date1 & "# and # " & p_Dt2 & "#  " &
                          "  group by saledetail.pno1,Product.saleableno,product.pname ,sale.invdate "

                    strpur = " Select packdetail.pno1,Product.saleableno,product.pname,sum(packdetail.quantity+freequantity+repqty-convqty) as outqty,pack.invdate  " &
                            " from ( pack left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1" &
                            " where packdetail.pno1 in(" & P_TPROD1 & ") and pack.invdate between # " & l_date1 & "# and # " & p_Dt2 & "#  " &
                            "  group by packdetail.pno1,Product.saleableno,product.pname ,pack.invdate order by invdate"

                    ' The sale part has no ORDER BY. The order clause at the end of the pack part
                    ' applies to the whole union.
                    x1 = x1 & " union all " & strpur

                    Rs2 = Nothing
                    Rs2 = New ADODB.Recordset
                    Rs2.Open(x1, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If Rs2.State = 1 Then
                        If Rs2.RecordCount > 0 Then
                            Do While Not Rs2.EOF
                                If Not IsDBNull(Rs2.Fields("outqty").Value) Then p_sale += Rs2.Fields("outqty").Value
                                Rs2.MoveNext()
                            Loop
                        Else
                            Rs2.Close()
                        End If
                    End If
                    If Rs2.State = 1 Then Rs2.Close()

                    .MSHFlexGrid1.set_TextMatrix(row1, c, Format(cc1, "dd/MM/yy"))
                    c = c + 1

                    'Opening stock
                    If chkval = True Then
                        If Val(Arr_PNO3(K1)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Val(opst1) / Val(Arr_PNO3(K1)), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(row1, c, 0)
                        End If
                    Else
                        ' The "########0.00" format always gives at least one whole digit and two
                        ' decimals. For example, 7.5 shows as 7.50.
                        .MSHFlexGrid1.set_TextMatrix(row1, c, Format(opst1, "########0.00"))
                    End If
                    c = c + 1

                    'In qty
                    If chkval = True Then
                        If Val(Arr_PNO3(K1)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Val(Bsin_qty) / Val(Arr_PNO3(K1)), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(row1, c, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Bsin_qty, "########0.00"))
                    End If

                    'Other in
                    If flginc = True Then
                        c = c + 1
                        If chkval = True Then
                            If Val(Arr_PNO3(K1)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Val(In_qty) / Val(Arr_PNO3(K1)), "########0.00"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(row1, c, 0)
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(row1, c, Format(In_qty, "########0.00"))
                        End If
                    End If
                    c = c + 1

                    'Total stock
                    If chkval = True Then
                        ' Total stock is the opening plus other-in plus bought-in. For example, 50
                        ' + 5 + 20 = 75. Only the shown value is divided by the case value, and
                        ' totalstk keeps whole units.
                        If Val(Arr_PNO3(K1)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Val(opst1 + In_qty + Bsin_qty) / Val(Arr_PNO3(K1)), "########0.00"))
                            totalstk = Val(opst1 + In_qty + Bsin_qty)
                        Else
                            .MSHFlexGrid1.set_TextMatrix(row1, c, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(row1, c, Format(opst1 + In_qty + Bsin_qty, "########0.00"))
                        totalstk = Val(opst1 + In_qty + Bsin_qty)
                    End If
                    c = c + 1

                    'Out qty
                    If chkval = True Then
                        If Val(Arr_PNO3(K1)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Val(p_sale) / Val(Arr_PNO3(K1)), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(row1, c, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(row1, c, Format(p_sale, "########0.00"))
                    End If

                    'Other out
                    If flginop = True Then
                        c = c + 1
                        If chkval = True Then
                            If Val(Arr_PNO3(K1)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Val(Out_qty) / Val(Arr_PNO3(K1)), "########0.00"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(row1, c, 0)
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(row1, c, Format(Out_qty, "########0.00"))
                        End If
                    End If
                    c = c + 1

                    'Closing stock
                    totalstk -= Out_qty + p_sale
                    If chkval = True Then
                        If Val(Arr_PNO3(K1)) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(row1, c, Format(totalstk / Val(Arr_PNO3(K1)), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(row1, c, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(row1, c, Format(totalstk, "########0.00"))
                    End If
                    ' The day's closing becomes the next day's opening, so the balance rolls
                    ' forward through the range.
                    opst1 = totalstk

                    ' With trans 0, every day keeps its row, and row1 moves to a new empty row.
                    If trans = 0 Then
                        row1 = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    End If
                    If trans = 1 Then
                        ' With trans 1, a day with no movement of any kind does not advance row1,
                        ' so the next day overwrites that row. Only days with movement stay.
                        If In_qty = 0 And Out_qty = 0 And Bsin_qty = 0 And p_sale = 0 Then
                        Else
                            row1 = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        End If
                    End If

                    ' The day cursor moves forward, and p_Dt2 follows so the next pass keeps a
                    ' one-day window.
                    cc1 = cc1.AddDays(1)
                    p_Dt2 = Format(cc1, "MM/dd/yy")

                    ' The filter is removed so the next day's filter starts from the full
                    ' recordset.
                    Rs16.Filter = FilterGroupEnum.adFilterNone
                Loop
                ' After the last day, separator rows end the block, and row1 points at the row for
                ' the next product title. With trans 1, when the last day had no movement, two
                ' rows are added instead of one.
                If trans = 1 Then
                    If In_qty = 0 And Out_qty = 0 And Bsin_qty = 0 And p_sale = 0 Then
                        row1 = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        row1 = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    Else
                        row1 = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    End If
                Else
                    row1 = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                End If
                ' The opening filter is removed before the next product sets its own.
                Rs10.Filter = FilterGroupEnum.adFilterNone
            Next K1

            ' The loop always leaves empty rows at the bottom for a next product, and two of them
            ' are removed here.
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows - 2
            ' Each recordset is closed only when its State is 1, because ADO raises an error on
            ' closing a recordset that is not open. It is then released.
            If Not IsNothing(Rs27) Then
                If Rs27.State = 1 Then Rs27.Close()
                Rs27 = Nothing
            End If
            If Not IsNothing(Rs15) Then
                If Rs15.State = 1 Then Rs15.Close()
                Rs15 = Nothing
            End If
            If Not IsNothing(Rs14) Then
                If Rs14.State = 1 Then Rs14.Close()
                Rs14 = Nothing
            End If
            If Not IsNothing(Rs13) Then
                If Rs13.State = 1 Then Rs13.Close()
                Rs13 = Nothing
            End If
            If Not IsNothing(Rs12) Then
                If Rs12.State = 1 Then Rs12.Close()
                Rs12 = Nothing
            End If
            If Not IsNothing(Rs11) Then
                If Rs11.State = 1 Then Rs11.Close()
                Rs11 = Nothing
            End If
            If Not IsNothing(Rs1) Then
                If Rs1.State = 1 Then Rs1.Close()
                Rs1 = Nothing
            End If
            If Not IsNothing(Rs17) Then
                If Rs17.State = 1 Then Rs17.Close()
                Rs17 = Nothing
            End If
            If Not IsNothing(Rs16) Then
                If Rs16.State = 1 Then Rs16.Close()
                Rs16 = Nothing
            End If
            If Not IsNothing(Rs18) Then
                If Rs18.State = 1 Then Rs18.Close()
                Rs18 = Nothing
            End If
            If Not IsNothing(Rs19) Then
                If Rs19.State = 1 Then Rs19.Close()
                Rs19 = Nothing
            End If
            If Not IsNothing(Rs20) Then
                If Rs20.State = 1 Then Rs20.Close()
                Rs20 = Nothing
            End If
            If Not IsNothing(Rs22) Then
                If Rs22.State = 1 Then Rs22.Close()
                Rs22 = Nothing
            End If
            If Not IsNothing(Rs21) Then
                If Rs21.State = 1 Then Rs21.Close()
                Rs21 = Nothing
            End If
            If Not IsNothing(Rs8) Then
                If Rs8.State = 1 Then Rs8.Close()
                Rs8 = Nothing
            End If
            If Not IsNothing(Rs7) Then
                If Rs7.State = 1 Then Rs7.Close()
                Rs7 = Nothing
            End If
            If Not IsNothing(Rs23) Then
                If Rs23.State = 1 Then Rs23.Close()
                Rs23 = Nothing
            End If
            If Not IsNothing(Rs6) Then
                If Rs6.State = 1 Then Rs6.Close()
                Rs6 = Nothing
            End If
            If Not IsNothing(Rs5) Then
                If Rs5.State = 1 Then Rs5.Close()
                Rs5 = Nothing
            End If
            If Not IsNothing(Rs4) Then
                If Rs4.State = 1 Then Rs4.Close()
                Rs4 = Nothing
            End If
            If Not IsNothing(Rs26) Then
                If Rs26.State = 1 Then Rs26.Close()
                Rs26 = Nothing
            End If
            If Not IsNothing(Rs25) Then
                If Rs25.State = 1 Then Rs25.Close()
                Rs25 = Nothing
            End If
            If Not IsNothing(Rs24) Then
                If Rs24.State = 1 Then Rs24.Close()
                Rs24 = Nothing
            End If
        End With
        If Not IsNothing(Rs2) Then
            If Rs2.State = 1 Then Rs2.Close()
            Rs2 = Nothing
        End If
        ' A single empty row is added back below the last day row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' The progress display is closed with the id from when it was opened. Then the connection
        ' is closed.
        pmsCloseProcess(strpid)
        Cn.Close()
        Rs2 = Nothing
        Rs1 = Nothing
        Rs10 = Nothing
        Rs11 = Nothing
        Rs12 = Nothing
        Rs13 = Nothing
        Rs14 = Nothing
        Rs15 = Nothing
        Rs17 = Nothing
        Rs16 = Nothing
        Rs18 = Nothing
        Rs19 = Nothing
        Rs20 = Nothing
        Rs21 = Nothing
        Rs22 = Nothing
        Rs23 = Nothing
        Rs24 = Nothing
        Rs25 = Nothing
        Rs26 = Nothing
        Rs4 = Nothing
        Rs5 = Nothing
        Rs6 = Nothing
        Rs7 = Nothing
        Rs8 = Nothing
        Rs27 = Nothing
        ' A forced collection makes the released recordset and connection objects be reclaimed now
        ' rather than at some later point.
        System.GC.Collect()
    End Sub

End Class
