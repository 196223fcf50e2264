' Builds the debit note register: it opens a connection, settles the date range from the passed
' dates, the company year or the date dialog, and lists the parties with debit notes in that range
' on the selection form. It then reads the ticks in the four grids of SK_FrmCusparty to set the
' report options and the party list. Finally it records these parameters as a new frame in
' DispRecord, calls DebitNoteRegister with the same values, and returns the frame index and array
' in retval11.
Imports System.Collections.Specialized
Imports ADODB
Imports MSHierarchicalFlexGridLib
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' DispStack is passed ByVal, so the caller sees the raised index only through key "1" of the
    ''' returned retval11, while the rows written into DispRecord come back under key "2".
    ''' </summary>
    Function DebitNoteRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection that cannot open stops the function: the error is shown and Nothing is
        ' returned. Later failing statements are skipped, so a missing company row leaves the
        ' dates to the date dialog.
        On Error GoTo DebitNoteRegisterErr
        Dim SSQL0 As String
        Dim captype As String
        Dim widtype As String
        Dim capparty As String
        Dim aligntype As String
        Dim widparty As String
        Dim alignparty As String
        Dim summaryoptions As String
        Dim alignsummary As String
        Dim Vsummarytitle As String
        Dim capsummary As String
        Dim widsummary As String
        Dim cdstr1 As String
        Dim cdstr2 As String
        Dim cmpyfromdate As Date
        Dim typeoptions As String
        Dim includeoptions As String
        Dim capinclude As String
        Dim widinclude As String
        Dim aligninclude As String
        Dim bloptn As Boolean
        Dim cdisptax As Integer

        Dim cErrLog As New clsPmsErrorLog
        Dim cMndb As New ADODB.Connection

        cMndb.Open(constring)
        On Error Resume Next

        ' The host form's grid, label and caption are cleared before any prompt, so a run
        ' cancelled later leaves them blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""

        myform.text = ""

        ' cdt1 and cdt2 are class-level fields, and every later step reads the range from them
        ' rather than from the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        If Not UseReportDateUniv Then

            Dim CP As ADODB.Recordset
            Dim SQ As String
            CP = New ADODB.Recordset
            SQ = "SELECT yearfrom, yearto,prefix From company"

            CP.Open(SQ, cMndb, ADODB.CursorTypeEnum.adOpenStatic)

            ' An unset Date equals "12:00:00 AM" when compared, so if either end is missing, the
            ' company row's yearfrom and yearto become the range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then

                cdt1 = CP.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = CP.Fields("yearto").Value
                cdt1.AddDays(1)

                ' cmpyfromdate is set only on this path, and otherwise keeps its default value
                ' when it goes to DebitNoteRegister and column 11.
                cmpyfromdate = CP.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else

                cdt1 = cddt1
                cdt2 = cddt2
            End If

            CP.Close()

            ' A date dialog result of 5 ends the function with the connection closed, and no value
            ' is returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then cMndb.Close() : Exit Function

        Else

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then cMndb.Close() : Exit Function 'CAME THROUGH THE CANCEL OPTION

            End If

        End If

        ' These MM/dd/yyyy strings go between # marks in the party query below, so the query
        ' depends on month coming before day.
        cdstr1 = Format(cdt1, "MM/dd/yyyy")
        cdstr2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        bloptn = False

        Dim cnt As Integer
        Dim cpcodestr As String

        typeoptions = "|SL|All Debit Note, Adjusted Debit Note, Unadjusted Debit Note"
        captype = "Select type"
        widtype = "4000"
        aligntype = "1"

        ' Only parties with account type 2 are listed. Because the debit date is tested in WHERE,
        ' a party without a debit note in the range drops out despite the left join.
        SSQL0 = "select distinct party.pname, party.pcode from party left join Debit on Debit.pcode=party.pcode where party.accounttype=2 and debit.creditdate between # " & cdstr1 & "# and # " & cdstr2 & "# "

        capparty = "Party Name, Party Code"
        alignparty = "1,1"
        widparty = "5000,1000"

        includeoptions = "Incl. Return(Purchase), Incl. Return(Tin),|SL|Transacted Tax Only"

        capinclude = "Select type"
        widinclude = "4000"
        aligninclude = "1"

        summaryoptions = "Pur Amt,|SL| Net Pur, On Amt"

        Vsummarytitle = "Select DebitNote / Party Wise AMT"

        Sk_LoadCusparty(typeoptions, 1, captype, widtype, aligntype, 2, cMndb, 0, "", "", SSQL0, 0, capparty, widparty, alignparty, 1, cMndb, includeoptions, 1, capinclude, widinclude, aligninclude, 1, cMndb, summaryoptions, 1, capsummary, widsummary, alignsummary, 2, cMndb, "", 0, 0, 0, 0, 0, 0, 0, False, Vsummarytitle, "", "", False)

        ' A ticked reject box stops here, before any report parameters are read.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            MsgBox("User has aborted report preparation!", MsgBoxStyle.Information, "Report Cancel")
            cMndb.Close()
            Exit Function
        End If

        ' A grid holding only its header row gives nothing to choose, so the form is closed and
        ' the function ends.
        If SK_FrmCusparty.MSHFlexGrid2.rows = 1 Then
            SK_FrmCusparty.Close()
            cMndb.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                SK_FrmCusparty.Close()
                cMndb.Close()
                Exit Function
            End If

        End If

        Dim Detailorsummary As Integer = 0

        ' The first ticked row among rows 1 to 3 sets Detailorsummary to that row number. If none
        ' is ticked, it stays 0.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            Detailorsummary = 1

        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then

            Detailorsummary = 2
        Else

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                Detailorsummary = 3

            End If
        End If

        Dim intFlgPrt As Integer = 0

        If SK_FrmCusparty.MSHFlexGrid2.rows = 1 Then
            Exit Function
        Else

            Dim ccVi
            ' Column 3 of each ticked row is joined with commas. For example, ticks on rows with
            ' codes P01 and P07 give "P01,P07" and cnt 2.
            For ccVi = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ccVi, 1) = 1 Then
                    If cpcodestr = "" Then
                        cpcodestr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ccVi, 3)
                    Else
                        cpcodestr = cpcodestr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ccVi, 3)
                    End If
                    cnt = cnt + 1
                    intFlgPrt = intFlgPrt + 1
                End If

            Next ccVi
            ' With no party ticked, every listed party code goes into the list, so an empty choice
            ' means all parties.
            If intFlgPrt = 0 Then
                For ccVi = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If cpcodestr = "" Then
                        cpcodestr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ccVi, 3)
                    Else
                        cpcodestr = cpcodestr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ccVi, 3)
                    End If
                    cnt = cnt + 1

                Next ccVi
            End If

        End If

        Dim cdispiGTValue As Integer
        Dim cdisptotal As Integer

        ' Rows 1 and 2 of MSHFlexGrid3 set independent flags, and row 3 alone sets bloptn.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then cdispiGTValue = 1
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then cdisptotal = 1

        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
            bloptn = True
        Else
            bloptn = False
        End If

        ' cdisptax stays 3 unless row 1 or row 2 of MSHFlexGrid4 is ticked, and row 1 wins if both
        ' are.
        cdisptax = 3
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            cdisptax = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
            cdisptax = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
            cdisptax = 3
        End If

        SK_FrmCusparty.Close()

        ' The new frame stores a tag in column 0 and the form, connection string, both date forms,
        ' party codes and option values in columns 1 to 12.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "DEBIT NOTE REGISTER|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdstr1
        DispRecord(DispStack, 4) = cdstr2

        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cpcodestr
        DispRecord(DispStack, 8) = CStr(Detailorsummary)

        DispRecord(DispStack, 9) = CStr(cdispiGTValue)
        DispRecord(DispStack, 10) = CStr(cdisptax)
        DispRecord(DispStack, 11) = CStr(cmpyfromdate)

        DispRecord(DispStack, 12) = CStr(bloptn)

        ' The report receives the same values just stored in the frame, along with the operator
        ' and the optional menu path, legend and letter format.
        DebitNoteRegister(myform, constring, cdstr1, cdstr2, cdt1, cdt2, cpcodestr, Detailorsummary, cdispiGTValue, cdisptotal, cdisptax, cmpyfromdate, bloptn, LoginOperator, RptMenuPath, RptLegend, letterformat)

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cMndb.Close()
        Return retval11
DebitNoteRegisterErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Debit Note Register")
        ' This handler is reached only when the connection fails to open, since errors are ignored
        ' after that point, so the connection is closed only if it is open.
        If cMndb.State <> ADODB.ObjectStateEnum.adStateClosed Then cMndb.Close()
        Return Nothing
    End Function
End Class
