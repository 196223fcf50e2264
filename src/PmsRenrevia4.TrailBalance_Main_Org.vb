' MR_TaxCal_ORG works out the tax on one item line by walking the rows of a tax plan in order, and
' returns either the plan's running tax total or only the share posted to one account. Each row
' picks a base: purchase rate, MRP, or MRP with the tax taken out. The row can then enlarge that
' base with tax already accumulated by earlier rows, so row order in the recordset decides the
' result. TrailBalance_Main_Org collects a date range and options for a group-wise trial balance
' from a selection dialog. It records the chosen values in one row of the display-stack array and
' hands them to TrailBalance_Org to build the report.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4
	
	
	''' <summary>
	''' Rate1, Mrp1, Qty1 and Free1 describe the line. A positive ddd replaces the percentage
	''' discount Dis1, and RsDis is added to either. If the filtered plan has no rows, the function
	''' exits without assigning a result, so it returns Nothing.
	''' </summary>
	Function MR_TaxCal_ORG(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, ByVal xMytable328 As ADODB.Recordset, ByVal mytemp As ADODB.Recordset, Optional ByVal Actualrate As Double = 0, Optional ByVal KotAmt As Double = 0, Optional ByVal jkonamt As Double = 0, Optional ByVal constring As String = "") As Object
		' With this in force, a missing column or failed conversion skips to the next statement
		' instead of raising, and the variable keeps its earlier value.
		On Error Resume Next
		Dim agDiscount As Object
        Dim s As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
		
		Dim XSURAMT, RATE_ON, TAXON, AFTERBEFORE, TAXSUR, cramt, crr, crc, TAXINQTY As Double
		Dim subtract, xcscomm As Double
		Dim ch As String
		Dim TAXCALTOT, GTOT, TOTTAXAMT, xanewamt, TTAXAMT, xqty, TAXONAMT, TAXONRATE, CALONVAL, rowtax As Double
		Dim chKachaPakka As String
		
		Dim flag As Boolean
		Dim inctax, ptax, ta As Double
		crr = 0
		TAXCALTOT = 0
		cramt = 0
		GTOT = 0
		
		' Doubling single quotes keeps a plan name that contains an apostrophe a valid filter
		' literal; the name is also trimmed on both sides.
		mytemp.Filter = "taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "'"
		If mytemp.RecordCount <= 0 Then
			cn.Close()
			Exit Function
		End If
        ' When an account is requested, the plan must have at least one row posting to it,
        ' otherwise the result is 0 without any tax being computed.
        If acname > 0 Then
			crc = 0
			If mytemp.RecordCount > 0 Then
                mytemp.MoveFirst()
                Do While Not mytemp.EOF = True
                    If mytemp.Fields("account").Value = acname Then crc = crc + 1
                    mytemp.MoveNext()
                Loop
			End If
			If crc = 0 Then
				MR_TaxCal_ORG = 0
				cn.Close()
				Exit Function
			End If
        End If
		
		'ON THE EFFECTIVE RATE (AFTER APPLYING THE DISCOUNT)
        If Actualrate > 0 Then
            'CHECK FOR ANY TAX HAVING SCHEME WISE TAX PLAN
            mytemp.MoveFirst()
            ' Actualrate replaces Rate1 only if some plan row has schemewisetaxplan above zero;
            ' otherwise the undiscounted rate stays.
            Dim tmp As Boolean = False
            Do While Not mytemp.EOF = True
                If mytemp.Fields("schemewisetaxplan").Value > 0 Then
                    tmp = True
                    Exit Do
                End If
                mytemp.MoveNext()
            Loop
            If tmp = True Then Rate1 = Actualrate
        End If

        If mytemp.RecordCount > 0 Then mytemp.MoveFirst()
		inctax = 0
        ' Rows are processed in recordset order because cramt, GTOT and crr carry tax from earlier
        ' rows into the base of later ones.
        Do While mytemp.EOF = False
            inctax = mytemp.Fields("TaxInQty").Value
            TAXSUR = mytemp.Fields("taxsur").Value
            AFTERBEFORE = mytemp.Fields("afterbefore").Value
            TAXON = mytemp.Fields("taxonrate").Value

            TAXONAMT = mytemp.Fields("taxonfree").Value

            RATE_ON = mytemp.Fields("calculateon").Value
			CALONVAL = mytemp.Fields("LessPerOnAmt").Value
			' taxonrate 1 uses the purchase rate and sets the discount xcscomm; 2 uses MRP; 3
			' strips this row's percent out of MRP. Example for 3: MRP 105, qty 2, percent 5 gives
			' 100/105*105*2 = 200. A nonzero taxonfree adds the free quantity to the quantity.
			If TAXON = 1 Then 'this is on purchase prc
				If TAXONAMT = 0 Then
					TAXONRATE = Rate1 * Qty1
					xanewamt = Rate1 * Qty1
				Else 
					TAXONRATE = Rate1 * (Qty1 + Free1)
					xanewamt = Rate1 * (Qty1 + Free1)
				End If
				If ddd > 0 Then
					xcscomm = ddd
				Else
					' The percentage discount is rounded to two decimals, e.g. rate 50, qty 3,
					' Dis1 10 gives 15.00.
					xcscomm = Format(xanewamt * Dis1 / 100, "#########0.00")
				End If
				If RsDis > 0 Then
					xcscomm = xcscomm + RsDis
				End If
			Else
                If TAXON = 2 Then 'this is on MRP
                    If TAXONAMT = 0 Then
                        TAXONRATE = Mrp1 * Qty1
                    Else
                        TAXONRATE = Mrp1 * (Qty1 + Free1)
                    End If
                    xcscomm = 0
                Else
                    If TAXON = 3 Then 'this is on Inclusive MRP
                        If TAXONAMT = 0 Then
                            TAXONRATE = (100 / (100 + Val(mytemp.Fields("percent").Value))) * Mrp1 * Qty1
                        Else
                            TAXONRATE = (100 / (100 + Val(mytemp.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                        End If
                        xcscomm = 0
                    End If
                End If
            End If
			' calculateon 2 keeps the base as is. Value 3 adds GTOT (taxsur 1) or uses GTOT alone
			' (taxsur 2). Any other value adds cramt, which taxes the tax of earlier rows.
			If RATE_ON = 2 Then 'on purchase wise
				TAXONRATE = TAXONRATE
            Else
                If RATE_ON = 3 And TAXSUR = 1 Then
                    TAXONRATE = TAXONRATE + GTOT
                ElseIf RATE_ON = 3 And TAXSUR = 2 Then
                    TAXONRATE = GTOT
                Else
                    TAXONRATE = TAXONRATE + cramt
                End If
            End If
            ' LessPerOnAmt cuts the base by that percentage, e.g. 200 with 10 becomes 180.
            If Not CALONVAL = 0 Then TAXONRATE = TAXONRATE - (TAXONRATE * CALONVAL / 100)

            If TAXON = 1 Then 'PURCHASE RATE
                ' Addl is a per-unit amount added only when the base is the purchase rate.
                If Not Addl = 0 Then TAXONRATE = TAXONRATE + (Addl * Qty1)
			End If
			If agDiscount > 0 Then
				xcscomm = xcscomm - ((xcscomm * agDiscount) / 100)
			End If
			TTAXAMT = 0
			rowtax = 0
            'IF KOT AMT HAS TO BE ADDED
            If xMytable328.Fields("showkot").Value = 2 Then
                ptax = (TAXONRATE + KotAmt)
                ta = ptax
            Else
                ptax = TAXONRATE
                ta = ptax
            End If
            ' For taxsur 2 the computed base is dropped in favour of crr, GTOT or XSURAMT,
            ' depending on calculateon.
            If mytemp.Fields("taxsur").Value = 2 Then
                If RATE_ON = 2 Then
                    ta = crr
                Else
                    If RATE_ON = 3 Then
                        ta = GTOT
                    Else
                        ta = XSURAMT
                    End If
                End If
            End If
            ' afterbefore 1 takes the discount off the base before applying the percent; otherwise
            ' the percent applies to the full base. Example: base 200, discount 20, percent 5
            ' gives 180*5/100 = 9.
            If mytemp.Fields("afterbefore").Value = 1 Then
                ' Inclusive rows (taxsur 3) go to TOTTAXAMT and leave cramt and rowtax untouched,
                ' so they add nothing to either returned figure.
                If mytemp.Fields("taxsur").Value = 3 Then
                    TTAXAMT = (XSURAMT - TTAXAMT) + (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                    TOTTAXAMT = TOTTAXAMT + (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                    ptax = ptax - (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                Else
                    ' A nonzero TaxInQty switches from a percentage to a fixed amount per unit,
                    ' e.g. qty 4 at 2.5 gives 10.
                    If Val(CStr(inctax)) = 0 Then
                        XSURAMT = (XSURAMT - TTAXAMT) + (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                        cramt = cramt + (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                        rowtax = ((ta - xcscomm) * mytemp.Fields("percent").Value) / 100
                        ptax = ptax + (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                    Else
                        XSURAMT = (XSURAMT - TTAXAMT) + (Qty1 * mytemp.Fields("TAXINQTY").Value)
                        cramt = cramt + (Qty1 * mytemp.Fields("TAXINQTY").Value)
                        rowtax = Qty1 * mytemp.Fields("TAXINQTY").Value
                        ptax = ptax + (Qty1 * mytemp.Fields("TAXINQTY").Value)
                    End If
                End If
            Else
                If mytemp.Fields("taxsur").Value = 3 Then
                    TTAXAMT = (XSURAMT - TTAXAMT) + (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                    TOTTAXAMT = TOTTAXAMT + (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                    ptax = ptax - (((ta - xcscomm) * mytemp.Fields("percent").Value) / 100)
                Else
                    If Val(CStr(inctax)) = 0 Then
                        XSURAMT = (XSURAMT - TTAXAMT) + ((ta * mytemp.Fields("percent").Value) / 100)
                        cramt = cramt + ((ta * mytemp.Fields("percent").Value) / 100)
                        rowtax = (ta * mytemp.Fields("percent").Value) / 100
                        ptax = ptax + ((ta * mytemp.Fields("percent").Value) / 100)
                    Else
                        XSURAMT = (XSURAMT - TTAXAMT) + (Qty1 * mytemp.Fields("TAXINQTY").Value)
                        cramt = cramt + (Qty1 * mytemp.Fields("TAXINQTY").Value)
                        rowtax = Qty1 * mytemp.Fields("TAXINQTY").Value
                        ptax = ptax + (Qty1 * mytemp.Fields("TAXINQTY").Value)
                    End If
                End If
            End If
            ' crr is fixed at the first nonzero running total and then serves as the base for
            ' later taxsur 2 rows that have calculateon 2.
            If crr = 0 Then crr = cramt
            ' GTOT follows cramt except on calculateon 3 rows, which leave it at the total reached
            ' before them.
            If Not RATE_ON = 3 Then GTOT = cramt
            If mytemp.Fields("taxsur").Value = 1 Then 'purchase wise
                ta = ptax
            Else
                If mytemp.Fields("taxsur").Value = 3 Then 'inclusive
                    ta = ptax
                End If
            End If
            ' Only rows posting to acname add to TAXCALTOT; with acname 0 that means rows whose
            ' account is 0.
            If mytemp.Fields("account").Value = acname Then TAXCALTOT = TAXCALTOT + rowtax
            mytemp.MoveNext()
		Loop
		' Clearing the filter lets later users of mytemp see every plan again.
		mytemp.Filter = FilterGroupEnum.adFilterNone
		
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
            cn = Nothing
        End If
        ' With an account given, the result is that account's share; otherwise it is the full
        ' running total cramt.
        If acname > 0 Then
            MR_TaxCal_ORG = Val(TAXCALTOT)
        Else
            MR_TaxCal_ORG = cramt
        End If
		Exit Function
		
    End Function
	''' <summary>
	''' Returns retval11 holding the new stack position and the display array, or exits early with
	''' no result if the user cancels or selects nothing.
	''' </summary>
	Function TrailBalance_Main_Org(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid and captions on the host form are cleared before any prompt, so a cancelled run
        ' leaves them empty.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim cc, cd As Integer
        Dim grouplist As String
        Dim q, p, N, ii As Integer
        Dim OK, su, sk_c, sup, faclt As Object
        Dim up, tickcount, cslt, acc_1, TYP As Integer
        Dim up1 As Integer
        Dim tmpDate As Date
        Dim XCONDITION As String
        ' Without the universal report dates, an invalid or default-midnight date in either bound
        ' is replaced by the company year from the company table, and tmpDate keeps that year's
        ' start.
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            XCONDITION = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(XCONDITION, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If (IsDate(cdt1) = False) Or cdt1 = CDate("12:00:00 AM") Or ((IsDate(cdt2) = False) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                tmpDate = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog return of 5 ends the function with nothing produced.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If (IsDate(cdt1) = False) Or cdt1 = CDate("12:00:00 AM") Or ((IsDate(cdt2) = False) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        Dim sts, ens As String
        Dim CON1 As String
        ' The backslash keeps the slash literal, so the strings stay month/day/year whatever the
        ' culture's date separator.
        sts = Format(cdt1, "MM\/dd\/yyyy")
        ens = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' This query fills the dialog's group grid; DTYPE1, DTYPE2 and DHead give its column
        ' titles, types and widths.
        CON1 = "Select groupaccount.groupname, groupaccount.groupaccno from groupaccount order by groupaccount.groupname"
        Dim DTYPE1, DTYPE2, DHead As String
        DTYPE1 = "Group Name, Group No"
        DTYPE2 = "1, 1"
        DHead = "3000, 1000"
        Dim SL1 As String
        SL1 = "|SL|SALE,|SL|TOUT"
        Dim dlgtitle, headval As String
       
        dlgtitle = "Select Invoice Type Group Wise Report "
        ' The choices are read back from SK_FrmCusparty's grids, so every read below must happen
        ' before the form is closed.
        Sk_LoadCusparty("Only Dr, Only Cr, |SL| All", 1, "Select Type", "3000", "1", 2, cn, 0, "", "", CON1, 0, DTYPE1, DHead, DTYPE2, 1, cn, SL1, 1, "", "3000", "1", 1, cn, "Avoid Discontinue Party", 1, "", "3000", "1", 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, dlgtitle, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        Dim bal As Integer
        bal = 0

        ' bal is 1 when the first row is ticked and 2 when the second is; ticking both gives 3,
        ' because the last check overrides the first two.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then bal = 1
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then bal = 2
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then bal = 3

        up = 0
        ' The first ticked row wins; with neither ticked, up stays 0.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            up = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            up = 2
        Else
            up = 0
        End If

        tickcount = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        ' Column 3 of each ticked row is joined with ", " into grouplist, and tickcount counts the
        ' ticks.
        For cd = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cd, 1) = 1 Then
                If grouplist = "" Then
                    grouplist = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cd, 3)
                Else
                    grouplist = grouplist & ", " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cd, 3)
                End If
                ii = ii + 1
                tickcount = tickcount + 1
            End If
        Next

        ' If no group was ticked, every group is listed, so an empty selection means all groups.
        If tickcount = 0 Then
            For cd = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If grouplist = "" Then
                    grouplist = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cd, 3)
                Else
                    grouplist = grouplist & ", " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cd, 3)
                End If
                ii = ii + 1
            Next
        End If
        faclt = grouplist

        N = 1
        ' N is 0 when the first option row of grid 4 is ticked, else 1.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            N = 0
        End If

        SK_FrmCusparty.Close()
        cn.Close()

        ' DispStack is passed by value, so the increment is visible to callers only through the
        ' returned retval11. Slot 0 tags the entry, and slots 1 to 11 keep the form, connection
        ' string, dates and options as strings.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Group Trial|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sts
        DispRecord(DispStack, 4) = ens
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(up)
        DispRecord(DispStack, 8) = CStr(faclt)
        DispRecord(DispStack, 9) = CStr(tmpDate)
        DispRecord(DispStack, 10) = CStr(bal)
        DispRecord(DispStack, 11) = CStr(N)
        ' The report receives the same values just stored on the stack.
        TrailBalance_Org(myform, constring, sts, ens, cdt1, cdt2, up, faclt, tmpDate, bal, N, LoginOperator, RptMenuPath, RptLegend)

        ' The stack position and the filled array are returned together through retval11.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
