' Gathers the options for a debit note register through a chain of SK_FrmCusparty selection
' dialogs, then runs the report and returns a dispatch record of the choices. The function opens
' its own ADODB connection and settles the period from its date arguments, the company year or a
' date dialog. It then shows SK_FrmCusparty up to three times through Sk_LoadCusparty, reading the
' ticked rows of its grids after each showing. Every gathered value goes into one new row of
' DispRecord and, in the same order, to Sk_DebitNoteRegister_NOV2009. Cancelling or getting a
' header-only grid closes the connection and returns Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

	''' <summary>
	''' DispStack and DispRecord are the caller's dispatch stack, which gains one row here. myform
	''' is late bound, which Option Strict Off allows, so its mshflexgrid1, label3 and text members
	''' must exist at run time.
	''' </summary>
	Public Function Sk_DebitNoteRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Any failing statement is skipped and the next one runs, so a failed query or grid read
		' shows up only as a variable left at its default, such as 0 or an empty string.
		On Error Resume Next
		Dim clsPmserrOR As New clsPmsErrorLog
		
		Dim SqlConnectionobj As New ADODB.Connection
		Dim strsql As String
		Dim acname As String
		Dim zx As ADODB.Recordset
		Dim i As Object
		Dim fromdate As String
		Dim Todate As String
		Dim [Ctype] As Integer
		Dim Rep As Integer
		Dim ACype As Integer
		Dim Stype As Integer
		Dim frmHeading1 As String
		Dim caption As String
		Dim ColWidth As String
		Dim ColFormat As String
		Dim revname As Integer
		Dim statename1 As Integer
		Dim Classification As String
		Dim Clstype As Integer
		
		SqlConnectionobj.Open(constring)
		
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		
		myform.label3.text = ""
		
		
		myform.text = ""
		
		zx = New ADODB.Recordset
		
		Dim ccfiltername As String
		Dim Party_Wise, BillType, SaleNet, RetCNTin As String
		Dim SP_Invoice_Type, SP_sale_net_type, SP_retcntin_type As String
		Dim Sale_MRP, SP_Sale_Mrp_Type As String
		Dim TypeFlag, RetainFlag, RetCnTinFlag As String
		Dim ColWidth1, ColWidth2, ColWidth3 As String
		Dim detsum As Integer
		Dim dt1 As Date
		Dim LM_Closing, LM_Expiry As Integer
		
		'Generating Dispatch Stack
		Cdt1 = cddt1
		cdt2 = cddt2
		
		If UseReportDateUniv = False Then
			
			Dim CompanyRecordset1 As ADODB.Recordset
			CompanyRecordset1 = New ADODB.Recordset
			strsql = "SELECT yearfrom, yearto,prefix From company"
			CompanyRecordset1.Open(strsql, SqlConnectionobj, ADODB.CursorTypeEnum.adOpenStatic)
			
			' CDate("12:00:00 AM") equals the default Date value, so an unset argument counts as
			' missing. Either end missing sends both ends to the company year.
			If Not IsDate(Cdt1) Or Cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
				
				' Cdt1 takes yearfrom and cdt2 takes yearto from the first company row. dt1 is
				' filled only on this path and otherwise keeps its default Date value.
				Cdt1 = CompanyRecordset1.Fields("yearfrom").Value
				Cdt1.AddDays(-1)
				
				cdt2 = CompanyRecordset1.Fields("yearto").Value
				Cdt1.AddDays(1)
				
				dt1 = CDate(CompanyRecordset1.Fields("yearfrom").Value)
				Cdt1.AddDays(-1)
			Else
				Cdt1 = cddt1
				cdt2 = cddt2
			End If
			
			CompanyRecordset1.Close()
			
			' A result of 5 ends the run before any option is asked for. Whatever Cdt1 and cdt2
			' hold after this call becomes the report period.
			If (Sk_CallDateDialog(constring, 0) = 5) Then SqlConnectionobj.Close() : Exit Function
			
		Else
			
			' With UseReportDateUniv set, supplied dates are used as given, and the dialog appears
			' only when one of them is unset.
			If Not IsDate(Cdt1) Or Cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
				
				
				If (Sk_CallDateDialog(constring, 0) = 5) Then SqlConnectionobj.Close() : Exit Function
				
			End If
			
		End If
		
		' The escaped slashes give a literal "/" whatever the culture's date separator, so 3 April
		' 2009 becomes "04/03/2009".
		fromdate = Format(Cdt1, "MM\/dd\/yyyy")
		Todate = Format(cdt2, "MM\/dd\/yyyy")
		
		cddt1 = Cdt1
		cddt2 = cdt2
		
		revname = 1
		
		' Each string is a comma-separated option list with its heading, width and flag passed
		' alongside. The reads below take the first list from MSHFlexGrid1 through the fourth from
		' MSHFlexGrid4.
		Party_Wise = "|SL|DATE WISE,BILL WISE,PARTY WISE"
		SP_sale_net_type = "SELECT"
		ColWidth = "3000"
		SaleNet = "1"
		
		BillType = "DAILY,|SL|MONTHLY"
		SP_Invoice_Type = "SELECT"
		ColWidth1 = "3500"
		TypeFlag = "1"
		
		Sale_MRP = "ON AMT,|SL|NET AMT,SALE AMT"
		SP_Sale_Mrp_Type = "SELECT"
		ColWidth2 = "3500"
		RetainFlag = "1"
		
		RetCNTin = "INCLUDE PURCHASE RETURN,INCLUDE TIN RETURN"
		SP_Retcntin_type = "SELECT"
		ColWidth3 = "3500"
		RetCnTinFlag = "1"
		
		ccfiltername = "Select Invoice Type Daily/Monthly AMT"
		
		Sk_LoadCusparty(Party_Wise, 1, SP_sale_net_type, ColWidth, SaleNet, 2, SqlConnectionobj, 0, "", "", BillType, 1, SP_Invoice_Type, ColWidth1, TypeFlag, 2, SqlConnectionobj, Sale_MRP, 1, SP_Sale_Mrp_Type, ColWidth2, RetainFlag, 2, SqlConnectionobj, RetCNTin, 1, SP_Retcntin_type, ColWidth3, RetCnTinFlag, 1, SqlConnectionobj, "", 0, 0, 0, 0, 0, 0, 0, False, ccfiltername, "", "", False)
		
		' A ticked cbCheckReject stops the run with the connection closed and no result returned.
		If SK_FrmCusparty.cbCheckReject.Checked Then SqlConnectionobj.Close() : Exit Function
		
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			SK_FrmCusparty.Close()
			SqlConnectionobj.Close()
			Exit Function
			
		Else
			
			' A ticked row carries 1 in column 1. The checks run top to bottom, so the last ticked
			' row wins, and with none ticked the value stays 0; rows 1 and 3 ticked give
			' statename1 = 3.
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then statename1 = 1
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then statename1 = 2
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then statename1 = 3
			
			' Rep is 1 for the first row and 3 for the second; no path sets 2.
			If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then Rep = 1
			If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then Rep = 3
			
			
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
				ACype = 1
				Classification = "ON AMT"
			End If
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
				ACype = 2
				Classification = "NET AMT"
			End If
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
				ACype = 3
				Classification = "SALE AMT"
			End If
			
			
			' Stype gets 1 from row 1 and Clstype gets 2 from row 2, independently, so both can be
			' set.
			If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then Stype = 1
			If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then Clstype = 2
			
		End If
		
		' Only the third choice of the first list leads to the registration, summary, posted and
		' adjusted options and the party picker. A value of 0, 1 or 2 takes the shorter dialog in
		' the Else branch.
		If Val(statename1) = 3 Then
			Party_Wise = "|SL|REGISTERED,UNREGISTERED"
			SP_sale_net_type = "SELECT"
			ColWidth = "3000"
			SaleNet = "1"
			
			BillType = "|SL|SUMMARY,DETAIL"
			SP_Invoice_Type = "SELECT"
			ColWidth1 = "3500"
			TypeFlag = "1"
			
			Sale_MRP = "|SL|POSTED,UNPOSTED"
			SP_Sale_Mrp_Type = "SELECT"
			ColWidth2 = "3500"
			RetainFlag = "1"
			
			RetCNTin = "ADJUSTED,UNADJUSTED"
			SP_Retcntin_type = "SELECT"
			ColWidth3 = "3500"
			RetCnTinFlag = "1"
			
			ccfiltername = "Select Invoice Type Daily/Monthly AMT"
			
			Sk_LoadCusparty(Party_Wise, 1, SP_sale_net_type, ColWidth, SaleNet, 1, SqlConnectionobj, 0, "", "", BillType, 1, SP_Invoice_Type, ColWidth1, TypeFlag, 2, SqlConnectionobj, Sale_MRP, 1, SP_Sale_Mrp_Type, ColWidth2, RetainFlag, 1, SqlConnectionobj, RetCNTin, 1, SP_Retcntin_type, ColWidth3, RetCnTinFlag, 1, SqlConnectionobj, "", 0, 0, 0, 0, 0, 0, 0, False, ccfiltername, "", "", False)
			
			If SK_FrmCusparty.cbCheckReject.Checked Then SqlConnectionobj.Close() : Exit Function
			
			
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				SqlConnectionobj.Close()
				Exit Function
			Else
				
				' Two-row grids map to a three-way code: only the first row ticked gives 1, only
				' the second gives 2, and both or neither gives 3. REGISTERED alone gives Ctype 1,
				' which picks the query limited to parties with a bstno.
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
					If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
						[Ctype] = 3
					Else
						[Ctype] = 1
					End If
				Else
					If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
						[Ctype] = 2
					Else
						[Ctype] = 3
					End If
				End If
				
				' detsum is 1 for SUMMARY and 2 for DETAIL, with the later tick winning. It stays
				' 0 when neither is ticked.
				If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then detsum = 1
				If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then detsum = 2
				
				' LM_Closing uses the same three-way rule on the third grid, and LM_Expiry uses it
				' on the fourth.
				If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
					If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
						LM_Closing = 3
					Else
						LM_Closing = 1
					End If
				Else
					If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
						LM_Closing = 2
					Else
						LM_Closing = 3
					End If
				End If
				
				If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
					If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
						LM_Expiry = 3
					Else
						LM_Expiry = 1
					End If
				Else
					If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
						LM_Expiry = 2
					Else
						LM_Expiry = 3
					End If
				End If
				
				
				' All three queries list parties with accounttype 2, ordered by name. Ctype 1
				' keeps those with a bstno, 2 keeps those without, and 3 keeps all. The right
				' outer join keeps each party even when its district has no match.
				If [Ctype] = 1 Then
					strsql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) And Party.bstno is not null Order By Party.Pname"
				End If
				If [Ctype] = 2 Then
					strsql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) And Party.bstno is null Order By Party.Pname"
				End If
				If [Ctype] = 3 Then
					strsql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (2) Order By Party.Pname"
				End If
				' frmHeading1, caption and ColFormat each hold 19 entries, one per selected
				' column, so a new query column needs an entry in all three. Here caption carries
				' the column widths.
				frmHeading1 = "P.CODE,PARTY NAME,HEAD QTR,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
				caption = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
				ColFormat = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
				
				ccfiltername = "Select Party Wise Report"
				' The picker is filled from strsql, and the later list slots are empty or Nothing,
				' so only MSHFlexGrid1 is read afterwards.
				Sk_LoadCusparty(strsql, 0, frmHeading1, caption, ColFormat, 1, SqlConnectionobj, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ccfiltername, "", "", False)
				
				
				If SK_FrmCusparty.cbCheckReject.Checked Then SqlConnectionobj.Close() : Exit Function
				
				
				If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
					SqlConnectionobj.Close()
					Exit Function
				End If
				
				Dim CheckAllParty As Integer
				
				' CheckAllParty becomes 5 once any row is ticked. Left at 0, it means nothing was
				' ticked and every listed party is taken.
				CheckAllParty = 0
				For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
						CheckAllParty = 5
						Exit For
					End If
				Next i
				
				' acname gathers column 3 of each taken row as a quoted, comma-separated list;
				' rows holding P01 and P02 give 'P01','P02'. It stays empty outside this branch.
				For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					
					If CheckAllParty = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
						If (acname = "") Then
							acname = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3) & "'"
						Else
							acname = acname & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3) & "'"
						End If
					End If
					
				Next
			End If
		Else
			
			
			' This shorter dialog shows two lists. Their ticks set LM_Closing from the first grid
			' and LM_Expiry from the second by the three-way rule, while Ctype, detsum and acname
			' keep their defaults.
			Party_Wise = "|SL|POSTED,UNPOSTED"
			SP_sale_net_type = "SELECT"
			ColWidth = "3500"
			SaleNet = "1"
			
			BillType = "ADJUSTED,UNADJUSTED"
			SP_Invoice_Type = "SELECT"
			ColWidth1 = "3500"
			TypeFlag = "1"
			
			
			
			ccfiltername = "Select Invoice Type Report"
			
			Sk_LoadCusparty(Party_Wise, 1, SP_sale_net_type, ColWidth, SaleNet, 1, SqlConnectionobj, 0, "", "", BillType, 1, SP_Invoice_Type, ColWidth1, TypeFlag, 1, SqlConnectionobj, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ccfiltername, "", "", False)
			
			
			If SK_FrmCusparty.cbCheckReject.Checked Then SqlConnectionobj.Close() : Exit Function
			
			
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				SqlConnectionobj.Close()
				Exit Function
			Else
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
					If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
						LM_Closing = 3
					Else
						LM_Closing = 1
					End If
				Else
					If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
						LM_Closing = 2
					Else
						LM_Closing = 3
					End If
				End If
				
				If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
					If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
						LM_Expiry = 3
					Else
						LM_Expiry = 1
					End If
				Else
					If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
						LM_Expiry = 2
					Else
						LM_Expiry = 3
					End If
				End If
			End If
			
			SK_FrmCusparty.Close()
			
		End If
		
		' DispStack is passed by value, so the caller sees the new count only through key "1" of
		' the returned collection.
		DispStack = DispStack + 1
		
		' Slot 0 holds the title tag, and slots 1 to 19 hold the same values in the same order as
		' the report call below. Changing one list without the other breaks that match.
		DispRecord(DispStack, 0) = "DEBIT NOTE REGISTER BILL WISE|PMS|" & CStr(5)
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		
		DispRecord(DispStack, 3) = fromdate
		DispRecord(DispStack, 4) = Todate
		DispRecord(DispStack, 5) = CStr(Cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		
		DispRecord(DispStack, 7) = CStr(revname)
		DispRecord(DispStack, 8) = CStr(statename1)
		DispRecord(DispStack, 9) = CStr(Rep)
		DispRecord(DispStack, 10) = CStr(ACype)
		DispRecord(DispStack, 11) = Classification
		DispRecord(DispStack, 12) = CStr(Stype)
		DispRecord(DispStack, 13) = CStr(Clstype)
		DispRecord(DispStack, 14) = CStr([Ctype])
		DispRecord(DispStack, 15) = CStr(detsum)
		DispRecord(DispStack, 16) = CStr(LM_Closing)
		DispRecord(DispStack, 17) = CStr(LM_Expiry)
		DispRecord(DispStack, 18) = acname
		DispRecord(DispStack, 19) = CStr(dt1)
		
		' The report is produced here from the gathered values. LoginOperator, RptMenuPath,
		' RptLegend and letterformat reach only this call and are not stored in the record.
		Call Sk_DebitNoteRegister_NOV2009(myform, constring, fromdate, Todate, Cdt1, cdt2, revname, statename1, Rep, ACype, Classification, Stype, Clstype, [Ctype], detsum, LM_Closing, LM_Expiry, acname, dt1, LoginOperator, RptMenuPath, RptLegend, letterformat)
		
		' retval11 is an instance-level collection, and it is what the caller receives: the stack
		' count under "1" and the filled array under "2".
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		SqlConnectionobj.Close()
		Sk_DebitNoteRegister_NOV2009_Main = retval11
		Exit Function
		
	End Function
End Class
