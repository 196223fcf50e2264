Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds the VAT-wise input-credit report in myform's MSHFlexGrid1. It has three stages: stock
    ''' movements give a closing quantity per product batch, that quantity is allocated against
    ''' purchase bills from newest to oldest, and any remainder is priced from the stock table as an
    ''' OPENING row. p_Dt1 and p_Dt2 are pasted into the SQL date literals as they are, so they must
    ''' already be in a form the database accepts. cdt1 and cdt2 only appear in the titles. P_Tax is
    ''' pasted into an IN list. r_CnnStr names a second database that is searched for older bills.
    ''' </summary>
    Public Sub RG_VatWise_ProductInputCredit_g01062019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Tax As String, ByVal r_CnnStr As String)
        ' Any statement that raises a runtime error is skipped and execution goes on with the next
        ' one. A failing grid write or field read therefore leaves that cell empty instead of
        ' stopping the report.
        On Error Resume Next

        Dim QPrint As Object
        Dim mn As Object
        ' lngLoop is the current grid column within a row. It is reset to 0 or to j1 at the start
        ' of every row the method writes.
        Dim lngLoop As Object

        Dim j As Object
        Dim sQryStk As Object
        Dim sQryPur As Object
        Dim sQrytin As Object
        Dim sQrysur As Object
        Dim sQrysalesout As Object
        Dim sQrytout As Object
        Dim sQrysample As Object
        Dim sQrycn As Object
        Dim sQrysalesreturn As Object
        Dim sQrytoutreturn As Object
        Dim sQrypurreturn As Object
        Dim sQrytinreturn As Object
        Dim pl As Object
        Dim sSql As Object
        Dim sQryret As Object
        Dim ws1 As Object
        Dim s As Object
        Dim sQryShortage As Object
        Dim sQryBreakage As Object
        Dim sQryHold As Object
        Dim sQryPack As Object
        Dim sQrychallan As Object
        Dim sQryrelease As Object
        Dim sQryreplacein As Object
        Dim sQryreplaceout As Object
        Dim sQrypackreturn As Object
        Dim sQryprocessingout As Object
        Dim sQryprocessingin As Object
        Dim TaxName As Object
        Dim PrevTaxName As Object
        Dim qty As Object
        Dim oqty As Double
        Dim frmtitle As Object
        Dim dt As Double
        Dim sqry1 As Object
        Dim RsReport_pur1 As Recordset
        Dim PB_PNO1 As Double, PB_BATCHNO As String
        Dim qryprodbatchBill As Object
        Dim rsp As Recordset
        Dim lopval As Integer
        ' StkClosing starts as a batch's closing quantity. Each bill allocated to it subtracts its
        ' quantity, so what is left at the end becomes the OPENING row.
        Dim StkClosing As Double
        ' QtyIn1 and the p_ variables below accumulate across the whole report and are never
        ' reset. They feed only the G TOTAL row.
        Dim totval, QtyIn1 As Double
        Dim p_totval As Double
        Dim p_discount As Double
        Dim p_vat As Double
        Dim p_net As Double
        Dim dis As Object, Sch As Object
        Dim TotDisAmt As Double, TotTaxAmt As Double
        Dim TotNetAmt As Double
        ' j1 records the first purchase column (9). Bill, OPENING, TOTAL and G TOTAL rows all
        ' count their columns from it.
        Dim j1 As Integer
        Dim sqry4 As Object
        Dim cnnConst As New Connection
        ' The main database. The movement union, the bill query for the date range, the stock
        ' price lookup and the tax calculation all use it.
        Call cnnConst.Open(constring)
        Dim rsReport As New Recordset
        Dim recref As New Recordset
        Dim cnn As New Connection
        ' The second connection is opened only when r_CnnStr is given. The later bill pass over
        ' that database runs under the same condition.
        If r_CnnStr <> "" Then
            Call cnn.Open(r_CnnStr)
        End If

        ' QPrint holds the heading texts at indexes 1 to 25. Index 0 and the indexes above 25 stay
        ' unused.
        ReDim QPrint(37)

        ' mn ends at 25, one per heading. That final value is used directly as the grid's column
        ' count.
        mn = 1
        QPrint(mn) = "PNo"
        mn = mn + 1
        QPrint(mn) = "Product"
        mn = mn + 1
        QPrint(mn) = "Group"
        mn = mn + 1
        QPrint(mn) = "unit"
        mn = mn + 1
        QPrint(mn) = "pack"

        mn = mn + 1
        QPrint(mn) = "company"
        mn = mn + 1
        QPrint(mn) = "HSN/SAC"

        mn = mn + 1
        ' The heading for column 7 comes from BatchName rather than a fixed text.
        QPrint(mn) = BatchName(constring)
        mn = mn + 1
        QPrint(mn) = "CL Qty"
        mn = mn + 1
        QPrint(mn) = "Rec no"
        mn = mn + 1
        QPrint(mn) = "Rec date"
        mn = mn + 1
        QPrint(mn) = "inv no"
        mn = mn + 1
        QPrint(mn) = "inv date"

        mn = mn + 1
        QPrint(mn) = "Supplier"
        mn = mn + 1
        QPrint(mn) = "TIN/GST No"
        mn = mn + 1
        QPrint(mn) = "Address"

        mn = mn + 1
        QPrint(mn) = "City"
        mn = mn + 1
        QPrint(mn) = "State"
        mn = mn + 1
        QPrint(mn) = "Pur Qty"
        mn = mn + 1
        QPrint(mn) = "Pur Rate"

        mn = mn + 1
        QPrint(mn) = "PUR AMT"
        mn = mn + 1
        QPrint(mn) = "DIS%"
        mn = mn + 1
        QPrint(mn) = "Dis Amt"
        mn = mn + 1
        QPrint(mn) = "TAX AMT"
        mn = mn + 1
        QPrint(mn) = "NET AMT"
        ' Cols is set to mn, which is 25 here. This matches the 25 headings and the highest column
        ' index (24) that the data rows write to.
        myform.MSHFlexGrid1.set_Cols(mn)

        ' Row 0 is the fixed heading row. Data writing starts at row 2, so row 1 stays blank.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.FixedRows = 1

        ' The upper bound mn - 1 (24) is evaluated once, before mn is reused as the loop counter.
        ' Grid column c therefore gets heading QPrint(c + 1), upper-cased.
        For mn = 0 To mn - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, mn, UCase(QPrint(mn + 1)))
        Next

        j = 0
        ' The blocks below set alignment and width for columns 0 to 24 in heading order. Text
        ' columns use alignment code 1, while the CL Qty column and columns 18 to 24 use code 7.
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1000)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 3500)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 2000)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1500)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1500)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 3000)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 2000)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1500)


        ' Column 8, CL Qty, is the first column with alignment code 7, like the quantity and
        ' amount columns further right.
        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1500)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1000)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1200)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1300)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1200)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 3000)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 2000)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 3000)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)

        ' Columns 18 to 24 are Pur Qty, Pur Rate, PUR AMT, DIS%, Dis Amt, TAX AMT and NET AMT, and
        ' all use alignment code 7.
        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1000)


        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)

        j = j + 1
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        myform.MSHFlexGrid1.set_ColWidth(j, 1700)

        ' This last increment leaves j at 25, but j is set to 2 before any data row is written, so
        ' it does not affect the layout.
        j = j + 1
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "VAT WISE PRODUCT INPUT CREDIT"
        ' The window caption is fixed. The label shows the report title and cdt2, in bold.
        myform.Label3.Text = "VAT WISE PRODUCT INPUT CREDIT As On " & cdt2 & ""

        '************************************STOCK COMPUTATION STARTS HERE*************************************  

        sQryStk = "select sum(prodstockopening.quantity+prodstockopening.quantityfree) as OQTY ,0 AS INQTY,0 AS OUTQTY,pno1,batchno from prodstockopening group by pno1,batchno"

        ' Every movement query returns the same five columns (OQTY, INQTY, OUTQTY, pno1, batchno),
        ' with zeros in the two quantity slots it does not use, so all of them can be stacked with
        ' UNION ALL. Opening stock has no date filter. Each of the other queries counts only
        ' documents dated between p_Dt1 and p_Dt2.
        sQryPur = "select 0 AS OQTY,sum(qtybilled+qtyfree+qtyrepl) as INQTY,0 AS OUTQTY,pno1,batchno from purchasedetail left join purchase on purchase.sno=purchasedetail.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        ' Transfers in are counted only when postinginreport is true. The transfer-out and
        ' return-of-transfer queries below use the same flag.
        sQrytin = "select 0 AS OQTY,sum(qtybilled+qtyfree+qtyrepl) as INQTY,0 AS OUTQTY,pno1,batchno from transferindetail left join transferin on transferindetail.sno=transferin.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport=true group by pno1,batchno"

        ' Credit and debit documents, the returns and replace-in count only rows whose status is
        ' 'F'.
        sQrycn = "select 0 AS OQTY,sum(creditdetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from creditdetail left join credit on credit.creditno=creditdetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"

        sQrysur = "select 0 AS OQTY,sum(surplusdetail.quantity+freequantity) as INQTY,0 AS OUTQTY,pno1,batchno from surplusdetail left join surplus on surplusdetail.invno=surplus.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        ' Sales, transfers out, samples and packs add repqty to the out quantity along with the
        ' regular and free quantities.
        sQrysalesout = "select 0 AS OQTY,0 AS INQTY,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,pno1,batchno from saledetail left join sale on sale.invno=saledetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# GROUP BY pno1,batchno"

        sQrytout = "select 0 AS OQTY,0 AS INQTY,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,pno1,batchno from transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport=true group by pno1,batchno"

        sQrysample = "select 0 AS OQTY,0 AS INQTY,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,pno1,batchno from sampledetail left join sample on sample.invno=sampledetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        sQryret = "select 0 AS OQTY,0 AS INQTY,sum(debitdetail.quantity+quantityfree) as OUTQTY,pno1,batchno from debitdetail left join debit on debit.creditno=debitdetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"

        sQryShortage = "select 0 AS OQTY,0 AS INQTY,sum(shortagedetail.quantity+freequantity) AS OUTQTY,pno1,batchno from shortagedetail left join shortage on shortage.invno=shortagedetail.invno  where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        sQryBreakage = "select 0 AS OQTY,0 AS INQTY,sum(breakagedetail.quantity+freequantity) as OUTQTY,breakagedetail.pno1,batchno from breakagedetail left join breakage on breakagedetail.invno=breakage.invno  where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by pno1,batchno"

        sQryHold = "select 0 AS OQTY,0 AS INQTY,sum(holddetail.quantity+freequantity) as OUTQTY,pno1,batchno from holddetail left join hold on hold.invno=holddetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        ' Challan receipts add qtybilled + qtyfree - convqty to stock. For example, 10 billed, 2
        ' free and 3 converted add 9.
        sQrychallan = "select 0 AS OQTY,sum(qtybilled+qtyfree-convqty) as INQTY, 0 AS OUTQTY,pno1,batchno from challandetail left join challan on challandetail.sno=challan.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        ' Sales returns are matched to sale documents through creditno = invno, and the sale's
        ' invdate is the date tested against the range.
        sQrysalesreturn = "select 0 AS OQTY,sum(salesreturndetail.quantity+quantityfree) as INQTY ,0 AS OUTQTY,pno1,batchno from salesreturndetail left join sale on sale.invno=salesreturndetail.creditno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"

        sQrytoutreturn = "select 0 AS OQTY,sum(toutreturndetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' and postinginreport=true group by pno1,batchno"

        sQryrelease = "select 0 AS OQTY,sum(releasedetail.quantity+freequantity) as INQTY,0 AS OUTQTY,pno1,batchno from releasedetail left join release on release.invno=releasedetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        sQryreplacein = "select 0 AS OQTY,sum(replaceindetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"

        ' Packs count only when convert is false, and they subtract the converted quantity from
        ' what leaves stock. The pack-return query applies the same convert filter.
        sQryPack = "select 0 AS OQTY,0 AS INQTY,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,pno1,batchno from packdetail left join pack on packdetail.invno=pack.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and convert=false group by pno1,batchno"

        sQryreplaceout = "select 0 AS OQTY,0 AS INQTY,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,pno1,batchno from replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"

        sQrytinreturn = "select 0 AS OQTY,0 AS INQTY, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,pno1,batchno from TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' and  postinginreport=true group by pno1,batchno"

        sQrypurreturn = "select 0 AS OQTY,0 AS INQTY, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,pno1,batchno from PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"

        sQrypackreturn = "select 0 AS OQTY, sum(packreturndetail.quantity+quantityfree) as INQTY, 0 AS OUTQTY,pno1,batchno from packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO where pACK.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' and convert=false group by pno1,batchno"

        ' Processing output lines add to the output product's stock (INQTY). Processing input
        ' lines below remove stock of the input product (OUTQTY). Both are dated by the processing
        ' header's dateofprocessing.
        sQryprocessingout = "select 0 AS OQTY, sum(processingoutdetail.outpno1qty) as INQTY ,0 AS OUTQTY,processingoutdetail.outpno1 as pno1,processingoutdetail.BatchNo as batchno from processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname where PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by processingoutdetail.outpno1,processingoutdetail.BatchNo"

        sQryprocessingin = "select 0 AS OQTY, 0 as INQTY, sum(processingINdetail.INpno1qty) AS OUTQTY,processingINdetail.inpno1 as pno1,processingINdetail.BatchNo as batchno from processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname where PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by processingINdetail.inpno1,processingINdetail.BatchNo"

        ' UNION ALL keeps duplicate rows, so two sources with identical sums for the same batch
        ' both count. The outer query then groups by batch.
        sqry4 = sQryStk & " union all " & sQryPur & " UNION ALL " & sQrytin & " UNION ALL " & sQrycn & " UNION ALL " & sQrysur & " UNION ALL " & sQrysalesout & " UNION ALL " & sQrytout & _
       " UNION ALL " & sQrysample & " UNION ALL " & sQryret & " UNION ALL " & sQryShortage & " UNION ALL " & sQryBreakage & " UNION ALL " & sQryHold & " UNION ALL " & _
       sQrychallan & " UNION ALL " & sQrysalesreturn & " UNION ALL " & sQrytoutreturn & " UNION ALL " & sQryrelease & " UNION ALL " & sQryreplacein & " UNION ALL " & sQryPack & " UNION ALL " & _
       sQryreplaceout & " UNION ALL " & sQrytinreturn & " UNION ALL " & sQrypurreturn & " UNION ALL " & sQrypackreturn & " UNION ALL " & sQryprocessingout & " UNION ALL " & sQryprocessingin

        ' CLOSINGQTY is opening plus in minus out, summed per batch. For example, OQTY 50, INQTY
        ' 20 and OUTQTY 35 give 35. The product's purchasetax is linked to its taxplan row and
        ' then to the account party. Because the WHERE clause tests party.pcode against P_Tax,
        ' batches with no matching tax account drop out despite the left joins. P_Tax must
        ' therefore be a ready-made SQL list. The ORDER BY puts all batches of one tax name next
        ' to each other, which the tax-header logic in the loop relies on.
        sqry1 = "select p_data.BatchNo, SUM(p_data.OQTY+p_data.INQTY-p_data.OUTQTY) AS CLOSINGQTY,p_data.pno1,product.pname as product,taxplan.account as acccode, " & _
                " taxplan.taxname as taxacc,party1.pname as prodcompany, product.groupname," & _
                " ltrim(str(product.pack1))+'X'+ltrim(str( product.pack2)) as Packing, product.ProdPack,iif(isnull(unit.unitname),'',unit.unitname) as unitname" & _
                " from ((((((" & sqry4 & ")" & " as p_data " & _
                " left join product on p_data.pno1=product.pno1) left join taxplan on " & _
                " product.purchasetax=taxplan.taxname) left join party on taxplan.account=party.pcode)LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) left join party as party1 on product.company=party1.pcode)" & _
                " left join unit on product.unit=unit.unitno" & _
                " WHERE GSTTYPE<>0  and party.pcode in (" & P_Tax & ")" & _
                " group by p_data.batchno,p_data.pno1,product.pname,taxplan.account ,taxplan.taxname,party1.pname, product.groupname, product.pack1,product.pack2, " & _
                " product.ProdPack,unit.unitname" & _
                " order by taxplan.taxname,product.pname,p_data.BatchNo"

        rsp = New ADODB.Recordset
        RsReport_pur1 = New ADODB.Recordset
        If rsp.State = 1 Then rsp.Close()
        rsp = New ADODB.Recordset

        ' A static cursor lets AbsolutePosition report the record's position, which the progress
        ' display below depends on.
        Call rsp.Open(sqry1, cnnConst, CursorTypeEnum.adOpenStatic)
        ' j is the next grid row to write. Rows is grown one step behind j throughout, so the row
        ' being written always exists.
        j = 2
        lngLoop = 0
        myform.MSHFlexGrid1.Rows = 3

        '****   vat per percnt Total OF A Vat Amount *********************

        Do While rsp.EOF = False

            ' The progress window is created when the cursor is on the first record. Every later
            ' record polls it instead.
            ws1 = rsp.AbsolutePosition
            s = "VAT WISE PRODUCT INPUT CREDIT " & cdt1 & " To " & cdt2 & ""

            If Val(ws1) = 1 Then
                pl = pmsSetProcess("Please Wait !!! Preparing Report.....", s)
            Else
                ' When pmsProcessStatus returns True, the method returns at once and the grid
                ' keeps only the rows written so far, with no G TOTAL row.
                If pmsProcessStatus(pl, "") Then
                    Exit Sub
                End If
            End If
            frmtitle = "Gathering Information....."

            ' Batches with a closing quantity of zero or less are skipped here. As a result, every
            ' batch that reaches the bill allocation has stock to spread across bills.
            Do Until rsp.EOF OrElse rsp.Fields("CLOSINGQTY").Value > 0
                rsp.MoveNext()
            Loop
            ' Skipping may run past the last record, so the outer loop ends here and the grand
            ' total is still written.
            If rsp.EOF Then Exit Do
            TaxName = rsp.Fields("taxacc").Value

            ' PrevTaxName starts unset, so the first batch printed with a tax name gets a header.
            ' After that, a new yellow header row carrying the tax name in column 1 is written
            ' only when the tax name changes. This relies on the ORDER BY in sqry1.
            If TaxName <> PrevTaxName Then
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                myform.MSHFlexGrid1.set_TextMatrix(j, 1, rsp.Fields("taxacc").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
            End If

            ' Columns 0 to 8 hold the batch's product details. They share a grid row with the
            ' first bill or OPENING line written for the batch.
            lngLoop = 0
            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("pno1").Value)
            lngLoop = lngLoop + 1

            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("product").Value)
            lngLoop = lngLoop + 1


            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("groupname").Value)
            lngLoop = lngLoop + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("unitname").Value)
            lngLoop = lngLoop + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("Packing").Value)
            lngLoop = lngLoop + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("prodcompany").Value)
            lngLoop = lngLoop + 1
            ' ProdPack is written in column 6, under the HSN/SAC heading.
            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("ProdPack").Value)
            lngLoop = lngLoop + 1

            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("batchno").Value)
            lngLoop = lngLoop + 1

            myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsp.Fields("CLOSINGQTY").Value)
            lngLoop = lngLoop + 1

            StkClosing = rsp.Fields("CLOSINGQTY").Value
            PB_PNO1 = rsp.Fields("pno1").Value
            ' Apostrophes are doubled so the batch number can sit inside the quoted SQL literals
            ' below. For example, A'1 becomes A''1.
            PB_BATCHNO = Replace(rsp.Fields("batchno").Value, "'", "''")

            ' This subquery selects purchase documents that have a line for this product and batch
            ' whose taxper matches a taxplan name. It is used as an IN filter in both bill
            ' queries.
            sSql = "SELECT DISTINCT purchasedetail.sno FROM taxplan INNER JOIN purchasedetail ON taxplan.taxname = purchasedetail.taxper where purchasedetail.pno1=" & PB_PNO1 & " and purchasedetail.batchno='" & PB_BATCHNO & "'"

            ' Bills in the report period for this product and batch, newest first. The closing
            ' stock is therefore attributed to the most recent receipts before older ones.
            qryprodbatchBill = "Select purchasedetail.TOTAL, purchasedetail.scheme, party.bstno, purchase.sno, purchase.invno, purchase.invdate, purchase.sdate, party.pname, party.address1, party.address2, party.city, party.state, purchasedetail.qtybilled, purchasedetail.qtyfree, purchasedetail.discountamount, purchasedetail.discountper, purchasedetail.purchaserate, purchasedetail.salerate, purchasedetail.mrp, purchasedetail.batchno, purchasedetail.taxper " & _
                               "FROM (purchase LEFT JOIN purchasedetail On purchase.sno = purchasedetail.sno) LEFT JOIN party On purchase.pcode = party.pcode " & _
                               "where purchasedetail.pno1=" & PB_PNO1 & " And purchasedetail.batchno='" & PB_BATCHNO & "' and purchase.sno in (" & sSql & ") and purchase.sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by purchase.sdate desc"

            If RsReport_pur1.State = 1 Then RsReport_pur1.Close()
            Call RsReport_pur1.Open(qryprodbatchBill, cnnConst, CursorTypeEnum.adOpenStatic)

            ' j1 is 9, the first purchase column, because columns 0 to 8 were just written.
            j1 = lngLoop
            ' These per-batch totals are reset for each batch and feed only the batch's TOTAL row.
            oqty = 0
            totval = 0
            TotDisAmt = 0
            TotTaxAmt = 0
            TotNetAmt = 0
            lopval = 0
            Do While RsReport_pur1.EOF = False
                ' Together the two tests admit a bill whenever stock is still left, and also when
                ' the bill's qtybilled is no more than the remaining stock. Once StkClosing
                ' reaches 0, later bills with a positive qtybilled are passed over.
                If StkClosing >= RsReport_pur1.Fields("qtybilled").Value Or (StkClosing > 0 And StkClosing < RsReport_pur1.Fields("qtybilled").Value) Then

                    lngLoop = j1

                    lopval = lopval + 1
                    qty = 0

                    dis = 0
                    Sch = 0
                    ' A bill larger than the remaining stock is used only in part. Its amount is
                    ' recomputed as stock × purchaserate and its discount as that amount ×
                    ' discountper / 100. For example, 10 left against a 25-unit bill at rate 12.50
                    ' with 4% gives 125.00 and 5.00. A bill that fits completely uses the stored
                    ' total and discountamount as they are.
                    If StkClosing < RsReport_pur1.Fields("qtybilled").Value Then
                        qty = StkClosing

                        dis = StkClosing * RsReport_pur1.Fields("purchaserate").Value
                        Sch = dis * RsReport_pur1.Fields("discountper").Value / 100
                    Else
                        qty = RsReport_pur1.Fields("qtybilled").Value
                        dis = RsReport_pur1.Fields("total").Value
                        Sch = RsReport_pur1.Fields("discountamount").Value

                    End If

                    ' Each allocated bill adds to both the batch totals here and the report-wide
                    ' totals below. The OPENING row does the same later, except that it adds no
                    ' discount.
                    oqty = oqty + qty
                    totval = totval + dis
                    TotDisAmt = TotDisAmt + Sch

                    QtyIn1 = QtyIn1 + qty
                    p_totval = p_totval + dis
                    p_discount = p_discount + Sch

                    ' Columns 9 to 17 carry the bill's receipt number, receipt date, invoice
                    ' number, invoice date and supplier details, in heading order. Dates are
                    ' written as dd/MM/yy.
                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("sno").Value)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(RsReport_pur1.Fields("sdate").Value, "dd/MM/yy"))
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("invno").Value)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(RsReport_pur1.Fields("invdate").Value, "dd/MM/yy"))
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("pname").Value)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("bstno").Value)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("address1").Value)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("city").Value)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("state").Value)
                    lngLoop = lngLoop + 1

                    ' Column 18 shows the allocated quantity, which may be smaller than the bill's
                    ' qtybilled. It does not show the full billed quantity.
                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, qty)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(RsReport_pur1.Fields("purchaserate").Value, "########0.00"))
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(Val(dis), "########0.00"))
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, RsReport_pur1.Fields("discountper").Value)
                    lngLoop = lngLoop + 1

                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(Val(Sch), "########0.00"))
                    lngLoop = lngLoop + 1


                    ' The tax comes from RG_ReturnTaxValue_g01062019, given the rate, MRP,
                    ' allocated quantity, the bill's discount percent and the batch's tax account
                    ' code from the outer record.
                    dt = RG_ReturnTaxValue_g01062019(constring, RsReport_pur1.Fields("purchaserate").Value, RsReport_pur1.Fields("mrp").Value, Val(qty), 0, RsReport_pur1.Fields("discountper").Value, rsp.Fields("acccode").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(dt, "########0.00"))
                    lngLoop = lngLoop + 1

                    ' The net amount is purchaserate × allocated quantity plus the tax value. For
                    ' example, 10 × 12.50 + 6.25 gives 131.25.
                    myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format((RsReport_pur1.Fields("purchaserate").Value * qty) + dt, "########0.00"))

                    TotTaxAmt = TotTaxAmt + dt
                    ' The net totals are summed from the formatted cell text read back through
                    ' Val. They therefore add the two-decimal values shown in the grid rather than
                    ' unrounded ones.
                    TotNetAmt = TotNetAmt + Val(myform.MSHFlexGrid1.get_TextMatrix(j, lngLoop))
                    p_vat = p_vat + dt
                    p_net = p_net + Val(myform.MSHFlexGrid1.get_TextMatrix(j, lngLoop))

                    ' Each written bill line moves to a fresh row and grows the grid by one row to
                    ' match.
                    j = j + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    ' Reducing the remaining stock here is what limits the later bills and the
                    ' OPENING row to the quantity not yet covered.
                    StkClosing = StkClosing - qty

                End If
                RsReport_pur1.MoveNext()
            Loop

            ' When a second database is configured and the current period's bills did not cover
            ' the stock, bills for the same product and batch are searched there as well.
            If r_CnnStr <> "" And StkClosing > 0 Then

                ' Unlike the first pass, this query has no date range, so any matching bill in the
                ' second database qualifies, newest first. The sSql subquery runs against that
                ' same database.
                qryprodbatchBill = "SELECT purchasedetail.TOTAL, purchasedetail.scheme, party.bstno, purchase.sno, purchase.invno, purchase.invdate, purchase.sdate, party.pname, party.address1, party.address2, party.city, party.state, purchasedetail.qtybilled, purchasedetail.qtyfree, purchasedetail.discountamount, purchasedetail.discountper, purchasedetail.purchaserate, purchasedetail.salerate, purchasedetail.mrp, purchasedetail.batchno, purchasedetail.taxper " & _
                      "FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN party ON purchase.pcode = party.pcode " & _
                      "where purchasedetail.pno1=" & PB_PNO1 & " and purchasedetail.batchno='" & PB_BATCHNO & "' and purchase.sno in (" & sSql & ") " & _
                      " order by purchase.sdate desc"

                If rsReport.State = 1 Then rsReport.Close()
                Call rsReport.Open(qryprodbatchBill, cnn, CursorTypeEnum.adOpenStatic)
                Do While rsReport.EOF = False
                    ' The allocation, columns and totals here repeat the first pass exactly. The
                    ' closing stock left over from the first pass continues to shrink.
                    If StkClosing >= rsReport.Fields("qtybilled").Value Or (StkClosing > 0 And StkClosing < rsReport.Fields("qtybilled").Value) Then

                        lngLoop = j1

                        lopval = lopval + 1
                        qty = 0

                        dis = 0
                        Sch = 0
                        If StkClosing < rsReport.Fields("qtybilled").Value Then
                            qty = StkClosing

                            dis = StkClosing * rsReport.Fields("purchaserate").Value
                            Sch = dis * rsReport.Fields("discountper").Value / 100
                        Else
                            qty = rsReport.Fields("qtybilled").Value
                            dis = rsReport.Fields("total").Value
                            Sch = rsReport.Fields("discountamount").Value

                        End If

                        oqty = oqty + qty
                        totval = totval + dis
                        TotDisAmt = TotDisAmt + Sch

                        QtyIn1 = QtyIn1 + qty
                        p_totval = p_totval + dis
                        p_discount = p_discount + Sch

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("sno").Value)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(rsReport.Fields("sdate").Value, "dd/MM/yy"))
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("invno").Value)
                        lngLoop = lngLoop + 1


                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(rsReport.Fields("invdate").Value, "dd/MM/yy"))
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("pname").Value)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("bstno").Value)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("address1").Value)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("city").Value)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("state").Value)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, qty)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(rsReport.Fields("purchaserate").Value, "########0.00"))
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(Val(dis), "########0.00"))
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, rsReport.Fields("discountper").Value)
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(Val(Sch), "########0.00"))
                        lngLoop = lngLoop + 1


                        ' The tax account code still comes from the outer batch record in the main
                        ' database. Only the bill values come from the second database.
                        dt = RG_ReturnTaxValue_g01062019(constring, rsReport.Fields("purchaserate").Value, rsReport.Fields("mrp").Value, Val(qty), 0, rsReport.Fields("discountper").Value, rsp.Fields("acccode").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(dt, "########0.00"))
                        lngLoop = lngLoop + 1

                        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format((rsReport.Fields("purchaserate").Value * qty) + dt, "########0.00"))

                        TotTaxAmt = TotTaxAmt + dt
                        TotNetAmt = TotNetAmt + Val(myform.MSHFlexGrid1.get_TextMatrix(j, lngLoop))
                        p_net = p_net + Val(myform.MSHFlexGrid1.get_TextMatrix(j, lngLoop))
                        p_vat = p_vat + dt

                        j = j + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        StkClosing = StkClosing - qty

                    End If
                    rsReport.MoveNext()
                Loop

            End If

            ' Stock still not covered by any bill is shown as an OPENING line. It is priced from
            ' the stock table rather than from a bill.
            If StkClosing > 0 Then

                lngLoop = j1

                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, "OPENING")
                lngLoop = lngLoop + 1
                ' OPENING sits in column 9. Columns 10 to 17 stay empty and the remaining quantity
                ' goes into column 18, Pur Qty.
                lngLoop = lngLoop + 8
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, StkClosing)
                lngLoop = lngLoop + 1

                If RsReport_pur1.State = 1 Then RsReport_pur1.Close()
                ' iif and isnull turn a missing purchaserate or MRP on the stock row into 0. The
                ' line then shows zero rate and amount instead of blank cells.
                Call RsReport_pur1.Open("select iif(isnull(purchaserate),0,purchaserate) as purrate ,  iif(isnull(mrp),0,mrp) as mrp1 from stock where pno1=" & PB_PNO1 & " and batchno='" & PB_BATCHNO & "'", cnnConst, CursorTypeEnum.adOpenStatic)

                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(RsReport_pur1.Fields("purrate").Value, "########0.00"))
                lngLoop = lngLoop + 1


                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(RsReport_pur1.Fields("purrate").Value * StkClosing, "########0.00"))
                lngLoop = lngLoop + 1

                ' The DIS% and Dis Amt cells are 0 on this line, and the tax call below also
                ' receives 0 as its discount.
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, 0)
                lngLoop = lngLoop + 1

                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, 0)
                lngLoop = lngLoop + 1

                dt = 0

                ' This uses the same tax routine and account code as the bill lines. The base is
                ' the stock price times the remaining quantity.
                dt = RG_ReturnTaxValue_g01062019(constring, RsReport_pur1.Fields("purrate").Value, RsReport_pur1.Fields("mrp1").Value, StkClosing, 0, 0, rsp.Fields("acccode").Value)

                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(dt, "########0.00"))
                lngLoop = lngLoop + 1

                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(RsReport_pur1.Fields("purrate").Value * StkClosing + dt, "########0.00"))

                ' Unlike the bill rows, j is not advanced after the OPENING line. The TOTAL row's
                ' own increment, or the increment at the end of the batch, moves past it.
                oqty = oqty + StkClosing
                TotTaxAmt = TotTaxAmt + dt
                TotNetAmt = TotNetAmt + Val(myform.MSHFlexGrid1.get_TextMatrix(j, lngLoop))
                totval = totval + (RsReport_pur1.Fields("purrate").Value * StkClosing)
                lopval = lopval + 1
                QtyIn1 = QtyIn1 + StkClosing
                p_vat = p_vat + dt
                p_net = p_net + Val(myform.MSHFlexGrid1.get_TextMatrix(j, lngLoop))
                p_totval = p_totval + (RsReport_pur1.Fields("purrate").Value * StkClosing)

            End If

            '*************************************RG TOTAL STARTS HERE*********************************
            If lopval > 1 Then

                ' A TOTAL row is written only when the batch took more than one line (bills plus
                ' OPENING). For example, a batch starting at row 2 with two bills uses rows 2 and
                ' 3, leaves row 4 blank and puts TOTAL on row 5.
                j = j + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                lngLoop = j1

                myform.MSHFlexGrid1.Col = lngLoop
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, "TOTAL")

                ' From j1 (9), these offsets reach column 18 for quantity, 20 for amount, 22 for
                ' discount, 23 for tax and 24 for net, matching the detail rows. Rate and DIS% are
                ' left blank.
                lngLoop = lngLoop + 9
                myform.MSHFlexGrid1.Col = lngLoop
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, oqty)

                lngLoop = lngLoop + 2
                myform.MSHFlexGrid1.Col = lngLoop
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(totval, "########0.00"))

                lngLoop = lngLoop + 2
                myform.MSHFlexGrid1.Col = lngLoop
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(TotDisAmt, "########0.00"))

                lngLoop = lngLoop + 1
                myform.MSHFlexGrid1.Col = lngLoop

                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(TotTaxAmt, "########0.00"))


                lngLoop = lngLoop + 1
                myform.MSHFlexGrid1.Col = lngLoop
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(TotNetAmt, "########0.00"))
            End If
            ' The tax name is remembered so the next batch prints a header only if its tax name
            ' differs.
            PrevTaxName = rsp.Fields("taxacc").Value
            ' This skips past the last written row, leaving one blank row between batches unless
            ' an OPENING line occupied that row.
            j = j + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rsp.MoveNext()
        Loop


        ' The grand total goes one row further down, in bold with a yellow background on each
        ' filled cell.
        j = j + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' j1 still holds 9 from the last batch printed. If no batch was printed it is 0, so the
        ' grand total cells start at column 0.
        lngLoop = j1
        myform.MSHFlexGrid1.Col = lngLoop
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, "G TOTAL")
        lngLoop = lngLoop + 9
        myform.MSHFlexGrid1.Col = lngLoop
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The column offsets match the TOTAL rows, but the values come from the report-wide
        ' accumulators and cover every batch.
        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, QtyIn1)

        lngLoop = lngLoop + 2
        myform.MSHFlexGrid1.Col = lngLoop
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(p_totval, "########0.00"))

        lngLoop = lngLoop + 2
        myform.MSHFlexGrid1.Col = lngLoop
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(p_discount, "########0.00"))

        lngLoop = lngLoop + 1
        myform.MSHFlexGrid1.Col = lngLoop
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(p_vat, "########0.00"))

        lngLoop = lngLoop + 1
        myform.MSHFlexGrid1.Col = lngLoop
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, lngLoop, Format(p_net, "########0.00"))
        '*********************************RG TOTAL ENDS HERE                  ****************************
        myform.Show()

        ' The same progress handle created on the first record is closed after the grid is filled
        ' and the form is shown.
        Call pmsCloseProcess(pl)

    End Sub

End Class
