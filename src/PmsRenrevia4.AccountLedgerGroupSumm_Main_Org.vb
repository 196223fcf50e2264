' Prepares and runs the account ledger group summary report. It clears the target form's grid and
' captions and settles the report's start and end dates. When UseReportDateUniv is False, the
' company table's yearfrom and yearto fill in missing dates and Sk_CallDateDialog is always
' consulted; otherwise the dialog is used only when a date is missing. It then records the run in
' DispRecord and calls AccountLedgerGroupSumm. The new stack position and the record array are
' returned together in retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient

Partial Public Class PmsRenrevia4

    Public Function AccountLedgerGroupSumm_Main_Org(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Because errors resume at the next line, a failed connection or query does not stop the
        ' method, and later steps run with whatever values are left.
        On Error Resume Next
        Dim objErrLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        Dim rstcompany As New ADODB.Recordset
        Dim setdate As Date
        Dim companysql As String = "select * from company"
        rstcompany = Nothing
        rstcompany = New ADODB.Recordset
        rstcompany.Open(companysql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' cdt1 and cdt2 are class-level values that the rest of this method reads and that are
        ' passed to the report call.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim csdate1 As String
        Dim csdate2 As String
        Dim rstCompany1 As ADODB.Recordset
        Dim sqlcommand As String

        If UseReportDateUniv = False Then
            rstCompany1 = New ADODB.Recordset
            sqlcommand = "SELECT yearfrom, yearto,prefix From company"
            rstCompany1.Open(sqlcommand, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A date counts as missing when it is not a date or equals midnight with no day part;
            ' then both dates are taken from the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = ("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = ("12:00:00 AM")) Then
                cdt1 = rstCompany1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstCompany1.Fields("yearto").Value
                cdt1.AddDays(+1)
                setdate = rstCompany1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rstCompany1.Close()

            ' A dialog result of 5 closes the connection and leaves before any stack entry is
            ' written.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If

        Else
            If IsDate(cdt1) = False Or cdt1 = ("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = ("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If
        ' The backslashes make the slashes literal, so the text is always month/day/year with
        ' slashes, whatever the locale.
        csdate1 = Format(cdt1, "MM\/dd\/yyyy")
        csdate2 = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        cn.Close()
        ''To Set DispStack and DispRecord Details
        DispStack = DispStack + 1
        ' DispStack is passed by value, so the incremented position reaches the caller only
        ' through retval11. Slot 0 holds the title text, and slots 1 to 6 keep the form, the
        ' connection string and both forms of each date.
        DispRecord(DispStack, 0) = "Account Ledger Group Summary|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = csdate1
        DispRecord(DispStack, 4) = csdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        'End of Setting

        Call AccountLedgerGroupSumm(myform, constring, csdate1, csdate2, cdt1, cdt2, LoginOperator,
RptMenuPath, RptLegend)

        ' The stack position is stored under key "1" and the record array under key "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
