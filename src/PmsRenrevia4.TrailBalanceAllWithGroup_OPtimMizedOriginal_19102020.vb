' Builds a group-wise trial balance request. It settles the reporting period from the company year
' or a date dialog, then shows a selection form listing account groups with two type options and
' reads back the user's choices. Those choices are stored as a new row of DispRecord and passed to
' TrailBalanceAllWithGroupSub together with the still-open selection form, which is closed only
' afterwards. Early exits close the recordset and connection and return Nothing; otherwise
' retval11 carries the stack counter and record array back.
Imports AxMSHierarchicalFlexGridLib
Imports ADODB
Partial Public Class PmsRenrevia4

    Function TrailBalanceAllWithGroup_OPtimMizedOriginal_19102020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal WindowRpt As Boolean = False, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped and execution continues, so an empty company table or a
        ' non-numeric grid cell leaves values at their defaults instead of stopping the method.
        On Error Resume Next
        Dim TrailBalanceAllWithGroup_OPtimMizedOriginal_19102020Err As New clsPmsErrorLog
        Dim ConnectionPMS As New ADODB.Connection
        ConnectionPMS.Open(constring)
        Dim retval7 As New ADODB.Recordset
        Dim TrailBalanceAllWithGroupErr As Long = 0
        Dim retval As Object = 0
        Dim sSql As Object
        sSql = "select * from company"
        retval7.Open(sSql, ConnectionPMS, CursorTypeEnum.adOpenStatic)
        ' user_level holds the company's yearfrom and is later stored as text in column 7.
        Dim user_level As Date = retval7("yearfrom").Value
        Dim DispRecord2(10) As String
        Dim rs13 As New ADODB.Recordset
        ' cdt1 and cdt2 are not declared in this method, so the period settled here stays visible
        ' outside it.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rs9 As New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            rs9.Open(sSql, ConnectionPMS, CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or that equals bare midnight, counts as unset; the
            ' period then falls back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs9("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs9("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = rs9("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs9.Close()
            ' On this branch the date dialog always runs; a return of 5 closes the recordset and
            ' connection and returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                retval7.Close()
                ConnectionPMS.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog is shown only when a date is unset, and the
            ' same return of 5 ends the method.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    retval7.Close()
                    ConnectionPMS.Close()
                    Exit Function
                End If
            End If
        End If
        Dim cdt1c As String
        ' The zero-padded month-first text forms go to the sub and to columns 3 and 4, while the
        ' Date values are stored in columns 5 and 6.
        cdt1c = Format(cdt1, "MM/dd/yyyy")
        Dim cdt2c As String
        cdt2c = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim FullFlag As Object
        Dim RegFlag As Object
        Dim CheckFlag As Object
        FullFlag = 0
        RegFlag = 0
        CheckFlag = 0



        sSql = "select groupaccount.groupname,groupaccount.groupaccno from groupaccount order by groupaccount.groupname"
        Dim ColHead As String
        Dim ColWidth As String
        Dim ColAlign As String
        ColHead = "Group Name, Group No"
        ColWidth = "1,1"
        ColAlign = "3000,1000"
        Dim RptCaption As String
        RptCaption = "Select Group Wise Trial Balance Report"
        ' The selection form must be loaded before its grids are read below; it stays open until
        ' the sub has used it.
        SK_LoadCusparty("With Stock Value, On Purchase InvAmt", 1, "Select Type", "3000", "1", 1, ConnectionPMS, 0, "", "Only Transaction", sSql, 0, ColHead, ColAlign, ColWidth, 1, ConnectionPMS, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptCaption, "", "", False)
        ' A grid with one row holds only its header, so there are no groups to choose and the
        ' method exits.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            retval7.Close()
            ConnectionPMS.Close()
            Exit Function
        End If
        ' Column 1 reading 1 in option row 1 sets RegFlag to 1, and in row 2 sets FullFlag to 2;
        ' both otherwise stay 0.
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            RegFlag = 1
        End If
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
            FullFlag = 2
        End If
        Dim DispCounter22 As Object
        DispCounter22 = 0
        Dim DispRecord23(100) As String
        Dim i1 As Object

        ' Groups whose column 1 reads 0 are collected, and their column 2 text is kept.
        ' DispRecord23 starts with indexes 0 to 100 and grows as needed.
        For i1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 1)) = 0 Then
                ' Once the counter passes the upper bound the array grows by one slot, so the
                ' 102nd selected group (counter 101) extends it to indexes 0 to 101.
                If CInt(DispCounter22) > UBound(DispRecord23) Then
                    ReDim Preserve DispRecord23(CInt(DispCounter22))
                End If
                DispRecord23(DispCounter22) = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i1, 2)
                CheckFlag = CheckFlag + 1
                DispCounter22 = DispCounter22 + 1
            End If
        Next i1


        Dim UseReportDate As Object
        ' The form's checkbox becomes 1 or 0 and is stored in column 8.
        If SK_FrmCusparty.Check1.Checked = True Then
            UseReportDate = 1
        Else
            UseReportDate = 0
        End If
        ConnectionPMS.Close()
        ' DispStack is passed ByVal, so the incremented counter reaches the caller only through
        ' retval11; the new row keeps every input needed to rerun this report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Trial Balance Group Wise|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt1c
        DispRecord(DispStack, 4) = cdt2c
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(user_level)
        DispRecord(DispStack, 8) = CStr(UseReportDate)
        ' Column 9 holds the whole array, and column 10 gives how many of its entries are used.
        DispRecord(DispStack, 9) = DispRecord23
        DispRecord(DispStack, 10) = CStr(DispCounter22)
        DispRecord(DispStack, 11) = CStr(FullFlag)
        DispRecord(DispStack, 12) = CStr(RegFlag)

        TrailBalanceAllWithGroupSub(myform, constring, cdt1c, cdt2c, cdt1, cdt2, user_level, UseReportDate, DispRecord23, DispCounter22, FullFlag, RegFlag, SK_FrmCusparty, WindowRpt)


        SK_FrmCusparty.Close()
        ' Clearing first means retval11 returns only this call's two entries.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        TrailBalanceAllWithGroup_OPtimMizedOriginal_19102020 = retval11
    End Function
End Class
