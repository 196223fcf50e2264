' Prepares and runs the age-wise outstanding report for the parties a user picks. It settles the
' report date range from the dates passed in, the company's yearfrom and yearto, or the date
' dialog, and keeps it in Module1.cdt1 and cdt2. It then shows a party picker and builds a
' comma-separated list of party codes from its grid. Finally it pushes the run's parameters onto
' the caller's display stack and hands everything to AgeOutStandingIndividual.
Option Strict Off
Option Explicit On


Partial Public Class PmsRenrevia4

	Function AgeOutStandingIndividual_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' With errors resumed, a failing call such as the connection open or a missing field does
		' not stop the method; execution continues with the next line.
		On Error Resume Next
		Dim rowIndex As Object
		Dim errorLog As New clsPmsErrorLog
		Dim conn As New ADODB.Connection
		Dim sqlText As String
		Dim dialogTitle As String
		Dim reportCaption As String
		Dim columnFlags As String
		Dim columnWidths As String
		Dim fromDateText As String
		Dim toDateText As String
		Dim yearStart As Date
		Dim partyCodes As String
		Dim selectedCount As Integer
		Dim partyCount As Integer
		Dim rsCompany As ADODB.Recordset
		
		conn.Open(constring)
		' Clears the form's grid and captions so nothing from an earlier report stays visible
		' while this one is prepared.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.Label3.Text = ""
		
		myform.Text = ""
		Module1.cdt1 = cddt1
		Module1.cdt2 = cddt2
		If UseReportDateUniv = False Then
			rsCompany = New ADODB.Recordset
			sqlText = "SELECT yearfrom, yearto," & "prefix From company"
			rsCompany.Open(sqlText, conn, ADODB.CursorTypeEnum.adOpenStatic)
			' A date that is missing, or that equals midnight (how an empty Date compares), counts
			' as unset; then the company's yearfrom and yearto become the defaults.
			If (Not IsDate(Module1.cdt1)) Or (Module1.cdt1 = "12:00:00 AM") Or (Not IsDate(Module1.cdt2)) Or (Module1.cdt2 = "12:00:00 AM") Then
				Module1.cdt1 = rsCompany.Fields("yearfrom").Value
				Module1.cdt1.AddDays(-1)
				Module1.cdt2 = rsCompany.Fields("yearto").Value
				Module1.cdt1.AddDays(1)
				yearStart = rsCompany.Fields("yearfrom").Value
				Module1.cdt1.AddDays(-1)
			Else
				Module1.cdt1 = cddt1
				Module1.cdt2 = cddt2
			End If
			
			rsCompany.Close()
			
			' The date dialog is shown whichever dates were resolved; a return of 5 closes the
			' connection and leaves without a result.
			If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
			
		Else
			' With UseReportDateUniv set, the dialog appears only when a date is unset, so
			' supplied dates are used as given.
			If (Not IsDate(Module1.cdt1)) Or (Module1.cdt1 = "12:00:00 AM") Or (Not IsDate(Module1.cdt2)) Or (Module1.cdt2 = "12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
			End If
		End If
		'****************
		fromDateText = Format(Module1.cdt1, "MM\/dd\/yyyy")
		' Escaped slashes keep a literal "/" whatever the machine's date separator, so 31 March
		' 2024 becomes 03/31/2024.
		toDateText = Format(Module1.cdt2, "MM\/dd\/yyyy")
		cddt1 = Module1.cdt1
		cddt2 = Module1.cdt2
		
		sqlText = "SELECT PARTY.PNAME, PARTY.PCODE FROM PARTY ORDER BY PARTY.PNAME"
		dialogTitle = "SELECT PARTY"
		columnFlags = "1,1"
		columnWidths = "3000,1000"
		reportCaption = "Select Party Wise Report"
		
		' Opens the party picker with name and code columns, sorted by name; the selection is read
		' back afterwards from SK_FrmCusparty's grid.
		Sk_LoadCusparty(sqlText, 0, dialogTitle, columnWidths, columnFlags, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reportCaption, "", "", False)
		
		' Rejecting the picker, or a grid with only its header row (no parties), ends the report
		' before anything runs.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then conn.Close() : Exit Function
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			SK_FrmCusparty.Close()
			conn.Close()
			Exit Function
		Else
			partyCodes = ""
			selectedCount = 0
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				Exit Function
			End If
			For rowIndex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				' A value of 1 in column 1 marks a ticked row, and column 3 holds its code;
				' ticking codes A1 and B2 gives "A1,B2".
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowIndex, 1) = 1 Then
					If partyCodes = "" Then
						partyCodes = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowIndex, 3)
					Else
						partyCodes = partyCodes & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowIndex, 3)
					End If
					partyCount = partyCount + 1
					selectedCount = selectedCount + 1
				End If
			Next 
			' When nothing is ticked, every listed party is included.
			If selectedCount = 0 Then
				For rowIndex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If partyCodes = "" Then
						partyCodes = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowIndex, 3)
					Else
						partyCodes = partyCodes & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(rowIndex, 3)
					End If
					partyCount = partyCount + 1
				Next 
			End If
		End If
		' Add to DispStack
		'#################################################################################
		DispStack = DispStack + 1
		' Each run takes the next slot of DispRecord. Slot 0 holds a pipe-separated tag, and the
		' other slots keep the form, the connection string, both date forms and the party list.
		DispRecord(DispStack, 0) = "AGEWISE OUTSTANDING|PMS|" & CStr(5)
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = fromDateText
		DispRecord(DispStack, 4) = toDateText
		DispRecord(DispStack, 5) = CStr(Module1.cdt1)
		DispRecord(DispStack, 6) = CStr(Module1.cdt2)
		DispRecord(DispStack, 7) = partyCodes
		'#################################################################################
		AgeOutStandingIndividual(myform, constring, fromDateText, toDateText, Module1.cdt1, Module1.cdt2, partyCodes, LoginOperator, RptMenuPath, RptLegend, 0)

		' The returned collection holds the new stack index under key "1" and the updated record
		' array under key "2".
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		
		conn.Close()
		Return retval11


	End Function

End Class
