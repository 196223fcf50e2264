Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with a register of purchase and transfer-in invoices dated between
    ''' p_Dt1 and p_Dt2 for the party codes in p_tprod, grouped by party. Each party gets a yellow
    ''' header block, then one row per invoice, then a bold subtotal when it has two or more
    ''' invoices. A yellow grand total closes the grid. Tax is recomputed for each detail line from
    ''' its tax plan and spread over five columns for each ledger account with accounttype 20, so
    ''' the column count depends on how many such accounts exist.
    ''' </summary>
    Public Function PurchaseRegisterSingleCompany(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As Object, ByVal P_TPROD1 As Object, ByVal choicedate As Object, ByVal qtype As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' From here on, every runtime error is skipped and execution continues with the next
        ' statement. A failed query, a missing field or a bad conversion does not stop the report;
        ' the affected cell or total is simply not updated.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' The function owns this connection. It is closed at the end, and also on the early exit
        ' taken when the progress check returns True.
        cn.Open(constring)
        Dim grc, n, trow, nextstr As Integer
        Dim subcaption As String
        Dim ro2, r As Long
        Dim chk_tot As Integer
        Dim prgtxt1, str_Renamed, Party, prv_party, prevterm, cursno, taxtype As String
        Dim cln, totrow, mgrpp, grp_qty, grp_no As Integer
        Dim gpur_tot, arate_tot, asales_rate, intotal, purchase_tot, netpur_tot, round_off_tot, cash_disc_tot, other_adj_tot, excise_rate_tot, frieght_other_adj_tot As Double
        Dim grand_totl, grand_totd, grand_totA, grand_totn, net_tot, stock_tot As Double
        Dim party_cash_disc, party_frieght, party_other_adj, party_round_off, party_gross As Double
        Dim itemtotal, purdisamt, dntotal, qty, orgmrp, atax, freeqty, purrate, discper, porgmrp, excise_cst, actualrate As Double
        Dim stax, txm_amt, dtotal, tax_acc, taxsur, afterbefore, taxonrate, taxonfree, calculateon, tvalue, wodtvalue As Double
        Dim discountamount, ref_percent, totntot, pur_tot, avggstot, avgntot, avgnstot, gross_tot, disc_tot As Double
        Dim check As Integer
        Dim vtotal As Double
        Dim j, mgrpp1, pcode As Integer
        Dim rs1 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset

        ' With letterformat 0 the form is shown; any other value keeps it hidden, while the grid
        ' below is still filled the same way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Rebuilds the label font from its own family and size, changing only the style to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Purchase Register (Supplier Detail) Special Report ||"
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "Purchase Register(Supplier Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON " & Format(Date.Today, "dd/MM/yy")
        Else
            myform.Label3.Text = "Purchase Register(Supplier Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON " & Format(Date.Today, "dd/MM/yy")
        End If

        ' Every party with accounttype 20 becomes one tax account group. The pcode order fixed
        ' here is the order every later walk of rs4 follows, so group k (1-based) always means the
        ' k-th row of this result. Its header columns, its array slots and its subtotal cells line
        ' up only because each loop restarts rs4 from the first row.
        str_Renamed = "select party.* from  party where accounttype=20 order by pcode"
        rs4 = Nothing
        rs4 = New ADODB.Recordset
        ' A static cursor gives a real RecordCount and lets the same rows be rewound with
        ' MoveFirst many times per invoice.
        rs4.Open(str_Renamed, cn, ADODB.CursorTypeEnum.adOpenStatic)
        grc = rs4.RecordCount
        ' Five columns per tax account; this size bounds both the header array and the per-account
        ' arrays.
        grc = grc * 5
        ' Headers take 10 fixed names, 5 per account and 6 trailing names, stored from index 1.
        ' With 3 accounts, grc is 15, the array runs to index 36 and n ends at 10 + 15 + 6 = 31.
        Dim prgname(grc + 21) As String
        n = 1
        ' prgname(k) becomes the header of grid column k - 1, so these first ten entries label
        ' columns 0 to 9, the fixed invoice columns filled for every row.
        prgname(n) = "INV NO"
        n = n + 1
        prgname(n) = "INVDATE / PARTY"
        n = n + 1
        prgname(n) = "REC NO"
        n = n + 1
        prgname(n) = "REC DATE"
        n = n + 1
        prgname(n) = "STOCK TRS"
        n = n + 1
        prgname(n) = "PURCHASE"
        n = n + 1
        prgname(n) = "DISC"
        n = n + 1
        prgname(n) = "TOTAL"
        n = n + 1
        prgname(n) = "EXS & OT"
        n = n + 1
        prgname(n) = "FREEVAL"
        If rs4.RecordCount > 0 Then
            rs4.MoveFirst()
            While rs4.EOF = False
                ' Each account, in pcode order, adds five headers: line amount, net purchase,
                ' taxable base, the account's own name over its tax amount, and base plus tax. For
                ' account k these sit in grid columns 5k + 5 to 5k + 9, e.g. columns 10 to 14 for
                ' the first account.
                n = n + 1
                prgname(n) = "PUR AMT"
                n = n + 1
                prgname(n) = "NET PUR"
                n = n + 1
                prgname(n) = "ON AMT"
                n = n + 1
                prgname(n) = rs4.Fields("pname").Value
                n = n + 1
                prgname(n) = "ON AMT" & "+" & rs4.Fields("pname").Value
                rs4.MoveNext()
            End While
        End If

        ' Six trailing headers follow the account groups. With K accounts, CASH DISC lands in
        ' column 10 + 5K and NARRATION in column 15 + 5K, the last column; for K = 2 that is
        ' columns 20 and 25.
        n = n + 1
        prgname(n) = "CASH DISC"
        n = n + 1
        prgname(n) = "FREIGHT/OTHER ADJ"
        n = n + 1
        prgname(n) = "OTHER ADJ"
        n = n + 1
        prgname(n) = "ROUND OFF"
        n = n + 1
        prgname(n) = "GROSS"
        n = n + 1
        prgname(n) = "NARRATION"

        ' Per-account amounts, indexed by the account's 1-based position in rs4. Plain arrays hold
        ' the current invoice and are cleared for each invoice. The p-prefixed arrays hold the
        ' current party's subtotal and are cleared at each party change. The g-prefixed arrays
        ' accumulate over the whole report. Each is sized grc, five times the account count, which
        ' leaves room for index K + 1, read by the row-writing loop.
        Dim pname(grc) As String
        Dim tax_amt(grc) As Double
        Dim gtax_amt(grc) As Double
        Dim on_amt(grc) As Double
        Dim gon_amt(grc) As Double
        Dim net_pur(grc) As Double
        Dim gnet_pur(grc) As Double
        Dim pur_amt(grc) As Double
        Dim gpur_amt(grc) As Double
        Dim on_tax_amt(grc) As Double
        Dim gon_tax_amt(grc) As Double
        Dim ptax_amt(grc) As Double
        Dim pon_amt(grc) As Double
        Dim pnet_pur(grc) As Double
        Dim ppur_amt(grc) As Double
        Dim pon_tax_amt(grc) As Double

        ' Row 0 is the only fixed row and holds the headers. n is the header count, so the columns
        ' run from 0 to n - 1.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(n)
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColWidth(2, 900)
        myform.MSHFlexGrid1.set_ColWidth(3, 1100)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)

        ' Alignment 1 is left-centre for the text columns 0 to 3, and 7 is right-centre for the
        ' amount columns. The Fixed variant applies the same alignment to the header cell.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

        ' Columns from 9 onward get a common width and right alignment; the last one is overridden
        ' below for the narration text.
        For j = 9 To n - 1
            myform.MSHFlexGrid1.set_ColWidth(j, 1800)
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        Next
        ' prgname is 1-based while grid columns start at 0, hence the j + 1.
        For j = 0 To n - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, j, prgname(j + 1))
        Next j
        ' Narration is text, so after the loop above the last column is reset to left alignment
        ' and widened.
        myform.MSHFlexGrid1.set_ColAlignment(n - 1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(n - 1, 1)
        myform.MSHFlexGrid1.set_ColWidth(n - 1, 3000)

        ' From here n is reused as the grid row being written, starting just below the header.
        ' trow counts invoices for the grand total. prevterm stays empty, so it adds nothing to
        ' the PUR- prefix.
        n = 1
        j = 0
        trow = 0
        prevterm = ""

        gpur_tot = 0
        arate_tot = 0
        asales_rate = 0
        ' qtype picks the source. Value 1 unions purchases with transfer-ins whose
        ' postinginaccount is true, value 2 takes purchases only and value 3 transfer-ins only.
        ' All three return the same column list, so the loop reads fields by name whichever query
        ' runs. choicedate is spliced in as a column name, and the dates and p_tprod as text, so
        ' the dates must suit the # literal and p_tprod must be a comma-separated pcode list.
        ' Sorting by party name first is what gives one block per party.
        If qtype = 1 Then
            str_Renamed = "(select sno,sdate,invno,invdate,purchase.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (purchase left join party on party.pcode=purchase.pcode)  where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " # ) and (party.pcode in (" & p_tprod & ")))) union " & _
                " (select sno,sdate,invno,invdate,transferin.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (transferin left join party on party.pcode=transferin.pcode)  where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & _
                " # ) and (party.pcode in (" + p_tprod + "))) and postinginaccount=true) order by party.pname,invdate,invno"

        ElseIf qtype = 2 Then
            ' Same column list as the purchase half of the union; no posting filter applies.
            str_Renamed = "select sno,sdate,invno,invdate,purchase.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (purchase left join party on party.pcode=purchase.pcode) where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & _
                      " # ) and (party.pcode in (" + p_tprod + "))) order by party.pname,invdate,invno"
        ElseIf qtype = 3 Then
            ' Transfer-ins only; unlike qtype 1, postinginaccount is not checked here.
            str_Renamed = "select sno,sdate,invno,invdate,transferin.pcode,total,gross,proddis,frieght,remarks,[type],cashdiscountamount,exciseamt,otheradj,roundedoff,party.pname,party.city,party.bstno,party.cstno from  (transferin left join party on party.pcode=transferin.pcode) where (" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & _
                    " # ) and (party.pcode in (" + p_tprod + ")) order by party.pname,invdate,invno"
        Else
            ' Any other qtype only shows this message; no source query is built for it.
            MsgBox("No Selection !!!!")
        End If

        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' A static cursor again, so RecordCount and AbsolutePosition are valid; AbsolutePosition
        ' drives the progress window below.
        rs1.Open(str_Renamed, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' With no matching invoice the grid keeps only its headers. The user log, the progress
        ' close and the connection close at the end still run.
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
            ro2 = rs1.RecordCount
            ' Report-wide totals, shown on the grand total row.
            gross_tot = 0
            pur_tot = 0
            purchase_tot = 0
            avggstot = 0
            avgntot = 0
            avgnstot = 0
            netpur_tot = 0
            round_off_tot = 0
            cash_disc_tot = 0
            other_adj_tot = 0
            excise_rate_tot = 0
            frieght_other_adj_tot = 0
            disc_tot = 0
            check = 0
            chk_tot = 0

            ' Adds a row and moves n to 2, leaving row 1 blank. From here on, each written row is
            ' followed by adding one row and advancing n, so the grid always has one empty row
            ' after row n.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            n = n + 1

            While rs1.EOF = False
                totrow = rs1.AbsolutePosition
                r = totrow
                prgtxt1 = "Purchase Register(Supplier Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first record opens the progress window and keeps its handle in nextstr;
                ' every later record polls it. A True result closes the open recordsets, the
                ' window and the connection, then leaves the function with the rows written so far
                ' still in the grid.
                If Val(r) = 1 Then
                    nextstr = pmsSetProcess("Please Wait !!! Preparing Report.....", prgtxt1)
                Else
                    If pmsProcessStatus(nextstr, "") = True Then
                        rs1.Close()
                        rs4.Close()
                        pmsCloseProcess(nextstr)
                        cn.Close()
                        Exit Function
                    End If
                End If
                subcaption = "Gathering Information....."
                Party = rs1.Fields("pname").Value
                ' A change of party name ends the previous party's block. prv_party starts as
                ' Nothing, which VB compares equal to an empty string, so the first record starts
                ' a block unless its name is empty.
                If Party <> prv_party Then
                    ' The closing subtotal is written only for a party with at least two invoices;
                    ' with one invoice, its row already shows the same figures. On the first
                    ' record cln is still 0. Despite their names, grand_totd, grand_totl,
                    ' grand_totA, grand_totn, net_tot and stock_tot are per-party sums, reset
                    ' below.
                    If cln > 1 Then
                        myform.MSHFlexGrid1.set_TextMatrix(n, 1, "TOTAL : " & cln)
                        ' CellFontBold acts on the cell selected by Row and Col, so each value is
                        ' written first and its cell then selected before bolding.
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, 4, Format(grand_totd, "########0.00"))
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, 5, Format(grand_totl, "########0.00"))
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, 6, Format(grand_totA, "########0.00"))
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 6
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, 7, Format(grand_totn, "########0.00"))
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 7
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, 8, Format(net_tot, "########0.00"))
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, 9, Format(stock_tot, "########0.00"))
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 9
                        myform.MSHFlexGrid1.CellFontBold = True
                        If rs4.RecordCount > 0 Then
                            rs4.MoveFirst()
                        End If
                        ' mgrpp1 is still 9 from the previous invoice row, so account k's
                        ' subtotals go to columns 5k + 5 to 5k + 9, matching the detail rows.
                        ' mgrpp steps by 5 and grp_qty by 1 for each account.
                        mgrpp = 1
                        grp_qty = 1
                        While rs4.EOF = False
                            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(ppur_amt(grp_qty), "########0.00"))
                            myform.MSHFlexGrid1.Row = n
                            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 1, Format(pnet_pur(grp_qty), "########0.00"))
                            myform.MSHFlexGrid1.Row = n
                            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 1
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 2, Format(pon_amt(grp_qty), "########0.00"))
                            myform.MSHFlexGrid1.Row = n
                            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 2
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 3, Format(ptax_amt(grp_qty), "########0.00"))
                            myform.MSHFlexGrid1.Row = n
                            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 3
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 4, Format(pon_tax_amt(grp_qty), "########0.00"))
                            myform.MSHFlexGrid1.Row = n
                            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 4
                            myform.MSHFlexGrid1.CellFontBold = True
                            rs4.MoveNext()
                            mgrpp = mgrpp + 5
                            grp_qty = grp_qty + 1
                        End While
                        ' After the account loop mgrpp is 1 + 5K, so the five party totals fill
                        ' columns 10 + 5K onward, the CASH DISC to GROSS columns.
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_cash_disc, "########0.00"))
                        mgrpp = mgrpp + 1
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_frieght, "########0.00"))
                        mgrpp = mgrpp + 1
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_other_adj, "########0.00"))
                        mgrpp = mgrpp + 1
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_round_off, "########0.00"))
                        mgrpp = mgrpp + 1
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_gross, "########0.00"))
                        ' Moves past the subtotal row so the new party's header starts on a fresh
                        ' row.
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        n = n + 1
                    End If
                    ' Clears the new party's per-account subtotals before any of its invoices are
                    ' added.
                    If rs4.RecordCount > 0 Then
                        rs4.MoveFirst()
                        grp_qty = 1
                        While rs4.EOF = False
                            ppur_amt(grp_qty) = 0
                            pnet_pur(grp_qty) = 0
                            pon_amt(grp_qty) = 0
                            ptax_amt(grp_qty) = 0
                            pon_tax_amt(grp_qty) = 0
                            grp_qty = grp_qty + 1
                            rs4.MoveNext()
                        End While
                    End If
                    ' The per-party scalar totals and the invoice count cln restart for the new
                    ' party.
                    grand_totl = 0
                    grand_totd = 0
                    grand_totA = 0
                    grand_totn = 0
                    net_tot = 0
                    stock_tot = 0
                    party_cash_disc = 0
                    party_frieght = 0
                    party_other_adj = 0
                    party_round_off = 0
                    party_gross = 0
                    cln = 0
                    ' The party header block writes the name, then city, TIN-VAT and TIN-CST rows
                    ' only when those fields are not empty. Each goes on its own row, with a
                    ' yellow background in the cells written.
                    myform.MSHFlexGrid1.Row = n
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(n, 1, rs1.Fields("pname").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    n = n + 1
                    If rs1.Fields("city").Value <> "" Then
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(n, 1, rs1.Fields("city").Value)
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        n = n + 1
                    End If
                    If rs1.Fields("bstno").Value <> "" Then
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(n, 0, "TIN-VAT:")
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(n, 1, rs1.Fields("bstno").Value)
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        n = n + 1
                    End If
                    If rs1.Fields("cstno").Value <> "" Then
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(n, 0, "TIN-CST:")
                        myform.MSHFlexGrid1.Row = n
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(n, 1, rs1.Fields("cstno").Value)
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        n = n + 1
                    End If
                End If
                ' prv_party is updated on every record, not just at a change, so the next
                ' comparison is always against the row just written.
                prv_party = rs1.Fields("pname").Value
                ' Clears the current invoice's per-account amounts. grp_no ends here at K + 1, one
                ' past the last account, and the row-writing loop later runs up to it.
                grp_no = 1
                If rs4.RecordCount > 0 Then
                    rs4.MoveFirst()
                    While rs4.EOF = False
                        pname(grp_no) = rs4.Fields("pname").Value
                        tax_amt(grp_no) = 0
                        on_amt(grp_no) = 0
                        net_pur(grp_no) = 0
                        pur_amt(grp_no) = 0
                        on_tax_amt(grp_no) = 0
                        grp_no = grp_no + 1
                        rs4.MoveNext()
                    End While
                End If

                ' Column 0 shows the document number prefixed by its type; a row of any other type
                ' gets no number.
                If rs1.Fields("type").Value = "PUR" Then
                    myform.MSHFlexGrid1.set_TextMatrix(n, 0, "PUR-" & LTrim(RTrim(prevterm)) & LTrim(rs1.Fields("invno").Value))
                ElseIf rs1.Fields("type").Value = "TIN" Then
                    myform.MSHFlexGrid1.set_TextMatrix(n, 0, "TIN-" & LTrim(rs1.Fields("invno").Value))
                End If
                ' sno keys the detail lines fetched below and is shown as the receipt number in
                ' column 2.
                cursno = rs1.Fields("sno").Value
                myform.MSHFlexGrid1.set_TextMatrix(n, 1, Format(rs1.Fields("invdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(n, 2, RTrim(LTrim(Str(rs1.Fields("sno").Value))))
                myform.MSHFlexGrid1.set_TextMatrix(n, 3, Format(rs1.Fields("sdate").Value, "dd/MM/yy"))
                pcode = rs1.Fields("pcode").Value

                ' A purchase's total goes to column 5 and into pur_tot and the party's grand_totl.
                ' A transfer-in's total goes to column 4 and into purchase_tot and grand_totd,
                ' with the other column showing 0.00. Adding the Format result converts the string
                ' back to a number, so each amount is rounded to two decimals before it is summed,
                ' and the totals agree with the cells shown.
                If rs1.Fields("type").Value = "PUR" Then

                    myform.MSHFlexGrid1.set_TextMatrix(n, 5, Format(rs1.Fields("total").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(n, 4, "0.00")
                    pur_tot = pur_tot + Format(rs1.Fields("total").Value, "########0.00")
                    grand_totl = grand_totl + Format(rs1.Fields("total").Value, "########0.00")
                ElseIf rs1.Fields("type").Value = "TIN" Then
                    myform.MSHFlexGrid1.set_TextMatrix(n, 4, Format(rs1.Fields("total").Value, "########0.00"))
                    purchase_tot = purchase_tot + Format(rs1.Fields("total").Value, "########0.00")
                    grand_totd = grand_totd + Format(rs1.Fields("total").Value, "########0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(n, 5, "0.00")

                End If
                ' Column 7 is the total less the product discount; e.g. total 1000 and proddis 50
                ' give 950. Both the net and the discount are rounded before being summed into the
                ' report and party totals.
                myform.MSHFlexGrid1.set_TextMatrix(n, 6, Format(rs1.Fields("proddis").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(n, 7, Format(rs1.Fields("total").Value - rs1.Fields("proddis").Value, "########0.00"))
                netpur_tot = netpur_tot + Format(rs1.Fields("total").Value - rs1.Fields("proddis").Value, "########0.00")
                grand_totn = grand_totn + Format(rs1.Fields("total").Value - rs1.Fields("proddis").Value, "########0.00")
                disc_tot = disc_tot + Format(rs1.Fields("proddis").Value, "########0.00")
                grand_totA = grand_totA + Format(rs1.Fields("proddis").Value, "########0.00")
                ' Excise goes to column 8; its totals are summed unrounded, unlike the other
                ' amounts.
                myform.MSHFlexGrid1.set_TextMatrix(n, 8, Format(rs1.Fields("exciseamt").Value, "########0.00"))
                excise_rate_tot = excise_rate_tot + rs1.Fields("exciseamt").Value
                net_tot = net_tot + rs1.Fields("exciseamt").Value
                mgrpp1 = 13
                ' Detail lines come from the table that matches the invoice type, selected by sno
                ' with any single quote doubled so it stays inside the literal.
                If rs1.Fields("type").Value = "PUR" Then
                    str_Renamed = "select purchasedetail.* from  purchasedetail where sno ='" & Replace(LTrim(RTrim(cursno)), "'", "''") & "'"
                ElseIf rs1.Fields("type").Value = "TIN" Then
                    str_Renamed = "select transferindetail.* from  transferindetail where sno ='" & Replace(LTrim(RTrim(cursno)), "'", "''") & "'"
                End If
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                rs2.Open(str_Renamed, cn, ADODB.CursorTypeEnum.adOpenStatic)
                ' With no detail lines the loop below is skipped, and the invoice's account
                ' columns stay at the zeros set above.
                If rs2.RecordCount > 0 Then
                    rs2.MoveFirst()
                End If
                ' One pass per detail line reads its quantities and rates, loads its tax plan,
                ' computes each tax component and posts it to the matching account.
                While rs2.EOF = False
                    itemtotal = rs2.Fields("total").Value + rs2.Fields("excisecstamt").Value
                    purdisamt = rs2.Fields("discountamount").Value
                    discountamount = 0
                    ' discountamount falls back to 0 when the field is NULL; a positive value
                    ' later overrides the percentage discount.
                    If Not IsDBNull(rs2.Fields("discountamount").Value) Then discountamount = rs2.Fields("discountamount").Value
                    dntotal = 0
                    ' taxper holds the tax plan name used to load the components below.
                    taxtype = rs2.Fields("taxper").Value
                    qty = rs2.Fields("qtybilled").Value
                    freeqty = rs2.Fields("qtyfree").Value
                    purrate = rs2.Fields("purchaserate").Value
                    discper = rs2.Fields("discountper").Value

                    ' The base for MRP-based components uses orgmrp when it is non-zero, otherwise
                    ' mrp.
                    porgmrp = 0
                    porgmrp = rs2.Fields("orgmrp").Value
                    If porgmrp <> 0 Then
                        orgmrp = porgmrp
                    Else
                        orgmrp = rs2.Fields("mrp").Value
                    End If
                    ' Per-unit excise plus CST suffered; it is multiplied by qty and added to the
                    ' base of rate-based components.
                    excise_cst = rs2.Fields("Excise").Value + rs2.Fields("CstSuffered").Value
                    ' Free goods are valued at the line's own purchaserate, read before purrate is
                    ' replaced below; e.g. 5 free units at 20 add 100. The sum over the invoice's
                    ' lines goes to column 9 and is then reset.
                    asales_rate = asales_rate + freeqty * purrate
                    ' Loads the plan's components in orderby sequence, which is the order they
                    ' compound in. Each component is joined to its ledger account's name for
                    ' posting.
                    str_Renamed = "select taxplan.*,party.pname,party.pcode from  taxplan" & " left join party on party.pcode=taxplan.account where taxname ='" & Replace(LTrim(RTrim(taxtype)), "'", "''") & "' order by orderby"
                    rs3 = Nothing
                    rs3 = New ADODB.Recordset
                    rs3.Open(str_Renamed, cn, ADODB.CursorTypeEnum.adOpenStatic)
                    actualrate = 0
                    If Not (IsDBNull(rs2.Fields("actualrate").Value)) Then
                        actualrate = Val(rs2.Fields("actualrate").Value)
                    End If
                    ' The rate for rate-based components comes from RG_GetSaleRate, given the
                    ' actual rate, the purchase rate and the plan rows. rs3 is rewound afterwards,
                    ' so the component loop starts at the first row whatever position that call
                    ' left.
                    purrate = RG_GetSaleRate(actualrate, rs2.Fields("purchaserate").Value, rs3)
                    If rs3.RecordCount > 0 Then
                        rs3.MoveFirst()
                    End If
                    ' Per-line tax state: dtotal carries the previous component's tax, dntotal the
                    ' running tax sum, and stax the base of the last component posted.
                    stax = 0
                    txm_amt = 0
                    dtotal = 0
                    vtotal = 0
                    dntotal = 0
                    tax_acc = 0
                    stotal = 0
                    ' Each plan component in turn builds its base from taxonrate, taxonfree and
                    ' calculateon, applies its percent, and posts the resulting tax to the account
                    ' it names.
                    While rs3.EOF = False
                        tax_acc = tax_acc + dtotal
                        taxsur = rs3.Fields("taxsur").Value
                        afterbefore = rs3.Fields("afterbefore").Value
                        taxonrate = rs3.Fields("taxonrate").Value
                        taxonfree = rs3.Fields("taxonfree").Value
                        calculateon = rs3.Fields("calculateon").Value
                        ' taxonrate 1 taxes the purchase rate on qty alone, or on qty plus free
                        ' qty when taxonfree is non-zero; the discount base always excludes free
                        ' goods. The discount is discountamount when positive, otherwise that base
                        ' times discountper. E.g. 10 units at 50 with 10% give base 500 and
                        ' discount 50.
                        If taxonrate = 1 Then
                            If taxonfree = 0 Then
                                tvalue = (purrate) * (qty)
                                wodtvalue = (purrate) * (qty)
                            Else
                                tvalue = ((purrate) * (qty + freeqty))
                                wodtvalue = ((purrate) * (qty))

                            End If
                            If discountamount > 0 Then
                                purdisamt = discountamount
                            Else
                                purdisamt = (wodtvalue) * discper / 100
                            End If

                        ElseIf taxonrate = 2 Then
                            If taxonfree = 0 Then
                                tvalue = ((orgmrp) * (qty))
                            Else
                                tvalue = ((orgmrp) * (qty + freeqty))
                            End If
                            purdisamt = 0
                        ElseIf taxonrate = 3 Then
                            If taxonfree = 0 Then
                                tvalue = (100 / (100 + Val(rs3.Fields("percent").Value))) * (orgmrp) * (qty)
                            Else
                                tvalue = (100 / (100 + Val(rs3.Fields("percent").Value))) * (orgmrp) * (qty + freeqty)
                            End If
                            purdisamt = 0
                        End If
                        ' Unless calculateon is 2, the previous component's tax, still held in
                        ' dtotal, is added to the base, so components compound in plan order. E.g.
                        ' a 10% component on 1000 gives 100, and the next one is then based on
                        ' 1100. For the first component dtotal is 0.
                        If calculateon = 2 Then
                            tvalue = tvalue
                        Else
                            tvalue = tvalue + dtotal
                        End If
                        If taxonrate = 1 Then
                            If excise_cst <> 0 Then
                                tvalue = tvalue + excise_cst * qty
                            End If
                        End If
                        If ref_percent > 0 Then
                            purdisamt = purdisamt - purdisamt * ref_percent / 100
                        End If
                        ' dtotal is cleared only now, after it fed the base; from here it holds
                        ' this component's own tax.
                        dtotal = 0
                        atax = tvalue
                        vtotal = atax
                        ' A component with a negative percent computes nothing and posts nothing.
                        ' For taxsur 2 the base becomes dntotal, the tax accumulated so far on
                        ' this line, so the component is charged on tax rather than on goods.
                        If Val(rs3.Fields("percent").Value) >= 0 Then
                            If rs3.Fields("taxsur").Value = 2 Then
                                vtotal = dntotal
                            End If
                            ' With afterbefore 1 the percent applies to the base less the
                            ' discount, otherwise to the full base. With base 500, discount 50 and
                            ' 5%, that is 22.5 on 450 against 25 on 500. taxsur 3 components are
                            ' subtracted from atax and kept out of dtotal, so they post no tax to
                            ' their account. Other components set dtotal and keep their base in
                            ' stax.
                            If rs3.Fields("afterbefore").Value = 1 Then
                                If rs3.Fields("taxsur").Value = 3 Then
                                    stotal = dntotal - stotal + (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                    totntot = totntot + (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                    atax = atax - (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                Else
                                    dntotal = dntotal - stotal + (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                    dtotal = dtotal + (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                    atax = atax + (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                    stax = vtotal - purdisamt

                                End If
                            Else
                                If rs3.Fields("taxsur").Value = 3 Then
                                    stotal = dntotal - stotal + (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                    totntot = totntot + (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                    atax = atax - (((vtotal - purdisamt) * rs3.Fields("percent").Value) / 100)
                                Else
                                    dntotal = dntotal - stotal + (((vtotal) * rs3.Fields("percent").Value) / 100)
                                    dtotal = dtotal + (((vtotal) * rs3.Fields("percent").Value) / 100)
                                    atax = atax + (((vtotal) * rs3.Fields("percent").Value) / 100)
                                    stax = vtotal
                                End If
                            End If
                            If rs3.Fields("taxsur").Value = 1 Then
                                vtotal = atax
                            ElseIf rs3.Fields("taxsur").Value = 3 Then
                                vtotal = atax
                            End If
                            intotal = 0
                            grp_no = 1
                            If rs4.RecordCount > 0 Then
                                rs4.MoveFirst()
                            End If
                            ' Posts this component to every account whose name equals the plan
                            ' row's account name. It adds the tax, its base stax, the line total,
                            ' the line total plus excise/CST less discount, and base plus tax.
                            ' Each is rounded and added to the invoice, party and report arrays at
                            ' the same index.
                            While rs4.EOF = False
                                If rs3.Fields("pname").Value = rs4.Fields("pname").Value Then
                                    tax_amt(grp_no) = tax_amt(grp_no) + Format(dtotal, "########0.00")
                                    gtax_amt(grp_no) = gtax_amt(grp_no) + Format(dtotal, "########0.00")
                                    ptax_amt(grp_no) = ptax_amt(grp_no) + Format(dtotal, "########0.00")
                                    on_amt(grp_no) = on_amt(grp_no) + Format(stax, "########0.00")
                                    gon_amt(grp_no) = gon_amt(grp_no) + Format(stax, "########0.00")
                                    pon_amt(grp_no) = pon_amt(grp_no) + Format(stax, "########0.00")
                                    pur_amt(grp_no) = pur_amt(grp_no) + Format(rs2.Fields("total").Value, "########0.00")
                                    gpur_amt(grp_no) = gpur_amt(grp_no) + Format(rs2.Fields("total").Value, "########0.00")
                                    ppur_amt(grp_no) = ppur_amt(grp_no) + Format(rs2.Fields("total").Value, "########0.00")
                                    net_pur(grp_no) = net_pur(grp_no) + Format(rs2.Fields("total").Value + rs2.Fields("excisecstamt").Value - rs2.Fields("discountamount").Value, "########0.00")
                                    gnet_pur(grp_no) = gnet_pur(grp_no) + Format(rs2.Fields("total").Value + rs2.Fields("excisecstamt").Value - rs2.Fields("discountamount").Value, "########0.00")
                                    pnet_pur(grp_no) = pnet_pur(grp_no) + Format(rs2.Fields("total").Value + rs2.Fields("excisecstamt").Value - rs2.Fields("discountamount").Value, "########0.00")
                                    on_tax_amt(grp_no) = on_tax_amt(grp_no) + Format(stax + dtotal, "########0.00")
                                    gon_tax_amt(grp_no) = gon_tax_amt(grp_no) + Format(stax + dtotal, "########0.00")
                                    pon_tax_amt(grp_no) = pon_tax_amt(grp_no) + Format(stax + dtotal, "########0.00")
                                End If
                                grp_no = grp_no + 1
                                rs4.MoveNext()
                            End While
                        End If
                        rs3.MoveNext()
                    End While

                    'while tax end here
                    If Not (IsNothing(rs3)) Then
                        If rs3.State = 1 Then
                            rs3.Close()
                        End If
                        rs3 = Nothing
                    End If
                    rs2.MoveNext()
                End While
                ' The detail recordset for this invoice is released before the next invoice.
                If Not (IsNothing(rs2)) Then
                    If rs2.State = 1 Then
                        rs2.Close()
                    End If
                    rs2 = Nothing
                End If

                If rs4.RecordCount > 0 Then
                    rs4.MoveFirst()
                End If
                ' Account k's five cells start at column mgrpp1 + mgrpp, where mgrpp = 1 + 5(k -
                ' 1), i.e. at column 5k + 5.
                mgrpp1 = 9
                mgrpp = 1
                grp_qty = mgrpp
                ' The free-goods value for the invoice goes to column 9 and into the report and
                ' party totals, then resets for the next invoice.
                myform.MSHFlexGrid1.set_TextMatrix(n, 9, Format(asales_rate, "########0.00"))
                arate_tot = arate_tot + asales_rate
                stock_tot = stock_tot + asales_rate
                asales_rate = 0
                ' The loop runs up to grp_no, which is K + 1, so one extra group of zeros is
                ' written at columns 10 + 5K onward. With K = 2 it fills columns 20 to 24.
                While grp_qty <= grp_no
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(pur_amt(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 1, Format(net_pur(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 2, Format(on_amt(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 3, Format(tax_amt(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 4, Format(on_tax_amt(grp_qty), "########0.00"))
                    grp_qty = grp_qty + 1
                    mgrpp = mgrpp + 5
                End While
                ' mgrpp ended at 1 + 5(K + 1); stepping back by 5 starts the trailing columns at
                ' 10 + 5K, so they overwrite the extra zero group.
                mgrpp = mgrpp - 5

                ' Header-level amounts fill the six trailing columns in header order: cash
                ' discount, freight, other adjustment, round-off, gross and remarks. Each numeric
                ' one is rounded into both the report total and the party total.
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(rs1.Fields("cashdiscountamount").Value, "########0.00"))
                mgrpp = mgrpp + 1
                cash_disc_tot = cash_disc_tot + Format(rs1.Fields("cashdiscountamount").Value, "########0.00")
                party_cash_disc = party_cash_disc + Format(rs1.Fields("cashdiscountamount").Value, "########0.00")
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(rs1.Fields("frieght").Value, "########0.00"))
                mgrpp = mgrpp + 1
                frieght_other_adj_tot = frieght_other_adj_tot + Format(rs1.Fields("frieght").Value, "########0.00")
                party_frieght = party_frieght + Format(rs1.Fields("frieght").Value, "########0.00")
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(rs1.Fields("otheradj").Value, "########0.00"))
                mgrpp = mgrpp + 1
                other_adj_tot = other_adj_tot + Format(rs1.Fields("otheradj").Value, "########0.00")
                party_other_adj = party_other_adj + Format(rs1.Fields("otheradj").Value, "########0.00")
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(rs1.Fields("roundedoff").Value, "########0.00"))
                mgrpp = mgrpp + 1
                round_off_tot = round_off_tot + Format(rs1.Fields("roundedoff").Value, "########0.00")
                party_round_off = party_round_off + Format(rs1.Fields("roundedoff").Value, "########0.00")
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(rs1.Fields("gross").Value, "########0.00"))
                mgrpp = mgrpp + 1
                ' Remarks is written as is to the narration column and is not totalled.
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, rs1.Fields("remarks").Value)
                gross_tot = gross_tot + Format(rs1.Fields("gross").Value, "########0.00")
                party_gross = party_gross + Format(rs1.Fields("gross").Value, "########0.00")
                ' trow counts every invoice row for the grand total label; cln counts only the
                ' current party's rows.
                trow = trow + 1
                cln = cln + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                n = n + 1

                rs1.MoveNext()
            End While
            ' The invoice recordset is released once all rows are written.
            If Not (IsNothing(rs1)) Then
                If rs1.State = 1 Then
                    rs1.Close()
                End If
                rs1 = Nothing
            End If
            ' The last party never meets a name change, so its subtotal is written here with the
            ' same layout and the same rule of at least two invoices. mgrpp1 is still 9.
            If cln > 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(n, 1, "TOTAL : " & cln)
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, 4, Format(grand_totd, "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, 5, Format(grand_totl, "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, 6, Format(grand_totA, "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, 7, Format(grand_totn, "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, 8, Format(net_tot, "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, 9, Format(stock_tot, "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                If rs4.RecordCount > 0 Then
                    rs4.MoveFirst()
                End If
                mgrpp = 1
                grp_qty = 1
                While rs4.EOF = False
                    myform.MSHFlexGrid1.Row = n
                    myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(ppur_amt(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.Row = n
                    myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 1, Format(pnet_pur(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.Row = n
                    myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 2, Format(pon_amt(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.Row = n
                    myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 3, Format(ptax_amt(grp_qty), "########0.00"))
                    myform.MSHFlexGrid1.Row = n
                    myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 4
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 4, Format(pon_tax_amt(grp_qty), "########0.00"))
                    rs4.MoveNext()
                    mgrpp = mgrpp + 5
                    grp_qty = grp_qty + 1
                End While
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_cash_disc, "########0.00"))
                mgrpp = mgrpp + 1
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_frieght, "########0.00"))
                mgrpp = mgrpp + 1
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_other_adj, "########0.00"))
                mgrpp = mgrpp + 1
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_round_off, "########0.00"))
                mgrpp = mgrpp + 1
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp + mgrpp1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(party_gross, "########0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                n = n + 1
            End If
            ' Adds a blank spacer row before the grand total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            n = n + 1

            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The grand total row shows the invoice count, then the report-wide totals in the same
            ' columns as the party subtotals, with yellow cells instead of bold. Column 4 holds
            ' the transfer-in total purchase_tot and column 5 the purchase total pur_tot.
            myform.MSHFlexGrid1.set_TextMatrix(n, 1, "GRAND TOTAL : " & LTrim(RTrim(Str(trow))))
            trow = 0
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, 4, Format(purchase_tot, "########0.00"))
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, 5, Format(pur_tot, "########0.00"))
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, 6, Format(disc_tot, "########0.00"))
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, 7, Format(netpur_tot, "########0.00"))
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, 8, Format(excise_rate_tot, "########0.00"))
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, 9, Format(arate_tot, "########0.00"))
            If rs4.RecordCount > 0 Then
                rs4.MoveFirst()
            End If
            mgrpp = 1
            grp_qty = 1
            ' Per-account report totals come from the g-prefixed arrays, walked in the same pcode
            ' order as the headers.
            While rs4.EOF = False
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp, Format(gpur_amt(grp_qty), "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 1, Format(gnet_pur(grp_qty), "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 2
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 2, Format(gon_amt(grp_qty), "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 3
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 3, Format(gtax_amt(grp_qty), "########0.00"))
                myform.MSHFlexGrid1.Row = n
                myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp + 4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp1 + mgrpp + 4, Format(gon_tax_amt(grp_qty), "########0.00"))
                rs4.MoveNext()
                mgrpp = mgrpp + 5
                grp_qty = grp_qty + 1
            End While
            ' mgrpp is 1 + 5K after the loop, so these report totals land in columns 10 + 5K to 14
            ' + 5K.
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(cash_disc_tot, "########0.00"))
            mgrpp = mgrpp + 1
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(frieght_other_adj_tot, "########0.00"))
            mgrpp = mgrpp + 1
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(other_adj_tot, "########0.00"))
            mgrpp = mgrpp + 1
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(round_off_tot, "########0.00"))
            mgrpp = mgrpp + 1
            myform.MSHFlexGrid1.Row = n
            myform.MSHFlexGrid1.Col = mgrpp1 + mgrpp
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(n, mgrpp + mgrpp1, Format(gross_tot, "########0.00"))
        End If

        ' State 1 is ADODB's open state; only an open recordset is closed before the reference is
        ' dropped.
        If Not (IsNothing(rs4)) Then
            If rs4.State = 1 Then
                rs4.Close()
            End If
            rs4 = Nothing
        End If
        ' Logs the report caption and at most the first 200 characters of the title label, whether
        ' or not any invoice was found.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If Not (IsNothing(rs4)) Then
            If rs4.State = 1 Then
                rs4.Close()
            End If
            rs4 = Nothing
        End If
        ' Closes the progress window; nextstr is still 0 if no record was read.
        pmsCloseProcess(nextstr)
        ' Closes the connection opened at the start.
        cn.Close()
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        rs4 = Nothing
        GC.Collect()

    End Function

End Class
