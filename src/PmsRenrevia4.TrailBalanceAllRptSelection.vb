' Picks a trial balance report file through two selection dialogs on the shared Sk_FrmCusparty
' form, and checks that a report file exists, copying it in from a development folder when needed.
' It also prepares the Trading and Profit & Loss report: it settles the date range, asks for
' opening and closing stock values, stores changed values in the parameter table, pushes a display
' record and calls ProfitLossAc. Each dialog is filled by Sk_LoadCusparty and then read back
' through the form's grids and check boxes, so that call must come before the reads. The dates
' live in cdt1 and cdt2, and the result is handed back through the retval11 collection. Most
' methods use On Error Resume Next, so a failed open or query does not stop the steps that follow.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System
Imports ADODB

Partial Public Class PmsRenrevia4

	''' <summary>
	''' Returns the chosen format from column 3 of the second dialog. If the first or second dialog
	''' is rejected, has only its header row, or has no ticked format, the function exits without
	''' assigning a result.
	''' </summary>
	Function TrailBalanceAllRptSelection() As String
		On Error Resume Next
		Dim cn As New ADODB.Connection
		cn.Open(Module1.ADOStrcnn)

		Dim rsrecs As New ADODB.Recordset

		Dim cnparty, querypara As String

		cnparty = "select recordname,headline10 from distributionparameter where remarksstyle=9007"
		querypara = "Select Group OR Drilldown Wise Rpt"

		' The code below reads Sk_FrmCusparty's grids and check boxes, so this call must come
		' first.
		Sk_LoadCusparty(cnparty, 0, "PRINT FORMAT, HEADLINE10", "2500,2000", "1,1", 1, cn, 0, "", "Only Transaction", "Show Drill Down", 1, "", "3000", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, querypara, "", "", False)

		Dim i_distributionstyle, Chk_Par_Only, Chk_CurrYr, Chk_DrillDown, K
		Dim i As Integer
		Dim Res
		Dim Str_temp0 As String
		If Sk_FrmCusparty.cbCheckReject.Checked = False Then
			If (Sk_FrmCusparty.MSHFlexGrid1.Rows = 1) Then Exit Function

			i_distributionstyle = 0
			Chk_Par_Only = 0
			Chk_CurrYr = 0
			' Joins column 3 of every row whose column 1 is 1. Ticking rows 1 and 3 with values A
			' and C gives "A,C". Chk_CurrYr records that at least one row was ticked.
			For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
				If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
					If Str_temp0 = "" Then
						Str_temp0 = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					Else
						Str_temp0 = Str_temp0 & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					End If
					Chk_CurrYr = 1
				End If
			Next i
			' When nothing was ticked, every row's column 3 is joined instead, so an empty
			' selection counts as selecting all rows.
			If Chk_CurrYr = 0 Then
				For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
					If Str_temp0 = "" Then
						Str_temp0 = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					Else
						Str_temp0 = Str_temp0 & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					End If
				Next i
			End If

			If Sk_FrmCusparty.Check1.Checked = 1 Then
				Res = 1
			Else
				Res = 0
			End If

			' The drill-down choice is read from the first data row of MSHFlexGrid2 and decides
			' whether the second dialog lists style 9006 or style 9007.
			If Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
				Chk_DrillDown = 1
			Else
				Chk_DrillDown = 0
			End If

			rsrecs = Nothing
			rsrecs = New ADODB.Recordset
			' Adds a default row for styles 9006 and 9007 only when the lookup finds none, so the
			' second dialog always has a format to offer and repeated runs add no duplicates.
			rsrecs.Open("select RemarksStyle from distributionparameter where RemarksStyle = 9006", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

			If rsrecs.EOF = False Then
			Else
				cn.Execute("insert into distributionparameter(recordname, RemarksStyle, headline10) values ('TrialPrint',9006,'TrialBalance.rpt')")
			End If
			rsrecs = Nothing
			rsrecs = New ADODB.Recordset
			rsrecs.Open("select RemarksStyle from distributionparameter where RemarksStyle = 9007", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			If rsrecs.EOF = False Then
			Else
				cn.Execute("insert into distributionparameter(recordname, RemarksStyle, headline10) values ('Trial_DrillDown',9007,'Trial_DrillDown.rpt')")
			End If

			If Chk_DrillDown = 0 Then
				cnparty = "select recordname,headline10 from distributionparameter where remarksstyle=9006"
			Else
				cnparty = "select recordname,headline10 from distributionparameter where remarksstyle=9007"
			End If
			querypara = "select Trail Print RPT"

			' The same form is loaded again, and its grid now holds the report formats.
			Sk_LoadCusparty(cnparty, 0, "PRINT FORMAT, HEADLINE10", "2500,2000", "1,1", 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, querypara, "", "", False)

			If Sk_FrmCusparty.cbCheckReject.Checked = False Then
				If (Sk_FrmCusparty.MSHFlexGrid1.Rows = 1) Then Exit Function

				Dim RptFormat
				RptFormat = ""
				' The loop keeps overwriting RptFormat, so if several rows are ticked, the lowest
				' one wins.
				For K = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
					If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 1) = 1 Then
						RptFormat = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 3)
					End If
				Next K

				If RptFormat = "" Then
					Exit Function
				End If
				' The form is closed only after a successful pick. The early exits above leave it
				' as it is.
				Sk_FrmCusparty.Close()

				TrailBalanceAllRptSelection = RptFormat
			End If
		End If

		Exit Function
	End Function

	''' <summary>
	''' Joins the queries with "::" separators: three queries normally, or four with temp1 when
	''' show_drill is nonzero. If the report file is missing, the user sees a message and the
	''' selection form is closed and disposed.
	''' </summary>
	Sub TrailBalanceAllWithGroupPrint(Optional ByVal RptName As String = "", Optional ByVal show_drill As Integer = 0)
		On Error Resume Next
		Dim cn As New ADODB.Connection
		Dim rsrecs As New ADODB.Recordset
		Dim pquery As String

		cn.Open(Module1.ADOStrcnn)
		If CheckRPTFile(RptName) = False Then
			MsgBox("File Name: " & RptName & " Does Not Exists ! " & vbNewLine & "You Can Download The Same File From Brilelio Server!", MsgBoxStyle.Critical, "Report File Not Found !")
			Sk_FrmCusparty.Close()
			Sk_FrmCusparty.Dispose()
			Exit Sub
		End If

		Dim p1, p2, p3, p4 As String

		p1 = "select * from company"
		p2 = "select * from groupaccount"
		p3 = "select * from temp3"
		If show_drill = 0 Then
			pquery = p1 & "::" & p2 & "::" & p3
		Else
			p4 = "select * from temp1"
			pquery = p1 & "::" & p2 & "::" & p3 & "::" & p4
		End If
	End Sub

	Public Function CheckRPTFile(ByVal rptFileName As String) As Boolean
		'Check if Report File Exists or Not!
		Dim RptFilePath As String
		Dim blnFileFound As Boolean = False
		' Looks in WArea\Report_Rpt first. If the file is not there, it copies it from
		' Report_Rpt_Dev, overwriting any existing file, and returns True only if the copy now
		' exists. Example: TrialBalance.rpt is present only in Report_Rpt_Dev, so it is copied and
		' the result is True. If neither folder holds it, the result is False.
		RptFilePath = WArea & "\Report_Rpt\" & rptFileName
		If System.IO.File.Exists(RptFilePath) = False Then
			RptFilePath = WArea & "\Report_Rpt_Dev\" & rptFileName
			If System.IO.File.Exists(RptFilePath) Then
				System.IO.File.Copy(WArea & "\Report_Rpt_Dev\" & rptFileName, WArea & "\Report_Rpt\" & rptFileName, True)
				RptFilePath = WArea & "\Report_Rpt\" & rptFileName
				If System.IO.File.Exists(RptFilePath) Then blnFileFound = True
			End If
		Else
			blnFileFound = True
		End If
		CheckRPTFile = blnFileFound
	End Function

	Function ProfitLossAc_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, _
	 ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		On Error Resume Next
		Dim Err1 As New clsPmsErrorLog

		Dim cn As New ADODB.Connection
		cn.Open(constring)

		' The grid and captions are cleared first, so a cancelled date dialog leaves a blank form.
		myform.MSHFlexGrid1.Rows = 0
		myform.MSHFlexGrid1.set_Cols(0)
		myform.Label3.Text = ""
		myform.Text = ""

		Dim Yeardiff As Double = 0
		Dim openpur As New ADODB.Recordset
		Dim openpurexp As New ADODB.Recordset
		Dim openavail As New ADODB.Recordset
		Dim openrec As New ADODB.Recordset
		Dim openlabexp As New ADODB.Recordset
		Dim openwagepayable As New ADODB.Recordset
		Dim OpenRg As New ADODB.Recordset
		Dim Openpay As New ADODB.Recordset
		Dim Openprovidentfund As New ADODB.Recordset
		Dim Openesic As New ADODB.Recordset
		Dim Clpur As New ADODB.Recordset
		Dim Clpurexp As New ADODB.Recordset
		Dim ClAvail As New ADODB.Recordset
		Dim ClRec As New ADODB.Recordset
		Dim Cllabexp As New ADODB.Recordset
		Dim ClosingStockValue, OpeningStockValue As Double
		Dim OpeningStockAvail

		Dim TtlWages As Double = 0
		Dim rsrecs10 As New ADODB.Recordset
		Dim rsrecs11 As New ADODB.Recordset
		Dim rsrecs12 As New ADODB.Recordset
		Dim rsrecs13 As New ADODB.Recordset
		Dim rsrecs14 As New ADODB.Recordset
		Dim rsrecs15 As New ADODB.Recordset
		Dim rsrecs16 As New ADODB.Recordset
		Dim rsrecs17 As New ADODB.Recordset
		Dim rsrecs18 As New ADODB.Recordset

		Dim val15 As Double

		Dim rsrecs1a As New ADODB.Recordset
		Dim rsrecs2a As New ADODB.Recordset
		Dim rsrecs0 As New ADODB.Recordset

		Dim Clwages As New ADODB.Recordset

		Dim rsrecs18a, Rsparam As New ADODB.Recordset

		Dim langcode(10) As String
		Dim LangStat As Long = 0
		Dim ReportDate1, ReportDate2, Sql As String
		Dim trantype As Long = 0
		cdt1 = cddt1
		cdt2 = cddt2
		Dim RsComp As ADODB.Recordset
		Dim yearfrom As Date


		'---------------------------------------------------------------------------------------------------------
		If UseReportDateUniv = False Then
			RsComp = New ADODB.Recordset

			Sql = "SELECT yearfrom, yearto,prefix From company"
			RsComp.Open(Sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			' A date still at its midnight default counts as unset. In that case both dates come
			' from the company year, and h_cdt1 keeps the year start.
			If (Not IsDate(cdt1)) Or (cdt1 = #12:00:00 AM#) Or (Not IsDate(cdt2)) Or (cdt2 = #12:00:00 AM#) Then
				cdt1 = RsComp.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = RsComp.Fields("yearto").Value
				cdt1.AddDays(1)
				h_cdt1 = RsComp.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			RsComp.Close()


			' A dialog return of 5 ends the function with no output. On the universal-date path
			' the dialog is shown only when a date is unset.
			If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
		Else
			If (Not IsDate(cdt1)) Or (cdt1 = #12:00:00 AM#) Or (Not IsDate(cdt2)) Or (cdt2 = #12:00:00 AM#) Then
				If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
			End If
		End If
		'---------------------------------------------------------------------------------------------------------

		ReportDate1 = Format(cdt1, "MM/dd/yyyy")
		' cddt1 and cddt2 are ByVal, so writing the settled dates back only changes the local
		' copies.
		ReportDate2 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2

		Sql = "select * from company"
		rsrecs18a = Nothing
		rsrecs18a = New ADODB.Recordset
		rsrecs18a.Open(Sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		yearfrom = rsrecs18a.Fields("yearfrom").Value
		If rsrecs18a.State = 1 Then rsrecs18a.Close()

		OpeningStockValue = 0
		Sql = "select * from parameter"
		Rsparam = New ADODB.Recordset
		Rsparam.Open(Sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)

		' The computed opening stock runs from yearfrom to the day before cdt1. A nonzero stored
		' opstockvalue replaces it, and the user may edit the value. Example: computed 1200,
		' stored 0, user types 1500, so the table is updated to 1500.
		OpeningStockValue = OpeningStockValue + MR_ReturnOpeningStockValueTotal_17122019(constring, yearfrom, CDate(cdt1).AddDays(-1), 1)
		If (Rsparam.Fields("opstockvalue").Value <> 0) Then OpeningStockValue = Rsparam.Fields("opstockvalue").Value
		OpeningStockValue = InputBox("Enter Opening Stock Value", "Profit & Loss A/c", Format(OpeningStockValue, "#########0.00"))
		Dim val2

		val2 = 0
		val2 = Rsparam.Fields("opstockvalue").Value
		If val2 <> OpeningStockValue Then
			Sql = "update parameter set opstockvalue=" & (OpeningStockValue)
			cn.Execute(Sql)
		End If
		OpeningStockAvail = OpeningStockValue
		ClosingStockValue = 0
		'addition
		val15 = 0
		' The default closing stock is opening plus the mode-2 total, minus the negated mode-3
		' total. Example: 1500 + 300 - (-200 × -1) = 1600. A nonzero stored clstockvalue takes
		' precedence over this default.
		val15 = MR_ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 2)
		OpeningStockAvail = OpeningStockAvail + val15
		'subtraction amount
		val15 = 0
		val15 = MR_ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 3)
		OpeningStockAvail = OpeningStockAvail - (val15 * -1)

		ClosingStockValue = OpeningStockAvail

		If Rsparam.Fields("clstockvalue").Value <> 0 Then ClosingStockValue = Rsparam.Fields("clstockvalue").Value

		ClosingStockValue = InputBox("Enter Closing Stock Value", "Profit & Loss A/c", Format(ClosingStockValue, "#########0.00"))

		val2 = 0
		val2 = Rsparam.Fields("clstockvalue").Value

		' The value is written back only when it differs from the stored one, so accepting the
		' default causes no update.
		If val2 <> ClosingStockValue Then
			Sql = "update parameter set clstockvalue=" & (ClosingStockValue)
			cn.Execute(Sql)
		End If
		If cn.State = 1 Then cn.Close()


		' Slot 0 holds the title, source tag and code 5. Slots 1 to 8 hold the form, connection
		' string, formatted and raw dates, and both stock values, presumably so the report can be
		' shown again later.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Trading & Profit-Loss A/c|PMS|" & 5
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = ReportDate1
		DispRecord(DispStack, 4) = ReportDate2
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = CStr(OpeningStockValue)
		DispRecord(DispStack, 8) = CStr(ClosingStockValue)

		ProfitLossAc(myform, constring, ReportDate1, ReportDate2, CDate(cdt1), CDate(cdt2), OpeningStockValue, ClosingStockValue, LoginOperator)

		' The new stack count and the record array are returned together under the keys "1" and
		' "2", because DispStack is passed ByVal and the increment would otherwise be lost.
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)

		ProfitLossAc_MAIN = retval11

	End Function
End Class
