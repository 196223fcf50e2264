' Runs the multi-type voucher register report. It settles the reporting period from the passed
' dates, falling back to the company's financial year or a date dialog, and stores it in the
' shared cdt1 and cdt2. It then lets the user pick groups and voucher types on SK_FrmCusparty and
' hands those choices to SK_VoucherTypeMnodetail. The choices are flattened into a quoted group
' list and a comma list of voucher names, pushed onto the DispStack/DispRecord stack and returned
' through retval11. Every earlier exit closes the connection and returns Nothing.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4
        Public Function SK_VoucherTypeMnodetail_Main(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
            ' With Resume Next a failing statement is skipped rather than raised, so later steps
            ' still run after a failed Open or query.
            On Error Resume Next
            Dim clpmserrorlog As New clsPmsErrorLog
            Dim adocon As New ADODB.Connection
            adocon.Open(constring)
            ' Clears the host form's grid, label and caption first, so an early exit leaves the
            ' form blank instead of showing the previous report.
            myForm.mshflexgrid1.rows = 0
            myForm.mshflexgrid1.set_cols(0)
            myForm.label3.text = ""
            myForm.text = ""
            Dim rsnCus As New ADODB.Recordset
            Dim rs As New ADODB.Recordset
            Dim rsgrp As New ADODB.Recordset
            Dim gr As String
            Dim gcusparty As String
            Dim jtyp As String
            Dim m As String
            Dim strSql As String
            Dim f_date As String
            Dim t_date As String
            Dim strEx As String
            Dim i As Integer, ggroup As String
            Dim inc As Integer
            Dim vouchername As String
            Dim rsgrpname As String
            Dim rsvchname As String
            Dim f_pdate As Date
            Dim dcc As Object
            Dim i1 As Object
            Dim tdGroupno As String
            gr = ""
            ggroup = ""
            ' cdt1 and cdt2 are class fields, not locals, and the rest of the method reads the
            ' period from them.
            cdt1 = cddt1
            cdt2 = cddt2
            If UseReportDateUniv = False Then
                Dim rs1 As New ADODB.Recordset
                strSql = "SELECT yearfrom, yearto,prefix From company"
                rs1.Open(strSql, adocon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' Under Option Strict Off, comparing a Date with "12:00:00 AM" matches the
                ' default, unset Date. So an unset or invalid bound swaps in the company's
                ' yearfrom to yearto period.
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    cdt1 = rs1.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = rs1.Fields("yearto").Value
                    cdt1.AddDays(1)
                    f_pdate = rs1.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                rs1.Close()
                ' In this branch the date dialog opens even when valid dates were passed, and a
                ' return of 5 abandons the report.
                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo ExitPath
            Else
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    ' Here the dialog appears only when a bound is missing or unset.
                    If Sk_CallDateDialog(constring, 0) = 5 Then GoTo ExitPath
                End If
            End If
            ' Month-first text is the form the #...# date literals in the voucher-type query below
            ' are built from.
            f_date = VB.Format(cdt1, "MM/dd/yyyy")
            t_date = VB.Format(cdt2, "MM/dd/yyyy")
            cddt1 = cdt1
            cddt2 = cdt2
            ' Re-checks the bounds after the dialog, since it may have left them unusable.
            If Not IsDate(cdt1) Then GoTo ExitPath
            If Not IsDate(cdt2) Then GoTo ExitPath

            ' Lists each distinct voucher type posted within the period, as the source for the
            ' voucher choices.
            m = "Select Distinct Type As vchtype From Mjournal Where mdate between #" & f_date & "# And #" & t_date & "#"

            ggroup = "1"
            gcusparty = "3000"
            rsvchname = "Voucher Name"
            rsgrpname = "Select groupname, groupaccno from groupaccount order by groupname"
            tdGroupno = "1"
            jtyp = "3000"
            strEx = "Group Name,Gno"
            Dim speclstring As String
            speclstring = "Select Voucher Type Accounts Wise Report"
            ' After this call the code reads groups from MSHFlexGrid1 and voucher names from
            ' MSHFlexGrid2 of SK_FrmCusparty.
            Call Sk_LoadCusparty(m, 0, rsvchname, gcusparty, ggroup, 1, adocon, 0, "", "", rsgrpname, 0, strEx, jtyp, tdGroupno, 1, adocon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, speclstring, "", "", False)
            ' When the reject box is checked this branch is empty, so control falls to the final
            ' Close and nothing is returned.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Else

                ' A single row means only the header is present, so there is nothing to choose.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    GoTo ExitPath
                Else
                    i = 0
                    ' A 1 in column 1 marks a ticked row. Its column 2 group name is quoted with
                    ' embedded quotes doubled, so ticking Sundry Debtors and Bank's A/c gives
                    ' 'Sundry Debtors','Bank''s A/c'.
                    For dcc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(dcc, 1) = 1 Then
                            If gr = "" Then
                                gr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(dcc, 2), "'", "''") & "'"
                            Else
                                gr = gr + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(dcc, 2), "'", "''") & "'"
                            End If
                            inc = inc + 1
                            i = i + 1
                        End If
                    Next dcc
                    ' No ticked group is taken to mean every group.
                    If i = 0 Then
                        For dcc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                            If gr = "" Then
                                gr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(dcc, 2), "'", "''") & "'"
                            Else
                                gr = gr + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(dcc, 2), "'", "''") & "'"
                            End If
                            inc = inc + 1
                        Next dcc
                    End If
                End If

                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                    GoTo ExitPath
                Else
                    i = 0
                    ' Voucher names come from column 3 and are joined without quotes, e.g.
                    ' Sales,Receipt. As with groups, no ticks means every row.
                    For i1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 1) = 1 Then
                            If vouchername = "" Then
                                vouchername = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                            Else
                                vouchername = vouchername + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                            End If
                            inc = inc + 1
                            i = i + 1
                        End If
                    Next i1
                    If i = 0 Then
                        For i1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                            If vouchername = "" Then
                                vouchername = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                            Else
                                vouchername = vouchername + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 3)
                            End If
                            inc = inc + 1
                        Next i1
                    End If
                    If vouchername = "" Then
                        MsgBox("No Voucher Found...,Exiting!!")
                        GoTo ExitPath
                    End If

                End If

                SK_FrmCusparty.Close()
                ' Pushes this run onto the display stack. Slot 0 holds a report key, 1 the form, 2
                ' the connection string, 3 and 4 the dates as text, 5 and 6 the formatted dates, 7
                ' the group list and 8 the voucher names.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "OTHER REPORT-MULTI TYPE VOUCHER REGISTER|PMS|" & 3
                DispRecord(DispStack, 1) = myForm
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = f_date
                DispRecord(DispStack, 6) = t_date
                DispRecord(DispStack, 7) = gr
                DispRecord(DispStack, 8) = vouchername

                Call SK_VoucherTypeMnodetail(myForm, constring, cdt1, cdt2, f_date, t_date, gr, vouchername, LoginOperator)
                ' Returns the incremented DispStack under key "1" and DispRecord under "2", since
                ' DispStack was passed ByVal and the caller would not otherwise see the increment.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                adocon.Close()
                Return retval11

' Early exits land here, then the connection is closed after the block and the function ends
' without a return value.
ExitPath:

            End If
            adocon.Close()
        End Function
End Class
