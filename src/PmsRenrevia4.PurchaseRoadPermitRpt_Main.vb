' Runs the purchase road permit report by resetting the report form, settling the date range,
' recording the run in the caller's display stack and then calling PurchaseRoadPermitRpt to fill
' the form. The dates live in the class-level cdt1 and cdt2. They are seeded from the arguments,
' and the company year range replaces them when they hold no usable day. Sk_CallDateDialog can
' cancel the run. The new stack count and the display rows are returned together through retval11.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class PmsRenrevia4

    Function PurchaseRoadPermitRpt_Main(ByVal myform As Object, ByVal constring As String, _
                                   ByVal UseReportDateUniv As Boolean, _
                                   ByVal cddt1 As Date, _
                                   ByVal cddt2 As Date, _
                                   ByVal DispStack As Object, ByVal DispRecord As Object(,), _
                                   ByVal LoginOperator As String, _
                                   Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                                   Optional ByVal letterformat As Integer = 0) As Object

        ' A failing statement is skipped silently, so an empty company table leaves cdt1 and cdt2
        ' at their passed values instead of raising an error.
        On Error Resume Next
        Dim oRec As ADODB.Recordset
        Dim D1 As String
        Dim D2 As String
        Dim cyear As Date
        Dim SqlStr As String

        Dim ErrObj As New clsPmsErrorLog
        Dim tmpcnn As New ADODB.Connection
        tmpcnn.Open(constring) 'Use this for all DB

        ' Clearing the grid, caption and title keeps a rerun on the same form from showing earlier
        ' output.
        myform.MSHFlexGrid1.rows = 0
        myform.MSHFlexGrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            oRec = New ADODB.Recordset
            ' Only the first company row is read, and its year range is used only when a date
            ' shows as 12:00:00 AM, meaning no day was given.
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            oRec.Open(SqlStr, tmpcnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' IF RESULTS ARE RECOVERED THEN SET DATES...
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                '' DATE FORMATED IN ROUTINE ABOVE IS STORED IN THE VARIABLES CDT1 AND CDT2 (CDT1>="" AND <=CDT2).
                cdt1 = oRec("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = oRec("yearto").Value
                cdt1.AddDays(1)
                cyear = oRec("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            oRec.Close()
            ' A return of 5 ends the run before the display stack is touched, so the function
            ' returns Nothing.
            If Sk_CallDateDialog(constring, _
                              0) = 5 Then
                tmpcnn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the company year is never consulted and the dialog
            ' appears only for a missing date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, _
                                  0) = 5 Then
                    tmpcnn.Close()
                    Exit Function
                End If
            End If
        End If

        'Conver Date 
        D1 = Format(cdt1, "MM\/dd\/yyyy")
        ' The escaped slash keeps a literal / whatever the culture's date separator is.
        D2 = Format(cdt2, "MM\/dd\/yyyy")

        'Multi File
        cddt1 = cdt1
        cddt2 = cdt2
        Call SK_FrmCusparty.Close()
        'End Of Multi File

        DispStack += 1
        ' DispRecord is an array, so these writes reach the caller despite ByVal. DispStack is a
        ' local copy, which is why its new value goes back through retval11.
        DispRecord(DispStack, 0) = "PURCHASE ROAD PERMIT REPORT" & "|PMS|" & 5 'Report Code
        DispRecord(DispStack, 1) = myform ' Report Form Name
        DispRecord(DispStack, 2) = constring ' Database (Managed by this report)
        DispRecord(DispStack, 3) = D1 ' Display Date from
        DispRecord(DispStack, 4) = D2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        ' cyear is set only in the company-year branch and otherwise keeps its default Date value.
        DispRecord(DispStack, 7) = CStr(cyear)

        Call PurchaseRoadPermitRpt(myform, constring, D1, D2, cdt1, cdt2, cyear, LoginOperator, RptMenuPath, RptLegend, letterformat)


        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        tmpcnn.Close()
        Return retval11

    End Function

End Class
