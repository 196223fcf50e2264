Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Works out a party's freight balance between cdtt and cdtt2. DC = 2 sums the credit side and
    ''' DC = 1 the debit side. The result is text with two decimals, but the early exit at the
    ''' company-year check returns the number 0 instead.
    ''' </summary>
    Function MR_ReturnFreight_ORG(ByVal constring As String, _
                                 ByVal acc As Integer, _
                                 ByVal cdtt As Date, _
                                 ByVal cdtt2 As Date, _
                                 ByVal DC As Object, _
          Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, _
          Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing _
          ) As Object

        ' A failed open or query raises its error to the caller, so no freight balance built from
        ' zero totals is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        Dim freightcol As Object

        Dim i As Double
        Dim ii As Double
        Dim iii As Double
        Dim io As Double
        Dim iio As Double
        Dim saletot, vtot As Object
        ' Credit-side ledger totals from the five detail tables. They are filled only when DC = 2;
        ' otherwise they stay Nothing, which CDbl turns into 0 in the final sum.
        Dim mfromtot, vfromtot, jfromtot, ffromtot, mjfromtot As Object
        ' Debit-side ledger totals, filled only when DC = 1; on the credit path they stay Nothing
        ' and count as 0 in the final sum.
        Dim mtotot, vtotot, jtotot, ftotot, mjtotot As Object
        ' Bill-table and note totals. They are read after both branches, so each holds the
        ' credit-side or debit-side filter of whichever branch ran.
        Dim purtot, wsaletot, touttot, tintot, crtot, drtot As Object
        ' VKRa2 is never assigned here, so it enters the final sum as Nothing and CDbl makes it 0.
        Dim ll, VKRa2 As Object
        ' cdtf first receives the company year start for the check below, then is replaced by
        ' cdtt. cdtt1 is the upper bound used by every query.
        Dim cdtf, cdtt1 As Date

        ' One string reused for every query text; each assignment replaces the previous query
        ' before that query is opened.
        Dim sqlstr As Object

        ' rs12 holds the party rows and rs14 the company rows. Each other recordset holds a
        ' single-row SUM result that is read once after the branches.
        Dim rs, rs1, rs2, rs3, rs4, rs5, rs6, rs7, rs8, rs9, rs10 As ADODB.Recordset
        Dim rs11, rs12, rs13, rs14, rs15, rs16, rs17, rs18, rs23, rs24 As ADODB.Recordset

        Dim objECErrorLog As New clsPmsErrorLog
        ' The one connection serves the party and company lookups as well as every sum query
        ' below.
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        ' Each recordset gets a fresh object here. Each query below again sets it to Nothing and a
        ' new Recordset before Open, so every query runs on a new object.
        rs = New ADODB.Recordset
        rs1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        rs3 = New ADODB.Recordset
        rs4 = New ADODB.Recordset
        rs5 = New ADODB.Recordset
        rs6 = New ADODB.Recordset
        rs7 = New ADODB.Recordset
        rs8 = New ADODB.Recordset
        rs9 = New ADODB.Recordset
        rs10 = New ADODB.Recordset
        rs11 = New ADODB.Recordset
        rs12 = New ADODB.Recordset
        rs13 = New ADODB.Recordset
        rs14 = New ADODB.Recordset
        rs15 = New ADODB.Recordset
        rs16 = New ADODB.Recordset
        rs17 = New ADODB.Recordset
        rs18 = New ADODB.Recordset
        rs23 = New ADODB.Recordset
        rs24 = New ADODB.Recordset

        i = 0.0#
        ii = 0.0#
        iii = 0.0#
        io = 0.0#
        iio = 0.0#

        saletot = 0
        ' vtot is never changed after this, so it is both the value returned on the early
        ' year-start exit and a zero term in the final sum.
        vtot = 0
        ' A supplied party recordset is reused instead of querying the party table. The clone
        ' shares the caller's data but has its own cursor and filter.
        If Not IsNothing(xMytablep333) Then
            rs12 = Nothing
            rs12 = New ADODB.Recordset
            ' The filter is set on the clone, so the caller's recordset keeps its own filter and
            ' position.
            rs12 = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            ' Once this filter is set, RecordCount counts only the rows with this pcode, which is
            ' what the no-party check below tests.
            rs12.Filter = "pcode =" & acc
        Else
            sqlstr = "select * from party where pcode=" & acc & " order by pname"
            rs12 = Nothing
            rs12 = New ADODB.Recordset
            ' A static cursor gives a real RecordCount. A forward-only cursor could report -1,
            ' which the check below would treat as no party.
            rs12.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

        End If

        If Not IsNothing(xMytablec11000) Then
            rs14 = Nothing
            rs14 = New ADODB.Recordset
            ' Working on a clone lets the yearfrom read below move or read rows without touching
            ' the caller's company recordset.
            rs14 = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            ' All company rows are loaded, but only the current row's yearfrom is read.
            sqlstr = "select * from company"
            rs14 = Nothing
            rs14 = New ADODB.Recordset
            rs14.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

        End If

        ' When no party row matches, this jumps past the assignment, so the function's Object
        ' result is left at its default.
        If rs12.RecordCount <= 0 Then GoTo comeout

        cdtt1 = cdtt2
        On Error Resume Next
        ' If the field is missing or there is no current row, the error is skipped and cdtf keeps
        ' its Date default of 1 January 0001. That is never later than cdtt, so the queries still
        ' run from cdtt.
        cdtf = rs14.Fields("yearfrom").Value
        On Error GoTo 0
        ' If the company year starts after cdtt, the function returns 0 without querying.
        ' Otherwise the lower bound is cdtt itself, not the year start.
        If cdtf > cdtt Then
            iio = vtot
            If conn.State = 1 Then
                conn.Close()
                conn = Nothing
            End If
            MR_ReturnFreight_ORG = iio
            Exit Function
        Else
            cdtf = cdtt
        End If
        ' This column name is spliced into the sale, purchase, transfer and wholesale queries
        ' below. It is set only for account 10.
        If acc = 10 Then
            freightcol = "frieght"
        End If
        ' DC is an Object and Option Strict is Off, so this comparison is late bound; a numeric
        ' string such as "2" matches as well.
        If DC = 2 Then
            ' The date literal is written month-day-year inside #...#, whatever the culture. For
            ' example, 5 April 2023 becomes #04-05-2023#.
            sqlstr = "select sum(moneydetail.cramount) as mfromtot from " & _
                    " moneydetail where mno in (select [money].mno from " & _
                    " [money] where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                    " and pcode = " & LTrim(Str(acc))
            ' Money credits go into rs6, then voucher into rs8, journal into rs7, footer into rs24
            ' and mjournal into rs4. Each sum takes detail rows whose mno belongs to a header
            ' dated in range and whose pcode is acc.
            rs6 = Nothing
            rs6 = New ADODB.Recordset
            rs6.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)
            sqlstr = "select sum(voucherdetail.cramount) as vfromtot from " & _
                           " voucherdetail where mno in (select voucher.mno from " & _
                           " voucher where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                           " and pcode = " & LTrim(Str(acc))

            rs8 = Nothing
            rs8 = New ADODB.Recordset
            rs8.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Several queries reuse the alias vfromtot, and the field reads further down use these
            ' exact aliases. Renaming an alias means changing its matching read as well.
            sqlstr = "select sum(journaldetail.cramount) as vfromtot from " & _
                           " journaldetail where mno in (select journal.mno from " & _
                           " journal where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                           " and pcode = " & LTrim(Str(acc))

            rs7 = Nothing
            rs7 = New ADODB.Recordset
            rs7.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Footer lines are picked by the footer rows' own mdate, not by a header table.
            sqlstr = "select sum(footerdetail.cramount) as vfromtot from " & _
                         " footerdetail where mno in (select footerdetail.mno from " & _
                         " footerdetail where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                         " and pcode = " & LTrim(Str(acc))


            rs24 = Nothing
            rs24 = New ADODB.Recordset
            rs24.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            sqlstr = "select sum(mjournaldetail.cramount) as vfromtot from " & _
                " mjournaldetail where mno in (select mjournal.mno from " & _
                " mjournal where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                " and pcode = " & LTrim(Str(acc))
            rs4 = Nothing
            rs4 = New ADODB.Recordset
            rs4.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            'sale
            sqlstr = "select sum(sale." & freightcol & ") as billtot from " & _
                            " sale where invdate between " & _
                             "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                             " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " >=0 "
            ' On the credit side, sale freight at or above 0 is taken, so a zero-freight sale
            ' falls here and adds nothing.
            rs13 = Nothing
            rs13 = New ADODB.Recordset
            rs13.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Purchase freight below 0 is taken on this side. Because purtot is added in the final
            ' sum, a purchase freight of -40 lowers the result by 40.
            sqlstr = "select sum(purchase." & freightcol & ") as billtot from " & _
                               " purchase where sdate between " & _
                               "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                               " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " < 0"
            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Transfer-out rows count only when postinginaccount is true; the sale and wholesale
            ' queries have no such condition.
            sqlstr = "select sum(transferout." & freightcol & ") as billtot from " & _
                          " transferout where invdate between " & _
                            "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                             " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " >=0 and postinginaccount = true"
            rs10 = Nothing
            rs10 = New ADODB.Recordset
            rs10.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Transfer-in freight below 0 goes to this side and is added through tintot, mirroring
            ' the purchase query.
            sqlstr = "select sum(transferin." & freightcol & ") as billtot from " & _
                               " transferin where sdate between " & _
                               "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                               " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " <0" & " and postinginaccount = true"
            rs11 = Nothing
            rs11 = New ADODB.Recordset
            rs11.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Wholesale freight at or above 0 is subtracted through wsaletot, the same way as sale
            ' freight.
            sqlstr = "select sum(wholesale." & freightcol & ") as billtot from " & _
                            " wholesale where invdate between " & _
                             "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                             " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " >=0"
            rs9 = Nothing
            rs9 = New ADODB.Recordset
            rs9.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Credit notes always use the freight column and debit notes always use otheradj,
            ' whatever freightcol holds. Only rows with postinginaccount = true count.
            sqlstr = "select sum(credit.freight) as purtot from " & _
                                " credit where creditdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "# and freight < 0 and postinginaccount = true "
            ' The alias purtot here and in the debit-note query is read back from rs18 and rs5 as
            ' purtot, separately from the purchase total in rs2.
            rs18 = Nothing
            rs18 = New ADODB.Recordset
            rs18.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' Debit notes with otheradj above 0 are subtracted through drtot. A zero adjustment is
            ' left to the debit branch.
            sqlstr = "select sum(debit.otheradj) as purtot from " & _
                                " debit where creditdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "# and otheradj > 0 and postinginaccount = true"
            rs5 = Nothing
            rs5 = New ADODB.Recordset
            rs5.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' SUM over no rows gives Null, so each total falls back to 0. Otherwise it is kept as
            ' text with two decimals and turned back into a number with CDbl later.
            If IsDBNull(rs6.Fields("mfromtot").Value) = True Then mfromtot = 0 Else mfromtot = Format(rs6.Fields("mfromtot").Value, "#########0.00")
            If IsDBNull(rs8.Fields("vfromtot").Value) = True Then vfromtot = 0 Else vfromtot = Format(rs8.Fields("vfromtot").Value, "#########0.00")
            If IsDBNull(rs7.Fields("vfromtot").Value) = True Then jfromtot = 0 Else jfromtot = Format(rs7.Fields("vfromtot").Value, "#########0.00")
            If IsDBNull(rs24.Fields("vfromtot").Value) = True Then ffromtot = 0 Else ffromtot = Format(rs24.Fields("vfromtot").Value, "#########0.00")
            If IsDBNull(rs4.Fields("vfromtot").Value) = True Then mjfromtot = 0 Else mjfromtot = Format(rs4.Fields("vfromtot").Value, "#########0.00")
        Else
            ' The debit branch mirrors the credit branch with dramount sums and the freight sign
            ' filters swapped. Its ledger recordsets are rs15 money, rs17 voucher, rs16 journal,
            ' rs23 footer and rs3 mjournal.
            If DC = 1 Then

                ' The alias mtotot is used only by the money query; the other four debit queries
                ' share vtotot, and the reads after this branch depend on those exact names.
                sqlstr = "select sum(moneydetail.dramount) as mtotot from " & _
                       " moneydetail where mno in (select [money].mno from " & _
                       " [money] where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                       " and pcode = " & LTrim(Str(acc))
                rs15 = Nothing
                rs15 = New ADODB.Recordset
                rs15.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(voucherdetail.dramount) as vtotot from " & _
                               " voucherdetail where mno in (select voucher.mno from " & _
                               " voucher where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                               " and pcode = " & LTrim(Str(acc))
                rs17 = Nothing
                rs17 = New ADODB.Recordset
                rs17.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(journaldetail.dramount) as vtotot from " & _
                               " journaldetail where mno in (select journal.mno from " & _
                               " journal where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                               " and pcode = " & LTrim(Str(acc))

                rs16 = Nothing
                rs16 = New ADODB.Recordset
                rs16.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(footerdetail.dramount) as vtotot from " & _
                            " footerdetail where mno in (select footerdetail.mno from " & _
                            " footerdetail where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
                            " and pcode = " & LTrim(Str(acc))

                rs23 = Nothing
                rs23 = New ADODB.Recordset
                rs23.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(mjournaldetail.dramount) as vtotot from " & _
               " mjournaldetail where mno in (select mjournal.mno from " & _
               " mjournal where mdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "#)" & _
               " and pcode = " & LTrim(Str(acc))

                rs3 = Nothing
                rs3 = New ADODB.Recordset
                rs3.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                ' Debit side: negative sale freight here, positive purchase freight, negative
                ' transfer-out, positive transfer-in and negative wholesale.
                sqlstr = "select sum(sale." & freightcol & ") as billtot from " & _
                               " sale where invdate between " & _
                               "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                               " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " < 0 "
                ' The bill-table queries reuse rs13, rs2, rs10, rs11, rs9, rs18 and rs5 from the
                ' credit branch. This is why one set of reads after the branches serves both DC
                ' values.
                rs13 = Nothing
                rs13 = New ADODB.Recordset
                rs13.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                ' Purchase freight above 0 is taken on this side and added through purtot. For
                ' example, freight of 25 and 15 on two purchases in range gives purtot 40.00.
                sqlstr = "select sum(purchase." & freightcol & ") as billtot from " & _
                     " purchase where sdate between " & _
                     "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                     " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " > 0 "
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                rs2.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(transferout." & freightcol & ") as billtot from " & _
                     " transferout where invdate between " & _
                        "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                         " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " < 0 and postinginaccount = true"
                rs10 = Nothing
                rs10 = New ADODB.Recordset
                rs10.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(transferin." & freightcol & ") as billtot from " & _
                     " transferin where sdate between " & _
                        "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                         " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " > 0 and postinginaccount = true"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(wholesale." & freightcol & ") as billtot from " & _
                     " wholesale where invdate between " & _
                        "#" & Format(cdtf, "MM-dd-yyyy") & "#" & _
                         " and " & "#" & Format(cdtt1, "MM-dd-yyyy") & "# and " & freightcol & " < 0"
                rs9 = Nothing
                rs9 = New ADODB.Recordset
                rs9.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                sqlstr = "select sum(credit.freight) as purtot from " & _
                      " credit where creditdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "# and freight > 0 and postinginaccount = true"
                rs18 = Nothing
                rs18 = New ADODB.Recordset
                rs18.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                ' otheradj <= 0 goes to this side, so a zero adjustment is counted here and never
                ' on the credit side, where the filter is > 0.
                sqlstr = "select sum(debit.otheradj) as purtot from " & _
                     " debit where creditdate between #" & Format(cdtf, "MM-dd-yyyy") & "# and #" & Format(cdtt1, "MM-dd-yyyy") & "# and otheradj <= 0 and postinginaccount = true"
                rs5 = Nothing
                rs5 = New ADODB.Recordset
                rs5.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

                ' The extra # in this pattern changes nothing in the output, because leading #
                ' positions print no digit when the value has none.
                If IsDBNull(rs15.Fields("mtotot").Value) = True Then mtotot = 0 Else mtotot = Format(rs15.Fields("mtotot").Value, "##########0.00")
                If IsDBNull(rs17.Fields("vtotot").Value) = True Then vtotot = 0 Else vtotot = Format(rs17.Fields("vtotot").Value, "#########0.00")
                If IsDBNull(rs16.Fields("vtotot").Value) = True Then jtotot = 0 Else jtotot = Format(rs16.Fields("vtotot").Value, "#########0.00")
                If IsDBNull(rs23.Fields("vtotot").Value) = True Then ftotot = 0 Else ftotot = Format(rs23.Fields("vtotot").Value, "#########0.00")
                If IsDBNull(rs3.Fields("vtotot").Value) = True Then mjtotot = 0 Else mjtotot = Format(rs3.Fields("vtotot").Value, "#########0.00")

            End If
        End If

        ' These bill-table reads run after either branch and use whichever recordsets that branch
        ' opened.
        If IsDBNull(rs13.Fields("billtot").Value) = True Then saletot = 0 Else saletot = Format(rs13.Fields("billtot").Value, "#########0.00")
        ' Format writes the current culture's decimal separator and CDbl reads it back in the same
        ' culture, so each total comes through rounded to two decimals; for example, 7.126 becomes
        ' "7.13" and then 7.13.
        If IsDBNull(rs2.Fields("billtot").Value) = True Then purtot = 0 Else purtot = Format(rs2.Fields("billtot").Value, "#########0.00")
        If IsDBNull(rs9.Fields("billtot").Value) = True Then wsaletot = 0 Else wsaletot = Format(rs9.Fields("billtot").Value, "##########0.00")
        If IsDBNull(rs10.Fields("billtot").Value) = True Then touttot = 0 Else touttot = Format(rs10.Fields("billtot").Value, "#########0.00")
        If IsDBNull(rs11.Fields("billtot").Value) = True Then tintot = 0 Else tintot = Format(rs11.Fields("billtot").Value, "#########0.00")
        If IsDBNull(rs18.Fields("purtot").Value) = True Then crtot = 0 Else crtot = Format(rs18.Fields("purtot").Value, "#########0.00")
        If IsDBNull(rs5.Fields("purtot").Value) = True Then drtot = 0 Else drtot = Format(rs5.Fields("purtot").Value, "##########0.00")
        ' With DC = 2 and only mfromtot = 300, saletot = 50 and purtot = -40 set, the sum below is
        ' -40 - (300 + 50) = -390, which is returned as "-390.00".
        ll = 0
        ' Debit-side totals, purchase, transfer-in and credit-note freight are added; credit-side
        ' totals, sale, wholesale, transfer-out and debit-note amounts are subtracted. With only
        ' mtotot = 500, purtot = 20, crtot = 30 and saletot = -15 set, the result is 500 + 20 + 30
        ' - (-15) = 565.
        iio = CDbl(mtotot) + CDbl(vtotot) + CDbl(jtotot) + CDbl(ftotot) + CDbl(mjtotot) + CDbl(vtot) + CDbl(VKRa2) + CDbl(purtot) + CDbl(tintot) + CDbl(crtot) - (CDbl(mfromtot) + CDbl(vfromtot) + CDbl(jfromtot) + CDbl(ffromtot) + CDbl(mjfromtot) + CDbl(saletot) + CDbl(wsaletot) + CDbl(touttot) + CDbl(drtot))

        ' State 1 is the open state; the connection is closed only if the open succeeded.
        If conn.State = 1 Then
            ' The connection is set to Nothing only after it is closed; the recordsets are not
            ' closed here and are released with their variables when the function ends.
            conn.Close()
            conn = Nothing
        End If

        ' Two decimals with no thousands separators, so 565 is returned as "565.00".
        MR_ReturnFreight_ORG = Format(iio, "########0.00")
' The no-party jump lands directly on this label and skips both the net freight sum and the close
' of the connection above.
comeout:
    End Function

End Class
