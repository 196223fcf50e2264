' Fills a seven-column grid on a late-bound form with a day-by-day ledger for party code PC from
' cdt1 to cdt2, then writes a log entry and closes its connection. It opens one ADO connection and
' reads the party's name. It takes an opening balance from MR_ReturnOpeningStockValueTotal and
' loads the party's lines from five detail tables for the whole range before any rows are written.
' A loop then walks each calendar day, adding one row for that day's mode 2 and mode 3 totals and
' one row for each matching detail line, while keeping a running balance in opd and debit and
' credit totals in dramt and cramt. A coloured totals row closes the grid. Option Strict Off lets
' the calls on myform and its controls bind at run time.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
	
	Public Sub V6Ledger(ByVal myform As Object, ByVal Constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByRef PC As Integer, ByVal xMytablep3 As ADODB.Recordset, ByVal xMytable11000 As ADODB.Recordset)
		
		' While this is in force, any failing statement, such as reading a field at EOF, is
		' skipped and execution moves to the next line, so a bad row leaves a cell unset instead
		' of stopping the report.
		On Error Resume Next


        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        ' This one connection serves every query below and is closed only on the party-not-found
        ' exit and at the very end.
        cn.Open(Constring) ''open connection 

        Dim xMytablep As ADODB.Recordset
        xMytablep = New ADODB.Recordset
        Dim mStr$
        Dim colno As Integer
        Dim fld2$
        Dim fld3$
        Dim ky$
        Dim strStr$

        Dim xMytable As ADODB.Recordset
        xMytable = New ADODB.Recordset


        Dim xMytablept As ADODB.Recordset
        xMytablept = New ADODB.Recordset

        Dim xMytableld As ADODB.Recordset
        xMytableld = New ADODB.Recordset

        Dim xMytablep1 As ADODB.Recordset
        xMytablep1 = New ADODB.Recordset

        Dim rsop As Integer
        Dim cmn As Integer

        Dim rsest1
        Dim pname
        Dim acctype
        Dim pnamep1

        Dim xMytablem As ADODB.Recordset
        xMytablem = New ADODB.Recordset

        Dim xMytablec As ADODB.Recordset
        xMytablec = New ADODB.Recordset

        Dim xMytablemt As ADODB.Recordset
        xMytablemt = New ADODB.Recordset

        Dim xMytablev As ADODB.Recordset
        xMytablev = New ADODB.Recordset

        Dim xMytablej As ADODB.Recordset
        xMytablej = New ADODB.Recordset

        Dim xMytablemj As ADODB.Recordset
        xMytablemj = New ADODB.Recordset

        Dim xMytablef As ADODB.Recordset
        xMytablef = New ADODB.Recordset

        Dim xMytablexml As ADODB.Recordset
        xMytablexml = New ADODB.Recordset

        Dim xcomp As ADODB.Recordset
        xcomp = New ADODB.Recordset

        ' Each recordset is closed if open (State 1), dropped and recreated before Open, so it
        ' starts as a fresh object. Cursor type 3 opens a static cursor, which supports the
        ' RecordCount and Clone calls used later.
        If xMytablep1.State = 1 Then
            xMytablep1.Close()
        End If
        xMytablep1 = Nothing
        xMytablep1 = New ADODB.Recordset
        mStr = "select * from party"
        xMytablep1.Open(mStr, cn, 3, -1)

        If xMytablemt.State = 1 Then
            xMytablemt.Close()
        End If
        xMytablemt = Nothing
        xMytablemt = New ADODB.Recordset
        mStr = "select * from [money]"
        xMytablemt.Open(mStr, cn, 3, -1)

        If xMytablev.State = 1 Then
            xMytablev.Close()
        End If
        xMytablev = Nothing
        xMytablev = New ADODB.Recordset
        mStr = "select * from voucher"
        xMytablev.Open(mStr, cn, 3, -1)

        If xMytablej.State = 1 Then
            xMytablej.Close()
        End If
        xMytablej = Nothing
        xMytablej = New ADODB.Recordset
        mStr = "select * from journal"
        xMytablej.Open(mStr, cn, 3, -1)

        If xcomp.State = 1 Then
            xcomp.Close()
        End If
        xcomp = Nothing
        xcomp = New ADODB.Recordset
        mStr = "select * from company"
        xcomp.Open(mStr, cn, 3, -1)

        Dim opd As Double
        Dim tcr As Double
        Dim tdr As Double
        Dim mlbalance As Date
        Dim xMytable1000 As ADODB.Recordset
        xMytable1000 = New ADODB.Recordset
        Dim xMytablee As ADODB.Recordset
        xMytablee = New ADODB.Recordset

        Dim xMytableep As ADODB.Recordset
        xMytableep = New ADODB.Recordset
        Dim mstr1(7) As String
        If xMytablep1.State = 1 Then
            xMytablep1.Close()
        End If
        xMytablep1 = Nothing
        xMytablep1 = New ADODB.Recordset
        ' Looks up the single party; with no row the method shows a message, closes the connection
        ' and returns before the form is touched.
        mStr = "select * from party where pcode=" + CStr(PC)
        xMytablep1.Open(mStr, cn, 3, -1)
        If xMytablep1.RecordCount > 0 Then
            pnamep1 = xMytablep1.Fields("pname").Value
            acctype = xMytablep1.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            cn.Close()
            Exit Sub
        End If
        mlbalance = xcomp.Fields("yearfrom").Value
        Dim rsdaybook
        Dim d1 As String
        Dim d2 As String
        ' The invariant culture keeps "/" as the separator even where the system culture would use
        ' a different one.
        d1 = cdt1.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        d2 = cdt2.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)

        ' Mode 1 runs from the company's yearfrom up to the day before cdt1, so transactions dated
        ' cdt1 itself fall into the daily loop instead of the opening balance.
        opd = MR_ReturnOpeningStockValueTotal(Constring, CDate(xcomp.Fields("yearfrom").Value), cdt1.AddDays(-1), 1)


        ' Show comes before the grid is filled, so the form is already visible while rows are
        ' added.
        myform.Show()

        ' Clearing the structure and setting Rows to 0 drops anything left from an earlier report
        ' before the layout is rebuilt further down.
        myform.MSHFlexGrid1.ClearStructure()

        myform.MSHFlexGrid1.Rows = 0
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If
        Dim drflg, crflg
        drflg = 0
        crflg = 0

        If xMytableld.State = 1 Then
            xMytableld.Close()
        End If
        xMytableld = Nothing
        xMytableld = New ADODB.Recordset
        ' d1 and d2 hold the dates in the MM/dd/yyyy order that Access # literals read,
        ' independent of the system short date. The same pattern repeats in every range query
        ' below.
        mStr = "select moneydetail.* from  moneydetail where mdate between #" + d1 + "# and #" + d2 + "# and pcode = " + LTrim(Str(PC)) + " order by [mdate],val(mno)"


        xMytableld.Open(mStr, cn, 3, -1)
        ' Walks to EOF counting rows into drflg, then rewinds so the recordset sits at its first
        ' row again.
        If xMytableld.RecordCount > 0 Then
            xMytableld.MoveFirst()
            While Not xMytableld.EOF
                drflg = drflg + 1
                xMytableld.MoveNext()
            End While
            xMytableld.MoveFirst()
        End If
        cmn = 0
        If xMytablec.State = 1 Then
            xMytablec.Close()
        End If
        xMytablec = Nothing
        xMytablec = New ADODB.Recordset

        ' Selects every voucherdetail line, for any party, whose voucher has at least one line for
        ' PC and a header date in range; the other parties' lines are filtered out later by pcode
        ' in the day loop.
        xMytablec.Open("select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " + LTrim(Str(PC)) + ") and  mdate between #" + d1 + "# and #" + d2 + "#) order by [mdate],val(mno)", cn, 3, -1)
        If xMytablec.RecordCount > 0 Then
            xMytablec.MoveFirst()
            While Not xMytablec.EOF
                cmn = cmn + 1
                xMytablec.MoveNext()
            End While
            xMytablec.MoveFirst()
        End If
        rsop = 0

        If xMytablem.State = 1 Then
            xMytablem.Close()
        End If
        xMytablem = Nothing
        xMytablem = New ADODB.Recordset
        ' Same shape as the voucher query, over journal and journaldetail; its row count is added
        ' to cmn.
        xMytablem.Open("select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " + LTrim(Str(PC)) + ") and  mdate between #" + d1 + "# and #" + d2 + "#) order by [mdate],val(mno)", cn, 3, -1)
        If xMytablem.RecordCount > 0 Then
            xMytablem.MoveFirst()
            While Not xMytablem.EOF
                cmn = cmn + 1
                xMytablem.MoveNext()
            End While
            xMytablem.MoveFirst()
        End If
        If xMytablef.State = 1 Then
            xMytablef.Close()
        End If
        xMytablef = Nothing
        xMytablef = New ADODB.Recordset
        ' Has no header table: it keeps every footerdetail line of any mno that has a line for PC
        ' dated in the range.
        xMytablef.Open("select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " + LTrim(Str(PC)) + " and  mdate between #" + d1 + "# and #" + d2 + "#) order by [mdate],val(mno)", cn, 3, -1)
        If xMytablef.RecordCount > 0 Then
            xMytablef.MoveFirst()
        End If

        If xMytablemj.State = 1 Then
            xMytablemj.Close()
        End If
        xMytablemj = Nothing
        xMytablemj = New ADODB.Recordset
        ' Same pattern again, over mjournal and mjournaldetail.
        xMytablemj.Open("select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " + LTrim(Str(PC)) + ") and  mdate between #" + d1 + "# and #" + d2 + "#) order by [mdate],val(mno)", cn, 3, -1)
        If xMytablemj.RecordCount > 0 Then
            xMytablemj.MoveFirst()
        End If

        Dim mcol As Integer
        mcol = 7
        ' Row 0 holds the headings, row 1 the opening balance, and row 2 is the first data row, so
        ' the grid starts with three rows and i starts at 2.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(mcol)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Text = "LEDGER -  " + LTrim(RTrim(CStr(pnamep1)))
        myform.Label1.Text = "LEDGER"
        myform.Label2.Text = LTrim(RTrim(CStr(pnamep1)))
        myform.Label3.Text = "LEDGER -  " + LTrim(RTrim(CStr(pnamep1))) + " From: " + Format(cdt1, "long date") + Space(5) + " To: " + Format(cdt2, "long date")

        mstr1(1) = "Date"
        mstr1(2) = "Particulars"
        mstr1(3) = "No."
        mstr1(4) = "Debit Amt."
        mstr1(5) = "Credit Amt."
        mstr1(6) = "Balance"
        mstr1(7) = "Narration"
        ' mstr1 is filled from index 1, so column colno takes heading colno + 1; the widths set
        ' here are overridden just below.
        For colno = 0 To 6
            myform.MSHFlexGrid1.set_ColWidth(colno, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, colno, mstr1(colno + 1))
        Next colno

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
        Dim mdate As Date
        Dim cramt As Double
        Dim dramt As Double
        If xMytablep1.RecordCount > 0 Then
            xMytablep1.MoveFirst()
        End If
        ' mdate steps one day at a time from cdt1 through cdt2 inclusive; if cdt2 is before cdt1
        ' the loop never runs and only the opening and total rows appear.
        mdate = cdt1
        ' crd and dbd are Double, so the mode 2 and mode 3 totals keep their fractions.
        Dim crd, dbd As Double
        Dim i, cnt As Integer
        Dim tramt
        Dim d11 As String, j, m1 As Integer, m2
        j = 0
        dramt = 0
        cramt = 0

        ' The opening balance's sign picks the side: 1250.5 shows "1250.50 Dr.", -300 shows
        ' "300.00 Cr.", and exactly zero leaves the cell blank.
        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal. :")
        If opd > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(opd, "########0.00") + " Dr.")
        ElseIf opd < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(opd * -1, "########0.00") + " Cr.")
        End If
        i = 2
        ' Rows stays equal to i + 1 at the top of each step, so row i always exists and is blank.
        ' A mode row writes row i and then adds a row, a detail row adds a row and then writes row
        ' i, and both then advance i.
        While mdate <= cdt2
            crd = 0
            cnt = 0

            ' Both per-day totals are fetched for every day in the range, whether or not the party
            ' has lines on that day.
            crd = MR_ReturnOpeningStockValueTotal(Constring, mdate, mdate, 2)
            dbd = MR_ReturnOpeningStockValueTotal(Constring, mdate, mdate, 3)

            ' A row appears only when either total is non-zero. The mode 2 amount goes to the
            ' debit column and raises the balance; the mode 3 amount goes to the credit column and
            ' lowers it.
            If crd <> 0 Or dbd <> 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, Format(mdate, "dd/MM/yyyy"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


                ' Negative amounts are shown and applied as their absolute value, so crd = -50
                ' prints 50.00 as a debit and still adds 50 to opd and dramt, the same as crd =
                ' 50.
                If crd >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(crd, "########0.00"))
                    opd = opd + crd
                    dramt = dramt + crd
                ElseIf crd < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(crd * -1, "########0.00"))
                    opd = opd + (crd * -1)
                    dramt = dramt + (crd * -1)
                End If

                If dbd >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(dbd, "########0.00"))
                    opd = opd - dbd
                    cramt = cramt + dbd
                ElseIf dbd < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(dbd * -1, "########0.00"))
                    opd = opd - (dbd * -1)
                    cramt = cramt + (dbd * -1)
                End If
                ' Here a zero balance prints "0.00 Dr.", while the detail and total rows below
                ' print zero as "0.00 Cr.".
                If opd >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(opd, "########0.00") + " Dr.")
                ElseIf opd < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(opd * -1, "########0.00") + " Cr.")
                End If
                i = i + 1
            End If
            If xMytablee.State = 1 Then xMytablee.Close()
            d11 = " "
            ' d1 is reused as the number prefix from here on; every range query that used it as a
            ' date is already open, so overwriting it does not change them.
            d1 = " "
            ky = " "
            ' Goes through the five sources in a fixed order: money, journal, voucher, footer,
            ' mjournal. Lines of one day are therefore grouped by source, and within a source they
            ' follow the query's date and numeric mno order.
            For m1 = 1 To 5
                If m1 = 1 Then
                    ' Clone gives a separate cursor over the same rows, so each day can scan from
                    ' the first row without moving the source recordset; every day rescans the
                    ' whole range, so the work grows with days times lines.
                    xMytablee = xMytableld.Clone(LockTypeEnum.adLockUnspecified)

                    xMytable = xMytablemt.Clone(LockTypeEnum.adLockUnspecified)
                    ' d11 names the detail table for the contra-party lookup, ky the header table
                    ' for the narration, and d1 the prefix put before the number.
                    d11 = "moneydetail"
                    ky = "[Money]"
                    d1 = "MRT-"
                ElseIf m1 = 2 Then
                    xMytablee = xMytablem.Clone(LockTypeEnum.adLockUnspecified)

                    xMytable = xMytablej.Clone(LockTypeEnum.adLockUnspecified)
                    d11 = "journaldetail"
                    ky = "Journal"
                    d1 = "JRL-"
                ElseIf m1 = 3 Then
                    xMytablee = xMytablec.Clone(LockTypeEnum.adLockUnspecified)

                    xMytable = xMytablev.Clone(LockTypeEnum.adLockUnspecified)
                    d11 = "voucherdetail"
                    ky = "Voucher"
                    d1 = "VHR-"
                ElseIf m1 = 4 Then
                    xMytablee = xMytablef.Clone(LockTypeEnum.adLockUnspecified)
                    ' Footer lines take their narration from their own remarks, so ky stays empty;
                    ' mjournal lines get no number prefix but still look up their narration in ky.
                    If xMytable.State = 1 Then xMytable.Close()

                    d11 = "footerdetail"
                    ky = ""
                    d1 = ""
                ElseIf m1 = 5 Then
                    xMytablee = xMytablemj.Clone(LockTypeEnum.adLockUnspecified)
                    If xMytable.State = 1 Then xMytable.Close()

                    d11 = "mjournaldetail"
                    ky = "Mjournal"
                    d1 = ""
                End If
                If xMytablee.State = 1 Then
                    If xMytablee.RecordCount > 0 Then xMytablee.MoveFirst()

                    While Not xMytablee.EOF

                        ' Only lines dated on the current day and belonging to PC make a row;
                        ' other parties' lines pulled in by the document-level queries are passed
                        ' over here.
                        If CDate(xMytablee.Fields("mdate").Value) = mdate Then
                            If xMytablee.Fields("pcode").Value = PC Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(i, 0, Format(mdate, "dd/MM/yyyy"))
                                If m1 <> 4 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 2, d1 + LTrim(xMytablee.Fields("mno").Value))
                                Else
                                    ' A footer number is built from the line's own type field, as
                                    ' "type-mno", instead of a fixed prefix.
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 2, xMytablee.Fields("type").Value & "-" & LTrim(xMytablee.Fields("mno").Value))
                                End If
    
                                strStr = LTrim(xMytablee.Fields("mno").Value)
                                ' For a DR line the particulars name the counter party: the first
                                ' CR line of the same mno, in autoinc order, shown as "To name".
                                ' Footer lines join through partycode and search the same DR side
                                ' as PC's line.
                                If UCase(xMytablee.Fields("acctype").Value) = "DR" Then
                                    If m1 <> 4 Then
                                        If xMytablep.State = 1 Then xMytablep.Close()
                                        xMytablep = Nothing
                                        xMytablep = New ADODB.Recordset
                                        ' Single quotes in mno are doubled so the value stays
                                        ' inside the SQL string literal.
                                        xMytablep.Open("select " + d11 + ".pcode,party.pname as p2str from  " + d11 + " inner join party on " + d11 + ".pcode = party.pcode where mno ='" + Replace(LTrim(strStr), "'", "''") + "' and ucase(acctype) = 'CR' order by autoinc ", cn, 3, -1)
                                    Else
                                        If xMytablep.State = 1 Then xMytablep.Close()
                                        xMytablep = Nothing
                                        xMytablep = New ADODB.Recordset
                                        xMytablep.Open("select " + d11 + ".partycode,party.pname as p2str from  " + d11 + " inner join party on " + d11 + ".partycode = party.pcode where mno ='" + Replace(LTrim(strStr), "'", "''") + "' and ucase(acctype) = 'DR' order by autoinc ", cn, 3, -1)

                                    End If
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, "To " & xMytablep.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 4, "")
                                    ' dramount is added to both the debit total and opd, and the
                                    ' credit cell of the row is blanked.
                                    dramt = dramt + xMytablee.Fields("dramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 3, (Format(xMytablee.Fields("dramount").Value, "########0.00")))
                                    opd = opd + xMytablee.Fields("dramount").Value
                                Else
                                    ' A CR line mirrors the DR case with "By name", cramount in
                                    ' the credit column and subtracted from opd. An acctype that
                                    ' is neither leaves particulars and amounts empty and the
                                    ' balance unchanged, yet the row is still added.
                                    If UCase(xMytablee.Fields("acctype").Value) = "CR" Then
                                        If m1 <> 4 Then
                                            If xMytablep.State = 1 Then xMytablep.Close()
                                            xMytablep = Nothing
                                            xMytablep = New ADODB.Recordset
                                            ' The CR side looks for the first DR line of the same
                                            ' mno; footer lines again use partycode and the same
                                            ' CR side.
                                            xMytablep.Open("select " + d11 + ".pcode,party.pname as p2str from  " + d11 + " inner join party on " + d11 + ".pcode = party.pcode where mno ='" + Replace(LTrim(strStr), "'", "''") + "' and ucase(acctype) = 'DR' order by autoinc ", cn, 3, -1)
                                        Else
                                            If xMytablep.State = 1 Then xMytablep.Close()
                                            xMytablep = Nothing
                                            xMytablep = New ADODB.Recordset
                                            xMytablep.Open("select " + d11 + ".partycode,party.pname as p2str from  " + d11 + " inner join party on " + d11 + ".partycode = party.pcode where mno ='" + Replace(LTrim(strStr), "'", "''") + "' and ucase(acctype) = 'CR' order by autoinc ", cn, 3, -1)

                                        End If
                                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "By " & xMytablep.Fields("p2str").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(xMytablee.Fields("cramount").Value, "########0.00"))
                                        cramt = cramt + xMytablee.Fields("cramount").Value
                                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, "")
                                        opd = opd - xMytablee.Fields("cramount").Value
                                    End If
                                End If
                            
                                ' opd 200 shows "200.00 Dr."; opd -75 shows "75.00 Cr." and opd 0
                                ' shows "0.00 Cr.".
                                If opd > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(opd, "########0.00") + " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(opd * -1, "########0.00") + " Cr.")
                                End If
                                If m1 <> 4 Then
                                    If xMytable1000.State = 1 Then xMytable1000.Close()
                                    xMytable1000 = Nothing
                                    xMytable1000 = New ADODB.Recordset
                                    ' The narration comes from the header row of the same mno in
                                    ' ky. When its mop is not "C", the instrument number and date,
                                    ' payee, bank and clear date are appended, with dates as
                                    ' dd/MM/yy.
                                    xMytable1000.Open("select " + ky + ".* from  " + ky + " where mno='" + Replace(LTrim(xMytablee.Fields("mno").Value), "'", "''") + "'", cn, 3, -1)
                                    If xMytable1000.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(i, 6, xMytable1000.Fields("narration").Value)
                                        If xMytable1000.Fields("mop").Value <> "C" Then
                                            myform.MSHFlexGrid1.set_TextMatrix(i, 6, myform.MSHFlexGrid1.get_TextMatrix(i, 6) & " " & "No. " + LTrim(RTrim(xMytable1000.Fields("mopno").Value)) + " Dt." + Format(xMytable1000.Fields("mopdate").Value, "dd/MM/yy") + ", " + LTrim(RTrim(xMytable1000.Fields("moppay").Value)) + ", " + LTrim(RTrim(xMytable1000.Fields("mopbank").Value)) + " C. Dt." + Format(xMytable1000.Fields("cleardate").Value, "dd/MM/yy"))
                                        End If
                                    End If
                                Else
                                    ' Footer lines have no header, so the narration column takes
                                    ' the line's own remarks.
                                    myform.MSHFlexGrid1.set_TextMatrix(i, 6, xMytablee.Fields("remarks").Value)
                                End If
                                i = i + 1

                            End If
                        End If
                        xMytablee.MoveNext()

                    End While
                End If
            Next m1
            mdate = mdate.AddDays(1)
        End While

        i = i + 2

        ' When the loop ends, row i is the blank spare row. Adding one row and taking the last
        ' index puts the totals one row below it, leaving a blank separator whose first cell is
        ' coloured blue. With no lines at all, row 2 is the separator and row 3 holds the totals.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = myform.MSHFlexGrid1.Rows - 1

        ' CellBackColor colours the current Row and Col, so each colour is set only after moving
        ' to the cell it should fill.
        myform.MSHFlexGrid1.Row = i - 1
        myform.MSHFlexGrid1.Col = 0

        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "Total : ")

        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(cramt, "########0.00"))
        myform.MSHFlexGrid1.Row = i

        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


        myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(dramt, "########0.00"))
        myform.MSHFlexGrid1.Row = i

        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform.MSHFlexGrid1.Row = i

        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The closing balance is the opening balance plus all debits less all credits in the
        ' range, printed with the same Dr./Cr. rule as the detail rows.
        If opd > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(opd, "########0.00") + " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(opd * -1, "########0.00") + " Cr.")
        End If
        ' Records the report in the user log with the form title and at most the first 200
        ' characters of the heading built for Label3.
        WriteUserlog((myform.Text), Mid(myform.Label3.Text, 1, 200), Constring, LoginOperator)
        ' The connection is closed only after the grid is complete and the log entry is written.
        cn.Close()

    End Sub
	 
End Class
