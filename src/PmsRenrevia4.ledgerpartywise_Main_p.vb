Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Lets the user pick parties and a date range, then appends each party's ledger to myform's
    ''' grid, using the routine chosen by the party's account group. The return value holds the
    ''' updated DispStack under key "1" and DispRecord under key "2".
    ''' </summary>
    Public Function ledgerpartywise_Main_p(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' A connection or company query that cannot open raises to the caller. After them any
        ' statement that raises an error is skipped: a missing company row, a failed conversion
        ' or grid call leaves its target unchanged and the report still runs to the end.
        On Error GoTo 0
        Dim ErrorLog As New clsPmsErrorLog
        Dim errstr, maxcolwidth, align, headers, qstr As String

        Dim typestr As String = ""
        Dim ctypecontr As Integer
        Dim cono, unit_code As String
        Dim mcn As New ADODB.Connection
        ' The connection is opened before Resume Next takes effect, so a bad constring raises to
        ' the caller before the grid is cleared or any dialog appears.
        mcn.Open(constring)

        ' Clears any earlier report before the picker is shown.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)

        Dim rsmain As New ADODB.Recordset
        Dim rscomp As New ADODB.Recordset
        rscomp = Nothing
        rscomp = New ADODB.Recordset
        'CHECK FINANCIAL YEARS
        rscomp.Open("select * from company", mcn, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next
        ' cdt1 and cdt2 are not declared in this function, so they are members of the instance and
        ' are shared with its other code; this function both reads and sets them.
        cdt1 = rscomp("yearfrom").Value
        cdt2 = rscomp("yearto").Value


        Dim cnt1, cnt2 As Integer
        Dim monarr(15) As String
        '-----------------------------
        cdt1 = cddt1
        cdt2 = cddt2
        '-----------------------------
        Dim cdetstring, cdatestr, cvouchno, cacname, actualsno, vouchertype As String
        Dim partyadd, fromdt, todt As String
        Dim cr, cs, ct As Integer
        Dim voucher As Integer

        Dim vouchercode, partycode As Double
        ' When UseReportDateUniv is False and either date is missing, the company's year range is
        ' used, and the date dialog is always shown. When it is True, the dialog appears only when
        ' a date is missing.
        If UseReportDateUniv = False Then
            Dim rs_date As New ADODB.Recordset
            Dim fromdate, todate As Date
            ' rs_date is opened and closed within this branch, so the second branch never looks up
            ' the company year.
            qstr = "SELECT yearfrom, yearto,prefix From company"
            rs_date.Open(qstr, mcn, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date shows only its time part, so comparing with "12:00:00 AM" treats it as
            ' no date, the same as a value that is not a date at all.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' When a date is missing, both ends of the period are replaced together by the
                ' company's yearfrom and yearto, even if only one of them was blank.
                cdt1 = rs_date("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs_date("yearto").Value
                cdt1.AddDays(1)
                fromdate = rs_date("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                ' When both dates are present, the caller's values stand, so on this path an
                ' explicit range always wins over the company year.
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs_date.Close()
            ' A return of 5 from the date dialog ends the function before any party is asked for.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                rscomp.Close()
                mcn.Close()
                ' Exit Function without a Return leaves the result as Nothing, because the
                ' function has no As clause and so returns Object. A caller must check for Nothing
                ' before reading keys "1" and "2", and the same holds for the other early exits.
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' On this path the dialog is skipped when both dates are already set, so the
                ' report goes straight to the party picker.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    rscomp.Close()
                    mcn.Close()
                    Exit Function
                End If
            End If
        End If
        '*******************************************************7

        fromdt = Format(cdt1, "MM/dd/yyyy")
        todt = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim pdt1, pdt2 As Date

        ' Date copies passed to the ledger routines. They are stored as text in DispRecord slots 4
        ' and 5.
        pdt1 = cdt1
        pdt2 = cdt2

        ' The left join keeps parties that have no matching account group. Their group name then
        ' matches none of the tests below, so they fall to the default ledger.
        qstr = "SELECT PARTY.PNAME AS PNAME,party.address1 as address,party.city as city,groupaccount.groupname,PARTY.PCODE AS PCODE ,party.cstno FROM (PARTY left join groupaccount on groupaccount.groupaccno=party.accounttype) ORDER BY party.pname"
        ' The headers, alignments and widths are comma lists, matched by position to the six
        ' selected columns.
        headers = "Party Name, Address, City,Account Type, Pcode,Cstno "
        align = "1,1,1,1,1,1"
        maxcolwidth = "3700,2000,1500,2000,1000,1000"

        Dim msg As String
        msg = "Select Party With Product Detail"
        ' The picker's results are read back afterwards from SK_FrmCusparty: cbCheckReject,
        ' Check1, the option grid MSHFlexGrid3 and the party grid MSHFlexGrid1. In the party grid,
        ' column 1 is read as a tick, and columns 2, 5 and 6 are used as the name, the group name
        ' and the code. This matches the query's PNAME, groupname and PCODE each sitting one
        ' column to the right of its place in the select list.
        Sk_LoadCusparty(qstr, 0, headers, maxcolwidth, align, 1, mcn, 1, "", "WITH PRODUCT DETAIL", "", 0, "", "", "", 0, Nothing, _
                                "|SL|By Invoice Date,By Receiving Date", 1, "Select Option:", "2500", "1", 2, mcn, _
                                "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, _
                                0, 0, False, msg, "", "", False)
        ' retval_deptcode is only a picker row index, and both loops below reuse it.
        Dim [ctype], retval_deptcode As Integer
        Dim rj As Integer
        Dim rjflg, sactcode, eactcode, activity_type_code As Integer

        Dim partycode1, entrycodecash, entrycodebank As Double
        ' If the picker was rejected, the function stops with no result.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            rscomp.Close()
            mcn.Close()
            Exit Function
        End If
        ' The "WITH PRODUCT DETAIL" tick selects the 13-column layout and the _withp ledger
        ' routines. Without it, the 10-column layout and the _p routines are used.
        If SK_FrmCusparty.Check1.Checked = True Then
            ctypecontr = 1
        Else
            ctypecontr = 0
        End If


        rj = 1
        ' Picker option row 1 takes priority over row 2. If neither shows 1, rj keeps its default
        ' of 1.
        If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1)) = 1 Then
            rj = 1
        ElseIf Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then
            rj = 2
        End If
        ' myform is typed Object, so every grid and form member used from here is bound at run
        ' time. A misspelled member still compiles, and because of the Resume Next above, its call
        ' is skipped without a message.
        If ctypecontr = 1 Then
            ' As in the summary layout, row 0 is the fixed header and row 1 stays blank, so the
            ' first party heading goes to row 2.
            myform.MSHFlexGrid1.Rows = 2
            ' Thirteen columns, 0 to 12, match the thirteen headings placed in monarr(1) to
            ' monarr(13).
            myform.MSHFlexGrid1.set_Cols(13)
            myform.MSHFlexGrid1.Fixedrows = 1
            ' The form is shown before any party rows exist, so the grid fills while it is
            ' visible, and every later Rows increase acts on the displayed grid.
            myform.Show()
            monarr(1) = "SNO"
            monarr(2) = "DATE"
            monarr(3) = "PARTICULAR / SALESMAN "
            monarr(4) = "NO"
            monarr(5) = "PRODUCT NAME"
            monarr(6) = "QTY"
            monarr(7) = "RATE"
            monarr(8) = "DEBIT AMT"
            monarr(9) = "CREDIT AMT"
            monarr(10) = "BALANCE"
            monarr(11) = "NARRATION"
            monarr(12) = "ADJUSTMENT"
            monarr(13) = "DD/CH DETAILS"
            ' monarr is filled from index 1 while grid columns start at 0, so column n gets
            ' monarr(n + 1). Index 0 and indexes 14 to 15 are not used.
            For cnt1 = 0 To 12
                myform.MSHFlexGrid1.set_ColWidth(cnt1, 1500)
                myform.MSHFlexGrid1.set_TextMatrix(0, cnt1, monarr(cnt1 + 1))
            Next cnt1
            ' In the flex grid alignment constants, 1 is left-centre and 7 is right-centre, so
            ' text columns sit left and the quantity, rate, debit, credit and balance columns sit
            ' right.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            ' Each column gets the same value for its fixed header cell as for its data cells, so
            ' a heading lines up with the values under it.
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            myform.MSHFlexGrid1.set_ColAlignment(4, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            myform.MSHFlexGrid1.set_ColAlignment(7, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            myform.MSHFlexGrid1.set_ColAlignment(8, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
            myform.MSHFlexGrid1.set_ColAlignment(9, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
            ' Only columns 0 to 11 receive alignment calls; column 12 (DD/CH DETAILS) keeps the
            ' grid's default.
            myform.MSHFlexGrid1.set_ColAlignment(10, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
            myform.MSHFlexGrid1.set_ColAlignment(11, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)
            ' These widths replace the 1500 set in the loop above.
            myform.MSHFlexGrid1.set_ColWidth(0, 1200)
            myform.MSHFlexGrid1.set_ColWidth(1, 1200)
            ' Column 2 is the widest because it carries each party's three yellow heading rows as
            ' well as the particulars of each entry.
            myform.MSHFlexGrid1.set_ColWidth(2, 4000)
            myform.MSHFlexGrid1.set_ColWidth(3, 1500)
            myform.MSHFlexGrid1.set_ColWidth(4, 2500)
            myform.MSHFlexGrid1.set_ColWidth(5, 1500)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)
            myform.MSHFlexGrid1.set_ColWidth(7, 1800)
            myform.MSHFlexGrid1.set_ColWidth(8, 1800)
            myform.MSHFlexGrid1.set_ColWidth(9, 1800)
            myform.MSHFlexGrid1.set_ColWidth(10, 3000)
            myform.MSHFlexGrid1.set_ColWidth(11, 2500)
            myform.MSHFlexGrid1.set_ColWidth(12, 2500)
        Else
            ' Two rows with one fixed row leave row 1 blank, so the first party heading lands in
            ' row 2.
            myform.MSHFlexGrid1.Rows = 2
            ' Ten columns, 0 to 9, match monarr(1) to monarr(10). monarr(11) to monarr(13) are not
            ' set in this layout.
            myform.MSHFlexGrid1.set_Cols(10)
            myform.MSHFlexGrid1.Fixedrows = 1
            myform.Show()


            monarr(1) = "DATE"
            monarr(2) = "SALESMAN / PARTY / PARTICULAR"
            monarr(3) = "NO"
            monarr(4) = "DEBIT AMT"
            monarr(5) = "CREDIT AMT"
            monarr(6) = "BALANCE"
            monarr(7) = "NARRATION"
            monarr(8) = "ADJUSTMENT"
            monarr(9) = "DD/CH DETAILS"
            monarr(10) = "DETAILS"
            For cnt1 = 0 To 9
                myform.MSHFlexGrid1.set_ColWidth(cnt1, 1500)
                myform.MSHFlexGrid1.set_TextMatrix(0, cnt1, monarr(cnt1 + 1))
            Next cnt1
            ' Columns 3 to 5 (DEBIT AMT, CREDIT AMT, BALANCE) are right-aligned, while the text
            ' columns around them stay left.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            myform.MSHFlexGrid1.set_ColAlignment(6, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            myform.MSHFlexGrid1.set_ColAlignment(8, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            myform.MSHFlexGrid1.set_ColWidth(0, 1100)
            ' Column 1 is the widest because it holds both the yellow party heading and each
            ' entry's salesman, party or particular text.
            myform.MSHFlexGrid1.set_ColWidth(1, 4000)
            myform.MSHFlexGrid1.set_ColWidth(2, 1500)
            myform.MSHFlexGrid1.set_ColWidth(3, 1500)
            myform.MSHFlexGrid1.set_ColWidth(4, 1500)
            myform.MSHFlexGrid1.set_ColWidth(5, 2000)
            myform.MSHFlexGrid1.set_ColWidth(6, 3000)
            myform.MSHFlexGrid1.set_ColWidth(7, 3000)
            ' Column 9 (DETAILS) keeps the 1500 width from the loop and gets no alignment of its
            ' own.
            myform.MSHFlexGrid1.set_ColWidth(8, 3500)
        End If
        ' A picker grid with only its header row has no parties. The function stops after the
        ' empty report headers are already shown.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            rscomp.Close()
            mcn.Close()
            Exit Function
        End If
        Dim cntr1 As Integer
        Dim creccno As Integer
        Dim citemcode As String
        cntr1 = 1
        Dim cc As String = CStr(myform.Label3.Text)
        ' Row 0 of the picker grid is its header, so parties run from row 1 to Rows - 1. With Rows
        ' = 4, rows 1, 2 and 3 are visited in grid order, which is also the order in which their
        ' ledgers appear in the report.
        For retval_deptcode = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            cntr1 = retval_deptcode

            ' Only picker rows whose column 1 reads 1 (ticked) are listed here.
            If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 1)) = 1 Then

                ' Picker column 6 is converted to the code handed to every ledger routine for this
                ' party.
                voucher = CInt(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6))
                ' Without product detail, each party gets one yellow heading row in column 1
                ' showing the party name.
                If ctypecontr <> 1 Then
                    ' Rows is read before it grows, so creccno is the index of the new heading
                    ' row, and after the +1 it points at the first free row. For example, with
                    ' Rows = 2 the heading goes in row 2, Rows becomes 3, and the ledger starts at
                    ' row 3.
                    creccno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = creccno
                    myform.MSHFlexGrid1.Col = 1
                    ' CellBackColor colours the cell at the current Row and Col, so both must be
                    ' set before it.
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' set_TextMatrix writes to an explicit row and column and does not depend on
                    ' the Row and Col set above, which serve only CellBackColor.
                    myform.MSHFlexGrid1.set_TextMatrix(creccno, 1, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 2))

                    creccno = creccno + 1
                End If
                ' With product detail, each party gets three yellow heading rows in the
                ' particulars column (column 2), filled from picker columns 2, 3 and 7.
                If ctypecontr = 1 Then
                    ' Each of the three blocks re-reads Rows, so the creccno + 1 at the end of the
                    ' previous block is overwritten. The two values always agree because Rows was
                    ' raised by one in between.
                    creccno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = creccno
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(creccno, 2, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 2))

                    creccno = creccno + 1

                    creccno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = creccno
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(creccno, 2, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 3))

                    creccno = creccno + 1

                    creccno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = creccno
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(creccno, 2, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 7))

                    ' After the third heading, creccno equals Rows. Starting from Rows = 2, the
                    ' headings take rows 2, 3 and 4, and the ledger routine is given row 5.
                    creccno = creccno + 1
                End If
                ' cs and cr each grow once per party handed to a ledger routine, in this pass and
                ' in the list-everything pass. All three counters start at 0 as Integer locals.
                cs = cs + 1
                ' Branch order matters: the group name in picker column 5 is tested before the
                ' codes in column 6, so a PURCHASE, SALE or DUTIES & TAXES party always gets that
                ' group's ledger, whatever its column 6 value is. Anything that matches none of
                ' these falls through to LedgerWithP or ledger_p, and only those two receive rj.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 5) = "PURCHASE" Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 5) = "SALE" Then

                    If ctypecontr = 1 Then
                        ' Each ledger call first pushes one row onto DispStack/DispRecord holding
                        ' the same arguments it is about to receive. Slot 8 is the grid row the
                        ' ledger starts at, and slots 9 and 10 repeat the period dates. The tag in
                        ' slot 0 is identical in every branch, and the row does not record which
                        ' routine ran or the rj value. DispRecord must have room for one more row
                        ' per listed party above the DispStack passed in, with a second dimension
                        ' of at least 0 to 10.
                        DispStack = DispStack + 1
                        ' The tag evaluates to "Ledger With Prod Detail|PMS|9": three fields split
                        ' by vertical bars, the last being the number 9 turned into text by &.
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        ' Slot 1 keeps the form object itself rather than text; every other slot
                        ' in the row holds a string.
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        ' CStr of a Date follows the current culture, so slots 4 and 5 can show a
                        ' different pattern from the fixed month-first text in slots 2 and 3.
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        ' Slot 6 stores voucher as converted, so a rounded or carried-over code is
                        ' what gets recorded alongside the call.
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        ' The returned row number is kept in creccno, but the next party's heading
                        ' is placed at the grid's Rows, not at this value.
                        creccno = VLedger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        ' If DispStack goes past DispRecord's first-dimension upper bound, each
                        ' slot write raises and is skipped under Resume Next. The ledger still
                        ' runs and DispStack still grows, but that row is not kept.
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        ' VLedger_p takes the same eight arguments, in the same order, as
                        ' VLedger_withp; only the layout-specific routine differs.
                        creccno = VLedger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 5) = "DUTIES & TAXES" Then

                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V2Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V2Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "8" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V3Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V3Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "9" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V4Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V4Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "10" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V5Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V5Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "4" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V6Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V6Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                Else
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        ' In LedgerWithP and ledger_p, rj sits between voucher and constring, so
                        ' their argument lists are one longer than the other routines'. Keep that
                        ' position if the call is edited.
                        creccno = LedgerWithP(myform, fromdt, todt, pdt1, pdt2, voucher, rj, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        ' ledger_p gets the same rj as LedgerWithP. rj is fixed once before the
                        ' loop, so every default-ledger party in one run uses the same option.
                        creccno = ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, rj, constring, creccno)
                    End If
                End If

                ' ct counts the ticked parties. A count of 0 triggers the list-everything pass
                ' below.
                cr = cr + 1
                ct = ct + 1
            End If

        Next retval_deptcode

        ' When no picker row is ticked, every party in the picker is listed instead. Here the
        ' heading is always one yellow row in column 1, even in the product-detail layout, where
        ' the particulars column is 2.
        If ct = 0 Then
            ' This loop does not read column 1, so every picker row from 1 to Rows - 1 is sent to
            ' a ledger.
            For retval_deptcode = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                ' typestr gathers picker column 3 for every row as a comma list. For two rows
                ' reading A and B it becomes "A,B", with no leading comma, because the first value
                ' is taken alone.
                If typestr = "" Then
                    typestr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 3)
                Else

                    typestr = typestr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 3)
                End If
                ' voucher is converted the same way as in the ticked pass, so the same rounding
                ' and skipped-conversion cases apply here.
                voucher = CInt(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6))

                creccno = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.Row = creccno
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(creccno, 1, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 2))

                creccno = creccno + 1

                cs = cs + 1
                ' This dispatch repeats the ticked pass branch for branch, with the same
                ' DispRecord row before each call. A change to the routing or to the record layout
                ' must be made in both passes to keep them in step.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 5) = "PURCHASE" Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 5) = "SALE" Then

                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = VLedger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = VLedger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 5) = "DUTIES & TAXES" Then

                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V2Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V2Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "8" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V3Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V3Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "9" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V4Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V4Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "10" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V5Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V5Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(retval_deptcode, 6) = "4" Then
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V6Ledger_withp(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = V6Ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, constring, creccno)
                    End If
                Else
                    If ctypecontr = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = LedgerWithP(myform, fromdt, todt, pdt1, pdt2, voucher, rj, constring, creccno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail|PMS|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = fromdt
                        DispRecord(DispStack, 3) = todt
                        DispRecord(DispStack, 4) = CStr(pdt1)
                        DispRecord(DispStack, 5) = CStr(pdt2)
                        DispRecord(DispStack, 6) = CStr(voucher)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(creccno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        creccno = ledger_p(myform, fromdt, todt, pdt1, pdt2, voucher, rj, constring, creccno)
                    End If
                End If
                ' Only cr grows here; ct stays 0, since this pass runs only when it was 0.
                cr = cr + 1

            Next retval_deptcode
        End If
        ' The picker is closed only after both loops, because they read its grids row by row.
        SK_FrmCusparty.Close()
        ' Cleared first so that the result holds only this run's two entries.
        retval11.Clear()
        ' DispStack is passed ByVal as Object, so its increments are not seen by the caller; the
        ' final count goes back under key "1". DispRecord is an array and so a reference: its rows
        ' were already written into the caller's array, and key "2" returns that same array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' This connection serves only the company and party queries made here. The ledger routines
        ' receive constring instead.
        mcn.Close()
        ' retval11 is not declared in this function, so each call clears and refills the same
        ' instance member before returning it.
        Return retval11

    End Function

End Class
