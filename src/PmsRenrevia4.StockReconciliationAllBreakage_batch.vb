Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with one row per product and batch. Each row shows opening stock
    ''' before cdt1, the movements from cdt1 to cdt2 split into breakage and exchange, and the
    ''' closing stock, followed by a highlighted grand-total row. myform is late-bound, so its grid
    ''' and labels are resolved only at run time.
    ''' </summary>
    Public Sub StockReconciliationAllBreakage_batch(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal btch As Boolean, ByVal LoginOperator As String, ByVal RptMenuPath As Object, ByVal RptLegend As Object, Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller, so no empty grid
        ' is shown; a failing step while the grid is filled (a NULL field read) is skipped and
        ' leaves the cell unwritten, or the running total it fed unchanged.
        On Error GoTo 0
        Dim pmsObj As New clsPmsErrorLog
        Dim pConn As New ADODB.Connection
        pConn.Open(constring)
        Dim Rs1 As New ADODB.Recordset
        Dim pQuery As String
        Dim PCtr As Integer
        ' TQty, TQty1 and TQty2 are Doubles, so fractional quantities such as 2.5 survive the
        ' running sums for the current row.
        Dim TQty As Double
        Dim TQty1 As Double
        Dim TQty2 As Double
        ' Per-row sums are held as Object, so arithmetic on them is late-bound and takes the
        ' numeric type that the field values carry.
        Dim pOlDQty, pOldAmt, pCrDQty, pCrAmt As Object
        Dim pDbQty, pDbAmt As Object
        Dim pDbBrAmt, pDbExAmt As Object
        Dim pTotAmt, pDbTotAmt, pClAmt As Object
        ' These grand totals for the final row start at 0 and are not reset inside the loop, so
        ' each row adds to them.
        Dim pOldQty1 As Object = 0
        Dim pOldAmt1 As Object = 0
        Dim pCrQty1 As Object = 0
        Dim pCrExQty1 As Object = 0
        Dim pBreakageQty1 As Object = 0
        Dim pBreakageAmt1 As Object = 0
        Dim pClAmt1 As Object = 0
        Dim pCrAmt1, pTotQty1, pTotAmt1, pDbBrQty1, pDbExQty1, pDbAmt1, pDbTotQty1, pDbTotAmt1, pClQty1 As Object
        Dim Rs, Rs2, Rs3, Rs4, Rs5, Rs6, Rs7, Rs8, Rs9 As New ADODB.Recordset
        Dim Rs10, Rs11, Rs12, Rs13, Rs14, Rs15, Rs16, Rs17, Rs18, Rs19, Rs20 As New ADODB.Recordset

        ' D_FLD has room for 51 entries, but only indexes 1 to 20 are used, one per heading.
        Dim D_FLD(50) As String
        Dim cn As String
        Dim zcnt As Integer
        Dim zN As Integer
        Dim RecCnt2 As Long
        Dim OldBatch As String

        cn = "select count(*) as ppno from product"
        ' Every Open in this method passes 3 and -1. The -1 lock type is adLockUnspecified, which
        ' leaves the choice to the provider.
        Rs1.Open(cn, pConn, 3, -1)

        Dim Rec_2wise As Integer
        Rec_2wise = Rs1.Fields("PPno").Value
        Rs1.Close()

        cn = "select product.* from product order by pname,pno1"
        Rs1.Open(cn, pConn, 3, -1)
        If Rs1.RecordCount > 0 Then Rs1.MoveFirst()

        Rs1.Close()

        'Enter Header Name in Array
        zcnt = 1
        ' The header array is 1-based, and entry n goes to grid column n-1.
        D_FLD(zcnt) = "NO."
        zcnt = zcnt + 1
        D_FLD(zcnt) = "NAME"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "BATCH"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "PACKING"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "OP. QTY"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "OP. AMT"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "CR.QTY(BR)"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "CR.QTY(EX)"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "CREDIT AMT"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "G.EX/BR QTY"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "G.EX/BR AMT"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "TOTAL QTY"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "TOTAL AMT"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "DEB.QTY(BR)"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "DEB.QTY(EX)"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "DEBIT AMT."
        zcnt = zcnt + 1
        D_FLD(zcnt) = "TOTAL QTY"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "TOTAL AMT"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "CLOSING QTY"
        zcnt = zcnt + 1
        D_FLD(zcnt) = "CLOSING AMT"

        '==================================================
        myform.MSHFlexGrid1.Rows = 4

        ' zcnt ends at 20 either way. That matches the fixed column numbers 0-19 that every
        ' data row writes, with batch always in column 2.
        myform.MSHFlexGrid1.set_Cols(zcnt)
        ' Two fixed columns keep NO. and NAME in view while the amount columns scroll.
        myform.MSHFlexGrid1.FixedCols = 2

        For zN = 1 To zcnt
            myform.MSHFlexGrid1.set_TextMatrix(0, zN - 1, D_FLD(zN))
        Next

        ' Widths are in twips. NO. and BATCH get 900, NAME gets 3000, and the packing column and
        ' all numeric columns get 1500.
        zcnt = 0
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 900)
        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 3000)
        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 900)
        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColWidth(zcnt, 1500)

        'Set Alingment Of Header
        zcnt = 0
        ' In MSHFlexGrid alignment, 1 is left-centre for the text columns and 7 is right-centre
        ' for the numeric columns.
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 1)
        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 1)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 1)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 1)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        zcnt = zcnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(zcnt, 7)

        ' Only header cells of columns 4 to 18 are right-aligned here. Column 19 keeps the default
        ' header alignment.
        For zN = 4 To 18
            myform.MSHFlexGrid1.set_ColAlignmentFixed(zN, 7)

        Next

        ' The left join keeps a product that has no stock row, so every product yields at least
        ' one grid row, and each stock batch yields one more. The order pname, pno1, batchno is
        ' what the merge below depends on. The period queries sort by pname, pno1 then batchno, so
        ' the two orders have to agree.
        cn = "select product.*,batchno from product left join stock on product.pno1=stock.pno1 order by product.pname,product.pno1,batchno"
        Rs1.Open(cn, pConn, 3, -1)
        If Rs1.RecordCount > 0 Then Rs1.MoveFirst()

        ' A .NET Font cannot be changed in place, so a new one is built with the same name and
        ' size and a bold style.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.tostring, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' This caption is also the first value passed to the user log at the end.
        myform.Text = "Sales Return & Stock Statement Report"
        ' A doubled ampersand shows one literal "&" in a label text, because a single one marks an
        ' access key.
        myform.Label3.Text = "Sales Return && Stock Statement Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

        'BatchWise movements in the period

        RecCnt2 = 1
        ' Each date bound is written from cdt1 and cdt2 with Format, month first inside #
        ' delimiters, the Jet/Access date literal form.
        ' "between" includes both end dates, so movements dated cdt2 are counted.
        pQuery = "select product.pname as Pname,batchno,creditdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from creditdetail inner join product on creditdetail.pno1= product.pno1  where creditno in (select credit.creditno from credit where creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (creditdetail.status = 'B') group by creditdetail.pno1,pname,batchno  order by pname,creditdetail.pno1,batchno "
        ' Credit breakage lands in Rs, Rs5, Rs7, Rs9 and Rs11, and credit exchange in Rs4, Rs6,
        ' Rs8, Rs10 and Rs12. Each is one row per product and batch, with quantity in m4ss1 and
        ' amount in m4ss2.
        Rs.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,creditdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from creditdetail inner join product on creditdetail.pno1= product.pno1 where creditno in (select credit.creditno from credit where creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (creditdetail.status = 'E') group by creditdetail.pno1,pname,batchno order by pname,creditdetail.pno1,batchno"
        Rs4.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,replaceindetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from replaceindetail inner join product on replaceindetail.pno1=product.pno1 where creditno in (select replacein.creditno from replacein where creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (replaceindetail.status ='B') group by replaceindetail.pno1,pname,batchno order by pname,replaceindetail.pno1,batchno"
        Rs5.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,replaceindetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from replaceindetail inner join product on replaceindetail.pno1=product.pno1 where creditno in (select replacein.creditno from replacein where creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (replaceindetail.status = 'E') group by replaceindetail.pno1,pname,batchno order by pname,replaceindetail.pno1,batchno"
        Rs6.Open(pQuery, pConn, 3, -1)

        ' Sales returns are tied to a sale through creditno = sale.invno, so their date is the
        ' sale's invdate, not a date on the return itself.
        pQuery = "select product.pname as Pname,batchno,salesreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1 where creditno in (select sale.invno from sale where invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salesreturndetail.status = 'B') group by salesreturndetail.pno1,pname,batchno order by pname,salesreturndetail.pno1,batchno"
        Rs7.Open(pQuery, pConn, 3, -1)


        pQuery = "select product.pname as Pname,batchno,salesreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1 where creditno in (select sale.invno from sale where invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salesreturndetail.status = 'E') group by salesreturndetail.pno1,pname,batchno order by pname,salesreturndetail.pno1,batchno"
        Rs8.Open(pQuery, pConn, 3, -1)

        ' Only packs with convert=false count, so converted packs add no pack-return movement here
        ' or in the opening balance.
        pQuery = "select product.pname as Pname,batchno,packreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from packreturndetail inner join product on packreturndetail.pno1 = product.pno1 where creditno in (select pack.invno from pack where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and convert=false) and (packreturndetail.status = 'B') group by packreturndetail.pno1,pname,batchno order by pname,packreturndetail.pno1,batchno"
        Rs9.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,packreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from packreturndetail inner join product on packreturndetail.pno1= product.pno1 where creditno in (select pack.invno from pack where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and convert=false) and (packreturndetail.status = 'E') group by packreturndetail.pno1,pname,batchno order by pname,packreturndetail.pno1,batchno"
        Rs10.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,toutreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from toutreturndetail inner join product on toutreturndetail.pno1 = product.pno1 where creditno in (select transferout.invno from transferout where invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (toutreturndetail.status = 'B') group by toutreturndetail.pno1,pname,batchno order by pname,toutreturndetail.pno1,batchno"
        Rs11.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,toutreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from toutreturndetail inner join product on toutreturndetail.pno1= product.pno1 where creditno in (select transferout.invno from transferout where invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (toutreturndetail.status = 'E') group by toutreturndetail.pno1,pname,batchno order by pname,toutreturndetail.pno1,batchno"
        Rs12.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,debitdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from debitdetail inner join product on debitdetail.pno1 = product.pno1 where creditno in (select debit.creditno from debit where creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (debitdetail.status='B') group by debitdetail.pno1,pname,batchno order by pname,debitdetail.pno1,batchno"
        ' Rs2 (status 'B') and Rs3 (status 'E') hold debits. They are the only period sources that
        ' lower the closing quantity and amount.
        Rs2.Open(pQuery, pConn, 3, -1)

        pQuery = "select product.pname as Pname,batchno,debitdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from debitdetail inner join product on debitdetail.pno1 = product.pno1 where creditno in (select debit.creditno from debit where creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (debitdetail.status='E') group by debitdetail.pno1,pname,batchno order by pname,debitdetail.pno1,batchno"
        Rs3.Open(pQuery, pConn, 3, -1)

        ' Breakage rows carry no status, so one query feeds both breakage columns. The amount is
        ' quantity*rate, so free units add to the quantity but not to the value.
        pQuery = "select product.pname as Pname,batchno, breakagedetail.pno1, sum(quantity+freequantity) as m4ss1,sum(quantity*rate) as m4ss2 from breakagedetail inner join product on breakagedetail.pno1 = product.pno1  where invno in (select breakage.invno from breakage where invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) group by breakagedetail.pno1,pname,batchno order by pname,breakagedetail.pno1,batchno"
        Rs13.Open(pQuery, pConn, 3, -1)
        ' From here on, a failing statement is skipped and the next one runs. Inside the loop,
        ' trapping is switched off again only around the opening queries.
        On Error Resume Next

        ' The cursor type 3 (static) used on every Open gives a true RecordCount, which
        ' forward-only cursors do not. MoveFirst is skipped on an empty set because it raises an
        ' error there, and EOF is already True.
        If Rs.RecordCount > 0 Then Rs.MoveFirst()
        If Rs4.RecordCount > 0 Then Rs4.MoveFirst()
        If Rs5.RecordCount > 0 Then Rs5.MoveFirst()
        If Rs6.RecordCount > 0 Then Rs6.MoveFirst()
        If Rs7.RecordCount > 0 Then Rs7.MoveFirst()
        If Rs8.RecordCount > 0 Then Rs8.MoveFirst()
        If Rs9.RecordCount > 0 Then Rs9.MoveFirst()
        If Rs10.RecordCount > 0 Then Rs10.MoveFirst()
        If Rs11.RecordCount > 0 Then Rs11.MoveFirst()
        If Rs12.RecordCount > 0 Then Rs12.MoveFirst()
        If Rs2.RecordCount > 0 Then Rs2.MoveFirst()
        If Rs3.RecordCount > 0 Then Rs3.MoveFirst()
        If Rs13.RecordCount > 0 Then Rs13.MoveFirst()

        ' Rs1 is rewound after every period cursor sits on its first row, so the merge starts with
        ' all sources at their smallest keys.
        If Rs1.RecordCount > 0 Then Rs1.MoveFirst()

        ' Each period recordset is walked in step with Rs1 rather than queried per row. A cursor
        ' moves on only when its pno1 and batchno equal the current grid row's, and each grouped
        ' query holds at most one row per product and batch. So the period rows must come out in
        ' the same order as the product/batch rows, or later rows of that source are never
        ' matched.
        While Not Rs1.EOF

            ' These per-row accumulators are cleared for each product and batch. TQty builds the
            ' closing quantity, TQty1 the period inflow and TQty2 the period outflow. pTotAmt,
            ' pDbTotAmt and pClAmt are the matching amounts.
            TQty = 0
            TQty1 = 0
            TQty2 = 0
            pTotAmt = 0
            pDbTotAmt = 0
            pClAmt = 0
            pOldAmt = 0
            pOlDQty = 0

            ' Pno1 and OldBatch are the keys that each period cursor is compared against, and they
            ' are also embedded in the seven opening queries.
            Dim Pno1 As Long
            Pno1 = Rs1.Fields("pno1").Value
            OldBatch = Rs1.Fields("batchno").Value


            ' Str puts a leading space before a non-negative number, so the NO. column text starts
            ' with a space.
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 0, Str(Rs1.Fields("pno1").Value))
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 1, Rs1.Fields("pname").Value)

            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 2, Rs1.Fields("batchno").Value)

            ' Str adds a leading space and LTrim/RTrim strip it. So pack1 10 and pack2 1 show as
            ' "10 X 1".
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 3, LTrim(RTrim(Str(Rs1.Fields("pack1").Value))) & " X " & LTrim(RTrim(Str(Rs1.Fields("pack2").Value))))
            ' Trapping is off for the opening queries. A query that fails to open ends the method
            ' with its error, instead of leaving this row's opening figures at zero.
            On Error GoTo 0

            'OPEN
            pQuery = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2,batchno from creditdetail where creditno in (select credit.creditno from credit where creditdate < #" & Format(cdt1, "MM-dd-yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(Pno1)) & " and batchno='" & Replace(OldBatch, "'", "''") & "'  group by batchno "
            ' An ADO Recordset cannot be opened while it is already open. State 1 is adStateOpen,
            ' so each per-row recordset is closed before it is reused for the next batch.
            If Rs14.State = 1 Then Rs14.Close()
            ' The test creditdate < cdt1 excludes the start date, which the period queries include
            ' through between. A movement therefore falls in the opening or the period, never
            ' both. With pno1 and batchno fixed, grouping yields at most one row, or none, which
            ' is why each read below tests EOF.
            Rs14.Open(pQuery, pConn, 3, -1)

            ' Replace doubles any single quote in the batch number so it stays inside the SQL
            ' string literal.
            pQuery = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2,batchno from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate < #" & Format(cdt1, "MM-dd-yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(Pno1)) & " and batchno='" & Replace(OldBatch, "'", "''") & "'  group by batchno "
            If Rs15.State = 1 Then Rs15.Close()
            ' The opening sums take status 'B' and 'E' together, because the opening column does
            ' not split breakage from exchange.
            Rs15.Open(pQuery, pConn, 3, -1)

            pQuery = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2,batchno from salesreturndetail where creditno in (select sale.invno from sale where invdate < #" & Format(cdt1, "MM-dd-yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(Pno1)) & " and batchno='" & Replace(OldBatch, "'", "''") & "'  group by batchno "
            If Rs16.State = 1 Then Rs16.Close()
            ' As in the period query, sales returns before cdt1 are chosen by the invdate of their
            ' sale.
            Rs16.Open(pQuery, pConn, 3, -1)

            pQuery = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2,batchno from packreturndetail where creditno in (select pack.invno from pack where (invdate < #" & Format(cdt1, "MM-dd-yyyy") & "#) and convert=false) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(Pno1)) & " and batchno='" & Replace(OldBatch, "'", "''") & "'  group by batchno "
            If Rs17.State = 1 Then Rs17.Close()
            Rs17.Open(pQuery, pConn, 3, -1)

            pQuery = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2,batchno from toutreturndetail where creditno in (select transferout.invno from transferout where invdate < #" & Format(cdt1, "MM-dd-yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(Pno1)) & " and batchno='" & Replace(OldBatch, "'", "''") & "'  group by batchno "
            If Rs18.State = 1 Then Rs18.Close()
            ' Rs14 to Rs18 all alias their sums m4ss1 and m4ss2, so the additions below read the
            ' same two names for these five sources.
            Rs18.Open(pQuery, pConn, 3, -1)

            ' This debit query aliases its sums m13ss1/m13ss2, and breakage uses m15ss1/m15ss3.
            ' The reads below must use those names, not m4ss1.
            pQuery = "select sum(quantity+quantityfree) as m13ss1,sum(amount) as m13ss2,batchno from debitdetail where creditno in (select debit.creditno from debit where creditdate < #" & Format(cdt1, "MM-dd-yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(Pno1)) & " and batchno='" & Replace(OldBatch, "'", "''") & "'  group by batchno "
            If Rs19.State = 1 Then Rs19.Close()
            Rs19.Open(pQuery, pConn, 3, -1)

            ' Opening breakage sums quantity and freequantity, as the period column does, and
            ' values it at quantity*rate.
            pQuery = "select sum(quantity+freequantity) as m15ss1,sum(quantity*rate) as m15ss3,batchno from breakagedetail where invno in (select breakage.invno from breakage where invdate < #" & Format(cdt1, "MM-dd-yyyy") & "#) and pno1 = " & LTrim(Str(Pno1)) & " and batchno='" & Replace(OldBatch, "'", "''") & "'  group by batchno "
            If Rs20.State = 1 Then Rs20.Close()
            ' This query has no status filter, so every recorded breakage for the batch dated
            ' before cdt1 counts toward the opening.
            Rs20.Open(pQuery, pConn, 3, -1)
            ' Error skipping resumes for the field reads and grid writes that follow, until the
            ' next row switches it off again at the opening queries.
            On Error Resume Next


            ' Opening quantity adds credit, replace-in, sales return, pack return, transfer-out
            ' return and recorded breakage, then takes off debits. For example, credits 10,
            ' replace-in 5, breakage 2 and debits 4 give an opening of 13.
            If Rs14.EOF = False Then
                ' The IsDBNull test keeps a Null sum (a group whose quantities are all Null) out
                ' of the total. An empty result is already caught by the EOF test.
                If Not IsDBNull(Rs14.Fields("m4ss1").Value) Then pOlDQty = pOlDQty + Rs14.Fields("m4ss1").Value
            End If
            If Rs15.EOF = False Then
                If Not IsDBNull(Rs15.Fields("m4ss1").Value) Then pOlDQty = pOlDQty + Rs15.Fields("m4ss1").Value
            End If
            If Rs16.EOF = False Then
                If Not IsDBNull(Rs16.Fields("m4ss1").Value) Then pOlDQty = pOlDQty + Rs16.Fields("m4ss1").Value
            End If
            If Rs17.EOF = False Then
                If Not IsDBNull(Rs17.Fields("m4ss1").Value) Then pOlDQty = pOlDQty + Rs17.Fields("m4ss1").Value
            End If
            If Rs18.EOF = False Then
                If Not IsDBNull(Rs18.Fields("m4ss1").Value) Then pOlDQty = pOlDQty + Rs18.Fields("m4ss1").Value
            End If
            If Rs20.EOF = False Then
                If Not IsDBNull(Rs20.Fields("m15ss1").Value) Then pOlDQty = pOlDQty + Rs20.Fields("m15ss1").Value
            End If
            If Rs19.EOF = False Then
                ' Debits reduce opening quantity, and their amount reduces opening amount further
                ' down.
                If Not IsDBNull(Rs19.Fields("m13ss1").Value) Then pOlDQty = pOlDQty - Rs19.Fields("m13ss1").Value
            End If


            ' The opening amount uses the same sources and signs as the quantity, reading each
            ' query's second alias, so the order of additions does not change the result. For
            ' example, credits 1000, breakage 200 and debits 300 give 900.
            If Rs14.EOF = False Then
                If Not IsDBNull(Rs14.Fields("m4ss2").Value) Then pOldAmt = pOldAmt + Rs14.Fields("m4ss2").Value
            End If
            If Rs15.EOF = False Then
                If Not IsDBNull(Rs15.Fields("m4ss2").Value) Then pOldAmt = pOldAmt + Rs15.Fields("m4ss2").Value
            End If
            If Rs16.EOF = False Then
                If Not IsDBNull(Rs16.Fields("m4ss2").Value) Then pOldAmt = pOldAmt + Rs16.Fields("m4ss2").Value
            End If
            If Rs19.EOF = False Then
                If Not IsDBNull(Rs19.Fields("m13ss2").Value) Then pOldAmt = pOldAmt - Rs19.Fields("m13ss2").Value
            End If
            If Rs17.EOF = False Then
                If Not IsDBNull(Rs17.Fields("m4ss2").Value) Then pOldAmt = pOldAmt + Rs17.Fields("m4ss2").Value
            End If
            If Rs18.EOF = False Then
                If Not IsDBNull(Rs18.Fields("m4ss2").Value) Then pOldAmt = pOldAmt + Rs18.Fields("m4ss2").Value
            End If
            If Rs20.EOF = False Then
                If Not IsDBNull(Rs20.Fields("m15ss3").Value) Then pOldAmt = pOldAmt + Rs20.Fields("m15ss3").Value
            End If

            ' The closing quantity starts from the opening quantity. Period inflows are added to
            ' it and outflows subtracted below.
            TQty = TQty + pOlDQty
            ' pOldQty1 gathers the grand opening quantity for the totals row, negative openings
            ' included.
            pOldQty1 = pOldQty1 + pOlDQty

            ' A quantity is shown with one decimal only when it has a fraction, so 12.5 appears as
            ' "12.5" and 12 as "12".
            If pOlDQty <> Int(pOlDQty) Then
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 4, Format(pOlDQty, "########0.0"))
            Else
                ' A whole quantity is passed unformatted, so the grid shows the value's default
                ' text, for example 12 rather than 12.0.
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 4, pOlDQty)
            End If

            ' Amounts are written with two decimals and no thousands separator, so 1234.5 shows as
            ' 1234.50.
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 5, Format(pOldAmt, "########0.00"))
            pOldAmt1 = pOldAmt1 + pOldAmt
            ' The closing amount for the row starts from the opening amount. Credits and breakage
            ' are added to it and debits taken off.
            pClAmt = pClAmt + pOldAmt

            'Credit Breakage
            pCrDQty = 0
            ' Every matching source adds to the same pair, so the row shows the combined credit
            ' breakage of all five sources.
            pCrAmt = 0
            ' Credit breakage comes from five sources: credit, replace-in, sales return, pack
            ' return and transfer-out return, each with status 'B'.
            If Not Rs.EOF Then
                ' Both keys must match before anything is taken. For example, if the cursor is on
                ' product 7 batch B2 while the grid row is product 7 batch B1, nothing is read and
                ' the cursor waits until the B2 row arrives.
                If (Rs.Fields("pno1").Value = Pno1) And (Rs.Fields("batchno").Value = OldBatch) Then
                    pCrDQty = pCrDQty + Rs.Fields("m4ss1").Value
                    pCrAmt = pCrAmt + Rs.Fields("m4ss2").Value
                    ' Moving on only after a match means the next grid row meets this source's
                    ' next product and batch group.
                    Rs.MoveNext()
                End If
            End If
            If Not Rs5.EOF Then
                If (Rs5.Fields("pno1").Value = Pno1) And (Rs5.Fields("batchno").Value = OldBatch) Then
                    pCrDQty = pCrDQty + Rs5.Fields("m4ss1").Value
                    pCrAmt = pCrAmt + Rs5.Fields("m4ss2").Value
                    Rs5.MoveNext()
                End If
            End If
            If Not Rs7.EOF Then
                If (Rs7.Fields("pno1").Value = Pno1) And (Rs7.Fields("batchno").Value = OldBatch) Then
                    pCrDQty = pCrDQty + Rs7.Fields("m4ss1").Value
                    pCrAmt = pCrAmt + Rs7.Fields("m4ss2").Value
                    Rs7.MoveNext()
                End If
            End If
            If Not Rs9.EOF Then
                If (Rs9.Fields("pno1").Value = Pno1) And (Rs9.Fields("batchno").Value = OldBatch) Then
                    pCrDQty = pCrDQty + Rs9.Fields("m4ss1").Value
                    pCrAmt = pCrAmt + Rs9.Fields("m4ss2").Value
                    Rs9.MoveNext()
                End If
            End If
            If Not Rs11.EOF Then
                If (Rs11.Fields("pno1").Value = Pno1) And (Rs11.Fields("batchno").Value = OldBatch) Then
                    pCrDQty = pCrDQty + Rs11.Fields("m4ss1").Value
                    pCrAmt = pCrAmt + Rs11.Fields("m4ss2").Value
                    Rs11.MoveNext()
                End If
            End If

            ' Only a positive credit quantity reaches TQty, TQty1 and the grand total. A zero or
            ' negative sum shows "0" and is left out of the totals. The amount is judged on its
            ' own further down.
            If pCrDQty > 0 Then
                If pCrDQty <> Int(pCrDQty) Then
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 6, Format(pCrDQty, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 6, pCrDQty)
                End If
                ' The credit breakage quantity feeds the closing quantity, the period inflow and
                ' the grand total for column 6.
                TQty = TQty + pCrDQty
                TQty1 = TQty1 + pCrDQty
                pCrQty1 = pCrQty1 + pCrDQty
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 6, "0")
            End If

            'Credit Exchange
            pDbQty = 0
            ' As used here, pDbQty and pDbAmt collect credit exchange (status 'E') from the same
            ' five kinds of source as the breakage block above.
            pDbAmt = 0
            If Not Rs4.EOF Then
                If (Rs4.Fields("pno1").Value = Pno1) And (Rs4.Fields("batchno").Value = OldBatch) Then
                    pDbQty = pDbQty + Rs4.Fields("m4ss1").Value
                    pDbAmt = pDbAmt + Rs4.Fields("m4ss2").Value
                    Rs4.MoveNext()
                End If
            End If
            If Not Rs6.EOF Then
                If (Rs6.Fields("pno1").Value = Pno1) And (Rs6.Fields("batchno").Value = OldBatch) Then
                    pDbQty = pDbQty + Rs6.Fields("m4ss1").Value
                    pDbAmt = pDbAmt + Rs6.Fields("m4ss2").Value
                    Rs6.MoveNext()
                End If
            End If
            If Not Rs8.EOF Then
                If (Rs8.Fields("pno1").Value = Pno1) And (Rs8.Fields("batchno").Value = OldBatch) Then
                    pDbQty = pDbQty + Rs8.Fields("m4ss1").Value
                    pDbAmt = pDbAmt + Rs8.Fields("m4ss2").Value
                    Rs8.MoveNext()
                End If
            End If
            If Not Rs10.EOF Then
                If (Rs10.Fields("pno1").Value = Pno1) And (Rs10.Fields("batchno").Value = OldBatch) Then
                    pDbQty = pDbQty + Rs10.Fields("m4ss1").Value
                    pDbAmt = pDbAmt + Rs10.Fields("m4ss2").Value
                    Rs10.MoveNext()
                End If
            End If
            If Not Rs12.EOF Then
                If (Rs12.Fields("pno1").Value = Pno1) And (Rs12.Fields("batchno").Value = OldBatch) Then
                    pDbQty = pDbQty + Rs12.Fields("m4ss1").Value
                    pDbAmt = pDbAmt + Rs12.Fields("m4ss2").Value
                    Rs12.MoveNext()
                End If
            End If

            ' The exchange quantity follows the same positive-only rule. It adds to the closing
            ' quantity and the inflow, and its grand total goes to pCrExQty1.
            If pDbQty > 0 Then
                If pDbQty <> Int(pDbQty) Then
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 7, Format(pDbQty, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 7, pDbQty)
                End If
                TQty = TQty + pDbQty
                TQty1 = TQty1 + pDbQty
                pCrExQty1 = pCrExQty1 + pDbQty
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 7, "0")
            End If

            ' Column 8 holds breakage and exchange credit amounts together. If either one is
            ' positive, both are added, even when the other is negative.
            If pCrAmt > 0 Or pDbAmt > 0 Then
                ' The combined amount goes to the row's inflow amount for column 12, the closing
                ' amount and two grand totals. For example, breakage 150.00 and exchange 90.00
                ' show 240.00.
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 8, Format(pCrAmt + pDbAmt, "########0.00"))
                pTotAmt = pTotAmt + pCrAmt + pDbAmt
                pCrAmt1 = pCrAmt1 + pCrAmt + pDbAmt
                pTotAmt1 = pTotAmt1 + pCrAmt + pDbAmt
                pClAmt = pClAmt + pCrAmt + pDbAmt
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 8, "0.00")
            End If

            'Breakage
            If Not Rs13.EOF Then
                ' Recorded breakage comes from Rs13 alone and fills columns 9 and 10. Quantity and
                ' amount are judged separately, so a row can show a positive amount beside a
                ' quantity of 0.
                If (Rs13.Fields("pno1").Value = Pno1) And (Rs13.Fields("batchno").Value = OldBatch) Then
                    If Rs13.Fields("m4ss1").Value > 0 Then
                        If Int(Rs13.Fields("m4ss1").Value) <> Rs13.Fields("m4ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 9, Format(Rs13.Fields("m4ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 9, Rs13.Fields("m4ss1").Value)
                        End If
                        TQty = TQty + Rs13.Fields("m4ss1").Value
                        TQty1 = TQty1 + Rs13.Fields("m4ss1").Value
                        pBreakageQty1 = pBreakageQty1 + Rs13.Fields("m4ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 9, "0")
                    End If
                    If Rs13.Fields("m4ss2").Value > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 10, Format(Rs13.Fields("m4ss2").Value, "########0.00"))
                        pTotAmt = pTotAmt + Rs13.Fields("m4ss2").Value
                        pBreakageAmt1 = pBreakageAmt1 + Rs13.Fields("m4ss2").Value
                        pTotAmt1 = pTotAmt1 + Rs13.Fields("m4ss2").Value
                        pClAmt = pClAmt + Rs13.Fields("m4ss2").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 10, Format(0, "########0.00"))
                    End If
                    ' The cursor advances once the keys match, whatever the sums were, so a group
                    ' that is zero or negative is still consumed.
                    Rs13.MoveNext()
                Else
                    ' A key mismatch or an exhausted cursor writes zeros, so rows without breakage
                    ' still show 0 and 0.00 rather than blanks.
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 9, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 10, "0.00")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 9, "0")
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 10, "0.00")
            End If

            ' TQty1 is the period inflow: credit breakage plus credit exchange plus recorded
            ' breakage. For example, 4 + 3 + 2 gives 9 in column 11.
            If TQty1 <> Int(TQty1) Then
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 11, Format(TQty1, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 11, Format(TQty1, "########0"))
            End If
            ' pTotAmt holds only what passed the positive checks: the combined credit amount and
            ' the breakage amount.
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 12, Format(pTotAmt, "########0.00"))

            'Debit Breakage
            pDbBrAmt = 0
            ' The debit amounts are cleared before the lookups. A row whose debit cursors do not
            ' match keeps 0 and so writes 0.00 in column 15.
            pDbExAmt = 0
            ' Debit breakage from Rs2 lowers the closing quantity and adds to the period outflow
            ' TQty2, which is the opposite of the credit blocks.
            If Not Rs2.EOF Then
                If (Rs2.Fields("pno1").Value = Pno1) And (Rs2.Fields("batchno").Value = OldBatch) Then
                    If Rs2.Fields("m4ss1").Value > 0 Then
                        If Int(Rs2.Fields("m4ss1").Value) <> Rs2.Fields("m4ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 13, Format(Rs2.Fields("m4ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 13, Rs2.Fields("m4ss1").Value)
                        End If
                        TQty = TQty - Rs2.Fields("m4ss1").Value
                        TQty2 = TQty2 + Rs2.Fields("m4ss1").Value
                        pDbBrQty1 = pDbBrQty1 + Rs2.Fields("m4ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 13, "0")
                    End If
                    ' The debit amount is taken whenever the keys match, even when the quantity
                    ' was not positive and so stayed out of TQty2. The amount still enters column
                    ' 15 and lowers the closing amount.
                    pDbBrAmt = Rs2.Fields("m4ss2").Value
                    Rs2.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 13, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 13, "0")
            End If

            'Debit Exchange
            If Not Rs3.EOF Then
                ' Debit exchange from Rs3 repeats the debit breakage steps, writing column 14 and
                ' setting pDbExAmt.
                If (Rs3.Fields("pno1").Value = Pno1) And (Rs3.Fields("batchno").Value = OldBatch) Then
                    If Rs3.Fields("m4ss1").Value > 0 Then
                        If Int(Rs3.Fields("m4ss1").Value) <> Rs3.Fields("m4ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 14, Format(Rs3.Fields("m4ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 14, Rs3.Fields("m4ss1").Value)
                        End If
                        TQty = TQty - Rs3.Fields("m4ss1").Value
                        TQty2 = TQty2 + Rs3.Fields("m4ss1").Value
                        pDbExQty1 = pDbExQty1 + Rs3.Fields("m4ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 14, "0")
                    End If
                    pDbExAmt = Rs3.Fields("m4ss2").Value
                    Rs3.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 14, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 14, "0")
            End If

            ' As with column 8, both debit amounts are shown and applied once either is positive.
            ' For example, opening 500.00, inflow 150.00 and debits 80.00 leave 570.00 in column
            ' 19.
            If pDbBrAmt > 0 Or pDbExAmt > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 15, Format(pDbBrAmt + pDbExAmt, "########0.00"))
                pDbAmt1 = pDbAmt1 + pDbBrAmt + pDbExAmt
                pDbTotAmt = pDbTotAmt + pDbBrAmt + pDbExAmt
                pClAmt = pClAmt - pDbBrAmt - pDbExAmt
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 15, "0.00")
            End If

            ' TQty2 is the period outflow: debit breakage plus debit exchange in column 16.
            If TQty2 <> Int(TQty2) Then
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 16, Format(TQty2, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 16, Format(TQty2, "########0"))
            End If
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 17, Format(pDbTotAmt, "########0.00"))
            ' Row figures roll into the grand totals only after the row is complete, so
            ' pDbTotQty1, pTotQty1 and pDbTotAmt1 are the sums of columns 16, 11 and 17.
            pDbTotQty1 = pDbTotQty1 + TQty2
            pTotQty1 = pTotQty1 + TQty1
            pDbTotAmt1 = pDbTotAmt1 + pDbTotAmt

            'Close
            If TQty <> Int(TQty) Then
                ' Per row, closing quantity equals column 4 plus column 11 minus column 16. For
                ' example, 13 + 9 - 5 gives 17, and a negative result keeps its sign.
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 18, Format(TQty, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 18, Format(TQty, "########0"))
            End If
            ' The closing amount likewise equals column 5 plus column 12 minus column 17, since
            ' pClAmt took the opening amount, the inflow amounts and the debit amounts in turn.
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 19, Format(pClAmt, "########0.00"))
            pClQty1 = pClQty1 + TQty
            pClAmt1 = pClAmt1 + pClAmt

            ' The grid grows by one row per record, keeping its spare rows ahead of RecCnt2.
            ' Starting from 4 rows, 3 records give 7 rows, indexes 0 to 6, with the totals on row
            ' 5.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            RecCnt2 = RecCnt2 + 1
            ' Rs1 advances once per grid row, while the period cursors advance only on matches.
            ' This is what keeps the merge in step.
            Rs1.MoveNext()
        End While
        ' This skips one row, so a blank row separates the data from the totals. With 3 batches,
        ' rows 1-3 hold data, row 4 is blank and row 5 holds the totals.
        RecCnt2 = RecCnt2 + 1

        ' RecCnt2 - 2 is the count of product/batch rows written. For example, 3 batches put the
        ' total at row 5 and label it "G Total-3".
        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 1, "G Total-" & LTrim(RTrim(Str(RecCnt2 - 2))))
        ' Setting Row and Col makes the label cell current, so the next two lines colour it yellow
        ' and make it bold.
        myform.MSHFlexGrid1.Row = RecCnt2
        myform.MSHFlexGrid1.Col = 1
        ' CellBackColor and CellFontBold act on the cell at the current Row and Col. That is why
        ' Row and Col are set before every styled total cell.
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.CellFontBold = True
        ' Grand quantities go through Format in both branches, unlike the data rows. A whole total
        ' shows as 12 and a fractional one as 12.5.
        If pOldQty1 <> Int(pOldQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 4, Format(pOldQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 4, Format(pOldQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If
        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 5, Format(pOldAmt1, "########0.00"))
        myform.MSHFlexGrid1.Row = RecCnt2
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        ' pCrQty1 sums only the positive credit breakage quantities, which are the non-zero values
        ' written in column 6.
        If pCrQty1 <> Int(pCrQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 6, Format(pCrQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 6, Format(pCrQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        If pCrExQty1 <> Int(pCrExQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 7, Format(pCrExQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 7, Format(pCrExQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        ' pCrAmt1 holds breakage and exchange credit amounts together, matching the combined
        ' figure in column 8.
        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 8, Format(pCrAmt1, "########0.00"))
        myform.MSHFlexGrid1.Row = RecCnt2
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' pBreakageQty1 and pBreakageAmt1 sum only the positive breakage figures, as written in
        ' columns 9 and 10.
        If pBreakageQty1 <> Int(pBreakageQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 9, Format(pBreakageQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 9, Format(pBreakageQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 10, Format(pBreakageAmt1, "########0.00"))
        myform.MSHFlexGrid1.Row = RecCnt2
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' pTotQty1 is the sum of every row's TQty1, so it equals credit breakage plus credit
        ' exchange plus breakage quantity in total.
        If pTotQty1 <> Int(pTotQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 11, Format(pTotQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 11
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 11, Format(pTotQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 11
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        ' pTotAmt1 is the sum of every row's pTotAmt, the credit and breakage amounts that passed
        ' their positive checks.
        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 12, Format(pTotAmt1, "########0.00"))
        myform.MSHFlexGrid1.Row = RecCnt2
        myform.MSHFlexGrid1.Col = 12
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' pDbBrQty1 and pDbExQty1 sum only positive debit quantities, so they match columns 13 and
        ' 14.
        If pDbBrQty1 <> Int(pDbBrQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 13, Format(pDbBrQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 13, Format(pDbBrQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If
        If pDbExQty1 <> Int(pDbExQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 14, Format(pDbExQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 14
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 14, Format(pDbExQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 14
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If
        ' pDbAmt1 adds both debit amounts whenever either was positive on a row, which is the same
        ' rule column 15 follows.
        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 15, Format(pDbAmt1, "########0.00"))
        myform.MSHFlexGrid1.Row = RecCnt2
        myform.MSHFlexGrid1.Col = 15
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True


        If pDbTotQty1 <> Int(pDbTotQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 16, Format(pDbTotQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 16
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 16, Format(pDbTotQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 16
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If
        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 17, Format(pDbTotAmt1, "########0.00"))
        myform.MSHFlexGrid1.Row = RecCnt2
        myform.MSHFlexGrid1.Col = 17
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' pClQty1 sums the row closings, so it also equals the opening total plus the total inflow
        ' minus the total outflow.
        If pClQty1 <> Int(pClQty1) Then
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 18, Format(pClQty1, "########0.0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 18
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 18, Format(pClQty1, "########0"))
            myform.MSHFlexGrid1.Row = RecCnt2
            myform.MSHFlexGrid1.Col = 18
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        myform.MSHFlexGrid1.set_TextMatrix(RecCnt2, 19, Format(pClAmt1, "########0.00"))
        myform.MSHFlexGrid1.Row = RecCnt2
        ' Late-bound member names are matched without regard to case, so the lowercase col sets
        ' the same Col property as the other cells.
        myform.MSHFlexGrid1.col = 19
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True


        pmsCloseProcess(PCtr)

        ' Only the first 200 characters of the report title go to the user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The form is shown only after all cells and totals are written, so the grid appears
        ' complete.
        myform.Show()
        ' State 1 is adStateOpen. The grid holds its text independently of the connection, so
        ' closing the connection does not clear it.
        If pConn.State = 1 Then pConn.Close()
    End Sub


End Class
