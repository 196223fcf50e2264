' Computes a stock value for a date range from an ADO database. It multiplies quantity by rate and
' sums the result over many document detail tables, counting only rows whose product number
' appears in the product table and whose header date falls in the range. Inflow documents such as
' purchases, credit notes, transfers in, surplus, releases, challans and returns are added to one
' running total. Outflow documents such as holds, sales, samples, transfers out, debit notes,
' breakage, shortage, replacements out and packs are subtracted from a second. A selector argument
' decides whether the opening stock table is read and whether the inflow total, the outflow total
' or their difference is returned, while one connection and one recycled recordset serve every
' query in turn.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns a Double boxed in an Object. cdtt1 and cdtt2 bound the range inclusively, because
    ''' every dated query uses BETWEEN. For Opy 1 the opening stock is added and then inflows minus
    ''' outflows is returned. For 2 only inflows are returned. For 3 the outflow total is returned,
    ''' which is zero or negative. Any other value returns inflows minus outflows without opening
    ''' stock. An empty constring falls back to ADOStrcnn.
    ''' </summary>
    Function ReturnOpeningStockValueTotal(ByVal cdtt1 As Date, ByVal cdtt2 As Date, ByVal Opy As Object, Optional ByVal constring As String = "") As Object
        ' Every runtime error, including a failed connection open or a failed query, is skipped,
        ' and execution carries on with the next statement, so no exception reaches the caller.
        On Error Resume Next
        Dim cnn1 As New ADODB.Connection
        If constring = "" Then constring = ADOStrcnn
        cnn1.Open(constring)
        Dim rs1 As New ADODB.Recordset
        Dim SaleAmount, returnamount, OpeningStockValue As Double
        Dim cdt1, cdt2, hs1 As Date
        cdt2 = cdtt2 : cdt1 = cdtt1
        OpeningStockValue = 0.0# : SaleAmount = 0.0#
        returnamount = 0.0#
        Dim sql As String

        ' The opening stock table is read only when Opy is 1. The other selector values start from
        ' zero inflow.
        If Opy = 1 Then
            sql = "select sum(quantity*purchaserate) as temp from  prodstockopening where pno1 in (select product.pno1 from  product )"
            ' The recordset is closed when open (State 1 is adStateOpen), released and recreated,
            ' so each query runs on a fresh object. The same three steps precede every later
            ' query.
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' Cursor type 3 and lock type 3 are ADO's static cursor and optimistic locking.
            rs1.Open(sql, cnn1, 3, 3)
            ' SUM over no matching rows still returns one row whose value is Null. The empty
            ' branch therefore leaves the total unchanged instead of adding Null.
            If IsDBNull(rs1.Fields("Temp").Value) = True Then
            Else
                ' Format rounds the sum to two decimals and returns a string, which Option Strict
                ' Off converts back to a number for the addition. For example, 1234.567 becomes
                ' "1234.57" and adds 1234.57. Rounding happens once per query total, not per row.
                OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "#########0.00")
            End If
        End If

        ' A reversed range returns before any dated query runs. The result is the opening stock
        ' value for Opy 1 and zero for every other selector.
        If (cdt2) < (cdt1) Then
            If cnn1.State = 1 Then
                cnn1.Close()
                cnn1 = Nothing
            End If
            ReturnOpeningStockValueTotal = OpeningStockValue
            Exit Function
        End If
        'purchase
        sql = "select sum(qtybilled*purchaserate) as temp from  purchasedetail where sno in (select purchase.sno from  purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        ' The date literals in the query above are cut by position from the Date's default string
        ' form. Characters 4-5, 1-2 and 7-10 are joined with dashes inside # delimiters. A
        ' dd/MM/yyyy string such as 05/03/2024 yields #03-05-2024#, which Jet SQL reads month
        ' first as 5 March. Other regional formats would yield different literals. Every later
        ' query builds its range the same way.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'credit note
        sql = "select sum(quantity*rate1) as temp from  creditdetail where (creditno in (select credit.creditno from  credit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true) and (status='F' and pno1 in (select product.pno1 from  product )))"
        ' In the credit note query above, postinginaccount filters the credit headers, while
        ' status 'F' filters the detail rows themselves.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "#########0.00")
        End If

        'transferin
        sql = "select sum(qtybilled*purchaserate) as temp from  transferindetail where sno in (select transferin.sno from  transferin where ((sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))"
        ' Transfers in count only when their header has postinginreport set. Samples and transfers
        ' out below use the same header flag.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'surplus
        sql = "select sum(quantity*rate) as temp from  surplusdetail where invno in (select surplus.invno from  surplus where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "##########0.00")
        End If
        'replace in
        sql = "select sum(quantity*rate1) as temp from  replaceindetail where (creditno in (select replacein.creditno from  replacein where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product)))"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'issue release
        sql = "select sum(quantity*rate) as temp from  releasedetail where invno in (select release.invno from  release where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product)"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "##########0.00")
        End If
        'issue delivery challan
        sql = "select sum((qtybilled-convqty)*purchaserate) as temp from  challandetail where sno in (select challan.sno from  challan where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product)"
        ' Challan lines add only the part not yet converted, qtybilled minus convqty. For example,
        ' 10 billed with 4 converted at purchase rate 50 adds 6 × 50 = 300.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "##########0.00")
        End If

        'sales return
        sql = "select sum(quantity*rate1) as temp from  salesreturndetail where (creditno in (select sale.invno from  sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))"
        ' Sales return lines are linked through creditno to sale invoice numbers and dated by the
        ' sale's invdate. Only detail rows with status 'F' are counted.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "#########0.00")
        End If

        'transferoutreturn
        sql = "select sum(quantity*rate1) as temp from  toutreturndetail where (creditno in (select transferout.invno from  transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))"
        ' Transfer-out return lines are linked to transfer-out invoice numbers and their invdate,
        ' again keeping only status 'F' rows.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            OpeningStockValue = OpeningStockValue + Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'hold
        sql = "select sum(quantity*rate) as temp from  holddetail where invno in (select hold.invno from  hold where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        ' From here every query subtracts from SaleAmount, so it moves from zero toward negative.
        ' The inflow total is not touched again.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'sale
        sql = "select sum(quantity*rate) as temp from  saledetail where invno in (select sale.invno from  sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'sample
        sql = "select sum(quantity*rate) as temp from  sampledetail where invno in (select sample.invno from  sample where ((invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "##########0.00")
        End If
        'transferout
        sql = "select sum(quantity*rate) as temp from  transferoutdetail where invno in (select transferout.invno from  transferout where ((invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "##########0.00")
        End If
        'debit note
        sql = "select sum(quantity*rate1) as temp from  debitdetail where (creditno in (select debit.creditno from  debit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))"
        ' The debit note query filters on detail status 'F' and the date of the debit header.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'breakage
        sql = "select sum(quantity*rate) as temp from  breakagedetail where invno in (select breakage.invno from  breakage where ((invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)) and pno1 in (select product.pno1 from  product))"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "##########0.00")
        End If
        'shortage
        sql = "select sum(quantity*rate) as temp from  shortagedetail where invno in (select shortage.invno from  shortage where ((invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)) and pno1 in (select product.pno1 from  product ))"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'replaceout
        sql = "select sum(quantity*rate) as temp from  replaceoutdetail where invno in (select replaceout.invno from  replaceout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product)"
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        'pack
        sql = "select sum((quantity-convqty)*rate) as temp from  packdetail where invno in (select pack.invno from  pack where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )"
        ' Pack lines subtract only the unconverted quantity, quantity minus convqty, mirroring the
        ' challan calculation on the inflow side.
        If rs1.State = 1 Then rs1.Close()
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cnn1, 3, 3)
        If IsDBNull(rs1.Fields("Temp").Value) = True Then
        Else
            SaleAmount = SaleAmount - Format(rs1.Fields("Temp").Value, "#########0.00")
        End If
        ' Selector 2 leaves before the combined formula and returns inflows alone. Every exit path
        ' first closes the connection if it is open.
        If Opy = 2 Then
            If cnn1.State = 1 Then
                cnn1.Close()
                cnn1 = Nothing
            End If
            ReturnOpeningStockValueTotal = OpeningStockValue
            Exit Function
        End If
        ' Selector 3 returns the negative outflow total. For example, sales of 400 plus breakage
        ' of 100 give -500.
        If Opy = 3 Then
            If cnn1.State = 1 Then
                cnn1.Close()
                cnn1 = Nothing
            End If
            ReturnOpeningStockValueTotal = SaleAmount
            Exit Function
        End If

        ' SaleAmount * -1 turns the negative outflow total positive, so the line subtracts
        ' outflows from inflows. For example, inflows of 1200 with SaleAmount -500 give 1200 - 500
        ' = 700. With Opy 1, the opening stock is already part of the first term.
        OpeningStockValue = OpeningStockValue + returnamount - SaleAmount * -1

        ' The connection is closed only when its State is 1 (open). After a failed open the close
        ' is skipped.
        If cnn1.State = 1 Then
            cnn1.Close()
            cnn1 = Nothing
        End If
        ' Each query total was rounded to two decimals before being combined, so this result is a
        ' sum of rounded query totals.
        ReturnOpeningStockValueTotal = OpeningStockValue


    End Function
End Class
