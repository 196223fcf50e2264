' Builds a sales register from two rounds of user choices on a shared selection form, then either
' fetches tax values or records the choices on a display stack and runs the register. It first
' settles the date range from the arguments, the company year or a date dialog, and reads
' transaction types, bill series, legend and other options from the form's grids. From the chosen
' types it unions queries that collect the tax accounts used in the period, and a second round
' lets the user pick among those accounts and set report options. Both rounds read grid rows by
' fixed position, so the order of each list passed to Sk_LoadCusparty must match the row indices
' read here. The result is Nothing on cancel, reject or no data, a query string when Check1 is
' ticked, or retval11 holding the stack depth and record array.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' DispRecord is an array, so the row written at DispStack + 1 lands in the caller's array,
    ''' while the increment of the ByVal DispStack stays local and reaches the caller only through
    ''' retval11.
    ''' </summary>
    Public Function SalesRegisterR_Main_OriginalRunning28082019(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Every runtime error below is skipped and execution continues at the next statement, so a
        ' failed open or query does not stop the method.
        On Error Resume Next
        Dim cn As New Connection
        cn.Open(constring)

        ' The target grid is emptied at once, before any choice is made, so a later cancel still
        ' leaves it blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        ' From here on the method works from cdt1 and cdt2 rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim ch As Recordset
        Dim sql As Object
        'Main Start
        If UseReportDateUniv = False Then
            'get date

            ch = New Recordset
            ' Only the first row of company is read; its yearfrom and yearto give the default
            ' period.
            sql = "SELECT yearfrom, yearto,prefix From company"
            ch.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A value that is not a date, or that equals the bare midnight time, counts as no date
            ' given, and the company financial year is used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = ch.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = ch.Fields("yearto").Value
                cdt1.AddDays(1)
                ' h_cdt1 is set only on this path; on every other path it keeps whatever value it
                ' already had when it is stored in column 17 and passed to SalesRegisterR.
                h_cdt1 = ch.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            ch.Close()
            ' A dialog result of 5 is handled as cancel: the connection is closed and the function
            ' returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv the company table is skipped and the dialog is shown only
            ' when a date is missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim hcdt1 As Object
        ' The escaped slashes force month-first with literal slashes whatever the locale, e.g. 5
        ' March 2019 becomes "03/05/2019", which fills the #...# date literals in the queries
        ' below.
        hcdt1 = Format(cdt1, "MM\/dd\/yyyy")
        Dim hcdt2 As Object
        hcdt2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim ck_sale As Object = 0
        Dim ck_tout As Object = 0
        Dim ck_debit As Object = 0
        Dim ck_credit As Object = 0
        Dim ck_rcm As Object = 0
        Dim ck_schoff As Object = 0
        Dim taxsql As String
        ' The five comma-separated items become grid rows 1 to 5, which are read below by
        ' position.
        taxsql = "|SL|Sale, Transferout,Sales/Credit Return,RCM,Debit"

        Dim ash_type_query As String
        ash_type_query = "SELECT TYPE"
        Dim ash_type_qfield As String
        ash_type_qfield = "2000"
        Dim ash_type_qjoin As String
        ash_type_qjoin = "1"
        ' Opens the shared selection form with the type list, the SALE and TOUT rows of
        ' BILLSERIES, and further option lists; the form's grids are read straight after this call
        ' returns.
        Sk_LoadCusparty(taxsql, 1, "Select Type", "3000", "1", 1, cn, 0, "", "SHOW DAY TOTAL", "SELECT BILLSERIES.SERIESNAME, BILLSERIES.SERIALNO FROM BILLSERIES where BillType='SALE' OR BillType='TOUT' ", 0, "SERIES NAME, SERIES NO", "3000,2000", "1,1", 1, cn, "|SL|SALE AMT, NET AMT, ON AMT", 1, ash_type_query, ash_type_qfield, ash_type_qjoin, 2, cn, "With Multi Discount", 1, "SELECT MULTI DISCOUNT", "3000", "1", 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' On reject the connection is closed and control falls through to the end, so the function
        ' returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Exit Function
            End If
            ' A single row is only the header, meaning nothing was listed to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
            Else
                ' Rows map in list order to sale, transfer out, credit return, RCM and, for the
                ' fifth item Debit, ck_schoff; ck_debit is never set and is passed on as 0.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    ck_sale = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    ck_tout = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                    ck_credit = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
                    ck_rcm = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
                    ck_schoff = 1
                End If
                ' Ticking no type means all five types.
                If ck_sale = 0 And ck_tout = 0 And ck_credit = 0 And ck_rcm = 0 And ck_schoff = 0 Then
                    ck_sale = 1 : ck_tout = 1 : ck_credit = 1 : ck_rcm = 1 : ck_schoff = 1
                End If

                Dim ck_series, nn As Object
                Dim n_par As String
                ck_series = 0

                ' Each ticked series row with a non-blank prefix in column 2 adds an OR-joined
                ' LIKE test, e.g. prefixes A and B give " sale.INVNO LIKE 'A%' OR sale.INVNO LIKE
                ' 'B%' ".
                For nn = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(nn, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(nn, 2) <> "" Then
                            If n_par = "" Then
                                n_par = " sale.INVNO LIKE '" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(nn, 2) & "%'"
                            Else
                                n_par = n_par & " OR sale.INVNO LIKE '" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(nn, 2) & "%' "
                            End If
                        End If

                        ' Ticked rows are counted even when their prefix is blank, so ticking only
                        ' blank rows skips the fallback below and leaves n_par empty.
                        ck_series = ck_series + 1
                    End If
                Next
                ' When no series row is ticked, every non-blank prefix is used.
                If ck_series = 0 Then
                    For nn = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(nn, 2) <> "" Then
                            If n_par = "" Then
                                n_par = " sale.INVNO LIKE '" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(nn, 2) & "%'"
                            Else
                                n_par = n_par & " OR sale.INVNO LIKE '" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(nn, 2) & "%' "
                            End If
                        End If

                    Next
                End If

                Dim ck_legend As Object

                ' Row 1 wins over row 2; with neither ticked the legend is 3.
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                    ck_legend = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                        ck_legend = 2
                    Else
                        ck_legend = 3
                    End If
                End If

                Dim ck_vat As Object
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                    ck_vat = 1
                Else
                    ck_vat = 0
                End If
                Dim ck_check As Boolean

                ' Check1 of this first round is captured before the form is closed and loaded
                ' again for the second round.
                If SK_FrmCusparty.Check1.Checked = True Then
                    ck_check = True
                Else
                    ck_check = False
                End If
                SK_FrmCusparty.Close()
                Dim sq_sal As Object
                sq_sal = ""
                Dim sq_tout As Object
                sq_tout = ""
                Dim sq_tcredit As Object
                sq_tcredit = ""
                Dim sq_debit As Object
                sq_debit = ""
                Dim sq_rcm As Object
                sq_rcm = ""
                Dim sq_rcm1 As Object
                sq_rcm1 = ""
                Dim sq_legend As Object
                sq_legend = ""
                Dim rslegend As Recordset
                rslegend = New Recordset
                ' Each type query returns the distinct tax-plan accounts of its detail lines in
                ' the period under the single column acc_cd, so the queries can be unioned.
                If ck_sale = 1 Then
                    sq_sal = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & hcdt1 & "# and #" & hcdt2 & "# "
                End If

                If ck_tout = 1 Then
                    sq_tout = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where transferout.invdate between #" & hcdt1 & "# and #" & hcdt2 & "# "
                End If

                Dim sql_c As Object
                Dim sq_tcreditsale As Object
                If ck_credit = 1 Then
                    ' Credit returns come from two sources, credit notes and sales-return lines
                    ' joined to sale, combined with UNION ALL and then made distinct.
                    sql_c = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where credit.creditdate between #" & hcdt1 & "# and #" & hcdt2 & "# "
                    sq_tcreditsale = "select distinct taxplan.account as acc_cd from (sale inner join salesreturndetail on sale.invno=salesreturndetail.creditno) inner join taxplan on salesreturndetail.taxtype=taxplan.taxname where sale.invdate between #" & hcdt1 & "# and #" & hcdt2 & "# "
                    sq_tcredit = "select distinct acc_cd from (" & sql_c & " union all " & sq_tcreditsale & ")"
                End If

                If ck_schoff = 1 Then
                    ' The debit query follows the fifth type choice, ck_schoff, not ck_debit.
                    sq_debit = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where debit.creditdate between #" & hcdt1 & "# and #" & hcdt2 & "# "

                End If
                If ck_rcm = 1 Then
                    ' Reverse-charge accounts come from purchases with invtype PUR, dated by
                    ' sdate.
                    sq_rcm = " select distinct taxplan.account as acc_cd from (purchase inner join purrevchargedetail on purchase.sno=purrevchargedetail.sno) inner join taxplan on purrevchargedetail.taxplan=taxplan.taxname where purrevchargedetail.invtype='PUR' and sdate between #" & hcdt1 & "# and #" & hcdt2 & "# "
                    sq_rcm1 = ""
                    ' Journal and voucher reverse-charge lines are added only when both checks
                    ' return True.
                    If MR_CheckTableExistance("voucherrevchargedetail", constring) = True And MR_CheckTableExistance("mjournalrevchargedetail", constring) = True Then
                        sq_rcm1 = "select distinct taxplan.account as acc_cd from (mjournal inner join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno) inner join taxplan on mjournalrevchargedetail.taxplan=taxplan.taxname where mjournalrevchargedetail.invtype='MJRL' and mdate between #" & hcdt1 & "# and #" & hcdt2 & "# " & " Union " & "select distinct taxplan.account as acc_cd from (voucher inner join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno) inner join taxplan on voucherrevchargedetail.taxplan=taxplan.taxname where voucherrevchargedetail.invtype='VHR' and mdate between #" & hcdt1 & "# and #" & hcdt2 & "# "
                    End If

                    If sq_rcm1 <> "" Then
                        sq_rcm = sq_rcm & " union " & sq_rcm1
                    End If
                End If
                Dim txwt As Object
                txwt = 0

                Dim txwt1 As Object
                txwt1 = 0
                Dim sq_all As Object
                sq_all = ""
                ' The first non-empty query becomes the base, txwt records which one it was and
                ' txwt1 becomes 1, e.g. sale and RCM chosen gives the sale query as base with txwt
                ' 1.
                If sq_sal <> "" Then
                    sq_all = sq_sal

                    txwt = 1
                    txwt1 = txwt1 + 1
                ElseIf sq_tout <> "" Then
                    sq_all = sq_tout
                    txwt = 2
                    txwt1 = txwt1 + 1
                ElseIf sq_tcredit <> "" Then
                    sq_all = sq_tcredit
                    txwt = 3
                    txwt1 = txwt1 + 1
                ElseIf sq_debit <> "" Then
                    sq_all = sq_debit
                    txwt = 4
                    txwt1 = txwt1 + 1
                ElseIf sq_rcm <> "" Then
                    sq_all = sq_rcm
                    txwt = 5
                    txwt1 = txwt1 + 1
                Else
                    sq_all = sq_sal & " union " & sq_tout & " union " & sq_tcredit & " union " & sq_debit & " union " & sq_rcm
                    txwt1 = 2
                End If
                ' Each remaining non-empty query other than the base is appended with UNION, so
                ' sale plus RCM yields the sale query union the RCM query.
                If txwt <> 1 And txwt1 = 1 And sq_sal <> "" Then
                    sq_all = sq_all & " union " & sq_sal
                End If
                If txwt <> 2 And txwt1 = 1 And sq_tout <> "" Then
                    sq_all = sq_all & " union " & sq_tout
                End If
                If txwt <> 3 And txwt1 = 1 And sq_tcredit <> "" Then
                    sq_all = sq_all & " union " & sq_tcredit
                End If
                If txwt <> 4 And txwt1 = 1 And sq_debit <> "" Then
                    sq_all = sq_all & " union " & sq_debit
                End If
                If txwt <> 5 And txwt1 = 1 And sq_rcm <> "" Then
                    sq_all = sq_all & " union " & sq_rcm
                End If
                ' Wrapping the union in an outer distinct select yields each account once, however
                ' many types used it.
                sq_legend = "select distinct acc_cd from (" & sq_all & ")"

                rslegend.Open(sq_legend, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                Dim acccodes As Object
                acccodes = ""
                ' The accounts are joined with commas and no quotes, e.g. 12 and 45 give "12,45",
                ' so the IN list below depends on the codes being usable as bare literals.
                Do While Not rslegend.EOF
                    If acccodes = "" Then
                        acccodes = CStr(rslegend.Fields("acc_cd").Value)
                    Else
                        acccodes = acccodes & "," & CStr(rslegend.Fields("acc_cd").Value)
                    End If

                    rslegend.MoveNext()
                Loop
                ' No account in the period means nothing to report; the user is told and the
                ' function returns Nothing.
                If acccodes = "" Then
                    MsgBox("No Transaction Exist")
                    cn.Close()
                    Exit Function
                End If

                ' Only accounttype 20 parties among the collected codes are listed, sorted by
                ' name, for the second round on the same form, which also offers the seven report
                ' options.
                taxsql = "SELECT distinct party.pname,party.pcode FROM party  WHERE party.accounttype=20 AND PCODE IN (" & acccodes & ") ORDER BY party.pname"

                '------register party-----'
                Sk_LoadCusparty(taxsql, 0, "SELECT TAX,CODE", "3000,1000", "1,1", 1, cn, 1, "", "Window Preview", "SHOW NO OF CASE,SHOW PRODUCT DETAIL,SHOW VAT WISE FREE PRODUCTS,|SL|TRANSACTED TAX ONLY,REGISTER PARTY,UNREGISTER PARTY,WITHOUT ZERO RATED TAX", 1, "", "4000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

                ' Reject or an empty account list in the second round also ends the method with
                ' Nothing.
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    cn.Close()
                    Exit Function
                End If

                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If
                Dim ck_noofcase As Boolean
                Dim ck_nofree As Boolean
                ck_nofree = False
                Dim ck_prdet As Boolean
                Dim ck_fresh As Boolean
                Dim ck_ptyfilter As Integer
                Dim ck_regpty As Integer
                Dim ck_unregpty As Integer
                Dim ck_vatwise As Boolean

                ck_ptyfilter = 0
                ck_regpty = 0
                ck_unregpty = 0
                ck_vatwise = False
                ' Option rows 1 to 7 map in order to ck_noofcase, ck_prdet, ck_fresh, ck_nofree,
                ' ck_regpty, ck_unregpty and ck_vatwise; an unticked Boolean keeps its default
                ' False.
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                    ck_noofcase = True
                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    ck_prdet = True
                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                    ck_fresh = True
                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                    ck_nofree = True
                End If
                ' Rows 5 and 6 each turn on ck_ptyfilter; ticking both leaves ck_regpty and
                ' ck_unregpty at 1.
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(5, 1) = 1 Then
                    ck_ptyfilter = 1
                    ck_regpty = 1


                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(6, 1) = 1 Then
                    ck_ptyfilter = 1
                    ck_unregpty = 1

                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(7, 1) = 1 Then
                    ck_vatwise = True
                End If


                Dim ck_prty As Object
                ck_prty = 0

                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If
                Dim t_prty As Object
                Dim ck_pty As Object
                ' Column 3 of each ticked row is added to a comma list and counted, e.g. two
                ' ticked rows with 12 and 45 give t_prty "12,45" and ck_prty 2.
                For ck_pty = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ck_pty, 1) = 1 Then
                        If t_prty = "" Then
                            t_prty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ck_pty, 3)
                        Else

                            t_prty = t_prty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ck_pty, 3)
                        End If
                        ck_prty = ck_prty + 1
                    End If
                Next

                ' With none ticked, every listed account is taken, so ck_prty ends equal to the
                ' number of data rows.
                If ck_prty = 0 Then
                    For ck_pty = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                        If t_prty = "" Then
                            t_prty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ck_pty, 3)
                        Else

                            t_prty = t_prty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ck_pty, 3)
                        End If
                        ck_prty = ck_prty + 1

                    Next

                End If




                ' The helpers called from here on receive constring, not this connection.
                cn.Close()
                ' Check1 of the second round decides between fetching tax values and running the
                ' register.
                If SK_FrmCusparty.Check1.Checked = True Then
                    RG_GetSaleRTaxValue(constring, hcdt1, hcdt2, ck_legend, n_par, ck_sale, ck_tout)

                Else
                    ' The new stack entry keeps an identifying tag in column 0 and, in columns 1
                    ' to 28, the same values in the same order as the arguments passed to
                    ' SalesRegisterR below; all but myform, constring and ck_prty are stored as
                    ' strings.
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "SALES REGISTER|PMS|" & 3
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = CStr(cdt1)
                    DispRecord(DispStack, 4) = CStr(cdt2)
                    DispRecord(DispStack, 5) = CStr(hcdt1)
                    DispRecord(DispStack, 6) = CStr(hcdt2)
                    DispRecord(DispStack, 7) = CStr(ck_sale)
                    DispRecord(DispStack, 8) = CStr(ck_tout)
                    DispRecord(DispStack, 9) = CStr(ck_credit)
                    DispRecord(DispStack, 10) = CStr(ck_rcm)
                    DispRecord(DispStack, 11) = CStr(ck_debit)
                    DispRecord(DispStack, 12) = CStr(ck_schoff)
                    DispRecord(DispStack, 13) = n_par
                    DispRecord(DispStack, 14) = CStr(ck_legend)
                    DispRecord(DispStack, 15) = CStr(ck_check)
                    DispRecord(DispStack, 16) = CStr(ck_vat)
                    DispRecord(DispStack, 17) = CStr(h_cdt1)
                    DispRecord(DispStack, 18) = CStr(t_prty)
                    DispRecord(DispStack, 19) = CStr(ck_noofcase)
                    DispRecord(DispStack, 20) = CStr(ck_prdet)
                    DispRecord(DispStack, 21) = CStr(ck_fresh)
                    DispRecord(DispStack, 22) = CStr(ck_nofree)
                    DispRecord(DispStack, 23) = CStr(ck_ptyfilter)
                    DispRecord(DispStack, 24) = CStr(ck_regpty)
                    DispRecord(DispStack, 25) = CStr(ck_unregpty)
                    DispRecord(DispStack, 26) = CStr(ck_vatwise)

                    DispRecord(DispStack, 27) = CStr(acccodes)
                    DispRecord(DispStack, 28) = ck_prty
                    ' The register runs with the settings just recorded, plus LoginOperator and
                    ' the report path and legend arguments.
                    SalesRegisterR(myform, constring, cdt1, cdt2, hcdt1, hcdt2, ck_sale, ck_tout, ck_credit, ck_rcm, ck_debit, ck_schoff, n_par, ck_legend, ck_check, ck_vat, h_cdt1, t_prty, ck_noofcase, ck_prdet, ck_fresh, ck_nofree, ck_ptyfilter, ck_regpty, ck_unregpty, ck_vatwise, acccodes, ck_prty, "", LoginOperator, RptMenuPath, RptLegend, False)
                End If
                SK_FrmCusparty.Close()


                ' The legend is reset from the type choice: 3 when both Sale and Transferout are
                ' selected, otherwise 1 when Sale is, otherwise 2 when Transferout is.
                If SK_FrmCusparty.Check1.Checked = True Then
                    ' The legend chosen in the first round is dropped here; if neither sale nor
                    ' transfer out is selected it stays 0.
                    ck_legend = 0
                    If ck_sale = 1 And ck_tout = 1 Then
                        ck_legend = 3
                    ElseIf ck_sale = 1 Then
                        ck_legend = 1
                    ElseIf ck_tout = 1 Then
                        ck_legend = 2
                    End If

                    Dim sq_y As String

                    ' On this path the function returns the query text instead of retval11.
                    sq_y = RG_SaleRQuery(constring, hcdt1, hcdt2, ck_legend, n_par)
                    SalesRegisterR_Main_OriginalRunning28082019 = sq_y
                    Exit Function
                End If

                ' Key "1" holds the stack depth after the push and key "2" the record array, so
                ' the caller learns where the new entry sits.
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                SalesRegisterR_Main_OriginalRunning28082019 = retval11
            End If
        End If
    End Function
End Class
