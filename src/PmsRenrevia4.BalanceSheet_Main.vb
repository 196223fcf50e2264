' Builds a balance-sheet report request: it settles a date range, lets the user choose account
' groups, records the settings and hands them to BalanceSheetSub. The dates come from the passed
' values, from the company year bounds, or from SK_CallDateDialog, and the class-level cdt1 and
' cdt2 carry them into the later steps. The group choice is read back from the SK_FrmCusparty grid
' after SK_LoadCusparty fills it. The result goes into the shared retval11 collection, which is
' cleared on each call.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns retval11 with key "1" holding the new stack depth and key "2" holding the record
    ''' array. It exits with Nothing if the connection fails, the company query fails, the date
    ''' dialog returns 5, or the grid shows no groups.
    ''' </summary>
    Public Function BalanceSheet_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
  Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) '3 Feb 2015 add letterformat
        ' Because errors resume, only the Err checks after the two opens stop the method early.
        On Error Resume Next
        Dim SqlStr As Object
        Dim FromDate As Object
        Dim Todate As Object
        Dim CompanyWisenew As Object
        Dim Con1 As New ADODB.Connection
        Con1.Open(constring)
        If Err.Number <> 0 Then Exit Function
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim RsCompyDate As New ADODB.Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            RsCompyDate.Open(SqlStr, Con1, ADODB.CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then Con1.Close() : Exit Function
            ' When either passed date is not a date or is the bare midnight value, the company's
            ' yearfrom and yearto replace both ends of the range.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = RsCompyDate!yearfrom
                cdt1.AddDays(-1)

                cdt2 = RsCompyDate!yearto
                cdt1.AddDays(1)

                h_cdt1 = RsCompyDate!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsCompyDate.Close()
            If SK_CallDateDialog(constring, 0) = 5 Then Con1.Close() : Exit Function
        Else

            ' With universal report dates, the dialog is shown only when a passed date is unset.
            ' Otherwise the passed dates are kept as they are.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If SK_CallDateDialog(constring, 0) = 5 Then Con1.Close() : Exit Function
            End If
        End If

        ' The escaped slash keeps a literal separator whatever the locale, so 31 March 2015
        ' becomes "03/31/2015".
        FromDate = Format(cdt1, "MM\/dd\/yyyy")
        Todate = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        SqlStr = "select groupaccount.groupname,groupaccount.groupaccno from  groupaccount where accountbook = 'B' order by groupname"
        Dim ShowColCaption As Object
        Dim ShowColAlign As Object
        Dim ShowColWidth As Object
        Dim reoprt As Object

        ShowColCaption = "Group Name, Group No"
        ShowColAlign = "1,1"
        ShowColWidth = "3000,1000"
        reoprt = "Select Group Wise Report"
        SK_LoadCusparty(SqlStr, 0, ShowColCaption, ShowColWidth, ShowColAlign, 1, Con1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reoprt, "", "", False)
        ' A single row is the header alone, which means there are no groups to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Con1.Close() : Exit Function
        Dim SingleRecord() As String
        Dim Flag() As Integer
        Dim Colcount As Integer
        Colcount = Val(SK_FrmCusparty.MSHFlexGrid1.Rows)
        ' Both arrays are indexed by grid row number, so slot 0 stays unused and slots run 0 to
        ' at least 100.
        ReDim SingleRecord(Math.Max(100, Colcount))
        ReDim Flag(Math.Max(100, Colcount))
        Dim k, kk As Object
        k = 0
        For kk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Column 1 holds the tick (1 when chosen) and column 2 holds the group number. For
            ' example, ticked rows 2 and 5 with numbers 10 and 14 give "'10','14'".
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 1) = 1 Then
                If CompanyWisenew = "" Then
                    CompanyWisenew = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                Else
                    CompanyWisenew = CompanyWisenew & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                End If
                SingleRecord(kk) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2)
                Flag(kk) = 1
                k = k + 1
            End If
        Next kk
        ' When nothing is ticked, every group goes into the list, but Flag stays zero for every
        ' row.
        If k = 0 Then
            For kk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If CompanyWisenew = "" Then
                    CompanyWisenew = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                Else
                    CompanyWisenew = CompanyWisenew & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2) & "'"
                End If
                SingleRecord(kk) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(kk, 2)
            Next kk
        End If
        ' Pushes a new frame. Slot 0 tags the report title and slots 1 to 9 keep every argument
        ' needed to run BalanceSheetSub again.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Balance Sheet" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(FromDate)
        DispRecord(DispStack, 4) = CStr(Todate)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(CompanyWisenew)
        DispRecord(DispStack, 8) = SingleRecord
        DispRecord(DispStack, 9) = Flag
        ' BalanceSheetSub receives the resolved dates in both display and Date form, together with
        ' the group list and per-row arrays.
        BalanceSheetSub(myform, constring, FromDate, Todate, cdt1, cdt2, CompanyWisenew, SingleRecord, Flag, SK_FrmCusparty, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is shared, so it is cleared before the stack depth and records are added.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Con1.Close()
        Return retval11
    End Function

End Class
