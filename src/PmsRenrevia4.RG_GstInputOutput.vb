' Resolves the date range for the monthly GST input and output report, records it as a new entry
' on the caller's display stack, runs RG_GstInputOutputSub with those dates, and returns the new
' stack depth and record array in retval11. Dates come from the arguments or, when the report does
' not use the report date and a date is unset, from the company year.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Data.OleDb
Imports System.Collections.Specialized
Partial Public Class PmsRenrevia4

	Function RG_GstInputOutput(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Object


		' A database that cannot open raises to the caller; a failing step after that (a missing
		' company row) is skipped.
		On Error GoTo 0
		Dim clsPmsErrorLogXX As New clsPmsErrorLog
		Dim cn As New Connection
		cn.Open(constring)
		On Error Resume Next
		cdt1 = cddt1
		cdt2 = cddt2

		If UseReportDateUniv = False Then
			Dim R1 As New ADODB.Recordset
			Dim sSQL1 As Object
			sSQL1 = "SELECT yearfrom, yearto,prefix From company"
			R1.Open(sSQL1, cn, 3)

			' An unset Date equals CDate("12:00:00 AM"), so this test catches missing dates as
			' well as non-dates.
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then

				cdt1 = CDate(R1.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
				cdt2 = CDate(R1.Fields("yearto").Value)
				cdt1.AddDays(+1)

				h_cdt1 = CDate(R1.Fields("yearfrom").Value)
				cdt1.AddDays(-1)

			Else
				cdt1 = cddt1
				cdt2 = cddt2

			End If
			R1.Close()

			' A dialog result of 5 ends here, returning Nothing without pushing a stack entry.
			If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
		Else
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
			End If
		End If
		Dim cdt3 As Object
		Dim cdt4 As Object

		' The escaped slashes keep "/" literal whatever the culture's date separator.
		cdt3 = Format(cdt1, "MM\/dd\/yyyy")
		cdt4 = Format(cdt2, "MM\/dd\/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		cn.Close()

		' DispStack is passed ByVal, so the new depth reaches the caller only through key "1" of
		' the result.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "MONTHLY GST INPUT AND OUTPUT |PMS|" & 5
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = CStr(cdt3)
		DispRecord(DispStack, 4) = CStr(cdt4)
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		RG_GstInputOutputSub(myform, constring, cdt3, cdt4, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend)
		' Clearing first leaves only this call's two entries, keyed "1" and "2".
		retval11.Clear()

		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		Return retval11
	End Function
End Class
