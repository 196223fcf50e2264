' Builds a stock statement in the form's grid, with one row per product showing opening stock,
' incoming returns and breakage, outgoing debits and closing stock for the dates cdt1 to cdt2,
' then a highlighted grand-total row. Opening figures come from per-product queries over
' everything dated before cdt1. Period figures come from thirteen grouped queries opened once,
' each sorted by product name then number like the product list. Each is read in step with that
' list, so its cursor moves only when its current row belongs to the product being written.
' Per-row running values feed per-column totals for the last row, after which the report is
' logged, the form shown and the connection closed.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late bound and must expose MSHFlexGrid1, Label3, Text and Show. cdt1 and cdt2
    ''' bound the period, and both ends are included by the period queries. constring is the ADO
    ''' connection string, and LoginOperator is passed on to the user log at the end.
    ''' </summary>
    Public Sub StockReconciliationAllBreakage(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, ByVal RptMenuPath As Object, ByVal RptLegend As Object, Optional ByVal letterformat As Int32 = 0)
        ' A connection or report query that cannot open is raised to the caller, so no empty grid
        ' is shown and logged; a failing step while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        Dim returnvalue As Long
        Dim rowwise As Integer
        Dim classobject As PmsRenreviaNet.clsPmsErrorLog = New PmsRenreviaNet.clsPmsErrorLog
        Dim cn = New ADODB.Connection
        cn.Open(constring)
        Dim rs = New ADODB.Recordset
        Dim query As Object
        Dim ppno As Integer
        Dim s1 As Double
        Dim s2 As Double
        Dim s3 As Double
        Dim ts1 As Object = 0
        Dim ts3 As Object = 0
        Dim ts5 As Object = 0
        Dim ts6 As Object = 0
        Dim ts7 As Object = 0
        Dim t1 As Object = 0
        Dim t3 As Object = 0
        Dim ts8 As Object = 0
        Dim ts9 As Object = 0
        Dim rs1 = New ADODB.Recordset
        Dim rs2 = New ADODB.Recordset
        Dim rs3 = New ADODB.Recordset
        Dim rs4 = New ADODB.Recordset
        Dim rs5 = New ADODB.Recordset
        Dim rs6 = New ADODB.Recordset
        Dim rs7 = New ADODB.Recordset
        Dim rs8 = New ADODB.Recordset
        Dim rs9 = New ADODB.Recordset
        Dim rs10 = New ADODB.Recordset
        Dim rs11 = New ADODB.Recordset
        Dim rs12 = New ADODB.Recordset
        Dim rs13 = New ADODB.Recordset
        Dim rs14 = New ADODB.Recordset
        Dim rs15 = New ADODB.Recordset
        Dim rs16 = New ADODB.Recordset
        Dim rs17 = New ADODB.Recordset
        Dim rs18 = New ADODB.Recordset
        Dim rs19 = New ADODB.Recordset
        Dim rs20 = New ADODB.Recordset

        ' Headings are stored from index 1, so index 0 stays empty and the header loop below
        ' shifts each heading one column left.
        Dim columns(50) As String

        Dim ts10 As Object
        Dim ts11 As Object
        Dim ts12 As Object
        Dim ts13 As Object
        Dim ts14 As Object
        Dim ts15 As Object
        Dim ts16 As Object
        Dim ts17 As Object
        Dim ts18 As Object
        Dim ts19 As Object
        Dim ts20 As Object
        Dim opqty As Object
        Dim opamt As Object
        Dim clamt As Object
        Dim part1 As Object
        Dim part2 As Object
        Dim amt1 As Object
        Dim amt2 As Object
        Dim i As Object

        query = "select count(*) as ppno from product"
        rs.Open(query, cn, 3, -1)
        ppno = rs.Fields("PPno").Value
        rs.Close()
        query = "select product.* from product order by pname,pno1"
        rs.Open(query, cn, 3, -1)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        rs.Close()

        ' After the last heading, counter is 19, and that value becomes the column count.
        Dim counter As Integer = 1
        columns(counter) = "NO."
        counter = counter + 1
        columns(counter) = "NAME"
        counter = counter + 1
        columns(counter) = "PACKING"
        counter = counter + 1
        columns(counter) = "OP. QTY"
        counter = counter + 1
        columns(counter) = "OP. AMT"
        counter = counter + 1
        columns(counter) = "CR.QTY(BR)"
        counter = counter + 1
        columns(counter) = "CR.QTY(EX)"
        counter = counter + 1
        columns(counter) = "CREDIT AMT"
        counter = counter + 1
        columns(counter) = "G.EX/BR QTY"
        counter = counter + 1
        columns(counter) = "G.EX/BR AMT"
        counter = counter + 1
        columns(counter) = "TOTAL QTY"
        counter = counter + 1
        columns(counter) = "TOTAL AMT"
        counter = counter + 1
        columns(counter) = "DEB.QTY(BR)"
        counter = counter + 1
        columns(counter) = "DEB.QTY(EX)"
        counter = counter + 1
        columns(counter) = "DEBIT AMT."
        counter = counter + 1
        columns(counter) = "TOTAL QTY"
        counter = counter + 1
        columns(counter) = "TOTAL AMT"
        counter = counter + 1
        columns(counter) = "CLOSING QTY"
        counter = counter + 1
        columns(counter) = "CLOSING AMT"
        myform.MSHFlexGrid1.Rows = 4
        ' Nineteen columns give grid indices 0 to 18, which is the range every later
        ' set_TextMatrix call writes to.
        myform.MSHFlexGrid1.set_Cols(counter)
        ' The product number and name columns stay fixed while the numeric columns scroll.
        myform.MSHFlexGrid1.FixedCols = 2
        ' Heading number n goes into grid column n-1, so "NO." lands in column 0 and "CLOSING AMT"
        ' in column 18.
        For rowwise = 1 To counter Step 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowwise - 1, columns(rowwise))
        Next
        counter = 0
        ' Column 0 gets width 900 and the name column 3000; each call below then sets one more
        ' column to 1500, through column 18.
        myform.MSHFlexGrid1.set_ColWidth(counter, 900)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 3000)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColWidth(counter, 1500)

        counter = 0
        ' Number, name and packing (columns 0 to 2) share one alignment value, and columns 3 to 17
        ' get the other value used below.
        myform.MSHFlexGrid1.set_ColAlignment(counter, 1)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 1)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 1)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)
        counter = counter + 1
        myform.MSHFlexGrid1.set_ColAlignment(counter, 7)

        ' Gives the header cells of columns 4 to 18 the same alignment value as their data cells.
        For i = 4 To 18 Step 1
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        Next

        ' The product list is ordered by pname then pno1, exactly as every period query is
        ' ordered; the step-by-step reading of those queries inside the loop depends on this
        ' shared order.
        query = "select product.* from product order by pname,pno1"
        rs.Open(query, cn, 3, -1)

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        ' Rebuilds the label font from its own name and size so that only the bold style changes.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Sales Return & Stock Statement Report"

        ' Inside label text a single "&" marks a keyboard mnemonic, so "&&" is needed to display
        ' one ampersand; the form title above needs no doubling.
        myform.Label3.Text = "Sales Return && Stock Statement Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

        ' Row 0 holds the headings, so product rows start at 1.
        rowwise = 1

        Dim total As Long
        Dim Progval As String
        Dim progpos As Long
        Dim progdesc As Object
        Dim sqlCreditB As Object
        Dim sqlCreditE As Object
        Dim sqlReplaceB As Object
        Dim sqlReplaceE As Object
        Dim sqlSalesReturnB As Object
        Dim sqlReturns As Object
        Dim sqlPackReturnE As Object
        Dim sqlTransferB As Object
        Dim sqlTransferE As Object
        Dim sqlDebitB As Object
        Dim sqlDebitE As Object
        Dim sqlBreakage As Object

        ' Each period query returns at most one row per product: quantity including free quantity
        ' as m4ss1 and amount as m4ss2. Rows are kept only when the header's date lies between
        ' cdt1 and cdt2 inclusive and the detail status matches ('B' here). The date literal is
        ' built from characters 4-5, 1-2 and 7-10 of CStr(date), which gives month-day-year only
        ' when CStr writes the date as dd/MM/yyyy.
        sqlCreditB = "select product.pname as Pname,creditdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from creditdetail inner join product on creditdetail.pno1= product.pno1 " & _
        " where creditno in (select credit.creditno from credit where creditdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & _
        Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (creditdetail.status = 'B') group by creditdetail.pno1,pname  order by pname,creditdetail.pno1 "

        rs1.Open(sqlCreditB, cn, 3, -1)
        ' Same shape as the credit query above, but for status 'E'; its rows feed the second
        ' quantity column.
        sqlCreditE = "select product.pname as Pname,creditdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from creditdetail inner join product on creditdetail.pno1= product.pno1 where creditno in (select credit.creditno from credit where creditdate between #" & _
            Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (creditdetail.status = 'E') group by creditdetail.pno1,pname order by pname,creditdetail.pno1"
        rs4.Open(sqlCreditE, cn, 3, -1)
        ' Detail rows are tied to replacein headers by creditno and filtered on the header's
        ' creditdate.
        sqlReplaceB = "select product.pname as Pname,replaceindetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from replaceindetail inner join product on replaceindetail.pno1=product.pno1 where creditno in (select replacein.creditno from replacein where creditdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & _
          Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (replaceindetail.status = 'B') group by replaceindetail.pno1,pname order by pname,replaceindetail.pno1"
        rs5.Open(sqlReplaceB, cn, 3, -1)

        sqlReplaceE = "select product.pname as Pname,replaceindetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from replaceindetail inner join product on replaceindetail.pno1=product.pno1 where creditno in (select replacein.creditno from replacein where creditdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & _
          Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (replaceindetail.status = 'E') group by replaceindetail.pno1,pname order by pname,replaceindetail.pno1"
        rs6.Open(sqlReplaceE, cn, 3, -1)

        ' Sales-return details are matched by creditno against sale.invno, and the date filter is
        ' applied to the sale's invdate.
        sqlSalesReturnB = "select product.pname as Pname,salesreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1 where creditno in (select sale.invno from sale where invdate between #" & _
        Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (salesreturndetail.status = 'B') group by salesreturndetail.pno1,pname order by pname,salesreturndetail.pno1"
        rs7.Open(sqlSalesReturnB, cn, 3, -1)

        sqlReturns = "select product.pname as Pname,salesreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1 where creditno in (select sale.invno from sale where invdate between #" & _
       Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (salesreturndetail.status = 'E') group by salesreturndetail.pno1,pname order by pname,salesreturndetail.pno1"
        ' Opening rs8 here uses the current text of sqlReturns, so the reassignment below does not
        ' change rs8.
        rs8.Open(sqlReturns, cn, 3, -1)

        ' Pack returns also require convert=false on the pack header, both here and in the
        ' opening-stock query for packs.
        sqlReturns = "select product.pname as Pname,packreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from packreturndetail inner join product on packreturndetail.pno1 = product.pno1 " & _
        "where creditno in (select pack.invno from pack where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and convert=false) and (packreturndetail.status = 'B') group by packreturndetail.pno1,pname order by pname,packreturndetail.pno1"
        rs9.Open(sqlReturns, cn, 3, -1)

        sqlPackReturnE = "select product.pname as Pname,packreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from packreturndetail inner join product on packreturndetail.pno1= product.pno1 " & _
        "where creditno in (select pack.invno from pack where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and convert=false) and (packreturndetail.status = 'E') group by packreturndetail.pno1,pname order by pname,packreturndetail.pno1"
        rs10.Open(sqlPackReturnE, cn, 3, -1)

        ' Transfer-out returns follow the same pattern and are filtered on transferout.invdate.
        sqlTransferB = "select product.pname as Pname,toutreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from toutreturndetail inner join product on toutreturndetail.pno1 = product.pno1 where creditno in (select transferout.invno from transferout where invdate between #" & _
        Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (toutreturndetail.status = 'B') group by toutreturndetail.pno1,pname order by pname,toutreturndetail.pno1"
        rs11.Open(sqlTransferB, cn, 3, -1)

        sqlTransferE = "select product.pname as Pname,toutreturndetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from toutreturndetail inner join product on toutreturndetail.pno1= product.pno1 where creditno in (select transferout.invno from transferout where invdate between #" & _
        Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (toutreturndetail.status = 'E') group by toutreturndetail.pno1,pname order by pname,toutreturndetail.pno1"
        rs12.Open(sqlTransferE, cn, 3, -1)

        ' Debit rows form the outgoing side: their quantities are subtracted from closing stock
        ' and their amounts from closing value.
        sqlDebitB = "select product.pname as Pname,debitdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from debitdetail inner join product on debitdetail.pno1 = product.pno1 where creditno in (select debit.creditno from debit where creditdate between #" & _
        Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & _
        Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (debitdetail.status='B') group by debitdetail.pno1,pname order by pname,debitdetail.pno1"
        rs2.Open(sqlDebitB, cn, 3, -1)
        sqlDebitE = "select product.pname as Pname,debitdetail.pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from debitdetail inner join product on debitdetail.pno1 = product.pno1 where creditno in (select debit.creditno from debit where creditdate between #" & _
        Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & _
        Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) and (debitdetail.status='E') group by debitdetail.pno1,pname order by pname,debitdetail.pno1"
        rs13.Open(sqlDebitE, cn, 3, -1)
        ' This query has no status filter. Quantity adds freequantity, but the amount is
        ' quantity*rate only, so free pieces count in stock and not in value. For example,
        ' quantity 5, freequantity 1 and rate 20 give m4ss1 6 and m4ss2 100.
        sqlBreakage = "select product.pname as Pname, breakagedetail.pno1, sum(quantity+freequantity) as m4ss1,sum(quantity*rate) as m4ss2 from breakagedetail inner join product on breakagedetail.pno1 = product.pno1  where invno in (select breakage.invno from breakage where invdate between #" & _
        Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & _
        Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "#) group by breakagedetail.pno1,pname order by pname,breakagedetail.pno1"

        rs3.Open(sqlBreakage, cn, 3, -1)
        On Error Resume Next

        ' MoveFirst is called only when rows exist. An empty recordset stays at EOF, so every
        ' check inside the loop skips it, and its product cells get "0".
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
        End If
        If rs4.RecordCount > 0 Then
            rs4.MoveFirst()
        End If
        If rs5.RecordCount > 0 Then
            rs5.MoveFirst()
        End If
        If rs6.RecordCount > 0 Then
            rs6.MoveFirst()
        End If
        If rs7.RecordCount > 0 Then
            rs7.MoveFirst()
        End If
        If rs8.RecordCount > 0 Then
            rs8.MoveFirst()
        End If
        If rs9.RecordCount > 0 Then
            rs9.MoveFirst()
        End If
        If rs10.RecordCount > 0 Then
            rs10.MoveFirst()
        End If
        If rs11.RecordCount > 0 Then
            rs11.MoveFirst()
        End If
        If rs12.RecordCount > 0 Then
            rs12.MoveFirst()
        End If
        If rs2.RecordCount > 0 Then
            rs2.MoveFirst()
        End If
        If rs13.RecordCount > 0 Then
            rs13.MoveFirst()
        End If
        If rs3.RecordCount > 0 Then
            rs3.MoveFirst()
        End If
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        clamt = 0
        total = rs.RecordCount

        ' Each pass writes one product row, reads the matching rows of the period recordsets and
        ' adds that row's figures to the grand totals.
        Do While rs.EOF = False

            If letterformat = 0 Then
                progpos = rs.AbsolutePosition
                progdesc = "Sales Return & Stock Statement Report" & cdt1 & " To " & cdt2

                If Val(progpos) = 1 Then

                End If
                Progval = "Gathering Information....."
            End If
            ' The per-row values are reset for each product. s1 is closing quantity, s2 incoming
            ' quantity, s3 debit quantity, t1 incoming amount, t3 debit amount, and clamt closing
            ' amount.
            s1 = 0
            s2 = 0
            s3 = 0
            t1 = 0
            t3 = 0
            clamt = 0
            opamt = 0
            opqty = 0

            ' The product number is kept as a number to compare against each period recordset's
            ' pno1 and to place in the opening queries.
            returnvalue = rs.Fields("pno1").Value
            ' Str puts a leading space before positive numbers, so the number cell keeps that
            ' space.
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 0, Str(rs.Fields("pno1").Value))
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 1, rs.Fields("pname").Value)
            ' Trimming removes the space Str adds, so a product with pack1 10 and pack2 15 shows
            ' "10 X 15".
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 2, LTrim(RTrim(Str(rs.Fields("pack1").Value))) & " X " & LTrim(RTrim(Str(rs.Fields("pack2").Value))))
            ' Errors are raised again while the seven opening queries are built and opened, so a
            ' failing opening query reaches the caller and is not skipped.
            On Error GoTo 0
            ' Each opening query sums one product's rows dated strictly before cdt1, with status
            ' 'B' or 'E'. As an aggregate with no grouping, it returns exactly one row, with NULL
            ' sums when nothing matches.
            query = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from creditdetail where creditno in (select credit.creditno from credit where creditdate < #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(returnvalue))
            ' These recordsets are reused for every product, so the one left open by the previous
            ' product is closed before it is opened again.
            If rs14.State = 1 Then rs14.Close()
            rs14.Open(query, cn, 3, -1)
            query = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate < #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(returnvalue))
            If rs15.State = 1 Then rs15.Close()
            rs15.Open(query, cn, 3, -1)
            query = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from salesreturndetail where creditno in (select sale.invno from sale where invdate < #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(returnvalue))
            If rs16.State = 1 Then rs16.Close()
            rs16.Open(query, cn, 3, -1)
            query = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from packreturndetail where creditno in (select pack.invno from pack where (invdate < #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "#) and convert=false) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(returnvalue))
            If rs17.State = 1 Then rs17.Close()
            rs17.Open(query, cn, 3, -1)
            query = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from toutreturndetail where creditno in (select transferout.invno from transferout where invdate < #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(returnvalue))
            If rs18.State = 1 Then rs18.Close()
            rs18.Open(query, cn, 3, -1)
            ' The debit opening sums are named m13ss1 and m13ss2, and the breakage ones m15ss1 and
            ' m15ss3; the reads below must use these names and not m4ss*.
            query = "select sum(quantity+quantityfree) as m13ss1,sum(amount) as m13ss2 from debitdetail where creditno in (select debit.creditno from debit where creditdate < #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(returnvalue))
            If rs19.State = 1 Then rs19.Close()
            rs19.Open(query, cn, 3, -1)
            query = "select sum(quantity+freequantity) as m15ss1,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate < #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "#) and pno1 = " & LTrim(Str(returnvalue))
            If rs20.State = 1 Then rs20.Close()
            rs20.Open(query, cn, 3, -1)
            On Error Resume Next

            ' NULL sums are skipped, so a product with no earlier rows gets opening quantity 0.
            ' For example, earlier credits of 6 and breakage of 2 with debits of 3 give an opening
            ' quantity of 5.
            If IsDBNull(rs14.Fields("m4ss1").Value) = False Then
                opqty = opqty + rs14.Fields("m4ss1").Value
            End If
            If IsDBNull(rs15.Fields("m4ss1").Value) = False Then
                opqty = opqty + rs15.Fields("m4ss1").Value
            End If
            If IsDBNull(rs16.Fields("m4ss1").Value) = False Then
                opqty = opqty + rs16.Fields("m4ss1").Value
            End If
            If IsDBNull(rs17.Fields("m4ss1").Value) = False Then
                opqty = opqty + rs17.Fields("m4ss1").Value
            End If
            If IsDBNull(rs18.Fields("m4ss1").Value) = False Then
                opqty = opqty + rs18.Fields("m4ss1").Value
            End If
            If IsDBNull(rs20.Fields("m15ss1").Value) = False Then
                opqty = opqty + rs20.Fields("m15ss1").Value
            End If
            ' Earlier debits are the only source that lowers opening stock; every other source
            ' adds to it.
            If IsDBNull(rs19.Fields("m13ss1").Value) = False Then
                opqty = opqty - rs19.Fields("m13ss1").Value
            End If
            If IsDBNull(rs14.Fields("m4ss2").Value) = False Then
                opamt = opamt + rs14.Fields("m4ss2").Value
            End If
            If IsDBNull(rs15.Fields("m4ss2").Value) = False Then
                opamt = opamt + rs15.Fields("m4ss2").Value
            End If
            If IsDBNull(rs16.Fields("m4ss2").Value) = False Then
                opamt = opamt + rs16.Fields("m4ss2").Value
            End If
            If IsDBNull(rs19.Fields("m13ss2").Value) = False Then
                opamt = opamt - rs19.Fields("m13ss2").Value
            End If
            If IsDBNull(rs17.Fields("m4ss2").Value) = False Then
                opamt = opamt + rs17.Fields("m4ss2").Value
            End If
            If IsDBNull(rs18.Fields("m4ss2").Value) = False Then
                opamt = opamt + rs18.Fields("m4ss2").Value
            End If
            If IsDBNull(rs20.Fields("m15ss3").Value) = False Then
                opamt = opamt + rs20.Fields("m15ss3").Value
            End If

            ' Closing quantity starts from the opening quantity, and ts9 accumulates column 3 of
            ' the total row.
            s1 = s1 + opqty
            ts9 = ts9 + opqty
            ' Whole quantities are written as they are and fractional ones with one decimal, so 12
            ' shows "12" and 12.5 shows "12.5". The same rule is used for every quantity cell
            ' below.
            If opqty <> Int(opqty) Then
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 3, Format(opqty, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 3, opqty)
            End If

            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 4, Format(opamt, "########0.00"))
            ts1 = ts1 + opamt
            ' Closing amount starts from the opening amount and is then raised by incoming amounts
            ' and lowered by debit amounts.
            clamt = clamt + opamt
            part1 = 0
            amt1 = 0

            ' This is a merge step. The recordset is consumed only when its current row is this
            ' product's, and it is otherwise left for a later product. If products 7 and 3 come in
            ' that order and only product 3 has rows, product 7 sees pno1 3, leaves it and writes
            ' 0, and product 3 then takes the row.
            If rs1.EOF = False Then
                If rs1.Fields("pno1").Value = returnvalue Then
                    part1 = part1 + rs1.Fields("m4ss1").Value
                    amt1 = amt1 + rs1.Fields("m4ss2").Value
                    rs1.MoveNext()
                End If
            End If
            If rs5.EOF = False Then
                If rs5.Fields("pno1").Value = returnvalue Then
                    part1 = part1 + rs5.Fields("m4ss1").Value
                    amt1 = amt1 + rs5.Fields("m4ss2").Value
                    rs5.MoveNext()
                End If
            End If
            If rs7.EOF = False Then
                If rs7.Fields("pno1").Value = returnvalue Then
                    part1 = part1 + rs7.Fields("m4ss1").Value
                    amt1 = amt1 + rs7.Fields("m4ss2").Value
                    rs7.MoveNext()
                End If
            End If
            If rs9.EOF = False Then
                If rs9.Fields("pno1").Value = returnvalue Then
                    part1 = part1 + rs9.Fields("m4ss1").Value
                    amt1 = amt1 + rs9.Fields("m4ss2").Value
                    rs9.MoveNext()
                End If
            End If
            If rs11.EOF = False Then
                If rs11.Fields("pno1").Value = returnvalue Then
                    part1 = part1 + rs11.Fields("m4ss1").Value
                    amt1 = amt1 + rs11.Fields("m4ss2").Value
                    rs11.MoveNext()
                End If
            End If
            ' Only a positive total is written and counted; a zero or negative sum shows "0" and
            ' is left out of s1, s2 and ts3.
            If part1 > 0 Then

                If part1 <> Int(part1) Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 5, Format(part1, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 5, part1)
                End If

                ' 'B' returns raise closing stock (s1) and incoming stock (s2), and ts3 totals
                ' column 5.
                s1 = s1 + part1
                s2 = s2 + part1
                ts3 = ts3 + part1
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 5, "0")

            End If
            part2 = 0
            amt2 = 0
            ' The 'E' rows of the same five return sources are gathered the same way into column
            ' 6, while their amounts join the 'B' amounts in one amount column.
            If rs4.EOF = False Then
                If rs4.Fields("pno1").Value = returnvalue Then
                    part2 = part2 + rs4.Fields("m4ss1").Value
                    amt2 = amt2 + rs4.Fields("m4ss2").Value
                    rs4.MoveNext()
                End If
            End If
            If rs6.EOF = False Then
                If rs6.Fields("pno1").Value = returnvalue Then
                    part2 = part2 + rs6.Fields("m4ss1").Value
                    amt2 = amt2 + rs6.Fields("m4ss2").Value
                    rs6.MoveNext()
                End If
            End If
            If rs8.EOF = False Then
                If rs8.Fields("pno1").Value = returnvalue Then
                    part2 = part2 + rs8.Fields("m4ss1").Value
                    amt2 = amt2 + rs8.Fields("m4ss2").Value
                    rs8.MoveNext()
                End If
            End If
            If rs10.EOF = False Then
                If rs10.Fields("pno1").Value = returnvalue Then
                    part2 = part2 + rs10.Fields("m4ss1").Value
                    amt2 = amt2 + rs10.Fields("m4ss2").Value
                    rs10.MoveNext()
                End If
            End If
            If rs12.EOF = False Then
                If rs12.Fields("pno1").Value = returnvalue Then
                    part2 = part2 + rs12.Fields("m4ss1").Value
                    amt2 = amt2 + rs12.Fields("m4ss2").Value
                    rs12.MoveNext()
                End If
            End If
            If part2 > 0 Then

                If part2 <> Int(part2) Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 6, Format(part2, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 6, part2)
                End If

                s1 = s1 + part2
                s2 = s2 + part2
                ts5 = ts5 + part2
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 6, "0")
            End If

            ' The amount cell and the totals are updated when either group's amount is positive.
            ' The combined amount goes into the row's incoming amount, the running totals for
            ' columns 7 and 11, and closing value.
            If (amt1 > 0 Or amt2 > 0) Then

                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 7, Format(amt1 + amt2, "########0.00"))
                t1 = t1 + amt1 + amt2
                ts10 = ts10 + amt1 + amt2
                ts11 = ts11 + amt1 + amt2
                ts12 = ts12 + amt1 + amt2
                clamt = clamt + amt1 + amt2

            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 7, "0.00")

            End If
            part1 = 0
            part2 = 0
            ' Breakage is counted on the incoming side: its quantity raises s1 and s2, and its
            ' amount raises t1 and the closing amount. A product without a breakage row shows "0"
            ' and "0.00".
            If rs3.EOF = False Then
                If rs3.Fields("pno1").Value = returnvalue Then
                    If rs3.Fields("m4ss1").Value > 0 Then
                        ' The fractional check here is applied directly to the field value and
                        ' follows the same display rule as the other quantity cells.
                        If Int(rs3.Fields("m4ss1").Value) <> rs3.Fields("m4ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 8, Format(rs3.Fields("m4ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 8, rs3.Fields("m4ss1").Value)
                        End If
                        s1 = s1 + rs3.Fields("m4ss1").Value
                        s2 = s2 + rs3.Fields("m4ss1").Value
                        ts6 = ts6 + rs3.Fields("m4ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 8, "0")
                    End If
                    part1 = rs3.Fields("m4ss1").Value
                    ' Breakage amount is checked separately from quantity, so a row with a
                    ' positive amount and zero quantity still adds to the amount totals.
                    If rs3.Fields("m4ss2").Value > 0 Then

                        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 9, Format(rs3.Fields("m4ss2").Value, "########0.00"))
                        t1 = t1 + rs3.Fields("m4ss2").Value
                        ts7 = ts7 + rs3.Fields("m4ss2").Value
                        ts11 = ts11 + rs3.Fields("m4ss2").Value
                        ts12 = ts12 + rs3.Fields("m4ss2").Value
                        clamt = clamt + rs3.Fields("m4ss2").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 9, Format(0, "########0.00"))
                    End If

                    part2 = rs3.Fields("m4ss2").Value
                    rs3.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 8, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 9, "0.00")
                End If
            Else

                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 8, "0")
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 9, "0.00")
            End If

            ' Column 10 shows incoming quantity for the period only, without the opening stock.
            ' Whole values use the integer format, so 7 shows "7".
            If Not (s2 = Int(s2)) Then
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 10, Format(s2, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 10, Format(s2, "########0"))
            End If
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 11, Format(t1, "########0.00"))

            part1 = 0
            part2 = 0
            ' Debit 'B' rows go to column 12: their quantity lowers closing stock (s1) and raises
            ' outgoing quantity (s3).
            If rs2.EOF = False Then
                If rs2.Fields("pno1").Value = returnvalue Then
                    If rs2.Fields("m4ss1").Value > 0 Then
                        If Int(rs2.Fields("m4ss1").Value) <> rs2.Fields("m4ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 12, Format(rs2.Fields("m4ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 12, rs2.Fields("m4ss1").Value)
                        End If
                        s1 = s1 - rs2.Fields("m4ss1").Value
                        s3 = s3 + rs2.Fields("m4ss1").Value
                        ts13 = ts13 + rs2.Fields("m4ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 12, "0")

                    End If

                    ' The debit amount is taken whenever this product's row is present, even when
                    ' its quantity is not positive, so it still counts toward the amount column
                    ' below.
                    part1 = rs2.Fields("m4ss2").Value
                    rs2.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 12, "0")

                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 12, "0")

            End If
            ' Debit 'E' rows are read the same way into column 13, and their amount is kept in
            ' part2.
            If rs13.EOF = False Then

                If rs13.Fields("pno1").Value = returnvalue Then
                    If rs13.Fields("m4ss1").Value > 0 Then
                        If Int(rs13.Fields("m4ss1").Value) <> rs13.Fields("m4ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 13, Format(rs13.Fields("m4ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 13, rs13.Fields("m4ss1").Value)
                        End If
                        s1 = s1 - rs13.Fields("m4ss1").Value
                        s3 = s3 + rs13.Fields("m4ss1").Value
                        ts14 = ts14 + rs13.Fields("m4ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 13, "0")
                    End If

                    part2 = rs13.Fields("m4ss2").Value
                    rs13.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowwise, 13, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 13, "0")

            End If
            ' Both debit amounts are combined into column 14, added to the debit amount t3 and its
            ' column total, and taken off the closing amount.
            If (part1 > 0 Or part2 > 0) Then
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 14, Format(part1 + part2, "########0.00"))

                ts15 = ts15 + part1 + part2
                ts16 = ts16 + part1 + part2
                t3 = t3 + part1 + part2
                clamt = clamt - part1 - part2
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 14, "0.00")

            End If

            ' Columns 15 and 16 show outgoing quantity and amount, and ts17, ts18 and ts19 build
            ' the totals for columns 15, 10 and 16.
            If Not (s3 = Int(s3)) Then
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 15, Format(s3, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 15, Format(s3, "########0"))
            End If
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 16, Format(t3, "########0.00"))
            ts17 = ts17 + s3
            ts18 = ts18 + s2
            ts19 = ts19 + t3

            ' Closing quantity is opening plus incoming plus breakage minus debits. With opening
            ' 10, 'B' 4, 'E' 1, breakage 2 and debits 3, s1 is 14. With opening amount 500, return
            ' amounts 250, breakage 100 and debits 150, clamt is 700.
            If Not (s1 = Int(s1)) Then
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 17, Format(s1, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowwise, 17, Format(s1, "########0"))
            End If
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 18, Format(clamt, "########0.00"))
            ts20 = ts20 + s1
            ts8 = ts8 + clamt

            ' A row is added for each product, so with N products the grid has 4+N rows and
            ' rowwise ends at N+1.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowwise = rowwise + 1
            rs.MoveNext()

        Loop

        ' One row is skipped as a spacer, so the totals land on row N+2, within the 4+N rows. The
        ' label shows rowwise-2, which equals N. For example, 3 products give rows 1 to 3, a blank
        ' row 4, totals on row 5 and the label "G Total-3".
        rowwise = rowwise + 1
        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 1, "G Total-" & LTrim(RTrim(Str(rowwise - 2))))

        ' Cell colour and bold apply to the grid's current cell, so Row and Col must be set before
        ' each cell is styled; every total cell below repeats this order.
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' ts9 is the sum of the opening quantities, and whole totals use the integer format.
        If ts9 <> Int(ts9) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 3, Format(ts9, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 3, Format(ts9, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 4, Format(ts1, "########0.00"))
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        If ts3 <> Int(ts3) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 5, Format(ts3, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 5, Format(ts3, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        If ts5 <> Int(ts5) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 6, Format(ts5, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 6, Format(ts5, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        ' ts10 totals only the return amounts of column 7 and does not include breakage.
        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 7, Format(ts10, "########0.00"))
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        If ts6 <> Int(ts6) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 8, Format(ts6, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 8, Format(ts6, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 9, Format(ts7, "########0.00"))
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' Total incoming quantity comes from ts18, the sum of each row's s2.
        If ts18 <> Int(ts18) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 10, Format(ts18, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 10, Format(ts18, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        ' ts12 gathers both return and breakage amounts, so it equals the sum of column 11.
        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 11, Format(ts12, "########0.00"))
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 11
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        If ts13 <> Int(ts13) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 12, Format(ts13, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 12
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 12, Format(ts13, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 12
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        If ts14 <> Int(ts14) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 13, Format(ts14, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 13, Format(ts14, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        ' ts15 is the sum of every row's combined debit amount.
        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 14, Format(ts15, "########0.00"))
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 14
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        If ts17 <> Int(ts17) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 15, Format(ts17, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 15
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 15, Format(ts17, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 15
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 16, Format(ts19, "########0.00"))
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 16
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' ts20 sums the closing quantities of all rows.
        If ts20 <> Int(ts20) Then
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 17, Format(ts20, "########0.0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 17
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Else
            myform.MSHFlexGrid1.set_TextMatrix(rowwise, 17, Format(ts20, "########0"))
            myform.MSHFlexGrid1.Row = rowwise
            myform.MSHFlexGrid1.Col = 17
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        ' ts8 is the sum of the closing amounts of all rows.
        myform.MSHFlexGrid1.set_TextMatrix(rowwise, 18, Format(ts8, "########0.00"))
        myform.MSHFlexGrid1.Row = rowwise
        myform.MSHFlexGrid1.Col = 18
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' The heading text is cut to its first 200 characters before it is passed with the form
        ' title, connection string and operator.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform.Show()
        ' The connection is closed only after the grid is filled and the form shown, and only if
        ' it is still open.
        If cn.State = 1 Then cn.Close()

    End Sub

End Class
