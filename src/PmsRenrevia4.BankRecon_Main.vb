' Produces a bank reconciliation report. It opens an ADODB connection, clears the calling form's
' grid and settles the date range in the class-level cdt1 and cdt2, either from the caller or from
' the company year bounds, with a date dialog as a fallback. It then lets the user pick bank
' ledgers in SK_FrmCusparty and builds a comma-separated list of their codes. It pushes the
' arguments onto DispRecord so the report can be shown again, and calls BankRecon. On a cancelled
' dialog or an empty list it closes the connection and exits early.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4

    Function BankRecon_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        ' Any failing step, such as a missing company row, is skipped and execution continues, so
        ' later values may keep their defaults.
        On Error Resume Next
        Dim counter, mm As Object
        Dim t As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim yearfrom As Date
        Dim Fromdate, Todate, partyheads, docno, partyname As String
        Dim yearto As String
        Dim dbno As Integer
        Dim newString As String
        Dim selectUpper, HeaderUpper, HdWidUpper, HdAlignUpper As String
        Dim iReply As Integer
        Dim CbParty, TmpstockGodown, TmpPurpose, locationSelected, locationcode, AllgodownFlag As Boolean
        Dim ReportName As String
        Dim reccount As Integer
        Dim selectedPartyLedgCode As String
        Dim flagUpcountry As Integer
        Dim FlagBankRecon As Integer
        Dim Officer As String

        Dim rsyf As New ADODB.Recordset
        ' yearfrom is read here so it has a value even when the caller supplies the dates.
        rsyf.Open("SELECT yearfrom From company", conn, CursorTypeEnum.adOpenStatic)
        yearfrom = rsyf.Fields("yearfrom").Value
        rsyf.Close()
        If Not UseReportDateUniv Then
            Dim rsac1 As New ADODB.Recordset
            Dim chk As String
            chk = "SELECT yearfrom, yearto,prefix From company"
            rsac1.Open(chk, conn, CursorTypeEnum.adOpenStatic)
            ' A date equal to CDate("12:00:00 AM") is the default Date value, so it counts as
            ' unset; the company's yearfrom and yearto are then used as the range.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rsac1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsac1.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom = rsac1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsac1.Close()
            ' The dialog is still shown so the user can adjust the range; a result of 5 ends the
            ' function with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog appears only when the supplied range is
            ' unset or invalid.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slash stays a literal separator whatever the culture, so the string is
        ' always month/day/four-digit year.
        Fromdate = Format(cdt1, "MM\/dd\/yyyy")
        Todate = Format(cdt2, "MM\/dd\/yyyy")
        ' cddt1 and cddt2 are ByVal, so this assignment changes only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2
        Dim banksql, bankcaps, bankwidths, bankaligns As String
        Dim CountParty As Integer
        Dim y, p, e As Object
        Dim tickcount As Integer
        Dim Record As Integer
        ' The picker lists parties with this account type, sorted by name, showing name and code.
        banksql = "SELECT party.pname AS pname, party.pcode AS pcode FROM party WHERE accounttype=17 ORDER BY pname"
        bankcaps = "Party Name, Party No"
        bankwidths = "6000,2000"
        bankaligns = "1,1"
        ReportName = " Select Party Wise Report"
        Sk_LoadCusparty(banksql, 0, bankcaps, bankwidths, bankaligns, 1, conn, 1, "", "Only Transaction", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, True, ReportName, "", "", False)
        ' If the reject box is checked, the connection is closed and the function ends without
        ' assigning a return value.
        If (SK_FrmCusparty.cbCheckReject.Checked = True) Then
            conn.Close()
        Else
            ' A grid holding only its header row means there were no parties to pick.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                conn.Close()
                Exit Function
            End If

            ' Column 1 holds 1 for a ticked row and column 3 holds the code, so ticking codes 12
            ' and 40 gives "12,40".
            For counter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 1) = 1 Then

                    If selectedPartyLedgCode = "" Then
                        selectedPartyLedgCode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 3)
                    Else
                        selectedPartyLedgCode = selectedPartyLedgCode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 3)
                    End If
                    CountParty = CountParty + 1
                    tickcount = tickcount + 1
                End If
            Next
            ' When nothing is ticked, every listed party is included.
            If tickcount = 0 Then
                For counter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If selectedPartyLedgCode = "" Then
                        selectedPartyLedgCode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 3)
                    Else
                        selectedPartyLedgCode = selectedPartyLedgCode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 3)
                    End If
                    CountParty = CountParty + 1
                Next
            End If


            ' The flag passed to BankRecon is 2 when Check1 is ticked and 1 otherwise.
            If SK_FrmCusparty.Check1.Checked = True Then
                flagUpcountry = 2
            Else
                flagUpcountry = 1
            End If
            SK_FrmCusparty.Close()

            ' Slot 0 holds the title, the module and 5 separated by pipes; slots 1 to 9 hold the
            ' arguments BankRecon receives, so the report can be rebuilt later.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Bank Reconcilliation" & "|" & "PMS" & "|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Fromdate
            DispRecord(DispStack, 4) = Todate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = selectedPartyLedgCode
            DispRecord(DispStack, 8) = CStr(flagUpcountry)
            DispRecord(DispStack, 9) = CStr(yearfrom)
            BankRecon(myform, constring, Fromdate, Todate, cdt1, cdt2, selectedPartyLedgCode, flagUpcountry, yearfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' The incremented stack index and the record array go back through retval11, because
            ' DispStack and DispRecord are passed ByVal.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            conn.Close()
            Return retval11
        End If

    End Function

End Class
