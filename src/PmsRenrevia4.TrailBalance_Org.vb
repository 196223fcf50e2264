Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Public Class PmsRenrevia4
	'=================================================================
	Public Sub TrailBalance_Org(ByRef myform As Object, ByRef constring As Object, ByRef p_Dt1 As String, ByRef p_Dt2 As String, ByRef cdt1 As Date, ByRef cdt2 As Date, ByRef stype As Object, ByRef pn As Object, ByRef h_cdt1 As Object, ByRef Cl_Tp As Integer, ByRef shw_Prty As Object, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "")
		' A connection or report query that cannot open raises its error to the caller. Any other
		' failing statement (a missing company row, a NULL field) is skipped.
		On Error GoTo 0
		p_Dt1 = Replace(p_Dt1, "#", "")
		p_Dt2 = Replace(p_Dt2, "#", "")
		Dim ocn As New ADODB.Connection
		ocn.Open(constring)
		Dim um As Integer
		Dim Val1 As Double
		Dim RsPur, rsdeb, rsCred As ADODB.Recordset
		Dim RsMoneyfrom, rssaletot, rswholesaletot, rstouttot, RsPurchase, rstintot, rscredittot, rsdebittot As ADODB.Recordset
		Dim RsParty, RsDistrict, RsLedgerAcc, rsTrCr, rs9, rstout As ADODB.Recordset
		Dim IsGSTLive As Boolean = ("," & Replace(pn, " ", "") & ",").Contains(",1,") OrElse ("," & Replace(pn, " ", "") & ",").Contains(",2,")
		Dim roundtot, r_credit As Double
		Dim stitle, strUnion, stmp, strSql2 As String
		Dim cnt As Long
		Dim ProcessId As Integer
		Dim Pname As String
		Dim prevbal As Double
		Dim grp_code As Integer
		Dim dis As String
		Dim flag As Integer
		Dim DifAmtFrom, DifAmtTo As Double
		'****** get the ledger name
		Dim Legername As String
		Dim ht As Integer
		Dim t As Object
		Dim strSql As String
		Dim ucol As Integer
		Dim srow As Integer
		Dim ocnCompany As New ADODB.Connection
		ocnCompany.Open(constring)
		Dim TotClBal, OPTotal, dbTotal, crTotal As Double
		Dim Tempdate As Date
		Dim credittot, debittot, balance As Double
		Dim accbal As Double = 0
		Dim fDate, tDate, yrFrom As Date
		Dim pcode As Integer
		Dim AddRess, city As String
		Dim RsCompany As New ADODB.Recordset
		strSql = "SELECT yearfrom, yearto,prefix From company"
		RsCompany.Open(strSql, ocnCompany, ADODB.CursorTypeEnum.adOpenStatic)
		On Error Resume Next
		If Not IsDate(yrFrom) Or yrFrom = CDate("12:00:00 AM") Then
			yrFrom = RsCompany.Fields("yearfrom").Value
			yrFrom.AddDays(-1)
		End If
		Dim Rangearr(20) As String
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.text = "|| Accounts Group Ledger ||"
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.tostring, myform.Label3.Font.size, FontStyle.Bold)
		If cdt1 = h_cdt1 Then
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.Label3.text = "Group Trial Balance From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		Else
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.Label3.text = "Group Trial Balance From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		End If
		um = 1
		Rangearr(um) = "PCODE"
		um = um + 1
		Rangearr(um) = "ACCOUNTS INFO"
		um = um + 1
		Rangearr(um) = "HQtr"
		um = um + 1
		Rangearr(um) = "ADDRESS"
		um = um + 1
		Rangearr(um) = "CITY"
		um = um + 1
		Rangearr(um) = "OP BALANCE"
		um = um + 1
		Rangearr(um) = "DEBIT AMT"
		um = um + 1
		Rangearr(um) = "CREDIT AMT"
		um = um + 1
		Rangearr(um) = "CL BALANCE"
		um = um + 1
		Rangearr(um) = "DIFF (Dr)"
		um = um + 1
		Rangearr(um) = "DIFF (Cr) THEN"
		um = um + 1
		Rangearr(um) = "PHONE"
		If IsGSTLive Then
			um = um + 1
			Rangearr(um) = "GST NO"
		End If
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.rows = 3
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_cols(um)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.Fixedrows = 1
		For ucol = 0 To um - 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(0, ucol, Rangearr(ucol + 1))
		Next ucol
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(0, 1000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(1, 3000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(2, 2000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(3, 2000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(4, 2000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(5, 2000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(6, 1800)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(7, 1800)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(8, 2000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(9, 1700)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(10, 1700)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(11, 1500)
		If IsGSTLive Then
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColWidth(12, 2000)
		End If
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(1, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(2, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(3, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(4, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(5, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(6, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(7, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(8, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(9, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(10, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(11, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
		srow = 2
		On Error GoTo 0
		RsParty = Nothing
		RsParty = New ADODB.Recordset
		strSql = "select party.* from party order by pcode"
		RsParty.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		RsDistrict = Nothing
		RsDistrict = New ADODB.Recordset
		strSql = "select district.* from district order by districtno"
		RsDistrict.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		Dim grpList As String = GroupAccNoList(pn)
		strSql = "Select groupaccount.* from  groupaccount where groupaccount.groupaccno In (" & grpList & ")  order by groupname"
		RsLedgerAcc = Nothing
		RsLedgerAcc = New ADODB.Recordset
		RsLedgerAcc.Open("Select groupaccount.* from  groupaccount where groupaccount.groupaccno In (" & grpList & ")  order by groupname", ocn, ADODB.CursorTypeEnum.adOpenStatic)
		If RsLedgerAcc.RecordCount > 0 Then
			RsLedgerAcc.MoveFirst()
		Else
			MsgBox("No A/C To Show the Ledger")
		End If
		If shw_Prty = 0 Then
			strSql = "Select party.*,groupaccount.groupname from  party left join groupaccount On party.accounttype=groupaccount.groupaccno where party.status='Continue' order by pname,pcode"
			rsTrCr = Nothing
			rsTrCr = New ADODB.Recordset
			rsTrCr.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		Else
			strSql = "select party.*,groupaccount.groupname from  party left join groupaccount on party.accounttype=groupaccount.groupaccno order by pname,pcode"
			rsTrCr = Nothing
			rsTrCr = New ADODB.Recordset
			rsTrCr.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		End If
		strSql = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from  purchase where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		strSql2 = "Select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis)  As puractot from  transferin where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True "
		strSql = strSql & " union all  " & strSql2
		RsPur = Nothing
		RsPur = New ADODB.Recordset
		RsPur.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		rsCred = Nothing
		rsCred = New ADODB.Recordset
		strSql = "Select sum(credit.amount - credit.lessdiscount) As puractot from  credit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True"
		rsCred.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		If Cl_Tp = 2 Then
			strSql = "Select 0 As saleactot from  sale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		Else
			strSql = "Select sum(sale.total - sale.prodwisediscount) As saleactot from  sale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		End If
		strSql2 = "Select sum(wholesale.total - wholesale.prodwisediscount)  As saleactot from  wholesale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		If Cl_Tp > 1 Then
			stmp = "Select sum(transferout.total - transferout.prodwisediscount)  As saleactot from  transferout where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True "
		Else
			stmp = "Select 0 As saleactot from  transferout where invno='0' and postinginaccount = true "
		End If
		strUnion = strSql & " union all " & strSql2 & " union all " & stmp
		rstout = Nothing
		rstout = New ADODB.Recordset
		rstout.Open(strUnion, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		strSql = "Select sum(debit.amount-debit.lessdiscount) As saleactot from  debit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True"
		rsdeb = Nothing
		rsdeb = New ADODB.Recordset
		rsdeb.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		strSql = "Select PCODE,sum(moneydetail.cramount) As mtotfrom from  moneydetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND moneydetail.ACCTYPE='Cr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(voucherdetail.cramount) As mtotfrom from  voucherdetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND voucherdetail.ACCTYPE='Cr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(journaldetail.cramount) As mtotfrom from  journaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND journaldetail.ACCTYPE='Cr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(mjournaldetail.cramount) As mtotfrom from  mjournaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND mjournaldetail.ACCTYPE='Cr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(footerdetail.cramount) As mtotfrom from  footerdetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND footerdetail.ACCTYPE='Cr' GROUP BY PCODE "
		RsMoneyfrom = Nothing
		RsMoneyfrom = New ADODB.Recordset
		RsMoneyfrom.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		strSql = "Select PCODE,sum(moneydetail.dramount)  As mtotto from  moneydetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND moneydetail.ACCTYPE='Dr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(voucherdetail.dramount) As mtotto from  voucherdetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND voucherdetail.ACCTYPE='Dr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(journaldetail.dramount) As mtotto from  journaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND journaldetail.ACCTYPE='Dr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(mjournaldetail.dramount) As mtotto from  mjournaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND mjournaldetail.ACCTYPE='Dr' GROUP BY PCODE " & " union all " & "Select PCODE,sum(footerdetail.dramount) As mtotto from  footerdetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND footerdetail.ACCTYPE='Dr' GROUP BY PCODE "
		rs9 = Nothing
		rs9 = New ADODB.Recordset
		rs9.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		If Cl_Tp = 2 Then
			rssaletot = Nothing
			rssaletot = New ADODB.Recordset
			rssaletot.Open("Select pcode,0 As saletot from  sale where invno='0' group by pcode  ", ocn, ADODB.CursorTypeEnum.adOpenStatic)
		Else
			rssaletot = Nothing
			rssaletot = New ADODB.Recordset
			rssaletot.Open("select pcode,sum(sale.gross) as saletot from  sale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# group by pcode  ", ocn, ADODB.CursorTypeEnum.adOpenStatic)
		End If
		strSql = "select pcode,sum(wholesale.gross) as saletot from  wholesale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# group by pcode  "
		rswholesaletot = Nothing
		rswholesaletot = New ADODB.Recordset
		rswholesaletot.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		If Cl_Tp > 1 Then
			strSql = "select pcode,sum(transferout.gross) as saletot from  transferout where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginaccount = true group by pcode  "
			rstouttot = Nothing
			rstouttot = New ADODB.Recordset
			rstouttot.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		Else
			strSql = "select pcode,0 as saletot from  transferout where invno='0' and postinginaccount = true group by pcode "
			rstouttot = Nothing
			rstouttot = New ADODB.Recordset
			rstouttot.Open(strSql, ocn, ADODB.CursorTypeEnum.adOpenStatic)
		End If
		RsPurchase = Nothing
		RsPurchase = New ADODB.Recordset
		RsPurchase.Open("select pcode,sum(purchase.invamt) as purtot from  purchase where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# group by pcode ", ocn, ADODB.CursorTypeEnum.adOpenStatic)
		rstintot = Nothing
		rstintot = New ADODB.Recordset
		rstintot.Open("select pcode,sum(transferin.invamt) as purtot from  transferin where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginaccount = true group by pcode  ", ocn, ADODB.CursorTypeEnum.adOpenStatic)
		rscredittot = Nothing
		rscredittot = New ADODB.Recordset
		rscredittot.Open("select pcode,sum(credit.gross) as credittot from  credit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#  and postinginaccount = true group by pcode  ", ocn, ADODB.CursorTypeEnum.adOpenStatic)
		rsdebittot = Nothing
		rsdebittot = New ADODB.Recordset
		rsdebittot.Open("select pcode,sum(debit.gross) as credittot from  debit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginaccount = true group by pcode  ", ocn, ADODB.CursorTypeEnum.adOpenStatic)
		On Error Resume Next
		Do While Not RsLedgerAcc.EOF
			t = RsLedgerAcc.AbsolutePosition
			cnt = t
			stitle = "Group Trial From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			If Val(cnt) = 1 Then
				ProcessId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", stitle)
			ElseIf SK_ModGlobal.pmsProcessStatus(ProcessId, "") Then
				Exit Sub
			End If
			pn = RsLedgerAcc.Fields("groupaccno").Value
			rsTrCr.Filter = "accounttype=" & LTrim(RTrim(Str(pn)))
			ht = 0
			If rsTrCr.RecordCount > 0 Then
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.row = srow
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.col = 1
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.CellBackColor = Color.Yellow
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(srow, 1, RsLedgerAcc.Fields("groupname").Value)
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
				srow = srow + 1
				Legername = rsTrCr.Fields("groupname").Value
				rsTrCr.MoveFirst()
			End If
			myform.Show()
			If rsTrCr.RecordCount > 0 Then rsTrCr.MoveFirst()
			OPTotal = 0
			dbTotal = 0
			crTotal = 0
			accbal = 0
			TotClBal = 0
			DifAmtTo = 0
			DifAmtFrom = 0
			Do While Not rsTrCr.EOF
				credittot = 0
				debittot = 0
				balance = 0
				flag = 0
				'UPGRADE_WARNING: Couldn't resolve default property of object rsTrCr.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				pcode = rsTrCr.Fields("pcode").Value
				'UPGRADE_WARNING: Couldn't resolve default property of object pcode. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				'UPGRADE_WARNING: Couldn't resolve default property of object RsParty.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				RsParty.Filter = ("pcode =" & pcode)
				dis = " "
				If RsParty.RecordCount > 0 Then
					'UPGRADE_WARNING: Couldn't resolve default property of object RsParty.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					If IsDBNull(RsParty.Fields("partydistrict").Value) Then
						dis = " "
					Else
						'UPGRADE_WARNING: Couldn't resolve default property of object RsParty.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						'UPGRADE_WARNING: Couldn't resolve default property of object RsDistrict.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						RsDistrict.Filter = ("districtno =" & RsParty.Fields("partydistrict").Value) & ""
						If RsDistrict.RecordCount > 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object RsDistrict.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							dis = RsDistrict.Fields("districtname").Value
						Else
							dis = " "
						End If
					End If
					RsDistrict.Filter = ADODB.FilterGroupEnum.adFilterNone
					'UPGRADE_WARNING: Couldn't resolve default property of object RsParty.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					'UPGRADE_WARNING: Couldn't resolve default property of object grp_code. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					grp_code = RsParty.Fields("accounttype").Value
					If grp_code = 20 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object ReturnTaxBalance. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						balance = ReturnTaxBalance(pcode, yrFrom, cdt1.AddDays(-1), , , constring)
					ElseIf pcode = 8 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object ReturnRoundBalance. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						balance = ReturnRoundBalance(pcode, yrFrom, cdt1.AddDays(-1), , , constring)
					ElseIf pcode = 9 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object ReturnDiscountBalance. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						balance = ReturnDiscountBalance(pcode, yrFrom, cdt1.AddDays(-1), , , constring)
					ElseIf pcode = 10 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object ReturnFreightBalance. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						balance = ReturnFreightBalance(pcode, yrFrom, cdt1.AddDays(-1), , , constring)
					ElseIf pcode = 4 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object ReturnOpeningStockValueTotal. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						balance = ReturnOpeningStockValueTotal(yrFrom, cdt1.AddDays(-1), 1, constring)
					Else
						If Cl_Tp = 1 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object MR_ReturnBalance_Org(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = MR_ReturnBalance_Org(pcode, cdt1, 1, 0, constring)
						ElseIf Cl_Tp = 2 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object MR_ReturnBalance_Org(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = MR_ReturnBalance_Org(pcode, cdt1, 0, 1, constring)
						ElseIf Cl_Tp = 3 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object MR_ReturnBalance_Org(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = MR_ReturnBalance_Org(pcode, cdt1, 1, 1, constring)
						Else
							'UPGRADE_WARNING: Couldn't resolve default property of object MR_ReturnBalance_Org(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = MR_ReturnBalance_Org(pcode, cdt1, 0, 0, constring)
						End If
					End If
					accbal = accbal + balance
					prevbal = balance
					Pname = RsParty.Fields("pname").Value
				Else
					MsgBox("party Not Found")
				End If
				RsParty.Filter = ADODB.FilterGroupEnum.adFilterNone
				If pcode = 2 Then
					'stock
					If RsPur.State = 1 Then
						If RsPur.RecordCount > 0 Then
							RsPur.MoveFirst()
							Do While Not RsPur.EOF
								'UPGRADE_WARNING: Couldn't resolve default property of object RsPur.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								If Not IsDBNull(RsPur.Fields("puractot").Value) Then
									debittot = debittot + Val(RsPur.Fields("puractot").Value)
									'UPGRADE_WARNING: Couldn't resolve default property of object RsPur.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
									balance = balance + Val(RsPur.Fields("puractot").Value)
									'UPGRADE_WARNING: Couldn't resolve default property of object RsPur.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
									accbal = accbal + Val(RsPur.Fields("puractot").Value)
								End If
								RsPur.MoveNext()
							Loop
						End If
					End If
				ElseIf pcode = 7 Then
					If rsCred.State = 1 Then
						If rsCred.RecordCount > 0 Then
							rsCred.MoveFirst()
							'UPGRADE_WARNING: Couldn't resolve default property of object rsCred.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							If Not IsDBNull(rsCred.Fields("puractot").Value) Then
								debittot = debittot + Val(rsCred.Fields("puractot").Value)
								'UPGRADE_WARNING: Couldn't resolve default property of object rsCred.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								balance = balance + Val(rsCred.Fields("puractot").Value)
								'UPGRADE_WARNING: Couldn't resolve default property of object rsCred.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								accbal = accbal + Val(rsCred.Fields("puractot").Value)
							End If
						End If
					End If
				ElseIf pcode = 3 Then
					If rstout.State = 1 Then
						If rstout.RecordCount > 0 Then
							rstout.MoveFirst()
							Do While Not rstout.EOF
								'UPGRADE_WARNING: Couldn't resolve default property of object rstout.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								If Not IsDBNull(rstout.Fields("saleactot").Value) Then
									credittot = credittot + Val(rstout.Fields("saleactot").Value)
									'UPGRADE_WARNING: Couldn't resolve default property of object rstout.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
									balance = balance - Val(rstout.Fields("saleactot").Value)
									'UPGRADE_WARNING: Couldn't resolve default property of object rstout.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
									accbal = accbal - Val(rstout.Fields("saleactot").Value)
								End If
								rstout.MoveNext()
							Loop
						End If
					End If
				ElseIf pcode = 6 Then
					If rsdeb.State = 1 Then
						If rsdeb.RecordCount > 0 Then
							rsdeb.MoveFirst()
							'UPGRADE_WARNING: Couldn't resolve default property of object rsdeb.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							If Not IsDBNull(rsdeb.Fields("saleactot").Value) Then
								credittot = credittot + Val(rsdeb.Fields("saleactot").Value)
								'UPGRADE_WARNING: Couldn't resolve default property of object rsdeb.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								balance = balance - Val(rsdeb.Fields("saleactot").Value)
								'UPGRADE_WARNING: Couldn't resolve default property of object rsdeb.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								accbal = accbal - Val(rsdeb.Fields("saleactot").Value)
							End If
						End If
					End If
				ElseIf pcode = 4 Then
					r_credit = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnOpeningStockValueTotal(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnOpeningStockValueTotal(cdt1, cdt2, 2, "")
					debittot = debittot + r_credit
					balance = balance + r_credit
					accbal = accbal + r_credit
					r_credit = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnOpeningStockValueTotal(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnOpeningStockValueTotal(cdt1, cdt2, 3, "")
					credittot = credittot + r_credit * -1
					balance = balance - r_credit * -1
					accbal = accbal - r_credit * -1
				ElseIf pcode = 8 Then
					flag = 1
					fDate = cdt1
					tDate = cdt2
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnRound(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnRound(pcode, fDate, tDate, 1, , , constring)
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					roundtot = roundtot + CDbl(Format(r_credit, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					debittot = debittot + CDbl(Format(roundtot, "#########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					balance = balance + CDbl(Format(roundtot, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					accbal = accbal + CDbl(Format(roundtot, "##########0.00"))
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnRound(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnRound(pcode, fDate, tDate, 2, , , constring)
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					roundtot = roundtot + CDbl(Format(r_credit, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					credittot = credittot + CDbl(Format(roundtot * -1, "#########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					balance = balance - CDbl(Format(roundtot * -1, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					accbal = accbal - CDbl(Format(roundtot * -1, "#########0.00"))
				ElseIf pcode = 9 Then 'Discount Acc Total
					flag = 1
					fDate = cdt1
					tDate = cdt2
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnDiscount(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnDiscount(pcode, fDate, tDate, 1, , , constring)
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					roundtot = roundtot + CDbl(Format(r_credit, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					debittot = debittot + CDbl(Format(roundtot, "#########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					balance = balance + CDbl(Format(roundtot, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					accbal = accbal + CDbl(Format(roundtot, "##########0.00"))
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnDiscount(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnDiscount(pcode, fDate, tDate, 2, , , constring)
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					roundtot = roundtot + CDbl(Format(r_credit, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					credittot = credittot + CDbl(Format(roundtot * -1, "#########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					balance = balance - CDbl(Format(roundtot * -1, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					accbal = accbal - CDbl(Format(roundtot * -1, "#########0.00"))
				ElseIf pcode = 10 Then 'Freight Acc Total
					flag = 1
					fDate = cdt1
					tDate = cdt2
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnFreight(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnFreight(pcode, fDate, tDate, 1, , , constring)
					roundtot = roundtot + r_credit
					debittot = debittot + roundtot
					balance = balance + roundtot
					accbal = accbal + roundtot
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnFreight(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnFreight(pcode, fDate, tDate, 2, , , constring)
					roundtot = roundtot + r_credit
					credittot = credittot + roundtot * -1
					balance = balance - roundtot * -1
					accbal = accbal - roundtot * -1
				End If
				'UPGRADE_WARNING: Couldn't resolve default property of object grp_code. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				If grp_code = 20 Then 'Return Tax Balance
					flag = 1
					fDate = cdt1
					tDate = cdt2
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnTax(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnTax(pcode, fDate, tDate, 1, , , constring)
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					roundtot = roundtot + CDbl(Format(r_credit, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					debittot = debittot + CDbl(Format(roundtot, "#########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					balance = balance + CDbl(Format(roundtot, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					accbal = accbal + CDbl(Format(roundtot, "##########0.00"))
					roundtot = 0
					'UPGRADE_WARNING: Couldn't resolve default property of object ReturnTax(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					r_credit = ReturnTax(pcode, fDate, tDate, 2, , , constring)
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					roundtot = roundtot + CDbl(Format(r_credit, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					credittot = credittot + CDbl(Format(roundtot * -1, "#########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					balance = balance - CDbl(Format(roundtot * -1, "##########0.00"))
					'UPGRADE_WARNING: Couldn't resolve default property of object Format(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					accbal = accbal - CDbl(Format(roundtot * -1, "#########0.00"))
				End If
				If RsMoneyfrom.State = 1 Then
					If RsMoneyfrom.RecordCount > 0 Then
						RsMoneyfrom.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If rs9.State = 1 Then
					If rs9.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rs9.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						rs9.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If rssaletot.State = 1 Then
					If rssaletot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rssaletot.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						rssaletot.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If rswholesaletot.State = 1 Then
					If rswholesaletot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rswholesaletot.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						rswholesaletot.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If rstouttot.State = 1 Then
					If rstouttot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rstouttot.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						rstouttot.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If RsPurchase.State = 1 Then
					If RsPurchase.RecordCount > 0 Then
						RsPurchase.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If rstintot.State = 1 Then
					If rstintot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rstintot.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						rstintot.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If rscredittot.State = 1 Then
					If rscredittot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rscredittot.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						rscredittot.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If rsdebittot.State = 1 Then
					If rsdebittot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rsdebittot.Filter. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						rsdebittot.Filter = "pcode=" & LTrim(Str(pcode))
					End If
				End If
				If flag = 0 Then
					If rs9.State = 1 Then
						If rs9.RecordCount > 0 Then
							Do While Not rs9.EOF
								'UPGRADE_WARNING: Couldn't resolve default property of object rs9.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								If Not IsDBNull(rs9.Fields("mtotto").Value) Then
									debittot = debittot + Val(rs9.Fields("mtotto").Value)
									'UPGRADE_WARNING: Couldn't resolve default property of object rs9.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
									balance = balance + Val(rs9.Fields("mtotto").Value)
									'UPGRADE_WARNING: Couldn't resolve default property of object rs9.Fields().Value. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
									accbal = accbal + Val(rs9.Fields("mtotto").Value)
								End If
								rs9.MoveNext()
							Loop
						End If
					End If
					If RsMoneyfrom.State = 1 Then
						If RsMoneyfrom.RecordCount > 0 Then
							Do While Not RsMoneyfrom.EOF
								If Not IsDBNull(RsMoneyfrom.Fields("mtotfrom").Value) Then
									credittot = credittot + Val(RsMoneyfrom.Fields("mtotfrom").Value)
									balance = balance - Val(RsMoneyfrom.Fields("mtotfrom").Value)
									accbal = accbal - Val(RsMoneyfrom.Fields("mtotfrom").Value)
								End If
								RsMoneyfrom.MoveNext()
							Loop
						End If
					End If
				End If
				rs9.Filter = ADODB.FilterGroupEnum.adFilterNone
				RsMoneyfrom.Filter = ADODB.FilterGroupEnum.adFilterNone
				If rssaletot.State = 1 Then
					If rssaletot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rssaletot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						If Not IsDBNull(rssaletot.Fields("saletot").Value) Then
							debittot = debittot + Val(rssaletot.Fields("saletot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rssaletot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = balance + Val(rssaletot.Fields("saletot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rssaletot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							accbal = accbal + Val(rssaletot.Fields("saletot").Value)
						End If
					End If
				End If
				rssaletot.Filter = ADODB.FilterGroupEnum.adFilterNone
				If rswholesaletot.State = 1 Then
					If rswholesaletot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rswholesaletot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						If Not IsDBNull(rswholesaletot.Fields("saletot").Value) Then
							debittot = debittot + Val(rswholesaletot.Fields("saletot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rswholesaletot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = balance + Val(rswholesaletot.Fields("saletot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rswholesaletot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							accbal = accbal + Val(rswholesaletot.Fields("saletot").Value)
						End If
					End If
				End If
				rswholesaletot.Filter = ADODB.FilterGroupEnum.adFilterNone
				If rstouttot.State = 1 Then
					If rstouttot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rstouttot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						If Not IsDBNull(rstouttot.Fields("saletot").Value) Then
							debittot = debittot + Val(rstouttot.Fields("saletot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rstouttot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = balance + Val(rstouttot.Fields("saletot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rstouttot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							accbal = accbal + Val(rstouttot.Fields("saletot").Value)
						End If
					End If
				End If
				rstouttot.Filter = ADODB.FilterGroupEnum.adFilterNone
				If RsPurchase.State = 1 Then
					If RsPurchase.RecordCount > 0 Then
						If Not IsDBNull(RsPurchase.Fields("purtot").Value) Then
							credittot = credittot + Val(RsPurchase.Fields("purtot").Value)
							balance = balance - Val(RsPurchase.Fields("purtot").Value)
							accbal = accbal - Val(RsPurchase.Fields("purtot").Value)
						End If
					End If
				End If
				RsPurchase.Filter = ADODB.FilterGroupEnum.adFilterNone
				If rstintot.State = 1 Then
					If rstintot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rstintot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						If Not IsDBNull(rstintot.Fields("purtot").Value) Then
							credittot = credittot + Val(rstintot.Fields("purtot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rstintot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = balance - Val(rstintot.Fields("purtot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rstintot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							accbal = accbal - Val(rstintot.Fields("purtot").Value)
						End If
					End If
				End If
				rstintot.Filter = ADODB.FilterGroupEnum.adFilterNone
				If rscredittot.State = 1 Then
					If rscredittot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rscredittot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						If Not IsDBNull(rscredittot.Fields("credittot").Value) Then
							credittot = credittot + Val(rscredittot.Fields("credittot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rscredittot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = balance - Val(rscredittot.Fields("credittot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rscredittot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							accbal = accbal - Val(rscredittot.Fields("credittot").Value)
						End If
					End If
				End If
				rscredittot.Filter = ADODB.FilterGroupEnum.adFilterNone
				If rsdebittot.State = 1 Then
					If rsdebittot.RecordCount > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object rsdebittot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						If Not IsDBNull(rsdebittot.Fields("credittot").Value) Then
							debittot = debittot + Val(rsdebittot.Fields("credittot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rsdebittot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							balance = balance + Val(rsdebittot.Fields("credittot").Value)
							'UPGRADE_WARNING: Couldn't resolve default property of object rsdebittot.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							accbal = accbal + Val(rsdebittot.Fields("credittot").Value)
						End If
					End If
				End If
				rsdebittot.Filter = ADODB.FilterGroupEnum.adFilterNone
				If stype = 0 Then
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 0, LTrim(RTrim(Str(rsTrCr.Fields("pcode").Value))))
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 1, LTrim(RTrim(rsTrCr.Fields("pname").Value)))
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 2, dis)
					AddRess = ""
					city = ""
					If IsDBNull(rsTrCr.Fields("address1").Value) Then
						AddRess = ""
					Else
						AddRess = LTrim(RTrim(rsTrCr.Fields("address1").Value))
					End If
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 3, AddRess)
					city = IIf(IsDBNull(rsTrCr.Fields("city").Value), "", rsTrCr.Fields("city").Value)
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 4, IIf(Len(city) = 0, "", city))
					If prevbal > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(prevbal), "########0.00") & " Dr.")
					Else
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(prevbal * -1), "########0.00") & " Cr.")
					End If
					OPTotal = OPTotal + prevbal
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(debittot, "########0.00"))
					dbTotal = dbTotal + debittot
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 7, Format(credittot, "########0.00"))
					crTotal = crTotal + credittot
					If balance > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(balance, "########0.00") & " Dr.")
					Else
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(balance * -1, "########0.00") & " Cr.")
					End If
					TotClBal = TotClBal + balance
					Val1 = 0
					Val1 = debittot - credittot
					If Val1 > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 9, Format(Val1, "########0.00"))
						DifAmtTo = DifAmtTo + Val1
					ElseIf Val1 < 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 10, Format(Val1 * -1, "########0.00"))
						DifAmtFrom = DifAmtFrom + (Val1 * -1)
					End If
					'UPGRADE_WARNING: Couldn't resolve default property of object rsTrCr.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 11, IIf(IsDBNull(rsTrCr.Fields("phone1").Value.ToString) Or rsTrCr.Fields("phone1").Value.ToString = "", "", rsTrCr.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsTrCr.Fields("phone2").Value.ToString) Or rsTrCr.Fields("phone2").Value.ToString = "", "", rsTrCr.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsTrCr.Fields("phone3").Value.ToString) Or rsTrCr.Fields("phone3").Value.ToString = "", "", rsTrCr.Fields("phone3").Value.ToString))
					If IsGSTLive AndAlso (Val(pn) = 1 OrElse Val(pn) = 2) Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 12, IIf(IsDBNull(rsTrCr.Fields("bstno").Value), "", rsTrCr.Fields("bstno").Value.ToString.Trim))
					End If
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
					srow = srow + 1
					'********************************************
				ElseIf stype = 1 Then
					If balance > 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 0, LTrim(RTrim(Str(rsTrCr.Fields("pcode").Value))))
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 1, LTrim(RTrim(rsTrCr.Fields("pname").Value)))
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 2, dis)
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 3, IIf(IsDBNull(rsTrCr.Fields("address1").Value), "", LTrim(RTrim(rsTrCr.Fields("address1").Value))))
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 4, IIf(IsDBNull(rsTrCr.Fields("city").Value), "", LTrim(RTrim(rsTrCr.Fields("city").Value))))
						If prevbal > 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(prevbal), "########0.00") & " Dr.")
						Else
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(prevbal * -1), "########0.00") & " Cr.")
						End If
						OPTotal = OPTotal + prevbal
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(debittot, "########0.00"))
						dbTotal = dbTotal + debittot
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 7, Format(credittot, "########0.00"))
						crTotal = crTotal + credittot
						If balance > 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(balance, "########0.00") & " Dr.")
						Else
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(balance * -1, "########0.00") & " Cr.")
						End If
						TotClBal = TotClBal + balance
						Val1 = 0
						Val1 = debittot - credittot
						If Val1 > 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 9, Format(Val1, "########0.00"))
							DifAmtTo = DifAmtTo + Val1
						ElseIf Val1 < 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 10, Format(Val1 * -1, "########0.00"))
							DifAmtFrom = DifAmtFrom + (Val1 * -1)
						End If
						'UPGRADE_WARNING: Couldn't resolve default property of object rsTrCr.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 11, IIf(IsDBNull(rsTrCr.Fields("phone1").Value.ToString) Or rsTrCr.Fields("phone1").Value.ToString = "", "", rsTrCr.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsTrCr.Fields("phone2").Value.ToString) Or rsTrCr.Fields("phone2").Value.ToString = "", "", rsTrCr.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsTrCr.Fields("phone3").Value.ToString) Or rsTrCr.Fields("phone3").Value.ToString = "", "", rsTrCr.Fields("phone3").Value.ToString))
						If IsGSTLive AndAlso (Val(pn) = 1 OrElse Val(pn) = 2) Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 12, IIf(IsDBNull(rsTrCr.Fields("bstno").Value), "", rsTrCr.Fields("bstno").Value.ToString.Trim))
						End If
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
						srow = srow + 1
					End If
				ElseIf stype = 2 Then
					If balance < 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 0, LTrim(RTrim(Str(rsTrCr.Fields("pcode").Value))))
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 1, LTrim(RTrim(rsTrCr.Fields("pname").Value)))
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 2, dis)
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 3, LTrim(RTrim(rsTrCr.Fields("address1").Value)))
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 4, LTrim(RTrim(rsTrCr.Fields("city").Value)))
						If prevbal > 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(prevbal), "########0.00") & " Dr.")
						Else
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(prevbal * -1), "########0.00") & " Cr.")
						End If
						OPTotal = OPTotal + prevbal
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(debittot, "########0.00"))
						dbTotal = dbTotal + debittot
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 7, Format(credittot, "########0.00"))
						crTotal = crTotal + credittot
						If balance > 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(balance, "########0.00") & " Dr.")
						Else
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(balance * -1, "########0.00") & " Cr.")
						End If
						TotClBal = TotClBal + balance
						Val1 = 0
						Val1 = debittot - credittot
						If Val1 > 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 9, Format(Val1, "########0.00"))
							DifAmtTo = DifAmtTo + Val1
						ElseIf Val1 < 0 Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 10, Format(Val1 * -1, "########0.00"))
							DifAmtFrom = DifAmtFrom + (Val1 * -1)
						End If
						'UPGRADE_WARNING: Couldn't resolve default property of object rsTrCr.Fields(). Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(srow, 11, IIf(IsDBNull(rsTrCr.Fields("phone1").Value.ToString) Or rsTrCr.Fields("phone1").Value.ToString = "", "", rsTrCr.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsTrCr.Fields("phone2").Value.ToString) Or rsTrCr.Fields("phone2").Value.ToString = "", "", rsTrCr.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsTrCr.Fields("phone3").Value.ToString) Or rsTrCr.Fields("phone3").Value.ToString = "", "", rsTrCr.Fields("phone3").Value.ToString))
						If IsGSTLive AndAlso (Val(pn) = 1 OrElse Val(pn) = 2) Then
							'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							myform.MSHFlexGrid1.set_TextMatrix(srow, 12, IIf(IsDBNull(rsTrCr.Fields("bstno").Value), "", rsTrCr.Fields("bstno").Value.ToString.Trim))
						End If
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
						srow = srow + 1
					End If
				End If
				Tempdate = cdt1
				um = 0
				rsTrCr.MoveNext()
			Loop

			If rsTrCr.RecordCount > 0 Then
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
				srow = srow + 1
				srow = myform.MSHFlexGrid1.rows - 1
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.row = srow - 1
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.col = 0
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.CellBackColor = Color.Blue
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.row = srow
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.col = 1
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.CellBackColor = Color.Yellow
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(srow, 1, "As on " & Format(cdt2, "dd/MM/yy"))
				If OPTotal > 0 Then
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(OPTotal), "########0.00") & " Dr.")
				Else
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 5, Format(Val(OPTotal * -1), "########0.00") & " Cr.")
				End If
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(Val(dbTotal), "########0.00"))
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(srow, 7, Format(Val(crTotal), "########0.00"))
				If TotClBal > 0 Then
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(TotClBal, "########0.00") & " Dr.")
				Else
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(srow, 8, Format(TotClBal * -1, "########0.00") & " Cr.")
				End If
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(srow, 9, Format(DifAmtTo, "########0.00"))
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(srow, 10, Format(DifAmtFrom, "########0.00"))
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
				srow = srow + 1
			End If
			TotClBal = 0
			rsTrCr.Filter = ADODB.FilterGroupEnum.adFilterNone
			RsLedgerAcc.MoveNext()
		Loop
		'********Release Record Set*************
		If Not IsNothing(RsParty) Then
			If RsParty.State = 1 Then RsParty.Close()
			RsParty = Nothing
		End If
		If Not IsNothing(RsDistrict) Then
			If RsDistrict.State = 1 Then RsDistrict.Close()
			RsDistrict = Nothing
		End If
		If Not IsNothing(rscredittot) Then
			If rscredittot.State = 1 Then rscredittot.Close()
			rscredittot = Nothing
		End If
		If Not IsNothing(RsPurchase) Then
			If RsPurchase.State = 1 Then RsPurchase.Close()
			RsPurchase = Nothing
		End If
		If Not IsNothing(RsMoneyfrom) Then
			If RsMoneyfrom.State = 1 Then RsMoneyfrom.Close()
			RsMoneyfrom = Nothing
		End If
		If Not IsNothing(RsLedgerAcc) Then
			If RsLedgerAcc.State = 1 Then RsLedgerAcc.Close()
			RsLedgerAcc = Nothing
		End If
		If Not IsNothing(RsPur) Then
			If RsPur.State = 1 Then RsPur.Close()
			RsPur = Nothing
		End If
		If Not IsNothing(rsCred) Then
			If rsCred.State = 1 Then rsCred.Close()
			rsCred = Nothing
		End If
		If Not IsNothing(rsdebittot) Then
			If rsdebittot.State = 1 Then rsdebittot.Close()
			rsdebittot = Nothing
		End If
		If Not IsNothing(rstintot) Then
			If rstintot.State = 1 Then rstintot.Close()
			rstintot = Nothing
		End If
		If Not IsNothing(rstouttot) Then
			If rstouttot.State = 1 Then rstouttot.Close()
			rstouttot = Nothing
		End If
		If Not IsNothing(rswholesaletot) Then
			If rswholesaletot.State = 1 Then rswholesaletot.Close()
			rswholesaletot = Nothing
		End If
		If Not IsNothing(rssaletot) Then
			If rssaletot.State = 1 Then rssaletot.Close()
			rssaletot = Nothing
		End If
		If Not IsNothing(rs9) Then
			If rs9.State = 1 Then rs9.Close()
			rs9 = Nothing
		End If
		If Not IsNothing(rsdeb) Then
			If rsdeb.State = 1 Then rsdeb.Close()
			rsdeb = Nothing
		End If
		If Not IsNothing(rstout) Then
			If rstout.State = 1 Then rstout.Close()
			rstout = Nothing
		End If
		If Not IsNothing(rsTrCr) Then
			If rsTrCr.State = 1 Then rsTrCr.Close()
			rsTrCr = Nothing
		End If
		Call pmsCloseProcess(ProcessId)
		'******User Logs *************
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		Call WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")
		If Not IsNothing(RsLedgerAcc) Then
			If RsLedgerAcc.State = 1 Then RsLedgerAcc.Close()
			RsLedgerAcc.Close()
		End If
		RsLedgerAcc = Nothing
		If ocn.State = 1 Then ocn.Close()
		ocn = Nothing
		rsdeb = Nothing
		rsdebittot = Nothing
		rstintot = Nothing
		rstouttot = Nothing
		rswholesaletot = Nothing
		rssaletot = Nothing
		rs9 = Nothing
		rstout = Nothing
		rsCred = Nothing
		RsPur = Nothing
		RsLedgerAcc = Nothing
		RsMoneyfrom = Nothing
		RsPurchase = Nothing
		rscredittot = Nothing
		RsDistrict = Nothing
		RsParty = Nothing
		GC.Collect()
	End Sub

	Private Function GroupAccNoList(ByVal groups As Object) As String
		Dim parts As New System.Collections.Generic.List(Of String)
		Dim n As Long
		For Each item As String In CStr(groups).Split(","c)
			If Long.TryParse(item.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, n) Then
				parts.Add(n.ToString(System.Globalization.CultureInfo.InvariantCulture))
			End If
		Next
		Return String.Join(",", parts.ToArray())
	End Function
End Class
