' Builds a date-wise sales and stock statement in the flex grid of the passed form. It first
' settles the reporting period, then reads a rate choice and an amount option from the selection
' form. It then runs one grouped query over a UNION ALL of twenty-three inward and outward
' transaction queries. For each date with movement, RG_GetStockDayWise supplies the opening
' quantity and amount as a "::"-separated string, and the row's closing figure is opening plus
' inward minus outward. The rows are followed by a yellow totals row; then the selection form and
' progress display are closed, a user log is written and the connection is closed.
Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late-bound through Object, so it must expose MSHFlexGrid1, Label3, Text and Show.
    ''' constring both opens the connection here and is handed to the date dialog,
    ''' RG_GetStockDayWise and WriteUserlog. cddt1/cddt2 seed the period: a set pair is used as
    ''' given, and an unset pair is replaced according to UseReportDateUniv.
    ''' </summary>
    Function RG_StockSummaryDateWise(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' Because of Resume Next, a failing statement is skipped and the next one runs. For
        ' example, if RG_GetStockDayWise returns text without "::", reading arrQuantity(1) fails
        ' and that grid cell is simply left as it was.
        On Error Resume Next

        Dim ObjErr As New clsPmsErrorLog

        '************ Common *****************************
        Dim objconn As ADODB.Connection
        objconn = New ADODB.Connection
        ' This single connection is used for the company lookup and the report query, and it is
        ' closed near the end of the method.
        objconn.Open(constring)
        '****************************************

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        ' cdt1/cdt2 hold the working period for everything below: the dialog checks, the SQL date
        ' literals, the captions and the progress text.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim sqlstr As String
        Dim startdate As String
        Dim enddate As String
        Dim picname As String
        Dim records As String
        Dim msg As String
        Dim msgInfo As String
        Dim ProcIDG As Integer
        Dim SaleRateToUse As Integer
        Dim Row As Integer
        Dim Noq As Integer
        Dim pbar As Long
        Dim tdate As Date

        Dim InputQuery As String
        Dim InqueryINOP As String
        Dim InqueryINOB As String
        Dim InqueryCROP As String
        Dim InqueryOSOP As String
        Dim InqueryCSOP As String
        Dim InqueryOSSOP As String
        Dim InqueryCSROP As String
        Dim InqueryDROP As String
        Dim InqueryOSHOP As String
        Dim InqueryOBAIOP As String
        Dim InqueryCLAIOP As String
        Dim InqueryPROP As String
        Dim InqueryTROP As String
        Dim InqueryDRIOP As String
        Dim InqueryORELOP As String
        Dim InqueryRLOP As String
        Dim InqueryOSBOP As String
        Dim InqueryROOP As String
        Dim InquerySROP As String
        Dim InquerySRBKOP As String
        Dim InqueryTIOP As String
        Dim InqueryPUIOP As String
        Dim InqueryPUOOP As String

        Dim linecount As Double
        Dim GrandTQty As Double
        Dim INQTY As Double
        Dim TotalQty As Double
        Dim OUTQTY As Double

        Dim rs24 As ADODB.Recordset
        rs24 = New ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2

        Dim SlRateSelect As String

        ' When report dates are not shared, an unset period falls back to the company's financial
        ' year, and the date dialog is always shown afterwards.
        If UseReportDateUniv = False Then
            Dim rsyear As ADODB.Recordset
            rsyear = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(sqlstr, objconn, CursorTypeEnum.adOpenStatic)
            ' A date counts as set only when it is a date and is not the bare midnight value that
            ' an unassigned Date carries. Both ends must be set to keep the caller's period.
            If IsDate(cdt1) = True And cdt1 <> "12:00:00 AM" And IsDate(cdt2) = True And cdt2 <> "12:00:00 AM" Then
                cdt1 = cddt1
                cdt2 = cddt2
            Else
                ' The fallback period is taken from the first row of company: yearfrom becomes
                ' cdt1 and yearto becomes cdt2.
                cdt1 = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsyear.Fields("yearto").Value
                cdt1.AddDays(1)
                tdate = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            End If
            rsyear.Close()

            ' A return of 5 from Sk_CallDateDialog ends the method before any report is built; any
            ' other value carries on with cdt1/cdt2.
            If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function

        Else
            ' With shared report dates, the dialog is shown only when either end of the period is
            ' unset.
            If IsDate(cdt1) = True And cdt1 <> "12:00:00 AM" And IsDate(cdt2) = True And cdt2 <> "12:00:00 AM" Then
            Else
                If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
            End If
        End If
        ' The month-first strings are placed between # signs in the SQL below, where date literals
        ' are read month/day/year. The captions use dd/MM/yy for display instead.
        startdate = Format(cdt1, "MM/dd/yyyy")
        enddate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' These six rate names are in the same order as the picker rows 1 to 6 read below and as
        ' the column names chosen for SlRateSelect.
        sqlstr = "|SL|PURCHASE RATE, SALE RETE, TRADE RATE, INST RATE, NET RATE, MRP RATE"

        msg = "Select Invoice Wise With OPAMT Report"
        ' The selection form's state is read only after this call returns: cbCheckReject stops the
        ' report, Check1 picks the amount layout, and column 1 of its grid flags the chosen rate.
        Sk_LoadCusparty(sqlstr, 1, "", "4000", "1", 2, objconn, 0, "", "Show OPAMT", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, True, msg, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked Then Exit Function

        If SK_FrmCusparty.cbCheckReject.Checked Then Exit Function

        ' Noq = 1 selects the nine-column layout with amounts; otherwise the five-column
        ' quantity-only layout is used.
        Noq = 0
        If SK_FrmCusparty.Check1.Checked Then
            Noq = 1
        End If

        ' The first of grid rows 1 to 6 whose column 1 reads 1 wins; the cell text is compared
        ' numerically. With no row flagged, the purchase rate (1) is used.
        SaleRateToUse = 0
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            SaleRateToUse = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            SaleRateToUse = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            SaleRateToUse = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
            SaleRateToUse = 4
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
            SaleRateToUse = 5
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then
            SaleRateToUse = 6
        Else
            SaleRateToUse = 1
        End If

        '==================== Using Report Template ===================
        Call myform.Show()
        ' In the label text "&&" shows as a single ampersand, because a lone "&" would be taken as
        ' a mnemonic marker.
        myform.Text = "Sales && Stock Statement, Date Wise Report"
        ' A new bold Font is built from the label's current name and size, because a Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)

        myform.Label3.Text = "Date Wise, Sales && Stock Statement From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' The number is turned into a rate column name for RG_GetStockDayWise. For example,
        ' flagging picker row 3 gives SaleRateToUse = 3 and SlRateSelect = "traderate".
        If SaleRateToUse = 1 Then
            SlRateSelect = "purchaserate"
        ElseIf SaleRateToUse = 2 Then
            SlRateSelect = "salerate"
        ElseIf SaleRateToUse = 3 Then
            SlRateSelect = "traderate"
        ElseIf SaleRateToUse = 4 Then
            SlRateSelect = "instrate"
        ElseIf SaleRateToUse = 5 Then
            SlRateSelect = "netrate"
        ElseIf SaleRateToUse = 6 Then
            SlRateSelect = "mrp"
        Else
            SlRateSelect = "purchaserate"
        End If

        ' Row 0 stays fixed as the header row for both layouts.
        myform.MSHFlexGrid1.FixedRows = 1

        ' Every union member returns the same seven columns in the same order (OQTY, OAMT, INQTY,
        ' INAMT, OUTQTY, OUTAMT, invdate), which UNION ALL requires. Inward sources fill only the
        ' IN pair and outward sources only the OUT pair. The date filter and STOCK.batchno match
        ' in WHERE drop any PRODUCT row the RIGHT JOIN brings in without a detail row. Here a
        ' purchase line with 10 billed, 2 free, 0 replaced, rate 5 and excise 1 gives INQTY 12 and
        ' INAMT 60, so free goods add quantity but no value.
        InqueryINOP = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,sdate as invdate from ((purchasedetail left join purchase on purchase.sno=purchasedetail.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PURCHASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=purchasedetail.batchno group by sdate "

        ' Transfers in are counted only when postinginreport is true; transfers out and their
        ' returns use the same filter below.
        InqueryINOB = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,sdate as invdate from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate between # " & startdate & _
            "# and # " & enddate & "# and  postinginreport=true and STOCK.batchno=TRANSFERINDETAIL.batchno group by sdate "

        ' Credit lines are counted as inward only with status 'F'. The debit, sales-return,
        ' transfer-return and replace-in queries use the same status filter.
        InqueryCROP = "select 0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate between # " & startdate & _
            "# and # " & enddate & "# and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno group by creditdate "

        InqueryOSOP = "select 0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=SURPLUSDETAIL.batchno group by invdate "

        ' Sales are outward: quantity plus free plus replacement quantity leaves stock, and only
        ' the charged quantity is valued at the line rate.
        InqueryCSOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,sum(saledetail.quantity*rate) as OUTAMT,invdate from ((saledetail left join sale on sale.invno=saledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=SALEDETAIL.batchno group by invdate "

        InqueryOSSOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT,invdate from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & startdate & _
            "# and # " & enddate & "# and  postinginreport=true and STOCK.batchno=TRANSFEROUTDETAIL.batchno group by invdate "

        InqueryCSROP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT,invdate from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=SAMPLEDETAIL.batchno group by invdate "

        InqueryDROP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT,creditdate as invdate from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate between # " & startdate & _
            "# and # " & enddate & "# and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno group by creditdate "

        InqueryOSHOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT,invdate from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=SHORTAGEDETAIL.batchno group by invdate "

        InqueryOBAIOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT,invdate from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=breakagedetail.batchno group by invdate "

        InqueryCLAIOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT,invdate from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=holddetail.batchno group by invdate "

        ' Challan receipts subtract convqty from both quantity and value. Rows are filtered on
        ' sdate but grouped and dated by invdate.
        InqueryPROP = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((challandetail left join challan on challandetail.sno=challan.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CHALLANDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where sdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=CHALLANDETAIL.batchno group by invdate "

        ' Sales returns are joined to the sale header through creditno = invno, so they are dated
        ' by the original sale's invdate.
        InqueryTROP = "select 0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,invdate from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & startdate & _
            "# and # " & enddate & "# and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno group by invdate "

        InqueryDRIOP = "select 0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & startdate & _
            "# and # " & enddate & "# and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno and  postinginreport=true group by invdate "

        InqueryORELOP = "select 0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=RELEASEDETAIL.batchno group by invdate "

        InqueryRLOP = "select 0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,creditdate as invdate from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate between # " & startdate & _
            "# and # " & enddate & "# and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno group by creditdate "

        ' Pack issues exclude converted packs (convert=false) and subtract convqty from the
        ' outward quantity.
        InqueryOSBOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,sum(packdetail.quantity*rate) as OUTAMT,invdate from ((packdetail left join pack on packdetail.invno=pack.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PACKDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & startdate & _
            "# and # " & enddate & "# and convert=false and STOCK.batchno=packdetail.batchno group by invdate "

        InqueryROOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT,invdate from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & startdate & _
            "# and # " & enddate & "# and STOCK.batchno=replaceoutdetail.batchno group by invdate "

        ' Returns against transfers in and against purchases are outward. They are dated by the
        ' parent header's sdate through creditno = sno.
        InquerySROP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where transferin.sdate between # " & startdate & _
            "# and # " & enddate & "# and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno and  postinginreport=true group by sdate  "

        InquerySRBKOP = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,sdate as invdate  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where purchase.sdate between # " & startdate & _
            "# and # " & enddate & "# and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno group by sdate  "

        ' Pack returns are inward, dated by the pack's INVDATE, and exclude converted packs just
        ' as pack issues do.
        InqueryTIOP = "select 0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,invdate from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where pACK.INVDATE between # " & startdate & _
            "# and # " & enddate & "# and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno group by invdate "

        ' Processing output products (outpno1) come into stock as IN, while the input products
        ' consumed (INpno1, next query) go out as OUT. Both are dated by the processing header's
        ' dateofprocessing.
        InqueryPUIOP = "select 0 AS OQTY,0 AS OAMT, sum(processingoutdetail.outpno1qty) as INQTY, sum(processingoutdetail.outpno1qty*processingOUTdetail.rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,dateofprocessing as invdate from ((processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGOUTDETAIL.outpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSING.dateofprocessing between # " & startdate & _
            "# and # " & enddate & "#  and STOCK.batchno=PROCESSINGOUTDETAIL.batchno group by dateofprocessing  "

        InqueryPUOOP = "select 0 AS OQTY,0 AS OAMT, 0 as INQTY, 0 as INAMT,sum(processingINdetail.INpno1qty) AS OUTQTY,sum(processingINdetail.INpno1qty*processingINdetail.rate) AS OUTAMT,dateofprocessing as invdate from ((processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)RIGHT JOIN PRODUCT ON PRODUCT.PNO1= PROCESSINGINDETAIL.INpno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where PROCESSING.dateofprocessing between # " & startdate & _
            "# and # " & enddate & "#  and STOCK.batchno=PROCESSINGINDETAIL.batchno group by dateofprocessing  "

        ' UNION ALL keeps duplicate rows. Several sources can therefore have the same date and
        ' amount, and each is still counted before the outer query sums them per date.
        InputQuery = InqueryINOP & " UNION ALL " & InqueryINOB & " UNION ALL " & InqueryCROP & " UNION ALL " & InqueryOSOP & " UNION ALL " & InqueryCSOP & " UNION ALL " & InqueryOSSOP & " UNION ALL " & InqueryCSROP & " UNION ALL " & InqueryDROP &
            " UNION ALL " & InqueryOSHOP & " UNION ALL " & InqueryOBAIOP & " UNION ALL " & InqueryCLAIOP & " UNION ALL " & InqueryPROP & " UNION ALL " & InqueryTROP & " UNION ALL " & InqueryDRIOP & " UNION ALL " & InqueryORELOP & " UNION ALL " & InqueryRLOP &
            " UNION ALL " & InqueryOSBOP & " UNION ALL " & InqueryROOP & " UNION ALL " & InquerySROP & " UNION ALL " & InquerySRBKOP & " UNION ALL " & InqueryTIOP & " UNION ALL " & InqueryPUIOP & " UNION ALL " & InqueryPUOOP

        Dim arrQuantity() As String

        ' The amount layout has nine columns: date, then opening, in, out and closing, each as a
        ' quantity and amount pair.
        If Noq = 1 Then

            myform.MSHFlexGrid1.FixedRows = 1

            ' Three rows means the header plus two spare rows. One more row is added per record,
            ' so the grid always has room for the next write and the totals row.
            myform.MSHFlexGrid1.Rows = 3
            myform.MSHFlexGrid1.set_Cols(9)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "OP QTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "OP AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "IN QTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "IN AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "OUT QTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 6, "OUT AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 7, "CL QTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 8, "CL AMT")

            ' Using the grid's alignment constants, the date column is left-centred and the figure
            ' columns are right-centred; widths are in twips.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            myform.MSHFlexGrid1.set_ColWidth(0, 1100)

            myform.MSHFlexGrid1.set_ColAlignment(1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 7)
            myform.MSHFlexGrid1.set_ColWidth(1, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(2, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
            myform.MSHFlexGrid1.set_ColWidth(2, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
            myform.MSHFlexGrid1.set_ColWidth(3, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
            myform.MSHFlexGrid1.set_ColWidth(4, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
            myform.MSHFlexGrid1.set_ColWidth(5, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(7, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
            myform.MSHFlexGrid1.set_ColWidth(7, 1500)

            myform.MSHFlexGrid1.set_ColAlignment(8, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
            myform.MSHFlexGrid1.set_ColWidth(8, 1500)

            ' The union is collapsed to one row per date in date order. Each sum is returned as
            ' text by FORMAT, with one decimal for quantities and two for amounts. OPQTY/OPAMT are
            ' always 0 here, because the opening figures come from RG_GetStockDayWise.
            sqlstr = "SELECT invdate, FORMAT(SUM(OQTY),'#########0.0') AS[OPQTY],FORMAT(SUM(OAMT),'#########0.00') AS [OPAMT],FORMAT(SUM(INQTY),'#########0.0') AS [INQTY], FORMAT(SUM(INAMT),'#########0.00') AS [INAMT],FORMAT(SUM(OUTQTY),'########0.0') AS [OUTQTY], FORMAT(SUM(OUTAMT),'########0.00') AS [OUTAMT] FROM ( " & InputQuery & " ) group by invdate order by invdate"

            ' The running totals are reset per run. GrandTQty accumulates inward amount and
            ' TotalQty accumulates outward amount, despite their names.
            linecount = 0
            Row = 1
            GrandTQty = 0
            TotalQty = 0
            INQTY = 0
            OUTQTY = 0

            rs24 = Nothing
            rs24 = New ADODB.Recordset
            ' A static cursor is opened so that AbsolutePosition is available for the progress
            ' check below.
            rs24.Open(sqlstr, objconn, CursorTypeEnum.adOpenStatic)
            Do While rs24.EOF = False
                pbar = rs24.AbsolutePosition
                picname = "Sales and Stock Statement Datewise : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                ' The progress display is created on the first record. On later records, a True
                ' from pmsProcessStatus ends the method at once and leaves the grid as filled so
                ' far.
                If Val(pbar) = 1 Then
                    ProcIDG = pmsSetProcess("Please Wait !!! Preparing Report.....", picname)
                Else
                    If pmsProcessStatus(ProcIDG, "") = True Then Exit Function
                End If

                msgInfo = "Gathering Information....."

                records = ""

                ' The opening figures for this date come back as one string. Index 0 is read as
                ' the opening quantity and index 1 as the opening amount.
                records = RG_GetStockDayWise(constring, SlRateSelect, rs24.Fields("invdate").Value)

                arrQuantity = Split(records, "::")

                myform.MSHFlexGrid1.set_TextMatrix(Row, 0, Format(rs24.Fields("invdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(Row, 1, Format(Val(arrQuantity(0)), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(Row, 2, Format(Val(arrQuantity(1)), "########0.00"))

                ' INQTY and the other fields are the FORMAT text from the query and are shown
                ' exactly as returned.
                myform.MSHFlexGrid1.set_TextMatrix(Row, 3, rs24.Fields("INQTY").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Row, 4, rs24.Fields("INAMT").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Row, 5, rs24.Fields("OUTQTY").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Row, 6, rs24.Fields("OUTAMT").Value)
                ' Closing quantity equals opening plus in minus out. The text fields are converted
                ' to numbers because they are added to the Double from Val. For example, opening
                ' 100, in "12.0" and out "30.0" give 82.
                myform.MSHFlexGrid1.set_TextMatrix(Row, 7, Format(Val(arrQuantity(0)) + rs24.Fields("INQTY").Value - rs24.Fields("OUTQTY").Value, ""))
                myform.MSHFlexGrid1.set_TextMatrix(Row, 8, Format(Val(arrQuantity(1)) + rs24.Fields("INAMT").Value - rs24.Fields("OUTAMT").Value, "########0.00"))

                ' Val turns each formatted field back into a number before it is added to the
                ' period totals.
                GrandTQty = GrandTQty + Val(rs24.Fields("INAMT").Value)
                TotalQty = TotalQty + Val(rs24.Fields("OUTAMT").Value)
                INQTY = INQTY + Val(rs24.Fields("INQTY").Value)
                OUTQTY = OUTQTY + Val(rs24.Fields("OUTQTY").Value)
                linecount = linecount + 1
                Row = Row + 1
                ' The grid grows one row per record so that Row always points at an existing row
                ' on the next pass.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rs24.MoveNext()

            Loop
            ' The recordset is closed only if it is still open (State 1).
            If Not IsNothing(rs24) Then
                If rs24.State = 1 Then rs24.Close()
                rs24 = Nothing
            End If

            ' After n records the grid has n+4 rows and Row becomes n+2. Row n+1 is left blank as
            ' a spacer, and the totals go in row n+2.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            Row = Row + 1
            ' Setting Col and Row selects the cell that CellBackColor paints, so each total cell
            ' is selected before it is coloured.
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 0, "TOTAL : " & linecount)

            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 3, Format(Val(INQTY), "########0.00"))

            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 4, Format(Val(GrandTQty), "########0.00"))

            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 5, Format(Val(OUTQTY), "########0.00"))

            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 6, Format(Val(TotalQty), "########0.00"))

            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The period's closing quantity is the last data row's closing, which is two rows
            ' above the totals. With no records, Row - 2 is the header, and Val of "CL QTY" gives
            ' 0.
            myform.MSHFlexGrid1.set_TextMatrix(Row, 7, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Row - 2, 7)), ""))

        Else

            ' The quantity-only layout has five columns: date, opening, in, out and closing
            ' quantity. It uses the same query and the same row bookkeeping.
            myform.MSHFlexGrid1.FixedRows = 1

            myform.MSHFlexGrid1.Rows = 3
            myform.MSHFlexGrid1.set_Cols(5)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "OP QTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "IN QTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "OUT QTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "CL QTY")

            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColWidth(0, 1100)

            myform.MSHFlexGrid1.set_ColAlignment(1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            myform.MSHFlexGrid1.set_ColWidth(1, 1200)

            myform.MSHFlexGrid1.set_ColAlignment(2, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            myform.MSHFlexGrid1.set_ColWidth(2, 1200)

            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            myform.MSHFlexGrid1.set_ColWidth(3, 1200)

            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            myform.MSHFlexGrid1.set_ColWidth(4, 1200)

            ' The same grouped query is used; the amount columns come back but are not shown.
            sqlstr = "SELECT invdate, FORMAT(SUM(OQTY),'#########0.0') AS[OPQTY],FORMAT(SUM(OAMT),'#########0.00') AS [OPAMT],FORMAT(SUM(INQTY),'#########0.0') AS [INQTY], FORMAT(SUM(INAMT),'#########0.00') AS [INAMT],FORMAT(SUM(OUTQTY),'########0.0') AS [OUTQTY], FORMAT(SUM(OUTAMT),'########0.00') AS [OUTAMT] FROM ( " & InputQuery & " ) group by invdate order by invdate"

            linecount = 0
            Row = 1
            GrandTQty = 0
            TotalQty = 0
            INQTY = 0
            OUTQTY = 0

            rs24 = Nothing
            rs24 = New ADODB.Recordset
            rs24.Open(sqlstr, objconn, CursorTypeEnum.adOpenStatic)
            ' This loop creates no progress display and has no cancel check, so it always runs to
            ' the last date.
            Do While rs24.EOF = False
                records = ""

                records = RG_GetStockDayWise(constring, SlRateSelect, rs24.Fields("invdate").Value)

                ' Only index 0 of the day's opening string, the opening quantity, is used here.
                Dim arrQty() As String = Split(records, "::")

                myform.MSHFlexGrid1.set_TextMatrix(Row, 0, Format(rs24.Fields("invdate").Value, "dd/MM/yy"))

                myform.MSHFlexGrid1.set_TextMatrix(Row, 1, Format(Val(arrQty(0)), ""))

                myform.MSHFlexGrid1.set_TextMatrix(Row, 2, rs24.Fields("INQTY").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Row, 3, rs24.Fields("OUTQTY").Value)
                ' For example, opening 40, in "5.0" and out "15.0" give a closing quantity of 30.
                myform.MSHFlexGrid1.set_TextMatrix(Row, 4, Format(Val(arrQty(0)) + rs24.Fields("INQTY").Value - rs24.Fields("OUTQTY").Value, ""))

                INQTY = INQTY + Val(rs24.Fields("INQTY").Value)
                OUTQTY = OUTQTY + Val(rs24.Fields("OUTQTY").Value)
                linecount = linecount + 1
                Row = Row + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rs24.MoveNext()

            Loop
            If Not IsNothing(rs24) Then
                If rs24.State = 1 Then rs24.Close()
                rs24 = Nothing
            End If

            ' The spacer row and totals row are placed exactly as in the amount layout.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            Row = Row + 1

            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 0, "TOTAL : " & linecount)

            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 2, Format(Val(INQTY), ""))

            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row, 3, Format(Val(OUTQTY), ""))

            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.Row = Row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The closing total is copied from the last data row's closing quantity, the same way
            ' as in the amount layout.
            myform.MSHFlexGrid1.set_TextMatrix(Row, 4, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Row - 2, 4)), ""))

        End If

        ' FixedRows is set again after all the row-count changes, so the header stays fixed.
        myform.MSHFlexGrid1.FixedRows = 1

        ' The selection form read earlier is closed only after both layouts have finished reading
        ' its values.
        SK_FrmCusparty.Close()

        ' The progress display is closed after the grid is complete.
        Call pmsCloseProcess(ProcIDG)

        'Writing User log for the report form
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The connection is closed only on this path; the early Exit Function returns above do not
        ' reach it.
        objconn.Close()
        rs24 = Nothing
        ' A collection is forced after the ADO objects are released.
        GC.Collect()

    End Function

End Class
