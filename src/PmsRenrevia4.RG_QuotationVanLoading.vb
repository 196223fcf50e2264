' Builds a quotation van-loading report by taking the user through two selection dialogs, then
' either returning a van print instruction or handing off to the combined report routine. It first
' settles the date range, from the company yearfrom/yearto or from the caller. It then shows
' salesman, HQtr and bill-series lists, turns the ticks into SQL IN lists, and queries quotations
' in that range so the user can pick invoices. The picked invoices become a quoted list, which is
' either returned as "van.rpt@" plus the list or recorded on the caller's display stack before
' RG_QuotationVanLoading_Combined runs. SK_FrmCusparty is reused by both dialogs, so its grids
' must be read before each Close.
Option Strict Off
Option Explicit On

Imports ADODB

Imports System.Collections.Specialized
Partial Public Class PmsRenrevia4

    Function RG_QuotationVanLoading(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Under On Error Resume Next a failing statement, cn.Open included, is skipped and
        ' execution carries on, so problems show up as empty grids or values rather than
        ' exceptions.
        On Error Resume Next
        Dim er_rep As New clsPmsErrorLog
        Dim cn As New ADODB.Connection

        cn.Open(constring)
        ' Clearing the caller's grid and labels first means an abandoned run leaves the form blank
        ' instead of showing an earlier report.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = "" : myform.text = ""
        cdt1 = cddt1 : cdt2 = cddt2

        Dim [cstr] As String
        Dim cString1 As String
        Dim cExc As String
        Dim cExc1 As String
        Dim cGrid2 As String
        Dim ccaption As String
        Dim ccon As String
        Dim cgrid1 As String
        Dim ctotal As String
        Dim ctotal1 As String
        Dim ctotal2 As String
        Dim cFlag As String
        Dim cFlag1 As String
        Dim cflg2 As String
        Dim csrectitle As String
        Dim cPcode1 As String
        Dim cSeriescode As String
        Dim cSeriesName As String
        Dim cTmpSal As String
        Dim csunm As String
        Dim cPono As String

        Dim i As Object
        Dim nPrintVan As Integer
        Dim csql1 As String

        Dim dt As Date
        Dim prset As ADODB.Recordset


        ' When dates are not taken from the shared setting, an unset bound (a non-date or the
        ' default midnight value) is replaced with the company's yearfrom and yearto, and the date
        ' dialog is then always shown; a return of 5 abandons the report.
        If UseReportDateUniv = False Then
            prset = New ADODB.Recordset
            [cstr] = "SELECT yearfrom, yearto,prefix From company"
            prset.Open([cstr], cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = prset.Fields("yearfrom").Value : cdt1.AddDays(-1) : cdt2 = prset.Fields("yearto").Value : cdt1.AddDays(1)
                dt = prset.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            prset.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then GoTo CloseConn
        Else
            ' Otherwise the dialog appears only when a bound is unset.
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo CloseConn
            End If
        End If

        ' The backslash-escaped slashes keep the output as MM/dd/yyyy whatever the culture, the
        ' month-first order Access/Jet reads inside # date literals.
        [cstr] = Format(cdt1, "MM\/dd\/yyyy")
        cString1 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2

        ' The first dialog gets three lists: parties of account type 30 as salesmen, districts as
        ' HQtr, and bill series names, each with its column headers, widths and flags.
        cExc = "Select Party.Pname,Party.pcode From Party Where Party.accounttype = (30) Order By Party.Pname"
        cGrid1 = "SalesMan,Code" : ctotal = "4000,1000" : cFlag = "1,1"
        cExc1 = "Select Districtname,districtno From District Order By Districtname"
        cGrid2 = "HQtr,Code" : ctotal1 = "4000,1000" : cFlag1 = "1,1"
        ccon = "Select SeriesName From BillSeries Order By SeriesName"
        ccaption = "Bill Series" : ctotal2 = "4000" : cflg2 = "1"
        csrectitle = "Select Salesman / HQtr / Bill-Series Report"

        Sk_LoadCusparty(cExc, 0, cGrid1, ctotal, cFlag, 1, cn, 0, "", "", cExc1, 0, cGrid2, ctotal1, cFlag1, 1, cn, ccon, 0, ccaption, ctotal2, cflg2, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, csrectitle, "", "", False)
        ' Ticking reject on the dialog ends the report before any quotation query.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo CloseConn
        End If

        Dim nFlgHQ As Integer = 0


        ' A row counts as ticked when column 1 equals 1, and its column 3 code is appended with a
        ' comma. If nothing is ticked, every row's code is taken. For example, with codes 12, 15
        ' and 20 and only 15 ticked the list is "15"; with none ticked it is "12,15,20".
        nFlgHQ = 0
        For i = 1 To SK_FrmCusparty.mshflexgrid1.Rows - 1
            If SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 1) = 1 Then
                If cPcode1 = "" Then
                    cPcode1 = SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 3)
                Else
                    cPcode1 = cPcode1 & "," & SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 3)
                End If
                nFlgHQ = 1
            End If
        Next i
        If nFlgHQ = 0 Then
            For i = 1 To SK_FrmCusparty.mshflexgrid1.Rows - 1
                If cPcode1 = "" Then
                    cPcode1 = SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 3)
                Else
                    cPcode1 = cPcode1 & "," & SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 3)
                End If
            Next i
        End If


        ' An empty list here can only mean the salesman grid had no rows.
        If cPcode1 = "" Then
            MsgBox("No Salesman Selection", MsgBoxStyle.Information)
            SK_FrmCusparty.Close() : GoTo CloseConn
        End If

        ' The same tick-or-all rule applies to the HQtr grid, whose codes go unquoted into the
        ' district filter.
        nFlgHQ = 0
        For i = 1 To SK_FrmCusparty.mshflexgrid2.Rows - 1
            If SK_FrmCusparty.mshflexgrid2.get_TextMatrix(i, 1) = 1 Then
                If cSeriescode = "" Then
                    cSeriescode = SK_FrmCusparty.mshflexgrid2.get_TextMatrix(i, 3)
                Else
                    cSeriescode = cSeriescode & "," & SK_FrmCusparty.mshflexgrid2.get_TextMatrix(i, 3)
                End If
                nFlgHQ = 1
            End If
        Next i

        If nFlgHQ = 0 Then
            For i = 1 To SK_FrmCusparty.mshflexgrid2.Rows - 1
                If cSeriescode = "" Then
                    cSeriescode = SK_FrmCusparty.mshflexgrid2.get_TextMatrix(i, 3)
                Else
                    cSeriescode = cSeriescode & "," & SK_FrmCusparty.mshflexgrid2.get_TextMatrix(i, 3)
                End If
            Next i

        End If

        ' Series names are text, so each is wrapped in single quotes with inner quotes doubled to
        ' keep the IN list valid SQL: O'Neil becomes 'O''Neil'.
        nFlgHQ = 0
        For i = 1 To SK_FrmCusparty.mshflexgrid3.Rows - 1
            If SK_FrmCusparty.mshflexgrid3.get_TextMatrix(i, 1) = 1 Then
                If cSeriesName = "" Then
                    cSeriesName = "'" & Replace(SK_FrmCusparty.mshflexgrid3.get_TextMatrix(i, 2), "'", "''") & "'"

                Else
                    cSeriesName = cSeriesName & "," & "'" & Replace(SK_FrmCusparty.mshflexgrid3.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
                nFlgHQ = 1
            End If
        Next i
        If nFlgHQ = 0 Then
            For i = 1 To SK_FrmCusparty.mshflexgrid3.Rows - 1
                If cSeriesName = "" Then
                    cSeriesName = "'" & Replace(SK_FrmCusparty.mshflexgrid3.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    cSeriesName = cSeriesName & "," & "'" & Replace(SK_FrmCusparty.mshflexgrid3.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
            Next i
        End If

        ' The form is closed only after all three grids are read, because the next Sk_LoadCusparty
        ' call opens it again for the invoice list.
        SK_FrmCusparty.Close()

        ' The filter always includes salesman and date range; the HQtr and series conditions are
        ' appended only when their lists are non-empty.
        csql1 = " party.pcode in (" & cPcode1 & ") AND quotation.Invdate BETWEEN #" & [cstr] & "# AND #" & cString1 & "# "

        If cSeriescode <> "" Then
            csql1 = csql1 & " and  district.districtno in (" & cSeriescode & ")"
        End If
        If cSeriesName <> "" Then
            csql1 = csql1 & " and quotation.SeriesName in (" & cSeriesName & ")"
        End If

        ' With no bill series the report stops here, even though the filter was already built.
        If cSeriesName = "" Then
            MsgBox("BillSeries Not Found...!!!", MsgBoxStyle.OkOnly) : GoTo CloseConn
        End If

        ' Party is joined twice: once as the salesman through Salespersonno, and once, aliased
        ' Party_1, as the customer whose Partydistrict leads to the district. Ordering by date,
        ' then invoice length, then invoice puts shorter numbers first within a day, so Q9 comes
        ' before Q10.
        [cstr] = "Select quotation.Invno As Invno,Format(quotation.Invdate,'dd/mm/yy') As Invdate,Party_1.Pname As Party,Format(quotation.Gross,'########0.00') As Gross,quotation.Invno As Invno1,'QUOT' AS Type,Len(quotation.Invno) As Linv,quotation.Invdate As Invdate1,Party.Pname As Salesman From ((quotation INNER JOIN Party On quotation.Salespersonno = Party.Pcode) INNER JOIN Party As Party_1 On quotation.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno Where " & csql1 & " Order By quotation.Invdate,Len(quotation.Invno),quotation.Invno"
        cGrid2 = "InvNo,InvDate,Party Name,Gross,InvNo1,Type,LINV,INVDATE,SALESMAN" : ctotal1 = "1800,1000,3000,1500,1,1,1,1,1" : cFlag1 = "1,1,1,7,1,1,1,1,1"
        csrectitle = "Select InvNo Wise Report"
        Sk_LoadCusparty([cstr], 0, cGrid2, ctotal1, cFlag1, 1, cn, 1, "", "SHOW REPORT FOR WINDOW PRINT", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, csrectitle, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo CloseConn
        End If

        Dim nFlgcompname As Integer = 0
        nFlgcompname = 0
        ' Because csunm starts as '0', the empty-string branch never runs and the list always
        ' begins with '0'; ticking invoices A1 and A2 gives '0','A1','A2'.
        csunm = "'0'"
        For i = 1 To SK_FrmCusparty.mshflexgrid1.Rows - 1
            If SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 1) = 1 Then
                ' cPono keeps only the column 7 value of the last row taken.
                cPono = SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 7)
                ctmpsal = SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 6)


                If csunm = "" Then
                    csunm = "'" & ctmpsal & "'"
                Else
                    csunm = csunm & "," & "'" & ctmpsal & "'"
                End If
                nFlgcompname = 1
            End If
        Next i
        If nFlgcompname = 0 Then
            For i = 1 To SK_FrmCusparty.mshflexgrid1.Rows - 1
                cPono = SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 7)
                ctmpsal = SK_FrmCusparty.mshflexgrid1.get_TextMatrix(i, 6)
                If csunm = "" Then
                    csunm = "'" & ctmpsal & "'"
                Else
                    csunm = csunm & "," & "'" & ctmpsal & "'"
                End If
            Next i
        End If

        ' ctmpsal holds the last taken row's column 6 value, so this catches an empty grid or a
        ' blank value in that row.
        If ctmpsal = "" Then
            MsgBox("No Invoice Selected !!!", MsgBoxStyle.Information)
            SK_FrmCusparty.Close() : GoTo CloseConn
        End If

        ' Check1 on the invoice dialog selects the van print path.
        If SK_FrmCusparty.Check1.Checked = True Then
            nPrintVan = 1
        Else
            nPrintVan = 0
        End If


        SK_FrmCusparty.Close()


        If Val(nPrintVan) > 0 Then

            ' The caller gets the report file name and the quoted invoice list joined by @, and
            ' nothing is pushed on the display stack.
            RG_QuotationVanLoading = "van.rpt@" & csunm
            GoTo CloseConn
        End If



        ' The new stack row stores the tag, form, connection string, invoice list, cPono and both
        ' dates in slots 0 to 6.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "QUOTATION VAN LOADING|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = csunm
        DispRecord(DispStack, 4) = cPono
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)

        RG_QuotationVanLoading_Combined(myform, constring, csunm, cPono)
        RG_QuotationVanLoading = ""

        ' DispStack is passed by value, so the incremented depth and the array are handed back to
        ' the caller through retval11.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        RG_QuotationVanLoading = retval11
CloseConn:
        ' Every path, including each early exit, ends at CloseConn, so the connection is closed in
        ' one place.
        cn.Close()
    End Function



End Class
