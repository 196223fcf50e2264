' Builds a ledger of one party's entries between cdt1 and cdt2, inclusive, in the grid of the form
' passed in, starting from an opening balance that MR_ReturnDiscountBalance works out up to the
' day before cdt1. It first loads static recordsets for purchases, transfers in, sales, wholesale,
' transfers out, credit and debit notes, and the money, voucher, journal, footer and mjournal
' detail lines that fall in the range. It then walks the range one day at a time, and for each day
' scans the sources in a fixed order, adding one grid row per matching record. Each row carries
' the debit or credit amount and the running balance, so rows within a day follow source order
' before query order. The shared running balance rbal and the totals ramt (debit column) and Pamt
' (credit column) feed a final totals row. The report is then logged with WriteUserlog.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late-bound and must expose Show, Text, Label3 and MSHFlexGrid1. PC is the party
    ''' code and is not reassigned here. xMytablep3 is only passed on to the balance call.
    ''' xMytable11000 supplies the "yearfrom" field.
    ''' </summary>
    Public Sub V4Ledger(ByVal myform As Object, ByVal Constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByRef PC As Integer, ByVal xMytablep3 As ADODB.Recordset, ByVal xMytable11000 As ADODB.Recordset)
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row or a Null field of the party is skipped, and so is a failing step while the grid is
        ' filled (a missing party or field leaves a cell blank).
        On Error GoTo 0
        ' The single connection serves every query and lookup below. It is closed on the
        ' party-not-found exit and after logging at the end.
        Dim xconn As New ADODB.Connection
        xconn.Open(Constring)
        Dim m4c, m2c As New ADODB.Recordset
        Dim m2 As String, m4 As String, ap2 As String
        Dim j As Integer, i As Integer, xj As Integer, k As Integer, l As String, m As String
        Dim p1c, p2c, PuRc, ePuRc, pmrc As New ADODB.Recordset
        Dim x1c As New ADODB.Recordset
        Dim p, pname As String
        Dim ptype As Integer
        Dim m1 As New ADODB.Recordset
        ' Each recordset follows the same reset pattern: close it if State is 1 (open), drop it,
        ' then open a fresh static one. A static cursor gives a real RecordCount and supports
        ' MoveFirst and Clone, which the day loop depends on.
        If p1c.State = 1 Then p1c.Close()
        p1c = Nothing
        p1c = New ADODB.Recordset
        p = "select * from party"
        p1c.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If p2c.State = 1 Then p2c.Close()
        p2c = Nothing
        p2c = New ADODB.Recordset
        ' The bracketed [money] table and the voucher and journal tables opened next are cloned
        ' into m6 by the per-day detail loop.
        p = "select * from [money]"
        p2c.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If PuRc.State = 1 Then PuRc.Close()
        PuRc = Nothing
        PuRc = New ADODB.Recordset
        p = "select * from voucher"
        PuRc.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If ePuRc.State = 1 Then ePuRc.Close()
        ePuRc = Nothing
        ePuRc = New ADODB.Recordset
        p = "select * from journal"
        ePuRc.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If pmrc.State = 1 Then pmrc.Close()
        pmrc = Nothing
        pmrc = New ADODB.Recordset
        ' The parameter table's current row supplies the report words that prefix transfer-in and
        ' transfer-out numbers in the "No." column.
        p = "select * from parameter"
        pmrc.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim d As Date
        Dim pamt, ramt As Double
        Dim rbal, xdr As Double, mdt As Date
        Dim m6 As New ADODB.Recordset, ptabl(7) As String
        If p1c.State = 1 Then p1c.Close()
        p1c = Nothing
        p1c = New ADODB.Recordset
        ' This reopens p1c filtered to the requested party; PC is concatenated as a bare number.
        p = "select * from party where pcode=" & PC
        p1c.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' A party row must exist. If it does not, the user is told, the connection is closed and
        ' nothing is drawn on the form.
        If p1c.RecordCount > 0 Then
            On Error Resume Next
            pname = p1c.Fields("pname").Value
            ptype = p1c.Fields("accounttype").Value
            On Error GoTo 0
        Else
            MsgBox("party Not Found")
            xconn.Close()
            Exit Sub
        End If
        On Error Resume Next
        ' mdt is the start of the accounting year used for the opening balance. If the field
        ' cannot be read, mdt keeps the Date default of 1 January of year 1.
        mdt = xMytable11000.Fields("yearfrom").Value
        On Error GoTo 0
        ' The opening balance covers mdt up to the day before cdt1. For example, cdt1 of
        ' 01/04/2024 gives a balance through 31/03/2024. A positive result is shown as Dr and a
        ' negative one as Cr.
        rbal = MR_ReturnDiscountBalance(Constring, PC, mdt, cdt1.AddDays(-1), xMytablep3, xMytable11000)
        myform.Show()
        ' The grid is cleared of any earlier layout and rows before the new report is built.
        myform.MSHFlexGrid1.ClearStructure()
        myform.MSHFlexGrid1.Rows = 0
        Dim xrc As New ADODB.Recordset
        Dim xcnt As Integer
        xcnt = 0
        If xrc.State = 1 Then xrc.Close()
        xrc = Nothing
        xrc = New ADODB.Recordset
        ' With InvariantCulture the text is always two-digit day, slash, two-digit month, slash,
        ' four-digit year. The Mid positions 1, 4 and 7 used by every query then point at day,
        ' month and year.
        Dim sdt1 As String = cdt1.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        Dim sdt2 As String = cdt2.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        ' Each date literal is cut with Mid from sdt1 or sdt2, the date's dd/MM/yyyy text whatever
        ' the system short date, and the pieces are rearranged to month-day-year. For example,
        ' 05/03/2024 becomes #03-05-2024#. The same pattern is used in every query below.
        xrc.Open("select sale.* from  sale where invdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# order by [invdate],autoinc", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Each source recordset is walked to EOF to count its rows, then rewound by MoveFirst so
        ' its cursor sits on the first row again.
        If xrc.RecordCount > 0 Then
            xrc.MoveFirst()
            Do While xrc.EOF = False
                xcnt = xcnt + 1
                xrc.MoveNext()
            Loop
        End If
        If xrc.RecordCount > 0 Then
            xrc.MoveFirst()
        End If

        Dim x2rc As New ADODB.Recordset
        Dim x2cnt As Integer
        If x2rc.State = 1 Then x2rc.Close()
        x2rc = Nothing
        x2rc = New ADODB.Recordset
        ' Ordering by val(sno) sorts purchase numbers by value, so "9" comes before "10", within
        ' each purchase date.
        x2rc.Open("select purchase.* from  purchase where sdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# order by [sdate],val(sno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If x2rc.RecordCount > 0 Then
            x2rc.MoveFirst()
            Do While x2rc.EOF = False
                x2cnt = x2cnt + 1
                x2rc.MoveNext()
            Loop
        End If
        If x2rc.RecordCount > 0 Then
            x2rc.MoveFirst()
        End If
        ' xcnt is reset here and then counts wholesale and transfer-out rows together.
        xcnt = 0
        If x1c.State = 1 Then x1c.Close()
        x1c = Nothing
        x1c = New ADODB.Recordset
        x1c.Open("select wholesale.* from  wholesale where invdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# order by [invdate],[invno]", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If x1c.RecordCount > 0 Then
            x1c.MoveFirst()
            Do While x1c.EOF = False
                xcnt = xcnt + 1
                x1c.MoveNext()
            Loop
        End If
        If x1c.RecordCount > 0 Then
            x1c.MoveFirst()
        End If
        Dim x1rc As New ADODB.Recordset
        Dim xk As Integer = 0
        If x1rc.State = 1 Then x1rc.Close()
        x1rc = Nothing
        x1rc = New ADODB.Recordset
        ' Only transfer-out rows flagged postinginaccount = true are loaded. The transfer-in,
        ' credit and debit queries apply the same filter.
        x1rc.Open("select transferout.* from  transferout where invdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true Order by [invdate],autoinc", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If x1rc.RecordCount > 0 Then
            x1rc.MoveFirst()
            Do While x1rc.EOF = False
                xcnt = xcnt + 1
                x1rc.MoveNext()
            Loop
        End If
        If x1rc.RecordCount > 0 Then
            x1rc.MoveFirst()
        End If
        Dim x5rc As New ADODB.Recordset
        Dim x5cnt As Integer = 0
        If x5rc.State = 1 Then x5rc.Close()
        x5rc = Nothing
        x5rc = New ADODB.Recordset
        x5rc.Open("select transferin.* from  transferin where sdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true Order by [sdate],val(sno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If x5rc.RecordCount > 0 Then
            x5rc.MoveFirst()
            Do While x5rc.EOF = False
                x5cnt = x5cnt + 1
                x5rc.MoveNext()
            Loop
        End If
        If x5rc.RecordCount > 0 Then
            x5rc.MoveFirst()
        End If


        Dim xirc As New ADODB.Recordset
        Dim xicnt As Integer = 0
        If xirc.State = 1 Then xirc.Close()
        xirc = Nothing
        xirc = New ADODB.Recordset
        xirc.Open("select credit.* from  credit where creditdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If xirc.RecordCount > 0 Then
            xirc.MoveFirst()
            Do While xirc.EOF = False
                xicnt = xicnt + 1
                xirc.MoveNext()
            Loop
        End If
        If xirc.RecordCount > 0 Then
            xirc.MoveFirst()
        End If

        Dim ddrc As New ADODB.Recordset
        Dim ddcnt As Integer = 0
        If ddrc.State = 1 Then ddrc.Close()
        ddrc = Nothing
        ddrc = New ADODB.Recordset
        ddrc.Open("select debit.* from  debit where creditdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If ddrc.RecordCount > 0 Then
            ddrc.MoveFirst()
            Do While ddrc.EOF = False
                ddcnt = ddcnt + 1
                ddrc.MoveNext()
            Loop
        End If
        If ddrc.RecordCount > 0 Then
            ddrc.MoveFirst()
        End If
        Dim xmrc As New ADODB.Recordset
        Dim xmcnt As Integer = 0
        If xmrc.State = 1 Then xmrc.Close()
        xmrc = Nothing
        xmrc = New ADODB.Recordset
        ' Money detail lines are filtered straight on the party. LTrim removes the leading space
        ' that Str puts before a positive number, so Str(42) gives " 42" and this gives "42".
        xmrc.Open("select moneydetail.* from  moneydetail where mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and pcode = " & LTrim(Str(PC)) & " order by [mdate],val(mno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If xmrc.RecordCount > 0 Then
            xmrc.MoveFirst()
            Do While xmrc.EOF = False
                xmcnt = xmcnt + 1
                xmrc.MoveNext()
            Loop
        End If

        Dim vrc As New ADODB.Recordset
        Dim vcnt As Integer = 0
        If vrc.State = 1 Then vrc.Close()
        vrc = Nothing
        vrc = New ADODB.Recordset
        ' This loads every detail line, for any party, of each voucher that has at least one line
        ' for PC and whose voucher header date is in the range. The counterpart lines come along
        ' too. The day loop later keeps only the lines whose pcode equals PC.
        vrc.Open("select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If vrc.RecordCount > 0 Then
            vrc.MoveFirst()
            Do While vrc.EOF = False
                vcnt = vcnt + 1
                vrc.MoveNext()
            Loop
        End If
        Dim vev1rc As New ADODB.Recordset
        Dim vev1cnt As Integer = 0
        If vev1rc.State = 1 Then vev1rc.Close()
        vev1rc = Nothing
        vev1rc = New ADODB.Recordset
        ' Journal detail is loaded the same way as voucher detail, through the journal header's
        ' date. Its rows are added to the same count, vcnt.
        vev1rc.Open("select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If vev1rc.RecordCount > 0 Then
            vev1rc.MoveFirst()
            Do While vev1rc.EOF = False
                vcnt = vcnt + 1
                vev1rc.MoveNext()
            Loop
        End If
        Dim vevtab1 As New ADODB.Recordset
        If vevtab1.State = 1 Then vevtab1.Close()
        vevtab1 = Nothing
        vevtab1 = New ADODB.Recordset
        ' Footer detail has no header table. It selects all lines of any mno that has a line for
        ' PC dated within the range, and dates are taken from footerdetail itself.
        vevtab1.Open("select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Str(PC)) & " and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        If vevtab1.RecordCount > 0 Then
            vevtab1.MoveFirst()
        End If

        Dim vev2rc As New ADODB.Recordset
        If vev2rc.State = 1 Then vev2rc.Close()
        vev2rc = Nothing
        vev2rc = New ADODB.Recordset
        ' Mjournal detail is loaded the same way as voucher and journal detail, through the
        ' mjournal header's date.
        vev2rc.Open("select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", xconn, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next
        If vev2rc.RecordCount > 0 Then
            vev2rc.MoveFirst()
        End If

        ' The grid has seven columns (0 to 6). Row 0 holds the headings, row 1 the opening
        ' balance, and row 2 is the first entry slot, which is why j starts at 2. Every entry adds
        ' one row before writing row j, so one empty row stays below the last entry.
        k = 7
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(k)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Text = "LEDGER"
        ' The heading uses the system's long date format, while grid dates use dd/MM/yyyy.
        myform.Label3.Text = "LEDGER -  " & LTrim(RTrim(pname)) & " From: " & Format(cdt1, "long date") & Space(5) & " To: " & Format(cdt2, "long date")
        ptabl(1) = "Date"
        ptabl(2) = "Particulars"
        ptabl(3) = "No."
        ptabl(4) = "Debit Amt."
        ptabl(5) = "Credit Amt."
        ptabl(6) = "Balance"
        ptabl(7) = "Narration"

        ' The heading texts are stored in ptabl(1) to ptabl(7) and copied into columns 0 to 6. The
        ' uniform width of 1500 set here is then replaced column by column below.
        For xj = 0 To 6
            myform.MSHFlexGrid1.set_ColWidth(xj, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, xj, ptabl(xj + 1))
        Next
        ' In the flex grid, alignment 1 is left-centre and 7 is right-centre, so the debit, credit
        ' and balance columns (3, 4 and 5) are right-aligned.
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

        d = cdt1
        i = 0
        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal. :")
        ' An opening balance of exactly zero leaves the balance cell of row 1 blank.
        If rbal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(rbal, "########0.00") & " Dr.")
        ElseIf rbal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format((rbal * -1), "########0.00") & " Cr.")
        End If
        j = 2
        ' Days are walked one at a time from cdt1 to cdt2 inclusive. On each day every loaded
        ' source is scanned from its first row, so the work grows with days times rows.
        Do While d <= cdt2
            ' p1c is reused inside the loops as a scratch lookup for the party named on each
            ' purchase, sale or credit row.
            If p1c.RecordCount > 0 Then p1c.MoveFirst()
            If m1.State = 1 Then m1.Close()
            Dim b As Integer
            l = " "
            m = " "
            b = 1
            ' This pass covers the purchase side: b = 1 is purchases and b = 2 is transfers in.
            ' Both are keyed by sdate and sno, and m is the prefix written in the "No." column.
            Do While b <= 2
                If b = 1 Then
                    ' Clone gives m1 its own cursor over the already loaded rows, so the source
                    ' recordset is not re-queried for each day.
                    m1 = x2rc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "purchasedetail"
                    m = "PUR-"
                ElseIf b = 2 Then
                    m1 = x5rc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "transferindetail"
                    ' The transfer-in prefix is the parameter row's tinreportword followed by a
                    ' hyphen.
                    m = pmrc.Fields("tinreportword").Value + "-"
                End If
                If m1.State = 1 Then
                    If m1.RecordCount > 0 Then m1.MoveFirst()

                    Do While m1.EOF = False
                        ' Only rows dated on the current day d are shown. The rest are passed
                        ' over, so each record appears once across the whole walk.
                        If CDate(m1.Fields("sdate").Value) = d Then
                            ' The discount field name in ap2 is set, and the amount is posted,
                            ' only when PC is 9.
                            If PC = 9 Then
                                ap2 = "cashdiscountamount"
                            End If
                            ' The amount is formatted to two decimals and converted back to
                            ' Double, so later comparisons and sums use the rounded value.
                            xdr = Format(m1.Fields(ap2).Value, "########0.00")
                            ' Zero amounts produce no row; the jump goes straight to MoveNext.
                            If xdr = 0 Then GoTo topu
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(j, 0, Format(d, "dd/MM/yyyy"))
                            If p1c.State = 1 Then p1c.Close()
                            p1c = Nothing
                            p1c = New ADODB.Recordset
                            ' The party on the purchase or transfer row, which is not necessarily
                            ' PC, is named in Particulars with the row's gross amount in brackets.
                            p = "select * from party where pcode=" & m1.Fields("pcode").Value
                            p1c.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
                            If p1c.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(j, 1, "By - " & LTrim(p1c.Fields("pname").Value) & "  (" & Format(m1.Fields("gross").Value, "########0.00") & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(j, 2, m & LTrim(m1.Fields("sno").Value))
                            ' On the purchase side a positive discount is a credit: it goes in
                            ' column 4, adds to Pamt and lowers rbal. A negative one is shown as a
                            ' debit with its sign flipped. For example, rbal 200 with xdr 50 gives
                            ' 150.00 Dr.
                            If PC = 9 Then
                                If xdr > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(xdr, "##########0.00"))
                                    Pamt = Pamt + Format(Val(xdr), "#########0.00")
                                    rbal = rbal - Format(Val(xdr), "#########0.00")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(xdr * -1, "#########0.00"))
                                    ramt = ramt + Format(Val(xdr) * -1, "#########0.00")
                                    rbal = rbal + Format(Val(xdr) * -1, "#########0.00")
                                End If
                            End If
                            ' A balance of exactly zero falls to the else branch and is shown as
                            ' "0.00 Cr.".
                            If rbal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(Val(rbal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(Val(rbal * -1), "########0.00") & " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(j, 6, m1.Fields("remarks").Value)
                            j = j + 1
                        End If
topu:
                        m1.MoveNext()
                    Loop
                End If
                b = b + 1
            Loop

            If m1.State = 1 Then m1.Close()

            l = " "
            m = " "
            b = 1
            ' This pass covers the sale side: b = 1 is sales, b = 2 is wholesale and b = 3 is
            ' transfers out. All are keyed by invdate and invno, and rows read "To -".
            Do While b <= 3
                If b = 1 Then
                    m1 = xrc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "saledetail"
                    m = "SALE-"
                ElseIf b = 2 Then
                    m1 = x1c.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "wholesaledetail"
                    m = "WHL-"
                ElseIf b = 3 Then
                    m1 = x1rc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "transferoutdetail"
                    ' The transfer-out prefix is the parameter row's toutreportword followed by a
                    ' hyphen.
                    m = pmrc.Fields("toutreportword").Value + "-"
                End If
                If m1.State = 1 Then
                    If m1.RecordCount > 0 Then m1.MoveFirst()
                    Do While m1.EOF = False
                        If CDate(m1.Fields("invdate").Value) = d Then
                            If PC = 9 Then
                                ap2 = "cashdiscount"
                            End If
                            xdr = Format(m1.Fields(ap2).Value, "########0.00")
                            If xdr = 0 Then GoTo topu1
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(j, 0, Format(d, "dd/MM/yyyy"))
                            If p1c.State = 1 Then p1c.Close()
                            p1c = Nothing
                            p1c = New ADODB.Recordset
                            p = "select * from party where pcode=" & m1.Fields("pcode").Value
                            p1c.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
                            If p1c.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(j, 1, "To - " & LTrim(p1c.Fields("pname").Value) & "  (" & Format(m1.Fields("gross").Value, "########0.00") & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(j, 2, m & LTrim(m1.Fields("invno").Value))
                            ' The signs are the reverse of the purchase side. A positive discount
                            ' is a debit: it goes in column 3, adds to ramt and raises rbal, and
                            ' the opposite column is blanked. For example, rbal 150 with xdr 30
                            ' gives 180.00 Dr.
                            If PC = 9 Then
                                If xdr > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(xdr, "##########0.00"))
                                    ramt = ramt + Format(Val(xdr), "#########0.00")
                                    rbal = rbal + Format(Val(xdr), "#########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(xdr) * -1, "#########0.00"))
                                    Pamt = Pamt + Format(xdr * -1, "#########0.00")
                                    rbal = rbal - Format(Val(xdr) * -1, "##########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 3, "")
                                End If
                            End If
                            If rbal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(Val(rbal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(Val(rbal * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(j, 6, m1.Fields("remarks").Value)
                            j = j + 1
                        End If
topu1:
                        m1.MoveNext()
                    Loop
                End If
                b = b + 1
            Loop
            ' Credit notes are scanned on xirc itself, rewound each day, not on a clone. They post
            ' like purchases: a positive discount is a credit and lowers the balance.
            If xirc.State = 1 Then
                If xirc.RecordCount > 0 Then xirc.MoveFirst()
                Do While xirc.EOF = False
                    If CDate(xirc.Fields("creditdate").Value) = d Then
                        If PC = 9 Then
                            ap2 = "cashdiscountamt"
                        End If
                        xdr = Format(xirc.Fields(ap2).Value, "########0.00")
                        If xdr = 0 Then GoTo topu3
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(j, 0, Format(d, "dd/MM/yyyy"))
                        If p1c.State = 1 Then p1c.Close()
                        p1c = Nothing
                        p1c = New ADODB.Recordset
                        p = "select * from party where pcode=" & xirc.Fields("pcode").Value
                        p1c.Open(p, xconn, ADODB.CursorTypeEnum.adOpenStatic)
                        If p1c.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(j, 1, "By - " & LTrim(p1c.Fields("pname").Value) & "  (" & Format(xirc.Fields("gross").Value, "########0.00") & ")")
                        End If
                        ' Credit note numbers are shown with the fixed prefix "CDT-".
                        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "CDT-" & LTrim(xirc.Fields("creditno").Value))
                        If PC = 9 Then
                            If xdr > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(xdr, "#########0.00"))
                                Pamt = Pamt + Format(xdr, "#########0.00")
                                rbal = rbal - Format(xdr, "##########0.00")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(xdr * -1, "##########0.00"))
                                ramt = ramt + Format(xdr * -1, "##########0.00")
                                rbal = rbal + Format(xdr * -1, "#########0.00")
                            End If
                        End If
                        If rbal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(rbal, "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(rbal * -1, "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(j, 6, xirc.Fields("remarks").Value)
                        j = j + 1
                    End If
topu3:
                    xirc.MoveNext()
                Loop
            End If


            If m1.State = 1 Then m1.Close()

            l = " "
            m = " "
            m4 = " "

            b = 1
            ' This pass covers the detail sources: b = 1 is money, 2 journal, 3 voucher, 4 footer
            ' and 5 mjournal. l is the detail table used for the counterpart lookup. m4 is the
            ' header table read for the narration, and footer rows (b = 4) use their own remarks
            ' instead.
            Do While b <= 5
                If b = 1 Then
                    m1 = xmrc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    m6 = p2c.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "moneydetail"
                    m4 = "[Money]"
                    m = "MRT-"
                ElseIf b = 2 Then
                    m1 = vev1rc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    m6 = ePuRc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "journaldetail"
                    m4 = "Journal"
                    m = "JRL-"
                ElseIf b = 3 Then
                    m1 = vrc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    m6 = PuRc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    l = "voucherdetail"
                    m4 = "Voucher"
                    m = "VHR-"
                ElseIf b = 4 Then
                    m1 = vevtab1.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    If m6.State = 1 Then m6.Close()
                    l = "footerdetail"
                    m4 = ""
                    m = ""
                ElseIf b = 5 Then
                    m1 = vev2rc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    If m6.State = 1 Then m6.Close()

                    l = "mjournaldetail"
                    m4 = "Mjournal"
                    m = ""
                End If
                If m1.State = 1 Then
                    If m1.RecordCount > 0 Then m1.MoveFirst()

                    Do While m1.EOF = False
                        ' Only lines dated on the current day that belong to PC become rows. The
                        ' counterpart lines loaded with them are skipped here.
                        If CDate(m1.Fields("mdate").Value) = d Then
                            If m1.Fields("pcode").Value = PC Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(j, 0, Format(d, "dd/MM/yyyy"))
                                ' Footer lines take their prefix from the line's own type field,
                                ' not from m.
                                If b <> 4 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 2, m & LTrim(m1.Fields("mno").Value))
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 2, m1.Fields("type").Value & "-" & LTrim(m1.Fields("mno").Value))
                                End If
                                ' m2 is the entry number used to find the counterpart party in the
                                ' same detail table. It is quoted as text, with any apostrophe
                                ' doubled.
                                m2 = LTrim(m1.Fields("mno").Value)
                                ' A DR line for PC is shown as "To" the party on the first CR line
                                ' of the same entry, in autoinc order. Its dramount goes to the
                                ' debit column, adds to ramt and raises rbal.
                                If UCase(m1.Fields("acctype").Value) = "DR" Then
                                    If b <> 4 Then
                                        If m2c.State = 1 Then m2c.Close()
                                        m2c = Nothing
                                        m2c = New ADODB.Recordset
                                        m2c.Open("select " & l & ".pcode,party.pname as p2str from  " & l & " inner join party on " & l & ".pcode = party.pcode where mno ='" & Replace(LTrim(m2), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", xconn, ADODB.CursorTypeEnum.adOpenStatic)
                                    Else
                                        If m2c.State = 1 Then m2c.Close()
                                        m2c = Nothing
                                        m2c = New ADODB.Recordset
                                        m2c.Open("select " & l & ".partycode,party.pname as p2str from  " & l & " inner join party on " & l & ".partycode = party.pcode where mno ='" & Replace(LTrim(m2), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", xconn, ADODB.CursorTypeEnum.adOpenStatic)
                                    End If
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 1, "To " & m2c.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, "")
                                    ramt = ramt + Format(m1.Fields("dramount").Value, "#########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(m1.Fields("dramount").Value, "########0.00"))
                                    rbal = rbal + Format(m1.Fields("dramount").Value, "#########0.00")
                                Else
                                    ' A CR line is shown as "By" the party on the first DR line of
                                    ' the entry. Its cramount goes to the credit column, adds to
                                    ' Pamt and lowers rbal. A line that is neither DR nor CR still
                                    ' gets a dated row and a balance, but no amount.
                                    If UCase(m1.Fields("acctype").Value) = "CR" Then
                                        If b <> 4 Then
                                            If m2c.State = 1 Then m2c.Close()
                                            m2c = Nothing
                                            m2c = New ADODB.Recordset
                                            m2c.Open("Select " & l & ".pcode, party.pname as p2str from  " & l & " inner join party on " & l & ".pcode = party.pcode where mno ='" & Replace(LTrim(m2), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", xconn, ADODB.CursorTypeEnum.adOpenStatic)
                                        Else
                                            If m2c.State = 1 Then m2c.Close()
                                            m2c = Nothing
                                            m2c = New ADODB.Recordset
                                            m2c.Open("select " & l & ".partycode,party.pname as p2str from  " & l & " inner join party on " & l & ".partycode = party.pcode where mno ='" & Replace(LTrim(m2), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", xconn, ADODB.CursorTypeEnum.adOpenStatic)
                                        End If
                                        myform.MSHFlexGrid1.set_TextMatrix(j, 1, "By " & m2c.Fields("p2str").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(m1.Fields("cramount").Value, "########0.00"))
                                        Pamt = Pamt + Format(m1.Fields("cramount").Value, "##########0.00")
                                        myform.MSHFlexGrid1.set_TextMatrix(j, 3, "")
                                        rbal = rbal - Format(m1.Fields("cramount").Value, "#########0.00")
                                    End If
                                End If
                                If rbal > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(rbal, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(rbal * -1, "########0.00") & " Cr.")
                                End If
                                ' For money, journal, voucher and mjournal lines, the narration
                                ' comes from the header row with the same mno in the table named
                                ' by m4.
                                If b <> 4 Then
                                    If m4c.State = 1 Then m4c.Close()
                                    m4c = Nothing
                                    m4c = New ADODB.Recordset
                                    m4c.Open("select " & m4 & ".* from  " & m4 & " where mno='" & Replace(LTrim(m1.Fields("mno").Value), "'", "''") & "'", xconn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If m4c.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(j, 6, m4c.Fields("narration").Value)
                                        ' When mop is anything other than "C", the narration also
                                        ' gets the instrument number and date, the payee, the bank
                                        ' and the clearing date, with dates in dd/MM/yy.
                                        If m4c.Fields("mop").Value <> "C" Then
                                            myform.MSHFlexGrid1.set_TextMatrix(j, 6, m4c.Fields("narration").Value & " No. " & LTrim(RTrim(m4c.Fields("mopno").Value)) & " Dt." & Format(m4c.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(m4c.Fields("moppay").Value)) & ", " & LTrim(RTrim(m4c.Fields("mopbank").Value)) & " C. Dt." & Format(m4c.Fields("cleardate").Value, "dd/MM/yy"))
                                        End If
                                    End If
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(j, 6, m1.Fields("remarks").Value)
                                End If
                                j = j + 1
                            End If
                        End If
                        m1.MoveNext()
                    Loop
                End If
                b = b + 1
            Loop
            ' Moving to the next day restarts every source scan from its first row.
            d = d.AddDays(1)
        Loop
        j = j + 2
        ' The totals row is appended after the trailing empty row. For example, two entries leave
        ' Rows at 5; this makes 6, so j is 5 and row 4 stays blank.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        j = myform.MSHFlexGrid1.Rows - 1
        ' Setting Row and Col selects the cell that CellBackColor paints. Here the blank row above
        ' the totals gets a blue first cell.
        myform.MSHFlexGrid1.Row = j - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.set_TextMatrix(j, 1, "Total : ")
        myform.MSHFlexGrid1.Row = j
        ' The "Total :" label, the credit total (Pamt), the debit total (ramt) and the closing
        ' balance cells are painted yellow.
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(Pamt, "########0.00"))
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, 3, Format(ramt, "########0.00"))
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The closing balance is the final rbal after every row for the range, shown with the same
        ' Dr and Cr rule as each row.
        If rbal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(rbal, "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(rbal * -1, "########0.00") & " Cr.")
        End If
        ' The report is logged under the current LoginOperator with the form title and at most the
        ' first 200 characters of the heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), Constring, LoginOperator)
        xconn.Close()
    End Sub
End Class
