Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Builds a day-by-day stock grid on myform: one row per product, one column per calendar day
    ''' from cdt1 through cdt2, each cell the product's stock at the end of that day. The stock
    ''' starts from an opening balance, which is opening stock plus every movement dated before
    ''' p_Dt1, and each day's net movement is then added in column order. Products come either
    ''' straight from the given group and product lists (trans = 0) or from those lists narrowed to
    ''' products that moved in the period. When chkval is True the shown quantities are divided by
    ''' the product's noofcase. A final yellow row sums each day column.
    ''' </summary>
    Public Sub MR_ProductWiseStock_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal P_TPROD3 As String, ByVal chkval As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        ' The connection is opened before anything else, and each exit path closes it: no products
        ' found, a cancelled progress window, or the normal end.
        Dim cn As New ADODB.Connection

        cn.Open(constring)

        Dim totnetamount, totdisamount, flg
        totnetamount = 0
        Dim teststrg As String

        Dim vhard As Integer
        Dim tot_hard As Integer
        Dim hardflag As Integer

        Dim col1 As Long
        Dim col2 As Long
        Dim j As Integer
        Dim colval As String
        Dim cntval As Integer
        Dim itm_no As Integer
        Dim amt As String
        Dim pp1 As Double
        Dim ant_frt As Double
        Dim ll1 As Double
        Dim kk1 As Double
        Dim ln As Long
        Dim stxinv As String
        Dim ct As Integer
        Dim amt2 As Double
        Dim amt3 As Double
        Dim i As Integer
        Dim t1, t2 As Object
        Dim mlength As Integer
        Dim retval As Integer
        Dim gtotal As Integer

        Dim kounter As Integer
        Dim tmpstr As String
        Dim rsprc As New ADODB.Recordset

        Dim col_from As Integer
        Dim col_to As Integer
        Dim bord As String

        Dim rs_group As New ADODB.Recordset
        Dim rs_product As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim rs_ss As New ADODB.Recordset
        Dim rs_rep As New ADODB.Recordset
        Dim rs_sample As New ADODB.Recordset
        Dim rs_sale As New ADODB.Recordset
        Dim rs_salert As New ADODB.Recordset
        Dim rs_purchase As New ADODB.Recordset
        Dim rs_credit As New ADODB.Recordset
        Dim rs_debit As New ADODB.Recordset
        Dim rs_purrepl As New ADODB.Recordset
        Dim rs_replout As New ADODB.Recordset
        Dim rs_tout As New ADODB.Recordset
        Dim rs_toutrt As New ADODB.Recordset
        Dim rs_tin As New ADODB.Recordset
        Dim rs_sr As New ADODB.Recordset
        Dim rs_tret As New ADODB.Recordset
        Dim rs_pret As New ADODB.Recordset
        Dim rs_nsale As New ADODB.Recordset
        Dim rs_packreturn As New ADODB.Recordset
        Dim rs_stockop As New ADODB.Recordset
        Dim rs_surplus As New ADODB.Recordset
        Dim rs_shortage As New ADODB.Recordset
        Dim rs_hold As New ADODB.Recordset
        Dim rs_challan As New ADODB.Recordset
        Dim rs_release As New ADODB.Recordset
        Dim rs_pack As New ADODB.Recordset
        Dim rs_breakage As New ADODB.Recordset
        Dim rs_processing_in As New ADODB.Recordset
        Dim rs_processing_out As New ADODB.Recordset

        ' stktotal collects the header caption of each grid column. Slot 0 is the product column,
        ' and slots 1 onward receive one day caption each, growing with ReDim Preserve as days are
        ' added.
        Dim stktotal(0 To 2) As String
        Dim arrcol As Integer
        Dim contvar As Long
        arrcol = 0
        stktotal(arrcol) = "PRODUCT"

        Dim sqlstr As String
        Dim sqlstr1 As String

        ' With trans = 0 the product list is taken straight from G_TPROD2 and P_TPROD1. A product
        ' with no movement at all still gets a row, and that row carries its opening balance
        ' across every day.
        If trans = 0 Then
            ' The IN lists are pasted in as raw text, so G_TPROD2 must already be a quoted,
            ' comma-separated list such as 'Tea','Coffee', and P_TPROD1 a comma-separated list of
            ' product numbers.
            sqlstr = "Select distinct product.pname,Product.pno1,Product.noofcase from Product " & " where Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and" & " Product.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " order by product.pname"
        Else
            Dim str2 As String
            Dim str1 As String
            Dim str3 As String
            Dim str4 As String
            Dim str5 As String
            Dim str6 As String
            Dim str7 As String
            Dim str8 As String
            Dim str9 As String
            Dim str10 As String
            Dim str11 As String
            Dim str12 As String
            Dim str13 As String
            Dim str14 As String
            Dim str15 As String
            Dim str16 As String
            Dim str17 As String
            Dim str18 As String
            Dim str19 As String
            Dim str20 As String
            Dim str21 As String
            Dim str22 As String
            Dim str35 As String
            Dim str36 As String
            ' Each strN query returns PNO1 and a signed quantity total for one kind of document in
            ' the period. Inward documents sum as positive and outward ones are multiplied by -1.
            ' The date strings are wrapped in # marks, so p_Dt1 and p_Dt2 must be in a form the
            ' database reads as date literals.
            str1 = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail" & " inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and purchasedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY purchasedetail.PNO1"
            ' Credit lines count only with status 'F'. The same status rule applies to debit,
            ' replace-in and every return table below.
            str2 = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail" & " inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and creditdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and creditdetail.status='F' GROUP BY creditdetail.PNO1"
            str3 = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail" & " inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and transferindetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " ) GROUP BY transferindetail.PNO1"
            ' Holds reduce stock, while the release query further down adds the released quantity
            ' back.
            str4 = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail" & " inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and holddetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY holddetail.PNO1"
            str5 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail" & " inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and surplusdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY surplusdetail.PNO1"
            ' Sales subtract billed, free and replacement units, and samples and transfers out use
            ' the same formula.
            str6 = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail" & " inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and saledetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY saledetail.PNO1"
            str7 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail" & " inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and sampledetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " )" & "GROUP BY sampledetail.PNO1"
            str8 = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail" & " inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and transferoutdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY transferoutdetail.PNO1"
            str9 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail" & " inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and debitdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and debitdetail.status='F' GROUP BY debitdetail.PNO1"
            ' Purchase returns are chosen through the purchase they belong to. A return line
            ' counts when its creditno matches a purchase sno whose sdate lies in the period, so
            ' the purchase date decides inclusion. Transfer-in, sales, transfer-out and pack
            ' returns follow the same pattern against their own parent table.
            str10 = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail" & " inner join product on purreturndetail.PNO1=Product.pno1" & " where (creditno in (select purchase.sno from purchase WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and purreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
            str11 = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail" & " inner join product on tinreturndetail.PNO1=Product.pno1" & " where (creditno in (select transferin.sno from transferin WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and tinreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"
            str12 = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail" & " inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and breakagedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY breakagedetail.PNO1"
            str13 = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail" & " inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1 " & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and shortagedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " ) GROUP BY shortagedetail.PNO1"
            str14 = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail" & " inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and replaceindetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"
            str15 = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail" & " inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and replaceoutdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY replaceoutdetail.PNO1"
            str16 = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail" & " inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and releasedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY releasedetail.PNO1"
            ' Pack lines reduce stock by quantity, free and replacement units less convqty.
            ' Challan lines on the next line add billed and free units less convqty.
            str17 = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail" & " inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and packdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY packdetail.PNO1"
            str18 = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail" & " inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and challandetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY challandetail.PNO1"
            str19 = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail" & " inner join product on salesreturndetail.PNO1=Product.pno1" & " where creditno in (select sale.invno from sale WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and salesreturndetaiL.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
            str21 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail" & " inner join product on toutreturndetail.PNO1=Product.pno1" & " where creditno in (select transferout.invno from transferout WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and toutreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"
            ' Only returns against packs whose convert flag is false are counted.
            str22 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail" & " inner join product on packreturndetail.PNO1=Product.pno1" & " where creditno in (select pack.invno from pack WHERE  (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false) " & " and " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and packreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " packreturndetail.status='F' GROUP BY packreturndetail.PNO1"

            ' Processing output raises the output product's stock, and processing input lowers the
            ' input product's stock. The WHERE test on PROCESSING.dateofprocessing drops detail
            ' rows with no matching PROCESSING row, because their NULL date cannot fall in the
            ' range. The LEFT join therefore acts like an inner join here.
            str35 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail" & " LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and processingoutdetail.OUTPNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY outPNO1"

            str36 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail" & " LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and processingINdetail.INPNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY inPNO1"

            sqlstr1 = str1 & " Union all " & str2 & " Union all " & str3 & " Union all " & str4 & " Union all " & str5 & " Union all " & str6 & " Union all " & str7 & " Union all " & str8 & " Union all " & str9 & " Union all " & str10 & " Union all " & str11 & " Union all " & str12 & " Union all " & str13 & " Union all " & str14 & " Union all " & str15 & " Union all " & str16 & " Union all " & str17 & " Union all " & str18 & " Union all " & str19 & " Union all " & str21 & " Union all " & str22 & " Union all " & str35 & " Union all " & str36


            Dim strsel As String
            ' strsel joins the same 23 movement queries as sqlstr1, but two at a time, inside
            ' nested select * subqueries combined with UNION ALL. Only its PNO1 column is read by
            ' the product query below. Adding or removing a movement query means keeping this
            ' nesting and its parentheses balanced.
            strsel = "select * from (select * from " & "(select * from " & "(select * from " & "(select * from " & "(select * from " & "(select * from " & "(select * from " & "(select * from " & "(select * from (select * from (" & str1 & vbCrLf & " UNION ALL " & vbCrLf & str2 & ")" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str3 & vbCrLf & " UNION ALL " & vbCrLf & str4 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str5 & vbCrLf & " UNION ALL " & vbCrLf & str6 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str7 & vbCrLf & " UNION ALL " & vbCrLf & str8 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str9 & vbCrLf & " UNION ALL " & vbCrLf & str10 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str11 & vbCrLf & " UNION ALL " & vbCrLf & str12 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str13 & vbCrLf & " UNION ALL " & vbCrLf & str14 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str15 & vbCrLf & " UNION ALL " & vbCrLf & str16 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str17 & vbCrLf & " UNION ALL " & vbCrLf & str18 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str19 & vbCrLf & " UNION ALL " & vbCrLf & str21 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str22 & vbCrLf & " UNION ALL " & vbCrLf & str35 & "))" & vbCrLf & " UNION ALL " & vbCrLf & "select * from (" & str36 & vbCrLf & ")"


            ' Here a product is listed only if at least one movement query returns it for the
            ' period. A product whose stock merely carried over without movement therefore drops
            ' out of the report. Ordering by pname fixes the row order of the grid.
            sqlstr = "Select product.pname,Product.pno1,Product.noofcase from Product " & " where Product.pno1 " & _
                "IN" & "(select distinct PNO1 from (" & strsel & "))" & " order by Product.pname"
        End If

        rs_product = Nothing
        rs_product = New ADODB.Recordset
        ' A static cursor gives a true RecordCount, which the empty check below and the progress
        ' counter rely on. This open still runs under On Error GoTo 0, so a malformed query raises
        ' to the caller.
        rs_product.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' From here a failing statement is skipped. A NULL pname or an unparsable cell then leaves
        ' that cell blank or zero instead of stopping the report.
        On Error Resume Next
        If rs_product.RecordCount > 0 Then

        Else
            ' An empty product list ends the sub before the grid is shaped or the form is shown,
            ' so the form keeps whatever the caller left on it.
            MsgBox("No Transaction Found!, Exiting")
            rs_product.Close()
            cn.Close()
            Exit Sub
        End If


        Dim vrws As Object
        Dim vremrow As Object
        Dim rscont As Object

        Dim std_row As Object
        Dim tot_amount As Object

        ' vrws counts grid columns, the product column plus the days. vremrow marks the first day
        ' column, which is 1 here because arrcol is still 0.
        vrws = 1
        vremrow = arrcol + 1
        Dim stor As Object
        stor = vremrow
        Dim aa As Object

        Dim sttt As DateTime

        Dim ened As DateTime

        sttt = cdt1
        aa = vremrow
        ened = cdt2
        rscont = 0
        ' The loop adds one column per day, both ends included. For a three-day range it runs
        ' three times: arrcol ends at 3 and vrws at 4, so the grid has product column 0 and day
        ' columns 1 to 3, and Total becomes 3. If cdt1 is later than cdt2 the loop never runs and
        ' only the product column exists.
        Do While sttt <= ened
            arrcol = arrcol + 1
            rscont = rscont + 1
            vrws = vrws + 1
            ' The grid gains one column per pass, so Cols always equals vrws after each step.
            myform.MSHFlexGrid1.Cols = vrws
            ' ReDim Preserve keeps the captions already stored while making room for the new day's
            ' caption.
            ReDim Preserve stktotal(vrws)

            ' The "dd MMM yy" caption is later parsed back with CDate to match movement dates, so
            ' changing this format changes how days are matched.
            stktotal(arrcol) = Format(sttt, "dd MMM yy")
            myform.MSHFlexGrid1.set_Colwidth(arrcol, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(arrcol, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(arrcol, 7)
            sttt = sttt.AddDays(1)
        Loop
        Dim Total As Object
        ' Total keeps the index of the last day column. The header loop, the per-product day loop
        ' and the TOTAL row loop all run up to it.
        Total = arrcol
        stor = stor - 1

        ' inventory is indexed by grid column, 0 to Total. For each day column it accumulates the
        ' displayed stock of every product, which feeds the TOTAL row.
        Dim inventory(arrcol) As Double
        Dim sub_tot_amount As Double

        ' The grid starts with two rows: fixed header row 0, and row 1, which receives the first
        ' product.
        myform.MSHFlexGrid1.rows = 2

        For arrcol = 0 To Total
            myform.MSHFlexGrid1.set_TextMatrix(0, arrcol, stktotal(arrcol).ToString)

            ' Alignment 7 sets right-center alignment for the numeric day columns. The last day
            ' column already got the same settings in the loop above.
            If arrcol >= 1 And arrcol < Total Then
                myform.MSHFlexGrid1.set_ColAlignment(arrcol, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(arrcol, 7)
                myform.MSHFlexGrid1.set_Colwidth(arrcol, 1300)
            End If
        Next arrcol
        ' Column 0 holds product names, so it is left-center aligned (1) and wider than the day
        ' columns.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_Colwidth(0, 2800)
        ' Row 0 is fixed so the day captions stay in place as headers.
        myform.mshflexgrid1.fixedrows = 1

        ' Showing the form before the product loop lets rows appear while the report is still
        ' being built.
        myform.Show()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "PRODUCT WISE DAY WISE STOCK REPORT"
        ' The caption formats the Date values day-first as dd/MM/yy. The SQL uses the p_Dt1 and
        ' p_Dt2 strings exactly as given.
        myform.Label3.Text = "PRODUCT WISE DAY WISE STOCK REPORT From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Dim transname As String
        Dim collabel As String

        arrcol = 1
        collabel = "purchaserate"

        Dim Da_product As Long
        Dim pro_arrsplit() As String
        Dim pro_arrsplit1() As String


        Dim trancount As Long

        Dim innertrancount As Long

        Dim pvaltotval As Double

        Dim stk_pno1 As String

        Dim stocksop_str As String
        Dim pur_str As String
        Dim cr_str As String
        Dim tin_str As String
        Dim hold_str As String
        Dim surplus_str As String
        Dim ST_sal_str As String
        Dim sample_str As String
        Dim tout_str As String
        Dim debit_str As String
        Dim purret_str As String
        Dim tret_str As String
        Dim breakage_str As String
        Dim short_str As String
        Dim rplcin_str As String
        Dim rplcout_str As String
        Dim release_str As String
        Dim pack_str As String
        Dim inventory_str As String
        Dim str_union As String
        Dim challan_str As String
        Dim str_ddmm_in As String
        Dim salretstr As String
        Dim packretstr As String
        Dim toutretstr As String
        Dim rs_opentrans As New ADODB.Recordset

        Dim tzstr1 As String
        Dim tzstr2 As String
        Dim tzstr3 As String
        Dim tzstr4 As String
        Dim tzstr5 As String
        Dim tzstr6 As String
        Dim tzstr7 As String
        Dim tzstr8 As String
        Dim tzstr9 As String
        Dim tzstr10 As String
        Dim tzstr11 As String
        Dim tzstr12 As String
        Dim tzstr13 As String
        Dim tzstr14 As String
        Dim tzstr15 As String
        Dim tzstr16 As String
        Dim tzstr17 As String
        Dim tzstr18 As String
        Dim tzstr19 As String
        Dim tzstr20 As String
        Dim tzstr21 As String
        Dim tzstr22 As String
        Dim tzstr35 As String
        Dim tzstr36 As String
        Dim tzstr37 As String

        Dim processingstkin As String
        Dim processingstkout As String

        pvaltotval = 0

        Dim prodname_str() As String
        Dim groupname_str() As String
        Dim j1 As Integer
        Dim stock_arrsplit() As String
        Dim temp_arrcol As Integer
        Dim vrws_st As Long
        Dim tmp_str As String
        Dim prodnameall As String
        Dim vinvdt As String


        Dim k11, k12, k13, k14, k15, k16, k17, k18, k19, k20 As Object

        Dim k22 As Object
        Dim k23 As Object
        Dim k24 As Object
        Dim k25 As Object

        Dim k26 As Object
        Dim k27 As Object
        Dim k28 As Object
        Dim k29 As Object
        Dim k30 As Object
        Dim k31 As Object
        Dim k32 As Object

        Dim k34 As Object

        pro_arrsplit = Split(P_TPROD1, ",")
        pro_arrsplit1 = Split(P_TPROD2, ",")


        temp_arrcol = 1


        stk_pno1 = P_TPROD1

        Dim rs_rateval As New ADODB.Recordset
        Dim amt_tobecalculated As Double
        Dim rateval As Double

        Dim c_val As String
        Dim querystr As String
        Dim tableused As String

        ' Opening stock has no date filter. Every prodstockopening row of the selected products
        ' counts toward the balance at the start of the period.
        stocksop_str = "select prodstockopening.PNO1,sum(quantity+quantityfree) as temp from prodstockopening inner join product on prodstockopening.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and prodstockopening.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " " & " GROUP BY prodstockopening.PNO1"

        ' These queries repeat the period movement queries but take only documents dated strictly
        ' before p_Dt1. Together with opening stock they give each product's balance as of the day
        ' before the first column.
        pur_str = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail" & " inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and purchasedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " purchase.sdate < # " & p_Dt1 & "# " & " GROUP BY purchasedetail.PNO1"

        cr_str = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail" & " inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and creditdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " credit.creditdate < # " & p_Dt1 & "# " & " and creditdetail.status='F' GROUP BY creditdetail.PNO1"

        tin_str = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail" & " inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and transferindetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (sdate < # " & p_Dt1 & "# " & " ) GROUP BY transferindetail.PNO1"

        hold_str = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail" & " inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and holddetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate < # " & p_Dt1 & "# " & "  GROUP BY holddetail.PNO1"
        surplus_str = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail" & " inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and surplusdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate < # " & p_Dt1 & "# " & " GROUP BY surplusdetail.PNO1"
        ST_sal_str = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail" & " inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and saledetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "sale.invdate < # " & p_Dt1 & "# " & "  GROUP BY saledetail.PNO1"
        sample_str = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail" & " inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and sampledetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (invdate < # " & p_Dt1 & "# " & " )" & "GROUP BY sampledetail.PNO1"
        tout_str = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail" & " inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and transferoutdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate < # " & p_Dt1 & "# " & " GROUP BY transferoutdetail.PNO1"
        debit_str = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail" & " inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and debitdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " creditdate < # " & p_Dt1 & "# " & " and debitdetail.status='F' GROUP BY debitdetail.PNO1"
        ' As in the period queries, purchase and transfer-in returns before the period are
        ' selected by the date of the purchase or transfer-in they refer to.
        purret_str = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail" & " inner join product on purreturndetail.PNO1=Product.pno1" & " where (creditno in (select purchase.sno from purchase WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and purreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " sdate < # " & p_Dt1 & "# " & " )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
        tret_str = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail" & " inner join product on tinreturndetail.PNO1=Product.pno1" & " where (creditno in (select transferin.sno from transferin WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and tinreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " sdate < # " & p_Dt1 & "# " & " )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"
        breakage_str = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail" & " inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and breakagedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate < # " & p_Dt1 & "# " & "  GROUP BY breakagedetail.PNO1"
        short_str = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail" & " inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1 " & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and shortagedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (invdate < # " & p_Dt1 & "# " & " ) GROUP BY shortagedetail.PNO1"
        rplcin_str = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail" & " inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and replaceindetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " creditdate < # " & p_Dt1 & "# " & "  and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"

        rplcout_str = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail" & " inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and replaceoutdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate < # " & p_Dt1 & "# " & "  GROUP BY replaceoutdetail.PNO1"
        release_str = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail" & " inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and releasedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate < # " & p_Dt1 & "# " & " GROUP BY releasedetail.PNO1"
        ' Before the period, pack lines still subtract quantity, free and replacement units less
        ' convqty.
        pack_str = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail" & " inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and packdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate < # " & p_Dt1 & "# " & "  GROUP BY packdetail.PNO1"
        challan_str = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail" & " inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and challandetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "sdate < # " & p_Dt1 & "# " & "  GROUP BY challandetail.PNO1"
        salretstr = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail" & " inner join product on salesreturndetail.PNO1=Product.pno1" & " where creditno in (select sale.invno from sale WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and salesreturndetaiL.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " invdate < # " & p_Dt1 & "# " & " ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
        toutretstr = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail" & " inner join product on toutreturndetail.PNO1=Product.pno1" & " where creditno in (select transferout.invno from transferout WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and toutreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " invdate < # " & p_Dt1 & "# " & " ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"
        packretstr = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail" & " inner join product on packreturndetail.PNO1=Product.pno1" & " where creditno in (select pack.invno from pack WHERE  (invdate < # " & p_Dt1 & "# ) and convert=false) " & " and " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and packreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " packreturndetail.status='F' GROUP BY packreturndetail.PNO1"

        processingstkout = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail" & " LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and processingoutdetail.OUTPNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " PROCESSING.dateofprocessing < # " & p_Dt1 & "# " & " GROUP BY outPNO1"

        processingstkin = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail" & " LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and processingINdetail.INPNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " PROCESSING.dateofprocessing < # " & p_Dt1 & "# " & " GROUP BY inPNO1"

        ' tzstr1 stacks opening stock and the 23 before-period movement queries. Each has the
        ' columns PNO1 and temp, so the outer query can sum them per product.
        tzstr1 = stocksop_str & " union all " & pur_str & " Union all " & cr_str & " Union all " & tin_str & " Union all " & hold_str & " Union all " & surplus_str & " Union all " & ST_sal_str & " Union all " & sample_str & " Union all " & tout_str & " Union all " & debit_str & " Union all " & purret_str & " Union all " & tret_str & " Union all " & breakage_str & " Union all " & short_str & " Union all " & rplcin_str & " Union all " & rplcout_str & " Union all " & release_str & " Union all " & pack_str & " Union all " & challan_str & " Union all " & salretstr & " Union all " & toutretstr & " Union all " & packretstr & " Union all " & processingstkout & " Union all " & processingstkin

        rs_rateval = Nothing
        rs_rateval = New ADODB.Recordset
        ' Error trapping is off for the two aggregate opens, so a failing query raises to the
        ' caller instead of leaving an empty balance or movement set.
        On Error GoTo 0
        ' rs_rateval has at most one row per pno1, and its temp2 is that product's opening
        ' balance. A product with no opening stock and no earlier movement has no row.
        rs_rateval.Open("Select pno1,sum(temp) as temp2 from (" & tzstr1 & ") group by pno1", cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' The period queries are rebuilt with the document date exposed as invdate and grouped by
        ' date and product. Each row is then one product's net movement for one kind of document
        ' on one date.
        pur_str = "select  purchase.sdate as invdate,purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail" & " inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and purchasedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY purchase.sdate,purchasedetail.PNO1"

        cr_str = "select  credit.creditdate as invdate,creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail" & " inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and creditdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and creditdetail.status='F' GROUP BY credit.creditdate,creditdetail.PNO1"

        tin_str = "select transferin.sdate as invdate,transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail" & " inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and transferindetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " ) GROUP BY transferin.sdate,transferindetail.PNO1"
        hold_str = "select  hold.invdate,holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail" & " inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and holddetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY hold.invdate,holddetail.PNO1"
        surplus_str = "select  surplus.invdate,surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail" & " inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and surplusdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY surplus.invdate,surplusdetail.PNO1"
        ST_sal_str = "select sale.invdate,saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail" & " inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and saledetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY sale.invdate,saledetail.PNO1"
        sample_str = "select  sample.invdate,sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail" & " inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and sampledetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " )GROUP BY sample.invdate,sampledetail.PNO1"
        tout_str = "select  transferout.invdate,transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail" & " inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and transferoutdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY transferout.invdate,transferoutdetail.PNO1"
        debit_str = "select  debit.creditdate as invdate,debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail" & " inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and debitdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and debitdetail.status='F' GROUP BY debit.creditdate,debitdetail.PNO1"
        ' Here purchase and transfer-in returns are joined to their parent document and dated by
        ' its sdate. A return therefore lands on the parent document's day column.
        purret_str = "select  purchase.sdate as invdate,purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (purchase" & " inner join purreturndetail on purchase.sno=purreturndetail.creditno) inner join product on purreturndetail.PNO1=Product.pno1" & " where Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and purreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and purreturndetail.status='F' GROUP BY purchase.sdate,purreturndetail.PNO1"
        tret_str = "select  transferin.sdate as invdate,tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (transferin" & " inner join tinreturndetail on transferin.sno=tinreturndetail.creditno) inner join product on tinreturndetail.PNO1=Product.pno1" & " where Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and tinreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and tinreturndetail.status='F' GROUP BY transferin.sdate,tinreturndetail.PNO1"
        breakage_str = "select  breakage.invdate,breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail" & " inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and breakagedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY breakage.invdate,breakagedetail.PNO1"
        short_str = "select  shortage.invdate,shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail" & " inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1 " & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and shortagedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " ) GROUP BY shortage.invdate,shortagedetail.PNO1"
        rplcin_str = "select replacein.creditdate as invdate,replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail" & " inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and replaceindetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  and replaceindetail.status='F' GROUP BY replacein.creditdate,replaceindetail.PNO1"

        rplcout_str = "select  replaceout.invdate,replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail" & " inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and replaceoutdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY replaceout.invdate,replaceoutdetail.PNO1"

        release_str = "select  release.invdate,releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail" & " inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and releasedetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY release.invdate,releasedetail.PNO1"
        pack_str = "select  pack.invdate,packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail" & " inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and packdetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY pack.invdate,packdetail.PNO1"
        challan_str = "select challan.sdate as invdate,challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail" & " inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and challandetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & "sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & "  GROUP BY challan.sdate,challandetail.PNO1"


        ' Sales returns take the original sale's invdate, so a return shows on the day of that
        ' sale, not on a day of its own. Transfer-out and pack returns below are dated the same
        ' way from their parent.
        salretstr = "select  sale.invdate,salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from (sale inner join salesreturndetail" & " on sale.invno=salesreturndetail.creditno) inner join product on salesreturndetail.PNO1=Product.pno1" & " where  Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and salesreturndetaiL.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and salesreturndetaiL.status='F' GROUP BY sale.invdate,salesreturndetaiL.PNO1"

        toutretstr = "select  transferout.invdate,toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from (transferout" & " inner join toutreturndetail on transferout.invno=toutreturndetail.creditno) inner join product on toutreturndetail.PNO1=Product.pno1" & " where creditno in (select transferout.invno from transferout WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and toutreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " ) and toutreturndetail.status='F' GROUP BY transferout.invdate,toutreturndetail.PNO1"

        ' Pack returns use pack.invdate and, as before the period, count only packs with convert
        ' false.
        packretstr = "select  pack.invdate,packreturndetail.PNO1,sum(quantity+quantityfree) as temp from (pack" & " inner join packreturndetail on pack.invno=packreturndetail.creditno) inner join product on packreturndetail.PNO1=Product.pno1" & " where pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " and pack.convert=false and " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and packreturndetail.PNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " packreturndetail.status='F' GROUP BY pack.invdate,packreturndetail.PNO1"

        ' Processing rows are dated by PROCESSING.dateofprocessing and keep the same signs as in
        ' the period queries above.
        processingstkout = "select  PROCESSING.dateofprocessing as invdate,outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail" & " LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and processingoutdetail.OUTPNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY PROCESSING.dateofprocessing,outPNO1"

        processingstkin = "select  PROCESSING.dateofprocessing as invdate,inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail" & " LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1" & " WHERE " & "Product.groupname " & "IN" & "(" & G_TPROD2 & ")" & " and processingINdetail.INPNO1 " & "IN" & "(" & P_TPROD1 & ")" & " AND " & " PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " GROUP BY PROCESSING.dateofprocessing,inPNO1"

        ' Every branch of tzstr2 must keep the same three columns in the same order (invdate,
        ' pno1, temp), because UNION ALL matches columns by position.
        tzstr2 = pur_str & " Union all " & cr_str & " Union all " & tin_str & " Union all " & hold_str & " Union all " & surplus_str & " Union all " & ST_sal_str & " Union all " & sample_str & " Union all " & tout_str & " Union all " & debit_str & " Union all " & purret_str & " Union all " & tret_str & " Union all " & breakage_str & " Union all " & short_str & " Union all " & rplcin_str & " Union all " & rplcout_str & " Union all " & release_str & " Union all " & pack_str & " Union all " & challan_str & " Union all " & salretstr & " Union all " & toutretstr & " Union all " & packretstr & " Union all " & processingstkout & " Union all " & processingstkin

        Dim rs_amtval As New ADODB.Recordset
        Dim stkcost_amt As Double

        rs_amtval = Nothing
        rs_amtval = New ADODB.Recordset
        ' rs_amtval holds, for each product and date, the net movement temp2 across all document
        ' types. For example, a sale of 3 and a purchase of 5 for one product on the same date
        ' give temp2 = 2.
        rs_amtval.Open("Select invdate,pno1,sum(temp) as temp2 from (" & tzstr2 & ") group by invdate,pno1", cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Errors are skipped again for the grid-filling loop and the cleanup after it.
        On Error Resume Next

        If rs_product.RecordCount > 0 Then

            rs_product.MoveFirst()
        End If
        temp_arrcol = 1

        Dim rscont_temp As Object
        ' Each product fills one grid row, in pname order, and temp_arrcol is the index of the row
        ' being written.
        Do While rs_product.EOF = False
            ' AbsolutePosition is 1 for the first product, which opens the progress window. For
            ' later products pmsProcessStatus is consulted; a True result closes the recordsets
            ' and the connection and leaves the sub with the grid partly filled.
            trancount = rs_product.AbsolutePosition
            innertrancount = trancount

                c_val = "PRODUCT WISE DAY WISE STOCK REPORT From " & cdt1 & " To " & cdt2

                ' gtotal keeps the value returned by pmsSetProcess. The same value is passed to
                ' pmsProcessStatus for each later product and finally to pmsCloseProcess.
                If Val(innertrancount) = 1 Then

                    gtotal = pmsSetProcess("Please Wait !!! Preparing Report.....", c_val)

                Else

                    If pmsProcessStatus(gtotal, "") Then
                        rs_amtval.Close()
                        rs_rateval.Close()
                        rs_product.Close()
                        cn.Close()
                        Exit Sub
                    End If

                End If


                tmpstr = "Gathering Information....."

                std_row = 0

                ' noofcase is the divisor used when chkval is True. Val turns a NULL or
                ' non-numeric value into 0, and those products then show 0 in case mode.
                std_row = Val(rs_product.Fields("noofcase").Value)

                ' Column 0 of the current row receives the product name.
                myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, 0, rs_product.Fields("pname").Value)


                ' Filtering on the unquoted pno1 narrows both recordsets to the current product.
                ' The filters are cleared at the end of the row, so the next product is filtered
                ' from the full sets.
                rs_rateval.Filter = "pno1=" & rs_product.Fields("pno1").Value
                rs_amtval.Filter = "pno1=" & rs_product.Fields("pno1").Value

                Dim invstk_rate2 As Boolean
                ' After the filter, RecordCount is 1 when the product has an opening balance row
                ' and 0 otherwise. With 0, column 1 stays empty and the balance starts at 0.
                If rs_rateval.RecordCount > 0 Then

                    ' The opening balance is written into the first day column as a seed. The day
                    ' loop reads each cell before overwriting it, so column 1 contributes this
                    ' balance while later, still empty cells add 0. The cell is then replaced by
                    ' the end-of-day stock.
                    myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, 1, rs_rateval.Fields("temp2").Value)
                End If

                aa = vremrow

                ' pvaltotval is the running stock in base units. It is carried from one day column
                ' to the next and reset to 0 after the row.
                Do While aa <= Total

                    ' Reading the cell is how the opening balance enters the running total. For
                    ' day columns after the first, the cell is still empty and Val gives 0.
                    tot_amount = myform.MSHFlexGrid1.get_TextMatrix(temp_arrcol, aa)
                    pvaltotval = pvaltotval + Val(tot_amount)

                    ' With no movement rows for the product, every day shows the carried balance.
                    If rs_amtval.RecordCount > 0 Then

                        ' The product's movement rows are rescanned from the top for every day
                        ' column, stopping at the first row whose date equals the column's date.
                        rs_amtval.MoveFirst()
                        invstk_rate2 = False

                        Do While rs_amtval.EOF = False

                            vinvdt = myform.MSHFlexGrid1.get_TextMatrix(0, aa)
                            ' The header text is parsed back with CDate, and the movement date
                            ' goes through the same "dd MMM yy" format. Any time part is dropped,
                            ' so both sides compare as whole days under the current culture's
                            ' parsing.
                            If CDate(vinvdt) = CDate(Format(rs_amtval.Fields("invdate").Value, "dd MMM yy")) Then

                                invstk_rate2 = True

                                ' Leaving the loop keeps rs_amtval on the matching row, so the
                                ' temp2 read below belongs to this day.
                                Exit Do

                            End If


                            rs_amtval.MoveNext()
                        Loop


                        ' A matched row means the product moved on this day, so its net movement
                        ' is added to the balance before the value is displayed.
                        If invstk_rate2 = True Then
                            ' chkval selects case mode, where the display is divided by noofcase.
                            ' When it is False the display is in base units.
                            If chkval = True Then
                                If Val(std_row) > 0 Then
                                    ' The running balance stays in base units, and only the
                                    ' displayed value is divided by noofcase. Example: opening 10,
                                    ' noofcase 4 and a movement of -3 give pvaltotval 7, shown as
                                    ' 1.75. A later day with +5 gives 12, shown as 3.00.
                                    pvaltotval = Val(pvaltotval) + rs_amtval.Fields("temp2").Value
                                    ' The format "########0.00" keeps two decimals and uses no
                                    ' thousands separator.
                                    myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, Format(Val(pvaltotval) / Val(std_row), "########0.00"))

                                    inventory(aa) = inventory(aa) + Val(pvaltotval) / Val(std_row)

                                Else
                                    ' A product with noofcase 0 shows 0 in case mode and adds
                                    ' nothing to that day's total.
                                    myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, 0)

                                End If
                            Else
                                ' In unit mode the cell receives the new balance, and the value is
                                ' read back from the cell into pvaltotval, so the grid text itself
                                ' carries the balance. Example: opening 10 and a movement of -3
                                ' write 7. A following day without movement reads 0 from its empty
                                ' cell, keeps 7 and writes 7.
                                myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, Val(pvaltotval) + rs_amtval.Fields("temp2").Value)
                                tot_amount = myform.MSHFlexGrid1.get_TextMatrix(temp_arrcol, aa)
                                pvaltotval = Val(tot_amount)

                                inventory(aa) = inventory(aa) + Val(pvaltotval)
                            End If
                        Else

                            ' A day without movement for this product shows the carried balance,
                            ' converted to cases in case mode, and still counts toward the day's
                            ' total.
                            If chkval = True Then
                                If Val(std_row) > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, Format(Val(pvaltotval) / Val(std_row), "########0.00"))
                                    inventory(aa) = inventory(aa) + Val(pvaltotval) / Val(std_row)

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, 0)

                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, Val(pvaltotval))
                                inventory(aa) = inventory(aa) + Val(pvaltotval)
                            End If
                        End If

                    Else

                        ' This branch covers a product with no movement anywhere in the period, so
                        ' every day shows its opening balance.
                        If chkval = True Then
                            If Val(std_row) > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, Format(Val(pvaltotval) / Val(std_row), "########0.00"))
                                inventory(aa) = inventory(aa) + Val(pvaltotval) / Val(std_row)

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, 0)

                            End If
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, Val(pvaltotval))
                            inventory(aa) = inventory(aa) + Val(pvaltotval)
                        End If


                    End If

                    aa = aa + 1
                Loop
                ' Resetting here keeps one product's balance from leaking into the next row.
                pvaltotval = 0
                rs_rateval.Filter = ADODB.FilterGroupEnum.adFilterNone
                rs_amtval.Filter = ADODB.FilterGroupEnum.adFilterNone


                ' The next row index is the current row count, and then one row is added. After
                ' the last product one empty row remains; with n products it is row n + 1.
                temp_arrcol = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1


            rs_product.MoveNext()

        Loop
        ' That empty row's index less one is the product count. With 5 products temp_arrcol is 6
        ' here, so the TOTAL label reads "TOTAL:5".
        rscont_temp = temp_arrcol - 1

        ' The totals go one row below the empty row, which leaves a blank row between the products
        ' and the TOTAL row.
        temp_arrcol = myform.MSHFlexGrid1.rows

        'end total
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

        ' CellBackColor and CellFontBold act on the current cell, so Row and Col are set before
        ' each cell is styled.
        myform.MSHFlexGrid1.row = temp_arrcol
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.cellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, 0, "TOTAL:" & Val(rscont_temp))
        aa = vremrow

        ' Each day column of the TOTAL row is styled yellow and bold before its total is written.
        Do While aa <= Total
            myform.MSHFlexGrid1.row = temp_arrcol
            myform.MSHFlexGrid1.col = aa
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.cellFontBold = True

            ' Each total is the sum of the values shown in that column, in cases when chkval is
            ' True and in units otherwise, formatted to two decimals.
            myform.MSHFlexGrid1.set_TextMatrix(temp_arrcol, aa, Format(Val(inventory(aa)), "########0.00"))


            aa = aa + 1
        Loop


        ' One more empty row is added below the TOTAL row.
        temp_arrcol = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1


        ' Each recordset is closed only when its State is open, because ADO raises an error when
        ' Close is called on a recordset that is not open. The variable is then released.
        If Not IsNothing(rs_amtval) Then
            If rs_amtval.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_amtval.Close()
            End If
            rs_amtval = Nothing
        End If

        If Not IsNothing(rs_rateval) Then
            If rs_rateval.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_rateval.Close()
            End If
            rs_rateval = Nothing
        End If

        If Not IsNothing(rs_product) Then
            If rs_product.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_product.Close()
            End If
            rs_product = Nothing
        End If

        If Not IsNothing(rs_purchase) Then
            If rs_purchase.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_purchase.Close()
            End If
            rs_purchase = Nothing
        End If

        If Not IsNothing(rs_sale) Then
            If rs_sale.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_sale.Close()
            End If
            rs_sale = Nothing
        End If

        If Not IsNothing(rs_rep) Then
            If rs_rep.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_rep.Close()
            End If
            rs_rep = Nothing
        End If

        If Not IsNothing(rs_product) Then
            If rs_product.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_product.Close()
            End If
            rs_product = Nothing
        End If

        If Not IsNothing(rs_sample) Then
            If rs_sample.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_sample.Close()
            End If
            rs_sample = Nothing
        End If

        If Not IsNothing(rs_product) Then
            If rs_product.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_product.Close()
            End If
            rs_product = Nothing
        End If

        If Not IsNothing(rs_release) Then
            If rs_release.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_release.Close()
            End If
            rs_release = Nothing
        End If

        If Not IsNothing(rs_challan) Then

            If rs_challan.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_challan.Close()
            End If

            rs_challan = Nothing
        End If

        If Not IsNothing(rs_pack) Then

            If rs_pack.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_pack.Close()
            End If

            rs_pack = Nothing
        End If

        If Not IsNothing(rs_pret) Then
            If rs_pret.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_pret.Close()
            End If
            rs_pret = Nothing
        End If

        If Not IsNothing(rs_ss) Then
            If rs_ss.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_ss.Close()
            End If
            rs_ss = Nothing
        End If

        If Not IsNothing(rs_credit) Then
            If rs_credit.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_credit.Close()
            End If
            rs_credit = Nothing
        End If

        If Not IsNothing(rs_debit) Then
            If rs_debit.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_debit.Close()
            End If
            rs_debit = Nothing
        End If

        If Not IsNothing(rs_purrepl) Then
            If rs_purrepl.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_purrepl.Close()
            End If
            rs_purrepl = Nothing
        End If

        If Not IsNothing(rs_tin) Then
            If rs_tin.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_tin.Close()
            End If
            rs_tin = Nothing
        End If

        If Not IsNothing(rs_nsale) Then
            If rs_nsale.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_nsale.Close()
            End If
            rs_nsale = Nothing
        End If

        If Not IsNothing(rs_tret) Then
            If rs_tret.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_tret.Close()
            End If
            rs_tret = Nothing
        End If

        If Not IsNothing(rs_breakage) Then
            If rs_breakage.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_breakage.Close()
            End If
            rs_breakage = Nothing
        End If

        If Not IsNothing(rs_replout) Then
            If rs_replout.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_replout.Close()
            End If
            rs_replout = Nothing
        End If


        If Not IsNothing(rs_processing_out) Then
            If rs_processing_out.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_processing_out.Close()
            End If
            rs_processing_out = Nothing
        End If

        If Not IsNothing(rs_processing_in) Then
            If rs_processing_in.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs_processing_in.Close()
            End If
            rs_processing_in = Nothing
        End If

        ' myform arrived ByVal, so this clears only the local reference. The caller's form stays
        ' on screen with the finished grid.
        myform = Nothing

        If Not IsNothing(rs) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
        End If

        ' Closes the progress window opened by pmsSetProcess for the first product.
        pmsCloseProcess(gtotal)

        ' The connection is closed only after the recordsets that used it have been closed.
        cn.Close()

        ' Setting every recordset variable to Nothing drops the remaining references to the ADO
        ' objects declared at the start.
        rs = Nothing
        rs_ss = Nothing
        rs_rep = Nothing
        rs_sample = Nothing
        rs_product = Nothing
        rs_sale = Nothing
        rs_salert = Nothing
        rs_purchase = Nothing
        rs_credit = Nothing
        rs_debit = Nothing
        rs_purrepl = Nothing
        rs_replout = Nothing
        rs_tout = Nothing
        rs_toutrt = Nothing
        rs_tin = Nothing
        rs_sr = Nothing
        rs_tret = Nothing
        rs_pret = Nothing
        rs_nsale = Nothing
        rs_packreturn = Nothing
        rs_stockop = Nothing
        rs_surplus = Nothing
        rs_shortage = Nothing
        rs_hold = Nothing
        rs_challan = Nothing
        rs_release = Nothing
        rs_pack = Nothing
        rs_breakage = Nothing
        rs_processing_in = Nothing
        rs_processing_out = Nothing


        ' A forced collection lets the released ADO wrapper objects be reclaimed now, rather than
        ' at some later collection.
        System.GC.Collect()

    End Sub


End Class
