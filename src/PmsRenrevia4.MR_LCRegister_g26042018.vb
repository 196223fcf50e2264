Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.ObjectStateEnum

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with the LC register, which has seven fixed columns followed by
    ''' one column per product. It writes one row for each order, product and invoice line from
    ''' sales and packs, then a yellow TOTAL row that sums each product column. P_TPROD1 is a list
    ''' of party codes and P_TPROD7 a list of product numbers, each placed inside SQL IN(...), so
    ''' each must be a non-empty, comma-separated SQL list. p_Dt1 and p_Dt2 go straight into Jet
    ''' #...# literals, while cdt1 and cdt2 only feed the caption. chkval switches the quantities
    ''' from units to cases by dividing by noofcase.
    ''' </summary>
    Public Sub MR_LCRegister_g26042018(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal trans As Integer, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal P_TPROD7 As String, ByVal P_TPROD8 As String, ByVal P_TPROD9 As String, ByVal chkval As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        ' One connection serves both queries and is closed at the end of a full run.
        Dim conn As New Connection
        conn.Open(constring)
        Dim Sno As Object
        Sno = 0
        Dim myDB20 As New Recordset
        Dim mydb As New Recordset
        Dim mysubdb As New Recordset
        Dim msupdb As New Recordset
        Dim myDB13 As New Recordset
        Dim myDB1 As New Recordset
        Dim myDB2 As New Recordset
        Dim myDB3 As New Recordset
        Dim myDB4 As New Recordset
        Dim myDB5 As New Recordset
        Dim myDB6 As New Recordset
        Dim myDB7 As New Recordset
        Dim myDB8 As New Recordset
        Dim myDB9 As New Recordset
        Dim myDB10 As New Recordset
        Dim myDB11 As New Recordset
        Dim myDB12 As New Recordset
        Dim myDB14 As New Recordset
        Dim myDB15 As New Recordset
        Dim myDB16 As New Recordset
        Dim myDB17 As New Recordset
        Dim myDB18 As New Recordset
        Dim myDB19 As New Recordset
        Dim myDB21 As New Recordset
        Dim myDB22 As New Recordset
        Dim myDB23 As New Recordset
        Dim Totitm As Object
        ' Product lookup built from myDB13: column 0 holds the grid column a product owns and
        ' column 1 holds its pno1.
        Dim myarray(,) As Object
        ' Running total of dispatched quantity, indexed by grid column, so only indexes 7 and up
        ' are used.
        Dim arrayitmqtyinv() As Double
        ' Sized for the seven fixed headings at first, then widened once the product count is
        ' known.
        Dim grdhdg(8) As String
        Dim jj As Integer
        Dim clj As Integer
        Dim ry As Object
        Dim lc As Object
        Dim ik As Integer
        Dim procNo As Integer
        Dim strsptitm() As String
        Dim strsptitm1() As String
        Dim ctr1 As Object
        Dim d As Object
        ' jj ends at 6, the index of the last fixed column (QTY), and product columns are numbered
        ' from 7.
        jj = 0
        grdhdg(jj) = "INV DATE"
        jj = jj + 1
        grdhdg(jj) = "INV NO"
        jj = jj + 1
        grdhdg(jj) = "PARTY"
        jj = jj + 1
        grdhdg(jj) = "DISTRICT"
        jj = jj + 1
        grdhdg(jj) = "MRO NO"
        jj = jj + 1
        grdhdg(jj) = "MRO DATE"
        jj = jj + 1
        grdhdg(jj) = "QTY"

        Dim strquerry As String
        Dim strquerry1 As String
        ' trans = 0 gives a column to every product in the chosen groups and product list, even
        ' one with no dispatches. Any other value gives columns only to products actually sold or
        ' packed for the chosen parties in the date range.
        If trans = 0 Then
            strquerry = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.groupname IN(" & G_TPROD2 & ") and Product.PNO1 IN(" & P_TPROD7 & ") order by product.pname"
        Else
            ' The chain of joins runs order, then quotation (matched on the order number as text),
            ' then sale invoice (quotation.invno = sale.lrno), then the sale line for the same
            ' product. This mirrors the main report query, so both produce the same set of
            ' products.
            strquerry = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            strquerry1 = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno)  left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' Plain union removes products that appear in both sales and packs, so each product
            ' gets exactly one column.
            strquerry = strquerry & " union " & strquerry1 & " order by product.pname "
        End If
        myDB13 = Nothing
        myDB13 = New Recordset
        ' A static cursor is needed because RecordCount is read next. Forward-only cursors do not
        ' report a usable count.
        myDB13.Open(strquerry, conn, adOpenStatic)
        ' From here on, a failing statement is skipped and the next one runs, so NULL fields or a
        ' bad conversion leave a cell blank or keep its old value.
        On Error Resume Next
        If myDB13.RecordCount > 0 Then
            d = Val(myDB13.RecordCount)
            ' Gives d + 1 rows (0 to d), one more than the product count. The extra row stays
            ' empty and matches no pno1 in the search below.
            ReDim myarray(d, 2)
            ' Example: with 3 products this gives indexes 0 to 10, enough for headings 0 to 9.
            ReDim Preserve grdhdg(jj + 1 + d)
        Else
            MsgBox("No Transaction Found!, Exiting")
            Exit Sub
        End If
        ry = 0
        Dim count1 As Object
        Dim count2 As Object
        ' count1 tracks the grid's column count. count2 is the first product column and count3
        ' becomes the last one, and the totals loop later uses both.
        count1 = 7
        count2 = jj + 1
        Dim count3 As Object = count2
        ' Each product appends one column: its heading is the product name, its width is 2500 and
        ' it is right-aligned (7). Example: 3 products get columns 7, 8 and 9, leaving Cols at 10.
        Do While Not myDB13.EOF
            jj = jj + 1
            count1 = count1 + 1
            myform.MSHFlexGrid1.set_Cols(count1)
            grdhdg(jj) = (myDB13.Fields("pname").Value)
            myform.MSHFlexGrid1.set_Colwidth(jj, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(jj, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(jj, 7)

            ' Records which grid column this product's quantities go into, so report rows can be
            ' routed by pno1.
            myarray(ry, 0) = jj
            myarray(ry, 1) = myDB13.Fields("pno1").Value
            ry = ry + 1
            count3 = count3 + 1
            myDB13.MoveNext()
        Loop
        ' Undoes the extra increment from the last pass, so count3 is the last product column.
        ' With 3 products it is 9.
        count3 = count3 - 1
        ' jj is now the last product column, so that column is the highest index this array needs.
        ReDim arrayitmqtyinv(jj)
        ' Row 0 holds the headings and row 1 is the first data row.
        myform.MSHFlexGrid1.rows = 2
        ' Cols is re-read from the grid so that every column gets its heading, including the
        ' product columns.
        jj = myform.MSHFlexGrid1.get_Cols()
        For ik = 0 To jj - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, ik, grdhdg(ik).ToString)
        Next
        ' Alignment 1 is left-centre for the date, invoice, party, MRO number and MRO date
        ' columns, and 7 is right-centre for QTY. The DISTRICT column keeps the grid default.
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
        Dim frm As Object = myform
        frm.Show()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "LC REGISTER"

        ' cdt1 and cdt2 appear only in this caption. The query itself filters on the p_Dt1 and
        ' p_Dt2 strings.
        myform.Label3.Text = "LC REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ik = 1
        Dim Order1 As String = "purchaserate"

        Dim party1 As String = P_TPROD1
        strsptitm = Split(P_TPROD1, ",")
        strsptitm1 = Split(lc, ",")
        ' clj is the grid row being written. It starts at 1, just below the heading row.
        clj = 1
        Dim strparty As String = P_TPROD1

        strquerry = ""
        ' Sale rows are tagged Type1 = 1. Each group is one order, party, product and invoice:
        ' ordqty is the ordered quantity and outqty the invoiced quantity. Note the aliases:
        ' orderin.refno is returned as sno (the MRO number) and orderin.validdate as orddate (the
        ' MRO date).
        strquerry = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate  from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & strparty & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase ,sale.invno,sale.csno,sale.invdate "
        ' Pack rows are tagged Type1 = 2. Their outqty counts quantity, free quantity and
        ' replacement quantity, less converted quantity, and AUTOINC takes the place of csno.
        strquerry1 = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate  from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno)  left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & strparty & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase ,pack.invno,pack.AUTOINC,pack.invdate order by invdate,Type1,csno,orddate2,sno2"
        ' union all keeps a sale row and a pack row even when they match. The final order by sorts
        ' the combined set by invoice date, then source, then document number, so equal dates sit
        ' together in the grid.
        strquerry = strquerry & " union all " & strquerry1
        myDB20 = Nothing
        myDB20 = New Recordset
        ' Error trapping is turned off for the open alone, so a malformed report query is raised
        ' rather than leaving an empty grid.
        On Error GoTo 0
        myDB20.Open(strquerry, conn, adOpenStatic)
        On Error Resume Next
        ik = 0
        Dim sno1 As Object = 0
        Dim d1 As Object = ""
        Dim d2 As Object = ""
        Dim d3 As Object = ""
        Dim d4 As Object = ""
        ' When no rows come back, the grid keeps only its headings, and the blank row and TOTAL
        ' row are still added below.
        If myDB20.RecordCount > 0 Then
            Do While Not myDB20.EOF
                Dim count As Integer
                count = myDB20.AbsolutePosition
                Dim countLng As Long
                countLng = count
                Dim msg1 As String
                msg1 = "LC REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first record opens the progress window. Each later record asks it whether to
                ' stop, and a True answer ends the sub with the grid partly filled and no TOTAL
                ' row.
                If Val(countLng) = 1 Then
                    procNo = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", msg1)
                Else
                    If SK_ModGlobal.pmsProcessStatus(procNo, "") = True Then Exit Sub
                End If
                Dim msg As String
                msg = "Gathering Information....."

                ik = 0
                ' The date is written only when it differs from the previous row's (d2), so a run
                ' of invoices on one date shows the date once. A NULL date leaves the cell blank.
                d1 = Format(CDate(myDB20.Fields("invdate").Value), "dd/MM/yy")
                If Not IsDBNull(myDB20.Fields("invdate").Value) Then
                    If d1 <> d2 Then
                        frm.MSHFlexGrid1.set_TextMatrix(clj, ik, Format(myDB20.Fields("invdate").Value, "dd/MM/yy"))
                    End If
                Else
                    frm.MSHFlexGrid1.set_TextMatrix(clj, ik, "")
                End If

                d2 = Format(CDate(myDB20.Fields("invdate").Value), "dd/MM/yy")
                ik = ik + 1
                ' Columns 1 to 4 hold the invoice number, party, district (skipped when NULL) and
                ' the MRO number.
                frm.MSHFlexGrid1.set_TextMatrix(clj, ik, myDB20.Fields("invNO").Value)
                ik = ik + 1
                frm.MSHFlexGrid1.set_TextMatrix(clj, ik, myDB20.Fields("PARTY").Value)
                ik = ik + 1
                If Not IsDBNull(myDB20.Fields("districtname").Value) Then
                    frm.MSHFlexGrid1.set_TextMatrix(clj, ik, myDB20.Fields("districtname").Value)
                End If
                ik = ik + 1
                frm.MSHFlexGrid1.set_TextMatrix(clj, ik, myDB20.Fields("Sno").Value)
                ik = ik + 1
                ' Works the same way as the invoice date: the MRO date in column 5 is shown only
                ' when it changes from the row above.
                d3 = Format(CDate(myDB20.Fields("ORDDATE").Value), "dd/MM/yy")
                If d3 <> d4 Then frm.MSHFlexGrid1.set_TextMatrix(clj, ik, Format(myDB20.Fields("ORDDATE").Value, "dd/MM/yy"))
                d4 = Format(CDate(myDB20.Fields("ORDDATE").Value), "dd/MM/yy")
                ik = ik + 1
                ' Case mode divides by noofcase, so 120 ordered with noofcase 12 shows 10. A
                ' product with noofcase 0 or missing shows 0 rather than dividing by zero.
                If chkval = True Then
                    If Val(myDB20.Fields("noofcase").Value) > 0 Then
                        frm.MSHFlexGrid1.set_TextMatrix(clj, ik, (Val(myDB20.Fields("ORDQTY").Value.ToString) / Val(myDB20.Fields("noofcase").Value)))
                    Else
                        frm.MSHFlexGrid1.set_TextMatrix(clj, ik, 0)
                    End If

                Else
                    frm.MSHFlexGrid1.set_TextMatrix(clj, ik, myDB20.Fields("ORDQTY").Value)
                End If
                ik = ik + 1

                ' Linear search for this row's product column. Totitm is reset to 0 before each
                ' test, so a product with no column leaves it at 0.
                For ctr1 = 0 To UBound(myarray, 1)
                    Totitm = 0
                    If myarray(ctr1, 1) = myDB20.Fields("pno1").Value Then
                        Totitm = myarray(ctr1, 0)
                        Exit For
                    End If
                Next
                ' Only product columns (7 and up) take a quantity, so an unmatched product (Totitm
                ' 0) never overwrites a fixed column.
                If Totitm > 6 Then
                    If chkval = True Then
                        If Val(myDB20.Fields("noofcase").Value) > 0 Then
                            frm.MSHFlexGrid1.set_TextMatrix(clj, Totitm, Format(Val(myDB20.Fields("outQTY").Value) / Val(myDB20.Fields("noofcase").Value), "########0.00"))
                            ' Example: outqty 30 with noofcase 12 shows "2.50" and adds 2.5 to
                            ' that column's total. A row written as 0 because noofcase is 0 adds
                            ' nothing.
                            arrayitmqtyinv(Totitm) += Val(Val(myDB20.Fields("outQTY").Value) / Val(myDB20.Fields("noofcase").Value))
                        Else
                            frm.MSHFlexGrid1.set_TextMatrix(clj, Totitm, 0)
                        End If

                    Else
                        frm.MSHFlexGrid1.set_TextMatrix(clj, Totitm, Format(myDB20.Fields("outQTY").Value, "########0.00"))
                        arrayitmqtyinv(Totitm) += Val(myDB20.Fields("outQTY").Value)
                    End If
                End If
                ' Moves to the current last row and then adds one more, so the grid always ends in
                ' an empty row ready for the next record.
                clj = frm.MSHFlexGrid1.rows
                frm.MSHFlexGrid1.rows = frm.MSHFlexGrid1.rows + 1
                myDB20.MoveNext()
            Loop
        End If
        ' After n records, rows 1 to n hold data and row n + 1 is blank, so the TOTAL row lands at
        ' n + 2. Example: 3 records put the totals on row 5.
        clj = frm.MSHFlexGrid1.rows
        frm.MSHFlexGrid1.rows = frm.MSHFlexGrid1.rows + 1
        frm.MSHFlexGrid1.row = clj
        frm.MSHFlexGrid1.col = 2
        frm.MSHFlexGrid1.cellbackcolor = Color.Yellow
        frm.MSHFlexGrid1.cellFontBold = True
        frm.MSHFlexGrid1.set_TextMatrix(clj, 2, "TOTAL")
        ' Writes the sum for each product column, from the first product column (count2) through
        ' the last (count3), in bold on yellow. A product with no rows shows 0.00.
        Do While count2 <= count3
            frm.MSHFlexGrid1.row = clj
            frm.MSHFlexGrid1.col = count2
            frm.MSHFlexGrid1.cellbackcolor = Color.Yellow
            frm.MSHFlexGrid1.cellFontBold = True
            frm.MSHFlexGrid1.set_TextMatrix(clj, count2, Format(arrayitmqtyinv(count2), "########0.00"))
            count2 = count2 + 1
        Loop

        ' Closes each recordset that is still open. Only myDB13 and myDB20 are opened in this
        ' method.
        If Not IsNothing(myDB23) Then
            If myDB23.State = adStateOpen Then myDB23.Close()
            myDB23 = Nothing
        End If
        If Not IsNothing(myDB4) Then
            If myDB4.State = adStateOpen Then myDB4.Close()
            myDB4 = Nothing
        End If
        If Not IsNothing(myDB3) Then
            If myDB3.State = adStateOpen Then myDB3.Close()
            myDB3 = Nothing
        End If
        If Not IsNothing(myDB2) Then
            If myDB2.State = adStateOpen Then myDB2.Close()
            myDB2 = Nothing
        End If
        If Not IsNothing(myDB1) Then
            If myDB1.State = adStateOpen Then myDB1.Close()
            myDB1 = Nothing
        End If
        If Not IsNothing(myDB13) Then
            If myDB13.State = adStateOpen Then myDB13.Close()
            myDB13 = Nothing
        End If
        If Not IsNothing(mydb) Then
            If mydb.State = adStateOpen Then mydb.Close()
            mydb = Nothing
        End If
        If Not IsNothing(myDB5) Then
            If myDB5.State = adStateOpen Then myDB5.Close()
            myDB5 = Nothing
        End If
        If Not IsNothing(myDB6) Then
            If myDB6.State = adStateOpen Then myDB6.Close()
            myDB6 = Nothing
        End If
        If Not IsNothing(myDB7) Then
            If myDB7.State = adStateOpen Then myDB7.Close()
            myDB7 = Nothing
        End If
        If Not IsNothing(myDB8) Then
            If myDB8.State = adStateOpen Then myDB8.Close()
            myDB8 = Nothing
        End If

        If Not IsNothing(myDB9) Then
            If myDB9.State = adStateOpen Then myDB9.Close()
            myDB9 = Nothing
        End If
        If Not IsNothing(myDB11) Then
            If myDB11.State = adStateOpen Then myDB11.Close()
            myDB11 = Nothing
        End If
        If Not IsNothing(myDB10) Then
            If myDB10.State = adStateOpen Then myDB10.Close()
            myDB10 = Nothing
        End If
        If Not IsNothing(myDB22) Then
            If myDB22.State = adStateOpen Then myDB22.Close()
            myDB22 = Nothing
        End If
        If Not IsNothing(myDB21) Then
            If myDB21.State = adStateOpen Then myDB21.Close()
            myDB21 = Nothing
        End If
        If Not IsNothing(myDB12) Then
            If myDB12.State = adStateOpen Then myDB12.Close()
            myDB12 = Nothing
        End If
        If Not IsNothing(myDB19) Then
            If myDB19.State = adStateOpen Then myDB19.Close()
            myDB19 = Nothing
        End If
        If Not IsNothing(myDB18) Then
            If myDB18.State = adStateOpen Then myDB18.Close()
            myDB18 = Nothing
        End If
        If Not IsNothing(myDB17) Then
            If myDB17.State = adStateOpen Then myDB17.Close()
            myDB17 = Nothing
        End If
        If Not IsNothing(myDB16) Then
            If myDB16.State = adStateOpen Then myDB16.Close()
            myDB16 = Nothing
        End If
        If Not IsNothing(myDB15) Then
            If myDB15.State = adStateOpen Then myDB15.Close()
            myDB15 = Nothing
        End If
        If Not IsNothing(myDB14) Then
            If myDB14.State = adStateOpen Then myDB14.Close()
            myDB14 = Nothing
        End If
        frm = Nothing
        If Not IsNothing(myDB20) Then
            If myDB20.State = adStateOpen Then myDB20.Close()
            myDB20 = Nothing
        End If
        ' Leaves one more empty row below the TOTAL row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' procNo was set when the first report row was read, so it refers to the progress window
        ' opened at that point.
        SK_ModGlobal.pmsCloseProcess(procNo)
        conn.Close()

        myDB20 = Nothing
        mydb = Nothing
        mysubdb = Nothing
        myDB13 = Nothing
        myDB1 = Nothing
        myDB2 = Nothing
        myDB3 = Nothing
        myDB4 = Nothing
        myDB5 = Nothing
        myDB6 = Nothing
        myDB7 = Nothing
        myDB8 = Nothing
        myDB9 = Nothing
        myDB10 = Nothing
        myDB11 = Nothing
        myDB12 = Nothing
        myDB14 = Nothing
        myDB15 = Nothing
        myDB16 = Nothing
        myDB17 = Nothing
        myDB18 = Nothing
        myDB19 = Nothing
        myDB21 = Nothing
        myDB22 = Nothing
        myDB23 = Nothing
        System.GC.Collect()
    End Sub
End Class
