Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4

	''' <summary>
	''' Fills myform's MSHFlexGrid1 with a day-by-day stock register from cdt1 to cdt2 for each
	''' product in P_TPROD1, reading the database at constring through ADO. P_TPROD1, P_TPROD2 and
	''' P_TPROD3 are comma-separated lists read in parallel by position: product numbers used in SQL
	''' IN lists and filters, display names, and per-product divisors applied when chkval is True.
	''' G_DWN2 is pasted into the godown filters. p_Dt1 and p_Dt2 bound only the first query, which
	''' decides the columns. trans chooses whether days with no movement keep a row of their own.
	''' </summary>
	Public Sub MR_STOCKRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal trans As Integer, ByVal chkval As Boolean, ByVal P_TPROD3 As String, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Any runtime error here, such as a failed query, a DBNull in arithmetic or a member
		' missing on the late-bound myform, resumes at the next statement. The method therefore
		' does not pass ordinary errors to its caller, and a failed step leaves its variables
		' holding whatever they had before.
		On Error Resume Next
		Dim clg As New clsPmsErrorLog
		Dim cn As New Connection
		' This one connection serves every recordset below. It is closed either on the cancel path
		' or at the end of the method.
		cn.Open(constring)
		' gd ends up holding the number of godown rows, which alone decides whether godown
		' filtering applies.
		Dim rscount, gd As Object
		rscount = 0
		Dim stropb1, stropb2, stropb3, stropb4, stropb5, stropb6, stropb7, stropb8, stropb9, stropb10, stropb11, stropb12, stropb13, stropb14, stropb15, stropb16, stropb17, stropb18, stropb19, stropb20, stropb21, stropb22, stropb23, stropb24, stropb26, stropb27 As Object
		Dim stropopr, strsqlstktran, strsqlstktran0, strsqlf, strsql, x, bardt, strstkin, strstkout, strstkop, pidx As Object
		Dim from_date, to_date As Date
		Dim i, y, cnt As Integer
		Dim rptDescription, ansdesc As String
		Dim proc, proccount As Integer
		Dim thermwidth, countrec As Long
		Dim tmpsql, strtrin, strcrin, strsurin, strtrout, strsmpout, strdbout, strshtout, strbrkout, strhldout, strchallanin, strsrin, strtrrin, strrelin, strrplin, strrplout, strtinrout, strprout, strpkrin, strprocout, stropqty As String
		Dim strprocessingin, strprocessingout, strpackret, strtransferreturn, strsalesreturn, strchallan, strpack, strrelease, stropbout, stropbin, strshort, strbreak, strtinrt, strpurrt, strdebit, strtransferout, strsample, strsales, strsurplus, strholding, strtransferin, strcredit, strpurchase, strfinal, stropening As String
		Dim op2, op1, qty12, qty13, qty14, qty15, totqty As Double
		Dim fnestr, dtcond, tmpstr1, ondate, tmpstr As String
		Dim routfound, rinfound As Boolean
		Dim FilterArr(), FilterArr1(), FilterArr2() As String
		Dim rsallout, rsallin, popnew, rsLastTrn, rs1, rs2, rs3, rs4, rs5, rs6, rsstktrans, rs7, rs8, rs9, rs10, rs11, rs12, rs13, rs14, rs15, rs16, rs17, rs18, rs19, rs20, rs21 As New Recordset

		Dim rsgdn As New Recordset
		rsgdn = Nothing
		rsgdn = New Recordset
		' A static cursor makes RecordCount an actual count. Only the number of godowns matters
		' here, not their names.
		rsgdn.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		If rsgdn.RecordCount > 0 Then
			gd = 0
			gd = rsgdn.RecordCount
		Else
			gd = 0
		End If
		' The godown recordset is closed at once because it is not needed after the count.
		If rsgdn.State = 1 Then rsgdn.Close()
		' When at least one godown exists, each stropb fragment limits its own table's godownname
		' to G_DWN2, which must already be valid text for inside IN (…), for example
		' comma-separated quoted names. Stock transfers get two fragments: stropb26 matches the
		' receiving godown (ToGno) and stropb27 the sending one (FromGno). This is what makes a
		' transfer an inward or an outward movement for the chosen godowns. With no godown rows
		' every fragment is empty and no godown condition is added.
		If Val(gd) > 0 Then
			stropb1 = " And prodstockopening.godownname in (" & G_DWN2 & ")"
			stropb2 = " and purchasedetail.godownname In (" & G_DWN2 & ") "
			stropb3 = " And creditdetail.godownname In (" & G_DWN2 & ") "
			stropb4 = " and transferindetail.godownname in (" & G_DWN2 & ") "
			stropb5 = " and holddetail.godownname in (" & G_DWN2 & ") "
			stropb6 = " and surplusdetail.godownname in (" & G_DWN2 & ") "
			stropb7 = " and saledetail.godownname in (" & G_DWN2 & ") "
			stropb8 = " and sampledetail.godownname in (" & G_DWN2 & ") "
			stropb9 = " and transferoutdetail.godownname in (" & G_DWN2 & ") "
			stropb10 = " and debitdetail.godownname in (" & G_DWN2 & ") "
			stropb11 = " and purreturndetail.godownname in (" & G_DWN2 & ") "
			stropb12 = " and tinreturndetail.godownname in (" & G_DWN2 & ") "
			stropb13 = " and breakagedetail.godownname in (" & G_DWN2 & ") "
			stropb14 = " and shortagedetail.godownname in (" & G_DWN2 & ") "
			stropb15 = " and replaceindetail.godownname in (" & G_DWN2 & ") "
			stropb16 = " and replaceoutdetail.godownname in (" & G_DWN2 & ") "
			stropb17 = " and releasedetail.godownname in (" & G_DWN2 & ") "
			stropb18 = " and packdetail.godownname in (" & G_DWN2 & ") "
			stropb19 = " and challandetail.godownname in (" & G_DWN2 & ") "
			stropb20 = " and salesreturndetaiL.godownname in (" & G_DWN2 & ") "
			stropb21 = " and toutreturndetail.godownname in (" & G_DWN2 & ") "
			stropb22 = " and packreturndetail.godownname in (" & G_DWN2 & ") "
			stropb23 = " and processingoutdetail.godownname in (" & G_DWN2 & ") "
			stropb24 = " and processingINdetail.godownname in (" & G_DWN2 & ") "
			stropb26 = " and stocktransfer.ToGno in (" & G_DWN2 & ") "
			stropb27 = " and stocktransfer.FromGno in (" & G_DWN2 & ") "
		Else
			stropb1 = ""
			stropb2 = ""
			stropb3 = ""
			stropb4 = ""
			stropb5 = ""
			stropb6 = ""
			stropb7 = ""
			stropb8 = ""
			stropb9 = ""
			stropb10 = ""
			stropb11 = ""
			stropb12 = ""
			stropb13 = ""
			stropb14 = ""
			stropb15 = ""
			stropb16 = ""
			stropb17 = ""
			stropb18 = ""
			stropb19 = ""
			stropb20 = ""
			stropb21 = ""
			stropb22 = ""
			stropb23 = ""
			stropb24 = ""
			stropb26 = ""
			stropb27 = ""
		End If
		' Heading captions go into Arr starting at index 1. At most eight are used: six fixed and
		' two optional.
		Dim Arr(100)

		' Period totals for every "other" movement type over p_Dt1..p_Dt2, across all products in
		' P_TPROD1. They are used only to decide whether the OTHER IN and OTHER OUT columns exist.
		' Each SELECT returns the same six columns, with literal zeros where a column does not
		' apply, so they can be stacked with UNION ALL. Inward types fill INQTY/INAMT and outward
		' types fill OUTQTY/OUTAMT. The STOCK.batchno condition in WHERE keeps only detail lines
		' whose product and batch are both found in STOCK.
		strtrin = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TRANSFERINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb4 & " and sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and STOCK.batchno=TRANSFERINDETAIL.batchno  "
		' Credit lines count only with status 'F'. The same status test applies to debit,
		' sales-return, transfer-return, replace-in, tin-return, purchase-return and pack-return
		' lines below.
		strcrin = "select 0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where CREDITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb3 & " and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno  "
		strsurin = "select 0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SURPLUSDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb6 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SURPLUSDETAIL.batchno  "
		' Outward quantities for transfers out and samples include repqty as well as the billed
		' and free quantities.
		strtrout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TransferoutDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb9 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and STOCK.batchno=TRANSFEROUTDETAIL.batchno  "
		strsmpout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SAMPLEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb8 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SAMPLEDETAIL.batchno  "
		strdbout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where DEBITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb10 & " and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno  "
		strshtout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where  SHORTAGEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb14 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=SHORTAGEDETAIL.batchno  "
		strbrkout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & stropb13 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=breakagedetail.batchno  "
		strhldout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where holddetail.PNO1 IN(" & P_TPROD1 & ") " & stropb5 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=holddetail.batchno  "
		' Sales returns join to sale through creditno and use that sale's invdate as their date.
		strsrin = "select 0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SALESRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb20 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno  "
		strtrrin = "select 0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TOUTRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb21 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno    "
		strrelin = "select 0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where RELEASEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb17 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=RELEASEDETAIL.batchno  "
		strrplin = "select 0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where REPLACEINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb15 & " and creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno  "
		strrplout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb16 & " and invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and STOCK.batchno=replaceoutdetail.batchno  "
		' Tin returns and purchase returns have no date of their own here. They use the sdate of
		' the parent transferin or purchase document.
		strtinrout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TinReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & stropb12 & " and transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno     "
		strprout = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PurReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & stropb11 & " and purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno   "
		' Pack returns are further limited to packs with convert=false.
		strpkrin = "select 0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & stropb22 & " and pACK.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno  "
		' Processing output (outpno1) is stock produced, so it goes in the IN columns even though
		' the variable name says out. The next query, stropopr, treats processing input (inpno1)
		' as OUT. Both take their date from PROCESSING.dateofprocessing, joined on the processing
		' name.
		strprocout = "select 0 AS OQTY,0 AS OAMT, sum(processingoutdetail.outpno1qty) as INQTY, sum(processingoutdetail.outpno1qty*processingOUTdetail.rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGOUTDETAIL.outpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGOUTDETAIL.outpno1 IN(" & P_TPROD1 & ") " & stropb23 & " and PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and STOCK.batchno=PROCESSINGOUTDETAIL.batchno   "
		stropopr = "select 0 AS OQTY,0 AS OAMT, 0 as INQTY, 0 as INAMT,sum(processingINdetail.INpno1qty) AS OUTQTY,sum(processingINdetail.INpno1qty*processingINdetail.rate) AS OUTAMT from ((processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGINDETAIL.INpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGINDETAIL.inpno1 IN(" & P_TPROD1 & ") " & stropb24 & " and PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and STOCK.batchno=PROCESSINGINDETAIL.batchno   "
		' Stock transfers carry no rate here, so both amount columns are zero. Rows whose ToGno is
		' in the list give INQTY2, and rows whose FromGno is in the list give OUTQTY2. With no
		' godowns defined both fragments are empty, so each transfer in range is counted once as
		' in and once as out.
		strsqlstktran = " SELECT 0 AS OQTY2,0 AS OAMT2, Sum(StockTransfer.quantity) as INQTY2, 0 as INAMT2,0 AS OUTQTY2,0 AS OUTAMT2 " & _
					  "FROM StockTransfer  LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
					  "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stropb26 & " and StockTransfer.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
		strsqlstktran0 = " SELECT 0 AS OQTY2,0 AS OAMT2,0 AS INQTY2,0 AS INAMT2,Sum(StockTransfer.quantity) as OUTQTY2,0 as OUTAMT2 " & _
						 "FROM StockTransfer LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
						 "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stropb27 & " and StockTransfer.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"

		' Folds the two transfer SELECTs into one row under the shared six column names so it can
		' join the main UNION ALL.
		strsqlf = "SELECT sum(OQTY2) as OQTY,sum(OAMT2) as OAMT,sum(INQTY2) as INQTY,sum(INAMT2) as INAMT,sum(OUTQTY2) as OUTQTY,sum(OUTAMT2) as OUTAMT from(" & strsqlstktran & " union all " & strsqlstktran0 & ")"

		' Purchases, challans, sales and packs are not part of this union. They feed the main IN
		' QTY and OUT QTY columns through rsallin and rsallout further down.
		strfinal = strtrin & " UNION ALL " & strcrin & " UNION ALL " & strsurin & " UNION ALL " & strtrout & " UNION ALL " & strsmpout & " UNION ALL " & strdbout & " UNION ALL " & strshtout & " UNION ALL " & strbrkout & " UNION ALL " & strhldout & " UNION ALL " & strsrin & " UNION ALL " & strtrrin & " UNION ALL " & strrelin & " UNION ALL " & strrplin & " UNION ALL " & strrplout & " UNION ALL " & strtinrout & " UNION ALL " & strprout & " UNION ALL " & strpkrin & " UNION ALL " & strprocout & " UNION ALL " & stropopr & " UNION ALL " & strsqlf
		rsstktrans = Nothing
		rsstktrans = New Recordset
		' The outer query collapses every stream into a single row holding total other-inward and
		' other-outward quantity.
		strsql = "Select sum(INQTY) as INQTY2,sum(OUTQTY) as OUTQTY2 from(" & strfinal & ")"
		rsstktrans.Open(strsql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		rinfound = False
		routfound = False
		' A flag turns on only when its total is above zero. An empty period, or sums that are all
		' null, leave both flags False, and the optional columns are then never created. The same
		' flags later decide which data cells get written, which keeps headings and data in step.
		If rsstktrans.State = 1 Then
			If rsstktrans.RecordCount > 0 Then
				If Val(rsstktrans.Fields("INQTY2").Value) > 0 Then
					If Not IsDBNull(rsstktrans.Fields("INQTY2").Value) Then
						rinfound = True
					End If
				End If
				If Val(rsstktrans.Fields("OUTQTY2").Value) > 0 Then
					If Not IsDBNull(rsstktrans.Fields("OUTQTY2").Value) Then
						routfound = True
					End If
				End If
			Else
				rsstktrans.Close()
			End If
		End If
		If rsstktrans.State = 1 Then rsstktrans.Close()

		'********** CREATE HEADING FOR ROWS
		i = 1
		' i ends as the column count: 6 with neither optional column, 7 with one, 8 with both.
		' Example: rinfound True and routfound False give DATE, OP STOCK, IN QTY, OTHER IN, TOTAL
		' STOCK, OUT QTY, CLOSING STOCK, so i = 7.
		Arr(i) = "DATE"
		i = i + 1
		Arr(i) = "OP STOCK"
		i = i + 1
		Arr(i) = "IN QTY"
		' OTHER IN sits directly after IN QTY, and the data loop writes qty12 into that same
		' position.
		If rinfound = True Then
			i = i + 1
			Arr(i) = "OTHER IN "
		End If
		i = i + 1
		Arr(i) = "TOTAL STOCK"
		i = i + 1
		Arr(i) = "OUT QTY"
		' OTHER OUT sits directly after OUT QTY, matching where qty14 is written.
		If routfound = True Then
			i = i + 1
			Arr(i) = "OTHER OUT"
		End If
		i = i + 1
		Arr(i) = "CLOSING STOCK"
		'************ FIX NO OF ROWS IN MSFLEXGRID
		myform.MSHFlexGrid1.rows = 3
		'************ FIX NO OF COLUMNS IN MSFLEXGRID
		myform.MSHFlexGrid1.set_Cols(i)
		' Arr index cnt goes to grid column cnt-1 in header row 0.
		For cnt = 1 To i
			myform.MSHFlexGrid1.set_TextMatrix(0, cnt - 1, Arr(cnt).ToString)
		Next
		'************ SET COLUMN WIDTH AND ALIGNMENT
		x = 0
		' Column 0 holds product names and dates, so it is wider and uses alignment code 1. Every
		' quantity column below uses width 1500 and code 7. x advances in the same order as the
		' headings and skips the optional columns under the same flags, so each width lands on its
		' caption.
		myform.MSHFlexGrid1.set_Colwidth(x, 2800)
		myform.MSHFlexGrid1.set_ColAlignment(x, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 1)
		x = x + 1

		myform.MSHFlexGrid1.set_Colwidth(x, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(x, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 7)
		x = x + 1

		myform.MSHFlexGrid1.set_Colwidth(x, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(x, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 7)
		x = x + 1

		' Sized only when OTHER IN exists; otherwise x moves straight on to TOTAL STOCK.
		If rinfound = True Then
			myform.MSHFlexGrid1.set_Colwidth(x, 1500)
			myform.MSHFlexGrid1.set_ColAlignment(x, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 7)
			x = x + 1
		End If

		myform.MSHFlexGrid1.set_Colwidth(x, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(x, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 7)
		x = x + 1

		myform.MSHFlexGrid1.set_Colwidth(x, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(x, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 7)
		x = x + 1

		' Sized only when OTHER OUT exists, so CLOSING STOCK is always the last column set.
		If routfound = True Then
			myform.MSHFlexGrid1.set_Colwidth(x, 1500)
			myform.MSHFlexGrid1.set_ColAlignment(x, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 7)
			x = x + 1
		End If

		myform.MSHFlexGrid1.set_Colwidth(x, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(x, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(x, 7)

		' Row 0 becomes the fixed header. Rows 1 and 2 come from the earlier rows = 3: row 1 stays
		' empty and row 2 takes the first product name.
		myform.mshflexgrid1.fixedrows = 1
		With myform
			' The form is shown before the grid is filled.
			.Show()

			thermwidth = 1000
			bardt = bardt + 1
			' proccount is a local that starts at 0, so countrec is 1 on every call and the
			' progress window is opened each time. proc is the handle later passed to
			' pmsProcessStatus and pmsCloseProcess.
			proccount = proccount + 1
			countrec = proccount

			' The description and the label below show both dates as day/month/year.
			rptDescription = "Stock Register From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			If Val(countrec) = 1 Then
				proc = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", rptDescription)
			End If
			ansdesc = "Gathering Information....."
			' Rebuilds Label3's font with the same name and size, but bold.
			myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
			myform.Text = "STOCK REGISTER"
			myform.Label3.Text = "STOCK REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

			cnt = 1
			tmpstr = "purchaserate"

			tmpstr1 = P_TPROD1
			' The three lists are split on commas and read together by pidx, so they must have the
			' same number of entries in the same order. FilterArr2 is read only when chkval is
			' True.
			FilterArr = Split(P_TPROD1, ",")
			FilterArr1 = Split(P_TPROD2, ",")
			FilterArr2 = Split(P_TPROD3, ",")
			' y is the grid row currently being written. The first product name goes on row 2.
			y = 2
			' If pmsProcessStatus reports True for this handle, the progress window and the
			' connection are closed and the method returns before any per-product query runs. The
			' grid is then left with headings only.
			If pmsProcessStatus(proc, "") = True Then
				pmsCloseProcess(proc)
				cn.Close()
				Exit Sub
			End If

			' From here p_Dt1 holds cdt1 as month/day/year, the order Access/Jet reads #…# date
			' literals in. It is used for the "before start date" tests that build the opening
			' balance.
			p_Dt1 = Format(cdt1, "MM/dd/yy")
			'************ CREATE OPENING BALANCE RECORD FROM SALE REGISTER RECORD AND PURCHASE REGISTER RECORD
			stropening = "select PNO1,sum(quantity+quantityfree) as temp from prodstockopening WHERE prodstockopening.PNO1 IN(" & P_TPROD1 & ") " & stropb1 & "  GROUP BY PNO1"

			' Opening balance per product is the opening-stock rows from prodstockopening (with no
			' date limit) plus every movement dated before cdt1. Each SELECT returns PNO1 and a
			' signed temp: inward types are positive sums, and outward types are multiplied by -1,
			' so a plain sum per product gives stock on hand. Example: opening 50, earlier
			' purchases 120 and earlier sales 80 give 50 + 120 − 80 = 90.
			strpurchase = "select  PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & stropb2 & " AND  purchase.sdate < # " & p_Dt1 & "#  GROUP BY PNO1"
			strcredit = "select  PNO1,sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno WHERE creditdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb3 & " AND  credit.creditdate < # " & p_Dt1 & "#  and status='F' GROUP BY PNO1"
			strtransferin = "select PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno WHERE transferindetail.PNO1 IN(" & P_TPROD1 & ") " & stropb4 & " AND  (sdate < # " & p_Dt1 & "#  ) GROUP BY PNO1"
			' Holdings subtract quantity plus free quantity. Breakage, shortage, debit and
			' replace-out lines below subtract the same way.
			strholding = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from holddetail inner join hold on holddetail.invno = hold.invno WHERE PNO1 IN(" & P_TPROD1 & ") " & stropb5 & " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
			strsurplus = "select  PNO1,sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno WHERE surplusdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb6 & " AND invdate < # " & p_Dt1 & "#  GROUP BY PNO1"
			' Sales, samples and transfers out also subtract repqty.
			strsales = "select PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from saledetail inner join sale on saledetail.invno = sale.invno WHERE saledetail.PNO1 IN(" & P_TPROD1 & ") " & stropb7 & " AND sale.invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
			strsample = "select  PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno WHERE sampledetail.PNO1 IN(" & P_TPROD1 & ") " & stropb8 & " AND (invdate < # " & p_Dt1 & "#  )GROUP BY PNO1"
			strtransferout = "select  PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno WHERE transferoutdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb9 & " AND invdate < # " & p_Dt1 & "#    GROUP BY PNO1"
			strdebit = "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno WHERE debitdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb10 & " AND creditdate < # " & p_Dt1 & "#  and status='F' GROUP BY PNO1"
			' Purchase and tin returns are counted when their creditno is the sno of a document
			' dated before the start. The product and godown conditions sit inside that subquery
			' rather than in the outer WHERE.
			strpurrt = "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail where (creditno in (select purchase.sno from purchase WHERE purreturndetail.PNO1 IN(" & P_TPROD1 & ") " & stropb11 & " AND sdate < # " & p_Dt1 & "#  )) and status='F' GROUP BY PNO1"
			strtinrt = "select  PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin WHERE tinreturndetail.PNO1 IN(" & P_TPROD1 & ") " & stropb12 & " AND sdate < # " & p_Dt1 & "#  )) and status='F' GROUP BY PNO1"
			strbreak = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno WHERE breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & stropb13 & " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
			strshort = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  WHERE shortagedetail.PNO1 IN(" & P_TPROD1 & ") " & stropb14 & " AND (invdate < # " & p_Dt1 & "#  ) GROUP BY PNO1"
			' Replace-in lines add back quantity plus free quantity, but only with status 'F'.
			stropbin = "select PNO1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno WHERE replaceindetail.PNO1 IN(" & P_TPROD1 & ") " & stropb15 & " AND creditdate < # " & p_Dt1 & "#   and status='F' GROUP BY PNO1"
			stropbout = "select  PNO1,sum(quantity+freequantity)*(-1) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno WHERE  replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb16 & " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
			strrelease = "select  PNO1,sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno WHERE releasedetail.PNO1 IN(" & P_TPROD1 & ") " & stropb17 & " AND invdate < # " & p_Dt1 & "#  GROUP BY PNO1"
			' Packs subtract quantity, free and replacement quantity less convqty. Challans on the
			' next line add billed plus free less convqty.
			strpack = "select  PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from packdetail inner join pack on packdetail.invno = pack.invno WHERE packdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb18 & " AND invdate < # " & p_Dt1 & "#   GROUP BY PNO1"
			strchallan = "select PNO1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno WHERE challandetail.PNO1 IN(" & P_TPROD1 & ") " & stropb19 & " AND sdate < # " & p_Dt1 & "#   GROUP BY PNO1"
			' Sales returns and transfer-out returns add back stock when the return points at a
			' sale or transfer-out dated before the start.
			strsalesreturn = "select  PNO1,sum(quantity+quantityfree) as temp from salesreturndetail where creditno in (select sale.invno from sale WHERE salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") " & stropb20 & " AND invdate < # " & p_Dt1 & "#  ) and status='F' GROUP BY PNO1"
			strtransferreturn = "select  PNO1,sum(quantity+quantityfree) as temp from toutreturndetail where creditno in (select transferout.invno from transferout WHERE toutreturndetail.PNO1 IN(" & P_TPROD1 & ") " & stropb21 & " AND invdate < # " & p_Dt1 & "#  ) and status='F' GROUP BY PNO1"
			' Pack returns add back only returns against packs dated before the start with
			' convert=false.
			strpackret = "select  PNO1,sum(quantity+quantityfree) as temp from packreturndetail where creditno in (select pack.invno from pack WHERE  (invdate < # " & p_Dt1 & "# ) and convert=false)  and packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & stropb22 & " AND status='F' GROUP BY PNO1"

			' Processing output adds to stock and processing input subtracts. Each is aliased to
			' pno1 so it lines up with the other SELECTs in the union.
			strprocessingout = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname) WHERE processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") " & stropb23 & " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY outPNO1"
			strprocessingin = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname) WHERE processingINdetail.INPNO1 IN(" & P_TPROD1 & ") " & stropb24 & " AND PROCESSING.dateofprocessing < # " & p_Dt1 & "#  GROUP BY inPNO1"

			' Transfers into the listed godowns add and transfers out of them subtract. strstkop
			' nets the two per product, so they join the union as one more temp row per product.
			strstkin = " SELECT StockTransfer.pno1, Sum(StockTransfer.quantity) AS temp2 " & _
						  "FROM StockTransfer  LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
						  "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stropb26 & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "
			strstkout = " SELECT StockTransfer.pno1,Sum(StockTransfer.quantity)*(-1) AS temp2 " & _
						  "FROM StockTransfer LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
						  "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stropb27 & " and StockTransfer.sdate < # " & p_Dt1 & "# group by StockTransfer.pno1 "

			strstkop = "SELECT pno1,sum(temp2) AS temp from(" & strstkin & " union all " & strstkout & ") group by pno1"
			' Every part of the union returns PNO1 and temp in that order, which is all UNION ALL
			' needs.
			fnestr = stropening & " union all " & strpurchase & " Union all " & strcredit & " Union all " & strtransferin & " Union all " & strholding & " Union all " & strsurplus & " Union all " & strsales & " Union all " & strsample & " Union all " & strtransferout & " Union all " & strdebit & " Union all " & strpurrt & " Union all " & strtinrt & " Union all " & strbreak & " Union all " & strshort & " Union all " & stropbin & " Union all " & stropbout & " Union all " & strrelease & " Union all " & strpack & " Union all " & strchallan & " Union all " & strsalesreturn & " Union all " & strtransferreturn & " Union all " & strpackret & " Union all " & strprocessingout & " Union all " & strprocessingin & " Union all " & strstkop

			' Gives one row per product with op_qty. A product with no opening stock and no
			' earlier movement gets no row, and its opening stays 0 in the loop.
			stropqty = "select PNO1,sum(temp) as op_qty from (" & fnestr & ") GROUP BY PNO1 "
			popnew = Nothing
			popnew = New Recordset
			' Opened once with a static cursor, then narrowed per product with Filter instead of
			' being queried again.
			popnew.Open(stropqty, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

			'OTHER INWARD AND OUTWARD STOCK BY DATE
			strtrin = "select TRANSFERINDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,sdate as invdate from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TRANSFERINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb4 & "   and STOCK.batchno=TRANSFERINDETAIL.batchno group by TRANSFERINDETAIL.PNO1,sdate "
			strcrin = "select CREDITDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where CREDITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb3 & "  and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno group by CREDITDETAIL.PNO1,creditdate "
			' Surplus, transfer-out, sample, shortage, breakage, hold, sales-return,
			' transfer-return, release, replace-out and pack-return rows already have a field
			' named invdate. Credit, debit and replace-in rows alias creditdate, and processing
			' rows alias dateofprocessing.
			strsurin = "select SURPLUSDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SURPLUSDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb6 & " and STOCK.batchno=SURPLUSDETAIL.batchno group by SURPLUSDETAIL.PNO1,invdate "
			strtrout = "select transferoutdetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT,invdate from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TransferoutDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb9 & " and STOCK.batchno=TRANSFEROUTDETAIL.batchno group by TransferoutDETAIL.PNO1,invdate "
			strsmpout = "select sampledetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT,invdate from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SAMPLEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb8 & " and STOCK.batchno=SAMPLEDETAIL.batchno group by SAMPLEDETAIL.PNO1,invdate "
			strdbout = "select debitdetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT,creditdate as invdate from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where DEBITDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb10 & "  and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno group by DEBITDETAIL.PNO1,creditdate "
			strshtout = "select shortagedetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT,invdate from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where  SHORTAGEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb14 & "  and STOCK.batchno=SHORTAGEDETAIL.batchno group by SHORTAGEDETAIL.PNO1,invdate "
			strbrkout = "select breakagedetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT,invdate from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where breakagedetail.PNO1 IN(" & P_TPROD1 & ") " & stropb13 & " and STOCK.batchno=breakagedetail.batchno group by breakagedetail.PNO1,invdate "
			strhldout = "select holddetail.pno1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT,invdate from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where holddetail.PNO1 IN(" & P_TPROD1 & ") " & stropb5 & " and STOCK.batchno=holddetail.batchno group by holddetail.PNO1,invdate "
			strsrin = "select SALESRETURNDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where SALESRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb20 & " and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno group by SALESRETURNDETAIL.PNO1,invdate "
			strtrrin = "select TOUTRETURNDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TOUTRETURNDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb21 & " and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno   group by TOUTRETURNDETAIL.PNO1,invdate "
			strrelin = "select releasedetail.PNO1,0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where RELEASEDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb17 & " and STOCK.batchno=RELEASEDETAIL.batchno group by RELEASEDETAIL.PNO1,invdate "
			strrplin = "select replaceindetail.PNO1,0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where REPLACEINDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb15 & " and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno group by REPLACEINDETAIL.PNO1,creditdate "
			strrplout = "select replaceoutdetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT,invdate from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") " & stropb16 & " and STOCK.batchno=replaceoutdetail.batchno group by replaceoutdetail.PNO1,invdate "
			strtinrout = "select TinReturnDetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where TinReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & stropb12 & " and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno   group by TinReturnDetail.PNO1,sdate  "
			strprout = "select PurReturnDetail.PNO1,0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PurReturnDetail.PNO1 IN(" & P_TPROD1 & ") " & stropb11 & " and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno group by PurReturnDetail.PNO1,sdate  "
			strpkrin = "select packreturndetail.PNO1,0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where packreturndetail.PNO1 IN(" & P_TPROD1 & ") " & stropb22 & " and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno group by packreturndetail.PNO1,invdate "
			strprocout = "select processingoutdetail.outpno1 as pno1,0 AS OQTY,0 AS OAMT, sum(processingoutdetail.outpno1qty) as INQTY, sum(processingoutdetail.outpno1qty*processingOUTdetail.rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,dateofprocessing as invdate from ((processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGOUTDETAIL.outpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGOUTDETAIL.outpno1 IN(" & P_TPROD1 & ") " & stropb23 & "  and STOCK.batchno=PROCESSINGOUTDETAIL.batchno group by PROCESSINGOUTDETAIL.outpno1,dateofprocessing  "
			stropopr = "select processingINdetail.INpno1 as pno1,0 AS OQTY,0 AS OAMT, 0 as INQTY, 0 as INAMT,sum(processingINdetail.INpno1qty) AS OUTQTY,sum(processingINdetail.INpno1qty*processingINdetail.rate) AS OUTAMT,dateofprocessing as invdate from ((processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGINDETAIL.INpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSINGINDETAIL.inpno1 IN(" & P_TPROD1 & ") " & stropb24 & "  and STOCK.batchno=PROCESSINGINDETAIL.batchno group by PROCESSINGINDETAIL.inpno1,dateofprocessing  "
			strsqlstktran = " SELECT StockTransfer.pno1,0 AS OQTY2,0 AS OAMT2, Sum(StockTransfer.quantity) as INQTY2, 0 as INAMT2,0 AS OUTQTY2,0 AS OUTAMT2,StockTransfer.sdate as invdate " & _
						  "FROM StockTransfer  LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
						  "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stropb26 & " group by StockTransfer.pno1,StockTransfer.sdate "
			strsqlstktran0 = " SELECT StockTransfer.pno1,0 AS OQTY2,0 AS OAMT2,0 AS INQTY2,0 AS INAMT2,Sum(StockTransfer.quantity) as OUTQTY2,0 as OUTAMT2,StockTransfer.sdate as invdate " & _
							 "FROM StockTransfer LEFT JOIN stock ON (StockTransfer.pno1 = stock.pno1) AND (StockTransfer.batchno = stock.batchno)  " & _
							 "where StockTransfer.pno1 IN(" & P_TPROD1 & ") " & stropb27 & " group by StockTransfer.pno1,StockTransfer.sdate "
			' Nets the two transfer directions per product and date into the shared six-column
			' layout.
			strsqlf = "SELECT pno1,sum(OQTY2) as OQTY,sum(OAMT2) as OAMT,sum(INQTY2) as INQTY,sum(INAMT2) as INAMT,sum(OUTQTY2) as OUTQTY,sum(OUTAMT2) as OUTAMT,invdate from(" & strsqlstktran & " union all " & strsqlstktran0 & ")  group by pno1,invdate"
			strsql = strtrin & " UNION ALL " & strcrin & " UNION ALL " & strsurin & " UNION ALL " & strtrout & " UNION ALL " & strsmpout & " UNION ALL " & strdbout & " UNION ALL " & strshtout & " UNION ALL " & strbrkout & " UNION ALL " & strhldout & " UNION ALL " & strsrin & " UNION ALL " & strtrrin & " UNION ALL " & strrelin & " UNION ALL " & strrplin & " UNION ALL " & strrplout & " UNION ALL " & strtinrout & " UNION ALL " & strprout & " UNION ALL " & strpkrin & " UNION ALL " & strprocout & " UNION ALL " & stropopr & " UNION ALL " & strsqlf
			rsstktrans = Nothing
			rsstktrans = New Recordset
			' rsstktrans now holds per-product, per-date other-in and other-out quantities. These
			' are the source of qty12 and qty14 in the day loop.
			rsstktrans.Open(strsql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

			'PURCHASE STOCK
			tmpsql = "select  purchasedetail.PNO1,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum((qtybilled+qtyfree+qtyrepl)*Purchasedetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,purchase.sdate from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") " & stropb2 & " GROUP BY purchasedetail.PNO1,purchase.sdate"

			'CHALLAN INWARD STOCK
			strchallanin = "select CHALLANDETAIL.PNO1,0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,challan.sdate from ((challandetail inner join challan on challandetail.sno=challan.sno)inner JOIN PRODUCT ON CHALLANDETAIL.PNO1=PRODUCT.PNO1)  where CHALLANDETAIL.PNO1 IN(" & P_TPROD1 & ") " & stropb19 & " group by CHALLANDETAIL.PNO1,challan.sdate "

			' Purchases (billed, free and replacement) and challans (billed plus free less
			' convqty) per product and date form the main IN QTY stream. The union takes its
			' column names from the purchase SELECT, so the date is filtered under the name sdate.
			strfinal = tmpsql & " union all " & strchallanin

			rsallin = Nothing
			rsallin = New Recordset
			' This recordset is the source of qty13.
			rsallin.Open(strfinal, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

			'SALE AND PACK OUTWARD STOCK
			strfinal = ""
			' Sales and packs per product and date form the main OUT QTY stream, qty15, with pack
			' quantities reduced by convqty. The union is ordered by invdate.
			strfinal = " Select saledetail.pno1,Product.saleableno,product.pname,sum(Saledetail.quantity+freequantity+repqty) as outqty,sale.invdate   from (sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1 where saledetail.pno1 in(" & P_TPROD1 & ") " & stropb7 & " group by saledetail.pno1,Product.saleableno,product.pname ,sale.invdate "

			tmpsql = " Select packdetail.pno1,Product.saleableno,product.pname,sum(packdetail.quantity+freequantity+repqty-convqty) as outqty,pack.invdate   from ( pack left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1 where packdetail.pno1 in(" & P_TPROD1 & ") " & stropb18 & " group by packdetail.pno1,Product.saleableno,product.pname ,pack.invdate "

			strfinal = strfinal & " union all " & tmpsql & " order by invdate"

			rsallout = Nothing
			rsallout = New Recordset
			rsallout.Open(strfinal, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

			' Each product gets a yellow name row, then one row per day (or per active day when
			' trans = 1), then one blank separator row.
			For pidx = 0 To UBound(FilterArr)
				' P_TPROD1 now holds just this product's number, and every Filter below uses it.
				P_TPROD1 = FilterArr(pidx)
				op1 = 0 : op2 = 0 : qty12 = 0 : qty13 = 0 : qty14 = 0 : qty15 = 0 : totqty = 0
				p_Dt1 = Format(cdt1, "MM/dd/yy")
				'RETRIEVE OPENING BALANCE
				popnew.Filter = "pno1=" & P_TPROD1
				op1 = 0
				If popnew.State = 1 Then
					If popnew.RecordCount > 0 Then
						op1 = Val(popnew.Fields("op_qty").Value)
					End If
				End If
				from_date = cdt1
				to_date = cdt2
				cnt = 0
				' Selecting row y, column 0 first lets cellBackcolor paint only the product-name
				' cell.
				.MSHFlexGrid1.row = y
				.MSHFlexGrid1.col = cnt
				.MSHFlexGrid1.cellBackcolor = System.Drawing.Color.Yellow
				' Single quotes are removed from the display name, so entries quoted for SQL show
				' plainly.
				.MSHFlexGrid1.set_TextMatrix(y, cnt, Replace(FilterArr1(pidx), "'", ""))
				' Grows the grid by one row and points y at it, ready for the first day.
				y = .MSHFlexGrid1.rows
				.MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
				' Both dates start at cdt1. p_Dt1 is reset to the current day at the top of the
				' loop, and p_Dt2 is moved to the next day only at the bottom, so the two are
				' equal when each Filter runs and every filter covers exactly one day.
				p_Dt1 = Format(from_date, "dd/MM/yy")
				p_Dt2 = Format(from_date, "dd/MM/yy")
				' Runs once per day from cdt1 to cdt2 inclusive; for example, the 1st to the 3rd
				' gives three passes. If cdt1 is after cdt2, the product gets only its name row.
				Do While from_date <= to_date
					p_Dt1 = Format(from_date, "dd/MM/yy")
					qty12 = 0 : qty13 = 0 : qty14 = 0 : qty15 = 0 : totqty = 0
					' Adds this day's other-inward quantity into qty12 and other-outward quantity
					' into qty14. Only values above zero are added.
					rsstktrans.Filter = "pno1=" & P_TPROD1 & " and invdate>=#" & p_Dt1 & "# and invdate<=#" & p_Dt2 & "#"
					qty12 = 0 : qty14 = 0 : qty15 = 0 : qty13 = 0
					If rsstktrans.State = 1 Then
						If rsstktrans.RecordCount > 0 Then
							Do While Not rsstktrans.EOF
							If Val(rsstktrans.Fields("INQTY").Value) > 0 Then
								If Not IsDBNull(rsstktrans.Fields("INQTY").Value) Then
									qty12 = qty12 + rsstktrans.Fields("INQTY").Value
								End If
							End If
							If Val(rsstktrans.Fields("OUTQTY").Value) > 0 Then
								If Not IsDBNull(rsstktrans.Fields("OUTQTY").Value) Then
									qty14 = qty14 + rsstktrans.Fields("OUTQTY").Value
								End If
							End If
								rsstktrans.MoveNext()
							Loop
						Else
							' Every Filter is cleared after use so the next day's or product's
							' filter starts from the whole recordset.
							rsstktrans.Filter = ADODB.FilterGroupEnum.adFilterNone
						End If
					End If
					rsstktrans.Filter = ADODB.FilterGroupEnum.adFilterNone

					cnt = 0
					ondate = ""
					' The date goes into column 0 now and is written again with the same value
					' after the sums.
					.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(from_date, "dd/MM/yy"))

					ondate = Format(from_date, "dd/MM/yy")
					dtcond = ondate

					If rsallin.RecordCount > 1 Then
						rsallin.MoveFirst()
					End If
					' Adds the day's purchase and challan quantity into qty13, skipping null sums.
					rsallin.Filter = "pno1=" & P_TPROD1 & " and sdate>=#" & dtcond & "# and sdate<=#" & p_Dt2 & "#"

					If rsallin.State = 1 Then
						If rsallin.RecordCount > 0 Then
							Do While Not rsallin.EOF
							If Not IsDBNull(rsallin.Fields("INQTY").Value) Then
								qty13 = qty13 + rsallin.Fields("INQTY").Value
							End If
								rsallin.MoveNext()
							Loop
						Else
							rsallin.Filter = ADODB.FilterGroupEnum.adFilterNone
						End If
					End If
					rsallin.Filter = ADODB.FilterGroupEnum.adFilterNone

					If rsallout.RecordCount > 1 Then
						rsallout.MoveFirst()
					End If
					' Adds the day's sale and pack quantity into qty15, skipping null sums.
					rsallout.Filter = "pno1=" & P_TPROD1 & " and invdate>=#" & dtcond & "# and invdate<=#" & p_Dt2 & "#"

					If rsallout.State = 1 Then
						If rsallout.RecordCount > 0 Then
							Do While Not rsallout.EOF
							If Not IsDBNull(rsallout.Fields("outqty").Value) Then
								qty15 = qty15 + rsallout.Fields("outqty").Value
							End If
								rsallout.MoveNext()
							Loop
						Else
							rsallout.Filter = ADODB.FilterGroupEnum.adFilterNone
						End If
					End If
					rsallout.Filter = ADODB.FilterGroupEnum.adFilterNone

					.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(from_date, "dd/MM/yy"))
					cnt = cnt + 1
					' With chkval True, each quantity is divided by this product's FilterArr2
					' entry, and 0 is written when that entry is not positive; otherwise the raw
					' quantity is shown. Example: op1 = 240 with divisor 12 shows 20.00. The
					' format always gives two decimals.
					If chkval = True Then
						If Val(FilterArr2(pidx)) > 0 Then
							.MSHFlexGrid1.set_TextMatrix(y, cnt, Format((Val(op1) / Val(FilterArr2(pidx))), "########0.00"))
						Else
							.MSHFlexGrid1.set_TextMatrix(y, cnt, 0)
						End If
					Else
						.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(op1, "########0.00"))
					End If
					cnt = cnt + 1
					If chkval = True Then
						If Val(FilterArr2(pidx)) > 0 Then
							.MSHFlexGrid1.set_TextMatrix(y, cnt, Format((Val(qty13) / Val(FilterArr2(pidx))), "########0.00"))
						Else
							.MSHFlexGrid1.set_TextMatrix(y, cnt, 0)
						End If
					Else
						.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(qty13, "########0.00"))
					End If
					' Written only when the OTHER IN column exists, so cnt stays aligned with the
					' headings.
					If rinfound = True Then
						cnt = cnt + 1
						If chkval = True Then
							If Val(FilterArr2(pidx)) > 0 Then
								.MSHFlexGrid1.set_TextMatrix(y, cnt, Format((Val(qty12) / Val(FilterArr2(pidx))), "########0.00"))
							Else
								.MSHFlexGrid1.set_TextMatrix(y, cnt, 0)
							End If
						Else
							.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(qty12, "########0.00"))
						End If
					End If

					' TOTAL STOCK is opening plus other in plus purchases and challans. totqty
					' keeps the unscaled figure for the closing calculation.
					cnt = cnt + 1
					If chkval = True Then
						If Val(FilterArr2(pidx)) > 0 Then
							.MSHFlexGrid1.set_TextMatrix(y, cnt, Format((Val(op1 + qty12 + qty13) / Val(FilterArr2(pidx))), "########0.00"))
							totqty = Val(op1 + qty12 + qty13)
						Else
							.MSHFlexGrid1.set_TextMatrix(y, cnt, 0)
						End If
					Else
						.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(op1 + qty12 + qty13, "########0.00"))
						totqty = Val(op1 + qty12 + qty13)
					End If
					' OUT QTY shows sales and packs, qty15.
					cnt = cnt + 1
					If chkval = True Then
						If Val(FilterArr2(pidx)) > 0 Then
							.MSHFlexGrid1.set_TextMatrix(y, cnt, Format((Val(qty15) / Val(FilterArr2(pidx))), "########0.00"))
						Else
							.MSHFlexGrid1.set_TextMatrix(y, cnt, 0)
						End If
					Else
						.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(qty15, "########0.00"))
					End If
					' Written only when the OTHER OUT column exists.
					If routfound = True Then
						cnt = cnt + 1
						If chkval = True Then
							If Val(FilterArr2(pidx)) > 0 Then
								.MSHFlexGrid1.set_TextMatrix(y, cnt, Format((Val(qty14) / Val(FilterArr2(pidx))), "########0.00"))
							Else
								.MSHFlexGrid1.set_TextMatrix(y, cnt, 0)
							End If
						Else
							.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(qty14, "########0.00"))
						End If
					End If
					cnt = cnt + 1
					' CLOSING is total minus (other out plus sales and packs). Example: op1 100,
					' qty13 20 and qty12 5 give total 125; with qty15 30 and qty14 10, closing is
					' 85.
					totqty = totqty - (qty14 + qty15)
					If chkval = True Then
						If Val(FilterArr2(pidx)) > 0 Then
							.MSHFlexGrid1.set_TextMatrix(y, cnt, Format((totqty / Val(FilterArr2(pidx))), "########0.00"))
						Else
							.MSHFlexGrid1.set_TextMatrix(y, cnt, 0)
						End If
					Else
						.MSHFlexGrid1.set_TextMatrix(y, cnt, Format(totqty, "########0.00"))
					End If

					' The closing balance becomes the next day's opening, so 85 opens the
					' following day. Balances chain through the whole range, and the divisor is
					' applied only for display.
					op1 = totqty

					' With trans = 0 a fresh row is added after every day. With trans = 1 a row is
					' added only when the day had some movement, so a quiet day's row is
					' overwritten by the next day's. Only a quiet final day stays visible.
					If trans = 0 Then
						y = .MSHFlexGrid1.rows
						.MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
					End If
					If trans = 1 Then
						If qty12 = 0 And qty14 = 0 And qty13 = 0 And qty15 = 0 Then

						Else
							y = .MSHFlexGrid1.rows
							.MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
						End If
					End If
					' Moves to the next day, and p_Dt2 follows so the next filters cover that
					' single day.
					from_date = from_date.AddDays(1)
					p_Dt2 = Format(from_date, "dd/MM/yy")
				Loop

				' After the last day, y is moved past any row still in use so exactly one blank
				' row separates products. With trans = 1 and a quiet final day, y still points at
				' that day's written row, so two rows are added: a blank one and one for the next
				' product's name. Otherwise y already sits on a fresh empty row, and one more is
				' added.
				If trans = 1 Then
					If qty12 = 0 And qty14 = 0 And qty13 = 0 And qty15 = 0 Then
						y = .MSHFlexGrid1.rows
						.MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
						y = .MSHFlexGrid1.rows
						.MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
					Else
						y = .MSHFlexGrid1.rows
						.MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
					End If
				Else
					y = .MSHFlexGrid1.rows
					.MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
				End If
				' Clears the opening-balance filter before the next product.
				popnew.Filter = ADODB.FilterGroupEnum.adFilterNone
			Next
			' After the last product, y sits on an empty row with an empty separator above it.
			' Removing two rows drops both.
			.MSHFlexGrid1.rows = .MSHFlexGrid1.rows - 2

			' Each recordset is closed if open (State 1) and released. None depends on another, so
			' the order does not matter.
			If Not IsNothing(rs21) Then
				If rs21.State = 1 Then rs21.Close()
				rs21 = Nothing
			End If
			If Not IsNothing(rs5) Then
				If rs5.State = 1 Then rs5.Close()
				rs5 = Nothing
			End If
			If Not IsNothing(rs4) Then
				If rs4.State = 1 Then rs4.Close()
				rs4 = Nothing
			End If
			If Not IsNothing(rs3) Then
				If rs3.State = 1 Then rs3.Close()
				rs3 = Nothing
			End If
			If Not IsNothing(rs2) Then
				If rs2.State = 1 Then rs2.Close()
				rs2 = Nothing
			End If
			If Not IsNothing(rs1) Then
				If rs1.State = 1 Then rs1.Close()
				rs1 = Nothing
			End If
			If Not IsNothing(rsallin) Then
				If rsallin.State = 1 Then rsallin.Close()
				rsallin = Nothing
			End If
			If Not IsNothing(rs6) Then
				If rs6.State = 1 Then rs6.Close()
				rs6 = Nothing
			End If
			If Not IsNothing(rsstktrans) Then
				If rsstktrans.State = 1 Then rsstktrans.Close()
				rsstktrans = Nothing
			End If
			If Not IsNothing(rs7) Then
				If rs7.State = 1 Then rs7.Close()
				rs7 = Nothing
			End If
			If Not IsNothing(rs8) Then
				If rs8.State = 1 Then rs8.Close()
				rs8 = Nothing
			End If
			If Not IsNothing(rs9) Then
				If rs9.State = 1 Then rs9.Close()
				rs9 = Nothing
			End If
			If Not IsNothing(rs11) Then
				If rs11.State = 1 Then rs11.Close()
				rs11 = Nothing
			End If
			If Not IsNothing(rs10) Then
				If rs10.State = 1 Then rs10.Close()
				rs10 = Nothing
			End If
			If Not IsNothing(rs20) Then
				If rs20.State = 1 Then rs20.Close()
				rs20 = Nothing
			End If
			If Not IsNothing(rs19) Then
				If rs19.State = 1 Then rs19.Close()
				rs19 = Nothing
			End If
			If Not IsNothing(rs12) Then
				If rs12.State = 1 Then rs12.Close()
				rs12 = Nothing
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
			If Not IsNothing(rs15) Then
				If rs15.State = 1 Then rs15.Close()
				rs15 = Nothing
			End If
			If Not IsNothing(rs14) Then
				If rs14.State = 1 Then rs14.Close()
				rs14 = Nothing
			End If
			If Not IsNothing(rs13) Then
				If rs13.State = 1 Then rs13.Close()
				rs13 = Nothing
			End If
		End With

		' rsallout is released outside the With block in the same way.
		If Not IsNothing(rsallout) Then
			If rsallout.State = 1 Then rsallout.Close()
			rsallout = Nothing
		End If
		' Adds back one empty row after the last product's data.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		' Closes the progress window opened under proc and the shared connection. The Nothing
		' assignments that follow drop every remaining recordset reference.
		pmsCloseProcess(proc)
		cn.Close()
		rsallout = Nothing
		rsallin = Nothing
		popnew = Nothing
		rs1 = Nothing
		rs2 = Nothing
		rs3 = Nothing
		rs4 = Nothing
		rs5 = Nothing
		rs6 = Nothing
		rsstktrans = Nothing
		rs7 = Nothing
		rs8 = Nothing
		rs9 = Nothing
		rs10 = Nothing
		rs11 = Nothing
		rs12 = Nothing
		rs13 = Nothing
		rs14 = Nothing
		rs15 = Nothing
		rs16 = Nothing
		rs17 = Nothing
		rs18 = Nothing
		rs19 = Nothing
		rs20 = Nothing
		rs21 = Nothing

		' Requests a full garbage collection once all recordset and connection references have
		' been dropped.
		GC.Collect()
	End Sub
End Class
