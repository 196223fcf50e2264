' Gathers a date range from the arguments, the company year table or a date dialog, then lists
' each voucher type posted in Mjournal within that range on a selection form. It joins the chosen
' types, or every listed type if none is checked, into a quoted comma-separated list. It records
' the report's parameters on the caller's display stack and runs
' SK_VoucherTypeMnodetail_g31072019. The dates live in the shared cdt1 and cdt2, and the result is
' returned through the shared retval11.
Imports ADODB
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Imports System.Data.OleDb
Imports System.Security

Partial Public Class PmsRenrevia4
    Public Function SK_VoucherTypeMnodetail_Main_g31072019(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
            ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
            Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing step, such as opening the connection or a query, is skipped and execution
        ' carries on, so the later exits depend on explicit checks rather than errors.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Clears the grid and captions so output from an earlier run does not remain visible while
        ' the new report is prepared.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.set_cols(0)
        myForm.label3.text = ""
        myForm.text = ""
        Dim rsmain As New ADODB.Recordset
        Dim rsdetail As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim k As Object
        Dim idx As Integer
        Dim gMyForm As Object
        gMyForm = myForm
        Dim ctime1 As Date
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rscfg As New ADODB.Recordset
            Dim strsql As String
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rscfg.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that is invalid or equals the bare 12:00:00 AM value counts as missing, and
            ' both bounds then fall back to the company's yearfrom and yearto.
            If (Not IsDate(cdt1)) Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2)) Or (cdt2 = "12:00:00 AM") Then
                cdt1 = CDate(rscfg.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rscfg.Fields("yearto").Value)
                ' ADDED 15/12/2010 Last Year Trans Filling
                cdt1.AddDays(1)
                ctime1 = CDate(rscfg.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                ' END ADDED 15/12/2010 Last Year Trans Filling
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscfg.Close()
            ' Returning 5 from the date dialog ends the function after closing the connection; on
            ' this branch the dialog is shown even when dates came from the company table.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If (Not IsDate(cdt1)) Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2)) Or (cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        Dim stdt1 As String
        Dim stdt2 As String

        ' The month-first format matches the #...# date literals in the query below, so 5 March
        ' 2019 becomes 03/05/2019.
        stdt1 = Format(cdt1, "MM/dd/yyyy")
        stdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then cn.Close() : Exit Function
        If Not IsDate(cdt2) Then cn.Close() : Exit Function

        Dim strvch As String
        Dim sk111 As String
        Dim sk222 As String
        Dim sk333 As String

        ' Distinct makes each voucher type posted between the two dates appear once in the
        ' selection list.
        strvch = "Select Distinct Type As vchtype From Mjournal Where mdate between #" & stdt1 & "# And #" & stdt2 & "#"
        sk111 = "1"
        sk222 = "3000"
        sk333 = "VOUCHER"
        Dim ctitle As String = "Select Voucher Type Report"
        Sk_ModCusparty.Sk_LoadCusparty(strvch, 0, sk333, sk222, sk111, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ctitle, "", "", False)
        ' A ticked reject box, or a grid with -1 rows, means the selection was abandoned.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            cn.Close()
            Exit Function
        End If

        Dim wSource As String

        Dim cntas As Integer
        cntas = 0
        ' Row 0 is the heading, so a single row means no voucher types were listed.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        Else
            For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 1 holds 1 for a ticked row and column 2 holds the type. Quotes are
                ' doubled, so ticking JV and O'B yields 'JV','O''B'.
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 1)) = 1 Then
                    If wSource = "" Then
                        wSource = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    Else
                        wSource = wSource & "," & "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    End If
                    idx = idx + 1
                    cntas = cntas + 1
                End If
            Next k
            ' With nothing ticked, every listed type is used instead of an empty list.
            If cntas = 0 Then
                For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If wSource = "" Then
                        wSource = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    Else
                        wSource = wSource & "," & "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") & "'"
                    End If
                    idx = idx + 1
                Next k
            End If


        End If
        gMyForm = Nothing
        DispStack = DispStack + 1
        ' A new stack slot stores the report tag, form, connection string, dates and type list, so
        ' the report can be run again from these values.
        DispRecord(DispStack, 0) = "OTHER REPORT-MULTI TYPE VOUCHER REGISTER|PMS|" & 3
        DispRecord(DispStack, 1) = myForm
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = stdt1
        DispRecord(DispStack, 6) = stdt2
        DispRecord(DispStack, 7) = wSource
        SK_VoucherTypeMnodetail_g31072019(myForm, constring, cdt1, cdt2, stdt1, stdt2, wSource, LoginOperator)
        ' The shared collection is reset and then filled under keys "1" and "2", so the caller
        ' receives the new stack depth and record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
    End Function
End Class
