' Prepares and runs the sale road permit report. It clears the form's grid and captions, then
' settles the report period from the arguments, the company year or a date dialog. Before running
' the report it pushes an entry recording the call onto the display stack, and it returns the
' stack depth and records through retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsRenrevia4
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    Function SaleRoadPermitRpt_Main(ByVal myform As Object, ByVal constring As String, UseReportDateUniv As Boolean, ByVal cddt1 As Date, cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Later errors are skipped rather than raised, so a failed query, field read or dialog
        ' call does not stop the function.
        On Error Resume Next
        Dim ErrObj As New clsPmsErrorLog

        Dim pubcnERR As New ADODB.Connection
        pubcnERR.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim vNewStartDate, vNewEndDate As String
        Dim vNextYearStart As Date
        If Not UseReportDateUniv Then ' if UseReportDateUniv = False then
            Dim rsCompany As New ADODB.Recordset
            Dim rcont As String
            rcont = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(rcont, pubcnERR, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A midnight value counts as an unset date, and then the company's yearfrom and yearto
            ' become the period.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                vNextYearStart = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            ' The dialog runs whether or not the dates were replaced, and a return of 5 ends the
            ' function with no report after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                pubcnERR.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    pubcnERR.Close()
                    Exit Function
                End If
            End If
        End If
        ' The backslash keeps a literal slash whatever the locale's date separator is.
        vNewStartDate = Format(cdt1, "MM\/dd\/yyyy")
        vNewEndDate = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        Call Sk_FrmCusparty.Close()
        ' DispStack is passed ByVal, so the caller only sees the new depth through the returned
        ' collection.
        DispStack += 1
        ' Slot 0 holds the title, module and code separated by pipes, and slots 1 to 7 hold the
        ' values this call passes to SaleRoadPermitRpt.
        DispRecord(DispStack, 0) = "SALE PERMIT REPORT|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform 'me
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = vNewStartDate
        DispRecord(DispStack, 4) = vNewEndDate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        ' vNextYearStart is set only on the company-year path and otherwise keeps the default Date
        ' value.
        DispRecord(DispStack, 7) = CStr(vNextYearStart) 'Comp Start Year

        Call SaleRoadPermitRpt(myform, constring, vNewStartDate, vNewEndDate, cdt1, cdt2, vNextYearStart, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' The caller reads the depth under key "1" and the record array under key "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        pubcnERR.Close()
        Return retval11

    End Function
End Class
