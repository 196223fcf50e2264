' Collects the dates and two options for a money receipt register, passes them to
' Sk_MoneyReceiptRegister_NOV2009 to build the report, and records the request in the caller's
' display stack. Missing dates come from the company row, and a date dialog may also supply them.
' An option form then supplies the two choices. The shared cdt1 and cdt2 hold the working dates,
' and retval11 carries the result back.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.SqlClient
Partial Public Class PmsRenrevia4

#Region "MONEY RECEIPT REGISTER DATE WISE"

    Function Sk_MoneyReceiptRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection that cannot open ends the function without a report and it returns
        ' nothing. Later failing statements are skipped, so a missing company row leaves the
        ' dates to the date dialog.
        On Error GoTo jmp
        Dim MyErrors As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        On Error Resume Next



        ' The form is cleared before any dialog opens, so a cancelled run leaves it empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim SSQLBUILDER As String
        Dim sSQL As String
        Dim cHeading As String
        Dim cb As String
        Dim cc As String
        Dim CNAME As String
        Dim CFIELD As String
        Dim sSQL1 As String
        Dim rptOpt As Integer
        Dim n2 As Integer
        Dim n1 As Integer
        Dim yearfrom As Date
        Dim rst As New ADODB.Recordset()
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rst1 As New ADODB.Recordset
            sSQL = "SELECT yearfrom, yearto,prefix From company"
            rst1.Open(sSQL, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date equal to "12:00:00 AM" is the default Date, so one missing bound makes both
            ' dates come from yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rst1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rst1.Fields("yearto").Value
                cdt1.AddDays(1)
                ' yearfrom is set only here; on every other path it stays the default Date.
                yearfrom = rst1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rst1.Close()


            ' A return of 5 abandons the report; in this branch the dialog opens even when both
            ' dates were given.
            If Sk_CallDateDialog(constring, 0) = 5 Then GoTo jmp
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo jmp
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the culture's separator, so 5 March 2009
        ' becomes 03/05/2009.
        cb = Format(cdt1, "MM\/dd\/yyyy")
        cc = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        rptOpt = 1
        sSQL = "|SL|DATE WISE, BILL WISE"
        sSQL1 = "DAILY,|SL|MONTHLY"
        SSQLBUILDER = "SELECT TYPE"
        CNAME = 2000
        CFIELD = "1"
        cHeading = "Select Invoice Type Daily / Monthly Wise Report"
        Sk_LoadCusparty(sSQL, 1, SSQLBUILDER, CNAME, CFIELD, 2, cn, 0, "", "", sSQL1, 1, SSQLBUILDER, CNAME, CFIELD, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cHeading, "", "", False)


        If SK_FrmCusparty.cbCheckReject.Checked = True Then GoTo jmp
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : GoTo jmp
        ' n1 is the first of rows 1 and 2 whose column 1 holds 1, or stays 0; with only row 2
        ' marked, n1 is 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then n1 = 1 Else If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then n1 = 2
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then n2 = 1 Else If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then n2 = 2


        ' Columns 0 to 10 of the new row hold the form, connection string and every value passed
        ' to the report builder.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MONEY RECEIPT REGISTER" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = (myform)
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cb
        DispRecord(DispStack, 4) = cc
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(rptOpt)
        DispRecord(DispStack, 8) = CStr(n1)
        DispRecord(DispStack, 9) = CStr(n2)
        DispRecord(DispStack, 10) = CStr(yearfrom)

        Sk_MoneyReceiptRegister_NOV2009(myform, constring, cb, cc, cdt1, cdt2, rptOpt, n1, n2, yearfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' The incremented DispStack reaches the caller only through retval11, because the argument
        ' is passed by value.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
jmp:
        ' Cancel, reject and a failed open all land here, and the function returns nothing.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()

    End Function
#End Region

End Class
