' Builds a day-by-day ledger for one party over a date range and shows it in the form's flex grid.
' V3Ledger first opens every source it needs as static recordsets: purchases, transfers in and
' out, sales, wholesale, credit and debit notes, money receipts, journals, vouchers, footer
' entries and mjournal entries, all filtered to the range. It then walks each day from cdt1 to
' cdt2 and scans every source in a fixed order, writing one grid row per matching entry. Each row
' moves the running balance mt1, which starts from the opening balance and ends in a totals row.
' The grid, the running balance and the debit and credit totals are shared by all of these passes,
' so the order of the passes sets both the row order and the balance shown on each row.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports ADODB
Imports System.Drawing.Color
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with the ledger of party PC from cdt1 to cdt2 inclusive and sets
    ''' myform.Label3 to its caption. myform is late-bound, so it must expose MSHFlexGrid1, Label3,
    ''' Text and Show. xMytable11000 must be positioned on a row that has a yearfrom field.
    ''' xMytablep3 is only passed on to the opening-balance call.
    ''' </summary>
    Sub V3Ledger(ByVal myform As Object, ByVal Constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByRef PC As Integer, ByVal xMytablep3 As ADODB.Recordset, ByVal xMytable11000 As ADODB.Recordset)
        ' With this in effect, any statement that raises an error is skipped and execution goes on
        ' with the next line. A missing field or a failed query therefore leaves cells blank or
        ' values unchanged instead of stopping the report.
        On Error Resume Next
        Dim mcn As New ADODB.Connection
        ' This one connection serves every recordset opened below, including the per-row party and
        ' narration lookups inside the day loop.
        mcn.Open(Constring)
        Dim myrs As New ADODB.Recordset
        Dim myrsbank As New ADODB.Recordset
        Dim mvoucherno, mflag As String
        Dim mdramount As Double
        Dim mynarration As String
        Dim myi As Integer
        Dim mdocname, mtable As String
        Dim mstartrow, mtcnt, mycol, mnewcols As Integer
        Dim mmjvrs As New ADODB.Recordset
        Dim fdetailrs As New ADODB.Recordset
        Dim mjvrs As New ADODB.Recordset
        Dim mjvrscnt, jvrscnt, mrtrscnt As Integer
        Dim dbrs As New ADODB.Recordset
        Dim dbrsnarration As Integer
        Dim crrs As New ADODB.Recordset
        Dim crrsnarration As Integer
        Dim toutrs As New ADODB.Recordset
        Dim toutrsnarration As Integer
        Dim wlsrs As New ADODB.Recordset
        Dim salrs As New ADODB.Recordset
        Dim tinrs As New ADODB.Recordset
        Dim tinrsnarration As Integer
        Dim purrs As New ADODB.Recordset
        Dim mcntr, mcol, mtacctype As Integer
        Dim mpartyname, mdocno As String
        Dim mypartyrs As New ADODB.Recordset
        Dim myrec As New ADODB.Recordset
        Dim myrec1 As New ADODB.Recordset
        Dim Mjrs As New ADODB.Recordset
        Dim tcrrs As New ADODB.Recordset
        Dim tdbrrs As New ADODB.Recordset
        Dim myparamrs As New ADODB.Recordset

        ' Whole-table snapshots of party, money, voucher, journal and parameter. The money,
        ' journal and voucher snapshots are later cloned into myrecdetail, and parameter supplies
        ' the captions for transfer documents.
        If mypartyrs.State = 1 Then
            mypartyrs.Close()
        End If
        mypartyrs = Nothing
        mypartyrs = New ADODB.Recordset
        mdocno = "select * from party"
        mypartyrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
        If myrec.State = 1 Then
            myrec.Close()
        End If
        myrec = Nothing
        myrec = New ADODB.Recordset
        mdocno = "select * from [money]"
        myrec.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
        If myrec1.State = 1 Then
            myrec1.Close()
        End If
        myrec1 = Nothing
        myrec1 = New ADODB.Recordset
        mdocno = "select * from voucher"
        myrec1.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
        If Mjrs.State = 1 Then
            Mjrs.Close()
        End If
        Mjrs = Nothing
        Mjrs = New ADODB.Recordset
        mdocno = "select * from journal"
        Mjrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
        If myparamrs.State = 1 Then
            myparamrs.Close()
        End If
        myparamrs = Nothing
        myparamrs = New ADODB.Recordset
        mdocno = "select * from parameter"
        ' Only the current, first row of parameter is read later, for the tinreportword and
        ' toutreportword prefixes.
        myparamrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)

        Dim mbalance As Date
        Dim mopcredit As Double = 0
        Dim mopdebit As Double = 0
        Dim mdate As Date
        Dim mrtrs As New ADODB.Recordset
        Dim jvrs As New ADODB.Recordset
        Dim t2rs As New ADODB.Recordset
        Dim mvhrs As New ADODB.Recordset
        Dim myrecdetail As New ADODB.Recordset
        Dim myarrayword(7) As String
        If mypartyrs.State = 1 Then
            mypartyrs.Close()
        End If
        mypartyrs = Nothing
        mypartyrs = New ADODB.Recordset
        ' Reloads mypartyrs with only the ledger party's row, so pname gives the report caption
        ' and an empty result ends the report early.
        mdocno = "select * from party where pcode=" & PC
        mypartyrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
        If mypartyrs.RecordCount > 0 Then
            mpartyname = mypartyrs.Fields("pname").Value
            mtacctype = mypartyrs.Fields("accounttype").Value
        Else
            ' No grid changes happen on this path; the user gets the message box and the sub
            ' returns before any other recordset is opened.
            MsgBox("party Not Found")
            Exit Sub
        End If
        ' The opening balance runs from the start of the year (yearfrom) to the day before cdt1.
        ' Entries dated on cdt1 itself therefore fall inside the report and not inside the opening
        ' balance.
        mdate = xMytable11000.Fields("yearfrom").Value
        ' mt1 is the running balance for the whole report. A positive value is shown as Dr. and a
        ' negative one as Cr. Every posted row adds debits to it and subtracts credits from it.
        Dim mt1 As Double = MR_ReturnRoundBalance(Constring, PC, mdate, cdt1.AddDays(-1), xMytablep3, xMytable11000)
        ' The grid is cleared and made visible before any rows are added, so a report run a second
        ' time on the same form starts from an empty structure.
        myform.MSHFlexGrid1.ClearStructure()
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If
        ' mcol and mcntr only hold row counts from the counting loops below. mcol is reused: it is
        ' zeroed again after sales and then accumulates wholesale and transfer-out rows.
        mcol = 0
        mcntr = 0
        If purrs.State = 1 Then
            purrs.Close()
        End If
        purrs = Nothing
        purrs = New ADODB.Recordset
        ' Each range query turns the dates into a #MM-dd-yyyy# Jet date literal by cutting the
        ' date's default string. It takes characters 4-5 as the month, 1-2 as the day and 7-10 as
        ' the year. This assumes the dates convert to dd/MM/yyyy text.
        purrs.Open("select purchase.* from  purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# Order by [sdate],val(sno)", mcn, CursorTypeEnum.adOpenStatic)
        ' Walks every row once to count it, then rewinds the cursor. The loops in the day pass
        ' work on clones and rewind those clones themselves, so the rewind here only restores the
        ' base recordset.
        If purrs.RecordCount > 0 Then
            purrs.MoveFirst()
            Do While purrs.EOF = False
                mcntr = mcntr + 1
                purrs.MoveNext()
            Loop
        End If
        If purrs.RecordCount > 0 Then
            purrs.MoveFirst()
        End If

        tinrsnarration = 0
        If tinrs.State = 1 Then
            tinrs.Close()
        End If
        tinrs = Nothing
        tinrs = New ADODB.Recordset
        ' Transfers in are limited to those flagged postinginaccount, and are ordered by date and
        ' then by the numeric value of sno.
        tinrs.Open("select transferin.* from  transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true Order by [sdate],val(sno)", mcn, CursorTypeEnum.adOpenStatic)
        If tinrs.RecordCount > 0 Then
            tinrs.MoveFirst()
            Do While tinrs.EOF = False
                tinrsnarration = tinrsnarration + 1
                tinrs.MoveNext()
            Loop
        End If
        If tinrs.RecordCount > 0 Then
            tinrs.MoveFirst()
        End If

        If salrs.State = 1 Then
            salrs.Close()
        End If
        salrs = Nothing
        salrs = New ADODB.Recordset
        ' Sales are ordered by invdate and then autoinc, so entries on the same day appear in
        ' insertion order.
        salrs.Open("select sale.* from  sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# order by [invdate],autoinc", mcn, CursorTypeEnum.adOpenStatic)
        If salrs.RecordCount > 0 Then
            salrs.MoveFirst()
            Do While salrs.EOF = False
                mcol = mcol + 1
                salrs.MoveNext()
            Loop
        End If
        If salrs.RecordCount > 0 Then
            salrs.MoveFirst()
        End If
        ' Resets mcol so that it now counts only wholesale and transfer-out rows.
        mcol = 0
        If wlsrs.State = 1 Then
            wlsrs.Close()
        End If
        wlsrs = Nothing
        wlsrs = New ADODB.Recordset
        ' Wholesale rows are ordered by invoice number as stored, not by val(), unlike the other
        ' document sources.
        wlsrs.Open("select wholesale.* from  wholesale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# order by [invdate],[invno]", mcn, CursorTypeEnum.adOpenStatic)
        If wlsrs.RecordCount > 0 Then
            wlsrs.MoveFirst()
            Do While wlsrs.EOF = False
                mcol = mcol + 1
                wlsrs.MoveNext()
            Loop
        End If
        If wlsrs.RecordCount > 0 Then
            wlsrs.MoveFirst()
        End If
        toutrsnarration = 0
        If toutrs.State = 1 Then
            toutrs.Close()
        End If
        toutrs = Nothing
        toutrs = New ADODB.Recordset
        ' Transfers out, like transfers in, are limited to rows flagged postinginaccount.
        toutrs.Open("select transferout.* from  transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true Order by [invdate],val(invno)", mcn, CursorTypeEnum.adOpenStatic)
        If toutrs.RecordCount > 0 Then
            toutrs.MoveFirst()
            Do While toutrs.EOF = False
                mcol = mcol + 1
                toutrs.MoveNext()
            Loop
        End If
        If toutrs.RecordCount > 0 Then
            toutrs.MoveFirst()
        End If
        crrsnarration = 0
        If crrs.State = 1 Then
            crrs.Close()
        End If
        crrs = Nothing
        crrs = New ADODB.Recordset
        ' Credit notes are filtered on creditdate and the postinginaccount flag, and ordered by
        ' the numeric creditno.
        crrs.Open("select credit.* from  credit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", mcn, CursorTypeEnum.adOpenStatic)
        If crrs.RecordCount > 0 Then
            crrs.MoveFirst()
            Do While crrs.EOF = False
                crrsnarration = crrsnarration + 1
                crrs.MoveNext()
            Loop
        End If
        If crrs.RecordCount > 0 Then
            crrs.MoveFirst()
        End If
        dbrsnarration = 0
        If dbrs.State = 1 Then
            dbrs.Close()
        End If
        dbrs = Nothing
        dbrs = New ADODB.Recordset
        ' Debit notes use the same creditdate and creditno columns as credit notes.
        dbrs.Open("select debit.* from  debit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", mcn, CursorTypeEnum.adOpenStatic)
        If dbrs.RecordCount > 0 Then
            dbrs.MoveFirst()
            Do While dbrs.EOF = False
                dbrsnarration = dbrsnarration + 1
                dbrs.MoveNext()
            Loop
        End If
        If dbrs.RecordCount > 0 Then
            dbrs.MoveFirst()
        End If
        mrtrscnt = 0
        If mrtrs.State = 1 Then
            mrtrs.Close()
        End If
        mrtrs = Nothing
        mrtrs = New ADODB.Recordset
        ' Money receipt lines are filtered on this party directly. PC is rendered by Str and
        ' LTrim, so for example 8 becomes "8" with no leading space.
        mrtrs.Open("select moneydetail.* from  moneydetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(PC)) & " order by [mdate],val(mno)", mcn, CursorTypeEnum.adOpenStatic)
        If mrtrs.RecordCount > 0 Then
            mrtrs.MoveFirst()
            Do While mrtrs.EOF = False
                mrtrscnt = mrtrscnt + 1
                mrtrs.MoveNext()
            Loop
        End If
        jvrscnt = 0
        If jvrs.State = 1 Then
            jvrs.Close()
        End If
        jvrs = Nothing
        jvrs = New ADODB.Recordset
        ' Selects every line of any voucher that has at least one line for this party and whose
        ' header mdate lies in range. Lines of other parties come back too. The day loop keeps
        ' only rows whose pcode equals PC.
        jvrs.Open("select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],val(mno)", mcn, CursorTypeEnum.adOpenStatic)
        If jvrs.RecordCount > 0 Then
            jvrs.MoveFirst()
            Do While jvrs.EOF = False
                jvrscnt = jvrscnt + 1
                jvrs.MoveNext()
            Loop
        End If
        mjvrscnt = 0
        If mjvrs.State = 1 Then
            mjvrs.Close()
        End If
        mjvrs = Nothing
        mjvrs = New ADODB.Recordset
        ' The same header-and-detail selection for journals. Its row count is added to jvrscnt, so
        ' jvrscnt ends as voucher lines plus journal lines.
        mjvrs.Open("select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],val(mno)", mcn, CursorTypeEnum.adOpenStatic)
        If mjvrs.RecordCount > 0 Then
            mjvrs.MoveFirst()
            Do While mjvrs.EOF = False
                jvrscnt = jvrscnt + 1
                mjvrs.MoveNext()
            Loop
        End If
        If fdetailrs.State = 1 Then
            fdetailrs.Close()
        End If
        fdetailrs = Nothing
        fdetailrs = New ADODB.Recordset
        ' For footer entries the date and party filter is on footerdetail itself. Any footer whose
        ' number has a line for this party in range contributes all its lines.
        fdetailrs.Open("select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Str(PC)) & " and  mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],val(mno)", mcn, CursorTypeEnum.adOpenStatic)
        If fdetailrs.RecordCount > 0 Then
            fdetailrs.MoveFirst()
        End If
        If mmjvrs.State = 1 Then
            mmjvrs.Close()
        End If
        mmjvrs = Nothing
        mmjvrs = New ADODB.Recordset
        ' mjournal lines use the same header-and-detail pattern as vouchers and journals.
        mmjvrs.Open("select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],val(mno)", mcn, CursorTypeEnum.adOpenStatic)
        If mmjvrs.RecordCount > 0 Then
            mmjvrs.MoveFirst()
        End If
        ' Seven columns are set up: date, particulars, document number, debit, credit, balance and
        ' narration. Three rows are reserved: the header (0), the opening balance (1) and the
        ' first entry row (2).
        mnewcols = 7
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(mnewcols)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Text = "LEDGER"
        ' The caption joins the trimmed party name and both dates in long date format. Its first
        ' 200 characters are later written to the user log.
        myform.Label3.Text = "LEDGER -  " & LTrim(RTrim(mpartyname)) & " From: " & Format(cdt1, "long date") & Space(5) & " To: " & Format(cdt2, "long date")
        ' Slot 0 of myarrayword is left empty so that captions 1 to 7 map to grid columns 0 to 6
        ' through mycol + 1.
        myarrayword(1) = "Date"
        myarrayword(2) = "Particulars"
        myarrayword(3) = "No."
        myarrayword(4) = "Debit Amt."
        myarrayword(5) = "Credit Amt."
        myarrayword(6) = "Balance"
        myarrayword(7) = "Narration"
        For mycol = 0 To 6
            myform.MSHFlexGrid1.set_ColWidth(mycol, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, mycol, myarrayword(mycol + 1))
        Next
        ' Text columns 0, 1, 2 and 6 use alignment 1, which is left-centre in the flex grid. The
        ' amount columns 3, 4 and 5 use 7, which is right-centre.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        ' These widths replace the uniform 1500 set in the caption loop, widening particulars,
        ' balance and narration.
        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 3000)
        ' mbalance holds the day being reported, stepping one day at a time. It is a date despite
        ' its name.
        mbalance = cdt1
        mtcnt = 0
        ' The opening row leaves the balance column blank when mt1 is exactly zero. For example,
        ' 150.5 shows "150.50 Dr." and -20 shows "20.00 Cr.".
        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal. :")
        If mt1 > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(mt1, "########0.00") & " Dr.")
        ElseIf mt1 < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format((mt1) * -1, "########0.00") & " Cr.")
        End If
        ' mstartrow is the next grid row to write. It always stays one below Rows - 1, because
        ' each entry grows Rows before writing.
        mstartrow = 2
        ' Runs once per day, cdt1 through cdt2 inclusive. If cdt1 is after cdt2, no entry rows are
        ' written and only the totals row follows.
        While mbalance <= cdt2
            ' mypartyrs holds whichever single party row was looked up last. It is rewound at the
            ' start of each day.
            If mypartyrs.RecordCount > 0 Then mypartyrs.MoveFirst()

            If mvhrs.State = 1 Then
                mvhrs.Close()
            End If
            mtable = " "
            mdocname = " "
            ' Purchase-side pass: myi 1 is purchases and myi 2 is transfers in. Both read sdate
            ' and sno and post in the same direction.
            For myi = 1 To 2


                If myi = 1 Then
                    ' A clone gives an independent cursor over the same rows, so walking it leaves
                    ' the base recordset's position untouched.
                    mvhrs = purrs.Clone(LockTypeEnum.adLockUnspecified)
                    mdocname = "PUR-"
                    mtable = "purchasedetail"

                ElseIf myi = 2 Then
                    mvhrs = tinrs.Clone(LockTypeEnum.adLockUnspecified)
                    ' The transfer-in document prefix comes from the parameter table's
                    ' tinreportword plus a hyphen.
                    mdocname = myparamrs.Fields("tinreportword").Value + "-"
                    mtable = "transferindetail"
                End If
                ' Every row of the source is scanned on every day. Only rows whose date exactly
                ' equals mbalance produce a grid line.
                If mvhrs.State = 1 Then
                    If mvhrs.RecordCount > 0 Then
                        mvhrs.MoveFirst()
                    End If
                    While mvhrs.EOF = False
                        If CDate(mvhrs.Fields("sdate").Value) = mbalance Then
                            ' For party 8 the amount column is roundedoff, which is the rounding
                            ' amount of each document.
                            If PC = 8 Then
                                mynarration = "roundedoff"
                            End If
                            ' The amount is formatted to two decimals and converted back to
                            ' Double. For example, 0.4 becomes "0.40" and then 0.4, so the sums
                            ' below add values already rounded to cents.
                            mdramount = Format(mvhrs.Fields(mynarration).Value, "########0.00")
                            ' Documents with a zero amount add no row, so the grid only lists
                            ' entries that move the balance.
                            If mdramount <> 0 Then


                                ' The grid grows one row before row mstartrow is filled. This
                                ' keeps a spare empty row below the last written one.
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 0, Format(mbalance, "dd/MM/yyyy"))

                                If mypartyrs.State = 1 Then
                                    mypartyrs.Close()
                                End If
                                mypartyrs = Nothing
                                mypartyrs = New ADODB.Recordset
                                ' Looks up the document's own party by its pcode, replacing
                                ' mypartyrs. If the lookup returns nothing, the particulars cell
                                ' stays empty.
                                mdocno = "select * from party where pcode=" & mvhrs.Fields("pcode").Value
                                mypartyrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
                                If mypartyrs.RecordCount > 0 Then
                                    ' Particulars read "By - name (gross)", with the document's
                                    ' gross total shown in brackets beside the party name.
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 1, "By - " & LTrim(mypartyrs.Fields("pname").Value) & "  (" & Format(mvhrs.Fields("gross").Value, "########0.00") & ")")
                                End If


                                ' The document number cell is the prefix followed by the
                                ' left-trimmed sno, for example "PUR-" followed by the number.
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 2, mdocname & LTrim(mvhrs.Fields("sno").Value))
                                ' On this purchase side, a positive amount goes to the debit
                                ' column and raises mt1, and a negative one goes to credit as its
                                ' absolute value. For example, 0.40 makes mt1 rise by 0.40, and
                                ' -0.30 puts 0.30 in credit and lowers mt1 by 0.30.
                                If PC = 8 Then
                                    If mdramount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, Format(mdramount, "#########0.00"))
                                        mopdebit = mopdebit + Format(mdramount, "#########0.00")
                                        mt1 = mt1 + Format(mdramount, "#########0.00")
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, "")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, Format((mdramount) * -1, "#########0.00"))
                                        mopcredit = mopcredit + (Format((mdramount) * -1, "#########0.00"))
                                        mt1 = mt1 - (Format((mdramount) * -1, "#########0.00"))
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, "")
                                    End If
                                End If
                                ' The balance cell is written for every row. Unlike the opening
                                ' row, a balance of exactly zero prints "0.00 Cr." here.
                                If mt1 > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format(mt1, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format((mt1) * -1, "########0.00") & " Cr.")
                                End If
                                ' The narration column takes the document's remarks field as it is
                                ' stored.
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 6, mvhrs.Fields("remarks").Value)
                                mstartrow = mstartrow + 1


                            End If
                        End If
                        mvhrs.MoveNext()
                    End While
                End If

            Next

            ' Sales-side pass: myi 1 is sales, 2 is wholesale and 3 is transfers out. All three
            ' read invdate and invno and post opposite to purchases.
            If mvhrs.State = 1 Then
                mvhrs.Close()
            End If
            mtable = " "
            mdocname = " "
            For myi = 1 To 3
                If myi = 1 Then
                    mvhrs = salrs.Clone(LockTypeEnum.adLockUnspecified)
                    mdocname = "SALE-"
                    mtable = "saledetail"

                ElseIf myi = 2 Then
                    mvhrs = wlsrs.Clone(LockTypeEnum.adLockUnspecified)
                    mdocname = "WHL-"
                    mtable = "wholesaledetail"
                ElseIf myi = 3 Then

                    mvhrs = toutrs.Clone(LockTypeEnum.adLockUnspecified)
                    ' The transfer-out prefix comes from the parameter table's toutreportword plus
                    ' a hyphen.
                    mdocname = myparamrs.Fields("toutreportword").Value + "-"
                    mtable = "transferoutdetail"
                End If
                If mvhrs.State = 1 Then
                    If mvhrs.RecordCount > 0 Then
                        mvhrs.MoveFirst()
                    End If
                    While mvhrs.EOF = False
                        ' Sales-side documents are matched on invdate instead of sdate.
                        If CDate(mvhrs.Fields("invdate").Value) = mbalance Then
                            If PC = 8 Then
                                mynarration = "roundedoff"
                            End If
                            mdramount = Format(mvhrs.Fields(mynarration).Value, "########0.00")
                            If mdramount <> 0 Then

                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 0, Format(mbalance, "dd/MM/yyyy"))
                                If mypartyrs.State = 1 Then
                                    mypartyrs.Close()
                                End If
                                mypartyrs = Nothing
                                mypartyrs = New ADODB.Recordset
                                mdocno = "select * from party where pcode=" & mvhrs.Fields("pcode").Value
                                mypartyrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
                                If mypartyrs.RecordCount > 0 Then
                                    ' Particulars read "To - name (gross)", which marks the entry
                                    ' as the party's outgoing side.
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 1, "To - " & LTrim(mypartyrs.Fields("pname").Value) & "  (" & Format(mvhrs.Fields("gross").Value, "########0.00") & ")")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 2, mdocname & LTrim(mvhrs.Fields("invno").Value))

                                ' The sides are reversed from the purchase pass. A positive amount
                                ' is credited and lowers mt1, and a negative one is debited by its
                                ' absolute value and raises mt1. For example, a sale's roundedoff
                                ' of 0.40 lowers mt1 by 0.40.
                                If PC = 8 Then
                                    If mdramount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, Format(mdramount, "#########0.00"))
                                        mopcredit = mopcredit + Format(mdramount, "#########0.00")
                                        mt1 = mt1 - (Format(mdramount, "#########0.00"))
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, "")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, Format((mdramount) * -1, "#########0.00"))
                                        mopdebit = mopdebit + (Format((mdramount) * -1, "#########0.00"))
                                        mt1 = mt1 + (Format((mdramount) * -1, "#########0.00"))
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, "")
                                    End If
                                End If
                                If mt1 > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format(mt1, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format((mt1) * -1, "########0.00") & " Cr.")
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 6, mvhrs.Fields("remarks").Value)
                                mstartrow = mstartrow + 1


                            End If
                        End If
                        mvhrs.MoveNext()
                    End While
                End If

            Next


            ' Credit notes are walked directly on the base recordset, with no clone, and are
            ' rewound here each day before the scan.
            If crrs.State = 1 Then
                If crrs.RecordCount > 0 Then
                    crrs.MoveFirst()
                End If
                While crrs.EOF = False
                    If CDate(crrs.Fields("creditdate").Value) = mbalance Then
                        If PC = 8 Then
                            mynarration = "roundedoff"
                        End If
                        mdramount = Format(crrs.Fields(mynarration).Value, "########0.00")
                        If mdramount <> 0 Then


                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 0, Format(mbalance, "dd/MM/yyyy"))
                            If mypartyrs.State = 1 Then
                                mypartyrs.Close()
                            End If
                            mypartyrs = Nothing
                            mypartyrs = New ADODB.Recordset
                            mdocno = "select * from party where pcode=" & crrs.Fields("pcode").Value
                            mypartyrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
                            ' There is no RecordCount check before the name is read. The party
                            ' name and gross follow "By - " with no brackets, unlike the purchase
                            ' rows.
                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 1, "By - " & LTrim(RTrim(mypartyrs.Fields("pname").Value)) & " " & Format(crrs.Fields("gross").Value, "#########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 2, "CDT - " & LTrim(RTrim(crrs.Fields("creditno").Value)))
                            ' Credit notes post like purchases: positive roundedoff is debited and
                            ' added to mt1, and negative is credited.
                            If PC = 8 Then
                                If mdramount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, Format(mdramount, "#########0.00"))
                                    mopdebit = mopdebit + Format(mdramount, "##########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, "")
                                    mt1 = mt1 + Format(mdramount, "##########0.00")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, Format((mdramount) * -1, "#########0.00"))
                                    mopcredit = mopcredit + Format((mdramount) * -1, "#########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, "")
                                    mt1 = mt1 - Format((mdramount) * -1, "#########0.00")
                                End If
                            End If
                            If mt1 > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format(mt1, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format((mt1) * -1, "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 6, crrs.Fields("remarks").Value)

                            mstartrow = mstartrow + 1

                        End If
                    End If
                    crrs.MoveNext()
                End While
            End If
            ' Debit notes are also scanned directly and rewound each day.
            If dbrs.State = 1 Then
                If dbrs.RecordCount > 0 Then
                    dbrs.MoveFirst()
                End If
                While dbrs.EOF = False
                    If CDate(dbrs.Fields("creditdate").Value) = mbalance Then
                        If PC = 8 Then
                            mynarration = "roundedoff"
                        End If
                        mdramount = Format(dbrs.Fields(mynarration).Value, "########0.00")
                        If mdramount <> 0 Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 0, Format(mbalance, "dd/MM/yyyy"))
                            If mypartyrs.State = 1 Then
                                mypartyrs.Close()
                            End If
                            mypartyrs = Nothing
                            mypartyrs = New ADODB.Recordset
                            mdocno = "select * from party where pcode=" & dbrs.Fields("pcode").Value
                            mypartyrs.Open(mdocno, mcn, CursorTypeEnum.adOpenStatic)
                            ' Particulars use "To - " with the party name and gross, and the
                            ' number gets the prefix "DBT- ".
                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 1, "To - " & LTrim(RTrim(mypartyrs.Fields("pname").Value)) & " " & Format(dbrs.Fields("gross").Value, "#########0.00"))

                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 2, "DBT- " & LTrim(RTrim(dbrs.Fields("creditno").Value)))
                            ' Debit notes post like sales: positive roundedoff is credited and
                            ' subtracted from mt1, and negative is debited and added.
                            If PC = 8 Then
                                If mdramount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, Format(mdramount, "##########0.00"))
                                    mopcredit = mopcredit + Format(mdramount, "#########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, "")
                                    mt1 = mt1 - Format(mdramount, "#########0.00")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, Format((mdramount) * -1, "#########0.00"))
                                    mopdebit = mopdebit + Format((mdramount) * -1, "#########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, "")
                                    mt1 = mt1 + Format((mdramount) * -1, "#########0.00")
                                End If
                            End If
                            If mt1 > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format(mt1, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format((mt1) * -1, "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 6, dbrs.Fields("remarks").Value)


                            mstartrow = mstartrow + 1

                        End If
                    End If
                    dbrs.MoveNext()
                End While
            End If


            ' Account-entry pass over five detail sources. Each myi selects the detail rows, the
            ' table named in mtable for the counter-party lookup, the header table named in mflag
            ' for the narration, and the number prefix.
            If mvhrs.State = 1 Then
                mvhrs.Close()
            End If
            mtable = " "
            mdocname = " "
            mflag = " "
            For myi = 1 To 5
                ' myi 1: money receipt lines, whose narration comes from the money header with the
                ' same mno.
                If myi = 1 Then
                    mvhrs = mrtrs.Clone(LockTypeEnum.adLockUnspecified)
                    myrecdetail = myrec.Clone(LockTypeEnum.adLockUnspecified)
                    mtable = "moneydetail"
                    mflag = "Money"
                    mdocname = "MRT-"
                ElseIf myi = 2 Then
                    mvhrs = mjvrs.Clone(LockTypeEnum.adLockUnspecified)
                    myrecdetail = Mjrs.Clone(LockTypeEnum.adLockUnspecified)
                    mtable = "journaldetail"
                    mflag = "Journal"
                    mdocname = "JRL-"
                ElseIf myi = 3 Then
                    mvhrs = jvrs.Clone(LockTypeEnum.adLockUnspecified)
                    myrecdetail = myrec1.Clone(LockTypeEnum.adLockUnspecified)
                    mtable = "voucherdetail"
                    mflag = "Voucher"
                    mdocname = "VHR-"

                ElseIf myi = 4 Then
                    ' myi 4: footer lines. No header table is used; the row's own type field
                    ' becomes the number prefix and its remarks field the narration.
                    mvhrs = fdetailrs.Clone(LockTypeEnum.adLockUnspecified)
                    If myrecdetail.State = 1 Then
                        myrecdetail.Close()
                    End If
                    mtable = "footerdetail"
                    mflag = ""
                    mdocname = ""
                ElseIf myi = 5 Then
                    ' myi 5: mjournal lines, whose narration is read from the mjournal header. The
                    ' number is shown with no prefix.
                    mvhrs = mmjvrs.Clone(LockTypeEnum.adLockUnspecified)
                    If myrecdetail.State = 1 Then
                        myrecdetail.Close()
                    End If
                    mtable = "mjournaldetail"
                    mflag = "Mjournal"
                    mdocname = ""
                End If
                ' Each detail source is rewound and fully scanned for every day, as in the
                ' document passes.
                If mvhrs.State = 1 Then
                    If mvhrs.RecordCount > 0 Then
                        mvhrs.MoveFirst()
                    End If
                    While mvhrs.EOF = False
                        If CDate(mvhrs.Fields("mdate").Value) = mbalance Then
                            ' Only lines posted to this party make rows. Other lines of the same
                            ' voucher are reached only through the counter-party query.
                            If mvhrs.Fields("pcode").Value = PC Then


                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 0, Format(mbalance, "dd/MM/yyyy"))
                                ' Except for footers, the number cell is the fixed prefix plus the
                                ' left-trimmed mno.
                                If myi <> 4 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 2, mdocname & LTrim(mvhrs.Fields("mno").Value))
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 2, mvhrs.Fields("type").Value & "-" & LTrim(mvhrs.Fields("mno").Value))
                                End If

                                ' mvoucherno links this line to the other lines of the same entry
                                ' in the counter-party queries below.
                                mvoucherno = LTrim(mvhrs.Fields("mno").Value)

                                ' A DR line for this party is debited: dramount goes to the debit
                                ' column and is added to mt1 and to the debit total.
                                If UCase(mvhrs.Fields("acctype").Value) = "DR" Then
                                    If myi <> 4 Then
                                        If myrsbank.State = 1 Then
                                            myrsbank.Close()
                                        End If
                                        myrsbank = Nothing
                                        myrsbank = New ADODB.Recordset
                                        ' For the tables other than footerdetail, the
                                        ' counter-party is the first CR line of the same mno, in
                                        ' autoinc order, joined to party for its name. Single
                                        ' quotes in mno are doubled so the value stays inside the
                                        ' SQL string literal.
                                        myrsbank.Open("select " & mtable & ".pcode,party.pname as p2str from  " & mtable & " inner join party on " & mtable & ".pcode = party.pcode where mno ='" & Replace(LTrim(mvoucherno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", mcn, CursorTypeEnum.adOpenStatic)
                                    Else
                                        If myrsbank.State = 1 Then
                                            myrsbank.Close()
                                        End If
                                        myrsbank = Nothing
                                        myrsbank = New ADODB.Recordset
                                        ' footerdetail names its party column partycode and is
                                        ' matched on the same side, DR for DR. Its first DR line's
                                        ' party name is shown.
                                        myrsbank.Open("select " & mtable & ".partycode,party.pname as p2str from  " & mtable & " inner join party on " & mtable & ".partycode = party.pcode where mno ='" & Replace(LTrim(mvoucherno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", mcn, CursorTypeEnum.adOpenStatic)
                                    End If
                                    ' Only the first row of the counter-party query is shown, even
                                    ' when the entry has several lines on the other side.
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 1, "To " & myrsbank.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, "")
                                    ' The amount is rounded through a two-decimal format before it
                                    ' is added. For example, a dramount of 1000 adds 1000.00 to
                                    ' both mopdebit and mt1.
                                    mopdebit = mopdebit + Format(mvhrs.Fields("dramount").Value, "#########0.00")
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, Format(mvhrs.Fields("dramount").Value, "########0.00"))
                                    mt1 = mt1 + Format(mvhrs.Fields("dramount").Value, "#########0.00")

                                Else
                                    ' A CR line is credited: cramount goes to the credit column,
                                    ' is added to the credit total and is subtracted from mt1. A
                                    ' line whose acctype is neither DR nor CR writes no amount but
                                    ' still gets a balance and narration.
                                    If UCase(mvhrs.Fields("acctype").Value) = "CR" Then
                                        If myi <> 4 Then
                                            If myrsbank.State = 1 Then
                                                myrsbank.Close()
                                            End If
                                            myrsbank = Nothing
                                            myrsbank = New ADODB.Recordset
                                            myrsbank.Open("Select " & mtable & ".pcode, party.pname as p2str from  " & mtable & " inner join party on " & mtable & ".pcode = party.pcode where mno ='" & Replace(LTrim(mvoucherno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", mcn, CursorTypeEnum.adOpenStatic)
                                        Else
                                            If myrsbank.State = 1 Then
                                                myrsbank.Close()
                                            End If
                                            myrsbank = Nothing
                                            myrsbank = New ADODB.Recordset
                                            myrsbank.Open("select " & mtable & ".partycode,party.pname as p2str from  " & mtable & " inner join party on " & mtable & ".partycode = party.pcode where mno ='" & Replace(LTrim(mvoucherno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", mcn, CursorTypeEnum.adOpenStatic)
                                        End If
                                        ' Particulars read "By " plus the first opposite-side
                                        ' party for non-footer entries, or the first same-side
                                        ' party for footers.
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 1, "By " & myrsbank.Fields("p2str").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, Format(mvhrs.Fields("cramount").Value, "########0.00"))
                                        mopcredit = mopcredit + Format(mvhrs.Fields("cramount").Value, "#########0.00")
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, "")
                                        mt1 = mt1 - Format(mvhrs.Fields("cramount").Value, "#########0.00")

                                    End If
                                End If
                                ' The running balance after this line, with sign shown as Dr. or
                                ' Cr. as in the document passes.
                                If mt1 > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format(mt1, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format((mt1) * -1, "########0.00") & " Cr.")
                                End If
                                If myi <> 4 Then
                                    If myrs.State = 1 Then
                                        myrs.Close()
                                    End If
                                    myrs = Nothing
                                    myrs = New ADODB.Recordset
                                    ' Looks up the entry header in the table named by mflag, such
                                    ' as money, journal, voucher or mjournal, by mno. Its
                                    ' narration is written to column 6.
                                    myrs.Open("select " & mflag & ".* from  " & mflag & " where mno='" & Replace(LTrim(mvhrs.Fields("mno").Value), "'", "''") & "'", mcn, CursorTypeEnum.adOpenStatic)
                                    If myrs.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 6, myrs.Fields("narration").Value)
                                        ' When the mode of payment is not "C", the narration is
                                        ' extended with the instrument number and its date, the
                                        ' moppay and mopbank text, and the clearing date. Both
                                        ' dates use the dd/MM/yy format.
                                        If myrs.Fields("mop").Value <> "C" Then
                                            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 6, myrs.Fields("narration").Value & " No. " & LTrim(RTrim(myrs.Fields("mopno").Value)) & " Dt." & Format(myrs.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(myrs.Fields("moppay").Value)) & ", " & LTrim(RTrim(myrs.Fields("mopbank").Value)) & " C. Dt." & Format(myrs.Fields("cleardate").Value, "dd/MM/yy"))
                                        End If
                                    End If
                                Else
                                    ' Footer lines have no header lookup, so their own remarks
                                    ' field is used as the narration.
                                    myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 6, mvhrs.Fields("remarks").Value)
                                End If
                                mstartrow = mstartrow + 1
                            End If
                        End If
                        mvhrs.MoveNext()
                    End While
                End If

            Next
            ' Advances to the next day. All twelve sources are scanned again from their first row.
            mbalance = mbalance.AddDays(1)
        End While
        mstartrow = mstartrow + 2

        ' Adds the totals row as the last grid row. This leaves the spare empty row from the last
        ' entry between the entries and the totals.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        mstartrow = myform.MSHFlexGrid1.Rows - 1
        ' The spare row just above the totals gets a blue background in column 0 only, marking the
        ' break.
        myform.MSHFlexGrid1.Row = mstartrow - 1
        myform.MSHFlexGrid1.Col = 0
        ' CellBackColor applies to the cell selected through Row and Col, so each colour is
        ' preceded by setting both.
        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Blue
        myform.MSHFlexGrid1.Row = mstartrow
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        ' The totals row gets a yellow background in columns 1, 3, 4 and 5, for its label, the
        ' debit and credit totals and the closing balance.
        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 1, "Total : ")
        myform.MSHFlexGrid1.Row = mstartrow
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        ' mopcredit and mopdebit hold only the entries posted in the range; the opening balance is
        ' not included. For example, an opening 100 Dr. with 50 debited and 30 credited shows
        ' 50.00 and 30.00, and 120.00 Dr.
        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 4, Format(mopcredit, "########0.00"))

        myform.MSHFlexGrid1.Row = mstartrow
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 3, Format(mopdebit, "########0.00"))

        myform.MSHFlexGrid1.Row = mstartrow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        ' The closing balance is the final mt1. Zero is shown as "0.00 Cr." because only positive
        ' values take the Dr. branch.
        If mt1 > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format(mt1, "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(mstartrow, 5, Format((mt1) * -1, "########0.00") & " Cr.")
        End If
        ' The form is shown only after every row is written.
        myform.Show()
        ' Logs the report title and the caption, cut to its first 200 characters, against the
        ' current LoginOperator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), Constring, LoginOperator)


    End Sub
End Class
