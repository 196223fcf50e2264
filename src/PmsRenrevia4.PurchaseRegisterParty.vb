' Gathers the options for a party-wise purchase register and passes them to
' PurchaseRegisterPartysub, which fills Form11. It clears Form11's grid and captions, settles the
' report period, then opens the shared selection dialog for the date field, value column and
' parties. A cancelled dialog, an empty option grid or no date-field choice closes the connection
' and ends the function early. Otherwise the chosen parameters are pushed as a new DispRecord row,
' and retval11 hands back DispStack and DispRecord with that row.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class PmsRenrevia4

    Function PurchaseRegisterParty(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' A connection that cannot open raises to the caller; after it, a failed query or grid
        ' read (a missing company row) skips to the next statement and does not stop the report.
        On Error GoTo 0
        Dim errs As New clsPmsErrorLog


        Dim i As Object
        Dim allvar, companyname As String

        Dim rk_cn3 As New ADODB.Connection
        rk_cn3.Open(constring)

        ' Clearing happens before any dialog, so a report that is cancelled later leaves Form11
        ' blank rather than showing the previous result.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.label3.text = ""
        Form11.text = ""

        Dim gesthonorcode As Long
        Dim billnocode As Long
        Dim partycode As Long

        Dim cmpgst As String
        Dim gesthonoramount As Double
        Dim advance As Double

        Dim cwhere As String
        Dim tsql, tsql1, tsql2, gstrateqry, crd, crd1, crdqry As String

        Dim tbl2 As New Recordset
        Dim tbl3 As New Recordset
        Dim tbl4 As New Recordset
        Dim tbl5 As New Recordset
        Dim tbl22 As New Recordset
        Dim tblw As New Recordset
        Dim tbl6 As New Recordset
        Dim tblb As New Recordset
        Dim tblc As New Recordset
        Dim tbld As New Recordset

        Dim tblst As New Recordset
        Dim tbl As New Recordset

        Dim rec1, rec2, CASHFIELD, Catg, ccatname, sss, cdrcr, cpname As String

        tsql = "select count(structurename) as mr from taxplanstructure"
        tblst = Nothing
        tblst = New ADODB.Recordset
        tblst.Open(tsql, rk_cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next


        ' cdt1 and cdt2 are not declared in this method; they take the passed range first and may
        ' be replaced below.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim rqdt As DateTime



        Dim cntst As String
        Dim tempst As String
        If UseReportDateUniv = False Then
            Dim rs_company As New ADODB.Recordset
            tsql = "SELECT yearfrom, yearto,prefix From company"
            rs_company.Open(tsql, rk_cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' The "12:00:00 AM" test treats a default DateTime the same as a missing one; either
            ' bound being unset makes the company's financial year the period.
            If (IsDate(cdt1)) = False Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2)) = False Or (cdt2 = "12:00:00 AM") Then
                cdt1 = rs_company("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs_company("yearto").Value
                cdt1.AddDays(1)
                rqdt = rs_company("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs_company.Close()
            ' A dialog result of 5 abandons the report after closing the connection.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                rk_cn3.Close()
                Exit Function
            End If

        Else
            ' With UseReportDateUniv set, the date dialog is shown only when a bound is missing or
            ' unset.
            If (IsDate(cdt1)) = False Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2)) = False Or (cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    rk_cn3.Close()
                    Exit Function
                End If
            End If
        End If

        Dim rpdt1, rpdt2 As String
        ' The escaped slashes force a literal "/" whatever the regional date separator, giving a
        ' month-first, two-digit text for the called report.
        rpdt1 = Format(cdt1, "MM\/dd\/yyyy")
        rpdt2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim temp, temp1, selectedtaxcode, selectedexpcode As String
        Dim fld, crt As String
        temp = "|SL|Inv Date, Rec Date"
        temp1 = "Purchase Value,|SL|Net Purchase,ON AMT"
        cntst = "SELECT party.pname,party.pcode FROM party  WHERE party.accounttype=20 ORDER BY party.pname"
        tempst = "Select Invoice Type Tax Wise Report"
        ' The dialog gets three option grids: the date field to filter on, the value to report,
        ' and parties whose account type is 20, listed by name.
        Call Sk_LoadCusparty(temp, 1, "Select", "2000", "1", 2, rk_cn3, 0, "Having Gross Greater && Equal To", "", temp1, 1, "Select", "2000", "1", 2, rk_cn3, cntst, 0, "TAX,CODE", "3000,1000", "1,1", 1, rk_cn3, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tempst, "", "", False)

        Dim no As Integer
        Dim pval As Integer

        If Not SK_FrmCusparty.cbCheckReject.Checked Then
            ' A grid holding only its header row offers no choices, so there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                rk_cn3.Close()
                Exit Function
            End If

            no = Val(SK_FrmCusparty.Text1.Text)

            ' Grid cells are compared as numbers, so an unticked row reads as 0; with neither date
            ' field ticked the report stops.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                MsgBox("No Selection")
                rk_cn3.Close()
                Exit Function
            End If

            ' A ticked second row (Rec Date) filters on sdate; otherwise Invdate is used.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                fld = "sdate"
            Else
                fld = "Invdate"
            End If

            ' The first ticked value row wins; for example, rows 2 and 3 both ticked give pval 2,
            ' and nothing ticked keeps the default 3.
            pval = 3
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                pval = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                pval = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
                pval = 3
            End If

            Dim j As Integer = 0
            ' allvar becomes a comma-separated list of column 3 from each ticked party row, for
            ' example "12,40" when two rows are ticked.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1) = 1 Then
                    If allvar = "" Then
                        allvar = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    Else
                        allvar = allvar + "," + SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    End If
                    j = j + 1
                End If
            Next
            ' With no party ticked, every listed party goes into allvar, so "none" means "all".
            If j = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If allvar = "" Then
                        allvar = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    Else
                        allvar = allvar + "," + SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            SK_FrmCusparty.Close()
        Else
            rk_cn3.Close()
            Exit Function
        End If

        ' The new DispRecord row keeps every parameter needed to call PurchaseRegisterPartysub
        ' again with the same choices.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALE REGISTER PARTY" + "|" + "PMS" + "|" + CStr(PMSMODULE5)
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = rpdt1
        DispRecord(DispStack, 4) = rpdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(no)
        DispRecord(DispStack, 8) = fld
        DispRecord(DispStack, 9) = CStr(pval)
        DispRecord(DispStack, 10) = allvar

        Call PurchaseRegisterPartysub(Form11, constring, rpdt1, rpdt2, cdt1, cdt2, no, fld, pval, allvar, LoginOperator, RptMenuPath, RptLegend)

        ' retval11 carries the new stack count under key "1" and the updated record array under
        ' key "2" back to the caller.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        rk_cn3.Close()

        Return retval11
    End Function

End Class
