' Builds a purchase register for one company. It opens a connection, reads the parameter row and
' settles the reporting period, either from the company's financial year or from the dates passed
' in, with a date dialog that can cancel. It then shows the selection form through Sk_LoadCusparty
' and reads its check box and three grids. From these it gets a date mode, a date column and
' comma-joined party codes and names. It pushes those inputs onto DispStack and DispRecord, runs
' PurchaseRegisterSingleCompany and returns retval11.
Imports ADODB

Partial Public Class PmsRenrevia4

    Function PurchaseRegisterSingleCompany_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Because of this, a failure in any later statement, such as a missing column in parameter
        ' or company, does not stop the function; execution goes on with the next statement.
        On Error Resume Next 'if any error in error log file it will skip writing error log
        Dim PRcToleranceMode As Integer
        Dim errlog As New clsPmsErrorLog
        Dim cnTe0 As New ADODB.Connection
        cnTe0.Open(constring)
        ' The grid and captions on the calling form are reached late-bound through Object and are
        ' emptied before the new report fills them.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim fromdate As Date
        Dim fflag As Integer
        Dim Rssf1 As Long
        Dim Rssf2 As Integer
        Dim cPcodes As String
        Dim cPnames As String
        Dim ngodown As Integer
        Dim cFrom As String
        Dim cTo As String
        Dim cTypeCap As String
        Dim cTypeWidth As String
        Dim cTypeAlign As String
        Dim cCap3sql66 As String
        Dim cCap4sql66 As String
        Dim cCap4 As String
        Dim cColWidth4 As String
        Dim cNumCol4 As String
        Dim cCap As String
        Dim cCap5 As String
        Dim cRsTe1 As New ADODB.Recordset
        Dim cSql66 As String
        cSql66 = "select * from parameter"

        ' set billseriessize
        cRsTe1 = Nothing
        cRsTe1 = New ADODB.Recordset
        cRsTe1.Open(cSql66, cnTe0, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim billseriessize As String
        ' Only the first row of parameter is read; ngodown becomes 1 only when its godown column
        ' holds a value and otherwise stays 0.
        billseriessize = cRsTe1("billseriessize").Value
        If IsDBNull(cRsTe1("godown").Value) = False Then
            ngodown = 1
        End If
        cRsTe1.Close()

        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim cRsTe As New ADODB.Recordset
            cSql66 = "SELECT yearfrom, yearto,prefix From company"

            cRsTe.Open(cSql66, cnTe0, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date that was never set compares equal to "12:00:00 AM", so an unset start or end
            ' date falls back to the company's yearfrom and yearto.
            If (IsDate(cdt1) = False Or cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                ' no proper start and end date: take the financial year
                cdt1 = cRsTe("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cRsTe("yearto").Value
                cdt1.AddDays(1)
                ' fromdate is set only in this branch; on every other path it keeps the default
                ' Date value when it is passed on and stored in slot 11.
                fromdate = cRsTe("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cRsTe.Close()
            ' A dialog result of 5 ends the report here with no output and no return value; in the
            ' other branch the dialog is shown only when a date is missing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnTe0.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False Or cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnTe0.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slash keeps a literal "/" whatever the culture's date separator is, so the
        ' month-first text works inside the # # date literals of the party query below.
        cFrom = Format(cdt1, "MM\/dd\/yyyy")
        cTo = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' The two |SL| strings and the party query set up the selection form's grids, each with
        ' its own caption, width and alignment strings.
        cSql66 = "|SL|Purchase, Transferin"
        cTypeCap = "Select type"
        cTypeWidth = "2000"
        cTypeAlign = "1"
        cCap3sql66 = "|SL|INV DATE, REC DATE "

        ' parties with purchases or transfers in the period
        cCap4sql66 = "SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN purchase ON purchase.pcode=party.pcode where" _
                   & " (purchase.invdate between # " & cFrom & "# and # " _
                   & cTo & " # or purchase.sdate between # " & cFrom & "# and # " & cTo & " #) AND party.accounttype=2 UNION SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN transferin ON transferin.pcode=party.pcode where" _
                   & " (TRANSFERin.invdate between # " & cFrom & "# and # " _
                   & cTo & " # or TRANSFERin.invdate between # " & cFrom & "# and # " & cTo & " #) AND party.accounttype=2 ORDER BY pname"
        cCap4 = "Party Name, Pcode"
        cColWidth4 = "4000,1000"
        cNumCol4 = "1,1"
        cCap = "Select Invoice Type / Date / Party Wise"
        ' After this call the function reads only the state left on SK_FrmCusparty: its reject
        ' check box and column 1 of each grid, where 1 means the row is marked.
        Call Sk_LoadCusparty(cSql66, 1, cTypeCap, cTypeWidth, cTypeAlign, 1, cnTe0, 0, "", "", cCap3sql66, 1, cTypeCap, cTypeWidth, cTypeAlign, 2, cnTe0, cCap4sql66, 0, cCap4, cColWidth4, cNumCol4, 1, cnTe0, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cCap, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ' user has aborted party selection so we should not show report of all parties
            MsgBox("User has aborted report preparation!", MsgBoxStyle.Information, "Report Cancel")
            cnTe0.Close()
            Exit Function
        End If
        ' Only the header row is left here, so the connection is closed and the function returns
        ' nothing.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ' above handles condition when invoice and received date both not marked - user is forced to choose at least one (invoice or received)
            SK_FrmCusparty.Close()
            cnTe0.Close()
        Else

            ' set the date mode from the invoice and received date choice
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                'ok
                PRcToleranceMode = 1
            Else
                ' Mode 1 already covers both rows marked or both unmarked, so exactly one row is
                ' marked here: row 1 alone gives 2 and row 2 alone gives 3.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    PRcToleranceMode = 2
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        PRcToleranceMode = 3
                    End If
                End If
            End If
            ' cCap5 holds the date column name passed to the report: "Invdate" when row 1 of the
            ' second grid is marked, otherwise "sdate".
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                cCap5 = "Invdate"
            Else
                cCap5 = "sdate"
            End If
            ' A party grid with only its header means no party had purchases or transfers in the
            ' period, so no report is run.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                cnTe0.Close()
                Exit Function
            End If
            ' Marked rows add column 3 to the codes and column 2 to the names in grid order; for
            ' example, marked rows with codes P1 and P7 give "P1,P7". fflag counts the marked
            ' rows.
            For Rssf1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 1) = 1 Then
                    If cPcodes = "" Then
                        cPcodes = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 3)
                    Else
                        cPcodes = cPcodes & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 3)
                    End If
                    If cPnames = "" Then
                        cPnames = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 2)
                    Else
                        cPnames = cPnames & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 2)
                    End If
                    Rssf2 = Rssf2 + 1
                    fflag = fflag + 1
                End If
            Next Rssf1
            ' With nothing marked, every party row is taken, so an empty choice means all parties
            ' rather than none.
            If fflag = 0 Then
                ' no party marked in the grid: take all parties
                For Rssf1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If cPcodes = "" Then
                        cPcodes = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 3)
                    Else
                        cPcodes = cPcodes & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 3)
                    End If
                    If cPnames = "" Then
                        cPnames = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 2)
                    Else
                        cPnames = cPnames & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Rssf1, 2)
                    End If
                    Rssf2 = Rssf2 + 1
                Next Rssf1
            End If
            ' Names are joined from the same rows as codes, so this check stops the report when no
            ' name text was collected.
            If cPnames = "" Then
                cnTe0.Close()
                Exit Function
            End If

            ' DispRecord is an array, so the writes to slots 0 to 11 reach the caller's array. The
            ' increment of DispStack changes only this function's copy until it is handed back
            ' through retval11.
            DispStack += 1
            DispRecord(DispStack, 0) = "Purchase Regiser(supplier detail)|" & "PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cFrom
            DispRecord(DispStack, 4) = cTo
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = cPcodes
            DispRecord(DispStack, 8) = cPnames
            DispRecord(DispStack, 9) = cCap5
            DispRecord(DispStack, 10) = CStr(PRcToleranceMode)
            DispRecord(DispStack, 11) = CStr(fromdate)

            ' The report receives the same inputs that were just stored in DispRecord, together
            ' with the operator, menu path, legend and letter format passed straight through.
            Call PurchaseRegisterSingleCompany(myform, constring, cFrom, cTo, cdt1, cdt2, cPcodes, cPnames, cCap5, PRcToleranceMode, fromdate, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' DispStack and DispRecord are added to retval11 beside the labels "1" and "2".
            ' retval11 is returned only on this path; every earlier exit returns nothing.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cnTe0.Close()
            Return retval11
        End If
    End Function
End Class
