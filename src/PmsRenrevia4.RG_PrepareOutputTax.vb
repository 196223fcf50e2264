' Writes rows of monthly GST output tax into the temp4 table for the period from P_Dt1 to P_Dt2.
' It first collects the tax accounts used on sales in that period. If there are any, it unions
' tax-bearing lines from sale, transfer-out, debit, reverse-charge purchase, voucher and journal
' details. For each line it walks the tax plan's components in order and inserts one row per
' matching type-20 party. Advance receipts from money and Mjournal are then added. Whenever a
' JK_ReSetProgressbar call returns True, the method jumps to CloseAll, which closes every open
' recordset and the connection.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4
	
	Public Sub RG_PrepareOutputTax(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
		' A connection or query that cannot open raises to the caller; a failing step while the
		' rows are worked out (a NULL field) is skipped.
		On Error GoTo 0
		
		Dim QryStr As Object
		Dim I1 As Object
		Dim QryStr1 As Object
		Dim QryStr2 As Object
		Dim QryStr3 As Object
		Dim QryStr4 As Object
		Dim QryStr5 As Object
		Dim QryStr6 As Object
		Dim QryStr7 As Object
		Dim amount As Object
		Dim discount As Object
		Dim etax As Object
		Dim tax As Object
		Dim qty As Object
		Dim Fqty As Object
		Dim Rate As Object
		Dim Tradediscount1 As Object
		Dim Tradediscount As Object
		Dim OrgMRP As Object
		Dim mrp1 As Object
		Dim taxo As Object
		Dim taxr As Object
		Dim TaxCal As Object
		Dim taxp As Object
		Dim otaxsd As Object
		Dim etaxo As Object
		Dim xtax As Object
		Dim taxsur, afterbefore, taxonrate, taxonfree, calculateon, lessper As Object
		Dim taxamt As Object
		Dim ftaxamt As Object
		Dim lessamt As Object
		Dim ovralldis As Object
		Dim discper As Object
		Dim LTax As Object
		Dim taxmp As Object
		Dim surtax As Object
		Dim sxtax As Object
		Dim res As Object
		Dim I As Object
		
		Dim errlog As New clsPmsErrorLog
		
		' Each date sits between # delimiters in every query, so a # inside either one would end
		' the date literal early. The method therefore returns before any connection is opened.
		If InStr(P_Dt1 & "", "#") > 0 Or InStr(P_Dt2 & "", "#") > 0 Then Exit Sub
		
		Dim PConnection As New ADODB.Connection
		PConnection.Open(constring)
		Dim M_Tablebill As New ADODB.Recordset
		Dim party1 As New ADODB.Recordset
		Dim Tax1 As New ADODB.Recordset
		Dim AccStr As String = ""
		Dim testqry As New ADODB.Recordset

		If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", True) Then GoTo CloseAll
		' Lists only the non-null posting accounts of tax plans that appear on sale details dated
		' in the period.
		QryStr = "SELECT  distinct taxplan.account FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN taxplan ON saledetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		testqry.Open(QryStr, PConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' Joins the account codes with commas for the IN clauses below. For example, accounts 101
		' and 205 give "101,205".
		While Not testqry.EOF
			If AccStr = "" Then
				AccStr = testqry.Fields("account").Value
			Else
				AccStr = AccStr & "," & testqry.Fields("account").Value
			End If
			testqry.MoveNext()
		End While
		' Only taxed sales decide whether anything is built. With none in the period, the other
		' sources are not read.
		If AccStr = "" Then
			GoTo AdvanceRows
		End If
		QryStr = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & AccStr & ")"
		party1.Open(QryStr, PConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		I1 = party1.Fields("qq").Value
		If party1.State = 1 Then party1.Close()
		' The account list is narrowed to parties of accounttype 20. Their names are later matched
		' against each tax component's account name, and their codes are written as double1.
		party1.Open("select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & AccStr & ") order by pcode", PConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		
		' Every source is aliased to the same thirteen columns in the same order, so that the
		' UNION ALL lines up. The debit query renames creditdate, taxtype, quantityfree and rate1.
		' The reverse-charge queries supply 0 for disfornet, discountrs, orgmrp and OrgRate.
		QryStr1 = "SELECT invdate, saledetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		QryStr2 = "SELECT invdate,transferoutdetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		QryStr3 = "SELECT creditdate as invdate,debitdetail.amount,discount,taxtype as taxper, quantity,quantityfree as freequantity, rate1 as  rate, discountper, 0 as disfornet , 0 as discountrs, orgmrp, mrp, OrgRate FROM debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno WHERE isnull(taxtype)=false and creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		' Reverse-charge purchases count only for invtype PUR with product category 0 or 1.
		' Vouchers and journals need service category 1 and voucherstate 2.
		QryStr4 = "SELECT purchase.sdate as invdate,purrevchargedetail.total AS amount,purrevchargedetail.discountamount AS discount,purrevchargedetail.taxplan AS taxper, quantity, purrevchargedetail.freequantity ,purrevchargedetail.purchaserate AS rate,purrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,purrevchargedetail.mrp,0 as  OrgRate FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno ) INNER JOIN product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and purrevchargedetail.invtype='PUR' and product.gstProdCategory in (0,1)"
		QryStr5 = "SELECT voucher.mdate as invdate,voucherrevchargedetail.total AS amount,voucherrevchargedetail.discountamount AS discount,voucherrevchargedetail.taxplan AS taxper, quantity, voucherrevchargedetail.freequantity ,voucherrevchargedetail.purchaserate AS rate,voucherrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,voucherrevchargedetail.mrp,0 as  OrgRate FROM (voucher INNER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) INNER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and voucherrevchargedetail.invtype='VHR' "
		QryStr6 = "SELECT Mjournal.mdate as invdate,mjournalrevchargedetail.total AS amount,mjournalrevchargedetail.discountamount AS discount,mjournalrevchargedetail.taxplan AS taxper, quantity, mjournalrevchargedetail.freequantity ,mjournalrevchargedetail.purchaserate AS rate,mjournalrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,mjournalrevchargedetail.mrp,0 as  OrgRate FROM (Mjournal INNER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) INNER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and mjournalrevchargedetail.invtype='MJRL'"
		QryStr7 = QryStr1 & " union all " & QryStr2 & " union all " & QryStr3 & " union all " & QryStr4 & " union all " & QryStr5 & " union all " & QryStr6
		M_Tablebill.Open(QryStr7, PConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' From here on, a statement that fails is passed over, and execution continues with the
		' next one.
		On Error Resume Next
		' The static cursor gives an exact count. With no detail lines, only advance receipts are
		' written.
		If M_Tablebill.RecordCount = 0 Then
			GoTo AdvanceRows
		End If
		While Not M_Tablebill.EOF
			If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", True) Then GoTo CloseAll
			amount = M_Tablebill.Fields("amount").Value
			' Val of ToString turns a NULL field into 0, because DBNull.ToString gives an empty
			' string.
			discount = Val(M_Tablebill.Fields("discount").Value.ToString)
			etax = 0
			tax = M_Tablebill.Fields("taxper").Value
			qty = M_Tablebill.Fields("quantity").Value
			Fqty = Val(M_Tablebill.Fields("freequantity").Value.ToString)
			Rate = M_Tablebill.Fields("rate").Value
			Tradediscount1 = M_Tablebill.Fields("discountper").Value
			Tradediscount = M_Tablebill.Fields("disfornet").Value + M_Tablebill.Fields("discountrs").Value
			OrgMRP = 0
			' The original MRP wins when it is non-zero. Otherwise the current MRP is used; for
			' example, orgmrp 0 and mrp 50 give mrp1 50.
			OrgMRP = M_Tablebill.Fields("orgmrp").Value
			If Not (Val(OrgMRP.ToString) = 0) Then
				mrp1 = Val(OrgMRP)
			Else
				mrp1 = Val(M_Tablebill.Fields("mrp").Value.ToString)
			End If
			If Tax1.State = 1 Then Tax1.Close()
			' Loads the components of this line's tax plan, trimmed and with quotes doubled. Each
			' component carries its account's party name as tx and the structure's GSTTYPE. They
			' are sorted by orderby so that earlier components feed later ones.
			Tax1.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(tax & "")), "'", "''") & "' order by orderby", PConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			' RG_GetSaleRate works out the rate from OrgRate, rate and the loaded tax recordset.
			' Rewinding afterwards starts the component loop at the first row, whatever position
			' the recordset was left at.
			Rate = RG_GetSaleRate(Val(M_Tablebill.Fields("orgrate").Value.ToString), Val(M_Tablebill.Fields("rate").Value.ToString), Tax1)
			
			If Tax1.RecordCount > 0 Then Tax1.MoveFirst()
			' These running totals cover only the current line, so components of one line never
			' carry into the next.
			taxo = 0
			taxr = 0
			TaxCal = 0
			taxp = 0
			otaxsd = 0
			etaxo = 0
			etax = 0
			xtax = 0
			surtax = 0
			
			While Not Tax1.EOF
				If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", True) Then GoTo CloseAll
				xtax = xtax + taxp
				taxsur = Tax1.Fields("taxsur").Value
				afterbefore = Tax1.Fields("afterbefore").Value
				taxonrate = Tax1.Fields("taxonrate").Value
				taxonfree = Tax1.Fields("taxonfree").Value
				calculateon = Tax1.Fields("calculateon").Value
				lessper = Tax1.Fields("lessperonamt").Value
				
				' percentage taxes calculating
				If taxonrate = 1 Then
					' For taxonrate 1, the base is the rate times the quantity, and free quantity
					' is included only when taxonfree is set. Rate 10, qty 5, free 1 with
					' taxonfree gives 60; a discountper of 5 then gives a discount of 3.
					If taxonfree = False Then
						taxamt = Rate * qty
						ftaxamt = Rate * qty
					Else
						taxamt = Rate * (qty + Fqty)
						ftaxamt = Rate * (qty + Fqty)
					End If
					If lessamt > 0 Then
						discount = lessamt
					Else
						discount = (ftaxamt * Tradediscount1) / 100
					End If
				Else
					If taxonrate = 2 Then
						If taxonfree = False Then
							taxamt = (mrp1 * qty)
						Else
							taxamt = (mrp1 * (qty + Fqty))
						End If
						discount = 0
					ElseIf taxonrate = 3 Then
						If taxonfree = False Then
							taxamt = ((100 / (100 + Val(Tax1.Fields("percent").Value))) * mrp1) * qty
						Else
							taxamt = ((100 / (100 + Val(Tax1.Fields("percent").Value))) * mrp1) * (qty + Fqty)
						End If
						discount = 0
					End If
				End If
				
				' Unless calculateon is 2, the tax already computed by earlier components of this
				' line is added to the base. A base of 100 after a 5% component becomes 105.
				If calculateon = 2 Then
					taxamt = taxamt
				Else
					taxamt = taxamt + taxp
				End If
				' lessperonamt lowers the base by a percentage; 105 with 10 gives 94.5.
				If lessper <> 0 Then taxamt = taxamt - ((taxamt * lessper) / 100)
				If taxonrate = 1 Then
					If ovralldis <> 0 Then taxamt = taxamt + (ovralldis * qty)
				End If
				If discper > 0 Then discount = discount - ((discount * discper) / 100)
				taxo = 0
				LTax = taxamt
				etaxo = LTax
				
				' A component with a negative percent computes nothing and inserts no row.
				If Val(Tax1.Fields("percent").Value) >= 0 Then
					' For taxsur 2, the percent is charged on tax rather than on the base. With
					' calculateon 2 it uses the first tax of the line (otaxsd); otherwise it uses
					' the running etax.
					If Tax1.Fields("taxsur").Value = 2 Then
						If calculateon = 2 Then
							etaxo = otaxsd
						Else
							etaxo = etax
						End If
					End If
					' With afterbefore 1, the discount is taken off before the percent is applied.
					' For example, etaxo 60, discount 3 and 12% give a tax of 6.84 on a taxable
					' amount of 57.
					If Tax1.Fields("afterbefore").Value = 1 Then
						taxmp = etaxo - discount
					Else
						taxmp = etaxo
					End If
					If Tax1.Fields("afterbefore").Value = 1 Then
						' A taxsur 3 component is tallied in surtax and sxtax and subtracted from
						' LTax. taxo stays at the 0 set above.
						If Tax1.Fields("taxsur").Value = 3 Then
							surtax = etax - surtax + ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							sxtax = sxtax + ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							LTax = LTax - ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
						Else
							etax = etax - surtax + ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							taxp = taxp + ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							taxo = ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							LTax = LTax + ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							taxr = etaxo - discount
						End If
					Else
						If Tax1.Fields("taxsur").Value = 3 Then
							surtax = etax - surtax + ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							sxtax = sxtax + ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
							LTax = LTax - ((etaxo - discount) * Tax1.Fields("percent").Value / 100)
						Else
							etax = etax - surtax + ((etaxo) * Tax1.Fields("percent").Value / 100)
							taxp = taxp + ((etaxo) * Tax1.Fields("percent").Value / 100)
							taxo = ((etaxo) * Tax1.Fields("percent").Value / 100)
							LTax = LTax + ((etaxo) * Tax1.Fields("percent").Value / 100)
							taxr = etaxo
						End If
					End If
					' otaxsd keeps the first non-zero tax of the line, for later taxsur 2
					' components with calculateon 2.
					If otaxsd = 0 Then
						otaxsd = taxp
					End If
					If Tax1.Fields("taxsur").Value = 1 Then
						etaxo = LTax
					ElseIf Tax1.Fields("taxsur").Value = 3 Then
						etaxo = LTax
					End If
					res = 0
					I = 1
					If party1.RecordCount > 0 Then party1.MoveFirst()
					' Scans every type-20 party and inserts a row for each one whose name equals
					' the component's account name. Parties that share a name each get their own
					' row.
					While Not party1.EOF
						If Tax1.Fields("tx").Value = party1.Fields("pname").Value Then
							' Each row holds 'S', the invoice date, the account name, the party
							' code, the taxable amount, the tax and the GSTTYPE. Amounts are
							' rounded to two places without separators, so 6.8412 is written as
							' 6.84.
							PConnection.Execute("INSERT INTO temp4(string2,string3,string1,double1,double2,double3,double4)values('S','" & M_Tablebill.Fields("invdate").Value & "','" & Replace(Tax1.Fields("tx").Value.ToString, "'", "''") & "'," & party1.Fields("pcode").Value & "," & Format(Val(taxr), "########0.00") & "," & Format(Val(taxo), "########0.00") & "," & Val(Tax1.Fields("gsttype").Value.ToString) & ")")
						End If
						I = I + 1
						party1.MoveNext()
					End While
				End If
				
				Tax1.MoveNext()
			End While
			
			M_Tablebill.MoveNext()
		End While
		
' Reached after all detail lines are done, or directly when there are no taxed sales or no detail
' lines.
AdvanceRows:
		If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", True) Then GoTo CloseAll
		' Advance receipts are read from both money and Mjournal. When GSTTYPE is not 1, the tax
		' is worked out as the amount × percent / 100, so 1000 at 18 gives 180. When GSTTYPE is 1,
		' the stored AdvanceTaxAmount is used instead.
		QryStr = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, (money.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		QryStr1 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, (Mjournal.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		QryStr2 = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, [money].AdvanceTaxAmount as taxamt  FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		QryStr3 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, Mjournal.AdvanceTaxAmount as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
		If M_Tablebill.State = 1 Then M_Tablebill.Close()
		' Errors are switched back on only while this query opens, so a failure here raises to the
		' caller. The inserts that follow again pass over failures.
		On Error GoTo 0
		M_Tablebill.Open(QryStr & " UNION ALL " & QryStr1 & " UNION ALL " & QryStr2 & " UNION ALL " & QryStr3, PConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		On Error Resume Next
		
		While Not M_Tablebill.EOF
			taxr = M_Tablebill.Fields("AdvanceTaxOnAmount").Value
			taxo = M_Tablebill.Fields("taxamt").Value
			' Advance rows leave double4 out of the insert column list, unlike the detail rows.
			PConnection.Execute("INSERT INTO temp4(string2,string3,string1,double1,double2,double3)values('S','" & M_Tablebill.Fields("mdate").Value & "','" & Replace(M_Tablebill.Fields("pname").Value.ToString, "'", "''") & "'," & M_Tablebill.Fields("pcode").Value & "," & Format(Val(taxr), "########0.00") & "," & Format(Val(taxo), "########0.00") & ")")
			If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", True) Then GoTo CloseAll
			M_Tablebill.MoveNext()
		End While
' Reached at the normal end or whenever a progress call returns True. Only objects whose State is
' 1 (open) are closed.
CloseAll:
		If testqry.State = 1 Then testqry.Close()
		If party1.State = 1 Then party1.Close()
		If Tax1.State = 1 Then Tax1.Close()
		If M_Tablebill.State = 1 Then M_Tablebill.Close()
		If PConnection.State = 1 Then PConnection.Close()
	End Sub
End Class
