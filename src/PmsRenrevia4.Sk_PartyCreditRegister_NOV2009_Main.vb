' Collects the date range and report options for a party credit register, runs that report, and
' records the chosen settings in a display stack. It opens an ADODB connection and settles the
' date range from the company year or a date dialog. It then shows SK_FrmCusparty twice: first to
' pick option groups, each turned into an integer code, and then to pick parties, whose grid
' values are joined into a comma list. Finally it writes every setting into a new DispRecord row,
' calls Sk_PartyCreditRegister_NOV2009 with the same values, and returns retval11. Every early
' exit closes the connection and returns Nothing.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    Function Sk_PartyCreditRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error, such as a failed connection or an empty company table, is skipped,
        ' and execution continues with whatever values the variables already hold.
        On Error Resume Next
        Dim s As New clsPmsErrorLog
        Dim j As Object
        Dim cntrl As Integer
        Dim stdate As Date
        Dim CO As ADODB.Connection
        CO = New ADODB.Connection
        CO.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        ' cdt1 and cdt2 are declared outside this method, so their values persist across calls,
        ' and the dates read after the dialog come from these shared fields.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim coPMS As ADODB.Recordset
            Dim cbstr As String
            coPMS = New ADODB.Recordset
            cbstr = "SELECT yearfrom, yearto,prefix From company"
            coPMS.Open(cbstr, CO, ADODB.CursorTypeEnum.adOpenStatic)
            ' Comparing a Date with "12:00:00 AM" converts the string to midnight of the minimum
            ' date, which is the value of an unassigned Date, so this catches dates that were
            ' never set.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = coPMS.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = coPMS.Fields("yearto").Value
                cdt1.AddDays(1)
                ' stdate is set only on this branch; on every other path it stays an unassigned
                ' Date when it is stored and passed on.
                stdate = coPMS.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            coPMS.Close()
            ' A return value of 5 from the date dialog ends the method without a report, after the
            ' connection is closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then CO.Close() : Exit Function
        Else
            ' With UseReportDateUniv true, the dialog appears only when either date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then CO.Close() : Exit Function
            End If
        End If
        Dim cd1 As String
        Dim cd2 As String
        Dim SRTY As String
        Dim Rule5 As String
        Dim Rule6 As String
        Dim Rule7 As String
        Dim rule1 As String
        Dim ColSpec As String
        Dim ColFormat As String
        Dim SQlCaption As String
        Dim Criteria1 As String
        Dim rptfor As String
        Dim rptfor1 As String
        Dim rptfor2 As String
        Dim rptforpcode As String
        Dim rptforpcode1 As String
        Dim rptforparty As String
        Dim rptfordaily As String
        Dim rptfordaily1 As String
        Dim rptfordaily2 As String
        Dim rptforamt As String
        Dim rptforamt1 As String
        Dim rptforamt2 As String
        Dim rptforamtcode As String
        Dim Periodwise As Integer
        Dim DateWiseBill As Integer
        Dim Valoption As Integer
        Dim TotCheck As Integer
        Dim OptionOrderWise As Integer
        Dim DailymonthlyWise As Integer
        Dim BillAmtTypeOpt As Integer
        Dim BillAmtTypeOptText As String
        Dim letterformat1 As Object
        Dim GrAmDecDig As String
        ' The dates become month-first strings, so 1 April 2009 becomes "04/01/2009".
        cd1 = Format(cdt1, "MM/dd/yyyy")
        cd2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' DailymonthlyWise stays 1 throughout this method, and the daily or monthly choice is
        ' stored in Periodwise instead.
        DailymonthlyWise = 1
        SRTY = "|SL|REGISTER, UNREGISTER"
        rptfor = "SELECT TYPE"
        rptfor1 = "1"
        rptfor2 = "2000"
        Rule5 = "|SL|INCLUDING SALES RETURN, INCLUDING TOUT RETURN"
        rptforparty = "SELECT TYPE"
        rptforpcode = "1"
        rptforpcode1 = "3000"
        rule1 = "DAILY,|SL|MONTHLY"
        rptfordaily = "SELECT TYPE"
        rptfordaily1 = "1"
        rptfordaily2 = "2000"
        Rule6 = "ON AMT,|SL| NET AMT,SALE AMT"
        rptforamt = "SELECT TYPE"
        rptforamt1 = "1"
        rptforamt2 = "2000"
        Rule7 = "Select Invoice Type Daily / Monthly AMT"
        ' The first form call shows four option grids, whose label lists and sizes are passed in
        ' groups. The results are read back afterwards from SK_FrmCusparty's grids and its
        ' cbCheckReject box.
        Call Sk_LoadCusparty(SRTY, 1, rptfor, rptfor2, rptfor1, 1, CO, 0, "CREDIT VALUE EXCEED FROM", "", Rule5, 1, rptforparty, rptforpcode1, rptforpcode, 1, CO, rule1, 1, rptfordaily, rptfordaily2, rptfordaily1, 2, CO, Rule6, 1, rptforamt, rptforamt2, rptforamtcode, 2, CO, "", 0, 0, 0, 0, 0, 0, 0, False, Rule7, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then CO.Close() : Exit Function
        ' A grid holding only its header row has nothing selected, so the method stops.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            CO.Close()
            Exit Function
        End If
        ' Column 1 holds 1 for a checked row, and Option Strict Off compares the text numerically.
        ' Both rows checked or neither checked gives 3. Only row 1 checked (for example "1" and
        ' "0") gives 1, and only row 2 checked gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            DateWiseBill = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                DateWiseBill = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                DateWiseBill = 2
            End If
        End If
        If (SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0) Then
            Valoption = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                Valoption = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                Valoption = 2
            End If
        End If
        ' Row 2 maps to 3, not 2. If neither row is checked, Periodwise stays 0.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            Periodwise = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            Periodwise = 3
        End If
        ' The three checks run in row order, so the last checked row wins. For example, rows 1 and
        ' 3 checked gives 3 and "SALE AMT"; no row checked leaves 0 and an empty string.
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            BillAmtTypeOpt = 1
            BillAmtTypeOptText = "ON AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
            BillAmtTypeOpt = 2
            BillAmtTypeOptText = "NET AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(3, 1) = 1 Then
            BillAmtTypeOpt = 3
            BillAmtTypeOptText = "SALE AMT"
        End If
        ' Val returns 0 when the text is not numeric.
        letterformat1 = Val(SK_FrmCusparty.Text1.Text)
        ' The grids are cleared so that the second call on the same form starts empty.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()
        ' DateWiseBill 1 or 2 limits the list to parties with a non-empty bstno; 3 lists every
        ' party.
        If DateWiseBill = 1 Then
            SRTY = "SELECT party.pname, party.pcode FROM party WHERE party.bstno <>'' ORDER BY PNAME"
        ElseIf DateWiseBill = 2 Then
            SRTY = "SELECT party.pname, party.pcode FROM party WHERE party.bstno <>'' ORDER BY PNAME"
        Else
            SRTY = "SELECT party.pname, party.pcode FROM party ORDER BY PNAME "
        End If
        ColSpec = "PARTY NAME, PARTY CODE"
        ColFormat = "3000,1500"
        SQlCaption = "1,1"
        Rule5 = "|SL|SUMMARY,DETAIL"
        Criteria1 = "SELECT TYPE"
        rptforpcode = "1"
        rptforpcode1 = "2000"
        Rule7 = "Select Party Wise Detail/Summary"
        ' The second form call lists the parties from that query, together with the summary or
        ' detail choice.
        Call Sk_LoadCusparty(SRTY, 0, ColSpec, ColFormat, SQlCaption, 1, CO, 0, "", "", Rule5, 1, Criteria1, rptforpcode1, rptforpcode, 2, CO, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Rule7, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then CO.Close() : Exit Function
        cntrl = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            CO.Close()
            Exit Function
        Else
            ' The column 3 value of each checked row is appended, so checked rows holding A01 and
            ' B07 give "A01,B07".
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    If GrAmDecDig = "" Then
                        GrAmDecDig = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        GrAmDecDig = GrAmDecDig & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    TotCheck = TotCheck + 1
                    cntrl = cntrl + 1
                End If
            Next j

            ' If no row is checked, every row is taken, so an empty selection means all parties.
            If cntrl = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If GrAmDecDig = "" Then
                        GrAmDecDig = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        GrAmDecDig = GrAmDecDig & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    TotCheck = TotCheck + 1
                Next j
            End If

            ' If neither row is checked, OptionOrderWise stays 0.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                OptionOrderWise = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                OptionOrderWise = 2
            End If
        End If
        SK_FrmCusparty.Close()
        ' Arrays are reference types, so the writes to DispRecord below change the caller's array
        ' even though it is passed ByVal. Incrementing DispStack only changes the local copy,
        ' which is why it is returned in retval11.
        DispStack = DispStack + 1
        ' Slot 0 holds the report title tagged with "|PMS|" and 5; slots 1 to 16 hold the same
        ' values as the report call below, in the same order.
        DispRecord(DispStack, 0) = "CREDIT NOTE REGISTER PARTY" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cd1
        DispRecord(DispStack, 4) = cd2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(DateWiseBill)
        DispRecord(DispStack, 8) = CStr(Valoption)
        DispRecord(DispStack, 9) = CStr(Periodwise)
        DispRecord(DispStack, 10) = CStr(BillAmtTypeOpt)
        DispRecord(DispStack, 11) = BillAmtTypeOptText
        DispRecord(DispStack, 12) = CStr(letterformat1)
        DispRecord(DispStack, 13) = GrAmDecDig
        DispRecord(DispStack, 14) = CStr(OptionOrderWise)
        DispRecord(DispStack, 15) = CStr(DailymonthlyWise)
        DispRecord(DispStack, 16) = CStr(stdate)
        Call Sk_PartyCreditRegister_NOV2009(myform, constring, cd1, cd2, cdt1, cdt2, DateWiseBill, Valoption, Periodwise, BillAmtTypeOpt, BillAmtTypeOptText, letterformat1, GrAmDecDig, OptionOrderWise, DailymonthlyWise, stdate, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is declared outside this method. Key "1" carries the new stack position and key
        ' "2" carries the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        CO.Close()
        Return retval11
    End Function
End Class
