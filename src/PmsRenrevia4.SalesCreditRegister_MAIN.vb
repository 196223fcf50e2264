' Builds the sales credit register after gathering its filters. The function first settles the
' report's date range from the caller, from the company's year range, or through a date dialog. It
' then shows a selection form that lists the invoice types and the series found in sale and
' TRANSFEROUT within that range. The ticked entries become a type code and a chain of INVNO LIKE
' clauses. These are stored as a new entry in the caller's display record and passed to
' SalesCreditRegister, and the updated stack count and record array are handed back through
' retval11.
Partial Public Class PmsRenrevia4

    Function SalesCreditRegister_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object _
    , ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object _
   , ByVal DispRecord(,) As Object, ByVal LoginOperator As String _
   , Optional ByVal RptMenuPath As String = "" _
   , Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every failing statement is skipped and execution continues with the next one, so a
        ' failed open or query leaves later steps running on whatever state remains.
        On Error Resume Next
        Dim rs As ADODB.Recordset, i As Integer, j As Object, Rctr As Integer, InvNoHead As Boolean, InvNoTail As Boolean
        Dim ErrObj As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        ' Clears the target form's grid and captions before any filters are chosen.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2

        Dim InvSelStr As String, SeriesList As String, from_date As String, to_date As String _
             , lrsdatestr1 As Date
        Dim OpSelStr As String, FldsList As String, WidthList As String, AlignList As String
        Dim lstr As String, Flag As Object, INVNOLIKE As String, noworderlist As String, seriesorderlist As String
        Dim CusPartyMessage As String, statusmessage As Integer, InvSeriesStatus As Integer, InvNoStatus As Integer
        Dim invrows As Integer
        ' When the universal report date is not in use, unset dates fall back to the company's
        ' yearfrom and yearto values.
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            Dim strd As String
            strd = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strd, conn, 3, -1)
            ' CDate of a bare midnight time equals the default Date value, so this test catches a
            ' date the caller never set as well as one that is not a date.
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) _
                Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                Dim lrsdatestr As Date
                lrsdatestr = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs.Close()
            ' A dialog result of 5 abandons the report: the connection is closed and the function
            ' ends without a value.
            If Sk_CallDateDialog(constring, 0) = 5 Then 'For Dynamic Date Selection Dialog Menu
                conn.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then 'For Dynamic Date Selection Dialog Menu
                    conn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slashes force a literal slash in any culture, giving month/day/year text for
        ' the # date literals in the series query.
        from_date = Format(cdt1, "MM\/dd\/yyyy")
        to_date = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        InvSelStr = "|SL|SALE, TRANSEROUT"
        OpSelStr = "SELECT TYPE"
        WidthList = "3000"
        AlignList = "1"
        ' UNION drops names that occur in both tables, so each series appears once, sorted by
        ' name.
        SeriesList = "select distinct sale.SeriesName as series,sale.SeriesName " & _
            "from sale where sale.invdate between # " & from_date & "# and # " & to_date & "# " & _
            " Union " & _
            " select distinct TRANSFEROUT.SeriesName as series,TRANSFEROUT.SeriesName " & _
            "from TRANSFEROUT where TRANSFEROUT.invdate between # " & from_date & "# and # " & to_date & "# " & _
            "order by SeriesName"
        seriesorderlist = "SELECT SERIES NAME"
        FldsList = "3000,2000"
        noworderlist = "1,1"
        Dim Headings As String
        Headings = "Select Invoice Type Series Wise Report"
        Call Sk_LoadCusparty(InvSelStr, 1, OpSelStr, WidthList, AlignList, 1, conn, 0, "", "", SeriesList, 0, seriesorderlist, FldsList, noworderlist, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Headings, "", "", False)
        ' A checked reject box ends the run without building the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' A grid with a single row holds no entries, so the form is closed and nothing is
            ' produced.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
            Else
                ' Column 1 of rows 1 and 2 holds 1 when that invoice type is ticked. If both or
                ' neither are ticked, the code is 3; if only row 1 is ticked, it is 1; if only row
                ' 2 is ticked, it is 2.
                If ((SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1) And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) _
                Or ((SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0) And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                    statusmessage = 3 'both none select
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    statusmessage = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    statusmessage = 2
                End If
                Rctr = 0
                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                    SK_FrmCusparty.Close()
                Else
                    ' Each ticked series adds a prefix match on its column 3 text, with single
                    ' quotes doubled. For example, ticking S1 and S2 yields INVNO LIKE 'S1%' OR
                    ' INVNO LIKE 'S2%'.
                    For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                            If INVNOLIKE = "" Then
                                INVNOLIKE = "INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3), "'", "''") & "%'"
                            Else
                                INVNOLIKE = INVNOLIKE & " OR INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3), "'", "''") & "%'"
                            End If
                            invrows = invrows + 1
                            Rctr = Rctr + 1
                        End If
                    Next
                    ' When no series is ticked, every listed series is added instead, so an empty
                    ' choice means all series.
                    If Rctr = 0 Then
                        For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                            If INVNOLIKE = "" Then
                                INVNOLIKE = "INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3), "'", "''") & "%'"
                            Else
                                INVNOLIKE = INVNOLIKE & " OR INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3), "'", "''") & "%'"
                            End If
                            invrows = invrows + 1
                        Next
                    End If
                    SK_FrmCusparty.Close()
                    ' DispStack is a ByVal copy, so the raised count reaches the caller only
                    ' through retval11. Slots 0 to 8 record the title, form, connection string,
                    ' dates, type code and filter for this report level.
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "SALE CREDIT REGISTER|PMS|" & 5
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = from_date
                    DispRecord(DispStack, 4) = to_date
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)
                    DispRecord(DispStack, 7) = CStr(statusmessage)
                    DispRecord(DispStack, 8) = INVNOLIKE

                    ' The report is built with the settled dates, type code and series filter.
                    SalesCreditRegister(myform, constring, from_date, to_date, cdt1, cdt2, statusmessage, INVNOLIKE, LoginOperator, RptMenuPath, RptLegend, 0)
                    retval11.Add("1", DispStack)
                    retval11.Add("2", DispRecord)
                    conn.Close()
                    Return retval11
                End If
            End If

        End If
        ' This line is reached when the selection is rejected or a grid is empty; no Return runs,
        ' so the caller receives Nothing.
        conn.Close()

    End Function

End Class
