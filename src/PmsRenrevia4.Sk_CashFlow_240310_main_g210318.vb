' Works out the reporting period for a cash-flow report and hands it to the routine that builds
' the report. It clears the form's grid and settles the start and end dates in cdt1 and cdt2,
' which are declared outside this method. It then formats both dates, closes its own connection
' and calls Sk_CashFlow_240310_g210318.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Math
Partial Public Class PmsRenrevia4

    Sub Sk_CashFlow_240310_main_g210318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New Connection
        Dim data2 As Recordset
        Dim MySql As Object
        Dim cdt1fmt, cdt2fmt As Object
        cn.Open(constring)

        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.Cols = 0
        Dim X As Object
        X = myform
        ' New Enterdate with Date()--------------
        cdt1 = cddt1 : cdt2 = cddt2
        ' When the universal report date is off, the company table's yearfrom and yearto fill in
        ' an unset date pair, and the date dialog is then shown in either case.
        If UseReportDateUniv = False Then
            data2 = New Recordset
            MySql = "SELECT yearfrom, yearto,prefix From company"
            data2.Open(MySql, cn, 3, -1)
            ' A date that reads as bare midnight is treated as unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = data2.Fields("yearfrom").Value : cdt1.AddDays(-1)
                cdt2 = data2.Fields("yearto").Value : cdt1.AddDays(1)
                h_cdt1 = data2.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            data2.Close()
            SK_ModGlobal.Sk_CallDateDialog(constring, 0)
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                SK_ModGlobal.Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' Month first, with two-digit month and day and a four-digit year.
        cdt1fmt = Format(cdt1, "MM/dd/yyyy")
        cdt2fmt = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' Stops without building the report if no valid date came out of the steps above.
        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub

        X = Nothing
        ' State 1 means open; the callee gets only the connection string.
        If cn.State = 1 Then cn.Close()

        Sk_CashFlow_240310_g210318(myform, constring, cdt1, cdt2, cdt1fmt, cdt2fmt, LoginOperator)
    End Sub
End Class
