' Two report entry points settle a date range, collect report options from the user through
' SK_FrmCusparty dialogs, record those choices on a display stack and then call the routine that
' fills myform's grid. Both first clear myform's grid and captions. If UseReportDateUniv is off,
' unusable dates fall back to the company table's year range, and Sk_CallDateDialog can end either
' run early. Every choice is read back from a dialog flex grid, where a 1 in column 1 marks a
' ticked row. On success the next DispRecord row holds the report title and each argument passed
' on, and retval11 receives the new DispStack under key "1" and DispRecord under key "2".
Imports System.Collections.Specialized
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports ADODB.CommandTypeEnum
Imports ADODB
Imports AxMSHierarchicalFlexGridLib


Partial Public Class PmsRenrevia4


    Public Function RG_StockDetailProductMonth_DateWise(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Any failing statement is skipped and execution carries on, including a connection that
        ' fails to open.
        On Error Resume Next
        Dim dummy
        Dim o As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        ' cdt1 and cdt2 are not locals. They carry the working range through the rest of the
        ' method.
        cdt1 = cddt1 : cdt2 = cddt2

        ' When the universal report date is off, the company row is read so its year range can
        ' stand in for dates that are not set.
        If UseReportDateUniv = 0 Then

            'if a date range is not selected then enter the whole database
            Dim rs11 As New Recordset
            Dim sql11 As String
            Dim dt As Date
            sql11 = "SELECT yearfrom, yearto,prefix From company"
            rs11.Open(sql11, cn, adOpenStatic)

            ' An unset Date equals the time-only value 12:00:00 AM, so either end left at its
            ' default counts as no range chosen.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' Only the current (first) company row is used: yearfrom becomes the start and
                ' yearto the end.
                cdt1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs11.Fields("yearto").Value
                cdt1.AddDays(1)
                dt = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rs11.Close()

            ' The dialog runs here even when the dates came from the company row. A result of 5
            ' closes the connection and returns the unset dummy, so nothing is pushed and no
            ' report is drawn.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Return dummy
            End If
        Else
            ' With the universal date on, the date dialog appears only if either end is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Return dummy
                End If
            End If
        End If
      

        Dim ReportFDate As String
        Dim ReportTDate As String

        ' The escaped slash keeps the separator literal whatever the regional date settings are,
        ' so the first of April gives 04/01 followed by the year.
        ReportFDate = Format(cdt1, "MM\/dd\/yyyy")
        ReportTDate = Format(cdt2, "MM\/dd\/yyyy")


        ' These are ByVal parameters, so this write-back has no effect on the caller.
        cddt1 = cdt1 : cddt2 = cdt2
        Dim chktransferout As Integer
        Dim chktransferin As Integer
        Dim chkcredit As Integer
        Dim chkdebit As Integer
        Dim GroupWise1 As String
        Dim IncludeFree As String

        ' The item order fixes which grid row each flag is read from below: TRANSFEROUT is row 1
        ' and DEBIT is row 4.
        GroupWise1 = "|SL|TRANSFEROUT,TRANSFERIN,CREDIT,DEBIT"
        IncludeFree = "|SL|INCLUDE FREE"
        Dim dlgtitle As String
        dlgtitle = "Select Invoice Type Report"
        Dim calctype As Integer
        Dim vcalltype As Integer = 1
        Sk_LoadCusparty(GroupWise1, vcalltype, "SELECT TYPE", "3000", "1", 1, cn, 0, "", "", IncludeFree, 1, "SELECT TYPE", "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, dlgtitle, "", "", False)
        ' A rejected dialog, or a grid holding only its header row, ends the run with nothing
        ' added to the stack.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        chktransferout = 0
        chktransferin = 0
        chkcredit = 0
        chkdebit = 0
        calctype = 0
        ' Each flag stays 0 unless its row's column 1 reads 1.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            chktransferout = 1
        Else
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            chktransferin = 1
        Else
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            chkcredit = 1
        Else
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
            chkdebit = 1
        Else
        End If
        ' The second grid's first row is the INCLUDE FREE option, which sets calctype to 1.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            calctype = 1
        End If

        SK_FrmCusparty.Close()
        ' DispStack is passed ByVal, so the caller sees the new depth only through retval11.
        ' DispRecord is an array, so writes to it land in the caller's array.
        DispStack = DispStack + 1
        ' Slot 0 holds the title joined to "|PMS|" and 5. Slots 1 to 11 mirror, in order, the
        ' values handed to RG_StockDetailProductDateWise.
        DispRecord(DispStack, 0) = "Stock Report Product Wise Date Wise" & "|PMS|" & 5 'nform
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ReportFDate
        DispRecord(DispStack, 4) = ReportTDate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(chktransferout)
        DispRecord(DispStack, 8) = CStr(chktransferin)
        DispRecord(DispStack, 9) = CStr(chkcredit)
        DispRecord(DispStack, 10) = CStr(chkdebit)
        DispRecord(DispStack, 11) = CStr(calctype)

        ' The report itself is built here from the chosen flags and range.
        RG_StockDetailProductDateWise(myform, constring, ReportFDate, ReportTDate, cdt1, cdt2, chktransferout, chktransferin, chkcredit, chkdebit, calctype, LoginOperator)

        ' retval11 is not a local, so both entry points fill the same object.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function
    Public Function RG_StockSummaryTransactedRateWise(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object


        ' A connection that cannot open raises to the caller; later failing statements are skipped.
        On Error GoTo 0
        Dim dummy
        Dim i

        Dim o As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        On Error Resume Next

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1 : cdt2 = cddt2


        ' The same date fallback applies as in RG_StockDetailProductMonth_DateWise.
        If UseReportDateUniv = 0 Then


            'if a date range is not selected then enter the whole database
            Dim rs11 As New Recordset
            Dim sql11 As String
            Dim dt As Date
            sql11 = "SELECT yearfrom, yearto,prefix From company"
            rs11.Open(sql11, cn, adOpenStatic)

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs11.Fields("yearto").Value
                cdt1.AddDays(1)
                dt = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rs11.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Return dummy
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Return dummy
                End If
            End If
        End If

        Dim ReportFDate As String
        Dim ReportTDate As String


        ReportFDate = Format(cdt1, "MM\/dd\/yyyy")
        ReportTDate = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2

        Dim GroupWise1 As String
        Dim PnameQuery As String
        Dim dlgtitle As String
        Dim calctype As Integer
        Dim vcalltype As Integer

        'SEARCH GROUP & COMPANY WISE REPORT
        'This program is used for checking that all the selected items are included in the search criterion.
        'SEARCH based Mshflexgrid.subitems value..this is a Check.
        vcalltype = 1

        ' The first dialog offers two rows: GROUP WISE is row 1 and COMPANY WISE is row 2.
        GroupWise1 = "|SL|GROUP WISE,COMPANY WISE"
        dlgtitle = "Select Group  Or Company Wise Report"
        Sk_LoadCusparty(GroupWise1, vcalltype, "", "3000", "1", 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, dlgtitle, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            Else
                calctype = 0
                ' Row 1 is tested first, so groups win when both rows are ticked. If neither is
                ' ticked, calctype stays 0 and the run ends below.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    calctype = 1
                    PnameQuery = "GROUP,CODE"
                    ' GroupWise1 is reused as the SQL that lists items in the second dialog, and
                    ' PnameQuery supplies that dialog's column captions.
                    GroupWise1 = "SELECT groupname,gno FROM [group] order by groupname"
                    dlgtitle = "Select Group Wise Report"
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        calctype = 2
                        PnameQuery = "COMPANY,CODE"
                        GroupWise1 = "SELECT PNAME,pcode FROM party where accounttype=2 order by pname"
                    End If
                End If

                SK_FrmCusparty.Close()
                If calctype = 0 Then
                    cn.Close()
                    Exit Function
                End If
                dlgtitle = "Select Group / Company Wise Report"
                ' The second dialog lists the groups or companies returned by the query chosen
                ' above.
                Sk_LoadCusparty(GroupWise1, 0, PnameQuery, "3000", "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, dlgtitle, "", "", False)
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    cn.Close()
                    Exit Function
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        SK_FrmCusparty.Close()
                        cn.Close()
                        Exit Function
                    End If
                End If

                Dim pn As Integer
                pn = 0
                Dim lstr As String = ""
                Dim lstr1 As String = ""
                ' Groups collect column 2 text as quoted, comma-joined values with quotes doubled,
                ' so A and Tea's give 'A','Tea''s'. Companies collect column 3 text unquoted, so
                ' 12 and 40 give 12,40.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                        If calctype = 1 Then
                            If lstr = "" Then
                                lstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                lstr = lstr + "," + "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"

                            End If

                        Else
                            If lstr1 = "" Then
                                lstr1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                            Else
                                lstr1 = lstr1 + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                            End If

                        End If
                        pn = pn + 1
                    Else
                    End If
                Next i

                ' If no row is ticked, every listed row is taken, so an empty selection means all.
                If pn = 0 Then
                    'if no pname is selceted then select all pnames
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If calctype = 1 Then
                            If lstr = "" Then
                                lstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                lstr = lstr + "," + "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"

                            End If

                        Else
                            If lstr1 = "" Then
                                lstr1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                            Else
                                lstr1 = lstr1 + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                            End If

                        End If
                    Next i
                End If

                SK_FrmCusparty.Close()

                'SELECTION CRITERION COMPLETE
                DispStack = DispStack + 1
                ' Slots 7 to 9 hold calctype and both lists, matching the call to
                ' RG_StockSummaryTransactedRate. Only one of lstr and lstr1 is filled for a given
                ' calctype.
                DispRecord(DispStack, 0) = "Stock Summary Transacted Rate Wise" & "|PMS|" & 5 'nform
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = ReportFDate
                DispRecord(DispStack, 4) = ReportTDate
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(calctype)
                DispRecord(DispStack, 8) = lstr
                DispRecord(DispStack, 9) = lstr1
                RG_StockSummaryTransactedRate(myform, constring, ReportFDate, ReportTDate, cdt1, cdt2, calctype, lstr, lstr1, LoginOperator)


                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                cn.Close()
                Return retval11
            End If
        End If

    End Function


End Class
