' Builds a per-product sales summary for a date range in the grid of the form passed as Form11.
' The range comes from cdt1/cdt2 or the company year, and Sk_CallDateDialog can cancel the run.
' The user then picks products in SK_FrmCusparty, whose ticked codes and free-quantity checkbox
' are read before it closes. One grouped query feeds the rows; for each product ReturnOpeningStock
' supplies the balance and a second query on rsnew2 adds the month-to-date quantity. Column totals
' build up in the gtot variables and go into a final row after one blank row.
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.Text.RegularExpressions

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Form11 is late-bound, so it must expose MSHFlexGrid1, Label3, Text and Show; cddt1 and cddt2
    ''' seed the range, and a value equal to the default Date counts as no date.
    ''' </summary>
    Sub RG_DailySalesummary_g030119(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing open, picker or main query stops the report with a message and closes the
        ' connection.
        On Error GoTo RptError
        Dim ss, i, k As Object
        Dim cn1 As New ADODB.Connection
        Dim rsnew1 As ADODB.Recordset
        Dim rsnew2 As ADODB.Recordset
        Dim orderby As String
        Dim udt1 As Date
        Dim strfilter As String
        Dim head, hwidth, halign, hstyle As String
        Dim Columnhead(20) As String
        Dim cnt, fg As Integer
        Dim gtot1 As Double
        Dim gtot2 As Double
        Dim gtot3 As Double
        Dim gtot4 As Double
        Dim gtot5 As Double
        Dim gtot6 As Double
        Dim cgt6 As Double
        Dim gtot7 As Double
        Dim strsql As String
        Dim sat As String

        cn1.Open(constring)
        Dim stdt As String
        Dim eddt As String
        rsnew1 = New ADODB.Recordset
        rsnew2 = New ADODB.Recordset

        ' cdt1 and cdt2 are not declared in this method, and everything below reads the range only
        ' from them.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rsreportdate As New ADODB.Recordset
            Dim datestr As String
            datestr = "SELECT yearfrom, yearto,prefix From company"
            rsreportdate.Open(datestr, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' If either end is missing, both ends fall back to yearfrom and yearto of the first
            ' company row, even when the other end was given.
            If (IsDate(cdt1) = False Or cdt1 = #12:00:00 AM#) Or (IsDate(cdt2) = False Or cdt2 = #12:00:00 AM#) Then
                cdt1 = rsreportdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsreportdate.Fields("yearto").Value
                cdt1.AddDays(1)
                udt1 = rsreportdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsreportdate.Close()
            ' A return value of 5 ends the report before any grid work.
            If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Sub
            End If
        Else
            If (IsDate(cdt1) = False Or cdt1 = #12:00:00 AM#) Or (IsDate(cdt2) = False Or cdt2 = #12:00:00 AM#) Then
                If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn1.Close()
                    Exit Sub
                End If
            End If
        End If

        ' The backslash makes each slash literal, so the text stays month/day/year with slashes
        ' whatever the regional date separator, which the #...# date literals in both queries
        ' expect.
        stdt = Format(cdt1, "MM\/dd\/yyyy")
        eddt = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        strsql = "SELECT product.pname, product.groupname, LTrim(RTrim(Str(product.pack1)))+'X'+LTrim(RTrim(Str(product.pack2))) AS pack, party.pname AS company, product.pno1 FROM product LEFT JOIN party ON product.company = party.pcode ORDER BY product.pname"
        head = "PRODUCT NAME,GROUP NAME,PACKING,COMPANY,CODE"
        hwidth = "3000,2000,1200,2500,1000"
        halign = "1,1,1,1,1"


        ' The picker lists every product with a checkbox captioned Show Free Quantity; its grid
        ' and checkboxes are read after this call returns.
        Sk_ModCusparty.Sk_LoadCusparty(strsql, 0, head, hwidth, halign, 1, cn1, 1, "", "Show Free Quantity", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked cbCheckReject abandons the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
            Exit Sub
        End If
        Dim pname As String = ""
        Dim isselected As Integer = 0
        ' Column 1 equal to 1 marks a ticked row, and column 6 values are joined with commas, e.g.
        ' ticked rows holding 101 and 205 give "101,205", which is spliced into the IN list of the
        ' main query.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If pname = "" Then
                    pname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 6)
                Else
                    pname = pname + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 6)
                End If
                isselected = 1
            End If
        Next
        ' With nothing ticked, every row's column 6 value goes into the list, so the report covers
        ' all listed products.
        If isselected = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If pname = "" Then
                    pname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 6)
                Else
                    pname = pname + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 6)
                End If
            Next
        End If


        ' Only the first column of the report and gtot1 change with this flag.
        Dim showfreeqty As Integer = 0
        If SK_FrmCusparty.Check1.Checked Then
            showfreeqty = 1

        End If
        ' The picker is closed only after the selection and the flag have been copied out.
        SK_FrmCusparty.Close()
        ' Eleven headings are stored, so cnt ends at 11 and becomes the grid's column count.
        cnt = 0
        Columnhead(cnt) = "SNO"
        cnt = cnt + 1
        Columnhead(cnt) = "CODE"
        cnt = cnt + 1
        Columnhead(cnt) = "NAME"
        cnt = cnt + 1
        Columnhead(cnt) = "DL.SALE"
        cnt = cnt + 1
        Columnhead(cnt) = "P.PRICE"
        cnt = cnt + 1
        Columnhead(cnt) = "P.VALUE"
        cnt = cnt + 1
        Columnhead(cnt) = "SL.PRICE"
        cnt = cnt + 1
        Columnhead(cnt) = "SL.VALUE"
        cnt = cnt + 1
        Columnhead(cnt) = "MARGIN"
        cnt = cnt + 1
        Columnhead(cnt) = "BAL QTY"
        cnt = cnt + 1
        Columnhead(cnt) = "CU.SALE"  'new column
        cnt = cnt + 1

        Form11.MSHFlexGrid1.Rows = 2
        Form11.MSHFlexGrid1.set_Cols(cnt)
        For k = 0 To cnt - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, k, Columnhead(k))
        Next
        ' Alignment 1 is left-centre for the text columns and 7 is right-centre for the numeric
        ' columns 3 to 10.
        Form11.MSHFlexGrid1.set_ColWidth(0, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        Form11.MSHFlexGrid1.set_ColWidth(1, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        Form11.MSHFlexGrid1.set_ColWidth(2, 3000)
        Form11.MSHFlexGrid1.set_ColAlignment(2, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        Form11.MSHFlexGrid1.set_ColWidth(3, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(3, 7)

        Form11.MSHFlexGrid1.set_ColWidth(4, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(4, 7)


        Form11.MSHFlexGrid1.set_ColWidth(5, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(5, 7)

        Form11.MSHFlexGrid1.set_ColWidth(6, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(6, 7)

        Form11.MSHFlexGrid1.set_ColWidth(7, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(7, 7)

        Form11.MSHFlexGrid1.set_ColWidth(8, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(8, 7)

        Form11.MSHFlexGrid1.set_ColWidth(9, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(9, 7)

        Form11.MSHFlexGrid1.set_ColWidth(10, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(10, 7)

        Form11.Text = "PLU SALE REPORT (DAILY -Z)"
        Form11.Label3.Text = "PLU SALE REPORT (DAILY -Z)" & " " & "FROM" & " " & cdt1 & " " & "TO" & " " & cdt2

        Form11.Show()

        ' Sales in the range are grouped per product: Qty and Free are summed, and purrate and
        ' rate1 take the Last purchase and sale rate of the group; the product filter drops rows
        ' without a matching product.
        Dim querystr As String = "SELECT product.pno1, product.pname, SUM(saledetail.quantity) AS Qty,SUM(saledetail.freequantity) AS Free, last(stock.purchaserate) as purrate, last(saledetail.rate) as rate1 FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN stock ON (saledetail.batchno = stock.batchno) AND (saledetail.pno1 = stock.pno1)) LEFT JOIN product ON saledetail.pno1 = product.pno1 WHERE sale.invdate BETWEEN #" & stdt & "# AND #" & eddt & "# and product.pno1 in (" & pname & ") group by product.pno1, product.pname ORDER BY  product.pname"
        rsnew1.Open(querystr, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        ' Within the rows a failing read is skipped and the next statement runs, so a product
        ' with no purchase rate or free quantity keeps its other cells.
        On Error Resume Next
        Dim s As Double
        s = 1
        ' Row 0 holds headings, so data starts at row 1; s is the four-digit serial shown in
        ' column 0.
        cnt = 1
        While Not rsnew1.EOF

            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 0, Format(s, "0000"))
            s = s + 1
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 1, rsnew1.Fields("pno1").Value)
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 2, rsnew1.Fields("pname").Value)
            If showfreeqty = 1 Then
                ' Free quantity is added only to column 3 and gtot1; the values in columns 5 and 7
                ' always use Qty alone.
                Form11.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(Val(rsnew1.Fields("Qty").Value + rsnew1.Fields("Free").Value), "######0.00"))
                gtot1 = gtot1 + rsnew1.Fields("Qty").Value + rsnew1.Fields("Free").Value
            Else
                Form11.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(rsnew1.Fields("Qty").Value, "######0.00"))
                gtot1 = gtot1 + rsnew1.Fields("Qty").Value
            End If


            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 4, Format(rsnew1.Fields("purrate").Value, "######0.00"))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(rsnew1.Fields("purrate").Value * rsnew1.Fields("Qty").Value, "######0.00"))
            ' Totals add the formatted cell text back through Val, so each total equals the sum of
            ' the two-decimal figures shown.
            gtot2 = gtot2 + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 5))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 6, Format(rsnew1.Fields("rate1").Value, "######0.00"))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 7, Format(rsnew1.Fields("rate1").Value * rsnew1.Fields("Qty").Value, "######0.00"))
            gtot3 = gtot3 + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 7))
            ' Margin is sale value minus purchase value from the rounded cells, e.g. Qty 3,
            ' purrate 10.5 and rate1 12 give 31.50, 36.00 and a margin of 4.50, then reformatted
            ' to two decimals.
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 8, Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 7)) - Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 5)))
            gtot4 = gtot4 + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 8))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 8, Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 8)), "########0.00"))

            Dim openingstock2 As Double
            openingstock2 = 0
            ' The day after cdt2 is passed as the stock date, and the result fills the BAL QTY
            ' column; it uses ADOStrcnn, not cn1.
            openingstock2 = ReturnOpeningStock(rsnew1.Fields("pno1").Value, (cdt2.AddDays(1)), ADOStrcnn, "", "")
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 9, Format(openingstock2, "######0.00"))
            gtot5 = gtot5 + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 9))

            Dim mntstr As String
            ' mntstr is the first day of cdt1's month, e.g. month 3 gives "3/01/" followed by the
            ' year, so CU.SALE counts quantity from that day through eddt, ignoring free quantity.
            mntstr = Month(cdt1) & "/" & "01" & "/" & Year(cdt1)
            querystr = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & rsnew1.Fields("pno1").Value & " and invdate between #" & mntstr & "# and #" & eddt & "#"
            ' rsnew2 is reused for each product, and an ADO recordset must be closed before it can
            ' be opened again.
            If rsnew2.State = 1 Then
                rsnew2.Close()
            End If
            rsnew2.Open(querystr, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 10, Format(rsnew2.Fields("qtysale").Value, "######0.00"))
            gtot6 = gtot6 + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 10))

            cnt = cnt + 1

            ' Each product adds one row, so the grid always keeps one empty row after the last
            ' filled one.
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
            rsnew1.MoveNext()
        End While

        ' With n products the grid has n + 2 rows here; skipping a row leaves row n + 1 blank and
        ' puts the totals on row n + 2, e.g. with no products row 1 is blank and totals sit on row
        ' 2.
        cnt = cnt + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        ' The static cursor makes RecordCount the number of products listed.
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 2, "Total : " & rsnew1.RecordCount)
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(gtot1, "######0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(gtot2, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 7, Format(gtot3, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 8, Format(gtot4, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 9, Format(gtot5, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 10, Format(gtot6, "########0.00"))

        ' Under Resume Next a failure here does not reach RptError, so the state check guards the
        ' close.
        If cn1.State = 1 Then
            cn1.Close()
        End If
        Exit Sub

RptError:
        MsgBox(Err.Description)
        ' The connection may already be closed when the failure came from the open itself.
        If cn1.State = 1 Then
            cn1.Close()
        End If

    End Sub


End Class
