' Computes a tax amount for one item line by walking the rows of a named tax plan, read from the
' taxplan table in orderby order over a fresh ADODB connection that each call opens and closes.
' Each row picks a base of Rate1, Mrp1, or Mrp1 with the row's own percent removed, multiplied by
' Free1. Depending on calculateon, the base can also include tax that earlier rows produced.
' TaxCalFree returns the accumulated tax, or a running total tied to one account.
' TaxCalFreeOnAmount returns the sum of each row's base plus tax.
Imports AxMSHierarchicalFlexGridLib
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Public Class PmsRenrevia4
	''' <summary>
	''' Returns the accumulated tax over all plan rows as a Double inside an Object. If acname is
	''' positive and no row carries that account, it returns Nothing.
	''' </summary>
	Function TaxCalFree(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Integer, ByVal acname As Integer, ByVal ddd As Integer) As Object
		On Error GoTo ErrHandler
		Dim aftbef, Cth, chk As Object
		Dim taxonrate, taxonfree, calcon, RateOn, mfreeon As Object
		Dim tot, DisTot, itotal, cth1, DisTot1 As Object
		Dim x2 As Double
		Dim taxsur As Object
		Dim sub__tot, Dis2 As Double
		Dim ob1 As New clsPmsErrorLog
		Dim cn2 As New ADODB.Connection
		If cn2.State = 1 Then cn2.Close()
		cn2.Open(constring)
		Dim x1, delta, tot1 As Double
		Dim rd2 As New ADODB.Recordset
		
		If rd2.State = 1 Then rd2.Close()
		' Single quotes in the trimmed plan name are doubled, so a name containing an apostrophe
		' still forms a valid string literal in the query.
		rd2.Open("select * from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		' A connection or plan query that cannot open is raised; a NULL in an optional plan column
		' is skipped.
		On Error Resume Next
		
		' With an account requested, the whole plan is scanned first and the call ends early
		' unless at least one row's account equals acname.
		If acname > 0 Then
			chk = 0
			If rd2.RecordCount > 0 Then
				rd2.MoveFirst()
				Do While Not rd2.EOF
					If rd2.Fields("account").Value = Val(acname) Then
						chk = chk + 1
					End If
					rd2.MoveNext()
				Loop 
			End If
			If chk = 0 Then
				cn2.Close()
				Exit Function
			End If
		End If
		
		' The account scan leaves the cursor at EOF, so it is rewound before the tax pass.
		If rd2.RecordCount > 0 Then rd2.MoveFirst()
		
		Do While Not rd2.EOF
			taxsur = rd2.Fields("taxsur").Value
			'TAX CALCULATION AFTER BEFORE
			aftbef = rd2.Fields("afterbefore").Value
			
			'tax on rate or free on
			taxonrate = rd2.Fields("taxonrate").Value
			taxonfree = rd2.Fields("taxonfree").Value
			'calculation on mrp or net rate or tots
			calcon = rd2.Fields("calculateon").Value
			' A taxonrate outside 1 to 3 assigns neither Cth nor cth1, so that row reuses the
			' values left by the previous row.
			If taxonrate = 1 Then
				If taxonfree = False Then
					Cth = 0
					chk = 0
				Else
					Cth = Val(Rate1 * Free1)
					chk = 0
				End If
				' A positive ddd is taken as a fixed amount that is subtracted from the base
				' before the percent is applied on rows where afterbefore is 1.
				If ddd > 0 Then
					cth1 = ddd
				Else
					cth1 = (Val(chk * Dis1)) / 100
				End If
			Else
				If taxonrate = 2 Then
					If taxonfree = False Then
						Cth = 0
					Else
						Cth = Val(Mrp1) * Val(Free1)
					End If
					cth1 = 0
				Else
					If taxonrate = 3 Then
						If taxonfree = False Then
							Cth = 0
						Else
							' Removes the row's own percent from Mrp1, for example Mrp1 105, Free1
							' 2 and percent 5 give 100/105*105*2 = 200.
							Cth = Val(((100 / (100 + rd2.Fields("percent").Value)) * Mrp1 * Free1))
						End If
						
						cth1 = 0
					End If
				End If
			End If
			' A calculateon other than 2 compounds. With Rate1 100 and Free1 2, a 5% row adds 10
			' to delta, and a following 2% row with calculateon 1 then taxes 210, which adds 4.2
			' for a delta of 14.2.
			If calcon = 2 Then
				Cth = Val(Cth)
			Else
				Cth = Val(Cth + delta)
			End If
			
			If taxonrate = 1 Then
				If Addl <> 0 Then
					Cth = Val(Cth) + Val((Addl * Qty1))
				End If
			End If
			
			If DisTot > 0 Then
				cth1 = Val(cth1) - Val((cth1 * DisTot) / 100)
			End If
			sub__tot = 0
			Dis2 = 0
			tot1 = Cth
			itotal = tot1
			If Val(rd2.Fields("percent").Value) <> 0 Then
				If rd2.Fields("taxsur").Value = 2 Then
					itotal = Val(sub__tot)
				End If
				' afterbefore 1 applies the percent to the base less cth1; any other value applies
				' it to the full base.
				If rd2.Fields("afterbefore").Value = 1 Then
					' taxsur 3 subtracts the row's amount from tot1 and accumulates it in x1
					' instead of delta, so it does not raise the returned tax.
					If rd2.Fields("taxsur").Value = 3 Then
						Dis2 = Val(sub__tot - Dis2) + Val(((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						x1 = Val(x1) + Val(((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						tot1 = Val(tot1) - Val(((itotal - cth1) * rd2.Fields("percent").Value) / 100)
					Else
						sub__tot = Val(sub__tot - Dis2) + Val(((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						delta = Val(delta) + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						tot1 = Val(tot1) + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
					End If
				Else
					If rd2.Fields("taxsur").Value = 3 Then
						Dis2 = Val(sub__tot - Dis2) + Val(((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						x1 = Val(x1) + Val(((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						tot1 = Val(tot1) - Val(((itotal - cth1) * rd2.Fields("percent").Value) / 100)
					Else
						sub__tot = Val(sub__tot - Dis2) + Val(((itotal * rd2.Fields("percent").Value) / 100))
						delta = Val(delta) + Val(((itotal * rd2.Fields("percent").Value) / 100))
						tot1 = Val(tot1) + Val(((itotal * rd2.Fields("percent").Value) / 100))
					End If
				End If
				' For taxsur 1 and 3, itotal takes the adjusted row total.
				If rd2.Fields("taxsur").Value = 1 Then
					itotal = tot1
				Else
					If rd2.Fields("taxsur").Value = 3 Then
						itotal = tot1
					End If
				End If
				' A row whose account matches adds the whole running delta, including earlier
				' rows' tax, to tot.
				If rd2.Fields("account").Value = Val(acname) Then
					tot = Val(tot + delta)
				End If
			End If
			rd2.MoveNext()
		Loop 
		cn2.Close()
		' tot is used only when an account was requested and it came out positive; otherwise the
		' plain accumulated delta is returned.
		If tot > 0 And acname > 0 Then
			TaxCalFree = Val(tot)
		Else
			TaxCalFree = Val(delta)
		End If
		Exit Function
ErrHandler:
		' The error details are copied before the connection is closed, so the re-raised error
		' keeps the original number, source and text.
		Dim errNum As Integer = Err.Number
		Dim errSrc As String = Err.Source
		Dim errDesc As String = Err.Description
		If Not cn2 Is Nothing AndAlso cn2.State = 1 Then cn2.Close()
		Err.Raise(errNum, errSrc, errDesc)
	End Function
	
	''' <summary>
	''' Runs the same per-row base and percent logic as TaxCalFree, with Addl and ddd as Doubles. It
	''' returns the sum of each taxed row's total instead of the tax alone, and Nothing when a
	''' requested account is absent from the plan.
	''' </summary>
	Function TaxCalFreeOnAmount(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double) As Object
		On Error GoTo ErrHandler
		Dim aftbef, Cth, chk As Object
		Dim taxonrate, taxonfree, calcon, RateOn As Object
		Dim DisTot, itotal, cth1 As Object
		Dim tot1 As Double
		Dim taxsur As Object
		Dim sub__tot, Dis2 As Double
		Dim tot0 As Double
		Dim tot01 As Object
		Dim ob1 As New clsPmsErrorLog
		Dim cn2 As New ADODB.Connection
		If cn2.State = 1 Then cn2.Close()
		cn2.Open(constring)
		Dim rd2 As New ADODB.Recordset
		Dim x1 As Double
		
		If rd2.State = 1 Then rd2.Close()
		rd2.Open("select * from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		' A connection or plan query that cannot open is raised; a NULL in an optional plan column
		' is skipped.
		On Error Resume Next
		
		' Here the account only gates the call; unlike TaxCalFree, it does not change which value
		' is returned.
		If acname > 0 Then
			chk = 0
			If rd2.RecordCount > 0 Then
				rd2.MoveFirst()
				Do While Not rd2.EOF
					If rd2.Fields("account").Value = acname Then
						chk = chk + 1
					End If
					rd2.MoveNext()
				Loop 
			End If
			If chk = 0 Then
				cn2.Close()
				Exit Function
			End If
		End If
		
		If rd2.RecordCount > 0 Then rd2.MoveFirst()
		Do While Not rd2.EOF
			taxsur = rd2.Fields("taxsur").Value
			'TAX CALCULATION AFTER BEFORE
			aftbef = rd2.Fields("afterbefore").Value
			
			taxonrate = rd2.Fields("taxonrate").Value
			taxonfree = rd2.Fields("taxonfree").Value
			calcon = rd2.Fields("calculateon").Value
			If taxonrate = 1 Then
				If taxonfree = False Then
					Cth = 0
					chk = 0
				Else
					Cth = Val(Rate1 * Free1)
					chk = 0
				End If
				If ddd > 0 Then
					cth1 = ddd
				Else
					cth1 = Val((chk * Dis1) / 100)
				End If
			Else
				If taxonrate = 2 Then
					If taxonfree = False Then
						Cth = 0
					Else
						Cth = Val(Mrp1) * Val(Free1)
					End If
					cth1 = 0
				Else
					If taxonrate = 3 Then
						If taxonfree = False Then
							Cth = 0
						Else
							Cth = Val(((100 / (100 + Val(rd2.Fields("percent").Value))) * Mrp1 * Free1))
						End If
						
						cth1 = 0
					End If
				End If
			End If
			If calcon = 2 Then
				Cth = Val(Cth)
			Else
				' tot0 holds the tax accumulated by earlier rows and plays the role that delta
				' plays in TaxCalFree.
				Cth = Val(Cth) + Val(tot0)
			End If
			
			If taxonrate = 1 Then
				If Addl <> 0 Then
					Cth = Val(Cth) + Val((Addl * Qty1))
				End If
			End If
			
			If DisTot > 0 Then
				cth1 = Val(cth1) - Val((cth1 * DisTot) / 100)
			End If
			sub__tot = 0
			Dis2 = 0
			tot1 = Cth
			itotal = tot1
			If Val(rd2.Fields("percent").Value) <> 0 Then
				If rd2.Fields("taxsur").Value = 2 Then
					itotal = sub__tot
				End If
				If rd2.Fields("afterbefore").Value = 1 Then
					If rd2.Fields("taxsur").Value = 3 Then
						Dis2 = (sub__tot - Dis2) + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						x1 = x1 + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						tot1 = tot1 - (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
					Else
						sub__tot = (sub__tot - Dis2) + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						tot0 = tot0 + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						tot1 = tot1 + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
					End If
				Else
					If rd2.Fields("taxsur").Value = 3 Then
						Dis2 = (sub__tot - Dis2) + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						x1 = x1 + (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
						tot1 = tot1 - (((itotal - cth1) * rd2.Fields("percent").Value) / 100)
					Else
						sub__tot = (sub__tot - Dis2) + ((itotal * rd2.Fields("percent").Value) / 100)
						tot0 = tot0 + ((itotal * rd2.Fields("percent").Value) / 100)
						tot1 = tot1 + ((itotal * rd2.Fields("percent").Value) / 100)
					End If
				End If
				If rd2.Fields("taxsur").Value = 1 Then
					itotal = tot1
				Else
					If rd2.Fields("taxsur").Value = 3 Then
						itotal = tot1
					End If
				End If
				' Only rows with a nonzero percent add to the sum. With the 5% and 2% rows traced
				' in TaxCalFree, the row totals are 210 and 214.2, so the sum is 424.2.
				tot01 = tot01 + tot1
			End If
			rd2.MoveNext()
		Loop 
		If cn2.State = 1 Then cn2.Close()
		' tot01 starts as Nothing, so a plan with no row having a nonzero percent returns Nothing.
		TaxCalFreeOnAmount = tot01
		Exit Function
ErrHandler:
		Dim errNum As Integer = Err.Number
		Dim errSrc As String = Err.Source
		Dim errDesc As String = Err.Description
		If Not cn2 Is Nothing AndAlso cn2.State = 1 Then cn2.Close()
		Err.Raise(errNum, errSrc, errDesc)
	End Function
End Class
