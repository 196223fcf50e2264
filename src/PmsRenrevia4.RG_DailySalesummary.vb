' Builds a daily sale summary report. It first settles the date range from the arguments, the
' company year or a date dialog. It then lets the user pick products in a selection grid and
' passes the chosen list and a free-quantity flag to RG_DailySaleview, which renders into Form11.
' The request is pushed onto the DispStack/DispRecord display stack, and both are returned through
' retval11.
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

#Region "Daily Sale Analysis Report"
    Function RG_DailySalesummary(ByVal Form11 As Object, _
    ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        Dim spdtitle As String, spdcolwidth As String, spdcoltype As String, xcp As String
        Dim xopenform As Boolean, xpath As String, xcheck As Integer, xrec As Object, fromdate As String, todate As String, xcnwbl As ADODB.Connection
        Dim f2 As Object
        ' With Resume Next, any failing statement, such as the connection open or a field read, is
        ' skipped silently. Later steps then run on whatever values are left.
        On Error Resume Next
        Dim ObjErrorLog As New clsPmsErrorLog()
        xcnwbl = New ADODB.Connection
        xcnwbl.Open(constring)
        ' The target grid, label and caption are cleared first, so an early exit leaves Form11
        ' blank.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.label3.text = ""
        Form11.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim xrs1 As ADODB.Recordset, sqlyear As String, defyearfrom As Date, xpname$, xcolumnname$, xcolumnwidth$, xcolnumeric$, entrydate$, finyear$
        Dim xyear1 As String, xyear2 As String
        If UseReportDateUniv = False Then
            xrs1 = New ADODB.Recordset
            sqlyear = "SELECT yearfrom, yearto,prefix From company"
            xrs1.Open(sqlyear, xcnwbl, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing a Date with "12:00:00 AM" matches the default, unset Date value. If either
            ' bound is missing, the range falls back to the company's yearfrom to yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = xrs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = xrs1.Fields("yearto").Value
                cdt1.AddDays(1)
                defyearfrom = xrs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            xrs1.Close()
            ' A dialog result of 5 abandons the report, and the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then xcnwbl.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then xcnwbl.Close() : Exit Function
            End If
        End If
        ' The escaped slashes keep literal "/" separators whatever the culture's date separator.
        ' For example, 3 April 2024 becomes "04/03/2024".
        xyear1 = Format(cdt1, "MM\/dd\/yyyy")
        xyear2 = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        sqlyear = "SELECT product.pname, product.groupname, LTrim(RTrim(Str(product.pack1)))+'X'+LTrim(RTrim(Str(product.pack2))) AS pack, party.pname AS company, product.pno1 FROM product LEFT JOIN party ON product.company = party.pcode ORDER BY product.pname"

        xcolumnname = "PRODUCT NAME,GROUP NAME,PACKING,COMPANY,CODE"
        xcolumnwidth = "3000,2000,1200,2500,1000"
        xcolnumeric = "1,1,1,1,1"
        xcp = "Select Product Wise With Free QTY"
        Sk_LoadCusparty(sqlyear, 0, xcolumnname, xcolumnwidth, xcolnumeric, 1, xcnwbl, 1, "", "Show Free QTY", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, xcp, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            xcnwbl.Close()
            Exit Function
        End If
        ' A grid with a single row holds no product rows, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            xcnwbl.Close()
            Exit Function
        End If
        Dim xkk As Integer, f1 As Long
        Dim xprname As String
        xkk = 0
        xprname = ""
        ' Column 6 of every row whose column 1 equals 1 is joined into a comma list such as
        ' "A1,B7". xkk records that at least one row was ticked.
        For f2 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(f2, 1) = 1 Then
                If xprname = "" Then
                    xprname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(f2, 6)
                Else
                    xprname = xprname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(f2, 6)
                End If
                xkk = 1
            End If
        Next f2

        ' When nothing was ticked, every product row goes into the list instead.
        If xkk = 0 Then
            For f2 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If xprname = "" Then
                    xprname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(f2, 6)
                Else
                    xprname = xprname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(f2, 6)
                End If
            Next f2
        End If
        Dim xchkfree As Integer
        xchkfree = 0
        If SK_FrmCusparty.Check1.Checked = True Then xchkfree = 1
        SK_FrmCusparty.Close()
        ' Slot 0 holds a label string, and slots 1 to 8 keep what is needed to rebuild the same
        ' report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Daily Sale Summary Report|PMS|" & 5
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = xyear1
        DispRecord(DispStack, 4) = xyear2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = xprname
        DispRecord(DispStack, 8) = CStr(xchkfree)

        RG_DailySaleview(Form11, constring, xyear1, xyear2, cdt1, cdt2, xprname, xchkfree, LoginOperator, "", "", 0)
        ' DispStack arrives by value, so key "1" returns the incremented position and "2" the
        ' filled record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        xcnwbl.Close()
        RG_DailySalesummary = retval11

    End Function

#End Region

End Class
