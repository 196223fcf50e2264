' Builds a stock movement grid with one row per date and per-product column blocks. Every chosen
' movement kind is read from the company's first day to p_Dt2. Movements before cdt1 fold into
' each product's opening balance; later ones are kept per kind, product and day. The grid is then
' filled date by date, carrying each product's closing balance into the next date's opening. The
' progress window started on the first date is checked on later dates, and the report stops when
' the user presses Stop.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills the grid with one row per date that has a counted movement, and column blocks of one
    ''' column per product: opening balance, purchase, sale, then transfer out, transfer in, credit
    ''' note and debit note when chosen (chk* = 1), and closing balance. Column 0 holds the date.
    ''' Quantities are billed units, and free units too when calctype is 1. The opening balance is
    ''' the opening stock plus the counted movements from the company's first day to the day
    ''' before, so each row opens with the closing of the row above.
    ''' </summary>
    Public Sub RG_StockDetailProductDateWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal chktransferout As Integer, ByVal chktransferin As Integer, ByVal chkcredit As Integer, ByVal chkdebit As Integer, ByVal calctype As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        Dim o As New clsPmsErrorLog
        Dim lconn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim n, i, k, b, r, np As Integer
        Dim p As Integer, q As Double, bal As Double, d As Date, yf As String, ky As String
        lconn.Open(constring)

        ' One entry per movement kind: heading, sign on the balance, chosen or not, and its query
        ' of quantity per product and date between the two ? dates.
        Dim kName() As String = {"PURCHASE", "SALE", "TRANSFEROUT", "TRANSFERIN", "CREDIT NOTE", "DEBIT NOTE"}
        ' The signs add purchases, transfers in and credit notes, and subtract sales, transfers
        ' out and debit notes.
        Dim kSign() As Integer = {1, -1, -1, 1, 1, -1}
        Dim kUse() As Integer = {1, 1, chktransferout, chktransferin, chkcredit, chkdebit}
        Dim kSql() As String = {
            "select purchasedetail.pno1, sdate as tdate, sum(qtybilled" & IIf(calctype = 1, "+qtyfree", "") & ") as qty from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where sdate between ? and ? group by purchasedetail.pno1, sdate",
            "select saledetail.pno1, invdate as tdate, sum(quantity" & IIf(calctype = 1, "+freequantity", "") & ") as qty from sale left join saledetail on sale.invno=saledetail.invno where invdate between ? and ? group by saledetail.pno1, invdate",
            "select transferoutdetail.pno1, invdate as tdate, sum(quantity" & IIf(calctype = 1, "+freequantity", "") & ") as qty from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where postinginreport=true and invdate between ? and ? group by transferoutdetail.pno1, invdate",
            "select transferindetail.pno1, sdate as tdate, sum(qtybilled" & IIf(calctype = 1, "+qtyfree", "") & ") as qty from transferin left join transferindetail on transferin.sno=transferindetail.sno where postinginreport=true and sdate between ? and ? group by transferindetail.pno1, sdate",
            "select creditdetail.pno1, creditdate as tdate, sum(quantity" & IIf(calctype = 1, "+quantityfree", "") & ") as qty from credit left join creditdetail on credit.creditno=creditdetail.creditno where postinginaccount=true AND status='F' and creditdate between ? and ? group by creditdetail.pno1, creditdate",
            "select debitdetail.pno1, creditdate as tdate, sum(quantity" & IIf(calctype = 1, "+quantityfree", "") & ") as qty from debit left join debitdetail on debit.creditno=debitdetail.creditno where status='F' and creditdate between ? and ? group by debitdetail.pno1, creditdate"}

        ' The company's first day becomes the start of every movement query, so movements before
        ' cdt1 can build the opening balance.
        rs = New ADODB.Recordset
        rs.Open("SELECT yearfrom From company", lconn, ADODB.CursorTypeEnum.adOpenStatic)
        yf = Format(CDate(rs.Fields("yearfrom").Value), "MM/dd/yyyy")
        rs.Close()

        ' opn: running balance per product; mv: quantity per kind|product|date in the range.
        Dim opn As New Dictionary(Of Integer, Double)
        Dim mv As New Dictionary(Of String, Double)
        Dim dts As New SortedSet(Of Date)
        ' Only products with a movement on or after cdt1 get columns; a product with opening stock
        ' but no such movement is left out.
        Dim moved As New Dictionary(Of Integer, Boolean)
        rs = New ADODB.Recordset
        ' Opening stock is counted like the movements, with free units added only when calctype is
        ' 1.
        rs.Open("select pno1, sum(quantity" & IIf(calctype = 1, "+quantityfree", "") & ") as qty from prodstockopening group by pno1", lconn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rs.EOF
            opn(rs.Fields("pno1").Value) = Val(rs.Fields("qty").Value & "")
            rs.MoveNext()
        Loop
        rs.Close()
        For k = 0 To 5
            If kUse(k) = 1 Then
                rs = New ADODB.Recordset
                ' The range passed is yf to p_Dt2, not cdt1 to cdt2.
                RG_OpenDateWiseRs(rs, lconn, kSql(k), yf, p_Dt2)
                Do While Not rs.EOF
                    ' Rows with no product number come from the left join finding no detail row,
                    ' and they are skipped.
                    If Not IsDBNull(rs.Fields("pno1").Value) Then
                        p = rs.Fields("pno1").Value
                        ' The time part is dropped so that all movements of one day share one key
                        ' and one grid row.
                        d = CDate(rs.Fields("tdate").Value).Date
                        q = Val(rs.Fields("qty").Value & "")
                        ' A movement before cdt1 is signed into the running balance. For example,
                        ' opening stock 10, then a purchase of 5 and a sale of 3 before cdt1,
                        ' gives an opening balance of 12.
                        If d < cdt1.Date Then
                            If Not opn.ContainsKey(p) Then opn(p) = 0
                            opn(p) = opn(p) + kSign(k) * q
                        Else
                            dts.Add(d)
                            moved(p) = True
                            ' The key uses the yyyyMMdd form, and the grid loop must build it the
                            ' same way to find the quantity.
                            ky = k & "|" & p & "|" & Format(d, "yyyyMMdd")
                            If Not mv.ContainsKey(ky) Then mv(ky) = 0
                            ' Quantities are stored unsigned; the sign is applied only when the
                            ' closing balance is worked out.
                            mv(ky) = mv(ky) + q
                        End If
                    End If
                    rs.MoveNext()
                Loop
                rs.Close()
            End If
        Next k

        ' Products that moved in the range, in name order.
        Dim prs As New List(Of Integer)
        Dim pnm As New List(Of String)
        rs = New ADODB.Recordset
        rs.Open("select pno1, pname from product order by pname", lconn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rs.EOF
            If moved.ContainsKey(rs.Fields("pno1").Value) Then
                prs.Add(rs.Fields("pno1").Value)
                pnm.Add(rs.Fields("pname").Value & "")
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        np = prs.Count
        ' With no product moved in the range, the form is never shown and the grid stays as it
        ' was.
        If np = 0 Then
            lconn.Close()
            Exit Sub
        End If

        ' The blocks follow kName order and keep only the chosen kinds, so the block index used in
        ' the fill loop has to skip unchosen kinds in the same way.
        Dim hd As New List(Of String)
        hd.Add("OP BALANCE")
        For k = 0 To 5
            If kUse(k) = 1 Then hd.Add(kName(k))
        Next k
        hd.Add("CL BALANCE")

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| Stock Report Product Wise Date Wise ||"
        myform.Label3.Text = "Stock Report Product Wise Date Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Product i of block b sits in column 1 + b*np + i.
        myform.MSHFlexGrid1.set_Cols(hd.Count * np + 1)
        ' Rows start at 2 so row 1 exists for the first date; each later row is added after the
        ' row above is filled.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(0, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.WordWrap = True
        For b = 0 To hd.Count - 1
            For i = 0 To np - 1
                myform.MSHFlexGrid1.set_TextMatrix(0, 1 + b * np + i, pnm(i) & Chr(13) & hd(b))
                myform.MSHFlexGrid1.set_ColWidth(1 + b * np + i, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(1 + b * np + i, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(1 + b * np + i, 7)
                ' Only the OP BALANCE and CL BALANCE headings are yellow.
                If b = 0 Or b = hd.Count - 1 Then
                    myform.MSHFlexGrid1.Col = 1 + b * np + i
                    myform.MSHFlexGrid1.Row = 0
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                End If
            Next i
        Next b
        myform.MSHFlexGrid1.set_RowHeight(0, 800)
        myform.Show()

        r = 1
        For Each d In dts
            ' The progress window opens on the first date, and its handle n is checked on every
            ' later date.
            If r = 1 Then
                n = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
            ElseIf SK_ModGlobal.pmsProcessStatus(n, "") Then
                Exit Sub
            End If
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, Format(d, "dd/MM/yy"))
            For i = 0 To np - 1
                p = prs(i)
                bal = 0
                ' A product with no opening stock and no movement before cdt1 opens at 0.
                If opn.ContainsKey(p) Then bal = opn(p)
                myform.MSHFlexGrid1.set_TextMatrix(r, 1 + i, bal)
                ' b counts only chosen kinds. For example, with np = 3 and only purchase and sale
                ' chosen, the sale of product 1 goes to column 1 + 2*3 + 1 = 8, and the closing
                ' balance goes to block 3, column 11.
                b = 1
                For k = 0 To 5
                    If kUse(k) = 1 Then
                        q = 0
                        ky = k & "|" & p & "|" & Format(d, "yyyyMMdd")
                        If mv.ContainsKey(ky) Then q = mv(ky)
                        myform.MSHFlexGrid1.set_TextMatrix(r, 1 + b * np + i, q)
                        bal = bal + kSign(k) * q
                        b = b + 1
                    End If
                Next k
                ' After the kind loop, b equals hd.Count - 1, the CL BALANCE block.
                myform.MSHFlexGrid1.set_TextMatrix(r, 1 + b * np + i, bal)
                ' Storing the closing balance makes it the opening balance of this product on the
                ' next date, e.g. 12 + 5 - 3 = 14 opens the next row.
                opn(p) = bal
            Next i
            r = r + 1
            ' One row per date; after the last date one empty row remains.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        Next d

        ' The log entry keeps the report title and at most the first 200 characters of the
        ' heading.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(n)
        lconn.Close()
    End Sub
End Class
