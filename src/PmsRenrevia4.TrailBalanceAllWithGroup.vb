' Builds a group-wise trial balance report. It opens the database and settles the report period,
' taking the caller's dates or falling back to the company financial year. It then lets the user
' pick account groups in the shared SK_FrmCusparty picker and passes the chosen groups and flags
' to TrailBalanceAllWithGroupSub. The non-window path also writes every report parameter into a
' new row of DispRecord. The window path instead adds a report selection string from
' TrailBalanceAllRptSelection. Both paths close the picker and return DispStack and DispRecord
' packed in retval11.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Printing
Partial Public Class PmsRenrevia4

    Function TrailBalanceAllWithGroup(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal WindowRpt As Boolean = False, Optional ByVal myfrm As Object = Nothing, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Under On Error Resume Next, any failing statement, such as a missing company row or a
        ' grid cell that CDbl cannot convert, is skipped and execution carries on with the next
        ' line.
        On Error Resume Next
        Dim initial, i, cflg, mcflg, cmd, cntr, rno, t_rno, cntr1 As Object
        Dim predt, fdate, tdate As Object, t_fdate, t_tdate As Object
        Dim RetPara As Object
        Dim RetPara1 As Object
        Dim consign As Object
        Dim cdata, cwidth, cpos, inc, cFactor, letterflag As Object
        Dim vou_code As Object, vou_no As Integer, vou_acc As Object, tot_det As Object, vou_claimed As Object, vou_casfactor As Object, vou_netamount As Object
        Dim clserrobj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim cno As Long
        cno = 0
        i = 0
        cmd = "select * from company"
        rs.Open(cmd, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' The financial-year start comes from the first company row and travels unchanged to the
        ' sub and to column 7 of the display record.
        Dim cyrfrom As Date = rs.Fields("yearfrom").Value
        Dim tblopenprod, tblopenacc, tblreck, tblproduct, tblproduct1, tblproduct2 As String
        Dim bal_code As String, BAL_Name As String, BAL_locked As Char, BAL_OpenBal As Double, BAL_DrCr As String, path As String, Head As String, Major As String, Minor As String, RptType As Integer
        Dim temp_netamount As Double, AccYearFrom As String, AccYearTo As String
        'LABADHIKARI REPORT
        Dim col_labourname(10) As String, labarr As Integer, totallabour As Integer
        Dim rs2 As New ADODB.Recordset
        Dim rptcolheading As String, rptcolwidth As String, rptcolalign As String
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, dates that are missing or hold only midnight fall back
        ' to the company yearfrom and yearto, and the date dialog is then always shown. When it is
        ' True, the dialog appears only if either date is missing or midnight.
        If UseReportDateUniv = False Then
            Dim cpre_rs As ADODB.Recordset = New ADODB.Recordset
            cmd = "SELECT yearfrom, yearto,prefix From company"

            cpre_rs.Open(cmd, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'Security code start
            'This is checked becoz in FrmCommondate, Date validation that Date is with in financial year is removed. it will always take cdt1, cdt2 as '12 am' 
            'So that date can be change without any validation. Validation is put in Company Financial year.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = cpre_rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cpre_rs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = cpre_rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cpre_rs.Close()

            ' A dialog result of 5 ends the function before any report work, so nothing is added
            ' to DispRecord.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If

        ' Both period bounds become month/day/year text, which is the form handed to the sub and
        ' stored in the display record.
        fdate = Format(cdt1, "MM/dd/yyyy")
        tdate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        'trial
        If WindowRpt = False Then
            Dim sll As Object, scl As Object, snoc As Object
            snoc = 0 : sll = 0 : scl = 0
            cmd = "select groupaccount.groupname,groupaccount.groupaccno from groupaccount order by groupaccount.groupname"
            cdata = "Group Name, Group No"
            cwidth = "1,1"
            cpos = "3000,1000"
            Dim RptHead As String = "Select Group Wise Trial Balance Report"
            ' In this picker the first grid offers two options, with stock value and on purchase
            ' invoice amount, and the second grid lists the groups from the groupaccount query.
            Sk_LoadCusparty("With Stock Value, On Purchase InvAmt", 1, "Select Type", "3000", "1", 1, cn, 0, "", "Only Transaction", cmd, 0, cdata, cpos, cwidth, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptHead, "", "", False)
            ' A group grid holding only its header row means there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                Exit Function
            End If
            ' Each option flag stays 0 unless its row reads 1: row 1 sets scl to 1 and row 2 sets
            ' sll to 2.
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                scl = 1
            End If
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                sll = 2
            End If
            'final loop for consignee
            cntr = 0
            ' Holds indices 0 to 100. Rows whose column 1 reads 0 add their column 2 value in
            ' order. For example, flags 0,1,0 over three rows store the first and third values and
            ' leave cntr at 2.
            Dim ctot_det(100) As String
            For inc = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(inc, 1)) = 0 Then
                    ctot_det(cntr) = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(inc, 2)
                    initial = initial + 1
                    cntr = cntr + 1
                End If
            Next
            ' The picker's checkbox becomes the 1 or 0 factor passed to the sub.
            If SK_FrmCusparty.Check1.Checked = True Then
                cFactor = 1
            Else
                cFactor = 0
            End If
            cn.Close()
            ' DispStack is a ByVal copy, so the incremented value reaches the caller only through
            ' the returned collection. Columns 0 to 12 of the new row hold the report tag, form,
            ' connection string, dates, year start, factor, group array, count and both option
            ' flags.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Trial Balance Group Wise|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(fdate)
            DispRecord(DispStack, 4) = CStr(tdate)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(cyrfrom)
            DispRecord(DispStack, 8) = CStr(cFactor)
            DispRecord(DispStack, 9) = ctot_det
            DispRecord(DispStack, 10) = CStr(cntr)
            DispRecord(DispStack, 11) = CStr(sll)
            DispRecord(DispStack, 12) = CStr(scl)
            ' This path always passes letter flag 0 and an empty report selection.
            TrailBalanceAllWithGroupSub(myform, constring, fdate, tdate, cdt1, cdt2, cyrfrom, cFactor, ctot_det, cntr, sll, scl, SK_FrmCusparty, WindowRpt, myfrm, 0, "")
        Else
            Dim ctot_det() As String
            ReDim ctot_det(100)
            Dim cnolist(100) As Integer
            Dim i0 As Integer
            Dim RptSelection As String = ""
            Dim sll As Object, scl As Object, snoc As Object
            snoc = 0
            cmd = "select groupaccount.groupname,groupaccount.groupaccno from groupaccount order by groupaccount.groupname"
            cdata = "Group Name, Group No"
            cwidth = "1,1"
            cpos = "3000,1000"
            Dim RptHead As String = "Select Group OR Drilldown Wise Rpt"
            ' The window picker shows only the group grid, so the selection is read from
            ' MSHFlexGrid1.
            Sk_LoadCusparty(cmd, 0, cdata, cpos, cwidth, 1, cn, 0, "", "Only Transaction", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptHead, "", "", False)
            ' A cancelled picker abandons the report.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            ' The option flags are fixed here: scl is 1 and sll is 0, with no option rows to read.
            scl = 1
            sll = 0
            'final loop for consignee
            cntr = 0
            For inc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(inc, 1)) = 0 Then
                    ctot_det(cntr) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(inc, 2)
                    initial = initial + 1
                    cntr = cntr + 1
                End If
            Next
            If SK_FrmCusparty.Check1.Checked = True Then
                cFactor = 1
            Else
                cFactor = 0
            End If
            ' Letter flag is 0 on this path too, whatever letterformat was passed.
            letterflag = 0
            RptSelection = TrailBalanceAllRptSelection() 'Added on 10-02-2012
            TrailBalanceAllWithGroupSub(myform, constring, fdate, tdate, cdt1, cdt2, cyrfrom, cFactor, ctot_det, cntr, sll, scl, SK_FrmCusparty, WindowRpt, myfrm, letterflag, RptSelection)
        End If
        ' The picker is closed after both paths, since each reads its grids and checkbox only up
        ' to this point.
        SK_FrmCusparty.Close()

        ' Clearing first means the returned collection holds only key "1" with DispStack and key
        ' "2" with DispRecord.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        TrailBalanceAllWithGroup = retval11
    End Function

End Class
