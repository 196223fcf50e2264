' Builds the party-detail sales register by first settling the date range, then letting the user
' make choices in SK_FrmCusparty, turning those choices into filter strings, and passing them to
' SalesRegisterPartyDetail. The date range comes from the arguments, from the company's year
' bounds, or from Sk_CallDateDialog, and it is kept in cdt1 and cdt2. Two Sk_LoadCusparty calls
' fill the form's grids, and the code reads the checked rows back from those grids. The call's
' arguments are also pushed onto DispRecord, and the function returns retval11 holding the stack
' index and the record array.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4

    Public Function SalesRegisterPartyDetail_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0) As Object

        ' Any runtime error skips to the next statement. A missing field or a failed query leaves
        ' the variable empty rather than stopping the report.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        Dim acon As New Connection
        acon.Open(constring)
        ' The caller's grid, label and caption are cleared before the report is rebuilt into them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim arec As New Recordset

        Dim qstr As String
        qstr = "select * from parameter"
        arec.Open(qstr, acon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim billseriessize As String
        ' billseriessize is read from the first parameter row only and is passed through unchanged
        ' as a string.
        billseriessize = arec.Fields("billseriessize").Value
        arec.Close()
        cdt1 = cddt1
        cdt2 = cddt2

        ' -------------------------- Automatic Date Retrieval to months year to year ------------------------------
        Dim YearFrom As Date

        If UseReportDateUniv = False Then
            Dim adt As New Recordset
            qstr = "SELECT yearfrom, yearto,prefix From company"
            adt.Open(qstr, acon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A date counts as missing when it holds midnight of the zero date, which is the
            ' default Date value. If either bound is missing, the company's yearfrom and yearto
            ' are used instead.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = adt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = adt.Fields("yearto").Value
                cdt1.AddDays(1)
                YearFrom = adt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            adt.Close()
            ' A dialog result of 5 ends the report with no output and no return value. Every exit
            ' path closes the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                acon.Close()
                Exit Function
            End If
        Else
            ' When the report date is shared, the dialog is shown only if a bound is missing.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    acon.Close()
                    Exit Function
                End If
            End If
        End If
        ' --------------------------------- automatic month vanishing --------------------------
        '------ To extract from date to date data from Database
        Dim sdt1, sdt2 As String
        ' The backslash keeps the slash literal whatever the culture's date separator is. The
        ' query then gets the month-first literal it places between # delimiters.
        sdt1 = Format(cdt1, "MM\/dd\/yyyy")
        sdt2 = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim i As Object
        Dim scriteria1, scriteria2, scriteria3, scriteria4, rptHeader, tblHeader As String
        Dim columnsize As String

        scriteria1 = "|SL|Distribution, Transferout"
        scriteria2 = ""

        scriteria2 = "Select type"

        columnsize = "2000"
        scriteria3 = "1"


        ' The party list is the union of parties with accounttype 1 that have a sale or a
        ' transferout dated inside the range, sorted by name. UNION also removes parties that
        ' appear in both.
        scriteria4 = "SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN sale ON sale.pcode=party.pcode where SALE.invdate between # " & sdt1 & "# and # " & sdt2 & " # and party.accounttype=1 UNION SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN transferout ON transferout.pcode=party.pcode where TRANSFEROUT.invdate between # " & sdt1 & "# and # " & sdt2 & " # AND party.accounttype=1 ORDER BY pname"
        Dim RetrieveValuesFrom As String
        RetrieveValuesFrom = Nothing
        rptHeader = "Party Name,Pcode"
        tblHeader = "5500,2000"

        Dim scriteria5 As String
        scriteria5 = "|SL|sale Val, Net Sale,On Amt"

        Dim Cusparty_OpRec As New Recordset
        Dim Cusparty_qstr As String
        Dim cusparty_value As String
        Cusparty_qstr = "SELECT seriesname FROM billseries"
        If Cusparty_OpRec.State = 1 Then Cusparty_OpRec.Close()
        Cusparty_OpRec.Open(Cusparty_qstr, acon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim totseries As Integer
        totseries = Cusparty_OpRec.RecordCount
        Dim Bserieslist(totseries) As String
        Dim scriteria11 As String
        Dim scriteria12 As String
        scriteria11 = "Select Bill Series Type"
        scriteria12 = "select Invoice Type/Party/Bill Series"
        ' The first dialog offers the two register types, the party list, three value options and
        ' the bill series. Its results are read afterwards from SK_FrmCusparty's grids, where
        ' column 1 holds 1 for a checked row.
        Sk_LoadCusparty(scriteria1, 1, scriteria2, "2000", "1", 1, acon, 0, "", "", scriteria4, 0, rptHeader, tblHeader, RetrieveValuesFrom, 1, acon, scriteria5, 1, scriteria2, "2000", "1", 2, acon, Cusparty_qstr, 0, scriteria11, "2000", "1", 1, acon, "", 0, 0, 0, 0, 0, 0, 0, False, scriteria12, "", "", False)

        ' ------------------- Extracting Checked Values From Cusparty----------------

        Dim ATILL, AREGL, ASERL As Integer
        Dim B As Object
        Dim rchkval As Integer
        Dim j As Object
        Dim chkn1, chkn2 As String
        Dim chkn3, chkn4 As String
        Dim chkinp, chkinp2 As String
        Dim nop As Integer
        Dim nop2 As Integer
        Dim myloop As Integer
        ' Checking the reject box cancels the whole report after a message.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            MsgBox("User has aborted report preparation!", MsgBoxStyle.Information, "Report Cancel")
            acon.Close()
            Exit Function
        End If

        ' With only the header row there is nothing to choose from, so the form and connection are
        ' closed and no value is returned.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            acon.Close()
        Else
            ' And binds tighter than Or. If rows 1 and 2 are both checked or both unchecked, ATILL
            ' is 1. Only row 1 checked gives 2, and only row 2 checked gives 3.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                ATILL = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                ATILL = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                ATILL = 3
                ' Common Register Frm
            End If


            ' The first checked row of MSHFlexGrid3 sets AREGL to 1, 2 or 3. If none is checked,
            ' it stays 0.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                AREGL = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                AREGL = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                AREGL = 3
            End If


            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                acon.Close()
                Exit Function
            End If

            ' Column 3 of each checked row is joined with commas. For example, checked rows
            ' holding P1 and P7 give chkn2 = "P1,P7".
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                    If chkn2 = "" Then
                        chkn2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    Else
                        chkn2 = chkn2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    End If
                    nop2 = nop2 + 1
                    myloop = myloop + 1
                End If
            Next

            ' If nothing was checked, every row is taken, so an empty selection means all rows.
            If myloop = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If chkn2 = "" Then
                        chkn2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    Else
                        chkn2 = chkn2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    End If
                    nop2 = nop2 + 1
                Next
            End If
            qstr = "SELECT * From Parameter"
            If arec.State = 1 Then arec.Close()
            arec.Open(qstr, acon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            nop = arec.RecordCount
            myloop = 0
            chkn1 = ""
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                acon.Close()
                Exit Function
            End If
            ' Each checked series in column 2 becomes an invno prefix test joined by OR. For
            ' example, SL and O'K give "invno like 'SL%' or invno like 'O''K%'", with quotes
            ' doubled for SQL.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(j, 1) = 1 Then
                    If chkn1 = "" Then
                        chkn1 = "invno like '" & Replace(CStr(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(j, 2)), "'", "''") & "%'"
                    Else
                        chkn1 = chkn1 & " or invno like '" & Replace(CStr(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(j, 2)), "'", "''") & "%'"
                    End If
                    myloop = myloop + 1
                End If
            Next

            ' As with the parties, no checked series means every series is included.
            If myloop = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If chkn1 = "" Then
                        chkn1 = "invno like '" & Replace(CStr(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(j, 2)), "'", "''") & "%'"
                    Else
                        chkn1 = chkn1 & " or invno like '" & Replace(CStr(SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(j, 2)), "'", "''") & "%'"
                    End If
                    myloop = myloop + 1
                Next
            End If
            ' Without any column-3 value from the first list, the report cannot be built and ends
            ' here.
            If chkn2 = "" Then
                acon.Close()
                Exit Function
            End If
            SK_FrmCusparty.Close()
            ' ------------------- Currency Conversion -----------------
            Dim CurrencyQstr As String
            Dim CurrencyCriteria As String
            Dim CurrencySelect As String
            CurrencySelect = "Select Tax Plan"
            ' The second dialog reuses SK_FrmCusparty to list parties with accounttype 20 under
            ' the caption "Select Tax Plan". Its MSHFlexGrid1 replaces the one read earlier.
            CurrencyQstr = "SELECT party.pname,party.pcode FROM party  WHERE party.accounttype=20 ORDER BY party.pname"
            CurrencyCriteria = "5500,2000"
            Dim RetrieveCurrencyValueFrom As Object
            RetrieveCurrencyValueFrom = Nothing
            Sk_LoadCusparty(CurrencyQstr, 0, "SELECT TAX,CODE", "3000,1000", "1,1", 1, acon, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CurrencySelect, "", "", False)
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                acon.Close()
                Exit Function
            End If

            '------------------ EXTRA Checking--------------------------
            myloop = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                acon.Close()
                Exit Function
            End If

            ' chkn4 is built the same way as chkn2, from column 3 of the checked rows, falling
            ' back to all rows when none is checked.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1) = 1 Then
                    If chkn4 = "" Then
                        chkn4 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    Else
                        chkn4 = chkn4 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    End If
                    nop2 = nop2 + 1
                    myloop = myloop + 1
                End If
            Next

            If myloop = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If chkn4 = "" Then
                        chkn4 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    Else
                        chkn4 = chkn4 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    End If
                    nop2 = nop2 + 1
                Next
            End If
            '--------------------------------------------------------------------
            DispStack = DispStack + 1
            ' Each value handed to SalesRegisterPartyDetail is stored in the next row of
            ' DispRecord. Slot 0 holds a label string, and slots 5 and 6 hold the dates as text.
            DispRecord(DispStack, 0) = "Sales Register Party Detail|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = sdt1
            DispRecord(DispStack, 4) = sdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = chkn2
            DispRecord(DispStack, 8) = CStr(ATILL)
            DispRecord(DispStack, 9) = CStr(AREGL)
            DispRecord(DispStack, 10) = billseriessize
            DispRecord(DispStack, 11) = chkn1
            DispRecord(DispStack, 12) = YearFrom
            DispRecord(DispStack, 13) = chkn4
            ' The register is produced from the collected filters, and the dates passed are the
            ' ones settled above, not the raw arguments.
            SalesRegisterPartyDetail(myform, constring, sdt1, sdt2, cdt1, cdt2, chkn2, ATILL, AREGL, billseriessize, chkn1, YearFrom, chkn4, LoginOperator, RptMenuPath, RptLegend, letterformat)

            acon.Close()
            ' The keys "1" and "2" carry the updated stack index and the record array back to the
            ' caller.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            SalesRegisterPartyDetail_Main = retval11
        End If
    End Function

End Class
