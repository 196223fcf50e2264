' Fills a form's flex grid with a day-by-day cash book between two dates, for party code 1 alone
' or together with every account of type 16. CashBookNew_Original first adds up an opening balance
' over the selected accounts. It then collects the money and voucher numbers to leave out, and
' loads the money, voucher, journal, footer and posted mjournal detail rows through
' OpenWithDateRange, each sorted by date. A loop over the days walks the money, voucher, journal
' and mjournal cursors in turn, writing one grid row per entry or one day-total row per side,
' while a running balance carries from row to row. Grand totals and the closing balance end the
' grid, and the run is written to the user log.
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ADODB
Imports ADODB.CursorTypeEnum
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' myform is used late-bound as Object, so it must expose MSHFlexGrid1, Label3, Text and Show.
    ''' p_Dt1 and p_Dt2 bound the database queries, while cdt1 and cdt2 bound the day loop and the
    ''' title. DrDetail and Ca_CrDetail choose per-entry rows or a single day total for debits and
    ''' credits, and letterformat 0 turns on the progress dialog.
    ''' </summary>
    Public Sub CashBookNew_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal DrDetail As Object, ByVal Ca_CrDetail As Object, ByVal ALL_AC As Boolean, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field, an entry without its opposite line) is skipped.
        On Error GoTo 0
        Dim srno, cr, dr, fcab, fmon, fvou, fjour, vis, cq, xs, ys, fhead, frow1, bal, moneydetail, vouchdetail, journaldetail, vpname, vheader, vcolhead, openbalance, sqlstr, t_no1, mon, vou, jour, v, drtot, crtot, i, z
        Dim pcode As String
        Dim rs, rcbs, rss, rsv, rsj, rsvp, rsvh, rsvc, rsname, rsjit, rsfooter, x, del, tempstring, rsop, lrss, rmon, rvou, rjournal, rfoot, colname, rst, tempvar, day_dr_cr, day_Total, lastrow, t_no, n_fname, vr, nadd
        Dim rcr As Integer
        Dim crdr, vrn, coln, prnstring, cc
        Dim Balance As Double
        rs = New Recordset
        Dim cnCon As ADODB.Connection
        cnCon = New Connection
        ' This one connection serves every query below; it is closed at the end and on the two
        ' early exits taken from the progress check.
        cnCon.Open(constring)
        Dim cdt, ddt As Date
        Dim colhead(15) As String
        Dim rstemp As New Recordset
        Dim h As Integer
        Dim rsmon As New Recordset
        Dim rsvou As New Recordset
        Dim rsjour As New Recordset
        Dim rsfoot As New Recordset
        Dim rsmjournal As New Recordset
        Dim rstrans As New Recordset
        Dim rspart As New Recordset
        Dim rsnarr As New Recordset

        ' ddt keeps the last day of the loop range, because cdt1 itself is advanced one day per
        ' pass.
        cdt = cdt1
        ddt = cdt2
        Dim rspcode As New Recordset
        ' With ALL_AC the cash book covers party 1 plus every account whose accounttype is 16;
        ' otherwise it covers party 1 alone.
        If ALL_AC = True Then
            sqlstr = "select party.pname,party.pcode from party where party.pcode=1 or party.accounttype=16"
        Else
            sqlstr = "select party.pname,party.pcode from party where party.pcode=1 "
        End If
        rspcode.Open(sqlstr, cnCon, adOpenStatic)

        If rspcode.RecordCount > 0 Then rspcode.MoveFirst()
        ' Each selected party code is appended to a comma list, so codes 1, 17 and 23 give
        ' "1,17,23", which is spliced unquoted into every IN clause below. Each party's
        ' ReturnBalance at cdt is added in, so Balance enters the grid as the combined opening
        ' balance.
        While rspcode.EOF = False
            If pcode = "" Then
                pcode = rspcode.Fields("PCODE").Value
            Else
                pcode = pcode & "," & rspcode.Fields("PCODE").Value
            End If
            Balance = Balance + ReturnBalance(rspcode.Fields("PCODE").Value, cdt, constring)
            rspcode.MoveNext()
        End While

        sqlstr = ""
        myform.Show()
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        Dim rsmno As New Recordset
        ' Money entries whose mno is the fromno of an adjustvalue row pointing to a TRANSFEROUT
        ' invoice with postinginaccount false are gathered here, so the money query can leave them
        ' out; the next block does the same for TRANSFERIN and the voucher query.
        sqlstr = "SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN transferout ON transferout.invno=adjustvalue.tono WHERE transferout.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFEROUT'"
        rsmno.Open(sqlstr, cnCon, adOpenStatic)
        If rsmno.RecordCount > 0 Then rsmno.MoveFirst()
        ' The list is seeded with '0', so the NOT IN list is never empty even when no row matches;
        ' each fromno is quoted with inner quotes doubled, giving for example '0','12','15'.
        t_no = "'0'"
        While rsmno.EOF = False
            If t_no = "" Then
                t_no = "'" & Replace("" & rsmno.Fields("FROMNO").Value, "'", "''") & "'"
            Else
                t_no = t_no & "," & "'" & Replace("" & rsmno.Fields("FROMNO").Value, "'", "''") & "'"
            End If
            rsmno.MoveNext()
        End While
        rsmno.Close()
        sqlstr = " SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN TRANSFERIN ON TRANSFERIN.invno=adjustvalue.tono WHERE TRANSFERIN.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFERIN'"
        rsmno.Open(sqlstr, cnCon, adOpenStatic)
        If rsmno.RecordCount > 0 Then rsmno.MoveFirst()
        t_no1 = "'0'"
        While rsmno.EOF = False
            If t_no1 = "" Then
                t_no1 = "'" & Replace("" & rsmno.Fields("FROMNO").Value, "'", "''") & "'"
            Else
                t_no1 = t_no1 & "," & "'" & Replace("" & rsmno.Fields("FROMNO").Value, "'", "''") & "'"
            End If
            rsmno.MoveNext()
        End While
        rsmno.Close()

        sqlstr = ""

        ' The query range comes from these strings, parsed with the invariant culture so the
        ' machine's regional settings do not change how they are read; it is separate from the
        ' cdt1 to cdt2 range the day loop uses.
        Dim dtFrom As Date = Date.Parse(p_Dt1.Trim(), System.Globalization.CultureInfo.InvariantCulture)
        Dim dtTo As Date = Date.Parse(p_Dt2.Trim(), System.Globalization.CultureInfo.InvariantCulture)

        ' Money rows sort by date, then party, then val(mno), so within one day entry 9 comes
        ' before entry 10; the day loop relies on the date order because it only ever moves each
        ' cursor forward.
        sqlstr = "select moneydetail.* from moneydetail where pcode  IN(" & pcode & ") and (mdate between ? and ?) AND MNO NOT IN(" & t_no & ") order by [mdate],[pcode],val(mno)"
        sqlstr = "select moneydetail.* from moneydetail where pcode  IN(" & pcode & ") and (mdate between ? and ?) AND MNO NOT IN(" & t_no & ") order by [mdate],[pcode],val(mno)"

        OpenWithDateRange(rsmon, sqlstr, cnCon, dtFrom, dtTo)
        sqlstr = "select voucherdetail.* from voucherdetail where pcode  IN(" & pcode & ") and (mdate between ? and ?)AND MNO NOT IN(" & t_no1 & ") order by [mdate],[pcode],val(mno)"
        OpenWithDateRange(rsvou, sqlstr, cnCon, dtFrom, dtTo)


        sqlstr = "select journaldetail.* from journaldetail where pcode  IN(" & pcode & ") and (mdate between ? and ?) order by [mdate],[pcode],val(mno)"
        OpenWithDateRange(rsjour, sqlstr, cnCon, dtFrom, dtTo)


        sqlstr = "select footerdetail.* from footerdetail where pcode  IN(" & pcode & ") and (mdate between ? and ?) order by [mdate],[pcode],val(mno)"
        OpenWithDateRange(rsfoot, sqlstr, cnCon, dtFrom, dtTo)

        ' Only mjournal rows with postinginaccount true are read, and they sort by mno as text, so
        ' within one date and party '10' comes before '9'.
        sqlstr = "select mjournaldetail.* from mjournaldetail where pcode  IN(" & pcode & ") and postinginaccount = true and (mdate between ? and ?) order by [mdate],[pcode],(mno)"
        sqlstr = "select mjournaldetail.* from mjournaldetail where pcode  IN(" & pcode & ") and postinginaccount = true and (mdate between ? and ?) order by [mdate],[pcode],(mno)"
        OpenWithDateRange(rsmjournal, sqlstr, cnCon, dtFrom, dtTo)
        On Error Resume Next

        ' Each count walks its recordset to EOF, with rsfoot and rsmjournal walked from wherever
        ' the open left them, which is why all five cursors are moved back to their first record
        ' before the grid is filled.
        mon = 0
        mon = rsmon.RecordCount
        If Val(mon) > 0 Then
            rsmon.MoveFirst()
            mon = 0
            While rsmon.EOF = False
                mon = mon + 1
                rsmon.MoveNext()
            End While
        End If

        vou = 0
        If rsvou.RecordCount > 0 Then

            vou = rsvou.RecordCount
            rsvou.MoveFirst()
            If Val(vou) > 0 Then
                While rsvou.EOF = False
                    vou = vou + 1
                    rsvou.MoveNext()
                End While
            End If
        End If

        jour = 0
        If rsjour.RecordCount > 0 Then
            jour = rsjour.RecordCount
            rsjour.MoveFirst()
            If Val(jour) > 0 Then
                While rsjour.EOF = False
                    jour = jour + 1
                    rsjour.MoveNext()
                End While
            End If
        End If

        fcab = 0
        fcab = rsfoot.RecordCount
        If Val(fcab) > 0 Then
            fcab = 0
            While rsfoot.EOF = False
                fcab = fcab + 1
                rsfoot.MoveNext()
            End While
        End If

        fjour = 0
        fjour = rsmjournal.RecordCount
        If Val(fjour) > 0 Then
            fjour = 0
            While rsmjournal.EOF = False
                fjour = fjour + 1
                rsmjournal.MoveNext()
            End While
        End If



        ' The grid gets nine columns and one fixed header row; row 1 holds the opening balance and
        ' entries start at row 2.
        With myform.MSHFlexGrid1
            .Rows = 2
            .set_Cols(9)
            .FixedCols = 0
            .Fixedrows = 1
        End With
        If rsmon.RecordCount > 0 Then rsmon.MoveFirst()
        If rsvou.RecordCount > 0 Then rsvou.MoveFirst()
        If rsjour.RecordCount > 0 Then rsjour.MoveFirst()
        If rsfoot.RecordCount > 0 Then rsfoot.MoveFirst()
        If rsmjournal.RecordCount > 0 Then rsmjournal.MoveFirst()

        'Title
        myform.Text = "Cash Book"
        ' When cdt1 equals h_cdt1 the title starts one day after cdt1, although the day loop still
        ' begins at cdt1 itself.
        If cdt1 = h_cdt1 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
            myform.Label3.Text = "Cash Book From " & cdt1.AddDays(1) & " To " & cdt2
        Else
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
            myform.Label3.Text = "Cash Book From " & cdt1 & " To " & cdt2
        End If
        colhead(1) = "Date"
        colhead(2) = "Particulars"
        colhead(3) = "No."
        colhead(4) = "Narration"
        colhead(5) = "Debit Amt. "
        colhead(6) = "Credit Amt."
        colhead(7) = "Balance "
        colhead(8) = "Address"
        colhead(9) = "City "


        ' colhead is filled from index 1, so header cell h takes colhead(h + 1) and index 0 is
        ' never set.
        For h = 0 To 8
            myform.MSHFlexGrid1.set_ColWidth((h), 1500)
            myform.MSHFlexGrid1.set_TextMatrix((0), (h), (colhead(h + 1)))
        Next h
        myform.MSHFlexGrid1.set_ColWidth((1), 3000)

        myform.MSHFlexGrid1.set_ColWidth((3), 3000)

        myform.MSHFlexGrid1.set_ColWidth((6), 2000)
        ' The three amount columns, 4 to 6, share one alignment and every text column gets the
        ' other.
        myform.MSHFlexGrid1.set_ColAlignment((0), (1))
        myform.MSHFlexGrid1.set_ColAlignment((1), (1))
        myform.MSHFlexGrid1.set_ColAlignment((2), (1))
        myform.MSHFlexGrid1.set_ColAlignment((3), (1))
        myform.MSHFlexGrid1.set_ColAlignment((4), (7))
        myform.MSHFlexGrid1.set_ColAlignment((5), (7))
        myform.MSHFlexGrid1.set_ColAlignment((6), (7))
        myform.MSHFlexGrid1.set_ColAlignment((7), (1))
        myform.MSHFlexGrid1.set_ColAlignment((8), (1))

        myform.MSHFlexGrid1.set_ColWidth((7), 3000)
        myform.MSHFlexGrid1.set_ColWidth((8), 1500)
        vis = 1
        h = 0
        cr = 0
        dr = 0
        fhead = 0
        vis = 2
        myform.MSHFlexGrid1.set_TextMatrix((1), (1), ("Op. Bal."))

        ' Balances print as a positive figure with a side: a balance of -250.5 shows as 250.50 Cr,
        ' and zero shows as 0.00 Dr.
        If Balance >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix((1), (6), Format(Balance, "########0.00") & " Dr")
        ElseIf Balance < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix((1), (6), Format(Balance * (-1), "########0.00") & " Cr")
        End If


        vis = 2
        ' Rows is kept one beyond vis, so the row about to be written already exists; each written
        ' row is followed by another Rows increment.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' One pass per calendar day from cdt1 through cdt2 inclusive; a day with no entries adds
        ' no row.
        While cdt1 <= ddt
            ' With letterformat 0 a progress dialog is opened on the first day and checked on
            ' every pass. Whenever pmsProcessStatus returns True, the dialog and connection are
            ' closed and the method returns, leaving the grid as filled so far.
            If letterformat = 0 Then
                xs = xs + 1
                v = xs
                prnstring = "Cash Book New From  " & cdt1 & " To " & cdt2
                If Val(v) = 1 Then
                    rcr = pmsSetProcess("Please Wait !!! Preparing Report.....", prnstring)
                Else
                    If pmsProcessStatus(rcr, prnstring) Then
                        pmsCloseProcess(rcr)
                        If cnCon.State = 1 Then
                            cnCon.Close()
                        End If
                        Exit Sub
                    End If
                End If
                If pmsProcessStatus(rcr, "") Then
                    pmsCloseProcess(rcr)
                    If cnCon.State = 1 Then
                        cnCon.Close()
                    End If
                    Exit Sub
                End If
            End If
            drtot = 0
            crtot = 0
            crdr = " "
            vrn = " "
            ' The four sources are taken in a fixed order each day, so money entries are listed
            ' first, then voucher, journal and mjournal. vrn prefixes the number column, crdr
            ' names the detail table searched for the opposite line, and tempstring names the
            ' table read for the narration.
            For i = 1 To 4
                rstemp = Nothing
                rstemp = New Recordset


                If (i = 1) Then
                    rstemp = rsmon
                    vrn = "MRT-"
                    crdr = "moneydetail"
                    tempstring = "[money]"
                ElseIf (i = 2) Then
                    rstemp = rsvou
                    vrn = "VHR-"
                    crdr = "voucherdetail"
                    tempstring = "voucher"
                ElseIf (i = 3) Then
                    rstemp = rsjour
                    vrn = "JRL-"
                    crdr = "journaldetail"
                    tempstring = "journal"
                ElseIf (i = 4) Then
                    If rstemp.State = 1 Then
                        rstemp.Close()
                    End If
                    rstemp = rsmjournal
                    vrn = ""
                    crdr = "mjournaldetail"
                    tempstring = "mjournal"

                End If
                ' Rows with mdate at or before the current day are consumed and stamped with that
                ' day, and the cursor is left on the first later row for a coming day. Example:
                ' money rows dated on days 1, 1 and 3 give two rows on day 1, none on day 2 and
                ' one on day 3. A row dated before cdt1 is shown under the first day.
                If rstemp.EOF = False Then
                    z = 0
                    While rstemp.Fields("mdate").Value <= cdt1
                        z = 1
                        myform.MSHFlexGrid1.set_TextMatrix((vis), (0), Format(cdt1, "dd/MM/yyyy"))

                        v = rsmon.AbsolutePosition
                        coln = myform.MSHFlexGrid1.get_TextMatrix(vis, 0)
                        ' A CR row takes its counter-party from the DR line of the same mno, the
                        ' first by autoinc. Credits lower the balance, and cr and crtot are added
                        ' even when details are hidden, so totals do not depend on Ca_CrDetail.
                        If UCase(rstemp.Fields("acctype").Value) = "CR" Then
                            'get the debitvalue of money
                            If rstrans.State = 1 Then
                                rstrans.Close()
                            End If
                            sqlstr = "select " & crdr & ".pcode from " & crdr & " where mno ='" & Replace(LTrim((rstemp.Fields("mno").Value)), "'", "''") & "' and UCASE(acctype) = 'DR' order by autoinc"
                            rstrans.Open(sqlstr, cnCon, adOpenStatic)
                            cr = cr + rstemp.Fields("cramount").Value
                            crtot = crtot + rstemp.Fields("cramount").Value
                            Balance = Balance - rstemp.Fields("cramount").Value
                            If Ca_CrDetail = True Then
                                ' A shown credit row puts prefix plus mno under No., the header
                                ' table's narration under Narration, and the first opposite
                                ' party's name, address and city under Particulars, Address and
                                ' City. The amount goes under Credit, followed by the balance
                                ' after this entry.
                                myform.MSHFlexGrid1.set_TextMatrix((vis), (2), (vrn & LTrim((rstemp.Fields("mno").Value))))
                                sqlstr = "select narration from " & tempstring & " where mno ='" & Replace("" & rstemp.Fields("mno").Value, "'", "''") & "'"
                                rsnarr.Open(sqlstr, cnCon, adOpenStatic)
                                If rsnarr.RecordCount > 0 Then
                                    If Not IsDBNull(rsnarr.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix((vis), (3), (rsnarr.Fields("narration").Value))
                                    End If
                                End If
                                rsnarr.Close()
                                'particulars
                                sqlstr = "SELECT PARTY.PNAME,address1,city  FROM PARTY WHERE PCODE IN (" & rstrans.Fields("pcode").Value & ")"
                                rspart.Open(sqlstr, cnCon, adOpenStatic)
                                If rspart.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (1), (rspart.Fields("pname").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (7), (rspart.Fields("address1").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (8), (rspart.Fields("city").Value))
                                End If
                                rspart.Close()
                                myform.MSHFlexGrid1.set_TextMatrix((vis), (4), (" "))
                                myform.MSHFlexGrid1.set_TextMatrix((vis), (5), (Format((rstemp.Fields("cramount").Value), "########0.00")))
                                If Balance >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format(Balance, "########0.00") & " Dr."))
                                ElseIf Balance < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format((Balance * (-1)), "########0.00") & " Cr."))
                                End If
                                vis = vis + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                        ElseIf UCase(rstemp.Fields("acctype").Value) = "DR" Then
                            'get the creditvalue
                            If rstrans.State = 1 Then
                                rstrans.Close()
                            End If
                            ' A DR row mirrors the CR branch: its counter-party is the first CR
                            ' line of the same mno by autoinc, the debit raises Balance, and dr
                            ' and drtot grow even when DrDetail hides the row.
                            sqlstr = "select " & crdr & ".pcode from " & crdr & " where mno ='" & Replace(LTrim((rstemp.Fields("mno").Value)), "'", "''") & "' and UCASE(acctype) = 'CR' order by autoinc"
                            rstrans.Open(sqlstr, cnCon, adOpenStatic)
                            dr = dr + rstemp.Fields("dramount").Value
                            drtot = drtot + rstemp.Fields("dramount").Value
                            Balance = Balance + rstemp.Fields("dramount").Value
                            If DrDetail = True Then
                                myform.MSHFlexGrid1.set_TextMatrix((vis), (2), (vrn & LTrim((rstemp.Fields("mno").Value))))
                                sqlstr = "select narration from " & tempstring & " where mno ='" & Replace("" & rstemp.Fields("mno").Value, "'", "''") & "'"
                                rsnarr.Open(sqlstr, cnCon, adOpenStatic)
                                If rsnarr.RecordCount > 0 Then
                                    If Not IsDBNull(rsnarr.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix((vis), (3), (rsnarr.Fields("narration").Value))
                                    End If
                                End If
                                rsnarr.Close()
                                'particulars
                                sqlstr = ""
                                sqlstr = "SELECT PARTY.PNAME,address1,city FROM PARTY WHERE PCODE IN (" & rstrans.Fields("pcode").Value & ")"
                                rspart.Open(sqlstr, cnCon, adOpenStatic)
                                If rspart.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (1), (rspart.Fields("pname").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (7), (rspart.Fields("address1").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (8), (rspart.Fields("city").Value))
                                End If
                                rspart.Close()
                                myform.MSHFlexGrid1.set_TextMatrix((vis), (5), (" "))
                                ' Debit amounts go to column 4 and column 5 is blanked, the
                                ' reverse of a credit row.
                                myform.MSHFlexGrid1.set_TextMatrix((vis), (4), (Format((rstemp.Fields("dramount").Value), "########0.00")))
                                If Balance >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format(Balance, "########0.00") & " Dr."))
                                ElseIf Balance < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format((Balance * (-1)), "########0.00") & " Cr."))
                                End If
                                vis = vis + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                        End If
                        ' The EOF test after MoveNext is what ends the walk on the last record;
                        ' without it the While condition would read mdate with no current record.
                        rstemp.MoveNext()
                        If rstemp.EOF = True Then
                            Exit While
                        End If
                    End While
                End If
            Next i
            ' With credit details hidden, the day's credits collapse into one Day Total row under
            ' Credit. It carries the balance after all of that day's entries, so with an opening
            ' of 1000 Dr, debits of 300 and credits of 500, the row shows 500.00 and 800.00 Dr.
            If Ca_CrDetail = False And crtot > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix((vis), (0), Format(cdt1, "dd/MM/yyyy"))
                myform.MSHFlexGrid1.set_TextMatrix((vis), (1), ("Day Total "))
                myform.MSHFlexGrid1.set_TextMatrix((vis), (5), Format(crtot, "########0.00"))
                If Balance >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format(Balance, "########0.00") & " Dr."))
                ElseIf Balance < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format((Balance * (-1)), "########0.00") & " Cr."))
                End If
                vis = vis + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            ' The debit day total follows the credit one and repeats the same end-of-day balance;
            ' a side with no amount that day writes no total row.
            If DrDetail = False And drtot > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix((vis), (0), Format(cdt1, "dd/MM/yyyy"))
                myform.MSHFlexGrid1.set_TextMatrix((vis), (1), ("Day Total "))
                myform.MSHFlexGrid1.set_TextMatrix((vis), (4), Format(drtot, "########0.00"))
                If Balance >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format(Balance, "########0.00") & " Dr."))
                ElseIf Balance < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format((Balance * (-1)), "########0.00") & " Cr."))
                End If
                vis = vis + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            End If
            cdt1 = cdt1.AddDays(1)
        End While
        ' vis is advanced once more before the totals, which leaves one blank row between the last
        ' day and the Total row.
        vis = vis + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix((vis), (1), ("Total :"))
        ' dr and cr cover every entry in the loop range, whether shown or not, and the last
        ' balance is the opening balance plus all debits minus all credits, for example 1000 + 300
        ' - 500 = 800 Dr.
        myform.MSHFlexGrid1.set_TextMatrix((vis), (4), Format(dr, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix((vis), (5), Format(cr, "########0.00"))
        If Balance >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format(Balance, "########0.00") & " Dr."))
        ElseIf Balance < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix((vis), (6), (Format((Balance * (-1)), "########0.00") & " Cr."))
        End If
        ' The progress handle is closed here, and the log receives the form title and at most the
        ' first 200 characters of the report heading.
        pmsCloseProcess(rcr)
        WriteUserlog((myform.Text), (Mid(myform.Label3.Text, 1, 200)), "", "")
        If cnCon.State = 1 Then
            cnCon.Close()
        End If
    End Sub

    ''' <summary>
    ''' Binds the two dates to the ? markers in the order they appear, fromDate first and toDate
    ''' second. Every query passed in must therefore place the from marker before the to marker and
    ''' contain no other markers. The caller's Recordset object is opened in place, so the rows are
    ''' read through the variable the caller passed.
    ''' </summary>
    Private Sub OpenWithDateRange(ByVal rsTarget As Recordset, ByVal sql As String, ByVal cn As ADODB.Connection, ByVal fromDate As Date, ByVal toDate As Date)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        cmd.CommandType = CommandTypeEnum.adCmdText
        cmd.Parameters.Append(cmd.CreateParameter("pFrom", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, , fromDate))
        cmd.Parameters.Append(cmd.CreateParameter("pTo", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, , toDate))
        rsTarget.Open(cmd, , adOpenDynamic)
    End Sub
End Class
