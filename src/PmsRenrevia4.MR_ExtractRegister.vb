Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with a stock register that has one block per product code. Each
    ''' block has a yellow heading row, then an opening row at cdt1 where one is needed, then one
    ''' row per sale or pack line in the range showing inward, outward and closing quantities, then
    ''' a closing row at cdt2 where one is needed. A bold Total row follows any block with more than
    ''' one detail row. P_TPROD1, P_TPROD2 and P_TPROD3 are split on commas and read by the same
    ''' index, so each list needs an entry for every product code.
    ''' </summary>
    Public Sub MR_ExtractRegister(ByVal myform As Object, ByVal constring As String, _
                                  ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                  ByVal cdt1 As Date, ByVal cdt2 As Date, _
                                  ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, _
                                  ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, _
                                  ByVal chkval As Boolean, ByVal P_TPROD3 As String, _
                                  ByVal trnsdt As Boolean, ByVal G_DWN1 As String, ByVal G_DWN2 As String, _
                                  ByVal LoginOperator As String, _
                                  Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                                  Optional ByVal letterformat As Integer = 0)

        ' A connection or register query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (an empty balance query, a field the row does not carry) is skipped.
        On Error GoTo 0
        Dim errlog As New clsPmsErrorLog
        ' One connection serves every query in the method. It stays open until the grid is
        ' complete and is closed only on the normal path near the end.
        Dim frptcon As New Connection
        frptcon.Open(constring)
        Dim j As Object
        j = 0
        Dim tmpgrpcnt As Object
        Dim invno, csno, newkey, oldkey, cdtbal As Object
        Dim atm, btm As Object
        Dim invdt1, invdt2, orddt1, orddt2, unitval As Object
        Dim cont, tinqty, toutqty, mnopno, prncnt As Object
        Dim i As Object
        Dim cdt As Date, orddt As Date, lastdt As Date, opdt As Date
        Dim intnoofcols As Integer, intnoofrows As Integer, intcnt As Integer
        Dim rflno As Integer, flno As Integer
        Dim tmpstr As String
        Dim tmpstr1 As String
        Dim flref As Long, cntprncrow As Long
        Dim newentry As Boolean = False
        Dim tmpsql1 As String, tmpsql1e As String, tmpsql1s As String, tmpsql1c As String, _
            tmpsql2 As String, tmpsql3 As String, tmpsql4 As String, tmpsql5 As String, _
            tmpsql6 As String, tmpsql7 As String, tmpsql8 As String, tmpsql9 As String, _
            tmpsql10 As String, tmpsql11 As String, tmpsql12 As String, tmpsql13 As String, _
            tmpsql14 As String, tmpsql15 As String, tmpsql16 As String, tmpsql17 As String, _
            tmpsql18 As String, tmpsql19 As String, tmpsql20 As String, tmpsql21 As String, _
            tmpsql22 As String, tmpsql23 As String, tmpsqlop As String
        ' qtyopbal is the running balance in base units. calqtyopbal is the closing balance after
        ' the current row's outward quantity. Both are reset to 0 for each product.
        Dim calqtyopbal As Double, qtyopbal As Double
        Dim tmpsql1h As String, fromdt As String, todt As String, alpno As String, dtval As String
        ' mpno holds the product codes, mpno2 holds the heading texts and mpno3 holds the unit
        ' divisors. All three come from the comma-separated parameters and are read together by
        ' index i.
        Dim mpno() As String
        Dim mpno2() As String
        Dim mpno3() As String
        Dim rs As New Recordset
        Dim rs1 As New Recordset
        Dim rsstk As New Recordset
        Dim rstmpbal As New Recordset
        Dim rsop As New Recordset
        Dim rsminv As New Recordset
        Dim rs6 As New Recordset
        Dim rs7 As New Recordset
        Dim rs8 As New Recordset
        Dim rs9 As New Recordset
        Dim rs10 As New Recordset
        Dim rs11 As New Recordset
        Dim rs12 As New Recordset
        Dim rs13 As New Recordset
        Dim rs14 As New Recordset
        Dim rs15 As New Recordset
        Dim rs16 As New Recordset
        Dim rs17 As New Recordset
        Dim rs18 As New Recordset
        Dim rs19 As New Recordset
        Dim rs20 As New Recordset
        Dim rs21 As New Recordset
        Dim rs22 As New Recordset
        Dim rs23 As New Recordset
        Dim rs24 As New Recordset
        Dim rs25 As New Recordset
        Dim rs26 As New Recordset
        ' A letterformat of 0 shows the form. Any other value hides it, but the grid is still
        ' filled in the same way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The header label is made bold, and the date range on it is written as dd/MM/yy. The SQL
        ' below takes the caller's p_Dt1 and p_Dt2 text as it is, so those strings must already be
        ' in a form Access can read inside # delimiters.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| EXTRACT OF WAREHOUSE STOCK REGISTER ||"
        myform.Label3.Text = "EXTRACT OF WAREHOUSE STOCK REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        rsstk = Nothing
        rsstk = New Recordset
        ' This query runs before error trapping is turned off, so a connection or SQL failure here
        ' reaches the caller. Its only use is to count godowns, which decides whether the grid
        ' gets a GODOWN column and whether the register queries filter and return godown names.
        rsstk.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", frptcon, CursorTypeEnum.adOpenStatic)
        ' From here until the register query opens, failing statements are skipped rather than
        ' raised.
        On Error Resume Next
        ' A static cursor gives a real RecordCount. So tmpgrpcnt is the number of godown rows, and
        ' 0 means the grid has no godown column.
        If rsstk.RecordCount > 0 Then
            tmpgrpcnt = 0
            tmpgrpcnt = rsstk.RecordCount
        Else
            tmpgrpcnt = 0
        End If
        ' Header captions are stored from index 1. intnoofcols ends at 10, or at 11 when godowns
        ' exist, and the array also gives that count to set_Cols.
        Dim tstr(100) As Object
        intnoofcols = 1 : tstr(intnoofcols) = "INV DATE"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "OP BAL"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "IN QTY"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "QRO NO"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "QRO DATE"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "MRO NO"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "MRO DATE"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "INV NO"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "QTY"
        intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "CLOSING QTY"
        ' The eleventh caption is added only when at least one godown exists. The godown column
        ' width set below and the godown cell written for each detail row follow the same test.
        If Val(tmpgrpcnt) > 0 Then
            intnoofcols = intnoofcols + 1 : tstr(intnoofcols) = "GODOWN"
        End If
        ' Three rows are created: row 0 is the header, row 1 stays blank, and row 2 is the first
        ' row written, because intnoofrows starts at 2.
        myform.MSHFlexGrid1.rows = 3
        myform.MSHFlexGrid1.set_Cols(intnoofcols)
        ' Caption index intcnt goes to grid column intcnt - 1, because the array is 1-based and
        ' grid columns are 0-based.
        For intcnt = 1 To intnoofcols
            myform.MSHFlexGrid1.set_TextMatrix(0, intcnt - 1, tstr(intcnt).ToString)
        Next
        ' Alignment 1 is the grid's left-centre setting and 7 is its right-centre setting. The
        ' date and text columns are left-aligned, while the quantity columns OP BAL, IN QTY, QTY
        ' and CLOSING QTY are right-aligned.
        myform.MSHFlexGrid1.set_Colwidth(0, 2500) : myform.MSHFlexGrid1.set_ColAlignment(0, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_Colwidth(1, 1000) : myform.MSHFlexGrid1.set_ColAlignment(1, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        myform.MSHFlexGrid1.set_Colwidth(2, 1000) : myform.MSHFlexGrid1.set_ColAlignment(2, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
        myform.MSHFlexGrid1.set_Colwidth(8, 1000) : myform.MSHFlexGrid1.set_ColAlignment(8, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        If Val(tmpgrpcnt) > 0 Then
            myform.MSHFlexGrid1.set_Colwidth(10, 2000) : myform.MSHFlexGrid1.set_ColAlignment(10, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
        End If
        ' Only the caption row is fixed, so the blank row 1 and all data rows scroll.
        myform.mshflexgrid1.fixedrows = 1
        With myform
            intcnt = 1
            alpno = P_TPROD1
            ' Each element of the split becomes the IN(...) list for one pass of the product loop.
            ' A code list with no commas gives exactly one pass.
            mpno = Split(P_TPROD1, ",")
            mpno2 = Split(P_TPROD2, ",")
            mpno3 = Split(P_TPROD3, ",")
            flref = 1000 : prncnt = prncnt + 1
            flno = flno + 1
            cntprncrow = flno
            tmpstr = "Extract Register From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(cntprncrow) = 1 Then
            End If
            tmpstr1 = "Gathering Information....."
            ' intnoofrows always points at the last grid row, which is empty and waiting to be
            ' filled. Each write is followed by intnoofrows = rows and rows = rows + 1, which
            ' keeps this rule.
            intnoofrows = 2
            ' The loop runs once per product code, from element 0 to UBound. The yellow heading
            ' and the opening, detail and closing rows for that code are all written inside this
            ' pass.
            For i = 0 To UBound(mpno)
                ' P_TPROD1 is overwritten with the single current code. Every query built in this
                ' pass filters on it.
                P_TPROD1 = mpno(i)
                ' The balances start at 0 for each product. The opening query for the product's
                ' first invoice date then replaces qtyopbal.
                qtyopbal = 0 : calqtyopbal = 0
                tmpsql1 = ""
                ' With godowns present, both register queries also filter on G_DWN2 and return
                ' godownname for the extra column. Without godowns, they leave the godown table
                ' out altogether.
                If Val(tmpgrpcnt) > 0 Then
                    ' Sale lines are reached from orderin through quotation (joined as text with
                    ' cstr on orderin.sno) and sale.lrno. The WHERE clause tests saledetail and
                    ' sale columns, so order rows with no matching sale line in the range drop
                    ' out, and every row returned is a sale line.
                    tmpsql1 = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname," & _
                                      "quotation.invno as qinv,quotation.invdate as qdate," & _
                                      "sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty," & _
                                      "sale.invno,sale.csno,sale.invdate,godown.godownname  " & _
                                      "from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation " & _
                                      "on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
                                      " left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product " & _
                                      "on orderindetail.pno1=product.pno1) left join godown on saledetail.godownname=godown.godownname " & _
                                              " where saledetail.pno1 in(" & P_TPROD1 & ") and godown.godownname in (" & G_DWN2 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                                                 " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname," & _
                                                 "quotation.invno,quotation.invdate ,sale.invno,sale.csno,sale.invdate,godown.godownname "
                    ' The pack side mirrors the sale query. Its outward quantity is quantity +
                    ' freequantity + repqty - convqty.
                    tmpsql1e = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname," & _
                                       "quotation.invno as qinv,quotation.invdate as qdate," & _
                                       "sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty," & _
                                       "pack.invno,pack.csno,pack.invdate,godown.godownname  " & _
                                       "from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation " & _
                                       "on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
                                       " left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product " & _
                                       "on orderindetail.pno1=product.pno1) left join godown on packdetail.godownname=godown.godownname " & _
                                               "where packdetail.pno1 in(" & P_TPROD1 & ") and godown.godownname in (" & G_DWN2 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                                                 " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname," & _
                                                 "quotation.invno,quotation.invdate ,pack.invno,pack.csno,pack.invdate,godown.godownname order by invdate,csno,orddate2,sno2"
                    ' UNION ALL keeps a sale row and a pack row even when all their values match.
                    ' The trailing ORDER BY sorts the combined result by invdate, csno, orddate2
                    ' and sno2, which gives the detail rows their date order.
                    tmpsql1 = tmpsql1 & " union all " & tmpsql1e
                Else
                    ' This is the same sale query as above, but without the godown join, filter or
                    ' column.
                    tmpsql1 = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname," & _
                                       "quotation.invno as qinv,quotation.invdate as qdate," & _
                                       "sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty," & _
                                       "sale.invno,sale.csno,sale.invdate  " & _
                                       "from ((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation " & _
                                       "on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
                                       " left join saledetail on (sale.invno=saledetail.invno and orderindetail.pno1=saledetail.pno1))left join product " & _
                                       "on orderindetail.pno1=product.pno1" & _
                                       " where saledetail.pno1 in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                                       " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname," & _
                                       "quotation.invno,quotation.invdate ,sale.invno,sale.csno,sale.invdate "
                    tmpsql1e = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname," & _
                                       "quotation.invno as qinv,quotation.invdate as qdate," & _
                                       "sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty," & _
                                       "pack.invno,pack.csno,pack.invdate  " & _
                                       "from ((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation " & _
                                       "on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
                                       " left join packdetail on (pack.invno=packdetail.invno and orderindetail.pno1=packdetail.pno1))left join product " & _
                                       "on orderindetail.pno1=product.pno1" & _
                                               " where packdetail.pno1 in(" & P_TPROD1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                                                 " group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname," & _
                                                 "quotation.invno,quotation.invdate ,pack.invno,pack.csno,pack.invdate order by invdate,csno,orddate2,sno2"
                    ' Both halves of this union lack godownname, which matches the grid having no
                    ' GODOWN column in this case.
                    tmpsql1 = tmpsql1 & " union all " & tmpsql1e
                End If
                rs = Nothing
                rs = New Recordset
                ' Error trapping is off while the register query opens, so a bad product code or
                ' date text raises to the caller instead of leaving rs unopened.
                On Error GoTo 0
                rs.Open(tmpsql1, frptcon, CursorTypeEnum.adOpenStatic)
                dtval = ""
                ' With rows, dtval takes the first (earliest) invoice date. With none, it falls
                ' back to cdt1.
                If rs.RecordCount > 0 Then
                    dtval = Format(CDate(rs.Fields("invdate").Value), "MM/dd/yy")
                Else
                    dtval = Format(cdt1, "MM/dd/yy")
                    cdt = cdt2
                End If
                fromdt = dtval
                ' A product with no sale or pack lines in the range is still listed only when
                ' trnsdt is False. When trnsdt is True, rs stays empty and the product gets no
                ' rows at all.
                If Not trnsdt Then
                    If rs.RecordCount = 0 Then
                        opdt = cdt1
                        If Val(tmpgrpcnt) > 0 Then
                            ' The placeholder query returns one row per product code, with zero
                            ' quantities, blank text fields and invdate set to cdt1. It has no
                            ' qinv or qdate fields, so the reads of those fields below fail and
                            ' are skipped.
                            tmpsql1 = "Select '' as sno2,'' as orddate2,'' as sno,'' as orddate,product.pno1,Product.saleableno,product.pname,0 as ordqty,0 as outqty,'' as  invno,'' as  csno,#" & Format(opdt, "MM/dd/yy") & "# as  invdate,'' as godownname from product where Product.pno1 in(" & P_TPROD1 & ")"
                        Else
                            tmpsql1 = "Select '' as sno2,'' as orddate2,'' as sno,'' as orddate,product.pno1,Product.saleableno,product.pname,0 as ordqty,0 as outqty,'' as  invno,'' as  csno,#" & Format(opdt, "MM/dd/yy") & "# as  invdate from product where Product.pno1 in(" & P_TPROD1 & ")"
                        End If
                        rs = Nothing
                        rs = New Recordset
                        rs.Open(tmpsql1, frptcon, CursorTypeEnum.adOpenStatic)
                        ' newentry marks the product as a placeholder. If its opening row is
                        ' written, the detail row is skipped and control jumps straight to the
                        ' closing-row check.
                        newentry = True
                    End If
                End If
                ' While the grid is filled, failing statements are skipped. An example is reading
                ' a field on an empty recordset, which leaves the variable it would have set
                ' unchanged.
                On Error Resume Next
                ' csno holds the date text of the previous row and oldkey holds the previous row's
                ' inward key. Clearing them makes the first row of each product start a new date.
                invno = "" : csno = "" : newkey = "" : oldkey = ""
                If rs.RecordCount > 0 Then
                    Do While Not rs.EOF
                        ' cdtbal is the row's invoice date as MM/dd/yy text. This is the form used
                        ' inside the # literals of the balance and inward queries.
                        cdtbal = Format(CDate(rs.Fields("invdate").Value), "MM/dd/yy")
                        invno = cdtbal
                        ' The opening balance is recomputed only when the row's date differs from
                        ' the previous row's date. Later rows on the same date keep the running
                        ' balance carried from the row before.
                        If invno <> csno Then
                            ' opening balance up to the invoice date
                            tmpsql1s = "select prodstockopening.PNO1,sum(quantity+quantityfree) as temp from prodstockopening inner join product on prodstockopening.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and prodstockopening.PNO1 IN(" & P_TPROD1 & ")  GROUP BY prodstockopening.PNO1"
                            ' Each subquery yields PNO1 and a signed temp. Purchases, credits,
                            ' transfers in, surplus, replacements in, releases, challans (less
                            ' convqty), sales returns, transfer-out returns, pack returns and
                            ' processing outputs add stock. Hold, sale, sample, transfer out,
                            ' debit, purchase return, transfer-in return, breakage, shortage,
                            ' replacement out, pack and processing inputs subtract through the
                            ' *(-1) factor.
                            tmpsql1c = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate < # " & cdtbal & "#  GROUP BY purchasedetail.PNO1"
                            tmpsql2 = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") AND  credit.creditdate < # " & cdtbal & "#  and creditdetail.status='F' GROUP BY creditdetail.PNO1"
                            tmpsql3 = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") AND  (sdate < # " & cdtbal & "#  ) GROUP BY transferindetail.PNO1"
                            tmpsql4 = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#   GROUP BY holddetail.PNO1"
                            tmpsql5 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#  GROUP BY surplusdetail.PNO1"
                            tmpsql6 = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") AND sale.invdate < # " & cdtbal & "#   GROUP BY saledetail.PNO1"
                            tmpsql7 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & cdtbal & "#  )GROUP BY sampledetail.PNO1"
                            tmpsql8 = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#  GROUP BY transferoutdetail.PNO1"
                            ' Credit, debit and replacement-in lines count only with status 'F'.
                            ' The same rule applies to the return tables below.
                            tmpsql9 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & cdtbal & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"
                            tmpsql10 = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & cdtbal & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"
                            tmpsql11 = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & cdtbal & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"
                            tmpsql12 = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#   GROUP BY breakagedetail.PNO1"
                            tmpsql13 = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & cdtbal & "#  ) GROUP BY shortagedetail.PNO1"
                            tmpsql14 = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & cdtbal & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"
                            tmpsql15 = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#   GROUP BY replaceoutdetail.PNO1"
                            tmpsql16 = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#  GROUP BY releasedetail.PNO1"
                            tmpsql17 = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#   GROUP BY packdetail.PNO1"
                            tmpsql18 = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & cdtbal & "#   GROUP BY challandetail.PNO1"
                            tmpsql19 = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#  ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
                            tmpsql20 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & cdtbal & "#  ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"
                            ' Pack returns count only against pack invoices dated before cdtbal
                            ' whose convert flag is false.
                            tmpsql21 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE  (invdate < # " & cdtbal & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"
                            tmpsql22 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & cdtbal & "#  GROUP BY outPNO1"
                            tmpsql23 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & cdtbal & "#  GROUP BY inPNO1"
                            ' UNION ALL keeps every signed subtotal, even when two tables give the
                            ' same amount. A plain UNION would merge equal rows and lose stock.
                            tmpsql1h = tmpsql1s & " union all " & tmpsql1c & " Union all " & tmpsql2 & " Union all " & tmpsql3 & " Union all " & tmpsql4 & " Union all " & tmpsql5 & " Union all " & tmpsql6 & " Union all " & tmpsql7 & " Union all " & tmpsql8 & " Union all " & tmpsql9 & " Union all " & tmpsql10 & " Union all " & tmpsql11 & " Union all " & tmpsql12 & " Union all " & tmpsql13 & " Union all " & tmpsql14 & " Union all " & tmpsql15 & " Union all " & tmpsql16 & " Union all " & tmpsql17 & " Union all " & tmpsql18 & " Union all " & tmpsql19 & " Union all " & tmpsql20 & " Union all " & tmpsql21 & " Union all " & tmpsql22 & " Union all " & tmpsql23
                            ' Summing the signed subtotals per PNO1 gives the balance before the
                            ' date. For example, an opening stock of 100 plus purchases of 40
                            ' minus sales of 30 gives op_qty = 110.
                            tmpsqlop = "select PNO1,sum(temp) as op_qty from (" & tmpsql1h & ") GROUP BY PNO1 "
                            If rstmpbal.State = 1 Then rstmpbal.Close()
                            rstmpbal = Nothing
                            rstmpbal = New Recordset
                            ' Error trapping is off only while the balance query opens, so
                            ' malformed SQL raises to the caller. Trapping resumes right after.
                            On Error GoTo 0
                            rstmpbal.Open(tmpsqlop, frptcon, CursorTypeEnum.adOpenStatic)
                            On Error Resume Next
                            qtyopbal = 0
                            ' When the product has no movements, the recordset is empty and the
                            ' field reads fail and are skipped. qtyopbal then stays at the 0 set
                            ' just above.
                            If Not IsDBNull(rstmpbal.Fields("op_qty").Value) Then
                                qtyopbal = Val(rstmpbal.Fields("op_qty").Value)
                            End If
                            ' fromdt becomes the invoice date, so the inward query below covers
                            ' that single day.
                            fromdt = cdtbal
                        End If
                        ' Saving the date text here lets the next row detect whether its date has
                        ' changed.
                        csno = cdtbal
                        todt = Format(CDate(rs.Fields("invdate").Value), "MM/dd/yy")
                        If rsop.State = 1 Then rsop.Close()
                        ' Inward quantity for the row is purchases (billed + free + replacement)
                        ' plus challan quantities (billed + free - convqty) dated between fromdt
                        ' and todt. The two sources are added per PNO1.
                        tmpsql1c = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate between # " & fromdt & "# and # " & todt & "#  GROUP BY purchasedetail.PNO1"
                        tmpsql18 = "select PNO1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno WHERE challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & fromdt & "# and # " & todt & "#   GROUP BY PNO1"
                        tmpsql18 = "select PNO1,sum(temp) as temp from (" & tmpsql1c & " union all " & tmpsql18 & ") GROUP BY PNO1"
                        rsminv = Nothing
                        rsminv = New Recordset
                        ' The inward query opens with trapping off, so an SQL failure raises.
                        ' Trapping is restored right after.
                        On Error GoTo 0
                        rsminv.Open(tmpsql18, frptcon, CursorTypeEnum.adOpenStatic)
                        On Error Resume Next
                        ' atm is compared with btm, the previous pass's heading text. The first
                        ' row of a product with a new heading starts a new block.
                        atm = mpno2(i)
                        ' The comparison is by heading text. Two consecutive codes with the same
                        ' mpno2 text therefore share one block and one running total.
                        If atm <> btm Then
                            ' The previous block gets a bold Total row only when it wrote more
                            ' than one detail row. Its IN QTY total goes in column 2 and its QTY
                            ' total in column 8, with three decimals when chkval is set.
                            If cont > 1 Then
                                .MSHFlexGrid1.row = intnoofrows
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, "Total")
                                .MSHFlexGrid1.row = intnoofrows
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellFontBold = True
                                If chkval Then
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, Format(Val(tinqty), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, Val(tinqty))
                                End If
                                .MSHFlexGrid1.row = intnoofrows
                                .MSHFlexGrid1.col = 8
                                .MSHFlexGrid1.cellFontBold = True
                                If chkval Then
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, Format(Val(toutqty), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, Val(toutqty))
                                End If
                                intnoofrows = .MSHFlexGrid1.rows
                                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            End If
                            ' The per-block inward total, outward total and detail-row count start
                            ' again at 0 for the new heading.
                            tinqty = 0 : toutqty = 0 : cont = 0
                            invdt1 = "" : invdt2 = "" : orddt1 = "" : orddt2 = ""
                            intcnt = 0
                            .MSHFlexGrid1.row = intnoofrows
                            .MSHFlexGrid1.col = intcnt
                            ' Setting row and col first makes cellBackcolor apply to the single
                            ' heading cell in column 0.
                            .MSHFlexGrid1.cellBackcolor = Color.Yellow
                            ' Single quotes are stripped from the heading text before it is shown.
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Replace(mpno2(i), "'", ""))
                            intnoofrows = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            ' mnopno records the row right after the heading. The opening-row test
                            ' below recognises a block's first data row by this number.
                            mnopno = Val(intnoofrows)
                        End If
                        ' btm keeps the current heading, so later rows of the same product do not
                        ' start another block.
                        btm = mpno2(i)
                        intcnt = 0
                        ' An opening row dated cdt1 is written only on the block's first data row,
                        ' and only when that row's invoice date is not cdt1. When the first
                        ' invoice falls on cdt1, its own OP BAL column already shows the opening.
                        If intnoofrows = Val(mnopno) And cdt1 <> CDate(rs.Fields("invdate").Value).Date Then
                            ' opening row of the product
                            If chkval Then
                                ' With chkval set, quantities are divided by the product's mpno3
                                ' entry and shown with three decimals. For example, 120 divided by
                                ' 12 shows as 10.000. An entry of 0, or one that is not numeric,
                                ' shows 0.000 instead.
                                If Val(mpno3(i)) > 0 Then
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, Format(cdt1, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 1, Format(qtyopbal / Val(mpno3(i)), "########0.000"))
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 3, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 5, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 7, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 9, Format(qtyopbal / Val(mpno3(i)), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, Format(cdt1, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 1, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 3, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 5, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 7, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 9, "0.000")
                                End If
                            Else
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, Format(cdt1, "dd/MM/yy"))
                                ' Without chkval, the raw base-unit balance is written in both OP
                                ' BAL and CLOSING QTY, with 0 for both quantity columns.
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 1, qtyopbal)
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, 0)
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 3, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 4, "-")
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 5, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 6, "-")
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 7, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, 0)
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 9, qtyopbal)
                            End If
                            intnoofrows = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            ' A placeholder product has no real detail. It keeps its balance and
                            ' divisor for the closing row, sets lastdt to Date.MinValue so that
                            ' the closing row is written, and skips the detail row.
                            If newentry Then
                                calqtyopbal = qtyopbal
                                unitval = Val(mpno3(i))
                                lastdt = Date.MinValue
                                GoTo NextRecord
                            End If
                        End If
                        ' lastdt tracks the last real row's date. The closing-row test compares it
                        ' with cdt2.
                        lastdt = CDate(rs.Fields("invdate").Value)
                        If Not IsDBNull(rs.Fields("invdate").Value) Then
                            invdt1 = Format(CDate(rs.Fields("invdate").Value), "dd/MM/yy")
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Format(CDate(rs.Fields("invdate").Value), "dd/MM/yy"))
                            invdt2 = Format(CDate(rs.Fields("invdate").Value), "dd/MM/yy")
                            cdt = CDate(rs.Fields("invdate").Value)
                        Else
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "")
                            cdt = Date.MinValue
                        End If
                        intcnt = intcnt + 1
                        ' Column 1 shows the balance before this row's inward and outward
                        ' quantities are applied.
                        If chkval Then
                            If Val(mpno3(i)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Format(qtyopbal / Val(mpno3(i)), "########0.000"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, qtyopbal)
                        End If
                        intcnt = intcnt + 1
                        ' The key joins the row's date text with the day's inward total. A later
                        ' row with the same date and the same non-zero total matches oldkey, so
                        ' that inward quantity is neither added nor shown a second time.
                        newkey = .MSHFlexGrid1.get_TextMatrix(intnoofrows, 0).ToString & rsminv.Fields("temp").Value.ToString
                        If newkey <> oldkey Or Val(rsminv.Fields("temp").Value.ToString) = 0 Then
                            If rsminv.State = 1 Then
                                If rsminv.RecordCount > 0 Then
                                    If Not IsDBNull(rsminv.Fields("temp").Value) Then
                                        ' The balance grows by the raw base-unit inward quantity,
                                        ' even when chkval divides the value on screen. When the
                                        ' divisor is not positive, the balance still grows, but
                                        ' 0.000 is shown and tinqty is not increased.
                                        qtyopbal = qtyopbal + Val(rsminv.Fields("temp").Value.ToString)
                                        If chkval Then
                                            If Val(mpno3(i)) > 0 Then
                                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Format(Val(rsminv.Fields("temp").Value / Val(mpno3(i))), "########0.000"))
                                                tinqty = Val(tinqty) + Val(rsminv.Fields("temp").Value / Val(mpno3(i)))
                                            Else
                                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "0.000")
                                            End If
                                        Else
                                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Val(rsminv.Fields("temp").Value.ToString))
                                            tinqty = Val(tinqty) + Val(rsminv.Fields("temp").Value.ToString)
                                        End If
                                    Else
                                        If chkval Then
                                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "0.000")
                                        Else
                                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, 0)
                                        End If
                                    End If
                                Else
                                    If chkval Then
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "0.000")
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, 0)
                                    End If
                                End If
                            Else
                                If chkval Then
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "0.000")
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, 0)
                                End If
                            End If
                        End If
                        ' oldkey is updated after the check, so it always holds the key of the row
                        ' just written.
                        oldkey = .MSHFlexGrid1.get_TextMatrix(intnoofrows, 0).ToString & rsminv.Fields("temp").Value.ToString
                        intcnt = intcnt + 1
                        ' Columns 3 to 6 show quotation invno, quotation invdate, orderin.refno
                        ' (selected as sno) and orderin.validdate, under the QRO NO, QRO DATE, MRO
                        ' NO and MRO DATE captions. Null dates show as "-".
                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, rs.Fields("qinv").Value)
                        intcnt = intcnt + 1
                        If Not IsDBNull(rs.Fields("qdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Format(CDate(rs.Fields("qdate").Value), "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "-")
                        End If
                        intcnt = intcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, rs.Fields("sno").Value)
                        intcnt = intcnt + 1
                        If Not IsDBNull(rs.Fields("orddate").Value) Then
                            orddt1 = Format(CDate(rs.Fields("orddate").Value), "dd/MM/yy")
                        End If
                        If Not IsDBNull(rs.Fields("orddate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Format(CDate(rs.Fields("orddate").Value), "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "-")
                        End If
                        If Not IsDBNull(rs.Fields("orddate").Value) Then
                            orddt2 = Format(CDate(rs.Fields("orddate").Value), "dd/MM/yy")
                        End If
                        If Not IsDBNull(rs.Fields("orddate").Value) Then
                            orddt = CDate(Format(rs.Fields("orddate").Value, "dd/MM/yy"))
                        End If
                        intcnt = intcnt + 1
                        ' Column 7 shows the sale or pack invoice number, and column 8 shows that
                        ' row's outward quantity.
                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, rs.Fields("invno").Value)
                        intcnt = intcnt + 1
                        If chkval Then
                            If Val(mpno3(i)) > 0 Then
                                ' With chkval set, the outward quantity is divided by the divisor
                                ' before display and before it is added to toutqty, so the block
                                ' total is in the same units as the cells.
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Format(rs.Fields("outqty").Value / Val(mpno3(i)), "########0.000"))
                                toutqty = Val(toutqty) + Val(rs.Fields("outqty").Value / Val(mpno3(i)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Val(rs.Fields("outqty").Value.ToString))
                            toutqty = Val(toutqty) + Val(rs.Fields("outqty").Value.ToString)
                        End If
                        intcnt = intcnt + 1
                        ' The closing balance is the opening plus inward minus outward, all in
                        ' base units. For example, OP BAL 100 plus IN QTY 20 with QTY 30 gives
                        ' CLOSING QTY 90.
                        calqtyopbal = qtyopbal - Val(rs.Fields("outqty").Value.ToString)
                        If chkval Then
                            If Val(mpno3(i)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, Format(calqtyopbal / Val(mpno3(i)), "########0.000"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, calqtyopbal)
                        End If
                        ' The godown name goes in column 10, and only when the grid has a GODOWN
                        ' column.
                        If Val(tmpgrpcnt) > 0 Then
                            If Not IsDBNull(rs.Fields("godownname").Value.ToString) Then
                                intcnt = intcnt + 1
                                .MSHFlexGrid1.set_TextMatrix(intnoofrows, intcnt, rs.Fields("godownname").Value.ToString)
                            End If
                        End If
                        ' The closing balance becomes the next row's opening. A row on a new date
                        ' replaces it anyway when the balance is recomputed for that date.
                        qtyopbal = calqtyopbal
                        ' unitval keeps this product's divisor for the closing row, which is
                        ' written after the loop has moved past the last record.
                        unitval = Val(mpno3(i))
                        ' fromdt moves to the day after this invoice, so the next row's inward
                        ' query starts after the date already covered.
                        dtval = Format(CDate(rs.Fields("invdate").Value).AddDays(1), "MM/dd/yy")
                        fromdt = dtval
                        If rsop.State = 1 Then rsop.Close()
                        If rsminv.State = 1 Then rsminv.Close()
                        ' cont counts the real detail rows in the block. A Total row is written
                        ' only when it exceeds 1.
                        cont = cont + 1
                        intnoofrows = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        pmsCloseProcess(rflno)
' The jump for a placeholder product lands here, so it skips the detail row but still moves to the
' next record and reaches the closing-row check.
NextRecord:
                        rs.MoveNext()
                        ' The closing-row check runs only after the last record of the product,
                        ' once MoveNext has reached EOF.
                        If rs.EOF Then
                            ' closing row of the product
                            If cdt2 <> lastdt.Date Then
                                If chkval Then
                                    If Val(unitval) > 0 Then
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, Format(cdt2, "dd/MM/yy"))
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 1, Format(calqtyopbal / Val(unitval), "########0.000"))
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 3, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 4, "-")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 5, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 6, "-")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 7, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 9, Format(calqtyopbal / Val(unitval), "########0.000"))
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, Format(cdt2, "dd/MM/yy"))
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 1, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 3, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 4, "-")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 5, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 6, "-")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 7, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(intnoofrows, 9, "0.000")
                                    End If
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, Format(cdt2, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 1, calqtyopbal)
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, 0)
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 3, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 5, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 7, "-") : .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, 0)
                                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 9, calqtyopbal)
                                End If
                                ' Clearing newentry here stops a placeholder flag from carrying
                                ' into the next product's block.
                                newentry = False
                                intnoofrows = .MSHFlexGrid1.rows
                                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            End If
                        End If
                    Loop
                End If
                If rstmpbal.State = 1 Then rstmpbal.Close()
            Next
            ' The last block has no following heading to trigger its Total row, so the same total
            ' is written here after the product loop.
            If cont > 1 Then
                .MSHFlexGrid1.row = intnoofrows
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(intnoofrows, 0, "Total")
                .MSHFlexGrid1.row = intnoofrows
                .MSHFlexGrid1.col = 2
                .MSHFlexGrid1.cellFontBold = True
                If chkval Then
                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, Format(Val(tinqty), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 2, Val(tinqty))
                End If
                .MSHFlexGrid1.row = intnoofrows
                .MSHFlexGrid1.col = 8
                .MSHFlexGrid1.cellFontBold = True
                If chkval Then
                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, Format(Val(toutqty), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(intnoofrows, 8, Val(toutqty))
                End If
                intnoofrows = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            End If
            ' This removes the trailing empty row that the last write left behind.
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows - 1
            ' Each recordset is closed only when its State is 1 (open), so closing one that never
            ' opened raises nothing.
            If Not IsNothing(rs26) Then
                If rs26.State = 1 Then rs26.Close()
                rs26 = Nothing
            End If
            If Not IsNothing(rs9) Then
                If rs9.State = 1 Then rs9.Close()
                rs9 = Nothing
            End If
            If Not IsNothing(rs8) Then
                If rs8.State = 1 Then rs8.Close()
                rs8 = Nothing
            End If
            If Not IsNothing(rs7) Then
                If rs7.State = 1 Then rs7.Close()
                rs7 = Nothing
            End If
            If Not IsNothing(rs6) Then
                If rs6.State = 1 Then rs6.Close()
                rs6 = Nothing
            End If
            If Not IsNothing(rsminv) Then
                If rsminv.State = 1 Then rsminv.Close()
                rsminv = Nothing
            End If
            If Not IsNothing(rs1) Then
                If rs1.State = 1 Then rs1.Close()
                rs1 = Nothing
            End If
            If Not IsNothing(rs10) Then
                If rs10.State = 1 Then rs10.Close()
                rs10 = Nothing
            End If
            If Not IsNothing(rs11) Then
                If rs11.State = 1 Then rs11.Close()
                rs11 = Nothing
            End If
            If Not IsNothing(rs12) Then
                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
            End If
            If Not IsNothing(rs13) Then
                If rs13.State = 1 Then rs13.Close()
                rs13 = Nothing
            End If
            If Not IsNothing(rs14) Then
                If rs14.State = 1 Then rs14.Close()
                rs14 = Nothing
            End If
            If Not IsNothing(rs16) Then
                If rs16.State = 1 Then rs16.Close()
                rs16 = Nothing
            End If
            If Not IsNothing(rs15) Then
                If rs15.State = 1 Then rs15.Close()
                rs15 = Nothing
            End If
            If Not IsNothing(rs25) Then
                If rs25.State = 1 Then rs25.Close()
                rs25 = Nothing
            End If
            If Not IsNothing(rs24) Then
                If rs24.State = 1 Then rs24.Close()
                rs24 = Nothing
            End If
            If Not IsNothing(rs17) Then
                If rs17.State = 1 Then rs17.Close()
                rs17 = Nothing
            End If
            If Not IsNothing(rs23) Then
                If rs23.State = 1 Then rs23.Close()
                rs23 = Nothing
            End If
            If Not IsNothing(rs22) Then
                If rs22.State = 1 Then rs22.Close()
                rs22 = Nothing
            End If
            If Not IsNothing(rs21) Then
                If rs21.State = 1 Then rs21.Close()
                rs21 = Nothing
            End If
            If Not IsNothing(rs20) Then
                If rs20.State = 1 Then rs20.Close()
                rs20 = Nothing
            End If
            If Not IsNothing(rs19) Then
                If rs19.State = 1 Then rs19.Close()
                rs19 = Nothing
            End If
            If Not IsNothing(rs18) Then
                If rs18.State = 1 Then rs18.Close()
                rs18 = Nothing
            End If
        End With
        ' pmsCloseProcess is called with rflno, which this method never assigns.
        pmsCloseProcess(rflno)
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        ' One empty row is added back at the end of the grid once the data is complete.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The connection closes only on this path. A query failure raised earlier leaves it to the
        ' caller.
        frptcon.Close()
        rs = Nothing
        rs1 = Nothing
        rstmpbal = Nothing
        rsminv = Nothing
        rs6 = Nothing
        rs7 = Nothing
        rs8 = Nothing
        rs9 = Nothing
        rs10 = Nothing
        rs11 = Nothing
        rs12 = Nothing
        rs13 = Nothing
        rs14 = Nothing
        rs15 = Nothing
        rs16 = Nothing
        rs17 = Nothing
        rs18 = Nothing
        rs19 = Nothing
        rs20 = Nothing
        rs21 = Nothing
        rs22 = Nothing
        rs23 = Nothing
        rs24 = Nothing
        rs25 = Nothing
        rs26 = Nothing
        ' This asks the .NET garbage collector to run a collection now, after all the ADO object
        ' references have been set to Nothing.
        GC.Collect()

    End Sub

End Class
