Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class PmsRenrevia4

	
	''' <summary>
	''' Fills temp4 with one 'P' row per tax-plan component of each purchase, transfer-in,
	''' credit-note and eligible reverse-charge line dated between P_Dt1 and P_Dt2. Rows go only to
	''' type-20 tax accounts. temp4 is emptied first, so each call replaces whatever an earlier call
	''' left there.
	''' </summary>
	Public Sub RG_PrepareInputTax_Original(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
		' A connection or query that cannot open raises to the caller; a failing step while the
		' rows are worked out (a NULL field) is skipped.
		On Error GoTo 0
		Dim pcon As New ADODB.Connection
		pcon.Open(constring)
		' temp4 is cleared before the dates are checked, so a refused date still leaves the table
		' empty.
		pcon.Execute("delete from temp4")
		' The dates are wrapped in # delimiters inside the SQL text, so a date that is Nothing or
		' already holds # ends the sub before any query runs.
		If Not RG_IsDateLiteralText(P_Dt1) OrElse Not RG_IsDateLiteralText(P_Dt2) Then pcon.Close() : Exit Sub
		Dim P_Rs As ADODB.Recordset, pRsPartyMain As ADODB.Recordset, pRsTaxPlan As ADODB.Recordset
		Dim p_Sql, P_Str As Object, P_Sql1, P_Sql2, P_Sql3, P_Sql4 As Object
		Dim P_Record, P_QtyBilled, P_PurRate, P_Amt, P_TotTax, P_Disc As Object
		Dim PPerc, PFlat, Pcalculateon, pCent As Object
		Dim pOrgBilledAmt, pSurTax, pCentTax, PTaxRs, pImpforNet, pDisforNet, pqty As Object
		Dim pBilledAmt, pTaxForNet, PTaxRs1, pNetForTax, pTaxForSur, pSur As Object
		Dim pBilledAmt1 As Object
		Dim pExcise, PActualRate As Object
		Dim pCentTax1, pSurTax1, pBeforeAfter As Object
		Dim pActualTotTax, pDisRs, pDisValue, pDisc1 As Object
		Dim pCount As Object, pProcess As Object
		Dim pCC As Object, pj As Object
		P_Rs = New ADODB.Recordset
		pRsPartyMain = New ADODB.Recordset
		pRsTaxPlan = New ADODB.Recordset
		Dim pAccounts As String = ""
		Dim prs As New ADODB.Recordset
		' Collects the distinct tax-plan accounts used on purchase lines in the period. They are
		' joined unquoted into the IN lists below, so each account value goes into the SQL exactly
		' as stored.
		p_Sql = "SELECT  distinct taxplan.account FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) " & _
				   "LEFT JOIN taxplan ON purchasedetail.taxper = taxplan.taxname " & _
				   "Where isnull( taxplan.account )=false and sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		prs.Open(p_Sql, pcon, ADODB.CursorTypeEnum.adOpenStatic)
		While prs.EOF = False
			If pAccounts = "" Then pAccounts = prs.Fields("account").Value Else pAccounts = pAccounts & "," & prs.Fields("account").Value
			prs.MoveNext()
		End While
		' With no taxed purchase line in the period the sub stops here. Transfers, credit notes
		' and reverse-charge lines are then not read either, and temp4 stays empty.
		If pAccounts = "" Then pcon.Close() : Exit Sub
		P_Sql = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & pAccounts & ")"
		pRsPartyMain.Open(P_Sql, pcon, ADODB.CursorTypeEnum.adOpenStatic)
		pCount = pRsPartyMain.Fields("qq").Value()
		If pRsPartyMain.State = 1 Then pRsPartyMain.Close()
		' pRsPartyMain holds the type-20 tax accounts in pcode order and is rewound for every
		' component of every detail line.
		pRsPartyMain.Open("select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & pAccounts & ") order by pcode", pcon, ADODB.CursorTypeEnum.adOpenStatic)
		P_Sql1 = "SELECT sdate, actualrate,qtyfree,orgmrp, purchasedetail.qtybilled, purchasedetail.purchaserate, " & _
				 "purchasedetail.mrp, Excise,CstSuffered,purchasedetail.discountper, purchasedetail.taxper," & _
				 "0 as discountrs,0 as DisForNet " & _
				 "FROM purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		P_Sql2 = "SELECT sdate,actualrate,qtyfree,orgmrp, transferindetail.qtybilled, transferindetail.purchaserate, " & _
				 "transferindetail.mrp, Excise,CstSuffered,transferindetail.discountper, transferindetail.taxper,0 as discountrs,0 as DisForNet " & _
				 "FROM transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno Where sdate between #" & _
				 P_Dt1 & "# and #" & P_Dt2 & "#"
		P_Sql3 = "SELECT creditdate as sdate,0 AS actualrate,quantityfree AS qtyfree,orgmrp, creditdetail.quantity AS qtybilled, creditdetail.rate1 AS purchaserate, " & _
				 "creditdetail.mrp, 0 AS Excise,0 AS CstSuffered,creditdetail.discountper, creditdetail.taxtype as taxper,0 as discountrs,0 as DisForNet " & _
				 "FROM credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno Where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		' Reverse-charge purchases count only when ITC is 1 and invtype is 'PUR'. The inner join
		' to product drops lines whose pno1 has no product.
		P_Sql4 = "SELECT purchase.sdate,0 AS actualrate, purrevchargedetail.freequantity AS qtyfree, 0 AS OrgMrp, purrevchargedetail.quantity AS qtybilled, purrevchargedetail.purchaserate, " &
					"purrevchargedetail.mrp, 0 AS Excise, 0 AS CstSuffered, purrevchargedetail.discountper, purrevchargedetail.taxplan AS taxper, " &
					"0 AS discountrs, 0 AS DisForNet FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) INNER JOIN " &
					"product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# And ITC = 1 and purrevchargedetail.invtype='PUR'"

		' UNION ALL needs the same thirteen columns in the same order from every source. Columns a
		' source lacks are filled with 0, and credit notes rename creditdate, quantity, rate1 and
		' taxtype to line up.
		P_Str = P_Sql1 & " union all " & P_Sql2 & " union all " & P_Sql3 & " union all " & P_Sql4
		P_Rs.Open(P_Str, pcon, ADODB.CursorTypeEnum.adOpenStatic)
		On Error Resume Next
		' The static cursor gives an exact RecordCount. With no lines the connection closes before
		' any progress window opens.
		If P_Rs.RecordCount = 0 Then pcon.Close() : Exit Sub
		Do While P_Rs.EOF = False
			P_Record = P_Rs.AbsolutePosition
			' The progress window opens on the first record. On each later record pmsProcessStatus
			' is polled, and a True result closes the connection and stops, leaving the rows
			' already inserted in temp4.
			If Val(P_Record) = 1 Then
				pProcess = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", "Input Tax Preparation.....")
			Else
				If SK_ModGlobal.pmsProcessStatus(pProcess, "") Then pcon.Close() : Exit Sub
			End If
			P_Str = "Gathering Information....."
			P_TotTax = P_Rs.Fields("taxper").Value
			P_QtyBilled = P_Rs.Fields("qtybilled").Value
			pqty = P_Rs.Fields("qtyfree").Value


			P_PurRate = P_Rs.Fields("purchaserate").Value
			P_Disc = P_Rs.Fields("discountper").Value
			pOrgBilledAmt = 0
			pOrgBilledAmt = P_Rs.Fields("orgmrp").Value()

			' A non-zero original MRP takes precedence over the current MRP as the base for
			' taxonrate 2 and 3.
			If pOrgBilledAmt <> 0 Then
				pBilledAmt = pOrgBilledAmt
			Else
				pBilledAmt = P_Rs.Fields("mrp").Value
			End If
			' Excise and CST suffered are per-unit amounts. They are added to the base, multiplied
			' by the billed quantity, only for rate-based components (taxonrate 1).
			pExcise = P_Rs.Fields("Excise").Value + P_Rs.Fields("CstSuffered").Value
			If pRsTaxPlan.State = 1 Then pRsTaxPlan.Close()
			' Components come in orderby order. That order matters because pCentTax, pTaxForSur
			' and pActualTotTax build up from one component to the next. Quotes in the plan name
			' are doubled for the literal.
			pRsTaxPlan.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(P_TotTax & "")), "'", "''") & "' order by orderby", pcon, ADODB.CursorTypeEnum.adOpenStatic)


			PActualRate = 0
			If Not IsDBNull(P_Rs.Fields("actualrate").Value) Then PActualRate = Val(P_Rs.Fields("actualrate").Value)
			' P_PurRate, read earlier from purchaserate, is overwritten by RG_GetSaleRate's
			' result. The call gets the actual rate (0 when NULL) and the plan's components.
			P_PurRate = RG_GetSaleRate(PActualRate, P_Rs.Fields("purchaserate").Value, pRsTaxPlan)
			If pRsTaxPlan.RecordCount > 0 Then pRsTaxPlan.MoveFirst()
			' These totals restart for each detail line. pCentTax carries the tax of the
			' components already done on the line.
			pCentTax1 = 0
			pTaxForNet = 0
			pDisRs = 0
			pCentTax = 0
			pActualTotTax = 0
			PTaxRs = 0
			pTaxForSur = 0
			pSurTax1 = 0
			pImpforNet = 0

			While pRsTaxPlan.EOF = False
				pImpforNet = pImpforNet + pCentTax
				pSurTax = pRsTaxPlan.Fields("taxsur").Value
				pBeforeAfter = pRsTaxPlan.Fields("afterbefore").Value
				PPerc = pRsTaxPlan.Fields("taxonrate").Value
				PFlat = pRsTaxPlan.Fields("taxonfree").Value
				Pcalculateon = pRsTaxPlan.Fields("calculateon").Value
				pCent = pRsTaxPlan.Fields("lessperonamt").Value
				' taxonrate 1 bases the tax on purchase rate times quantity, 2 on MRP times
				' quantity, and 3 on MRP with the component's percent taken out. For example, MRP
				' 112 at 12 percent gives 100 per unit. taxonfree adds the free quantity.
				If PPerc = 1 Then
					If PFlat = False Then
						P_Amt = P_PurRate * P_QtyBilled
						pBilledAmt1 = P_PurRate * P_QtyBilled
					Else
						P_Amt = P_PurRate * (P_QtyBilled + pqty)
						pBilledAmt1 = P_PurRate * (P_QtyBilled + pqty)
					End If
					If pDisValue > 0 Then
						pDisc1 = pDisValue
					Else
						' The trade discount is a percent of the rate amount. For example, 2000 at
						' 5 percent gives 100.
						pDisc1 = ((pBilledAmt1 * P_Disc) / 100)
					End If
				Else
					If PPerc = 2 Then
						If PFlat = False Then
							P_Amt = pBilledAmt * P_QtyBilled
						Else
							P_Amt = pBilledAmt * (P_QtyBilled + pqty)
						End If
						pDisc1 = 0
					Else
						If PPerc = 3 Then
							If PFlat = False Then
								P_Amt = ((100 / (100 + Val(pRsTaxPlan.Fields("percent").Value))) * pBilledAmt) * P_QtyBilled
							Else
								P_Amt = ((100 / (100 + Val(pRsTaxPlan.Fields("percent").Value))) * pBilledAmt) * (P_QtyBilled + pqty)
							End If
							pDisc1 = 0
						End If
					End If
				End If

				' With calculateon 2 the base stands alone. Otherwise pCentTax, the tax of earlier
				' components, is added first, so tax falls on tax. For example, 1000 with 90
				' earlier tax gives 1090.
				If Pcalculateon = 2 Then
					P_Amt = P_Amt
				Else
					P_Amt = P_Amt + pCentTax
				End If

				' lessperonamt cuts the base by a percent. For example, 1090 with 10 gives 981.
				If pCent <> 0 Then P_Amt = P_Amt - ((P_Amt * pCent) / 100)
				If PPerc = 1 Then
					If pExcise <> 0 Then
						P_Amt = P_Amt + (pExcise * P_QtyBilled)
					End If
				End If

				If pDisforNet > 0 Then
					pDisc1 = pDisc1 - ((pDisc1 * pDisforNet) / 100)
				End If

				pCentTax1 = 0
				PTaxRs1 = P_Amt
				PTaxRs = PTaxRs1
				' A component with a negative percent writes no row and adds nothing to the
				' running totals.
				If Val(pRsTaxPlan.Fields("percent").Value) >= 0 Then

					' With taxsur 2 the base is replaced: pActualTotTax when calculateon is 2,
					' otherwise pTaxForSur.
					If pRsTaxPlan.Fields("taxsur").Value = 2 Then
						If Pcalculateon = 2 Then
							PTaxRs = pActualTotTax
						Else
							PTaxRs = pTaxForSur
						End If
					End If

					If pRsTaxPlan.Fields("afterbefore").Value = 1 Then
						pNetForTax = PTaxRs - pDisc1
					Else
						pNetForTax = PTaxRs
					End If

					' With taxsur 3 the tax is taken off PTaxRs1 rather than added. pCentTax1
					' stays at the 0 set above, so that component's rows carry a tax of 0 and the
					' taxable amount left from the previous component.
					If pRsTaxPlan.Fields("afterbefore").Value = 1 Then
						If pRsTaxPlan.Fields("taxsur").Value = 3 Then
							pSurTax1 = pTaxForSur - pSurTax1 + (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
							pSur = pSur + (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
							PTaxRs1 = PTaxRs1 - (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
						Else
							pTaxForSur = pTaxForSur - pSurTax1 + (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
							pCentTax = pCentTax + (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
							' Worked example: PTaxRs 2000, discount 100 and percent 6 give
							' pCentTax1 114 on a taxable pTaxForNet of 1900.
							pCentTax1 = ((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100
							PTaxRs1 = PTaxRs1 + (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
							pTaxForNet = PTaxRs - pDisc1
						End If

					Else
						If pRsTaxPlan.Fields("taxsur").Value = 3 Then
							pSurTax1 = pTaxForSur - pSurTax1 + (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
							pSur = pSur + (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
							PTaxRs1 = PTaxRs1 - (((PTaxRs - pDisc1) * (pRsTaxPlan.Fields("percent").Value)) / 100)
						Else
							pTaxForSur = pTaxForSur - pSurTax1 + ((PTaxRs * (pRsTaxPlan.Fields("percent").Value)) / 100)
							pCentTax = pCentTax + ((PTaxRs * (pRsTaxPlan.Fields("percent").Value)) / 100)
							' Without afterbefore 1 the discount is ignored. For example, PTaxRs
							' 2000 at 6 percent gives 120 on a taxable 2000.
							pCentTax1 = (PTaxRs * (pRsTaxPlan.Fields("percent").Value)) / 100
							PTaxRs1 = PTaxRs1 + ((PTaxRs * (pRsTaxPlan.Fields("percent").Value)) / 100)
							pTaxForNet = PTaxRs
						End If
					End If
					' pActualTotTax keeps the first non-zero running tax of the line and feeds
					' later taxsur 2 components that use calculateon 2.
					If pActualTotTax = 0 Then
						pActualTotTax = pCentTax
					End If
					If pRsTaxPlan.Fields("taxsur").Value = 1 Then
						PTaxRs = PTaxRs1
					Else
						If pRsTaxPlan.Fields("taxsur").Value = 3 Then
							PTaxRs = PTaxRs1
						End If
					End If
					pCC = 0
					pj = 1
					If pRsPartyMain.RecordCount > 0 Then pRsPartyMain.MoveFirst()
					' Accounts are matched by name, not code, so every type-20 party with the
					' plan's account name gets its own row. Columns: string2 'P', string3 date,
					' string1 account name, double1 party code, double2 taxable, double3 tax.
					While pRsPartyMain.EOF = False
						If pRsTaxPlan.Fields("tx").Value = pRsPartyMain.Fields("pname").Value Then
							pcon.Execute("INSERT INTO temp4(string2,string3,string1,double1,double2,double3)" &
							"values('P','" & P_Rs.Fields("sdate").Value & "','" & Replace(pRsTaxPlan.Fields("tx").Value & "", "'", "''") & "'," & pRsPartyMain.Fields("pcode").Value & "," & Format(Val(pTaxForNet), "########0.00") & "," & Format(Val(pCentTax1), "########0.00") & ")")
						End If
						pj = pj + 1
						pRsPartyMain.MoveNext()
					End While
				End If
				pRsTaxPlan.MoveNext()
			End While
			P_Rs.MoveNext()
		Loop
		' On a normal finish the progress window opened on the first record is closed before the
		' connection.
		SK_ModGlobal.pmsCloseProcess(pProcess)
		pcon.Close()
	End Sub

	
	''' <summary>
	''' Only Nothing and text holding a # are refused. Whether the text parses as a date is not
	''' checked here.
	''' </summary>
	Private Function RG_IsDateLiteralText(ByVal pValue As String) As Boolean
		Return pValue IsNot Nothing AndAlso pValue.IndexOf("#"c) < 0
	End Function

	''' <summary>
	''' February gives 29 when the year divides by 4 and 28 otherwise. Months 4, 6, 9 and 11 give
	''' 30, and every other value, including numbers outside 1 to 12, gives 31.
	''' </summary>
	Private Function RG_DaysInMonth(ByVal pMonth As Long, ByVal pYear As Long) As Long
		On Error Resume Next
		Dim perl As clsPmsErrorLog
		perl = New clsPmsErrorLog
		RG_DaysInMonth = 0
		Select Case pMonth
			Case 2
				If (pYear Mod 4) = 0 Then
					RG_DaysInMonth = 29
				Else
					RG_DaysInMonth = 28
				End If
			Case 4, 6, 9, 11
				RG_DaysInMonth = 30
			Case Else
				RG_DaysInMonth = 31
		End Select
		Exit Function
	End Function
	
End Class
