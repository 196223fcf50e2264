' Runs a purchase register report by tax account. It fixes the date range, shows two selection
' dialogs through Sk_LoadCusparty, reads the user's choices back from the SK_FrmCusparty grids,
' and then calls PurchaseRegisterR. The first dialog picks purchases, transfers in or both, the
' date column, the value type and the purchase types. Those choices decide which tax accounts are
' queried from purchase, transfer-in and debit lines in the range. The second dialog lists only
' those accounts for the user to pick and sets the remaining flags. The choices are also stored as
' a new row of DispRecord, and the stack depth and array are returned in retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' An early Exit Function leaves the return value unassigned, so the caller gets Nothing
    ''' instead of the retval11 collection. Only the path that reaches the report returns the stack
    ''' and array.
    ''' </summary>
    Function PurchaseRegisterR_MAIN(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' A connection that cannot open raises to the caller. After it every failing statement is
        ' skipped silently, so a failed query or dialog leaves its variables at their earlier values
        ' and the code runs on.
        On Error GoTo 0
        Dim Clserror As New clsPmsErrorLog
        Dim cn As New ADODB.Connection 'CONNECTION 
        Dim rs As New ADODB.Recordset 'RECORDSET 
        Dim rs1 As New ADODB.Recordset 'RECORDSET 
        cn.Open(constring)
        On Error Resume Next
        Dim Opt1Status As Boolean
        Dim Opt2status As Boolean
        Dim sql As Object
        Dim zz1 As String
        Dim str0, str1, str2, Str3, Str4 As String
        Dim str5, str6, str7, Str9 As String
        Dim UserGroup As Integer
        Dim SelectDate As Integer
        Dim AdSql As String
        Dim Irow As Object
        Dim str8 As String
        Dim str11 As String

        Dim CdateFirst, CdateLast As String
        Dim Filter1 As String
        Dim bRejected As Integer
        Dim bDayWise As Boolean, bDocInfo As Boolean
        Dim VPrcount As Integer
        Dim VPcount As Integer

        Dim VPreturnval As Object
        Dim FirstDayOfFirstMonth As Date
        Dim SqL0 As Object
        Dim sQL1 As Object, sQL2 As Object

        '--------Accodring to Custom definition taking ReportdateUniv variable

        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim TmpCn5 As New ADODB.Recordset
            Dim zf As String
            zf = "SELECT yearfrom, yearto,prefix From company"
            TmpCn5.Open(zf, cn, 3, -1)
            ' A value equal to CDate("12:00:00 AM") is the empty Date, so an unset range falls
            ' back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then

                cdt1 = TmpCn5.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = TmpCn5.Fields("yearto").Value
                cdt1.AddDays(1)

                ' FirstDayOfFirstMonth is set only on this fallback path. Otherwise it keeps the
                ' empty Date and is stored that way in slot 12.
                FirstDayOfFirstMonth = TmpCn5.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1  'myreport date 1
                cdt2 = cddt2  'myreport date 2
            End If

            TmpCn5.Close()
            ' On this branch the date dialog is always shown. A result of 5 aborts the report and
            ' closes the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' Here the dialog appears only when a passed date is missing; valid dates go straight
            ' to the report.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        '----------------------------------According to dat setting custom dat function---------------  

        CdateFirst = Format(cdt1, "MM\/dd\/yyyy")
        CdateLast = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        ' Each comma-separated caption list becomes grid rows in the same order. That is why the
        ' grids are read by row index below: here row 1 is PURCHASE and row 2 is TRANSFERIN.
        str0 = "|SL|PURCHASE, TRANSFERIN"
        str1 = "PURCHASE TYPE"
        str2 = "2000"
        Str3 = "1"
        Str4 = "INV DATE,|SL|REC DATE"
        str5 = "SELECT TYPE"
        str6 = "|SL|PUR VAL,NET PUR, ON AMT"

        ' The purchase types fill MSHFlexGrid4, and its column 3 is later read as the filter
        ' value.
        Str11 = "SELECT PurchaseType.PurchaseType,PurchaseType.Sno FROM PurchaseType ORDER BY PurchaseType.PurchaseType"
        str7 = "PURCHASE TYPE, SNO"
        str8 = "3000,1000"
        Str9 = "1,1"
        rs.Open(Str11, cn, 3, -1)

        ' With no purchase types the dialog is built without the fourth grid, and Filter1 later
        ' falls back to "0".
        If rs.RecordCount > 0 Then
            Call Sk_LoadCusparty(str0, 1, str5, "3000", "1", 1, cn, 0, "", "DAY WISE TOTAL", Str4, 1, str1, str2, Str3, 2, cn, str6, 1, str1, str2, Str3, 2, cn, Str11, 0, str7, str8, Str9, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        Else
            Call Sk_LoadCusparty(str0, 1, str5, "3000", "1", 1, cn, 0, "", "DAY WISE TOTAL", Str4, 1, str1, str2, Str3, 2, cn, str6, 1, str1, str2, Str3, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        End If

        ' One row means only the header row exists, so there is nothing to choose.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()

            Exit Function
        Else

            UserGroup = 1

            ' Both rows checked or both unchecked select both sources (3). For example, row 1 = 1
            ' and row 2 = 0 gives 1, purchases only.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                UserGroup = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                UserGroup = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                UserGroup = 2
            End If

            ' AdSql is a column name spliced directly into the SQL. It is Invdate when the first
            ' option of MSHFlexGrid2 is ticked and sdate otherwise.
            AdSql = "sdate"

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                AdSql = "Invdate"
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                AdSql = "sdate"
            End If

            ' SelectDate maps the PUR VAL, NET PUR and ON AMT rows to 1, 2 and 3, defaulting to 3
            ' when none is ticked.
            SelectDate = 3

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                SelectDate = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                SelectDate = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                SelectDate = 3
            End If

            Filter1 = ""

            ' Ticked rows build a comma list. For example, ticked rows with values 7 and 9 give
            ' "7,9".
            If rs.RecordCount > 0 Then
                VPcount = 0
                If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                    Exit Function
                Else
                    For Irow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(Irow, 1) = 1 Then
                            If Filter1 = "" Then
                                Filter1 = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(Irow, 3)
                            Else
                                Filter1 = Filter1 & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(Irow, 3)
                            End If
                            VPrcount = VPrcount + 1
                            VPcount = VPcount + 1
                        End If
                    Next Irow
                End If

                ' When nothing is ticked, every row is taken. Because Filter1 is first set to 0,
                ' rows holding 5, 6 and 8 give "0,5,6,8".
                If VPcount = 0 Then
                    For Irow = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                        If Filter1 = "" Then
                            Filter1 = 0
                        End If
                        If Filter1 = "" Then
                            Filter1 = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(Irow, 3)
                        Else
                            Filter1 = Filter1 & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(Irow, 3)
                        End If
                        VPrcount = VPrcount + 1
                    Next Irow
                End If
            End If

            ' Keeps the value non-empty for its later use, for example when there were no purchase
            ' types.
            If Filter1 = "" Then
                Filter1 = 0
            End If

            ' Check1 on this first dialog is the DAY WISE TOTAL option.
            If SK_FrmCusparty.Check1.Checked = True Then
                bDayWise = True
            Else
                bDayWise = False
            End If

            bDocInfo = False


            SK_FrmCusparty.Close()

            ' Each variant collects the tax accounts used in the range. Debit lines are always
            ' included and are filtered on creditdate, not on AdSql.
            If UserGroup = 3 Then

                sql = " select distinct taxplan.account as acc_cd from " & _
                      "(purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) " & _
                      "inner join taxplan on purchasedetail.taxper=taxplan.taxname " & _
                      "where purchase." & AdSql & " between #" & CdateFirst & "# and #" & CdateLast & "# "

                sQL1 = " select distinct taxplan.account as acc_cd from " & _
                       "(transferin inner join transferindetail on transferin.sno=transferindetail.sno) " & _
                       "inner join taxplan on transferindetail.taxper=taxplan.taxname " & _
                       "where transferin." & AdSql & " between #" & CdateFirst & "# and #" & CdateLast & "# "

                sQL2 = " select distinct taxplan.account as acc_cd from " & _
                          "(debit inner join debitdetail on debit.creditno=debitdetail.creditno) " & _
                       "inner join taxplan on debitdetail.taxtype=taxplan.taxname " & _
                       "where debit.creditdate between #" & CdateFirst & "# and #" & CdateLast & "# "


                ' Only this variant wraps the union in an outer DISTINCT. Groups 1 and 2 can
                ' repeat a code, which is harmless inside the IN list built below.
                SqL0 = "select distinct acc_cd from (" & sql & " union all " & sQL1 & " union all " & sQL2 & ")"

            ElseIf UserGroup = 1 Then


                SqL0 = "select distinct taxplan.account as acc_cd from " & _
                       "(purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) " & _
                       "inner join taxplan on purchasedetail.taxper=taxplan.taxname " & _
                       "where purchase." & AdSql & " between #" & CdateFirst & "# and #" & CdateLast & "# " & _
                       " Union all select distinct taxplan.account as acc_cd from " & _
                       "(debit inner join debitdetail on debit.creditno=debitdetail.creditno) " & _
                       "inner join taxplan on debitdetail.taxtype=taxplan.taxname " & _
                       "where debit.creditdate between #" & CdateFirst & "# and #" & CdateLast & "# "

            ElseIf UserGroup = 2 Then

                SqL0 = "select distinct taxplan.account as acc_cd from " & _
                      "(transferin inner join transferindetail on transferin.sno=transferindetail.sno) " & _
                      "inner join taxplan on transferindetail.taxper=taxplan.taxname " & _
                      "where transferin." & AdSql & " between #" & CdateFirst & "# and #" & CdateLast & "# " & _
                      " Union all select distinct taxplan.account as acc_cd from " & _
                       "(debit inner join debitdetail on debit.creditno=debitdetail.creditno) " & _
                       "inner join taxplan on debitdetail.taxtype=taxplan.taxname " & _
                       "where debit.creditdate between #" & CdateFirst & "# and #" & CdateLast & "# "
            End If


            rs1.Open(SqL0, cn, 3, -1)

            Dim Zz2 As Object
            Zz2 = ""
            ' Joins the account codes into a comma list, so codes 12 and 15 give "12,15". The list
            ' is spliced unquoted into the IN clause.
            Do While Not rs1.EOF
                If Zz2 = "" Then
                    Zz2 = CStr(rs1.Fields("acc_cd").Value)
                Else
                    Zz2 = Zz2 & "," & CStr(rs1.Fields("acc_cd").Value)
                End If
                rs1.MoveNext()
            Loop
            ' No tax account used in the range means there is nothing to report, so the report
            ' stops after closing the connection.
            If Zz2 = "" Then
                MsgBox("No Transaction Exist")
                cn.Close()
                Exit Function
            End If

            '----------------call loadcusparty for accounts with sortingorder as flexgridvalues-----

            str0 = "SELECT party.pname,party.pcode FROM party " & _
            "  WHERE party.accounttype=20 AND PCODE IN (" & Zz2 & ")" & _
            " " & " ORDER BY party.pname"

            ' Opens the second dialog. Its grid 1 holds the matching accounttype 20 parties, and
            ' its option grids are the tax filters and Document Info.
            Call Sk_LoadCusparty(str0, 0, "TAX, Code", "3000,800", "1,1", 1, cn, 0, "", "Show Tax Wise Qty", "|SL|TRANSACTED TAX ONLY,WITHOUT ZERO RATED TAX", 1, "Select", "3000", "1", 1, cn, "Document Info", 1, "Select", "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            Else
                VPcount = 0
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    Exit Function
                Else
                    ' zz1 starts unassigned, and an unassigned String compares equal to "", so the
                    ' first ticked code starts the list.
                    For Irow = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Irow, 1) = 1 Then
                            If zz1 = "" Then
                                zz1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Irow, 3)
                            Else
                                zz1 = zz1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Irow, 3)
                            End If
                            VPrcount = VPrcount + 1
                            VPcount = VPcount + 1
                        End If
                    Next Irow
                End If

                ' With nothing ticked, all listed accounts are used. VPcount then equals the row
                ' count and travels on as VPreturnval.
                If VPcount = 0 Then
                    For Irow = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If zz1 = "" Then
                            zz1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Irow, 3)
                        Else
                            zz1 = zz1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Irow, 3)
                        End If
                        VPrcount = VPrcount + 1
                        VPcount = VPcount + 1
                    Next Irow
                End If
            End If
            VPreturnval = VPcount

            Opt1Status = False
            Opt2status = False
            ' The two options are tested separately, so TRANSACTED TAX ONLY and WITHOUT ZERO RATED
            ' TAX can both be true.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                Opt1Status = True
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                Opt2status = True
            End If

            ''---------------------------Rejected SK_FrmCusparty.Check1.Checked = True--------------------------
            If SK_FrmCusparty.Check1.Checked = True Then
                bRejected = 1
            Else
                bRejected = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                bDocInfo = True
            Else
                bDocInfo = False
            End If

            SK_FrmCusparty.Close()

            ' The connection is closed before the report call, and PurchaseRegisterR is given
            ' constring, not cn.
            cn.Close()


            '---------Storing values to Array----------------------------     

            DispStack = DispStack + 1

            ' Slots 1 to 18 hold the same values, in the same order, that are passed to
            ' PurchaseRegisterR below. That lets a stored row describe the whole report request.
            DispRecord(DispStack, 0) = "PURCHASE REGISTER A/C" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring

            DispRecord(DispStack, 3) = CdateFirst
            DispRecord(DispStack, 4) = CdateLast

            DispRecord(DispStack, 5) = CStr(cdt1)


            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(UserGroup)
            DispRecord(DispStack, 8) = AdSql

            DispRecord(DispStack, 9) = CStr(SelectDate)
            DispRecord(DispStack, 10) = Filter1
            DispRecord(DispStack, 11) = CStr(bDayWise)
            DispRecord(DispStack, 12) = CStr(FirstDayOfFirstMonth) 'Firstdayof first financial yeat

            DispRecord(DispStack, 13) = zz1 'selected ACCOUNT TYPES

            DispRecord(DispStack, 14) = CStr(bRejected)
            DispRecord(DispStack, 15) = CStr(Opt1Status)
            DispRecord(DispStack, 16) = CStr(Opt2status)
            DispRecord(DispStack, 17) = CStr(zz2)    'account type values
            DispRecord(DispStack, 18) = VPreturnval 'returnvalue;

            '(-------------------------------------------------Passing values to Procvedure----------------------------)

            PurchaseRegisterR(myform, constring, CdateFirst, CdateLast, cdt1, cdt2, UserGroup, AdSql, SelectDate, Filter1, bDayWise, FirstDayOfFirstMonth, zz1, bRejected, Opt1Status, Opt2status, CStr(zz2), VPreturnval, LoginOperator, False, bDocInfo)
        End If

        ' retval11 is not declared here, so it belongs to the wider class. It is cleared so that
        ' only this call's key "1" (depth) and key "2" (array) are returned.
        retval11.Clear()


        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)


        PurchaseRegisterR_MAIN = retval11

    End Function

End Class
