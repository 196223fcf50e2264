' Asks the user for a purchase register's date range, transaction types and date basis, then runs
' PurchaseRegisterAccount with those choices. The dates come from the caller, from the company
' table's financial year, or from the date dialog. The type and date choices are read from the
' ticked rows of the SK_FrmCusparty grids. On success, it records the run's parameters in the next
' DispRecord row and returns retval11 holding the stack counter and the record array.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System
Partial Public Class PmsRenrevia4

    Public Function PurchaseRegisterAccount_MAIN(ByVal myform As Object, ByVal constring As String, _
                              ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, _
                    Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped and execution continues with the next line, so values
        ' such as cdt1, ttype or newby1 can be left unset.
        On Error Resume Next
        Dim clsPmsErr As New clsPmsErrorLog
        Dim con9 As New ADODB.Connection
        con9.Open(constring)
        ' Clears the caller's grid and labels so no output from an earlier run stays visible.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        'Create recordsets and command variables.
        Dim sSqlString, mfrom, mto, newby1 As String
        Dim ttype As Integer
        Dim yrf As Date
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim Rs As New ADODB.Recordset
            sSqlString = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(sSqlString, con9, CursorTypeEnum.adOpenStatic)
            ' A Date that was never set compares equal to 12:00:00 AM, so a missing date is
            ' handled like an invalid one and both fall back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or (cdt1 = "12:00:00 AM") Or Not IsDate(cdt2) Or (cdt2 = "12:00:00 AM") Then
                cdt1 = CDate(Rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(Rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                yrf = CDate(Rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs.Close()
            ' In this branch the date dialog is always shown. A return of 5 cancels the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then con9.Close() : Exit Function

        Else
            ' When the caller supplies the range, the dialog appears only if either date is
            ' missing.
            If Not IsDate(cdt1) Or (cdt1 = "12:00:00 AM") Or Not IsDate(cdt2) Or (cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then con9.Close() : Exit Function
            End If
        End If
        ' Month-first strings are what gets passed on and stored as the range. The Date values
        ' travel alongside them.
        mfrom = Format(cdt1, "MM/dd/yyyy")
        mto = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        If IsDate(cdt1) = False Then con9.Close() : Exit Function
        If IsDate(cdt2) = False Then con9.Close() : Exit Function

        Dim cccall As String
        cccall = ""
        'to load customer and party list
        cccall = "|SL|PURCHASE, TRANSFERIN"

        ' Shows two lists: purchase or transfer-in types, and whether to report by invoice date or
        ' receipt date.
        Sk_LoadCusparty(cccall, 1, "Select type", "2000", "1", 1, con9, 0, "", "", "|SL|INV DATE, REC DATE", 1, "Select type", "2000", "1", 2, con9, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Date Wise Report", "", "", False)

        If Not SK_FrmCusparty.cbCheckReject.Checked Then
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                con9.Close()
                Exit Function
            End If
            ' Both type rows ticked or both unticked gives 3. Only PURCHASE (row 1) gives 1, and
            ' only TRANSFERIN (row 2) gives 2.
            If (Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1) Or (Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0) Then
                ttype = 3
            Else
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                    ttype = 1
                Else
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                        ttype = 2
                    End If
                End If
            End If

            ' If neither date row is ticked, newby1 stays unassigned.
            If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
                newby1 = "invdate"
            Else
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1)) = 1 Then
                    newby1 = "sdate"
                End If
            End If

            SK_FrmCusparty.Close()

            ' DispStack is passed by value, so the incremented counter reaches the caller only
            ' through the returned retval11.
            DispStack += 1
            DispRecord(DispStack, 0) = "PURCHASE RAGISTER ACCOUNT|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = mfrom
            DispRecord(DispStack, 4) = mto
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(ttype)
            DispRecord(DispStack, 8) = newby1


            PurchaseRegisterAccount(myform, constring, mfrom, mto, cdt1, cdt2, ttype, newby1, LoginOperator, RptMenuPath, RptLegend)
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            con9.Close()
            Return retval11
        Else
            ' If the selection is rejected, the connection closes and the function returns
            ' Nothing.
            con9.Close()
        End If
    End Function

End Class
