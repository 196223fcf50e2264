' Builds a month-by-month GST input and output report into the grid on a late-bound form, then
' derives each month's carried-forward balance and payable tax. One pair of grid columns (amount,
' tax) is created per month, and arr1 keeps the matching "m/yyyy" key, so column pair ifx always
' lines up with arr1(ifx). Purchase accounts are listed first, after RG_PrepareInputTax runs, with
' per-month figures read from temp4 rows marked 'P'. Sale accounts follow the same pattern after
' RG_PrepareOutputTax, using rows marked 'S'. The row cursor e, the column cursor mval, the month
' count g and the arrays totaliamt and totaltax are shared by both sections, so their resets and
' increments must keep their order.
Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4
	
	
	''' <summary>
	''' myform must expose MSHFlexGrid1, Label3, Text and Show. p_Dt1 and p_Dt2 are pasted as-is
	''' into #...# date literals, so they must already be in a form the database reads. cdt1 and
	''' cdt2 only drive the month columns and the caption. LoginOperator is passed through to
	''' WriteUserlog.
	''' </summary>
	Public Sub RG_GstInputOutputSub(ByRef myform As Object, ByRef constring As Object, ByRef p_Dt1 As String, ByRef p_Dt2 As String, ByRef cdt1 As Date, ByRef cdt2 As Date, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "")
		
		' A connection, the input tax step or the purchase account query that cannot open raises to
		' the caller. After that a failing statement (a NULL field) is skipped and execution goes on
		' at the next line.
		On Error GoTo 0
		Dim cn As ADODB.Connection
		
		' These are late-bound Object variables. e is first the header column index and is then
		' reused as the grid row cursor.
		Dim e, g, o, s, ival, fval, sval, dt4, dt5, txt, utxt, mval, e1 As Object
		cn = New ADODB.Connection
		cn.Open(constring)
		Dim numm As Integer
		' arr holds header captions. arr1 has room for 201 month keys and is not resized.
		Dim arr(200) As String
		Dim arr1(200) As String
		e = 0
		arr(e) = "A/C NAME"
		e = e + 1
		arr(e) = "TAX%"
		e = e + 1
		' This is the first day of the month after cdt1's day. Example: cdt1 31/03/2024 gives
		' 01/4/2024. The year is taken from that same next day.
		Dim cdt1New As Date = "01/" & Month(cdt1.AddDays(1)) & "/" & Year(cdt1.AddDays(1))
		' The "01/m/yyyy" string is converted by the current culture, so a day-first culture is
		' needed for it to mean the first of the month.
		Dim cdt2New As Date = "01/" & Month(cdt2) & "/" & Year(cdt2)
		g = 0
		' numm is the month span times two plus five, enough header slots for the two name columns
		' and one pair per month. Example: 01/04/2024 to 01/06/2024 is 2 months, giving 9 slots
		' for indexes 0 to 7.
		numm = DateDiff("M", cdt1New, cdt2New, vbSunday, vbFirstJan1) * 2 + 5
		ReDim Preserve arr(numm)
		' Each month from cdt1New to cdt2New inclusive adds two captions and one key. For April to
		' June 2024, g ends at 3 and e at 8, with keys "4/2024", "5/2024" and "6/2024". If cdt1New
		' is after cdt2New, g stays 0 and no month columns exist.
		While cdt1New <= cdt2New
			arr(e) = "ON AMT-" & UCase(Format(cdt1New, "MMM yy"))
			e = e + 1
			arr(e) = "TAX-" & UCase(Format(cdt1New, "MMM yy"))
			e = e + 1
			arr1(g) = Month(cdt1New) & "/" & Year(cdt1New)
			g = g + 1
			cdt1New = DateAdd("M", 1, cdt1New)
		End While
		' Holds the carried-forward tax for each month, filled by the loop that writes row 2 and
		' read again for the OPENING INPUT TAX and NET rows.
		Dim totalosgstamt(g) As Double
		' e now equals 2 + 2*g, the total column count.
		myform.MSHFlexGrid1.set_Cols(e)
		' Row 0 is the fixed header. Later, Rows is raised before or with each advance of e, so
		' the row being written already exists.
		myform.MSHFlexGrid1.Rows = 3
		For o = 0 To e - 1
			myform.MSHFlexGrid1.set_TextMatrix(0, o, arr(o))
			myform.MSHFlexGrid1.set_ColWidth(o, 1700)
		Next o
		myform.MSHFlexGrid1.set_ColWidth(0, 3400)
		myform.MSHFlexGrid1.set_ColWidth(1, 700)
		myform.Text = "MONTHLY GST INPUT AND OUTPUT"
		myform.Label3.Text = "MONTHLY GST INPUT AND OUTPUT FROM " & UCase(Format(cdt1, "MMMM yyyy")) & " TO " & UCase(Format(cdt2, "MMMM yyyy"))
		myform.MSHFlexGrid1.FixedRows = 1
		
		
		Dim rs1 As ADODB.Recordset
		Dim rs2 As ADODB.Recordset
		Dim rs3 As ADODB.Recordset
		' The form is shown before filling, so the grid is visible while rows are added.
		myform.Show()
		' Row 2 is labelled here, and its tax cells are filled much later through e1 = 2, once the
		' carried-forward balances are computed.
		e = 2
		s = 0
		myform.MSHFlexGrid1.Col = s
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.set_TextMatrix(e, s, "INPUT TAX CARRIED FORWARD")
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
		e = e + 2
		s = 0
		myform.MSHFlexGrid1.Col = s
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(e, s, "INPUT TAX")
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
		e = e + 2
		s = 0
		Call JK_ShowProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", myform, 0, 0, "")
		' ival is the first day of cdt1's month in month/day/year order, the order that #...#
		' literals use. Account lists therefore start at that day, not at p_Dt1.
		ival = cdt1.Month & "/01/" & cdt1.Year
		' The nested iif ranks GSTTYPE 0, 2, 1, 3, 4 as 1 to 5, and rows are ordered by that rank,
		' then percent, then name. StructureName is not in the ORDER BY, so a structure that
		' reappears after another one starts a second group with its own heading and subtotal. A
		' GSTTYPE outside 0 to 4 gives a null rank.
		txt = "SELECT DISTINCT taxplan.account, party.pname,taxplan.percent,taxplanstructure.StructureName,GSTTYPE,iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))) as tt FROM (((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN taxplan ON purchasedetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo " & " WHERE sdate between #" & ival & "# and #" & p_Dt2 & "# ORDER BY iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))),percent, pname"
		
		rs1 = New ADODB.Recordset
		' Must run before rs1 opens and before any temp4 query with string2='P', since those rows
		' are read afterwards.
		Call RG_PrepareInputTax(constring, p_Dt1, p_Dt2)
		
		cn.Close()
		rs2 = New ADODB.Recordset
		rs3 = New ADODB.Recordset
		If rs1.State = 1 Then rs1.Close()
		cn.Open()
		rs1.Open(txt, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		On Error Resume Next
		
		' Each progress check that returns True jumps straight to ReportCleanup, which skips the
		' user log and JK_CloseProgressbar.
		If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
		
		Dim array12() As String
		Dim tyear, tmonth As Object
		Dim totaliamt() As Double
		Dim totaltax() As Double
		Dim structname As Object = ""
		Dim prevstructname As Object = ""
		Dim ifx As Object = 0
		Dim numg As Integer = 0
		numg = g
		' These four accumulate tax across all purchase accounts by GSTTYPE. GSTTYPE 3 feeds the
		' column totals but none of these.
		Dim totalicgst As Object = 0
		Dim totalisgst As Object = 0
		Dim totaligst As Object = 0
		Dim totalcessgst As Object = 0
		' totaliamt and totaltax hold per-month amount and tax for the current structure group.
		' They are zeroed at each group break and reused by the output section.
		ReDim totaliamt(numg)
		ReDim totaltax(numg)
		
		Do While Not rs1.EOF
			
			If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
			
			structname = rs1.Fields("StructureName").Value
			If structname <> prevstructname Then
				' ifx holds 0 before the first account and g after any account row, because the
				' month loop leaves it there. So a subtotal is written whenever a previous group
				' exists.
				If ifx > 0 Then
					myform.MSHFlexGrid1.Col = 0
					myform.MSHFlexGrid1.Row = e
					myform.MSHFlexGrid1.CellFontBold = True
					myform.MSHFlexGrid1.set_TextMatrix(e, 0, prevstructname & " TOTAL : ")
					mval = 2
					For ifx = 0 To g - 1
						myform.MSHFlexGrid1.Col = mval
						myform.MSHFlexGrid1.Row = e
						myform.MSHFlexGrid1.CellFontBold = True
						
						myform.MSHFlexGrid1.Col = mval + 1
						myform.MSHFlexGrid1.Row = e
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(totaliamt(ifx), "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(totaltax(ifx), "########0.00"))
						mval = mval + 2
					Next ifx
					e = e + 1
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				End If
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.Row = e
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(e, 0, rs1.Fields("StructureName").Value)
				e = e + 1
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				' The reset loop leaves ifx at g, the value the group-break test relies on.
				ifx = 0
				For ifx = 0 To g - 1
					totaliamt(ifx) = 0
					totaltax(ifx) = 0
				Next ifx
			End If
			' The For loop below overwrites this value. With g = 0, "For ifx = 0 To -1" still
			' assigns 0, so ifx ends at 0 and no subtotal row is ever written.
			ifx = ifx + 1
			prevstructname = rs1.Fields("StructureName").Value
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, rs1.Fields("pname").Value)
			myform.MSHFlexGrid1.set_TextMatrix(e, 1, rs1.Fields("percent").Value)
			
			mval = 2
			For ifx = 0 To g - 1
				
				If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
				
				array12 = Split(arr1(ifx), "/")
				tmonth = CInt(array12(0))
				tyear = CInt(array12(1))
				If rs2.State = 1 Then rs2.Close()
				' Each account-month query waits half a second. Twenty accounts over three months
				' add thirty seconds.
				System.Threading.Thread.Sleep(500)
				' Sums amount (double2) and tax (double3) of this party's purchase rows in the
				' month, converting string3 with cdate. Quotes in the name are doubled, and
				' appending "" turns a Null name into an empty string.
				rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='P' AND string1='" & Replace(rs1.Fields("pname").Value & "", "'", "''") & "' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
				' An aggregate without GROUP BY returns one row even when nothing matches. The
				' sums are then Null, and the IsDBNull branch writes 0.00 without touching the
				' totals.
				If rs2.RecordCount > 0 Then
					If Not IsDBNull(rs2.Fields("onamt").Value) Then
						myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(rs2.Fields("onamt").Value, "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))
						totaliamt(ifx) = totaliamt(ifx) + Val(rs2.Fields("onamt").Value)
						totaltax(ifx) = totaltax(ifx) + Val(rs2.Fields("taxamt").Value)
						If rs1.Fields("GSTTYPE").Value = 0 Then 'sgst
							totalisgst = totalisgst + Val(rs2.Fields("taxamt").Value)
						End If
						If rs1.Fields("GSTTYPE").Value = 2 Then 'cgst
							totalicgst = totalicgst + Val(rs2.Fields("taxamt").Value)
						End If
						If rs1.Fields("GSTTYPE").Value = 1 Then 'igst
							totaligst = totaligst + Val(rs2.Fields("taxamt").Value)
						End If
						If rs1.Fields("GSTTYPE").Value = 4 Then 'cess
							totalcessgst = totalcessgst + Val(rs2.Fields("taxamt").Value)
						End If
					Else
						myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
						myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
					End If
				Else
					myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
				End If
				mval = mval + 2
			Next ifx
			e = e + 1
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			rs1.MoveNext()
		Loop 
		' Closes the last group, which has no following group break to print it.
		If ifx > 0 Then
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, prevstructname & " TOTAL : ")
			mval = 2
			For ifx = 0 To g - 1
				
				If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
				
				myform.MSHFlexGrid1.Col = mval
				myform.MSHFlexGrid1.Row = e
				myform.MSHFlexGrid1.CellFontBold = True
				
				myform.MSHFlexGrid1.Col = mval + 1
				myform.MSHFlexGrid1.Row = e
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(totaliamt(ifx), "########0.00"))
				myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(totaltax(ifx), "########0.00"))
				mval = mval + 2
			Next ifx
			e = e + 1
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		End If
		cn.Close()
		cn.Open()
		e = e + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(e, 0, "GRAND TOTAL ")
		mval = 2
		For ifx = 0 To g - 1
			
			If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
			
			array12 = Split(arr1(ifx), "/")
			tmonth = CInt(array12(0))
			tyear = CInt(array12(1))
			If rs2.State = 1 Then rs2.Close()
			' rs2 sums all purchase rows of the month, while rs3 leaves out rows whose double4 is
			' 2, 3 or 4.
			rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='P' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			If rs3.State = 1 Then rs3.Close()
			rs3.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where double4 not in(2,3,4) AND  string2='P' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			
			
			
			
			myform.MSHFlexGrid1.Col = mval
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.Col = mval + 1
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			' The amount cell shows rs3's sum and the tax cell shows rs2's sum, while only rs2 is
			' tested for Null. Example: amounts 1000 (double4 1) and 1000 (double4 2) with tax 50
			' each show 1000.00 and 100.00.
			If rs2.RecordCount > 0 Then
				If Not IsDBNull(rs2.Fields("onamt").Value) Then
					myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(rs3.Fields("onamt").Value, "########0.00"))
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
				End If
			Else
				myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
				myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
			End If
			mval = mval + 2
		Next ifx
		
		If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
		
		e = e + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		
		' A tax total line is added only when the total is positive, so the number of lines varies
		' from 0 to 4.
		If totalisgst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "SGST TOTAL : " & Format(Val(totalisgst), "########0.00"))
		End If
		If totalicgst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "CGST TOTAL : " & Format(Val(totalicgst), "########0.00"))
		End If
		If totaligst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "IGST TOTAL : " & Format(Val(totaligst), "########0.00"))
		End If
		If totalcessgst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "CESS TOTAL : " & Format(Val(totalcessgst), "########0.00"))
		End If
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
		e = e + 2
		s = 0
		myform.MSHFlexGrid1.Col = s
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(e, s, "OUTPUT TAX")
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
		e = e + 2
		s = 0
		
		' These are the sale-side counterparts of the input totals, filled by the same GSTTYPE
		' tests.
		Dim totalosgst As Object = 0
		Dim totalocgst As Object = 0
		Dim totaloigst As Object = 0
		Dim totalocessgst As Object = 0
		If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
		
		' This is the same account query as the purchase one, run over sale and saledetail by
		' invdate, and opened only after RG_PrepareOutputTax.
		txt = "SELECT DISTINCT taxplan.account, party.pname,taxplan.percent, taxplanstructure.StructureName  ,GSTTYPE,iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))) as tt FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo " & " WHERE invdate between #" & ival & "# and #" & p_Dt2 & "# order by iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))),percent, pname"
		Call RG_PrepareOutputTax(constring, p_Dt1, p_Dt2)
	
		cn.Close()
		
		' e1 points back at row 2, INPUT TAX CARRIED FORWARD, while e stays at the output section.
		mval = 2
		e1 = 2
		Dim rs11 As ADODB.Recordset
		Dim cn1 As ADODB.Connection
		cn1 = New ADODB.Connection
		cn1.Open(constring)
		rs11 = New ADODB.Recordset
		' For each month, the balance up to the end of the previous month is sale tax minus
		' purchase tax in temp4 from p_Dt1 through that day. A negative figure means input
		' exceeded output.
		For ifx = 0 To g - 1
			
			If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
			
			array12 = Split(arr1(ifx), "/")
			tmonth = CInt(array12(0))
			tyear = CInt(array12(1))
			' Steps back one month, wrapping January to December of the previous year. Example:
			' key "1/2025" gives month 12, year 2024, and RG_DaysInMonth gives dt5 "12/31/2024".
			If Val(tmonth.ToString) > 1 Then
				tmonth = tmonth - 1
			ElseIf Val(tmonth.ToString) = 1 Then
				tmonth = 12
				tyear = Val(tyear.ToString) - 1
			End If
			If rs11.State = 1 Then rs11.Close()
			dt4 = 0
			dt4 = RG_DaysInMonth(Val(tmonth), Val(tyear))
			
			dt5 = tmonth & "/" & dt4 & "/" & tyear
			System.Threading.Thread.Sleep(1000)
			' When dt5 falls before p_Dt1, no row matches, the sum is Null and the cell shows
			' 0.00.
			fval = "select 0 as intax,sum(double3) as outtax from temp4 where string2='S' and cdate(string3) between #" & p_Dt1 & "# and #" & dt5 & "#"
			sval = "select sum(double3) as intax,0 as outtax from temp4 where string2='P' and cdate(string3) between #" & p_Dt1 & "# and #" & dt5 & "#"
			' In the UNION ALL, each sale row contributes only outtax and each purchase row only
			' intax, so sum(outtax-intax) is total output tax minus total input tax.
			utxt = "select sum(outtax-intax) as tax from (" & fval & " union all " & sval & ") as xxx"
			
			rs11.Open(utxt, cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			myform.MSHFlexGrid1.Col = mval + 1
			myform.MSHFlexGrid1.Row = e1
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			If rs11.RecordCount > 0 Then
				If Not IsDBNull(rs11.Fields("tax").Value) Then
					myform.MSHFlexGrid1.set_TextMatrix(e1, mval + 1, Format(rs11.Fields("tax").Value, "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(e1, mval + 1, "0.00")
				End If
			Else
				myform.MSHFlexGrid1.set_TextMatrix(e1, mval + 1, "0.00")
			End If
			' The value is read back from the grid text, so the stored figure is the two-decimal
			' rounded one.
			totalosgstamt(ifx) = Val(myform.MSHFlexGrid1.get_TextMatrix(e1, mval + 1))
			mval = mval + 2
		Next ifx
		' Clearing the group state makes the first sale account open a new heading without
		' printing a leftover purchase subtotal.
		structname = ""
		prevstructname = ""
		ifx = 0
		
		If rs1.State = 1 Then rs1.Close()
		cn.Open()
		rs1.Open(txt, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		While Not rs1.EOF
			If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
			structname = rs1.Fields("StructureName").Value
			If structname <> prevstructname Then
				If ifx > 0 Then
					myform.MSHFlexGrid1.Col = 0
					myform.MSHFlexGrid1.Row = e
					myform.MSHFlexGrid1.CellFontBold = True
					myform.MSHFlexGrid1.set_TextMatrix(e, 0, prevstructname & " TOTAL : ")
					mval = 2
					For ifx = 0 To g - 1
						myform.MSHFlexGrid1.Col = mval
						myform.MSHFlexGrid1.Row = e
						myform.MSHFlexGrid1.CellFontBold = True
						
						myform.MSHFlexGrid1.Col = mval + 1
						myform.MSHFlexGrid1.Row = e
						myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(totaliamt(ifx), "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(totaltax(ifx), "########0.00"))
						mval = mval + 2
					Next ifx
					e = e + 1
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				End If
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.Row = e
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(e, 0, rs1.Fields("StructureName").Value)
				e = e + 1
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				ifx = 0
				For ifx = 0 To g - 1
					totaliamt(ifx) = 0
					totaltax(ifx) = 0
				Next ifx
			End If
			ifx = ifx + 1
			prevstructname = rs1.Fields("StructureName").Value
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, rs1.Fields("pname").Value)
			myform.MSHFlexGrid1.set_TextMatrix(e, 1, rs1.Fields("percent").Value)
			
			mval = 2
			For ifx = 0 To g - 1
				
				If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
				
				array12 = Split(arr1(ifx), "/")
				tmonth = CInt(array12(0))
				tyear = CInt(array12(1))
				If rs2.State = 1 Then rs2.Close()
				' Same per-month sum as the purchase side, but over sale rows ('S'). Unlike the
				' purchase loop, there is no pause here.
				rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='S' AND string1='" & Replace(rs1.Fields("pname").Value & "", "'", "''") & "' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
				If rs2.RecordCount > 0 Then
					If Not IsDBNull(rs2.Fields("onamt").Value) Then
						myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(rs2.Fields("onamt").Value, "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))
						totaliamt(ifx) = totaliamt(ifx) + Val(rs2.Fields("onamt").Value)
						totaltax(ifx) = totaltax(ifx) + Val(rs2.Fields("taxamt").Value)
						If rs1.Fields("GSTTYPE").Value = 0 Then 'sgst
							totalosgst = totalosgst + Val(rs2.Fields("taxamt").Value)
						End If
						If rs1.Fields("GSTTYPE").Value = 2 Then 'cgst
							totalocgst = totalocgst + Val(rs2.Fields("taxamt").Value)
						End If
						If rs1.Fields("GSTTYPE").Value = 1 Then 'igst
							totaloigst = totaloigst + Val(rs2.Fields("taxamt").Value)
						End If
						If rs1.Fields("GSTTYPE").Value = 4 Then 'cess
							totalocessgst = totalocessgst + Val(rs2.Fields("taxamt").Value)
						End If
					Else
						myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
						myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
					End If
				Else
					myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
				End If
				mval = mval + 2
			Next ifx
			e = e + 1
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			rs1.MoveNext()
		End While
		If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
		If ifx > 0 Then
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, prevstructname & " TOTAL : ")
			mval = 2
			For ifx = 0 To g - 1
				myform.MSHFlexGrid1.Col = mval
				myform.MSHFlexGrid1.Row = e
				myform.MSHFlexGrid1.CellFontBold = True
				
				myform.MSHFlexGrid1.Col = mval + 1
				myform.MSHFlexGrid1.Row = e
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(totaliamt(ifx), "########0.00"))
				myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(totaltax(ifx), "########0.00"))
				mval = mval + 2
			Next ifx
			e = e + 1
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		End If
		
		e = e + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(e, 0, "GRAND TOTAL ")
		mval = 2
		For ifx = 0 To g - 1
			
			If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
			
			array12 = Split(arr1(ifx), "/")
			tmonth = CInt(array12(0))
			tyear = CInt(array12(1))
			If rs2.State = 1 Then rs2.Close()
			' The grand total uses the same rs3-amount, rs2-tax pairing as the input grand total,
			' but over sale rows.
			rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='S' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			
			If rs3.State = 1 Then rs3.Close()
			rs3.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where double4 not in(2,3,4) and string2='S' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			myform.MSHFlexGrid1.Col = mval
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.Col = mval + 1
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			If rs2.RecordCount > 0 Then
				If Not IsDBNull(rs2.Fields("onamt").Value) Then
					myform.MSHFlexGrid1.set_TextMatrix(e, mval, Format(rs3.Fields("onamt").Value, "########0.00"))
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
				End If
			Else
				myform.MSHFlexGrid1.set_TextMatrix(e, mval, "0.00")
				myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
			End If
			mval = mval + 2
		Next ifx
		
		If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
		
		e = e + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		
		If totalosgst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "SGST TOTAL : " & Format(Val(totalosgst), "########0.00"))
		End If
		If totalocgst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "CGST TOTAL : " & Format(Val(totalocgst), "########0.00"))
		End If
		If totaloigst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "IGST TOTAL : " & Format(Val(totaloigst), "########0.00"))
		End If
		If totalocessgst > 0 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			e = e + 1
			myform.MSHFlexGrid1.set_TextMatrix(e, 0, "CESS TOTAL : " & Format(Val(totalocessgst), "########0.00"))
		End If
		e = e + 2
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellFontBold = True
		' Repeats the carried-forward figures from row 2 in the tax columns, with the amount
		' columns left empty.
		myform.MSHFlexGrid1.set_TextMatrix(e, 0, "OPENING INPUT TAX")
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		mval = 2
		If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
		For ifx = 0 To g - 1
			myform.MSHFlexGrid1.Col = mval + 1
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(totalosgstamt(ifx), "########0.00"))
			mval = mval + 2
		Next ifx
		e = e + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellFontBold = True
		' Each month's payable is that month's sale tax minus purchase tax. Example: 900 output
		' and 600 input give 300.00. The amt field is computed but not shown.
		myform.MSHFlexGrid1.set_TextMatrix(e, 0, "MONTHLY TAX PAYABLE ")
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		mval = 2
		Dim totalopen() As Double
		ReDim totalopen(g)
		For ifx = 0 To g - 1
			
			If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
			
			array12 = Split(arr1(ifx), "/")
			tmonth = CInt(array12(0))
			tyear = CInt(array12(1))
			If rs2.State = 1 Then rs2.Close()
			fval = "select sum(double2) as onamt,0 as onamt1, sum(double3) as taxamt,0 as taxamt1  from temp4 where string2='S' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear
			sval = "select 0 as onamt,sum(double2) as onamt1,0 as taxamt, sum(double3) as taxamt1  from temp4 where string2='P' and month(cdate(string3))=" & tmonth & " and year(cdate(string3))=" & tyear
			utxt = "select sum(onamt-onamt1) as amt,sum(taxamt-taxamt1) as tax from (" & fval & " union all " & sval & ")"
			rs2.Open(utxt, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			myform.MSHFlexGrid1.Col = mval + 1
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			If rs2.RecordCount > 0 Then
				If Not IsDBNull(rs2.Fields("tax").Value) Then
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(rs2.Fields("tax").Value, "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
				End If
			Else
				myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
			End If
			
			' Like totalosgstamt, this is taken from the rounded grid text.
			totalopen(ifx) = Val(myform.MSHFlexGrid1.get_TextMatrix(e, mval + 1))
			mval = mval + 2
		Next ifx
		e = e + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.Row = e
		myform.MSHFlexGrid1.CellFontBold = True
		' Net is carried-forward plus the month's payable, shown as 0.00 when negative. Example:
		' -500 carried and 300 payable give -200, displayed 0.00.
		myform.MSHFlexGrid1.set_TextMatrix(e, 0, "MONTHLY TAX PAYABLE (NET) : ")
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		mval = 2
		For ifx = 0 To g - 1
			
			If JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo ReportCleanup
			
			myform.MSHFlexGrid1.Col = mval + 1
			myform.MSHFlexGrid1.Row = e
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, Format(Val(totalosgstamt(ifx) + totalopen(ifx)), "########0.00"))
			
			If Val(myform.MSHFlexGrid1.get_TextMatrix(e, mval + 1)) < 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(e, mval + 1, "0.00")
			End If
			
			mval = mval + 2
		Next ifx
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		
		' Only reached when the report completes. The log text is the form title and the first 200
		' characters of the caption.
		Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		
		Call JK_CloseProgressbar()
' Every exit, normal or cancelled, closes whichever recordsets and connections are still open
' (State 1).
ReportCleanup:
		If rs1.State = 1 Then rs1.Close()
		If rs2.State = 1 Then rs2.Close()
		If rs3.State = 1 Then rs3.Close()
		If rs11.State = 1 Then rs11.Close()
		If cn.State = 1 Then cn.Close()
		If cn1.State = 1 Then cn1.Close()
	End Sub
End Class
