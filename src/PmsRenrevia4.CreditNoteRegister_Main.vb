' Gathers the options for a credit note register through a run of selection dialogs, then runs the
' report and records its parameters so it can be replayed. First the date range is settled, either
' from the company's financial year or from the values passed in, and a date dialog is shown. One
' dialog picks report type, parties and flags, and a second picks 'CDT' bill series, all read back
' from the checked cells of the SK_FrmCusparty grids. The collected values are pushed as a new
' entry onto DispRecord before CreditNoteRegister is called. The result is the retval11 collection
' holding the new stack level and the record array. Cancelling a dialog closes the connection and
' ends the method early.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports ADODB

Partial Public Class PmsRenrevia4


#Region "CreditNote Register"


    ''' <summary>
    ''' DispStack is passed ByVal, so the increment below does not reach the caller and comes back
    ''' only through the returned collection. DispRecord is an array, so writes to its elements are
    ''' seen by the caller.
    ''' </summary>
    Public Function CreditNoteRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error skips to the next statement, so a failed query or a missing grid cell
        ' leaves variables at their defaults and the method carries on.
        On Error Resume Next
        Dim err As New clsPmsErrorLog
        Dim cn As Connection
        Dim sql As String
        Dim cDate1 As String
        Dim cDate2 As String
        cn = New Connection
        cn.Open(constring)
        ' Empties the form's grid so the report fills a blank grid.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""

        Dim kk As Object
        Dim pp As Integer
        Dim ff As Integer
        Dim CrNotenamestr As String
        Dim TaxstrArr As String
        Dim PartyNameStr As String
        Dim taxnamestr As String
        Dim brokernamestr As String
        Dim citynamestr As String
        Dim yearstart As Date
        Dim ff_CreditNote As Integer
        Dim ff_UnadjustedCreditNote As Integer
        Dim ff_Adjust_CreditNote As Integer

        ' cdt1 and cdt2 are not declared in this method, so values written here outlive the call.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim rsCompany As Recordset
        rsCompany = New Recordset

        ' Without the universal report dates, the company table is read so its financial year can
        ' fill unset bounds.
        If UseReportDateUniv = False Then
            sql = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' An unset Date equals CDate("12:00:00 AM"). If either bound is unset, the company's
            ' financial year supplies both bounds and yearstart.
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM")) Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                ' yearstart is set only on this path. Elsewhere it keeps the default Date, which
                ' is still written to DispRecord slot 14.
                yearstart = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            ' The date dialog runs whether or not the company year was used. A return value of 5
            ' abandons the report after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With universal dates, the dialog appears only when a bound is unset.
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM")) Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        ' The backslash-escaped slashes force literal '/' separators whatever the culture's date
        ' separator. These strings go into the #-delimited date literals of the queries below.
        cDate1 = Format(cdt1, "MM\/dd\/yyyy")
        cDate2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim ff_AdjustedSales As Integer
        Dim ff_AdjustCreditNote_Netsalebyamt As Integer

        Dim ParameterFirm As Boolean
        Dim typeoptions As String
        ParameterFirm = False
        typeoptions = "|SL|All Credit Note, Adjust Credit Note, Unadjusted Credit Note"
        ' The party list is a UNION over parties with accounttype 1 that have credit, sale or
        ' transferout rows in the range. UNION drops duplicates, so a party found in several
        ' tables is listed once.
        Call sk_loadCusparty(typeoptions, 1, "Select type", "4000,2000", "1", 2, cn, 0, "", "Sale With In Six Month", _
        "select distinct (party.pname), party.pcode from party left join credit on credit.pcode=party.pcode where party.accounttype=1 and credit.creditdate between # " & cDate1 & "# and # " & cDate2 & "#  union select distinct (party.pname), party.pcode from party left join sale on sale.pcode=party.pcode where party.accounttype=1 and sale.invdate between # " & cDate1 & "# and # " & cDate2 & "# union select distinct (party.pname), party.pcode from party left join transferout on transferout.pcode=party.pcode where party.accounttype=1 and transferout.invdate between # " & cDate1 & "# and # " & cDate2 & "# order by party.pname", _
        0, "Party Name, Party Code", PartyNameStr, "1,1", 1, cn, "Incl. Return(Sales), Incl. Return(Tout),|SL|Transacted Tax Only", 1, "Select type", "4000", "1", 1, cn, _
                 "SALE AMT,|SL| NET SALE, ON AMT", 1, taxnamestr, brokernamestr, citynamestr, 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select CreditNote / Party Wise AMT", "", "", False)
        ' cbCheckReject being checked means the dialog was cancelled.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else
            ff_AdjustCreditNote_Netsalebyamt = 0
            ' Only the first checked row of rows 1 to 3 counts. For example, rows 2 and 3 both
            ' checked gives 2, and none checked leaves 0. Cells are strings compared to 1 under
            ' Option Strict Off.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                ff_AdjustCreditNote_Netsalebyamt = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                ff_AdjustCreditNote_Netsalebyamt = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                ff_AdjustCreditNote_Netsalebyamt = 3
            End If

            pp = 0
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            Else
                ' Joins column 3 of each checked row with commas. ff counts every name added, and
                ' pp counts only checked rows.
                For kk = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(kk, 1) = 1 Then
                        If CrNotenamestr = "" Then
                            CrNotenamestr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(kk, 3)
                        Else
                            CrNotenamestr = CrNotenamestr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(kk, 3)
                        End If
                        ff = ff + 1
                        pp = pp + 1
                    End If
                Next kk
            End If

            ' With nothing checked, every row is taken. For example, three unchecked rows holding
            ' A, B and C give "A,B,C".
            If pp = 0 Then
                For kk = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If CrNotenamestr = "" Then
                        CrNotenamestr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(kk, 3)
                    Else
                        CrNotenamestr = CrNotenamestr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(kk, 3)
                    End If
                    ff = ff + 1
                Next kk
            End If

            ' ff_CreditNote and ff_Adjust_CreditNote are independent 0/1 flags, so both can be
            ' set.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                ff_CreditNote = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                ff_Adjust_CreditNote = 1
            End If

            ' Row 3 of this grid alone decides ParameterFirm.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                ParameterFirm = True
            Else
                ParameterFirm = False
            End If

            ' 3 is the default when neither row 1 nor row 2 of MSHFlexGrid4 is checked.
            ff_AdjustedSales = 3


            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                ff_AdjustedSales = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                ff_AdjustedSales = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                ff_AdjustedSales = 3
            End If

            ' Check1 gives ff_UnadjustedCreditNote as 1 or 0.
            If SK_FrmCusparty.Check1.Checked = True Then
                ff_UnadjustedCreditNote = 1
            Else
                ff_UnadjustedCreditNote = 0
            End If
            sql = "select seriesname from billseries where billtype ='CDT' order by seriesname"
            ' rsCompany was closed earlier and is now reused for the bill series query.
            rsCompany = Nothing
            rsCompany = New Recordset
            rsCompany.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' When no 'CDT' series exist, the second dialog is skipped and TaxstrArr stays empty.
            If rsCompany.EOF = False Then
                Call sk_loadCusparty(sql, 0, "Select type", "4000,2000", "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type", "", "", False)
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    SK_FrmCusparty.Close()
                    cn.Close()
                    Exit Function
                End If
                pp = 0
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    SK_FrmCusparty.Close()
                    cn.Close()
                    Exit Function
                Else
                    For kk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 1) = 1 Then
                            If TaxstrArr = "" Then
                                ' Each series name is single-quoted for an SQL IN list. For
                                ' example, two checked series X and Y give "'X','Y'".
                                TaxstrArr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                            Else
                                TaxstrArr = TaxstrArr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                            End If
                            ff = ff + 1
                            pp = pp + 1
                        End If
                    Next kk
                End If
                ' As with the first dialog, checking nothing selects every series.
                If pp = 0 Then
                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        Exit Function
                    Else
                        For kk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                            If TaxstrArr = "" Then
                                TaxstrArr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                            Else
                                TaxstrArr = TaxstrArr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                            End If
                            ff = ff + 1
                            pp = pp + 1
                        Next kk
                    End If
                End If
            End If

            'Call calls other report to viewer
            DispStack = DispStack + 1
            ' Slot 0 holds a pipe-separated tag. Slots 3 to 15 follow the same order as the
            ' arguments from cDate1 to ParameterFirm in the CreditNoteRegister call below.
            DispRecord(DispStack, 0) = "Accounts,Credit Note Register" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cDate1
            DispRecord(DispStack, 4) = cDate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CrNotenamestr
            DispRecord(DispStack, 8) = CStr(ff_CreditNote)
            DispRecord(DispStack, 9) = CStr(ff_Adjust_CreditNote)
            DispRecord(DispStack, 10) = CStr(ff_AdjustedSales)
            DispRecord(DispStack, 11) = CStr(ff_AdjustCreditNote_Netsalebyamt)
            DispRecord(DispStack, 12) = CStr(ff_UnadjustedCreditNote)
            DispRecord(DispStack, 13) = TaxstrArr
            DispRecord(DispStack, 14) = CStr(yearstart)
            DispRecord(DispStack, 15) = CStr(ParameterFirm)

            ' The report runs with the collected values plus the operator, menu path, legend and
            ' letter format passed in.
            Call CreditNoteRegister(myform, constring, cDate1, cDate2, cdt1, cdt2, CrNotenamestr, ff_CreditNote, ff_Adjust_CreditNote, ff_AdjustedSales, ff_AdjustCreditNote_Netsalebyamt, ff_UnadjustedCreditNote, TaxstrArr, yearstart, ParameterFirm, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' Key "1" carries the incremented stack level and key "2" the updated record array
            ' back to the caller.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            ' On the path where the first dialog's grid has only its header row, execution skips
            ' this block and the function returns Nothing.
            Return retval11
        End If


    End Function
#End Region
    
End Class
