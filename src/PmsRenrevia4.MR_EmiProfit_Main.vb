' Runs the EMI profit report for paid installments: it settles a date range, lets the user pick
' parties and interest accounts, then hands the choices to MR_EmiProfit. Dates come from the
' caller, from the company's financial year, or from Sk_CallDateDialog. Sk_LoadCusparty fills the
' SK_FrmCusparty grids, and their selections are turned into comma-separated code lists. The
' settings are pushed onto DispStack/DispRecord so the report can be rerun. Both are returned
' through the shared retval11 collection.
Partial Public Class PmsRenrevia4
    Function MR_EmiProfit_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A statement that fails is skipped and execution continues with the next line, so a
        ' failure does not leave the function.
        On Error Resume Next
        Dim grdfld
        Dim dt1, dt2
        Dim dd, grdfld2
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim Sql As String
        ' Without the universal report dates, the company year bounds fill in a missing date
        ' before the date dialog is shown.
        If UseReportDateUniv = False Then
            Dim rs2 As New ADODB.Recordset
            Sql = "SELECT yearfrom, yearto,prefix From company"
            rs2.Open(Sql, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' "12:00:00 AM" is how an unset Date renders, so this test treats an empty bound the
            ' same as an invalid one.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs2!yearfrom
                cdt1.AddDays(-1)
                cdt2 = rs2!yearto
                cdt1.AddDays(1)
                h_cdt1 = rs2!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs2.Close()

            ' A dialog result of 5 closes the connection and ends the function with no return
            ' value, so no report is produced.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Function
            End If
        Else
            ' With universal dates, the dialog appears only when a bound is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn1.Close()
                    Exit Function
                End If
            End If
        End If 'useReport

        ' The MM/dd/yyyy form suits the #...# date literals in the SQL below; for example, 5 March
        ' 2024 becomes 03/05/2024.
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        '*** THIS REPORT IS FOR PAID EMI ONLY
        Sql = "select DISTINCT EMI.PARTYNAME,EMI.PCODE from ((((((EMI " & _
            "left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join journal on emidetail.jrlno=journal.mno)left join adjustvalue on journal.mno=adjustvalue.tono)left join [money] on adjustvalue.fromno=[money].mno)left join moneydetail on [money].mno=moneydetail.mno)left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE " & _
            " where moneydetail.mdate BETWEEN # " & dt1 & "# and # " & dt2 & " # and moneydetail.acctype='Cr' and adjustvalue.type=15 and adjustvalue.totype='Journal' " & _
            " order by PARTYNAME"

        ' The party query above lists parties that have a credit money entry in the range adjusted
        ' (type 15) against the journal of an EMI detail.
        Dim Width As String = "4000,800"
        Dim ColAlign As String = "1,1"
        Dim caption As String = "Select Party:"
        ' The second list offers the parties used as an EMI interest account.
        Dim Sql2 As String = "select DISTINCT PARTY.PNAME,PARTY.PCODE from EMI  LEFT JOIN PARTY ON EMI.INTERESTAC=PARTY.PCODE order by PNAME"
        Dim Width2 As String = "4000,800"
        Dim ColAlign2 As String = "1,1,1"
        Dim caption2 As String = "Select :"
        ' Sk_LoadCusparty fills SK_FrmCusparty, whose grids are read below, so it must run before
        ' those loops.
        Sk_LoadCusparty(Sql, 0, caption, Width, ColAlign, 1, cn1, 0, "", "", Sql2, 0, caption2, Width2, ColAlign2, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A single row is only the header, meaning the party query found nothing.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn1.Close() : Exit Function
        ' When the reject box is ticked, the function closes the connection and returns nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
        Else
            Dim i
            Dim HasCheckedFld
            HasCheckedFld = 0
            ' Column 1 holds 1 for a ticked row and column 3 holds its code, so ticking codes A1
            ' and B2 gives "A1,B2".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If grdfld = "" Then
                        grdfld = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        grdfld = grdfld & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) & ""
                    End If
                    HasCheckedFld = HasCheckedFld + 1
                    dd = 5
                End If
            Next
            ' If no row is ticked, every listed code is used.
            If HasCheckedFld = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If grdfld = "" Then
                        grdfld = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        grdfld = grdfld & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) & ""
                    End If
                    dd = 5
                Next
            End If
            HasCheckedFld = 0
            ' The second grid is read the same way into grdfld2, with the counter reset first.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If grdfld2 = "" Then
                        grdfld2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        grdfld2 = grdfld2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3) & ""
                    End If
                    HasCheckedFld = HasCheckedFld + 1
                    dd = 5
                End If
            Next
            If HasCheckedFld = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If grdfld2 = "" Then
                        grdfld2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        grdfld2 = grdfld2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3) & ""
                    End If
                    dd = 5
                Next
            End If
            ' The form is closed only after both grids have been read.
            SK_FrmCusparty.Close()

            ' Column 0 holds the report title, and columns 1–8 hold the arguments needed to rerun
            ' MR_EmiProfit.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "EMI PROFIT REPORT|PMS|" & 5
            DispRecord(DispStack, 1) = myform ' form object
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(dt1)
            DispRecord(DispStack, 4) = CStr(dt2)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(grdfld)
            DispRecord(DispStack, 8) = CStr(grdfld2)
            MR_EmiProfit(myform, constring, dt1, dt2, cdt1, cdt2, grdfld, grdfld2, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' Key "1" carries the new stack depth and key "2" carries the record array back to the
            ' caller.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn1.Close()
            Return retval11
        End If
    End Function
End Class
