' Builds a multi-discount sales register for a date range and shows it in the grid on the form it
' is given. It reads the header rows chosen by P_RTYPE from sale and/or transferout, then reads
' each document's detail lines. From those lines it rebuilds up to five cascaded discount amounts
' and spreads each line's taxes into one column per account-type-20 party, using that document's
' tax plan rows. One grid row is written per document, then a yellow totals row. The order of the
' parties by pcode fixes both the column order and the slot numbers in adjampt and tempar, so
' headings, per-row cells and totals stay aligned.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text and Show; cdt1 and cdt2
    ''' bound the invoice dates, and P_RTYPE 1 selects sales only, 2 stock transfers only and 3
    ''' both, while any other value only shows a message.
    ''' </summary>
    Public Sub SalesRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal P_InvLike As String = "")
        ' Any failing statement is skipped and execution carries on at the next one, so an empty
        ' recordset or a missing field leaves the affected variable or cell unchanged instead of
        ' stopping the report.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim mycon As New ADODB.Connection
        ' This single connection serves every recordset opened below and is closed only at the end
        ' of a full run.
        mycon.Open(constring)
        Dim s3 As String
        Dim t4, p3, p4 As Double
        Dim q1, q2, q3, q4, q5 As Double
        Dim DIS1FLAG, DIS2FLAG, DIS3FLAG, DIS4FLAG, DIS5FLAG As Double
        Dim disc1, tax1, newqty, mydis, proddisc, totdis As Double
        Dim npr, discflag As Integer
        Dim cd1, cd2, cd3, cd4, cd5 As Integer
        Dim FREIT, CASHDIS As Double
        Dim n4 As Integer
        Dim rat1, ROF As Double
        Dim k, cst, sk_StatusBar As Integer
        Dim NR, NR2, mplann, NT2, NT As String
        Dim ltaxp, utaxp As Integer
        Dim loadst, loc As String
        Dim stload, pa As Integer
        Dim RecPos As Long
        Dim s4, s2, sp2, t2, gt1, VPRODISCOUNT As Double
        Dim VGT1234 As Integer
        Dim orgbasicamt As Double
        Dim I1, j1, V, D, q As Double
        Dim gctotdis, VGT2, VGT3, VGT4, VTNO As Double
        Dim disc1tot, disc2tot, disc3tot, disc4tot, disc5tot As Double
        Dim j, I As Integer
        Dim adjampt(), tempar() As Object
        Dim z As Integer
        ' An invoice-series filter ("INVNO LIKE 'A%' OR ...") narrows every document query.
        Dim sInvLike As String = IIf(P_InvLike = "", "", " and (" & P_InvLike & ")")

        Dim Re As New ADODB.Recordset
        Dim Re2 As New ADODB.Recordset
        Dim Rstaxpar As New ADODB.Recordset
        Dim rar31 As New ADODB.Recordset
        Dim rar As New ADODB.Recordset
        Dim Re5 As New ADODB.Recordset
        Dim rar1 As New ADODB.Recordset
        Dim re4 As New ADODB.Recordset
        Dim tinno1 As String
        Dim ReP As New ADODB.Recordset
        Dim ReC As New ADODB.Recordset
        Dim Rsp As New ADODB.Recordset
        Dim ftr As New ADODB.Recordset

        Re2 = Nothing
        Re2 = New ADODB.Recordset
        Re2.Open("select * from party", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        Re5 = Nothing
        Re5 = New ADODB.Recordset
        Re5.Open("select * from sale", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        rar1 = Nothing
        rar1 = New ADODB.Recordset
        rar1.Open("select * from taxplan", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        rar = Nothing
        rar = New ADODB.Recordset
        rar.Open("select * from company", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        Rsp = Nothing
        Rsp = New ADODB.Recordset
        ' n4, the number of account-type-20 parties, sizes the heading array and both per-party
        ' amount arrays, so it must be read before they are dimensioned.
        Rsp.Open("select count(*) as qq from party where accounttype=20", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        ReP = Nothing
        ReP = New ADODB.Recordset
        ' Each date literal is built by cutting CStr of the date at characters 4–5, 1–2 and 7–10,
        ' which assumes a day/month/year text form and reorders it to month-day-year inside #
        ' delimiters.
        ReP.Open("select count(*) as tt from sale where (invdate between #" & VB.Mid(CStr(cdt1), 4, 2) & "-" & VB.Mid(CStr(cdt1), 1, 2) & "-" & VB.Mid(CStr(cdt1), 7, 4) & "# and #" & VB.Mid(CStr(cdt2), 4, 2) & "-" & VB.Mid(CStr(cdt2), 1, 2) & "-" & VB.Mid(CStr(cdt2), 7, 4) & "#)", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        n4 = Rsp.Fields("qq").Value
        ' colheads is filled from index 1; the widest layout has 9 fixed headings, 5 discount
        ' labels, DISC, n4 party names and 5 trailing headings, which is 20 + n4, the upper bound
        ' used here.
        Dim colheads(n4 + 20) As Object
        Re = Nothing
        Re = New ADODB.Recordset
        Re.Open("select sale.* from sale where (invdate between #" & VB.Mid(CStr(cdt1), 4, 2) & "-" & VB.Mid(CStr(cdt1), 1, 2) & "-" & VB.Mid(CStr(cdt1), 7, 4) & "# and #" & VB.Mid(CStr(cdt2), 4, 2) & "-" & VB.Mid(CStr(cdt2), 1, 2) & "-" & VB.Mid(CStr(cdt2), 7, 4) & "#) order by invdate,invno", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        re4 = Nothing
        re4 = New ADODB.Recordset
        re4.Open("select transferout.* from transferout where (invdate between #" & VB.Mid(CStr(cdt1), 4, 2) & "-" & VB.Mid(CStr(cdt1), 1, 2) & "-" & VB.Mid(CStr(cdt1), 7, 4) & "# and #" & VB.Mid(CStr(cdt2), 4, 2) & "-" & VB.Mid(CStr(cdt2), 1, 2) & "-" & VB.Mid(CStr(cdt2), 7, 4) & "#) order by invdate,invno", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        ltaxp = Re.RecordCount
        utaxp = re4.RecordCount
        Re.MoveFirst()
        NR = Re.Fields("invno").Value
        Re.MoveLast()
        NT = Re.Fields("invno").Value
        re4.MoveFirst()
        NR2 = re4.Fields("invno").Value
        re4.MoveLast()
        NT2 = re4.Fields("invno").Value
        Dim pl(ltaxp)
        Dim pl2(utaxp)
        Rsp = Nothing
        Rsp = New ADODB.Recordset
        ' The pcode order of this recordset decides the left-to-right order of the party columns
        ' and which adjampt/tempar slot each party uses; every later walk over Rsp relies on this
        ' same order.
        Rsp.Open("select party.* from party where accounttype=20 order by pcode", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        Rstaxpar = Nothing
        Rstaxpar = New ADODB.Recordset
        Rstaxpar.Open("select * from parameter", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        rar31.Open("select * from distributionparameter", mycon, ADODB.CursorTypeEnum.adOpenStatic)

        sk_StatusBar = 1
        ' BillSeriesSize is the start position passed to Mid when the sales-only query sorts
        ' invoice numbers numerically.
        sk_StatusBar = Rstaxpar.Fields("BillSeriesSize").Value
        ' Mode 3 unions sales with only those transfers whose postinginaccount is true; both sides
        ' return the same twelve columns so the type field tells each row apart later.
        If P_RTYPE = 3 Then
            ReP = Nothing
            ReP = New ADODB.Recordset
            ReP.Open("select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from sale where (invdate between #" & VB.Mid(CStr(cdt1), 4, 2) & "-" & VB.Mid(CStr(cdt1), 1, 2) & "-" & VB.Mid(CStr(cdt1), 7, 4) & "# and #" & VB.Mid(CStr(cdt2), 4, 2) & "-" & VB.Mid(CStr(cdt2), 1, 2) & "-" & VB.Mid(CStr(cdt2), 7, 4) & "#)" & sInvLike & " union (select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from transferout where (invdate between #" & VB.Mid(CStr(cdt1), 4, 2) & "-" & VB.Mid(CStr(cdt1), 1, 2) & "-" & VB.Mid(CStr(cdt1), 7, 4) & "# and #" & VB.Mid(CStr(cdt2), 4, 2) & "-" & VB.Mid(CStr(cdt2), 1, 2) & "-" & VB.Mid(CStr(cdt2), 7, 4) & "# and postinginaccount=true)" & sInvLike & ") order by invdate,invno", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        ElseIf P_RTYPE = 1 Then
            ReP = Nothing
            ReP = New ADODB.Recordset
            ' Sorting on Val(Mid(invno, BillSeriesSize)) orders numbers by value within a date;
            ' with size 3, "AB9" gives 9 and "AB10" gives 10, so AB9 comes first, unlike a plain
            ' text sort.
            ReP.Open("select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from sale where (invdate between #" & VB.Mid(CStr(cdt1), 4, 2) & "-" & VB.Mid(CStr(cdt1), 1, 2) & "-" & VB.Mid(CStr(cdt1), 7, 4) & "# and #" & VB.Mid(CStr(cdt2), 4, 2) & "-" & VB.Mid(CStr(cdt2), 1, 2) & "-" & VB.Mid(CStr(cdt2), 7, 4) & "#)" & sInvLike & " order by invdate, val(mid(invno," & LTrim(Str(sk_StatusBar)) & "))", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        ElseIf P_RTYPE = 2 Then
            ReP = Nothing
            ReP = New ADODB.Recordset
            ReP.Open("select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from transferout where (invdate between #" & VB.Mid(CStr(cdt1), 4, 2) & "-" & VB.Mid(CStr(cdt1), 1, 2) & "-" & VB.Mid(CStr(cdt1), 7, 4) & "# and #" & VB.Mid(CStr(cdt2), 4, 2) & "-" & VB.Mid(CStr(cdt2), 1, 2) & "-" & VB.Mid(CStr(cdt2), 7, 4) & "#)" & sInvLike & " order by invdate,invno", mycon, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            MsgBox("No Selection !!!!")
        End If
        If ReP.RecordCount > 0 Then
            ReP.MoveFirst()
        End If
        ' Headings are stored from index 1 and copied to grid column index - 1, so heading 1 lands
        ' in column 0.
        pa = 1
        colheads(pa) = "INV NO"
        pa = pa + 1
        colheads(pa) = "INV DATE"
        pa = pa + 1
        colheads(pa) = "PARTY NAME"
        pa = pa + 1
        colheads(pa) = "ADDRESS"
        pa = pa + 1
        colheads(pa) = "CITY"
        pa = pa + 1
        colheads(pa) = Rstaxpar.Fields("localtaxname").Value
        pa = pa + 1
        colheads(pa) = Rstaxpar.Fields("centraltaxname").Value
        pa = pa + 1
        colheads(pa) = "STOCK TRS"
        pa = pa + 1
        colheads(pa) = "SALES"
        pa = pa + 1
        ' With three-discount mode on, the cursor is left on the row whose recordname is
        ' DISTRIBUTION, and that row's five print labels become the discount headings at grid
        ' columns 9 to 13.
        If Rstaxpar.Fields("threediscount").Value = True Then
            rar31.MoveFirst()
            If rar31.RecordCount > 0 Then
                rar31.MoveFirst()
                While rar31.EOF = False
                    If LTrim(RTrim(UCase(rar31.Fields("recordname").Value))) = "DISTRIBUTION" Then
                        discflag = 1
                        Exit While
                    End If
                    rar31.MoveNext()
                End While
            End If
            colheads(pa) = LTrim(RTrim(rar31.Fields("discount1print").Value))
            pa = pa + 1
            colheads(pa) = LTrim(RTrim(rar31.Fields("discount2print").Value))
            pa = pa + 1
            colheads(pa) = LTrim(RTrim(rar31.Fields("discount3print").Value))
            pa = pa + 1
            colheads(pa) = LTrim(RTrim(rar31.Fields("discount4print").Value))
            pa = pa + 1
            colheads(pa) = LTrim(RTrim(rar31.Fields("discount5print").Value))
            pa = pa + 1
        End If
        ' DISC lands at grid column 14 in three-discount mode and at column 9 otherwise; the party
        ' names follow it, one column each.
        colheads(pa) = "DISC"
        If Rsp.RecordCount > 0 Then
            Rsp.MoveFirst()
            While Rsp.EOF = False
                pa = pa + 1
                colheads(pa) = Rsp.Fields("pname").Value
                Rsp.MoveNext()
            End While
        End If
        ' After NARRATION, pa equals the heading count, which is why it is used as the grid's
        ' column count below.
        pa = pa + 1
        colheads(pa) = "CASH DISC"
        pa = pa + 1
        colheads(pa) = "FREIGHT/OTHER ADJ"
        pa = pa + 1
        colheads(pa) = "ROUND OFF"
        pa = pa + 1
        colheads(pa) = "GROSS"
        pa = pa + 1
        colheads(pa) = "NARRATION"
        myform.Show()
        ' adjampt holds the current document's tax per party and is reset for each document;
        ' tempar accumulates the same amounts over the whole report for the totals row; both use
        ' slots 1 to n4.
        ReDim adjampt(n4)
        ReDim tempar(n4)

        myform.MSHFlexGrid1.Rows = 3
        ' With pa columns the grid runs from 0 to pa - 1, so the last column holds NARRATION.
        myform.MSHFlexGrid1.set_Cols(pa)
        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1800)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        ' Alignment 1 is left-centre for the text columns 0 to 6, and 7 is right-centre for the
        ' two amount columns 7 and 8.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        ' Every column from 9 up to the narration column is treated as an amount column, right
        ' aligned and 1500 wide.
        For j = 9 To pa - 1
            myform.MSHFlexGrid1.set_ColWidth(j, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
        Next

        For I = 0 To pa - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, I, colheads(I + 1))
        Next
        ' The narration column is then switched back to a wide, left-aligned text column,
        ' overriding the loop above.
        myform.MSHFlexGrid1.set_ColAlignmentfixed(pa - 1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(pa - 1, 1)
        myform.MSHFlexGrid1.set_ColWidth(pa - 1, 3000)

        ' pa is reused from here on as the grid row being written; row 0 holds the headings.
        pa = 1
        I = 0
        myform.Text = "|| Sales Register Multi Disc [Account Special] || "
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Sales Register (Multi Disc) From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy") & "  AS ON " & VB.Format(Today, "dd/MM/yy")
        gt1 = 0
        s4 = 0
        t4 = 0
        s2 = 0
        sp2 = 0
        t2 = 0
        FREIT = 0
        CASHDIS = 0
        VPRODISCOUNT = 0
        VGT1234 = 0
        tinno1 = ""
        If rar.RecordCount > 0 Then
            rar.MoveFirst()
            ' The company prefix is inserted between the document word and the invoice number, so
            ' prefix "X" and invoice "15" display as "SALE-X15".
            tinno1 = IIf(Not VB.IsDBNull(rar.Fields("prefix").Value), rar.Fields("prefix").Value, "")
        End If
        z = 0
        If ReP.RecordCount > 0 Then
            ReP.MoveFirst()
        End If
        While ReP.EOF = False
            RecPos = ReP.AbsolutePosition
            loadst = "Sale Register (Multi Disc) From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            ' The first record opens the progress display and keeps its handle in stload; on later
            ' records a True result from pmsProcessStatus leaves the method at once, with the rows
            ' built so far and no totals row or user-log entry.
            If VB.Val(RecPos) = 1 Then
                stload = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", loadst)
            Else
                If SK_ModGlobal.pmsProcessStatus(stload, "") Then
                    Exit Sub
                End If
            End If
            loc = "Gathering Information....."

            ' Clears this document's per-party tax slots so amounts from the previous document do
            ' not carry over.
            npr = 1
            If Rsp.RecordCount > 0 Then
                Rsp.MoveFirst()
                While Rsp.EOF = False
                    adjampt(npr) = 0
                    npr = npr + 1
                    Rsp.MoveNext()
                End While
            End If
            ' The type field chooses the row label: SALE uses a fixed word, and TOUT uses the
            ' toutreportword parameter.
            If ReP.Fields("type").Value = "SALE" Then
                myform.MSHFlexGrid1.set_TextMatrix(pa, 0, "SALE-" & LTrim(RTrim(tinno1)) & LTrim(ReP.Fields("invno").Value))
            ElseIf ReP.Fields("type").Value = "TOUT" Then
                myform.MSHFlexGrid1.set_TextMatrix(pa, 0, (Rstaxpar.Fields("toutreportword").Value + "-" + LTrim(RTrim(tinno1)) + LTrim(ReP.Fields("invno").Value)))
            End If
            s3 = ReP.Fields("invno").Value
            myform.MSHFlexGrid1.set_TextMatrix(pa, 1, VB.Format((ReP.Fields("invdate").Value), "dd/MM/yy"))
            j = ReP.Fields("pcode").Value
            Re2 = Nothing
            Re2 = New ADODB.Recordset
            ' The party is looked up per document; when none is found, columns 2 to 6 get blank
            ' text so the row stays aligned.
            Re2.Open("select * from party where party.pcode=" & ReP.Fields("pcode").Value, mycon, ADODB.CursorTypeEnum.adOpenStatic)
            If Re2.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(pa, 2, Re2.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pa, 3, Re2.Fields("address1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pa, 4, Re2.Fields("city").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pa, 5, IIf(Not VB.IsDBNull(Re2.Fields("bstno").Value), Re2.Fields("bstno").Value, ""))
                myform.MSHFlexGrid1.set_TextMatrix(pa, 6, IIf(Not VB.IsDBNull(Re2.Fields("cstno").Value), Re2.Fields("cstno").Value, ""))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(pa, 2, "  ")
                myform.MSHFlexGrid1.set_TextMatrix(pa, 3, "  ")
                myform.MSHFlexGrid1.set_TextMatrix(pa, 4, "  ")
                myform.MSHFlexGrid1.set_TextMatrix(pa, 5, "  ")
                myform.MSHFlexGrid1.set_TextMatrix(pa, 6, "  ")
            End If
            ' A sale's total goes to the SALES column and is added to s4, while a transfer's total
            ' goes to STOCK TRS and is added to t4; the other column shows 0.00.
            If ReP.Fields("type").Value = "SALE" Then
                myform.MSHFlexGrid1.set_TextMatrix(pa, 8, VB.Format((ReP.Fields("total").Value), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(pa, 7, "0.00")
                s4 = s4 + ReP.Fields("total").Value
            Else
                If ReP.Fields("type").Value = "TOUT" Then
                    myform.MSHFlexGrid1.set_TextMatrix(pa, 7, VB.Format((ReP.Fields("total").Value), "########0.00"))
                    t4 = t4 + ReP.Fields("total").Value
                    myform.MSHFlexGrid1.set_TextMatrix(pa, 8, "0.00")
                End If
            End If
            If ReP.Fields("type").Value = "SALE" Then
                ReC = Nothing
                ReC = New ADODB.Recordset
                ' orgamt, orgrate times quantity, is computed in the query so it can replace the
                ' line amount as the tax base when a scheme-wise tax plan applies.
                ReC.Open("select saledetail.*, (saledetail.orgrate*saledetail.quantity) as orgamt from saledetail where invno ='" & Replace(LTrim(RTrim(s3)), "'", "''") & "'", mycon, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf ReP.Fields("type").Value = "TOUT" Then
                ReC = Nothing
                ReC = New ADODB.Recordset
                ReC.Open("select transferoutdetail.*, (transferoutdetail.orgrate*transferoutdetail.quantity) as orgamt from transferoutdetail where invno ='" & Replace(LTrim(RTrim(s3)), "'", "''") & "'", mycon, ADODB.CursorTypeEnum.adOpenStatic)
            End If
            ' The document's stored product-wise discount goes to the DISC column, and j is set to
            ' the column just before the first party column, 14 or 9.
            If Rstaxpar.Fields("threediscount").Value = True Then
                myform.MSHFlexGrid1.set_TextMatrix(pa, 14, VB.Format((ReP.Fields("prodwisediscount").Value), "########0.00"))
                VPRODISCOUNT = VPRODISCOUNT + ReP.Fields("prodwisediscount").Value
                j = 14
            Else
                myform.MSHFlexGrid1.set_TextMatrix(pa, 9, VB.Format((ReP.Fields("prodwisediscount").Value), "########0.00"))
                VPRODISCOUNT = VPRODISCOUNT + ReP.Fields("prodwisediscount").Value
                j = 9
            End If
            ' The five discount totals are reset per document and summed over its detail lines.
            p3 = 0
            p4 = 0
            disc1tot = 0
            disc2tot = 0
            disc3tot = 0
            disc4tot = 0
            disc5tot = 0
            If ReC.RecordCount > 0 Then
                ReC.MoveFirst()
            End If
            While ReC.EOF = False
                cd1 = 0
                cd2 = 0
                cd3 = 0
                cd4 = 0
                cd5 = 0
                q1 = 0
                q2 = 0
                q3 = 0
                q4 = 0
                q5 = 0
                If ReC.Fields("discount1").Value > 0 Then
                    q1 = ReC.Fields("discount1").Value
                End If
                If ReC.Fields("discount2").Value > 0 Then
                    q2 = ReC.Fields("discount2").Value
                End If
                If ReC.Fields("discount3").Value > 0 Then
                    q3 = ReC.Fields("discount3").Value
                End If
                If ReC.Fields("discount4").Value > 0 Then
                    q4 = ReC.Fields("discount4").Value
                End If
                If ReC.Fields("discount5").Value > 0 Then
                    q5 = ReC.Fields("discount5").Value
                End If
                ' I1, j1, V, D and q are cleared for every detail line, so each line's cascade
                ' starts from zero. disc1tot, disc2tot, disc3tot, disc4tot and disc5tot keep summing across the
                ' whole invoice.
                I1 = 0
                j1 = 0
                V = 0
                D = 0
                q = 0
                DIS1FLAG = 0
                DIS2FLAG = 0
                DIS3FLAG = 0
                DIS4FLAG = 0
                DIS5FLAG = 0
                If ReC.Fields("discount1").Value > 0 Then
                    DIS1FLAG = DIS1FLAG + ReC.Fields("amount").Value
                    ' Discount 1 is always on the full line amount; an amount of 1000 at 10
                    ' percent gives 100.00, and Format rounds each step to at most five decimals
                    ' before it is converted back to a number.
                    I1 = VB.Format(ReC.Fields("amount").Value * ReC.Fields("discount1").Value / 100, "########0.00###")
                    disc1tot = disc1tot + I1
                End If
                If ReC.Fields("discount2").Value > 0 Then
                    ' When discountNtotal is 1 the discount applies to what is left after the
                    ' earlier ones; with amount 1000, discount 1 at 10 and discount 2 at 5, the
                    ' cascaded j1 is (1000 - 100) * 5 / 100 = 45, otherwise 50.
                    If Rstaxpar.Fields("discount2total").Value = 1 Then
                        DIS2FLAG = DIS2FLAG + (ReC.Fields("amount").Value - I1)
                        j1 = VB.Format((ReC.Fields("amount").Value - I1) * ReC.Fields("discount2").Value / 100, "########0.00###")
                    Else
                        DIS2FLAG = DIS2FLAG + ReC.Fields("amount").Value
                        j1 = VB.Format(ReC.Fields("amount").Value * ReC.Fields("discount2").Value / 100, "#########0.00###")
                    End If
                    disc2tot = disc2tot + j1
                End If
                If ReC.Fields("discount3").Value > 0 Then
                    If Rstaxpar.Fields("discount3total").Value = 1 Then
                        DIS3FLAG = DIS3FLAG + (ReC.Fields("amount").Value - (I1 + j1))
                        V = VB.Format((ReC.Fields("amount").Value - (I1 + j1)) * ReC.Fields("discount3").Value / 100, "#########0.00###")
                    Else
                        DIS3FLAG = DIS3FLAG + ReC.Fields("amount").Value
                        V = VB.Format(ReC.Fields("amount").Value * ReC.Fields("discount3").Value / 100, "#########0.00###")
                    End If
                    disc3tot = disc3tot + V
                End If
                If ReC.Fields("discount4").Value > 0 Then
                    If Rstaxpar.Fields("discount4total").Value = 1 Then
                        DIS4FLAG = DIS4FLAG + (ReC.Fields("amount").Value - (I1 + j1 + V))
                        D = VB.Format((ReC.Fields("amount").Value - (I1 + j1 + V)) * ReC.Fields("discount4").Value / 100, "#########0.00###")
                    Else
                        DIS4FLAG = DIS4FLAG + ReC.Fields("amount").Value
                        D = VB.Format(ReC.Fields("amount").Value * ReC.Fields("discount4").Value / 100, "#########0.00###")
                    End If
                    disc4tot = disc4tot + D
                End If
                If ReC.Fields("discount5").Value > 0 Then
                    ' Discount 5 cascades on the amount less all four earlier discounts when its
                    ' setting is 1.
                    If Rstaxpar.Fields("discount5total").Value = 1 Then
                        DIS5FLAG = DIS5FLAG + (ReC.Fields("amount").Value - (I1 + j1 + V))
                        q = VB.Format((ReC.Fields("amount").Value - (I1 + j1 + V + D)) * ReC.Fields("discount5").Value / 100, "#########0.00###")
                    Else
                        DIS5FLAG = DIS5FLAG + ReC.Fields("amount").Value
                        q = VB.Format(ReC.Fields("amount").Value * ReC.Fields("discount5").Value / 100, "#########0.00###")
                    End If
                    disc5tot = disc5tot + q
                End If
                ' The tax base starts as the line amount; disc1 is the line's own discount field,
                ' taken off the base only for plan rows whose afterbefore is 1.
                rat1 = ReC.Fields("amount").Value
                disc1 = ReC.Fields("discount").Value
                tax1 = 0
                mplann = ReC.Fields("taxper").Value
                ftr = Nothing
                ftr = New ADODB.Recordset
                ftr.Open("select taxplan.* from taxplan where taxname ='" & Replace(LTrim(RTrim(mplann)), "'", "''") & "' order by orderby", mycon, ADODB.CursorTypeEnum.adOpenStatic)
                ' If orgrate is positive and any plan row for this tax name has schemewisetaxplan
                ' above zero, orgamt becomes the base; this scan moves the cursor, hence the
                ' rewind just below.
                If ReC.Fields("orgrate").Value > 0 Then
                    Dim taxprogfound As Boolean = False
                    While ftr.EOF = False
                        If ftr.Fields("schemewisetaxplan").Value > 0 Then
                            taxprogfound = True
                            Exit While
                        End If
                        ftr.MoveNext()
                    End While
                    If taxprogfound Then
                        rat1 = ReC.Fields("orgamt").Value
                    End If
                End If
                If ftr.RecordCount > 0 Then
                    ftr.MoveFirst()
                End If
                newqty = 0
                ' Plan rows are applied in orderby order, and tax1 gathers the earlier rows' tax
                ' before each row; with base 1000, a 5 percent row with taxsur 1 gives 50, and a
                ' following 10 percent row with taxsur 0 taxes only that 50, giving 5.
                While ftr.EOF = False
                    tax1 = tax1 + newqty
                    If VB.Val(ftr.Fields("percent").Value) > 0 Then
                        If ftr.Fields("taxsur").Value = 1 Then
                            orgbasicamt = rat1 + tax1
                        Else
                            orgbasicamt = tax1
                        End If
                        If ftr.Fields("afterbefore").Value = 1 Then
                            newqty = (orgbasicamt - disc1) * ftr.Fields("percent").Value / 100
                        Else
                            newqty = (orgbasicamt) * ftr.Fields("percent").Value / 100
                        End If
                        Re2 = Nothing
                        Re2 = New ADODB.Recordset
                        ' The plan row's account party is fetched so its name can be matched
                        ' against the ordered party list.
                        Re2.Open("select * from party where party.pcode =" & ftr.Fields("account").Value, mycon, ADODB.CursorTypeEnum.adOpenStatic)
                        cst = 0
                        npr = 1
                        If Rsp.RecordCount > 0 Then
                            Rsp.MoveFirst()
                        End If
                        ' A match on pname puts the tax in that party's slot, both for this
                        ' document and in the report-wide totals; npr counts the position in Rsp
                        ' order.
                        While Rsp.EOF = False
                            If Re2.Fields("pname").Value = Rsp.Fields("pname").Value Then
                                adjampt(npr) = adjampt(npr) + newqty
                                tempar(npr) = tempar(npr) + newqty
                            End If
                            npr = npr + 1
                            Rsp.MoveNext()
                        End While
                    End If
                    ftr.MoveNext()
                End While
                ReC.MoveNext()
            End While
            ' The difference between the stored product-wise discount and the rebuilt five
            ' discounts is added to the last non-zero discount, so stored 145.00 against rebuilt
            ' 144.99 adds 0.01 and the five columns sum to the DISC figure; if all five are zero
            ' nothing is adjusted.
            If Rstaxpar.Fields("threediscount").Value = True Then
                mydis = disc1tot + disc2tot + disc3tot + disc4tot + disc5tot
                proddisc = ReP.Fields("prodwisediscount").Value
                totdis = proddisc - mydis
                If disc5tot > 0 Then
                    disc5tot = disc5tot + VB.Format(totdis, "########0.00")
                ElseIf disc4tot > 0 Then
                    disc4tot = disc4tot + VB.Format(totdis, "########0.00")
                ElseIf disc3tot > 0 Then
                    disc3tot = disc3tot + VB.Format(totdis, "########0.00")
                ElseIf disc2tot > 0 Then
                    disc2tot = disc2tot + VB.Format(totdis, "########0.00")
                ElseIf disc1tot > 0 Then
                    disc1tot = disc1tot + VB.Format(totdis, "########0.00")
                End If
                j = j + 1
                ' The five discount totals are written to fixed columns 9 to 13, and j is set to
                ' 14 at the end so the party columns start after DISC.
                myform.MSHFlexGrid1.set_TextMatrix(pa, 9, VB.Format(disc1tot, "########0.00")) 'dis1
                j = j + 1
                myform.MSHFlexGrid1.set_TextMatrix(pa, 10, VB.Format(disc2tot, "########0.00")) 'dis2
                j = j + 1
                myform.MSHFlexGrid1.set_TextMatrix(pa, 11, VB.Format(disc3tot, "########0.00")) 'dis3
                j = j + 1
                myform.MSHFlexGrid1.set_TextMatrix(pa, 12, VB.Format(disc4tot, "########0.00")) 'dis4
                j = j + 1
                myform.MSHFlexGrid1.set_TextMatrix(pa, 13, VB.Format(disc5tot, "########0.00")) 'dis5
                j = j + 1
                ' These five sums feed the discount cells of the totals row.
                gctotdis = gctotdis + disc1tot
                VGT2 = VGT2 + disc2tot
                VGT3 = VGT3 + disc3tot
                VGT4 = VGT4 + disc4tot
                VTNO = VTNO + disc5tot
                j = 14
            End If
            If Rsp.RecordCount > 0 Then
                Rsp.MoveFirst()
            End If
            ' When there are parties, the inner loop writes all n4 party cells and leaves k at n4
            ' + 1, so the cash discount, freight, round-off, gross and remarks cells follow
            ' straight after the last party column.
            While Rsp.EOF = False
                k = 1
                While k <= n4
                    If adjampt(k) > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, VB.Format(adjampt(k), "########0.00"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, "0.00")
                    End If
                    k = k + 1
                End While
                Rsp.MoveNext()
            End While
            myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, VB.Format((ReP.Fields("cashdiscount").Value), "########0.00"))
            k = k + 1
            CASHDIS = CASHDIS + ReP.Fields("cashdiscount").Value
            myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, VB.Format((ReP.Fields("frieght").Value), "########0.00"))
            k = k + 1
            FREIT = FREIT + ReP.Fields("frieght").Value
            myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, VB.Format((ReP.Fields("roundedoff").Value), "########0.00"))
            k = k + 1
            ROF = ROF + ReP.Fields("roundedoff").Value
            myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, VB.Format((ReP.Fields("gross").Value), "########0.00"))
            k = k + 1
            myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, IIf(Not VB.IsDBNull(ReP.Fields("remarks").Value), ReP.Fields("remarks").Value, ""))
            ' gt1, CASHDIS, FREIT and ROF are report-wide sums shown in the totals row.
            gt1 = gt1 + ReP.Fields("gross").Value
            ReP.MoveNext()

            ' One grid row is added per document after it is written, so the grid always has a
            ' free row for the next one.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            pa = pa + 1
        End While
        If Not IsNothing(ReP) Then
            If ReP.State = 1 Then
                ReP.Close()
            End If
            ReP = Nothing
        End If
        ' One more row is added and pa advanced, so the totals go two rows below the last
        ' document; pa - 2 then equals the document count, for example 3 documents give totals at
        ' row 5 labelled "TOTAL : 3".
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        pa = pa + 1
        myform.MSHFlexGrid1.Row = pa
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pa, 2, "TOTAL : " & LTrim(RTrim(Str(pa - 2))))
        myform.MSHFlexGrid1.Row = pa
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pa, 7, VB.Format(t4, "########0.00"))
        myform.MSHFlexGrid1.Row = pa
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pa, 8, VB.Format(s4, "########0.00"))
        ' In three-discount mode the totals row also carries the five discount sums in columns 9
        ' to 13 and the product-wise total in 14; otherwise only column 9 holds it.
        If Rstaxpar.Fields("threediscount").Value = True Then
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, 9, VB.Format(gctotdis, "########0.00"))
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, 10, VB.Format(VGT2, "########0.00"))
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = 11
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, 11, VB.Format(VGT3, "########0.00"))
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = 12
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, 12, VB.Format(VGT4, "########0.00"))
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, 13, VB.Format(VTNO, "########0.00"))
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = 14
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, 14, VB.Format(VPRODISCOUNT, "########0.00"))
        Else
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, 9, VB.Format(VPRODISCOUNT, "########0.00"))
        End If

        If Rsp.RecordCount > 0 Then
            Rsp.MoveFirst()
        End If
        ' Party totals come from tempar in the same Rsp order, reusing j, which still holds 14 or
        ' 9 from the last document.
        k = 1
        While Rsp.EOF = False
            myform.MSHFlexGrid1.Row = pa
            myform.MSHFlexGrid1.Col = j + k
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(pa, j + k, VB.Format(tempar(k), "########0.00"))
            Rsp.MoveNext()
            k = k + 1
        End While
        If Not IsNothing(Rsp) Then
            If Rsp.State = 1 Then
                Rsp.Close()
            End If
            Rsp = Nothing
        End If
        ' The remaining totals continue from k so they line up with the cash discount, freight,
        ' round-off and gross columns of the data rows.
        myform.MSHFlexGrid1.Row = pa
        myform.MSHFlexGrid1.Col = j + k
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pa, k + j, VB.Format(CASHDIS, "########0.00"))
        k = k + 1
        myform.MSHFlexGrid1.Row = pa
        myform.MSHFlexGrid1.Col = j + k
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pa, k + j, VB.Format(FREIT, "########0.00"))
        k = k + 1
        myform.MSHFlexGrid1.Row = pa
        myform.MSHFlexGrid1.Col = k + j
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pa, k + j, VB.Format(ROF, "########0.00"))
        k = k + 1
        myform.MSHFlexGrid1.Row = pa
        myform.MSHFlexGrid1.Col = k + j
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pa, k + j, VB.Format(gt1, "########0.00"))
        ' Keeping one fixed row pins the heading row while the rows scroll.
        myform.MSHFlexGrid1.FixedRows = 1
        ' The run is logged with the form caption and the first 200 characters of the report
        ' label.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform.Show()
        ' Closes the progress display opened for the first record.
        SK_ModGlobal.pmsCloseProcess(stload)
        mycon.Close()
        rar = Nothing
        Re = Nothing
        Re2 = Nothing
        Rstaxpar = Nothing
        rar31 = Nothing
        Re5 = Nothing
        rar1 = Nothing
        re4 = Nothing
        tinno1 = Nothing
        ReP = Nothing
        ReC = Nothing
        Rsp = Nothing
        ftr = Nothing
        System.GC.Collect()
        myform = Nothing
    End Sub
End Class
