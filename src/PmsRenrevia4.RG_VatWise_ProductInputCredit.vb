Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills the form's grid with a report that splits each product batch's closing stock into the
    ''' purchase lines it is taken to come from, grouped under tax-name headings, with tax and net
    ''' amounts on every row. It first gathers the tax rates used on purchases and posted transfers
    ''' in the period. It then sums opening stock and the listed inward and outward movements per
    ''' product and batch to get closing quantities. Each batch with stock above zero is matched
    ''' against its purchase lines newest first, then against the same lines in the database named
    ''' by r_CnnStr when one is given, and any quantity still left becomes an OPENING row priced
    ''' from the stock table. Per-batch TOTAL rows and a final G TOTAL row close the report, and a
    ''' progress window opened on the first record is polled on later passes of the main loop.
    ''' </summary>
    Public Sub RG_VatWise_ProductInputCredit(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Tax As String, ByVal r_CnnStr As String)
        ' myProcess keeps the progress handle returned by pmsSetProcess, so it can be polled and
        ' closed later. mPrevtax keeps the tax name of the batch shown last; a heading row is
        ' added whenever the next batch's tax name differs from it.
        Dim myProcess, mPrevtax As Object
        ' OpeningCol is the first purchase-detail column (column 9, Rec no). Every purchase row,
        ' OPENING row and TOTAL row starts from it.
        Dim OpeningCol As Integer
        ' These grand totals run across all batches and feed the G TOTAL row. AmGtotalPur sums
        ' quantities, AmGtotalMrp sums PUR AMT values, AmGtotalDis sums discounts, AmGtotalTax
        ' sums tax, and AmGrdGtotal sums net amounts.
        Dim AmGtotalPur, AmGtotalMrp, AmGtotalDis, AmGtotalTax, AmGrdGtotal As Double
        ' A database or company file that cannot open raises to the caller; a failing step after
        ' that (a NULL field) is skipped.
        On Error GoTo 0
        Dim sql, sql1, strsql, mTaxSql, taxstring, mHeader, mCol, mColNo, sqlOpening As Object
        Dim sql2, sql3, sql4, sql5, sql6, sql7, sql8, sql9, sql10, sql11, sql12, sql13, sql14, sql15, sql16, sql17, sql18, sql19, sql20, sql21, sql22 As Object
        Dim sqls, mRow, MDSno, mMessage, mpname, mTaxname, mSnoSql, msp1, mTakeQty, mTakeAmt, mTakeDis As Object
        ' mQty is the part of the current batch's closing stock that has not yet been matched to a
        ' row, and it shrinks as each row is taken.
        Dim mQty, mPvno, mSMrp As Double
        Dim mCount As Integer
        Dim mPbatchno As String
        ' These per-batch totals are reset before each batch's purchase rows and are shown in that
        ' batch's TOTAL row.
        Dim mTotQty, mTotAmt, mTotDisc, mTotTax, mTotNet As Double
        Dim ErrLog As New clsPmsErrorLog
        Dim Cnn As New ADODB.Connection
        Cnn.Open(constring)
        Dim rsProduct As New ADODB.Recordset
        Dim RsReport As New ADODB.Recordset
        Dim RsTaxRs As New ADODB.Recordset
        ' The second connection is opened only when r_CnnStr is given; it is used only for the
        ' second search pass below.
        Dim ConnectionCompany As New ADODB.Connection
        If r_CnnStr <> "" Then
            ConnectionCompany.Open(r_CnnStr)
        End If
        On Error Resume Next

        ' The dates are pasted between # marks as Access date literals, so p_Dt1 and p_Dt2 must be
        ' date text the database can parse.
        sql = "select distinct taxper from (purchasedetail left join purchase on purchase.sno=purchasedetail.sno) where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by purchasedetail.pno1,batchno,purchasedetail.taxper"
        ' Transfers in count only where postinginreport is true; the same flag limits the transfer
        ' rows in the stock queries below.
        sql1 = "select distinct taxper from (transferindetail left join transferin on transferindetail.sno=transferin.sno) where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport=true group by transferindetail.pno1,batchno,transferindetail.taxper"
        strsql = sql & Chr(13) & " UNION ALL " & Chr(13) & sql1 & Chr(13)
        ' UNION ALL keeps the rates from both sources, and the outer DISTINCT merges a rate that
        ' appears in both into one.
        mTaxSql = "Select distinct taxper from (" & strsql & ")"
        RsTaxRs.Open(mTaxSql, Cnn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The list starts with a quoted empty entry, so the IN clause built from it is never
        ' empty. Each rate is then appended after a comma with any single quote doubled; rates 5
        ' and 12 give '','5','12'.
        taxstring = "''"
        ' State 1 means the recordset opened. If the query failed under Resume Next, the list
        ' keeps only its starting entry.
        If RsTaxRs.State = 1 Then
            If RsTaxRs.RecordCount > 0 Then
                While Not RsTaxRs.EOF
                    If taxstring = "" Then
                        taxstring = "'" & Replace(RsTaxRs.Fields("taxper").Value & "", "'", "''") & "'"
                    Else
                        taxstring = taxstring & ",'" & Replace(RsTaxRs.Fields("taxper").Value & "", "'", "''") & "'"
                    End If
                    RsTaxRs.MoveNext()
                End While
            End If
            RsTaxRs.Close()
            RsTaxRs = Nothing
        End If

        ' The array has 38 slots and slot 0 is unused. Headings are stored from index 1, so
        ' heading k labels grid column k-1, and 25 headings are filled.
        mHeader = New Object(37) {}
        mCol = 1
        mHeader(mCol) = "PNo"
        mCol = mCol + 1
        mHeader(mCol) = "Product"
        mCol = mCol + 1
        mHeader(mCol) = "Group"
        mCol = mCol + 1
        mHeader(mCol) = "unit"
        mCol = mCol + 1
        mHeader(mCol) = "pack"
        mCol = mCol + 1
        mHeader(mCol) = "company"
        mCol = mCol + 1
        mHeader(mCol) = "HSN/SAC"
        mCol = mCol + 1
        ' The batch column heading is taken from BatchName rather than fixed text.
        mHeader(mCol) = BatchName(constring)
        mCol = mCol + 1
        mHeader(mCol) = "CL Qty"
        mCol = mCol + 1
        mHeader(mCol) = "Rec no"
        mCol = mCol + 1
        mHeader(mCol) = "Rec date"
        mCol = mCol + 1
        mHeader(mCol) = "inv no"
        mCol = mCol + 1
        mHeader(mCol) = "inv date"
        mCol = mCol + 1
        mHeader(mCol) = "Supplier"
        mCol = mCol + 1
        mHeader(mCol) = "TIN/GST No"
        mCol = mCol + 1
        mHeader(mCol) = "Address"
        mCol = mCol + 1
        mHeader(mCol) = "City"
        mCol = mCol + 1
        mHeader(mCol) = "State"
        mCol = mCol + 1
        mHeader(mCol) = "Pur Qty"
        mCol = mCol + 1
        mHeader(mCol) = "Pur Rate"
        mCol = mCol + 1
        mHeader(mCol) = "PUR AMT"
        mCol = mCol + 1
        mHeader(mCol) = "DIS%"
        mCol = mCol + 1
        mHeader(mCol) = "Dis Amt"
        mCol = mCol + 1
        mHeader(mCol) = "TAX AMT"
        mCol = mCol + 1
        mHeader(mCol) = "NET AMT"
        ' After the last heading mCol is 25, so the grid gets columns 0 to 24.
        myform.MSHFlexGrid1.set_Cols(mCol)
        ' Row 0 is the fixed heading row and row 1 stays blank, so data starts on row 2.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.FixedRows = 1
        ' The end bound is read once before the loop starts, so the loop runs from 0 to 24 even
        ' though mCol is reused as the loop variable. Column c gets heading c+1 in upper case.
        For mCol = 0 To mCol - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, mCol, UCase(mHeader(mCol + 1)))
        Next

        ' Alignment and width are set column by column in heading order. The grid's setting 1 is
        ' left-center and 7 is right-center.
        mColNo = 0
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 3500)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 2000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1500)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1500)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 3000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 2000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1500)
        mColNo = mColNo + 1
        ' Column 8 (CL Qty) is the only right-aligned column before the purchase figures.
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1500)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1200)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1300)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1200)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 3000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 2000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 3000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 1)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1
        ' Columns 18 to 24 (Pur Qty through NET AMT) hold numbers and are right aligned.
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1
        ' Column 21 (DIS%) is narrower than the other figure columns.
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1000)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1
        myform.MSHFlexGrid1.set_ColAlignment(mColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(mColNo, 7)
        myform.MSHFlexGrid1.set_ColWidth(mColNo, 1700)
        mColNo = mColNo + 1

        ' The label font is rebuilt with the same name and size so that only the style changes to
        ' bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "TAX WISE PRODUCT INPUT CREDIT"
        myform.Label3.Text = "TAX WISE PRODUCT INPUT CREDIT As On " & cdt2

        ' Opening stock has no date filter. Every movement query returns the same five columns,
        ' with zeros in the two quantity columns it does not fill, so the UNION ALL lines up.
        sqlOpening = "select sum(prodstockopening.quantity+prodstockopening.quantityfree) as OQTY ,0 AS INQTY,0 AS OUTQTY,pno1,batchno from prodstockopening group by pno1,batchno"
        ' Purchases count as inward stock, with billed, free and replacement quantities added
        ' together.
        sql = "select 0 AS OQTY,sum(qtybilled+qtyfree+qtyrepl) as INQTY,0 AS OUTQTY,pno1,batchno from purchasedetail " & _
                  "left join purchase on purchase.sno=purchasedetail.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        sql1 = "select 0 AS OQTY,sum(qtybilled+qtyfree+qtyrepl) as INQTY,0 AS OUTQTY,pno1,batchno from transferindetail " & _
                   "left join transferin on transferindetail.sno=transferin.sno where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  " & _
                   "postinginreport=true group by pno1,batchno"
        ' Credit notes count only when their status is 'F'; debit notes and the return queries use
        ' the same rule.
        sql2 = "select 0 AS OQTY,sum(creditdetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from creditdetail " & _
                "left join credit on credit.creditno=creditdetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' " & _
                "group by pno1,batchno"
        sql3 = "select 0 AS OQTY,sum(surplusdetail.quantity+freequantity) as INQTY,0 AS OUTQTY,pno1,batchno from surplusdetail " & _
                   "left join surplus on surplusdetail.invno=surplus.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        ' Sales, transfers out, samples, debits, shortages, breakages and holds all count as
        ' outward stock.
        sql4 = "select 0 AS OQTY,0 AS INQTY,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,pno1,batchno from saledetail " & _
                    "left join sale on sale.invno=saledetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# GROUP BY pno1,batchno"
        sql5 = "select 0 AS OQTY,0 AS INQTY,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,pno1,batchno from transferoutdetail " & _
                      "left join transferout on transferout.invno=transferoutdetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  " & _
                      "postinginreport=true group by pno1,batchno"
        sql6 = "select 0 AS OQTY,0 AS INQTY,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,pno1,batchno from sampledetail " & _
                      "left join sample on sample.invno=sampledetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        sql7 = "select 0 AS OQTY,0 AS INQTY,sum(debitdetail.quantity+quantityfree) as OUTQTY,pno1,batchno from debitdetail " & _
                "left join debit on debit.creditno=debitdetail.creditno where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' " & _
                "group by pno1,batchno"
        sql8 = "select 0 AS OQTY,0 AS INQTY,sum(shortagedetail.quantity+freequantity) AS OUTQTY,pno1,batchno from shortagedetail " & _
                          "left join shortage on shortage.invno=shortagedetail.invno  where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        sql9 = "select 0 AS OQTY,0 AS INQTY,sum(breakagedetail.quantity+freequantity) as OUTQTY,breakagedetail.pno1,batchno from breakagedetail left join breakage on breakagedetail.invno=breakage.invno " & _
                  " where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by pno1,batchno"
        sql10 = "select 0 AS OQTY,0 AS INQTY,sum(holddetail.quantity+freequantity) as OUTQTY,pno1,batchno from holddetail left join hold on hold.invno=holddetail.invno " & _
                  "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        ' Challan receipts count as inward stock with the converted quantity taken off.
        sql11 = "select 0 AS OQTY,sum(qtybilled+qtyfree-convqty) as INQTY, 0 AS OUTQTY,pno1,batchno from challandetail left join challan on challandetail.sno=challan.sno " & _
                    "where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        sql12 = "select 0 AS OQTY,sum(salesreturndetail.quantity+quantityfree) as INQTY ,0 AS OUTQTY,pno1,batchno from salesreturndetail left join sale on sale.invno=salesreturndetail.creditno " & _
               "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"
        sql13 = "select 0 AS OQTY,sum(toutreturndetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno " & _
                "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' and postinginreport=true group by pno1,batchno"
        sql14 = "select 0 AS OQTY,sum(releasedetail.quantity+freequantity) as INQTY,0 AS OUTQTY,pno1,batchno from releasedetail " & _
            "left join release on release.invno=releasedetail.invno where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        sql15 = "select 0 AS OQTY,sum(replaceindetail.quantity+quantityfree) as INQTY,0 AS OUTQTY,pno1,batchno from replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno " & _
               "where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and status='F' group by pno1,batchno"
        ' Packs count as outward stock only for rows where convert is false.
        sql16 = "select 0 AS OQTY,0 AS INQTY,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,pno1,batchno from packdetail left join pack on packdetail.invno=pack.invno " & _
                "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and convert=false group by pno1,batchno"
        sql17 = "select 0 AS OQTY,0 AS INQTY,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,pno1,batchno from replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno " & _
                 "where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by pno1,batchno"
        sql18 = "select 0 AS OQTY,0 AS INQTY, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,pno1,batchno from TinReturnDetail left join transferin on" & _
                        " TinReturnDetail.creditno=transferin.sno where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                        "# and status='F' and  postinginreport=true group by pno1,batchno"
        sql19 = "select 0 AS OQTY,0 AS INQTY, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,pno1,batchno from PurReturnDetail left join purchase on" & _
                        " PurReturnDetail.creditno=purchase.sno where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                        "# and status='F' group by pno1,batchno"
        sql20 = "select 0 AS OQTY, sum(packreturndetail.quantity+quantityfree) as INQTY, 0 AS OUTQTY,pno1,batchno from packreturndetail left join PACK " & _
                "on packreturndetail.creditno=PACK.INVNO where pACK.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & _
                "# and status='F' and convert=false group by pno1,batchno"
        ' In processing, the products that come out (outpno1) count as inward stock and the inputs
        ' consumed (inpno1) count as outward stock. Both are renamed pno1 and batchno to match the
        ' union's columns.
        sql21 = "select 0 AS OQTY, sum(processingoutdetail.outpno1qty) as INQTY ,0 AS OUTQTY,processingoutdetail.outpno1 as pno1,processingoutdetail.BatchNo as batchno from processingoutdetail LEFT join PROCESSING" & _
                " on processingoutdetail.processingname = PROCESSING.processingname where PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & _
                "#  group by processingoutdetail.outpno1,processingoutdetail.BatchNo"
        sql22 = "select 0 AS OQTY, 0 as INQTY, sum(processingINdetail.INpno1qty) AS OUTQTY,processingINdetail.inpno1 as pno1,processingINdetail.BatchNo as batchno from processingINdetail LEFT join PROCESSING" & _
            " on processingINdetail.processingname = PROCESSING.processingname where PROCESSING.dateofprocessing between # " & p_Dt1 & "# and # " & p_Dt2 & _
            "# group by processingINdetail.inpno1,processingINdetail.BatchNo"

        ' UNION ALL is needed because plain UNION would drop a second movement row whose values
        ' exactly match the first, and that quantity would be lost from the sum.
        strsql = sqlOpening & " union all " & sql & " UNION ALL " & sql1 & " UNION ALL " & sql2 & " UNION ALL " & sql3 & " UNION ALL " & sql4 & " UNION ALL " & _
                 sql5 & " UNION ALL " & sql6 & " UNION ALL " & sql7 & " UNION ALL " & sql8 & " UNION ALL " & sql9 & " UNION ALL " & sql10 & " UNION ALL " & sql11 & " UNION ALL " & _
                 sql12 & " UNION ALL " & sql13 & " UNION ALL " & sql14 & " UNION ALL " & sql15 & " UNION ALL " & sql16 & " UNION ALL " & sql17 & " UNION ALL " & _
                 sql18 & " UNION ALL " & sql19 & " UNION ALL " & sql20 & " UNION ALL " & sql21 & " UNION ALL " & sql22

        ' Closing stock per batch is OQTY+INQTY-OUTQTY summed; opening 10, purchases 50 and sales
        ' 35 give 25. Movements before p_Dt1 are not counted. The tax name comes through temp rows
        ' linking dlong1 to the product and dstring1 to the tax plan. P_Tax is pasted in as is, so
        ' it must already be a comma list of account codes. Sorting by tax name first keeps each
        ' tax's batches together, which the heading test in the loop relies on.
        sqls = "select p_data.BatchNo, SUM(p_data.OQTY+p_data.INQTY-p_data.OUTQTY) AS CLOSINGQTY,p_data.pno1,product.pname as product,taxplan.account as acccode, " & _
        " taxplan.taxname as taxacc,party1.pname as prodcompany, product.groupname, ltrim(str(product.pack1))+'X'+ltrim(str( product.pack2)) as Packing, product.ProdPack," & _
        "iif(isnull(unit.unitname),'',unit.unitname) as unitname " & _
       "from (((((((" & strsql & ") as p_data " & _
       " left join product on p_data.pno1=product.pno1)left join temp on product.pno1=temp.dlong1) left join taxplan on " & _
       " temp.dstring1=taxplan.taxname) left join party on taxplan.account=party.pcode)LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) left join party as" & _
       " party1 on product.company=party1.pcode) left join unit on product.unit=unit.unitno WHERE GSTTYPE<>0  and party.pcode in (" & P_Tax & ") and taxplan.taxname in(" & taxstring & ") group by p_data.batchno,p_data.pno1,product.pname,taxplan.account " & _
        ",taxplan.taxname,party1.pname, product.groupname, product.pack1,product.pack2, " & _
        " product.ProdPack,unit.unitname order by taxplan.taxname,product.pname,p_data.BatchNo"

        Dim rsProductpurchase As New ADODB.Recordset
        Dim Rssearch As New ADODB.Recordset
        If rsProductpurchase.State = 1 Then rsProductpurchase.Close()
        rsProductpurchase = New ADODB.Recordset
        rsProductpurchase.Open(sqls, Cnn, ADODB.CursorTypeEnum.adOpenStatic)
        ' mRow is the next row to write. Each time mRow goes up, Rows also goes up by one, which
        ' keeps Rows at mRow+1 so the row being written always exists.
        mRow = 2
        mCol = 0
        myform.MSHFlexGrid1.Rows = 3

        While Not rsProductpurchase.EOF
            ' AbsolutePosition is 1 only on the first record, so the progress window is created
            ' once. Later passes poll pmsProcessStatus, and a true result ends the sub, leaving
            ' the rows written so far.
            MDSno = rsProductpurchase.AbsolutePosition
            mMessage = "TAX WISE PRODUCT INPUT CREDIT " & cdt1 & " To " & cdt2
            If Val(MDSno) = 1 Then
                myProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", mMessage)
            Else
                If pmsProcessStatus(myProcess, "") Then
                    Exit Sub
                End If
            End If

            mpname = "Gathering Information....."

            ' Batches with zero or negative closing stock are skipped. If the skip runs past the
            ' end, Continue While tests EOF again and leaves the loop.
            Do Until rsProductpurchase.Fields("CLOSINGQTY").Value > 0
                rsProductpurchase.MoveNext()
                If rsProductpurchase.EOF Then Exit Do
            Loop
            If rsProductpurchase.EOF Then Continue While

            mTaxname = rsProductpurchase.Fields("taxacc").Value
            ' A heading row is added when the tax name changes. mPrevtax starts unset, so the
            ' first batch with a non-blank tax name gets one. CellBackColor colours the current
            ' cell, which is why Row and Col are set first.
            If mTaxname <> mPrevtax Then
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mRow, 1, rsProductpurchase.Fields("taxacc").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mRow = mRow + 1
            End If
            ' Columns 0 to 8 hold the product details. Packing shows pack1 X pack2, and ProdPack
            ' goes under the HSN/SAC heading.
            mCol = 0
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("pno1").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("product").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("groupname").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("unitname").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("Packing").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("prodcompany").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("ProdPack").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("batchno").Value)
            mCol = mCol + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProductpurchase.Fields("CLOSINGQTY").Value)
            mCol = mCol + 1
            mQty = rsProductpurchase.Fields("CLOSINGQTY").Value
            mPvno = rsProductpurchase.Fields("pno1").Value
            mPbatchno = rsProductpurchase.Fields("batchno").Value
            ' This subquery selects the purchase serials whose line for this product and batch has
            ' a tax rate matching a taxplan name. It is embedded as text, so it also runs on the
            ' second database.
            mSnoSql = "SELECT DISTINCT purchasedetail.sno FROM taxplan INNER JOIN purchasedetail ON taxplan.taxname = purchasedetail.taxper where purchasedetail.pno1=" & mPvno & " and purchasedetail.batchno='" & Replace(mPbatchno, "'", "''") & "'"

            ' The search takes this batch's purchase lines in the period, newest first, so the
            ' closing stock is matched to the most recent receipts first.
            msp1 = "Select purchasedetail.TOTAL, purchasedetail.scheme, party.bstno, purchase.sno, purchase.invno, " & _
            "purchase.invdate, purchase.sdate, party.pname, party.address1, party.address2, party.city, party.state, " & _
            "purchasedetail.qtybilled, purchasedetail.qtyfree, purchasedetail.discountamount, purchasedetail.discountper, " & _
            "purchasedetail.purchaserate, purchasedetail.salerate, purchasedetail.mrp, purchasedetail.batchno, purchasedetail.taxper " & _
            "FROM (purchase LEFT JOIN purchasedetail On purchase.sno = purchasedetail.sno) LEFT JOIN party On purchase.pcode = party.pcode " & _
            "where purchasedetail.pno1=" & mPvno & " And purchasedetail.batchno='" & Replace(mPbatchno, "'", "''") & "' and purchase.sno in (" & mSnoSql & _
            ") and purchase.sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by purchase.sdate desc"

            If Rssearch.State = 1 Then Rssearch.Close()
            Rssearch.Open(msp1, Cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' After the nine product columns mCol is 9, and that value becomes the start column
            ' for the detail rows.
            OpeningCol = mCol

            ' The per-batch totals and the row count start again for each batch.
            mTotQty = 0.0
            mTotAmt = 0.0
            mTotDisc = 0.0
            mTotTax = 0.0
            mTotNet = 0.0
            mCount = 0
            While Not Rssearch.EOF
                ' A line is used while stock remains: the whole line when mQty is at least
                ' qtybilled, otherwise part of it. With mQty 30 and lines of 20 then 25, the first
                ' takes 20 and leaves 10, the second takes 10 and leaves 0, and older lines are
                ' skipped. With mQty at 0, only a line whose qtybilled is also 0 passes.
                If mQty >= Rssearch.Fields("qtybilled").Value Or (mQty > 0 And mQty < Rssearch.Fields("qtybilled").Value) Then
                    mCol = OpeningCol
                    mCount = mCount + 1
                    mTakeQty = 0
                    mTakeAmt = 0
                    mTakeDis = 0
                    ' A partial take recomputes amount and discount from the rate and percent,
                    ' because the line's total and discount amount cover its whole billed
                    ' quantity; 10 at 8.00 with 5% gives 80.00 and 4.00.
                    If mQty < Rssearch.Fields("qtybilled").Value Then
                        mTakeQty = mQty
                        mTakeAmt = mQty * Rssearch.Fields("purchaserate").Value
                        mTakeDis = mTakeAmt * Rssearch.Fields("discountper").Value / 100
                    Else
                        mTakeQty = Rssearch.Fields("qtybilled").Value
                        mTakeAmt = Rssearch.Fields("total").Value
                        mTakeDis = Rssearch.Fields("discountamount").Value
                    End If
                    mTotQty = mTotQty + mTakeQty
                    mTotAmt = mTotAmt + mTakeAmt
                    mTotDisc = mTotDisc + mTakeDis
                    AmGtotalPur = AmGtotalPur + mTakeQty
                    AmGtotalMrp = AmGtotalMrp + mTakeAmt
                    AmGtotalDis = AmGtotalDis + mTakeDis

                    ' Each line that is taken gets its own grid row, written from column 9 to
                    ' column 24.
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("sno").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Rssearch.Fields("sdate").Value, "dd/MM/yy"))
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("invno").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Rssearch.Fields("invdate").Value, "dd/MM/yy"))
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("pname").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("bstno").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("address1").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("city").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("state").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, mTakeQty)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Rssearch.Fields("purchaserate").Value, "########0.00"))
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Val(mTakeAmt), "########0.00"))
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Rssearch.Fields("discountper").Value)
                    mCol = mCol + 1
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Val(mTakeDis), "########0.00"))
                    mCol = mCol + 1

                    ' The tax figure comes from RG_ReturnTaxValue, given the rate, the MRP, the
                    ' quantity taken, the discount percent, the line's tax rate and P_Tax.
                    mSMrp = RG_ReturnTaxValue(constring, Rssearch.Fields("purchaserate").Value, Rssearch.Fields("mrp").Value, Val(mTakeQty), 0, Rssearch.Fields("discountper").Value, Rssearch.Fields("taxper").Value, P_Tax)
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(mSMrp, "########0.00"))
                    mCol = mCol + 1
                    ' Net is rate times quantity plus tax minus discount; 10 at 8.00 with 4.00 tax
                    ' and 2.00 discount gives 82.00.
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(((Rssearch.Fields("purchaserate").Value * mTakeQty) + mSMrp) - Val(mTakeDis), "########0.00"))
                    mTotTax = mTotTax + Val(mSMrp)
                    ' The net totals read back the two-decimal text just written, so they add the
                    ' rounded figures shown on screen.
                    mTotNet = mTotNet + Val(myform.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                    AmGtotalTax = AmGtotalTax + mSMrp
                    AmGrdGtotal = AmGrdGtotal + Val(myform.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                    mRow = mRow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ' Lowering mQty is what stops the search once the closing stock is fully
                    ' matched.
                    mQty = mQty - mTakeQty
                End If
                Rssearch.MoveNext()
            End While

            ' The second pass runs only when another database is given and stock is still
            ' unmatched. It uses the same query without the date filter, still newest first, and
            ' carries on the same mQty, row count and totals.
            If r_CnnStr <> "" And mQty > 0 Then
                msp1 = "SELECT purchasedetail.TOTAL, purchasedetail.scheme, party.bstno, purchase.sno, purchase.invno, " & _
                     "purchase.invdate, purchase.sdate, party.pname, party.address1, party.address2, party.city, party.state, " & _
                     "purchasedetail.qtybilled, purchasedetail.qtyfree, purchasedetail.discountamount, purchasedetail.discountper, " & _
                     "purchasedetail.purchaserate, purchasedetail.salerate, purchasedetail.mrp, purchasedetail.batchno, purchasedetail.taxper " & _
                     "FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN party ON purchase.pcode = party.pcode " & _
                     "where purchasedetail.pno1=" & mPvno & " and purchasedetail.batchno='" & Replace(mPbatchno, "'", "''") & "' and purchase.sno in (" & mSnoSql & ")  order by purchase.sdate desc"

                If rsProduct.State = 1 Then rsProduct.Close()
                rsProduct.Open(msp1, ConnectionCompany, ADODB.CursorTypeEnum.adOpenStatic)
                While Not rsProduct.EOF
                    If mQty >= rsProduct.Fields("qtybilled").Value Or (mQty > 0 And mQty < rsProduct.Fields("qtybilled").Value) Then
                        mCol = OpeningCol
                        mCount = mCount + 1
                        mTakeQty = 0
                        mTakeAmt = 0
                        mTakeDis = 0
                        If mQty < rsProduct.Fields("qtybilled").Value Then
                            mTakeQty = mQty
                            mTakeAmt = mQty * rsProduct.Fields("purchaserate").Value
                            mTakeDis = mTakeAmt * rsProduct.Fields("discountper").Value / 100
                        Else
                            mTakeQty = rsProduct.Fields("qtybilled").Value
                            mTakeAmt = rsProduct.Fields("total").Value
                            mTakeDis = rsProduct.Fields("discountamount").Value
                        End If
                        mTotQty = mTotQty + mTakeQty
                        mTotAmt = mTotAmt + mTakeAmt
                        mTotDisc = mTotDisc + mTakeDis
                        AmGtotalPur = AmGtotalPur + mTakeQty
                        AmGtotalMrp = AmGtotalMrp + mTakeAmt
                        AmGtotalDis = AmGtotalDis + mTakeDis

                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("sno").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(rsProduct.Fields("sdate").Value, "dd/MM/yy"))
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("invno").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(rsProduct.Fields("invdate").Value, "dd/MM/yy"))
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("pname").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("bstno").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("address1").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("city").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("state").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, mTakeQty)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(rsProduct.Fields("purchaserate").Value, "########0.00"))
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Val(mTakeAmt), "########0.00"))
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, rsProduct.Fields("discountper").Value)
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Val(mTakeDis), "########0.00"))
                        mCol = mCol + 1

                        mSMrp = RG_ReturnTaxValue(constring, rsProduct.Fields("purchaserate").Value, rsProduct.Fields("mrp").Value, Val(mTakeQty), 0, rsProduct.Fields("discountper").Value, rsProduct.Fields("taxper").Value, P_Tax)
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(mSMrp, "########0.00"))
                        mCol = mCol + 1
                        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format((rsProduct.Fields("purchaserate").Value * mTakeQty) + mSMrp, "########0.00"))
                        mTotTax = mTotTax + mSMrp
                        mTotNet = mTotNet + Val(myform.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                        AmGrdGtotal = AmGrdGtotal + Val(myform.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                        AmGtotalTax = AmGtotalTax + mSMrp
                        mRow = mRow + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mQty = mQty - mTakeQty
                    End If
                    rsProduct.MoveNext()
                End While
            End If

            ' Any stock still unmatched becomes an OPENING row. It is priced at the stock table's
            ' purchaserate for the batch (0 when null), with no discount. This row does not
            ' advance mRow; the increments for the TOTAL row and at the end of the batch move past
            ' it.
            If mQty > 0 Then
                mCol = OpeningCol
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, "OPENING")
                mCol = mCol + 1
                ' The skip of 1+8 puts the quantity in column 18 (Pur Qty), below the purchase
                ' rows' quantities.
                mCol = mCol + 8
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, mQty)
                mCol = mCol + 1
                If Rssearch.State = 1 Then Rssearch.Close()
                Rssearch.Open("select iif(isnull(purchaserate),0,purchaserate) as purrate ,  iif(isnull(mrp),0,mrp) as mrp1 from stock where pno1=" & mPvno & " and batchno='" & Replace(mPbatchno, "'", "''") & "'", Cnn, ADODB.CursorTypeEnum.adOpenStatic)

                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Rssearch.Fields("purrate").Value, "########0.00"))
                mCol = mCol + 1
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(Rssearch.Fields("purrate").Value * mQty, "########0.00"))
                mCol = mCol + 1
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, 0)
                mCol = mCol + 1
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, 0)
                mCol = mCol + 1
                mSMrp = 0.0
                ' Tax for the OPENING row is worked out from the batch's tax name (taxacc),
                ' because there is no purchase line to give a rate.
                mSMrp = RG_ReturnTaxValue(constring, Rssearch.Fields("purrate").Value, Rssearch.Fields("mrp1").Value, mQty, 0, 0, rsProductpurchase.Fields("taxacc").Value, P_Tax)
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(mSMrp, "########0.00"))
                mCol = mCol + 1
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format((Rssearch.Fields("purrate").Value * mQty) + mSMrp, "########0.00"))
                mTotQty = mTotQty + mQty
                mTotTax = mTotTax + mSMrp
                mTotNet = mTotNet + Val(myform.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                mTotAmt = mTotAmt + Rssearch.Fields("purrate").Value * mQty
                ' The OPENING row counts as a row, so one purchase row plus an OPENING row is
                ' enough to get a TOTAL row.
                mCount = mCount + 1
                AmGtotalPur = AmGtotalPur + mQty
                AmGtotalTax = AmGtotalTax + mSMrp
                AmGrdGtotal = AmGrdGtotal + Val(myform.MSHFlexGrid1.get_TextMatrix(mRow, mCol))
                AmGtotalMrp = AmGtotalMrp + Rssearch.Fields("purrate").Value * mQty
            End If

            ' A subtotal is written only when the batch has more than one row. mRow is raised
            ' first, so after purchase rows a blank row sits above TOTAL, while after an OPENING
            ' row TOTAL sits directly below it. The figures go to columns 18, 20, 22, 23 and 24.
            If mCount > 1 Then
                mRow = mRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mCol = OpeningCol
                ' CellFontBold acts on the current cell, so Row and Col are set before each bold
                ' cell.
                myform.MSHFlexGrid1.Col = mCol
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, "TOTAL")
                mCol = mCol + 9
                myform.MSHFlexGrid1.Col = mCol
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, mTotQty)
                mCol = mCol + 2
                myform.MSHFlexGrid1.Col = mCol
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(mTotAmt, "########0.00"))
                mCol = mCol + 2
                myform.MSHFlexGrid1.Col = mCol
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(mTotDisc, "########0.00"))
                mCol = mCol + 1
                myform.MSHFlexGrid1.Col = mCol
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(mTotTax, "########0.00"))
                mCol = mCol + 1
                myform.MSHFlexGrid1.Col = mCol
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(mTotNet, "########0.00"))
            End If
            ' The tax name is saved here, after the batch is written, so the next batch can be
            ' compared with it.
            mPrevtax = rsProductpurchase.Fields("taxacc").Value
            ' Each batch ends by moving to a fresh row, so the next batch or heading starts below
            ' it.
            mRow = mRow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rsProductpurchase.MoveNext()
        End While

        ' The G TOTAL row uses the same column offsets as TOTAL, counted from OpeningCol as set by
        ' the last batch shown (9). If no batch was shown, OpeningCol is still 0.
        mRow = mRow + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        mCol = OpeningCol
        myform.MSHFlexGrid1.Col = mCol
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, "G TOTAL")
        mCol = mCol + 9
        myform.MSHFlexGrid1.Col = mCol
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, AmGtotalPur)
        mCol = mCol + 2
        myform.MSHFlexGrid1.Col = mCol
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(AmGtotalMrp, "########0.00"))
        mCol = mCol + 2
        myform.MSHFlexGrid1.Col = mCol
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(AmGtotalDis, "########0.00"))
        mCol = mCol + 1
        myform.MSHFlexGrid1.Col = mCol
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(AmGtotalTax, "########0.00"))
        mCol = mCol + 1
        myform.MSHFlexGrid1.Col = mCol
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRow, mCol, Format(AmGrdGtotal, "########0.00"))
        ' The form is shown only after the whole grid is filled, and then the progress window
        ' opened on the first record is closed.
        myform.Show()
        pmsCloseProcess(myProcess)
    End Sub

End Class
