' Works out a report period, shows a selection dialog listing account groups, gathers the user's
' choices and passes them to TrailBalanceAllWithGroupSub_ORG to build a group-wise trial balance.
' One connection opened from constring serves the company lookups and the group list, and it is
' closed on each exit after it opens. cdt1, cdt2, h_cdt1 and retval11 are not declared here, so
' they are state shared outside this method. The chosen arguments are also pushed onto DispRecord,
' and the updated stack is returned through retval11.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class PmsRenrevia4

    Public Function TrailBalanceAllWithGroup_ORG(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection that cannot open is raised to the caller. After it any failing statement
        ' is skipped and the next one runs, so a failed step leaves its variables at their
        ' defaults.
        On Error GoTo 0
        Dim H_cDt As Object
        Dim orgflg As Object, temporary As Object
        Dim stdt As Object
        Dim endate As Object
        Dim ByAc_O As Object, ByGn_O As Object, ByHn_o As Object
        Dim RangeFrom As Object, RangeTo As Object

        Dim errlog As New clsPmsErrorLog
        Dim ScndAdoCon As New ADODB.Connection
        ScndAdoCon.Open(constring)
        On Error Resume Next

        Dim pono As Object
        Dim rstemp As New ADODB.Recordset
        Dim strQuery As Object
        Dim fyyear As Date, BPurc As Object
        pono = 0
        strQuery = "select * from company"
        rstemp.Open(strQuery, ScndAdoCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Only the first company row is read, and its yearfrom becomes fyyear for the report.
        fyyear = rstemp.Fields("yearfrom").Value
        Dim rsString As New ADODB.Recordset
        Dim fydate As Date

        ' The shared period starts from the caller's dates before any defaulting below.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim prefix As Object
        Dim prefix1 As Object
        Dim opFName As Object
        Dim FDate As Date
        Dim tDate As Date
        Dim i As Object
        Dim j As Object
        Dim qty As Object, amt As Object
        Dim qtypur As Object, ctr As Object, pcust As Object
        Dim gtot As Object, ltot As Object
        Dim Mstring As Object, uText As Object
        Dim per As Object, mtotpack As Object
        Dim DispCount As Object
        Dim DispCol As Object, DispAlign As Object
        Dim t_int As Object, x As Object, Y As Object
        Dim ret As Object, Item, Ord_Wise As Object

        Dim ByAc As Object, ByGn As Object, ByHn As Object
        ' When UseReportDateUniv is False, a missing or zero date at either end is replaced by the
        ' company's yearfrom to yearto, and the date dialog is always shown. When it is True, the
        ' dialog appears only if a date is missing. A dialog result of 5 stops the report.
        If UseReportDateUniv = False Then
            Dim rsdateFill As New ADODB.Recordset
            strQuery = "SELECT yearfrom, yearto,prefix From company"
            rsdateFill.Open(strQuery, ScndAdoCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rsdateFill.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdateFill.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsdateFill.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdateFill.Close()
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                ScndAdoCon.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    ScndAdoCon.Close()
                    Exit Function
                End If
            End If
        End If


        ' The format string escapes the slashes so they stay literal whatever the regional date
        ' separator is.
        stdt = Format(cdt1, "MM\/dd\/yyyy")
        endate = Format(cdt2, "MM\/dd\/yyyy")
        ' Both parameters are ByVal, so this only changes the local copies.
        cddt1 = cdt1
        cddt2 = cdt2

        ByAc_O = 0
        ByGn_O = 0
        ByHn_o = 0

        Dim SortBy As Object
        Dim arg1_SortBy As Object
        Dim Widths As Object
        ' The dialog's second grid is filled from this query, with two columns sorted by group
        ' name and widths taken from Widths.
        strQuery = "select groupaccount.groupname,groupaccount.groupaccno from groupaccount order by groupaccount.groupname"
        SortBy = "Group Name, Group No"
        arg1_SortBy = "1,1"
        Widths = "3000,1000"
        Sk_ModCusparty.Sk_LoadCusparty("With Stock Value, On Purchase InvAmt", 1, "Select Type", "3000", "1", 1, ScndAdoCon, 0, "", "Only Transaction", strQuery, 0, SortBy, Widths, arg1_SortBy, 1, ScndAdoCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A row count of 1 means only the header row is present, so with no groups nothing is
        ' reported.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            ScndAdoCon.Close()
            Sk_ModCusparty.SK_FrmCusparty.Close()
            Exit Function
        End If

        ' Rows 1 and 2 of the first grid set separate flags with the distinct values 1 and 2.
        ' ByHn_o stays 0 and is not passed on.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            ByAc_O = 1
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            ByGn_O = 2
        End If

        Dim stkk As Object, stkr As Object
        stkk = 0
        stkr = 0

        Dim kk As Object, KKarr(100) As String

        ' Rows marked 0 in column 1 have their column 2 value gathered into KKarr, which has at
        ' least slots 0 to 100 and grows as needed; stkk counts them.
        For kk = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            ' The cell text is compared with the number 0, so a cell reading "0" matches.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(kk, 1) = 0 Then
                If stkr > UBound(KKarr) Then ReDim Preserve KKarr(stkr)
                KKarr(stkr) = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(kk, 2)
                stkk = stkk + 1
                stkr = stkr + 1
            End If
        Next

        Dim PUC_String As Object
        ' The dialog's checkbox becomes a 1 or 0 flag for the report.
        If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
            PUC_String = 1
        Else
            PUC_String = 0
        End If

        ScndAdoCon.Close()

        ' DispStack is ByVal, so the new count is returned through retval11 rather than through
        ' this parameter. Columns 1 to 13 hold, in the same order, the arguments of the call
        ' below. DispRecord must already have row DispStack+1 and column 13.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Trial Balance Group Wise|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(stdt)
        DispRecord(DispStack, 4) = CStr(endate)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(fyyear)
        DispRecord(DispStack, 8) = CStr(PUC_String)
        DispRecord(DispStack, 9) = KKarr
        DispRecord(DispStack, 10) = CStr(stkk)
        DispRecord(DispStack, 11) = CStr(ByGn_O)
        DispRecord(DispStack, 12) = CStr(ByAc_O)
        DispRecord(DispStack, 13) = Sk_ModCusparty.SK_FrmCusparty

        Call TrailBalanceAllWithGroupSub_ORG(myform, constring, CStr(stdt), CStr(endate), cdt1, cdt2, fyyear, PUC_String, KKarr, stkk, ByGn_O, ByAc_O, Sk_ModCusparty.SK_FrmCusparty)

        ' The form is closed only after the report call, because that call receives the form
        ' itself.
        Sk_ModCusparty.SK_FrmCusparty.Close()


        ' Key "1" carries the new stack count and key "2" carries the record array back to the
        ' caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        TrailBalanceAllWithGroup_ORG = retval11

    End Function

End Class
