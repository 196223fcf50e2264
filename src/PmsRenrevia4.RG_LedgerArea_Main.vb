' Lets the user pick sales areas and a detail or summary layout for an area-wise party ledger,
' then runs the matching report. A date range is settled first, from the caller, the company year
' or a date dialog, and turned into text for the report calls. Areas picked in a selection form
' become a comma-separated list. One new row on the caller's display stack records the report's
' title, form, connection, dates and areas. The stack index and record array come back together in
' one returned object.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System
Imports System.Data.OleDb
Imports System.Collections.Specialized
Imports PmsRenreviaNet.RenreviaGeneralFunction
Imports PmsRenreviaNet.PmsRenrevia
Partial Public Class PmsRenrevia4


    Function RG_LedgerArea_Main(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String _
                   , Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "" _
                    , Optional ByVal letterformat As Integer = 0) As Object
        ' A connection that cannot open, or an error the detail ledger raises, goes to the caller.
        ' After the open any other failing statement is skipped and the next one runs, so a failed
        ' query or dialog leaves earlier values in place instead of stopping the launch.
        On Error GoTo 0
        Dim objerr As New clsPmsErrorLog

        Dim db As New ADODB.Connection
        db.Open(constring)
        On Error Resume Next
        With myform.mshflexgrid1
            .Rows = 0 : .set_cols(0)
        End With

        myform.Label3.Text = ""

        myform.Text = ""
        Dim ndate1 As String
        Dim ndate2 As String
        cdt1 = cddt1
        cdt2 = cddt2
        Dim i As Integer
        Dim areain As String

        ' When report dates are not shared, the company year is read and used as the range
        ' whenever either passed date is invalid or is an unset Date, which equals midnight on the
        ' minimum date. The date dialog is then always shown.
        If UseReportDateUniv = False Then
            Dim rstemp As New ADODB.Recordset
            Dim companysql As String
            companysql = "SELECT yearfrom, yearto,prefix From company"
            rstemp.Open(companysql, db, ADODB.CursorTypeEnum.adOpenStatic)
            Dim sdate As Date
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstemp.Fields("yearto").Value
                cdt1.AddDays(1)
                sdate = rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rstemp.Close()
            ' A dialog result of 5 closes the connection and returns Nothing, so no report runs.
            If Sk_CallDateDialog(constring, 0) = 5 Then db.Close() : Exit Function
        Else
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then db.Close() : Exit Function
            End If
        End If
        ' The backslash makes each slash literal, so the text keeps the MM/dd/yyyy shape whatever
        ' the system date separator is.
        ndate1 = Format(cdt1, "MM\/dd\/yyyy")
        ndate2 = Format(cdt2, "MM\/dd\/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        Dim rstr As String, scaps As String, swidths As String, saligns As String, soptions As String, FirstCombo As String
        Dim rstr1 As String
        rstr = "select areaname,areano from area order by areaname"
        ' The form lists areas by name and number, and its option string offers the two layouts,
        ' DETAIL and SUMMARY.
        scaps = "SELECT AREA, NO"
        swidths = "3000,2000"
        saligns = "1,1"
        soptions = "|SL|DETAIL,SUMMARY"
        FirstCombo = "3000"
        rstr1 = "Select Invoice Type Area Wise Report"
        Call Sk_LoadCusparty(rstr, 0, scaps, swidths, saligns, 1, db, 0, "", "", soptions, 1, "", FirstCombo, "1", 2, db, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rstr1, "", "", False)

        ' A rejected selection closes the form and connection and falls through to return Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            db.Close()
        Else
            Dim sk As Integer = 0
            Dim sk1 As Integer = 0
            ' A single row is only the header, so there are no areas to report on.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                db.Close()
                Exit Function
            End If
            ' Column 1 holds the tick flag and column 3 is the value collected, so ticking rows
            ' whose column 3 holds 4 and 9 gives "4,9".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If areain = "" Then
                        areain = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        areain = areain & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    sk1 = sk1 + 1
                    sk = sk + 1
                End If
            Next

            ' With nothing ticked, every listed area is used.
            If sk = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If areain = "" Then
                        areain = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        areain = areain & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    sk1 = sk1 + 1
                Next

            End If
            If areain = "" Then db.Close() : Exit Function

            ' Cell (1,1) of the second grid equal to 1 picks the detail layout; any other value
            ' runs the summary.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                ' The stack index is raised before writing, so the new row sits one past the
                ' previous top. Column 0 carries the title, the two fields below it have fixed
                ' entries, and each branch writes its own title.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "ANALYSIS PARTYLEDGER AREAWISE" & "|PMS|" & CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = System.Convert.ToString(constring)
                DispRecord(DispStack, 3) = System.Convert.ToString(ndate1)
                DispRecord(DispStack, 4) = System.Convert.ToString(ndate2)
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = areain
                On Error GoTo 0
                RG_LedgerAreaDetail(myform, constring, ndate1, ndate2, cdt1, cdt2, areain, LoginOperator, RptMenuPath, RptLegend, 0)
                On Error Resume Next
            Else

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "ANALYSIS PARTY LEDGER AREA WISE" & "|PMS|" & CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = System.Convert.ToString(constring)
                DispRecord(DispStack, 3) = System.Convert.ToString(ndate1)
                DispRecord(DispStack, 4) = System.Convert.ToString(ndate2)
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = areain
                RG_LedgerAreaSummary(myform, constring, ndate1, ndate2, cdt1, cdt2, areain, LoginOperator, RptMenuPath, RptLegend, 0)

            End If

            SK_FrmCusparty.Close()
            ' Only this path returns a value, with key "1" holding the updated stack index and key
            ' "2" the record array. All earlier exits return Nothing.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            db.Close()
            Return retval11
        End If


    End Function

End Class
