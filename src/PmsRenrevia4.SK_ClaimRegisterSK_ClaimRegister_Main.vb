' Builds a claim register report in a flex grid on the passed form from an ADODB query, then shows
' the form. Records are read in the order the query returns them and are grouped by Party and then
' by Claimno, so the query must sort on those fields for the groups to come out whole. Each party
' gets a yellow heading row. Each claim gets one row per detail line followed by a TOTAL row. A
' party with more than one claim gets a PARTY TOTAL, and a report with more than one party gets a
' bold GRAND TOTAL. Running totals are summed from the formatted grid text, not from the raw field
' values.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
	
	''' <summary>
	''' myform is late bound and must expose MSHFlexGrid1, Label3, Text and Show. constring opens
	''' the connection and P_Rsource is the recordset source. cdt1 and cdt2 only feed the caption,
	''' and the other parameters are not read here.
	''' </summary>
	Public Sub SK_ClaimRegisterSK_ClaimRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Rsource As Object, ByVal P_TParty As Object, ByVal LoginOperator As String)
		Dim cn As New Connection
		cn.Open(constring)
		
		' Shrinking to no rows and no columns empties the grid before it is rebuilt below.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		
		Dim nsrno1 As Object, nrno As Object
		Dim Remarks As Object
		Dim settledamount As Object
		Dim Settleddate As Object
		Dim stmatter As Object
		Dim tr1 As Object
		Dim tr2 As Object
		Dim tr3 As Object
		Dim k1 As Object
		Dim invtotal As Object
		Dim grandtot As Object
		Dim N_Row As Object
		
		Dim compare1 As Object
		Dim compare2 As Object
		Dim compare3 As Object
		
		Dim nNSRno1 As Object
		Dim mrno As Object
		Dim prevParty As Object
		Dim rspur As New Recordset
		
		With myform
			' From here any runtime error is skipped and the next statement runs, so a failing
			' field read or query still ends with the form being shown.
			On Error Resume Next
			.MSHFlexGrid1.Clear()
			' Row 0 holds the headers and row 1 stays blank, because the first party heading is
			' appended at index Rows, which is 2.
			.MSHFlexGrid1.Rows = 2
			.MSHFlexGrid1.set_Cols(13)
			.MSHFlexGrid1.set_TextMatrix(0, 0, "SUPPLIER NAME / CLAIM NO")
			.MSHFlexGrid1.set_ColWidth(0, 3000)
			.MSHFlexGrid1.set_ColAlignment(0, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 1, "CLAIM DATE")
			.MSHFlexGrid1.set_ColWidth(1, 1300)
			.MSHFlexGrid1.set_ColAlignment(1, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 2, "PUR INV NO")
			.MSHFlexGrid1.set_ColWidth(2, 2000)
			.MSHFlexGrid1.set_ColAlignment(2, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 3, "INV DATE")
			.MSHFlexGrid1.set_ColWidth(3, 1100)
			.MSHFlexGrid1.set_ColAlignment(3, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 4, "PUR S.NO")
			.MSHFlexGrid1.set_ColWidth(4, 2000)
			.MSHFlexGrid1.set_ColAlignment(4, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 5, "S.DATE")
			.MSHFlexGrid1.set_ColWidth(5, 1100)
			.MSHFlexGrid1.set_ColAlignment(5, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 6, "PRODUCT NAME")
			.MSHFlexGrid1.set_ColWidth(6, 3000)
			.MSHFlexGrid1.set_ColAlignment(6, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 7, "CLAIM MATTER")
			.MSHFlexGrid1.set_ColWidth(7, 3000)
			.MSHFlexGrid1.set_ColAlignment(7, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 8, "CLAIM AMT")
			.MSHFlexGrid1.set_ColWidth(8, 1500)
			' Alignment 7 is right-center and 1 is left-center, so the claim and settled amount
			' columns read as right-aligned numbers.
			.MSHFlexGrid1.set_ColAlignment(8, 7)
			.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 9, "CLAIM REMARKS")
			.MSHFlexGrid1.set_ColWidth(9, 4000)
			.MSHFlexGrid1.set_ColAlignment(9, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 10, "SETTLED AMT")
			.MSHFlexGrid1.set_ColWidth(10, 1500)
			.MSHFlexGrid1.set_ColAlignment(10, 7)
			.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 11, "SETTLED DATE")
			.MSHFlexGrid1.set_ColWidth(11, 1500)
			.MSHFlexGrid1.set_ColAlignment(11, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)
			.MSHFlexGrid1.set_TextMatrix(0, 12, "SETTLED REMARKS")
			.MSHFlexGrid1.set_ColWidth(12, 3000)
			.MSHFlexGrid1.set_ColAlignment(12, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(12, 1)
			
			' A static cursor is used so RecordCount returns the real row count rather than -1.
			rspur.Open(P_Rsource, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			
			nNSRno1 = rspur.RecordCount
			
			If nNSRno1 > 0 Then
				Do While rspur.EOF = False
					mrno = rspur.Fields("Party").Value
					' A change of Party closes the previous party. The pending claim TOTAL is
					' written first, so its amounts reach tr1 and tr2 before the PARTY TOTAL
					' prints them and they are reset. On the first record the counters are still
					' empty and compare as zero, so only the heading is written.
					If mrno <> prevParty Then
						If compare2 > 0 Then
							' With one detail line no new row is added. compare1 still points at
							' that line, so TOTAL, the claim remarks and the settlement go onto
							' the same row, replacing the claim number in column 0.
							If compare2 > 1 Then
								compare1 = .MSHFlexGrid1.Rows
								.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							End If
							.MSHFlexGrid1.set_TextMatrix(compare1, 0, "TOTAL")
							' The format gives two decimals and no separators: 1234.5 becomes
							' "1234.50".
							.MSHFlexGrid1.set_TextMatrix(compare1, 8, Format$(Val(invtotal), "########0.00"))
							' Null remarks and settlement values were already replaced with "" or
							' 0 when the claim began, so a claim with no settlement still shows
							' 0.00 here.
							If Not IsDBNull(LTrim(RTrim(Remarks))) Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 9, Remarks)
							End If
							If Not IsDBNull(LTrim(RTrim(settledamount))) Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 10, Format$(Val(settledamount), "########0.00"))
							End If
							If Not IsDBNull(LTrim(RTrim(Settleddate))) Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 11, Settleddate)
							End If
							If Not IsDBNull(LTrim(RTrim(stmatter))) Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 12, stmatter)
							End If
							' tr1 and tr2 are the party's claimed and settled sums, and grandtot
							' and tr3 are the report-wide ones. All are read back from the
							' two-decimal text just written.
							tr1 = Val(tr1) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 8))
							grandtot = Val(grandtot) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 8))
							tr2 = Val(tr2) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 10))
							tr3 = Val(tr3) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 10))
						End If
						
						' compare3 counts the claims of the party, so a party with a single claim
						' gets no PARTY TOTAL, since its claim TOTAL already carries the same
						' figures.
						If compare3 > 1 Then
							compare1 = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = compare1 + 1
							.MSHFlexGrid1.set_TextMatrix(compare1, 0, "PARTY TOTAL")
							.MSHFlexGrid1.set_TextMatrix(compare1, 8, Format$(Val(tr1), "########0.00"))
							.MSHFlexGrid1.set_TextMatrix(compare1, 10, Format$(Val(tr2), "########0.00"))
						End If
						
						' A blank spacer row separates the closed party from the next heading.
						If compare3 > 0 Then
							compare1 = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = compare1 + 1
						End If
						
						compare1 = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = compare1 + 1
						.MSHFlexGrid1.set_TextMatrix(compare1, 0, rspur.Fields("Party").Value)
						' N_Row counts parties and decides whether a GRAND TOTAL is written at the
						' end.
						N_Row = N_Row + 1
						.MSHFlexGrid1.Row = compare1
						.MSHFlexGrid1.Col = 0
						.MSHFlexGrid1.CellBackColor = Color.Yellow
						
						tr1 = 0
						compare2 = 0
						compare3 = 0
						invtotal = 0
						tr2 = 0
						nrno = ""
						k1 = ""
					End If
					
					prevParty = rspur.Fields("Party").Value
					nrno = rspur.Fields("Claimno").Value
					
					' A new claim starts when the claim number changes numerically, and Val makes
					' "012" and "12" the same claim. After a party change k1 is "", which Val
					' reads as 0.
					If Val(nrno) <> Val(k1) Then
						If compare2 > 0 Then
							If compare2 > 1 Then
								compare1 = .MSHFlexGrid1.Rows
								.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							End If
							.MSHFlexGrid1.set_TextMatrix(compare1, 0, "TOTAL")
							.MSHFlexGrid1.set_TextMatrix(compare1, 8, Format$(Val(invtotal), "########0.00"))
							If IsDBNull(LTrim(RTrim(Remarks))) = False Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 9, Remarks)
							End If
							If IsDBNull(LTrim(RTrim(settledamount))) = False Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 10, Format$(Val(settledamount), "########0.00"))
							End If
							If IsDBNull(LTrim(RTrim(Settleddate))) = False Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 11, Settleddate)
							End If
							If IsDBNull(LTrim(RTrim(stmatter))) = False Then
								.MSHFlexGrid1.set_TextMatrix(compare1, 12, stmatter)
							End If
							tr1 = Val(tr1) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 8))
							grandtot = Val(grandtot) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 8))
							tr2 = Val(tr2) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 10))
							tr3 = Val(tr3) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 10))
						End If
						
						' The claim's first detail line shares this row with the claim number and
						' date, because the detail columns below are written at compare1.
						compare1 = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = compare1 + 1
						
						If IsDBNull(rspur.Fields("Claimno").Value) = False Then
							.MSHFlexGrid1.set_TextMatrix(compare1, 0, rspur.Fields("Claimno").Value)
						End If
						If IsDBNull(rspur.Fields("Claimdate").Value) = False Then
							.MSHFlexGrid1.set_TextMatrix(compare1, 1, Format$(rspur.Fields("Claimdate").Value, "dd/MM/yy"))
						End If
						
						' Remarks and settlement fields are taken from the claim's first record
						' only and are held until its TOTAL row is written.
						If IsDBNull(rspur.Fields("Remarks").Value) = False Then
							Remarks = rspur.Fields("Remarks").Value
						Else
							Remarks = ""
						End If
						If IsDBNull(rspur.Fields("settledamount").Value) = False Then
							settledamount = rspur.Fields("settledamount").Value
						Else
							settledamount = 0
						End If
						If IsDBNull(rspur.Fields("Settleddate").Value) = False Then
							Settleddate = rspur.Fields("Settleddate").Value
						Else
							Settleddate = ""
						End If
						If IsDBNull(rspur.Fields("Stmatter").Value) = False Then
							stmatter = rspur.Fields("Stmatter").Value
						Else
							stmatter = ""
						End If
						' compare2 counts the detail lines of the current claim, and invtotal sums
						' their amounts.
						invtotal = 0
						compare2 = 0
						compare3 = compare3 + 1
					Else
						' Each later line of the same claim gets its own row, with column 0 left
						' blank.
						compare1 = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = compare1 + 1
					End If
					
					k1 = rspur.Fields("Claimno").Value
					
					If IsDBNull(rspur.Fields("Invno").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 2, rspur.Fields("Invno").Value)
					End If
					If IsDBNull(rspur.Fields("Invdate").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 3, Format$(rspur.Fields("Invdate").Value, "dd/MM/yy"))
					End If
					If IsDBNull(rspur.Fields("Sno").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 4, rspur.Fields("Sno").Value)
					End If
					If IsDBNull(rspur.Fields("Sdate").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 5, Format$(rspur.Fields("Sdate").Value, "dd/MM/yy"))
					End If
					If IsDBNull(rspur.Fields("Product").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 6, rspur.Fields("Product").Value)
					End If
					If IsDBNull(rspur.Fields("Matter").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 7, rspur.Fields("Matter").Value)
					End If
					If IsDBNull(rspur.Fields("Amount").Value) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 8, Format$(rspur.Fields("Amount").Value, "########0.00"))
					End If
					' Example: a claim with lines of 50 and 30 gives invtotal 80 and compare2 2,
					' so a separate TOTAL row of 80.00 follows. The next claim, the next party or
					' the end of data then adds 80 to tr1 and grandtot.
					invtotal = Val(invtotal) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 8))
					compare2 = compare2 + 1
					nsrno1 = mrno & "-" & nrno
					rspur.MoveNext()
				Loop
				
				' After the loop the last claim and last party are closed the same way a party
				' change closes them, because no further record triggers it.
				If compare2 > 0 Then
					If compare2 > 1 Then
						compare1 = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
					End If
					.MSHFlexGrid1.set_TextMatrix(compare1, 0, "TOTAL")
					.MSHFlexGrid1.set_TextMatrix(compare1, 8, Format$(Val(invtotal), "########0.00"))
					If IsDBNull(LTrim(RTrim(Remarks))) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 9, Remarks)
					End If
					If IsDBNull(LTrim(RTrim(settledamount))) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 10, Format$(Val(settledamount), "########0.00"))
					End If
					If IsDBNull(LTrim(RTrim(Settleddate))) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 11, Settleddate)
					End If
					If IsDBNull(LTrim(RTrim(stmatter))) = False Then
						.MSHFlexGrid1.set_TextMatrix(compare1, 12, stmatter)
					End If
					tr1 = Val(tr1) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 8))
					grandtot = Val(grandtot) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 8))
					tr2 = Val(tr2) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 10))
					tr3 = Val(tr3) + Val(.MSHFlexGrid1.get_TextMatrix(compare1, 10))
				End If
				
				If compare3 > 1 Then
					compare1 = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = compare1 + 1
					.MSHFlexGrid1.set_TextMatrix(compare1, 0, "PARTY TOTAL")
					.MSHFlexGrid1.set_TextMatrix(compare1, 8, Format$(Val(tr1), "########0.00"))
					.MSHFlexGrid1.set_TextMatrix(compare1, 10, Format$(Val(tr2), "########0.00"))
				End If
				
				' Two rows are added: one blank spacer and the GRAND TOTAL row, whose label and
				' both total cells are yellow and bold. For example, parties totalling 100 and 40
				' give 140.00.
				If N_Row > 1 Then
					compare1 = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = compare1 + 1
					compare1 = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = compare1 + 1
					.MSHFlexGrid1.set_TextMatrix(compare1, 0, "GRAND TOTAL")
					.MSHFlexGrid1.Row = compare1
					.MSHFlexGrid1.Col = 0
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.CellFontBold = True
					.MSHFlexGrid1.set_TextMatrix(compare1, 8, Format$(Val(grandtot), "########0.00"))
					.MSHFlexGrid1.Row = compare1
					.MSHFlexGrid1.Col = 8
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.CellFontBold = True
					.MSHFlexGrid1.set_TextMatrix(compare1, 10, Format$(Val(tr3), "########0.00"))
					.MSHFlexGrid1.Row = compare1
					.MSHFlexGrid1.Col = 10
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.CellFontBold = True
				End If
			End If
			
			rspur.Close()
			cn.Close()
			
			' A trailing empty row is added, and row 0 is kept fixed as the header while
			' scrolling.
			.MSHFlexGrid1.Row = 1
			.MSHFlexGrid1.Col = 0
			.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
			.MSHFlexGrid1.FixedRows = 1
			.Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
			' The caption shows the requested range with both dates in dd/MM/yy form.
			.Label3.Text = "Claim Register From " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
			.Text = "Claim Register"
			.Show()
			' cn was already closed above, and this check runs Close only when State is 1, the
			' open state.
			If cn.State = 1 Then
				cn.Close()
			End If
		End With
	End Sub
End Class
