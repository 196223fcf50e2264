' Builds the cash book register for a date range and returns the display-stack details the caller
' needs to track it. It first clears the form's grid and captions. It then takes the period from
' the passed dates, or from the company row's year start and end when either date is missing, and
' may end early through the date dialog. A new stack entry records the report's title, form,
' connection string and dates before CashBookNew fills the form.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    Function Sk_CashDaybook_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or company query that cannot open, or an error the cash book raises, goes to
        ' the caller; other failing steps (a missing company row) are skipped.
        On Error GoTo 0
        Dim o As New clsPmsErrorLog
        Dim conn3 As Connection
        conn3 = New Connection
        conn3.Open(constring)
        On Error Resume Next
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.text = ""
        Dim rs1 As Recordset
        rs1 = New Recordset
        Dim str1, startdate, enddate As String
        Dim y1, y5 As Integer
        Dim xdatetime4, cancelFlag As Date
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs4 As Recordset
            rs4 = New Recordset
            str1 = "SELECT yearfrom, yearto,prefix From company"
            On Error GoTo 0
            rs4.Open(str1, conn3, CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            ' A date equal to CDate("12:00:00 AM") counts as unset, as does one that is not a
            ' date, so the company's year bounds replace both dates.
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) = True Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) = True Then
                cdt1 = rs4.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs4.Fields("yearto").Value
                cdt1.AddDays(1)
                xdatetime4 = rs4.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs4.Close()
            ' When the date dialog returns 5, the connection is closed and nothing is built or
            ' pushed.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                conn3.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) = True Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) = True Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    conn3.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slash keeps a literal "/" whatever the culture's separator, so 1 April 2009
        ' becomes "04/01/2009".
        startdate = Format(cdt1, "MM\/dd\/yyyy")
        enddate = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        y1 = 1
        Sk_ModCusparty.SK_FrmCusparty.Close()
        ' The new entry takes the next stack row, and slots 0 to 7 hold the title key, form,
        ' connection string, both formatted dates, both raw dates and the year start.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "CASH BOOK REGISTER" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = startdate
        DispRecord(DispStack, 4) = enddate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(xdatetime4)
        On Error GoTo 0
        CashBookNew(myform, constring, startdate, enddate, cdt1, cdt2, True, True, False, xdatetime4, LoginOperator, RptMenuPath, RptLegend, letterformat)
        On Error Resume Next
        ' The incremented stack count and the filled record array reach the caller only through
        ' retval11.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        conn3.Close()
        Return retval11
    End Function

End Class
