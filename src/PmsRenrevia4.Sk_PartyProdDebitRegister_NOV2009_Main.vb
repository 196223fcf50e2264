' Runs the company and product wise debit register. It settles the report period, lets the user
' pick parties and debit kinds on a selection form, and then passes those choices to the report
' routine. Dates come either from the caller or from the company table's yearfrom to yearto range,
' and a date dialog can end the run. Party names, debit type codes and two flags are read from the
' form's three grids into lists of quoted SQL literals. The same values are written to a new
' DispRecord row, and that row's index and the array are returned through retval11.
Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns retval11 only when the report actually runs. Cancelling the date dialog, ticking the
    ''' reject box or having no parties at all ends the function with the default Nothing.
    ''' </summary>
    Public Function Sk_PartyProdDebitRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection that cannot open stops the routine and is passed on to the caller. Later
        ' failing statements are skipped, so a missing company row leaves the dates to the date
        ' dialog.
        On Error GoTo 0
        Dim strsql As String
        Dim myseltext As String
        Dim mydispstack As Integer
        Dim FromDtValue As String, ToDtValue As String
        Dim mySortName, myUserFieldName As String
        Dim mySortWidth As String
        Dim mySortVisible As String
        Dim mySortLocked As String
        Dim mySortTextStyle As String
        Dim mySortID As String
        Dim mycnt1 As Integer = 0
        Dim msgtext As String
        Dim STittext As String
        Dim myptype As String
        Dim myPtext As String
        Dim mySecDiscount As String
        Dim myorgstockdate As Date
        Dim tc1 As Integer, tc2 As Integer

        Dim PvConnection As clsPmsErrorLog = New clsPmsErrorLog
        Dim MyConn As ADODB.Connection
        MyConn = New ADODB.Connection
        MyConn.Open(constring)
        On Error Resume Next
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim Recds7 As ADODB.Recordset
        If UseReportDateUniv = False Then
            Recds7 = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            Recds7.Open(strsql, MyConn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Either date being equal to the zero time value, which an unset Date holds, counts as
            ' not given, and only then is the company's yearfrom to yearto range used.
            ' myorgstockdate is set only on this branch, so otherwise it keeps its default value.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = Recds7.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Recds7.Fields("yearto").Value
                cdt1.AddDays(1)
                myorgstockdate = Recds7.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Recds7.Close()
            ' On this path the dialog is always shown, even when the caller passed dates. A result
            ' of 5 closes the connection and ends the run.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                MyConn.Close()
                Exit Function
            End If
        Else
            ' With report-wide dates in use, the dialog appears only when a date is missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    MyConn.Close()
                    Exit Function
                End If

            End If
        End If
        ' The escaped slashes keep a literal '/' whatever the culture's date separator is, so 3
        ' November 2009 becomes 11/03/2009.
        FromDtValue = Format(cdt1, "MM\/dd\/yyyy")
        ToDtValue = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        '1.select report parties 
        strsql = "SELECT DISTINCT Party.Pname AS Party FROM debit INNER JOIN Party ON debit.Pcode = Party.Pcode WHERE party.accounttype=2 ORDER BY pname"

        mySortName = "COMPANY NAME"

        mySortWidth = "3000"
        mySortVisible = "1"
        myUserFieldName = "INCLUDE PUR RETURN, INCLUDE TIN RETURN"

        msgtext = "EXPIRY, BREAKAGE,|SL|PRICE DIFF,PUR RETURN"
        mySortLocked = "STATUS"
        mySortTextStyle = "3000"
        mySortID = "1"
        STittext = "Select Invoice Type Company Wise"

        ' The party query lists each name of an accounttype 2 party that appears in debit, once
        ' each and sorted by name. The code below reads the answers from the form's first three
        ' grids.
        Call Sk_LoadCusparty(strsql, CLng(0), mySortName, mySortWidth, mySortVisible, CLng(1), MyConn, 0, "", "", msgtext, CLng(1), mySortLocked, mySortTextStyle, mySortID, CLng(1), MyConn, myUserFieldName, CLng(1), mySortLocked, mySortTextStyle, mySortID, CLng(1), MyConn, "", CLng(0), "", "", "", 0, Nothing, "", CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), CLng(0), False, STittext, "", "", False)

        ' A ticked reject box skips all processing and falls through to close and exit without a
        ' report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else
            Dim K1 As Object
            ' Rows = 1 means only the header row is present, so there are no parties and nothing
            ' is run.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
            Else
                For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ' Column 1 holds 1 for a ticked row and column 2 holds the party name. Each
                    ' name is quoted with its single quotes doubled, so O'Neil becomes 'O''Neil',
                    ' and the names are joined into a comma separated list of SQL string literals.
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 1) = 1 Then
                        If myseltext = "" Then
                            myseltext = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                        Else
                            myseltext = myseltext & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                        End If
                        mydispstack = mydispstack + 1
                        mycnt1 = mycnt1 + 1
                    End If
                Next K1

                ' When no party is ticked, every listed party is included rather than none.
                If mycnt1 = 0 Then
                    For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If myseltext = "" Then
                            myseltext = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                        Else
                            myseltext = myseltext & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K1, 2), "'", "''") & "'"
                        End If
                        mydispstack = mydispstack + 1

                    Next K1
                End If

                mycnt1 = 0
                mySecDiscount = ""

                ' Rows 1 to 4 of the second grid map to the codes E, B, P and F in that order.
                ' Ticking rows 1 and 3 gives 'E','P', and ticking none gives all four codes.
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                    mySecDiscount = "'E'"
                End If
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    If mySecDiscount = "" Then
                        mySecDiscount = "'B'"
                    Else
                        mySecDiscount = mySecDiscount & "," & "'B'"
                    End If
                End If
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
                    If mySecDiscount = "" Then
                        mySecDiscount = "'P'"
                    Else
                        mySecDiscount = mySecDiscount & "," & "'P'"
                    End If
                End If
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(4, 1) = 1 Then
                    If mySecDiscount = "" Then
                        mySecDiscount = "'F'"
                    Else
                        mySecDiscount = mySecDiscount & "," & "'F'"
                    End If
                End If

                If mySecDiscount = "" Then
                    mySecDiscount = "'E','B','P','F'"
                End If
                myptype = mySecDiscount

                ' tc1 and tc2 start at 0 and become 1 only when row 1 or row 2 of the third grid
                ' is ticked.
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                    tc1 = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    tc2 = 1
                End If
                ' The form is closed only after all three grids have been read, since every value
                ' comes from its controls.
                SK_FrmCusparty.Close()

                ' DispStack is passed ByVal, so the incremented index is local and reaches the
                ' caller only through retval11. DispRecord is an array, so the elements written
                ' here are visible to the caller as well.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Company/Product Wise Debit Register" & "|PMS|" & CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = FromDtValue
                DispRecord(DispStack, 4) = ToDtValue
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = myseltext
                DispRecord(DispStack, 8) = myPtext
                DispRecord(DispStack, 9) = myptype
                DispRecord(DispStack, 10) = CStr(tc1)
                DispRecord(DispStack, 11) = CStr(tc2)
                DispRecord(DispStack, 12) = CStr(myorgstockdate)
                ' The report receives the same values that were just stored in the DispRecord row,
                ' with the dates passed both as formatted strings and as Date values.
                Call Sk_PartyProdDebitRegister_NOV2009(myform, constring, FromDtValue, ToDtValue, CDate(cdt1), CDate(cdt2), myseltext, myPtext, myptype, tc1, tc2, myorgstockdate, LoginOperator, RptMenuPath, RptLegend, letterformat)
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                MyConn.Close()
                ' The connection is closed before returning, so neither the stored row nor
                ' retval11 depends on it staying open.
                Return retval11
            End If
        End If

        MyConn.Close()
        Exit Function
    End Function

End Class
