' Gathers a date range, a supplier list and an option choice for a supplier-wise commodity
' register, then calls RG_SupplierWiseCommodityRegister with them. Dates come from the caller, or
' from the company year when the caller's are unset, and may then be changed in a date dialog.
' Suppliers and the two options are read from the Sk_FrmCusparty picker grids. The chosen values
' are saved in DispRecord at row DispStack+1, and both are returned through retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
	
	Function RG_SupplierWiseCommodityRegister_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		Dim errLog As New clsPmsErrorLog
		Dim cn As New Connection
		cn.Open(constring)
		' From here on errors are skipped silently, so a failed query or grid read leaves values
		' unset instead of stopping; the cn.Open above can still raise.
		On Error Resume Next
		Dim rs1 As Recordset
		Dim strsql, gc1 As String
		Dim from_date, to_date As String
		Dim CommodityNameList, C_Supplier, C_Code As String
		Dim j As Object
		Dim j1, i1, i11, ColWidth, ColAlignment As Short
		Dim alignstr As String
		Dim CreditDayOption As Short
		Dim CreditDayOptionText As String
		' Clears the grid and labels so nothing from an earlier report stays on screen while the
		' dialogs run.
		Form11.MSHFlexGrid1.Rows() = 0
		Form11.MSHFlexGrid1.Cols() = 0
		Form11.Label3.Text = ""
		Form11.Text = ""
		cdt1 = cddt1
		cdt2 = cddt2
		If UseReportDateUniv = False Then
			rs1 = New Recordset
			strsql = "SELECT yearfrom, yearto,prefix From company"
			rs1.Open(strsql, cn, CursorTypeEnum.adOpenStatic)
			' A value equal to midnight of the default Date counts as unset, so both ends fall
			' back to the company's yearfrom and yearto.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = rs1.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs1.Fields("yearto").Value
				cdt1.AddDays(+1)
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs1.Close()
			If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
		Else
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
			End If
		End If
		' The escaped slashes print a literal '/' in any locale, so day 5 of month 3 becomes
		' 03/05/yyyy.
		from_date = Format(cdt1, "MM\/dd\/yyyy")
		to_date = Format(cdt2, "MM\/dd\/yyyy")
		' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
		cddt1 = cdt1
		cddt2 = cdt2
		strsql = "select pname,pcode from party where accounttype=2 order by pname"
		C_Supplier = "SELECT SUPPLIER,CODE"
		C_Code = "4000,1000"
		alignstr = "1,1"
		gc1 = "Select Invoice Type Supplier Wise Report "
		' The picker lists suppliers (accounttype 2, ordered by name) plus the option list built
		' from "PURCHASE,TRANSFERIN".
		Sk_LoadCusparty(strsql, 0, C_Supplier, C_Code, alignstr, 1, cn, 0, "", "", "|SL|PURCHASE,TRANSFERIN", 1, "", "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, gc1, "", "", False)
		If Sk_FrmCusparty.cbCheckReject.Checked Then
			Sk_FrmCusparty.Close()
			cn.Close()
			Exit Function
		End If
		Dim iii As Integer
		iii = 0
		' Rows with 1 in column 1 add their column 3 value, so checked rows A and B give "A,B".
		For j = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
			If (Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1)) = 1 Then
				If CommodityNameList = "" Then
					CommodityNameList = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
				Else
					CommodityNameList = CommodityNameList & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
				End If
				iii = iii + 1
			End If
		Next
		' With no row checked, every row is used.
		If iii = 0 Then
			For j = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
				If CommodityNameList = "" Then
					CommodityNameList = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
				Else
					CommodityNameList = CommodityNameList & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
				End If
			Next
		End If
		Dim SelectionID As Integer
		SelectionID = 0
		' And binds tighter than Or: both options or neither gives 3, only the first gives 1, only
		' the second gives 2.
		If (Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 And (Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1)) = 1 Or (Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 0 And (Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1)) = 0 Then
			SelectionID = 3
		Else
			If Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
				SelectionID = 1
			Else
				If Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
					SelectionID = 2
				End If
			End If
		End If
		Sk_FrmCusparty.Close()
		' DispStack is ByVal, so the new depth reaches the caller only through retval11, while
		' writes to DispRecord elements land in the caller's array.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "ACCOUNTBOOKS REGISTER COMMODITY REGISTER[SUPPLIER]|PMS|" & CStr(5)
		DispRecord(DispStack, 1) = Form11
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = from_date
		DispRecord(DispStack, 4) = to_date
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = CommodityNameList
		DispRecord(DispStack, 8) = CStr(SelectionID)
		RG_SupplierWiseCommodityRegister(Form11, constring, from_date, to_date, cdt1, cdt2, CommodityNameList, SelectionID, LoginOperator)
		' Key "1" holds the stack depth and key "2" the record array.
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		cn.Close()
		Return retval11
	End Function
End Class
