' Gathers the settings for a party-wise product point report and passes them to
' RG_PartyProductPointReport. It settles the date range, shows SK_FrmCusparty for picking parties,
' companies and options, and turns each grid of ticks into a comma-separated code list. The chosen
' values are then pushed as a new entry on DispStack/DispRecord. Any cancel, reject or empty party
' list closes the connection and exits early with no report. Otherwise it returns retval11 holding
' the stack depth and the record array.
Partial Public Class PmsRenrevia4
    Function RG_PartyWiseProductPointReport(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
 ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, _
    ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing step, such as the connection, a query or a grid read, is skipped silently,
        ' so later values may stay empty.
        On Error Resume Next
        Dim i, j As Object
        Dim Retstr As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Clears the output grid and captions before any early exit, so a cancelled run leaves no
        ' stale report.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.Label3.Text = ""
        Form11.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2
        Dim dtrange As Integer
        Dim pp, qq As String
        Dim pname1 As String
        Dim pname2 As String
        Dim pp1 As String
        Dim qq1 As String

        If UseReportDateUniv = False Then
            Dim rs1 As New ADODB.Recordset
            Dim prefix23 As String
            Dim yearfrom1 As Date
            Dim yearto1 As Date
            prefix23 = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(prefix23, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date holding only midnight, the default value, counts as missing, and the company
            ' year bounds are used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' A result of 5 from the date dialog ends the report here, and the connection is
            ' closed first.
            If SK_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slash keeps a literal "/" whatever the locale separator is, so 5 March gives
        ' 03/05 followed by the year.
        pp = Format(cdt1, "MM\/dd\/yyyy")
        qq = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' Rows with accounttype 1 fill the first list, labelled party, and accounttype 2 fill the
        ' second, labelled company, each sorted by name.
        pname1 = "select pname,pcode from party where accounttype=1 order by pname"
        pname2 = "select pname,pcode from party where accounttype=2 order by pname"
        Dim rptcap As String
        rptcap = "Select Party Company Wise Report"
        SK_LoadCusparty(pname1, False, "SELECT PARTY,CODE", "3500,1000", "1,1", 1, cn, False, "", "SHOW PARTY WISE POINT SUMMARY", pname2, False, "SELECT COMPANY,CODE", "4000,1000", "1,1", 1, cn, "ROUND FIGURE ONLY", 1, "", "3000", "1", _
            1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptcap, "", "", False)
        ' A grid of one row holds only its header, so there is no party to report on.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If
        End If

        Dim lst1 As Integer
        lst1 = 0
        ' Row 2 is checked after row 1, so it wins when both are ticked, and lst1 ends as 0, 1 or
        ' 2.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            lst1 = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            lst1 = 2
        End If
        Dim orderby1 As Integer
        orderby1 = 0
        If SK_FrmCusparty.Check1.Checked = True Then
            orderby1 = 1
        End If

        Dim cntr As Integer
        cntr = 0
        ' Column 1 holds the tick (1) and column 3 the code, so ticking codes 7 and 12 gives
        ' "7,12".
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1) = 1 Then
                If pp1 = "" Then
                    pp1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                Else
                    pp1 = pp1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                End If
                cntr = cntr + 1
            End If
        Next
        ' With nothing ticked, every row's code is taken, so an empty selection means all parties.
        If cntr = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If pp1 = "" Then
                    pp1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                Else
                    pp1 = pp1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                End If
            Next
        End If

        cntr = 0
        qq1 = ""
        ' The company list follows the same rule: the ticked codes, or every code when none is
        ' ticked.
        For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                If qq1 = "" Then
                    qq1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                Else
                    qq1 = qq1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                End If
                cntr = cntr + 1
            End If
        Next
        If cntr = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If qq1 = "" Then
                    qq1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                Else
                    qq1 = qq1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                End If
            Next
        End If

        Dim bynumber As Integer
        bynumber = 0
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            bynumber = 1
        End If
        ' The form is closed only after all three of its grids have been read.
        SK_FrmCusparty.Close()

        ' Slot 0 holds the title and tag, and slots 1 to 11 hold the same values passed to
        ' RG_PartyProductPointReport below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Party Wise Product Point Report|PMS|" & 5
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = pp
        DispRecord(DispStack, 4) = qq

        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)

        DispRecord(DispStack, 7) = CStr(lst1)
        DispRecord(DispStack, 8) = CStr(orderby1)

        DispRecord(DispStack, 9) = pp1
        DispRecord(DispStack, 10) = qq1
        DispRecord(DispStack, 11) = CStr(bynumber)

        RG_PartyProductPointReport(Form11, constring, pp, qq, cdt1, cdt2, lst1, orderby1, pp1, qq1, bynumber, LoginOperator)
        ' The caller gets the new stack depth under key "1" and the record array under key "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()
        Return retval11

    End Function

End Class
