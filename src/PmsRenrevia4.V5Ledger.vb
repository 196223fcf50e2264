' Builds a party ledger for a date range in a flex grid on the supplied form, showing an opening
' balance, one row per posted entry and a totals row. It reads the party, parameter and header
' tables, then opens date-filtered recordsets for purchases, transfers in and out, sales,
' wholesale, credit and debit notes, and the money, journal, voucher, footer and mjournal detail
' tables. A day-by-day loop walks cdt1 to cdt2 and, for each day, scans clones of every recordset
' in a fixed order, appending matching rows and carrying a running balance in balfrg. Debit and
' credit totals build up in DrT and CrT and are written to a final highlighted row before the
' report is logged through WriteUserlog.
Imports ADODB
Imports ADODB.CursorTypeEnum
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late-bound, so it must expose Show, Text, Label1 to Label3 and MSHFlexGrid1 or the
    ''' calls fail at run time. PC is only read here even though it is passed ByRef. xMytable11000
    ''' must already sit on a row that has a yearfrom field, and xMytablep3 is only handed on to the
    ''' balance function.
    ''' </summary>
    Public Sub V5Ledger(ByVal myform As Object, ByVal Constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByRef PC As Integer, ByVal xMytablep3 As ADODB.Recordset, ByVal xMytable11000 As ADODB.Recordset)

        'On Error Resume Next
        Dim Mycon As New ADODB.Connection
        ' This one connection serves every recordset and lookup query in the method, including the
        ' per-row queries inside the day loop.
        Mycon.Open(Constring)

        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset


        Dim MNO, MOP As String
        Dim amt As Double
        Dim Fieldname As String
        Dim STR As String
        Dim ctr, X, Y, I As Integer

        Dim t1 As New ADODB.Recordset
        Dim t2 As New ADODB.Recordset
        Dim t3 As New ADODB.Recordset
        Dim t4, t5, t6 As Integer


        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim t7 As Integer


        Dim rs5 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim t10 As Integer


        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset

        Dim pname, pname1, pname2 As String
        Dim acctype As Integer
        Dim rs22, rs23 As New ADODB.Recordset

        If rs22.State = 1 Then rs22.Close()
        rs22 = Nothing
        rs22 = New ADODB.Recordset
        STR = "select * from party"
        ' This full party load is replaced below by a query for the requested party before any of
        ' its data is read.
        rs22.Open(STR, Mycon, adOpenStatic)

        If rs23.State = 1 Then rs23.Close()
        rs23 = Nothing
        rs23 = New ADODB.Recordset
        STR = "select * from [money]"
        ' The whole [money] table is loaded and only cloned in the entry loop; the brackets keep
        ' the table name from being read as a keyword.
        rs23.Open(STR, Mycon, adOpenStatic)

        Dim rs33 As New ADODB.Recordset
        If rs33.State = 1 Then rs33.Close()
        rs33 = Nothing
        rs33 = New ADODB.Recordset
        STR = "select * from voucher"
        rs33.Open(STR, Mycon, adOpenStatic)

        Dim rs24 As New ADODB.Recordset
        If rs24.State = 1 Then rs24.Close()
        rs24 = Nothing
        rs24 = New ADODB.Recordset
        STR = "select * from journal"
        rs24.Open(STR, Mycon, adOpenStatic)

        Dim rs46 As New ADODB.Recordset
        If rs46.State = 1 Then rs46.Close()
        rs46 = Nothing
        rs46 = New ADODB.Recordset
        STR = "select * from parameter"
        ' Only the first row of parameter is read: its tinreportword and toutreportword values
        ' become the number prefixes for transfer-in and transfer-out rows.
        rs46.Open(STR, Mycon, adOpenStatic)


        Dim cdt3 As Date
        Dim CrT, DrT As Double
        CrT = 0
        DrT = 0
        Dim ASDR, ASMR As New ADODB.Recordset
        Dim rs10, rs11 As New ADODB.Recordset
        Dim PRVR() As String
        ' ReDim PRVR(7) gives indexes 0 to 7; the headings use 1 to 7, so column c takes PRVR(c +
        ' 1) and index 0 stays empty.
        ReDim PRVR(7)

        ' The form is shown and the grid emptied first, so a missing party still leaves an open
        ' form with an empty grid.
        myform.Show()
        myform.MSHFlexGrid1.ClearStructure()
        myform.MSHFlexGrid1.Rows = 0

        If rs22.State = 1 Then rs22.Close()
        rs22 = Nothing
        rs22 = New ADODB.Recordset
        ' The party code is joined straight into the SQL; the party must exist or the method shows
        ' a message and stops before any balance or entry work is done.
        STR = "select * from party where pcode=" & PC
        rs22.Open(STR, Mycon, adOpenStatic)
        If rs22.RecordCount > 0 Then
            pname = rs22.Fields("pname").Value
            acctype = rs22.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            Exit Sub
        End If

        ' The financial year start from the settings row marks where the opening balance starts
        ' accumulating.
        cdt3 = xMytable11000.Fields("yearfrom").Value

        Dim balfrg As Double
        ' The opening balance covers the year start up to the day before cdt1, so entries inside
        ' the range are not counted twice; a positive result is treated as debit and a negative
        ' one as credit.
        balfrg = MR_ReturnFreightBalance(Constring, PC, cdt3, cdt1.AddDays(-1), xMytablep3, xMytable11000)


        myform.MSHFlexGrid1.ClearStructure()
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True


        I = 0
        If rs9.State = 1 Then rs9.Close()
        rs9 = Nothing
        rs9 = New ADODB.Recordset
        ' Each date is turned into text and cut by position, assuming a dd/MM/yyyy layout:
        ' characters 4-5 (month), 1-2 (day) and 7-10 (year) are rebuilt as a #MM-dd-yyyy# literal
        ' for the query. The same pattern is used by every date filter below.
        STR = "select sale.* from  sale where invdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# order by [invdate],autoinc"
        rs9.Open(STR, Mycon, adOpenStatic)
        ' Walking to EOF and then calling MoveFirst leaves the cursor at the first row; the day
        ' loop rewinds its clones on its own anyway.
        If rs9.RecordCount > 0 Then
            rs9.MoveFirst()
            While rs9.EOF = False
                I = I + 1
                rs9.MoveNext()
            End While
        Else
        End If
        If rs9.RecordCount > 0 Then
            rs9.MoveFirst()
        End If


        If rs8.State = 1 Then rs8.Close()
        rs8 = Nothing
        rs8 = New ADODB.Recordset
        ' Purchases are filtered on sdate but sorted by invdate; the day loop later matches them
        ' on sdate.
        STR = "select purchase.* from  purchase where sdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# order by [invdate],autoinc"
        rs8.Open(STR, Mycon, adOpenStatic)
        If rs8.RecordCount > 0 Then
            rs8.MoveFirst()
            While rs8.EOF = False
                rs8.MoveNext()
            End While
        Else
        End If
        If rs8.RecordCount > 0 Then
            rs8.MoveFirst()
        End If


        I = 0
        If rs7.State = 1 Then rs7.Close()
        rs7 = Nothing
        rs7 = New ADODB.Recordset
        STR = "select wholesale.* from  wholesale where invdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# order by [invdate],[invno]"
        rs7.Open(STR, Mycon, adOpenStatic)
        If rs7.RecordCount > 0 Then
            rs7.MoveFirst()
            While rs7.EOF = False
                I = I + 1
                rs7.MoveNext()
            End While
        Else
        End If
        If rs7.RecordCount > 0 Then
            rs7.MoveFirst()
        End If

        t10 = 0
        If rs6.State = 1 Then rs6.Close()
        rs6 = Nothing
        rs6 = New ADODB.Recordset
        ' Transfers out, transfers in, credit notes and debit notes are only included when
        ' postinginaccount is true, so unposted documents never reach the ledger.
        STR = "select transferout.* from  transferout where invdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# and postinginaccount = true Order by [invdate],val(invno)"
        rs6.Open(STR, Mycon, adOpenStatic)
        If rs6.RecordCount > 0 Then
            rs6.MoveFirst()
            While rs6.EOF = False
                I = I + 1
                rs6.MoveNext()
            End While
        Else
        End If
        If rs6.RecordCount > 0 Then
            rs6.MoveFirst()
        End If

        If rs5.State = 1 Then rs5.Close()
        rs5 = Nothing
        rs5 = New ADODB.Recordset
        STR = "select transferin.* from  transferin where sdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# and postinginaccount = true Order by [sdate],autoinc"
        rs5.Open(STR, Mycon, adOpenStatic)
        If rs5.RecordCount > 0 Then
            rs5.MoveFirst()
            While rs5.EOF = False
                rs5.MoveNext()
            End While
        Else
        End If
        If rs5.RecordCount > 0 Then
            rs5.MoveFirst()
        End If

        t7 = 0
        If rs4.State = 1 Then rs4.Close()
        rs4 = Nothing
        rs4 = New ADODB.Recordset
        STR = "select credit.* from  credit where creditdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rs4.Open(STR, Mycon, adOpenStatic)
        If rs4.RecordCount > 0 Then
            rs4.MoveFirst()
            While rs4.EOF = False
                t7 = t7 + 1
                rs4.MoveNext()
            End While
        Else
        End If
        If rs4.RecordCount > 0 Then
            rs4.MoveFirst()
        End If


        If rs3.State = 1 Then rs3.Close()
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        ' Debit notes keep their date and number in columns named creditdate and creditno, the
        ' same names the credit table uses.
        STR = "select debit.* from  debit where creditdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rs3.Open(STR, Mycon, adOpenStatic)
        If rs3.RecordCount > 0 Then
            rs3.MoveFirst()
            While rs3.EOF = False
                rs3.MoveNext()
            End While
        Else
        End If
        If rs3.RecordCount > 0 Then
            rs3.MoveFirst()
        End If

        t6 = 0
        If ASDR.State = 1 Then ASDR.Close()
        ASDR = Nothing
        ASDR = New ADODB.Recordset
        ' Money detail rows are filtered by the party code here, so this source holds only the
        ' party's own lines.
        STR = "select moneydetail.* from  moneydetail where mdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "# and pcode = " & LTrim(Conversion.Str(PC)) & " order by [mdate],val(mno)"
        ASDR.Open(STR, Mycon, adOpenStatic)
        If ASDR.RecordCount > 0 Then
            ASDR.MoveFirst()
            While ASDR.EOF = False
                t6 = t6 + 1
                ASDR.MoveNext()
            End While
        Else
        End If

        t5 = 0
        If t3.State = 1 Then t3.Close()
        t3 = Nothing
        t3 = New ADODB.Recordset
        ' Voucher detail returns every line of each voucher that has at least one line for the
        ' party and whose header date is in range. The counterpart lines come along too; the day
        ' loop keeps only the party's lines, and the counterpart name is fetched again by query.
        STR = "select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Conversion.Str(PC)) & ") and  mdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "#) order by [mdate],val(mno)"
        t3.Open(STR, Mycon, adOpenStatic)
        If t3.RecordCount > 0 Then
            t3.MoveFirst()
            While t3.EOF = False
                t5 = t5 + 1
                t3.MoveNext()
            End While
        Else
        End If

        t4 = 0
        If t2.State = 1 Then t2.Close()
        t2 = Nothing
        t2 = New ADODB.Recordset

        ' Journal detail uses the same two-level filter as vouchers: every line of qualifying
        ' journals, with the date tested on the journal header.
        STR = "select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Conversion.Str(PC)) & ") and  mdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "#) order by [mdate],val(mno)"
        t2.Open(STR, Mycon, adOpenStatic)
        If t2.RecordCount > 0 Then
            t2.MoveFirst()
            While t2.EOF = False
                t5 = t5 + 1
                t2.MoveNext()
            End While
        Else
        End If

        If t1.State = 1 Then t1.Close()
        t1 = Nothing
        t1 = New ADODB.Recordset
        ' Footer detail has no header table, so the party and date tests both run against
        ' footerdetail inside the subquery.
        STR = "select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Conversion.Str(PC)) & " and  mdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "#) order by [mdate],val(mno)"
        t1.Open(STR, Mycon, adOpenStatic)
        If t1.RecordCount > 0 Then
            t1.MoveFirst()
        End If

        If ASMR.State = 1 Then ASMR.Close()
        ASMR = Nothing
        ASMR = New ADODB.Recordset
        ' Mjournal detail follows the voucher and journal pattern, with the date taken from the
        ' mjournal header.
        STR = "select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Conversion.Str(PC)) & ") and  mdate between #" & (Mid(cdt1, 4, 2)) & "-" & (Mid(cdt1, 1, 2)) & "-" & (Mid(cdt1, 7, 4)) & "# and #" & (Mid(cdt2, 4, 2)) & "-" & (Mid(cdt2, 1, 2)) & "-" & (Mid(cdt2, 7, 4)) & "#) order by [mdate],val(mno)"
        ASMR.Open(STR, Mycon, adOpenStatic)
        If ASMR.RecordCount > 0 Then
            ASMR.MoveFirst()
        End If


        ' Three rows are set up: row 0 for headings, row 1 for the opening balance and row 2 as
        ' the first entry row. Each entry then adds one more row, which leaves one spare row at
        ' the bottom.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Text = "LEDGER -  " & LTrim(RTrim(pname))
        myform.Label1.Text = "LEDGER"
        myform.Label2.Text = LTrim(RTrim(pname))
        myform.Label3.Text = "LEDGER -  " & LTrim(RTrim(pname)) & " From: " & Format(cdt1, "long date") & Space(5) & " To: " & Format(cdt2, "long date")
        PRVR(1) = "Date"
        PRVR(2) = "Particulars"
        PRVR(3) = "No."
        PRVR(4) = "Debit Amt."
        PRVR(5) = "Credit Amt."
        PRVR(6) = "Balance"
        PRVR(7) = "Narration"
        ' The widths set in this loop are overwritten just below; the loop mainly writes the seven
        ' headings into row 0.
        For ctr = 0 To 6
            myform.MSHFlexGrid1.set_ColWidth(ctr, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, ctr, PRVR(ctr + 1))
        Next
        ' Date, particulars, number and narration columns use alignment 1 (left-centred), and the
        ' three amount columns use 7 (right-centred).
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 3000)
        ' cdt3 now serves as the day being processed, starting at the range start.
        cdt3 = cdt1

        Dim MR As Integer
        MR = 0

        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal. :")
        ' A zero opening balance leaves the balance cell on row 1 blank, while later rows print a
        ' zero balance as "0.00 Cr.".
        If balfrg > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(balfrg, "########0.00") & " Dr.")
        ElseIf balfrg < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(balfrg * -1, "########0.00") & " Cr.")
        End If

        ' X is the next grid row to fill; it rises by one for each entry written.
        X = 2
        ' Each day, every source recordset is scanned from start to end and only rows dated that
        ' day are kept. Work therefore grows with days times rows, and entries within a day are
        ' grouped by source rather than by time.
        Do While cdt3 <= cdt2
            If rs22.RecordCount > 0 Then rs22.MoveFirst()
            If rs10.State = 1 Then rs10.Close()
            pname1 = " "
            MOP = " "
            Y = 1
            ' Pass 1 covers purchases and pass 2 covers transfers in, both dated by sdate and
            ' numbered by sno.
            Do While Y <= 2
                If Y = 1 Then
                    ' A clone moves its own cursor over the already-open static data, so the
                    ' source is not queried again each day.
                    rs10 = rs8.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "purchasedetail"
                    MOP = "PUR-"
                ElseIf Y = 2 Then
                    rs10 = rs5.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "transferindetail"
                    ' The transfer-in prefix comes from the parameter row, joined with a hyphen.
                    MOP = rs46.Fields("tinreportword").Value + "-"
                End If
                If rs10.State = 1 Then
                    If rs10.RecordCount > 0 Then rs10.MoveFirst()
                    While rs10.EOF = False
                        ' A row matches only when its sdate value equals the current day exactly.
                        If CDate(rs10.Fields("sdate").Value) = cdt3 Then

                            ' The amount column is chosen only when the party code is 10; for any
                            ' other code Fieldname keeps whatever value it already had.
                            If PC = 10 Then Fieldname = "frieght"
                            ' Format to two decimals and assignment back to a Double rounds the
                            ' stored amount to cents before it is compared or posted.
                            amt = Format(rs10.Fields(Fieldname).Value, "########0.00")
                            ' Rows whose selected amount rounds to zero are skipped and add no
                            ' grid row.
                            If amt = 0 Then
                            Else
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                myform.MSHFlexGrid1.set_TextMatrix(X, 0, Format(cdt3, "dd/MM/yyyy"))


                                ' Each written entry runs its own party query to name the other
                                ' party, so this costs one query per row shown.
                                If rs22.State = 1 Then rs22.Close()
                                rs22 = Nothing
                                rs22 = New ADODB.Recordset
                                STR = "select * from party where pcode=" & rs10.Fields("pcode").Value
                                rs22.Open(STR, Mycon, adOpenStatic)
                                If rs22.RecordCount > 0 Then
                                    ' Particulars show the other party's name followed by the
                                    ' document's gross amount in parentheses; if the party is
                                    ' missing the cell stays blank.
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 1, "To - " & LTrim(rs22.Fields("pname").Value) & "  (" & Format(rs10.Fields("gross").Value, "########0.00") & ")")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(X, 2, MOP & LTrim(rs10.Fields("sno").Value))
                                ' For inward documents a positive amount is a debit that raises
                                ' the balance, and a negative one is shown as a positive credit
                                ' that lowers it. For example, an opening 100 Dr plus 25 of
                                ' freight on a purchase gives 125.00 Dr.
                                If PC = 10 Then
                                    If amt > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 3, Format(amt, "#########0.00"))
                                        DrT = DrT + Format(amt, "#########0.00")
                                        balfrg = balfrg + amt
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 4, Format(amt * -1, "########0.00"))
                                        CrT = CrT + Format(amt * -1, "#########0.00")
                                        balfrg = balfrg - Format(amt * -1, "#########0.00")
                                    End If
                                End If
                                ' The running balance prints as a positive number with Dr when
                                ' above zero; zero or less prints its absolute value with Cr.
                                If balfrg > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg * -1, "########0.00") & " Cr.")
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(X, 6, rs10.Fields("remarks").Value)
                                X = X + 1
                            End If
                        End If
                        rs10.MoveNext()
                    End While
                End If
                Y = Y + 1
            Loop
            If rs10.State = 1 Then rs10.Close()
            pname1 = " "
            MOP = " "
            Y = 1
            ' Pass 1 covers sales, pass 2 wholesale and pass 3 transfers out, all dated by invdate
            ' and numbered by invno.
            Do While Y <= 3
                If Y = 1 Then
                    rs10 = rs9.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "saledetail"
                    MOP = "SALE-"
                ElseIf Y = 2 Then
                    rs10 = rs7.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "wholesaledetail"
                    MOP = "WHL-"
                ElseIf Y = 3 Then
                    rs10 = rs6.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "transferoutdetail"
                    MOP = rs46.Fields("toutreportword").Value + "-"
                End If
                If rs10.State = 1 Then
                    If rs10.RecordCount > 0 Then rs10.MoveFirst()
                    While rs10.EOF = False
                        If CDate(rs10.Fields("invdate").Value) = cdt3 Then

                            If PC = 10 Then Fieldname = "frieght"
                            amt = Format(rs10.Fields(Fieldname).Value, "########0.00")
                            If amt = 0 Then
                            Else
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                myform.MSHFlexGrid1.set_TextMatrix(X, 0, Format(cdt3, "dd/MM/yyyy"))


                                If rs22.State = 1 Then rs22.Close()
                                rs22 = Nothing
                                rs22 = New ADODB.Recordset
                                STR = "select * from party where pcode=" & rs10.Fields("pcode").Value
                                rs22.Open(STR, Mycon, adOpenStatic)
                                If rs22.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 1, "To - " & LTrim(rs22.Fields("pname").Value) & "  (" & Format(rs10.Fields("gross").Value, "########0.00") & ")")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(X, 2, MOP & LTrim(rs10.Fields("invno").Value))

                                ' Outward documents reverse the sign rule: a positive amount is a
                                ' credit that lowers the balance. Continuing the example, 125 Dr
                                ' less 40 of sale freight gives 85.00 Dr.
                                If PC = 10 Then
                                    If amt > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 4, Format(amt, "#########0.00"))
                                        CrT = CrT + Format(amt, "#########0.00")
                                        balfrg = balfrg - Format(amt, "#########0.00")
                                        ' The opposite amount cell is cleared explicitly so that
                                        ' only one side of the row holds a value.
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 3, "")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 3, Format(amt * -1, "########0.00"))
                                        DrT = DrT + Format(amt * -1, "#########0.00")
                                        balfrg = balfrg + Format(amt * -1, "#########0.00")
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 4, "")
                                    End If
                                End If
                                If balfrg > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg * -1, "########0.00") & " Cr.")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(X, 6, rs10.Fields("remarks").Value)
                                X = X + 1
                            End If
                        End If
                        rs10.MoveNext()
                    End While

                End If
                Y = Y + 1
            Loop
            ' Credit notes are scanned directly on rs4 rather than on a clone, rewound each day
            ' and matched on creditdate.
            If rs4.State = 1 Then
                If rs4.RecordCount > 0 Then rs4.MoveFirst()
                While rs4.EOF = False
                    If CDate(rs4.Fields("creditdate").Value) = cdt3 Then

                        ' Credit notes take the amount from a column spelled freight, unlike the
                        ' purchase and sale tables above.
                        If PC = 10 Then Fieldname = "freight"
                        amt = Format(rs4.Fields(Fieldname).Value, "########0.00")
                        If amt = 0 Then
                        Else
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.set_TextMatrix(X, 0, Format(cdt3, "dd/MM/yyyy"))


                            If rs22.State = 1 Then rs22.Close()
                            rs22 = Nothing
                            rs22 = New ADODB.Recordset
                            STR = "select * from party where pcode=" & rs4.Fields("pcode").Value
                            rs22.Open(STR, Mycon, adOpenStatic)
                            If rs22.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(X, 1, "By - " & LTrim(rs22.Fields("pname").Value) & "  (" & Format(rs4.Fields("gross").Value, "########0.00") & ")")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(X, 2, "CDT-" & LTrim(rs4.Fields("creditno").Value))
                            ' A positive credit-note amount posts as a debit and raises the
                            ' balance; a negative one posts as a credit.
                            If PC = 10 Then
                                If amt > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 3, Format(amt, "#########0.00"))
                                    DrT = DrT + Format(amt, "#########0.00")
                                    balfrg = balfrg + Format(amt, "#########0.00")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 4, Format(amt * -1, "########0.00"))
                                    CrT = CrT + Format(amt * -1, "#########0.00")
                                    balfrg = balfrg - Format(amt * -1, "#########0.00")
                                End If
                            End If
                            If balfrg > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg * -1, "########0.00") & " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(X, 6, rs4.Fields("remarks").Value)
                            X = X + 1
                        End If
                    End If
                    rs4.MoveNext()
                End While
            Else
            End If
            ' Debit notes are scanned the same way, but their amount comes from the otheradj
            ' column.
            If rs3.State = 1 Then
                If rs3.RecordCount > 0 Then rs3.MoveFirst()
                While rs3.EOF = False
                    If CDate(rs3.Fields("creditdate").Value) = cdt3 Then

                        If PC = 10 Then Fieldname = "otheradj"
                        amt = Format(rs3.Fields(Fieldname).Value, "########0.00")
                        If amt = 0 Then
                        Else
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.set_TextMatrix(X, 0, Format(cdt3, "dd/MM/yyyy"))


                            If rs22.State = 1 Then rs22.Close()
                            rs22 = Nothing
                            rs22 = New ADODB.Recordset
                            STR = "select * from party where pcode=" & rs3.Fields("pcode").Value
                            rs22.Open(STR, Mycon, adOpenStatic)
                            If rs22.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(X, 1, "To - " & LTrim(rs22.Fields("pname").Value) & "  (" & Format(rs3.Fields("gross").Value, "########0.00") & ")")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(X, 2, "DBT-" & LTrim(rs3.Fields("creditno").Value))

                            ' A positive debit-note amount posts as a credit and lowers the
                            ' balance, the reverse of credit notes.
                            If PC = 10 Then
                                If amt > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 4, Format(amt, "#########0.00"))
                                    CrT = CrT + Format(amt, "#########0.00")
                                    balfrg = balfrg - Format(amt, "#########0.00")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 3, Format(amt * -1, "########0.00"))
                                    DrT = DrT + Format(amt * -1, "#########0.00")
                                    balfrg = balfrg + Format(amt * -1, "##########0.00")
                                End If
                            End If
                            If balfrg > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg * -1, "########0.00") & " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(X, 6, rs3.Fields("remarks").Value)
                            X = X + 1
                        End If
                    End If
                    rs3.MoveNext()
                End While
            Else
            End If
            If rs10.State = 1 Then rs10.Close()
            pname1 = " "
            MOP = " "
            pname2 = " "


            Y = 1
            ' Five passes cover the entry books in this order: money receipts, journals, vouchers,
            ' footer entries and mjournals. pname1 names the detail table and pname2 the header
            ' table used for the lookups below.
            Do While Y <= 5
                If Y = 1 Then
                    rs10 = ASDR.Clone(LockTypeEnum.adLockUnspecified)
                    rs11 = rs23.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "moneydetail"
                    pname2 = "[Money]"
                    MOP = "MRT-"

                ElseIf Y = 2 Then
                    rs10 = t2.Clone(LockTypeEnum.adLockUnspecified)
                    rs11 = rs24.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "journaldetail"
                    pname2 = "Journal"
                    MOP = "JRL-"

                ElseIf Y = 3 Then
                    rs10 = t3.Clone(LockTypeEnum.adLockUnspecified)
                    rs11 = rs33.Clone(LockTypeEnum.adLockUnspecified)
                    pname1 = "voucherdetail"
                    pname2 = "Voucher"
                    MOP = "VHR-"
                ElseIf Y = 4 Then
                    ' Footer entries have no header table, so no narration lookup is set up for
                    ' them and their number prefix comes from each row's type field.
                    rs10 = t1.Clone(LockTypeEnum.adLockUnspecified)
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    pname1 = "footerdetail"
                    pname2 = ""
                    MOP = ""
                ElseIf Y = 5 Then
                    rs10 = ASMR.Clone(LockTypeEnum.adLockUnspecified)
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If

                    pname1 = "mjournaldetail"
                    pname2 = "Mjournal"
                    MOP = ""
                End If
                If rs10.State = 1 Then
                    If rs10.RecordCount > 0 Then rs10.MoveFirst()
                    While rs10.EOF = False
                        ' Because the voucher, journal and mjournal sets hold every line of
                        ' qualifying entries, only lines that match both the current day and the
                        ' party code produce a row.
                        If CDate(rs10.Fields("mdate").Value) = cdt3 Then
                            If rs10.Fields("pcode").Value = PC Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(X, 0, Format(cdt3, "dd/MM/yyyy"))
                                ' For the footer pass the number column reads type-mno, and for
                                ' the other passes it is the fixed prefix followed by mno.
                                If Y <> 4 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 2, MOP & LTrim(rs10.Fields("mno").Value))
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 2, rs10.Fields("type").Value & "-" & LTrim(rs10.Fields("mno").Value))
                                End If
                                MNO = LTrim(rs10.Fields("mno").Value)
                                ' acctype is compared case-insensitively. A value other than DR or
                                ' CR writes no amount and leaves the balance unchanged, but the
                                ' row is still added with the current balance.
                                Select Case UCase(rs10.Fields("acctype").Value)
                                    Case Is = "DR"
                                        If Y <> 4 Then
                                            If rs2.State = 1 Then rs2.Close()
                                            rs2 = Nothing
                                            rs2 = New ADODB.Recordset
                                            ' For a debit line, the counterpart shown is the party
                                            ' on the first CR line of the same entry number,
                                            ' ordered by autoinc. Quotes in the number are doubled
                                            ' so the text literal stays intact.
                                            STR = "select " & pname1 & ".pcode,party.pname as p2str from  " & pname1 & " inner join party on " & pname1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(MNO), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                            rs2.Open(STR, Mycon, adOpenStatic)
                                        Else
                                            If rs2.State = 1 Then rs2.Close()
                                            rs2 = Nothing
                                            rs2 = New ADODB.Recordset
                                            ' Footer lines link to parties through partycode, and
                                            ' the lookup keeps the same side (DR with DR) instead
                                            ' of the opposite one.
                                            STR = "select " & pname1 & ".partycode,party.pname as p2str from  " & pname1 & " inner join party on " & pname1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(MNO), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                            rs2.Open(STR, Mycon, adOpenStatic)
                                        End If
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 1, "To " + rs2.Fields("p2str").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 4, "")
                                        ' The debit amount is rounded to two decimals before it is
                                        ' added to the debit total and to the running balance.
                                        DrT = DrT + Format(rs10.Fields("dramount").Value, "##########0.00")
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 3, Format(rs10.Fields("dramount").Value, "########0.00"))
                                        balfrg = balfrg + Format(rs10.Fields("dramount").Value, "##########0.00")
                                    Case Is = "CR"
                                        If Y <> 4 Then
                                            If rs2.State = 1 Then rs2.Close()
                                            rs2 = Nothing
                                            rs2 = New ADODB.Recordset
                                            STR = "Select " & pname1 & ".pcode, party.pname as p2str from  " & pname1 & " inner join party on " & pname1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(MNO), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                            rs2.Open(STR, Mycon, adOpenStatic)
                                        Else
                                            If rs2.State = 1 Then rs2.Close()
                                            rs2 = Nothing
                                            rs2 = New ADODB.Recordset
                                            STR = "select " & pname1 & ".partycode,party.pname as p2str from  " & pname1 & " inner join party on " & pname1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(MNO), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                            rs2.Open(STR, Mycon, adOpenStatic)
                                        End If

                                        ' Credit lines name the first opposite-side party with
                                        ' "By", and the amount lowers the balance and adds to the
                                        ' credit total.
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 1, "By " & rs2.Fields("p2str").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 4, Format(rs10.Fields("cramount").Value, "########0.00"))
                                        CrT = CrT + Format(rs10.Fields("cramount").Value, "#########0.00")
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 3, "")
                                        balfrg = balfrg - Format(rs10.Fields("cramount").Value, "#########0.00")
                                End Select

                                If balfrg > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg * -1, "########0.00") & " Cr.")
                                End If

                                ' For every pass except footer, the narration comes from the
                                ' header row with the same mno in the table named by pname2.
                                If Y <> 4 Then
                                    If rs1.State = 1 Then rs1.Close()
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    STR = "select " & pname2 & ".* from  " & pname2 & " where mno='" & Replace(LTrim(rs10.Fields("mno").Value), "'", "''") & "'"
                                    rs1.Open(STR, Mycon, adOpenStatic)
                                    If rs1.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(X, 6, rs1.Fields("narration").Value)
                                        ' When mop is not "C", the narration is rebuilt with the
                                        ' instrument number, its date, the payee, the bank and the
                                        ' clearing date, with both dates shown as dd/MM/yy.
                                        If rs1.Fields("mop").Value <> "C" Then
                                            myform.MSHFlexGrid1.set_TextMatrix(X, 6, rs1.Fields("narration").Value & " No. " & LTrim(RTrim(rs1.Fields("mopno").Value)) & " Dt." & Format(rs1.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rs1.Fields("moppay").Value)) & ", " & LTrim(RTrim(rs1.Fields("mopbank").Value)) & " C. Dt." & Format(rs1.Fields("cleardate").Value, "dd/MM/yy"))
                                        End If
                                    End If

                                Else
                                    ' Footer rows use their own remarks as the narration.
                                    myform.MSHFlexGrid1.set_TextMatrix(X, 6, rs10.Fields("remarks").Value)
                                End If
                                X = X + 1
                            End If
                        End If
                        rs10.MoveNext()
                    End While
                End If
                Y = Y + 1
            Loop
            ' Moving to the next day; the loop stops once cdt3 passes cdt2, so both range ends are
            ' included.
            cdt3 = cdt3.AddDays(1)
        Loop

        X = X + 2
        ' The totals go on a newly added last row. With n entries the grid grows to n + 4 rows:
        ' entries fill rows 2 to n+1, row n+2 is the spare row and row n+3 holds the totals.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        X = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = X - 1
        myform.MSHFlexGrid1.Col = 0
        ' The first cell of the spare row just above the totals is painted blue as a separator.
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        ' Totals cover only the entries inside the range; the opening balance is not included in
        ' DrT or CrT.
        myform.MSHFlexGrid1.set_TextMatrix(X, 1, "Total : ")
        myform.MSHFlexGrid1.Row = X
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(X, 4, Format(CrT, "########0.00"))
        myform.MSHFlexGrid1.Row = X
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(X, 3, Format(DrT, "########0.00"))

        myform.MSHFlexGrid1.Row = X
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        myform.MSHFlexGrid1.Row = X
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' The closing balance is the opening balance plus every posted movement, shown with the
        ' same Dr/Cr rule, so a zero balance reads "0.00 Cr.".
        If balfrg > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg, "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(X, 5, Format(balfrg * -1, "########0.00") & " Cr.")
        End If
        ' The form caption and at most the first 200 characters of the heading label are passed to
        ' WriteUserlog together with LoginOperator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), Constring, LoginOperator)
    End Sub

End Class
