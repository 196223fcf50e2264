' Gathers the options for a purchase register report through a chain of modal selection dialogs,
' then passes them to Sk_PurchaseRegister_NOV2009 to build it. It settles a period first, from the
' company year bounds or the supplied dates, and uses Sk_CallDateDialog as a gate. Next it shows a
' four-grid options dialog through Sk_LoadCusparty and decodes the ticks read back from
' SK_FrmCusparty into integer switches. When row 3 of the second grid is ticked, two more dialogs
' narrow the report to a quoted list of party codes. Each choice is also stored in a new
' DispRecord row, and the stack and record are returned through retval11; rejecting any dialog
' closes the connection and exits without a return value.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4
	Function Sk_PurchaseRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' With errors suppressed, a failed query or a CDbl on a blank grid cell does not stop the
		' method; any switch left unset keeps its default of 0 or an empty string.
		On Error Resume Next
		Dim clsErr As clsPmsErrorLog = New clsPmsErrorLog
		Dim connw As Connection = New ADODB.Connection
		connw.Open(constring)
		' Clears the caller's grid, label and caption so no output from an earlier report stays
		' visible while the dialogs run.
		myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0) : myform.label3.text = "" : myform.text = ""
		Dim MFrom, Mto, qrystring, ColCaption, ColWidth, ColAllow, descr, descrwidth, condn1, condn2 As String
		Dim amt_list, amtcaption, amtwidth, amtallow As String
		Dim PColCaption, PColWidth, PColAllow, PartyList As String
		Dim j As Object
		Dim prompt1 As Integer
		Dim cdt11 As Date
		Dim xx1 As New ADODB.Recordset
		' cdt1 and cdt2 are not declared in this method, so the values stored here are shared
		' outside it and are read again after the date dialog returns.
		cdt1 = cddt1 : cdt2 = cddt2
		If UseReportDateUniv = False Then
			Dim yrs As Recordset = New ADODB.Recordset
			qrystring = "SELECT yearfrom, yearto,prefix From company"
			yrs.Open(qrystring, connw, CursorTypeEnum.adOpenStatic)
			' Only a missing or default date pulls in the company year bounds; cdt11 is set only
			' on this path, so on any other path it keeps the default Date value that is saved in
			' slot 19.
			If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
				cdt1 = yrs.Fields("yearfrom").Value : cdt1.AddDays(-1)
				cdt2 = yrs.Fields("yearto").Value : cdt1.AddDays(1)
				cdt11 = yrs.Fields("yearfrom").Value : cdt1.AddDays(-1)
			Else
				cdt1 = cddt1 : cdt2 = cddt2
			End If
			yrs.Close()
			' A return value of 5 from the date dialog ends the method before any options dialog
			' is shown.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				connw.Close() : Exit Function
			End If
		Else
			' When the report-date setting is on and both dates are valid, no dialog is shown and
			' the passed dates are used as they are.
			If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					connw.Close() : Exit Function
				End If
			End If
		End If
		' The dates become month-first strings for the query text, so 4 January 2010 becomes
		' "01/04/2010".
		Dim sdt1 As String = Format(cdt1, "MM/dd/yyyy")
		Dim sdt2 As String = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1 : cddt2 = cdt2
		Dim titl, Form_text, header1, report_name As String
		Dim prdc1, prdc11, prdc12, prdc21, prdc22, prdc23, swtch1, swtch2, swtch3 As Integer
		Dim swtch11 As String
		titl = "|SL|PURCHASE,|CURP|TRANSFERIN,INCLUDE PURCHASE RETURN,INCLUDE DEBIT NOTE"
		ColCaption = "SELECT" : ColWidth = "3000" : ColAllow = "1"
		header1 = "|SL|DATE WISE,BILL WISE,PARTY WISE"
		descr = "SELECT" : descrwidth = "3500" : condn1 = "1"
		report_name = "DAILY,|SL|MONTHLY"
		MFrom = "SELECT" : Mto = "3500" : condn2 = "1"
		amt_list = "ON AMT,|SL|NET AMT,PUR AMT"
		amtcaption = "SELECT" : amtwidth = "3500" : amtallow = "1"
		Form_text = "Select Invoice Type Daily/Monthly AMT"
		' Shows the option dialog with four grids built from titl, header1, report_name and
		' amt_list; the results are read back from the SK_FrmCusparty grids after it closes.
		Sk_LoadCusparty(titl, 1, ColCaption, ColWidth, ColAllow, 1, connw, 0, "", "ON INV DATE", header1, 1, descr, _
		descrwidth, condn1, 2, connw, report_name, 1, MFrom, Mto, condn2, 2, connw, amt_list, 1, amtcaption, amtwidth, amtallow, _
		2, connw, "", 0, 0, 0, 0, 0, 0, 0, False, Form_text, "", "", False)
		' Both a rejected dialog and a first grid with only its header row end the method here.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			connw.Close() : Exit Function
		End If
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : connw.Close() : Exit Function
		' Rows 1 and 2 combine into swtch1: 1 and 0 gives 1, 0 and 1 gives 2, and both ticked or
		' neither ticked gives 3.
		If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
			If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then swtch1 = 3 Else swtch1 = 1
		Else
			If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then swtch1 = 2 Else swtch1 = 3
		End If
		If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1)) = 1 Then prdc1 = 1 Else prdc1 = 0
		If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1)) = 1 Then prdc11 = 1 Else prdc11 = 0
		' These checks run in order, so if several rows are ticked the last one wins; with none
		' ticked, swtch2 stays 0.
		If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1)) = 1 Then swtch2 = 1
		If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1)) = 1 Then swtch2 = 2
		If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1)) = 1 Then swtch2 = 3
		' swtch3 can only be 1, 3 or left at 0, because the grid has no second choice that sets 2.
		If CDbl(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1)) = 1 Then swtch3 = 1
		If CDbl(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then swtch3 = 3
		' prdc12 and its caption swtch11 are set together so the number and the text always name
		' the same amount column.
		If CDbl(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1)) = 1 Then prdc12 = 1 : swtch11 = "ON AMT"
		If CDbl(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1)) = 1 Then prdc12 = 2 : swtch11 = "NET AMT"
		If CDbl(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1)) = 1 Then prdc12 = 3 : swtch11 = "PUR AMT"
		Dim inv1 As String
		' Check1 chooses which date column the report filters on, and its name is passed along as
		' text.
		If SK_FrmCusparty.Check1.Checked = True Then inv1 = "Invdate" Else inv1 = "SDate"
		' Party filtering applies only when row 3 of the second grid was ticked; otherwise prdc21,
		' prdc22, prdc23 and PartyList stay empty or 0.
		If Val(swtch2) = 3 Then
			titl = "|SL|Registered,UnRegistered"
			ColCaption = "SELECT" : ColWidth = "3000" : ColAllow = "1"
			header1 = "|SL|SUMMARY,DETAIL"
			descr = "SELECT" : descrwidth = "3500" : condn1 = "1"
			Form_text = "Select Invoice Type Summary / Detail"
			Sk_LoadCusparty(titl, 1, ColCaption, ColWidth, ColAllow, 1, connw, 0, "", "", header1, 1, descr, descrwidth, _
			condn1, 2, connw, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Form_text, "", "", False)
			If SK_FrmCusparty.cbCheckReject.Checked = True Then
				connw.Close() : Exit Function
			End If
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then connw.Close() : Exit Function
			If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
				If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then prdc21 = 3 Else prdc21 = 1
			Else
				If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then prdc21 = 2 Else prdc21 = 3
			End If
			If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1)) = 1 Then prdc22 = 1
			If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1)) = 1 Then prdc22 = 2
			' prdc21 uses the same two-row rule as swtch1: 1 lists parties whose bstno is set, 2
			' lists those where it is null, and 3 lists all parties with accounttype 2.
			If prdc21 = 1 Then
				qrystring = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) And Party.bstno is not null Order By Party.Pname"
			End If
			If prdc21 = 2 Then
				qrystring = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) And Party.bstno is null Order By Party.Pname"
			End If
			If prdc21 = 3 Then
				qrystring = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) Order By Party.Pname"
			End If
			PColCaption = "P.CODE,PARTY NAME,HQtr,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
			PColWidth = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
			PColAllow = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1" : Form_text = "Select Party Wise Date/ Month"
			' Fills the party picker from the chosen query and uses the 19 captions, widths and
			' flags defined above.
			Sk_LoadCusparty(qrystring, 0, PColCaption, PColWidth, PColAllow, 1, connw, 1, "", "GROUP BY DATE/MONTH", "", 0, "", _
			"", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Form_text, "", "", False)
			If SK_FrmCusparty.cbCheckReject.Checked = True Then
				connw.Close() : Exit Function
			End If
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then connw.Close() : Exit Function
			prompt1 = 0
			' First pass: finds out whether any party is ticked at all.
			For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
				If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1)) = 1 Then
					prompt1 = 5 : Exit For
				End If
			Next j
			' Second pass: when nothing was ticked, every listed party is included. Column 3
			' values are quoted and joined with commas, so ticking codes A1 and B2 gives
			' 'A1','B2'.
			For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
				If prompt1 = 0 Or CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1)) = 1 Then
					If PartyList = "" Then
						PartyList = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3) & "'"
					Else
						PartyList = PartyList & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3) & "'"
					End If
				End If
			Next j
			' Check1 is read again here, after the party dialog, and saved as prdc23 before the
			' form closes.
			If SK_FrmCusparty.Check1.Checked = True Then prdc23 = 1 Else prdc23 = 0
			SK_FrmCusparty.Close()
		End If
		' Pushes a new entry holding the report title and all chosen parameters, in slots 0 to 19,
		' so the report can be rebuilt later. DispStack is passed by value, so the caller sees the
		' new count only through retval11.
		DispStack = DispStack + 1 : DispRecord(DispStack, 0) = "PURCHASE REGISTER MONTHLY" & "|PMS|" & 5
		DispRecord(DispStack, 1) = myform : DispRecord(DispStack, 2) = constring : DispRecord(DispStack, 3) = sdt1 : DispRecord(DispStack, 4) = sdt2
		DispRecord(DispStack, 5) = CStr(cdt1) : DispRecord(DispStack, 6) = CStr(cdt2) : DispRecord(DispStack, 7) = CStr(swtch1) : DispRecord(DispStack, 8) = CStr(prdc1)
		DispRecord(DispStack, 9) = CStr(prdc11) : DispRecord(DispStack, 10) = CStr(swtch2) : DispRecord(DispStack, 11) = CStr(swtch3) : DispRecord(DispStack, 12) = CStr(prdc12)
		DispRecord(DispStack, 13) = swtch11 : DispRecord(DispStack, 14) = inv1 : DispRecord(DispStack, 15) = CStr(prdc21) : DispRecord(DispStack, 16) = CStr(prdc22)
		DispRecord(DispStack, 17) = PartyList : DispRecord(DispStack, 18) = CStr(prdc23) : DispRecord(DispStack, 19) = CStr(cdt11)
		' The report is produced only after all dialogs have finished, using the same values
		' stored in DispRecord.
		Call Sk_PurchaseRegister_NOV2009(myform, constring, sdt1, sdt2, cdt1, cdt2, swtch1, prdc1, prdc11, swtch2, swtch3, prdc12, swtch11, inv1, prdc21, prdc22, PartyList, prdc23, cdt11, LoginOperator, RptMenuPath, RptLegend, letterformat)
		' The updated stack count and record array are returned together, and the connection is
		' closed last because it stays open for the whole dialog chain.
		retval11.Add("1", DispStack) : retval11.Add("2", DispRecord)
		connw.Close()
		Sk_PurchaseRegister_NOV2009_Main = retval11
	End Function
End Class
