' Collects a date range and a set of account groups from the user, then runs the group ledger
' report and records its parameters on a display stack. Dates come from the arguments or the
' company year, followed by the date dialog. The group picker form SK_FrmCusparty is loaded, and
' its two grids are read before it is closed. The chosen groups become a number list and a Grp
' filter, which are passed with the dates and the summary or detailed choice to
' SK_GroupLedger_NOV2009.
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Partial Public Class PmsRenrevia4
    Function SK_GroupLedger_NOV2009_Main(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack%, ByVal DispRecord(,) As Object, ByVal LoginOperator$, Optional ByVal RptMenuPath$ = "", Optional ByVal RptLegend$ = "", Optional ByVal LetterFormat% = 0)
        ' A failing statement is skipped rather than raised, so a failed query or grid read leaves
        ' its variables unchanged and execution carries on.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim todate, fromdate
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim st
            st = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(st, cn, 3, -1)
            ' A time-only value of midnight is treated the same as a missing date, so the
            ' company's yearfrom and yearto fill the range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            Dim y1 = SK_ModGlobal.Sk_CallDateDialog(constring, 0)
            ' A dialog return of 5 ends the function after closing the connection, so no report is
            ' run.
            If y1 = 5 Then cn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Dim y1 = SK_ModGlobal.Sk_CallDateDialog(constring, 0)
                If y1 = 5 Then cn.Close() : Exit Function
            End If
        End If
        todate = Format(cdt1, "MM\/dd\/yyyy")
        fromdate = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim selstring, selstringtitle, selstringdetwid
        Dim selstringdetfmat, arysplit, selstyle, selstring2, selstringall, selstring3
        selstring = "Select groupname,groupaccno From groupaccount order By groupname"
        selstringtitle = "A/C GROUP NAME,NO"
        selstringdetwid = "3500,1"
        selstringdetfmat = "1,1"
        selstyle = "DAILY,|SL|MONTHLY"
        arysplit = "SELECT"
        selstring2 = "3500"
        selstringall = "1"
        SK_LoadCusparty(selstring, 0, selstringtitle, selstringdetwid, selstringdetfmat, 1, cn, 1, "", "", selstyle, 1, arysplit, selstring3, selstringall, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A grid holding only its header row means no groups were listed, so the function stops
        ' there.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        Dim cword$, cword1$, cword2, cword4, cword5
        Dim frm1, cnt
        Dim msg As String, ky As Long, i As Long
        msg$ = "Gathering Information"
        ky = 2000
        i = 1
        cword2 = "Account Ledger From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        cword4 = 0
        ' cword4 becomes 5 if any row has 1 in column 1. If no row is ticked, the next loop takes
        ' every group instead of none.
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1) = 1 Then
                cword4 = 5
                Exit For
            End If
        Next cnt
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If cword4 = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1) = 1 Then
                ' With groups 12 and 20 taken, cword ends as "12,20" and cword1 as Grp = 'A' Or
                ' Grp = 'B'. Quotes in names are doubled, so O'Neil becomes O''Neil.
                If cword = "" Then
                    cword = Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3))
                Else
                    cword = cword & "," & Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3))
                End If
                If cword1$ = "" Then
                    cword1$ = "Grp = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 2), "'", "''") & "'"
                Else
                    cword1$ = cword1$ & " Or Grp = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 2), "'", "''") & "'"
                End If
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)) = 20 Then 'sundry debtors
                    cword5 = 5
                End If
            End If
        Next cnt
        Dim word3, word4 '1 for Summary
        ' If both rows are ticked, row 2 wins and word3 is 2. If neither is ticked, word3 stays
        ' empty.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            word3 = 1 'Summary
        End If
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            word3 = 2 ' detailed
        End If
        ' Both grids must be read before this close.
        SK_FrmCusparty.Close()
        cn.Close()
        ' The stack grows by one, and slots 0 to 10 of that row hold the report parameters.
        ' DispRecord must have room for the new index.
        DispStack% = DispStack% + 1
        DispRecord(DispStack%, 0) = "Group Account Ledger " & "|" & "PMS" & "|" & 5 ' Report name
        DispRecord(DispStack%, 1) = myform
        DispRecord(DispStack%, 2) = constring
        DispRecord(DispStack%, 3) = CStr(todate)
        DispRecord(DispStack%, 4) = CStr(fromdate)
        DispRecord(DispStack%, 5) = CStr(cdt1)
        DispRecord(DispStack%, 6) = CStr(cdt2)
        DispRecord(DispStack%, 7) = cword
        DispRecord(DispStack%, 8) = cword1$
        DispRecord(DispStack%, 9) = CStr(cword5) '5
        DispRecord(DispStack%, 10) = CStr(word3)        '1 for Summary
        SK_GroupLedger_NOV2009(myform, constring, todate, fromdate, cdt1, cdt2, cword, cword1$, cword5, word3, LoginOperator$, RptMenuPath$, RptLegend$)
        ' DispStack is passed ByVal, so the new depth reaches the caller only through key "1",
        ' with the array under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack%)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
    
End Class
