' Builds a district-wise (HQtr) party ledger request. It settles the report date range from the
' arguments, the company year table or a date dialog. It then shows a checkable list of districts
' and joins the chosen codes into a comma-separated list. Before calling LedgerDistrict, it pushes
' the request onto the caller's display record stack. The updated stack counter and record array
' are returned through retval11.
Partial Public Class PmsRenrevia4
    Function LedgerDistrict_main(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' From here on, a failing statement is skipped and the next one runs, so errors do not
        ' reach the caller except inside the LedgerDistrict call below.
        On Error Resume Next


        Dim s As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' Clears the target form's grid and captions, so nothing from an earlier report remains if
        ' the function exits early.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.[Text] = ""
        Dim cs As Integer

        Dim gridsize, gridalign As String


        cdt1 = cddt1
        cdt2 = cddt2

        Dim stdate1, stdate2 As String

        If UseReportDateUniv = False Then
            Dim rsdate1 As New ADODB.Recordset
            Dim sqldateselect As String
            sqldateselect = "SELECT yearfrom, yearto,prefix From company"
            rsdate1.Open(sqldateselect, cn, 3, -1)
            ' A date equal to CDate("12:00:00 AM") is the default Date value, so it is treated as
            ' not supplied. In that case the range falls back to the yearfrom and yearto columns
            ' of the first company row.
            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rsdate1("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdate1("yearto").Value
                cdt1.AddDays(1)

                Dim finstart As Date
                finstart = rsdate1("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdate1.Close()

            ' A dialog return of 5 ends the function before any report is built, with no return
            ' value set.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If

        Else

            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If

        ' The escaped slashes keep "/" as the separator whatever the culture, so stdate1 and
        ' stdate2 are always in MM/dd/yyyy form.
        stdate1 = Format(cdt1, "MM\/dd\/yyyy")
        stdate2 = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        Dim cp As String

        Dim sqlselect, firstfield, reportcaption As String

        'Fields to be selected
        sqlselect = "select district.districtname,district.districtno from district order by districtname"

        'First Fieldname to be displayed on Report
        firstfield = "Select HQtr Name, NO"
        'Grid Columns Widths
        gridsize = "3000,2000"
        'Grid Columns Alignments
        gridalign = "1,1"

        'Mention the Reports Caption
        reportcaption = "Select HQtr Wise Report"

        Call Sk_LoadCusparty(sqlselect, 0, firstfield, gridsize, gridalign, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reportcaption, "", "", False)

        ' If the selection form's reject box is ticked, nothing is run.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        Dim flagblank As Integer
        flagblank = 0
        ' A grid with one row holds no district rows to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        Else
            Dim cq As Object
            For cq = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Rows whose column 1 equals 1 are the ticked ones, and their column 3 values are
                ' joined. For example, ticked rows holding 4 and 7 give cp = "4,7".
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cq, 1) = 1 Then
                    If cp = "" Then
                        cp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cq, 3)
                    Else
                        cp = cp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cq, 3)
                    End If
                    cs = cs + 1
                    flagblank = flagblank + 1
                End If
            Next
            ' When nothing is ticked, every listed district is taken instead.
            If flagblank = 0 Then

                For cq = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If cp = "" Then
                        cp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cq, 3)
                    Else
                        cp = cp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cq, 3)
                    End If
                    cs = cs + 1


                Next

            End If
            SK_FrmCusparty.Close()
            If cp = "" Then
                cn.Close()
                Exit Function
            End If

            ' DispRecord is an array, so the caller sees these writes to the new stack slot.
            ' DispStack is passed by value, so its new count reaches the caller only through
            ' retval11.
            DispStack += 1
            DispRecord(DispStack, 0) = " Party Ledger HQtr Wise Report" & "|" & "PMS" & "|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = stdate1
            DispRecord(DispStack, 4) = stdate2

            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = cp

            ' Error trapping is switched off for this call so its failures propagate, then
            ' switched back on for the cleanup that follows.
            On Error GoTo 0
            LedgerDistrict(myform, constring, stdate1, stdate2, cdt1, cdt2, cp, LoginOperator, RptMenuPath, RptLegend, 0)
            On Error Resume Next
            Me.retval11.Add("1", DispStack)
            Me.retval11.Add("2", DispRecord)


            cn.Close()

            LedgerDistrict_main = retval11
        End If
    End Function


End Class
