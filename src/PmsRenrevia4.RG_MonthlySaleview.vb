Imports System.Data.SqlClient
Imports ADODB
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Windows.Forms
Imports System.Windows.Forms.Form
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills Form11's grid with one row per product code in pno1 and then adds a yellow totals row.
    ''' Each row holds the code, name, purchase rate, sale rate, closing stock, its purchase value
    ''' and two sale quantities. pno1 is spliced into an IN list, so it must be a comma-separated
    ''' list of codes. p_Dt1 and p_Dt2 go inside # date literals, while cdt1 and cdt2 are used for
    ''' the titles and the stock date.
    ''' </summary>
    Public Sub RG_MonthlySaleview(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pno1 As Object, ByVal shwall As Integer, ByVal LoginOperator As String)


        ' Failing statements are skipped silently. Err is cleared and tested only around the main
        ' query's Open.
        On Error Resume Next

        Dim j As Long

        Dim sn As New clsPmsErrorLog

        Dim mcn As New ADODB.Connection
        mcn.Open(constring)

        Dim StrSql As String

        Dim i As Integer, pr As Integer, MTitle As String
        Dim tmpTitle, msg As String
        Dim jj As Integer, Ret As Integer

        Dim qty As Double, value As Double, somafter As Double, ssale As Double, sretd As Double, somq As Double, somv As Double, csale As Double, cretd As Double, bsale As Double, bq As Double, bv As Double, csq As Double, csv As Double, ccq As Double, ccv As Double, pmq As Double, pmv As Double, iq As Double, iv As Double, dqty As Double, sq As Double

        Dim rsSale As New ADODB.Recordset
        Dim rsSchaleBatch As New ADODB.Recordset

        ' Only nine of the 21 slots are filled, and after the last heading i is 9, which becomes
        ' the column count.
        Dim Title(20) As String

        Dim sno As Object
        i = 0
        Title(i) = "SNO"
        i = i + 1
        Title(i) = "CODE"
        i = i + 1
        Title(i) = "NAME"
        i = i + 1
        Title(i) = "P PRICE"
        i = i + 1
        Title(i) = "S PRICE"
        i = i + 1
        Title(i) = "BAL QTY"
        i = i + 1
        Title(i) = "VALUE"
        i = i + 1
        Title(i) = "DL SALE"
        i = i + 1
        Title(i) = "CU SALE"
        i = i + 1
        ' Two rows give the header plus one empty data row. Each record then adds a row, so there
        ' is always a spare row ready for the next write.
        Form11.MSHFlexGrid1.Rows = 2

        Form11.MSHFlexGrid1.set_Cols(i)
        Form11.MSHFlexGrid1.FixedRows = 1

        For sno = 0 To i - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, sno, Title(sno))
        Next

        ' The text columns 0 to 2 use alignment 1, and the numeric columns 3 to 8 use alignment 7.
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
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)

        Form11.MSHFlexGrid1.set_ColWidth(4, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(4, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)

        Form11.MSHFlexGrid1.set_ColWidth(5, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(5, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)

        Form11.MSHFlexGrid1.set_ColWidth(6, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(6, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)

        Form11.MSHFlexGrid1.set_ColWidth(7, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(7, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)

        Form11.MSHFlexGrid1.set_ColWidth(8, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(8, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        Form11.Label3.Font = New System.Drawing.Font((Form11.Label3.Font.name.ToString), Form11.Label3.Font.size, System.Drawing.FontStyle.Bold)

        Form11.Text = "|| Monthy Summary Accounts Register ||"

        Form11.Label3.text = "STOCK BAL REPORT(Z) FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Form11.Show()


        ' With shwall = 1, every selected product is listed even without sales. Its rates are the
        ' LAST purchase and sale rate from Stock, and the LEFT JOIN leaves them null when the
        ' product has no stock rows.
        If shwall = 1 Then

            StrSql = "SELECT product.pno1, product.pname, " & _
                " purrate, " & _
                " rate1 FROM product LEFT JOIN" & _
                " (select pno1, last(stock.purchaserate) as purrate, last(STOCK.salerate) as rate1 " & _
                " FROM   Stock group by pno1 order by pno1) as pp" & _
                " on product.pno1=pp.pno1" & _
                " WHERE product.pno1 in (" & pno1 & ")  order by product.pname"

        Else

            ' Otherwise the inner query sums quantity and free quantity per product and sale.csno
            ' within the range, and the outer query adds those sums into one row per product.
            ' Because the WHERE filters on sale and product columns, only products with sales in
            ' the range appear. The purchase rate is matched by product and batch.
            StrSql = "SELECT pno1, pname, SUM(Qty1) as Qty,SUM(Free1) as Free,last(purrate2) as purrate, last(rate11) as rate1 from(SELECT product.pno1, product.pname,sale.csno, SUM(saledetail.quantity) AS Qty1,SUM(saledetail.freequantity) AS Free1, last(purrate1) as purrate2, last(saledetail.rate) as rate11 " & _
               " from  (((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" & _
               " LEFT JOIN product ON saledetail.pno1 = product.pno1) " & _
               " left join (select pno1,batchno, last(stock.purchaserate) as purrate1 FROM   Stock group by pno1,batchno) as pp " & _
               " on (saledetail.batchno = pp.batchno) AND (saledetail.pno1 = pp.pno1)) where " & _
               " product.pno1 in (" & pno1 & ")  " & _
               " and  sale.invdate BETWEEN #" & (p_Dt1) & "# AND #" & (p_Dt2) & _
               "# group by product.pno1, product.pname,sale.csno ORDER BY  product.pname) group by pno1, pname ORDER BY pname "

        End If

        rsSale = Nothing
        rsSale = New ADODB.Recordset
        ' Err is cleared so that only a failure of this Open is caught. On failure the message is
        ' shown, the connection is closed and the grid keeps only its headers.
        Err.Clear()
        rsSale.Open(StrSql, mcn, CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            mcn.Close()
            Exit Sub
        End If

        ' jj is the serial shown with four digits, so 7 becomes "0007". i is the grid row and
        ' starts just below the header.
        jj = 1
        i = 1

        Do While Not rsSale.EOF

            ' The first record opens the progress dialog and keeps its handle in Ret. Each later
            ' record polls it, and a True result closes the recordsets and connection and leaves
            ' the rows already filled.
            pr = rsSale.AbsolutePosition
            j = pr

            tmpTitle = "Monthly Sale Summary Report [DAILY-Z] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(j) = 1 Then
                Ret = pmsSetProcess("Please Wait !!! Preparing Report.....", tmpTitle)
            Else

                If pmsProcessStatus(Ret, "") Then

                    rsSale.Close()
                    If rsSchaleBatch.State = ObjectStateEnum.adStateOpen Then rsSchaleBatch.Close()
                    mcn.Close()
                    pmsCloseProcess(Ret)
                    Exit Sub

                End If
            End If
            msg = "Gathering Information....."

            Form11.MSHFlexGrid1.set_TextMatrix(i, 0, Format(jj, "0000"))
            jj = jj + 1

            Form11.MSHFlexGrid1.set_TextMatrix(i, 1, rsSale.Fields("pno1").Value)

            Form11.MSHFlexGrid1.set_TextMatrix(i, 2, rsSale.Fields("pname").Value)

            Form11.MSHFlexGrid1.set_TextMatrix(i, 3, Format(rsSale.Fields("purrate").Value, "######0.00"))

            Form11.MSHFlexGrid1.set_TextMatrix(i, 4, Format(rsSale.Fields("rate1").Value, "######0.00"))

            qty = 0
            ' Closing stock is read as the opening stock of the day after cdt2. For example, cdt2
            ' = 31/01 asks for the stock on 01/02.
            qty = ReturnOpeningStock(rsSale.Fields("pno1").Value, cdt2.AddDays(1), constring, "", "")
            Form11.MSHFlexGrid1.set_TextMatrix(i, 5, Format(qty, "######0.00"))

            ' Totals add the formatted grid text back, so they sum the two-decimal values as
            ' displayed.
            somq = somq + Val(Form11.MSHFlexGrid1.get_TextMatrix(i, 5))

            ' Value is purchase rate times closing quantity, so rate 12.50 and qty 40 give 500.00.
            Form11.MSHFlexGrid1.set_TextMatrix(i, 6, Format((Val(rsSale.Fields("purrate").Value) * qty), "######0.00"))

            somv = somv + Val(Form11.MSHFlexGrid1.get_TextMatrix(i, 6))

            ' DL SALE: with shwall = 1 a per-product sum of sold quantity in the range is queried,
            ' and a null sum shows 0.00. Otherwise the Qty already summed by the main query is
            ' used.
            If shwall = 1 Then
                StrSql = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & rsSale.Fields("pno1").Value & " and invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#"

                If rsSchaleBatch.State = ObjectStateEnum.adStateOpen Then rsSchaleBatch.Close()
                rsSchaleBatch = Nothing
                rsSchaleBatch = New ADODB.Recordset
                rsSchaleBatch.Open(StrSql, mcn, CursorTypeEnum.adOpenStatic)

                Form11.MSHFlexGrid1.set_TextMatrix(i, 7, IIf(IsDBNull(rsSchaleBatch.Fields("qtysale").Value), "0.00", Format(Val(rsSchaleBatch.Fields("qtysale").Value), "######0.00")))

            Else
                Form11.MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(rsSale.Fields("Qty").Value), "######0.00"))
            End If

            dqty = dqty + Val(Form11.MSHFlexGrid1.get_TextMatrix(i, 7))

            ' CU SALE always runs the same per-product query, so with shwall = 1 columns 7 and 8
            ' come from identical SQL. Free quantity is not included.
            StrSql = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & rsSale.Fields("pno1").Value & " and invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#"

            If rsSchaleBatch.State = ObjectStateEnum.adStateOpen Then rsSchaleBatch.Close()
            rsSchaleBatch = Nothing
            rsSchaleBatch = New ADODB.Recordset
            rsSchaleBatch.Open(StrSql, mcn, CursorTypeEnum.adOpenStatic)

            Form11.MSHFlexGrid1.set_TextMatrix(i, 8, IIf(IsDBNull(rsSchaleBatch.Fields("qtysale").Value), "0.00", Format(Val(rsSchaleBatch.Fields("qtysale").Value), "######0.00")))

            sq = sq + Val(Form11.MSHFlexGrid1.get_TextMatrix(i, 8))

            i = i + 1

            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

            rsSale.MoveNext()

        Loop

        ' After the loop, i points at the spare blank row, so moving one further leaves a blank
        ' line before the totals. With 3 records, row 4 is blank and the totals go on row 5.
        i = i + 1

        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

        ' row and col select the cell that cellbackcolor paints, so they are set again before each
        ' colour.
        Form11.MSHFlexGrid1.row = i

        Form11.MSHFlexGrid1.col = 2

        Form11.MSHFlexGrid1.cellbackcolor = Yellow

        ' With the static cursor, RecordCount gives the number of products listed.
        Form11.MSHFlexGrid1.set_TextMatrix(i, 2, "TOTAL : " & rsSale.RecordCount)

        Form11.MSHFlexGrid1.row = i
        Form11.MSHFlexGrid1.col = 5
        Form11.MSHFlexGrid1.cellbackcolor = Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(i, 5, Format((somq), "########0.00"))

        Form11.MSHFlexGrid1.row = i
        Form11.MSHFlexGrid1.col = 6
        Form11.MSHFlexGrid1.cellbackcolor = Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(i, 6, Format((somv), "########0.00"))

        Form11.MSHFlexGrid1.row = i
        Form11.MSHFlexGrid1.col = 7
        Form11.MSHFlexGrid1.cellbackcolor = Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(i, 7, Format((dqty), "########0.00"))

        Form11.MSHFlexGrid1.row = i
        Form11.MSHFlexGrid1.col = 8
        Form11.MSHFlexGrid1.cellbackcolor = Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(i, 8, Format((sq), "########0.00"))
        i = i + 1

        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

        If Not IsNothing(rsSale) Then
            If rsSale.State = ObjectStateEnum.adStateOpen Then rsSale.Close()
            rsSale = Nothing
        End If

        If Not IsNothing(rsSchaleBatch) Then
            If rsSchaleBatch.State = ObjectStateEnum.adStateOpen Then rsSchaleBatch.Close()
            rsSchaleBatch = Nothing
        End If


        ' The progress dialog is closed here. The log receives the caption and at most the first
        ' 200 characters of the heading.
        pmsCloseProcess(Ret)

        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)

        mcn.Close()
        rsSchaleBatch = Nothing
        rsSale = Nothing
        GC.Collect()


    End Sub

End Class
