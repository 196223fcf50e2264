' Works out an account's balance as it stood at the start of a given date, counting from the
' financial year start held in the company table. It reads the party's opening debit and credit.
' It then runs two aggregate queries over the postings between the year start and the day before
' that date: one over trade documents (sales, purchases, transfers, debit and credit notes) and
' one over money, voucher, journal, footer and mjournal detail lines. Each query is a UNION ALL of
' subqueries that share eight column names, and each subquery fills only one of them, so the outer
' SUM gives one total per column. Those totals are added to or subtracted from the opening
' balance, and the result is returned.
Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
	''' <summary>
	''' The result is a Double boxed in Object. Totals on the debit side are added and totals on the
	''' credit side subtracted, so a positive value is a debit balance.
	''' </summary>
	Public Function MR_ReturnBalance_Org(ByVal acc As Integer, ByVal cdtt As Date, Optional ByRef showsale As Object = 1, Optional ByRef showtout As Object = 1, Optional ByVal constring As String = "", Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
		' With errors resumed, a failing open, query or field read does not stop the function.
		' Later lines run with whatever values were already set, and Double totals never assigned
		' stay at zero.
		On Error Resume Next
		Dim cbl As New ADODB.Connection
		' The connection is opened only when a connection string is passed, and every query below
		' runs on it.
		If constring <> "" Then cbl.Open(constring)
		Dim runTotal, balance, adjTotal, debitTotal, creditTotal, saleTotal, purchaseTotal, netTotal, billTotal, purAcTotal, openingBal, saleAcTotal2, otherTotal, purTotal, saleAcTotal As Double
		Dim purSql, TySql, trOutSql, debitSql, accType, trInSql, adjSql, creditSql, purAcSql, trInAcSql, debitAcSql, purAdjSql, creditAcSql, saleAcSql, trOutAcSql As String
		Dim sdt, tdt As Date
		Dim rs8 As ADODB.Recordset
		Dim rs2 As New ADODB.Recordset
		runTotal = 0
		saleTotal = 0
		netTotal = 0
		purchaseTotal = 0
		balance = 0
		billTotal = 0
		openingBal = 0
		Dim rs5 As ADODB.Recordset
		Dim rs3 As New ADODB.Recordset
		' acc is the party code; this row supplies the accounttype and the opening debit and
		' credit columns.
		TySql = "select * from party where pcode =" & acc & ""
		rs3.Open(TySql, cbl, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		accType = rs3.Fields("accounttype").Value
		
		' tdt is the day before cdtt, so postings dated cdtt itself are left out. For cdtt 15
		' April the range ends on 14 April, and the result is the balance brought into that day.
		tdt = DateAdd("d", -1, cdtt)
		Dim rs6 As New ADODB.Recordset
		TySql = "SELECT yearfrom, yearto,prefix From company"
		If rs6.State = 1 Then rs6.Close()
		rs6.Open(TySql, cbl, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' sdt is the first day of the financial year, taken from the first company row.
		sdt = rs6.Fields("yearfrom").Value
		rs6.Close()
		' The opening balance is debit minus credit; for example, dropening 1000 and cropening 200
		' give 800.
		openingBal = rs3.Fields("dropening").Value - rs3.Fields("cropening").Value
		' For account code 4, the valued opening stock (quantity plus free quantity, times
		' purchase rate, summed over the table) is added, after Format rounds it to two places.
		' The IsNumeric check skips the Null sum that an empty table returns.
		If acc = 4 Then
			rs8 = New ADODB.Recordset
			TySql = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
			If rs8.State = 1 Then rs8.Close()
			rs8.Open(TySql, cbl, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			If IsNumeric(rs8.Fields("ss2").Value) Then
				openingBal = openingBal + Format(rs8.Fields("ss2").Value, "#########0.00")
			End If
		End If
		' If cdtt falls on or before the year start, there is no period to scan, so the opening
		' balance is returned as it is.
		If sdt >= cdtt Then
			balance = openingBal
			MR_ReturnBalance_Org = balance
			Exit Function
		End If
		purAcTotal = 0
		saleAcTotal2 = 0
		' For account 6, fnd decides which source fills puractot227: the purchase other-adjustment
		' or the debit notes' amount less discount.
		Dim fnd As Boolean = False
		' Dates are written MM-dd-yyyy, whatever the machine's short date layout, because Jet
		' reads a #..# literal month first. Every query below builds its dates the same way.
		adjSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,iif(sum(purchase.otheradj)>0,sum(purchase.otheradj),sum(purchase.otheradj)*(-1) )as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from purchase where sdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & acc & "=6"
		rs2 = Nothing
		rs2 = New ADODB.Recordset
		rs2.Open(adjSql, cbl, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If rs2.State = 1 Then
			' An aggregate query returns one row even when nothing matches, so it is the Null
			' check, not RecordCount, that shows an adjustment exists.
			If rs2.RecordCount > 0 Then
				If Not IsDBNull(rs2.Fields("puractot227").Value) Then
					fnd = True
				End If
			End If
		End If
		
		' The party's accounttype is pasted in as a literal, so these party subqueries match only
		' for account types 1 and 2. Sales, transfers out and debit notes for the party fill
		' billtot, which is added to the balance.
		TySql = "select sum(sale.gross) as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from sale where invdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & rs3.Fields("accounttype").Value & " in(1,2)  and pcode = " & LTrim(Str(acc))
		trOutSql = "select sum(transferout.gross) as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from transferout where invdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & rs3.Fields("accounttype").Value & " in(1,2) and  postinginaccount = true and pcode = " & LTrim(Str(acc))
		debitSql = "select sum(debit.gross) as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from debit where creditdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & rs3.Fields("accounttype").Value & " in(1,2) and postinginaccount = true and pcode = " & LTrim(Str(acc))
		' Purchases, transfers in and credit notes for the party fill purtot, which is later
		' subtracted.
		purSql = "select '0.00' as billtot,sum(purchase.invamt) as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from purchase where sdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & rs3.Fields("accounttype").Value & " in(1,2) and pcode = " & LTrim(Str(acc))
		trInSql = "select '0.00' as billtot,sum(transferin.invamt) as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from transferin where sdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & rs3.Fields("accounttype").Value & " in(1,2) and postinginaccount = true and pcode = " & LTrim(Str(acc))
		creditSql = "select '0.00' as billtot,sum(credit.gross) as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from credit where creditdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & rs3.Fields("accounttype").Value & " in(1,2) and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true"
		' For account 2, purchase and posted transfer-in values (total plus excise and kot
		' amounts, less product discount) go into puractot, which is added to the balance.
		purAcSql = "select '0.00' as billtot,'0.00' as purtot,sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from purchase where sdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & acc & "=2"
		trInAcSql = "select '0.00' as billtot,'0.00' as purtot,sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from transferin where sdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=2"
		' When fnd is set, the debit-note subquery yields only zero placeholders, so puractot227
		' carries the purchase adjustment alone. Otherwise it carries the debit notes' amount less
		' discount, and the adjustment subquery, the same query as above, sums to Null.
		If fnd = True Then
			debitAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from debit where creditdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=6"
		Else
			debitAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,sum(debit.amount-debit.lessdiscount) as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from debit where creditdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=6"
		End If
		purAdjSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,iif(sum(purchase.otheradj)>0,sum(purchase.otheradj),sum(purchase.otheradj)*(-1) )as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from purchase where sdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & acc & "=6"
		' For account 7, credit notes' amount less discount go into saleactot. For account 3, sale
		' and posted transfer-out totals less product discounts go into saleactot236.
		creditAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,sum(credit.amount - credit.lessdiscount) as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from credit where creditdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=7"
		saleAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,sum(sale.total-sale.prodwisediscount) as saleactot236,'0.00' as mf1,'0.00' as mt from sale where invdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and " & acc & "=3"
		trOutAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,sum(transferout.total-prodwisediscount) as saleactot236,'0.00' as mf1,'0.00' as mt from transferout where invdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=3"
		' TySql still holds the sales query built above, so it must be wrapped here before it is
		' reassigned. The outer select sums each column over all thirteen subqueries and renames
		' the columns with the 1 or 2 suffix that is read below.
		TySql = "select sum(billtot) as billtot1,sum(purtot) as purtot1,sum(puractot) as puractot1,sum(puractot227) as puractot2,sum(saleactot) as saleactot1,sum(saleactot236) as saleactot2,sum(mf1) as mf11,sum(mt) as mt1 from( " & TySql & vbCr & " UNION all " & vbCr & trOutSql & vbCr & " UNION all " & vbCr & debitSql & vbCr & " UNION all " & vbCr & purSql & vbCr & " UNION all " & vbCr & trInSql & vbCr & " UNION all " & vbCr & creditSql & vbCr & " UNION all " & vbCr & purAcSql & vbCr & " UNION all " & vbCr & trInAcSql & vbCr & " UNION all " & vbCr & debitAcSql & vbCr & " UNION all " & vbCr & purAdjSql & vbCr & " UNION all " & vbCr & creditAcSql & vbCr & " UNION all " & vbCr & saleAcSql & vbCr & " UNION all " & vbCr & trOutAcSql & ")"
		rs2 = Nothing
		rs2 = New ADODB.Recordset
		rs2.Open(TySql, cbl, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' The same variables are now reused for money, voucher, journal, footer and mjournal
		' detail lines. The first five subqueries sum credit amounts into mf1 and the next five
		' sum debit amounts into mt, for lines whose pcode is acc within the period.
		TySql = "Select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(moneydetail.cramount) as mf1,'0.00' as mt from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
		trOutSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(voucherdetail.cramount) as mf1,'0.00' as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
		debitSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(journaldetail.cramount) as mf1,'0.00' as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
		purSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(footerdetail.cramount) as mf1,'0.00' as mt from footerdetail where (mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
		trInSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(mjournaldetail.cramount) as mf1,'0.00' as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
		creditSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(moneydetail.dramount) as mt from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
		purAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(voucherdetail.dramount) as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
		trInAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(journaldetail.dramount) as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
		debitAcSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(footerdetail.dramount) as mt from footerdetail where (mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
		purAdjSql = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(mjournaldetail.dramount) as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(sdt, "MM-dd-yyyy") & "# and #" & Format(tdt, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
		' This union has ten subqueries; its outer sums give mf11 for credits and mt1 for debits.
		TySql = "select sum(billtot) as billtot1,sum(purtot) as purtot1,sum(puractot) as puractot1,sum(puractot227) as puractot2,sum(saleactot) as saleactot1,sum(saleactot236) as saleactot2,sum(mf1) as mf11,sum(mt) as mt1 from( " & TySql & vbCr & " UNION all " & vbCr & trOutSql & vbCr & " UNION all " & vbCr & debitSql & vbCr & " UNION all " & vbCr & purSql & vbCr & " UNION all " & vbCr & trInSql & vbCr & " UNION all " & vbCr & creditSql & vbCr & " UNION all " & vbCr & purAcSql & vbCr & " UNION all " & vbCr & trInAcSql & vbCr & " UNION all " & vbCr & debitAcSql & vbCr & " UNION all " & vbCr & purAdjSql & ")"
		rs5 = Nothing
		rs5 = New ADODB.Recordset
		rs5.Open(TySql, cbl, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		
		' A Null sum leaves the matching total at its default zero, so a column with no postings
		' adds nothing.
		If rs2.State = 1 Then
			If rs2.RecordCount > 0 Then
				If Not IsDBNull(rs2.Fields("billtot1").Value) Then
					billTotal = Val(rs2.Fields("billtot1").Value)
				End If
				If Not IsDBNull(rs2.Fields("purtot1").Value) Then
					purTotal = Val(rs2.Fields("purtot1").Value)
				End If
				If Not IsDBNull(rs2.Fields("puractot1").Value) Then
					purAcTotal = Val(rs2.Fields("puractot1").Value)
				End If
				If Not IsDBNull(rs2.Fields("puractot2").Value) Then
					adjTotal = Val(rs2.Fields("puractot2").Value)
				End If
				If Not IsDBNull(rs2.Fields("saleactot1").Value) Then
					saleAcTotal = Val(rs2.Fields("saleactot1").Value)
				End If
				If Not IsDBNull(rs2.Fields("saleactot2").Value) Then
					saleAcTotal2 = Val(rs2.Fields("saleactot2").Value)
				End If
			End If
		End If
		' creditTotal comes from the detail lines' credit amounts and debitTotal from their debit
		' amounts.
		If rs5.State = 1 Then
			If rs5.RecordCount > 0 Then
				If Not IsDBNull(rs5.Fields("mf11").Value) Then
					creditTotal = Val(rs5.Fields("mf11").Value)
				End If
				If Not IsDBNull(rs5.Fields("mt1").Value) Then
					debitTotal = Val(rs5.Fields("mt1").Value)
				End If
			End If
		End If
		' The debit side holds detail debits, party bills, account 2 purchases, account 7 credit
		' notes and the opening balance. The credit side holds detail credits, party purchases,
		' account 3 sales, otherTotal and the puractot227 total. Example: opening 800, bills 500
		' and credits 300 give 1000.
		balance = Val(debitTotal) + Val(billTotal) + Val(purAcTotal) + Val(saleAcTotal) + Val(openingBal) - (Val(creditTotal) + Val(purTotal) + Val(saleAcTotal2) + Val(otherTotal) + Val(adjTotal))
		If cbl.State = 1 Then cbl.Close()
		MR_ReturnBalance_Org = balance
	End Function
End Class
