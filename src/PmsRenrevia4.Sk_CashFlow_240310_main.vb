' Prepares and runs the special cash flow report. It opens a connection, clears the form's grid
' and captions, and settles the reporting period. It then records the run as a new entry in the
' caller's display stack, runs the report, and returns the stack index and array in a shared
' collection. The caller's dates are used when valid; otherwise, unless the universal report date
' is in use, the company's yearfrom and yearto fill the period.
Option Strict Off
Option Explicit On
Imports System.Collections.Specialized
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsRenrevia4
	Function Sk_CashFlow_240310_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		On Error Resume Next
		Dim objwork As Object
		Dim errLog As clsPmsErrorLog
		errLog = New clsPmsErrorLog
		Dim MAC_Conn As ADODB.Connection

		'APERTURA SERVER
		MAC_Conn = New ADODB.Connection
		MAC_Conn.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.label3.text = ""
		myform.text = ""

		Dim s, f As String

		objwork = myform
		cdt1 = cddt1
		cdt2 = cddt2

		' Aggiornamento 14/01/2007
		If UseReportDateUniv = False Then
			Dim rs1 As ADODB.Recordset
			rs1 = New ADODB.Recordset
			s = "SELECT yearfrom, yearto,prefix From company"
			rs1.Open(s, MAC_Conn, CursorTypeEnum.adOpenStatic)
			' A date counts as missing when it is not a date or equals the bare midnight value,
			' which is what an unset Date holds.
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = rs1.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs1.Fields("yearto").Value
				cdt1.AddDays(1)
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs1.Close()


			' A dialog result of 5 closes the connection and ends with Nothing, so no report runs.
			If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
				MAC_Conn.Close()
				Exit Function
			End If
		Else    ' nuova gestione
			' Aggiornamento 18/03/2007
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
				If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
					MAC_Conn.Close()
					Exit Function
				End If
			End If
		End If
		' These strings hold the dates as month/day/year with literal slashes, whatever the
		' locale.
		s = VB.Format(cdt1, "MM\/dd\/yyyy")
		f = VB.Format(cdt2, "MM\/dd\/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2


		If Not IsDate(cdt1) Then
			Return Nothing
		End If

		If Not IsDate(cdt2) Then
			Return Nothing
		End If
		objwork = Nothing
		DispStack = DispStack + 1
		' Columns 0 to 6 of the new stack slot hold the title, form, connection string, both dates
		' and both formatted strings.
		DispRecord(DispStack, 0) = " CASH FLOW ACCOUNT SPECIAL|PMS|" & 3
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = CStr(cdt1)
		DispRecord(DispStack, 4) = CStr(cdt2)
		DispRecord(DispStack, 5) = s
		DispRecord(DispStack, 6) = f

		Call Sk_CashFlow_240310(myform, constring, cdt1, cdt2, s, f, LoginOperator)
		' retval11 is cleared before reuse, so key "1" holds the stack index and key "2" holds the
		' record array.
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)

		'chiusura database'

		MAC_Conn.Close()
		Return retval11
	End Function
End Class
