Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Color
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills MSHFlexGrid1 on the given form with a stock register. For each product in the comma
    ''' list P_TPROD1 it lists order-linked sale and pack invoices in the date range, with opening
    ''' balance, receipts, dispatched quantity and closing quantity. The opening balance is rebuilt
    ''' from the movement tables whenever the invoice date changes; otherwise the running balance
    ''' qty carries each row's closing into the next row. Consecutive products with the same
    ''' P_TPROD2 text share one yellow heading row and one Total row, and P_TPROD3 gives the divisor
    ''' used when chkval is True. The SK_ModGlobal progress display can end the run between
    ''' products.
    ''' </summary>
    Public Sub MR_ExtractRegister_G(ByVal myform As Object, ByVal constring As String, _
                ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, _
                ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, _
                ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal chkval As Boolean, _
                ByVal P_TPROD3 As String, ByVal trnsdt As Boolean, ByVal G_DWN1 As String, _
                ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                Optional ByVal RptLegend As String = "", Optional letterformat As Integer = 0)

        ' A connection or register query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (an empty balance query, a field the row does not carry) is skipped.
        On Error GoTo 0

        ' Every query below runs on this one connection, which is closed both on the early exit
        ' inside the product loop and at the normal end.
        Dim MyCn As New ADODB.Connection
        MyCn.Open(constring)
        Dim gd As Object = 0
        Dim i As Object
        Dim cnt, cnt1 As Object
        ' thisdt and prevdt detect a change of invoice date between consecutive dispatch rows, and
        ' that change triggers a fresh opening balance. rowkey and prevrowkey stop one receipt
        ' figure from being added twice on the same date.
        Dim thisdt, prevdt, rowkey, prevrowkey As Object
        Dim curdt As Object
        ' GTPROD1 and gtochk hold the current and previous heading text taken from P_TPROD2; when
        ' they differ, a new heading group begins.
        Dim GTPROD1, gtochk As Object
        Dim Stockdt, fstdt, qrcd, qrcdt As Object
        ' Group totals of receipts and dispatches, kept in display units when chkval is True. They
        ' are reset to zero at each new heading and printed in the Total row.
        Dim inQty, outQty As Object
        Dim firstrow As Object
        Dim uom As Object
        Dim idx As Object
        Dim newdate, qrdate, frstindate, irec As Date
        ' RowCnt1 is the grid row being written. After each row it takes the old row count while
        ' Rows grows by one, so every write appends below the last one.
        Dim j, RowCnt1, c As Integer
        Dim n As Integer
        Dim response As Integer
        Dim stktrans As Boolean = False
        Dim gc, prsale, opsql, openingpno1, purchasepno1, creditpno1, tinpno1, holdpno1, surpluspno1, salepno1, samplepno1 As String
        Dim toutpno1, debitpno1, purreturnpno1, tinreturnpno1, breakagepno1, shortagepno1, replaceinpno1, replaceoutpno1 As String
        Dim releasepno1, packpno1, challanpno1, srpno1, toreturnpno1, preturnpno1, ProcessingOutpno1, ProcessingIOinpno1 As String
        ' qty is the running balance in base units; aqty is the closing balance of the row just
        ' written and becomes the next row's opening.
        Dim qty, aqty As Double
        ' ActPrdt and todate bound the receipt window. They hold MM/dd/yy text because they are
        ' placed inside Jet # date literals.
        Dim strsale, ActPrdt, todate, prodlist, pno1inc As String

        Dim rs15, rssale, rs76, rs9, rs5, rs16, rs17, rs18, rs19, rs20, rs21, rs22, rs23, rs24 As New ADODB.Recordset
        Dim rs25, rs26, rs27, rs28, rs29, rs30, rs31, rs32, rs33, rs34, rs35, rs36, rs37 As New ADODB.Recordset

        rs76 = Nothing
        rs76 = New ADODB.Recordset
        ' A static cursor is used so that RecordCount is filled in. The godown count only decides
        ' whether the GODOWN column and the godown filter are used.
        rs76.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", MyCn, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next

        ' cnt1 ends as the number of godowns, or 0 when the table is empty or the count could not
        ' be read.
        If rs76.RecordCount > 0 Then
            cnt1 = 0
            cnt1 = rs76.RecordCount
        Else
            cnt1 = 0
        End If
        ' HdName is filled from index 1, so when the block ends j equals the column count: 10, or
        ' 11 when a GODOWN column is added.
        Dim HdName(100) As Object
        j = 1
        HdName(j) = "INV DATE"
        j = j + 1
        HdName(j) = "OP BAL"
        j = j + 1
        HdName(j) = "IN QTY"
        j = j + 1
        HdName(j) = "QRO NO"
        j = j + 1
        HdName(j) = "QRO DATE"
        j = j + 1
        HdName(j) = "MRO NO"
        j = j + 1
        HdName(j) = "MRO DATE"
        j = j + 1
        HdName(j) = "INV NO"
        j = j + 1
        HdName(j) = "QTY"
        j = j + 1
        HdName(j) = "CLOSING QTY"
        If Val(cnt1) > 0 Then
            j = j + 1
            HdName(j) = "GODOWN"
        End If
        ' Three rows means a fixed header row plus two more. Writing starts at row 2, so row 1
        ' stays empty.
        myform.MSHFlexGrid1.rows = 3
        myform.MSHFlexGrid1.set_Cols(j)
        For c = 1 To j
            ' Heading HdName(c) goes into column c - 1 because the grid columns start at 0.
            myform.MSHFlexGrid1.set_TextMatrix(0, c - 1, HdName(c).ToString)
        Next
        ' Column 0 holds dates, heading text and the Total label. The quantity columns 1, 2, 8 and
        ' 9 share one alignment, and the document columns 3 to 7 share another.
        myform.MSHFlexGrid1.set_Colwidth(0, 2500) 'invdate
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_Colwidth(1, 1000) 'Opening
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        myform.MSHFlexGrid1.set_Colwidth(2, 1000) 'receipt
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

        myform.MSHFlexGrid1.set_Colwidth(8, 1000) 'outQTY
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        ' Column 10 exists only when a GODOWN heading was added, so it is formatted only in that
        ' case.
        If Val(cnt1) > 0 Then
            myform.MSHFlexGrid1.set_Colwidth(10, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(10, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
        End If
        myform.mshflexgrid1.fixedrows = 1
        With myform
            ' The form is shown before the grid is filled, and the label states the range in
            ' dd/MM/yy form.
            .Show()
            myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
            myform.Text = "EXTRACT OF WAREHOUSE STOCK REGISTER"
            myform.Label3.Text = "EXTRACT OF WAREHOUSE STOCK REGISTER From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
            c = 1
            Dim l As String = "purchaserate"
            ' prodlist keeps the full list, because P_TPROD1 is overwritten with one item on each
            ' pass of the product loop.
            prodlist = P_TPROD1
            ' The three arrays are read with the same idx. P_TPROD2 and P_TPROD3 are therefore
            ' expected to have at least as many entries as P_TPROD1: stritem gives the heading
            ' text and stritem5 gives the unit divisor.
            Dim stritems() As String = Split(P_TPROD1, ",")
            Dim stritem() As String = Split(P_TPROD2, ",")
            Dim stritem5() As String = Split(P_TPROD3, ",")
            Dim rec As Long = 1000

            ' n goes from 0 to 1 here, so v1 is always 1 and the progress display is always opened
            ' before the loop.
            i = i + 1
            n = n + 1
            Dim v1 As Long = n
            Dim someMessage As String = "Extract Register From - " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
            If Val(v1) = 1 Then
                response = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", someMessage)
            End If
            Dim someMessage1 As String = "Gathering Information....."
            ' The first heading is written at row 2, and each later write appends below it.
            RowCnt1 = 2
            ' One pass per product. Each pass builds its own dispatch query, opening balance and
            ' rows, while RowCnt1, the group totals and cnt carry over between passes.
            For idx = 0 To UBound(stritems)
                ' When pmsProcessStatus returns True, the open recordsets, the progress display
                ' and the connection are closed and the sub returns. In that case no Total row is
                ' written for the current group.
                If SK_ModGlobal.pmsProcessStatus(response, "") Then
                    If rs15.State = 1 Then rs15.Close()
                    If rs16.State = 1 Then rs16.Close()
                    If rs9.State = 1 Then rs9.Close()
                    If rs76.State = 1 Then rs76.Close()
                    Call SK_ModGlobal.pmsCloseProcess(response)
                    MyCn.Close()
                    Exit Sub
                End If
                ' The single item is placed straight into each IN (...) list, so it must already
                ' be valid there, for example a quoted product number.
                P_TPROD1 = stritems(idx)

                ' The balance is reset so that one product's running quantity never carries into
                ' the next product.
                qty = 0
                aqty = 0
                gc = ""
                ' With godowns present, both dispatch queries also return godownname and keep only
                ' the godowns listed in G_DWN2.
                If Val(cnt1) > 0 Then

                    ' Sale dispatches are reached through orderin, then orderindetail, then
                    ' quotation (ORDERNO matched to the order number as text), then sale (lrno
                    ' equal to the quotation number), then saledetail for the same product. Rows
                    ' appear only where a sale detail for this product falls between p_Dt1 and
                    ' p_Dt2. Ordered and sold quantities are summed per order, quotation, invoice
                    ' and godown.
                    gc = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv," & _
                "quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate," & _
                "godown.godownname  from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
            " left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on orderindetail.pno1=product.pno1) left join godown on saledetail.godownname=godown.godownname" & _
                "  where saledetail.pno1 in(" & P_TPROD1 & ") and godown.godownname in (" & G_DWN2 & ") and sale.invdate between # " & p_Dt1 & "#" & _
            " and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate " & _
            ",sale.invno,sale.csno,sale.invdate,godown.godownname "

                    ' Pack dispatches follow the same path through pack and packdetail. Their
                    ' outqty is quantity + freequantity + repqty - convqty, so 10 + 2 + 1 - 3
                    ' gives 10.
                    prsale = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv," & _
              "quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.csno,pack.invdate," & _
              "godown.godownname  from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
              " left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product on orderindetail.pno1=product.pno1) left join godown on packdetail.godownname=godown.godownname" & _
              " where packdetail.pno1 in(" & P_TPROD1 & ") and godown.godownname in (" & G_DWN2 & ") and pack.invdate between # " & p_Dt1 & "#" & _
              " and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate " & _
              ",pack.invno,pack.csno,pack.invdate,godown.godownname order by invdate,csno,orddate2,sno2"

                    ' The ORDER BY at the end of the second select sorts the combined result by
                    ' invoice date, csno, order date and order number, which fixes the order of
                    ' the register rows.
                    gc = gc & " union all " & prsale
                Else
                    ' Without godowns, the same pair of queries runs without the godown join, the
                    ' godownname column and the godown filter.
                    gc = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv," & _
                "quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate " & _
                " from ((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
            " left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on orderindetail.pno1=product.pno1" & _
                " where saledetail.pno1 in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "#" & _
            " and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate " & _
            ",sale.invno,sale.csno,sale.invdate "

                    prsale = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv," & _
              "quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.csno,pack.invdate " & _
              " from ((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
              " left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product on orderindetail.pno1=product.pno1" & _
              " where packdetail.pno1 in(" & P_TPROD1 & ") and pack.invdate between # " & p_Dt1 & "#" & _
              " and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate " & _
              ",pack.invno,pack.csno,pack.invdate order by invdate,csno,orddate2,sno2"

                    gc = gc & " union all " & prsale
                End If

                rs15 = Nothing
                rs15 = New ADODB.Recordset
                ' Opened with errors raised, so a malformed product or godown list stops the
                ' report here.
                On Error GoTo 0
                rs15.Open(gc, MyCn, ADODB.CursorTypeEnum.adOpenStatic)
                pno1inc = ""
                ' pno1inc starts as the first dispatch date. With no dispatches it starts as the
                ' range start, and newdate as the range end.
                If rs15.RecordCount > 0 Then
                    pno1inc = Format(CDate(rs15.Fields("invdate").Value), "MM/dd/yy")
                Else
                    pno1inc = Format(cdt1, "MM/dd/yy")
                    newdate = cdt2
                End If

                ActPrdt = pno1inc

                ' When trnsdt is False, a product with no dispatch in the range still gets a
                ' placeholder row. When it is True, such a product produces no rows at all.
                If trnsdt = False Then
                    If rs15.RecordCount = 0 Then
                        irec = cdt1

                        If Val(cnt1) > 0 Then
                            ' The placeholder has the same column names as the dispatch query,
                            ' with zero quantities and cdt1 as invdate, so the row code below
                            ' reads it unchanged. The date is formatted with the invariant culture
                            ' so that the literal always uses slashes.
                            gc = "Select '' as sno2,'' as orddate2,'' as sno,'' as orddate,product.pno1,Product.saleableno,product.pname,0 as ordqty,0 as outqty,'' as  invno,'' as  csno,#" & irec.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "# as  invdate,'' as godownname from product where Product.pno1 in(" & P_TPROD1 & ")"
                        Else
                            gc = "Select '' as sno2,'' as orddate2,'' as sno,'' as orddate,product.pno1,Product.saleableno,product.pname,0 as ordqty,0 as outqty,'' as  invno,'' as  csno,#" & irec.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "# as  invdate from product where Product.pno1 in(" & P_TPROD1 & ")"
                        End If

                        rs15 = Nothing
                        rs15 = New ADODB.Recordset
                        rs15.Open(gc, MyCn, ADODB.CursorTypeEnum.adOpenStatic)

                        ' stktrans marks that the rows come from the placeholder rather than from
                        ' real dispatches.
                        stktrans = True
                    End If
                End If
                On Error Resume Next
                ' These are cleared for each product, so the first dispatch row of every product
                ' always computes a fresh opening balance.
                thisdt = "" : prevdt = "" : rowkey = ""
                prevrowkey = ""
                If rs15.RecordCount > 0 Then
                    Do While Not rs15.EOF

                        ' curdt is the row's date in MM/dd/yy form, used inside the # literals of
                        ' the opening and receipt queries.
                        curdt = Format(CDate(rs15.Fields("invdate").Value), "MM/dd/yy")
                        thisdt = curdt
                        ' The opening balance is rebuilt only on the first row of each new date.
                        ' Later rows with the same date keep the running qty left by the row
                        ' before.
                        If thisdt <> prevdt Then
                            ActPrdt = curdt

                            ' Opening stock has no date condition, so it is counted in full
                            ' whatever the row's date.
                            openingpno1 = "select prodstockopening.PNO1,sum(quantity+quantityfree) as temp from prodstockopening inner join product on prodstockopening.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and prodstockopening.PNO1 IN(" & P_TPROD1 & ") " & _
                                                                    " GROUP BY prodstockopening.PNO1"

                            ' Each movement query counts only documents strictly before the row's
                            ' date and returns PNO1 with temp. Documents on the row's own date are
                            ' left to the receipt window and the dispatch rows.
                            purchasepno1 = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate < # " & curdt & _
                                "#  GROUP BY purchasedetail.PNO1"

                            creditpno1 = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") AND  credit.creditdate < # " & curdt & _
                                "#  and creditdetail.status='F' GROUP BY creditdetail.PNO1"

                            tinpno1 = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") AND  (sdate < # " & curdt & _
                                "#  ) GROUP BY transferindetail.PNO1"

                            ' Stock-reducing documents (hold, sale, sample, transfer out, debit,
                            ' returns to supplier and transfer-in returns, breakage, shortage,
                            ' replace out, pack, processing input) are multiplied by -1. A single
                            ' SUM then yields the net balance.
                            holdpno1 = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                "#   GROUP BY holddetail.PNO1"

                            surpluspno1 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                "#  GROUP BY surplusdetail.PNO1"

                            salepno1 = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") AND sale.invdate < # " & curdt & _
                              "#   GROUP BY saledetail.PNO1"

                            samplepno1 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & curdt & _
                            "#  )GROUP BY sampledetail.PNO1"

                            toutpno1 = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                "#  GROUP BY transferoutdetail.PNO1"

                            debitpno1 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & curdt & _
                             "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"

                            ' Return lines are counted only when creditno matches a purchase or
                            ' transfer-in document found by the inner select. The product group,
                            ' product and date conditions sit inside that inner select, and only
                            ' lines with status 'F' are counted.
                            purreturnpno1 = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & curdt & _
                                "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"

                            tinreturnpno1 = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & curdt & _
                            "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"

                            breakagepno1 = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                   "#   GROUP BY breakagedetail.PNO1"

                            shortagepno1 = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & curdt & _
                                "#  ) GROUP BY shortagedetail.PNO1"

                            replaceinpno1 = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & curdt & _
                                  "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"

                            replaceoutpno1 = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                  "#   GROUP BY replaceoutdetail.PNO1"

                            releasepno1 = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                "#  GROUP BY releasedetail.PNO1"

                            packpno1 = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                          "#   GROUP BY packdetail.PNO1"

                            challanpno1 = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & curdt & _
                                 "#   GROUP BY challandetail.PNO1"

                            ' Sales returns and transfer-out returns add stock back. They are
                            ' linked to their source sale or transfer by creditno and counted only
                            ' with status 'F'.
                            srpno1 = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                "#  ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
                            toreturnpno1 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & curdt & _
                                "#  ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"

                            ' Pack returns are counted only for packs dated before the row's date
                            ' whose convert flag is false.
                            preturnpno1 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE  (invdate < # " & curdt & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"

                            ' Processing output adds to the product's stock and processing input
                            ' reduces it. Both are dated by the processing header's
                            ' dateofprocessing.
                            ProcessingOutpno1 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & curdt & _
                                "#  GROUP BY outPNO1"

                            ProcessingIOinpno1 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & curdt & _
                           "#  GROUP BY inPNO1"

                            ' Combines the 24 movement queries. For example, opening 50, purchases
                            ' 30 and sales 20 give rows of 50, 30 and -20.
                            strsale = openingpno1 & " union all " & purchasepno1 & " Union all " & creditpno1 & " Union all " & tinpno1 & " Union all " & holdpno1 & " Union all " & surpluspno1 & " Union all " & salepno1 & " Union all " & samplepno1 & " Union all " & toutpno1 & " Union all " & debitpno1 & " Union all " & purreturnpno1 & " Union all " & tinreturnpno1 & " Union all " & breakagepno1 & " Union all " & shortagepno1 & " Union all " & replaceinpno1 & " Union all " & replaceoutpno1 & " Union all " & releasepno1 & " Union all " & packpno1 & " Union all " & challanpno1 & " Union all " & srpno1 & " Union all " & toreturnpno1 & " Union all " & preturnpno1 & " Union all " & ProcessingOutpno1 & " Union all " & ProcessingIOinpno1

                            ' Sums the combined rows per product, so the example above yields
                            ' op_qty 60.
                            opsql = "select PNO1,sum(temp) as op_qty from (" & strsale & ") GROUP BY PNO1 "

                            If rs9.State = 1 Then rs9.Close()
                            rs9 = Nothing
                            rs9 = New ADODB.Recordset
                            On Error GoTo 0
                            ' Only one product is in the IN lists, so at most one row comes back.
                            ' Its op_qty becomes the running balance.
                            rs9.Open(opsql, MyCn, ADODB.CursorTypeEnum.adOpenStatic)
                            On Error Resume Next
                            ' qty starts at zero so that a null sum leaves the balance at 0 rather
                            ' than at the previous value.
                            qty = 0
                            If Not IsDBNull(rs9.Fields("op_qty").Value) Then
                                qty = Val(rs9.Fields("op_qty").Value)
                            End If
                        End If

                        prevdt = curdt

                        ' todate is the row's own date, so receipts are counted from ActPrdt up to
                        ' and including this date.
                        todate = Format(CDate(rs15.Fields("invdate").Value), "MM/dd/yy")

                        If rs5.State = 1 Then rs5.Close()
                        ' Receipts are purchase lines plus challan lines net of convqty. Unlike
                        ' the opening queries, they are not filtered by product group.
                        purchasepno1 = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate between # " & ActPrdt & "#" & _
                                   " and # " & todate & "#" & _
                                     "  GROUP BY purchasedetail.PNO1"

                        challanpno1 = "select PNO1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno WHERE challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & ActPrdt & "#" & _
                                            " and # " & todate & "#" & _
                                            "   GROUP BY PNO1"

                        ' Purchases and challans are summed together into one temp per product.
                        challanpno1 = "select PNO1,sum(temp) as temp from (" & purchasepno1 & " union all " & challanpno1 & ") GROUP BY PNO1"

                        rs16 = Nothing
                        rs16 = New ADODB.Recordset
                        On Error GoTo 0
                        ' The receipt query is opened with errors raised. A failing query
                        ' therefore stops the report instead of leaving a stale receipt figure.
                        rs16.Open(challanpno1, MyCn, ADODB.CursorTypeEnum.adOpenStatic)
                        On Error Resume Next

                        GTPROD1 = stritem(idx)
                        If GTPROD1 <> gtochk Then
                            ' A Total row is written for the previous group only if that group had
                            ' more than one data row. It shows the summed IN QTY in column 2 and
                            ' QTY in column 8, in bold.
                            If cnt > 1 Then
                                .MSHFlexGrid1.row = RowCnt1
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, "Total")
                                .MSHFlexGrid1.row = RowCnt1
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellFontBold = True
                                If chkval = True Then
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, Format(Val(inQty), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, Val(inQty))
                                End If

                                .MSHFlexGrid1.row = RowCnt1
                                .MSHFlexGrid1.col = 8
                                .MSHFlexGrid1.cellFontBold = True
                                If chkval = True Then
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, Format(Val(outQty), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, Val(outQty))
                                End If

                                ' Appending works like this: the row just written stays, RowCnt1
                                ' moves to the old row count, and one more row is added for the
                                ' next write.
                                RowCnt1 = .MSHFlexGrid1.rows
                                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            End If

                            ' The group totals, the data-row count and the per-group date fields
                            ' are cleared before the heading row for the new group.
                            inQty = 0
                            outQty = 0
                            cnt = 0
                            Stockdt = ""
                            fstdt = ""
                            qrcd = ""
                            qrcdt = ""
                            c = 0
                            .MSHFlexGrid1.row = RowCnt1
                            .MSHFlexGrid1.col = c
                            ' Only column 0 of the heading row is coloured, because the cell
                            ' properties act on the cell chosen by row and col. The heading text
                            ' is the P_TPROD2 entry with its quotes removed.
                            .MSHFlexGrid1.cellBackcolor = System.Drawing.Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Replace(stritem(idx), "'", ""))

                            RowCnt1 = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            ' firstrow records the first data row under this heading. It is used
                            ' to decide whether an opening row dated cdt1 is needed.
                            firstrow = Val(RowCnt1)
                        End If

                        ' gtochk is updated on every row, so a heading is written only when the
                        ' heading text differs from the previous row's.
                        gtochk = stritem(idx)
                        c = 0
                        ' An opening row dated cdt1 is inserted when the group's first dispatch
                        ' falls after the range start. firstrow is set only with a heading, so a
                        ' later product under the same heading gets no opening row of its own.
                        If RowCnt1 = Val(firstrow) And Format(cdt1, "dd/MM/yy") <> Format(rs15.Fields("invdate").Value, "dd/MM/yy") Then
                            If chkval = True Then
                                If Val(stritem5(idx)) > 0 Then
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, Format(cdt1, "dd/MM/yy"))
                                    ' In display units the quantity is divided by the P_TPROD3
                                    ' entry. For example, qty 240 with divisor 12 shows 20.000. A
                                    ' divisor of zero or less shows 0.000 instead.
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 1, Format(qty / Val(stritem5(idx)), "########0.000"))
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 3, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 5, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 7, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 9, Format(qty / Val(stritem5(idx)), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, Format(cdt1, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 1, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 3, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 5, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 7, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 9, "0.000")
                                End If
                            Else
                                ' Without chkval, the raw base-unit balance appears as both
                                ' opening and closing, with "-" in the document columns.
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, Format(cdt1, "dd/MM/yy"))
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 1, qty)
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, 0)
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 3, "-")
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 4, "-")
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 5, "-")
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 6, "-")
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 7, "-")
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, 0)
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 9, qty)
                            End If

                            ' The opening row takes up its own grid row, so the dispatch row that
                            ' follows is written below it.
                            RowCnt1 = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            ' When the rows come from the placeholder, the dispatch row is skipped
                            ' and execution goes straight to the closing-row check, with aqty set
                            ' to the opening balance.
                            If stktrans Then
                                aqty = qty
                                uom = Val(stritem5(idx))
                                frstindate = Nothing
                                GoTo loopcntr4
                            End If
                        End If

                        ' frstindate keeps this row's date, so that after the last row the
                        ' closing-row check can compare it with cdt2.
                        frstindate = CDate(rs15.Fields("invdate").Value)
                        If Not IsDBNull(rs15.Fields("invdate").Value) Then
                            Stockdt = Format(CDate(rs15.Fields("invdate").Value), "dd/MM/yy")
                            ' Column 0 shows the dispatch date in dd/MM/yy form; it is also the
                            ' date part of the receipt key below.
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Format(CDate(rs15.Fields("invdate").Value), "dd/MM/yy"))
                            fstdt = Format(CDate(rs15.Fields("invdate").Value), "dd/MM/yy")
                            newdate = CDate(rs15.Fields("invdate").Value)
                        Else
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "")
                            newdate = Nothing
                        End If

                        c = c + 1
                        ' OP BAL is the balance before this row's receipts and dispatch, converted
                        ' to display units when chkval is True.
                        If chkval = True Then
                            If Val(stritem5(idx)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Format(qty / Val(stritem5(idx)), "########0.000"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, qty)
                        End If
                        c = c + 1

                        ' The key joins the date text in column 0 with the receipt total, for
                        ' example "05/01/24" and "20" give "05/01/2420".
                        rowkey = .MSHFlexGrid1.get_TextMatrix(RowCnt1, 0).ToString & rs16.Fields("temp").Value.ToString
                        ' Receipts are written and added when the key differs from the previous
                        ' row's key or the total is zero. A second row with the same date and the
                        ' same non-zero total leaves IN QTY empty and qty unchanged.
                        If rowkey <> prevrowkey Or Val(rs16.Fields("temp").Value.ToString) = 0 Then
                            If rs16.State = 1 Then
                                If rs16.RecordCount > 0 Then
                                    If Not IsDBNull(rs16.Fields("temp").Value) Then
                                        ' The receipt is added to the running balance in base
                                        ' units. The group's IN QTY total grows in display units
                                        ' when chkval is True.
                                        qty = qty + Val(rs16.Fields("temp").Value.ToString)
                                        If chkval = True Then
                                            If Val(stritem5(idx)) > 0 Then
                                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Format(Val(rs16.Fields("temp").Value / Val(stritem5(idx))), "########0.000"))
                                                inQty = Val(inQty) + Val(rs16.Fields("temp").Value / Val(stritem5(idx)))
                                            Else
                                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "0.000")
                                            End If
                                        Else
                                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Val(rs16.Fields("temp").Value.ToString))
                                            inQty = Val(inQty) + Val(rs16.Fields("temp").Value.ToString)
                                        End If
                                    Else
                                        If chkval = True Then
                                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "0.000")
                                        Else
                                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, 0)
                                        End If
                                    End If
                                Else
                                    If chkval = True Then
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "0.000")
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, 0)
                                    End If
                                End If
                            Else
                                If chkval = True Then
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "0.000")
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, 0)
                                End If
                            End If
                        End If
                        prevrowkey = .MSHFlexGrid1.get_TextMatrix(RowCnt1, 0).ToString & rs16.Fields("temp").Value.ToString

                        c = c + 1
                        ' Column 3 shows the quotation number and column 4 its date, or "-" when
                        ' that date is null.
                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, rs15.Fields("qinv").Value)
                        c = c + 1

                        If Not IsDBNull(rs15.Fields("qdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Format(CDate(rs15.Fields("qdate").Value), "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "-")
                        End If
                        c = c + 1
                        ' Column 5 shows orderin.refno, which the query returns as sno, and column
                        ' 6 shows orderin.validdate returned as orddate.
                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, rs15.Fields("sno").Value)
                        c = c + 1

                        If Not IsDBNull(rs15.Fields("orddate").Value) Then
                            qrcd = Format(CDate(rs15.Fields("orddate").Value), "dd/MM/yy")
                        End If
                        If Not IsDBNull(rs15.Fields("orddate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Format(CDate(rs15.Fields("orddate").Value), "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "-")
                        End If

                        If Not IsDBNull(rs15.Fields("orddate").Value) Then
                            qrcdt = Format(CDate(rs15.Fields("orddate").Value), "dd/MM/yy")
                        End If

                        If Not IsDBNull(rs15.Fields("orddate").Value) Then
                            qrdate = Format(rs15.Fields("orddate").Value, "dd/MM/yy")
                        End If

                        c = c + 1
                        ' Column 7 shows the sale or pack invoice number of the dispatch.
                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, rs15.Fields("invno").Value)
                        c = c + 1

                        ' QTY is the summed dispatch quantity for this row, added to the group's
                        ' out total in the same units as IN QTY.
                        If chkval = True Then
                            If Val(stritem5(idx)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Format(rs15.Fields("outqty").Value / Val(stritem5(idx)), "########0.000"))
                                outQty = Val(outQty) + Val(rs15.Fields("outqty").Value / Val(stritem5(idx)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Val(rs15.Fields("outqty").Value.ToString))
                            outQty = Val(outQty) + Val(rs15.Fields("outqty").Value.ToString)
                        End If

                        c = c + 1

                        ' The closing balance is the balance after receipts minus the dispatch.
                        ' For example, 100 opening plus 20 received minus 30 dispatched gives 90.
                        aqty = qty - Val(rs15.Fields("outqty").Value.ToString)

                        If chkval = True Then
                            If Val(stritem5(idx)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, Format(aqty / Val(stritem5(idx)), "########0.000"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, aqty)
                        End If

                        ' The godown name fills column 10 only when that column exists.
                        If Val(cnt1) > 0 Then
                            If Not IsDBNull(rs15.Fields("godownname").Value.ToString) Then
                                c = c + 1
                                .MSHFlexGrid1.set_TextMatrix(RowCnt1, c, rs15.Fields("godownname").Value.ToString)
                            End If
                        End If

                        ' The closing balance becomes the running balance for the next row, and
                        ' uom keeps the divisor for the closing row written after the last record.
                        qty = aqty
                        uom = Val(stritem5(idx))
                        ' After a dispatch, the receipt window moves to start the day after this
                        ' row's date. A row on a new date resets it to that date at the top of the
                        ' loop.
                        pno1inc = Format(CDate(rs15.Fields("invdate").Value).AddDays(1), "MM/dd/yy")
                        ActPrdt = pno1inc
                        If rs5.State = 1 Then rs5.Close()
                        If rs16.State = 1 Then rs16.Close()

                        ' cnt counts data rows in the current heading group. A group with one data
                        ' row or fewer gets no Total row.
                        cnt = cnt + 1
                        RowCnt1 = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

' The placeholder path jumps here, so it shares the advance to the next record and the closing-row
' check with ordinary rows.
loopcntr4:
                        rs15.MoveNext()
                        If rs15.EOF = True Then
                            ' Once the records are used up, a closing row dated cdt2 is added if
                            ' the last dispatch date is not the range end. It shows the final
                            ' balance as both OP BAL and CLOSING QTY.
                            If Format(cdt2, "dd/MM/yy") <> Format(frstindate, "dd/MM/yy") Then
                                If chkval = True Then
                                    If Val(uom) > 0 Then
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, Format(cdt2, "dd/MM/yy"))
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 1, Format(aqty / Val(uom), "########0.000"))
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 3, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 4, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 5, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 6, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 7, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 9, Format(aqty / Val(uom), "########0.000"))
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, Format(cdt2, "dd/MM/yy"))
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 1, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 3, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 4, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 5, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 6, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 7, "-")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(RowCnt1, 9, "0.000")
                                    End If
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, Format(cdt2, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 1, aqty)
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, 0)
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 3, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 5, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 7, "-")
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, 0)
                                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 9, aqty)
                                End If

                                ' The placeholder flag is cleared once the closing row is written,
                                ' so the next product starts as an ordinary one.
                                stktrans = False
                                RowCnt1 = .MSHFlexGrid1.rows
                                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            End If
                        End If
                    Loop
                End If

                ' The opening-balance recordset is closed after each product, so the next
                ' product's first date opens it afresh.
                If rs9.State = 1 Then rs9.Close()
            Next

            ' The last group's Total row is written here, because no later heading change triggers
            ' it inside the loop.
            If cnt > 1 Then
                .MSHFlexGrid1.row = RowCnt1
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(RowCnt1, 0, "Total")
                .MSHFlexGrid1.row = RowCnt1
                .MSHFlexGrid1.col = 2
                .MSHFlexGrid1.cellFontBold = True
                If chkval = True Then
                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, Format(Val(inQty), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 2, Val(inQty))
                End If

                .MSHFlexGrid1.row = RowCnt1
                .MSHFlexGrid1.col = 8
                .MSHFlexGrid1.cellFontBold = True
                If chkval = True Then
                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, Format(Val(outQty), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(RowCnt1, 8, Val(outQty))
                End If

                RowCnt1 = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            End If

            ' The last append always leaves one empty row at the bottom, and this removes it.
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows - 1

            ' Each recordset in this list is closed if still open and then released.
            If Not IsNothing(rs37) Then
                If rs37.State = 1 Then rs37.Close()
                rs37 = Nothing
            End If
            If Not IsNothing(rs20) Then
                If rs20.State = 1 Then rs20.Close()
                rs20 = Nothing
            End If
            If Not IsNothing(rs19) Then
                If rs19.State = 1 Then rs19.Close()
                rs19 = Nothing
            End If
            If Not IsNothing(rs18) Then
                If rs18.State = 1 Then rs18.Close()
                rs18 = Nothing
            End If
            If Not IsNothing(rs17) Then
                If rs17.State = 1 Then rs17.Close()
                rs17 = Nothing
            End If
            If Not IsNothing(rs16) Then
                If rs16.State = 1 Then rs16.Close()
                rs16 = Nothing
            End If
            If Not IsNothing(rssale) Then
                If rssale.State = 1 Then rssale.Close()
                rssale = Nothing
            End If
            If Not IsNothing(rs21) Then
                If rs21.State = 1 Then rs21.Close()
                rs21 = Nothing
            End If
            If Not IsNothing(rs22) Then
                If rs22.State = 1 Then rs22.Close()
                rs22 = Nothing
            End If
            If Not IsNothing(rs23) Then
                If rs23.State = 1 Then rs23.Close()
                rs23 = Nothing
            End If
            If Not IsNothing(rs24) Then
                If rs24.State = 1 Then rs24.Close()
                rs24 = Nothing
            End If
            If Not IsNothing(rs25) Then
                If rs25.State = 1 Then rs25.Close()
                rs25 = Nothing
            End If
            If Not IsNothing(rs27) Then
                If rs27.State = 1 Then rs27.Close()
                rs27 = Nothing
            End If
            If Not IsNothing(rs26) Then
                If rs26.State = 1 Then rs26.Close()
                rs26 = Nothing
            End If
            If Not IsNothing(rs36) Then
                If rs36.State = 1 Then rs36.Close()
                rs36 = Nothing
            End If
            If Not IsNothing(rs35) Then
                If rs35.State = 1 Then rs35.Close()
                rs35 = Nothing
            End If
            If Not IsNothing(rs28) Then
                If rs28.State = 1 Then rs28.Close()
                rs28 = Nothing
            End If
            If Not IsNothing(rs34) Then
                If rs34.State = 1 Then rs34.Close()
                rs34 = Nothing
            End If
            If Not IsNothing(rs33) Then
                If rs33.State = 1 Then rs33.Close()
                rs33 = Nothing
            End If
            If Not IsNothing(rs32) Then
                If rs32.State = 1 Then rs32.Close()
                rs32 = Nothing
            End If
            If Not IsNothing(rs31) Then
                If rs31.State = 1 Then rs31.Close()
                rs31 = Nothing
            End If
            If Not IsNothing(rs30) Then
                If rs30.State = 1 Then rs30.Close()
                rs30 = Nothing
            End If
            If Not IsNothing(rs29) Then
                If rs29.State = 1 Then rs29.Close()
                rs29 = Nothing
            End If
        End With
        ' The dispatch recordset is released after the With block, once the grid no longer needs
        ' it.
        If Not IsNothing(rs15) Then
            If rs15.State = 1 Then rs15.Close()
            rs15 = Nothing
        End If
        ' One empty row is added back below the last register row before the progress display is
        ' closed.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        Call SK_ModGlobal.pmsCloseProcess(response)

        ' The connection is closed once every recordset that used it has been closed or released.
        MyCn.Close()

        rs15 = Nothing
        rssale = Nothing
        rs9 = Nothing
        rs16 = Nothing
        rs17 = Nothing
        rs18 = Nothing
        rs19 = Nothing
        rs20 = Nothing
        rs21 = Nothing
        rs22 = Nothing
        rs23 = Nothing
        rs24 = Nothing
        rs25 = Nothing
        rs26 = Nothing
        rs27 = Nothing
        rs28 = Nothing
        rs29 = Nothing
        rs30 = Nothing
        rs31 = Nothing
        rs32 = Nothing
        rs33 = Nothing
        rs34 = Nothing
        rs35 = Nothing
        rs36 = Nothing
        rs37 = Nothing
        ' Forces a garbage collection, so the ADODB wrappers released above can be reclaimed
        ' before the sub returns.
        System.GC.Collect()
    End Sub


End Class
