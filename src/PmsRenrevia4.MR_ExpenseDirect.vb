' Works out one account group's net total for a date range, on either its debit side or its credit
' side, from an Access database through ADO. MR_ExpenseDirect opens its own connection and loads
' the group's party rows and the company row, reusing recordsets the caller passes in when it has
' them. It returns 0 when the company's year start falls after the range start. Otherwise it sums
' the group parties' ledger postings across five posting tables, and the signed bill amounts from
' the sale, purchase, transfer, wholesale, debit and credit tables, each as one UNION ALL query.
' It then combines the pieces into one two-decimal figure and closes its recordsets and the
' connection before returning normally.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns the net total for parties whose accounttype equals acc over cdtt to cdtt2 inclusive:
    ''' DC 2 builds it from credit postings, DC 1 from debit postings. The two optional recordsets,
    ''' when passed, stand in for the party and company queries and are cloned, so the caller's own
    ''' cursor position is left as it was.
    ''' </summary>
    Public Function MR_ExpenseDirect(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A failing statement raises its error to the caller, so no total built from partial sums
        ' is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        ' Result of the calculation; it only moves off 0 when the full calculation runs.
        Dim LastTOT As Double
        Dim ledgercr As Object
        Dim saleside As Object
        Dim purchaseside As Object
        Dim ledgerdr As Object
        Dim wsnpurchase As Object
        Dim colname As Object
        Dim detl As Object
        Dim DHEAD As Object
        Dim mhead As Object
        Dim datasale As Object
        Dim databill As Object
        Dim dataport As Object
        Dim datapurc As Object
        Dim mtot As Object
        Dim mfromtot As Object
        Dim bill11 As Object
        Dim sql41 As Object
        Dim sql42 As Object
        Dim sql11 As Object
        Dim sql11p As Object
        Dim sql12 As Object
        Dim sql13 As Object
        Dim sql14 As Object
        Dim sql As Object
        Dim sql6 As Object
        Dim sql61 As Object
        Dim sql14p As Object
        Dim sql15 As Object
        Dim sql15p As Object
        Dim sql16 As Object
        Dim sql17 As Object
        Dim ovtp As Object
        Dim rsfil As Object
        Dim sql1 As Object
        Dim sqlt As Object
        Dim i As Object
        Dim ofF As Object
        Dim catdesc As Object
        Dim rs11 As Object
        Dim rs12 As Object
        Dim rs13 As Object
        Dim rs14 As Object
        Dim rs15 As Object
        Dim rs16 As Object
        Dim rs17 As Object
        Dim rs18 As Object
        Dim rs19 As Object
        Dim rs20 As Object
        Dim rs21 As Object
        Dim rs22 As Object
        Dim rs31 As Object
        Dim rs32 As Object
        Dim rs33 As Object
        Dim rs321 As Object
        Dim rs331 As Object
        Dim rs3311 As Object
        Dim rs3312 As Object
        Dim rs341 As Object
        Dim rs35 As Object
        Dim rs36 As Object
        Dim rs3411 As Object
        Dim rs31p1 As New ADODB.Recordset
        Dim rs331p1 As New ADODB.Recordset
        Dim rs311p1 As Object
        Dim rs321p1 As New ADODB.Recordset
        Dim rs341p1 As Object
        Dim rsmoney As Object
        Dim ovoucher As Object
        Dim Sjournal As Object
        Dim Smjournal As Object
        Dim ofooter As Object
        Dim rs2 As Object
        Dim sql3 As Object
        Dim serial1 As Object
        Dim srno As Object
        Dim sql7 As Object
        Dim sql8 As Object
        Dim rsDeleted As Object
        Dim sql9 As Object
        Dim dlLoop As Object

        Dim da As Object
        Dim mdat As Object
        Dim oDb As Object
        Dim conAddress As Object
        Dim sqlc As Object
        Dim ob As Object
        Dim tCnt As Object
        Dim oG1 As Object
        Dim rch As Object
        Dim rs0 As Object
        Dim ataxr As Object
        Dim nontaxabletot As Object
        Dim nettaxabletot As Object
        Dim InTaxr As Object
        Dim ExTaxr As Object
        Dim atb As Object
        Dim ack As Object
        Dim atv As Object
        Dim asa As Object
        Dim catdesc2 As Object
        Dim catdesc1 As Object
        Dim lr As Object
        Dim pr As Object
        Dim fparty As Object
        Dim nr As Object
        Dim rcount As Object
        Dim resp As Object
        Dim xTo As Object
        Dim xCc As Object
        Dim xBcc As Object
        Dim xtime1 As Object
        Dim xtime2 As Object
        Dim xFrom As Object
        Dim xfound As Object
        Dim xReplyTo As Object
        Dim cmsql As Object
        Dim oRepErr As New clsPmsErrorLog
        ' Opened on every call, even when both recordsets are passed in, because the sum queries
        ' always run through it; each of the three normal exit paths closes it.
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        Dim rslog1 As Object
        Dim Mrs1 As Object
        Dim Grs11 As Object
        Dim rsp1 As Object
        Dim rs9 As Object
        Dim rs11p As Object
        Dim rs12p As Object
        Dim rs13p As Object
        Dim rs4p As Object
        Dim rs5p As Object
        Dim rs21p As Object
        Dim rs22p As Object
        Dim rs16p As Object
        Dim rs17p As Object
        Dim rs18p As Object
        Dim rs19p As Object
        Dim rs20p As Object
        Dim rst As Object
        Dim rs321p As Object
        Dim rs331p As Object
        Dim rs3311p As Object
        Dim rs341p As Object
        Dim rst1 As Object
        Dim rst2 As Object
        Dim rstr31 As Object
        Dim rstr32 As Object
        Dim rs311p As Object
        Dim totcd, totcp As Object
        Dim total1 As Object
        Dim total2 As Object
        Dim total3 As Object
        Dim sql41p1 As Object
        Dim totd, totpd As Object
        Dim tmpdouble1, tmpdouble2, tmpdouble3, tmpdouble4 As Double
        Dim daten, dat As Date
        Dim dak, dao As Object
        Dim LastTOTTemp As Date
        Dim RS As New ADODB.Recordset
        Dim rsOpening As Object
        Dim rsOpeningHead As New ADODB.Recordset
        Dim rsPartyHead As New ADODB.Recordset
        ' mfromtot is set to 0 here and nowhere else, so it adds nothing to the final sum and is
        ' the value the early year-start exit returns.
        tmpdouble1 = 0
        tmpdouble2 = 0
        tmpdouble3 = 0
        tmpdouble4 = 0
        LastTOT = 0
        saleside = 0
        mfromtot = 0
        If rsOpeningHead.State = 1 Then rsOpeningHead.Close()
        If rsPartyHead.State = 1 Then rsPartyHead.Close()

        ' The clone gets its own filter and cursor, so filtering it to accounttype acc does not
        ' narrow the caller's recordset.
        If Not IsNothing(xMytablep333) Then
            rsPartyHead = Nothing
            rsPartyHead = New ADODB.Recordset
            rsPartyHead = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            ' The filter compares accounttype with acc as a number, the same test the WHERE clause
            ' of the query branch below applies.
            rsPartyHead.Filter = "accounttype =" & acc
        Else
            ' A static cursor makes RecordCount below report the real row count instead of -1.
            sql = "select * from party where accounttype=" & acc & " order by pname"
            rsPartyHead = Nothing
            rsPartyHead = New ADODB.Recordset
            rsPartyHead.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        If Not IsNothing(xMytablec11000) Then
            rsOpeningHead = Nothing
            rsOpeningHead = New ADODB.Recordset
            ' Only the current row is read below, and a freshly made clone starts on its first
            ' record.
            rsOpeningHead = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            sql = "select * from company"
            rsOpeningHead = Nothing
            rsOpeningHead = New ADODB.Recordset
            rsOpeningHead.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If
        ' The group must have at least one party; with none, nothing is summed and the final Else
        ' branch runs.
        If (rsPartyHead.RecordCount > 0) Then
            daten = cdtt2
            ' If the company recordset is empty, the field read fails silently and dat keeps the
            ' default Date value, which is never later than cdtt, so the totals are still worked
            ' out.
            On Error Resume Next
            dat = rsOpeningHead.Fields("yearfrom").Value
            On Error GoTo 0
            ' When the company's yearfrom falls after cdtt, no query runs and the function returns
            ' the Double 0 held in mfromtot, not a formatted string as the full path does.
            If dat > cdtt Then
                LastTOT = mfromtot
                If cnn.State = 1 Then
                    cnn.Close()
                    cnn = Nothing
                End If
                MR_ExpenseDirect = LastTOT
                Exit Function
            Else
                ' dat held yearfrom only for the test above; from here on it is the range start
                ' used in every BETWEEN.
                dat = cdtt

                ' colname is spliced into the sale, wholesale, transferout, purchase and
                ' transferin queries as the column that is both summed and sign-tested; acc 10 is
                ' the only value that sets it here, and its spelling must match the table column
                ' exactly.
                If acc = 10 Then
                    colname = "frieght"
                End If

                ' DC 2 is the credit view: cramount postings go to ledgercr, and bill amounts are
                ' split by sign between saleside and purchaseside.
                If DC = 2 Then
                    ' The dates are written as MM-dd-yyyy, the month-first order that # literals in
                    ' Access SQL read, whatever the machine's short date setting. BETWEEN includes
                    ' both end dates. The WHERE test on groupaccount.groupaccno drops rows with no
                    ' matching party, so these left joins keep only postings of parties whose
                    ' accounttype is acc.
                    sql1 = "select sum(moneydetail.cramount) as mfromtot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                    ovoucher = "select sum(voucherdetail.cramount) as mfromtot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                    Sjournal = "select sum(journaldetail.cramount) as mfromtot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                    ' Footer postings carry their own mdate, so this subquery needs no
                    ' header-table join.
                    ofooter = "select sum(footerdetail.cramount) as mfromtot from  (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                    Smjournal = "select sum(mjournaldetail.cramount) as mfromtot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                    ' UNION ALL rather than UNION, so two sources whose sums happen to be equal
                    ' both count; a plain UNION would collapse equal rows into one.
                    sql = ("select sum(mfromtot) as mfromtot2 from (" & sql1 & " union all " & ovoucher & " union all " & Sjournal & " union all " & ofooter & " union all " & Smjournal & ")")
                    If RS.State = 1 Then RS.Close()
                    RS = Nothing
                    RS = New ADODB.Recordset
                    ' Each sum query returns exactly one row, so its recordset is read at its
                    ' first row without moving.
                    RS.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    'NonSale
                    sql1 = ("select sum(sale." + colname + ") as billtot from  sale where invdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " >=0 ")
                    ' In the credit view, sale, transferout and wholesale rows with a non-negative
                    ' colname feed saleside; transferout and debit rows count only when
                    ' postinginaccount is true, while sale and wholesale rows have no such test.
                    ovoucher = ("select sum(transferout." + colname + ") as billtot from  transferout where invdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " >=0 and postinginaccount = true")

                    Sjournal = ("select sum(wholesale." + colname + ") as billtot from  wholesale where invdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " >=0")
                    ' Debit notes add their otheradj here only when it is positive; the debit view
                    ' takes otheradj of zero or less, so every non-zero value lands in exactly one
                    ' view.
                    ofooter = "select sum(debit.otheradj) as billtot from  debit where creditdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and otheradj > 0 and postinginaccount = true"
                    ' Example: sale frieght 100, wholesale frieght 50 and debit otheradj 20 give
                    ' billtot2 170, so saleside is 170.00; with purchase frieght -40 and ledgercr
                    ' 500, and ledgerdr never set in this view so CDbl gives 0, the total is 0 + 0
                    ' + (-40) - (500 + 170) = -710.00.
                    sql = ("select sum(billtot) as billtot2 from (" & sql1 & " union all " & ovoucher & " union all " & Sjournal & " union all " & ofooter & ")")

                    If rs31p1.State = 1 Then rs31p1.Close()
                    rs31p1 = Nothing
                    rs31p1 = New ADODB.Recordset
                    rs31p1.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    'NonPurc
                    sql1 = ("select sum(purchase." + colname + ") as billtot from  purchase where sdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " < 0")
                    ovoucher = ("select sum(transferin." + colname + ") as billtot from  transferin where sdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " <0 and postinginaccount = true")
                    ' Credit notes are read from their own freight column, whatever colname holds.
                    Sjournal = ("select sum(credit.freight) as billtot from  credit where creditdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and freight < 0 and postinginaccount = true ")

                    sql = ("select sum(billtot) as billtot2 from (" & sql1 & " union all " & ovoucher & " union all " & Sjournal & ")")

                    If rs321p1.State = 1 Then rs321p1.Close()
                    rs321p1 = Nothing
                    rs321p1 = New ADODB.Recordset
                    rs321p1.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    ' The outer SUM skips NULL from sources with no matching rows and is NULL
                    ' itself only when all five are empty; that case becomes 0 here.
                    If (IsDBNull(RS.Fields("mfromtot2").Value)) Then
                        ledgercr = 0
                    Else
                        ' Format keeps two decimals in the culture's decimal form, and CDbl below
                        ' reads it back in the same culture.
                        ledgercr = Format(RS.Fields("mfromtot2").Value, "#########0.00")
                    End If
                Else
                    ' DC 1 is the debit view: dramount postings fill ledgerdr, and the sign tests
                    ' on bill amounts are reversed from those of DC 2. Only DC 1 and DC 2 open
                    ' rs321p1 and rs31p1, which the reads after this block rely on.
                    If DC = 1 Then
                        sql1 = "select sum(moneydetail.dramount) as mtotot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                        ovoucher = "select sum(voucherdetail.dramount) as mtotot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                        Sjournal = "select sum(journaldetail.dramount) as mtotot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                        ofooter = "select sum(footerdetail.dramount) as mtotot from  (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""
                        Smjournal = "select sum(mjournaldetail.dramount) as mtotot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and groupaccount.groupaccno = " & LTrim(Str$(acc)) & ""

                        sql = ("select sum(mtotot) as mtotot2 from (" & sql1 & " union all " & ovoucher & " union all " & Sjournal & " union all " & ofooter & " union all " & Smjournal & ")")
                        If rs331p1.State = 1 Then rs331p1.Close()
                        rs331p1 = Nothing
                        rs331p1 = New ADODB.Recordset
                        rs331p1.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        'NonPurc
                        sql1 = ("select sum(purchase." + colname + ") as billtot from purchase where sdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " > 0 ")
                        ovoucher = ("select sum(transferin." + colname + ") as billtot from transferin where sdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " > 0 and postinginaccount = true")
                        Sjournal = "select sum(credit.freight) as billtot from credit where creditdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and freight > 0 and postinginaccount = true"
                        sql = ("select sum(billtot) as billtot2 from (" & sql1 & " union all " & ovoucher & " union all " & Sjournal & ")")

                        If rs321p1.State = 1 Then rs321p1.Close()
                        rs321p1 = Nothing
                        rs321p1 = New ADODB.Recordset
                        rs321p1.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        'NonSale
                        sql1 = ("select sum(sale." + colname + ") as billtot from sale where invdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " < 0 ")
                        ovoucher = ("select sum(transferout." + colname + ") as billtot from transferout where invdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " < 0 and postinginaccount = true")
                        Sjournal = ("select sum(wholesale." + colname + ") as billtot from wholesale where invdate between " + "#" + Format(dat, "MM-dd-yyyy") + "#" + " and " + "#" + Format(daten, "MM-dd-yyyy") + "# and " + colname + " < 0")
                        ofooter = "select sum(debit.otheradj) as billtot from debit where creditdate between #" & Format(dat, "MM-dd-yyyy") & "# and #" & Format(daten, "MM-dd-yyyy") & "# and otheradj <= 0 and postinginaccount = true"
                        sql = ("select sum(billtot) as billtot2 from (" & sql1 & " union all " & ovoucher & " union all " & Sjournal & " union all " & ofooter & ")")

                        If rs31p1.State = 1 Then rs31p1.Close()
                        rs31p1 = Nothing
                        rs31p1 = New ADODB.Recordset
                        rs31p1.Open((sql), cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        ' As with ledgercr, an all-empty union yields NULL and ledgerdr becomes 0.
                        If (IsDBNull(rs331p1.Fields("mtotot2").Value)) Then
                            ledgerdr = 0
                        Else
                            ledgerdr = Format(rs331p1.Fields("mtotot2").Value, "##########0.00")
                        End If
                    End If
                End If

                ' Both views put the purchase-side union in rs321p1 and the sale-side union in
                ' rs31p1, so these two reads serve either branch.
                If (IsDBNull(rs321p1.Fields("billtot2").Value)) Then
                    purchaseside = 0
                Else
                    purchaseside = Format(rs321p1.Fields("billtot2").Value, "#########0.00")
                End If

                If (IsDBNull(rs31p1.Fields("billtot2").Value)) Then
                    saleside = 0
                Else
                    saleside = Format(rs31p1.Fields("billtot2").Value, "#########0.00")
                End If
                wsnpurchase = 0

                nettaxabletot = 0
                nontaxabletot = 0
            End If
            ' Debit-side pieces are added and credit-side pieces subtracted. For example,
            ' ledgerdr 1200.00, purchaseside 150.00, saleside -30.00 and the rest 0 give 1200
            ' + 150 - (-30) = 1380.00. The credit branch fills ledgercr, purchaseside and
            ' saleside; the debit branch fills ledgerdr, purchaseside and saleside.
            LastTOT = CDbl(ledgerdr) + CDbl(mfromtot) + CDbl(purchaseside) - (CDbl(ledgercr) + CDbl(saleside))

            ' Closing a clone leaves the original recordset open in ADO, so the caller's passed-in
            ' tables stay usable after these closes.
            If RS.State = 1 Then RS.Close()
            If rs331p1.State = 1 Then rs331p1.Close()
            If rs31p1.State = 1 Then rs31p1.Close()
            If rs321p1.State = 1 Then rs321p1.Close()
            If rsPartyHead.State = 1 Then rsPartyHead.Close()
            If rsOpeningHead.State = 1 Then rsOpeningHead.Close()
            If cnn.State = 1 Then
                cnn.Close()
                cnn = Nothing
            End If

            ' The normal result is a String with two decimals, for example -710 becomes -710.00; a
            ' caller gets a Double only from the early year-start exit.
            MR_ExpenseDirect = Format(LastTOT, "########0.00")
        Else
            ' With no party for acc, the recordsets and connection are closed but the function
            ' value is never assigned, so the caller receives Nothing.
            If rsPartyHead.State = 1 Then rsPartyHead.Close()
            If rsOpeningHead.State = 1 Then rsOpeningHead.Close()
            If cnn.State = 1 Then cnn.Close()
        End If


    End Function
End Class
