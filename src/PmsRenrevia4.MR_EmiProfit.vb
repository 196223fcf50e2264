Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform's MSHFlexGrid1 with one row per EMI and a totals row. p_Dt1 and p_Dt2 are
    ''' placed in #...# SQL date literals, so they need month-first text, as MR_EmiProfit_Main
    ''' passes them. pcode and acpcode are placed in IN lists, so each must be a comma-separated
    ''' list of codes such as "12,40". cdt1 and cdt2 are used only for the caption.
    ''' </summary>
    Public Sub MR_EmiProfit(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal acpcode As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped. A failed query therefore leaves a grid with headers
        ' only, not an error.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        Dim SubSql, PartyName, EmiNo, sno As Object
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim c As Integer = 0
        Dim rowcount As Integer = 0
        Dim loanamt, pamt, intamt, paidamt As Double
        loanamt = 0 : pamt = 0 : intamt = 0 : paidamt = 0

        Call JK_ShowProgressbar("EMI PROFIT REPORT ", "Preparing...", myform, 0, 0, "")
        c = 0

        myform.MSHFlexGrid1.Clear()
        ' Row 0 is the header and row 1 is the first data row, which is where sno starts.
        myform.MSHFlexGrid1.rows = 2
        ' Eight columns, indexed 0 to 7, which the totals block below addresses directly as 4 to
        ' 7.
        myform.MSHFlexGrid1.Set_cols(8)

        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "EMINO")
        myform.MSHFlexGrid1.Set_ColWidth(c, 800) : myform.MSHFlexGrid1.Set_ColAlignment(c, 1) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "PARTY")
        myform.MSHFlexGrid1.Set_ColWidth(c, 2000) : myform.MSHFlexGrid1.Set_ColAlignment(c, 1) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "ADDRESS")
        myform.MSHFlexGrid1.Set_ColWidth(c, 2000) : myform.MSHFlexGrid1.Set_ColAlignment(c, 1) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "MOBILE")
        myform.MSHFlexGrid1.Set_ColWidth(c, 1300) : myform.MSHFlexGrid1.Set_ColAlignment(c, 1) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "LOAN AMT")
        myform.MSHFlexGrid1.Set_ColWidth(c, 1400) : myform.MSHFlexGrid1.Set_ColAlignment(c, 7) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "P AMOUNT")
        myform.MSHFlexGrid1.Set_ColWidth(c, 1400) : myform.MSHFlexGrid1.Set_ColAlignment(c, 7) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "INTEREST")
        myform.MSHFlexGrid1.Set_ColWidth(c, 1400) : myform.MSHFlexGrid1.Set_ColAlignment(c, 7) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, c, "PAID")
        myform.MSHFlexGrid1.Set_ColWidth(c, 1400) : myform.MSHFlexGrid1.Set_ColAlignment(c, 7) : myform.MSHFlexGrid1.Set_ColAlignmentFixed(c, 1)
        c += 1
        myform.mshflexgrid1.fixedrows = 1
        myform.text = "EMI PROFIT REPORT"
        ' The caption shows the dates day-first, while the query uses the month-first p_Dt1 and
        ' p_Dt2.
        myform.Label3.text = "EMI PROFIT REPORT From :" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Show()

        ' A True result from this call means the run was cancelled, so the sub leaves with the
        ' headers already shown.
        If JK_ReSetProgressbar("EMI PROFIT REPORT ", "Preparing...", 0, 0, "", -1L) = True Then cn.Close() : Exit Sub

        ' PAIDAMT is the interest share of the amount paid: IAMT * (PDAMT*100 / (PAMT+IAMT)) /
        ' 100. For example, PAMT 9000, IAMT 1000 and PDAMT 5000 give 1000 * 5000 / 10000 = 500.
        ' The WHERE tests on moneydetail and adjustvalue drop rows with no match, so only EMIs
        ' with a type 15 credit adjustment in the range appear.
        SubSql = "select EMI.EMINO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,SUM(EMIDETAIL.PRINCIPALEMIAMOUNT) AS PAMT,SUM(EMIDETAIL.INTERESTAMOUNT) AS IAMT,SUM(ADJUSTVALUE.AMOUNT) AS PDAMT,((SUM(EMIDETAIL.INTERESTAMOUNT)*((SUM(ADJUSTVALUE.AMOUNT)*100)/(SUM(EMIDETAIL.PRINCIPALEMIAMOUNT)+SUM(EMIDETAIL.INTERESTAMOUNT))))/100) as PAIDAMT" & _
           " from ((((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join journal on emidetail.jrlno=journal.mno)left join adjustvalue on journal.mno=adjustvalue.tono)left join [money] on adjustvalue.fromno=[money].mno)left join moneydetail on [money].mno=moneydetail.mno)left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE " & _
           " where moneydetail.mdate BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " # and moneydetail.acctype='Cr' and adjustvalue.type=15 and adjustvalue.totype='Journal' and party.pcode in (" & pcode & ") and  EMI.INTERESTAC in (" & acpcode & ")" & _
           " group by EMI.EMINO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT " & _
           " order by EMI.PARTYNAME"

        ' Cursor type 3 is adOpenStatic and -1 is adLockUnspecified.
        rs.Open(SubSql, cn, 3, -1)

        PartyName = ""
        EmiNo = ""
        sno = 1
        ' The State = 1 test keeps the loop from running when the Open above failed and was
        ' skipped.
        While rs.State = 1 AndAlso rs.EOF = False
            If JK_ReSetProgressbar("EMI PROFIT REPORT ", "Preparing...", 0, 0, "", -1L) = True Then rs.Close() : cn.Close() : Exit Sub
            c = 0
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, rs.Fields("emino").Value) : c += 1
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, rs.Fields("PARTYNAME").Value) : c += 1
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, rs.Fields("ADDRESS1").Value) : c += 1
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, rs.Fields("mobileno").Value) : c += 1
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, Format(rs.Fields("loanamount").Value, "########0.00")) : c += 1
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, Format(rs.Fields("pamt").Value, "########0.00")) : c += 1
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, Format(rs.Fields("iamt").Value, "########0.00")) : c += 1
            myform.MSHFlexGrid1.Set_TextMatrix(sno, c, Format(rs.Fields("PAIDAMT").Value, "########0.00")) : c += 1

            ' Totals come from the raw field values. A Null field gives empty text, which Val
            ' reads as 0.
            loanamt = loanamt + Val(rs.Fields("loanamount").Value.ToString)
            pamt = pamt + Val(rs.Fields("pamt").Value.ToString)
            intamt = intamt + Val(rs.Fields("iamt").Value.ToString)
            paidamt = paidamt + Val(rs.Fields("PAIDAMT").Value.ToString)

            rowcount = rowcount + 1
            ' The filled row stays in place, a blank row is appended, and sno moves to it. The
            ' grid therefore always ends with one blank row after the data.
            sno = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            rs.MoveNext()
        End While

        ' A single record gets no totals row.
        If rowcount > 1 Then
            ' The totals go one row past the blank row left by the loop. For example, with 3
            ' records, rows 1 to 3 hold data, row 4 stays blank and row 5 holds the totals.
            sno = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            ' Setting row and col selects the cell, so CellFontBold and CellBackColor apply to
            ' that cell only.
            myform.MSHFlexGrid1.row = sno : myform.MSHFlexGrid1.col = 1 : myform.MSHFlexGrid1.CellFontBold = True
            ' Val(rowcount) yields the number itself, so 3 records give "Total:3".
            myform.MSHFlexGrid1.Set_TextMatrix(sno, 1, "Total:" & Val(rowcount))
            myform.MSHFlexGrid1.row = sno : myform.MSHFlexGrid1.col = 4 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Set_TextMatrix(sno, 4, Format(loanamt, "########0.00"))

            myform.MSHFlexGrid1.row = sno : myform.MSHFlexGrid1.col = 5 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Set_TextMatrix(sno, 5, Format(pamt, "########0.00"))

            myform.MSHFlexGrid1.row = sno : myform.MSHFlexGrid1.col = 6 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Set_TextMatrix(sno, 6, Format(intamt, "########0.00"))

            myform.MSHFlexGrid1.row = sno : myform.MSHFlexGrid1.col = 7 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Set_TextMatrix(sno, 7, Format(paidamt, "########0.00"))

            ' One more blank row is appended after the totals.
            sno = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        End If
        Call JK_CloseProgressbar()
        ' Only the connection is closed here; rs is left as it is.
        If cn.State = 1 Then cn.Close()
        ' Forces a full garbage collection before the sub returns.
        GC.Collect()
    End Sub

End Class
