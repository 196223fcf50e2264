Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills the grid with one row per product sold between p_Dt1 and p_Dt2, then a yellow totals
    ''' row. p_Dt1 and p_Dt2 are placed straight into # date literals, so they must already be
    ''' month-first strings. cdt1 and cdt2 feed only the caption, the closing-stock date and the
    ''' month-to-date start. pno1 is pasted unquoted into the IN list, so it must be a
    ''' comma-separated list of numeric codes such as "12,15,40".
    ''' </summary>
    Public Sub RG_DailySaleview(ByVal Form11 As Object, ByVal constring As String _
                                , ByVal p_Dt1 As String _
                                , ByVal p_Dt2 As String _
                                , ByVal cdt1 As Date _
                                , ByVal cdt2 As Date _
                                , ByVal pno1 As Object _
                                , ByVal frqty As Object _
                                , ByVal LoginOperator As String _
                                , Optional ByVal RptMenuPath As String = "" _
                                , Optional ByVal RptLegend As String = "" _
                                , Optional ByVal letterformat As Integer = 0)


        ' Errors do not stop this routine. Each failing line is skipped and the next one runs, so
        ' a product with no purchase rate or free quantity still keeps its other cells.
        On Error Resume Next
        Dim Str As Object, J As clsPmsErrorLog
        J = New clsPmsErrorLog
        Dim CN11 As New ADODB.Connection
        CN11.Open(constring)
        Dim J1 As Double, PPrate As Double, Pqty As Double, TSL As Double, Totmargin As Double, intProgress As Double, intProgress1 As Double _
        , cnt As Integer, S11 As String, S1 As String, S111 As String, recpos As Long, clstock As Double, S2 As String, Pubscr As Integer, Pubpher As Integer _
        , cdt As Date
        Dim RSS1 As New ADODB.Recordset
        Dim RSS2 As New ADODB.Recordset
        Dim MyArray(20) As String
        cnt = 0
        MyArray(cnt) = "SNO"
        cnt = cnt + 1
        MyArray(cnt) = "CODE"
        cnt = cnt + 1
        MyArray(cnt) = "NAME"
        cnt = cnt + 1
        MyArray(cnt) = "DL SALE"
        cnt = cnt + 1
        MyArray(cnt) = "P PRICE"
        cnt = cnt + 1
        MyArray(cnt) = "P VALUE"
        cnt = cnt + 1
        MyArray(cnt) = "SL PRICE"
        cnt = cnt + 1
        MyArray(cnt) = "SL VALUE"
        cnt = cnt + 1
        MyArray(cnt) = "MARGIN"
        cnt = cnt + 1
        MyArray(cnt) = "BAL QTY"
        cnt = cnt + 1
        MyArray(cnt) = "CU SALE"
        cnt = cnt + 1
        ' Header plus one data row. Each product adds a row, so one spare row always trails the
        ' data.
        Form11.MSHFlexGrid1.Rows = 2
        Form11.MSHFlexGrid1.set_Cols(cnt)
        ' The frozen header row stays visible while the data rows scroll.
        Form11.MSHFlexGrid1.fixedRows = 1 '1 fixed row to be frozen
        For Str = 0 To cnt - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, Str, MyArray(Str))
        Next
        Form11.MSHFlexGrid1.set_ColWidth(0, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        Form11.MSHFlexGrid1.set_ColWidth(1, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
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
        Form11.MSHFlexGrid1.set_ColWidth(9, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(9, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        Form11.MSHFlexGrid1.set_ColWidth(10, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(10, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)

        ' Only the caption label is made bold. The rest of its font is kept.
        Form11.Label3.Font = New Font(Form11.Label3.Font.name.ToString(), Form11.Label3.Font.size, FontStyle.Bold)
        Form11.Text = "|| Daily Sale Summary Accounts Register ||"
        Form11.Label3.Text = "Daily Sale Summary (DAILY - Z)" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Form11.Show()
        ' last() takes one purchase rate and one sale rate per product group, so a product sold at
        ' several rates shows only one of them.
        S11 = "SELECT product.pno1, product.pname, SUM(saledetail.quantity) AS Qty,SUM(saledetail.freequantity) AS Free, last(stock.purchaserate) as purrate, last(saledetail.rate) as rate1 FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN stock ON (saledetail.batchno = stock.batchno) AND (saledetail.pno1 = stock.pno1)) LEFT JOIN product ON saledetail.pno1 = product.pno1 WHERE sale.invdate BETWEEN #" & p_Dt1 & "# AND #" & p_Dt2 & "# and product.pno1 in (" & pno1 & ") group by product.pno1, product.pname ORDER BY  product.pname"

        RSS1 = Nothing
        RSS1 = New ADODB.Recordset
        RSS1.Open(S11, CN11, ADODB.CursorTypeEnum.adOpenStatic)
        J1 = 1
        cnt = 1
        Dim setproccessID As Integer
        While Not RSS1.EOF
            ' AbsolutePosition is 1 on the first product, which opens the progress window. Later
            ' products poll it, and when pmsProcessStatus returns true the routine closes its
            ' objects and leaves, keeping the rows written so far.
            Pubscr = RSS1.AbsolutePosition
            recpos = Pubscr
            Dim S3 As String
            S3 = "Daily Sale Summary [DAILY-Z]" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(recpos) = 1 Then
                setproccessID = pmsSetProcess("Please Wait !!! Preparing Report.....", S3)
            Else
                If pmsProcessStatus(setproccessID, "") Then
                    pmsCloseProcess(setproccessID)
                    RSS1.Close()
                    If RSS2.State = ADODB.ObjectStateEnum.adStateOpen Then RSS2.Close()
                    CN11.Close()
                    Exit Sub
                End If
            End If
            S2 = "Gathering Information....."

            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 0, Format(J1, "0000"))
            J1 = J1 + 1
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 1, RSS1.Fields("pno1").Value)
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 2, RSS1.Fields("pname").Value)
            ' With frqty equal to 1, free units count in DL SALE and its total only. The value
            ' columns multiply Qty alone, so free units carry no value.
            If frqty = 1 Then
                Form11.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(Val(RSS1.Fields("Qty").Value + RSS1.Fields("Free").Value), "######0.00"))
                Pqty = Pqty + RSS1.Fields("Qty").Value + RSS1.Fields("Free").Value
            Else
                Form11.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(RSS1.Fields("Qty").Value, "######0.00"))
                Pqty = Pqty + RSS1.Fields("Qty").Value

            End If
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 4, Format(RSS1.Fields("purrate").Value, "######0.00"))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(RSS1.Fields("purrate").Value * RSS1.Fields("Qty").Value, "######0.00"))
            ' Totals add the formatted cell text, so each total equals the sum of the two-decimal
            ' figures shown.
            PPrate = PPrate + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 5))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 6, Format(RSS1.Fields("rate1").Value, "######0.00"))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 7, Format(RSS1.Fields("rate1").Value * RSS1.Fields("Qty").Value, "######0.00"))
            TSL = TSL + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 7))
            ' Margin is sale value minus purchase value, read back from the cells. For example, 10
            ' units at 8.00 and 10.50 give 80.00, 105.00 and a margin of 25.00. The raw difference
            ' is added to the total before the cell is reformatted.
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 8, Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 7)) - Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 5)))
            Totmargin = Totmargin + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 8))
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 8, Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 8)), "########0.00"))
            clstock = 0
            ' Opening stock on the day after cdt2, i.e. the stock left at the close of cdt2.
            clstock = ReturnOpeningStock(RSS1.Fields("pno1").Value, cdt2.AddDays(1), constring, "", "")

            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 9, Format(clstock, "######0.00"))
            intProgress1 = intProgress1 + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 9))
            ' Month-to-date starts at the first of cdt1's month and is written month-first, so 17
            ' January 2019 gives "1/01/2019". A range spanning months counts from the start month.
            S1 = Month(cdt1) & "/01/" & Year(cdt1)
            ' This sum uses quantity alone, so the CU SALE column never includes free units,
            ' whatever frqty is.
            S11 = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & RSS1.Fields("pno1").Value & " and invdate between #" & S1 & "# and #" & p_Dt2 & "#"
            RSS2 = Nothing
            RSS2 = New ADODB.Recordset
            RSS2.Open(S11, CN11, ADODB.CursorTypeEnum.adOpenStatic)
            Form11.MSHFlexGrid1.set_TextMatrix(cnt, 10, Format(RSS2.Fields("qtysale").Value, "######0.00"))
            intProgress = intProgress + Val(Form11.MSHFlexGrid1.get_TextMatrix(cnt, 10))
            cnt = cnt + 1
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
            RSS1.MoveNext()
        End While
        ' The extra increment leaves a blank row. With n products, data fill rows 1 to n, row n+1
        ' stays empty and the totals go in row n+2.
        cnt = cnt + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        ' CellBackColor colours only the current cell, so row and col are set before each total is
        ' coloured.
        Form11.MSHFlexGrid1.row = cnt
        Form11.MSHFlexGrid1.col = 2
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' RecordCount is available here because RSS1 uses a static cursor. It gives the number of
        ' products listed.
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 2, "TOTAL : " & RSS1.RecordCount)
        Form11.MSHFlexGrid1.row = cnt
        Form11.MSHFlexGrid1.col = 3
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(Pqty, "######0.00"))
        Form11.MSHFlexGrid1.row = cnt
        Form11.MSHFlexGrid1.col = 5
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(PPrate, "########0.00"))
        Form11.MSHFlexGrid1.row = cnt
        Form11.MSHFlexGrid1.col = 7
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 7, Format(TSL, "########0.00"))
        Form11.MSHFlexGrid1.row = cnt
        Form11.MSHFlexGrid1.col = 8
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 8, Format(Totmargin, "########0.00"))
        Form11.MSHFlexGrid1.row = cnt
        Form11.MSHFlexGrid1.col = 9
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 9, Format(intProgress1, "########0.00"))
        Form11.MSHFlexGrid1.row = cnt
        Form11.MSHFlexGrid1.col = 10
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(cnt, 10, Format(intProgress, "########0.00"))

        ' The recordsets are closed only if they are still open, since the loop may have left RSS2
        ' in either state.
        If Not IsNothing(RSS1) Then
            If (RSS1.State = ADODB.ObjectStateEnum.adStateOpen) Then
                RSS1.Close()
            End If
            RSS1 = Nothing
        End If

        If Not IsNothing(RSS2) Then
            If (RSS2.State = ADODB.ObjectStateEnum.adStateOpen) Then
                RSS2.Close()
            End If
            RSS2 = Nothing
        End If
        ' One more empty row is added below the totals row.
        cnt = cnt + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        ' Closes the progress window opened on the first product.
        pmsCloseProcess(setproccessID)
        ' The user log records the window title and at most the first 200 characters of the
        ' caption for this operator.
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        CN11.Close()
        RSS1 = Nothing
        RSS2 = Nothing
        ' Forces a collection so the released ADO objects are cleaned up before control returns.
        GC.Collect()
    End Sub

End Class
