' Works out the running balance of one tax account over a date range. It starts from the party's
' opening balance, or returns only that opening when the financial year begins after the end date.
' To that it adds the tax on purchase, transfer-in and credit-note lines and the debits from
' money, voucher, journal and mjournal entries. It subtracts the tax on sale, transfer-out and
' debit-note lines and the credits from the same entry tables. Each line's tax comes from
' MR_TaxCal_ORG, which receives the caller's parameter and tax plan recordsets unchanged.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4
	Public Function MR_ReturnTaxBalance_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal xMypara328 As ADODB.Recordset, ByVal mytxpln2 As ADODB.Recordset, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
		' A connection or query that cannot open raises to the caller. A missing company row, a
		' NULL opening or a NULL field of a bill line is skipped.
		On Error GoTo 0
		Dim clsPmsErrorLogobj As New clsPmsErrorLog
		' The connection is closed only at the three exit points that reach a close, so every
		' early return must close it first.
		Dim db As New ADODB.Connection
		db.Open(constring)
		' dt and df bound every date filter below: dt is first the year start and then the period
		' start, and df is the period end.
		Dim dt As Date
		Dim df As Date
		Dim mscon As Object
		Dim msdonecom As Object
		Dim rs As New Recordset
		Dim mcount As Integer = 0
		Dim pfrom As Double
		Dim presult As Double
		Dim ppfrom As Double
		Dim pvat As Double
		Dim pcst As Double
		Dim tot As Double
		Dim dblExcise As Double
		' mstot, mpurch, mgrettot and mdebittot hold Object sums so that the Format strings added
		' to them combine as numbers under Option Strict Off.
		Dim mstot As Object
		Dim openingbal As Object
		Dim mstring As String
		Dim rs1 As New Recordset
		Dim rs2 As New Recordset
		Dim rs5 As New Recordset
		Dim rs6 As New Recordset
		Dim rs7 As New Recordset
		Dim rs8 As New Recordset
		Dim rs9 As New Recordset
		Dim rs10 As New Recordset
		Dim rs11 As New Recordset
		Dim rs12 As New Recordset
		Dim rs13 As New Recordset
		Dim rs16 As New Recordset
		Dim rs17 As New Recordset
		pfrom = 0
		presult = 0
		pvat = 0
		pcst = 0
		tot = 0
		mstot = 0
		openingbal = 0

		' With a party recordset supplied, the code filters a clone of it to the account's pcode,
		' and the Filter goes on the copy rather than on the caller's recordset object; otherwise
		' the party row is queried directly.
		If IsNothing(xMytablep333) = False Then
			If rs16.State = 1 Then
				rs16.Close()
			End If
			rs16 = Nothing
			rs16 = New Recordset
			rs16 = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
			rs16.Filter = "pcode =" & acc
		Else
			mstring = "select * from party where pcode=" & acc & " order by pname"
			If rs16.State = 1 Then
				rs16.Close()
			End If
			rs16 = Nothing
			rs16 = New Recordset
			rs16.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		End If

		' A supplied company recordset is cloned unfiltered; only the current row's yearfrom is
		' read from it.
		If IsNothing(xMytablec11000) = False Then
			If rs17.State = 1 Then
				rs17.Close()
			End If
			rs17 = Nothing
			rs17 = New Recordset
			rs17 = xMytablec11000.Clone(ADODB.LockTypeEnum.adLockUnspecified)
		Else

			mstring = "select * from company"
			If rs17.State = 1 Then
				rs17.Close()
			End If
			rs17 = Nothing
			rs17 = New Recordset
			rs17.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		End If


		' An account with no party row ends here without assigning a result, so the caller
		' receives Nothing rather than a formatted amount.
		If rs16.RecordCount <= 0 Then
			If db.State = 1 Then
				db.Close()
				db = Nothing
			End If
			Exit Function
		End If


		df = cdtt2
		On Error Resume Next
		' When the company row is missing, dt keeps its default minimum date, so the year-start
		' test below fails and the full calculation runs.
		dt = CDate(rs17.Fields("yearfrom").value)
		' Opening balance is debit minus credit, so a debit opening counts as positive, the same
		' sign as payments and input tax in the total.
		openingbal = rs16.Fields("dropening").value - rs16.Fields("cropening").value
		On Error GoTo 0
		' Example: with yearfrom 01-04 and cdtt2 31-03 of that same year, the range ends before
		' the year begins, and the result is the opening balance alone, such as "100.00".
		If dt > cdtt2 Then
			tot = openingbal
			If db.State = 1 Then
				db.Close()
				db = Nothing
			End If
			MR_ReturnTaxBalance_ORG = Format(tot, "#########0.00")
			Exit Function
		Else
			dt = cdtt
		End If

		Dim mpurch As Object
		Dim morgmrp As Object
		Dim mexp As Object
		Dim dblMrp As Double
		' Every tax and entry total starts at zero, so a section with no matching rows adds
		' nothing to the final sum.
		mpurch = 0
		mexp = 0
		' Each date literal is written #mm-dd-yyyy#, whatever the machine's short date layout.
		' Only detail lines whose tax name is mapped to this account in taxplan are counted.
		mstring = "select purchasedetail.* from  purchasedetail where sno in (select purchase.sno from  purchase where " & "sdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and " & " taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
		If rs5.State = 1 Then
			rs5.Close()
		End If
		rs5 = Nothing
		rs5 = New Recordset
		rs5.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' Errors are suppressed only inside the row loops; each query is opened with error
		' trapping off, so a bad query still raises.
		On Error Resume Next
		While rs5.EOF <> True
			Dim mtaxpr As String
			mtaxpr = rs5.Fields("taxper").value
			' Resetting morgmrp to 0 before the read means that, if the read fails, the previous
			' row's value does not carry over and the mrp column is used instead.
			morgmrp = 0
			morgmrp = rs5.Fields("orgmrp").value
			If morgmrp <> 0 Then
				dblMrp = CDbl(morgmrp)
			Else
				dblMrp = CDbl(rs5.Fields("mrp").value)
			End If
			' Purchase tax is computed on purchaserate with excise and CST suffered passed
			' together as one amount; the result is rounded to two decimals before it is added, so
			' 3.456 adds 3.46.
			mexp = MR_TaxCal_ORG(rs5.Fields("purchaserate").value, dblMrp, rs5.Fields("qtybilled").value, rs5.Fields("qtyfree").value, rs5.Fields("discountper").value, mtaxpr, rs5.Fields("excise").value + rs5.Fields("cstsuffered").value, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
			mpurch = mpurch + CDbl(Format(mexp, "#########0.00"))
			rs5.MoveNext()
		End While
		mexp = 0
		' Unlike purchases, transfer-ins are counted only when their header is flagged
		' postinginaccount.
		mstring = "select transferindetail.* from  transferindetail where sno in (select transferin.sno from  transferin where " & "sdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "# and postinginaccount=true ) and " & " taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
		If rs5.State = 1 Then
			rs5.Close()
		End If
		rs5 = Nothing
		rs5 = New Recordset
		On Error GoTo 0
		rs5.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		On Error Resume Next
		While rs5.EOF <> True
			Dim mtaxpr As String
			mtaxpr = rs5.Fields("taxper").value
			morgmrp = 0
			morgmrp = rs5.Fields("orgmrp").value
			If morgmrp <> 0 Then
				dblMrp = CDbl(morgmrp)
			Else
				dblMrp = CDbl(rs5.Fields("mrp").value)
			End If
			mexp = MR_TaxCal_ORG(rs5.Fields("purchaserate").value, dblMrp, rs5.Fields("qtybilled").value, rs5.Fields("qtyfree").value, rs5.Fields("discountper").value, mtaxpr, rs5.Fields("excise").value + rs5.Fields("cstsuffered").value, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
			mpurch = mpurch + CDbl(Format(mexp, "#########0.00"))
			rs5.MoveNext()
		End While
		mexp = 0
		' Sales tax goes into mstot, the output side of the balance, and uses the sale rate, the
		' original rate and the combined disfornet and discountrs discount.
		mstring = "select saledetail.* from  saledetail where invno in (select sale.invno from  sale where " & "invdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "# ) and " & " taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
		If rs12.State = 1 Then
			rs12.Close()
		End If
		rs12 = Nothing
		rs12 = New Recordset
		On Error GoTo 0
		rs12.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		On Error Resume Next
		While rs12.EOF <> True
			morgmrp = 0
			morgmrp = rs12.Fields("orgmrp").value
			If morgmrp <> 0 Then
				dblMrp = CDbl(morgmrp)
			Else
				dblMrp = CDbl(rs12.Fields("mrp").value)
			End If
			mexp = MR_TaxCal_ORG(rs12.Fields("rate").value, dblMrp, rs12.Fields("quantity").value, rs12.Fields("freequantity").value, rs12.Fields("discountper").value, rs12.Fields("taxper").value, dblExcise, acc, 0, rs12.Fields("disfornet").value + rs12.Fields("discountrs").value, xMypara328, mytxpln2, rs12.Fields("orgrate").value, 0, 0, constring)
			mstot = mstot + CDbl(Format(mexp, "#########0.00"))
			rs12.MoveNext()
		End While
		mexp = 0
		' Transfer-outs follow the sales calculation but are limited to headers flagged
		' postinginaccount.
		mstring = "select transferoutdetail.* from  transferoutdetail where invno in (select transferout.invno from  transferout where " & "invdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "# and postinginaccount=true) and " & " taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
		If rs12.State = 1 Then
			rs12.Close()
		End If
		rs12 = Nothing
		rs12 = New Recordset
		On Error GoTo 0
		rs12.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		On Error Resume Next
		While rs12.EOF <> True
			morgmrp = 0
			morgmrp = rs12.Fields("orgmrp").value
			If morgmrp <> 0 Then
				dblMrp = CDbl(morgmrp)
			Else
				dblMrp = CDbl(rs12.Fields("mrp").value)
			End If
			mexp = MR_TaxCal_ORG(rs12.Fields("rate").value, dblMrp, rs12.Fields("quantity").value, rs12.Fields("freequantity").value, rs12.Fields("discountper").value, rs12.Fields("taxper").value, dblExcise, acc, 0, rs12.Fields("disfornet").value + rs12.Fields("discountrs").value, xMypara328, mytxpln2, rs12.Fields("orgrate").value, 0, 0, constring)
			mstot = mstot + CDbl(Format(mexp, "#########0.00"))
			rs12.MoveNext()
		End While
		Dim vpurrate As Double
		Dim msch As Object
		Dim mgrett12 As Object
		Dim mgrettot As Object
		Dim mdebittot As Object
		Dim mblqty As Object
		Dim tmpschem1 As Object
		Dim mplus As Object
		mgrettot = 0
		mgrett12 = 0
		' Credit-note lines are matched on taxtype, not taxper, and their tax lands on the input
		' side through mgrettot.
		mstring = "select creditdetail.*  from  creditdetail where creditno in (select credit.creditno  from  credit where " & "creditdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
		If rs12.State = 1 Then
			rs12.Close()
		End If
		rs12 = Nothing
		rs12 = New Recordset
		On Error GoTo 0
		rs12.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		On Error Resume Next
		While rs12.EOF <> True
			' Statuses F, B and E tax the scheme-adjusted purchase rate, while P taxes only the
			' difference rate2 minus rate1.
			If rs12.Fields("status").value = "F" Or rs12.Fields("status").value = "B" Or rs12.Fields("status").value = "E" Then
				msch = rs12.Fields("scheme").value
				If msch = "" Then
					vpurrate = rs12.Fields("rate1").value * rs12.Fields("quantity").value
				Else
					' A scheme such as "10+2" splits at the plus sign: tmpschem1 is 3, the paid
					' part is 10 and the free part is 2, so mplus is 12.
					tmpschem1 = InStr(msch, "+")
					mblqty = Len(LTrim(RTrim(msch)))
					Dim dbltmpschem1 As Double
					dbltmpschem1 = CDbl(Format(Val(Mid(msch, 1, tmpschem1 - 1)), "########0.00"))
					Dim dbltmpschem2 As Double
					dbltmpschem2 = CDbl(Format(Val(Mid(msch, tmpschem1 + 1, mblqty)), "#######0.00"))
					mplus = dbltmpschem1 + dbltmpschem2
					If mplus <> 0 Then
						' The paid share of rate1 spread over paid plus free units: with rate1 60
						' and scheme 10+2, vpurrate per unit is 10*60/12 = 50, and ppfrom comes
						' back to 50 after dividing by quantity.
						vpurrate = ((dbltmpschem1 * rs12.Fields("rate1").value) / mplus) * rs12.Fields("quantity").value
					Else
						' A scheme whose parts add to zero gives a zero rate, which avoids
						' dividing by mplus.
						vpurrate = 0
					End If
				End If
				ppfrom = vpurrate / rs12.Fields("quantity").value
			ElseIf rs12.Fields("status").value = "P" Then
				ppfrom = rs12.Fields("rate2").value - rs12.Fields("rate1").value
			End If
			morgmrp = 0
			morgmrp = rs12.Fields("orgmrp").value
			If morgmrp <> 0 Then
				dblMrp = CDbl(morgmrp)
			Else
				dblMrp = CDbl(rs12.Fields("mrp").value)
			End If
			mgrett12 = 0
			mgrett12 = MR_TaxCal_ORG(ppfrom, dblMrp, rs12.Fields("quantity").value, rs12.Fields("quantityfree").value, rs12.Fields("discountper").value, rs12.Fields("taxtype").value, 0, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
			' Zero results are skipped; any other result is rounded to two decimals before it is
			' added.
			If mgrett12 <> 0 Then
				mgrettot = mgrettot + CDbl(Format(mgrett12, "#########0.00"))
			End If
			rs12.MoveNext()
		End While

		mdebittot = 0
		mgrett12 = 0
		' Debit-note lines use the same rate rules as credit notes, but their tax goes to
		' mdebittot, the output side.
		mstring = "select debitdetail.*  from  debitdetail where creditno in (select debit.creditno  from  debit where " & "creditdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
		If rs12.State = 1 Then
			rs12.Close()
		End If
		rs12 = Nothing
		rs12 = New Recordset
		On Error GoTo 0
		rs12.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		On Error Resume Next
		mcount = 0
		While rs12.EOF <> True
			If rs12.Fields("status").value = "F" Or rs12.Fields("status").value = "B" Or rs12.Fields("status").value = "E" Then
				msch = rs12.Fields("scheme").value
				If msch = "" Then
					vpurrate = rs12.Fields("rate1").value * rs12.Fields("quantity").value
				Else
					tmpschem1 = InStr(msch, "+")
					mblqty = Len(LTrim(RTrim(msch)))
					Dim dbltmpschem1 As Double
					' Here the scheme parts are taken by Val without two-decimal rounding, unlike
					' the credit-note loop.
					dbltmpschem1 = Val(Mid(msch, 1, tmpschem1 - 1))
					Dim dbltmpschem2 As Double
					dbltmpschem2 = Val(Mid(msch, tmpschem1 + 1, mblqty))
					mplus = dbltmpschem1 + dbltmpschem2
					If mplus <> 0 Then
						vpurrate = ((dbltmpschem1 * rs12.Fields("rate1").value) / mplus) * rs12.Fields("quantity").value
					Else
						vpurrate = 0
					End If
				End If
				ppfrom = vpurrate / rs12.Fields("quantity").value
			ElseIf rs12.Fields("status").value = "P" Then
				ppfrom = rs12.Fields("rate2").value - rs12.Fields("rate1").value
			End If
			morgmrp = 0
			morgmrp = rs12.Fields("orgmrp").value
			If morgmrp <> 0 Then
				dblMrp = CDbl(morgmrp)
			Else
				dblMrp = CDbl(rs12.Fields("mrp").value)
			End If
			mgrett12 = MR_TaxCal_ORG(ppfrom, dblMrp, rs12.Fields("quantity").value, rs12.Fields("quantityfree").value, rs12.Fields("discountper").value, rs12.Fields("taxtype").value, 0, acc, 0, 0, xMypara328, mytxpln2, 0, 0, 0, constring)
			If mgrett12 <> 0 Then
				mdebittot = mdebittot + CDbl(Format(mgrett12, "#########0.00"))
			End If
			rs12.MoveNext()
		End While
		Dim mmrec As Object
		Dim mmpay As Object
		Dim mvrec As Object
		Dim mvpay As Object
		Dim jmrec As Object
		Dim jmpay As Object
		Dim jvrec As Object
		Dim jvpay As Object
		Dim mvat As Object
		Dim mtaxin As Object
		Dim mcstin As Object
		Dim mtaxout As Object
		Dim mcstout As Object
		mscon = 0
		msdonecom = 0
		mvat = 0
		' Error trapping comes back on for the ledger sums, so a failing aggregate query raises to
		' the caller.
		On Error GoTo 0
		' Each aggregate returns one row whose sum is NULL when no detail row matches the account
		' in the period, hence the IsDBNull checks below.
		mstring = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs10.State = 1 Then
			rs10.Close()
		End If
		rs10 = Nothing
		rs10 = New Recordset
		rs10.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' Sum of dramount from money entries, read into mmpay and counted as a debit.
		mstring = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs11.State = 1 Then
			rs11.Close()
		End If
		rs11 = Nothing
		rs11 = New Recordset
		rs11.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' Voucher sums mirror the money pair: cramount is credit (mvrec) and dramount is debit
		' (mvpay).
		mstring = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs13.State = 1 Then
			rs13.Close()
		End If
		rs13 = Nothing
		rs13 = New Recordset
		rs13.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		mstring = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs1.State = 1 Then
			rs1.Close()
		End If
		rs1 = Nothing
		rs1 = New Recordset
		rs1.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' Journal and mjournal queries reuse the aliases vfromtot and vtotot; each sum is kept
		' apart because it goes into its own recordset.
		mstring = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs6.State = 1 Then
			rs6.Close()
		End If
		rs6 = Nothing
		rs6 = New Recordset
		rs6.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		mstring = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs2.State = 1 Then
			rs2.Close()
		End If
		rs2 = Nothing
		rs2 = New Recordset
		rs2.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		mstring = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs7.State = 1 Then
			rs7.Close()
		End If
		rs7 = Nothing
		rs7 = New Recordset
		rs7.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		mstring = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where " & "mdate between #" & Format(dt, "MM-dd-yyyy") & "# and #" & Format(df, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		If rs8.State = 1 Then
			rs8.Close()
		End If
		rs8 = Nothing
		rs8 = New Recordset
		rs8.Open(mstring, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

		' Each non-NULL sum is first formatted to two decimals and later turned back into a number
		' by CDbl.
		If IsDBNull(rs10.Fields("mfromtot").value) = True Then
			mmrec = 0
		Else
			mmrec = Format(rs10.Fields("mfromtot").value, "##########0.00")
		End If
		If IsDBNull(rs13.Fields("vfromtot").value) = True Then
			mvrec = 0
		Else
			mvrec = Format(rs13.Fields("vfromtot").value, "############0.00")
		End If
		If IsDBNull(rs11.Fields("mtotot").value) = True Then
			mmpay = 0
		Else
			mmpay = Format(rs11.Fields("mtotot").value, "############0.00")
		End If
		If IsDBNull(rs1.Fields("vtotot").value) = True Then
			mvpay = 0
		Else
			mvpay = Format(rs1.Fields("vtotot").value, "#########0.00")
		End If
		If IsDBNull(rs6.Fields("vfromtot").value) = True Then
			jvrec = 0
		Else
			jvrec = Format(rs6.Fields("vfromtot").value, "##########0.00")
		End If
		If IsDBNull(rs2.Fields("vtotot").value) = True Then
			jvpay = 0
		Else
			jvpay = Format(rs2.Fields("vtotot").value, "############0.00")
		End If
		If IsDBNull(rs7.Fields("vfromtot").value) = True Then
			jmrec = 0
		Else
			jmrec = Format(rs7.Fields("vfromtot").value, "############0.00")
		End If
		If IsDBNull(rs8.Fields("vtotot").value) = True Then
			jmpay = 0
		Else
			jmpay = Format(rs8.Fields("vtotot").value, "############0.00")
		End If
		' Debits minus credits: for example an opening of 100, purchase tax of 50, sales tax of 80
		' and a money receipt of 20 give 100+50-80-20 = 50. The terms mtaxin, mcstin, mtaxout and
		' mcstout are never assigned, and CDbl turns them into 0.
		tot = (CDbl(mmpay) + CDbl(mvpay) + CDbl(jvpay) + CDbl(jmpay) + CDbl(mtaxin) + CDbl(mcstin) + CDbl(openingbal) + CDbl(mvat) + CDbl(mgrettot) + CDbl(mpurch)) - (CDbl(mmrec) + CDbl(mvrec) + CDbl(jvrec) + CDbl(jmrec) + CDbl(mstot) + CDbl(mtaxout) + CDbl(mcstout) + CDbl(msdonecom) + CDbl(mscon) + CDbl(mdebittot))
		If db.State = 1 Then
			db.Close()
			db = Nothing
		End If
		' The result is returned as a string with two decimals and no thousands separators, such
		' as "50.00"; a debit balance is positive.
		MR_ReturnTaxBalance_ORG = Format(tot, "##########0.00")
	End Function
End Class
