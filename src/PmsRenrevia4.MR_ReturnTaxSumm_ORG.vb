' Computes a signed balance of ledger and tax amounts for a date range through ADODB and returns
' it as a two-decimal string. A party row matching the given code must exist, either in a filtered
' clone of a passed recordset or from a fresh query, before any sums are taken. The company's
' year-start date can cut the run short with zero. DC picks the side: 2 gathers credit entries of
' account-type-20 parties plus sale, posted transfer-out and posted debit-note tax; 1 gathers
' debit entries plus posted credit-note, purchase and posted transfer-in tax. One formula
' subtracts the credit group from the debit group.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
	''' <summary>
	''' cdtt and cdtt2 are the inclusive bounds of every BETWEEN filter. DC is compared late-bound,
	''' so any value other than 1 or 2 runs no sums and yields "0.00". The optional recordsets let a
	''' caller reuse loaded tables instead of querying again.
	''' </summary>
	Public Function MR_ReturnTaxSumm_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        'acc=purchase party 29-08-2008
        ' A connection or query that cannot open raises to the caller, so no total built from
        ' skipped sums is returned in its place. A missing company row is skipped.
        On Error GoTo 0
		Dim TotDR As Double
		Dim TotCR As Double
		Dim mtotot As Double
		Dim TotBA As Double
		Dim db As Double
		' mTOT is never changed from 0; it is both the early-return value and a term of the final
		' formula.
		Dim mTOT As Object
		Dim mfromtot As Object
        Dim vouchercr As Object
		Dim journalcr As Object
		Dim ss As Object
		Dim ltot As Object
		Dim moneydr, voucherdr, journaldr As Object
		Dim Tot10, Tot40 As Object
		Dim GED, ED40 As Object
		Dim Tax40, totccnt As Object
		Dim GCRCHARGEDt, FR As Object
		Dim lnn, lo As Object
		Dim PUROTHER As Object
		Dim co, cw As Object
		Dim s As Object
        Dim xdate As Date
		Dim xdate2 As Date
        Dim errlog As New PmsErrorLogNet.clsPmsErrorLog
		Dim CN3 As ADODB.Connection
		Dim Mytablep33 As New ADODB.Recordset
		Dim Mytablec11 As New ADODB.Recordset
		Dim Mytablepp18 As New ADODB.Recordset
		Dim Mytablepp13 As New ADODB.Recordset
		Dim Mytablejj13 As New ADODB.Recordset
		Dim Mytableqq7 As New ADODB.Recordset
		Dim Mytableqq5 As New ADODB.Recordset
		Dim Mytableqj5 As New ADODB.Recordset
		Dim Mytable5 As New ADODB.Recordset
		
		
		' One connection serves every query below and is closed on the two paths that reach a
		' return value.
		CN3 = New ADODB.Connection
		CN3.Open(constring)
		
        TotDR = 0.0#
        TotCR = 0.0#
        mtotot = 0.0#
        TotBA = 0.0#
        db = 0.0#
		ss = 0
		mTOT = 0
		
		' A clone gets its own cursor and Filter, so filtering by pcode here leaves the caller's
		' recordset unchanged.
		If IsNothing(xMytablep333) = False Then
			Mytablep33 = Nothing
			Mytablep33 = New ADODB.Recordset
			Mytablep33 = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
			Mytablep33.Filter = "pcode =" & acc
		Else
			'First Write SQL Stateement
			s = "select * from party where pcode=" & acc & " order by pname"
			Mytablep33 = Nothing
			Mytablep33 = New ADODB.Recordset
			Mytablep33.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		End If
		
		If IsNothing(xMytablec11000) = False Then
			Mytablec11 = Nothing
			Mytablec11 = New ADODB.Recordset
			Mytablec11 = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
		Else
			'First Write SQL Stateement
			s = "select * from company"
			Mytablec11 = Nothing
			Mytablec11 = New ADODB.Recordset
			Mytablec11.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		End If
		
		' acc only decides whether the function goes on; the sums below are not limited to this
		' party. With no matching row the function exits before any sum is taken.
		If Mytablep33.RecordCount <= 0 Then
			Exit Function
		End If
		
		xdate2 = cdtt2
		' Errors are suppressed only for this read; the first company row's yearfrom is taken.
		On Error Resume Next
		xdate = Mytablec11.Fields("yearfrom").Value
		On Error GoTo 0
		' A range starting before the financial year start returns Double 0, not the formatted
		' string the normal path returns.
		If xdate > cdtt Then
			db = mTOT
			If CN3.State = 1 Then
				CN3.Close()
				CN3 = Nothing
			End If
			MR_ReturnTaxSumm_ORG = db
			Exit Function
		End If
		
		' Each operand of the final formula is reset to 0 so a branch that does not set it adds
		' nothing.
		xdate = cdtt
		moneydr = 0
		voucherdr = 0
		journaldr = 0
		Tot10 = 0
		Tot40 = 0
		GED = 0
		ED40 = 0
		mfromtot = 0
		vouchercr = 0
		journalcr = 0
		ss = 0
		Tax40 = 0
		totccnt = 0
		GCRCHARGEDt = 0
		FR = 0
		lo = 0
		lnn = 0
		If DC = 2 Then
			'NOTE: NOW WE R CALLING MONEY PAID,VOUCHER MADE AND JOURNAL(only books) only
			s = "select sum(moneydetail.cramount) as mfromtot from " & " moneydetail where mno in (select [money].mno from " & " [money] where mdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "#) and pcode in (select party.pcode from " & " party where accounttype=20)"
			Mytablepp18 = Nothing
			Mytablepp18 = New ADODB.Recordset
			Mytablepp18.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			
			s = "select sum(voucherdetail.cramount) as vfromtot from " & " voucherdetail where mno in (select voucher.mno from " & " voucher where mdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "#) and pcode in (select party.pcode from " & " party where accounttype=20)"
			Mytablepp13 = Nothing
			Mytablepp13 = New ADODB.Recordset
			Mytablepp13.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'added on 08-12-09
            s = "select sum(journaldetail.cramount) as vfromtot from " & " journaldetail where mno in (select journal.mno from " & " journal where mdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "#) and pcode in (select party.pcode from " & " party where accounttype=20)"
            Mytablejj13 = Nothing
            Mytablejj13 = New ADODB.Recordset
            Mytablejj13.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            '----------------MONEY PAID AND VOUCHER MADE----AGAINST PURCHASE NOTE----AS SECOND PARTY ,NOT PURCHASE------------
            '************************************************************START*************************************************
            'When DC=2
            co = 0
            cw = 0
            PUROTHER = 0
            ' The subquery keeps only sale invoices dated in the range; sales are taken whether
            ' posted or not, while transfers out below also need postinginaccount true.
            s = "select sum(prodwisetax) as ss from " & " sale where invno in (select sale.invno " & " from " & " sale where invdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "# )"
			Mytable5 = Nothing
			Mytable5 = New ADODB.Recordset
			Mytable5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			' Format rounds to two decimals and returns a string; with Option Strict Off, adding
			' it to the numeric ss converts it back to a number. For example, 150.456 becomes
			' "150.46" and ss becomes 150.46.
			If IsDBNull(Mytable5.Fields("ss").Value) = False Then ss = ss + Format(Mytable5.Fields("ss").Value, "##########0.00")
			s = "select sum(prodwisetax)as ss from " & " transferout where invno in (select transferout.invno " & " from " & " transferout where invdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "# and " & "postinginaccount=true" & ") "
			Mytable5 = Nothing
			Mytable5 = New ADODB.Recordset
			Mytable5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If IsDBNull(Mytable5.Fields("ss").Value) = False Then ss = ss + Format(Mytable5.Fields("ss").Value, "##########0.00")
			
			'************************************************************End*************************************************
			s = "select sum(prodtax)as ss from " & " debit where creditno in (select debit.creditno " & " from " & " debit where creditdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "# and " & "postinginaccount" & " = true )"
			Mytable5 = Nothing
			Mytable5 = New ADODB.Recordset
			Mytable5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If IsDBNull(Mytable5.Fields("ss").Value) = False Then ltot = ltot + Format(Mytable5.Fields("ss").Value, "##########0.00")
			'completed 12-01-2007
			If IsDBNull(Mytablepp18.Fields("mfromtot").Value) = True Then
				mfromtot = 0
			Else
				mfromtot = Format(Mytablepp18.Fields("mfromtot").Value, "#########0.00")
			End If
			If IsDBNull(Mytablepp13.Fields("vfromtot").Value) = True Then
				vouchercr = 0
			Else
				vouchercr = Format(Mytablepp13.Fields("vfromtot").Value, "###########0.00")
			End If
			If IsDBNull(Mytablejj13.Fields("vfromtot").Value) = True Then
				journalcr = 0
			Else
				journalcr = Format(Mytablejj13.Fields("vfromtot").Value, "#########0.00")
			End If
		ElseIf DC = 1 Then  
            '----------------MONEY RECEIVED AND VOUCHER MADE----AGAINST SALE OTHER NOTE----AS SECOND PARTY ,NOT PURCHASE------------
            s = "select sum(moneydetail.dramount) as mtotot from " & " moneydetail where mno in (select [money].mno from " & " [money] where mdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "#) and pcode in (select party.pcode from " & " party where accounttype=20)"
			' Mirror of the DC=2 branch, using debit amounts of the same three ledgers.
			Mytableqq7 = Nothing
			Mytableqq7 = New ADODB.Recordset
			Mytableqq7.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			
			s = "select sum(voucherdetail.dramount) as vtotot from " & " voucherdetail where mno in (select voucher.mno from " & " voucher where mdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "#) and pcode in (select party.pcode from " & " party where accounttype=20)"
			Mytableqq5 = Nothing
			Mytableqq5 = New ADODB.Recordset
			Mytableqq5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'd 08-12-09          
            s = "select sum(journaldetail.dramount) as vtotot from " & " journaldetail where mno in (select journal.mno from " & " journal where mdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "#) and pcode in (select party.pcode from " & " party where accounttype=20)"
            Mytableqj5 = Nothing
            Mytableqj5 = New ADODB.Recordset
            Mytableqj5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Posted credit-note tax accumulates in lnn and is added to the result.
            s = "select sum(prodtax)as ss from " & " credit where creditno in (select credit.creditno " & " from " & " credit where creditdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "# and " & "postinginaccount" & " = true)"
			Mytable5 = Nothing
			Mytable5 = New ADODB.Recordset
			Mytable5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If IsDBNull(Mytable5.Fields("ss").Value) = False Then lnn = lnn + Format(Mytable5.Fields("ss").Value, "###########0.00")
			' Purchase tax, whether posted or not, and posted transfer-in tax both accumulate in
			' lo.
			s = "select sum(prodtax) as ss from " & " purchase where sno in (select purchase.sno" & " from " & " purchase where sdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "#) "
			Mytable5 = Nothing
			Mytable5 = New ADODB.Recordset
			Mytable5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If IsDBNull(Mytable5.Fields("ss").Value) = False Then lo = lo + Format(Mytable5.Fields("ss").Value, "###########0.00")
			s = "select sum(prodtax)as ss from " & " transferin where sno in (select transferin.sno" & " from " & " transferin where sdate between #" & Format(xdate, "MM-dd-yyyy") & "# and " & "#" & Format(xdate2, "MM-dd-yyyy") & "# and " & "postinginaccount" & " = true)"
			Mytable5 = Nothing
			Mytable5 = New ADODB.Recordset
			Mytable5.Open(s, CN3, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If IsDBNull(Mytable5.Fields("ss").Value) = False Then lo = lo + Format(Mytable5.Fields("ss").Value, "###########0.00")
			'  20-11-2008
			PUROTHER = 0
			If IsDBNull(Mytableqq7.Fields("mtotot").Value) = True Then
				moneydr = 0
			Else
				moneydr = Format(Mytableqq7.Fields("mtotot").Value, "#########0.00")
			End If
			If IsDBNull(Mytableqq5.Fields("vtotot").Value) = True Then
				voucherdr = 0
			Else
				voucherdr = Format(Mytableqq5.Fields("vtotot").Value, "#########0.00")
			End If
			If IsDBNull(Mytableqj5.Fields("vtotot").Value) = True Then
				journaldr = 0
			Else
				journaldr = Format(Mytableqj5.Fields("vtotot").Value, "#########0.00")
			End If
		End If
		
		' FR, GCRCHARGEDt and GED are zeroed again so they contribute nothing to the formula.
		FR = 0
		GCRCHARGEDt = 0
		GED = 0
		' Debit group minus credit group; CDbl turns the late-bound values into numbers. Example
		' with DC=2: credit entries 1000 + 200 + 0 and tax 150.46 + 50 + 30 give 0 - 1430.46 =
		' -1430.46.
		db = CDbl(moneydr) + CDbl(voucherdr) + CDbl(journaldr) + CDbl(Tot10) + CDbl(Tot40) + CDbl(mTOT) + CDbl(GED) + CDbl(lnn) + CDbl(lo) - (CDbl(mfromtot) + CDbl(vouchercr) + CDbl(journalcr) + CDbl(ss) + CDbl(Tax40) + CDbl(totccnt) + CDbl(GCRCHARGEDt) + CDbl(FR) + CDbl(ltot)) 'completed on 14.11.2006
		If CN3.State = 1 Then
			CN3.Close()
			CN3 = Nothing
		End If
		' The result is a string such as "-1430.46", rounded to two decimals.
		MR_ReturnTaxSumm_ORG = Format(db, "##########0.00")
	End Function
End Class
