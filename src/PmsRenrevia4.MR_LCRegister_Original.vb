Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds an LC register in the grid of the passed form. It first loads the products whose
    ''' trimmed, upper-cased group name is VERTUAL, and each one becomes a grid column after seven
    ''' fixed columns. It then runs a grouped order-to-invoice query for the given party codes and
    ''' invoice date range, and writes one grid row per result. MRPTArr, filled in the first pass,
    ''' maps each product number to its grid column, so the second pass can put the invoiced
    ''' quantity under the right product. p_Dt1 and p_Dt2 are used in the SQL, while cdt1 and cdt2
    ''' only appear in the caption.
    ''' </summary>
    Public Sub MR_LCRegister_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal trans As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        ' One connection serves both queries and is closed near the end, after the recordsets are
        ' released.
        Dim cn As New ADODB.Connection
        Dim Gtotpurval As Single, gtsaleval As Single
        Dim a As Object, s_n As Object, b_sal As Object, Msg As String, c_sal As Object, bnf_amt As Object, h_percent As Object, c_pname1 As Object, ftotQty As Object, gstr As Object, l, k, m, S, C_Rate As Object, R, str3 As Object, GtotVal As Object, U, b_cname As Object, GtotQty As Object, a_p As Object, V_Rate As Object
        cn.Open(constring)
        GtotQty = 0
        Dim i As Integer, rn As Integer, j As Integer, p_cap As Integer, tot_Rows As Integer, no_Of_recs As Integer, Rec_no As Long, Process_value As Integer, Dt_allow As Long, pop_Message As String, scr_TExt As String, i_Value As Integer, Rep_Path As String
        Dim tmp1 As String, p_Group As Object, tmp_sql As String, DT1 As String, DT2 As String, tmp2 As String, tmp3 As String, tmp4 As String, tmp5 As String, p_products() As String, p_cat() As String, Num_pr As Object, N_pr As Object, Lp_Rec As Object, l_Rate As Object, s_Rate As Object, t_qty As Object, P_Sale As Object, P_purchase As Object, P_Total As Object, desig_type As Integer, lngRegRcd As Integer, selLine As Object
        Dim mRows As Integer, b_c1 As Integer, b_c2 As Integer, p_sno As Object, R_sno As Object, c_qty As Object, a_page As Object, Inc As Object, title As Object
        Dim rs2 As New ADODB.Recordset, rs11 As New ADODB.Recordset, rs4 As New ADODB.Recordset, rs21 As New ADODB.Recordset, rs1 As New ADODB.Recordset, rs22 As New ADODB.Recordset, rs3 As New ADODB.Recordset, rs31 As New ADODB.Recordset, rs32 As New ADODB.Recordset, rs33 As New ADODB.Recordset, rs34 As New ADODB.Recordset, rs35 As New ADODB.Recordset, rs36 As New ADODB.Recordset, rsLCs As New ADODB.Recordset, rsLCSs As New ADODB.Recordset, rs361 As New ADODB.Recordset, rs37 As New ADODB.Recordset, rs38 As New ADODB.Recordset, rs39 As New ADODB.Recordset, rs40 As New ADODB.Recordset, rs41 As New ADODB.Recordset, rs411 As New ADODB.Recordset, rs42 As New ADODB.Recordset, rs43 As New ADODB.Recordset, rs44 As New ADODB.Recordset, Rs45 As New ADODB.Recordset
        Dim vrate, prate As Object
        Dim s_rate1, p_rate1, v_rate1 As Single
        Dim MRPTArr(,) As Object
        ' Header captions are stored 1-based: index n becomes the caption of grid column n-1.
        ' Indexes 1 to 7 are the fixed columns, and product names are added from index 8 onward.
        Dim sbarr(100) As Object
        rn = 1
        sbarr(rn) = "INV DATE"
        rn = rn + 1
        sbarr(rn) = "INV NO"
        rn = rn + 1
        sbarr(rn) = "PARTY"
        rn = rn + 1
        sbarr(rn) = "DISTRICT"
        rn = rn + 1
        sbarr(rn) = "MRO NO"
        rn = rn + 1
        sbarr(rn) = "MRO DATE"
        rn = rn + 1
        sbarr(rn) = "QTY"
        ' When trans is 0, every VERTUAL product gets a column. Otherwise only products sold to
        ' the given parties inside the date range do. P_TPROD1 is pasted unchanged into an IN
        ' list, so it must already be a comma-separated list of SQL literals. The dates go between
        ' # delimiters.
        If trans = 0 Then
            tmp1 = "Select product.pname,Product.pno1 from Product where ucase(ltrim(rtrim(Product.groupname)))='VERTUAL' order by product.pname"
        Else
            tmp1 = "Select distinct product.pname,Product.pno1 from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where ucase(ltrim(rtrim(Product.groupname)))='VERTUAL' and PARTY.PCODE in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
        End If
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, so RecordCount returns the real row count. The checks
        ' on rs1 and rs2 below depend on this.
        rs1.Open(tmp1, cn, 3)
        On Error Resume Next

        If rs1.RecordCount > 0 Then
            selLine = Val(rs1.RecordCount)
            ' Row m holds one product: column 0 is its grid column index and column 1 is its pno1.
            ' ReDim bounds are inclusive, so there is one extra row beyond the product count, and
            ' it stays unset.
            ReDim MRPTArr(selLine, 2)
        Else
            MsgBox("No Virtual Product Found!, Exiting")
            Exit Sub
        End If
        m = 0
        ' Each product takes the next header slot. For example, the first product gets rn 8, so it
        ' is shown in grid column 7 and MRPTArr(0,0) becomes 7.
        While Not rs1.EOF
            rn = rn + 1
            sbarr(rn) = rs1.Fields("pname").Value
            ' In the flex grid, alignment 7 is right-center and 1 is left-center. Product columns
            ' hold numbers, so they are right-aligned.
            myform.MSHFlexGrid1.set_Colwidth(rn - 1, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(rn - 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rn - 1, 7)
            MRPTArr(m, 0) = rn - 1
            MRPTArr(m, 1) = rs1.Fields("pno1").Value
            m = m + 1
            rs1.MoveNext()
        End While

        ' Row 0 becomes the fixed header row and row 1 the first data row. The fill loop grows the
        ' row count by one for each record.
        myform.MSHFlexGrid1.rows = 2
        ' The column count equals the number of captions, so columns run from 0 to rn-1.
        myform.MSHFlexGrid1.set_Cols(rn)
        Dim lRomanPageNo As String, lInteger As Integer
        Dim SMDate As String, EMDate As String, lDate1 As String

        ' The loop converts sbarr's 1-based index to the grid's 0-based column.
        For i = 1 To rn
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, sbarr(i).ToString)
        Next i
        ' Invoice date, invoice number, party, order reference and order date are left-aligned.
        ' The ordered quantity in column 6 is right-aligned.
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
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.mshflexgrid1.fixedrows = 1
        Dim rptForm As Object = myform
        rptForm.Show()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "LC REGISTER"
        myform.Label3.text = "LC REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        i = 1
        tmp5 = "purchaserate"
        tmp4 = P_TPROD1
        p_products = Split(P_TPROD1, ",")
        p_cat = Split(p_Group, ",")


        mRows = 1
        tmp2 = P_TPROD1
        tmp1 = ""
        ' Each order is linked to sales through quotation: orderin.sno is converted with cstr to
        ' match the text ORDERNO, and quotation.invno is matched to sale.lrno. The saledetail join
        ' also matches pno1, so outqty is the invoiced quantity of that product only. Quantities
        ' are summed per order, party, product and invoice. The order reference and valid date are
        ' aliased as sno and orddate, and these aliases fill the MRO NO and MRO DATE columns.
        ' Results are sorted by invoice date, csno and order, which sets the grid's row order.
        tmp1 = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate  from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where ucase(ltrim(rtrim(Product.groupname)))='VERTUAL' and PARTY.PCODE in(" & tmp2 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname ,sale.invno,sale.csno,sale.invdate order by sale.invdate,sale.csno,orderin.date,orderin.sno"
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        On Error GoTo 0
        rs2.Open(tmp1, cn, 3)
        On Error Resume Next
        i = 0


        If rs2.RecordCount > 0 Then

            While Not rs2.EOF

                ' AbsolutePosition is 1 on the first record, and that opens the progress window.
                ' On later records, a True from pmsProcessStatus leaves the sub at once, keeping
                ' the rows already written.
                no_Of_recs = rs2.AbsolutePosition
                Rec_no = no_Of_recs
                Msg = "LC REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(Rec_no) = 1 Then
                    Process_value = pmsSetProcess("Please Wait !!! Preparing Report.....", Msg)
                Else
                    If pmsProcessStatus(Process_value, "") Then Exit Sub
                End If
                scr_TExt = "Gathering Information....."
                i = 0

                ' A NULL invoice date is shown as an empty cell rather than a formatted date.
                If Not IsDBNull(rs2.Fields("invdate").Value) Then
                    rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, Format(rs2.Fields("invdate").Value, "dd/MM/yy"))
                Else
                    rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, "")
                End If
                i = i + 1
                rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, rs2.Fields("invNO").Value)
                i = i + 1
                rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, rs2.Fields("PARTY").Value)
                i = i + 1
                If Not IsDBNull(rs2.Fields("districtname").Value) Then
                    rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, rs2.Fields("districtname").Value)
                End If
                i = i + 1
                rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, rs2.Fields("Sno").Value)
                i = i + 1
                rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, Format(rs2.Fields("ORDDATE").Value, "dd/MM/yy"))
                i = i + 1
                rptForm.MSHFlexGrid1.set_TextMatrix(mRows, i, rs2.Fields("ORDQTY").Value)
                i = i + 1

                ' The loop searches the column map for this row's pno1, resetting a to 0 on each
                ' pass. If nothing matches, a ends as 0 and no quantity is written.
                For k = 0 To UBound(MRPTArr, 1)
                    a = 0
                    If MRPTArr(k, 1) = rs2.Fields("pno1").Value Then
                        a = MRPTArr(k, 0)
                        Exit For
                    End If
                Next k
                ' Only columns above 6, which are product columns, receive the invoiced quantity.
                ' For example, if the product is second in the list, its column is 8 and an outqty
                ' of 12.5 is written there as "12.50".
                If a > 6 Then
                    rptForm.MSHFlexGrid1.set_TextMatrix(mRows, a, Format(rs2.Fields("outQTY").Value, "########0.00"))
                End If
                ' mRows is set to the current row count, which is the index of the row about to be
                ' added. For example, with 2 rows, mRows becomes 2 and the grid grows to 3, so the
                ' next record fills row 2. The last record therefore leaves one blank row at the
                ' bottom.
                mRows = rptForm.MSHFlexGrid1.rows
                rptForm.MSHFlexGrid1.rows = rptForm.MSHFlexGrid1.rows + 1
                rs2.MoveNext()
            End While
        End If
        ' State 1 means open. Only rs1 and rs2 are opened in this sub; the others are closed only
        ' if they happen to be open.
        If Not IsNothing(Rs45) Then
            If Rs45.State = 1 Then Rs45.Close()
            Rs45 = Nothing
        End If
        If Not IsNothing(rs32) Then
            If rs32.State = 1 Then rs32.Close()
            rs32 = Nothing
        End If
        If Not IsNothing(rs31) Then
            If rs31.State = 1 Then rs31.Close()
            rs31 = Nothing
        End If
        If Not IsNothing(rs3) Then
            If rs3.State = 1 Then rs3.Close()
            rs3 = Nothing
        End If
        If Not IsNothing(rs22) Then
            If rs22.State = 1 Then rs22.Close()
            rs22 = Nothing
        End If
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        If Not IsNothing(rs11) Then
            If rs11.State = 1 Then rs11.Close()
            rs11 = Nothing
        End If
        If Not IsNothing(rs33) Then
            If rs33.State = 1 Then rs33.Close()
            rs33 = Nothing
        End If
        If Not IsNothing(rs34) Then
            If rs34.State = 1 Then rs34.Close()
            rs34 = Nothing
        End If
        If Not IsNothing(rs35) Then
            If rs35.State = 1 Then rs35.Close()
            rs35 = Nothing
        End If
        If Not IsNothing(rs36) Then
            If rs36.State = 1 Then rs36.Close()
            rs36 = Nothing
        End If
        If Not IsNothing(rsLCs) Then
            If rsLCs.State = 1 Then rsLCs.Close()
            rsLCs = Nothing
        End If
        If Not IsNothing(rs361) Then
            If rs361.State = 1 Then rs361.Close()
            rs361 = Nothing
        End If
        If Not IsNothing(rsLCSs) Then
            If rsLCSs.State = 1 Then rsLCSs.Close()
            rsLCSs = Nothing
        End If
        If Not IsNothing(rs44) Then
            If rs44.State = 1 Then rs44.Close()
            rs44 = Nothing
        End If
        If Not IsNothing(rs43) Then
            If rs43.State = 1 Then rs43.Close()
            rs43 = Nothing
        End If
        If Not IsNothing(rs37) Then
            If rs37.State = 1 Then rs37.Close()
            rs37 = Nothing
        End If
        If Not IsNothing(rs42) Then
            If rs42.State = 1 Then rs42.Close()
            rs42 = Nothing
        End If
        If Not IsNothing(rs411) Then
            If rs411.State = 1 Then rs411.Close()
            rs411 = Nothing
        End If
        If Not IsNothing(rs41) Then
            If rs41.State = 1 Then rs41.Close()
            rs41 = Nothing
        End If
        If Not IsNothing(rs40) Then
            If rs40.State = 1 Then rs40.Close()
            rs40 = Nothing
        End If
        If Not IsNothing(rs39) Then
            If rs39.State = 1 Then rs39.Close()
            rs39 = Nothing
        End If
        If Not IsNothing(rs38) Then
            If rs38.State = 1 Then rs38.Close()
            rs38 = Nothing
        End If
        ' Only the rptForm reference is dropped. myform still points to the same form, so the grid
        ' update below still works.
        rptForm = Nothing
        If Not IsNothing(rs2) Then
            If rs2.State = 1 Then rs2.Close()
            rs2 = Nothing
        End If
        ' A further empty row is appended after the filled rows.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The progress window closes here. If rs2 returned no rows, Process_value is still 0,
        ' because it is only set inside the fill loop.
        pmsCloseProcess(Process_value)
        cn.Close()
        rs2 = Nothing
        rs11 = Nothing
        rs4 = Nothing
        rs1 = Nothing
        rs22 = Nothing
        rs3 = Nothing
        rs31 = Nothing
        rs32 = Nothing
        rs33 = Nothing
        rs34 = Nothing
        rs35 = Nothing
        rs36 = Nothing
        rsLCs = Nothing
        rsLCSs = Nothing
        rs361 = Nothing
        rs37 = Nothing
        rs38 = Nothing
        rs39 = Nothing
        rs40 = Nothing
        rs41 = Nothing
        rs411 = Nothing
        rs42 = Nothing
        rs43 = Nothing
        rs44 = Nothing
        Rs45 = Nothing
        ' A garbage collection is requested so that the ADO wrappers set to Nothing above can be
        ' collected now.
        GC.Collect()
    End Sub

End Class
