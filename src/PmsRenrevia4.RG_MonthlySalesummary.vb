' Builds a monthly sale summary report. It settles a date range, lets the operator pick products,
' stores the report's inputs in DispRecord, and then calls RG_MonthlySaleview to fill Form11. When
' UseReportDateUniv is False and the passed dates are blank, the range comes from the company
' table's year bounds, and a date dialog can still cancel the run. The ticked product codes are
' joined into a comma list, and if none are ticked every code is used. cn1 opens first and is
' closed before each Exit Function and before the final return.
Partial Public Class PmsRenrevia4

    Function RG_MonthlySalesummary(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Any failing statement is skipped and the next one runs, so a failed connection or query
        ' leaves later steps working on empty values instead of stopping.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        ' Clears the grid, label and caption first, so a cancelled run leaves the form blank.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.label3.text = ""
        Form11.Text = ""
        Dim i As Object
        Dim wc1 As String
        Dim cmm As String
        Dim sdt2 As String
        Dim sdt1 As String
        Dim cdyr As Date
        Dim rs1 As ADODB.Recordset
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs1 = New ADODB.Recordset
            cmm = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(cmm, cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date counts as unset when it is not a date or equals midnight, the string form of
            ' an empty Date. In that case yearfrom and yearto from the company row take its place.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                cdyr = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' A dialog result of 5 abandons the report. In this branch the dialog runs even when
            ' valid dates were passed in.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn1.Close()
                    Exit Function
                End If
            End If
        End If
        ' The backslash makes each slash literal, so the text stays MM/dd/yyyy whatever the
        ' locale's date separator is.
        sdt1 = Format(cdt1, "MM\/dd\/yyyy")
        sdt2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim labelname As String
        Dim labelsize As String
        Dim labeltype As String
        Dim chlab As String

        ' Packing is shown as pack1 X pack2; for example, pack1 10 and pack2 15 give 10X15.
        cmm = "SELECT product.pname, product.groupname, LTrim(RTrim(Str(product.pack1)))+'X'+LTrim(RTrim(Str(product.pack2))) AS pack, party.pname AS company, product.pno1 FROM product LEFT JOIN party ON product.company = party.pcode ORDER BY product.pname"
        labelname = "PRODUCT NAME,GROUP NAME,PACKING,COMPANY,CODE"
        labelsize = "3000,2000,1200,2500,1000"
        labeltype = "1,1,1,1,1"
        chlab = "Select Product Wise Report"
        Sk_LoadCusparty(cmm, 0, labelname, labelsize, labeltype, 1, cn1, 1, "", "Show All Product", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, chlab, "", "", False)
        ' Ticking reject in the picker cancels the report before anything is shown.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn1.Close()
            Exit Function
        End If

        Dim cplist As Integer
        cplist = 0
        wc1 = ""
        ' Row 0 is the header. A 1 in column 1 marks a ticked row, and that row's column 6 is
        ' appended; for example, ticked codes A1 and B7 give A1,B7.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If wc1 = "" Then
                    wc1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                Else
                    wc1 = wc1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                End If
                cplist = 1
            End If
        Next i
        ' When nothing was ticked, the codes from all rows go into the list.
        If cplist = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If wc1 = "" Then
                    wc1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                Else
                    wc1 = wc1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                End If
            Next i
        End If

        Dim cf As Integer
        cf = 0
        ' cf carries the picker's Check1 state to the view as 1 or 0.
        If SK_FrmCusparty.Check1.Checked = True Then
            cf = 1
        End If
        SK_FrmCusparty.Close()
        SK_FrmCusparty.Close()

        ' Slots 1 to 8 keep the form, the connection string, the dates and the filters, so the
        ' same report can be run again from this record.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Sale Summary Report|PMS|" & 5
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sdt1
        DispRecord(DispStack, 4) = sdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = wc1
        DispRecord(DispStack, 8) = CStr(cf)
        RG_MonthlySaleview(Form11, constring, sdt1, sdt2, cdt1, cdt2, wc1, cf, LoginOperator)

        ' The stack index and the record array are returned under the keys 1 and 2.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn1.Close()
        Return retval11
    End Function

End Class
