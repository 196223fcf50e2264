Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with a product-by-day stock grid. Column 0 holds the product name,
    ''' and each following column is one calendar day from cdt1 to cdt2. Each day cell shows the
    ''' running balance at the end of that day. The starting balance is opening stock plus every
    ''' movement dated before p_Dt1, and each day then adds that day's net movement. When chkval is
    ''' True, cells are divided by the product's noofcase and shown to three decimals. A yellow
    ''' TOTAL row sums each day column.
    ''' </summary>
    Public Sub MR_ProductWiseStock(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal P_TPROD3 As String, ByVal chkval As Boolean, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' With On Error Resume Next, any runtime error is skipped and execution carries on with
        ' the next statement. A failed Open, a malformed SQL string or a Null field therefore
        ' shows up only as missing or zero values in the grid, never as an exception to the
        ' caller.
        On Error Resume Next
        Dim pmserror As New clsPmsErrorLog
        ' This one connection serves every recordset in the method. Each early exit below closes
        ' it before returning.
        Dim condb As New ADODB.Connection
        condb.Open(constring)
        Dim rowcount As Object
        rowcount = 0
        Dim number, icount, K, Val1, W As Integer
        Dim recpos As Long
        Dim PrnText, MyProcess As String
        Dim query, ProductQuery, OpeningQuery, s1, s2, str2 As String
        Dim CostQuery2, CostQuery3, CostQuery4, CostQuery5, CostQuery6, CostQuery7, CostQuery8, CostQuery9, CostQuery10, CostQuery11, CostQuery12 As String
        Dim CostQuery13, CostQuery14, CostQuery15, CostQuery16, CostQuery17, CostQuery18, CostQuery19, CostQuery20, CostQuery21, CostQuery22, CostQuery29, CostQuery30 As String
        Dim Msg(), Msg1() As String
        Dim RecCount1 As Object
        ' These filter fragments are declared As Object. One that is never assigned is Nothing,
        ' and the & operator joins Nothing as an empty string, so it adds no condition to the
        ' query it is spliced into.
        Dim RdGodown, FromGodown, itc, INSIDE, BRK, frmDT, toDT, Fromitc, KINStr As Object
        Dim DbnGodown, PurRetGodown, TinRetGodown, BrkGodown, ShortGodown, RepInGodown, RepOutGodown As Object
        Dim CostQuery23, CostQuery24, CostQuery25, CostQuery26, CostQuery27, CostQuery28, CostQuery31, CostQuery32 As Object
        Dim CostQuery42In, CostQuery42Out, CostQuery42Inq, CostQuery42Outq, CostQuery42, CostQuery1 As Object
        Dim PQUERY, strsum As Object
        Dim IncRow, SumRow, FirstCol, LastCol, Cyear, colRow, ColCount, ColNo As Object
        Dim NoOfCase, Total4, Found, Val2 As Object
        Dim rsMine As New ADODB.Recordset
        Dim rsMine1 As New ADODB.Recordset
        Dim rsMine2 As New ADODB.Recordset
        Dim rsMine3 As New ADODB.Recordset
        Dim rsMine4 As New ADODB.Recordset
        Dim rstemp As New ADODB.Recordset
        Dim rstemp1 As New ADODB.Recordset
        Dim rsCurrent As New ADODB.Recordset
        Dim rsRemoved As New ADODB.Recordset
        Dim rsStock As New ADODB.Recordset
        Dim rscostingsite As New ADODB.Recordset
        Dim rsTemptmptrans As New ADODB.Recordset
        Dim rstempfromto As New ADODB.Recordset
        Dim rstempfromtoconv As New ADODB.Recordset
        Dim rscreditsite As New ADODB.Recordset
        Dim rscheck As New ADODB.Recordset
        Dim rspacksite As New ADODB.Recordset
        Dim rstempot As New ADODB.Recordset
        Dim rstempin As New ADODB.Recordset
        Dim rsrepcrn As New ADODB.Recordset
        Dim rsrepcrn2 As New ADODB.Recordset
        Dim rsrepdbn As New ADODB.Recordset
        Dim rsrepdbn2 As New ADODB.Recordset
        Dim rspurchase As New ADODB.Recordset
        Dim rschange As New ADODB.Recordset
        Dim rsGodown As New ADODB.Recordset
        Dim rsGodownTotal As New ADODB.Recordset
        Dim rsSumdet As New ADODB.Recordset
        ' KStr holds the header text for each grid column. Index 0 is the product column, and the
        ' array grows with ReDim Preserve as day columns are added.
        Dim KStr(2) As String

        ' The recordset is recreated before opening. A static cursor is used so that RecordCount
        ' reports the real number of rows rather than -1.
        rsGodownTotal = Nothing
        rsGodownTotal = New ADODB.Recordset
        rsGodownTotal.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", condb, ADODB.CursorTypeEnum.adOpenStatic)
        ' RecCount1 ends up as the number of Godown rows. Here it only decides whether the godown
        ' conditions are added to the queries.
        If rsGodownTotal.RecordCount > 0 Then
            RecCount1 = 0
            RecCount1 = rsGodownTotal.RecordCount
        Else
            RecCount1 = 0
        End If
        ' State 1 is the ADO open state, so only an open recordset is closed.
        If rsGodownTotal.State = 1 Then rsGodownTotal.Close()

        ' When at least one godown exists, every movement query gets an extra AND clause that
        ' limits its detail table to the godowns in G_DWN2. G_DWN2 is pasted verbatim inside
        ' IN(...), so it must already be a comma-separated list in SQL literal form. When the
        ' Godown table is empty, all godowns are counted.
        If Val(RecCount1) > 0 Then
            FromGodown = " And prodstockopening.godownname in (" & G_DWN2 & ")"
            RdGodown = " and purchasedetail.godownname In (" & G_DWN2 & ") "
            itc = " And creditdetail.godownname In (" & G_DWN2 & ") "
            INSIDE = " and transferindetail.godownname in (" & G_DWN2 & ") "
            BRK = " and holddetail.godownname in (" & G_DWN2 & ") "
            frmDT = " and surplusdetail.godownname in (" & G_DWN2 & ") "
            toDT = " and saledetail.godownname in (" & G_DWN2 & ") "
            Fromitc = " and transferoutdetail.godownname in (" & G_DWN2 & ") "
            DbnGodown = " and debitdetail.godownname in (" & G_DWN2 & ") "
            PurRetGodown = " and purreturndetail.godownname in (" & G_DWN2 & ") "
            TinRetGodown = " and tinreturndetail.godownname in (" & G_DWN2 & ") "
            BrkGodown = " and breakagedetail.godownname in (" & G_DWN2 & ") "
            ShortGodown = " and shortagedetail.godownname in (" & G_DWN2 & ") "
            RepInGodown = " and replaceindetail.godownname in (" & G_DWN2 & ") "
            RepOutGodown = " and replaceoutdetail.godownname in (" & G_DWN2 & ") "
            CostQuery23 = " and releasedetail.godownname in (" & G_DWN2 & ") "
            CostQuery24 = " and packdetail.godownname in (" & G_DWN2 & ") "
            CostQuery25 = " and challandetail.godownname in (" & G_DWN2 & ") "
            CostQuery26 = " and salesreturndetaiL.godownname in (" & G_DWN2 & ") "
            CostQuery27 = " and toutreturndetail.godownname in (" & G_DWN2 & ") "
            CostQuery28 = " and packreturndetail.godownname in (" & G_DWN2 & ") "
            CostQuery31 = " and processingoutdetail.godownname in (" & G_DWN2 & ") "
            CostQuery32 = " and processingINdetail.godownname in (" & G_DWN2 & ") "

            ' Stock transfers use the same list against the destination column ToGno for inflow
            ' and the source column FromGno for outflow. A transfer of q units between two listed
            ' godowns yields +q and -q, which net to zero for that product.
            CostQuery42In = " and stocktransfer.ToGno in (" & G_DWN2 & ") "
            CostQuery42Out = " and stocktransfer.FromGno in (" & G_DWN2 & ") "

        Else
            ' With empty fragments, each movement query keeps only its product-group, product and
            ' date conditions.
            FromGodown = ""
            RdGodown = ""
            itc = ""
            INSIDE = ""
            BRK = ""
            frmDT = ""
            toDT = ""
            KINStr = ""
            Fromitc = ""
            DbnGodown = ""
            PurRetGodown = ""
            TinRetGodown = ""
            BrkGodown = ""
            ShortGodown = ""
            RepInGodown = ""
            RepOutGodown = ""
            CostQuery23 = ""
            CostQuery24 = ""
            CostQuery25 = ""
            CostQuery26 = ""
            CostQuery27 = ""
            CostQuery28 = ""
            CostQuery31 = ""
            CostQuery32 = ""

            CostQuery42In = ""
            CostQuery42Out = ""
        End If

        ' K tracks the last used column index. It is 0 for the product column and becomes 1 at the
        ' first day column.
        K = 0
        KStr(K) = "PRODUCT"

        ' This step only decides which products get a row. With trans = 0, every product in the
        ' given group and product lists is taken straight from Product. Otherwise a product
        ' qualifies only if at least one movement for it is dated from p_Dt1 to p_Dt2.
        If trans = 0 Then
            CostQuery1 = "Select distinct product.pname,Product.pno1,Product.noofcase from Product where Product.groupname In(" & G_TPROD2 & ") And Product.PNO1 In(" & P_TPROD1 & ") order by product.pname"
        Else

            ' Each movement query returns PNO1 and a summed quantity named temp. Inflows stay
            ' positive and outflows are multiplied by -1, so adding temp across all queries gives
            ' the net movement. Dates sit between # delimiters, the Access/Jet date literal form,
            ' and BETWEEN includes both end dates.
            CostQuery2 = "Select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) As temp from (purchasedetail inner join purchase On purchasedetail.sno = purchase.sno)inner join product On purchasedetail.PNO1=Product.pno1 WHERE Product.groupname In(" & G_TPROD2 & ") And purchasedetail.PNO1 In(" & P_TPROD1 & ") " & RdGodown & " And  purchase.sdate between # " & p_Dt1 & "# And # " & p_Dt2 & "#  GROUP BY purchasedetail.PNO1"
            ' Credit rows count only when creditdetail.status is 'F'. The same status condition
            ' appears on debit, replace-in and every return detail table.
            CostQuery3 = "Select  creditdetail.PNO1,sum(quantity+quantityfree) As temp from (creditdetail inner join credit On creditdetail.creditno = credit.creditno)inner join product On creditdetail.PNO1=Product.pno1 WHERE Product.groupname In(" & G_TPROD2 & ") And creditdetail.PNO1 In(" & P_TPROD1 & ") " & itc & " And  credit.creditdate between # " & p_Dt1 & "# And # " & p_Dt2 & "#  And creditdetail.status='F' GROUP BY creditdetail.PNO1"
            CostQuery4 = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") " & INSIDE & " AND  (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY transferindetail.PNO1"
            ' These are negative: hold, sale, sample, transfer-out, debit, purchase return,
            ' transfer-in return, breakage, shortage, replace-out, pack and processing input.
            ' Purchase, credit, transfer-in, surplus, replace-in, release, challan, the
            ' sale/transfer-out/pack returns and processing output add stock.
            CostQuery5 = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") " & BRK & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY holddetail.PNO1"
            CostQuery6 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & frmDT & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY surplusdetail.PNO1"
            ' Sale, sample and transfer-out quantities include repqty along with quantity and
            ' freequantity. Purchase and transfer-in include qtyrepl the same way.
            CostQuery7 = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") " & toDT & " AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY saledetail.PNO1"
            CostQuery8 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") " & KINStr & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )GROUP BY sampledetail.PNO1"
            CostQuery9 = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & Fromitc & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY transferoutdetail.PNO1"
            CostQuery10 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") " & DbnGodown & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"
            ' This return query and those for transfer-in, sale and transfer-out take return rows
            ' whose creditno matches a parent document dated in range. A return is therefore dated
            ' by the document it refers to.
            CostQuery11 = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & PurRetGodown & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
            CostQuery12 = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & TinRetGodown & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"
            CostQuery13 = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & BrkGodown & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY breakagedetail.PNO1"
            CostQuery14 = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & ShortGodown & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY shortagedetail.PNO1"
            CostQuery15 = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & RepInGodown & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"
            CostQuery16 = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & RepOutGodown & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY replaceoutdetail.PNO1"
            CostQuery17 = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery23 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY releasedetail.PNO1"
            ' Pack subtracts convqty before negation. For quantity 10, freequantity 2, repqty 0
            ' and convqty 4, the pack removes 8 units.
            CostQuery18 = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery24 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY packdetail.PNO1"
            ' Challan adds qtybilled plus qtyfree less convqty. For example, 20 billed, 2 free and
            ' 5 converted adds 17 units.
            CostQuery19 = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery25 & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY challandetail.PNO1"
            CostQuery20 = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & CostQuery26 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
            CostQuery21 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery27 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"
            ' Pack returns count only when the parent pack row has convert = false and is dated in
            ' range.
            CostQuery22 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE  (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery28 & " AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"
            ' Processing output adds outpno1qty to the product named in OUTPNO1. The next query
            ' removes INpno1qty from INPNO1. The date condition is on PROCESSING, so detail rows
            ' without a matching PROCESSING row drop out despite the LEFT join.
            CostQuery29 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & CostQuery31 & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY outPNO1"
            CostQuery30 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & CostQuery32 & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY inPNO1"

            ' Transfer queries have no Product join, so only the P_TPROD1 list limits them, not
            ' the product group. No columns from stock are selected.
            CostQuery42Inq = " SELECT StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2" & " FROM StockTransfer " & " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & CostQuery42In & " and StockTransfer.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by StockTransfer.pno1 "
            CostQuery42Outq = " SELECT StockTransfer.pno1,Sum(StockTransfer.quantity)*(-1) AS temp2" & " FROM StockTransfer" & " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & CostQuery42Out & " and StockTransfer.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by StockTransfer.pno1 "
            ' The inner sums are named temp2 so the outer query can total them per product as
            ' temp. This matches the column name used by the other movement queries.
            CostQuery42 = "SELECT pno1,sum(temp2) AS temp from(" & CostQuery42Inq & " union all " & CostQuery42Outq & ") group by pno1"

            query = CostQuery2 & " Union all " & CostQuery3 & " Union all " & CostQuery4 & " Union all " & CostQuery5 & " Union all " & CostQuery6 & " Union all " & CostQuery7 & " Union all " & CostQuery8 & " Union all " & CostQuery9 & " Union all " & CostQuery10 & " Union all " & CostQuery11 & " Union all " & CostQuery12 & " Union all " & CostQuery13 & " Union all " & CostQuery14 & " Union all " & CostQuery15 & " Union all " & CostQuery16 & " Union all " & CostQuery17 & " Union all " & CostQuery18 & " Union all " & CostQuery19 & " Union all " & CostQuery20 & " Union all " & CostQuery21 & " Union all " & CostQuery22 & " Union all " & CostQuery29 & " Union all " & CostQuery30 & " Union all " & CostQuery42
            ' CostQuery1 unions the same movement queries, wrapping pairs in derived tables. Only
            ' its PNO1 column is read below.
            CostQuery1 = "select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (select * from (" & CostQuery2 & vbCr & " UNION ALL " & vbCr & CostQuery3 & ")" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery4 & vbCr & " UNION ALL " & vbCr & CostQuery5 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery6 & vbCr & " UNION ALL " & vbCr & CostQuery7 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery8 & vbCr & " UNION ALL " & vbCr & CostQuery9 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery10 & vbCr & " UNION ALL " & vbCr & CostQuery11 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery12 & vbCr & " UNION ALL " & vbCr & CostQuery13 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery14 & vbCr & " UNION ALL " & vbCr & CostQuery15 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery16 & vbCr & " UNION ALL " & vbCr & CostQuery17 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery18 & vbCr & " UNION ALL " & vbCr & CostQuery19 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery20 & vbCr & " UNION ALL " & vbCr & CostQuery21 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery22 & vbCr & " UNION ALL " & vbCr & CostQuery29 & "))" & vbCr & " UNION ALL " & vbCr & "select * from (" & CostQuery30 & vbCr & " UNION ALL " & vbCr & CostQuery42 & ")"

        End If

        'Read Selected Product

        PQUERY = ""
        ' DISTINCT leaves one PNO1 per product, however many movement types touch it. In the trans
        ' = 0 case, this column is Product.pno1.
        strsum = "select distinct PNO1 from (" & CostQuery1 & ")"
        rsSumdet = Nothing
        rsSumdet = New ADODB.Recordset
        rsSumdet.Open(strsum, condb, ADODB.CursorTypeEnum.adOpenStatic)
        ' If this returns no rows, RecCount1 still holds the godown count from above. The loop
        ' then ends at once on EOF, so PQUERY stays empty.
        If rsSumdet.RecordCount > 0 Then
            RecCount1 = 0
            RecCount1 = rsSumdet.RecordCount
        End If
        If Val(RecCount1) > 0 Then
            ' Builds a comma-separated list; products 4, 9 and 12 give "4,9,12". The values are
            ' not quoted when spliced into IN(...) below.
            Do While Not rsSumdet.EOF
                If PQUERY = "" Then
                    PQUERY = CStr(rsSumdet.Fields("pno1").Value)
                Else
                    PQUERY = PQUERY & "," & CStr(rsSumdet.Fields("pno1").Value)
                End If
                rsSumdet.MoveNext()
            Loop
        End If
        If PQUERY <> "" Then
            ' Products are re-read by pname, so this recordset's order is the row order of the
            ' report.
            ProductQuery = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.pno1 IN(" & PQUERY & ") order by Product.pname"
            rsMine4 = Nothing
            rsMine4 = New ADODB.Recordset
            rsMine4.Open(ProductQuery, condb, ADODB.CursorTypeEnum.adOpenStatic)
            If rsMine4.RecordCount > 0 Then
            Else

                ' No progress display has been opened yet, so closing the connection is the only
                ' cleanup before leaving.
                MsgBox("No Transaction Found!, Exiting")
                condb.Close()
                Exit Sub
            End If
        Else

            ' Reached when no product qualified in the step above.
            MsgBox("No Transaction Found!, Exiting")
            condb.Close()
            Exit Sub

        End If

        IncRow = 0
        SumRow = 1
        FirstCol = K + 1
        LastCol = FirstCol
        Dim COLAMT() As Double
        Dim FIRST As Date
        Dim Last As Date

        ' Day columns cover cdt1 to cdt2 inclusive, while every query uses the p_Dt1 and p_Dt2
        ' strings. A dated movement reaches the grid only if its day also exists as a column
        ' header.
        FIRST = cdt1
        Last = cdt2
        ' Cyear is 1, the first day column. Both per-product loops below start at this column.
        Cyear = K + 1

        colRow = 0

        ' A three-day range runs three times: K becomes 1, 2 and 3, and the grid grows to 2, 3 and
        ' 4 columns. If cdt1 is after cdt2, the loop never runs, ColCount stays 0 and the per-day
        ' loops below do nothing.
        Do While (FIRST <= Last)

            K = K + 1
            colRow = colRow + 1
            SumRow = SumRow + 1
            ' SumRow is kept at K + 1, so the column count always includes the product column plus
            ' every day added so far.
            myform.MSHFlexGrid1.set_Cols(SumRow)
            ' KStr grows to index SumRow, one past the current column. Preserve keeps the headers
            ' already stored.
            ReDim Preserve KStr(SumRow)
            ' This "dd MMM yy" header text is later parsed back with CDate to match movement
            ' dates. Any change to this format must stay parseable by CDate.
            KStr(K) = Format(FIRST, "dd MMM yy")

            myform.MSHFlexGrid1.set_Colwidth(K, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(K, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(K, 7)
            FIRST = FIRST.AddDays(1)
        Loop
        ' ColCount is the index of the last day column. The per-product loops run ColNo from Cyear
        ' to ColCount.
        ColCount = K

        LastCol = LastCol - 1

        ' COLAMT holds one column total per grid column index, from 0 to K. Index 0, the product
        ' column, is never added to.
        ReDim COLAMT(K)
        ' Two rows give header row 0 and the first product row 1. Later rows are added one at a
        ' time as products are written.
        myform.MSHFlexGrid1.rows = 2
        ' K is re-read from the grid and now equals the column count (days + 1), so the header
        ' loop covers every column.
        K = myform.MSHFlexGrid1.get_Cols()
        For W = 0 To K - 1

            myform.MSHFlexGrid1.set_TextMatrix(0, W, KStr(W).ToString)
            ' In FlexGrid, alignment 7 is right-centre. The day columns get this for numbers, and
            ' column 0 is set to left-centre (1) and made wider for product names just after the
            ' loop.
            If W >= 1 And W < K - 1 Then
                myform.MSHFlexGrid1.set_ColAlignment(W, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(W, 7)
                myform.MSHFlexGrid1.set_Colwidth(W, 1300)
            End If

        Next W
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_Colwidth(0, 2800)
        ' Row 0 is made the fixed header row, so the date texts stay visible while scrolling.
        myform.mshflexgrid1.fixedrows = 1
        With myform
            ' The form is shown before the rows are filled, so the grid and progress display are
            ' visible while the report is built.
            .Show()
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Text = "PRODUCT WISE DAY WISE STOCK REPORT"
            myform.Label3.Text = "PRODUCT WISE DAY WISE STOCK REPORT From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            W = 1
            str2 = "purchaserate"
            s2 = P_TPROD1
            Msg = Split(P_TPROD1, ",")

            Msg1 = Split(P_TPROD2, ",")

            Val1 = 1
            s1 = P_TPROD1

            ' Opening stock has no date condition. Every prodstockopening row for the selected
            ' group, products and godowns counts toward the starting balance.
            OpeningQuery = "select prodstockopening.PNO1,sum(quantity+quantityfree) as temp from prodstockopening inner join product on prodstockopening.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and prodstockopening.PNO1 IN(" & P_TPROD1 & ") " & FromGodown & "  GROUP BY prodstockopening.PNO1"

            ' The movement queries are rebuilt with "< p_Dt1" instead of a range. Together with
            ' opening stock, they give the balance as it stood before the first reported day.
            CostQuery2 = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & RdGodown & " AND  purchase.sdate < # " & p_Dt1 & "#  GROUP BY purchasedetail.PNO1"

            CostQuery3 = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") " & itc & " AND  credit.creditdate < # " & p_Dt1 & "#  and creditdetail.status='F' GROUP BY creditdetail.PNO1"

            CostQuery4 = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") " & INSIDE & " AND  (sdate < # " & p_Dt1 & "#  ) GROUP BY transferindetail.PNO1"

            CostQuery5 = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") " & BRK & " AND invdate < # " & p_Dt1 & "#   GROUP BY holddetail.PNO1"

            CostQuery6 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & frmDT & " AND invdate < # " & p_Dt1 & "#  GROUP BY surplusdetail.PNO1"

            CostQuery7 = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") " & toDT & " AND sale.invdate < # " & p_Dt1 & "#   GROUP BY saledetail.PNO1"

            CostQuery8 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") " & KINStr & " AND (invdate < # " & p_Dt1 & "#  )GROUP BY sampledetail.PNO1"

            CostQuery9 = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & Fromitc & " AND invdate < # " & p_Dt1 & "#  GROUP BY transferoutdetail.PNO1"

            CostQuery10 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") " & DbnGodown & " AND creditdate < # " & p_Dt1 & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"

            ' The return query takes returns whose parent purchase is dated before p_Dt1, so they
            ' fall into the starting balance by the purchase date.
            CostQuery11 = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & PurRetGodown & " AND sdate < # " & p_Dt1 & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"

            CostQuery12 = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & TinRetGodown & " AND sdate < # " & p_Dt1 & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"

            CostQuery13 = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & BrkGodown & " AND invdate < # " & p_Dt1 & "#   GROUP BY breakagedetail.PNO1"

            CostQuery14 = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & ShortGodown & " AND (invdate < # " & p_Dt1 & "#  ) GROUP BY shortagedetail.PNO1"

            CostQuery15 = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & RepInGodown & " AND creditdate < # " & p_Dt1 & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"

            CostQuery16 = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & RepOutGodown & " AND invdate < # " & p_Dt1 & "#   GROUP BY replaceoutdetail.PNO1"

            CostQuery17 = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery23 & " AND invdate < # " & p_Dt1 & "#  GROUP BY releasedetail.PNO1"

            CostQuery18 = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery24 & " AND invdate < # " & p_Dt1 & "#   GROUP BY packdetail.PNO1"

            CostQuery19 = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery25 & " AND sdate < # " & p_Dt1 & "#   GROUP BY challandetail.PNO1"

            CostQuery20 = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & CostQuery26 & " AND invdate < # " & p_Dt1 & "#  ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"

            CostQuery21 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery27 & " AND invdate < # " & p_Dt1 & "#  ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"

            CostQuery22 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE  (invdate < # " & p_Dt1 & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery28 & " AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"

            CostQuery29 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & CostQuery31 & " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY outPNO1"

            CostQuery30 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & CostQuery32 & " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY inPNO1"

            ' Transfers in and out before p_Dt1 are netted per product in the same way as the
            ' in-range version.
            CostQuery42Inq = " SELECT StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2" & " FROM StockTransfer " & " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & CostQuery42In & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "
            CostQuery42Outq = " SELECT StockTransfer.pno1,Sum(StockTransfer.quantity)*(-1) AS temp2" & " FROM StockTransfer" & " LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno) " & " where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & CostQuery42Out & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

            CostQuery42 = "SELECT pno1,sum(temp2) AS temp from(" & CostQuery42Inq & " union all " & CostQuery42Outq & ") group by pno1"

            ' The opening query is unioned first, but order does not matter because the next step
            ' sums by product.
            query = OpeningQuery & " union all " & CostQuery2 & " Union all " & CostQuery3 & " Union all " & CostQuery4 & " Union all " & CostQuery5 & " Union all " & CostQuery6 & " Union all " & CostQuery7 & " Union all " & CostQuery8 & " Union all " & CostQuery9 & " Union all " & CostQuery10 & " Union all " & CostQuery11 & " Union all " & CostQuery12 & " Union all " & CostQuery13 & " Union all " & CostQuery14 & " Union all " & CostQuery15 & " Union all " & CostQuery16 & " Union all " & CostQuery17 & " Union all " & CostQuery18 & " Union all " & CostQuery19 & " Union all " & CostQuery20 & " Union all " & CostQuery21 & " Union all " & CostQuery22 & " Union all " & CostQuery29 & " Union all " & CostQuery30 & " Union all " & CostQuery42
            rsRemoved = Nothing
            rsRemoved = New ADODB.Recordset
            ' rsRemoved has one row per product, where temp2 is the starting balance. For example,
            ' opening 100, earlier purchases 40 and earlier sales -30 give 110. A product with no
            ' earlier rows has no row here and starts from 0.
            rsRemoved.Open("Select pno1,sum(temp) as temp2 from (" & query & ") group by pno1", condb, ADODB.CursorTypeEnum.adOpenStatic)

            ' This third query set covers the same movement types in range, grouped by date as
            ' well. Each query puts its date first as invdate, so UNION ALL lines up the columns
            ' by position as invdate, pno1, temp.
            CostQuery2 = "select  purchase.sdate as invdate,purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & RdGodown & " AND  purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY purchase.sdate,purchasedetail.PNO1"
            CostQuery3 = "select  credit.creditdate as invdate,creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") " & itc & " AND  credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and creditdetail.status='F' GROUP BY credit.creditdate,creditdetail.PNO1"
            CostQuery4 = "select transferin.sdate as invdate,transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") " & INSIDE & " AND  (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY transferin.sdate,transferindetail.PNO1"
            CostQuery5 = "select  hold.invdate,holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") " & BRK & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY hold.invdate,holddetail.PNO1"
            CostQuery6 = "select  surplus.invdate,surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & frmDT & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY surplus.invdate,surplusdetail.PNO1"
            CostQuery7 = "select sale.invdate,saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") " & toDT & " AND sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY sale.invdate,saledetail.PNO1"
            CostQuery8 = "select  sample.invdate,sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") " & KINStr & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )GROUP BY sample.invdate,sampledetail.PNO1"
            CostQuery9 = "select  transferout.invdate,transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & Fromitc & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY transferout.invdate,transferoutdetail.PNO1"
            CostQuery10 = "select  debit.creditdate as invdate,debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") " & DbnGodown & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debitdetail.status='F' GROUP BY debit.creditdate,debitdetail.PNO1"
            ' This purchase-return query and the following return queries join each return to its
            ' parent document and take that document's date. A return therefore appears in the
            ' column of the purchase, transfer-in, sale, transfer-out or pack it refers to.
            CostQuery11 = "select  purchase.sdate as invdate,purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (purchase inner join purreturndetail on purchase.sno=purreturndetail.creditno) inner join product on purreturndetail.PNO1=Product.pno1 where Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & PurRetGodown & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and purreturndetail.status='F' GROUP BY purchase.sdate,purreturndetail.PNO1"
            CostQuery12 = "select  transferin.sdate as invdate,tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (transferin inner join tinreturndetail on transferin.sno=tinreturndetail.creditno) inner join product on tinreturndetail.PNO1=Product.pno1 where Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & TinRetGodown & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and tinreturndetail.status='F' GROUP BY transferin.sdate,tinreturndetail.PNO1"
            CostQuery13 = "select  breakage.invdate,breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & BrkGodown & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY breakage.invdate,breakagedetail.PNO1"
            CostQuery14 = "select  shortage.invdate,shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & ShortGodown & " AND (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) GROUP BY shortage.invdate,shortagedetail.PNO1"
            CostQuery15 = "select replacein.creditdate as invdate,replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & RepInGodown & " AND creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and replaceindetail.status='F' GROUP BY replacein.creditdate,replaceindetail.PNO1"
            CostQuery16 = "select  replaceout.invdate,replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & RepOutGodown & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY replaceout.invdate,replaceoutdetail.PNO1"
            CostQuery17 = "select  release.invdate,releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery23 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY release.invdate,releasedetail.PNO1"
            CostQuery18 = "select  pack.invdate,packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery24 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY pack.invdate,packdetail.PNO1"
            CostQuery19 = "select challan.sdate as invdate,challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery25 & " AND sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   GROUP BY challan.sdate,challandetail.PNO1"
            CostQuery20 = "select  sale.invdate,salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from (sale inner join salesreturndetail on sale.invno=salesreturndetail.creditno) inner join product on salesreturndetail.PNO1=Product.pno1 where  Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & CostQuery26 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and salesreturndetaiL.status='F' GROUP BY sale.invdate,salesreturndetaiL.PNO1"
            CostQuery21 = "select  transferout.invdate,toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from (transferout inner join toutreturndetail on transferout.invno=toutreturndetail.creditno) inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery27 & " AND invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) and toutreturndetail.status='F' GROUP BY transferout.invdate,toutreturndetail.PNO1"
            ' Pack returns are dated by pack.invdate and counted only for packs with convert =
            ' false.
            CostQuery22 = "select  pack.invdate,packreturndetail.PNO1,sum(quantity+quantityfree) as temp from (pack inner join packreturndetail on pack.invno=packreturndetail.creditno) inner join product on packreturndetail.PNO1=Product.pno1 where pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pack.convert=false and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & CostQuery28 & " AND packreturndetail.status='F' GROUP BY pack.invdate,packreturndetail.PNO1"
            ' Processing output and input are dated by PROCESSING.dateofprocessing.
            CostQuery29 = "select  PROCESSING.dateofprocessing as invdate,outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & CostQuery31 & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY PROCESSING.dateofprocessing,outPNO1"
            CostQuery30 = "select  PROCESSING.dateofprocessing as invdate,inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & CostQuery32 & " AND PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY PROCESSING.dateofprocessing,inPNO1"
            ' Transfer queries in this set carry no date condition, so rows of any date are
            ' returned. Only dates equal to a column header ever reach the grid.
            CostQuery42Inq = " SELECT StockTransfer.sdate as invdate,StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2 FROM StockTransfer  LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & CostQuery42In & " group by StockTransfer.sdate,StockTransfer.pno1 "
            CostQuery42Outq = " SELECT StockTransfer.sdate as invdate,StockTransfer.pno1, Sum(StockTransfer.quantity)*(-1) AS temp2 FROM StockTransfer LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & CostQuery42Out & " group by StockTransfer.sdate,StockTransfer.pno1 "
            ' The inner transfer sums are named temp2 and totalled per date and product into temp,
            ' matching the other queries.
            CostQuery42 = "SELECT invdate,pno1,sum(temp2) AS temp from(" & CostQuery42Inq & " union all " & CostQuery42Outq & ")  group by invdate,pno1"

            query = CostQuery2 & " Union all " & CostQuery3 & " Union all " & CostQuery4 & " Union all " & CostQuery5 & " Union all " & CostQuery6 & " Union all " & CostQuery7 & " Union all " & CostQuery8 & " Union all " & CostQuery9 & " Union all " & CostQuery10 & " Union all " & CostQuery11 & " Union all " & CostQuery12 & " Union all " & CostQuery13 & " Union all " & CostQuery14 & " Union all " & CostQuery15 & " Union all " & CostQuery16 & " Union all " & CostQuery17 & " Union all " & CostQuery18 & " Union all " & CostQuery19 & " Union all " & CostQuery20 & " Union all " & CostQuery21 & " Union all " & CostQuery22 & " Union all " & CostQuery29 & " Union all " & CostQuery30 & " Union all " & CostQuery42
            rsCurrent = Nothing
            rsCurrent = New ADODB.Recordset
            ' rsCurrent holds one row per date and product, with the net movement for that day in
            ' temp2.
            rsCurrent.Open("Select invdate,pno1,sum(temp) as temp2 from (" & query & ") group by invdate,pno1", condb, ADODB.CursorTypeEnum.adOpenStatic)

            If rsMine4.RecordCount > 0 Then
                ' Moves back to the first product before the report loop.
                rsMine4.MoveFirst()
            End If

            Val1 = 1
            ColNo = Cyear
            ' There is one grid row per product in pname order. Val1 is the row being filled, and
            ' Total4 carries the running balance across its day columns.
            Do While Not rsMine4.EOF
                ' AbsolutePosition is 1-based. The first product opens the progress display, and
                ' later products poll it. A True result from pmsProcessStatus closes the
                ' connection and leaves before any total row is written.
                icount = rsMine4.AbsolutePosition
                recpos = icount
                PrnText = "PRODUCT WISE DAY WISE STOCK REPORT From " & cdt1 & " To " & cdt2
                If Val(recpos) = 1 Then
                    number = pmsSetProcess("Please Wait !!! Preparing Report.....", PrnText)
                Else
                    If pmsProcessStatus(number, "") Then
                        condb.Close()
                        Exit Sub
                    End If
                End If

                MyProcess = "Gathering Information....."
                NoOfCase = 0

                ' noofcase is the divisor used when chkval is True. Val turns a Null or
                ' non-numeric value into 0.
                NoOfCase = Val(rsMine4.Fields("noofcase").Value)
                .MSHFlexGrid1.set_TextMatrix(Val1, 0, rsMine4.Fields("pname").Value)

                ' Both recordsets are narrowed to the current product. The pno1 value is compared
                ' unquoted, and the filters are cleared after the row so the next product sees all
                ' rows.
                rsRemoved.Filter = "pno1=" & rsMine4.Fields("pno1").Value
                rsCurrent.Filter = "pno1=" & rsMine4.Fields("pno1").Value

                ' Grouping by pno1 leaves at most one row. Writing the starting balance into
                ' column 1 is how it enters the running total in the loop below.
                If rsRemoved.RecordCount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Val1, 1, rsRemoved.Fields("temp2").Value)
                End If
                ColNo = Cyear
                Do While (ColNo <= ColCount)

                    ' Total4 picks up whatever is already in the cell. For column 1 that is the
                    ' starting balance; later cells are still empty and add 0. For example, start
                    ' 50, +10 on day 1, nothing on day 2 and -5 on day 3 give cells 60, 60 and 55.
                    Total4 = Total4 + Val(.MSHFlexGrid1.get_TextMatrix(Val1, ColNo))

                    If rsCurrent.RecordCount > 0 Then
                        ' The scan restarts from this product's first dated row for every column,
                        ' because matching rows can be in any order.
                        rsCurrent.MoveFirst()
                        Found = False

                        Do While Not rsCurrent.EOF

                            ' Both sides pass through "dd MMM yy", so dates match by calendar day
                            ' and any time part of invdate is ignored.
                            If CDate(.MSHFlexGrid1.get_TextMatrix(0, ColNo)) = CDate(Format(CDate(rsCurrent.Fields("invdate").Value), "dd MMM yy")) Then
                                Found = True
                                Exit Do
                            End If
                            rsCurrent.MoveNext()
                        Loop

                        If Found = True Then

                            ' In chkval mode, Total4 stays in units while the cell shows it
                            ' divided by noofcase to three decimals. For example, a balance of 60
                            ' with noofcase 12 shows 5.000.
                            If chkval = True Then

                                If Val(NoOfCase) > 0 Then
                                    ' The cell shows the new balance, the previous Total4 plus the
                                    ' day's net movement, in cases. Total4 is then advanced by the
                                    ' same movement so the next day continues from it.
                                    .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Format((Val(Total4) + rsCurrent.Fields("temp2").Value) / Val(NoOfCase), "########0.000"))
                                    Total4 = Val(Total4) + rsCurrent.Fields("temp2").Value
                                    ' The column total adds this product's balance in cases.
                                    ' Products of 5.000 and 2.500 cases give 7.500 for that day.
                                    COLAMT(ColNo) = COLAMT(ColNo) + Val(Total4) / Val(NoOfCase)
                                Else
                                    ' With noofcase 0 or missing, the cell shows 0.000 and nothing
                                    ' is added to the column total.
                                    .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, "0.000")
                                End If
                            Else
                                ' The cell shows the new balance in units. Total4 is then re-read
                                ' from the cell, so the carried balance equals what is displayed.
                                .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Val(Total4) + rsCurrent.Fields("temp2").Value)
                                Total4 = Val(.MSHFlexGrid1.get_TextMatrix(Val1, ColNo))
                                ' COLAMT collects each product's balance for that day. Two
                                ' products at 60 and 20 give 80 in the total row.
                                COLAMT(ColNo) = COLAMT(ColNo) + Val(Total4)
                            End If

                        Else

                            If chkval = True Then

                                If Val(NoOfCase) > 0 Then
                                    .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Format(Val(Total4) / Val(NoOfCase), "########0.000"))
                                    COLAMT(ColNo) = COLAMT(ColNo) + Val(Total4) / Val(NoOfCase)
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, "0.000")
                                End If

                            Else
                                .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Val(Total4))
                                COLAMT(ColNo) = COLAMT(ColNo) + Val(Total4)
                            End If

                        End If
                    Else
                        If chkval = True Then

                            If Val(NoOfCase) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Format(Val(Total4) / Val(NoOfCase), "########0.000"))
                                COLAMT(ColNo) = COLAMT(ColNo) + Val(Total4) / Val(NoOfCase)
                            Else
                                .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, "0.000")
                            End If

                        Else
                            .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Val(Total4))
                            COLAMT(ColNo) = COLAMT(ColNo) + Val(Total4)
                        End If
                    End If
                    ColNo = ColNo + 1
                Loop

                ' Total4 is reset so the next product's balance starts from its own opening value.
                Total4 = 0
                rsRemoved.Filter = ADODB.FilterGroupEnum.adFilterNone
                rsCurrent.Filter = ADODB.FilterGroupEnum.adFilterNone
                ' Val1 takes the current row count, which is the index of the row about to be
                ' added. After the first product, rows 2 becomes 3 and Val1 is 2.
                Val1 = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                rsMine4.MoveNext()
            Loop
            ' After N products, Val1 is N + 1, so Val2 is N and the label reads "TOTAL:N". Row N +
            ' 1 stays blank, and the totals go on the row added next.
            Val2 = Val1 - 1
            Val1 = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

            ' FlexGrid cell colour and bold apply to the current Row and Col, so each cell is
            ' selected before it is styled.
            .MSHFlexGrid1.row = Val1
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Val1, 0, "TOTAL:" & Val(Val2))

            ' The column sums are written across the same day columns used for the products.
            ColNo = Cyear
            Do While (ColNo <= ColCount)
                .MSHFlexGrid1.row = Val1
                .MSHFlexGrid1.col = ColNo
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.cellFontBold = True
                If chkval = True Then
                    ' In case mode, the sums are shown to three decimals; otherwise they are shown
                    ' as plain units.
                    .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Format(Val(COLAMT(ColNo)), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(Val1, ColNo, Val(COLAMT(ColNo)))
                End If
                ColNo = ColNo + 1
            Loop

            ' One more empty row is appended below the totals.
            Val1 = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

            ' Each recordset is closed if still open and then released. Most of those checked here
            ' were never opened in this method, so only the close step is skipped for them.
            If Not IsNothing(rsGodown) Then
                If rsGodown.State = 1 Then rsGodown.Close()
                rsGodown = Nothing
            End If
            If Not IsNothing(rsRemoved) Then
                If rsRemoved.State = 1 Then rsRemoved.Close()
                rsRemoved = Nothing
            End If
            If Not IsNothing(rsCurrent) Then
                If rsCurrent.State = 1 Then rsCurrent.Close()
                rsCurrent = Nothing
            End If
            If Not IsNothing(rstemp1) Then
                If rstemp1.State = 1 Then rstemp1.Close()
                rstemp1 = Nothing
            End If
            If Not IsNothing(rstemp) Then
                If rstemp.State = 1 Then rstemp.Close()
                rstemp = Nothing
            End If
            If Not IsNothing(rsMine4) Then
                If rsMine4.State = 1 Then rsMine4.Close()
                rsMine4 = Nothing
            End If
            If Not IsNothing(rsMine1) Then
                If rsMine1.State = 1 Then rsMine1.Close()
                rsMine1 = Nothing
            End If
            If Not IsNothing(rsStock) Then
                If rsStock.State = 1 Then rsStock.Close()
                rsStock = Nothing
            End If
            If Not IsNothing(rscostingsite) Then
                If rscostingsite.State = 1 Then rscostingsite.Close()
                rscostingsite = Nothing
            End If
            If Not IsNothing(rsTemptmptrans) Then
                If rsTemptmptrans.State = 1 Then rsTemptmptrans.Close()
                rsTemptmptrans = Nothing
            End If
            If Not IsNothing(rstempfromto) Then
                If rstempfromto.State = 1 Then rstempfromto.Close()
                rstempfromto = Nothing
            End If
            If Not IsNothing(rstempfromtoconv) Then
                If rstempfromtoconv.State = 1 Then rstempfromtoconv.Close()
                rstempfromtoconv = Nothing
            End If
            If Not IsNothing(rscheck) Then
                If rscheck.State = 1 Then rscheck.Close()
                rscheck = Nothing
            End If
            If Not IsNothing(rscreditsite) Then
                If rscreditsite.State = 1 Then rscreditsite.Close()
                rscreditsite = Nothing
            End If
            If Not IsNothing(rschange) Then
                If rschange.State = 1 Then rschange.Close()
                rschange = Nothing
            End If
            If Not IsNothing(rspurchase) Then
                If rspurchase.State = 1 Then rspurchase.Close()
                rspurchase = Nothing
            End If
            If Not IsNothing(rspacksite) Then
                If rspacksite.State = 1 Then rspacksite.Close()
                rspacksite = Nothing
            End If
            If Not IsNothing(rsrepdbn2) Then
                If rsrepdbn2.State = 1 Then rsrepdbn2.Close()
                rsrepdbn2 = Nothing
            End If
            If Not IsNothing(rsrepdbn) Then
                If rsrepdbn.State = 1 Then rsrepdbn.Close()
                rsrepdbn = Nothing
            End If
            If Not IsNothing(rsrepcrn2) Then
                If rsrepcrn2.State = 1 Then rsrepcrn2.Close()
                rsrepcrn2 = Nothing
            End If
            If Not IsNothing(rsrepcrn) Then
                If rsrepcrn.State = 1 Then rsrepcrn.Close()
                rsrepcrn = Nothing
            End If
            If Not IsNothing(rstempin) Then
                If rstempin.State = 1 Then rstempin.Close()
                rstempin = Nothing
            End If
            If Not IsNothing(rstempot) Then
                If rstempot.State = 1 Then rstempot.Close()
                rstempot = Nothing
            End If
        End With
        If Not IsNothing(rsMine) Then
            If rsMine.State = 1 Then rsMine.Close()
            rsMine = Nothing
        End If
        ' pmsCloseProcess receives the handle returned by pmsSetProcess for the first product,
        ' ending the progress display.
        pmsCloseProcess(number)
        ' The shared connection is closed only after all recordsets that used it.
        condb.Close()
        rsMine = Nothing
        rsMine1 = Nothing
        rsMine2 = Nothing
        rsMine4 = Nothing
        rstemp = Nothing
        rstemp1 = Nothing
        rsCurrent = Nothing
        rsRemoved = Nothing
        rsStock = Nothing
        rscostingsite = Nothing
        rsTemptmptrans = Nothing
        rstempfromto = Nothing
        rstempfromtoconv = Nothing
        rscreditsite = Nothing
        rscheck = Nothing
        rspacksite = Nothing
        rstempot = Nothing
        rstempin = Nothing
        rsrepcrn = Nothing
        rsrepcrn2 = Nothing
        rsrepdbn = Nothing
        rsrepdbn2 = Nothing
        rspurchase = Nothing
        rschange = Nothing
        rsGodown = Nothing

        ' GC.Collect requests an immediate garbage collection once the recordset references have
        ' been dropped.
        GC.Collect()
    End Sub
End Class
