Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds an income-and-expense statement in the temp1 table and returns the chosen date range
    ''' for printing. It settles the dates, asks the user for sale series, voucher types and whether
    ''' to include outstanding, then writes labelled rows in a fixed order: opening cash and bank,
    ''' optional outstanding, collections, expenses, liabilities, and totals that re-read temp1.
    ''' Income rows fill dstring and PDouble1-4, expense rows fill dstring3, dstring4 and
    ''' PDouble5-10. It returns crptdic, or Nothing whenever it leaves early.
    ''' </summary>
    Public Function MR_IncomeExpenseDetail(ByVal constring As String) As Object
        ' A connection that cannot open stops the report and is passed on to the caller. Later
        ' failing statements are skipped.
        On Error GoTo 0

        ' These locals are late-bound Objects that start as Nothing. Arithmetic such as pmscolamt
        ' + 1 or v2 + 1 therefore treats the first value as zero, and string joins such as "00" &
        ' pmscolamt treat it as empty. Several counters below rely on that starting point.
        Dim orcdt1 As Object
        Dim orcdt2 As Object
        Dim sort_param1 As Object
        Dim pstr_dtfrom As Object
        Dim pstr_dtto As Object
        Dim rsyear As Object
        Dim qno As Object
        Dim seriescnt As Object
        Dim custhead As Object
        Dim custlen As Object
        Dim custpos As Object
        Dim typehead As Object
        Dim typelen As Object
        Dim typepos As Object
        Dim collhead As Object
        Dim colllen As Object
        Dim collpos As Object
        Dim pmsaccgrp As Object
        Dim pmscountno As Object
        Dim j As Object
        Dim pmsprefix_val As Object
        Dim pmsprefix As Object
        Dim d_str1 As Object
        Dim d_str2 As Object
        Dim pmpcode As Object
        Dim pmsoutst As Object
        Dim pmamt As Object
        Dim pmscountsupp As Object
        Dim snm As Object
        Dim sbill As Object
        Dim v1 As Object
        Dim v2 As Object
        Dim v3 As Object
        Dim rptName As Object
        Dim prg As Object
        Dim collschk As Object
        Dim scr_prn As Object
        Dim s_abc As Object
        Dim obcnt As Object
        Dim sno As Object
        Dim cr_str As Object
        Dim whstr As Object
        Dim dr_str As Object
        Dim srk As Object
        Dim srno As Object
        Dim pmscolamt As Object
        Dim pmspcode As Object
        Dim osamt As Object
        Dim rowlabel As Object
        Dim jdobankamt As Object
        Dim jdocashamt As Object
        Dim d_flag As Object
        Dim d_dblbalance As Object
        Dim nscrno As Object
        Dim ndrno As Object
        Dim tpcode As Object
        Dim ssqln As Object
        Dim rstax As Object
        Dim ssql1 As Object
        Dim ssql4 As Object
        Dim ssql6 As Object
        Dim ssql3 As Object
        Dim x As Object
        Dim rowamt As Object
        Dim actype As Object
        Dim jscrpcode As Object
        Dim y As Object
        Dim lxcashamt As Object
        Dim lxbankamt As Object
        Dim lxcrcashamt As Object
        Dim lxcrbankamt As Object
        Dim ssql12 As Object
        Dim ssql5 As Object
        Dim ssql8 As Object
        Dim ssql9 As Object
        Dim rowpname As Object
        Dim pdt As Object
        Dim pmsexpbank As Object
        Dim pmsexpamt As Object
        Dim pmspdate As Object
        Dim pmsexpenseno As Object
        Dim lxdocashamt As Object
        Dim lxdobankamt As Object
        Dim lxduscramt As Object
        Dim lxdusdramt As Object
        Dim lxcashamt1 As Object
        Dim lxbankamt2 As Object
        Dim lxcrcashamt3 As Object
        Dim lxcrbankamt4 As Object
        Dim lxdusbankamt9 As Object
        Dim lxdusbankamt10 As Object
        Dim errlog As New clsPmsErrorLog

        ' This one connection carries every query and insert below. It is closed on each way out:
        ' the two date-dialog cancels, the reject box, the empty series grid and the normal end.
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        ' From here on a failing statement is skipped and the next one runs. A query that fails
        ' leaves its recordset closed, and the State = adStateOpen checks further down then fall
        ' back to zero amounts.
        On Error Resume Next

        Dim ssql, ssql_outst, ssql_incl, ssql2 As String
        Dim jstrcust As Integer
        Dim ssql7, pdt_yrfrm, pdt_from As String
        Dim aldate, ls_datefrom, ssyryrfrom, yearfrm, pm_dtfrom, pm_dtto As Date

        Dim rsmony As New ADODB.Recordset
        Dim rsgrand2 As New ADODB.Recordset
        Dim rsgrand As New ADODB.Recordset
        Dim rsgrand1 As New ADODB.Recordset
        Dim rsg As New ADODB.Recordset
        Dim rsobs As New ADODB.Recordset

        ' The dates as they were on entry are kept here so the else branch below can put them back
        ' after the company row has been read.
        orcdt1 = cdt1
        orcdt2 = cdt2

        Dim pmstype1 As String
        Dim pmscust(,) As String
        Dim mdchk As Boolean
        Dim pmsp_name As ADODB.Recordset

        ' When sort_param1 equals False, a missing date falls back to the company's financial year
        ' and the date dialog is always shown. Otherwise the dialog appears only when one of the
        ' dates is missing.
        If sort_param1 = False Then
            pmsp_name = New ADODB.Recordset
            ssql2 = "SELECT yearfrom, yearto,prefix From company"
            pmsp_name.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date counts as missing when it is not a date at all or equals the bare text
            ' 12:00:00 AM, a time with no date part. In that case both ends of the range come from
            ' the company row's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = pmsp_name.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = pmsp_name.Fields.Item("yearto").Value
                cdt1.AddDays(1)

                ' h_cdt1 also receives the year start from the same company row, next to cdt1.
                h_cdt1 = pmsp_name.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                ' With both dates already valid, the values captured on entry are restored
                ' unchanged.
                cdt1 = orcdt1
                cdt2 = orcdt2
            End If

            pmsp_name.Close()
            ' A dialog result of 5 ends the report. The connection is closed and the function
            ' exits without assigning a value, so the caller receives Nothing and temp1 is left as
            ' it was.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                ' This branch has the same cancel rule as the first one, but the dialog is shown
                ' only when a date is missing.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnn.Close()
                    Exit Function
                End If
            End If
        End If

        'Date Format In Ms-Access
        '*****************************************************************
        pstr_dtfrom = Format(cdt1, "MM/dd/yyyy")
        ' Month-first text is what the # date literals in all current-period filters below
        ' receive, so the day and month are read in that order whatever the machine's own date
        ' order.
        pstr_dtto = Format(cdt2, "MM/dd/yyyy")
        '*****************************************************************

        orcdt1 = cdt1
        orcdt2 = cdt2
        ' ls_datefrom is the cut-off handed to ReturnBalance for the opening rows. pm_dtfrom and
        ' pm_dtto are the two dates finally placed in crptdic for the caller.
        ls_datefrom = cdt1
        pm_dtfrom = cdt1
        pm_dtto = cdt2

        ssql2 = "SELECT yearfrom, yearto,prefix From company"
        rsyear = Nothing
        rsyear = New ADODB.Recordset
        ' The company row is read again after the dialog because the previous-period range depends
        ' on where the financial year starts.
        rsyear.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)

        ssyryrfrom = rsyear.Fields("yearfrom").Value

        ' The previous period runs from the year start to the day before the report's from date.
        ' Example: with the year starting on day D and the report starting ten days later, yearfrm
        ' becomes the ninth day after D. If the report starts on D itself, yearfrm stays D, and
        ' the previous period is that single day.
        If ssyryrfrom = cdt1 Then
            yearfrm = cdt1
        Else
            yearfrm = cdt1.AddDays(-1)
        End If

        ' These two strings bound every previous-period query: the previous outstanding loop and
        ' the previous liability row.
        pdt_yrfrm = Format(ssyryrfrom, "MM/dd/yyyy")
        pdt_from = Format(yearfrm, "MM/dd/yyyy")

        pmstype1 = ""
        qno = 0

        ' rsg lists the SALE bill series and stays open, because its cursor later drives all three
        ' per-series loops. Those loops stop at rsg's end as well as at qno, so there are never
        ' more series rows than SALE series.
        ssql_outst = "select seriesname as [SERIES NAME],SeriesDese from billseries where BillType='SALE'"
        rsg = Nothing
        rsg = New ADODB.Recordset
        rsg.Open(ssql_outst, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        seriescnt = 0
        If rsg.State = ADODB.ObjectStateEnum.adStateOpen Then
            ' seriescnt becomes the last index rather than the count. Example: 4 series give
            ' seriescnt 3, so the array below gets rows 0 to 3.
            If rsg.RecordCount > 0 Then
                seriescnt = rsg.RecordCount - 1
            Else
                ' The report still carries on after this message. With no series rows, rsg is at
                ' its end, so every per-series loop below runs zero times.
                MsgBox("Series Description Is Not Defined." & vbCrLf & "Plz Define And Try The Report Again!!", MsgBoxStyle.OkOnly)
            End If
        End If
        ' This first size only matters until the user's selection is known. The array is sized
        ' again from the ticked grid rows.
        ReDim pmscust(seriescnt, 1)

        ' The query lists series that have a description and fills the first list of the selection
        ' form. The heading, width and position values beside it are passed to Sk_LoadCusparty as
        ' they stand.
        ssql = "select SeriesDese,seriesname from billseries where SeriesDese<>''"
        custhead = "Select SeriesName:"
        custlen = "3600"
        custpos = "1"

        ssql_outst = "SELECT distinct mjournal.Type from mjournal where mjournal.mdate "
        rsmony = Nothing
        rsmony = New ADODB.Recordset
        rsmony.Open(ssql_outst, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Each distinct type is joined into one comma list. Example: rows Sales and Purchase give
        ' "Sales,Purchase", which becomes the second list of the form once Journal is appended
        ' below.
        If rsmony.RecordCount > 0 Then
            While rsmony.EOF = False

                If pmstype1 = "" Then
                    pmstype1 = rsmony.Fields.Item("Type").Value.ToString
                Else
                    pmstype1 = pmstype1 & "," & rsmony.Fields.Item("Type").Value.ToString
                End If

                rsmony.MoveNext()

            End While
        End If

        ' Journal is always added as the last item, so the second list offers at least that one
        ' entry even when no types were read.
        If pmstype1 <> "" Then
            ssql_outst = pmstype1 & ",Journal"
        Else
            ssql_outst = "Journal"
        End If

        typehead = "Type:"
        typelen = "3000"
        typepos = "1"

        ' The third list holds the single option Include Outstanding. Its tick is read later from
        ' the first data row of MSHFlexGrid3.
        ssql_incl = "Include Outstanding"
        collhead = "Select:"
        colllen = "2100"
        collpos = "1"

        pmsaccgrp = "Select Voucher Type "
        ' Opens the selection form with the series query, the type list and the outstanding
        ' option. The form stays loaded after this call so that its three grids can be read below,
        ' and every path that follows closes it.
        Sk_LoadCusparty(ssql, 0, custhead, custlen, custpos, 1, cnn, 0, "", "", ssql_outst, 1, typehead, typelen, typepos, 1, cnn, ssql_incl, 1, collhead, colllen, collpos, 1, cnn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked reject box closes the form and the connection and skips the rest. The function
        ' then ends without assigning a value, so the caller receives Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cnn.Close()
        Else

            pmscountno = 0

            ' Row 0 is the grid's header, so a grid with only one row offers no series to choose
            ' from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then            'if no child then exit
                SK_FrmCusparty.Close()
                cnn.Close()
                Exit Function
            End If

            ' The first pass only counts ticked rows (column 1 equal to 1) so that the array can
            ' be sized before it is filled. The second pass repeats the same test to copy the
            ' values in.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    pmsprefix_val = pmsprefix_val + 1
                    pmscountno = pmscountno + 1
                End If
            Next j

            ' When nothing is ticked, every series row is taken. Example: a grid with 4 rows
            ' (header plus 3) and no ticks gives pmscountno 3, an array of rows 0 to 2, and qno 2.
            If pmscountno = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    pmsprefix_val = pmsprefix_val + 1
                    pmscountno = pmscountno + 1
                Next j
            End If
            ' qno is the last array index. Each per-series loop runs sno from 0 up to qno, unless
            ' rsg runs out first.
            ReDim pmscust(pmscountno - 1, 1)
            qno = pmscountno - 1
            pmscountno = 0

            ' Column 3 is wrapped in single quotes so it can go straight into SQL IN lists and
            ' Left(...) filters, and column 2 becomes the row-label text. pmsprefix is reset on
            ' every ticked row, so afterwards it holds the length of the last selected series
            ' name.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    pmsprefix = Len(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3))
                    pmscust(pmscountno, 0) = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3) & "'"
                    pmscust(pmscountno, 1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2)
                    pmsprefix_val = pmsprefix_val + 1
                    pmscountno = pmscountno + 1
                End If
            Next j

            ' This fallback fills the array from every row when no tick was found, matching the
            ' count taken in the first fallback.
            If pmscountno = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    pmsprefix = Len(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3))
                    pmscust(pmscountno, 0) = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3) & "'"
                    pmscust(pmscountno, 1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2)
                    pmsprefix_val = pmsprefix_val + 1
                    pmscountno = pmscountno + 1
                Next j
            End If

            d_str1 = ""
            d_str2 = ""
            pmpcode = 0
            pmsoutst = 0
            pmamt = 0
            jstrcust = 0

            ' pmpcode is the number of data rows in the type grid. The last row is handled apart
            ' from the others, so only with two or more rows is there anything to collect.
            pmpcode = Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
            If pmpcode > 1 Then
                ' This loop leaves out the grid's last row. Each ticked row is trimmed, quoted and
                ' added to d_str1, which feeds every "mjournal.type in (...)" filter below.
                ' Example: ticking Sales and Purchase gives 'Sales','Purchase' and sets pmamt to
                ' 1.
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 2
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then
                        pmamt = 1
                        If d_str1 = "" Then
                            d_str1 = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2))) & "'"
                        Else
                            d_str1 = d_str1 & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2))) & "'"
                        End If
                        pmsprefix_val = pmsprefix_val + 1
                        jstrcust = jstrcust + 1
                    End If
                Next j

                ' When no row is ticked, the test looks at the last row's tick on every pass
                ' instead of row j. So either every row except the last joins d_str1, or none
                ' does.
                If jstrcust = 0 Then
                    For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 2
                        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1), 1) = 0 Then
                            If d_str1 = "" Then
                                d_str1 = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2))) & "'"
                            Else
                                d_str1 = d_str1 & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2))) & "'"
                            End If
                            pmsprefix_val = pmsprefix_val + 1
                        End If
                    Next j

                    ' An untouched grid (nothing ticked anywhere) enables both query families: the
                    ' mjournal queries through pmamt and the journal queries through pmsoutst.
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1), 1) = 0 Then
                        pmamt = 1
                        pmsoutst = 1
                    End If
                End If
            End If

            ' Ticking the last row, or ending with no types, enables the journal-table queries.
            ' Example with rows Sales, Purchase, Journal: ticking Purchase only gives pmamt 1 and
            ' pmsoutst 0. Ticking Journal only gives pmamt 0 and pmsoutst 1. Ticking nothing gives
            ' both flags 1. Because of this, at least one flag is always 1, and the branch choices
            ' below always pick a query.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid2.Rows - 1), 1) = 1 Or pmamt = 0 Then
                pmsoutst = 1
            End If

            mdchk = False
            pmscountsupp = 0

            ' The first data row of the third grid is the Include Outstanding option. When it is
            ' ticked, the outstanding sections are written.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                pmscountsupp = 1
            End If

            ' All three grids have been read into local values by this point, so the form can be
            ' closed before any report rows are written.
            SK_FrmCusparty.Close()

            ' The amounts go into the SQL and through Val as text, so the report runs with a decimal
            ' point whatever the culture writes, and the culture is set back at its end.
            Dim savedCulture As System.Globalization.CultureInfo = SK_SetDecimalPoint()

            ' temp1 is emptied before any row is written. The Total Expense query sums the whole
            ' table without a filter, so rows left over from an earlier run would be counted in
            ' it.
            ssql7 = "delete from temp1"
            cnn.Execute(ssql7)
            ssql7 = "delete from temp333"
            cnn.Execute(ssql7)

            ssql7 = ""
            rsmony = Nothing
            rsmony = New ADODB.Recordset
            ' The report words are read from the Parameter table's first row. A non-empty word
            ' becomes a quoted SQL prefix. Example: the word SB gives 'SB-', and the column "'SB-'
            ' + Sale.Invno" shows invoice 123 as SB-123. Without a word, an empty literal is used.
            rsmony.Open("Select * From Parameter", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rsmony.Fields.Item("SaleReportWord").Value.ToString <> "" Then
                snm = "'" & rsmony.Fields.Item("SaleReportWord").Value & "-'"
            Else
                snm = "''"
            End If

            If rsmony.Fields.Item("ToutReportWord").Value.ToString <> "" Then
                sbill = "'" & rsmony.Fields.Item("ToutReportWord").Value & "-'"
            Else
                sbill = "''"
            End If

            ' The recordset is closed only when it actually opened, then released so the variable
            ' can be reused for the next query.
            If IsNothing(rsmony) = False Then
                If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsmony.Close()
                End If
                rsmony = Nothing
            End If

            ' v2 starts empty in every call, so v3 is 1 and the progress window is always opened.
            ' Its handle prg is closed once all rows are written.
            v1 = v1 + 1
            v2 = v2 + 1
            v3 = v2
            ' The title shows the dates day first with two-digit years, unlike the month-first
            ' strings used in SQL.
            rptName = "Income And Expense Detail Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            If Val(v3) = 1 Then
                prg = pmsSetProcess("Please Wait !!! Preparing Report.....", rptName)
            End If
            collschk = 1
            scr_prn = 0
            s_abc = 0
            obcnt = 1
            ' obcnt ends up as the number of selected series, one more than the array's last
            ' index.
            obcnt = UBound(pmscust, 1) + 1
            sno = 0

            cr_str = ""
            whstr = ""
            dr_str = ""

            '************OPENING CASH IN HAND*******************************
            ssql2 = "select party.pname,party.pcode from party where (party.pcode=1 or party.accounttype=16) "
            ' Opening cash covers party code 1 and every party of account type 16. One row per
            ' party goes into the cash columns PDouble1 and PDouble2.
            rsobs = Nothing
            rsobs = New ADODB.Recordset
            rsobs.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rsobs.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rsobs.RecordCount > 0 Then
                    While rsobs.EOF = False
                        srk = ""
                        srno = ""

                        ' pmscolamt has not been given a value yet, so Val gives 0 and srno is
                        ' "00" for every cash row. Later sections use a single zero, so those
                        ' labels read "0" followed by the number.
                        If Val(pmscolamt) <= 9 Then
                            srk = "'00" & pmscolamt
                            srno = "00" & pmscolamt
                        Else
                            srk = "'" & pmscolamt
                            srno = pmscolamt
                        End If

                        ' The party codes are gathered into a comma list, across both the cash
                        ' loop and the bank loop.
                        If pmspcode = "" Then
                            pmspcode = rsobs.Fields.Item("PCODE").Value
                        Else
                            pmspcode = pmspcode & "," & rsobs.Fields.Item("PCODE").Value
                        End If

                        ' osamt is whatever ReturnBalance gives for this party on the from date.
                        ' Its sign decides which column receives it.
                        osamt = ReturnBalance(rsobs.Fields.Item("PCODE").Value, ls_datefrom, constring)

                        rowlabel = srno & "OP CASH IN HAND"

                        jdobankamt = 0
                        jdocashamt = 0

                        ' Non-negative balances go to the second column of the pair, negative ones
                        ' to the first. Example: a balance of -500 writes -500 into PDouble1 and 0
                        ' into PDouble2.
                        If osamt >= 0 Then
                            jdobankamt = osamt
                        Else
                            jdocashamt = osamt
                        End If

                        ssql7 = "insert into temp1(dstring,PDouble1,PDouble2) values ('" & rowlabel & "'," & jdocashamt & "," & jdobankamt & ")"
                        cnn.Execute(ssql7)

                        rsobs.MoveNext()
                    End While
                Else

                    ' With no cash party, a single zero row still gives the report its
                    ' opening-cash line.
                    rowlabel = srno & "OP CASH IN HAND"

                    jdobankamt = 0
                    jdocashamt = 0

                    ssql7 = "insert into temp1(dstring,PDouble1,PDouble2) values ('" & rowlabel & "'," & jdocashamt & "," & jdobankamt & ")"
                    cnn.Execute(ssql7)
                End If

                rsobs.Close()
            End If

            '************OPENING CASH AT BANK*******************************
            ssql2 = "select party.pname,party.pcode from party where (party.accounttype=7) "
            ' Opening bank covers parties of account type 7. The same sign split writes into the
            ' bank pair PDouble3 and PDouble4.
            rsobs = Nothing
            rsobs = New ADODB.Recordset
            rsobs.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rsobs.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rsobs.RecordCount > 0 Then
                    While rsobs.EOF = False

                        srk = ""
                        srno = ""

                        ' As in the cash loop, pmscolamt is still empty here. The single "0"
                        ' prefix makes every bank label "0OP CASH AT BANK".
                        If Val(pmscolamt) <= 9 Then
                            srk = "'0" & pmscolamt
                            srno = "0" & pmscolamt
                        Else
                            srk = "'" & pmscolamt
                            srno = pmscolamt
                        End If

                        If pmspcode = "" Then
                            pmspcode = rsobs.Fields.Item("PCODE").Value
                        Else
                            pmspcode = pmspcode & "," & rsobs.Fields.Item("PCODE").Value
                        End If

                        osamt = ReturnBalance(rsobs.Fields.Item("PCODE").Value, ls_datefrom, constring)

                        rowlabel = srno & "OP CASH AT BANK"

                        jdobankamt = 0
                        jdocashamt = 0

                        If osamt >= 0 Then
                            jdobankamt = osamt
                        Else
                            jdocashamt = osamt
                        End If

                        ssql7 = "insert into temp1(dstring,PDouble3,PDouble4) values ('" & rowlabel & "'," & jdocashamt & "," & jdobankamt & ")"
                        cnn.Execute(ssql7)

                        rsobs.MoveNext()

                    End While
                Else

                    ' With no bank party, one zero row keeps the opening-bank line on the report.
                    rowlabel = srno & "OP CASH AT BANK"

                    jdobankamt = 0
                    jdocashamt = 0

                    ssql7 = "insert into temp1(dstring,PDouble3,PDouble4) values ('" & rowlabel & "'," & jdocashamt & "," & jdobankamt & ")"
                    cnn.Execute(ssql7)
                End If

                rsobs.Close()
            End If

            ' This block writes one current-period row and one previous-period row per selected
            ' series, plus a Total Outstanding row. Only the Include Outstanding tick turns it on.
            If pmscountsupp = 1 Then
                '************Current Period Outstanding*************************************************
                d_flag = ""
                ' The number is advanced twice: first for the heading number kept in d_dblbalance,
                ' then again for the first series row. Example: from empty, the heading gets "01"
                ' and the first series row gets "02".
                pmscolamt = pmscolamt + 1
                srk = ""
                srno = ""

                If Val(pmscolamt) <= 9 Then
                    srk = "'0" & pmscolamt
                    srno = "0" & pmscolamt
                Else
                    srk = "'" & pmscolamt
                    srno = pmscolamt
                End If
                d_dblbalance = srno
                ' rsg is rewound so each series loop starts at the first SALE series. The cursor
                ' position is shared by all three loops.
                If rsg.RecordCount > 0 Then
                    rsg.MoveFirst()
                End If
                pmscolamt = pmscolamt + 1

                sno = 0

                ' The loop stops at whichever comes first: the selected count or the SALE series
                ' count. Example: 3 selected series and 2 SALE series give 2 rows. 3 selected and
                ' 5 SALE series give 3 rows.
                Do While sno <= qno And rsg.EOF = False

                    srk = ""
                    srno = ""

                    If Val(pmscolamt) <= 9 Then
                        srk = "'0" & pmscolamt
                        srno = "0" & pmscolamt
                    Else
                        srk = "'" & pmscolamt
                        srno = pmscolamt
                    End If

                    ' These switches are reset for each series. s_abc 0 selects the no-match first
                    ' query, collschk 1 selects sales, and nscrno 0 leaves journal rows out of the
                    ' union.
                    s_abc = 0
                    nscrno = 0
                    ndrno = 0
                    tpcode = 0
                    collschk = 1

                    ' The report words are read again here with an IsDBNull test. An empty but
                    ' non-null word therefore gives the prefix '-' in this loop, while the earlier
                    ' reading gave ''.
                    rsmony = Nothing
                    rsmony = New ADODB.Recordset
                    rsmony.Open("Select * From Parameter", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsmony.Fields.Item("SaleReportWord").Value) Then
                        snm = "'" & rsmony.Fields.Item("SaleReportWord").Value & "-'"
                    Else
                        snm = "''"
                    End If

                    If Not IsDBNull(rsmony.Fields.Item("ToutReportWord").Value) Then
                        sbill = "'" & rsmony.Fields.Item("ToutReportWord").Value & "-'"
                    Else
                        sbill = "''"
                    End If

                    If IsNothing(rsmony) = False Then
                        If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                            rsmony.Close()
                        End If
                        rsmony = Nothing
                    End If

                    ' The query matches no row (party code 0 and gross 0). It serves as the fixed
                    ' first arm of the union below, so that ssqln always holds a valid query.
                    ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where party.pcode = (0) And Sale.pcode = (0) And Sale.gross = (0)"
                    If Val(s_abc) = 0 Then
                        ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where party.pcode = (0) And Sale.pcode = (0) And Sale.gross = (0)"
                    Else
                        ' With s_abc non-zero, opening-balance Distribution rows with unpaid debit
                        ' are used instead. When a series is given, they are narrowed to that
                        ' series, and only if openingbalance holds any row for it.
                        If LTrim(RTrim(pmscust(sno, 0))) <> "" Then
                            ssql2 = "Select SeriesName From openingbalance where SeriesName in(" & pmscust(sno, 0) & ") "
                            rstax = Nothing
                            rstax = New ADODB.Recordset
                            rstax.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                            If rstax.RecordCount > 0 Then
                                ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2, 'O-DIST-' + Openingbalance.no1 As Invno,'' as add1,'' as add2, Openingbalance.no1 As Invnoo,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate, '' As Lrdate,Openingbalance.duedate As duedate, Openingbalance.dramount As gross, Openingbalance.paid As Paid, Openingbalance.narration As Remarks,Openingbalance.SERIESNAME AS SERIESNAME  FROM Openingbalance INNER JOIN party ON Openingbalance.pcode = party.pcode WHERE (((Openingbalance.dramount)>0))  And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' and Openingbalance.SeriesName in(" & pmscust(sno, 0) & ") "
                            End If
                            If IsNothing(rstax) = False Then
                                If rstax.State = 1 Then
                                    rstax.Close()
                                End If
                                rstax = Nothing
                            End If
                        Else
                            ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2, 'O-DIST-' + Openingbalance.no1 As Invno,'' as add1,'' as add2, Openingbalance.no1 As Invnoo,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate, '' As Lrdate,Openingbalance.duedate As duedate, Openingbalance.dramount As gross, Openingbalance.paid As Paid, Openingbalance.narration As Remarks,Openingbalance.SERIESNAME AS SERIESNAME FROM Openingbalance INNER JOIN party ON Openingbalance.pcode = party.pcode WHERE (((Openingbalance.dramount)>0)) And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution'"
                        End If
                    End If

                    ' Sales dated inside the report period that are not fully paid. When a series
                    ' is given, the invoice number's first pmsprefix characters must match the
                    ' quoted series name.
                    If LTrim(RTrim(pmscust(sno, 0))) <> "" Then
                        ssql1 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where Sale.Invdate Between #" & pstr_dtfrom & "# And #" & pstr_dtto & "#  And Sale.Gross > Sale.Paid And Left(Sale.Invno,'" & pmsprefix & "') In (" & pmscust(sno, 0) & ")"
                    Else
                        ssql1 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where Sale.Invdate Between #" & pstr_dtfrom & "# And #" & pstr_dtto & "#  And Sale.Gross > Sale.Paid"
                    End If

                    ' Transfers out in the period that are not fully paid. The series filter is
                    ' added only when transferout holds rows for that series.
                    If LTrim(RTrim(pmscust(sno, 0))) <> "" Then
                        ssql2 = "Select SeriesName From transferout where SeriesName in(" & pmscust(sno, 0) & ") "
                        rstax = Nothing
                        rstax = New ADODB.Recordset
                        rstax.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                        If rstax.RecordCount > 0 Then
                            ssql4 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & sbill & " + Transferout.Invno As Invno,Transferout.Address1 as add1,Transferout.Address2 as add2,Transferout.Invno As Invnoo,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.Lrdate As Lrdate,Transferout.duedate,Transferout.gross As gross,Transferout.Paid As Paid,Transferout.remarks As Remarks,TRANSFEROUT.SERIESNAME AS SERIESNAME FROM Transferout INNER JOIN party ON Transferout.Pcode = party.pcode Where Transferout.Invdate Between #" & pstr_dtfrom & "# And #" & pstr_dtto & "#  And Transferout.Gross > Transferout.Paid and seriesname in (" & pmscust(sno, 0) & ")"
                        End If
                        If IsNothing(rstax) = False Then
                            If rstax.State = 1 Then
                                rstax.Close()
                            End If
                            rstax = Nothing
                        End If
                    Else
                        ssql4 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & sbill & " + Transferout.Invno As Invno,Transferout.Address1 as add1,Transferout.Address2 as add2,Transferout.Invno As Invnoo,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.Lrdate As Lrdate,Transferout.duedate,Transferout.gross As gross,Transferout.Paid As Paid,Transferout.remarks As Remarks,TRANSFEROUT.SERIESNAME AS SERIESNAME FROM Transferout INNER JOIN party ON Transferout.Pcode = party.pcode Where Transferout.Invdate Between #" & pstr_dtfrom & "# And #" & pstr_dtto & "#  And Transferout.Gross > Transferout.Paid"
                    End If

                    ' Journal debit lines dated in the period whose debit amount still exceeds
                    ' what has been paid, shaped into the same columns so they can join the union.
                    ssql6 = "SELECT party.pcode,party.pname AS Party, Party.City AS City, Party.Phone1 AS Ph1, Party.Phone2 AS Ph2, Party.Phone3 AS Ph3,Party.Address1,Party.Address2, 'JUR-'+ JOURNAL.mno AS Invno,'' as add1,'' as add2,JOURNAL.mno AS Invnoo, Len(JOURNAL.mno) AS Linv, JOURNAL.mdate AS Invdate, ' ' AS Lrdate, journal.cleardate, journaldetail.dramount AS gross, journaldetail.paid AS Paid, journal.narration AS Remarks,'' AS SERIESNAME FROM (JOURNAL LEFT JOIN journaldetail ON journaldetail.mno=journal.mno) LEFT JOIN party ON journaldetail.Pcode = party.pcode WHERE journaldetail.dramount >paid AND JOURNAL.MDATE Between #" & pstr_dtfrom & "# And #" & pstr_dtto & "#  "

                    ' collschk picks the arms of the union: 1 takes sales, 2 transfers, and 3
                    ' both. A non-zero nscrno adds the journal arm. UNION drops rows that are
                    ' identical across arms before the outer sum runs.
                    If collschk = 1 Then
                        If nscrno = 0 Then
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " Order By Party,Invdate,Linv,Invno"
                        Else
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " union " & ssql6 & "  Order By Party,Invdate,Linv,Invno"
                        End If
                    ElseIf collschk = 2 Then
                        If nscrno = 0 Then
                            ssql3 = "" & ssqln & " UNION " & ssql4 & " Order By Party,Invdate,Linv,Invno"
                        Else
                            ssql3 = "" & ssqln & " UNION " & ssql4 & " union " & ssql6 & " Order By Party,Invdate,Linv,Invno"
                        End If
                    ElseIf collschk = 3 Then
                        If nscrno = 0 Then
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " UNION " & ssql4 & " Order By Party,Invdate,Linv,Invno"
                        Else
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " UNION " & ssql4 & " union " & ssql6 & " Order By Party,Invdate,Linv,Invno"
                        End If
                    End If

                    rsmony = Nothing
                    rsmony = New ADODB.Recordset
                    ' The union is wrapped so only its unpaid total comes back. Example: invoices
                    ' of 1000 with 400 paid and 500 with 0 paid give gross2 of 1100.
                    ssql3 = "Select sum(gross-paid) as gross2 from (" & ssql3 & ")"
                    rsmony.Open(ssql3, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                    x = rsmony.RecordCount
                    If x > 0 Then

                        While rsmony.EOF = False

                            ' The label carries the running number and the series description, and
                            ' it is also added to d_flag so the outstanding total can find this
                            ' row.
                            rowlabel = srno & "Outstanding For " & pmscust(sno, 1) & " For Current Period"

                            If d_flag = "" Then
                                d_flag = "'" & rowlabel & "'"
                            Else
                                d_flag = d_flag & ",'" & rowlabel & "'"
                            End If
                            ' An empty period makes SUM return Null. ToString then gives an empty
                            ' string, and Val turns it into 0 instead of failing the insert.
                            rowamt = Val(rsmony.Fields.Item("Gross2").Value.ToString)
                            aldate = Nothing
                            actype = ""

                            ssql7 = "insert into temp1(dstring,Pdouble2) values ('" & rowlabel & "'," & rowamt & ")"
                            cnn.Execute(ssql7)
                            rsmony.MoveNext()
                        End While
                    Else

                        ' When the sum query returns no row, a zero row with the same label is
                        ' written, so every selected series still gets its line.
                        rowlabel = srno & "Outstanding For " & pmscust(sno, 1) & " For Current Period"

                        If d_flag = "" Then
                            d_flag = "'" & rowlabel & "'"
                        Else
                            d_flag = d_flag & ",'" & rowlabel & "'"
                        End If
                        rowamt = 0
                        aldate = Nothing
                        actype = ""

                        ssql7 = "insert into temp1(dstring,Pdouble2) values ('" & rowlabel & "'," & rowamt & ")"
                        cnn.Execute(ssql7)
                    End If
                    If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rsmony.Close()
                    End If
                    ' Each series takes the next number, and rsg steps forward together with sno.
                    pmscolamt = pmscolamt + 1
                    sno = sno + 1
                    rsg.MoveNext()
                Loop

                '************Prev Year Outstanding*************************************************************************
                pmscolamt = pmscolamt + 1
                srk = ""
                srno = ""
                ' The previous-period section gets its own heading number, kept in d_dblbalance,
                ' and the first series row again takes the number after it.
                If Val(pmscolamt) <= 9 Then
                    srk = "'0" & pmscolamt
                    srno = "0" & pmscolamt
                Else
                    srk = "'" & pmscolamt
                    srno = pmscolamt
                End If
                d_dblbalance = srno

                If rsg.RecordCount > 0 Then
                    rsg.MoveFirst()
                End If

                pmscolamt = pmscolamt + 1

                sno = 0

                ' This loop mirrors the current-period loop. Only the date bounds change, to the
                ' year start up to the previous-period end computed earlier.
                Do While sno <= qno And rsg.EOF = False

                    srk = ""
                    srno = ""

                    If Val(pmscolamt) <= 9 Then
                        srk = "'0" & pmscolamt
                        srno = "0" & pmscolamt
                    Else
                        srk = "'" & pmscolamt
                        srno = pmscolamt
                    End If

                    ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where party.pcode = (0) And Sale.pcode = (0) And Sale.gross = (0)"
                    If Val(s_abc) = 0 Then
                        ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where party.pcode = (0) And Sale.pcode = (0) And Sale.gross = (0)"
                    Else
                        If LTrim(RTrim(pmscust(sno, 0))) <> "" Then
                            ssql2 = "Select SeriesName From openingbalance where SeriesName in(" & pmscust(sno, 0) & ") "
                            rstax = Nothing
                            rstax = New ADODB.Recordset
                            rstax.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                            If rstax.RecordCount > 0 Then
                                ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2, 'O-DIST-' + Openingbalance.no1 As Invno,'' as add1,'' as add2, Openingbalance.no1 As Invnoo,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate, '' As Lrdate,Openingbalance.duedate As duedate, Openingbalance.dramount As gross, Openingbalance.paid As Paid, Openingbalance.narration As Remarks,Openingbalance.SERIESNAME AS SERIESNAME  FROM Openingbalance INNER JOIN party ON Openingbalance.pcode = party.pcode WHERE (((Openingbalance.dramount)>0))  And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' and Openingbalance.SeriesName in(" & pmscust(sno, 0) & ") "
                            End If
                            If IsNothing(rstax) = False Then
                                If rstax.State = 1 Then
                                    rstax.Close()
                                End If
                                rstax = Nothing
                            End If
                        Else
                            ssqln = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2, 'O-DIST-' + Openingbalance.no1 As Invno,'' as add1,'' as add2, Openingbalance.no1 As Invnoo,Len(Openingbalance.no1) As Linv, Openingbalance.date As Invdate, '' As Lrdate,Openingbalance.duedate As duedate, Openingbalance.dramount As gross, Openingbalance.paid As Paid, Openingbalance.narration As Remarks,Openingbalance.SERIESNAME AS SERIESNAME FROM Openingbalance INNER JOIN party ON Openingbalance.pcode = party.pcode WHERE (((Openingbalance.dramount)>0)) And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution'"
                        End If
                    End If

                    If LTrim(RTrim(pmscust(sno, 0))) <> "" Then
                        ' Sales from the year start to the previous-period end that are still not
                        ' fully paid, filtered by series prefix in the same way as the
                        ' current-period query.
                        ssql1 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where Sale.Invdate Between #" & pdt_yrfrm & "# And #" & pdt_from & "#  And Sale.Gross > Sale.Paid And Left(Sale.Invno,'" & pmsprefix & "') In (" & pmscust(sno, 0) & ")"
                    Else
                        ssql1 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & snm & " + Sale.Invno As Invno,Sale.Address1 as add1,Sale.Address2 as add2,Sale.Invno As Invnoo,Len(Sale.Invno) As Linv, Sale.Invdate As Invdate,Sale.Lrdate As Lrdate,Sale.duedate,Sale.gross As gross,Sale.Paid As Paid,Sale.remarks As Remarks,SALE.SERIESNAME AS SERIESNAME FROM sale INNER JOIN party ON Sale.Pcode = party.pcode Where Sale.Invdate Between #" & pdt_yrfrm & "# And #" & pdt_from & "#  And Sale.Gross > Sale.Paid"
                    End If

                    If LTrim(RTrim(pmscust(sno, 0))) <> "" Then
                        ssql2 = "Select SeriesName From transferout where SeriesName in(" & pmscust(sno, 0) & ") "
                        rstax = Nothing
                        rstax = New ADODB.Recordset
                        rstax.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                        If rstax.RecordCount > 0 Then
                            ssql4 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & sbill & " + Transferout.Invno As Invno,Transferout.Address1 as add1,Transferout.Address2 as add2,Transferout.Invno As Invnoo,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.Lrdate As Lrdate,Transferout.duedate,Transferout.gross As gross,Transferout.Paid As Paid,Transferout.remarks As Remarks,TRANSFEROUT.SERIESNAME AS SERIESNAME FROM Transferout INNER JOIN party ON Transferout.Pcode = party.pcode Where Transferout.Invdate Between #" & pdt_yrfrm & "# And #" & pdt_from & "#  And Transferout.Gross > Transferout.Paid and seriesname in (" & pmscust(sno, 0) & ")"
                        End If
                        If IsNothing(rstax) = False Then
                            If rstax.State = 1 Then
                                rstax.Close()
                            End If
                            rstax = Nothing
                        End If
                    Else
                        ssql4 = "SELECT party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Party.Address1,Party.Address2," & sbill & " + Transferout.Invno As Invno,Transferout.Address1 as add1,Transferout.Address2 as add2,Transferout.Invno As Invnoo,Len(Transferout.Invno) As Linv, Transferout.Invdate As Invdate,Transferout.Lrdate As Lrdate,Transferout.duedate,Transferout.gross As gross,Transferout.Paid As Paid,Transferout.remarks As Remarks,TRANSFEROUT.SERIESNAME AS SERIESNAME FROM Transferout INNER JOIN party ON Transferout.Pcode = party.pcode Where Transferout.Invdate Between #" & pdt_yrfrm & "# And #" & pdt_from & "#  And Transferout.Gross > Transferout.Paid"
                    End If

                    ssql6 = "SELECT party.pcode,party.pname AS Party, Party.City AS City, Party.Phone1 AS Ph1, Party.Phone2 AS Ph2, Party.Phone3 AS Ph3,Party.Address1,Party.Address2, 'JUR-'+ JOURNAL.mno AS Invno,'' as add1,'' as add2,JOURNAL.mno AS Invnoo, Len(JOURNAL.mno) AS Linv, JOURNAL.mdate AS Invdate, ' ' AS Lrdate, journal.cleardate, journaldetail.dramount AS gross, journaldetail.paid AS Paid, journal.narration AS Remarks,'' AS SERIESNAME FROM (JOURNAL LEFT JOIN journaldetail ON journaldetail.mno=journal.mno) LEFT JOIN party ON journaldetail.Pcode = party.pcode WHERE journaldetail.dramount >paid AND JOURNAL.MDATE Between #" & pdt_yrfrm & "# And #" & pdt_from & "#  "

                    If collschk = 1 Then
                        If nscrno = 0 Then
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " Order By Party,Invdate,Linv,Invno"
                        Else
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " union " & ssql6 & "  Order By Party,Invdate,Linv,Invno"
                        End If
                    ElseIf collschk = 2 Then
                        If nscrno = 0 Then
                            ssql3 = "" & ssqln & " UNION " & ssql4 & " Order By Party,Invdate,Linv,Invno"
                        Else
                            ssql3 = "" & ssqln & " UNION " & ssql4 & " union " & ssql6 & " Order By Party,Invdate,Linv,Invno"
                        End If
                    ElseIf collschk = 3 Then
                        If nscrno = 0 Then
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " UNION " & ssql4 & " Order By Party,Invdate,Linv,Invno"
                        Else
                            ssql3 = "" & ssqln & " UNION " & ssql1 & " UNION " & ssql4 & " union " & ssql6 & " Order By Party,Invdate,Linv,Invno"
                        End If
                    End If

                    rsmony = Nothing
                    rsmony = New ADODB.Recordset
                    ssql3 = "Select sum(gross-paid) as gross2 from (" & ssql3 & ")"
                    rsmony.Open(ssql3, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                    x = rsmony.RecordCount
                    If x > 0 Then

                        While rsmony.EOF = False

                            ' Previous-period labels join the same d_flag list, so Total
                            ' Outstanding covers both periods.
                            rowlabel = srno & "Outstanding For " & pmscust(sno, 1) & " For Prev. Period"

                            If d_flag = "" Then
                                d_flag = "'" & rowlabel & "'"
                            Else
                                d_flag = d_flag & ",'" & rowlabel & "'"
                            End If
                            rowamt = Val(rsmony.Fields.Item("Gross2").Value.ToString)
                            aldate = Nothing
                            actype = ""
                            ssql7 = "insert into temp1(dstring,Pdouble2) values ('" & rowlabel & "'," & rowamt & ")"
                            cnn.Execute(ssql7)
                            rsmony.MoveNext()
                        End While
                    Else

                        rowlabel = srno & "Outstanding For " & pmscust(sno, 1) & " For Prev. Period"

                        If d_flag = "" Then
                            d_flag = "'" & rowlabel & "'"
                        Else
                            d_flag = d_flag & ",'" & rowlabel & "'"
                        End If
                        rowamt = 0
                        aldate = Nothing
                        actype = ""
                        ' The zero row here also writes an empty dstring1, the only difference
                        ' from the current-period zero row.
                        ssql7 = "insert into temp1(dstring,dstring1,Pdouble2) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                        cnn.Execute(ssql7)

                    End If
                    If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rsmony.Close()
                    End If

                    pmscolamt = pmscolamt + 1
                    sno = sno + 1
                    rsg.MoveNext()
                Loop

                '***************TOTAL OUTSTANDING**************************************************
                pmscolamt = pmscolamt + 1
                srk = ""
                srno = ""
                If Val(pmscolamt) <= 9 Then
                    srk = "'0" & pmscolamt
                    srno = "0" & pmscolamt
                Else
                    srk = "'" & pmscolamt
                    srno = pmscolamt
                End If
                ' jscrpcode keeps this total's number, and it is overwritten by each later total
                ' section.
                jscrpcode = srno

                ' Outstanding rows fill only PDouble2, so the other three sums come back Null and
                ' become 0 through Val. Example: current rows of 600 and 400 and a previous row of
                ' 100 give a Total Outstanding of 1100 in PDouble2.
                ssql2 = "select sum(Pdouble1) as cshcr,sum(Pdouble2) as cshdr,sum(Pdouble3) as bnkcr,sum(Pdouble4) as bnkdr from temp1 where temp1.dstring in (" & d_flag & ")"
                rsmony = Nothing
                rsmony = New ADODB.Recordset
                rsmony.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                y = rsmony.RecordCount
                If y > 0 Then
                    While rsmony.EOF = False

                        rowlabel = srno & "Total Outstanding"

                        ' dr_str collects the labels of every total row. The grand total later
                        ' leaves out rows with these labels so that totals are not added in a
                        ' second time.
                        If dr_str = "" Then
                            dr_str = "'" & rowlabel & "'"
                        Else
                            dr_str = dr_str & ",'" & rowlabel & "'"
                        End If
                        lxcashamt = 0
                        lxbankamt = 0
                        lxcrcashamt = 0
                        lxcrbankamt = 0

                        If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                            If rsmony.RecordCount > 0 Then
                                lxcashamt = Val(rsmony.Fields.Item("cshcr").Value.ToString)
                                lxbankamt = Val(rsmony.Fields.Item("cshdr").Value.ToString)
                                lxcrcashamt = Val(rsmony.Fields.Item("bnkcr").Value.ToString)
                                lxcrbankamt = Val(rsmony.Fields.Item("bnkdr").Value.ToString)
                            Else
                                lxcashamt = 0
                                lxbankamt = 0
                                lxcrcashamt = 0
                                lxcrbankamt = 0
                            End If
                        Else
                            lxcashamt = 0
                            lxbankamt = 0
                            lxcrcashamt = 0
                            lxcrbankamt = 0
                        End If
                        ssql7 = "insert into temp1(dstring,Pdouble1,Pdouble2,Pdouble3,Pdouble4) values ('" & rowlabel & "'," & lxcashamt & "," & lxbankamt & "," & lxcrcashamt & "," & lxcrbankamt & ")"
                        cnn.Execute(ssql7)
                        rsmony.MoveNext()
                    End While
                Else
                    rowlabel = srno & "Total Outstanding"
                    If dr_str = "" Then
                        dr_str = "'" & rowlabel & "'"
                    Else
                        dr_str = dr_str & ",'" & rowlabel & "'"
                    End If
                    lxcashamt = 0
                    lxbankamt = 0
                    lxcrcashamt = 0
                    lxcrbankamt = 0
                    ssql7 = "insert into temp1(dstring,Pdouble1,Pdouble2,Pdouble3,Pdouble4) values ('" & rowlabel & "'," & lxcashamt & "," & lxbankamt & "," & lxcrcashamt & "," & lxcrbankamt & ")"
                    cnn.Execute(ssql7)
                End If
                If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsmony.Close()
                End If

                '**********************************************************************************
            End If

            '*********************COLLECTION FROM EACH SERIES**********************************
            If rsg.RecordCount > 0 Then
                ' rsg is rewound again so the collection loop walks the same series in the same
                ' order as the outstanding loops.
                rsg.MoveFirst()
            End If

            pmscolamt = pmscolamt + 1
            sno = 0

            Do While sno <= qno And rsg.EOF = False

                srk = ""
                srno = ""

                If Val(pmscolamt) <= 9 Then
                    srk = "'0" & pmscolamt
                    srno = "0" & pmscolamt
                Else
                    srk = "'" & pmscolamt
                    srno = pmscolamt
                End If

                ' Sums amounts of adjustments of type 11 or 15 that link a debit money entry in
                ' the period to a sale whose invoice starts with this series, split by the paying
                ' party's account type (16 CASH, 17 BANK). srk opens the quoted label, so a number
                ' of 5 gives the column '05Collection from <description>'.
                ssql2 = "Select " & srk & "Collection from " & pmscust(sno, 1) & "' as party,iif(party.accounttype=16,'CASH',IIF(party.accounttype=17,'BANK')) AS actype,sum(adjustvalue.amount) as Gross from ((([Money] left join moneydetail on [money].mno=moneydetail.mno)LEFT JOIN PARTY on moneydetail.pcode=party.pcode)left join adjustvalue on (adjustvalue.tono=moneydetail.mno or adjustvalue.fromno=moneydetail.mno))left join sale on (adjustvalue.tono=sale.invno or adjustvalue.fromno=sale.invno)  where (adjustvalue.type=11 or adjustvalue.type=15) And Left(Sale.Invno," & pmsprefix & ") In (" & pmscust(sno, 0) & ") and moneydetail.acctype='Dr' and [money].mdate between #" & pstr_dtfrom & "# And #" & pstr_dtto & "#  GROUP BY party.accounttype "

                rsmony = Nothing
                rsmony = New ADODB.Recordset
                rsmony.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                y = rsmony.RecordCount
                If y > 0 Then
                    While rsmony.EOF = False

                        ' The label arrives from the query already numbered, so no prefix is added
                        ' here.
                        rowlabel = rsmony.Fields.Item("party").Value.ToString
                        rowamt = rsmony.Fields.Item("Gross").Value.ToString
                        aldate = Nothing
                        actype = rsmony.Fields.Item("actype").Value.ToString
                        ' Cash collections go to PDouble2 and bank collections to PDouble4, beside
                        ' the opening cash and bank pairs.
                        If actype = "CASH" Then
                            ssql7 = "insert into temp1(dstring,dstring1,Pdouble2) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                        ElseIf actype = "BANK" Then
                            ssql7 = "insert into temp1(dstring,dstring1,Pdouble4) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                        End If
                        cnn.Execute(ssql7)

                        rsmony.MoveNext()

                    End While

                Else
                    ' When the query returns no row, the label is built here with srno and a zero
                    ' amount, so the series line still appears.
                    rowlabel = srno & "Collection from " & pmscust(sno, 1)

                    rowamt = 0
                    aldate = Nothing
                    actype = ""
                    ssql7 = "insert into temp1(dstring,dstring1,Pdouble2) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                    cnn.Execute(ssql7)
                End If
                If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsmony.Close()
                End If

                pmscolamt = pmscolamt + 1
                sno = sno + 1
                rsg.MoveNext()
            Loop

            '*********************ADVANCE & OTHER COLLECTION***********************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If

            ' The first arm totals all debit money entries in the period by account type and puts
            ' them in Gross1, with Gross2 set to 0.
            ssql = "Select " & srk & "Advance & Other Collection' as party,iif(party.accounttype=16,'CASH',IIF(party.accounttype=17,'BANK')) AS actype,sum(moneydetail.dramount) as Gross1,0 AS Gross2 from ([Money] left join moneydetail on [money].mno=moneydetail.mno)LEFT JOIN PARTY on moneydetail.pcode=party.pcode where moneydetail.acctype='Dr' and [money].mdate between #" & pstr_dtfrom & "# And #" & pstr_dtto & "# group by party.accounttype "

            ' The second arm totals the type 11 and 15 adjustments against those same money
            ' entries and puts them in Gross2, with Gross1 set to 0.
            ssql_outst = "Select " & srk & "Advance & Other Collection' as party,iif(party.accounttype=16,'CASH',IIF(party.accounttype=17,'BANK')) AS actype,0 AS Gross1,sum(adjustvalue.amount) as Gross2 from (([Money] left join moneydetail on [money].mno=moneydetail.mno)LEFT JOIN PARTY on moneydetail.pcode=party.pcode)left join adjustvalue on (adjustvalue.tono=moneydetail.mno or adjustvalue.fromno=moneydetail.mno) where (adjustvalue.type=11 or adjustvalue.type=15) and moneydetail.acctype='Dr' and [money].mdate between #" & pstr_dtfrom & "# And #" & pstr_dtto & "# group by party.accounttype "

            ' UNION ALL keeps both arms' rows, and the outer grouping gives Gross1 minus Gross2
            ' for each account type. Example: cash receipts of 10000, of which 7000 were adjusted
            ' against bills, leave 3000 as advance and other collection in the cash column.
            ssql2 = "Select party,actype,sum(Gross1) as gross3,sum(Gross2) as gross4,sum(Gross1-Gross2) as gross from (" & ssql & " UNION ALL " & ssql_outst & ") GROUP by party,actype"

            rsmony = Nothing
            rsmony = New ADODB.Recordset
            rsmony.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            y = rsmony.RecordCount
            If y > 0 Then
                While rsmony.EOF = False

                    rowlabel = rsmony.Fields.Item("party").Value.ToString
                    rowamt = rsmony.Fields.Item("Gross").Value.ToString
                    aldate = Nothing
                    actype = rsmony.Fields.Item("actype").Value.ToString
                    If actype = "CASH" Then
                        ssql7 = "insert into temp1(dstring,dstring1,Pdouble2) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                    ElseIf actype = "BANK" Then
                        ssql7 = "insert into temp1(dstring,dstring1,Pdouble4) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                    End If
                    cnn.Execute(ssql7)

                    rsmony.MoveNext()
                End While
            Else
                rowlabel = srno & "Advance & Other Collection"

                rowamt = 0
                aldate = Nothing
                actype = ""
                ssql7 = "insert into temp1(dstring,dstring1,Pdouble2) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                cnn.Execute(ssql7)
            End If
            If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsmony.Close()
            End If

            '********************TOTAL COLLECTION (BANK & CASH)*******************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If
            jscrpcode = srno
            ' Total Collection is every debit money entry in the period, grouped by cash or bank
            ' account type. Its labels join dr_str so the grand total leaves them out.
            ssql2 = "Select " & srk & "Total Collection' as party,iif(party.accounttype=16,'CASH',IIF(party.accounttype=17,'BANK')) AS actype,sum(moneydetail.dramount) as Gross from ([Money] left join moneydetail on [money].mno=moneydetail.mno)LEFT JOIN PARTY on moneydetail.pcode=party.pcode where moneydetail.acctype='Dr' and [money].mdate between #" & pstr_dtfrom & "# And #" & pstr_dtto & "# group by party.accounttype "
            rsmony = Nothing
            rsmony = New ADODB.Recordset
            rsmony.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            y = rsmony.RecordCount
            If y > 0 Then
                While rsmony.EOF = False
                    rowlabel = rsmony.Fields.Item("party").Value.ToString
                    If dr_str = "" Then
                        dr_str = "'" & rowlabel & "'"
                    Else
                        dr_str = dr_str & ",'" & rowlabel & "'"
                    End If
                    rowamt = rsmony.Fields.Item("Gross").Value.ToString
                    aldate = Nothing
                    actype = rsmony.Fields.Item("actype").Value.ToString
                    If actype = "CASH" Then
                        ssql7 = "insert into temp1(dstring,dstring1,Pdouble2) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                    ElseIf actype = "BANK" Then
                        ssql7 = "insert into temp1(dstring,dstring1,Pdouble4) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                    End If
                    cnn.Execute(ssql7)
                    rsmony.MoveNext()
                End While

            Else
                rowlabel = srno & "Total Collection"
                If dr_str = "" Then
                    dr_str = "'" & rowlabel & "'"
                Else
                    dr_str = dr_str & ",'" & rowlabel & "'"
                End If

                rowamt = 0
                aldate = Nothing
                actype = ""
                ssql7 = "insert into temp1(dstring,dstring1,Pdouble2) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                cnn.Execute(ssql7)

            End If
            If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsmony.Close()
            End If

            '*************************** Expense Detail ***************************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If

            'Expense paid in cash
            ssql1 = "Select  distinct  mjournal.mno from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournal.type in (" & d_str1 & ") and mjournaldetail.acctype='DR' and party.accounttype=16 and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "
            ssql4 = "Select distinct  journal.mno from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='Journal' and adjustvalue.type=4  and journaldetail.acctype='DR' and party.accounttype=16 and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "#  "

            ' For those journals, sums the settled amounts per expense party (account types 2, 10
            ' and 11) on the credit side. The journal-table query below does the same without the
            ' type filter.
            ssql12 = "Select '1' as type1,party.pcode,party.pname,sum(adjustvalue.amount) as pamt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where mjournal.mno in(" & ssql1 & ") and adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname"
            ssql5 = "Select '1' as type1, party.pcode,party.pname,sum(adjustvalue.amount) as pamt from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where journal.mno in(" & ssql4 & ") and adjustvalue.totype='Journal' and adjustvalue.type=4 and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname"

            ' The flags from the type grid choose the tables: both give mjournal plus journal,
            ' pmamt alone gives mjournal only, and pmsoutst alone gives journal only.
            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5 & " order by pname"
            ElseIf pmamt = 1 Then
                ssql3 = ssql12 & " order by party.pname"
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5 & " order by party.pname"
            End If

            ' The outer query adds up each party's amounts across both tables, giving one dramt
            ' per party for cash payments.
            ssql2 = "Select distinct type1,pcode,pname,SUM(pamt) as dramt from (" & ssql3 & ") GROUP by pname,pcode,type1 order by pname"
            rsgrand = Nothing
            rsgrand = New ADODB.Recordset
            rsgrand.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand.RecordCount

            'Expense paid through bank
            ssql8 = "Select  distinct  mjournal.mno from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournal.type in (" & d_str1 & ") and mjournaldetail.acctype='DR' and party.accounttype=17 and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "
            ssql9 = "Select distinct  journal.mno from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='Journal' and adjustvalue.type=4  and journaldetail.acctype='DR' and party.accounttype=17 and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "#  "

            ssql12 = "Select '1' as type1,party.pcode,party.pname,sum(adjustvalue.amount) as pamt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where mjournal.mno in(" & ssql8 & ") and adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname"
            ssql5 = "Select '1' as type1, party.pcode,party.pname,sum(adjustvalue.amount) as pamt from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where journal.mno in(" & ssql9 & ") and adjustvalue.totype='Journal' and adjustvalue.type=4 and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname"

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5 & " order by pname"
            ElseIf pmamt = 1 Then
                ssql3 = ssql12 & " order by party.pname"
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5 & " order by party.pname"
            End If

            ssql2 = "Select distinct type1,pcode,pname,SUM(pamt) as dramt from (" & ssql3 & ") GROUP by pname,pcode,type1 order by pname"
            rsgrand1 = Nothing
            rsgrand1 = New ADODB.Recordset
            rsgrand1.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand1.RecordCount

            'Expense still unpaid
            ssql12 = "Select '1' as type1,party.pcode,party.pname,sum(mjournaldetail.cramount-mjournaldetail.paid) as pamt from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournaldetail.cramount>mjournaldetail.paid and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and mjournal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname"
            ssql5 = "Select '1' as type1, party.pcode,party.pname,sum(journaldetail.cramount-journaldetail.paid) as pamt from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.cramount>journaldetail.paid and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and journal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname"

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5 & " order by pname"
            ElseIf pmamt = 1 Then
                ssql3 = ssql12 & " order by party.pname"
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5 & " order by party.pname"
            End If

            ssql2 = "Select distinct type1,pcode,pname,SUM(pamt) as dramt from (" & ssql3 & ") GROUP by pname,pcode,type1 order by pname"
            rsg = Nothing
            rsg = New ADODB.Recordset
            rsg.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsg.RecordCount

            'Expense parties
            ssql12 = "Select party.pcode,party.pname from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "
            ssql5 = "Select  party.pcode,party.pname from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='Journal' and adjustvalue.type=4 and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5 & " order by pname"
            ElseIf pmamt = 1 Then
                ssql3 = ssql12 & " order by party.pname"
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5 & " order by party.pname"
            End If

            ssql2 = "Select distinct pcode,pname from (" & ssql3 & ") GROUP by pname,pcode order by pname"
            rsgrand2 = Nothing
            rsgrand2 = New ADODB.Recordset
            rsgrand2.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand2.RecordCount
            rowpname = ""
            pdt = ""

            If x > 0 Then

                While rsgrand2.EOF = False

                    rowpname = rsgrand2.Fields.Item("pname").Value.ToString
                    ' pdt is never changed inside the loop, so every party with a non-empty name
                    ' takes the current number and advances it. Example: parties A and B after a
                    ' number of 9 get "09A" and "10B".
                    If rowpname <> pdt Then
                        srk = ""
                        srno = ""

                        If Val(pmscolamt) <= 9 Then
                            srk = "'0" & pmscolamt
                            srno = "0" & pmscolamt
                        Else
                            srk = "'" & pmscolamt
                            srno = pmscolamt
                        End If
                        pmscolamt = pmscolamt + 1
                    End If

                    ' The three amount recordsets are filtered to the current party's code, so
                    ' their first visible row, if any, holds that party's total.
                    rsgrand.Filter = "pcode=" & rsgrand2.Fields.Item("Pcode").Value
                    rsgrand1.Filter = "pcode=" & rsgrand2.Fields.Item("Pcode").Value
                    rsg.Filter = "pcode=" & rsgrand2.Fields.Item("Pcode").Value

                    rowlabel = srno & rsgrand2.Fields.Item("PNAME").Value.ToString
                    aldate = Nothing

                    rowamt = 0
                    pmsexpbank = 0
                    ' A recordset that did not open, or shows no row under the filter, gives 0 for
                    ' that column.
                    If rsgrand.State = ADODB.ObjectStateEnum.adStateOpen Then
                        If rsgrand.RecordCount > 0 Then
                            rowamt = Val(rsgrand.Fields.Item("dramt").Value.ToString)
                        Else
                            rowamt = 0
                        End If
                    Else
                        rowamt = 0
                    End If

                    If rsgrand1.State = ADODB.ObjectStateEnum.adStateOpen Then
                        If rsgrand1.RecordCount > 0 Then
                            pmsexpbank = Val(rsgrand1.Fields.Item("dramt").Value.ToString)
                        Else
                            pmsexpbank = 0
                        End If
                    Else
                        pmsexpbank = 0
                    End If

                    ' The filters are cleared after reading so each recordset is left showing all
                    ' rows.
                    rsgrand.Filter = ADODB.FilterGroupEnum.adFilterNone
                    rsgrand1.Filter = ADODB.FilterGroupEnum.adFilterNone
                    actype = ""

                    pmsexpamt = 0

                    If rsg.State = ADODB.ObjectStateEnum.adStateOpen Then
                        If rsg.RecordCount > 0 Then
                            pmsexpamt = rsg.Fields.Item("dramt").Value
                        Else
                            pmsexpamt = 0
                        End If
                    Else
                        pmsexpamt = 0
                    End If

                    rsg.Filter = ADODB.FilterGroupEnum.adFilterNone
                    ' A positive unpaid amount goes to PDouble10. Otherwise the value, normally 0,
                    ' goes to PDouble9. Cash payments go to PDouble5 and bank payments to
                    ' PDouble7.
                    If pmsexpamt > 0 Then
                        ' Apostrophes in the party name are doubled so the label stays one SQL
                        ' literal. Example: A'B is written as A''B.
                        ssql7 = "insert into temp1(dstring3,dstring4,Pdouble5,Pdouble7,Pdouble10) values ('" & Replace(rowlabel, "'", "''") & "','" & actype & "'," & rowamt & "," & pmsexpbank & "," & pmsexpamt & ")"
                    Else
                        ssql7 = "insert into temp1(dstring3,dstring4,Pdouble5,Pdouble7,Pdouble9) values ('" & Replace(rowlabel, "'", "''") & "','" & actype & "'," & rowamt & "," & pmsexpbank & "," & pmsexpamt & ")"
                    End If
                    cnn.Execute(ssql7)
                    rsgrand2.MoveNext()
                End While
            Else

                ' With no expense party, a single zero row appears under the section label.
                ' pmspdate is Nothing, so the IIf writes NULL into ddate2.
                rowlabel = srno & "Expense Paid Against Bill"

                rowamt = 0
                pmspdate = Nothing
                ssql7 = "insert into temp1(dstring3,ddate2,Pdouble5) values ('" & rowlabel & "'," & IIf(pmspdate Is Nothing, "NULL", "'" & pmspdate & "'") & "," & rowamt & ")"
                cnn.Execute(ssql7)

            End If

            '*********************MISC. AND OTHER EXPENSE**************************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If
            pmsexpenseno = srno

            ' Voucher credit amounts in the period, grouped by party and by whether that party's
            ' account type is cash or bank.
            ssql12 = "Select '2' as type1, party.pcode,party.pname,iif(party.accounttype=16,'CASH',IIF(party.accounttype=17,'BANK')) AS actype,sum(voucherdetail.cramount) as pamt from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno) left join party on voucherdetail.pcode=party.pcode where  voucherdetail.acctype='Cr' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname,party.accounttype"
            ssql3 = ssql12 & " order by pname"

            ssql = "Select type1,pcode,pname,actype,sum(pamt) as dramt1,0 as dramt2 from (" & ssql3 & ") group by pcode,pname,actype,type1 order by pname "

            ' This query sums voucher settlements (adjustment type 4) of journals on the debit
            ' side. The results go into dramt2 so they are subtracted from the voucher totals.
            ssql12 = "Select '1' as type1, party.pcode,party.pname,iif(party.accounttype=16,'CASH',IIF(party.accounttype=17,'BANK')) AS actype,sum(adjustvalue.amount) as pamt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournaldetail.acctype='DR' and mjournal.type in (" & d_str1 & ") and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname,party.accounttype"
            ssql5 = "Select '1' as type1, party.pcode,party.pname,iif(party.accounttype=16,'CASH',IIF(party.accounttype=17,'BANK')) AS actype,sum(adjustvalue.amount) as pamt from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='Journal' and adjustvalue.type=4 and journaldetail.acctype='DR' and voucher.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# group by party.pcode,party.pname,party.accounttype"

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5 & " order by pname"
            ElseIf pmamt = 1 Then
                ssql3 = ssql12 & " order by pname"
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5 & " order by pname"
            End If

            ssql_outst = "Select type1,pcode,pname,actype,0 as dramt1,SUM(pamt) as dramt2 from (" & ssql3 & ") group by pcode,pname,actype,type1 order by pname"

            ' The net per party and account type is voucher credit minus the settled journal
            ' amounts. Example: 5000 paid out in cash vouchers, of which 3000 settled journal
            ' bills, leaves 2000 of miscellaneous cash expense.
            ssql2 = "Select pcode,pname,actype,sum(dramt1) as dramt3,sum(dramt2) as dramt4,sum(dramt1-dramt2) as dramt from (" & ssql & " union all " & ssql_outst & ") group by pname,pcode,actype order by pname"
            rsgrand2 = Nothing
            rsgrand2 = New ADODB.Recordset
            rsgrand2.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)

            x = rsgrand2.RecordCount
            If x > 0 Then
                While rsgrand2.EOF = False
                    ' Every row in this section shares one label and differs only in amount and in
                    ' whether it falls in the cash or bank column.
                    rowlabel = srno & "Misc. And Other Expense"
                    rowamt = rsgrand2.Fields.Item("dramt").Value.ToString

                    aldate = Nothing
                    actype = rsgrand2.Fields.Item("actype").Value.ToString
                    If actype = "CASH" Then
                        ssql7 = "insert into temp1(dstring3,dstring4,Pdouble5) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                    ElseIf actype = "BANK" Then
                        ssql7 = "insert into temp1(dstring3,dstring4,Pdouble7) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                    End If
                    cnn.Execute(ssql7)

                    rsgrand2.MoveNext()
                End While
            Else

                rowlabel = srno & "Misc. And Other Expense"
                rowamt = 0
                actype = ""
                ssql7 = "insert into temp1(dstring3,dstring4,Pdouble5) values ('" & rowlabel & "','" & actype & "'," & rowamt & ")"
                cnn.Execute(ssql7)

            End If

            '*********************TOTAL EXPENSE************************************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If
            d_dblbalance = srno

            ' This sum runs over the whole table with no filter. At this point only expense and
            ' misc rows fill PDouble5-10, because income rows never touch those columns, so the
            ' liability rows must be written after this total.
            ssql2 = "select sum(Pdouble5) as cashcr,sum(Pdouble6) as cashdr,sum(Pdouble7) as bankcr,sum(Pdouble8) as bankdr,sum(Pdouble9) as outstcr,sum(Pdouble10) as outstdr from temp1"
            rsgrand2 = Nothing
            rsgrand2 = New ADODB.Recordset
            rsgrand2.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand2.RecordCount
            If x > 0 Then

                While rsgrand2.EOF = False
                    rowlabel = srno & "Total Expense"
                    If dr_str = "" Then
                        dr_str = "'" & rowlabel & "'"
                    Else
                        dr_str = dr_str & ",'" & rowlabel & "'"
                    End If
                    lxcashamt = 0
                    lxbankamt = 0
                    lxcrcashamt = 0
                    lxcrbankamt = 0
                    lxdocashamt = 0
                    lxdobankamt = 0

                    If rsgrand2.State = ADODB.ObjectStateEnum.adStateOpen Then
                        If rsgrand2.RecordCount > 0 Then
                            lxcashamt = Val(rsgrand2.Fields.Item("cashcr").Value.ToString)
                            lxbankamt = Val(rsgrand2.Fields.Item("cashdr").Value.ToString)
                            lxcrcashamt = Val(rsgrand2.Fields.Item("bankcr").Value.ToString)
                            lxcrbankamt = Val(rsgrand2.Fields.Item("bankdr").Value.ToString)
                            lxdocashamt = Val(rsgrand2.Fields.Item("outstcr").Value.ToString)
                            lxdobankamt = Val(rsgrand2.Fields.Item("outstdr").Value.ToString)
                        Else
                            lxcashamt = 0
                            lxbankamt = 0
                            lxcrcashamt = 0
                            lxcrbankamt = 0
                            lxdocashamt = 0
                            lxdobankamt = 0
                        End If
                    Else
                        lxcashamt = 0
                        lxbankamt = 0
                        lxcrcashamt = 0
                        lxcrbankamt = 0
                        lxdocashamt = 0
                        lxdobankamt = 0
                    End If

                    ' The total row copies all six sums, so cash paid, bank paid and unpaid appear
                    ' side by side under Total Expense.
                    ssql7 = "insert into temp1(dstring3,Pdouble5,Pdouble6,Pdouble7,Pdouble8,Pdouble9,Pdouble10) values ('" & rowlabel & "'," & lxcashamt & "," & lxbankamt & "," & lxcrcashamt & "," & lxcrbankamt & "," & lxdocashamt & "," & lxdobankamt & ")"
                    cnn.Execute(ssql7)
                    rsgrand2.MoveNext()
                End While
            Else
                rowlabel = srno & "Total Expense"
                If dr_str = "" Then
                    dr_str = "'" & rowlabel & "'"
                Else
                    dr_str = dr_str & ",'" & rowlabel & "'"
                End If
                lxcashamt = 0
                lxbankamt = 0
                lxcrcashamt = 0
                lxcrbankamt = 0
                lxdocashamt = 0
                lxdobankamt = 0

                ssql7 = "insert into temp1(dstring1,Pdouble5,Pdouble6,Pdouble7,Pdouble8,Pdouble9,Pdouble10) values ('" & rowlabel & "'," & lxcashamt & "," & lxbankamt & "," & lxcrcashamt & "," & lxcrbankamt & "," & lxdocashamt & "," & lxdobankamt & ")"
                cnn.Execute(ssql7)
            End If

            '**********************liability for current period********************************
            d_flag = ""
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If

            ' Selects journals dated in the period whose debit side is a cash party, without
            ' requiring any voucher settlement, unlike the expense queries.
            ssql1 = "Select  distinct  mjournal.mno from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournal.type in (" & d_str1 & ") and mjournaldetail.acctype='DR' and party.accounttype=16 and mjournal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "
            ssql4 = "Select distinct  journal.mno from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.acctype='DR' and party.accounttype=16 and journal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "#  "

            ' Sums the unpaid balance (credit amount minus paid) left on expense-party credit
            ' lines of those journals.
            ssql12 = "Select sum(mjournaldetail.cramount-mjournaldetail.paid) as pamt from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournaldetail.cramount>mjournaldetail.paid and mjournal.mno in(" & ssql1 & ") and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and mjournal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "
            ssql5 = "Select sum(journaldetail.cramount-journaldetail.paid) as pamt from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.cramount>journaldetail.paid and journal.mno in(" & ssql4 & ") and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and journal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5
            ElseIf pmamt = 1 Then
                ssql3 = ssql12
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5
            End If

            ' Both tables are reduced to one number. An empty result gives Null, which Val later
            ' turns into 0.
            ssql2 = "Select SUM(pamt) as dramt from (" & ssql3 & ") "
            rsgrand = Nothing
            rsgrand = New ADODB.Recordset
            rsgrand.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand.RecordCount

            ' The bank counterpart selects journals whose debit side is a party of type 17, and
            ' its unpaid sum is kept in rsgrand1.
            ssql8 = "Select  distinct  mjournal.mno from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournal.type in (" & d_str1 & ") and mjournaldetail.acctype='DR' and party.accounttype=17 and mjournal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "
            ssql9 = "Select distinct  journal.mno from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.acctype='DR' and party.accounttype=17 and journal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "#  "

            ssql12 = "Select sum(mjournaldetail.cramount-mjournaldetail.paid) as pamt from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournaldetail.cramount>mjournaldetail.paid and mjournal.mno in(" & ssql8 & ") and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and mjournal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "
            ssql5 = "Select sum(journaldetail.cramount-journaldetail.paid) as pamt from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.cramount>journaldetail.paid and journal.mno in(" & ssql9 & ") and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and journal.mdate between #" & pstr_dtfrom & "# and #" & pstr_dtto & "# "

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5
            ElseIf pmamt = 1 Then
                ssql3 = ssql12
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5
            End If

            ssql2 = "Select SUM(pamt) as dramt from (" & ssql3 & ") "
            rsgrand1 = Nothing
            rsgrand1 = New ADODB.Recordset
            rsgrand1.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand1.RecordCount

            ' The label joins d_flag for the liability total. Cash-side unpaid goes to PDouble5
            ' and bank-side unpaid to PDouble7.
            rowlabel = srno & "Liability For Current Period"
            If d_flag = "" Then
                d_flag = "'" & rowlabel & "'"
            Else
                d_flag = d_flag & ",'" & rowlabel & "'"
            End If

            rowamt = 0
            pmsexpbank = 0

            If rsgrand.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rsgrand.RecordCount > 0 Then
                    rowamt = Val(rsgrand.Fields.Item("dramt").Value.ToString)
                Else
                    rowamt = 0
                End If
            Else
                rowamt = 0
            End If

            If rsgrand1.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rsgrand1.RecordCount > 0 Then
                    pmsexpbank = Val(rsgrand1.Fields.Item("dramt").Value.ToString)
                Else
                    pmsexpbank = 0
                End If
            Else
                pmsexpbank = 0
            End If

            ssql7 = "insert into temp1(dstring3,dstring4,Pdouble5,Pdouble7) values ('" & rowlabel & "','" & actype & "'," & rowamt & "," & pmsexpbank & ")"
            cnn.Execute(ssql7)

            '************Prev Year Liability *************************************************************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If

            ' The previous-period liability repeats the current one over the year start up to the
            ' previous-period end.
            ssql1 = "Select  distinct  mjournal.mno from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournal.type in (" & d_str1 & ") and mjournaldetail.acctype='DR' and party.accounttype=16 and mjournal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "# "
            ssql4 = "Select distinct  journal.mno from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.acctype='DR' and party.accounttype=16 and journal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "#  "

            ssql12 = "Select sum(mjournaldetail.cramount-mjournaldetail.paid) as pamt from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournaldetail.cramount>mjournaldetail.paid and mjournal.mno in(" & ssql1 & ") and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and mjournal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "# "
            ssql5 = "Select sum(journaldetail.cramount-journaldetail.paid) as pamt from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.cramount>journaldetail.paid and journal.mno in(" & ssql4 & ") and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and journal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "# "

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5
            ElseIf pmamt = 1 Then
                ssql3 = ssql12
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5
            End If

            ssql2 = "Select SUM(pamt) as dramt from (" & ssql3 & ") "
            rsgrand = Nothing
            rsgrand = New ADODB.Recordset
            rsgrand.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand.RecordCount

            ssql8 = "Select  distinct  mjournal.mno from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournal.type in (" & d_str1 & ") and mjournaldetail.acctype='DR' and party.accounttype=17 and mjournal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "# "
            ssql9 = "Select distinct  journal.mno from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.acctype='DR' and party.accounttype=17 and journal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "#  "

            ssql12 = "Select sum(mjournaldetail.cramount-mjournaldetail.paid) as pamt from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode) where mjournaldetail.cramount>mjournaldetail.paid and mjournal.mno in(" & ssql8 & ") and mjournal.type in (" & d_str1 & ") and party.accounttype in (2,10,11) and mjournaldetail.acctype='CR' and mjournal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "# "
            ssql5 = "Select sum(journaldetail.cramount-journaldetail.paid) as pamt from ((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode) where journaldetail.cramount>journaldetail.paid and journal.mno in(" & ssql9 & ") and party.accounttype in (2,10,11) and journaldetail.acctype='CR' and journal.mdate between #" & pdt_yrfrm & "# and #" & pdt_from & "# "

            If pmsoutst = 1 And pmamt = 1 Then
                ssql3 = ssql12 & " union all " & ssql5
            ElseIf pmamt = 1 Then
                ssql3 = ssql12
            ElseIf pmsoutst = 1 Then
                ssql3 = ssql5
            End If

            ssql2 = "Select SUM(pamt) as dramt from (" & ssql3 & ") "
            rsgrand1 = Nothing
            rsgrand1 = New ADODB.Recordset
            rsgrand1.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            x = rsgrand1.RecordCount

            rowlabel = srno & "Liability For Prev. Period"
            If d_flag = "" Then
                d_flag = "'" & rowlabel & "'"
            Else
                d_flag = d_flag & ",'" & rowlabel & "'"
            End If

            rowamt = 0
            pmsexpbank = 0

            If rsgrand.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rsgrand.RecordCount > 0 Then
                    rowamt = Val(rsgrand.Fields.Item("dramt").Value.ToString)
                Else
                    rowamt = 0
                End If
            Else
                rowamt = 0
            End If

            If rsgrand1.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rsgrand1.RecordCount > 0 Then
                    pmsexpbank = Val(rsgrand1.Fields.Item("dramt").Value.ToString)
                Else
                    pmsexpbank = 0
                End If
            Else
                pmsexpbank = 0
            End If

            ssql7 = "insert into temp1(dstring3,dstring4,Pdouble5,Pdouble7) values ('" & rowlabel & "','" & actype & "'," & rowamt & "," & pmsexpbank & ")"
            cnn.Execute(ssql7)

            '******************TOTAL LIABILITY********************************************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If
            jscrpcode = srno

            ' Sums only the two liability rows named in d_flag. Their label sits in dstring3, so
            ' the filter is on that column.
            ssql2 = "select sum(Pdouble5) as cshcr,sum(Pdouble6) as cshdr,sum(Pdouble7) as bnkcr,sum(Pdouble8) as bnkdr,sum(Pdouble9) as duscr,sum(Pdouble10) as dusdr from temp1 where temp1.dstring3 in (" & d_flag & ")"
            rsmony = Nothing
            rsmony = New ADODB.Recordset
            rsmony.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            y = rsmony.RecordCount
            If y > 0 Then

                While rsmony.EOF = False
                    rowlabel = srno & "Total Liability"
                    If dr_str = "" Then
                        dr_str = "'" & rowlabel & "'"
                    Else
                        dr_str = dr_str & ",'" & rowlabel & "'"
                    End If
                    lxcashamt = 0
                    lxbankamt = 0
                    lxcrcashamt = 0
                    lxcrbankamt = 0
                    lxduscramt = 0
                    lxdusdramt = 0

                    If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                        If rsmony.RecordCount > 0 Then
                            lxcashamt = Val(rsmony.Fields.Item("cshcr").Value.ToString)
                            lxbankamt = Val(rsmony.Fields.Item("cshdr").Value.ToString)
                            lxcrcashamt = Val(rsmony.Fields.Item("bnkcr").Value.ToString)
                            lxcrbankamt = Val(rsmony.Fields.Item("bnkdr").Value.ToString)
                            lxduscramt = Val(rsmony.Fields.Item("duscr").Value.ToString)
                            lxdusdramt = Val(rsmony.Fields.Item("dusdr").Value.ToString)
                        Else
                            lxcashamt = 0
                            lxbankamt = 0
                            lxcrcashamt = 0
                            lxcrbankamt = 0
                            lxduscramt = 0
                            lxdusdramt = 0
                        End If
                    Else
                        lxcashamt = 0
                        lxbankamt = 0
                        lxcrcashamt = 0
                        lxcrbankamt = 0
                        lxduscramt = 0
                        lxdusdramt = 0
                    End If

                    ssql7 = "insert into temp1(dstring3,Pdouble5,Pdouble6,Pdouble7,Pdouble8,Pdouble9,Pdouble10) values ('" & rowlabel & "'," & lxcashamt & "," & lxbankamt & "," & lxcrcashamt & "," & lxcrbankamt & "," & lxduscramt & "," & lxdusdramt & ")"
                    cnn.Execute(ssql7)
                    rsmony.MoveNext()
                End While
            Else
                rowlabel = srno & "Total Liability"
                If dr_str = "" Then
                    dr_str = "'" & rowlabel & "'"
                Else
                    dr_str = dr_str & ",'" & rowlabel & "'"
                End If

                lxcashamt = 0
                lxbankamt = 0
                lxcrcashamt = 0
                lxcrbankamt = 0
                lxduscramt = 0
                lxdusdramt = 0

                ssql7 = "insert into temp1(dstring3,Pdouble5,Pdouble6,Pdouble7,Pdouble8,Pdouble9,Pdouble10) values ('" & rowlabel & "'," & lxcashamt & "," & lxbankamt & "," & lxcrcashamt & "," & lxcrbankamt & "," & lxduscramt & "," & lxdusdramt & ")"
                cnn.Execute(ssql7)

            End If
            If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsmony.Close()
            End If

            '*********************GRAND TOTAL**************************************************
            pmscolamt = pmscolamt + 1
            srk = ""
            srno = ""
            If Val(pmscolamt) <= 9 Then
                srk = "'0" & pmscolamt
                srno = "0" & pmscolamt
            Else
                srk = "'" & pmscolamt
                srno = pmscolamt
            End If
            jscrpcode = srno

            ' Income and expense columns are added in pairs (1 with 5, 2 with 6, 3 with 7, 4 with
            ' 8), and the unpaid columns are summed alone. The where clause leaves out rows whose
            ' label is in dr_str, so total rows are not counted again.
            ssql2 = "select (sum(Pdouble1)+sum(Pdouble5)) as cshcr1,(sum(Pdouble2)+sum(Pdouble6)) as cshdr2,(sum(Pdouble3)+sum(Pdouble7)) as bnkcr3,(sum(Pdouble4)+sum(Pdouble8)) as bnkdr4,sum(Pdouble9) as duscr9,sum(Pdouble10) as dusdr10 from temp1 where (temp1.dstring not in (" & dr_str & ") OR temp1.dstring3 not in (" & dr_str & "))"
            rsmony = Nothing
            rsmony = New ADODB.Recordset
            rsmony.Open(ssql2, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            y = rsmony.RecordCount
            If y > 0 Then

                While rsmony.EOF = False
                    rowlabel = srno & "GRAND TOTAL"

                    lxcashamt1 = 0
                    lxbankamt2 = 0
                    lxcrcashamt3 = 0
                    lxcrbankamt4 = 0
                    lxdusbankamt9 = 0
                    lxdusbankamt10 = 0

                    If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                        If rsmony.RecordCount > 0 Then
                            lxcashamt1 = Val(rsmony.Fields.Item("cshcr1").Value.ToString)
                            lxbankamt2 = Val(rsmony.Fields.Item("cshdr2").Value.ToString)
                            lxcrcashamt3 = Val(rsmony.Fields.Item("bnkcr3").Value.ToString)
                            lxcrbankamt4 = Val(rsmony.Fields.Item("bnkdr4").Value.ToString)
                            lxdusbankamt9 = Val(rsmony.Fields.Item("duscr9").Value.ToString)
                            lxdusbankamt10 = Val(rsmony.Fields.Item("dusdr10").Value.ToString)
                        Else
                            lxcashamt1 = 0
                            lxbankamt2 = 0
                            lxcrcashamt3 = 0
                            lxcrbankamt4 = 0
                            lxdusbankamt9 = 0
                            lxdusbankamt10 = 0
                        End If
                    Else
                        lxcashamt1 = 0
                        lxbankamt2 = 0
                        lxcrcashamt3 = 0
                        lxcrbankamt4 = 0
                        lxdusbankamt9 = 0
                        lxdusbankamt10 = 0
                    End If

                    ssql7 = "insert into temp1(dstring3,Pdouble5,Pdouble6,Pdouble7,Pdouble8,Pdouble9,Pdouble10) values ('" & rowlabel & "'," & lxcashamt1 & "," & lxbankamt2 & "," & lxcrcashamt3 & "," & lxcrbankamt4 & "," & lxdusbankamt9 & "," & lxdusbankamt10 & ")"
                    cnn.Execute(ssql7)
                    rsmony.MoveNext()
                End While
            Else
                rowlabel = srno & "GRAND TOTAL"

                lxcashamt1 = 0
                lxbankamt2 = 0
                lxcrcashamt3 = 0
                lxcrbankamt4 = 0
                lxdusbankamt9 = 0
                lxdusbankamt10 = 0

                ssql7 = "insert into temp1(dstring3,Pdouble5,Pdouble6,Pdouble7,Pdouble8,Pdouble9,Pdouble10) values ('" & rowlabel & "'," & lxcashamt1 & "," & lxbankamt2 & "," & lxcrcashamt3 & "," & lxcrbankamt4 & "," & lxdusbankamt9 & "," & lxdusbankamt10 & ")"
                cnn.Execute(ssql7)
            End If
            If rsmony.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsmony.Close()
            End If

            '***********************MAIN REPORT************************************************
            pmsCloseProcess(prg)
            System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture

            ' Of the recordsets, only rsgrand2 is closed explicitly here, and only if it is still
            ' open.
            If rsgrand2.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsgrand2.Close()
            End If
            If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then
                cnn.Close()
            End If
            ' crptdic is cleared and refilled: key "1" holds the from date, "2" the to date and
            ' "3" mdchk, which stays False in this method.
            crptdic.Clear()
            crptdic.Add("1", pm_dtfrom)
            crptdic.Add("2", pm_dtto)
            crptdic.Add("3", mdchk)
            Return crptdic
        End If

    End Function

End Class
