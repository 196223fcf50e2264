' Builds a money receipt register for a date range in the form's MSHFlexGrid1, in one of two
' layouts chosen by P_Rt1. With P_Rt1 = 1 it shows one row of debit and credit totals per group;
' with P_Rt1 = 2 it lists each receipt under its group, with subtotals. P_Rt2 groups by day (1) or
' by month (2). One Jet/Access query joins money, moneydetail and party, and a single pass over
' its ordered rows finds group breaks by comparing each row's key with the previous one. Two
' running sums per group are reset at each break, and two report-wide sums are never reset. A
' progress window opened on the first record is polled on later records so the user can cancel,
' and the run ends by writing a user log entry and closing the window and the connection.
Partial Public Class PmsRenrevia4
    Public Sub Sk_MoneyReceiptRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                             ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_BL As Integer, ByVal P_Rt1 As Integer, ByVal P_Rt2 As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' From here any runtime error is skipped and execution goes on with the next statement, so
        ' a failed Open is noticed only by the state check below.
        On Error Resume Next
        Dim cls As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        If cn.State <> ADODB.ObjectStateEnum.adStateOpen Then MsgBox(Err.Description, MsgBoxStyle.Critical) : Exit Sub

        Dim cSql, ckd As String
        Dim cA As String
        Dim cAdate As String
        Dim cA1, cA2 As Double, cB As Integer, cC As Integer, cD As Integer, cE As Integer, cF As String, cG As String, cH As String, cI As String, cJ As String, cK As String, cL As String
        Dim cM As Double, grpdrtot As Double
        Dim cO, linedramt As Double, cP As Long, cQ As Long, cR As Integer, cS As Long, cT As String, cU As String
        Dim iCols, iCrCol, iGroups As Integer, cLastMno As String
        Dim cV As New ADODB.Recordset
        ' A letterformat of 0 shows the form on screen; any other value fills the grid on a hidden
        ' form.
        If letterformat = 0 Then myform.Show() Else myform.Hide()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Money Receipt Register Accounts ||"      'Setting Label Caption
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Money Receipt Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Money Receipt Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        With myform
            P_BL = 1
            cS = 200
            cQ = 1
            ' Both modes run the identical query; only the grid layout and the row handling in the
            ' loop differ. Mode 1 has three columns: group key, DR total and CR total.
            If Val(P_Rt1) = 1 Then

                ' Any '#' in the date strings is stripped before they are wrapped in '#', the Jet
                ' date-literal delimiter. Sorting by Len(mno) before mno makes numeric receipt
                ' numbers stored as text sort by value: '9' comes before '10' because length 1
                ' precedes length 2.
                cSql = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks," & _
                    "[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay" & _
                    " FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode" & _
                    " Where [money].mdate Between #" & Replace(p_Dt1, "#", "") & "# And #" & Replace(p_Dt2, "#", "") & "# Order By [money].mdate,Len([money].mno),[money].mno"

                .MSHFlexGrid1.Clear()
                ' Summary mode starts with only the header row, so the first group lands on row 1.
                .MSHFlexGrid1.Rows = 1
                .MSHFlexGrid1.Cols = 3
                ' Only the header text depends on P_Rt2, and a P_Rt2 other than 1 or 2 leaves it
                ' blank.
                If Val(P_Rt2) = 1 Then .MSHFlexGrid1.TextMatrix(0, 0) = "DATE"
                .MSHFlexGrid1.ColWidth(0) = 1700
                ' In MSHFlexGrid, alignment 1 is left-centre and 7, used for the amount columns,
                ' is right-centre.
                .MSHFlexGrid1.ColAlignment(0) = 1
                .MSHFlexGrid1.ColAlignmentFixed(0) = 1

                If Val(P_Rt2) = 2 Then .MSHFlexGrid1.TextMatrix(0, 0) = "MONTH"
                .MSHFlexGrid1.ColWidth(0) = 1700
                .MSHFlexGrid1.ColAlignment(0) = 1
                .MSHFlexGrid1.ColAlignmentFixed(0) = 1

                cE = 1
                .MSHFlexGrid1.TextMatrix(0, 1) = "DR AMT"
                .MSHFlexGrid1.ColWidth(1) = 1500
                .MSHFlexGrid1.ColAlignment(1) = 7
                .MSHFlexGrid1.ColAlignmentFixed(1) = 7

                iCrCol = 2
                .MSHFlexGrid1.TextMatrix(0, 2) = "CR AMT"
                .MSHFlexGrid1.ColWidth(2) = 1500
                .MSHFlexGrid1.ColAlignment(2) = 7
                .MSHFlexGrid1.ColAlignmentFixed(2) = 7

            ElseIf Val(P_Rt1) = 2 Then
                cSql = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks," & _
                    "[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay" & _
                    " FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode" & _
                    " Where [money].mdate Between #" & Replace(p_Dt1, "#", "") & "# And #" & Replace(p_Dt2, "#", "") & "# Order By [money].mdate,Len([money].mno),[money].mno"
                .MSHFlexGrid1.Clear()
                ' Detail mode starts with one blank row under the header, so the first group
                ' header lands on row 2.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.Cols = 7
                If Val(P_Rt2) = 1 Then .MSHFlexGrid1.TextMatrix(0, 0) = "DATE/RCP NO"
                .MSHFlexGrid1.ColWidth(0) = 1700
                .MSHFlexGrid1.ColAlignment(0) = 1
                .MSHFlexGrid1.ColAlignmentFixed(0) = 1
                If Val(P_Rt2) = 2 Then .MSHFlexGrid1.TextMatrix(0, 0) = "MONTH/RCP NO"
                .MSHFlexGrid1.ColWidth(0) = 1700
                .MSHFlexGrid1.ColAlignment(0) = 1
                .MSHFlexGrid1.ColAlignmentFixed(0) = 1
                ' When grouping is by day, this DATE column is removed again at the end, because
                ' the group header already shows the date.
                .MSHFlexGrid1.TextMatrix(0, 1) = "DATE"
                .MSHFlexGrid1.ColWidth(1) = 1100
                .MSHFlexGrid1.ColAlignment(1) = 1
                .MSHFlexGrid1.ColAlignmentFixed(1) = 1
                .MSHFlexGrid1.TextMatrix(0, 2) = "PARTY / DESCRIPTION "
                .MSHFlexGrid1.ColWidth(2) = 2700
                .MSHFlexGrid1.ColAlignment(2) = 1
                .MSHFlexGrid1.ColAlignmentFixed(2) = 1

                .MSHFlexGrid1.TextMatrix(0, 3) = "DR AMT"
                .MSHFlexGrid1.ColWidth(3) = 1500
                .MSHFlexGrid1.ColAlignment(3) = 7
                .MSHFlexGrid1.ColAlignmentFixed(3) = 7

                .MSHFlexGrid1.TextMatrix(0, 4) = "CR AMT"
                .MSHFlexGrid1.ColWidth(4) = 1500
                .MSHFlexGrid1.ColAlignment(4) = 7
                .MSHFlexGrid1.ColAlignmentFixed(4) = 7

                .MSHFlexGrid1.TextMatrix(0, 5) = "NARRATION"
                .MSHFlexGrid1.ColWidth(5) = 2000
                .MSHFlexGrid1.ColAlignment(5) = 1
                .MSHFlexGrid1.ColAlignmentFixed(5) = 1

                .MSHFlexGrid1.TextMatrix(0, 6) = "CH/DD DETAIL"
                .MSHFlexGrid1.ColWidth(6) = 2500
                .MSHFlexGrid1.ColAlignment(6) = 1
                .MSHFlexGrid1.ColAlignmentFixed(6) = 1

            End If

            iCols = .MSHFlexGrid1.Cols

            Dim mvar1(iCols), mvar2(iCols), mvar3(iCols), mvar4(iCols) As Object   ' Dimensioning 4 variables for data assignment
            cV = Nothing

            ' Filling Data to recordset cV
            cV = New ADODB.Recordset
            ' A static cursor is needed so that RecordCount and AbsolutePosition return real
            ' values; a forward-only cursor reports -1 for RecordCount.
            cV.Open(cSql, cn, ADODB.CursorTypeEnum.adOpenStatic)

            cC = cV.RecordCount
            cS = cC + 5  ' SET DATA LENGTH FOR PROCESS
            cQ = 1
            If cC > 0 Then
                Do While Not cV.EOF
                    cP = cV.AbsolutePosition
                    cT = "Money Receipt Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The progress window is created on the first record only. Every later record
                    ' polls pmsProcessStatus with the handle cR, and a True result closes the
                    ' recordset, the connection and the window and abandons the report part-way.
                    If Val(cP) = 1 Then   'SETING FORM CONTROL POSITION
                        cR = pmsSetProcess("Please Wait !!! Preparing Report.....", cT)
                    Else : If pmsProcessStatus(cR, "") Then cV.Close() : cn.Close() : pmsCloseProcess(cR) : Exit Sub
                    End If

                    ckd = "Gathering Information....."

                    ' QUERYING COLUMNS FROM RECORDSET cV
                    If P_Rt2 = 1 Then cU = Format(cV.Fields("Mdate").Value, "dd/MM/yy")
                    If P_Rt2 = 2 Then cU = UCase(cV.Fields("MMonth").Value)
                    If cU <> cAdate Then


                        ' Break handling runs before the group sums are reset, so the subtotal
                        ' uses the finished group's values. A subtotal appears only when the group
                        ' held more than one receipt, and a spacer row follows any non-empty
                        ' group. Example: receipt 1 with two lines and receipt 2 fill rows 2 to 5,
                        ' so the next break writes the subtotal on row 6, a blank row 7 and the
                        ' new header on row 8.
                        If P_Rt1 = 2 And cD > 1 Then
                            cB = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = cB + 1
                            .MSHFlexGrid1.row = cB
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.TextMatrix(cB, 0) = "TOTAL : "

                            .MSHFlexGrid1.row = cB
                            .MSHFlexGrid1.col = 3
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.TextMatrix(cB, 3) = Format(Val(grpdrtot), "########0.00")
                            .MSHFlexGrid1.row = cB
                            .MSHFlexGrid1.col = 4
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.TextMatrix(cB, 4) = Format(Val(cM), "########0.00")
                        End If
                        If P_Rt1 = 2 And cD > 0 Then
                            cB = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = cB + 1
                        End If
                        ' The header row holds the key in column 0. In summary mode cB is not
                        ' moved again, so this is also the row the loop keeps overwriting with the
                        ' group's running totals.
                        cB = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = cB + 1
                        .MSHFlexGrid1.TextMatrix(cB, 0) = cU

                        ' cD counts distinct receipts in the group, and grpdrtot and cM are the
                        ' group's debit and credit sums.
                        cD = 0
                        cM = 0.0#
                        grpdrtot = 0.0#

                        ' iGroups later decides whether a grand total is printed, which happens
                        ' only when there is more than one group.
                        iGroups = iGroups + 1

                        ' Clearing cF makes the first row of a new group start a new receipt row,
                        ' even if its mno equals the last one seen.
                        cA = ""
                        cF = ""
                        If P_Rt1 = 2 Then
                            .MSHFlexGrid1.Row = cB
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellBackColor = Color.Yellow
                        End If

                    End If


                    If P_Rt2 = 1 Then cAdate = Format(cV.Fields("Mdate").Value, "dd/MM/yy")

                    If P_Rt2 = 2 Then cAdate = UCase(cV.Fields("MMonth").Value)

                    ' A row whose mno differs from the previous row's starts a receipt line with
                    ' number, date, party, narration and cheque details. Further moneydetail rows
                    ' of the same receipt add a row holding only the party. Either way, cB ends on
                    ' the row that receives this line's amounts.
                    If P_Rt1 = 2 Then
                        cA = cV.Fields("Mno").Value
                        cG = cV.Fields("Party").Value
                        If cA <> cF Then
                            cB = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = cB + 1
                            .MSHFlexGrid1.TextMatrix(cB, 0) = cV.Fields("Mno").Value
                            cD = cD + 1
                            .MSHFlexGrid1.TextMatrix(cB, 1) = Format(cV.Fields("Mdate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(cB, 2) = cV.Fields("Party").Value

                            If cV.Fields("Remarks").Value <> "" Then
                                .MSHFlexGrid1.TextMatrix(cB, 5) = cV.Fields("Remarks").Value
                            End If

                            ' Missing cheque parts become empty strings and the fixed layout is
                            ' kept: mopno 456 with no date, bank or payee gives 'NO-456,DT-,,'.
                            If cV.Fields("Mop").Value <> "C" Then
                                If Not IsDBNull(cV.Fields("Mopno").Value) AndAlso cV.Fields("Mopno").Value.ToString() <> "" Then cK = cV.Fields("Mopno").Value Else cK = ""
                                If Not IsDBNull(cV.Fields("Mopdate").Value) AndAlso cV.Fields("Mopdate").Value.ToString() <> "" Then cI = Format(cV.Fields("Mopdate").Value, "dd/MM/yy") Else cI = ""
                                If Not IsDBNull(cV.Fields("Mopbank").Value) AndAlso cV.Fields("Mopbank").Value.ToString() <> "" Then cL = cV.Fields("Mopbank").Value Else cL = ""
                                If Not IsDBNull(cV.Fields("Moppay").Value) AndAlso cV.Fields("Moppay").Value.ToString() <> "" Then cJ = cV.Fields("Moppay").Value Else cJ = ""
                                .MSHFlexGrid1.TextMatrix(cB, 6) = "NO-" & cK & ",DT-" & cI & "," & cL & "," & cJ
                            End If

                        Else
                            cB = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = cB + 1
                            .MSHFlexGrid1.TextMatrix(cB, 2) = cV.Fields("Party").Value
                        End If
                        cF = cV.Fields("Mno").Value
                        cH = cV.Fields("Party").Value
                    End If

                    ' Null or empty amounts count as zero, so the sums below never receive a
                    ' DBNull.
                    If Not IsDBNull(cV.Fields("Cramount").Value) AndAlso cV.Fields("Cramount").Value.ToString() <> "" Then
                        cO = cV.Fields("Cramount").Value
                    Else
                        cO = 0.0
                    End If


                    If Not IsDBNull(cV.Fields("dramount").Value) AndAlso cV.Fields("dramount").Value.ToString() <> "" Then
                        linedramt = cV.Fields("Dramount").Value
                    Else
                        linedramt = 0.0
                    End If

                    ' Each sum is passed through Format and assigned back to a Double, which
                    ' rounds it to two decimals after every addition. grpdrtot and cM are per
                    ' group, while cA2 (debit) and cA1 (credit) are report-wide and never reset.
                    grpdrtot = Val(grpdrtot) + Val(linedramt)
                    grpdrtot = Format(Val(grpdrtot), "########0.00")
                    cM = Val(cM) + Val(cO)
                    cM = Format(Val(cM), "########0.00")

                    cA2 = Val(cA2) + Val(linedramt)
                    cA2 = Format(Val(cA2), "########0.00")

                    cA1 = Val(cA1) + Val(cO)

                    cA1 = Format(Val(cA1), "########0.00")


                    ' Summary mode rewrites the group row on every record, so after the group's
                    ' last record the row shows the group totals. Detail mode shows each line's
                    ' own amounts instead.
                    If P_Rt1 = 1 Then
                        .MSHFlexGrid1.TextMatrix(cB, 1) = Format(Val(grpdrtot), "########0.00")
                        .MSHFlexGrid1.TextMatrix(cB, 2) = Format(Val(cM), "########0.00")

                    ElseIf P_Rt1 = 2 Then
                        .MSHFlexGrid1.TextMatrix(cB, 3) = Format(Val(linedramt), "########0.00")
                        .MSHFlexGrid1.TextMatrix(cB, 4) = Format(Val(cO), "########0.00")
                    End If
                    cLastMno = cV.Fields("Mno").Value

                    cV.MoveNext()
                Loop

                ' Inside the loop a subtotal is written only when a new group starts, so the last
                ' group's subtotal is written here under the same rule.
                If P_Rt1 = 2 And cD > 1 Then
                    cB = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = cB + 1
                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.TextMatrix(cB, 0) = "TOTAL : "

                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.TextMatrix(cB, 3) = Format(Val(grpdrtot), "########0.00")

                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.TextMatrix(cB, 4) = Format(Val(cM), "########0.00")
                End If

                ' Two rows are added: a blank spacer, then the yellow grand total row, with debits
                ' from cA2 and credits from cA1 placed in the mode's amount columns.
                If P_Rt1 = 2 And iGroups > 1 Then
                    cB = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = cB + 1
                    cB = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = cB + 1
                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellBackColor = Color.Yellow
                    .MSHFlexGrid1.TextMatrix(cB, 0) = "GRAND TOTAL : "
                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellBackColor = Color.Yellow
                    .MSHFlexGrid1.TextMatrix(cB, 3) = Format(Val(cA2), "########0.00")

                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellBackColor = Color.Yellow
                    .MSHFlexGrid1.TextMatrix(cB, 4) = Format(Val(cA1), "########0.00")
                ElseIf P_Rt1 = 1 And iGroups > 1 Then
                    cB = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = cB + 1
                    cB = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = cB + 1
                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellBackColor = Color.Yellow
                    .MSHFlexGrid1.TextMatrix(cB, 0) = "GRAND TOTAL : "

                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellBackColor = Color.Yellow
                    .MSHFlexGrid1.TextMatrix(cB, 1) = Format(Val(cA2), "########0.00")

                    .MSHFlexGrid1.row = cB
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellBackColor = Color.Yellow
                    .MSHFlexGrid1.TextMatrix(cB, 2) = Format(Val(cA1), "########0.00")
                End If
            End If

            ' Customization of New Flexgrid :  041209
            If IsNothing(cV) = False Then
                ' State 1 is adStateOpen, so Close is called only on an open recordset.
                If cV.State = 1 Then cV.Close()
                cV = Nothing
            End If
            ' For detail by day, the DATE column is moved to the last position and then dropped by
            ' shrinking Cols by one. The columns after it each shift one place left.
            If P_Rt1 = 2 And P_Rt2 = 1 Then
                .MSHFlexGrid1.ColPosition(1) = .MSHFlexGrid1.Cols - 1
                .MSHFlexGrid1.Cols = .MSHFlexGrid1.Cols - 1
            End If
            ' A trailing blank row is added, the header row is fixed, and the current cell is set
            ' to the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.col = 0
            ' The log entry records the form caption and at most 200 characters of the heading
            ' label.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(cR)
        End With
        cn.Close()
        cV = Nothing
        GC.Collect()
    End Sub
End Class
