Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds a party-wise credit register in the form's MSHFlexGrid1. A query over credit notes is
    ''' read row by row, optionally unioned with sales returns (STYPE = 1) and transfer-out returns
    ''' (qtype = 1). Each party, bill and product line is laid out, with bill, party and grand
    ''' totals in column 8. P_TPROD1, P_Status and P_TPROD2 are pasted verbatim inside IN (...)
    ''' lists, and p_Dt1/p_Dt2 between # date delimiters, so callers must pass them already in query
    ''' form. No return value is assigned, so callers get Nothing.
    ''' </summary>
    Function Sk_PartyProdCreditRegister_NOV2009_g25022019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal P_Status As Object, ByVal STYPE As Integer, ByVal qtype As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, a failing statement is skipped and execution continues. If the query
        ' cannot open, Rsno keeps its default 0, so only the header row, title and caption are
        ' produced.
        On Error Resume Next
        Dim myact As New ADODB.Connection
        Dim myrs As New ADODB.Recordset
        myact.Open(constring)
        Dim sqlstr, sqlstr1, pkey, pkey1, rptheader As String
        Dim Rsno, rr2, ProcessId As Integer
        Dim irow, sno As Long
        Dim prnt_msg, [OPERATOR] As String
        '****
        Dim GrandTOTAL, Amount_Nov2009, Ptot As Double
        Dim PCNT, PTCount, Pcount As Integer
        Dim Sno15, sno2 As String
        Dim PrevName As String
        myform.MSHFlexGrid1.Clear()
        ' The loop always appends past the current row count, so row 1 stays blank and the first
        ' party begins at row 2.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(10)
        ' Ten columns: party, bill number, date, product, quantity, invoice rate, current rate,
        ' difference, amount and status. Column 8 is the one the totals read and write. Alignment
        ' 1 is left-centre for text columns and 7 is right-centre for numeric ones.
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "CREDIT NO")
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "CDT DATE")
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "INV RATE")
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "CURR RATE")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "DIFF")
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "STATUS")
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
        ' G25022019
        'SQL PARTY PRODUCT WISE CREDIT REGISTER
        sqlstr = "SELECT party.pname As Party, " & _
          "'CDT-' + credit.creditno As Sno, " & _
          "credit.creditdate As Sdate, " & _
          "product.pname As Product, " & _
          "creditdetail.rate2 As Invrate, " & _
          "creditdetail.rate1 As Currate, " & _
          "Sum(creditdetail.quantity) AS Qty," & _
          "(creditdetail.rate2-creditdetail.rate1) As Diff, " & _
          "Sum(creditdetail.Amount-Creditdetail.discount) As Amount, " & _
          "CREDITDETAIL.STATUS " & _
          "FROM ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) " & _
          "INNER JOIN party ON credit.pcode = party.pcode) " & _
          "INNER JOIN product ON creditdetail.pno1 = product.pno1 " & _
          "Where Credit.Creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
          "And party.pcode In (" & P_TPROD1 & ") " & _
          "And Creditdetail.Status In (" & P_Status & ") " & _
          "and product.company in (" & P_TPROD2 & ") " & _
          "GROUP BY party.pname, credit.creditno, credit.creditdate, product.pname, creditdetail.rate2, creditdetail.rate1, CREDITDETAIL.STATUS"

        sqlstr1 = " ORDER BY PARTY.PNAME "
        If STYPE = 1 Then
            ' Sales-return lines are dated by, and filtered on, the linked sale's invoice date,
            ' and take their party from that sale's pcode. UNION also drops rows identical in all
            ' ten columns.
            sqlstr += " UNION SELECT party.pname AS PARTY, " & _
             "'SRT-' + salesreturndetail.creditno AS SNO, " & _
             "sale.invdate AS SDATE, " & _
             "product.pname AS PRODUCT, " & _
             "salesreturndetail.rate2 AS INVRATE, " & _
             "salesreturndetail.rate1 AS CURRATE, " & _
             "SUM(salesreturndetail.quantity) AS QTY, " & _
             "(salesreturndetail.rate2-salesreturndetail.rate1) AS DIFF, " & _
             "SUM(salesreturndetail.amount-salesreturndetail.discount) AS AMOUNT," & _
             "SALESreturndetail.STATUS " & _
             "FROM ((salesreturndetail LEFT JOIN sale ON sale.invno=salesreturndetail.creditno) " & _
             "LEFT JOIN product ON product.pno1=salesreturndetail.pno1) " & _
             "LEFT JOIN party ON party.pcode=SALE.pcode " & _
             "Where SALE.INVdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
             "And party.pcode In (" & P_TPROD1 & ") " & _
             "And SALESRETURNDETAIL.Status In (" & P_Status & ") " & _
             "and product.company in (" & P_TPROD2 & ") " & _
             "GROUP BY party.pname, salesreturndetail.creditno, SALE.invdate, product.pname, salesreturndetail.rate2, salesreturndetail.rate1, salesreturndetail.STATUS"

            ' In a UNION the ORDER BY names the output aliases. Sorting by SNO as well keeps each
            ' bill's lines adjacent, which the bill-break test below needs to print one number and
            ' one bill total per bill.
            sqlstr1 = " ORDER BY PARTY,SNO "

        End If

        If qtype = 1 Then
            ' Transfer-out returns follow the sales-return shape, with 'TRT-' numbers dated by the
            ' TRANSFEROUT invoice date.
            sqlstr += " UNION SELECT party.pname AS PARTY,'TRT-' + TOUTRETURNDETAIL.creditno AS SNO," & _
                     "TRANSFEROUT.invdate AS SDATE,product.pname AS PRODUCT," & _
                     "TOUTRETURNDETAIL.rate2 AS INVRATE,TOUTRETURNDETAIL.rate1 AS CURRATE, " & _
                     "SUM(TOUTRETURNDETAIL.quantity) AS QTY, " & _
                     "(TOUTRETURNDETAIL.rate2-TOUTRETURNDETAIL.rate1) AS DIFF, " & _
                     "SUM(TOUTRETURNDETAIL.amount-TOUTRETURNDETAIL.discount) AS AMOUNT,TOUTreturndetail.STATUS " & _
                     "FROM ((TOUTRETURNDETAIL LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TOUTRETURNDETAIL.creditno) " & _
                     "LEFT JOIN product ON product.pno1=TOUTRETURNDETAIL.pno1)" & _
                     "LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode " & _
                     "Where TRANSFEROUT.INVdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                     "And party.pcode In (" & P_TPROD1 & ") " & _
                     "And TOUTRETURNDETAIL.Status In (" & P_Status & ") " & _
                     "and product.company in (" & P_TPROD2 & ") " & _
                     "GROUP BY party.pname, TOUTRETURNDETAIL.creditno, TRANSFEROUT.invdate, product.pname, TOUTRETURNDETAIL.rate2, TOUTRETURNDETAIL.rate1 , TOUTreturndetail.STATUS"

            sqlstr1 = " ORDER BY PARTY,SNO "
        End If

        myrs = Nothing

        myrs = New ADODB.Recordset
        ' A static cursor makes RecordCount and AbsolutePosition return real values; a
        ' forward-only cursor would report -1 for the count.
        myrs.Open(sqlstr & sqlstr1, myact, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Rsno = myrs.RecordCount
        irow = Rsno + 5
        sno = 1
        'G25022019
        rptheader = "Party/Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        If Rsno > 0 Then
            Do While Not myrs.EOF
                Dim currec As Long = myrs.AbsolutePosition
                prnt_msg = "Party Product Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first record (AbsolutePosition 1) opens the progress window and every later
                ' record polls it. When pmsProcessStatus returns True, the recordset and
                ' connection are closed and the method returns with the grid only partly filled.
                If Val(currec) = 1 Then
                    ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", prnt_msg)
                Else
                    If pmsProcessStatus(ProcessId, "") Then
                        pmsCloseProcess(ProcessId)
                        If myrs.State = 1 Then myrs.Close()
                        myact.Close()
                        Exit Function
                    End If
                End If

                [OPERATOR] = "Gathering Information....."
                pkey = myrs.Fields("Party").Value
                '**Column Name - Party/Product
                '**DATE-26FEB2011
                '*******
                If pkey <> PrevName Then
                    If Val(Pcount) > 1 Then
                        rr2 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rr2 + 1
                        myform.MSHFlexGrid1.Row = rr2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rr2, 0, "BILL TOTAL : ")

                        myform.MSHFlexGrid1.Row = rr2
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rr2, 8, Format(Val(Amount_Nov2009), "########0.00"))
                    End If
                    '***
                    If Val(PCNT) > 1 Then

                        rr2 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rr2 + 1
                        myform.MSHFlexGrid1.Row = rr2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(rr2, 0, "PARTY TOTAL : ")

                        myform.MSHFlexGrid1.Row = rr2
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(rr2, 8, Format(Val(Ptot), "########0.00"))
                    End If

                    rr2 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rr2 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 0, myrs.Fields("Party").Value)
                    PCNT = 0
                    PTCount = PTCount + 1
                    Amount_Nov2009 = 0
                    Pcount = 0
                    Ptot = 0
                Else
                    ' Same party: a fresh row for this line. If the bill also changes, this row
                    ' stays blank and separates the previous bill's lines from its total.
                    rr2 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rr2 + 1
                End If
                PrevName = myrs.Fields("Party").Value
                Sno15 = myrs.Fields("Sno").Value
                '********
                If Sno15 <> sno2 Then

                    If Val(Pcount) > 1 Then

                        rr2 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rr2 + 1
                        myform.MSHFlexGrid1.Row = rr2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rr2, 0, "BILL TOTAL")

                        myform.MSHFlexGrid1.Row = rr2
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rr2, 8, Format(Val(Amount_Nov2009), "########0.00"))

                        rr2 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rr2 + 1
                    End If
                    '***
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 1, myrs.Fields("Sno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 2, Format(myrs.Fields("Sdate").Value, "dd/MM/yy"))
                    PCNT = PCNT + 1

                    Amount_Nov2009 = 0
                    Pcount = 0
                End If
                sno2 = myrs.Fields("Sno").Value
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 3, myrs.Fields("Product").Value)
                ' Whole quantities are written as they come and fractional ones with up to four
                ' decimals, e.g. 2.5 shows as 2.5 and 3 as 3.
                If myrs.Fields("Qty").Value <> Int(myrs.Fields("Qty").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 4, Format(myrs.Fields("Qty").Value, "########0.0###"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 4, myrs.Fields("Qty").Value)
                End If
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 5, Format(myrs.Fields("Invrate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 6, Format(myrs.Fields("Currate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 7, Format(myrs.Fields("Diff").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 8, Format(myrs.Fields("Amount").Value, "########0.00"))
                ' Status codes E, P, B and F map to labels; any other code leaves column 9 empty.
                If myrs.Fields("STATUS").Value = "E" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 9, "EXPIRY")
                ElseIf myrs.Fields("STATUS").Value = "P" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 9, "PRICE DIFF")
                ElseIf myrs.Fields("STATUS").Value = "B" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 9, "BREAKAGE")
                ElseIf myrs.Fields("STATUS").Value = "F" Then
                    myform.MSHFlexGrid1.set_TextMatrix(rr2, 9, "SALES RET")
                End If
                ' The three running sums read back the formatted cell rather than the field, so
                ' totals add the two-decimal values shown. Val can parse them because the format
                ' has no thousands separator.
                Amount_Nov2009 = Val(Amount_Nov2009) + Val(myform.MSHFlexGrid1.get_TextMatrix(rr2, 8))
                Ptot = Val(Ptot) + Val(myform.MSHFlexGrid1.get_TextMatrix(rr2, 8))
                GrandTOTAL = Val(GrandTOTAL) + Val(myform.MSHFlexGrid1.get_TextMatrix(rr2, 8))
                Pcount = Pcount + 1
                pkey1 = pkey
                myrs.MoveNext()
            Loop
            '********
            If Val(Pcount) > 1 Then

                rr2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rr2 + 1
                myform.MSHFlexGrid1.Row = rr2
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 0, "BILL TOTAL : ")

                myform.MSHFlexGrid1.Row = rr2
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 8, Format(Val(Amount_Nov2009), "########0.00"))
            End If
            '***
            If Val(PCNT) > 1 Then

                rr2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rr2 + 1
                myform.MSHFlexGrid1.Row = rr2
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 0, "PARTY TOTAL : ")

                myform.MSHFlexGrid1.Row = rr2
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 8, Format(Val(Ptot), "########0.00"))
            End If
            '*****
            If Val(PTCount) > 1 Then

                rr2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rr2 + 1
                '*****
                rr2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rr2 + 1
                myform.MSHFlexGrid1.Row = rr2
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 0, "GRAND TOTAL : ")

                myform.MSHFlexGrid1.Row = rr2
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.Cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rr2, 8, Format(Val(GrandTOTAL), "########0.00"))
            End If
        End If
        If Not IsNothing(myrs) Then
            If myrs.State = 1 Then myrs.Close()
            myrs = Nothing
        End If
        ' One trailing empty row is added, row 0 is fixed as the header, and the cursor is placed
        ' on the first data cell.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1

        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        If cdt1 = h_cdt1 Then
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Label3.Text = "Party/Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Label3.Text = "Party/Product Wise Credit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "|| Party/Product Wise Credit Register[P DIFF] Accounts ||"
        ' letterformat 0 shows the filled form; any other value fills the grid but keeps the form
        ' hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Also reached when no record was read, in which case ProcessId is still 0.
        pmsCloseProcess(ProcessId)
        ' Clears only this method's reference; the caller's form object is unaffected.
        myform = Nothing

        myact.Close()
        myrs = Nothing
        GC.Collect()

    End Function

End Class
