' Gathers the filters for a party-wise sales register through a selection dialog, then runs the
' report and records its parameters on a display stack. The one function opens its own connection.
' It settles the date range from the company year or a date dialog, and fills the dialog's grids
' with option lists and with party and tax-plan queries. It turns the checked rows into flags and
' comma-separated code lists and passes them to SalesRegisterParty. It then returns the new stack
' depth and record array in retval11, closing the connection before each exit shown.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4
    Public Function SalesRegisterParty_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Every runtime error is skipped and execution moves to the next statement, so a failed
        ' query or grid read leaves variables at their defaults instead of stopping the function.
        On Error Resume Next
        Dim i As Object
        Dim ErrLog As New clsPmsErrorLog
        Dim rsTemp9 As ADODB.Recordset
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim reason1 As Integer
        Dim mrp As Double
        Dim pname, pcode, pcode1, password1 As String
        Dim code, discc As String
        Dim gdesc, it, checkstatus As String
        Dim RR As Integer
        Dim strsql, rptcode1, reason1inlist, monthlyorcumulative As String
        Dim reason5, reason5edit As String
        Dim fromdate As Date
        Dim disc, discedit As String
        Dim allocation As Integer
        Dim classs As String
        Dim RegUnReg As Integer
        Dim rptdate1, rptdate2 As String
        Dim counter As Integer
        Dim counter1 As Integer
        Dim taxvalue As Integer
        ' A date counts as missing when it equals the default Date value, which is midnight of the
        ' zero date.
        If UseReportDateUniv = False Then
            rsTemp9 = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rsTemp9.Open(strsql, cn1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                ' Missing dates fall back to the company year bounds, and fromdate keeps yearfrom.
                ' On any other path fromdate stays at the default Date value.
                cdt1 = rsTemp9.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsTemp9.Fields("yearto").Value
                cdt1.AddDays(1)
                fromdate = rsTemp9.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsTemp9.Close()
            ' A return value of 5 from the date dialog ends the function with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Function
            End If
        End If
        ' The slashes are escaped so they stay literal whatever the locale. These strings go
        ' between # delimiters in the party query.
        rptdate1 = Format(cdt1, "MM\/dd\/yyyy")
        rptdate2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' These strings set up the first option block of Sk_LoadCusparty. It lists two entries,
        ' and rows 1 and 2 of MSHFlexGrid1 are read back later.
        strsql = "|SL|Registered, Un Registered"
        classs = "1"
        discc = "3000"
        gdesc = "Select Type"

        ' This block lists three entries, matching the three rows of MSHFlexGrid2 that are read
        ' back for reason1.
        reason1inlist = "Sale Val,|SL|Net Sale, On Amt"
        rptcode1 = "1"
        reason5 = "3000"
        reason5edit = "Select Type"

        ' The UNION merges parties of accounttype 1 that have sales with those that have
        ' transfer-out invoices in the range. A party found in both appears once, and the result
        ' is sorted by name.
        pcode1 = "select party.pname as pname, party.pcode as pcode from (party right join sale on sale.pcode=party.pcode)where party.accounttype=1 and sale.invdate between # " & rptdate1 & "# and # " & rptdate2 & "#  union select party.pname as pname, party.pcode as pcode from (party right join transferout on transferout.pcode=party.pcode)where party.accounttype=1 and transferout.invdate between # " & rptdate1 & "# and # " & rptdate2 & "#  order by pname"
        pname = "Party Name, Pcode"
        it = "3000,1000"
        checkstatus = "1,1"

        ' Parties of accounttype 20 fill the tax-plan grid, and their codes later become the code
        ' list.
        password1 = "SELECT party.pname,party.pcode FROM party  WHERE party.accounttype=20 ORDER BY party.pname"
        monthlyorcumulative = "1,1"
        disc = "4000,1000"

        discedit = "SELECT TAX PLAN,CODE"

        ' Text1 is reset before the dialog opens. Its value is later read into mrp with Val, which
        ' gives 0 for text that isn't numeric.
        SK_FrmCusparty.Text1.Text = "0.00"
        Dim reportnameDispStack As String
        reportnameDispStack = "Select Invoice Type / Party / Tax Wise Report"

        Call Sk_LoadCusparty(strsql, 1, gdesc, discc, classs, 1, cn1, False, "Sales Value Exceeds From :", "SHOW TAX VALUE ON MRP", reason1inlist, 1, reason5edit, reason5, rptcode1, 2, cn1, pcode1, False, pname, it, checkstatus, 1, cn1, password1, False, discedit, disc, monthlyorcumulative, 1, cn1, "", False, 0, 0, 0, 0, 0, 0, False, reportnameDispStack, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked Then cn1.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn1.Close()
            Exit Function
        End If

        ' And binds tighter than Or. If both rows are checked or both are unchecked, both flags
        ' are set. For example, row 1 = 1 and row 2 = 0 gives RR = 1 and RegUnReg = 0.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            RR = 1
            RegUnReg = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            RR = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            RegUnReg = 1
        End If

        ' reason1 defaults to 3, and the first checked row wins. If rows 2 and 3 are both checked,
        ' reason1 is 2.
        reason1 = 3
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            reason1 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            reason1 = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
            reason1 = 3
        End If

        counter = 0
        ' If the grid has only its header row, no party was listed and no report is produced.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            cn1.Close()
            Exit Function
        End If
        ' Column 3 of each checked row is joined with commas. If the rows with codes A and C are
        ' checked, pcode becomes "A,C".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1) = 1 Then
                If pcode = "" Then
                    pcode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                Else : pcode = pcode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                End If
                counter1 = counter1 + 1
                counter = counter + 1
            End If
        Next
        ' If no party is checked, every listed party is used instead.
        If counter = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If pcode = "" Then
                    pcode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                Else : pcode = pcode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                End If
                counter1 = counter1 + 1
            Next
        End If
        mrp = Val(SK_FrmCusparty.Text1.Text)

        counter = 0
        ' Tax plans follow the same rule: checked codes are used, or all codes if none is checked.
        ' code stays empty when the grid has no data rows.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1 Then
                If code = "" Then
                    code = SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3)
                Else : code = code & "," & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3)
                End If
                counter = counter + 1
            End If
        Next
        If counter = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If code = "" Then
                    code = SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3)
                Else : code = code & "," & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 3)
                End If
            Next
        End If
        If SK_FrmCusparty.Check1.Checked = True Then
            taxvalue = 1
        End If

        ' The dialog is closed only after every value has been read from its controls.
        SK_FrmCusparty.Close()

        If pcode = "" Then cn1.Close() : Exit Function
        ' Slot 0 holds a tag, and slots 1 to 15 hold the same values, in the same order, as the
        ' arguments passed to SalesRegisterParty.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALE REGISTER PARTY" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = rptdate1
        DispRecord(DispStack, 4) = rptdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(RR)
        DispRecord(DispStack, 8) = CStr(RegUnReg)
        DispRecord(DispStack, 9) = CStr(allocation)
        DispRecord(DispStack, 10) = CStr(mrp)
        DispRecord(DispStack, 11) = pcode
        DispRecord(DispStack, 12) = CStr(fromdate)
        DispRecord(DispStack, 13) = CStr(reason1)
        DispRecord(DispStack, 14) = code
        DispRecord(DispStack, 15) = CStr(taxvalue)

        SalesRegisterParty(myform, constring, rptdate1, rptdate2, cdt1, cdt2, RR, RegUnReg, allocation, mrp, pcode, fromdate, reason1, code, taxvalue, LoginOperator, RptMenuPath, RptLegend)

        ' DispStack is passed ByVal, so the incremented depth reaches the caller only through the
        ' "1" entry. Clearing retval11 first means it holds only these two entries.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn1.Close()
        Return retval11

    End Function

End Class
