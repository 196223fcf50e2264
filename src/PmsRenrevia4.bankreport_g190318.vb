' Fills the grid of a passed-in form with a party-wise bank copy report read through ADO. For each
' party code in a comma-separated list, it finds the bank copy serial numbers that have detail
' lines for that party, then loads each serial's header and detail lines within the date range.
' Each detail line becomes a grid row, with a per-serial subtotal row and a final grand total row.
' The form and its grid are late bound, so their members are resolved only at run time. The
' connection is opened and closed inside the one call.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' The last serial number and party name written are kept across every party and serial, so
    ''' header columns are filled only when at least one of them changes from the row before.
    ''' </summary>
    Sub bankreport_g190318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim i As Object
        ' Any failing statement is skipped and execution carries on, so a bad field read leaves
        ' gaps in the grid rather than stopping the report. A failed connection or query stops
        ' the report, closes the connection and passes the error to the caller.
        On Error Resume Next
        Dim cnt As New ADODB.Connection()
        Dim mysql As String
        Dim M As Double
        Dim gtot, gcases, gitems As Double
        Dim deststr As String
        Dim tcom As String
        Dim TC() As String
        Dim RptHead As String
        Dim CDT1log, CDT2log, cln As String
        Dim LoginPartyCode As String
        Dim dataExists As Boolean
        Dim HasComp As Boolean
        Dim SNOlink, PartyNM As String
        Dim ExpectedDt As Boolean
        Dim FileNo As Integer
        Dim sno, partyname As String
        Dim uptocode As Integer
        Dim c As Integer
        Dim gtot1, gitem1, gcases1 As Double
        Dim TotalSumFld As String
        ADOStrcnn = constring
        ' The connection stays open for all queries below and is closed on both the normal exit
        ' and the error path.
        cnt.Open(constring)
        If cnt.State <> 1 Then GoTo BankReportErr
        Dim t As Integer
        cln = ""
        ' Resetting rows and columns to zero drops whatever an earlier report left in the grid
        ' before the new layout is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        With myform
            Dim row, tr, etr As Integer
            Dim rs As New ADODB.Recordset

            With .MSHFlexGrid1
                ' Sixteen columns, indexed 0 to 15, are created. Alignment 1 is left-centre and
                ' alignment 7 is right-centre, so text and date columns sit left and the amount
                ' and count columns sit right.
                .set_Cols(16)
                .Rows = 1
                .set_TextMatrix(0, 0, "SNO")
                .set_ColWidth(0, 500)
                .set_ColAlignment(0, 1)

                .set_TextMatrix(0, 1, "S DATE")
                .set_ColWidth(1, 1300)
                .set_ColAlignment(1, 1)

                .set_TextMatrix(0, 2, "PARTY NAME")
                .set_TextMatrix(0, 3, "BANK NAME")
                .set_TextMatrix(0, 4, "PARTY BANK")
                .set_TextMatrix(0, 5, "BANK ADD1")
                .set_TextMatrix(0, 6, "BANK ADD2")
                .set_TextMatrix(0, 7, "BANK CITY")
                .set_ColWidth(2, 2500)
                ' A width of 1 keeps the bank name in the grid data but leaves it practically
                ' invisible on screen.
                .set_ColWidth(3, 1)
                .set_ColWidth(4, 1200)
                .set_ColWidth(5, 1200)
                .set_ColWidth(6, 1200)
                .set_ColWidth(7, 1200)

                .set_TextMatrix(0, 8, "INV NO")
                .set_ColWidth(8, 1000)
                .set_ColAlignment(8, 1)

                .set_TextMatrix(0, 9, "INV DATE")
                .set_ColWidth(9, 1300)
                .set_ColAlignment(9, 1)

                .set_TextMatrix(0, 10, "GROSS")
                .set_ColWidth(10, 1500)
                .set_ColAlignment(10, 7)

                .set_TextMatrix(0, 11, "CASES")
                .set_ColWidth(11, 800)
                .set_ColAlignment(11, 7)
                .set_TextMatrix(0, 12, "ITEMS")
                .set_ColWidth(12, 800)
                .set_ColAlignment(12, 7)

                .set_TextMatrix(0, 13, "LR NO")
                .set_ColWidth(13, 1000)
                .set_ColAlignment(13, 1)

                .set_TextMatrix(0, 14, "LR DATE")
                .set_ColWidth(14, 1300)
                .set_ColAlignment(14, 1)

                .set_TextMatrix(0, 15, "REMARKS")
                .set_ColWidth(15, 3000)
                .set_ColAlignment(15, 1)

                tcom = P_TCOM
                ' P_TCOM is a comma-separated list of party codes, for example "12,15" gives TC =
                ' {"12","15"}. Each entry passes through Val before use, so a non-numeric entry
                ' becomes 0 and spaces are ignored.
                TC = Split(tcom, ",")

                Dim srlfld As String
                If M = 0 Then
                    srlfld = "bankcode"
                Else
                    srlfld = "pcode"
                End If
                ' The grand totals are set once here and are never reset inside the loops, so they
                ' sum every detail row of every party.
                gtot1 = 0
                gitem1 = 0
                gcases1 = 0
                Dim rs02 As New ADODB.Recordset
                RptHead = "Party Wise Report from " & cdt1 & " to " & cdt2
                For i = LBound(TC) To UBound(TC)
                    mysql = ""
                    ' Only serials that have at least one detail line for this party are listed,
                    ' in ascending order. The date filter is applied later, per serial.
                    mysql = "Select distinct sno from bankcopydetail where pcode=" & Val(TC(i)) & " order by sno"
                    ' A static cursor is used so RecordCount is filled in before reading. Because
                    ' errors are resumed, a failed Open shows up only as a closed State, which the
                    ' next line turns into the error exit.
                    rs02.Open(mysql, cnt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If rs02.State <> 1 Then GoTo BankReportErr
                    If rs02.RecordCount > 0 Then
                        Do While Not rs02.EOF
                            ' The header joins the bank through bankcode and the party name
                            ' through the detail's pcode. The date range uses Jet/Access #
                            ' literals in month-first order, and the escaped slashes stay slashes
                            ' whatever the locale date separator is. The party filter is repeated
                            ' so other parties' lines on the same serial are left out.
                            mysql = "SELECT bankcopy.sno, bankcopy.sdate," &
                            "bankcopy.remarks, party.pname as bankname, bankcopy.partybank,bankcopy.add1,bankcopy.add2,bankcopy.bankcity, " &
                            " bankcopydetail.invno, bankcopydetail.invdate, bankcopydetail.gross, " &
                            " bankcopydetail.items, bankcopydetail.cases, bankcopydetail.lrno, " &
                            " bankcopydetail.lrdate, onlyparty.pname as partyname" &
                            " FROM ((bankcopy LEFT JOIN bankcopydetail ON bankcopy.sno = bankcopydetail.sno) " &
                            " LEFT JOIN party ON bankcopy.bankcode = party.pcode) LEFT JOIN party AS " &
                            " onlyparty ON bankcopydetail.pcode = onlyparty.pcode WHERE (((bankcopy.sno)=" & rs02.Fields("sno").Value & ") AND " &
                            " ((bankcopy.sdate) Between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "#))" & " and bankcopydetail.pcode=" & Val(TC(i)) & " ORDER BY bankcopy.sno"
                            rs.Open(mysql, cnt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If rs.State <> 1 Then GoTo BankReportErr

                            ' The subtotals are reset for each serial, so each subtotal row covers
                            ' one serial's lines for the current party.
                            gtot = 0
                            gcases = 0
                            gitems = 0
                            If rs.RecordCount > 0 Then

                                Do While Not rs.EOF
                                    ' Every detail line gets its own new row. Columns 8 to 14 are
                                    ' always written, and columns 0 to 7 and 15 only when the
                                    ' header changes.
                                    .Rows = .Rows + 1
                                    ' The three branches write the same header columns. The only
                                    ' case that leaves them blank is when both the serial and the
                                    ' party name match the previous row, so repeated lines of one
                                    ' serial show the header once.
                                    If rs.Fields("sno").Value <> sno And rs.Fields("partyname").Value <> partyname Then
                                        .set_TextMatrix(.Rows - 1, 0, rs.Fields("sno").Value)
                                        .set_TextMatrix(.Rows - 1, 1, VB.Format(rs.Fields("sdate").Value, "dd/MM/yy"))
                                        .set_TextMatrix(.Rows - 1, 2, rs.Fields("partyname").Value)
                                        .set_TextMatrix(.Rows - 1, 3, VB.IIf(IsDBNull(rs.Fields("bankname").Value), "", rs.Fields("bankname").Value))
                                        .set_TextMatrix(.Rows - 1, 4, VB.IIf(IsDBNull(rs.Fields("partybank").Value), "", rs.Fields("partybank").Value))
                                        .set_TextMatrix(.Rows - 1, 5, VB.IIf(IsDBNull(rs.Fields("add1").Value), "", rs.Fields("add1").Value))
                                        .set_TextMatrix(.Rows - 1, 6, VB.IIf(IsDBNull(rs.Fields("add2").Value), "", rs.Fields("add2").Value))
                                        .set_TextMatrix(.Rows - 1, 7, VB.IIf(IsDBNull(rs.Fields("bankcity").Value), "", rs.Fields("bankcity").Value))
                                        .set_TextMatrix(.Rows - 1, 15, rs.Fields("remarks").Value)
                                    ElseIf rs.Fields("sno").Value <> sno And rs.Fields("partyname").Value = partyname Then
                                        .set_TextMatrix(.Rows - 1, 0, rs.Fields("sno").Value)
                                        .set_TextMatrix(.Rows - 1, 1, VB.Format(rs.Fields("sdate").Value, "dd/MM/yy"))
                                        .set_TextMatrix(.Rows - 1, 2, rs.Fields("partyname").Value)
                                        .set_TextMatrix(.Rows - 1, 3, VB.IIf(IsDBNull(rs.Fields("bankname").Value), "", rs.Fields("bankname").Value))
                                        .set_TextMatrix(.Rows - 1, 4, VB.IIf(IsDBNull(rs.Fields("partybank").Value), "", rs.Fields("partybank").Value))
                                        .set_TextMatrix(.Rows - 1, 5, VB.IIf(IsDBNull(rs.Fields("add1").Value), "", rs.Fields("add1").Value))
                                        .set_TextMatrix(.Rows - 1, 6, VB.IIf(IsDBNull(rs.Fields("add2").Value), "", rs.Fields("add2").Value))
                                        .set_TextMatrix(.Rows - 1, 7, VB.IIf(IsDBNull(rs.Fields("bankcity").Value), "", rs.Fields("bankcity").Value))
                                        .set_TextMatrix(.Rows - 1, 15, rs.Fields("remarks").Value)
                                    ElseIf rs.Fields("sno").Value = sno And rs.Fields("partyname").Value <> partyname Then
                                        .set_TextMatrix(.Rows - 1, 0, rs.Fields("sno").Value)
                                        .set_TextMatrix(.Rows - 1, 1, VB.Format(rs.Fields("sdate").Value, "dd/MM/yy"))
                                        .set_TextMatrix(.Rows - 1, 2, rs.Fields("partyname").Value)
                                        .set_TextMatrix(.Rows - 1, 3, VB.IIf(IsDBNull(rs.Fields("bankname").Value), "", rs.Fields("bankname").Value))
                                        .set_TextMatrix(.Rows - 1, 4, VB.IIf(IsDBNull(rs.Fields("partybank").Value), "", rs.Fields("partybank").Value))
                                        .set_TextMatrix(.Rows - 1, 5, VB.IIf(IsDBNull(rs.Fields("add1").Value), "", rs.Fields("add1").Value))
                                        .set_TextMatrix(.Rows - 1, 6, VB.IIf(IsDBNull(rs.Fields("add2").Value), "", rs.Fields("add2").Value))
                                        .set_TextMatrix(.Rows - 1, 7, VB.IIf(IsDBNull(rs.Fields("bankcity").Value), "", rs.Fields("bankcity").Value))
                                        .set_TextMatrix(.Rows - 1, 15, rs.Fields("remarks").Value)
                                    End If

                                    ' These values are remembered for the comparison on the next
                                    ' row, including a row that belongs to the next serial or
                                    ' party.
                                    sno = rs.Fields("sno").Value
                                    partyname = rs.Fields("partyname").Value
                                    .set_TextMatrix(.Rows - 1, 8, rs.Fields("invno").Value)
                                    If IsDBNull(rs.Fields("invdate").Value) Then
                                        .set_TextMatrix(.Rows - 1, 9, "")
                                    Else
                                        .set_TextMatrix(.Rows - 1, 9, VB.Format(rs.Fields("invdate").Value, "dd/MM/yy"))
                                    End If
                                    ' A null gross gives an empty cell here. On the next lines,
                                    ' adding a null value raises an error that is resumed past, so
                                    ' that line adds nothing to either total.
                                    .set_TextMatrix(.Rows - 1, 10, VB.Format(rs.Fields("gross").Value, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, rs.Fields("cases").Value)

                                    .set_TextMatrix(.Rows - 1, 12, rs.Fields("items").Value)

                                    .set_TextMatrix(.Rows - 1, 13, rs.Fields("lrno").Value)
                                    If IsDBNull(rs.Fields("lrdate").Value) Then
                                        .set_TextMatrix(.Rows - 1, 14, "")
                                    Else
                                        .set_TextMatrix(.Rows - 1, 14, VB.Format(rs.Fields("lrdate").Value, "dd/MM/yy"))
                                    End If
                                    gtot += rs.Fields("gross").Value
                                    gcases += rs.Fields("cases").Value
                                    gitems += rs.Fields("items").Value
                                    ' gitem1 holds the sum of cases and gcases1 holds the sum of
                                    ' items. The grand total row writes them to the CASES and
                                    ' ITEMS columns to match.
                                    gtot1 += rs.Fields("gross").Value
                                    gitem1 += rs.Fields("cases").Value
                                    gcases1 += rs.Fields("items").Value
                                    rs.MoveNext()
                                Loop
                                ' A subtotal row is added only when a serial has more than one
                                ' line for this party. For example, lines with gross 100, 50.5 and
                                ' 20 give a Total row showing 170.50.
                                If rs.RecordCount > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 2, "Total")
                                    .set_TextMatrix(.Rows - 1, 10, VB.Format(gtot, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, gcases)
                                    .set_TextMatrix(.Rows - 1, 12, gitems)
                                End If
                            End If
                            ' Closing rs after each serial lets the same object be opened again
                            ' for the next serial. Likewise, rs02 is closed after each party code.
                            rs.Close()
                            rs02.MoveNext()
                        Loop
                    End If
                    rs02.Close()
                Next i
                ' Adding two rows leaves a blank spacer row above the Grand Total line. The spacer
                ' and the grand total row are added even when no party returned any data.
                .Rows = .Rows + 2
                .set_TextMatrix(.Rows - 1, 2, "Grand Total")
                .set_TextMatrix(.Rows - 1, 10, VB.Format(gtot1, "#0.00"))
                .set_TextMatrix(.Rows - 1, 11, CStr(gitem1))
                .set_TextMatrix(.Rows - 1, 12, CStr(gcases1))
            End With
            ' The label and form caption show the date range as the default Date-to-String
            ' conversion renders it, not in the dd/MM/yy format used in the grid.
            .Label3.Text = "Party Wise Report from " & cdt1 & " to " & cdt2
            .Text = "Bank Copy Report [Party Wise]"
            .MSHFlexGrid1.set_ColAlignmentFixed(2)
            If .MSHFlexGrid1.Rows = 1 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            End If

            ' A letterformat of 0 shows the report form. Any other value keeps the form hidden
            ' while still leaving the filled grid on it.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            ' The first row is fixed last, once the grid holds the header row plus at least the
            ' grand total rows.
            .MSHFlexGrid1.FixedRows = 1
        End With
        If cnt.State = 1 Then cnt.Close()
        Exit Sub
BankReportErr:
        ' The pending error is captured before On Error GoTo 0 clears Err, then thrown again after
        ' the connection is closed.
        Dim ex As Exception = Err.GetException()
        On Error GoTo 0
        If cnt.State = 1 Then cnt.Close()
        Throw ex
    End Sub

End Class
