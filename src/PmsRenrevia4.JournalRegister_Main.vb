' Prepares and launches a journal register report. Each entry point opens an ADODB connection,
' clears the host form's grid and captions, and settles the date range from the passed dates, the
' company table or a date dialog. It then adds a record describing the report to the caller's
' display stack and calls the report routine. JournalRegister_Main also has the user pick account
' groups through SK_FrmCusparty and passes the chosen account numbers on. Both keep the range in
' class-level cdt1 and cdt2 and return the stack depth and record array through the shared
' retval11 collection.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4
	
	''' <summary>
	''' Returns retval11 holding the new stack depth under key "1" and DispRecord under key "2". It
	''' returns Nothing when the date dialog returns 5, the picker is rejected or the picker grid
	''' has only its header row. On Error Resume Next means a failing statement is skipped and
	''' execution continues with the next one.
	''' </summary>
	Function JournalRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, _
	Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		On Error Resume Next
		Dim glerrormsg As New clsPmsErrorLog
		Dim jornalcus As New ADODB.Connection
		jornalcus.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.label3.text = ""
		myform.text = ""
		cdt1 = cddt1
		cdt2 = cddt2

		Dim tdt1 As String
		Dim tdt2 As String
		Dim ryear As Date
		Dim sql As String
		If UseReportDateUniv = False Then
			Dim rscompany As New ADODB.Recordset
			sql = "SELECT yearfrom, yearto,prefix From company"
			rscompany.Open(sql, jornalcus, ADODB.CursorTypeEnum.adOpenStatic)
			' Comparing a Date with "12:00:00 AM" converts the string to the default Date value,
			' so an unset date counts as missing just like a non-date.
			If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
				cdt1 = rscompany.Fields.Item("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rscompany.Fields.Item("yearto").Value
				cdt1.AddDays(1)
				ryear = rscompany.Fields.Item("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rscompany.close()
			' In this branch the date dialog is shown every time, even when both dates were valid.
			' A return of 5 closes the connection and leaves without a result.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				jornalcus.Close()
				Exit Function
			End If
		Else
			If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					jornalcus.Close()
					Exit Function
				End If
			End If
		End If
		' The escaped slashes stay literal whatever the culture's date separator is, so tdt1 and
		' tdt2 are always month/day/year with "/".
		tdt1 = Format(cdt1, "MM\/dd\/yyyy")
		tdt2 = Format(cdt2, "MM\/dd\/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		sql = "Select groupname, groupaccno from groupaccount order by groupname"
		Dim colaligns As Object = "1"
		Dim colwidths As Object = "3000"
		Dim headings As Object = "Group Name,Gno"
		' Fills SK_FrmCusparty with every group account as a selectable range. Row 0 of its grid
		' is the header, column 1 is the check mark and column 3 is the account number used below.
		Call Sk_LoadCusparty(sql, 0, headings, colwidths, colaligns, 1, jornalcus, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			jornalcus.Close()
			Exit Function
		End If
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			jornalcus.Close()
			Exit Function
		End If
		Dim lgacct As Object = Nothing
		Dim lgacctnoc As Object = Nothing
		Dim lgchkbox As Object = Nothing
		Dim indx As Object = Nothing
		' Builds a comma list of the checked rows' account numbers. With rows 1 to 3 holding 10,
		' 20 and 30 and rows 1 and 3 checked, lgacct becomes "10,30".
		For indx = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(indx, 1) = 1 Then
				If lgacct = "" Then
					lgacct = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(indx, 3)
				Else
					lgacct = lgacct & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(indx, 3)
				End If
				lgacctnoc = lgacctnoc + 1
				lgchkbox = lgchkbox + 1
			End If
		Next
		' When nothing is checked, every group is taken, giving "10,20,30" in the same example.
		If lgchkbox = 0 Then
			For indx = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If lgacct = "" Then
					lgacct = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(indx, 3)
				Else
					lgacct = lgacct & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(indx, 3)
				End If
				lgacctnoc = lgacctnoc + 1
			Next
		End If
		If lgacct = "" Then
			MsgBox("No Journal Found..., Exiting!!")
			Exit Function
		End If
		SK_FrmCusparty.Close()
		' DispStack is passed ByVal, so the caller only sees the new depth through retval11.
		' Writes to DispRecord elements do reach the caller's array.
		DispStack = DispStack + 1
		' Slot layout of the stack record: 0 title tag, 1 form, 2 connection string, 3 and 4
		' formatted dates, 5 year start, 6 and 7 raw dates, 8 account list.
		DispRecord(DispStack, 0) = "Journal Register" + "|" + "PMS" + "|" + CStr(6)
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = tdt1
		DispRecord(DispStack, 4) = tdt2
		DispRecord(DispStack, 5) = CStr(ryear)
		DispRecord(DispStack, 6) = CStr(cdt1)
		DispRecord(DispStack, 7) = CStr(cdt2)

		DispRecord(DispStack, 8) = CStr(lgacct)
		Call JournalRegister(myform, constring, tdt1, tdt2, ryear, lgacct, letterformat)

		' Emptying retval11 first leaves only the two keyed entries added next.
		retval11.Clear()

		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		jornalcus.Close()
		JournalRegister_Main = retval11


		Exit Function
	End Function

    ''' <summary>
    ''' Uses the same date handling as JournalRegister_Main but has no group picker. It fills record
    ''' slots 0 to 7 and calls JournalRegister_Original without an account list.
    ''' </summary>
    Function JournalRegister_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, _
        Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim jornalcus As New ADODB.Connection
        jornalcus.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2

        Dim tdt1 As String
        Dim tdt2 As String
        Dim ryear As Date
        Dim sql As String
        If UseReportDateUniv = False Then
            Dim rscompany As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rscompany.Open(sql, jornalcus, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscompany.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscompany.Fields.Item("yearto").Value
                cdt1.AddDays(1)
                ryear = rscompany.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscompany.close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                jornalcus.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    jornalcus.Close()
                    Exit Function
                End If
            End If
        End If

        tdt1 = Format(cdt1, "MM\/dd\/yyyy")
        tdt2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Journal Register" + "|" + "PMS" + "|" + CStr(6)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = tdt1
        DispRecord(DispStack, 4) = tdt2
        DispRecord(DispStack, 5) = CStr(ryear)
        DispRecord(DispStack, 6) = CStr(cdt1)
        DispRecord(DispStack, 7) = CStr(cdt2)

        Call JournalRegister_Original(myform, constring, tdt1, tdt2, ryear, letterformat)


        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        jornalcus.Close()
        JournalRegister_Main_Original = retval11

    End Function
	
End Class
