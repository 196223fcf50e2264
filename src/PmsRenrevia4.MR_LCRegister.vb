Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with the LC register. Columns 0 to 8 are fixed invoice and order
    ''' fields, then one column per product, then an optional GODOWN column. It adds one row per
    ''' grouped order/invoice/product line from sales and from packs, then a yellow TOTAL row.
    ''' P_TPROD1 holds party codes, P_TPROD7 product numbers, G_TPROD2 quoted group names and G_DWN2
    ''' quoted godown names. Each is pasted as is into SQL IN lists, so each must already be a valid
    ''' comma list. p_Dt1 and p_Dt2 go inside #...# date literals.
    ''' </summary>
    Public Sub MR_LCRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, _
                             ByVal P_TPROD1 As String, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD7 As String, ByVal P_TPROD8 As String, ByVal P_TPROD9 As String, _
                             ByVal chkval As Boolean, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        ' These late-bound variables hold counters and column indexes. GR is the godown count, AS5
        ' and AE the first and last product columns, G the godown column, and M and CPC2 are used
        ' in the product-column lookup.
        Dim E, GR, L, I, AI, AS5, AE, G, T1, W, DC, PK, CPCDAY, CPCDAY2, M, CPC2 As Object
        '
        Dim clsPmsErrorLogobj As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        ' Each exit path closes this connection: the no-product exit, the cancel from the progress
        ' window, and the normal end.
        cn1.Open(constring)

        E = 0

        Dim count, j, CPC As Integer
        Dim Q1, mMsg As String
        Dim mstatus, k As Integer
        Dim GR1 As Int64
        Dim y, sSQL, x1, Q3 As String
        Dim pcol(), tcol() As String
        Dim PROD2, catmaster, catmaster2, PUR, sale1, PROD3 As New ADODB.Recordset
        Dim dttest1, dttest2, dttest3, dttest4, dttest5, dttest6, dttest7, dttest8, dttest9, dttest10, dttest11 As New ADODB.Recordset
        Dim dttest12, dttest13, dttest14, dttest15, dttest16, dttest17, dttest18, dttest19, dttest20, dttest21 As New ADODB.Recordset
        Dim rate As String
        Dim A1(,) As Object
        Dim Cols1(15) As String
        Dim qty() As Double

        ' With a nonzero letterformat the form stays hidden, but the grid is still built in full.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| LC REGISTER ||"
        ' The caption uses day-first dates from cdt1 and cdt2, while the queries use the p_Dt1 and
        ' p_Dt2 strings.
        myform.Label3.Text = "LC REGISTER From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")

        ' Godown master
        catmaster2 = Nothing
        catmaster2 = New ADODB.Recordset
        ' Only the number of godowns is kept. It decides whether a GODOWN column is added and
        ' which pair of report queries is used.
        catmaster2.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If catmaster2.RecordCount > 0 Then
            GR = 0
            GR = catmaster2.RecordCount
        Else
            GR = 0
        End If
        ' State 1 means the recordset is open. The same test guards every Close below.
        If catmaster2.State = 1 Then catmaster2.Close()

        ' Cols1 collects header captions by grid column index. The nine fixed captions fill
        ' indexes 0 to 8, so count ends at 8.
        count = 0 'form field count
        Cols1(count) = "INV DATE"

        count = count + 1
        Cols1(count) = "INV NO"

        count = count + 1
        Cols1(count) = "PARTY"

        count = count + 1
        Cols1(count) = "DISTRICT"

        count = count + 1
        Cols1(count) = "QRO NO"

        count = count + 1
        Cols1(count) = "QRO DATE"

        count = count + 1
        Cols1(count) = "MRO NO"

        count = count + 1
        Cols1(count) = "MRO DATE"

        count = count + 1
        Cols1(count) = "QTY"

        ' With trans 0, the product columns come from the Product table filtered by group and
        ' product number. Otherwise only products with sale or pack detail for the chosen parties
        ' within the date range get a column.
        If trans = 0 Then '0=group wise,1=product wise
            sSQL = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.groupname IN(" & G_TPROD2 & ") and Product.PNO1 IN(" & P_TPROD7 & ") order by product.pname"
        Else
            sSQL = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)" & _
                        "left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)" & _
                        "left join sale on quotation.invno=sale.lrno) " & _
                        " left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on " & _
                        "orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on " & _
                        "party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and " & _
                        "PARTY.PCODE in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            y = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)" & _
                        "left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)" & _
                        "left join pack on quotation.invno=pack.lrno) " & _
                        " left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product on " & _
                        "packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on " & _
                        "party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and " & _
                        "PARTY.PCODE in(" & P_TPROD1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' Plain union drops a product found in both sales and packs, so it gets one column.
            ' The order by applies to the combined result.
            sSQL = sSQL & " union " & y & " order by product.pname "
        End If

        PROD3 = Nothing
        PROD3 = New ADODB.Recordset
        ' Errors still propagate at this point, so a bad product query reaches the caller. Errors
        ' are ignored from the next statement on.
        PROD3.Open(sSQL, cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        ' The static cursor makes RecordCount an exact count. With no products the method reports
        ' it and leaves before any column or row is added.
        If PROD3.RecordCount > 0 Then
            L = Val(PROD3.RecordCount)
            ' Each A1 row pairs a grid column index (slot 0) with a product number (slot 1). It is
            ' the lookup that places each quantity in its product column.
            ReDim A1(L, 2) 'store valid codes for product
            ' This room covers the nine fixed captions, L product names and the GODOWN caption.
            ' For example, L = 3 gives indexes 0 to 12.
            ReDim Preserve Cols1(count + 1 + L)
        Else
            MsgBox("No Transaction Found!, Exiting")
            PROD3.Close()
            cn1.Close()
            Exit Sub
        End If

        'column header product
        I = 0
        ' AI grows before each set_Cols, so the grid always has one column more than the last
        ' product index. For three products the columns are 9, 10 and 11, and Cols ends at 12.
        AI = 9
        ' AS5 is fixed at the first product column (9). AE counts past each product and is pulled
        ' back by one after the loop.
        AS5 = count + 1
        AE = AS5
        While Not PROD3.EOF
            count = count + 1
            AI = AI + 1

            myform.MSHFlexGrid1.set_Cols(AI)

            Cols1(count) = PROD3.Fields("pname").Value
            myform.MSHFlexGrid1.set_Colwidth(count, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(count, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(count, 7)
            A1(I, 0) = count  'store column index
            A1(I, 1) = PROD3.Fields("pno1").Value 'store product code
            I = I + 1
            AE = AE + 1
            PROD3.MoveNext()
        End While
        ' For three products AE went from 9 to 12, and this makes it 11, the last product column.
        AE = AE - 1

        ' qty is indexed by grid column, so only qty(9) to qty(count) carry product totals.
        ReDim qty(count)
        ' The godown column goes right after the last product column, and G keeps its index for
        ' the data rows.
        If Val(GR) > 0 Then
            count = count + 1
            G = count
            myform.MSHFlexGrid1.set_Cols(count + 1)
            myform.MSHFlexGrid1.set_ColAlignment(count, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(count, 1)
            myform.MSHFlexGrid1.set_Colwidth(count, 2000)
            Cols1(count) = "GODOWN"
        End If

        ' The grid starts with the header row and one empty row, which is data row 1.
        myform.MSHFlexGrid1.rows = 2

        ' count is reset to the real column count, so each column, the GODOWN one included, gets
        ' its caption from Cols1.
        count = myform.MSHFlexGrid1.get_Cols
        For CPC = 0 To count - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, CPC, Cols1(CPC).ToString)
        Next
        ' Alignment 1 puts text on the left and 7 on the right. The text columns get 1 and the QTY
        ' column gets 7. DISTRICT keeps the grid default.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_Colwidth(2, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        ' One fixed row keeps the captions in place as the data scrolls.
        myform.mshflexgrid1.fixedrows = 1

        With myform
            CPC = 1
            rate = "purchaserate"
            Q3 = P_TPROD1

            pcol = Split(P_TPROD1, ",")
            tcol = Split(T1, ",")
            ' j is the grid row the next record is written to, starting below the header.
            j = 1
            x1 = P_TPROD1
            sSQL = ""
            If Val(GR) > 0 Then
                ' Sale half, tagged Type1 = 1. It links orderin to quotation by the text of
                ' orderin.sno, quotation to sale by lrno, and sale to saledetail by invoice and
                ' product. It sums the ordered and sold quantities per order, product, invoice and
                ' godown, filtered by product, godown, party and invoice date.
                sSQL = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate,quotation.invno as qinv,quotation.invdate as qdate,godown.godownname " & _
                      " from (((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)" & _
                        "left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)" & _
                        "left join sale on quotation.invno=sale.lrno) " & _
                        " left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on " & _
                        "orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on " & _
                        "party.partydistrict=district.districtno) left join godown on saledetail.godownname=godown.godownname where saledetail.PNO1 IN(" & P_TPROD7 & ") and " & _
                        "godown.godownname in (" & G_DWN2 & ") and PARTY.PCODE in(" & x1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase" & _
                        " ,sale.invno,sale.csno,sale.invdate,quotation.invno" & _
                        " ,quotation.invdate,godown.godownname  "

                ' Pack half, tagged Type1 = 2. Its outgoing quantity is quantity + freequantity +
                ' repqty - convqty, and pack.AUTOINC is aliased csno so both halves share column
                ' names. The closing order by sorts the whole union by invoice date, with sales
                ' before packs on the same date, then csno, order date and order number.
                y = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate,quotation.invno as qinv,quotation.invdate as qdate,godown.godownname " & _
                    " from (((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)" & _
                      "left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)" & _
                      "left join pack on quotation.invno=pack.lrno) " & _
                      " left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product on " & _
                      "packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on " & _
                      "party.partydistrict=district.districtno) left join godown on packdetail.godownname=godown.godownname where packdetail.PNO1 IN(" & P_TPROD7 & ") and " & _
                      "godown.godownname in (" & G_DWN2 & ") and PARTY.PCODE in(" & x1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                      " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase" & _
                      " ,pack.invno,pack.AUTOINC,pack.invdate,quotation.invno" & _
                      " ,quotation.invdate,godown.godownname order by invdate,Type1,csno,orddate2,sno2"

                ' union all keeps every row of both halves. Rows from the two halves always differ
                ' anyway in Type1.
                sSQL = sSQL & " union all " & y

            Else
                ' Same pair of queries without godown. No godown name is selected, which matches
                ' the grid having no GODOWN column in this case.
                sSQL = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate,quotation.invno as qinv,quotation.invdate as qdate " & _
              " from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)" & _
                "left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)" & _
                "left join sale on quotation.invno=sale.lrno) " & _
                " left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on " & _
                "orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on " & _
                "party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and " & _
                "PARTY.PCODE in(" & x1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase" & _
                " ,sale.invno,sale.csno,sale.invdate,quotation.invno" & _
                " ,quotation.invdate  "

                y = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate,quotation.invno as qinv,quotation.invdate as qdate " & _
                  " from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)" & _
                  "left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)" & _
                  "left join pack on quotation.invno=pack.lrno) " & _
                  " left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product on " & _
                  "packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on " & _
                  "party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and " & _
                  "PARTY.PCODE in(" & x1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                  " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase" & _
                  " ,pack.invno,pack.AUTOINC,pack.invdate,quotation.invno" & _
                  " ,quotation.invdate order by invdate,Type1,csno,orddate2,sno2"

                sSQL = sSQL & " union all " & y

            End If

            PROD2 = Nothing
            PROD2 = New ADODB.Recordset
            On Error GoTo 0
            ' Error raising is restored only around this Open, so a failing report query reaches
            ' the caller. The next statement restores skipping.
            PROD2.Open(sSQL, cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            On Error Resume Next

            CPC = 0
            W = 0
            PK = ""
            DC = ""
            CPCDAY = ""
            CPCDAY2 = ""
            '
            If PROD2.RecordCount > 0 Then
                While Not PROD2.EOF
                    ' AbsolutePosition counts from 1. The first record opens the progress window,
                    ' and each later record asks pmsProcessStatus whether to stop. A True answer
                    ' closes everything and leaves the rows written so far.
                    k = PROD2.AbsolutePosition
                    GR1 = k
                    Q1 = "LC REGISTER From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")

                    If Val(GR1) = 1 Then
                        mstatus = pmsSetProcess("Please Wait !!! Preparing Report.....", Q1)
                    Else
                        If pmsProcessStatus(mstatus, "") = True Then
                            PROD2.Close()
                            pmsCloseProcess(mstatus)
                            cn1.Close()
                            Exit Sub
                        End If
                    End If
                    mMsg = "Gathering Information....."

                    'set condition against invno & pcode
                    CPC = 0
                    DC = Format(CDate(PROD2.Fields("invdate").Value), "dd/MM/yy")
                    If Not IsDBNull(PROD2.Fields("invdate").Value) Then
                        ' Column 0 is the invoice date, then invoice number, party and district in
                        ' columns 1 to 3.
                        .MSHFlexGrid1.set_TextMatrix(j, CPC, Format(CDate(PROD2.Fields("invdate").Value), "dd/MM/yy"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(j, CPC, "")
                    End If
                    '
                    PK = Format(CDate(PROD2.Fields("invdate").Value), "dd/MM/yy")
                    CPC = CPC + 1
                    .MSHFlexGrid1.set_TextMatrix(j, CPC, PROD2.Fields("invNO").Value)

                    CPC = CPC + 1
                    .MSHFlexGrid1.set_TextMatrix(j, CPC, PROD2.Fields("PARTY").Value)
                    '
                    CPC = CPC + 1
                    If Not IsDBNull(PROD2.Fields("districtname").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(j, CPC, PROD2.Fields("districtname").Value)
                    End If
                    '
                    CPC = CPC + 1
                    ' Columns 4 and 5 take the quotation number and date. Columns 6 and 7 take
                    ' orderin.refno and orderin.validdate, which the query aliases Sno and
                    ' ORDDATE.
                    .MSHFlexGrid1.set_TextMatrix(j, CPC, PROD2.Fields("qinv").Value)
                    '
                    CPC = CPC + 1
                    .MSHFlexGrid1.set_TextMatrix(j, CPC, Format(CDate(PROD2.Fields("qdate").Value), "dd/MM/yy"))
                    '
                    CPC = CPC + 1
                    .MSHFlexGrid1.set_TextMatrix(j, CPC, PROD2.Fields("Sno").Value)
                    '
                    CPC = CPC + 1
                    CPCDAY = Format(CDate(PROD2.Fields("ORDDATE").Value), "dd/MM/yy")
                    .MSHFlexGrid1.set_TextMatrix(j, CPC, Format(PROD2.Fields("ORDDATE").Value, "dd/MM/yy"))

                    'set details according to product of that party
                    CPCDAY2 = Format(CDate(PROD2.Fields("ORDDATE").Value), "dd/MM/yy")
                    CPC = CPC + 1
                    ' With chkval set, quantities are shown in cases to three decimals. For
                    ' example, ordqty 120 with noofcase 24 shows 5.000. A zero or non-numeric
                    ' noofcase shows 0.000.
                    If chkval = True Then
                        If Val(PROD2.Fields("noofcase").Value) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(j, CPC, Format(Val(PROD2.Fields("ORDQTY").Value.ToString) / Val(PROD2.Fields("noofcase").Value), "########0.000"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(j, CPC, "0.000")
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(j, CPC, PROD2.Fields("ORDQTY").Value)
                    End If
                    ' CPC now points past QTY, but product cells are placed by the A1 lookup
                    ' rather than by CPC.
                    CPC = CPC + 1

                    ' CPC2 is reset on each pass, so a product with no A1 entry leaves CPC2 at 0.
                    For M = 0 To UBound(A1, 1)
                        CPC2 = 0
                        If A1(M, 1) = PROD2.Fields("pno1").Value Then 'column match with that prod
                            CPC2 = A1(M, 0)
                            Exit For
                        End If
                    Next M

                    ' Product columns start at 9, so this test only rejects the 0 left by a failed
                    ' lookup.
                    If CPC2 > 6 Then
                        If chkval = True Then
                            If Val(PROD2.Fields("noofcase").Value) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(j, CPC2, Format(Val(PROD2.Fields("outQTY").Value) / Val(PROD2.Fields("noofcase").Value), "########0.000"))
                                ' The total gets the same case value the cell shows. For example,
                                ' outqty 60 with noofcase 24 shows 2.500 and adds 2.5 to
                                ' qty(CPC2). When noofcase is zero the cell shows 0.000 and the
                                ' total does not change.
                                qty(CPC2) = qty(CPC2) + Val(Val(PROD2.Fields("outQTY").Value) / Val(PROD2.Fields("noofcase").Value))

                            Else
                                .MSHFlexGrid1.set_TextMatrix(j, CPC2, "0.000")
                            End If
                        Else
                            ' Without chkval the raw outgoing quantity is both shown and added to
                            ' its column total.
                            .MSHFlexGrid1.set_TextMatrix(j, CPC2, Val(PROD2.Fields("outQTY").Value))
                            qty(CPC2) = qty(CPC2) + Val(PROD2.Fields("outQTY").Value)

                        End If
                    End If

                    ' The godown name goes in column G only when that column exists.
                    If Val(GR) > 0 Then
                        If IsDBNull(PROD2.Fields("godownname").Value.ToString) = False Then
                            .MSHFlexGrid1.set_TextMatrix(j, G, PROD2.Fields("godownname").Value.ToString)
                        End If
                    End If
                    ' Each record leaves one empty row at the bottom for the next record. Starting
                    ' from 2 rows with j = 1, one record leaves j = 2 and 3 rows.
                    j = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                    PROD2.MoveNext()
                End While
            End If
            '
            j = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            ' Setting row and col picks the single cell that the next colour and bold settings
            ' apply to.
            .MSHFlexGrid1.row = j
            .MSHFlexGrid1.col = 2
            .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(j, 2, "TOTAL")
            '
            ' ---- QUANTITY TOTAL -----
            While AS5 <= AE
                .MSHFlexGrid1.row = j
                .MSHFlexGrid1.col = AS5
                .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.cellFontBold = True
                If chkval = True Then
                    .MSHFlexGrid1.set_TextMatrix(j, AS5, Format(Val(qty(AS5)), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(j, AS5, Val(qty(AS5)))
                End If
                AS5 = AS5 + 1
            End While

            ' Each recordset is closed only if it is open and is then released. Recordsets that
            ' were never opened are just released.
            If Not IsNothing(dttest21) Then
                If dttest21.State = 1 Then dttest21.Close()
                dttest21 = Nothing
            End If
            If Not IsNothing(dttest4) Then
                If dttest4.State = 1 Then dttest4.Close()
                dttest4 = Nothing
            End If
            If Not IsNothing(dttest3) Then
                If dttest3.State = 1 Then dttest3.Close()
                dttest3 = Nothing
            End If
            If Not IsNothing(dttest2) Then
                If dttest2.State = 1 Then dttest2.Close()
                dttest2 = Nothing
            End If
            If Not IsNothing(dttest1) Then
                If dttest1.State = 1 Then dttest1.Close()
                dttest1 = Nothing
            End If
            ' PROD3 is still open at EOF after the header loop, so it is closed here.
            If Not IsNothing(PROD3) Then
                If PROD3.State = 1 Then PROD3.Close()
                PROD3 = Nothing
            End If
            If Not IsNothing(catmaster) Then
                If catmaster.State = 1 Then catmaster.Close()
                catmaster = Nothing
            End If
            If Not IsNothing(dttest5) Then
                If dttest5.State = 1 Then dttest5.Close()
                dttest5 = Nothing
            End If
            If Not IsNothing(dttest6) Then
                If dttest6.State = 1 Then dttest6.Close()
                dttest6 = Nothing
            End If
            If Not IsNothing(dttest7) Then
                If dttest7.State = 1 Then dttest7.Close()
                dttest7 = Nothing
            End If
            If Not IsNothing(dttest8) Then
                If dttest8.State = 1 Then dttest8.Close()
                dttest8 = Nothing
            End If
            If Not IsNothing(dttest9) Then
                If dttest9.State = 1 Then dttest9.Close()
                dttest9 = Nothing
            End If
            If Not IsNothing(dttest11) Then
                If dttest11.State = 1 Then dttest11.Close()
                dttest11 = Nothing
            End If
            If Not IsNothing(dttest10) Then
                If dttest10.State = 1 Then dttest10.Close()
                dttest10 = Nothing
            End If
            If Not IsNothing(dttest20) Then
                If dttest20.State = 1 Then dttest20.Close()
                dttest20 = Nothing
            End If
            If Not IsNothing(dttest19) Then
                If dttest19.State = 1 Then dttest19.Close()
                dttest19 = Nothing
            End If
            If Not IsNothing(dttest12) Then
                If dttest12.State = 1 Then dttest12.Close()
                dttest12 = Nothing
            End If
            If Not IsNothing(dttest18) Then
                If dttest18.State = 1 Then dttest18.Close()
                dttest18 = Nothing
            End If
            If Not IsNothing(dttest17) Then
                If dttest17.State = 1 Then dttest17.Close()
                dttest17 = Nothing
            End If
            If Not IsNothing(dttest16) Then
                If dttest16.State = 1 Then dttest16.Close()
                dttest16 = Nothing
            End If
            If Not IsNothing(dttest15) Then
                If dttest15.State = 1 Then dttest15.Close()
                dttest15 = Nothing
            End If
            If Not IsNothing(dttest14) Then
                If dttest14.State = 1 Then dttest14.Close()
                dttest14 = Nothing
            End If
            If Not IsNothing(dttest13) Then
                If dttest13.State = 1 Then dttest13.Close()
                dttest13 = Nothing
            End If
        End With
        ' PROD2 is closed after the With block, once every grid write is done.
        If Not IsNothing(PROD2) Then
            If PROD2.State = 1 Then PROD2.Close()
            PROD2 = Nothing
        End If
        '
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' Closes the progress window that the first record opened.
        pmsCloseProcess(mstatus)
        cn1.Close()
        ' The remaining references are dropped so the recordset objects can be released.
        PROD2 = Nothing
        catmaster = Nothing
        PUR = Nothing
        PROD3 = Nothing
        dttest1 = Nothing
        dttest2 = Nothing
        dttest3 = Nothing
        dttest4 = Nothing
        dttest5 = Nothing
        dttest6 = Nothing
        dttest7 = Nothing
        dttest8 = Nothing
        dttest9 = Nothing
        dttest10 = Nothing
        dttest11 = Nothing
        dttest12 = Nothing
        dttest13 = Nothing
        dttest14 = Nothing
        dttest15 = Nothing
        dttest16 = Nothing
        dttest17 = Nothing
        dttest18 = Nothing
        dttest19 = Nothing
        dttest20 = Nothing
        dttest21 = Nothing
        ' Asks the runtime to collect now, so the released recordset wrappers are gathered.
        GC.Collect()

    End Sub

End Class
