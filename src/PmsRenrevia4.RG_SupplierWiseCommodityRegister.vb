' Builds a supplier-wise commodity purchase register in a flex grid on the passed form, reading an
' ADODB database. Tax accounts (party rows with accounttype 20) are read first and set the column
' layout: eight fixed columns, three per tax account, then two total columns. For each selected
' supplier, the products it supplied in the range are grouped by ProdPack. Each group gets one row
' of quantities and amounts, plus a per-tax-account breakdown worked out from the tax plan of
' every detail line. Supplier header rows, supplier subtotals and a grand total are written as the
' loop runs.
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1, sets myform's caption and Label3, then shows the form. P_TCOM is
    ''' a comma-separated list of numeric supplier codes. p_Dt1 and p_Dt2 are date strings parsed
    ''' with the invariant culture and used only to find the supplier's products. cdt1 and cdt2
    ''' bound the quantity, amount and tax queries and the heading, so callers pass the same range
    ''' in both forms. qtype picks the source: 1 purchases, 2 transfers in, 3 both; any other value
    ''' writes no commodity rows.
    ''' </summary>
    Sub RG_SupplierWiseCommodityRegister(myform As Object, constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, P_TCOM As String, qtype As Integer, LoginOperator As Object)

        ' A connection or tax account query that cannot open raises to the caller. After them any
        ' runtime error skips only the failing statement and execution continues, so a failing
        ' read or grid call does not stop the report.
        On Error GoTo 0
        Dim PMSg As clsPmsErrorLog = New clsPmsErrorLog
        Dim Mycn As New ADODB.Connection
        Mycn.Open(constring)
        Dim srlnor As Double
        Dim sur1 As Double
        Dim srrate As Double
        Dim rowonamt As Double
        Dim rowtaxamt As Double
        Dim disc As Double
        Dim totonamt As Double
        Dim taxvalue As Double
        Dim difval As Double
        Dim dis As Double
        Dim purrate As Double
        Dim taxonamt As Double
        Dim dpercent As Double
        Dim tdis As Double
        Dim taxper As String
        Dim linemrp As Double
        Dim bqty As Double
        Dim fqty As Double
        Dim taxable As Double
        Dim tdifval As Double
        Dim dedamt As Double
        Dim massdiscper As Double
        Dim Part As Double
        Dim srlno As Double
        Dim taxn As Double
        Dim basicamt As Double
        Dim taxn1 As Double
        Dim fincstg As Double
        Dim sum As Double
        Dim finbasicamt As Double
        Dim fincgstsurr As Double
        Dim fincgst As Double
        Dim lessamt As Double
        Dim Pname As String
        Dim t12345 As String
        Dim revprodpack As String
        Dim Desc As String
        Dim allpno As String
        Dim pno As String
        Dim t12345_2 As String
        Dim cdesc As String
        ' Supplier subtotals of billed, free and replacement quantities. They are Long, so each
        ' sum is rounded to a whole number when stored: 3 plus a quantity of 1.4 is stored as 4,
        ' and later commodities add to that rounded value.
        Dim tt1 As Long
        Dim tt2 As Long
        Dim pcp As Long
        Dim tt3 As Long
        Dim tts5 As Double
        Dim tts6 As Double
        Dim totTAXABLE As Double
        Dim totNET As Double
        Dim tts2 As Double
        Dim tts1 As Double
        Dim tot1 As Double
        Dim tottaxamt As Double
        Dim lasttaxsurrdefault As Double
        Dim totFREE As Double
        Dim Qty1 As Double
        Dim tQty1 As Double
        Dim tQty3 As Double
        Dim tQty2 As Double
        Dim Qty3 As Double
        Dim Qty2 As Double
        Dim basamt As Double
        Dim totexc As Double
        Dim totDIS As Double
        Dim tts3 As Double
        Dim tts4 As Double
        Dim rs As New ADODB.Recordset
        Dim ts As Integer
        Dim j As Integer
        Dim destin As Integer
        Dim i1 As Integer
        Dim col As Integer
        Dim i, tc As Integer
        Dim maxhead As Integer
        Dim lt1 As Integer
        Dim ProcessId As Integer
        Dim ch3 As Integer
        Dim j3 As Integer
        ' Sized before the number of tax accounts is known; it is resized once maxhead has been
        ' counted.
        Dim arr(23 + tc + maxhead + 6) As String
        Dim totfinstot As Double
        Dim fintotfinsgstfinigst As Double
        Dim fintotfinsgst As Double
        Dim fintotfinigst As Double
        Dim fintotfincgst As Double
        Dim fintotfinbasicamtfinstot As Double
        Dim opt As New ADODB.Recordset
        Dim T As New ADODB.Recordset
        Dim ft4 As New ADODB.Recordset
        Dim ft2 As New ADODB.Recordset
        Dim ft3 As New ADODB.Recordset
        Dim ft5 As New ADODB.Recordset
        Dim party As New ADODB.Recordset
        Dim ft7 As New ADODB.Recordset
        Dim ftp As New ADODB.Recordset
        Dim ft1 As New ADODB.Recordset

        tc = 0
        maxhead = 0

        ftp = Nothing
        ftp = New ADODB.Recordset
        ' maxhead becomes three times the tax account count, one slot for each grid column that
        ' account gets. The per-account arrays are sized by it too, though they use only indices 1
        ' to the count.
        ftp.Open("select count(*) as qq from party where accounttype=20", Mycn, adOpenStatic, adLockUnspecified)
        maxhead = ftp.Fields("qq").Value
        maxhead = maxhead * 3
        ReDim arr(23 + tc + maxhead + 6)
        If IsNothing(ftp) = False Then
            If ftp.State = 1 Then ftp.Close()
            ftp = Nothing
        End If
        ftp = Nothing
        ftp = New ADODB.Recordset
        ' The pcode order here fixes the left-to-right order of the tax account column groups. A
        ' tax account's 1-based position in this recordset is the index i1 into every lasttax
        ' array, so each later scan starts with MoveFirst and counts up from 1 in the same order.
        ftp.Open("select party.* from party where accounttype=20 order by pcode", Mycn, adOpenStatic, adLockUnspecified)
        On Error Resume Next
        If ftp.RecordCount > 0 Then
            ftp.MoveFirst()
        End If
        totNET = 0
        totTAXABLE = 0
        fintotfinbasicamtfinstot = 0
        fintotfincgst = 0
        fintotfinsgst = 0
        fintotfinigst = 0
        fintotfinsgstfinigst = 0
        totfinstot = 0
        ' Columns 1 to 8 of arr are the fixed headings. Most carry two labels because the same
        ' column holds commodity figures on data rows and supplier details (address, city, BST,
        ' CST) on supplier header rows.
        col = 1
        arr(col) = "COMMODITY CODE/SUPPLIER"
        col = col + 1
        arr(col) = "QTY / ADDRESS"
        col = col + 1
        arr(col) = "FREE / CITY"
        col = col + 1
        arr(col) = "RPL / BST"
        col = col + 1
        arr(col) = "AMT / CST"
        col = col + 1
        arr(col) = "DISC"
        col = col + 1
        arr(col) = "NET AMT"
        col = col + 1
        arr(col) = "FREE VALUE"
        ' Each tax account adds three headings in this order: the net line value it applies to,
        ' the amount it was charged on, and its tax under the account's own name. The row writers
        ' later fill the same three-column pattern.
        If ftp.RecordCount > 0 Then
            ftp.MoveFirst()
            Do While ftp.EOF = False
                col = col + 1
                arr(col) = "NET PURCHASE"
                col = col + 1
                arr(col) = "ON AMT"
                col = col + 1
                arr(col) = ftp.Fields("pname").Value
                ftp.MoveNext()
            Loop
        End If

        ' The final two columns hold the row totals of charged-on amounts and tax. With two tax
        ' accounts, col ends at 8 + 6 + 2 = 16, which becomes the grid's column count.
        col = col + 1
        arr(col) = "NET PURCHASE(T)"
        col = col + 1
        arr(col) = "TAX(T)"
        ' Per-account accumulators indexed 1 to the tax account count. The fin and afsur arrays
        ' are cleared for each commodity row and the d arrays for each supplier. The all arrays
        ' are never cleared, so they carry grand totals.
        Dim lasttaxonamtd(maxhead) As Object
        Dim lasttaxpartd(maxhead) As Object
        Dim lasttaxsurd(maxhead) As Object
        Dim lasttaxamtd(maxhead) As Object
        Dim lasttaxsurrfin(maxhead) As Object
        Dim lasttaxsurrall2(maxhead) As Object
        Dim lasttaxamtfin(maxhead) As Object
        Dim lasttaxsurrall1(maxhead) As Object
        Dim lasttaxamtd1(maxhead) As Object
        Dim lasttaxsurr(maxhead) As Object
        Dim lasttaxamtafsur(maxhead) As Object
        Dim lasttaxsurrall(maxhead) As Object
        Dim lasttaxsurrall3(maxhead) As Object
        Dim lasttaxsurrqty(maxhead) As Object
        Dim lasttaxamtqty(maxhead) As Object
        Dim lasttaxonamtqty(maxhead) As Object
        Dim lasttaxpartqty(maxhead) As Object
        Dim lasttaxsurdqty(maxhead) As Object
        Dim lasttaxonamtfin(maxhead) As Object
        Dim lasttaxpartfin(maxhead) As Object
        Dim lasttaxsurdfin(maxhead) As Object
        Dim lasttaxamtd2(maxhead) As Object
        Dim lasttaxsurr2(maxhead) As Object

        ' Row 0 is the fixed header row. Heading arr(i) goes to grid column i - 1, so arr's
        ' 1-based numbering maps onto 0-based grid columns. Every column first gets width 1500 and
        ' one alignment value; the lines below then override the first columns.
        myform.MSHFlexGrid1.Rows = 5
        myform.MSHFlexGrid1.set_Cols(col)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.Fixedrows = 1
        For i = 1 To col
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, arr(i))
            myform.MSHFlexGrid1.set_ColWidth(i - 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i - 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(i - 1, 7)
        Next
        ' Wider columns hold the commodity or supplier name, and the address, city, BST and CST
        ' texts shown on supplier rows.
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)

        ' Columns 0 to 2 carry text (commodity, address, city) and get alignment 1; the numeric
        ' columns keep 7.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)

        myform.MSHFlexGrid1.set_ColWidth(myform.MSHFlexGrid1.Cols - 1, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.Cols - 1, 7)
        ' The bold label shows the date range, with cdt1 and cdt2 formatted as dd/MM/yy. This
        ' label text is also what the user log receives at the end.
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        myform.text = "|| Supplier Wise Commodity Register Accounts ||"
        myform.Label3.text = "Supplier Wise Commodity Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' i is the grid row the next output goes to; starting at 2 leaves row 1 blank below the
        ' header. Every write that advances i also grows Rows by the same amount, so Rows stays
        ' three ahead of i and the row at i always exists.
        i = 2
        party = Nothing
        party = New ADODB.Recordset
        Dim partyCmd As New ADODB.Command
        partyCmd.ActiveConnection = Mycn
        partyCmd.CommandType = CommandTypeEnum.adCmdText
        Dim pcodeMarks As String = ""
        ' Each comma-separated code is parsed as a Double with the invariant culture and appended
        ' as a positional parameter named p0, p1 and so on, with one ? per code. For "12, 15" the
        ' IN list becomes (?,?), bound to 12 and 15.
        For Each pcodeItem As String In Split(P_TCOM, ",")
            Dim pcodeValue As Double = Double.Parse(Trim(pcodeItem), Globalization.CultureInfo.InvariantCulture)
            partyCmd.Parameters.Append(partyCmd.CreateParameter("p" & partyCmd.Parameters.Count, DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, , pcodeValue))
            If pcodeMarks <> "" Then pcodeMarks = pcodeMarks & ","
            pcodeMarks = pcodeMarks & "?"
        Next
        ' Only suppliers (accounttype 2) are listed, sorted by pname. Supplier changes are
        ' detected later by comparing names, so this sort keeps each supplier's rows together.
        partyCmd.CommandText = "select * from party where accounttype=2 AND pcode in (" & pcodeMarks & ") order by pname"
        party.Open(partyCmd, , adOpenStatic, adLockUnspecified)
        ' These two dates bound only the product lookup below; the quantity, amount and tax
        ' queries use cdt1 and cdt2.
        Dim fromDate As Date = Date.Parse(Trim(p_Dt1), Globalization.CultureInfo.InvariantCulture)
        Dim toDate As Date = Date.Parse(Trim(p_Dt2), Globalization.CultureInfo.InvariantCulture)

        ' One pass per supplier: find its products, group them by ProdPack, and write a row for
        ' each group that has a positive billed, free or replacement quantity.
        Do While party.EOF = False
            ' The first supplier opens the progress window, and each later supplier checks it.
            ' When pmsProcessStatus returns True, the window and connection are closed and the sub
            ' returns without writing totals, showing the form or logging.
            pcp = party.AbsolutePosition
            Desc = "Supplier wise Commodity Register From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(pcp) = 1 Then
                ProcessId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", Desc)
            Else
                If SK_ModGlobal.pmsProcessStatus(ProcessId, "") = True Then
                    Call pmsCloseProcess(ProcessId)
                    If Mycn.State = 1 Then
                        Mycn.Close()
                    End If
                    Exit Sub
                End If
            End If
            ' Collects the pno1 of every product this supplier sent on a purchase or a transfer in
            ' within the range; transfers count here only when postinginaccount is true. UNION
            ' drops duplicate codes. The supplier code is concatenated into the SQL, while the
            ' four dates are ? placeholders.
            pno = "select pno1 from purchasedetail where sno in (select sno from purchase where sdate between ? and ? and pcode=" & party.Fields("pcode").Value & ") " & _
            "Union " & _
            "select pno1 from transferindetail where sno in (select sno from transferin where sdate between ? and ? and pcode=" & party.Fields("pcode").Value & " and postinginaccount=true) "
            Dim pnoCmd As New ADODB.Command
            pnoCmd.ActiveConnection = Mycn
            pnoCmd.CommandType = CommandTypeEnum.adCmdText
            pnoCmd.CommandText = pno
            ' ADODB binds ? placeholders by position, so the parameters are appended in
            ' placeholder order: from and to for the purchase subquery, then from and to for the
            ' transfer subquery.
            pnoCmd.Parameters.Append(pnoCmd.CreateParameter("d1", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, , fromDate))
            pnoCmd.Parameters.Append(pnoCmd.CreateParameter("d2", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, , toDate))
            pnoCmd.Parameters.Append(pnoCmd.CreateParameter("d3", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, , fromDate))
            pnoCmd.Parameters.Append(pnoCmd.CreateParameter("d4", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, , toDate))
            opt = Nothing
            opt = New ADODB.Recordset
            opt.Open(pnoCmd, , adOpenStatic, adLockUnspecified)
            allpno = ""
            ' Joins the codes into a comma list for the IN clause below, e.g. 101,205,330.
            Do While opt.EOF = False
                If allpno = "" Then
                    allpno = opt.Fields("pno1").Value
                Else
                    allpno = allpno & "," & opt.Fields("pno1").Value
                End If
                opt.MoveNext()
            Loop
            ' With no matching products, the list is set to 0 so the IN clause below still has one
            ' value.
            If allpno = "" Then
                allpno = "0"
            End If
            T = Nothing
            T = New ADODB.Recordset
            ' Selects the distinct non-empty ProdPack values of saleable products among those
            ' codes, sorted; each value becomes one commodity row.
            T.Open("SELECT distinct product.ProdPack FROM product where product.ProdPack <> '' and product.pno1 in (" & allpno & ") and saleable=true order by ProdPack ", Mycn, adOpenStatic, adLockUnspecified)
            If T.RecordCount > 0 Then
                T.MoveFirst()
            End If

            Do While T.EOF = False
                ' Single quotes are doubled because revprodpack goes inside quoted SQL literals
                ' below: A'B becomes A''B.
                revprodpack = Replace(T.Fields("ProdPack").Value, "'", "''")
                Qty1 = 0
                Qty2 = 0
                Qty3 = 0
                tQty1 = 0
                tQty2 = 0
                tQty3 = 0
                ' Clears the per-commodity accumulators for every tax account position. After this
                ' loop, i1 equals the tax account count plus one, the bound the row writer below
                ' loops up to.
                i1 = 1
                If ftp.RecordCount > 0 Then
                    ftp.MoveFirst()
                    Do While ftp.EOF = False
                        lasttaxsurrfin(i1) = 0
                        lasttaxamtfin(i1) = 0
                        lasttaxamtafsur(i1) = 0
                        i1 = i1 + 1
                        ftp.MoveNext()
                    Loop
                End If
                ' Date literals are built by applying Mid to cdt1 and cdt2, which first turns each
                ' Date into a string in the current culture's short date format. The pieces assume
                ' that string reads dd/MM/yyyy: characters 4-5, 1-2 and 7-10 are rearranged into a
                ' month-first #MM-dd-yyyy# literal.
                If qtype = 3 Then
                    rs = Nothing
                    rs = New ADODB.Recordset
                    ' Returns one aggregate row per source: ss is billed quantity, ssfree free
                    ' quantity, ssrepl replacement quantity, sss line totals, sssdis discount
                    ' amounts, and esssfree the value of free goods at purchase rate. A SUM over
                    ' no rows is Null, which the IsDBNull checks leave at 0.
                    rs.Open("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "')", Mycn, adOpenStatic, adLockUnspecified)
                    If IsDBNull(rs.Fields("ss").Value) = False Then
                        Qty1 = Qty1 + rs.Fields("ss").Value
                    End If
                    If IsDBNull(rs.Fields("ssfree").Value) = False Then
                        Qty2 = Qty2 + rs.Fields("ssfree").Value
                    End If
                    If IsDBNull(rs.Fields("ssrepl").Value) = False Then
                        Qty3 = Qty3 + rs.Fields("ssrepl").Value
                    End If

                    If IsDBNull(rs.Fields("SSS").Value) = False Then
                        tQty1 = tQty1 + rs.Fields("SSS").Value
                    End If
                    If IsDBNull(rs.Fields("sssdis").Value) = False Then
                        tQty2 = tQty2 + rs.Fields("sssdis").Value
                    End If
                    If IsDBNull(rs.Fields("esssfree").Value) = False Then
                        tQty3 = tQty3 + rs.Fields("esssfree").Value
                    End If

                    ' For qtype 3, the transfer-in sums are added onto the purchase sums, so a
                    ' commodity's row covers both sources.
                    ft4 = Nothing
                    ft4 = New ADODB.Recordset
                    ft4.Open("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis, sum(qtyfree*purchaserate) as esssfree from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "') ", Mycn, adOpenStatic, adLockUnspecified)
                    If IsDBNull(ft4.Fields("ss").Value) = False Then
                        Qty1 = Qty1 + ft4.Fields("ss").Value
                    End If
                    If IsDBNull(ft4.Fields("ssfree").Value) = False Then
                        Qty2 = Qty2 + ft4.Fields("ssfree").Value
                    End If
                    If IsDBNull(ft4.Fields("ssrepl").Value) = False Then
                        Qty3 = Qty3 + ft4.Fields("ssrepl").Value
                    End If

                    If IsDBNull(ft4.Fields("SSS").Value) = False Then
                        tQty1 = tQty1 + ft4.Fields("SSS").Value
                    End If
                    If IsDBNull(ft4.Fields("sssdis").Value) = False Then
                        tQty2 = tQty2 + ft4.Fields("sssdis").Value
                    End If
                    If IsDBNull(ft4.Fields("esssfree").Value) = False Then
                        tQty3 = tQty3 + ft4.Fields("esssfree").Value
                    End If

                ElseIf qtype = 1 Then
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "')", Mycn, adOpenStatic, adLockUnspecified)
                    If IsDBNull(rs.Fields("ss").Value) = False Then
                        Qty1 = Qty1 + rs.Fields("ss").Value
                    End If
                    If IsDBNull(rs.Fields("ssfree").Value) = False Then
                        Qty2 = Qty2 + rs.Fields("ssfree").Value
                    End If
                    If IsDBNull(rs.Fields("ssrepl").Value) = False Then
                        Qty3 = Qty3 + rs.Fields("ssrepl").Value
                    End If

                    If IsDBNull(rs.Fields("SSS").Value) = False Then
                        tQty1 = tQty1 + rs.Fields("SSS").Value
                    End If
                    If IsDBNull(rs.Fields("sssdis").Value) = False Then
                        tQty2 = tQty2 + rs.Fields("sssdis").Value
                    End If
                    If IsDBNull(rs.Fields("esssfree").Value) = False Then
                        tQty3 = tQty3 + rs.Fields("esssfree").Value
                    End If

                ElseIf qtype = 2 Then

                    ' Transfer-in only. ft4 may still be open from an earlier commodity, so it is
                    ' closed before being reopened.
                    If ft4.State = 1 Then ft4.Close()
                    ft4.Open("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis, sum(qtyfree*purchaserate) as esssfree from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "') ", Mycn, adOpenStatic, adLockUnspecified)
                    If IsDBNull(ft4.Fields("ss").Value) = False Then
                        Qty1 = Qty1 + ft4.Fields("ss").Value
                    End If
                    If IsDBNull(ft4.Fields("ssfree").Value) = False Then
                        Qty2 = Qty2 + ft4.Fields("ssfree").Value
                    End If
                    If IsDBNull(ft4.Fields("ssrepl").Value) = False Then
                        Qty3 = Qty3 + ft4.Fields("ssrepl").Value
                    End If

                    If IsDBNull(ft4.Fields("SSS").Value) = False Then
                        tQty1 = tQty1 + ft4.Fields("SSS").Value
                    End If
                    If IsDBNull(ft4.Fields("sssdis").Value) = False Then
                        tQty2 = tQty2 + ft4.Fields("sssdis").Value
                    End If
                    If IsDBNull(ft4.Fields("esssfree").Value) = False Then
                        tQty3 = tQty3 + ft4.Fields("esssfree").Value
                    End If

                End If
                ' lt1 is always 0 here, so a row is written only when at least one of the three
                ' quantities is positive. A commodity with amounts but no quantity gets no row.
                lt1 = 0

                If Qty1 > 0 Or Qty2 > 0 Or Qty3 > 0 Or lt1 > 0 Then
                    Pname = party.Fields("pname").Value
                    ' A new supplier starts when pname differs from the previous row's, so a
                    ' supplier with no qualifying commodity never gets a header row. Before the
                    ' new header, the previous supplier's subtotal is written.
                    If Pname <> cdesc Then
                        ' The subtotal is written only when the previous supplier had two or more
                        ' commodity rows. destin counts those rows and labels the line, e.g.
                        ' "Total 3".
                        If destin > 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "Total " & destin)
                            myform.MSHFlexGrid1.set_TextMatrix(i, 1, tt1)
                            myform.MSHFlexGrid1.set_TextMatrix(i, 2, tt2)
                            myform.MSHFlexGrid1.set_TextMatrix(i, 3, tt3)
                            myform.MSHFlexGrid1.set_TextMatrix(i, 4, tts1)
                            myform.MSHFlexGrid1.set_TextMatrix(i, 5, tts2)
                            myform.MSHFlexGrid1.set_TextMatrix(i, 6, tts6)
                            myform.MSHFlexGrid1.set_TextMatrix(i, 7, tts5)
                            myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 2, Format(Val(tts3), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 1, Format(Val(tts4), "########0.00"))
                            ts = 7
                            j = 1
                            j3 = j
                            ' Per-account subtotal group k (1-based) fills columns 8 + 3(k-1) to
                            ' 10 + 3(k-1) with net value, charged-on amount and tax, matching the
                            ' header pattern.
                            Do While j3 < i1
                                myform.MSHFlexGrid1.set_TextMatrix(i, ts + j, Format(Val(lasttaxonamtd(j3)), "########0.00"))
                                myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 1, Format(Val(lasttaxpartd(j3)), "########0.00"))
                                myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 2, Format(Val(lasttaxsurd(j3)), "########0.00"))
                                j3 = j3 + 1
                                j = j + 3
                            Loop
                            ' Skipping two rows leaves a blank line after each subtotal; Rows
                            ' grows by two to keep its lead over i.
                            i = i + 2
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                        End If
                        ' On the supplier header row, cells 0 to 4 are painted yellow by selecting
                        ' each cell through col and Row before setting CellBackColor. They are
                        ' then filled with name, address1, city, BST and CST, and Null fields
                        ' become empty text.
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, party.Fields("pname").Value)
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, IIf(IsDBNull(party.Fields("address1").Value), "", party.Fields("address1").Value))
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, IIf(IsDBNull(party.Fields("city").Value), "", party.Fields("city").Value))
                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' The BST- and CST- prefixes are added only when the field is not Null, so
                        ' a missing number leaves the cell blank.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, IIf(IsDBNull(party.Fields("bstno").Value), "", "BST-" & party.Fields("bstno").Value))
                        myform.MSHFlexGrid1.col = 4
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, IIf(IsDBNull(party.Fields("cstno").Value), "", "CST-" & party.Fields("cstno").Value))
                        i = i + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        ' Resets the supplier's row count, its quantity and amount subtotals, and
                        ' its per-account subtotal arrays; i1 again ends at the tax account count
                        ' plus one.
                        i1 = 1
                        destin = 0
                        tt1 = 0
                        tt2 = 0
                        tt3 = 0
                        tts5 = 0
                        tts6 = 0
                        tts2 = 0
                        tts1 = 0
                        tts4 = 0
                        tts3 = 0
                        If ftp.RecordCount > 0 Then
                            ftp.MoveFirst()
                        End If
                        Do While ftp.EOF = False
                            lasttaxonamtd(i1) = 0
                            lasttaxpartd(i1) = 0
                            lasttaxsurd(i1) = 0
                            i1 = i1 + 1
                            ftp.MoveNext()
                        Loop

                    End If
                    If ftp.RecordCount > 0 Then
                        ftp.MoveFirst()
                    End If


                    ' Records this supplier as current and counts the row toward its subtotal
                    ' label.
                    cdesc = party.Fields("pname").Value
                    destin = destin + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, T.Fields("prodpack").Value)
                    ' A fractional quantity is rounded to one decimal through Format and stored
                    ' back, so the grid and the totals both get the rounded value; e.g. 2.47
                    ' becomes 2.5, and whole numbers pass unchanged. Zero or negative quantities
                    ' show 0 and are left out of the totals.
                    If Qty1 > 0 Then
                        If Not Int(Qty1) - Qty1 = 0 Then
                            Qty1 = Format(Val(Qty1), "########0.0")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, Qty1)
                        tt1 = tt1 + Qty1
                        ' totNET, totFREE and totexc are report-wide quantity totals for the
                        ' G.Total row and are never reset.
                        totNET = totNET + Qty1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, 0)
                    End If
                    If Qty2 > 0 Then
                        If Not Int(Qty2) - Qty2 = 0 Then
                            Qty2 = Format(Val(Qty2), "########0.0")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, Qty2)
                        tt2 = tt2 + Qty2
                        totFREE = totFREE + Qty2
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, 0)
                    End If
                    If Qty3 > 0 Then
                        If Not Int(Qty3) - Qty3 = 0 Then
                            Qty3 = Format(Val(Qty3), "########0.0")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, Qty3)
                        tt3 = tt3 + Qty3
                        totexc = totexc + Qty3
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, 0)
                    End If
                    ' Column 4 is the summed line total, column 5 the summed discount, and column
                    ' 6 their difference, which is added to the supplier (tts6) and report net
                    ' totals. difval and tdifval stay 0 when a sum is not positive; total 5000 and
                    ' discount 250 give net 4750.00.
                    difval = 0
                    tdifval = 0
                    If tQty1 > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(tQty1), "########0.00"))
                        tts1 = tts1 + tQty1
                        difval = tQty1
                        totTAXABLE = totTAXABLE + tQty1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, 0)
                    End If
                    If tQty2 > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(tQty2), "########0.00"))
                        tts2 = tts2 + tQty2
                        tdifval = tQty2
                        totDIS = totDIS + tQty2
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 5, 0)
                    End If

                    myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(difval - tdifval), "########0.00"))
                    fintotfinbasicamtfinstot = fintotfinbasicamtfinstot + (difval - tdifval)
                    tts6 = tts6 + (difval - tdifval)
                    tdifval = 0

                    ' Column 7 is the free goods value, qtyfree times purchaserate summed over the
                    ' lines.
                    If tQty3 > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(tQty3), "########0.00"))
                        tdifval = tQty3
                        totfinstot = totfinstot + tQty3
                        tts5 = tts5 + tQty3
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 7, 0)
                    End If
                    ' ch3 is the last fixed column index; the tax account groups start right after
                    ' it.
                    ch3 = 7

                    If ft7.State = 1 Then ft7.Close()

                    ' Uses the same source choice as the sums above, but per detail line, so each
                    ' line's tax can be worked out. orgrate is a constant 0 column.
                    If qtype = 3 Then
                        t12345 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from Purchasedetail where sno in (select Purchase.sno from Purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "') "

                        t12345_2 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "') "

                        t12345 = t12345 & " UNION ALL " & t12345_2

                    ElseIf qtype = 1 Then
                        t12345 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from Purchasedetail where sno in (select Purchase.sno from Purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "') "

                    ElseIf qtype = 2 Then
                        t12345 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode=" & party.Fields("pcode").Value & ") and pno1 in (select pno1 from product where prodpack='" & revprodpack & "') "
                    End If
                    ft7.Open(t12345, Mycn, adOpenStatic, adLockUnspecified)

                    If ft7.RecordCount > 0 Then
                        ft7.MoveFirst()
                    End If

                    basamt = 0
                    tot1 = 0
                    Do While ft7.EOF = False
                        ' Each detail line is taxed on its own, from its total and discount
                        ' amount, tax plan name, billed and free quantities, purchase rate,
                        ' discount percent and MRP.
                        taxable = ft7.Fields("total").Value
                        tdis = ft7.Fields("discountamount").Value
                        dis = 0
                        taxper = ft7.Fields("taxper").Value & ""
                        bqty = ft7.Fields("qtybilled").Value
                        fqty = ft7.Fields("qtyfree").Value
                        purrate = ft7.Fields("purchaserate").Value
                        dpercent = ft7.Fields("discountper").Value
                        linemrp = ft7.Fields("mrp").Value

                        If ft1.State = 1 Then ft1.Close()
                        ' Loads the rows of the tax plan named by the line's taxper, each joined
                        ' to the account it posts to (party.pname as tx). orderby sets the order
                        ' the rows are applied in, which matters because later rows can be charged
                        ' on earlier rows' tax. A line whose taxper matches no plan adds nothing
                        ' to the tax columns.
                        ft1.Open("select taxplan.*,party.pname as tx from taxplan inner join party on  taxplan.account=party.pcode where taxname ='" & LTrim(RTrim(taxper)) & "' order by orderby", Mycn, adOpenStatic, adLockUnspecified)
                        Dim orgrate As Double
                        orgrate = 0
                        If IsDBNull(ft7.Fields("orgrate").Value) = False Then
                            orgrate = Val(ft7.Fields("orgrate").Value)
                        End If
                        If ft1.RecordCount > 0 Then
                            ft1.MoveFirst()
                        End If
                        ' Per-line running values: dis is the tax charged so far on this line,
                        ' lessamt the deductions, and sur1 the tax of the previous plan row.
                        taxonamt = 0
                        srlnor = 0
                        fincgst = 0
                        fincgstsurr = 0
                        sur1 = 0
                        lessamt = 0
                        dis = 0
                        finbasicamt = 0
                        sum = 0
                        ' For each plan row, taxonrate chooses the base and taxonfree whether free
                        ' quantity is included. calculateon decides whether the previous row's tax
                        ' joins the base, and afterbefore whether the discount is removed first.
                        ' taxsur decides whether the row is charged on the base, on earlier tax,
                        ' or is a deduction.
                        Do While ft1.EOF = False
                            sum = sum + sur1
                            Part = ft1.Fields("taxsur").Value
                            srlno = ft1.Fields("afterbefore").Value
                            basicamt = ft1.Fields("taxonrate").Value
                            taxn1 = ft1.Fields("taxonfree").Value
                            fincstg = ft1.Fields("calculateon").Value

                            ' Base 1 is purchase rate times quantity: billed only, or billed plus
                            ' free when taxonfree is nonzero. taxn stays at the billed value
                            ' either way, and the discount is the line's discount percent of it
                            ' unless disc is positive. Rate 10, billed 100, free 10, taxonfree 1
                            ' and a 5% discount give base 1100 and discount 50.
                            If basicamt = 1 Then
                                If taxn1 = 0 Then
                                    finbasicamt = purrate * bqty
                                    taxn = purrate * bqty
                                Else
                                    finbasicamt = purrate * (bqty + fqty)
                                    taxn = purrate * (bqty)
                                End If

                                If disc > 0 Then
                                    tdis = disc
                                Else
                                    tdis = taxn * dpercent / 100
                                End If

                            ElseIf basicamt = 2 Then
                                ' Base 2 is MRP times quantity, with no discount.
                                If taxn1 = 0 Then
                                    finbasicamt = linemrp * bqty
                                Else
                                    finbasicamt = linemrp * (bqty + fqty)
                                End If
                                tdis = 0
                            ElseIf basicamt = 3 Then
                                ' Base 3 first removes this row's own percent from MRP, again with
                                ' no discount: MRP 112 at 12% for 10 units gives 100/112 × 112 ×
                                ' 10 = 1000.
                                If taxn1 = 0 Then
                                    finbasicamt = (100 / (100 + Val(ft1.Fields("percent").Value))) * linemrp * bqty
                                Else
                                    finbasicamt = (100 / (100 + Val(ft1.Fields("percent").Value))) * linemrp * (bqty + fqty)
                                End If
                                tdis = 0
                            End If

                            ' Unless calculateon is 2, the previous plan row's tax (sur1) is added
                            ' to the base, so the next tax is charged on the first; base 1000 plus
                            ' an earlier 120 gives 1120.
                            If fincstg = 2 Then
                                finbasicamt = finbasicamt
                            Else
                                finbasicamt = finbasicamt + sur1
                            End If

                            If Not srrate = 0 Then
                                finbasicamt = finbasicamt + (srrate * bqty)
                            End If
                            If massdiscper > 0 Then
                                tdis = tdis - (tdis * massdiscper / 100)
                            End If

                            ' sur1 is cleared so it holds only this row's tax.
                            sur1 = 0

                            taxvalue = finbasicamt
                            fincgstsurr = taxvalue
                            ' Rows with a negative percent are skipped entirely and post nothing
                            ' to any account.
                            If Val(ft1.Fields("percent").Value) >= 0 Then
                                ' taxsur 2 charges this row on the tax already accumulated for the
                                ' line (dis) instead of on the base.
                                If ft1.Fields("taxsur").Value = 2 Then
                                    fincgstsurr = dis
                                End If
                                ' afterbefore 1 charges on the amount less discount. With base
                                ' 1000, discount 50 and 12%, the tax is (1000 - 50) × 12 / 100 =
                                ' 114, so sur1 becomes 114 and taxonamt 950.
                                If ft1.Fields("afterbefore").Value = 1 Then

                                    ' taxsur 3 is a deduction: it lowers taxvalue and adds to
                                    ' lessamt and dedamt. sur1 stays 0 and taxonamt keeps the
                                    ' previous row's value, so the account posting below gets no
                                    ' tax for this row.
                                    If ft1.Fields("taxsur").Value = 3 Then
                                        lessamt = dis - lessamt + ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                        dedamt = dedamt + ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                        taxvalue = taxvalue - ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                    Else
                                        dis = dis - lessamt + ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                        sur1 = sur1 + ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                        taxvalue = taxvalue + ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                        taxonamt = fincgstsurr - tdis

                                    End If
                                Else
                                    ' Any other afterbefore charges on the full amount before
                                    ' discount: base 1000 at 12% gives tax 120 and taxonamt 1000.
                                    If ft1.Fields("taxsur").Value = 3 Then
                                        lessamt = dis - lessamt + ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                        dedamt = dedamt + ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100
                                        taxvalue = taxvalue - ((fincgstsurr - tdis) * ft1.Fields("percent").Value) / 100

                                    Else
                                        dis = dis - lessamt + ((fincgstsurr) * ft1.Fields("percent").Value) / 100
                                        sur1 = sur1 + ((fincgstsurr) * ft1.Fields("percent").Value) / 100
                                        taxvalue = taxvalue + ((fincgstsurr) * ft1.Fields("percent").Value) / 100
                                        taxonamt = fincgstsurr
                                    End If
                                End If

                                If ft1.Fields("taxsur").Value = 1 Then
                                    fincgstsurr = taxvalue
                                ElseIf ft1.Fields("taxsur").Value = 3 Then
                                    fincgstsurr = taxvalue
                                End If

                                lasttaxsurrdefault = 0

                                ' Finds this row's tax account by comparing each tax account's
                                ' pname with tx, so the match is by name, not code. A match adds
                                ' to the per-commodity, supplier and report accumulators at its
                                ' index, and the scan leaves i1 at the tax account count plus one.
                                i1 = 1
                                If ftp.RecordCount > 0 Then
                                    ftp.MoveFirst()
                                End If
                                Do While ftp.EOF = False
                                    If ft1.Fields("tx").Value = ftp.Fields("pname").Value Then

                                        ' Format rounds to two decimals and returns a string,
                                        ' which VB adds numerically to the Double from Val, so
                                        ' each posting is rounded before it is summed.
                                        lasttaxsurrfin(i1) = Val(lasttaxsurrfin(i1)) + Format(Val(sur1), "########0.00")
                                        lasttaxamtfin(i1) = Val(lasttaxamtfin(i1)) + Format(Val(taxonamt), "########0.00")
                                        ' The line's net (total less discount) is added once per
                                        ' plan row that posts to this account, so two rows of one
                                        ' plan on the same account add it twice.
                                        lasttaxamtafsur(i1) = Val(lasttaxamtafsur(i1)) + (ft7.Fields("total").Value - ft7.Fields("discountamount").Value)
                                        lasttaxonamtd(i1) = Val(lasttaxonamtd(i1)) + (ft7.Fields("total").Value - ft7.Fields("discountamount").Value)
                                        lasttaxpartd(i1) = Val(lasttaxpartd(i1)) + Format(Val(taxonamt), "########0.00")
                                        lasttaxsurd(i1) = Val(lasttaxsurd(i1)) + Format(Val(sur1), "########0.00")
                                        lasttaxsurrall2(i1) = Val(lasttaxsurrall2(i1)) + Format(Val(sur1), "########0.00")
                                        lasttaxsurrall1(i1) = Val(lasttaxsurrall1(i1)) + Format(Val(taxonamt), "########0.00")
                                        lasttaxsurrall(i1) = Val(lasttaxsurrall(i1)) + (ft7.Fields("total").Value - ft7.Fields("discountamount").Value)
                                    End If
                                    i1 = i1 + 1
                                    ftp.MoveNext()
                                Loop
                            End If
                            ft1.MoveNext()

                        Loop
                        ft7.MoveNext()

                    Loop

                    ' Writes the commodity's three columns per tax account, starting at column 8,
                    ' and adds the rounded charged-on amounts and tax into the row totals.
                    ts = ch3
                    j = 1
                    j3 = j
                    Do While j3 < i1

                        myform.MSHFlexGrid1.set_TextMatrix(i, ts + j, Format(Val(lasttaxamtafsur(j3)), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 1, Format(Val(lasttaxamtfin(j3)), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 2, Format(Val(lasttaxsurrfin(j3)), "########0.00"))
                        rowtaxamt = rowtaxamt + Format(Val(lasttaxsurrfin(j3)), "########0.00")
                        rowonamt = rowonamt + Format(Val(lasttaxamtfin(j3)), "########0.00")

                        j3 = j3 + 1
                        j = j + 3
                    Loop

                    ' The last two grid columns hold the row totals. The same amounts are added to
                    ' the report and supplier totals, then cleared for the next row.
                    myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 2, Format(Val(rowonamt), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 1, Format(Val(rowtaxamt), "########0.00"))

                    totonamt = totonamt + rowonamt
                    tottaxamt = tottaxamt + rowtaxamt
                    tts3 = tts3 + rowonamt
                    tts4 = tts4 + rowtaxamt
                    rowonamt = 0
                    rowtaxamt = 0
                    ' Moves to the next row, growing Rows by one to keep its lead over i.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                End If

                T.MoveNext()
            Loop
            party.MoveNext()
        Loop

        ' A supplier's subtotal is written only when the next supplier begins, so the last
        ' supplier's subtotal is written here, under the same two-row rule.
        If destin > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "Total " & destin)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, tt1)
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, tt2)
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, tt3)
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, tts1)
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, tts2)
            myform.MSHFlexGrid1.set_TextMatrix(i, 6, tts6)
            myform.MSHFlexGrid1.set_TextMatrix(i, 7, tts5)
            myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 2, Format(Val(tts3), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 1, Format(Val(tts4), "########0.00"))
            ts = 7
            j = 1
            j3 = j
            Do While j3 < i1
                myform.MSHFlexGrid1.set_TextMatrix(i, ts + j, Format(Val(lasttaxonamtd(j3)), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 1, Format(Val(lasttaxpartd(j3)), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 2, Format(Val(lasttaxsurd(j3)), "########0.00"))
                j3 = j3 + 1
                j = j + 3
            Loop
            i = i + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        End If

        ' The G.Total row paints columns 1 to 7 yellow, but not column 0.
        For ch3 = 1 To 7
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.col = ch3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        Next
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "G.Total")
        ' Quantity totals use one decimal and money totals two.
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(totNET), "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(totFREE), "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(totexc), "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(totTAXABLE), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(totDIS), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(fintotfinbasicamtfinstot), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(totfinstot), "########0.00"))
        If ftp.RecordCount > 0 Then
            ftp.MoveFirst()
        End If
        ' Per-account grand totals come from the never-reset all arrays, in the same three-column
        ' groups. The placement relies on ts being 7, as the row and subtotal writers leave it.
        j = 1
        j3 = 1
        Do While ftp.EOF = False
            myform.MSHFlexGrid1.set_TextMatrix(i, ts + j, Format(Val(lasttaxsurrall(j3)), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 1, Format(Val(lasttaxsurrall1(j3)), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, ts + j + 2, Format(Val(lasttaxsurrall2(j3)), "########0.00"))
            ftp.MoveNext()
            j = j + 3
            j3 = j3 + 1
        Loop
        ' The last two columns take the report totals of charged-on amounts and tax.
        myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 2, Format(Val(totonamt), "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(i, myform.MSHFlexGrid1.get_Cols - 1, Format(Val(tottaxamt), "########0.00"))

        ' The form is shown only after the grid is complete. The progress window is then closed,
        ' the run is logged with the caption and at most 200 characters of the label, and the
        ' connection is closed.
        myform.Show()
        Call pmsCloseProcess(ProcessId)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If Mycn.State = 1 Then
            Mycn.Close()
        End If

    End Sub


End Class
