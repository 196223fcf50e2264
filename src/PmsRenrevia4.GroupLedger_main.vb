' Builds a group ledger detail report in the grid of the form passed in. It opens an ADODB
' connection and settles the report period, either from the company's year range or through a date
' dialog. Two selection dialogs follow: one for account groups with a debit/credit filter, and one
' for parties within those groups. It then lays out a ten-column grid and, for each chosen group,
' writes a header row and hands the rest to GroupVLedger, GroupV2Ledger or GroupLedger. The next
' free grid row passes through each of those calls. It ends by pushing an entry onto the
' DispRecord stack and returning both through the class-level retval11.
Imports System.IO.File
Imports ADODB
Imports System.Data.SqlClient
Imports System.math
Imports System.Runtime.InteropServices
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns retval11 holding the new DispStack under key "1" and DispRecord under key "2". Exit
    ''' Function paths return Nothing: a cancelled date dialog, an empty selection grid or a
    ''' cancelled progress bar. A non-zero letterformat hides myform during selection, but it is
    ''' shown again before the grid is filled.
    ''' </summary>
    Public Function GroupLedger_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, any failing statement is skipped and execution carries on at
        ' the next one.
        On Error Resume Next
        '########################################## Group Ledger-1 / show all start
        Dim cn As New ADODB.Connection
        Dim nxt As Integer
        Dim sql As String
        Dim cndate As Date
        Dim cnt As Integer
        Dim no As String
        Dim ledtp As Integer
        Dim ledgername As String
        Dim ss1 As String
        Dim ss2 As String
        Dim cntrec As Integer
        Dim iniindex As Integer
        Dim col As Integer
        Dim cdate1 As String
        Dim cdate2 As String
        Dim colnames As String
        Dim colvis As String
        Dim colwidth As String
        Dim seltype As String
        cn.Open(constring)
        ' cdt1 and cdt2 are class-level, so the date dialog and the later formatting all work on
        ' these shared values.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then

            Dim CNT_ As ADODB.Recordset


            CNT_ = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            CNT_.Open(sql, cn, 3, -1)
            ' A date counts as unset when it is not a date or equals the default midnight value,
            ' and then the company's yearfrom and yearto are used.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CNT_.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = CNT_.Fields("yearto").Value
                cdt1.AddDays(1)
                cndate = CNT_.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            CNT_.Close()
            ' In this branch the dialog always appears. A result of 5 closes the connection and
            ' abandons the report.
            If SK_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog appears only when a passed date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' These month-first strings, together with the Date values, are what every per-group
        ' ledger call receives.
        cdate1 = Format(cdt1, "MM/dd/yyyy")
        cdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        sql = "select groupname,groupaccno from groupaccount order by groupname"
        colnames = "GROUP NAME, GROUP NO"
        colvis = "1,1"
        colwidth = "3500,2000"
        ' Adds a second grid to the dialog offering ALL, Dr Only and Cr Only; it is read back
        ' below into ledtp.
        seltype = "|SL|ALL,Dr Only,Cr Only"

        SK_LoadCusparty(sql, 0, colnames, colwidth, colvis, 1, cn, 0, "", "", seltype, 1, "SELECT TYPE", "2000", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim iBlanck As Integer
        iBlanck = 0
        ' One row means only the header came back, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        ' Column 1 holds the tick flag and column 3 the group number. Ticking groups 12 and 20
        ' gives ss1 = "12,20", which is used later as an IN list.
        For iniindex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 1) = 1 Then
                If ss1 = "" Then
                    ss1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                Else
                    ss1 = ss1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                End If
                cntrec = cntrec + 1
                iBlanck = iBlanck + 1
            End If
        Next
        ' If no group is ticked, every listed group is taken.
        If iBlanck = 0 Then
            For iniindex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If ss1 = "" Then
                    ss1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                Else
                    ss1 = ss1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                End If
                cntrec = cntrec + 1
            Next
        End If
        Dim prtd(12) As Object
        ' Row 1 ticked gives ledtp 1 and row 2 gives 2. Anything else, including nothing ticked,
        ' falls through to 3.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then

            ledtp = 1
        Else

            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then

                ledtp = 2
            Else

                ledtp = 3

            End If
        End If

        ' The dialog form is closed here so the party selection can load it afresh.
        SK_FrmCusparty.Close()
        ' Only parties whose accountTYPE is among the chosen group numbers are offered.
        sql = "SELECT party.pname, party.pcode FROM party WHERE party.accountTYPE IN(" & ss1 & ") ORDER BY pname"
        colnames = "PARTY NAME, PARTY NO"
        colvis = "1,1"
        colwidth = "3500,2000"

        SK_LoadCusparty(sql, 0, colnames, colwidth, colvis, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        iBlanck = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        ' ss2 is built the same way as ss1, with no ticks meaning all parties. Each ledger method
        ' receives it to limit its rows.
        For iniindex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 1) = 1 Then
                If ss2 = "" Then
                    ss2 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                Else
                    ss2 = ss2 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                End If
                cntrec = cntrec + 1
                iBlanck = iBlanck + 1
            End If
        Next
        If iBlanck = 0 Then
            For iniindex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If ss2 = "" Then
                    ss2 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                Else
                    ss2 = ss2 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iniindex, 3)
                End If
                cntrec = cntrec + 1
            Next

        End If

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "GROUP LEDGER DETAIL"
        myform.Label3.Text = "Group Ledger Detail-  " & LTrim(RTrim(ledgername)) & " From : " & Format(cdt1, "dd, MMM.yyyy") & Space(5) & " To: " & Format(cdt2, "dd,MMM.yyyy")

        Dim cols As Integer
        cols = 10
        ' Row 0 is the fixed header, and writing starts at row 2 (nxt below).
        myform.MSHFlexGrid1.Rows = 3

        myform.MSHFlexGrid1.set_Cols(cols)


        myform.MSHFlexGrid1.Fixedrows = 1
        prtd(1) = "Date"
        prtd(2) = "Particulars"
        prtd(3) = "No."
        prtd(4) = "Debit Amt."
        prtd(5) = "Credit Amt."
        prtd(6) = "Balance "
        prtd(7) = "Narration"
        prtd(8) = "INT RATE %"
        prtd(9) = "INST AMT"
        prtd(10) = "DUE AMT"
        ' prtd is filled from index 1, so grid column col takes caption prtd(col + 1).
        For col = 0 To cols - 1

            myform.MSHFlexGrid1.set_TextMatrix(0, col, prtd(col + 1))
        Next
        ' MSHFlexGrid alignment 1 is left-centre and 7 is right-centre, so the amount columns 3 to
        ' 5 are right-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)

        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 3000)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)


        myform.MSHFlexGrid1.set_ColWidth(8, 2000)

        myform.MSHFlexGrid1.set_ColWidth(9, 2000)
        myform.Show()
        nxt = 2
        sql = "select groupname,groupaccno from groupaccount WHERE groupaccno IN (" & ss1 & ") order by groupname"


        Dim rsgrp As New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which gives RecordCount a real value.
        rsgrp.Open(sql, cn, 3, -1)
        If rsgrp.RecordCount > 0 Then
            rsgrp.MoveFirst()
        End If
        cnt = rsgrp.RecordCount
        JK_ShowProgressbar("Group Ledger Detail Report ", "Preparing...", myform, 0, 0, "")





        ' Each group gets its name in yellow in column 1 of row nxt. The chosen ledger method
        ' starts from that row, and its return value becomes the new nxt.
        Do While rsgrp.EOF = False
            myform.MSHFlexGrid1.Row = nxt
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(nxt, 1, rsgrp.Fields("groupname").Value)
            ' A True result is treated as a cancel: the bar and connection close and Nothing is
            ' returned, leaving the partly filled grid in place.
            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then JK_CloseProgressbar() : cn.Close() : Exit Function

            no = rsgrp.Fields("groupaccno").Value
            ' Groups 12 and 13 go to GroupVLedger, 20 to GroupV2Ledger, and every other group to
            ' GroupLedger.
            If rsgrp.Fields("groupaccno").Value = 12 Or rsgrp.Fields("groupaccno").Value = 13 Then
                nxt = GroupVLedger(myform, constring, UseReportDateUniv, cdate1, cdate2, cdt1, cdt2, no, nxt, ledtp, ss2, LoginOperator, RptMenuPath, RptLegend)
            ElseIf rsgrp.Fields("groupaccno").Value = 20 Then
                nxt = GroupV2Ledger(myform, constring, UseReportDateUniv, cdate1, cdate2, cdt1, cdt2, no, nxt, ledtp, ss2, LoginOperator, RptMenuPath, RptLegend)
            Else
                nxt = GroupLedger(myform, constring, UseReportDateUniv, cdate1, cdate2, cdt1, cdt2, no, nxt, ledtp, ss2, LoginOperator, RptMenuPath, RptLegend)
            End If
            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then JK_CloseProgressbar() : cn.Close() : Exit Function

            ' One row is added and nxt moves onto it, so the next group's header lands below what
            ' the ledger method wrote.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            nxt = nxt + 1
            rsgrp.MoveNext()
        Loop
        JK_CloseProgressbar()
        cn.Close()
        SK_FrmCusparty.Close()
        '#########################################
        DispStack = DispStack + 1

        ' DispStack is a local copy and reaches the caller only through retval11. DispRecord is an
        ' array, so writes to it are seen by the caller. Slots 0 to 7 hold the label, the form,
        ' the connection string, both date strings, both dates as text, and ledtp.
        DispRecord(DispStack, 0) = "Group Ledger Detail|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform

        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdate1
        DispRecord(DispStack, 4) = cdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(ledtp)
        ' Clearing first means retval11 holds only the two entries added here.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function


End Class
