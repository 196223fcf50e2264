Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft
Imports System.Math
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Partial Public Class PmsRenrevia4
	''' <summary>
	''' The result type depends on the path. It is a Double opening balance when the year start is
	''' after cdtt2, a string with two decimals after a full run, and nothing is set when the party
	''' is not found.
	''' </summary>
	Public Function MR_ReturnDiscountBalance_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
		' A connection or query that cannot open raises to the caller. A missing company row or a
		' NULL opening is skipped.
		On Error GoTo 0
		' Totals are declared as Object because each holds either the number 0 or the two-decimal
		' string that Format returns. CDbl in the final formula accepts both forms, so 0 and
		' "0.00" add up the same.
		Dim saletot, openingbal, mstring As Object
		Dim amtany As Object
		Dim wholesaletot, transferouttot, credittot, purchasecrtot, transferintot As Object
		Dim openingdrtot, openingcrtot, salecrtot, purchasetot, extradrtot, extracrtot As Object
		Dim moneydetailfromtot, voucherdetailfromtot, moneydetailtot, voucherdetailtot, journaldetailfromtot, journaldetailtot As Object
		Dim footerdetailfromtot, footerdetailtot, mjournaldetailfromtot, mjournaldetailtot As Object
		Dim errlog As New clsPmsErrorLog
		Dim connection As New ADODB.Connection
		' The connection opens before any input is checked. The year-start return and the final
		' return both close it before they leave.
		connection.Open(constring)
		Dim xstartdate2, datett As Date
		' Every query has its own recordset variable. Each is replaced by a fresh instance just
		' before its Open, so no variable is reopened while it is still open.
		Dim rsmjournaldetailtot As New ADODB.Recordset
		Dim rsmjournaldetailfromtot As New ADODB.Recordset
		Dim rsfooterdetailtot As New ADODB.Recordset
		Dim rsfooterdetailfromtot As New ADODB.Recordset
		Dim rsjournaldetailtot As New ADODB.Recordset
		Dim rsjournaldetailfromtot As New ADODB.Recordset
		Dim rsvoucherdetailtot As New ADODB.Recordset
		Dim rsvoucherdetailfromtot As New ADODB.Recordset
		Dim rsmoneydetailtot As New ADODB.Recordset
		Dim rsmoneydetailfromtot As New ADODB.Recordset
		Dim rspurchase As New ADODB.Recordset
		Dim rscrtable As New ADODB.Recordset
		Dim rswholesaletot As New ADODB.Recordset
		Dim rstransferintot As New ADODB.Recordset
		Dim rstransferouttot As New ADODB.Recordset
		Dim rspurchasecr As New ADODB.Recordset
		Dim rssale As New ADODB.Recordset
		Dim rssalecr As New ADODB.Recordset
		Dim rscompany As New ADODB.Recordset
		Dim rsaclist As New ADODB.Recordset
		Dim drsum As Double = 0
		Dim crsum As Double = 0
		Dim drfromsum As Double = 0
		Dim crfromsum As Double = 0
		' diffdrot carries the numeric balance on both return paths. The early path returns it as
		' a Double, while the full path passes it through Format first.
		Dim diffdrot As Double = 0
		' saletot and openingbal start at 0, so if the opening read below fails under On Error
		' Resume Next, CDbl still gets a number.
		saletot = 0
		openingbal = 0
		' When the caller supplies the party and company recordsets, neither table is queried
		' here, so only the posting queries run on this call's connection.
		If IsNothing(xMytablep333) = False Then
			rsaclist = Nothing
			rsaclist = New ADODB.Recordset
			' The clone starts on its first row, so once the filter is applied the party row for
			' acc is current for the opening read.
			rsaclist = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
			' The caller's party table is cloned so that this filter applies only here.
			rsaclist.Filter = "pcode =" & acc
		Else
			' acc is an Integer, so it goes into the SQL as a bare number without quotes.
			mstring = "select * from party where pcode=" & acc & " order by pname"
			rsaclist = Nothing
			rsaclist = New ADODB.Recordset
			' A static cursor makes RecordCount report the real row count for the check below. A
			' forward-only cursor would report -1, and the function would exit there.
			rsaclist.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		End If
		If IsNothing(xMytablec11000) = False Then
			rscompany = Nothing
			rscompany = New ADODB.Recordset
			rscompany = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
		Else
			mstring = "select * from company"
			rscompany = Nothing
			rscompany = New ADODB.Recordset
			rscompany.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		End If
		'open all tables

		If rsaclist.RecordCount <= 0 Then Exit Function
		' datett ends the range in every query below. xstartdate2 first holds the year start and
		' is then reused as the range start.
		datett = cdtt2
		' Only the first company row is read for the year start.
		On Error Resume Next
		' If the company table is empty or yearfrom is NULL, the read fails silently and
		' xstartdate2 keeps the default date. That date is far earlier than any real cdtt2, so the
		' full calculation runs.
		xstartdate2 = rscompany.Fields.Item("yearfrom").Value
		'opening balance
		openingbal = rsaclist.Fields.Item("dropening").Value - rsaclist.Fields.Item("cropening").Value
		' From here on, any failing Open or field read raises to the caller instead of being
		' skipped.
		On Error GoTo 0

		' When the financial year starts after the end date, no postings fall in range and only
		' the opening balance is returned.
		If xstartdate2 > cdtt2 Then
			'out of range
			diffdrot = CDbl(openingbal)
			' The connection is closed before the early return because each call opens its own
			' connection.
			If connection.State = 1 Then
				connection.Close()
				connection = Nothing
			End If
			' Example: dropening 500 and cropening 200, with a year start after cdtt2, return the
			' Double 300, not the string "300.00" that the full path gives.
			MR_ReturnDiscountBalance_ORG = diffdrot
			Exit Function
		End If

		'START DATE
		xstartdate2 = cdtt
		'discount

		If acc = 9 Then
			' The sale, transfer-out and wholesale sums read the column named here.
			amtany = "cashdiscount"
		End If

		'SALES DR

		mstring = "select sum(sale." + amtany + ") as billtot from  sale where invdate between " + "#" + Format(xstartdate2, "MM-dd-yyyy") + "#" + " and " + "#" + Format(datett, "MM-dd-yyyy") + "# "
		rssale = Nothing
		rssale = New ADODB.Recordset
		rssale.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'PURCHASE CR
		mstring = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "# "
		rspurchasecr = Nothing
		rspurchasecr = New ADODB.Recordset
		rspurchasecr.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'TRANSFEROUT DR
		mstring = "select sum(transferout." + amtany + ") as billtot from  transferout where invdate between " + "#" + Format(xstartdate2, "MM-dd-yyyy") + "#" + " and " + "#" + Format(datett, "MM-dd-yyyy") + "# and postinginaccount = true"
		rstransferouttot = Nothing
		rstransferouttot = New ADODB.Recordset
		rstransferouttot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'TRANSFERIN CR
		mstring = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "# and postinginaccount = true"
		rstransferintot = Nothing
		rstransferintot = New ADODB.Recordset
		rstransferintot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'WHOLESALE DR

		mstring = "select sum(wholesale." + amtany + ") as billtot from  wholesale where invdate between " + "#" + Format(xstartdate2, "MM-dd-yyyy") + "#" + " and " + "#" + Format(datett, "MM-dd-yyyy") + "#"
		rswholesaletot = Nothing
		rswholesaletot = New ADODB.Recordset
		rswholesaletot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'CREDIT BILLS 

		mstring = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "# and postinginaccount = true"
		rscrtable = Nothing
		rscrtable = New ADODB.Recordset
		rscrtable.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		' SUM over no matching rows returns Null, which counts as zero here.
		If IsDBNull(rssale.Fields.Item("billtot").Value) = True Then
			saletot = 0
		Else
			' Format turns the sum into a two-decimal string, for example 1234.5 becomes
			' "1234.50"; CDbl turns it back into a number for the total.
			saletot = Format(rssale.Fields.Item("billtot").Value, "#########0.00")
		End If
		' The patterns below differ in their count of # signs, but # only marks optional digits.
		' Format prints every integer digit and rounds to two decimals with any of them, so 2.456
		' becomes "2.46".
		If IsDBNull(rswholesaletot.Fields.Item("billtot").Value) = True Then
			wholesaletot = 0
		Else
			wholesaletot = Format(rswholesaletot.Fields.Item("billtot").Value, "#########0.00")
		End If
		If IsDBNull(rstransferouttot.Fields.Item("billtot").Value) = True Then
			transferouttot = 0
		Else
			transferouttot = Format(rstransferouttot.Fields.Item("billtot").Value, "##########0.00")
		End If
		If IsDBNull(rscrtable.Fields.Item("billtot").Value) = True Then
			credittot = 0
		Else
			credittot = Format(rscrtable.Fields.Item("billtot").Value, "##########0.00")
		End If
		If IsDBNull(rspurchasecr.Fields.Item("billtot").Value) = True Then
			purchasecrtot = 0
		Else
			purchasecrtot = Format(rspurchasecr.Fields.Item("billtot").Value, "#########0.00")
		End If
		If IsDBNull(rstransferintot.Fields.Item("billtot").Value) = True Then
			transferintot = 0
		Else
			transferintot = Format(rstransferintot.Fields.Item("billtot").Value, "#########0.00")
		End If
		'opening

		openingdrtot = 0
		' These stay zero; they enter the total below, but no query here sets them.
		openingcrtot = 0
		salecrtot = 0
		purchasetot = 0
		extradrtot = 0
		extracrtot = 0

		'SUMS OF MONEY

		mstring = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsmoneydetailfromtot = Nothing
		rsmoneydetailfromtot = New ADODB.Recordset
		rsmoneydetailfromtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		' The matching dramount sum over the same documents goes to the debit side. mtotot is
		' added in the final total, while mfromtot is subtracted.
		mstring = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsmoneydetailtot = Nothing
		rsmoneydetailtot = New ADODB.Recordset
		rsmoneydetailtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'SUMS OF VOUCHER

		mstring = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsvoucherdetailfromtot = Nothing
		rsvoucherdetailfromtot = New ADODB.Recordset
		rsvoucherdetailfromtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		mstring = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsvoucherdetailtot = Nothing
		rsvoucherdetailtot = New ADODB.Recordset
		rsvoucherdetailtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'SUMS OF JOURNAL DETAIL

		mstring = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsjournaldetailfromtot = Nothing
		rsjournaldetailfromtot = New ADODB.Recordset
		rsjournaldetailfromtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		mstring = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsjournaldetailtot = Nothing
		rsjournaldetailtot = New ADODB.Recordset
		rsjournaldetailtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'SUMS OF FOR EACH DEPARTMENT

		mstring = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsfooterdetailfromtot = Nothing
		rsfooterdetailfromtot = New ADODB.Recordset
		rsfooterdetailfromtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		mstring = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsfooterdetailtot = Nothing
		rsfooterdetailtot = New ADODB.Recordset
		rsfooterdetailtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		'SUMS OF mJOURNAL DETAIL

		mstring = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsmjournaldetailfromtot = Nothing
		rsmjournaldetailfromtot = New ADODB.Recordset
		rsmjournaldetailfromtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		mstring = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(xstartdate2, "MM-dd-yyyy") & "# and #" & Format(datett, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
		rsmjournaldetailtot = Nothing
		rsmjournaldetailtot = New ADODB.Recordset
		rsmjournaldetailtot.Open(mstring, connection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		' The alias read here must match the one in the query: mfromtot and mtotot for money,
		' vfromtot and vtotot for every other source. A wrong name raises, because errors are no
		' longer skipped.
		If IsDBNull(rsmoneydetailfromtot.Fields.Item("mfromtot").Value) = True Then
			moneydetailfromtot = 0
		Else
			moneydetailfromtot = Format(rsmoneydetailfromtot.Fields.Item("mfromtot").Value, "#########0.00")
		End If
		If IsDBNull(rsvoucherdetailfromtot.Fields.Item("vfromtot").Value) = True Then
			voucherdetailfromtot = 0
		Else
			voucherdetailfromtot = Format(rsvoucherdetailfromtot.Fields.Item("vfromtot").Value, "##########0.00")
		End If
		If IsDBNull(rsmoneydetailtot.Fields.Item("mtotot").Value) = True Then
			moneydetailtot = 0
		Else
			moneydetailtot = Format(rsmoneydetailtot.Fields.Item("mtotot").Value, "#########0.00")
		End If
		If IsDBNull(rsvoucherdetailtot.Fields.Item("vtotot").Value) = True Then
			voucherdetailtot = 0
		Else
			voucherdetailtot = Format(rsvoucherdetailtot.Fields.Item("vtotot").Value, "#########0.00")
		End If
		If IsDBNull(rsjournaldetailfromtot.Fields.Item("vfromtot").Value) = True Then
			journaldetailfromtot = 0
		Else
			journaldetailfromtot = Format(rsjournaldetailfromtot.Fields.Item("vfromtot").Value, "#########0.00")
		End If
		If IsDBNull(rsjournaldetailtot.Fields.Item("vtotot").Value) = True Then
			journaldetailtot = 0
		Else
			journaldetailtot = Format(rsjournaldetailtot.Fields.Item("vtotot").Value, "#########0.00")
		End If
		If IsDBNull(rsfooterdetailfromtot.Fields.Item("vfromtot").Value) = True Then
			footerdetailfromtot = 0
		Else
			footerdetailfromtot = Format(rsfooterdetailfromtot.Fields.Item("vfromtot").Value, "########0.00")
		End If
		If IsDBNull(rsfooterdetailtot.Fields.Item("vtotot").Value) = True Then
			footerdetailtot = 0
		Else
			footerdetailtot = Format(rsfooterdetailtot.Fields.Item("vtotot").Value, "#########0.00")
		End If
		If IsDBNull(rsmjournaldetailfromtot.Fields.Item("vfromtot").Value) = True Then
			mjournaldetailfromtot = 0
		Else
			mjournaldetailfromtot = Format(rsmjournaldetailfromtot.Fields.Item("vfromtot").Value, "#########0.00")
		End If
		If IsDBNull(rsmjournaldetailtot.Fields.Item("vtotot").Value) = True Then
			mjournaldetailtot = 0
		Else
			mjournaldetailtot = Format(rsmjournaldetailtot.Fields.Item("vtotot").Value, "#########0.00")
		End If

		'total oros ke theseon
		diffdrot = CDbl(moneydetailtot) + CDbl(voucherdetailtot) + CDbl(journaldetailtot) + CDbl(footerdetailtot) + CDbl(mjournaldetailtot) + CDbl(openingbal) + CDbl(openingdrtot) + CDbl(saletot) + CDbl(wholesaletot) + CDbl(transferouttot) - (CDbl(moneydetailfromtot) + CDbl(voucherdetailfromtot) + CDbl(journaldetailfromtot) + CDbl(footerdetailfromtot) + CDbl(mjournaldetailfromtot) + CDbl(salecrtot) + CDbl(purchasetot) + CDbl(openingcrtot) + CDbl(credittot) + CDbl(purchasecrtot) + CDbl(transferintot))
		' State 1 is adStateOpen. The connection is closed and released before the result is
		' formatted and returned.
		If connection.State = 1 Then
			connection.Close()
			connection = Nothing
		End If
		' The balance is the debit side minus the credit side. The debit side is the dramount
		' sums, the opening balance, and the sale, wholesale and transfer-out discounts. The
		' credit side is the cramount sums, credit notes, and the purchase and transfer-in
		' discounts. Example: opening 100, sale discount 20, purchase discount 5 gives 115,
		' returned as "115.00".
		MR_ReturnDiscountBalance_ORG = Format(diffdrot, "#########0.00")
	End Function

End Class
