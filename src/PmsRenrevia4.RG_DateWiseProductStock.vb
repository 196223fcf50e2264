' Prepares the date-wise product stock report. It reads the company's financial-year bounds,
' settles the report's date range (optionally through a date dialog), and passes the range to
' RG_DateWisePrdStock to fill Form11. It also adds the report's parameters as a new row of
' DispRecord and returns the new stack depth and the array through retval11.
Imports System.Collections.Specialized
Imports ADODB

Partial Public Class PmsRenrevia4

    Function RG_DateWiseProductStock(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim clsPmsErrorLog1 As New clsPmsErrorLog
        Dim localconnection As New ADODB.Connection

        localconnection.Open(constring)
        ' The grid, label and caption are cleared first, so a cancelled dialog leaves an empty
        ' form instead of an earlier report.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.Label3.Text = ""
        Form11.Text = ""

        Dim sql As String
        Dim cb As String
        Dim yf As Date
        Dim rs1 As New ADODB.Recordset

        sql = "SELECT yearfrom, yearto,prefix From company"
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, localconnection, CursorTypeEnum.adOpenStatic)
        ' The escaped slash keeps "/" as the separator whatever the culture's date separator is;
        ' cb carries the year's first day into the report.
        cb = Format(CDate(rs1.Fields("yearfrom").Value), "MM\/dd\/yyyy")


        Dim lhdate As String 'Left Hand Date For the Report
        Dim rhdate As String 'Right Hand Date For the Report
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            ' An unset Date equals CDate("12:00:00 AM"), so if either bound is left blank, both
            ' bounds fall back to the company year.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                yf = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' A dialog result of 5 cancels the report, and the connection is closed before
            ' exiting.
            If Sk_CallDateDialog(constring, 0) = 5 Then localconnection.Close() : Exit Function
        Else
            rs1.Close()
            ' Here the dialog appears only when a bound is missing, while the other branch always
            ' shows it.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then localconnection.Close() : Exit Function
            End If
        End If

        lhdate = Format(cdt1, "MM\/dd\/yyyy")
        rhdate = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' DispStack is passed ByVal, so the caller sees the new depth only through retval11, while
        ' the row written into DispRecord reaches the caller's array directly.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Date Wise Product Stock Report|PMS|" & 5
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = lhdate
        DispRecord(DispStack, 4) = rhdate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cb

        RG_DateWisePrdStock(Form11, constring, lhdate, rhdate, cdt1, cdt2, cb, LoginOperator)
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        localconnection.Close()
        RG_DateWiseProductStock = retval11

    End Function

End Class
