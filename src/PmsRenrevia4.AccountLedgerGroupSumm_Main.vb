' Resets the host form, settles the report date range and launches AccountLedgerGroupSumm for the
' account ledger group summary. When UseReportDateUniv is off, missing dates fall back to the
' company's yearfrom and yearto, and a date dialog result of 5 aborts the run. Each run is pushed
' onto the caller's display stack, and the new depth and array are returned through the shared
' retval11 collection.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic 
Partial Public Class PmsRenrevia4
	
	'ACCOUNT LEDGER GROUP SUMMARY
	'ACCOUNT LEDGER GROUP SUMMARY
	Function AccountLedgerGroupSumm_Main(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
		' Every failing statement, including a failed connection open or query, is skipped and
		' execution carries on.
		On Error Resume Next
		Dim clspmserrlog As New clsPmsErrorLog
		Dim ssql As String
		Dim conn As New ADODB.Connection
		conn.Open(constring)
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        Dim mrecordset1 As New Recordset
		ssql = "select * from company"
		mrecordset1 = Nothing
		mrecordset1 = New ADODB.Recordset
		mrecordset1.Open(ssql, conn, CursorTypeEnum.adOpenStatic)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim prefix As String
		Dim rstcompany As Recordset
		Dim ForYear As Date
        If UseReportDateUniv = False Then
            rstcompany = New ADODB.Recordset
            ssql = "SELECT yearfrom, yearto,prefix From company"
            rstcompany.Open(ssql, conn, CursorTypeEnum.adOpenStatic)
            ' A Date equal to #12:00:00 AM# is the unset default, so either date being missing
            ' switches to the company year.
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                cdt1 = CDate(rstcompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rstcompany.Fields("yearto").Value)
                cdt1.AddDays(1)
                ForYear = CDate(rstcompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rstcompany.Close()
            ' In this branch the dialog is always shown. Exit Function returns Nothing, so the
            ' caller gets no stack update.
            If Sk_CallDateDialog(constring, 0) = 5 Then 'datedialog
                conn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 0) = 5 Then 'datedialog
                    conn.Close()
                    Exit Function
                End If
            End If
        End If
		Dim sdate1 As String
		Dim sdate2 As String
		' The escaped slashes stay literal in any culture, so 3 April 2024 becomes "04/03/2024".
		sdate1 = Format(cdt1, "MM\/dd\/yyyy")
        sdate2 = Format(cdt2, "MM\/dd\/yyyy")
		cddt1 = cdt1
        cddt2 = cdt2
        conn.Close()
        ' DispStack is ByVal, so the new depth reaches the caller only through retval11 key "1".
        ' DispRecord is an array, so its row is filled in place.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Account Ledger Group Summary|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sdate1
        DispRecord(DispStack, 4) = sdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        AccountLedgerGroupSumm(myform, constring, sdate1, sdate2, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is shared, so it is cleared first to avoid a duplicate-key error on keys "1"
        ' and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
