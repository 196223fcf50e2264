' Collects a date range, an optional sub-company database and a detail option for the GST sale
' based tax report. It then adds a row describing the run to the caller's display stack and runs
' MR_GstInputOutput. Both entry points follow the same path: open the company connection, settle
' cdt1 and cdt2, show pickers through Sk_LoadCusparty, then read the choices back from
' SK_FrmCusparty's grid and text box. Only the first entry offers the sub-company files listed in
' CompanySub; the single-year entry passes no sub-company connection. Results return in the
' class-level retval11 collection.
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' On success the function returns retval11 holding the incremented stack count and the record
    ''' array. A cancelled date dialog, a rejected picker or an option grid with one row ends it
    ''' early and returns Nothing.
    ''' </summary>
    Public Function MR_GstInputOutput_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Object
        ' A company file that cannot open raises to the caller, here or in the report body. Any other
        ' failing statement is skipped, so a missing table or closed form lets the rest of the
        ' steps run on whatever values they already hold.
        On Error GoTo 0

        Dim pErrorLog As New clsPmsErrorLog
        Dim cnna As New ADODB.Connection
        cnna.Open(constring)
        On Error Resume Next
        Dim rscom As New ADODB.Recordset

        ' cdt1 and cdt2 are not declared here, so they are class members; seeding them from the
        ' arguments lets the checks and formatting below read them.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim sr As Object
            sr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sr, cnna, 3)
            ' CDate("12:00:00 AM") is the zero Date value that an unset Date argument holds. If
            ' either end is unset, both ends come from yearfrom and yearto of the first company
            ' row.
            If (Not IsDate((cdt1))) Or (cdt1 = CDate("12:00:00 AM")) Or (Not IsDate((cdt2))) Or (cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(rs.Fields("yearfrom").Value) : cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value) : cdt1.AddDays(1)

                h_cdt1 = CDate(rs.Fields("yearfrom").Value) : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()

            ' The dialog opens whatever the range, and a return of 5 ends the function before any
            ' picker is shown.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            ' When the universal report date is used, the dialog opens only if an end of the range
            ' is unset.
            If (Not IsDate((cdt1))) Or (cdt1 = CDate("12:00:00 AM")) Or (Not IsDate((cdt2))) Or (cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If
        Dim subcount As Object, subconstring As Object
        Dim fromdttext As Object, todttext As Object

        ' The text forms are month-first with a four-digit year, so the fifth of April is written
        ' 04/05 followed by the year.
        fromdttext = Format(cdt1, "MM/dd/yyyy")
        todttext = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        subcount = 0
        subconstring = ""

        ' count(*) yields a single row, whose mx is the number of CompanySub rows.
        If rscom.State = 1 Then rscom.Close()
        ' If there are no sub-company rows, the jump to nr skips the file picker and subconstring stays
        ' empty.
        rscom.Open("select count(*) as mx from  CompanySub", cnna, 3)
        ' State 1 means the query opened; a missing CompanySub table leaves the recordset closed,
        ' which jumps to nr.
        If rscom.State = 1 Then
            If rscom.RecordCount > 0 Then
                If Not IsDBNull(rscom.Fields("mx").Value) Then
                    If Val(rscom.Fields("mx").Value) > 0 Then
                        ' subcount becomes the row count, so three rows in CompanySub give three
                        ' passes over the picker grid below.
                        subcount = subcount + rscom.Fields("mx").Value
                    Else
                        GoTo nr
                    End If
                End If
            Else
                GoTo nr
            End If
        Else
            GoTo nr
        End If

        Dim cuquery As Object, cuher As Object, cuhwi As Object, cuhdes As Object


        cuquery = "SELECT cname,sno,dbname from CompanySub order by cname"
        cuher = "1,1,1"
        cuhwi = "3700,1000,2000"
        cuhdes = "COMPANY NAME,CODE,FILE"
        ' The loop below reads each company's file from grid column 4 and its check mark from
        ' column 1.
        Sk_LoadCusparty(cuquery, 0, cuhdes, cuhwi, cuher, 1, cnna, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A rejected sub-company picker ends the function before the detail option is asked.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If
        Dim i As Object, iccont As Object, subfile As Object
        ' Pass i reads grid row i. Row 1 is always taken, while other rows count only when their
        ' column 1 is checked, and subconstring keeps the file of the last one taken.
        For i = 1 To (subcount)
            If i >= 2 Then
                iccont = i
            Else
                iccont = i
            End If
            If i = 1 Or (i >= 2 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iccont, 1) = 1) Then
                If i = 1 Then
                    subfile = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iccont, 4)
                    WArea = Application.StartupPath
                    ' The file is resolved against the startup folder with an .accdb extension, so
                    ' a file named ab opens as ab.accdb in that folder.
                    subconstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & WArea & "\" & subfile & ".accdb;Persist Security Info=False;Jet OLEDB:Database Password="
                ElseIf i >= 2 Then
                    subfile = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(iccont, 4)
                    WArea = Application.StartupPath
                    subconstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & WArea & "\" & subfile & ".accdb;Persist Security Info=False;Jet OLEDB:Database Password="
                End If

            End If
        Next i
        If rscom.State = 1 Then rscom.Close()
' nr is reached either after the loop or directly when no sub-company rows were found.
nr:

        Dim cuoptions1 As Object, cuher1 As Object, cuhwi1 As Object, cuhdes1 As Object
        Dim ss1 As Object

        cuoptions1 = "Show Detail"
        cuher1 = "1"
        cuhwi1 = "3000"
        cuhdes1 = "Select:"
        ss1 = "Select To Show Detail Report"
        ' The picker shows one option row: its check mark in column 1 sets rc, and the text in
        ' Text1 sets rt.
        Sk_LoadCusparty(cuoptions1, 1, cuhdes1, cuhwi1, cuher1, 1, cnna, 0, "PROFIT ON %", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Rejecting this picker falls through to End Function, so Nothing is returned and the
        ' report does not run.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else

            ' A grid with a single row has no option row 1 to read, so the function ends.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If

            Dim rc As Object, rt As Object

            rc = 0 : rt = 1

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                rc = 1
            End If

            ' Val turns empty or non-numeric text into 0, which then becomes 1. For example,
            ' "12.5" gives 12.5 and "abc" gives 1.
            rt = Val(SK_FrmCusparty.Text1.Text)

            If rt = 0 Then rt = 1

            ' The report below receives constring, not cnna, so this connection is no longer
            ' needed.
            cnna.Close()

            ' DispStack is passed by value, so the incremented count reaches the caller only
            ' through retval11.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "GST SALE BASED TAX REPORT|PMS|" & CStr(5)

            ' Columns 1 to 9 hold the same values passed to MR_GstInputOutput below, apart from
            ' the operator, menu path and legend.
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(fromdttext)
            DispRecord(DispStack, 4) = CStr(todttext)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(rc)
            DispRecord(DispStack, 8) = CStr(rt)
            DispRecord(DispStack, 9) = subconstring

            ' Errors inside the report are raised to the caller; skipping resumes afterwards while
            ' the result is built.
            On Error GoTo 0
            MR_GstInputOutput(myform, constring, fromdttext, todttext, cdt1, cdt2, rc, rt, subconstring, LoginOperator, RptMenuPath, RptLegend)
            On Error Resume Next


            ' retval11 is cleared first, so entries from an earlier call are not returned along
            ' with the new ones.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

    ''' <summary>
    ''' Follows the same flow as MR_GstInputOutput_Main without the sub-company picker. The stack
    ''' row fills only columns 0 to 6.
    ''' </summary>
    Public Function MR_GstInputOutput_Main_SingleYear(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Object
        ' A file that cannot open raises to the caller; any other failing statement is skipped.
        On Error GoTo 0

        Dim pErrorLog As New clsPmsErrorLog
        Dim cnna As New ADODB.Connection
        cnna.Open(constring)
        On Error Resume Next
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim sr As Object
            sr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sr, cnna, 3)
            If (Not IsDate((cdt1))) Or (cdt1 = CDate("12:00:00 AM")) Or (Not IsDate((cdt2))) Or (cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(rs.Fields("yearfrom").Value) : cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value) : cdt1.AddDays(1)

                h_cdt1 = CDate(rs.Fields("yearfrom").Value) : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()

            If Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            If (Not IsDate((cdt1))) Or (cdt1 = CDate("12:00:00 AM")) Or (Not IsDate((cdt2))) Or (cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If

        Dim fromdttext As Object, todttext As Object

        fromdttext = Format(cdt1, "MM/dd/yyyy")
        todttext = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim cuoptions1 As Object, cuher1 As Object, cuhwi1 As Object, cuhdes1 As Object
        Dim ss1 As Object

        cuoptions1 = "Show Detail"
        cuher1 = "1"
        cuhwi1 = "3000"
        cuhdes1 = "Select:"
        ss1 = "Select To Show Detail Report"
        ' Unlike the first entry, this picker is titled with ss1.
        Sk_LoadCusparty(cuoptions1, 1, cuhdes1, cuhwi1, cuher1, 1, cnna, 0, "PROFIT ON %", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ss1, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If

            Dim rc As Object, rt As Object

            rc = 0 : rt = 1

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                rc = 1
            End If

            rt = Val(SK_FrmCusparty.Text1.Text)

            If rt = 0 Then rt = 1

            cnna.Close()


            ' Column 0 uses the same tag as the first entry, so both entry points' rows are
            ' labelled alike.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "GST SALE BASED TAX REPORT|PMS|" & CStr(5)

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(fromdttext)
            DispRecord(DispStack, 4) = CStr(todttext)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)

            ' No On Error GoTo 0 surrounds this call, so a failing statement in the report is
            ' skipped rather than raised.
            MR_GstInputOutput(myform, constring, fromdttext, todttext, cdt1, cdt2, rc, rt, "", LoginOperator, RptMenuPath, RptLegend)


            ' The same two entries as in the first entry are returned, with DispRecord holding
            ' only columns 0 to 6 for this row.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

End Class
