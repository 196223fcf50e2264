' Collects the options for a company-wise sale register, runs the report and returns the updated
' display stack. It opens an ADODB connection, clears the calling form, settles the date range
' (from the company table's year bounds or a date dialog) and shows an options form through
' Sk_LoadCusparty. The checked rows of that form's four grids become a code, two flags, quoted
' company and bill-series lists and an amount basis. These values are stored in a new DispRecord
' row and passed to Sk_CompanyWiseSaleRegister_NOV2009. The options grids must be read before
' SK_FrmCusparty is closed.
Imports ADODB
Partial Public Class PmsRenrevia4
    Public Function Sk_CompanyWiseSaleRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution goes on, so a failed open or a missing
        ' control leaves values at their defaults instead of stopping the function.
        On Error Resume Next
        Dim s As New clsPmsErrorLog
        Dim cn As ADODB.Connection = New ADODB.Connection
        cn.Open(constring)
        ' myform is late bound, so these members are resolved only at run time.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0) : myform.label3.text = "" : myform.text = ""
        Dim vbyes2yyyy, byes2yyyy As String, cr As Integer, i1 As Integer
        Dim yearfrom As Date
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        cdt1 = cddt1 : cdt2 = cddt2


        ' When UseReportDateUniv is False, the first row of the company table supplies default
        ' dates, and the date dialog is called in every case.
        If Not UseReportDateUniv Then
            Dim rsc As ADODB.Recordset = New ADODB.Recordset
            Dim csqlYear As String = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(csqlYear, cn, CursorTypeEnum.adOpenStatic)
            ' A date counts as not given when it is not a date or compares equal to the text
            ' "12:00:00 AM"; the company's yearfrom and yearto then replace both dates.
            If (Not IsDate(cdt1) Or cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = CDate(rsc.Fields!yearfrom.Value) : cdt1.AddDays(-1)
                cdt2 = CDate(rsc.Fields!yearto.Value) : cdt1.AddDays(1)
                ' yearfrom is set only here; on every other path it keeps the Date default and is
                ' still passed to the report.
                yearfrom = CDate(rsc.Fields!yearfrom.Value) : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rsc.Close()
            ' A return value of 5 closes the connection and exits before anything is added to
            ' DispRecord.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv True, the dialog is shown only when a date is not given.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slashes make the separator literal whatever the locale, so 5 March 2009
        ' becomes "03/05/2009".
        byes2yyyy = Format(cdt1, "MM\/dd\/yyyy")
        vbyes2yyyy = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        i1 = 1
        Dim CusOptions As String, CSQLSpc As String, ctexttopa As String, ctexttopra As String
        CusOptions = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,INCLUDE SALES RETURN,INCLUDE CREDIT NOTE"
        CSQLSpc = "SELECT"
        ctexttopa = "3000"
        ctexttopra = "1"
        Dim custextra1 As String, ctext1caption As String, ctext1topa As String, ctext1topra As String
        custextra1 = "Select Distinct Party.Pname As Party From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        ctext1caption = "COMPANY NAME"
        ctext1topa = "3500"
        ctext1topra = "1"

        Dim custextra4 As String, CSQLPartied As String, ctext4topa As String, ctext4topra As String
        custextra4 = "Select SeriesName From Billseries Order By SeriesName"
        CSQLPartied = "SELECT"
        ctext4topa = "3500"
        ctext4topra = "1"
        Dim ctext3caption As String, ctext4caption As String, ctext3topa As String, ctext3topra As String
        ctext3caption = "ON AMT,|SL|NET AMT,SALE AMT"
        ctext4caption = "BILL-SERIES"
        ctext3topa = "3500"
        ctext3topra = "1"
        Dim csq As String
        csq = "Select Invoice Type Company Series AMT"
        ' The option list, company-name query, bill-series query and amount-basis captions are
        ' handed over here; the form's grids are read below.
        Sk_LoadCusparty(CusOptions, 1, CSQLSpc, ctexttopa, ctexttopra, 1, cn, 0, "", "INCLUDE DAY TOTAL (IF BILL WISE/DAILY)", custextra1, 0, ctext1caption, ctext1topa, ctext1topra, 1, cn, custextra4, 0, CSQLPartied, ctext4topa, ctext4topra, 1, cn, ctext3caption, 1, ctext4caption, ctext3topa, ctext3topra, 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, csq, "", "", False)
        ' A checked reject box, or an options grid holding only its header row, ends the function
        ' with no report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        Dim vChk3 As Integer, vChk4 As Integer, i As Object
        Dim CompanyName2 As String, BSnameNEW As String, NewTag As Integer, ReportTitleCaption As String
        ' Rows 1 and 2 both checked give cr = 3, only row 1 gives 1, only row 2 gives 2, and
        ' neither gives 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                cr = 3
            Else
                cr = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                cr = 2
            Else
                cr = 3
            End If
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then vChk3 = 1 Else vChk3 = 0
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then vChk4 = 1 Else vChk4 = 0
        ' vCheckBS becomes 5 when any grid2 row is checked; then only checked names are listed,
        ' otherwise every name from row 1 down is listed.
        Dim vCheckBS As Integer
        vCheckBS = 0
        For i = 0 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1)) = 1 Then vCheckBS = 5 : Exit For
        Next i
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If vCheckBS = 0 Or Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1)) Then
                ' Names holding an apostrophe are skipped. Checked rows A and B give 'A','B'.
                If InStr(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'") = 0 Then
                    If CompanyName2 = "" Then
                        CompanyName2 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        CompanyName2 = CompanyName2 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                End If
            End If
        Next i
        For i = 0 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            ' i1 is overwritten on each row, so it ends as the trimmed length of the last row's
            ' text; with no rows it stays 1.
            i1 = Len(Trim(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2)))
            ' A nonzero Val marks a series as chosen; with none chosen BSnameNEW stays empty.
            If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1)) Then
                If BSnameNEW = "" Then
                    BSnameNEW = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                Else
                    BSnameNEW = BSnameNEW & ",'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                End If
            End If
        Next i
        ' A later checked row overrides an earlier one; with none checked, NewTag stays 0 and the
        ' caption stays empty.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then NewTag = 1 : ReportTitleCaption = "ON AMT"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then NewTag = 2 : ReportTitleCaption = "NET AMT"
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then NewTag = 3 : ReportTitleCaption = "SALE AMT"
        SK_FrmCusparty.Close()
        ' The new row's columns 1 to 15 follow the argument order of the report call below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "COMPANY WISE SALE REGISTER|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = byes2yyyy
        DispRecord(DispStack, 4) = vbyes2yyyy
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(cr)
        DispRecord(DispStack, 8) = CStr(vChk3)
        DispRecord(DispStack, 9) = CStr(vChk4)
        DispRecord(DispStack, 10) = CompanyName2
        DispRecord(DispStack, 11) = CStr(i1)
        DispRecord(DispStack, 12) = BSnameNEW
        DispRecord(DispStack, 13) = CStr(NewTag)
        DispRecord(DispStack, 14) = ReportTitleCaption
        DispRecord(DispStack, 15) = CStr(yearfrom)
        Sk_CompanyWiseSaleRegister_NOV2009(myform, constring, byes2yyyy, vbyes2yyyy, cdt1, cdt2, cr, vChk3, vChk4, CompanyName2, i1, BSnameNEW, NewTag, ReportTitleCaption, yearfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' The stack count is stored under key "1" and the record array under "2" before the
        ' connection is closed.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
    End Function
End Class
