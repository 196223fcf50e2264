' Fills a form's grid with a party-wise bank copy report for a date range, then shows or hides the
' form. bankreport splits a comma-separated list of party codes and finds each party's distinct
' bank copy serial numbers. For each serial it queries the bank copy header and detail rows that
' fall within the date range, and writes one grid row per detail line. A serial with more than one
' detail line gets a bold subtotal row, and a yellow grand total row closes the grid. Progress
' goes through pmsSetProcess and pmsProcessStatus, which can stop the run early, and the finished
' report is logged with WriteUserlog.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late bound and must expose MSHFlexGrid1, Label3, Text, Show and Hide. cdt1 and
    ''' cdt2 bound the date range, P_TCOM is a comma-separated list of party codes, and letterformat
    ''' decides whether the form is shown (0) or hidden.
    ''' </summary>
    Public Sub bankreport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so the report always goes on to
        ' the grand total instead of stopping on a bad row. A failed connection or query stops
        ' the report, closes the connection and passes the error to the caller.
        On Error Resume Next
        Dim i
        Dim pErr As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)
        ' State 1 is ADO's open state, so any other state means the connection failed and control
        ' jumps to the handler at the end, which rethrows.
        If cn.State <> 1 Then GoTo BankReportErr
        Dim openpbal As Double
        Dim CTot As Double
        Dim rst9 As ADODB.Recordset
        rst9 = New ADODB.Recordset
        Dim gstr As String
        Dim dbal As Double
        Dim cbal As Double
        Dim parg() As String
        Dim holdsubh As String
        Dim rsbanksno As ADODB.Recordset
        rsbanksno = New ADODB.Recordset

        Dim l As Long
        Dim cpmsg As String

        With myform
            With .MSHFlexGrid1
                ' The grid has sixteen columns, numbered 0 to 15. Text columns use alignment 1
                ' (left), while GROSS, CASES and ITEMS use 7 (right) so their figures line up.
                .set_Cols(16)
                ' Row 0 holds the headings and row 1 stays blank. Every record first adds a row
                ' and then writes to the last one, so the first data row is row 2.
                .Rows = 2
                .set_TextMatrix(0, 1, "SDATE")
                .set_ColWidth(1, 1100)
                .set_ColAlignment(1, 1)
                .set_ColAlignmentfixed(1, 1)

                .set_TextMatrix(0, 2, "PARTY NAME")
                .set_ColWidth(2, 2500)
                .set_ColAlignment(2, 1)
                .set_ColAlignmentfixed(2, 1)


                .set_TextMatrix(0, 3, "BANK NAME")
                .set_ColWidth(3, 1300)
                .set_ColAlignment(3, 1)
                .set_ColAlignmentfixed(3, 1)

                .set_TextMatrix(0, 4, "PARTY BANK")
                .set_ColWidth(4, 1200)
                .set_ColAlignment(4, 1)
                .set_ColAlignmentfixed(4, 1)

                .set_TextMatrix(0, 5, "BANK ADD1")
                .set_ColWidth(5, 1200)
                .set_ColAlignment(5, 1)
                .set_ColAlignmentfixed(5, 1)

                .set_TextMatrix(0, 6, "BANK ADD2")
                .set_ColWidth(6, 1200)
                .set_ColAlignment(6, 1)
                .set_ColAlignmentfixed(6, 1)

                .set_TextMatrix(0, 7, "BANK CITY")
                .set_ColWidth(7, 1200)
                .set_ColAlignment(7, 1)
                .set_ColAlignmentfixed(7, 1)


                .set_TextMatrix(0, 8, "INV NO")
                .set_ColWidth(8, 1000)
                .set_ColAlignment(8, 1)
                .set_ColAlignmentfixed(8, 1)


                .set_TextMatrix(0, 9, "INV DATE")
                .set_ColWidth(9, 1100)
                .set_ColAlignment(9, 1)
                .set_ColAlignmentfixed(9, 1)


                .set_TextMatrix(0, 10, "GROSS")
                .set_ColWidth(10, 1500)
                .set_ColAlignment(10, 7)
                .set_ColAlignmentfixed(10, 7)

                .set_TextMatrix(0, 11, "CASES")
                .set_ColWidth(11, 1000)
                .set_ColAlignment(11, 7)
                .set_ColAlignmentfixed(11, 7)

                .set_TextMatrix(0, 12, "ITEMS")
                .set_ColWidth(12, 1000)
                .set_ColAlignment(12, 7)
                .set_ColAlignmentfixed(12, 7)

                .set_TextMatrix(0, 13, "LR NO")
                .set_ColWidth(13, 1000)
                .set_ColAlignment(13, 1)
                .set_ColAlignmentfixed(13, 1)

                .set_TextMatrix(0, 14, "LR DATE")
                .set_ColWidth(14, 1100)
                .set_ColAlignment(14, 1)
                .set_ColAlignmentfixed(14, 1)

                .set_TextMatrix(0, 15, "REMARKS")
                .set_ColWidth(15, 3000)
                .set_ColAlignment(15, 1)
                .set_ColAlignmentfixed(15, 1)

                .set_TextMatrix(0, 0, "SNO")
                .set_ColWidth(0, 800)
                .set_ColAlignment(0, 1)
                .set_ColAlignmentfixed(0, 1)

                ' Subtotals for a single serial number, reset to zero before each serial's query.
                Dim gro As Double
                Dim cas As Double
                Dim ite As Double


                ' Each comma-separated entry is one party code. For example, "12,45" gives two
                ' passes, first for code 12 and then for 45, and Val turns an entry that is not a
                ' number into 0.
                parg = Split(P_TCOM, ",")
                If openpbal = 0 Then
                    holdsubh = "bankcode"
                Else
                    holdsubh = "pcode"
                End If
                Dim ProcessId As Integer
                Dim I2 As Integer

                ' Grand totals across every party and serial: CTot sums gross, dbal sums cases and
                ' cbal sums items. None of them is reset inside the loops.
                CTot = 0
                dbal = 0
                cbal = 0

                Dim lastparty As String
                Dim last As String


                For i = LBound(parg) To UBound(parg)
                    gstr = ""
                    ' Lists each serial number that has detail lines for this party, so the report
                    ' is built one serial at a time.
                    gstr = "Select distinct sno from bankcopydetail where pcode=" & Val(parg(i)) & " order by sno"
                    If rsbanksno.State = ADODB.ObjectStateEnum.adStateOpen Then rsbanksno.Close()
                    rsbanksno = Nothing
                    rsbanksno = New ADODB.Recordset
                    ' A static cursor makes RecordCount report the real row count. A forward-only
                    ' cursor would report -1, so the RecordCount > 0 checks would fail and no rows
                    ' would be written.
                    rsbanksno.Open(gstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsbanksno.State <> 1 Then GoTo BankReportErr
                    If rsbanksno.RecordCount > 0 Then

                        While Not rsbanksno.EOF
                            ' Takes the bank name from party through bankcode and the party name
                            ' from party through the detail's pcode. Only rows for the current
                            ' serial, date range and party are kept. Dates go month first between
                            ' # signs, the Jet/Access SQL date literal form, and Between includes
                            ' both ends.
                            gstr = "SELECT bankcopy.sno, bankcopy.sdate," _
                                & "bankcopy.remarks, party.pname as bankname, bankcopy.partybank,bankcopy.add1,bankcopy.add2,bankcopy.bankcity,  bankcopydetail.invno," _
                                & " bankcopydetail.invdate, bankcopydetail.gross, " _
                                & " bankcopydetail.items, bankcopydetail.cases, bankcopydetail.lrno, " _
                                & " bankcopydetail.lrdate, onlyparty.pname as partyname" _
                                & " FROM ((bankcopy LEFT JOIN bankcopydetail ON bankcopy.sno = bankcopydetail.sno) " _
                                & " LEFT JOIN party ON bankcopy.bankcode = party.pcode) LEFT JOIN party AS " _
                                & " onlyparty ON bankcopydetail.pcode = onlyparty.pcode" _
                                & " WHERE (((bankcopy.sno)=" & rsbanksno.Fields("sno").Value & ") AND " _
                                & " ((bankcopy.sdate) Between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "#))" _
                                & " and bankcopydetail.pcode=" & Val(parg(i)) & " ORDER BY bankcopy.sno"

                            ' A new recordset is opened for each serial, so no rows from the
                            ' previous serial's query carry over.
                            rst9 = Nothing
                            rst9 = New ADODB.Recordset
                            rst9.Open(gstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
                            If rst9.State <> 1 Then GoTo BankReportErr

                            gro = 0
                            cas = 0
                            ite = 0
                            If rst9.RecordCount > 0 Then


                                While Not rst9.EOF

                                    ' AbsolutePosition is 1 on the first row of each serial's
                                    ' recordset, and that row starts the progress display. On any
                                    ' later row, a true result from pmsProcessStatus closes both
                                    ' recordsets and the connection and returns early. That early
                                    ' return skips the grand total, showing the form and the log
                                    ' entry.
                                    l = rst9.AbsolutePosition
                                    cpmsg = "Party Wise Report Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                                    If Val(l) = 1 Then
                                        ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", cpmsg)
                                    Else
                                        If pmsProcessStatus(ProcessId, "") Then
                                            rst9.Close()
                                            rsbanksno.Close()
                                            cn.Close()
                                            pmsCloseProcess(ProcessId)
                                            Exit Sub
                                        End If
                                    End If

                                    cpmsg = "Gathering Information....."

                                    ' Every detail line gets its own grid row.
                                    .Rows = .Rows + 1
                                    ' All three branches fill the same cells. The header columns
                                    ' (serial, date, party, bank details, remarks) are therefore
                                    ' written when the serial or the party name differs from the
                                    ' previous row, and left blank when both match. For example,
                                    ' two lines of serial 7 for one party show the header only on
                                    ' the first line.
                                    If rst9.Fields("sno").Value <> last And rst9.Fields("partyname").Value <> lastparty Then
                                        .set_TextMatrix(.Rows - 1, 0, rst9.Fields("sno").Value)
                                        .set_TextMatrix(.Rows - 1, 1, Format(rst9.Fields("sdate").Value, "dd/MM/yy"))
                                        .set_TextMatrix(.Rows - 1, 2, rst9.Fields("partyname").Value)
                                        .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rst9.Fields("bankname").Value) = True, "", rst9.Fields("bankname").Value))
                                        .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rst9.Fields("partybank").Value) = True, "", rst9.Fields("partybank").Value))
                                        .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rst9.Fields("add1").Value) = True, "", rst9.Fields("add1").Value))
                                        .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(rst9.Fields("add2").Value) = True, "", rst9.Fields("add2").Value))
                                        .set_TextMatrix(.Rows - 1, 7, IIf(IsDBNull(rst9.Fields("bankcity").Value) = True, "", rst9.Fields("bankcity").Value))
                                        .set_TextMatrix(.Rows - 1, 15, rst9.Fields("remarks").Value)


                                    ElseIf rst9.Fields("sno").Value <> last And rst9.Fields("partyname").Value = lastparty Then
                                        .set_TextMatrix(.Rows - 1, 0, rst9.Fields("sno").Value)
                                        .set_TextMatrix(.Rows - 1, 1, Format(rst9.Fields("sdate").Value, "dd/MM/yy"))
                                        .set_TextMatrix(.Rows - 1, 2, rst9.Fields("partyname").Value)
                                        .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rst9.Fields("bankname").Value) = True, "", rst9.Fields("bankname").Value))
                                        .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rst9.Fields("partybank").Value) = True, "", rst9.Fields("partybank").Value))
                                        .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rst9.Fields("add1").Value) = True, "", rst9.Fields("add1").Value))
                                        .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(rst9.Fields("add2").Value) = True, "", rst9.Fields("add2").Value))
                                        .set_TextMatrix(.Rows - 1, 7, IIf(IsDBNull(rst9.Fields("bankcity").Value) = True, "", rst9.Fields("bankcity").Value))
                                        .set_TextMatrix(.Rows - 1, 15, rst9.Fields("remarks").Value)

                                    ElseIf rst9.Fields("sno").Value = last And rst9.Fields("partyname").Value <> lastparty Then
                                        .set_TextMatrix(.Rows - 1, 0, rst9.Fields("sno").Value)
                                        .set_TextMatrix(.Rows - 1, 1, Format(rst9.Fields("sdate").Value, "dd/MM/yy"))
                                        .set_TextMatrix(.Rows - 1, 2, rst9.Fields("partyname").Value)
                                        .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rst9.Fields("bankname").Value) = True, "", rst9.Fields("bankname").Value))
                                        .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rst9.Fields("partybank").Value) = True, "", rst9.Fields("partybank").Value))
                                        .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rst9.Fields("add1").Value) = True, "", rst9.Fields("add1").Value))
                                        .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(rst9.Fields("add2").Value) = True, "", rst9.Fields("add2").Value))
                                        .set_TextMatrix(.Rows - 1, 7, IIf(IsDBNull(rst9.Fields("bankcity").Value) = True, "", rst9.Fields("bankcity").Value))
                                        .set_TextMatrix(.Rows - 1, 15, rst9.Fields("remarks").Value)

                                    End If


                                    ' last and lastparty carry the previous row's serial and party
                                    ' name across serials and parties, because they are declared
                                    ' outside the loops.
                                    last = rst9.Fields("sno").Value
                                    lastparty = rst9.Fields("partyname").Value


                                    ' Columns 8 to 14 are filled on every row, and a null invoice
                                    ' or LR date shows as blank.
                                    .set_TextMatrix(.Rows - 1, 8, rst9.Fields("invno").Value)
                                    If IsDBNull(rst9.Fields("invdate").Value) = True Then
                                        .set_TextMatrix(.Rows - 1, 9, "")
                                    Else
                                        .set_TextMatrix(.Rows - 1, 9, Format(rst9.Fields("invdate").Value, "dd/MM/yy"))
                                    End If
                                    ' Gross is shown with two decimals, so 1500 becomes 1500.00.
                                    .set_TextMatrix(.Rows - 1, 10, Format(rst9.Fields("gross").Value, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, rst9.Fields("cases").Value)
                                    .set_TextMatrix(.Rows - 1, 12, rst9.Fields("items").Value)
                                    .set_TextMatrix(.Rows - 1, 13, rst9.Fields("lrno").Value)
                                    If IsDBNull(rst9.Fields("lrdate").Value) = True Then
                                        .set_TextMatrix(.Rows - 1, 14, "")
                                    Else
                                        .set_TextMatrix(.Rows - 1, 14, Format(rst9.Fields("lrdate").Value, "dd/MM/yy"))
                                    End If
                                    ' Each line adds to both the serial's subtotal and the grand
                                    ' totals.
                                    gro = gro + rst9.Fields("gross").Value
                                    cas = cas + rst9.Fields("cases").Value
                                    ite = ite + rst9.Fields("items").Value
                                    CTot = CTot + rst9.Fields("gross").Value
                                    dbal = dbal + rst9.Fields("cases").Value
                                    cbal = cbal + rst9.Fields("items").Value
                                    rst9.MoveNext()

                                End While
                                ' A serial with only one line gets no Total row, since that line
                                ' already shows its amounts; with two lines of gross 100 and 250,
                                ' the Total row shows 350.00. CellFontBold affects only the cell
                                ' chosen by Row and Col, so each bold cell is selected first.
                                If rst9.RecordCount > 1 Then
                                    .Rows = .Rows + 1
                                    myform.MSHFlexGrid1.Row = .Rows - 1
                                    myform.MSHFlexGrid1.Col = 2
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .set_TextMatrix(.Rows - 1, 2, "Total : ")
                                    myform.MSHFlexGrid1.Row = .Rows - 1
                                    myform.MSHFlexGrid1.Col = 10
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .set_TextMatrix(.Rows - 1, 10, Format(gro, "#0.00"))
                                    myform.MSHFlexGrid1.Row = .Rows - 1
                                    myform.MSHFlexGrid1.Col = 11
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .set_TextMatrix(.Rows - 1, 11, cas)
                                    myform.MSHFlexGrid1.Row = .Rows - 1
                                    myform.MSHFlexGrid1.Col = 12
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .set_TextMatrix(.Rows - 1, 12, ite)
                                End If
                            End If
                            ' Closing here lets the next serial open a fresh query on the same
                            ' connection.
                            rst9.Close()
                            rsbanksno.MoveNext()
                        End While
                        ' Ends the progress display once every serial of this party has been
                        ' written.
                        pmsCloseProcess(ProcessId)
                    End If

                    rsbanksno.Close()
                Next i

                ' Adds a blank separator row plus the grand total row, and the totals are written
                ' into the last row.
                .Rows = .Rows + 2  'space for totals

                myform.MSHFlexGrid1.Row = .Rows - 1
                myform.MSHFlexGrid1.Col = 2
                ' Like CellFontBold, CellBackcolor changes only the currently selected cell, so
                ' Row and Col are set before each yellow cell.
                myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 1, 2, "G Total : ")

                myform.MSHFlexGrid1.Row = .Rows - 1
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 1, 10, Format(CTot, "#0.00"))

                myform.MSHFlexGrid1.Row = .Rows - 1
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 1, 11, CStr(dbal))


                myform.MSHFlexGrid1.Row = .Rows - 1
                myform.MSHFlexGrid1.Col = 12
                myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 1, 12, CStr(cbal))


                ' Leaves one empty row after the grand total.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                I2 = I2 + 1
            End With

            ' Builds a new bold Font that keeps the label's font name and size.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Party Wise Report from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "Bank Copy Report [Party Wise]"
            .MSHFlexGrid1.set_ColAlignmentFixed(2)
            If .MSHFlexGrid1.Rows = 1 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            End If

            ' With letterformat 0 the form is shown. Any other value hides it and leaves the
            ' filled grid for the caller.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If

            ' Fixing one row keeps the headings in row 0 visible while the grid scrolls.
            .MSHFlexGrid1.FixedRows = 1
            ' Logs the report under the form title, with at most the first 200 characters of the
            ' label text.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        ' This is the normal exit, and Exit Sub keeps control out of the error handler below.
        cn.Close()
        rst9 = Nothing
        GC.Collect()
        Exit Sub
BankReportErr:
        ' The exception is captured before On Error GoTo 0 clears Err, so the error that caused
        ' the jump is the one rethrown once the connection is closed.
        Dim ex As Exception = Err.GetException()
        On Error GoTo 0
        If cn.State = 1 Then cn.Close()
        Throw ex
    End Sub
End Class
