Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with credit-note lines grouped first by party and then by document
    ''' number, writing bill, party and grand totals in column 8. p_Dt1 and p_Dt2 go straight into
    ''' #-delimited date literals. P_TPROD1 (party codes), P_TPROD2 (company codes) and P_Status
    ''' (quoted status letters) go straight into IN lists. STYPE = 1 adds sales-return rows and
    ''' qtype = 1 adds transfer-out return rows. No value is returned, so the result is Nothing.
    ''' </summary>
    Public Function Sk_PartyProdCreditRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal P_Status As Object, ByVal STYPE As Integer, ByVal qtype As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' A failing step, such as a bad query or a Null field, is skipped rather than raised, so
        ' the grid can end up partly filled with no error shown.
        On Error Resume Next
        Dim ERRow As New clsPmsErrorLog
        Dim ProcessId As Integer

        Dim conn As New ADODB.Connection
        ' The connection stays open for the whole report and is closed either at the end or in the
        ' cancel path inside the loop.
        conn.Open(constring)

        Dim rs As New ADODB.Recordset
        Dim Tot, I, myRow, TotNew As Integer
        Dim ProGVal, Gval, Totone As Double
        Dim s, Sql, Sql1, msqlw, msqlp As String
        Dim rsTotRecord As Integer
        Dim mrow As Long
        Dim rsRow As Long
        Dim Label1, Label2 As String
        Dim PName As String
        Dim PName1 As String
        Dim mHead, RecStat As String
        Dim FIRSTTIME As Integer
        Dim BillTot As Double
        Dim m_wise As Integer
        Dim m_Tot As Integer
        Dim m_tval As Double
        Dim m_prev As String
        Dim FID, FPARTY, FNO, WSQLTXT, FPNAME, chk_date, ws_date, fil_Date As String
        Dim m_slno, m_Ino As Integer
        ' With letterformat 0 the form is shown. Any other value hides it, but the grid is still
        ' filled in the same way.
        If letterformat = 0 Then myform.Show() Else myform.Hide()
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Party/Product Wise Credit [P DIFF] Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Party/Product Wise Credit [P DIFF] Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "|| Party/Product Wise Credit Register[P DIFF] Accounts ||"

        With myform
            .MSHFlexGrid1.Clear()
            ' Row 0 becomes the header and row 1 stays blank. Every data row is added later by
            ' growing Rows by one, so the first party starts at row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(10)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            ' Columns 4 to 8 hold numbers and use alignment 7. The text columns use 1.
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 1, "CREDIT NO")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 2, "CDT DATE")
            .MSHFlexGrid1.set_ColWidth(2, 1100)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 3, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(3, 2500)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 4, "QTY")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 5, "INV RATE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 6, "CURR RATE")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 7, "DIFF")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 8, "AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7) 'center Allign
            .MSHFlexGrid1.set_TextMatrix(0, 9, "STATUS")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1) 'center Allign
            ' Rows that share a credit note, party, product, both rates and status are merged into
            ' one line, with quantity summed and amount taken net of discount. Diff is rate2 minus
            ' rate1, so rates 12.50 and 10.00 give 2.50. Each document number gets the prefix
            ' CDT-.
            Sql = "SELECT party.pname As Party, 'CDT-' + credit.creditno As Sno, credit.creditdate As Sdate, product.pname As Product, " & _
            "creditdetail.rate2 As Invrate, creditdetail.rate1 As Currate, Sum(creditdetail.quantity) AS Qty,(creditdetail.rate2-creditdetail.rate1) As Diff, Sum(creditdetail.Amount-Creditdetail.discount) As Amount, CREDITDETAIL.STATUS " & _
            "FROM ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN party ON credit.pcode = party.pcode) INNER JOIN product ON creditdetail.pno1 = product.pno1" & _
            " Where Credit.Creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") And Creditdetail.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, credit.creditno, credit.creditdate, product.pname, creditdetail.rate2, creditdetail.rate1, CREDITDETAIL.STATUS"
            ' With credit notes alone, the rows are ordered by party name only.
            Sql1 = " ORDER BY PARTY.PNAME "
            If STYPE = 1 Then
                ' Sales-return lines are matched to a sale through salesreturndetail.creditno =
                ' sale.invno and are dated by the sale's invoice date. The WHERE tests on party
                ' and product drop any row the left joins leave unmatched. The SRT- prefix keeps
                ' these rows distinct from credit rows, so UNION cannot merge across sources.
                Sql = Sql & " UNION SELECT party.pname AS PARTY, 'SRT-' + salesreturndetail.creditno AS SNO, sale.invdate AS SDATE, product.pname AS PRODUCT, salesreturndetail.rate2 AS INVRATE, salesreturndetail.rate1 AS CURRATE, " & _
                "SUM(salesreturndetail.quantity) AS QTY, (salesreturndetail.rate2-salesreturndetail.rate1) AS DIFF, SUM(salesreturndetail.amount-salesreturndetail.discount) AS AMOUNT,SALESreturndetail.STATUS " & _
                    "FROM ((salesreturndetail LEFT JOIN sale ON sale.invno=salesreturndetail.creditno) " & _
                    "LEFT JOIN product ON product.pno1=salesreturndetail.pno1) LEFT JOIN party ON party.pcode=SALE.pcode"
                Sql = Sql & _
                   " Where SALE.INVdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") And SALESRETURNDETAIL.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, salesreturndetail.creditno, SALE.invdate, product.pname, salesreturndetail.rate2, salesreturndetail.rate1, salesreturndetail.STATUS"
                ' Once a UNION is present, the output aliases are used for sorting. Within a
                ' party, documents therefore sort as text, which puts CDT- before SRT- and TRT-.
                Sql1 = " ORDER BY PARTY,SNO "
            End If
            If qtype = 1 Then
                ' Transfer-out return lines are matched through TOUTRETURNDETAIL.creditno =
                ' TRANSFEROUT.invno, dated by the transfer's invoice date and prefixed TRT-. This
                ' branch can be added with or without the sales-return branch.
                Sql = Sql & " UNION SELECT party.pname AS PARTY,'TRT-' + TOUTRETURNDETAIL.creditno AS SNO,TRANSFEROUT.invdate AS SDATE,product.pname AS PRODUCT,TOUTRETURNDETAIL.rate2 AS INVRATE,TOUTRETURNDETAIL.rate1 AS CURRATE, " & _
                "SUM(TOUTRETURNDETAIL.quantity) AS QTY, (TOUTRETURNDETAIL.rate2-TOUTRETURNDETAIL.rate1) AS DIFF, SUM(TOUTRETURNDETAIL.amount-TOUTRETURNDETAIL.discount) AS AMOUNT,TOUTreturndetail.STATUS " & _
                    "FROM ((TOUTRETURNDETAIL LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TOUTRETURNDETAIL.creditno) " & _
                    "LEFT JOIN product ON product.pno1=TOUTRETURNDETAIL.pno1)LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode"
                Sql = Sql & _
                  " Where TRANSFEROUT.INVdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pcode In (" & P_TPROD1 & ") And TOUTRETURNDETAIL.Status In (" & P_Status & ") and product.company in (" & P_TPROD2 & ") GROUP BY party.pname, TOUTRETURNDETAIL.creditno, TRANSFEROUT.invdate, product.pname, TOUTRETURNDETAIL.rate2, TOUTRETURNDETAIL.rate1 , TOUTreturndetail.STATUS"
                Sql1 = " ORDER BY PARTY,SNO "
            End If

            rs = Nothing
            rs = New ADODB.Recordset
            ' A static cursor is used so that RecordCount and AbsolutePosition give real values
            ' for the row checks below.
            rs.Open(Sql & Sql1, conn, ADODB.CursorTypeEnum.adOpenStatic)
            rsTotRecord = rs.RecordCount
            mrow = rsTotRecord + 5
            rsRow = 1
            mHead = "Party Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' With no matching rows, the grid keeps only its header and blank rows, and ProcessId
            ' is still 0 when the progress window is closed below.
            If rsTotRecord > 0 Then
                Do While rs.EOF = False
                    ' The first record opens the progress window. Each later record asks whether
                    ' the user cancelled.
                    rsRow = rs.AbsolutePosition
                    Label1 = "Party Product Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(rsRow) = 1 Then
                        ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", Label1)
                    Else
                        ' On cancel, the rows already written remain, and the function leaves
                        ' before the trailing row, fixed-row setup and user log.
                        If pmsProcessStatus(ProcessId, "") = True Then
                            rs.Close()
                            conn.Close()
                            rs = Nothing
                            Call pmsCloseProcess(ProcessId)
                            Exit Function
                        End If
                    End If
                    Label2 = "Gathering Information....."
                    s = CType(rs.Fields("Party").Value, String)
                    ' PName starts empty, so the first record always takes this branch. The
                    ' pending totals of the previous party are written before its name is
                    ' replaced.
                    If s <> PName Then
                        ' m_Tot counts the lines of the current document. A single-line document
                        ' gets no bill total, because its line already shows the amount.
                        If Val(m_Tot) > 1 Then
                            myRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = myRow + 1
                            .MSHFlexGrid1.row = myRow
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(myRow, 0, "BILL TOTAL : ")
                            .MSHFlexGrid1.row = myRow
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(myRow, 8, Format(Val(BillTot), "########0.00"))
                        End If
                        ' m_Tot is reset when the party changes, so the branches above only carry
                        ' the previous party's pending bill total; m_wise counts that party's
                        ' documents, and a party total appears only when it had two or more.
                        If Val(m_wise) > 1 Then
                            myRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = myRow + 1
                            .MSHFlexGrid1.row = myRow
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(myRow, 0, "PARTY TOTAL : ")
                            .MSHFlexGrid1.row = myRow
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(myRow, 8, Format(Val(Totone), "########0.00"))
                        End If
                        ' The party name is placed on a new row, and the first document line of
                        ' that party fills the same row.
                        myRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = myRow + 1
                        .MSHFlexGrid1.set_TextMatrix(myRow, 0, rs.Fields("Party").Value)
                        .MSHFlexGrid1.Row = myRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        m_wise = 0
                        ' m_Ino counts parties, which decides later whether a grand total is
                        ' written.
                        m_Ino = m_Ino + 1
                        BillTot = 0
                        m_Tot = 0
                        Totone = 0
                    Else
                        ' A further line of the same party gets its own new row.
                        myRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = myRow + 1
                    End If
                    PName = CType(rs.Fields("Party").Value, String)
                    FNO = CType(rs.Fields("Sno").Value, String)
                    ' On a new document, any pending bill total is written on a fresh row. The row
                    ' added just before is then left blank above that total, and the next document
                    ' starts on another new row. For example, CDT-1 with amounts 100 and 50
                    ' followed by CDT-2 gives a blank row, then BILL TOTAL 150.00, then CDT-2's
                    ' first line.
                    If FNO <> m_prev Then
                        If Val(m_Tot) > 1 Then
                            myRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = myRow + 1
                            .MSHFlexGrid1.row = myRow
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(myRow, 0, "BILL TOTAL : ")
                            .MSHFlexGrid1.row = myRow
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(myRow, 8, Format(Val(BillTot), "########0.00"))
                            myRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = myRow + 1
                        End If
                        ' The document number and date appear only on a document's first line.
                        ' Following lines show just product and figures.
                        .MSHFlexGrid1.set_TextMatrix(myRow, 1, rs.Fields("Sno").Value)
                        .MSHFlexGrid1.set_TextMatrix(myRow, 2, Format(rs.Fields("Sdate").Value, "dd/MM/yy"))
                        m_wise = m_wise + 1
                        BillTot = 0
                        m_Tot = 0
                    End If
                    m_prev = CType(rs.Fields("Sno").Value, String)
                    .MSHFlexGrid1.set_TextMatrix(myRow, 3, rs.Fields("Product").Value)
                    ' Fractional quantities show up to four decimals, so 2.5 shows as 2.5, while
                    ' whole quantities such as 3 are written as they are.
                    If rs.Fields("Qty").Value <> Int(rs.Fields("Qty").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(myRow, 4, Format(rs.Fields("Qty").Value, "########0.0###"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(myRow, 4, rs.Fields("Qty").Value)
                    End If
                    .MSHFlexGrid1.set_TextMatrix(myRow, 5, Format(rs.Fields("Invrate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(myRow, 6, Format(rs.Fields("Currate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(myRow, 7, Format(rs.Fields("Diff").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(myRow, 8, Format(rs.Fields("Amount").Value, "########0.00"))
                    ' Only E, P, B and F get a label. Any other status leaves column 9 empty.
                    If rs.Fields("STATUS").Value = "E" Then
                        .MSHFlexGrid1.set_TextMatrix(myRow, 9, "EXPIRY")
                    ElseIf rs.Fields("STATUS").Value = "P" Then
                        .MSHFlexGrid1.set_TextMatrix(myRow, 9, "PRICE DIFF")
                    ElseIf rs.Fields("STATUS").Value = "B" Then
                        .MSHFlexGrid1.set_TextMatrix(myRow, 9, "BREAKAGE")
                    ElseIf rs.Fields("STATUS").Value = "F" Then
                        .MSHFlexGrid1.set_TextMatrix(myRow, 9, "SALES RET")
                    End If
                    ' The totals add the two-decimal text already written to column 8, so they sum
                    ' the rounded amounts shown rather than the raw values.
                    BillTot = Val(BillTot) + Val(.MSHFlexGrid1.get_TextMatrix(myRow, 8))
                    Totone = Val(Totone) + Val(.MSHFlexGrid1.get_TextMatrix(myRow, 8))
                    ' Gval is never reset, so it runs across all parties to give the grand total.
                    Gval = Val(Gval) + Val(.MSHFlexGrid1.get_TextMatrix(myRow, 8))
                    ' m_Tot counts every line, but it resets only on a new party or document,
                    ' which makes it the line count of the current document.
                    m_Tot = m_Tot + 1
                    PName1 = s
                    rs.MoveNext()
                Loop
                ' After the loop, the totals still pending for the last document and the last
                ' party are written out, under the same more-than-one rules.
                If Val(m_Tot) > 1 Then
                    myRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = myRow + 1
                    .MSHFlexGrid1.row = myRow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(myRow, 0, "BILL TOTAL : ")
                    .MSHFlexGrid1.row = myRow
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(myRow, 8, Format(Val(BillTot), "########0.00"))
                End If
                If Val(m_wise) > 1 Then
                    myRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = myRow + 1
                    .MSHFlexGrid1.row = myRow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(myRow, 0, "PARTY TOTAL : ")
                    .MSHFlexGrid1.row = myRow
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(myRow, 8, Format(Val(Totone), "########0.00"))
                End If
                ' The grand total appears only when there are two or more parties. One blank row
                ' is added first, then a yellow grand total row.
                If Val(m_Ino) > 1 Then
                    myRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = myRow + 1
                    myRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = myRow + 1
                    .MSHFlexGrid1.row = myRow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(myRow, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.row = myRow
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(myRow, 8, Format(Val(Gval), "########0.00"))
                End If
            End If
            rs.Close()
            ' One blank row is added at the end, and FixedRows = 1 keeps the header row fixed
            ' while scrolling.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            Call pmsCloseProcess(ProcessId)
            ' The user log records the form caption and up to the first 200 characters of the
            ' heading label.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        conn.Close()

        rs = Nothing
        ' The recordset reference is released above, then a garbage collection is forced so the
        ' released objects can be collected.
        GC.Collect()
    End Function
End Class
