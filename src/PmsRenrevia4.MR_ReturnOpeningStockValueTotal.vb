Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4
	''' <summary>
	''' Opy selects the result. 1 gives opening stock plus incoming minus outgoing value, 2 gives
	''' incoming value only, 3 gives outgoing value as a negative number, and any other value gives
	''' incoming minus outgoing with no opening stock. cdtt1 and cdtt2 are the inclusive start and
	''' end dates.
	''' </summary>
	Public Function MR_ReturnOpeningStockValueTotal(ByVal constring As String, ByVal cdtt1 As Date, ByVal cdtt2 As Date, ByVal Opy As Object) As Object
		' A failed connection or query raises its error to the caller, so no total left at 0 or
		' built in part is returned as if the period were empty.
		On Error GoTo 0
		Dim tclosing, topening As Object
		Dim StrSql As Object
		Dim cn As ADODB.Connection
		Dim rs As ADODB.Recordset
		Dim cT As Double
		' Latest Balance
		Dim lDate As Date
		' Maximum Transaction Date
		lDate = cdtt2
		Dim billdt As Date
		billdt = cdtt1
		Dim ErrorLogId As New clsPmsErrorLog


		cn = New ADODB.Connection
		cn.Open(constring)

		rs = New ADODB.Recordset
		cT = 0
		topening = 0
		tclosing = 0


		If Opy = 1 Then
			' Only opening rows whose pno1 exists in product are valued. The date range does not
			' apply to this figure.
			StrSql = "select sum(quantity*purchaserate) as temp from  prodstockopening where pno1 in (select product.pno1 from  product )"
			If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
			rs = Nothing
			rs = New ADODB.Recordset

			'Open Stock Value
			rs.Open(StrSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

			' SUM returns NULL when no rows match, so cT stays 0. Otherwise the value is rounded
			' to two decimals through Format, e.g. 1234.567 becomes 1234.57.
			If IsDBNull(rs.Fields("Temp").Value) Then
			Else
				'UPGRADE_WARNING: Couldn't resolve default property of object rs().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				cT = cT + CDbl(VB.Format(rs.Fields("Temp").Value, "#########0.00"))
			End If


		End If


		' A reversed range skips every movement query. The result is the opening stock for Opy = 1
		' and 0 for every other Opy.
		If lDate < billdt Then
			If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
				cn.Close()
				'UPGRADE_NOTE: Object cn may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
				cn = Nothing
			End If

			MR_ReturnOpeningStockValueTotal = cT

			Exit Function
		End If

		' Each subquery returns one summed row named temp. Subqueries with no matching rows give
		' NULL, which the outer SUM ignores. If every subquery is NULL the total is NULL and stays
		' 0.
		Dim strslt1, strslt2, strslt3, strslt4, strslt5, strslt6, strslt7, strslt8, strslt9 As Object

		' The dates are written as #MM-dd-yyyy#, which Access reads month first. BETWEEN includes
		' both end dates.
		strslt1 = "select sum(purchasedetail.qtybilled*purchasedetail.purchaserate) as temp from (purchase " & "left join purchasedetail on purchase.sno=purchasedetail.sno)" & "left join product on purchasedetail.pno1=Product.pno1 " & "where purchase.sdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		' Credit notes count only when posted to account and the detail status is 'F'. Transfers
		' in, later, count only when postinginreport is true.
		strslt2 = "select sum(creditdetail.quantity*creditdetail.rate1) as temp from (Credit " & "left join creditdetail on Credit.Creditno=Creditdetail.Creditno)" & "left join product on Creditdetail.pno1=Product.pno1 " & "where credit.creditdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# and Credit.postinginaccount = true and Creditdetail.status='F' "

		strslt3 = "select sum(transferindetail.qtybilled*transferindetail.purchaserate) as temp from (transferin " & "left join transferindetail on transferin.sno=transferindetail.sno)" & "left join product on transferindetail.pno1=Product.pno1 " & "where transferin.sdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# and transferin.postinginreport=true "

		strslt4 = "select sum(surplusdetail.quantity*surplusdetail.rate) as temp from (surplus " & "left join surplusdetail on surplus.invno=surplusdetail.invno)" & "left join product on surplusdetail.pno1=Product.pno1 " & "where surplus.invdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		strslt5 = "select sum(replaceindetail.quantity*replaceindetail.rate1) as temp from (replacein " & "left join replaceindetail on replacein.creditno=replaceindetail.creditno)" & "left join product on replaceindetail.pno1=Product.pno1 " & "where replacein.creditdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# and replaceindetail.status='F' "

		strslt6 = "select sum(releasedetail.quantity*releasedetail.rate) as temp from (release " & "left join releasedetail on release.invno=releasedetail.invno)" & "left join product on releasedetail.pno1=Product.pno1 " & "where release.invdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		' Only the part of qtybilled not yet converted (qtybilled - convqty) is valued. For
		' example, 10 billed with 4 converted at rate 5 gives 30.
		strslt7 = "select sum((challandetail.qtybilled-challandetail.convqty)*challandetail.purchaserate) as temp from (Challan " & "left join challandetail on Challan.sno=Challandetail.sno)" & "left join product on Challandetail.pno1=Product.pno1 " & "where challan.sdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		' Return lines are matched to sale.invno through creditno and filtered by sale.invdate,
		' the sale's own date.
		strslt8 = "select sum(salesreturndetail.quantity*salesreturndetail.rate1) as temp from (sale " & "left join salesreturndetail on sale.invno=salesreturndetail.creditno)" & "left join product on salesreturndetail.pno1=Product.pno1 " & "where sale.invdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# and salesreturndetail.status='F' "

		strslt9 = "select sum(toutreturndetail.quantity*toutreturndetail.rate1) as temp from (transferout " & "left join toutreturndetail on transferout.invno=toutreturndetail.creditno)" & "left join product on toutreturndetail.pno1=Product.pno1 " & "where transferout.invdate between " & "#" & Format(billdt, "MM-dd-yyyy") & "# and " & "#" & Format(lDate, "MM-dd-yyyy") & "# and toutreturndetail.status='F' "

		' UNION ALL keeps equal subtotals. A plain UNION would drop duplicates, so two sources of
		' 100 each would count once.
		StrSql = "select sum(temp) as temp2 from (" & strslt1 & " union all " & strslt2 & " union all " & strslt3 & " union all " & strslt4 & " union all " & strslt5 & " union all " & strslt6 & " union all " & strslt7 & " union all " & strslt8 & " union all " & strslt9 & ")"
		' The recordset is closed and recreated before each query so it never holds the previous
		' result.
		If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()

		rs = Nothing
		rs = New ADODB.Recordset
		rs.Open(StrSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

		If IsDBNull(rs.Fields("Temp2").Value) Then
		Else
			'UPGRADE_WARNING: Couldn't resolve default property of object rs().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			topening = topening + VB.Format(rs.Fields("Temp2").Value, "#########0.00")
		End If


		'       DECREASE
		strslt1 = "select sum(holddetail.quantity*holddetail.rate) as temp from (hold " _
				& "left join holddetail on hold.invno=holddetail.invno)" _
				& "left join product on holddetail.pno1=Product.pno1 " _
				& "where hold.invdate between " _
				& "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
				& "#" & Format(lDate, "MM-dd-yyyy") & "# "

		' Sales are valued at saledetail.rate, while several increase sources use purchaserate or
		' rate1. Totals therefore mix the rate each table stores.
		strslt2 = "select sum(saledetail.quantity*saledetail.rate) as temp from (sale " _
			   & "left join saledetail on sale.invno=saledetail.invno)" _
			   & "left join product on saledetail.pno1=Product.pno1 " _
			   & "where sale.invdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		strslt3 = "select sum(sampledetail.quantity*sampledetail.rate) as temp from (sample " _
			   & "left join sampledetail on sample.invno=sampledetail.invno)" _
			   & "left join product on sampledetail.pno1=Product.pno1 " _
			   & "where sample.invdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# and sample.postinginreport=true "

		strslt4 = "select sum(transferoutdetail.quantity*transferoutdetail.rate) as temp from (transferout " _
			   & "left join transferoutdetail on transferout.invno=transferoutdetail.invno)" _
			   & "left join product on transferoutdetail.pno1=Product.pno1 " _
			   & "where transferout.invdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# and transferout.postinginreport=true "

		strslt5 = "select sum(debitdetail.quantity*debitdetail.rate1) as temp from (debit " _
			   & "left join debitdetail on debit.creditno=debitdetail.creditno)" _
			   & "left join product on debitdetail.pno1=Product.pno1 " _
			   & "where debit.creditdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# and debitdetail.status='F' "

		strslt6 = "select sum(breakagedetail.quantity*breakagedetail.rate) as temp from (breakage " _
			   & "left join breakagedetail on breakage.invno=breakagedetail.invno)" _
			   & "left join product on breakagedetail.pno1=Product.pno1 " _
			   & "where breakage.invdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		strslt7 = "select sum(shortagedetail.quantity*shortagedetail.rate) as temp from (shortage " _
			   & "left join shortagedetail on shortage.invno=shortagedetail.invno)" _
			   & "left join product on shortagedetail.pno1=Product.pno1 " _
			   & "where shortage.invdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		strslt8 = "select sum(replaceoutdetail.quantity*replaceoutdetail.rate) as temp from (replaceout " _
			   & "left join replaceoutdetail on replaceout.invno=replaceoutdetail.invno)" _
			   & "left join product on replaceoutdetail.pno1=Product.pno1 " _
			   & "where replaceout.invdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		' As with challans, only quantity minus convqty is valued for packs.
		strslt9 = "select sum((packdetail.quantity-packdetail.convqty)*packdetail.rate) as temp from (pack " _
			   & "left join packdetail on pack.invno=packdetail.invno)" _
			   & "left join product on packdetail.pno1=Product.pno1 " _
			   & "where pack.invdate between " _
			   & "#" & Format(billdt, "MM-dd-yyyy") & "# and " _
			   & "#" & Format(lDate, "MM-dd-yyyy") & "# "

		StrSql = "select sum(temp) as temp2 from (" & strslt1 & " union all " & strslt2 & " union all " & strslt3 & " union all " & strslt4 & " union all " & strslt5 & " union all " & strslt6 & " union all " & strslt7 & " union all " & strslt8 & " union all " & strslt9 & ")"


		If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()

		rs = Nothing
		rs = New ADODB.Recordset
		rs.Open(StrSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

		' Outgoing value is stored negative in tclosing. Opy = 3 returns it as is, e.g. -300 for
		' outgoing worth 300.
		If IsDBNull(rs.Fields("Temp2").Value) Then
		Else
			'UPGRADE_WARNING: Couldn't resolve default property of object rs().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			'UPGRADE_WARNING: Couldn't resolve default property of object tclosing. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			tclosing = tclosing - VB.Format(rs.Fields("Temp2").Value, "#########0.00")
		End If


		'UPGRADE_WARNING: Couldn't resolve default property of object Opy. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		If Opy = 2 Then

			'UPGRADE_NOTE: Object rs may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
			If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
			'UPGRADE_NOTE: Object cn may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
			If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()

			'UPGRADE_WARNING: Couldn't resolve default property of object topening. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			MR_ReturnOpeningStockValueTotal = topening

		Else

			'UPGRADE_WARNING: Couldn't resolve default property of object Opy. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			If Opy = 3 Then

				'UPGRADE_NOTE: Object rs may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
				'UPGRADE_NOTE: Object cn may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
				If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()

				'UPGRADE_WARNING: Couldn't resolve default property of object tclosing. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				MR_ReturnOpeningStockValueTotal = tclosing

			Else
				'UPGRADE_WARNING: Couldn't resolve default property of object topening. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				cT = cT + topening - tclosing * -1
				'UPGRADE_NOTE: Object rs may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
				' The connection is closed here, and on the Opy = 2 and 3 paths, before returning.
				' The recordset is closed just above.
				If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
					cn.Close()
					'UPGRADE_NOTE: Object cn may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
					cn = Nothing
				End If

				' For example, with opening 1000, incoming 500 and outgoing 300, tclosing is -300
				' and tclosing * -1 is 300. The result is 1000 + 500 - 300 = 1200.
				MR_ReturnOpeningStockValueTotal = cT

			End If

		End If

	End Function
End Class
