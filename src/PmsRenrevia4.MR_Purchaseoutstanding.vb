' Builds a purchase outstanding report for suppliers chosen by the user. It opens a connection and
' clears the form's grid. It settles the report date range from the arguments, the company year or
' a date dialog. It lists suppliers with unpaid purchases due in that range in a selection form
' and joins the chosen supplier codes into a comma list. It then hands the dates and codes to
' MR_Purchasegduereport, records the request in the next DispRecord row and returns DispStack and
' DispRecord in retval11.
Partial Public Class PmsRenrevia4
    Function MR_Purchaseoutstanding(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the function goes on, so a failed open or query
        ' does not stop it.
        On Error Resume Next
        Dim i = Nothing

        Dim ErrorLog As clsPmsErrorLog = New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim fromyear As Date
        Dim rs3 As New ADODB.Recordset
        Dim sSQLCompany As String, vfilecode As Integer
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            sSQLCompany = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sSQLCompany, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' An invalid date or a bare midnight time value means no range was given, so the
            ' company's year start and year end are used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").value : cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").value : cdt1.AddDays(1)
                fromyear = rs.Fields("yearfrom").value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' If the date dialog returns 5, the connection is closed and the function ends without
            ' a report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
            End If
        End If
        Dim cdate1 As String
        Dim cdate2 As String
        ' The escaped slashes stay literal whatever the locale, giving the month-first text that
        ' the # date literals in the query need.
        cdate1 = Format(cdt1, "MM\/dd\/yyyy")
        cdate2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim ssql As String

        ' Int on the balance means a purchase must owe at least 1 in whole units: gross 100.5 with
        ' paid 100 gives Int(0.5) = 0 and is left out.
        ssql = "select distinct party.pname,party.pcode " & _
              "from purchase left join party " & _
                "on purchase.pcode=party.pcode " & _
              " where purchase.duedate " & _
                "between # " & cdate1 & "# and # " & cdate2 & " # " & _
                "and int(purchase.gross-purchase.paid)> 0 and purchase.invoicetype=2 order by party.pname"

        Dim parameter As String
        Dim colwidth As String
        Dim coltype As String
        parameter = "SUPPLIER,CODE"
        colwidth = "2500,800"
        coltype = "1,1"
        Dim header As String
        header = "Select Supplier Wise Report"
        Call Sk_LoadCusparty(ssql, 0, parameter, colwidth, coltype, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, header, "", "", False)

        If Sk_FrmCusparty.cbCheckReject.Checked = True Then conn.Close() : Exit Function

        ' A grid with only its header row has no suppliers, so the function stops.
        If Sk_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Sk_FrmCusparty.Close()
            conn.Close()
            Exit Function
        End If
        Dim cntr As Integer
        cntr = 0
        Dim cccode As String
        ' Because the list starts as "0", each chosen code is added after a comma: codes 12 and 15
        ' give "0,12,15".
        cccode = "0"
        For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' A 1 in column 1 marks a chosen row, and column 3 holds the supplier code.
            If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If cccode = "" Then
                    cccode = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    cccode = cccode & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                vfilecode = vfilecode + 1
                cntr = cntr + 1
            End If
        Next i
        ' When nothing is marked, every row marked 0 is added instead, so no selection means all
        ' listed suppliers.
        If cntr = 0 Then
            For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 0 Then
                    If cccode = "" Then
                        cccode = Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        cccode = cccode & "," & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                End If
            Next i
        End If
        Sk_FrmCusparty.Close()
        ' The next DispRecord row stores the title, form, connection string, both date forms and
        ' the codes used for this report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Purchase Outstanding Report" & "|" & "PMS" & "|" & RptType.Report
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdate1
        DispRecord(DispStack, 4) = cdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cccode
        MR_Purchasegduereport(myform, constring, cdate1, cdate2, cdt1, cdt2, cccode, LoginOperator)
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        conn.Close()
        Return retval11
    End Function
End Class
