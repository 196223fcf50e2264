Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Math
Imports ADODB


Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Builds an income and expense report as rows in temp1, with expense bills also copied to
    ''' temp3, and returns crptdic holding the date range and a print flag. Rows are written group
    ''' by group, and each group's label starts with a running number kept in pmdb. Later groups
    ''' read earlier ones back from temp1 by their exact label, for example the differences read
    ''' Collection (Net) and Total Expense, so the groups must keep this order. The user picks bill
    ''' series and voucher types through SK_FrmCusparty before any table is changed.
    ''' </summary>
    Public Function MR_IncomeExpense(ByVal constring As String)

        ' A connection that cannot open, report tables that cannot be emptied or an expense bill
        ' query that cannot run stop the report and are passed on to the caller, with the culture
        ' set back. Other failing statements are skipped.
        On Error GoTo 0
        Dim errlog As New clsPmsErrorLog
        Dim pmycon As New ADODB.Connection
        pmycon.Open(constring)
        On Error Resume Next

        Dim SSQLs, Ssqlext, ssql_jn, PSql As String
        Dim prcnt1 As Integer
        Dim seral, pmFromDate, pmToDate, ssql1 As String
        Dim BillValue As Date
        Dim mjournal_rst As New ADODB.Recordset
        Dim pmofvouchercursor As New ADODB.Recordset
        Dim companycursor As New ADODB.Recordset
        Dim pmseries As New ADODB.Recordset
        Dim pmparty As New ADODB.Recordset
        Dim pmother As New ADODB.Recordset
        Dim pmother2 As New ADODB.Recordset

        Dim pmDatFrom, PmDatTo, pmdateflag As Object
        Dim pmofsercnt, sercnt5, sercaption, serwidth, seralign, SSql5, pmrcnt2, pmrcnt3, pmstitle As Object
        Dim pmdbplusval, rowno, procnt, linv, sercnt2, pmpcamt, pmoflegcnt As Object
        Dim pmsaleword, pmsaleword_ot, pmstep1, pmstep, pmstep2, ppmstep, pm_prg_cnt, pmseri, pm_prg_label_cnt As Object
        Dim procflag, type_of_srch, pmcnt1, pmopdbcnt, cntr, labellist, serieslist As Object
        Dim pmsalesql, ssqlserde, ssql3, openingbal_rst, rowsql, mjournal_cnt As Object
        Dim rowlabel, pmgross_string, invdate, pmdb, secquoted, secprefix, mjournalcnt As Object
        Dim pmray3, pmray4, pmray5, pmdataflag1, pmray, pmbillno, pmremarks1, mop, mopno, payval As Object
        Dim mjournal_joins, journal_joins2, pmpayamt, psql5, pmcronmop, pmcronmopno As Object
        Dim pmray1, pmray2, pmray6, pmray7 As Object

        Dim pmqueryf1 As String
        ' Column 0 holds a series prefix as an SQL literal, wrapped in quotes with inner quotes
        ' doubled, and column 1 holds the series name with quotes doubled. There is one row per
        ' series the report covers, in grid order, and each series loop below walks these rows by
        ' index.
        Dim SeriesValue(,) As String
        Dim chkprnt1 As Boolean
        ' A nullable date, so an insert can write NULL into ddate1 or ddate2 when HasValue is
        ' False instead of a made-up date.
        Dim pmbilldt As Date?
        Dim pmoflcnt As Integer
        Dim Rspmrecord As ADODB.Recordset

        cdt1 = pmDatFrom
        cdt2 = PmDatTo

        ' When pmdateflag reads as False, the company table supplies the range whenever either end
        ' is not a date or is the bare time value 12:00:00 AM. Both cases count as "no date
        ' given".
        If pmdateflag = False Then
            Rspmrecord = New ADODB.Recordset
            PSql = "SELECT yearfrom, yearto,prefix From company"
            Rspmrecord.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                ' Both ends come from the company's yearfrom and yearto, and h_cdt1 also takes
                ' yearfrom.
                cdt1 = CDate(Rspmrecord.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(Rspmrecord.Fields("yearto").Value)
                cdt1.AddDays(1)
                h_cdt1 = CDate(Rspmrecord.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = pmDatFrom
                cdt2 = PmDatTo
            End If
            Rspmrecord.Close()

            ' A return of 5 from Sk_CallDateDialog ends the report at once: the connection is
            ' closed and the function exits with its default return of Nothing, before any table
            ' has been emptied.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                pmycon.Close()
                Exit Function
            End If
        Else
            ' With the flag set, the dialog is shown only when one end of the range is unset;
            ' otherwise the range is kept as given.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    pmycon.Close()
                    Exit Function
                End If
            End If
        End If

        ' The range is also held as month-first text, because every #...# literal in the SQL below
        ' is read by Access month first. For example, 5 April 2024 becomes 04/05/2024. pmDatFrom
        ' and PmDatTo keep the range as dates.
        pmFromDate = Format(cdt1, "MM/dd/yyyy")
        pmToDate = Format(cdt2, "MM/dd/yyyy")
        pmDatFrom = cdt1
        PmDatTo = cdt2

        pmqueryf1 = ""
        pmofsercnt = 0

        Ssqlext = "select seriesname,SeriesDese from billseries where BillType='SALE'"
        pmseries = Nothing
        pmseries = New ADODB.Recordset
        ' pmseries lists every SALE bill series. Its cursor is moved one step per chosen series in
        ' the sale and collection loops, which also stop when it reaches its end.
        pmseries.Open(Ssqlext, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        sercnt5 = 0

        ' sercnt5 is the last array index, RecordCount minus one. With no series it stays 0 after
        ' the message, so the ReDim below still gives one row.
        If pmseries.State = 1 Then
            If pmseries.RecordCount > 0 Then
                sercnt5 = pmseries.RecordCount - 1
            Else
                MsgBox("Series Description Is Not Defined." & vbNewLine & "Plz Define And Try The Report Again!!")
            End If
        End If

        ' This sizing holds only until the real selection is known; SeriesValue is sized again,
        ' and cleared, once the grid has been read.
        ReDim SeriesValue(sercnt5, 1)

        ' SSQLs lists the series with a non-empty description for the first selection grid, and
        ' Ssqlext, built below, gives the voucher type list for the second.
        SSQLs = "select SeriesDese,seriesname from billseries where BillType='SALE' and  SeriesDese<>''"

        sercaption = "Select SeriesName:"

        serwidth = "3600"
        seralign = "1"

        Ssqlext = "SELECT distinct mjournal.Type from mjournal where mjournal.mdate "

        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        mjournal_rst.Open(Ssqlext, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        ' Each distinct mjournal type is joined into one comma list; for example, types Exp and
        ' Misc give "Exp,Misc". "Journal" is always appended last, so the list passed on is never
        ' empty.
        If mjournal_rst.RecordCount > 0 Then
            Do While Not mjournal_rst.EOF
                If pmqueryf1 = "" Then
                    pmqueryf1 = mjournal_rst.Fields("Type").Value.ToString
                Else
                    pmqueryf1 = pmqueryf1 & "," & mjournal_rst.Fields("Type").Value.ToString
                End If
                mjournal_rst.MoveNext()
            Loop
        End If

        If pmqueryf1 <> "" Then
            Ssqlext = pmqueryf1 & ",Journal"
        Else
            Ssqlext = "Journal"
        End If

        SSql5 = "Type:"
        pmrcnt2 = "3000"
        pmrcnt3 = "1"
        pmstitle = "Select Voucher Type "

        ' After this call the report reads all its choices from SK_FrmCusparty: MSHFlexGrid1 for
        ' bill series, MSHFlexGrid2 for voucher types, and the cbCheckReject box.
        Call Sk_LoadCusparty(SSQLs, 0, sercaption, serwidth, seralign, 1, pmycon, 0, "", "", Ssqlext,
                                1, SSql5, pmrcnt2, pmrcnt3, 1, pmycon,
                                 "", 0, "", "", "",
                                  0, Nothing, "", 0, "",
                                   "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked reject box closes the connection and exits with Nothing, so no table is
        ' touched.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            pmycon.Close()
            Exit Function
        End If

        pmdbplusval = 0

        ' Rows is 1 when the grid holds only its header row, so there is no series to report and
        ' the function exits with Nothing.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If


        ' This counts grid rows whose column 1 is 1, which are the picked series. If none is
        ' picked, the next loop counts every data row, so the report then covers all series. For
        ' example, 4 data rows with none picked give pmdbplusval 4.
        For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 1) = 1 Then
                procnt = procnt + 1
                pmdbplusval = pmdbplusval + 1
            End If
        Next

        If pmdbplusval = 0 Then
            For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                procnt = procnt + 1
                pmdbplusval = pmdbplusval + 1
            Next
        End If


        ' SeriesValue gets one row per counted series, index 0 to count minus 1. pmofsercnt keeps
        ' that last index and bounds every series loop below. pmdbplusval is reset so it can serve
        ' as the fill index.
        ReDim SeriesValue(pmdbplusval - 1, 1)
        pmofsercnt = pmdbplusval - 1

        pmdbplusval = 0

        ' Fills SeriesValue in grid order from column 3, the prefix, and column 2, the name. For
        ' example, the prefix O'K becomes 'O''K', which can go straight into an SQL IN list.
        For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 1) = 1 Then
                linv = Len(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 3))
                SeriesValue(pmdbplusval, 0) = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 3), "'", "''") & "'"
                SeriesValue(pmdbplusval, 1) = Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 2), "'", "''")
                procnt = procnt + 1
                pmdbplusval = pmdbplusval + 1
            End If
        Next

        ' When nothing was picked, every row is filled the same way. This matches the all-rows
        ' count above, so the array is filled exactly.
        If pmdbplusval = 0 Then

            For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                linv = Len(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 3))
                SeriesValue(pmdbplusval, 0) = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 3), "'", "''") & "'"
                SeriesValue(pmdbplusval, 1) = Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(rowno), 2), "'", "''")
                procnt = procnt + 1
                pmdbplusval = pmdbplusval + 1
            Next
        End If

        seral = ""

        sercnt2 = 0
        pmpcamt = 0
        pmoflegcnt = 0
        prcnt1 = 0

        ' sercnt2 is the number of data rows in MSHFlexGrid2. The last row is handled apart from
        ' the rest: the loops stop at Rows minus 2, and only the last row's column 1 sets pmpcamt.
        sercnt2 = Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1)

        If sercnt2 > 1 Then
            ' Each picked row's column 2, trimmed and quoted, is added to seral; for example, Exp
            ' and Misc give 'Exp','Misc'. seral fills the mjournal.type IN lists, and pmoflegcnt 1
            ' lets the mjournal queries join the expense groups.
            For rowno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 2

                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(rowno), 1) = 1 Then
                    pmoflegcnt = 1
                    If seral = "" Then
                        seral = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(rowno), 2))), "'", "''") & "'"
                    Else
                        seral = seral & "," & "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(rowno), 2))), "'", "''") & "'"
                    End If

                    procnt = procnt + 1
                    prcnt1 = prcnt1 + 1

                End If

            Next

            ' If no other row was picked and the last row is not picked either, every other row
            ' goes into seral and both pmoflegcnt and pmpcamt are set, so both the mjournal and
            ' the journal parts run. The test inside this loop reads the last row's flag, not the
            ' current row's.
            If prcnt1 = 0 Then
                For rowno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 2

                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1), 1) = 0 Then
                        If seral = "" Then
                            seral = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(rowno), 2))), "'", "''") & "'"
                        Else
                            seral = seral & "," & "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(rowno), 2))), "'", "''") & "'"
                        End If

                        procnt = procnt + 1
                    End If

                Next

                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1), 1) = 0 Then
                    pmoflegcnt = 1
                    pmpcamt = 1
                End If

            End If

        End If

        ' A picked last row sets pmpcamt, which adds the journal and journaldetail queries to the
        ' expense groups, whatever else was picked.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1), 1) = 1 Then
            pmpcamt = 1
        End If

        ' chkprnt1 stays False and is returned under key "3". The form is closed only after both
        ' grids and the reject box have been read; nothing reads it after this.
        chkprnt1 = False
        SK_FrmCusparty.Close()

        ' The amounts go into the SQL and through Val as text, so the report runs with a decimal
        ' point whatever the culture writes, and the culture is set back at its end.
        Dim savedCulture As System.Globalization.CultureInfo = SK_SetDecimalPoint()

        On Error GoTo IncomeExpenseErr
        ' Every row in temp1 after this point comes from this run. temp3 is emptied separately,
        ' just before the expense bill group that fills it.
        ssql1 = "delete from temp1"
        pmycon.Execute(ssql1)
        ssql1 = "delete from temp333"
        pmycon.Execute(ssql1)
        On Error Resume Next

        ssql1 = ""

        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        mjournal_rst.Open("Select * From Parameter", pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        ' The Parameter word plus "-" becomes an SQL literal that is joined in front of invno with
        ' +. For example, the word INV and bill 105 show as INV-105, with any quotes in the word
        ' doubled. An empty word gives '' so the number stands alone. Only the first Parameter row
        ' is read.
        If mjournal_rst.Fields("SaleReportWord").Value.ToString <> "" Then
            pmsaleword = "'" & Replace(mjournal_rst.Fields("SaleReportWord").Value.ToString, "'", "''") & "-'"
        Else
            pmsaleword = "''"
        End If
        ' The same rule gives the word shown in front of Transferout bill numbers.
        If mjournal_rst.Fields("ToutReportWord").Value.ToString <> "" Then
            pmsaleword_ot = "'" & Replace(mjournal_rst.Fields("ToutReportWord").Value.ToString, "'", "''") & "-'"
        Else
            pmsaleword_ot = "''"
        End If

        If Not IsNothing(mjournal_rst) Then
            If mjournal_rst.State = 1 Then
                mjournal_rst.Close()
            End If
            mjournal_rst = Nothing
        End If

        pmstep1 = 1000

        ' pmstep2 starts empty and becomes 1 under Option Strict Off, so ppmstep is 1 and
        ' pmsSetProcess is called. Its return, pmseri, is then passed to pmsProcessStatus and
        ' pmsCloseProcess.
        pmstep = pmstep + 1
        pmstep2 = pmstep2 + 1
        ppmstep = pmstep2

        pm_prg_cnt = "Income And Expense Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        If Val(ppmstep) = 1 Then
            pmseri = pmsSetProcess("Please Wait !!! Preparing Report.....", pm_prg_cnt)
        End If

        pm_prg_label_cnt = "Gathering Information....."

        ' procflag 1 and type_of_srch 0 decide which bill queries are joined in each series pass.
        ' With these values only pmsalesql and ssqlserde are used. pmcnt1 0 means the opening
        ' balance rows are added only if pmcnt1 is set to 1.
        procflag = 1
        type_of_srch = 0
        pmcnt1 = 0

        pmopdbcnt = 1
        ' pmopdbcnt is the number of series rows, UBound plus one. The group that follows the
        ' series is numbered one past it.
        pmopdbcnt = UBound(SeriesValue, 1) + 1

        cntr = 0
        labellist = ""
        serieslist = ""

        ' This makes one pass per chosen series and stops early if pmseries runs out first. Each
        ' pass writes that series' sale rows to temp1 under its own label.
        While cntr <= pmofsercnt And Not pmseries.EOF
            ' linv is the raw prefix length: the outer quotes are cut and doubled quotes undone.
            ' For example, 'O''K' becomes O'K with length 3, so Left(Sale.Invno,3) is compared
            ' with the prefix.
            linv = Len(Replace(Mid(SeriesValue(cntr, 0), 2, Len(SeriesValue(cntr, 0)) - 2), "''", "'"))

            ' A blank prefix has linv 0. Then no series filter is used: BSeries becomes 'BLANK'
            ' and every sale in range is taken.
            If Val(linv) > 0 Then

                ' pmsalesql keeps only sales in range whose party pcode is 0, while ssqlserde
                ' keeps all sales of the series in range. Combined with UNION, a row that appears
                ' in both is written once. ssql3 does the same for Transferout, using
                ' pmsaleword_ot.
                pmsalesql = "SELECT " & "Left(Sale.Invno," & linv & ") As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks " _
                & "FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Party.Pcode =0 And Left(Sale.Invno," & linv & ") In (" & SeriesValue(cntr, 0) & ")"

                ssqlserde = "SELECT " & "Left(Sale.Invno," & linv & ") As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks " _
                & "FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "#  And Left(Sale.Invno," & linv & ") In (" & SeriesValue(cntr, 0) & ")"

                ssql3 = "SELECT " & "Left(Transferout.Invno," & linv & ") As BSeries,district.districtname As district, " & pmsaleword_ot & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,Transferout.Gross As Gross, " _
                & "Transferout.Paid As paid, Transferout.remarks As Remarks " _
                & "FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "#  And Left(Transferout.Invno," & linv & ") In (" & SeriesValue(cntr, 0) & ")"

            Else
                pmsalesql = "SELECT " & "'BLANK' As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks " _
                & "FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Party.Pcode =0 "

                ssqlserde = "SELECT " & "'BLANK' As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks " _
                & "FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "#  "

                ssql3 = "SELECT " & "'BLANK' As BSeries,district.districtname As district, " & pmsaleword_ot & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,Transferout.Gross As Gross, " _
                & "Transferout.Paid As paid, Transferout.remarks As Remarks " _
                & "FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# "

            End If


            ' ssql_jn lists journal and mjournal debit lines in range, tagged JRN and MJRN, with
            ' the same 13 columns as the bill queries. It joins the union only when type_of_srch
            ' is 1.
            ssql_jn = "select 'JRN' As BSeries,district.districtname,journal.mno as invno,LEN(journal.mno) as linv, journal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city" _
            & ",journal.mopdate AS DUEDATE,journaldetail.dramount as gross,journaldetail.paid as paid, journal.narration as remarks" _
            & " from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on party.pcode=journaldetail.pcode)left join district on district.districtno=party.partydistrict)where " _
            & " journal.Mdate Between #" & pmFromDate & "# And #" & pmToDate & "#  " _
            & " union select 'MJRN' As BSeries,district.districtname,mjournal.mno as invno,LEN(mjournal.mno) as linv, mjournal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city" _
            & ",mjournal.mopdate AS DUEDATE,mjournaldetail.dramount as gross,mjournaldetail.paid as paid, mjournal.narration as remarks" _
            & " from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on party.pcode=mjournaldetail.pcode)left join district on district.districtno=party.partydistrict)where " _
            & " mjournal.Mdate Between #" & pmFromDate & "# And #" & pmToDate & "# "

            ' Distribution opening balances with dramount above 0 are added to pmsalesql. With a
            ' non-blank prefix they are limited to that series, and only when openingbalance has a
            ' row for it.
            If pmcnt1 = 1 Then
                If Val(linv) > 0 Then
                    PSql = "Select SeriesName From openingbalance where SeriesName in(" & SeriesValue(cntr, 0) & ") "
                    openingbal_rst = Nothing
                    openingbal_rst = New ADODB.Recordset
                    openingbal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

                    If openingbal_rst.RecordCount > 0 Then
                        pmsalesql = pmsalesql & " UNION " & "SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, " _
                            & "party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, " _
                            & "Openingbalance.duedate AS duedate,Openingbalance.dramount As Gross, Openingbalance.paid AS Paid, " _
                            & "Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = " _
                            & "party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))   And Openingbalance.Type = 'Distribution' AND OPENINGBALANCE.SERIESNAME IN(" & SeriesValue(cntr, 0) & ")"
                    End If

                Else
                    pmsalesql = pmsalesql & " UNION " & "SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, " _
                       & "party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, " _
                       & "Openingbalance.duedate AS duedate,Openingbalance.dramount As Gross, Openingbalance.paid AS Paid, " _
                       & "Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = " _
                       & "party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))   And Openingbalance.Type = 'Distribution'"

                End If

            End If

            ' openingbal_rst is closed and cleared on each pass, so one series' cursor is never
            ' reused for the next.
            If Not IsNothing(openingbal_rst) Then
                If openingbal_rst.State = 1 Then
                    openingbal_rst.Close()
                End If
                openingbal_rst = Nothing
            End If

            ' Every part has the same 13 columns in the same order, which UNION needs. Sorting by
            ' series, date, number length and number puts shorter bill numbers first on a date, so
            ' bill 9 comes before bill 10.
            If procflag = 1 Then
                If type_of_srch = 1 Then
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " UNION " & ssql_jn & " Order By BSeries,Invdate,Linv,Invno"
                Else
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " Order By BSeries,Invdate,Linv,Invno"
                End If
            ElseIf procflag = 2 Then
                If type_of_srch = 1 Then
                    rowsql = "" & pmsalesql & " UNION " & ssql3 & " UNION " & ssql_jn & " Order By BSeries,Invdate,Linv,Invno"
                Else
                    rowsql = "" & pmsalesql & " UNION " & ssql3 & " Order By BSeries,Invdate,Linv,Invno"
                End If
            ElseIf procflag = 3 Then
                If type_of_srch = 1 Then
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " UNION " & ssql3 & " UNION " & ssql_jn & " Order By BSeries,Invdate,Linv,Invno"
                Else
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " UNION " & ssql3 & " Order By BSeries,Invdate,Linv,Invno"
                End If
            End If
            mjournal_rst = Nothing
            mjournal_rst = New ADODB.Recordset
            mjournal_rst.Open(rowsql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)
            mjournal_cnt = mjournal_rst.RecordCount


            ' When pmsProcessStatus returns True, the report stops part way: the connection is
            ' closed, the culture is set back, and the function exits with Nothing. temp1 keeps
            ' the rows already written.
            If pmsProcessStatus(pmseri, "") Then
                pmycon.Close()
                System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                Exit Function
            End If

            If SeriesValue(cntr, 0) <> "" Then
                If mjournal_rst.State = 1 Then
                    If mjournal_rst.RecordCount > 0 Then
                        If labellist = "" Then
                            ' The label is "'0", the series position, the name and "'"; for
                            ' example, series 2 named Retail gives '02Retail'. This quoted form is
                            ' collected in labellist for the IN lists of Total Sale and Total
                            ' Receivable, and is pasted into the insert as a literal.
                            labellist = "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                            serieslist = "'" & SeriesValue(cntr, 1) & "'"
                        Else
                            labellist = labellist & "," & "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                            serieslist = serieslist & "," & "'" & SeriesValue(cntr, 1) & "'"
                        End If

                        ' Each bill gives one temp1 row: dstring is the label, ddate1 the bill
                        ' date, dstring1 the month text such as Apr 24, and ddouble the gross
                        ' amount.
                        Do While Not mjournal_rst.EOF

                            rowlabel = "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                            pmgross_string = mjournal_rst.Fields("Gross").Value.ToString
                            BillValue = CDate(mjournal_rst.Fields("Invdate").Value.ToString)
                            invdate = Format(mjournal_rst.Fields("Invdate").Value, "MMM yy")
                            ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values (" & rowlabel & ",'" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                            pmycon.Execute(ssql1)

                            mjournal_rst.MoveNext()
                        Loop
                    Else
                        ' A series with no bills still goes into labellist and gets one row with
                        ' amount 0 and no month, so every series label has at least one row in
                        ' temp1.
                        If labellist = "" Then
                            labellist = "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                            serieslist = "'" & SeriesValue(cntr, 1) & "'"
                        Else
                            labellist = labellist & "," & "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                            serieslist = serieslist & "," & "'" & SeriesValue(cntr, 1) & "'"
                        End If
                        rowlabel = "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                        pmgross_string = 0
                        BillValue = Nothing
                        invdate = ""
                        ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values (" & rowlabel & ",'" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                        pmycon.Execute(ssql1)
                    End If
                End If
            Else
                If labellist = "" Then
                    labellist = "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                    serieslist = "'" & SeriesValue(cntr, 1) & "'"
                Else
                    labellist = labellist & "," & "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                    serieslist = serieslist & "," & "'" & SeriesValue(cntr, 1) & "'"
                End If
                rowlabel = "'0" & cntr + 1 & SeriesValue(cntr, 1) & "'"
                pmgross_string = 0
                BillValue = Nothing
                invdate = ""
                ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values (" & rowlabel & ",'" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)
            End If


            If mjournal_rst.State = 1 Then
                mjournal_rst.Close()
            End If

            ' cntr and the pmseries cursor move together, so the EOF test in the loop condition
            ' counts the same passes as cntr.
            cntr = cntr + 1

            pmseries.MoveNext()

        End While

        ' Total Sale is numbered one past the series; for example, three series labelled 01 to 03
        ' make it 04.
        pmdb = pmopdbcnt + 1

        secquoted = ""
        secprefix = ""
        ' A number of 9 or less gets a leading 0 so that every label starts with two digits: pmdb
        ' 4 gives secquoted '04 and secprefix 04, and pmdb 12 gives '12 and 12. secquoted opens an
        ' SQL text literal that the label text closes.
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If

        ' This sums the temp1 rows under the series labels, per date. Grouping by dstring as well
        ' gives one row per series and date, all under the label '04Total Sale (In Net)' in the
        ' three-series example.
        PSql = "Select ddate1 as invdate," & secquoted & "Total Sale (In Net)' as party,sum(ddouble) as Gross from temp1 where dstring in(" & labellist & ") group by ddate1,dstring"
        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = mjournal_rst.RecordCount

        If mjournalcnt > 0 Then

            Do While Not mjournal_rst.EOF

                ' rowlabel already holds the full label text from the query, so the insert only
                ' wraps it in quotes. On these rows dstring1 holds day text, dd/MM/yy, not month
                ' text.
                rowlabel = mjournal_rst.Fields("party").Value
                pmgross_string = mjournal_rst.Fields("Gross").Value.ToString
                BillValue = mjournal_rst.Fields("invdate").Value.ToString
                invdate = Format(mjournal_rst.Fields("Invdate").Value, "dd/MM/yy")
                ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)

                mjournal_rst.MoveNext()
            Loop
        Else
            ' With no sale rows at all, a single zero row keeps the Total Sale label in temp1.
            rowlabel = secprefix & "Total Sale (In Net)"
            pmgross_string = 0
            BillValue = Nothing
            invdate = ""
            ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)

        End If
        If mjournal_rst.State = 1 Then
            mjournal_rst.Close()
        End If

        ' pmseries is rewound so the collection loop can step it again in step with cntr.
        If pmseries.RecordCount > 0 Then
            pmseries.MoveFirst()
        End If

        ' Collection groups get one number per series after Total Sale; for example, three series
        ' give 05, 06 and 07.
        pmdb = pmdb + 1
        cntr = 0
        Do While cntr <= pmofsercnt And Not pmseries.EOF
            linv = Len(Replace(Mid(SeriesValue(cntr, 0), 2, Len(SeriesValue(cntr, 0)) - 2), "''", "'"))
            secquoted = ""
            secprefix = ""
            ' Same two-digit rule as for Total Sale, applied to this series' number.
            If Val(pmdb) <= 9 Then
                secquoted = "'0" & pmdb
                secprefix = "0" & pmdb
            Else
                secquoted = "'" & pmdb
                secprefix = pmdb
            End If

            ' For each money date, this sums adjustvalue amounts of type 11 or 15 that link a
            ' credit money entry with a sale of this series, with either side as tono or fromno.
            ' The label reads, for example, '05Collection from Retail'.
            PSql = "Select [money.mdate] as invdate," & secquoted & "Collection from " & SeriesValue(cntr, 1) & "' as party,sum(adjustvalue.amount) as Gross " _
                                & "from (([Money] left join moneydetail on [money].mno=moneydetail.mno)left join adjustvalue on " _
                                     & "(adjustvalue.tono=moneydetail.mno or adjustvalue.fromno=moneydetail.mno))left join sale on " _
                                     & "(adjustvalue.tono=sale.invno or adjustvalue.fromno=sale.invno)  where (adjustvalue.type=11 or adjustvalue.type=15)" _
                                     & " And Left(Sale.Invno," & linv & ") In (" & SeriesValue(cntr, 0) & ") and moneydetail.acctype='Cr' and [money].mdate between #" _
                                     & pmFromDate & "# And #" & pmToDate & "# group by [money.mdate] "
            mjournal_rst = Nothing
            mjournal_rst = New ADODB.Recordset
            mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)
            mjournal_cnt = mjournal_rst.RecordCount
            If mjournal_cnt > 0 Then
                Do While Not mjournal_rst.EOF

                    ' Quotes in the series name were undone when the SQL literal was read, so they
                    ' are doubled again before the name goes back into an insert.
                    rowlabel = Replace(mjournal_rst.Fields("party").Value.ToString, "'", "''")
                    pmgross_string = mjournal_rst.Fields("Gross").Value.ToString
                    BillValue = mjournal_rst.Fields("invdate").Value.ToString
                    invdate = Format(mjournal_rst.Fields("invdate").Value, "MMM yy")

                    ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                    pmycon.Execute(ssql1)

                    mjournal_rst.MoveNext()
                Loop
            Else
                ' A series with no matching collection still gets one zero row under its own
                ' label.
                rowlabel = secprefix & "Collection from " & SeriesValue(cntr, 1)
                pmgross_string = 0
                BillValue = Nothing
                invdate = ""
                ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)
            End If
            If mjournal_rst.State = 1 Then
                mjournal_rst.Close()
            End If
            pmdb = pmdb + 1
            cntr = cntr + 1
            pmseries.MoveNext()
        Loop

        ' After the loop pmdb is already one past the last collection, and this step adds one
        ' more. For example, collections 05 to 07 leave pmdb at 8, and Other Collection becomes
        ' 09.
        pmdb = pmdb + 1
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If

        ' The first part sums all credit money per date into Gross1. The second sums, per date,
        ' the credit money adjusted by type 11 or 15 into Gross2. Each part fills the other column
        ' with 0 so their columns line up.
        SSQLs = "Select [money.mdate] as invdate," & secquoted & "Other Collection' as party,sum(moneydetail.cramount) as Gross1,0 AS Gross2 from [Money] " _
        & "left join moneydetail on [money].mno=moneydetail.mno where moneydetail.acctype='Cr' and " _
        & "[money].mdate between #" & pmFromDate & "# And #" & pmToDate & "# group by [money.mdate] "

        Ssqlext = "Select [money.mdate] as invdate," & secquoted & "Other Collection' as party,0 AS Gross1,sum(adjustvalue.amount) as Gross2 " _
                                & "from ([Money] left join moneydetail on [money].mno=moneydetail.mno)left join adjustvalue on " _
                                     & "(adjustvalue.tono=moneydetail.mno or adjustvalue.fromno=moneydetail.mno) where " _
                                     & "(adjustvalue.type=11 or adjustvalue.type=15) and moneydetail.acctype='Cr' and [money].mdate between #" _
                                     & pmFromDate & "# And #" & pmToDate & "# group by [money.mdate] "

        ' UNION ALL keeps a row from each part even when the two are equal, and grouping by date
        ' gives Gross1 minus Gross2. For example, 1000 credited with 600 adjusted gives 400.
        PSql = "Select invdate,party,sum(Gross1) as gross3,sum(Gross2) as gross4,sum(Gross1-Gross2) as gross from (" & SSQLs & " UNION ALL " & Ssqlext & ") GROUP by invdate,party"


        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)
        mjournal_cnt = mjournal_rst.RecordCount
        If mjournal_cnt > 0 Then
            Do While Not mjournal_rst.EOF

                rowlabel = mjournal_rst.Fields("party").Value.ToString
                pmgross_string = mjournal_rst.Fields("Gross").Value.ToString
                BillValue = mjournal_rst.Fields("invdate").Value.ToString
                invdate = Format(mjournal_rst.Fields("invdate").Value, "MMM yy")
                ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)

                mjournal_rst.MoveNext()
            Loop
        Else
            rowlabel = secprefix & "Other Collection"
            pmgross_string = 0
            BillValue = Nothing
            invdate = ""
            ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)

        End If
        If mjournal_rst.State = 1 Then
            mjournal_rst.Close()
        End If


        pmdb = pmdb + 1
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If
        ' pmray3 keeps this group's prefix so the Diff. In Collection & Expense group can find
        ' these rows later.
        pmray3 = secprefix

        ' All credit money per date, with no adjustment taken off, makes Collection (Net).
        PSql = "Select [money.mdate] as invdate," & secquoted & "Collection (Net)' as party,sum(moneydetail.cramount) as Gross from [Money] " _
        & "left join moneydetail on [money].mno=moneydetail.mno where moneydetail.acctype='Cr' and " _
        & "[money].mdate between #" & pmFromDate & "# And #" & pmToDate & "# group by [money.mdate] "

        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournal_cnt = mjournal_rst.RecordCount


        If mjournal_cnt > 0 Then
            Do While Not mjournal_rst.EOF

                rowlabel = mjournal_rst.Fields("party").Value.ToString
                pmgross_string = mjournal_rst.Fields("Gross").Value.ToString
                BillValue = mjournal_rst.Fields("invdate").Value.ToString
                invdate = Format(mjournal_rst.Fields("invdate").Value, "MMM yy")
                ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)

                mjournal_rst.MoveNext()
            Loop
        Else
            rowlabel = secprefix & "Collection (Net)"
            pmgross_string = 0
            BillValue = Nothing
            invdate = ""
            ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)

        End If
        If mjournal_rst.State = 1 Then
            mjournal_rst.Close()
        End If

        pmdb = pmdb + 1
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If
        ' pmray4 keeps the first outstanding prefix. pmray5 starts from it so Total Outstanding
        ' can walk the outstanding labels in the same order.
        pmray4 = secprefix

        If pmseries.RecordCount > 0 Then
            pmseries.MoveFirst()
        End If


        cntr = 0

        ' This loop has no pmseries EOF test, so it makes one pass per chosen series. pmseries is
        ' still moved each time.
        Do While cntr <= pmofsercnt
            linv = Len(Replace(Mid(SeriesValue(cntr, 0), 2, Len(SeriesValue(cntr, 0)) - 2), "''", "'"))
            secquoted = ""
            secprefix = ""
            If Val(pmdb) <= 9 Then
                secquoted = "'0" & pmdb
                secprefix = "0" & pmdb
            Else
                secquoted = "'" & pmdb
                secprefix = pmdb
            End If

            If Val(linv) > 0 Then

                ' Here Gross is gross minus paid, and only bills with gross above paid are kept.
                ' For example, 1000 gross with 700 paid gives 300, and fully paid bills drop out.
                ' Transferout, journal and opening balance rows follow the same rule.
                pmsalesql = "SELECT " & "Left(Sale.Invno," & linv & ") As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks " _
                & "FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Party.Pcode =0 And Left(Sale.Invno," & linv & ") In (" & SeriesValue(cntr, 0) & ")"

                ssqlserde = "SELECT " & "Left(Sale.Invno," & linv & ") As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks " _
                & "FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Sale.gross > sale.paid And Left(Sale.Invno," & linv & ") In (" & SeriesValue(cntr, 0) & ")"

                ssql3 = "SELECT " & "Left(Transferout.Invno," & linv & ") As BSeries,district.districtname As district, " & pmsaleword_ot & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,(Transferout.Gross-Transferout.Paid) As Gross, " _
                & "Transferout.Paid As paid, Transferout.remarks As Remarks " _
                & "FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Transferout.gross > Transferout.Paid And Left(Transferout.Invno," & linv & ") In (" & SeriesValue(cntr, 0) & ")"

            Else
                pmsalesql = "SELECT " & "'BLANK' As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks " _
                & "FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Party.Pcode =0 "

                ssqlserde = "SELECT " & "'BLANK' As BSeries,district.districtname As district, " & pmsaleword & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, " _
                & "sale.Paid As paid, sale.remarks As Remarks" _
                & " FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Sale.gross > sale.paid "

                ssql3 = "SELECT " & "'BLANK' As BSeries,district.districtname As district, " & pmsaleword_ot & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, " _
                & "party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,(Transferout.Gross-Transferout.Paid) As Gross, " _
                & "Transferout.Paid As paid, Transferout.remarks As Remarks " _
                & "FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" _
                & pmFromDate & "# And #" & pmToDate & "# And Transferout.gross > Transferout.Paid"

            End If


            ssql_jn = "select 'JRN' As BSeries,district.districtname,journal.mno as invno,LEN(journal.mno) as linv, journal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city" _
            & ",journal.mopdate AS DUEDATE,(journaldetail.dramount-journaldetail.paid) as gross,journaldetail.paid as paid, journal.narration as remarks" _
            & " from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on party.pcode=journaldetail.pcode)left join district on district.districtno=party.partydistrict)where journaldetail.dramount > journaldetail.paid and" _
            & " journal.Mdate Between #" & pmFromDate & "# And #" & pmToDate & "#  " _
            & " union select 'MJRN' As BSeries,district.districtname,mjournal.mno as invno,LEN(mjournal.mno) as linv, mjournal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city" _
            & ",mjournal.mopdate AS DUEDATE,(mjournaldetail.dramount-mjournaldetail.paid) as gross,mjournaldetail.paid as paid, mjournal.narration as remarks" _
            & " from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on party.pcode=mjournaldetail.pcode)left join district on district.districtno=party.partydistrict)where mjournaldetail.dramount > mjournaldetail.paid and" _
            & " mjournal.Mdate Between #" & pmFromDate & "# And #" & pmToDate & "# "

            If pmcnt1 = 1 Then
                If Val(linv) > 0 Then
                    PSql = "Select SeriesName From openingbalance where SeriesName in(" & SeriesValue(cntr, 0) & ") "
                    openingbal_rst = Nothing
                    openingbal_rst = New ADODB.Recordset
                    openingbal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

                    If openingbal_rst.RecordCount > 0 Then
                        pmsalesql = pmsalesql & " UNION " & "SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, " _
                            & "party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, " _
                            & "Openingbalance.duedate AS duedate,(Openingbalance.dramount-Openingbalance.paid) As Gross, Openingbalance.paid AS Paid, " _
                            & "Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = " _
                            & "party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))  And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' AND OPENINGBALANCE.SERIESNAME IN(" & SeriesValue(cntr, 0) & ")"
                    End If

                Else
                    pmsalesql = pmsalesql & " UNION " & "SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, " _
                       & "party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, " _
                       & "Openingbalance.duedate AS duedate,(Openingbalance.dramount-Openingbalance.paid) As Gross, Openingbalance.paid AS Paid, " _
                       & "Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = " _
                       & "party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))  And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution'"

                End If

            End If

            If Not IsNothing(openingbal_rst) Then
                If openingbal_rst.State = 1 Then
                    openingbal_rst.Close()
                End If
                openingbal_rst = Nothing
            End If

            If procflag = 1 Then
                If type_of_srch = 1 Then
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " UNION " & ssql_jn & " Order By BSeries,Invdate,Linv,Invno"
                Else
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " Order By BSeries,Invdate,Linv,Invno"
                End If
            ElseIf procflag = 2 Then
                If type_of_srch = 1 Then
                    rowsql = "" & pmsalesql & " UNION " & ssql3 & " UNION " & ssql_jn & " Order By BSeries,Invdate,Linv,Invno"
                Else
                    rowsql = "" & pmsalesql & " UNION " & ssql3 & " Order By BSeries,Invdate,Linv,Invno"
                End If
            ElseIf procflag = 3 Then
                If type_of_srch = 1 Then
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " UNION " & ssql3 & " UNION " & ssql_jn & " Order By BSeries,Invdate,Linv,Invno"
                Else
                    rowsql = "" & pmsalesql & " UNION " & ssqlserde & " UNION " & ssql3 & " Order By BSeries,Invdate,Linv,Invno"
                End If
            End If

            mjournal_rst = Nothing
            mjournal_rst = New ADODB.Recordset
            mjournal_rst.Open(rowsql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)
            mjournal_cnt = mjournal_rst.RecordCount

            ' The label has no quote of its own because the insert wraps rowlabel in quotes; for
            ' example, 10Outstanding Of Retail. A series with nothing outstanding gets one zero
            ' row.
            If SeriesValue(cntr, 0) <> "" Then
                If mjournal_cnt > 0 Then
                    Do While Not mjournal_rst.EOF

                        rowlabel = secprefix & "Outstanding Of " & SeriesValue(cntr, 1)
                        pmgross_string = mjournal_rst.Fields("Gross").Value.ToString
                        BillValue = CDate(mjournal_rst.Fields("Invdate").Value.ToString)
                        invdate = Format(mjournal_rst.Fields("Invdate").Value, "MMM yy")
                        ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                        pmycon.Execute(ssql1)

                        mjournal_rst.MoveNext()
                    Loop
                Else
                    rowlabel = secprefix & "Outstanding Of " & SeriesValue(cntr, 1)
                    pmgross_string = 0
                    BillValue = Nothing
                    invdate = ""
                    ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                    pmycon.Execute(ssql1)

                End If
            End If
            ' pmdb, cntr and pmseries all move one step per series, so each series has its own
            ' outstanding number.
            If mjournal_rst.State = 1 Then
                mjournal_rst.Close()
            End If
            pmdb = pmdb + 1
            cntr = cntr + 1
            pmseries.MoveNext()
        Loop

        pmdb = pmdb + 1
        ' pmray5 goes back to the first outstanding prefix, and the read-back loop advances it one
        ' per series in the order they were written.
        pmray5 = pmray4
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If

        If pmseries.RecordCount > 0 Then
            pmseries.MoveFirst()
        End If

        cntr = 0
        pmdataflag1 = 0

        ' For each series, this reads its outstanding rows back from temp1, summed per date and
        ' month, and writes them again under the single Total Outstanding Of Sale label.
        Do While cntr <= pmofsercnt
            secquoted = ""
            secprefix = ""
            If Val(pmdb) <= 9 Then
                secquoted = "'0" & pmdb
                secprefix = "0" & pmdb
            Else
                secquoted = "'" & pmdb
                secprefix = pmdb
            End If

            ' The label is compared with =, so it must match the inserted text exactly, including
            ' its number prefix and the series name.
            PSql = "Select dstring,ddate1,dstring1,sum(ddouble) as outstndamt from temp1 where dstring='" & pmray5 & "Outstanding Of " & SeriesValue(cntr, 1) & "' group by dstring,ddate1,dstring1"
            mjournal_rst = Nothing
            mjournal_rst = New ADODB.Recordset
            mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

            mjournal_cnt = mjournal_rst.RecordCount

            If mjournal_cnt > 0 Then
                Do While Not mjournal_rst.EOF

                    ' pmdataflag1 is set to 555 as soon as any row is copied. It stays 0 only when
                    ' no series had an outstanding row, and then one zero row is written after the
                    ' loop.
                    pmdataflag1 = 555
                    rowlabel = secprefix & "Total Outstanding Of Sale"
                    pmgross_string = mjournal_rst.Fields("outstndamt").Value.ToString
                    BillValue = mjournal_rst.Fields("ddate1").Value.ToString
                    invdate = mjournal_rst.Fields("dstring1").Value.ToString
                    ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                    pmycon.Execute(ssql1)

                    mjournal_rst.MoveNext()
                Loop
            End If

            pmray5 = pmray5 + 1
            cntr = cntr + 1
            pmseries.MoveNext()
        Loop

        If pmdataflag1 = 0 Then
            rowlabel = secprefix & "Total Outstanding Of Sale"
            pmgross_string = 0
            BillValue = Nothing
            invdate = ""
            ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)
        End If

        If mjournal_rst.State = 1 Then
            mjournal_rst.Close()
        End If

        pmdb = pmdb + 1
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If
        ' pmray keeps the Bills For Expense prefix for the Total Payable group.
        pmray = secprefix

        pmgross_string = ""
        pmbillno = 0
        invdate = ""
        pmremarks1 = 0
        mop = ""
        mopno = ""
        payval = 0

        ' temp3 is emptied here, so after this run it holds only Bills For Expense rows.
        ssql1 = "delete from temp3"
        pmycon.Execute(ssql1)
        ssql1 = ""

        PSql = "Select yearfrom,yearto from company"
        companycursor = Nothing
        companycursor = New ADODB.Recordset
        companycursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        ' Expense bills come from mjournal credit lines to parties of account types 2, 10 or 11,
        ' of the voucher types in seral, summed per party, bill and date. type1 '1' marks mjournal
        ' rows. The iif chain turns Jan to Dec into 1 to 12, and myear keeps " yy" with a leading
        ' space, so rows can be ordered by year and month.
        mjournal_joins = "Select '1' as type1, party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate as invdt,mjournal.narration ,Format(mjournaldetail.mdate,'MMM yy') as invdate,Format(mjournaldetail.mdate,' yy') as myear," _
            & "iif(Format(mjournaldetail.mdate,'MMM')='Jan',1,iif(Format(mjournaldetail.mdate,'MMM')='Feb',2,iif(Format(mjournaldetail.mdate,'MMM')='Mar',3,iif(Format(mjournaldetail.mdate,'MMM')='Apr',4," _
            & "iif(Format(mjournaldetail.mdate,'MMM')='May',5,iif(Format(mjournaldetail.mdate,'MMM')='Jun',6,iif(Format(mjournaldetail.mdate,'MMM')='Jul',7,iif(Format(mjournaldetail.mdate,'MMM')='Aug',8," _
            & "iif(Format(mjournaldetail.mdate,'MMM')='Sep',9,iif(Format(mjournaldetail.mdate,'MMM')='Oct',10,iif(Format(mjournaldetail.mdate,'MMM')='Nov',11,iif(Format(mjournaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(mjournaldetail.cramount) as pamt from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode " _
            & "where mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & seral & ") and mjournaldetail.mdate between #" & pmFromDate & "# and #" & pmToDate & "# " _
            & "group by party.pcode,party.pname,mjournaldetail.mno,mjournal.narration,mjournaldetail.mdate"

        ' The journal side gives the same columns with type1 '2' and no voucher type filter.
        journal_joins2 = "Select '2' as type1, party.pcode,party.pname,journaldetail.mno,journaldetail.mdate as invdt,journal.narration ,Format(journaldetail.mdate,'MMM yy') as invdate,Format(journaldetail.mdate,' yy') as myear," _
            & "iif(Format(journaldetail.mdate,'MMM')='Jan',1,iif(Format(journaldetail.mdate,'MMM')='Feb',2,iif(Format(journaldetail.mdate,'MMM')='Mar',3,iif(Format(journaldetail.mdate,'MMM')='Apr',4," _
            & "iif(Format(journaldetail.mdate,'MMM')='May',5,iif(Format(journaldetail.mdate,'MMM')='Jun',6,iif(Format(journaldetail.mdate,'MMM')='Jul',7,iif(Format(journaldetail.mdate,'MMM')='Aug',8," _
            & "iif(Format(journaldetail.mdate,'MMM')='Sep',9,iif(Format(journaldetail.mdate,'MMM')='Oct',10,iif(Format(journaldetail.mdate,'MMM')='Nov',11,iif(Format(journaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(journaldetail.cramount) as pamt from (journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode " _
            & "where journaldetail.acctype='CR' and party.accounttype in (2,10,11)  and journaldetail.mdate between #" & pmFromDate & "# and #" & pmToDate & "# " _
            & "group by party.pcode,party.pname,journaldetail.mno,journal.narration,journaldetail.mdate"

        ' With both flags set, the two sides are combined with UNION ALL and sorted by date, then
        ' type1, so mjournal rows come before journal rows on the same day. With one flag, only
        ' that side is used.
        If pmpcamt = 1 And pmoflegcnt = 1 Then
            rowsql = mjournal_joins & " union all " & journal_joins2 & " order by invdt,type1,mno"
        ElseIf pmoflegcnt = 1 Then
            rowsql = mjournal_joins & " order by mjournaldetail.mdate,mjournaldetail.mno"
        ElseIf pmpcamt = 1 Then
            rowsql = journal_joins2 & " order by journaldetail.mdate,journaldetail.mno"
        End If

        ' The outer query groups by every column and sums pamt into cramt, giving one row per
        ' party, bill and date, in date, type1 and number order.
        PSql = "Select pcode,pname as party,type1,mno,invdt,narration,invdate,myear,mmonth,sum(pamt) as cramt from (" & rowsql & ") group by pcode,pname,type1,mno,invdt,narration,invdate,myear,mmonth order by invdt,type1,mno"
        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        ' The error handler covers only this open; any other failure on this stretch is stepped
        ' over.
        On Error GoTo IncomeExpenseErr
        mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next

        mjournalcnt = mjournal_rst.RecordCount
        pmbilldt = Nothing
        pmoflcnt = 0

        If mjournalcnt > 0 Then
            Do While Not mjournal_rst.EOF
                pmpayamt = 0

                psql5 = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,voucher.mop,voucher.mopno,Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear," _
                    & "iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3,iif(Format(voucherdetail.mdate,'MMM')='Apr',4," _
                    & "iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6,iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8," _
                    & "iif(Format(voucherdetail.mdate,'MMM')='Sep',9,iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
                    & "sum(adjustvalue.amount) as pamt from ((((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join adjustvalue on voucher.mno=adjustvalue.fromno)left join mjournal on adjustvalue.tono=mjournal.mno)left join journal on adjustvalue.tono=journal.mno) left join party on voucherdetail.pcode=party.pcode " _
                    & "where voucherdetail.acctype='Dr' and adjustvalue.type=4 and (totype='MJournal' or totype='Journal') AND adjustvalue.tono='" & Replace(mjournal_rst.Fields("mno").Value.ToString, "'", "''") _
                    & "' and Format(voucherdetail.mdate,'MMM yy')='" & Replace(mjournal_rst.Fields("Invdate").Value.ToString, "'", "''") & "' and voucherdetail.mdate  between #" & pmFromDate & "# and #" & pmToDate _
                    & "#  and party.pcode =" & mjournal_rst.Fields("pcode").Value & " group by party.pcode,party.pname,voucherdetail.mdate,voucher.mop,voucher.mopno order by party.pname"

                PSql = "Select pcode,pname,invdt,mop,mopno,invdate,myear,mmonth,sum(pamt) as dramt from (" & psql5 & ") group by pcode,pname,invdt,mop,mopno,invdate,myear,mmonth order by pname,myear,mmonth"
                pmofvouchercursor = Nothing
                pmofvouchercursor = New ADODB.Recordset
                pmofvouchercursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

                ' Each expense bill gives one row under the Bills For Expense label, with cramt as
                ' its amount.
                rowlabel = secprefix & "Bills For Expense"
                pmgross_string = mjournal_rst.Fields("cramt").Value.ToString
                ' Journal bills get "JRL-" before their number, so journal 17 shows as JRL-17.
                ' mjournal numbers are kept as they are.
                If mjournal_rst.Fields("type1").Value = 2 Then
                    pmbillno = "JRL-" & mjournal_rst.Fields("mno").Value.ToString
                Else
                    pmbillno = mjournal_rst.Fields("mno").Value.ToString
                End If
                BillValue = mjournal_rst.Fields("Invdt").Value.ToString
                invdate = mjournal_rst.Fields("Invdate").Value.ToString
                ' The narration is cut to 255 characters before its quotes are doubled for the
                ' insert.
                pmremarks1 = Mid(mjournal_rst.Fields("narration").Value.ToString, 1, 255)
                pmpayamt = 0
                pmbilldt = Nothing
                pmcronmop = ""
                pmcronmopno = ""

                ' In temp1, ddate2 is written as NULL because pmbilldt was just cleared, ddouble1
                ' is 0, and the mode fields are empty. The same bill then goes to temp3 with its
                ' number and narration.
                ssql1 = "insert into temp1(dstring,ddate1,ddate2,dstring1,ddouble,ddouble1,dstring3,dstring4,dstring5,dstring6) values ('" & rowlabel & "','" & BillValue & "'," _
                    & IIf(Not pmbilldt.HasValue, "NULL", "'" & pmbilldt & "'") & ",'" & invdate & "'," & pmgross_string & "," & pmpayamt & ",'" & Replace(pmbillno, "'", "''") & "','" _
                    & Replace(pmremarks1, "'", "''") & "','" & pmcronmop & "','" & pmcronmopno & "')"
                pmycon.Execute(ssql1)

                ssql1 = "insert into temp3(string1,AdjBillDate,string2,double1,string3,string4) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ",'" & Replace(pmbillno, "'", "''") & "','" & Replace(pmremarks1, "'", "''") & "')"
                pmycon.Execute(ssql1)

                mjournal_rst.MoveNext()
                If pmofvouchercursor.State = 1 Then
                    pmofvouchercursor.Close()
                End If
            Loop
        Else
            ' With no expense bills, only temp3 gets a zero row; temp1 has no Bills For Expense
            ' row.
            rowlabel = secprefix & "Bills For Expense"
            pmgross_string = 0
            pmbillno = ""
            BillValue = Nothing
            invdate = ""
            pmremarks1 = ""
            ssql1 = "insert into temp3(string1,AdjBillDate,string2,double1,string3,string4) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ",'" & pmbillno & "','" & pmremarks1 & "')"
            pmycon.Execute(ssql1)
        End If

        If Not IsNothing(mjournal_rst) Then
            If mjournal_rst.State = 1 Then
                mjournal_rst.Close()
            End If
            mjournal_rst = Nothing
        End If

        ' Same two-digit numbering, for Expense Paid Against Bill.
        pmdb = pmdb + 1
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If

        ' This sums adjustvalue type 4 amounts from a voucher to an mjournal bill, per voucher
        ' date, so a payment falls in the period it was paid, not the period of the bill. The
        ' journal side below does the same for journal bills.
        mjournal_joins = "Select '1' as type1, party.pcode,party.pname,mjournaldetail.mno,voucher.mdate as invdt,mjournal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear," _
            & "iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4," _
            & "iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8," _
            & "iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(adjustvalue.amount) as pamt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno " _
            & "where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & seral & ") and voucher.mdate between #" & pmFromDate & "# and #" & pmToDate & "# " _
            & "group by party.pcode,party.pname,mjournaldetail.mno,mjournal.narration,voucher.mdate"

        journal_joins2 = "Select '2' as type1, party.pcode,party.pname,journaldetail.mno,voucher.mdate as invdt,journal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear," _
            & "iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4," _
            & "iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8," _
            & "iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(adjustvalue.amount) as pamt from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno " _
            & "where adjustvalue.totype='Journal' and adjustvalue.type=4 and journaldetail.acctype='CR' and party.accounttype in (2,10,11)  and voucher.mdate between #" & pmFromDate & "# and #" & pmToDate & "# " _
            & "group by party.pcode,party.pname,journaldetail.mno,journal.narration,voucher.mdate"

        ' The same flag rule as for the bills chooses the mjournal side, the journal side or both.
        If pmpcamt = 1 And pmoflegcnt = 1 Then
            rowsql = mjournal_joins & " union all " & journal_joins2 & " order by invdt,type1,mno"
        ElseIf pmoflegcnt = 1 Then
            rowsql = mjournal_joins & " order by voucher.mdate,mjournaldetail.mno"
        ElseIf pmpcamt = 1 Then
            rowsql = journal_joins2 & " order by voucher.mdate,journaldetail.mno"
        End If

        ' DISTINCT drops repeated rows, and pamt is renamed dramt for the read below.
        PSql = "Select distinct  type1,pcode,pname,mno,invdt,invdate,pamt as dramt,mmonth,myear from (" & rowsql & ") order by invdt,myear,mmonth"
        pmofvouchercursor = Nothing
        pmofvouchercursor = New ADODB.Recordset
        pmofvouchercursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = pmofvouchercursor.RecordCount
        If mjournalcnt > 0 Then
            Do While Not pmofvouchercursor.EOF
                rowlabel = secprefix & "Expense Paid Against Bill"
                pmgross_string = pmofvouchercursor.Fields("dramt").Value.ToString
                If pmofvouchercursor.State = 1 Then
                    If pmofvouchercursor.RecordCount > 0 Then
                        pmpayamt = Val(pmofvouchercursor.Fields("dramt").Value.ToString)
                    Else
                        pmpayamt = 0
                    End If
                Else
                    pmpayamt = 0
                End If
                If Not IsNothing(pmofvouchercursor.Fields("Invdt").Value) Then
                    pmbilldt = CType(pmofvouchercursor.Fields("Invdt").Value, Date?)
                Else
                    pmbilldt = Nothing
                End If
                ' These rows carry only label, date and amount, and dstring1 stays empty. ddate1
                ' is NULL when the row has no date.
                ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "'," & IIf(Not pmbilldt.HasValue, "NULL", "'" & pmbilldt & "'") & "," & pmgross_string & ")"
                pmycon.Execute(ssql1)
                pmofvouchercursor.MoveNext()
            Loop
        Else
            rowlabel = secprefix & "Expense Paid Against Bill"
            pmgross_string = 0
            pmbilldt = Nothing
            ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "'," & IIf(Not pmbilldt.HasValue, "NULL", "'" & pmbilldt & "'") & "," & pmgross_string & ")"
            pmycon.Execute(ssql1)
        End If

        pmdb = pmdb + 1
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If
        pmray1 = secprefix

        ' Other Expense is all voucher debits per date (dramt1) minus the voucher payments
        ' adjusted to expense bills (dramt2). For example, 900 of debits with 500 against bills
        ' gives 400.
        mjournal_joins = "Select '3' as type1, party.pcode,party.pname,voucherdetail.mno,voucher.mdate as invdt,voucher.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear," _
            & "iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4," _
            & "iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8," _
            & "iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(voucherdetail.dramount) as pamt from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno) left join party on voucherdetail.pcode=party.pcode " _
            & "where  voucherdetail.acctype='Dr' and voucher.mdate between #" & pmFromDate & "# and #" & pmToDate & "# " _
            & "group by party.pcode,party.pname,voucherdetail.mno,voucher.narration,voucher.mdate"

        rowsql = mjournal_joins & " order by voucher.mdate,voucherdetail.mno"
        ' The debit side fills dramt2 with 0, and the adjusted side below fills dramt1 with 0, so
        ' their columns line up for UNION ALL.
        SSQLs = "Select distinct  type1,pcode,pname,mno,invdt,invdate,pamt as dramt1,0 as dramt2,mmonth,myear from (" & rowsql & ") order by invdt,myear,mmonth"

        mjournal_joins = "Select '1' as type1, party.pcode,party.pname,mjournaldetail.mno,voucher.mdate as invdt,mjournal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear," _
            & "iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4," _
            & "iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8," _
            & "iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(adjustvalue.amount) as pamt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno " _
            & "where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & seral & ") and voucher.mdate between #" & pmFromDate & "# and #" & pmToDate & "# " _
            & "group by party.pcode,party.pname,mjournaldetail.mno,mjournal.narration,voucher.mdate"

        journal_joins2 = "Select '2' as type1, party.pcode,party.pname,journaldetail.mno,voucher.mdate as invdt,journal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear," _
            & "iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4," _
            & "iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8," _
            & "iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(adjustvalue.amount) as pamt from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno " _
            & "where adjustvalue.totype='Journal' and adjustvalue.type=4 and journaldetail.acctype='CR' and party.accounttype in (2,10,11)  and voucher.mdate between #" & pmFromDate & "# and #" & pmToDate & "# " _
            & "group by party.pcode,party.pname,journaldetail.mno,journal.narration,voucher.mdate"

        If pmpcamt = 1 And pmoflegcnt = 1 Then
            rowsql = mjournal_joins & " union all " & journal_joins2 & " order by invdt,type1,mno"
        ElseIf pmoflegcnt = 1 Then
            rowsql = mjournal_joins & " order by voucher.mdate,mjournaldetail.mno"
        ElseIf pmpcamt = 1 Then
            rowsql = journal_joins2 & " order by voucher.mdate,journaldetail.mno"
        End If

        Ssqlext = "Select distinct  type1,pcode,pname,mno,invdt,invdate,0 as dramt1,pamt as dramt2,mmonth,myear from (" & rowsql & ") order by invdt,myear,mmonth"
        ' The outer query groups per party and date and takes dramt1 minus dramt2 as dramt.
        PSql = "Select pcode,pname,invdt,invdate,sum(dramt1) as dramt3,sum(dramt2) as dramt4,sum(dramt1-dramt2) as dramt,mmonth,myear from (" & SSQLs & " union all " & Ssqlext & ") group by pcode,pname,invdt,invdate,mmonth,myear order by invdt,myear,mmonth"

        pmofvouchercursor = Nothing
        pmofvouchercursor = New ADODB.Recordset
        pmofvouchercursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = pmofvouchercursor.RecordCount
        If mjournalcnt > 0 Then
            Do While Not pmofvouchercursor.EOF
                rowlabel = secprefix & "Other Expense"
                pmgross_string = pmofvouchercursor.Fields("dramt").Value.ToString
                If pmofvouchercursor.State = 1 Then
                    If pmofvouchercursor.RecordCount > 0 Then
                        pmpayamt = Val(pmofvouchercursor.Fields("dramt").Value.ToString)
                    Else
                        pmpayamt = 0
                    End If
                Else
                    pmpayamt = 0
                End If
                If Not IsNothing(pmofvouchercursor.Fields("Invdt").Value) Then
                    pmbilldt = CType(pmofvouchercursor.Fields("Invdt").Value, Date?)
                Else
                    pmbilldt = Nothing
                End If
                ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "'," & IIf(Not pmbilldt.HasValue, "NULL", "'" & pmbilldt & "'") & "," & pmgross_string & ")"
                pmycon.Execute(ssql1)
                pmofvouchercursor.MoveNext()
            Loop
        Else
            rowlabel = secprefix & "Other Expense"
            pmgross_string = 0
            pmbilldt = Nothing
            ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "'," & IIf(Not pmbilldt.HasValue, "NULL", "'" & pmbilldt & "'") & "," & pmgross_string & ")"
            pmycon.Execute(ssql1)
        End If

        pmdb = pmdb + 1
        secquoted = ""
        secprefix = ""
        If Val(pmdb) <= 9 Then
            secquoted = "'0" & pmdb
            secprefix = "0" & pmdb
        Else
            secquoted = "'" & pmdb
            secprefix = pmdb
        End If
        ' pmray2 keeps the Total Expense prefix for the difference against Collection (Net).
        pmray2 = secprefix

        ' Total Expense sums all voucher debits per party, date, voucher and mode, without taking
        ' any adjustment off.
        psql5 = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,voucher.mno,voucher.mop,voucher.mopno,voucher.narration,Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear," _
            & "iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3,iif(Format(voucherdetail.mdate,'MMM')='Apr',4," _
            & "iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6,iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8," _
            & "iif(Format(voucherdetail.mdate,'MMM')='Sep',9,iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth," _
            & "sum(voucherdetail.dramount) as pamt from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno) left join party on voucherdetail.pcode=party.pcode " _
            & "where voucherdetail.acctype='Dr' and voucherdetail.mdate  between #" & pmFromDate & "# and #" & pmToDate & "#  " _
            & "group by party.pcode,party.pname,voucherdetail.mdate,voucher.mno,voucher.mop,voucher.mopno,voucher.narration order by party.pname"

        PSql = "Select pcode,pname,invdt,mno,mop,mopno,narration,invdate,myear,mmonth,sum(pamt) as dramt from (" & psql5 & ") group by pcode,pname,invdt,mno,mop,mopno,narration,invdate,myear,mmonth order by pname,myear,mmonth"
        pmofvouchercursor = Nothing
        pmofvouchercursor = New ADODB.Recordset
        pmofvouchercursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = pmofvouchercursor.RecordCount
        If mjournalcnt > 0 Then
            Do While Not pmofvouchercursor.EOF
                rowlabel = secprefix & "Total Expense"
                pmgross_string = pmofvouchercursor.Fields("dramt").Value.ToString
                If pmofvouchercursor.State = 1 Then
                    If pmofvouchercursor.RecordCount > 0 Then
                        pmpayamt = Val(pmofvouchercursor.Fields("dramt").Value.ToString)
                    Else
                        pmpayamt = 0
                    End If
                Else
                    pmpayamt = 0
                End If
                If Not IsNothing(pmofvouchercursor.Fields("Invdt").Value) Then
                    pmbilldt = CType(pmofvouchercursor.Fields("Invdt").Value, Date?)
                Else
                    pmbilldt = Nothing
                End If
                ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "'," & IIf(Not pmbilldt.HasValue, "NULL", "'" & pmbilldt & "'") & "," & pmgross_string & ")"
                pmycon.Execute(ssql1)
                pmofvouchercursor.MoveNext()
            Loop
        Else
            rowlabel = secprefix & "Total Expense"
            pmgross_string = 0
            pmbilldt = Nothing
            ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "'," & IIf(Not pmbilldt.HasValue, "NULL", "'" & pmbilldt & "'") & "," & pmgross_string & ")"
            pmycon.Execute(ssql1)
        End If

        pmdb = pmdb + 1

        ' The difference per date is Collection (Net), found through pmray3, minus Total Expense,
        ' found through pmray2. For example, 5000 minus 3200 gives 1800. A date found in only one
        ' group still appears, with 0 for the other side.
        SSQLs = "Select ddate1 as invdate,dstring as party,sum(ddouble) as Gross1,0 as Gross2 from temp1 where dstring='" & pmray3 & "Collection (Net)' group by ddate1,dstring"
        Ssqlext = "Select ddate1 as invdate,dstring as party,0 as Gross1,sum(ddouble) as Gross2 from temp1 where dstring='" & pmray2 & "Total Expense' group by ddate1,dstring"
        ' This label uses pmdb as it stands, with no added 0.
        PSql = "Select invdate,'" & pmdb & "Diff. In Collection & Expense' as party,sum(Gross1-Gross2) as Gross from (" & SSQLs & " union all " & Ssqlext & ") group by invdate"

        pmofvouchercursor = Nothing
        pmofvouchercursor = New ADODB.Recordset
        pmofvouchercursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = pmofvouchercursor.RecordCount
        If mjournalcnt > 0 Then
            Do While Not pmofvouchercursor.EOF

                rowlabel = pmofvouchercursor.Fields("party").Value.ToString
                pmgross_string = pmofvouchercursor.Fields("gross").Value.ToString
                BillValue = pmofvouchercursor.Fields("Invdate").Value.ToString
                ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "','" & BillValue & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)

                pmofvouchercursor.MoveNext()
            Loop
        Else
            rowlabel = pmdb & "Diff. In Collection & Expense"
            pmgross_string = 0
            BillValue = Nothing
            ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "','" & BillValue & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)
        End If

        If pmofvouchercursor.State = 1 Then
            pmofvouchercursor.Close()
        End If

        pmdb = pmdb + 1
        ' pmray6 keeps this number for the final difference.
        pmray6 = pmdb

        ' Total Receivable sums the same series sale rows as Total Sale, found through labellist,
        ' per date and series.
        PSql = "Select ddate1 as invdate,'" & pmdb & "Total Receivable' as party,sum(ddouble) as Gross from temp1 where dstring in(" & labellist & ") group by ddate1,dstring"
        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = mjournal_rst.RecordCount

        If mjournalcnt > 0 Then
            Do While Not mjournal_rst.EOF

                rowlabel = mjournal_rst.Fields("party").Value
                pmgross_string = mjournal_rst.Fields("Gross").Value.ToString
                BillValue = mjournal_rst.Fields("invdate").Value.ToString
                invdate = Format(mjournal_rst.Fields("Invdate").Value, "dd/MM/yy")
                ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)

                mjournal_rst.MoveNext()
            Loop
        Else
            rowlabel = pmdb & "Total Receivable"
            pmgross_string = 0
            BillValue = Nothing
            invdate = ""
            ssql1 = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & rowlabel & "','" & BillValue & "','" & invdate & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)
        End If

        If mjournal_rst.State = 1 Then
            mjournal_rst.Close()
        End If

        pmdb = pmdb + 1
        ' pmray7 keeps this number for the final difference.
        pmray7 = pmdb

        ' Total Payable adds Bills For Expense (pmray) and Other Expense (pmray1) per date; for
        ' example, 700 plus 400 gives 1100.
        SSQLs = "Select ddate1 as invdate,dstring as party,sum(ddouble) as Gross1,0 as Gross2 from temp1 where dstring='" & pmray & "Bills For Expense' group by ddate1,dstring"
        Ssqlext = "Select ddate1 as invdate,dstring as party,0 as Gross1,sum(ddouble) as Gross2 from temp1 where dstring='" & pmray1 & "Other Expense' group by ddate1,dstring"
        PSql = "Select invdate,'" & pmdb & "Total Payable' as party,sum(Gross1+Gross2) as Gross from (" & SSQLs & " union all " & Ssqlext & ") group by invdate"

        pmofvouchercursor = Nothing
        pmofvouchercursor = New ADODB.Recordset
        pmofvouchercursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = pmofvouchercursor.RecordCount
        If mjournalcnt > 0 Then
            Do While Not pmofvouchercursor.EOF

                rowlabel = pmofvouchercursor.Fields("party").Value.ToString
                pmgross_string = pmofvouchercursor.Fields("gross").Value.ToString
                BillValue = pmofvouchercursor.Fields("Invdate").Value.ToString
                ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "','" & BillValue & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)

                pmofvouchercursor.MoveNext()
            Loop
        Else
            rowlabel = pmdb & "Total Payable"
            pmgross_string = 0
            BillValue = Nothing
            ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "','" & BillValue & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)

        End If

        If pmofvouchercursor.State = 1 Then
            pmofvouchercursor.Close()
        End If

        pmdb = pmdb + 1

        SSQLs = "Select ddate1 as invdate,dstring as party,sum(ddouble) as Gross1,0 as Gross2 from temp1 where dstring='" & pmray6 & "Total Receivable' group by ddate1,dstring"
        Ssqlext = "Select ddate1 as invdate,dstring as party,0 as Gross1,sum(ddouble) as Gross2 from temp1 where dstring='" & pmray7 & "Total Payable' group by ddate1,dstring"
        ' The last group is Total Receivable minus Total Payable per date, read back through
        ' pmray6 and pmray7.
        PSql = "Select invdate,'" & pmdb & "Difference in Receivable/Payable' as party,sum(Gross1-Gross2) as Gross from (" & SSQLs & " union all " & Ssqlext & ") group by invdate"

        pmofvouchercursor = Nothing
        pmofvouchercursor = New ADODB.Recordset
        pmofvouchercursor.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournalcnt = pmofvouchercursor.RecordCount
        If mjournalcnt > 0 Then
            Do While Not pmofvouchercursor.EOF

                rowlabel = pmofvouchercursor.Fields("party").Value.ToString
                pmgross_string = pmofvouchercursor.Fields("gross").Value.ToString
                BillValue = pmofvouchercursor.Fields("Invdate").Value.ToString
                ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "','" & BillValue & "'," & pmgross_string & ")"
                pmycon.Execute(ssql1)

                pmofvouchercursor.MoveNext()
            Loop
        Else
            rowlabel = pmdb & "Difference in Receivable/Payable"
            pmgross_string = 0
            BillValue = Nothing
            ssql1 = "insert into temp1(dstring,ddate1,ddouble) values ('" & rowlabel & "','" & BillValue & "'," & pmgross_string & ")"
            pmycon.Execute(ssql1)

        End If

        If pmofvouchercursor.State = 1 Then
            pmofvouchercursor.Close()
        End If

        ' This reads the date of the first temp1 row whose ddate1 is not the bare value #12:00:00
        ' AM#.
        PSql = "select first(ddate1) as dt1  from temp1 where ddate1 <> #12:00:00 AM#"
        mjournal_rst = Nothing
        mjournal_rst = New ADODB.Recordset
        mjournal_rst.Open(PSql, pmycon, ADODB.CursorTypeEnum.adOpenStatic)

        mjournal_cnt = mjournal_rst.RecordCount
        If mjournal_cnt > 0 Then
            If mjournal_rst.State = 1 Then
                If mjournal_rst.RecordCount > 0 Then
                    BillValue = mjournal_rst.Fields("dt1").Value
                End If
            End If
        End If
        ' Rows whose ddate1 equals #12:00:00 AM#, which include zero rows written with an empty
        ' BillValue, take that first date, so they fall in a real period.
        PSql = "update temp1 set ddate1='" & BillValue & "' where ddate1=#12:00:00 AM#"
        pmycon.Execute(PSql)

        ' The progress window is closed and the culture set back before the cursors and the
        ' connection are closed.
        Call pmsCloseProcess(pmseri)
        System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture

        If pmofvouchercursor.State = 1 Then
            pmofvouchercursor.Close()
        End If
        If pmycon.State = 1 Then
            pmycon.Close()
        End If

        ' crptdic is cleared and filled again: "1" is the start date, "2" the end date and "3"
        ' chkprnt1. The same object is returned.
        crptdic.Clear()
        crptdic.Add("1", cdt1)
        crptdic.Add("2", cdt2)
        crptdic.Add("3", chkprnt1)
        Return crptdic
' The label is reached only through a jump from the steps that go to IncomeExpenseErr, because the
' normal path returns above. The error is taken from Err before On Error GoTo 0 clears it, the
' culture is set back, and the error is raised again to the caller.
IncomeExpenseErr:
        Dim ex As Exception = Err.GetException()
        On Error GoTo 0
        System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture
        Throw ex

    End Function


End Class
