' Runs the sales register report: opens the connection in constring, settles the start and end
' dates from the company's year or the date dialog, then asks for the invoice types SALE and
' TRANSFEROUT. It hands the dates and a type code to SalesRegister. Before that it pushes the
' report's parameters onto the DispRecord stack, and it returns the new depth and the array
' through retval11. The dates travel through the shared cdt1 and cdt2 fields, which are read again
' after the date dialog.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports ADODB
Imports ADODB.LOCK_TYPE
Imports ADODB.CursorOptionEnum
Imports ADODB.SchemaEnum
Imports System.Collections.Specialized
Imports PmsRenreviaNet.Sk_ModPms
Imports PmsRenreviaNet.SK_Reports1

Partial Public Class PmsRenrevia4
    Function SalesRegister_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Errors do not stop the function; only the connection open and the company query check
        ' Err, so failures elsewhere let execution carry on.
        On Error Resume Next
        Dim objCommon As clsPmsErrorLog = New clsPmsErrorLog
        Dim conn As New Connection
        Dim rs As Recordset
        Dim s, frmdate, todate As String

        conn.Open(constring)
        If Err.Number <> 0 Then
            Exit Function
        End If
        ' Clears the caller's grid and captions before the report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2

        Dim crit, filetype, msg1 As String
        If UseReportDateUniv = False Then


            rs = New Recordset
            Dim FrmDt As Date
            s = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(s, conn, CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then
                conn.Close()
                Exit Function
            End If
            ' An unset Date equals midnight of its default day, so comparing with "12:00:00 AM"
            ' catches dates the caller never supplied; the company's yearfrom and yearto then
            ' become the range.
            If IsDate(cdt1) = False Or cdt1 = Format("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = Format("12:00:00 AM") Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                FrmDt = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs.Close()

            ' A return of 5 from the date dialog ends the function without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            ' On this path the dialog appears only when a date is missing; supplied dates are used
            ' as they are.
            If IsDate(cdt1) = False Or cdt1 = Format("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = Format("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Both the text form and the Date values are kept, because SalesRegister and the stack
        ' entry take each.
        frmdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then
            conn.Close()
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            conn.Close()
            Exit Function
        End If

        s = ""
        s = "|SL|SALE, TRANSFEROUT"
        crit = "Select type"
        filetype = "2000"
        msg1 = "1"
        Dim reg As Integer
        Dim reportTitle As String
        reportTitle = " Select Invoice Type Report"

        ' Shows a picker listing SALE and TRANSFEROUT under SL; the chosen flags come back in
        ' column 1 of rows 1 and 2 of Sk_FrmCusparty's grid.
        Call Sk_LoadCusparty(s, 1, crit, filetype, msg1, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reportTitle, "", "", False)
        With Sk_FrmCusparty
            If .cbCheckReject.Checked = True Then
            End If
            ' A grid holding only its header row has nothing picked, so the function stops.
            If .MSHFlexGrid1.Rows = 1 Then
                .Close()
                conn.Close()
                Exit Function
            Else
                ' Maps the two flags to reg: row 1 alone gives 1, row 2 alone gives 2, and both or
                ' neither give 3.
                If Val(.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                    If Val(.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                        reg = 3
                    Else
                        reg = 1
                    End If
                Else
                    If Val(.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                        reg = 2

                    Else
                        reg = 3
                    End If
                End If

            End If
            .Close()
        End With

        ' DispRecord is passed ByVal but is an array, so these writes reach the caller; the
        ' incremented DispStack does not, which is why it goes back in retval11.
        DispStack += 1
        DispRecord(DispStack, 0) = "Sales Register" & "|" & "PMS" & "|" & 5        ' Legend
        DispRecord(DispStack, 1) = myform                                          ' Address of active form
        DispRecord(DispStack, 2) = constring                                       ' Data Connection String
        DispRecord(DispStack, 3) = frmdate                                      ' Start Date
        DispRecord(DispStack, 4) = todate                                       ' End Date
        DispRecord(DispStack, 5) = CStr(cdt1)                                      ' Start Date
        DispRecord(DispStack, 6) = CStr(cdt2)                                      ' End Date
        DispRecord(DispStack, 7) = CStr(reg)

        Call SalesRegister(myform, constring, frmdate, todate, cdt1, cdt2, reg, LoginOperator, RptMenuPath, RptLegend)

        ' retval11 is cleared and refilled on each call with the new DispStack and DispRecord.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        conn.Close()
        Return retval11
    End Function


End Class
