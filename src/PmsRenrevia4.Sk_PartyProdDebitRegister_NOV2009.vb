Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Builds a debit register in the form's MSHFlexGrid1, laid out like the credit register. Debit
    ''' notes are read, optionally unioned with purchase returns (STYPE = 1) and transfer-in returns
    ''' (qtype = 1). Rows are grouped by party (headed COMPANY in the grid) and bill, with bill,
    ''' company and grand totals in column 8. Parties are filtered by name through p_tprod, and the
    ''' query has no product-company condition. A completed run ends by writing a user-log entry
    ''' with the form caption and title.
    ''' </summary>
    Public Sub Sk_PartyProdDebitRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal P_TPROD1 As String, ByVal P_Status As Object, ByVal STYPE As Integer, ByVal qtype As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim PrevName As String
        Dim PrevName1 As String
        Dim AccId As Integer
        Dim Subtotal3 As Double
        Dim Subtotal8 As Double
        Dim Subtotal9 As Double
        Dim taxamount As Double
        Dim taxamount1 As Double
        Dim prevacccode As Integer
        Dim prevsminor As Integer
        Dim Ptext As String
        Dim refresult As Boolean
        Dim rflg As Boolean
        ' A connection or register query that cannot open raises its error to the caller. Any
        ' other failing statement (a NULL field) is skipped.
        On Error GoTo 0
        Dim ERRFILENO As Short
        Dim errordescription As String
        Dim ERRLINENO As String
        Dim Err2 As Object
        Dim ERRSUBNAME As String
        Dim gerrorcode As Integer
        Dim gerrordescription As String
        Dim Pid As Integer
        Dim RsTmpMNo As ADODB.Recordset
        Dim ErrLog As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        Dim FORMHEADER As String
        Dim RsTmp As ADODB.Recordset
        Dim RecordCounter As Long
        Dim TotNoOfRecs As Integer
        Dim Sqlstring As String
        Dim TmpAcc As String
        Dim TmpCredit As Long
        Dim TmpCreditNo As Long
        Dim Bno As String
        Dim TBno As Integer
        Dim Prevbno As String
        Dim svat As String
        Dim SubBno As Integer
        Dim Tprice As Double
        Dim Purrate As Double
        Dim Subbill As String
        Dim GRTOTAL As String
        Dim partytotal As Double
        Dim FTAXAMT As Double
        Dim FBASICAMT As Double
        Dim FSRDAMT As Double
        Dim Qno As Integer
        Dim AmtTobePaid As Double
        Dim tcash As Double
        Dim cashmode As Boolean
        Dim TotalPaid As Double
        Dim Cash_Amt As Double
        Dim DDF_Amt As Double
        Dim putbillname As Boolean
        Dim myaddcheck As Double
        Dim mydedcheck As Double
        Dim TTotalcheque As Double
        Dim ccard As Double
        Dim ERRMYTAG As String
        Dim tday As Date
        Dim tweek As Integer
        Dim tmonth As Integer
        Dim tyear As Integer
        Dim PrtCurrent As Integer
        cn = New ADODB.Connection
        ' The connection opens while errors still propagate, so a bad constring raises to the
        ' caller before the form is touched. Resume Next takes over only after it succeeds.
        cn.Open(constring)
        On Error Resume Next
        RsTmp = New ADODB.Recordset
        ' Unlike the credit register, the form is shown or hidden, and its caption and title are
        ' set, before the grid is filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| Debit Note Register Price Diff Accounts ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "Company/Product Wise Debit Register[Price Diff] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Company/Product Wise Debit Register[Price Diff] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        With myform
            ' Same ten-column layout as the credit register: columns 4 to 8 are right-aligned
            ' numbers, the rest left-aligned text.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(10)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY NAME")
            .MSHFlexGrid1.set_ColWidth(0, 2300)
            .MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "DEBIT NO")
            .MSHFlexGrid1.set_ColWidth(1, 1200)
            .MSHFlexGrid1.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "DDT DATE")
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(3, 2500)
            .MSHFlexGrid1.set_ColAlignment(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "QTY")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColAlignment(4, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "INV RATE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "CURR RATE")
            .MSHFlexGrid1.set_ColWidth(6, 1300)
            .MSHFlexGrid1.set_ColAlignment(6, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "DIFF")
            .MSHFlexGrid1.set_ColWidth(7, 1300)
            .MSHFlexGrid1.set_ColAlignment(7, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_TextMatrix(0, 8, "AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_TextMatrix(0, 9, "STATUS")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            ' Totals state: gc3 counts lines in the current bill, Qno bills in the current company
            ' and sctotal1 companies listed. Subtotal3, ScTotal3 and ScTotal2 hold the bill,
            ' company and grand sums, and gc1 is the grid row being written. VB names are
            ' case-insensitive, so Sctotal1, ScTotal1 and Gc3 below are these same locals.
            Dim prevparty As String
            Dim currparty As String
            Dim prevSno As String
            Dim currSno As String
            Dim SecondPrevSno As String
            Dim Invrate As Double
            Dim Currate As Double
            Dim QTYTOTAL As Double
            Dim INVTOTAL As Double
            Dim CUTTTOTAL As Double
            Dim gc1, gc2, gc3 As Integer
            Dim sctotal1 As Integer
            Dim ScTotal2 As Double
            Dim ScTotal3 As Double
            ' Debit lines are grouped by party, bill, date, product, both rates and status. The
            ' 'DDT-' prefix separates debit numbers from the optional unions' return numbers.
            ' p_tprod and P_Status go verbatim into IN lists, so they must already be quoted,
            ' comma-separated values.
            Sqlstring = "SELECT party.pname As Party, 'DDT-' + debit.creditno As Sno, debit.creditdate As Sdate, product.pname As Product, debitdetail.rate2 As Invrate, debitdetail.rate1 As Currate, Sum(debitdetail.quantity) AS Qty,(debitdetail.rate2-debitdetail.rate1) As Diff, Sum(debitdetail.Amount-debitdetail.discount) As Amount,DEBITDETAIL.STATUS "
            Sqlstring = Sqlstring & "FROM ((debit INNER JOIN debitdetail ON debit.creditno = debitdetail.creditno) INNER JOIN party ON debit.pcode = party.pcode) INNER JOIN product ON debitdetail.pno1 = product.pno1 "
            Sqlstring = Sqlstring & "Where debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And party.pname In (" & p_tprod & ") And debitdetail.Status In (" & P_Status & ")"
            Sqlstring = Sqlstring & " GROUP BY party.pname, debit.creditno, debit.creditdate, product.pname, debitdetail.rate2, debitdetail.rate1,DEBITDETAIL.STATUS"
            Dim ORDERBY As String
            ORDERBY = " ORDER BY PARTY.PNAME "
            If STYPE = 1 Then
                Sqlstring = Sqlstring & " UNION "
                ' Purchase-return lines link to PURCHASE through its SNO, are dated and filtered
                ' by the purchase date, and take their party from the purchase. Their numbers
                ' carry the 'PUR R-' prefix.
                Sqlstring = Sqlstring & "SELECT party.pname AS PARTY, 'PUR R-' + PURRETURNDETAIL.creditno AS SNO, PURCHASE.SDATE AS SDATE, product.pname AS PRODUCT, PURRETURNDETAIL.rate2 AS INVRATE, PURRETURNDETAIL.rate1 AS CURRATE, SUM(PURRETURNDETAIL.quantity) AS QTY, (PURRETURNDETAIL.rate2-PURRETURNDETAIL.rate1) AS DIFF, SUM(PURRETURNDETAIL.amount-PURRETURNDETAIL.discount) AS AMOUNT,PURRETURNDETAIL.STATUS "
                Sqlstring = Sqlstring & "FROM ((PURRETURNDETAIL LEFT JOIN PURCHASE ON PURCHASE.SNO=PURRETURNDETAIL.creditno) LEFT JOIN product ON product.pno1=PURRETURNDETAIL.pno1) LEFT JOIN party ON party.pcode=PURCHASE.pcode "
                Sqlstring = Sqlstring & "Where PURCHASE.Sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pNAME In (" & p_tprod & ") And PURRETURNDETAIL.Status In (" & P_Status & ")"
                Sqlstring = Sqlstring & " GROUP BY party.pname, PURRETURNDETAIL.creditno, PURCHASE.Sdate, product.pname, PURRETURNDETAIL.rate2, PURRETURNDETAIL.rate1, PURRETURNDETAIL.STATUS"
                ' With a UNION the ORDER BY names output aliases. Adding SNO keeps each bill's
                ' lines together for the bill breaks below.
                ORDERBY = " ORDER BY PARTY,SNO "
            End If
            If qtype = 1 Then
                Sqlstring = Sqlstring & " UNION "
                ' Transfer-in returns mirror purchase returns against TRANSFERIN, with 'TIN R-'
                ' numbers.
                Sqlstring = Sqlstring & "SELECT party.pname AS PARTY,'TIN R-' + TINRETURNDETAIL.creditno AS SNO,TRANSFERIN.SDATE AS SDATE,product.pname AS PRODUCT,TINRETURNDETAIL.rate2 AS INVRATE,TINRETURNDETAIL.rate1 AS CURRATE, SUM(TINRETURNDETAIL.quantity) AS QTY, (TINRETURNDETAIL.rate2-TINRETURNDETAIL.rate1) AS DIFF, SUM(TINRETURNDETAIL.amount-TINRETURNDETAIL.discount) AS AMOUNT,TINRETURNDETAIL.STATUS "
                Sqlstring = Sqlstring & "FROM ((TINRETURNDETAIL LEFT JOIN TRANSFERIN ON TRANSFERIN.SNO=TINRETURNDETAIL.creditno) LEFT JOIN product ON product.pno1=TINRETURNDETAIL.pno1)LEFT JOIN party ON party.pcode=TRANSFERIN.pcode "
                Sqlstring = Sqlstring & "Where TRANSFERIN.Sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And party.pNAME In (" & p_tprod & ") And TINRETURNDETAIL.Status In (" & P_Status & ")"
                Sqlstring = Sqlstring & " GROUP BY party.pname, TINRETURNDETAIL.creditno, TRANSFERIN.SDATE, product.pname, TINRETURNDETAIL.rate2, TINRETURNDETAIL.rate1 , TINRETURNDETAIL.STATUS"
                ORDERBY = " ORDER BY PARTY,SNO "
            End If
            RsTmp = Nothing
            RsTmp = New ADODB.Recordset
            On Error GoTo 0
            ' By this point the form may already be visible with its headers and title, so a
            ' failing query surfaces after that.
            RsTmp.Open(Sqlstring & ORDERBY, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            On Error Resume Next
            ' The static cursor gives a real count. An empty result goes straight to the tidy-up
            ' and log entry, leaving only the header row.
            TotNoOfRecs = RsTmp.RecordCount
            Dim RowCount As Long
            RowCount = TotNoOfRecs + 5
            Dim ROWPOS As Long
            ROWPOS = 1
            If TotNoOfRecs > 0 Then
                Dim ProcessTitle As String
                While Not RsTmp.EOF
                    ' Progress and cancel exist only when the form is shown. With any other
                    ' letterformat no progress window opens, PrtCurrent stays 0, and that 0 is
                    ' what pmsCloseProcess receives at the end.
                    If letterformat = 0 Then
                        ROWPOS = RsTmp.AbsolutePosition
                        ProcessTitle = "Company/Product Wise Debit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(ROWPOS) = 1 Then
                            PrtCurrent = pmsSetProcess("Please Wait !!! Preparing Report.....", ProcessTitle)
                        Else
                            ' A True status closes the recordset, connection and progress window
                            ' and leaves. This skips the user-log entry and leaves the grid partly
                            ' filled.
                            If pmsProcessStatus(PrtCurrent, "") = True Then
                                If RsTmp.State = 1 Then RsTmp.Close()
                                cn.Close()
                                Call pmsCloseProcess(PrtCurrent)
                                Exit Sub
                            End If
                        End If
                        Ptext = "Gathering Information....."
                    End If
                    currparty = RsTmp.Fields("Party").Value
                    ' Company break. Writes the previous company's last bill total (if that bill
                    ' had more than one line) and company total (if it had more than one bill),
                    ' both in bold. Then a fresh row carries the company name and its first line,
                    ' and the per-company counters and sums restart.
                    If currparty <> prevparty Then
                        If Val(gc3) > 1 Then
                            gc1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = gc1 + 1
                            .MSHFlexGrid1.Row = gc1
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(gc1, 0, "BILL TOTAL : ")
                            .MSHFlexGrid1.Row = gc1
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(gc1, 8, Format(Val(Subtotal3), "########0.00"))
                        End If
                        If Val(Qno) > 1 Then
                            gc1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = gc1 + 1
                            .MSHFlexGrid1.Row = gc1
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(gc1, 0, "COMPANY TOTAL : ")
                            .MSHFlexGrid1.Row = gc1
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(gc1, 8, Format(Val(ScTotal3), "########0.00"))
                        End If
                        gc1 = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = gc1 + 1
                        .MSHFlexGrid1.set_TextMatrix(gc1, 0, RsTmp.Fields("Party").Value)
                        Qno = 0
                        sctotal1 = Sctotal1 + 1
                        Subtotal3 = 0
                        gc3 = 0
                        ScTotal3 = 0
                    Else
                        ' Same company: a fresh row for this line. On a bill change this row stays
                        ' blank ahead of the bill total.
                        gc1 = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = gc1 + 1
                    End If
                    prevparty = RsTmp.Fields("Party").Value
                    currSno = RsTmp.Fields("Sno").Value
                    ' Tested after the company break, so gc3 is already 0 for a new company's
                    ' first bill and no bill total is printed there.
                    If currSno <> SecondPrevSno Then
                        If Val(gc3) > 1 Then
                            gc1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = gc1 + 1
                            .MSHFlexGrid1.Row = gc1
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(gc1, 0, "BILL TOTAL : ")
                            .MSHFlexGrid1.Row = gc1
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(gc1, 8, Format(Val(Subtotal3), "########0.00"))
                            gc1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = gc1 + 1
                        End If
                        .MSHFlexGrid1.set_TextMatrix(gc1, 1, RsTmp.Fields("Sno").Value)
                        .MSHFlexGrid1.set_TextMatrix(gc1, 2, Format(RsTmp.Fields("Sdate").Value, "dd/MM/yy"))
                        Qno = Qno + 1
                        Subtotal3 = 0
                        Gc3 = 0
                    End If
                    SecondPrevSno = RsTmp.Fields("Sno").Value
                    ' Number and date are rewritten on every line, so each detail row shows its
                    ' bill number and date, not only a bill's first line as in the credit
                    ' register.
                    .MSHFlexGrid1.set_TextMatrix(gc1, 1, RsTmp.Fields("Sno").Value)
                    .MSHFlexGrid1.set_TextMatrix(gc1, 2, Format(RsTmp.Fields("Sdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(gc1, 3, RsTmp.Fields("Product").Value)
                    ' Fractional quantities use up to four decimals (2.5 shows as 2.5); whole ones
                    ' are written as they come.
                    If RsTmp.Fields("Qty").Value <> Int(RsTmp.Fields("Qty").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(gc1, 4, Format(RsTmp.Fields("Qty").Value, "########0.0###"))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gc1, 4, RsTmp.Fields("Qty").Value)
                    End If
                    .MSHFlexGrid1.set_TextMatrix(gc1, 5, Format(RsTmp.Fields("Invrate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(gc1, 6, Format(RsTmp.Fields("Currate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(gc1, 7, Format(RsTmp.Fields("Diff").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(gc1, 8, Format(RsTmp.Fields("Amount").Value, "########0.00"))
                    ' The sums read back the formatted amount cell, so every total matches the
                    ' two-decimal values displayed.
                    Subtotal3 = Val(Subtotal3) + Val(.MSHFlexGrid1.get_TextMatrix(gc1, 8))
                    ScTotal3 = Val(ScTotal3) + Val(.MSHFlexGrid1.get_TextMatrix(gc1, 8))
                    ScTotal2 = Val(ScTotal2) + Val(.MSHFlexGrid1.get_TextMatrix(gc1, 8))
                    ' Status codes E, P, B and F map to labels, with F reading PUR RET here; any
                    ' other code leaves column 9 blank.
                    If RsTmp.Fields("STATUS").Value = "E" Then
                        .MSHFlexGrid1.set_TextMatrix(gc1, 9, "EXPIRY")
                    ElseIf RsTmp.Fields("STATUS").Value = "P" Then
                        .MSHFlexGrid1.set_TextMatrix(gc1, 9, "PRICE DIFF")
                    ElseIf RsTmp.Fields("STATUS").Value = "B" Then
                        .MSHFlexGrid1.set_TextMatrix(gc1, 9, "BREAKAGE")
                    ElseIf RsTmp.Fields("STATUS").Value = "F" Then
                        .MSHFlexGrid1.set_TextMatrix(gc1, 9, "PUR RET")
                    End If
                    gc3 = gc3 + 1
                    prevSno = currparty
                    RsTmp.MoveNext()
                End While
                If Val(gc3) > 1 Then
                    gc1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gc1 + 1
                    .MSHFlexGrid1.Row = gc1
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(gc1, 0, "BILL TOTAL : ")
                    .MSHFlexGrid1.Row = gc1
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(gc1, 8, Format(Val(Subtotal3), "########0.00"))
                End If
                If Val(Qno) > 1 Then
                    gc1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gc1 + 1
                    .MSHFlexGrid1.Row = gc1
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(gc1, 0, "COMPANY TOTAL : ")
                    .MSHFlexGrid1.Row = gc1
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(gc1, 8, Format(Val(ScTotal3), "########0.00"))
                End If
                ' The grand total appears only when more than one company was listed. It follows a
                ' blank row and is highlighted yellow, unlike the bold bill and company totals.
                If Val(ScTotal1) > 1 Then
                    gc1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gc1 + 1
                    gc1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gc1 + 1
                    .MSHFlexGrid1.Row = gc1
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(gc1, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = gc1
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(gc1, 8, Format(Val(ScTotal2), "########0.00"))
                End If
            End If
            If Not IsNothing(RsTmp) Then
                If RsTmp.State = 1 Then RsTmp.Close()
                RsTmp = Nothing
            End If
            ' One trailing empty row is added, row 0 is fixed as the header, and the cursor is
            ' placed on the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' Logs the form caption and at most the first 200 characters of the title, with the
            ' connection string and operator passed in.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

        End With
        ' Also reached with PrtCurrent still 0 when the form was hidden or no record was read.
        Call pmsCloseProcess(PrtCurrent)
        With Nothing
            cn.Close()
        End With
        RsTmp = Nothing
        GC.Collect()
    End Sub
End Class
