Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform's grid with one row for each party that has any movement between p_Dt1 and
    ''' p_Dt2, grouped under each area listed in P_TCOM. Each row shows the opening balance at cdt1,
    ''' the period's debit and credit sums, and the resulting balance. One aggregate query supplies
    ''' every party's sums up front, and each area's parties are then read and matched against it
    ''' through a recordset filter. p_Dt1 and p_Dt2 go straight into Access # date literals, so they
    ''' must be month-first text such as the MM/dd/yyyy strings RG_LedgerArea_Main passes. cdt1 and
    ''' cdt2 are used only for the caption and the opening balance.
    ''' </summary>
    Sub RG_LedgerAreaSummary(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        Dim i, k(), Acode, j As Integer
        Dim clsObj As New clsPmsErrorLog
        Dim sqlstr As String
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        On Error Resume Next
        Dim apg_Rs As New ADODB.Recordset, cltot As Double
        Dim CalDrAmt, CalCrAmt As Double, Row, Sr As Integer
        Dim Alternate As Integer
        Dim sqlbydebit, sqltdebit, sqldebit, sqlvoucher, sqlvoucherdr, sqlsale, sqlbycredit, sqltcredit As String
        Dim sqlcbycredit, sqlcbydebit, sqlcjournal, sqldjournal, sqlmjournal, sqlmjournaldr, sqlfooter, sqlfooterdr As String
        Dim narr1 As String, Acode1, Narr2, Narr3, Narr4 As String
        Dim Snr, SnrNo, AreaNo As String, AreaNar As String
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim cnt As Integer
        Dim tmpROW As Integer
        Dim TCount, TGRAND As Integer

        ' myform is late bound, so it must expose Show, Text, Label3 and MSHFlexGrid1. A missing
        ' member raises an error that the Resume Next above skips.
        myform.Show()
        Dim heading(14) As String
        Dim TmpCol As Integer

        TmpCol = 10
        ' Row 0 is the fixed header and data start at row 2, so row 1 stays blank. From here on
        ' the grid grows by one row each time a row is written, which keeps Rows one more than the
        ' next free row Sr.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(TmpCol)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Analysis Party Leder Area Wise (Summary) ||"
        myform.Label3.Text = "Area Wise Party Ledger (Summary) From : " & Format(cdt1, "dd/MM/yy") & " TO : " & Format(cdt2, "dd/MM/yy")

        heading(0) = "PCODE"
        heading(1) = "NAME"
        heading(2) = "HQtr"
        heading(3) = "ADDRESS"
        heading(4) = "CITY"
        heading(5) = "PHONE"
        heading(6) = "OP BAL"
        heading(7) = "DEBIT AMT"
        heading(8) = "CREDIT AMT"
        heading(9) = "BALANCE "
        Dim kp
        ' Sets the ten header captions. The 1500 widths set here are replaced by the per-column
        ' widths further down.
        For kp = 0 To 9
            myform.MSHFlexGrid1.set_ColWidth(kp, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, kp, heading(kp))
        Next kp

        ' Alignment 1 is left-centre and is used for the six text columns. Alignment 7 further
        ' down is right-centre and is used for the four amount columns. Each pair of calls sets
        ' both the data cells and the fixed header cell.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

        myform.MSHFlexGrid1.set_ColWidth(0, 700)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 2000)

        ' Sr is the next grid row to write, and it starts after the header and the blank row.
        Sr = 2
        Dim AreaCnt As Integer = 0
        Dim I_CAMT, I_OP_DAMT, I_OP_CAMT, I_DAMT, I_CRAMT As Double
        Dim P_DATE1, CrCompCode1, CrOpDate1, PrDueDate As String
        Dim p_dtf1, p_dtf2 As String
        Dim POS As Integer

        ' CalDrAmt is recomputed for each party. I_OP_DAMT and I_OP_CAMT are per-area sums that
        ' are reset after each area. I_DAMT, I_CRAMT and TGRAND start at the Visual Basic default
        ' of 0 and run over all areas.
        CalDrAmt = 0
        I_OP_DAMT = 0 : I_OP_CAMT = 0

        ' Each branch yields one row per document or detail line, with the columns DAMT, CAMT and
        ' PCODE. Purchases, transfers in and credit notes add to the credit side, while debit
        ' notes, sales and transfers out add to the debit side. Transfers and debit and credit
        ' notes count only when postinginaccount is true, and purchases and sales have no such
        ' filter.
        sqlbydebit = "select 0 AS DAMT,PURCHASE.GROSS AS CAMT,PCODE from purchase where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
        sqltdebit = "select 0 AS DAMT,transferin.GROSS AS CAMT,PCODE from transferin where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true "

        sqldebit = "select DEBIT.GROSS AS DAMT,0 AS CAMT,PCODE from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true "
        sqlsale = "select sale.GROSS AS DAMT,0 AS CAMT, PCODE from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
        sqltcredit = "select transferout.GROSS AS DAMT,0 AS CAMT,PCODE from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true"

        sqlbycredit = "select 0 AS DAMT,credit.GROSS AS CAMT,PCODE from credit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and postinginaccount = true "
        ' Money, voucher, journal, mjournal and footer lines are split by acctype. The comparison
        ' is done in upper case, so 'Cr' and 'cr' both match. CR lines give a credit amount and DR
        ' lines give a debit amount.
        sqlcbycredit = "select 0 AS DAMT,MONEYDETAIL.CRAMOUNT AS CMAT,PCODE from (moneydetail LEFT JOIN [MONEY]ON [MONEY].MNO=MONEYDETAIL.MNO)  where MONEYDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        sqlcbydebit = "select DRAMOUNT AS DAMT,0 AS CMAT,PCODE from (moneydetail LEFT JOIN  [MONEY]ON [MONEY].MNO=MONEYDETAIL.MNO)  where MONEYDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "
        sqlvoucher = "select 0 AS DAMT,VOUCHERDETAIL.CRAMOUNT AS CMAT,PCODE from (VOUCHERdetail LEFT JOIN [VOUCHER]ON [VOUCHER].MNO=VOUCHERDETAIL.MNO)  where VOUCHERDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        sqlvoucherdr = "select DRAMOUNT AS DAMT,0 AS CMAT,PCODE from (VOUCHERdetail LEFT JOIN [VOUCHER]ON [VOUCHER].MNO=VOUCHERDETAIL.MNO)  where VOUCHERDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "

        sqlcjournal = "select 0 AS DAMT,JOURNALDETAIL.CRAMOUNT AS CMAT,PCODE from (JOURNALdetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)  where JOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        sqldjournal = "select DRAMOUNT AS DAMT,0 AS CMAT,PCODE from (JOURNALdetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)  where JOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "

        sqlmjournal = "select 0 AS DAMT,MJOURNALDETAIL.CRAMOUNT AS CMAT,PCODE from (MJOURNALdetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)  where MJOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        sqlmjournaldr = "select DRAMOUNT AS DAMT,0 AS CMAT,PCODE from (MJOURNALdetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)  where MJOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR'"

        sqlfooter = "select 0 AS DAMT,footerdetail.CRAMOUNT AS CMAT,PCODE from footerdetail   where footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        sqlfooterdr = "select DRAMOUNT AS DAMT,0 AS CMAT,PCODE from footerdetail  where footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "

        ' UNION ALL keeps every row, so two equal amounts for one party both count. Column names
        ' come from the first branch, so the branches that alias the credit column CMAT still feed
        ' CAMT by position. The order of the branches does not matter because everything is
        ' summed.
        sqlstr = sqlbydebit & " UNION ALL " & sqltdebit & " UNION ALL " & sqldebit & " UNION ALL " & sqlsale & " UNION ALL " & sqltcredit & " UNION ALL " & sqlbycredit & " UNION ALL " & sqlcbycredit & " UNION ALL " & sqlcbydebit & " UNION  ALL " & sqlvoucher & " UNION ALL " & sqlvoucherdr & " UNION ALL " & sqlcjournal & " UNION ALL " & sqldjournal & " UNION ALL " & sqlmjournal & " UNION ALL " & sqlmjournaldr & " UNION ALL " & sqlfooter & " UNION ALL " & sqlfooterdr & " "
        ' The outer query sums per party, so each pcode appears at most once. For example, a sale
        ' of 1500 and a receipt of 1000 for party 12 give one row with DAMT 1500 and CAMT 1000. A
        ' party with no movement in the range has no row at all.
        sqlstr = "SELECT SUM(DAMT) AS DAMT, SUM(CAMT) AS CAMT, pcode FROM  ( " & sqlstr & " ) as tt GROUP BY pcode"

        apg_Rs = Nothing
        apg_Rs = New ADODB.Recordset
        On Error GoTo 0
        ' The static cursor gives a real RecordCount and allows the Filter applied for each party
        ' below.
        apg_Rs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        cnt = apg_Rs.RecordCount

        Sr = 2

        ' P_TCOM is pasted into IN(...) as it stands, so it must be a comma-separated list of area
        ' numbers such as "4,7".
        sqlstr = "SELECT areaname,areano FROM area WHERE areano IN (" & P_TCOM & ")"

        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next

        Do While Not rs2.EOF
            AreaNo = rs2.Fields("areano").Value

            ' Parties are chosen through their district, so every party whose partydistrict
            ' belongs to a district of this area is listed, sorted by name. The left join to
            ' district supplies districtname, which is shown in the HQtr column.
            sqlstr = "select party.*,district.districtname from party left join district on party.partydistrict=district.districtno where party.partydistrict IN (select districtno from district where areano=" & AreaNo & ") order by party.[pname]"

            rs1 = Nothing
            rs1 = New ADODB.Recordset
            On Error GoTo 0
            rs1.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next

            ' An area with no parties gets neither a heading nor a total row. An area whose
            ' parties have no movement still gets both, with a count of 0.
            If rs1.RecordCount > 0 Then

                ' CellBackColor applies to the current cell, so Row and Col are set first. The
                ' area name goes in the NAME column of its own row.
                myform.MSHFlexGrid1.Row = Sr
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Sr, 1, rs2.Fields("areaname").Value)

                Sr += 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' From here cnt counts the parties listed under this area, for the area total row.
                cnt = 0

                Do While Not rs1.EOF

                    CalDrAmt = 0

                    Acode = rs1.Fields("PCODE").Value

                    ' Each new Filter replaces the previous one and leaves only this party's
                    ' summed row visible, so RecordCount then reports 0 or 1.
                    apg_Rs.Filter = "PCODE =" & Acode

                    ' Parties without movement in the range are left out even when their opening
                    ' balance is not zero.
                    If apg_Rs.RecordCount > 0 Then

                        cnt = cnt + 1
                        TGRAND = TGRAND + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 0, rs1.Fields("pcode").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 1, rs1.Fields("PNAME").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 2, rs1.Fields("districtname").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 3, rs1.Fields("address1").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 4, rs1.Fields("city").Value)
                        ' Each non-empty phone is followed by a comma, so two phones show as
                        ' "2345,6789," and one shows as "2345,".
                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 5, IIf(IsDBNull(rs1.Fields("phone1").Value.ToString) Or (rs1.Fields("phone1").Value.ToString = ""), "", rs1.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rs1.Fields("phone2").Value.ToString) Or (rs1.Fields("phone2").Value.ToString = ""), "", rs1.Fields("phone2").Value.ToString & ","))

                        ' The opening balance comes from ReturnBalance for cdt1. A positive value
                        ' is shown as DR, and a negative one is shown as CR with the sign removed,
                        ' so zero shows as "0.00 DR".
                        CalDrAmt = ReturnBalance(Acode, cdt1, constring)

                        If CalDrAmt >= 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Sr, 6, Format(CalDrAmt, "########0.00") & " DR")
                        ElseIf CalDrAmt < 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Sr, 6, Format((CalDrAmt * -1), "########0.00") & " CR")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 7, Format(apg_Rs.Fields("DAMT").Value, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(Sr, 8, Format(apg_Rs.Fields("CAMT").Value, "########0.00"))
                        ' The closing balance is opening minus credit plus debit. For example,
                        ' opening 1000 DR with debit 1500 and credit 2000 gives 500 DR, and with
                        ' credit 3000 it gives 500 CR.
                        I_OP_CAMT = I_OP_CAMT + apg_Rs.Fields("CAMT").Value
                        I_CRAMT = I_CRAMT + apg_Rs.Fields("CAMT").Value
                        CalDrAmt = CalDrAmt - apg_Rs.Fields("CAMT").Value

                        I_OP_DAMT = I_OP_DAMT + apg_Rs.Fields("DAMT").Value
                        I_DAMT = I_DAMT + apg_Rs.Fields("DAMT").Value
                        CalDrAmt = CalDrAmt + apg_Rs.Fields("DAMT").Value
                        ' Unlike the opening column, a zero closing balance shows as "0.00 CR".
                        If CalDrAmt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Sr, 9, Format(CalDrAmt, "########0.00") & " DR")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(Sr, 9, Format((CalDrAmt * -1), "########0.00") & " CR")
                        End If
                        cltot = cltot + CalDrAmt
                        I_CAMT = I_CAMT + CalDrAmt

                        Sr = Sr + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If

                    rs1.MoveNext()

                Loop

                ' The area total row puts the party count in column 6 and the area's debit and
                ' credit sums in columns 7 and 8, all in yellow. No balance total is written.
                myform.MSHFlexGrid1.Row = Sr
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Sr, 6, "TOTAL : " & cnt)

                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.set_TextMatrix(Sr, 7, Format(I_OP_DAMT, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(Sr, 8, Format(I_OP_CAMT, "########0.00"))

                Sr = Sr + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' Resetting the sums makes the next area's total row show only its own parties.
                I_OP_DAMT = 0
                I_OP_CAMT = 0

                cltot = 0

            End If

            rs2.MoveNext()

        Loop

        ' The two extra rows leave one blank row between the last area total and the grand total
        ' row, and Rows stays one ahead of Sr.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        Sr = Sr + 2
        myform.MSHFlexGrid1.Row = Sr
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Sr, 6, "GRAND TOTAL : " & TGRAND)


        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        ' The grand totals are the debit and credit sums across every area shown.
        myform.MSHFlexGrid1.set_TextMatrix(Sr, 7, Format(I_DAMT, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(Sr, 8, Format(I_CRAMT, "########0.00"))

        ' WriteUserlog records the report title and at most the first 200 characters of the
        ' caption, together with the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cn.Close()

        rs1 = Nothing
        rs2 = Nothing
        GC.Collect()

    End Sub

End Class
