' Computes one party's rounding balance for a date range by summing posted amounts with ADO
' queries against a Jet database. The caller can pass ready party and company recordsets, or let
' the method query them. The method checks that the party exists and that the company's year start
' is not after the range start. It then runs the ledger and bill queries for either the debit side
' (DC = 1) or the credit side (DC = 2). The caller gets the difference between the two sides,
' rounded to two decimals.
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' acc is the party code, cdtt and cdtt2 bound the date range, and DC picks the side. The
    ''' function has no declared return type, so the result is an Object. A missing party returns
    ''' Nothing. The year-start gate returns the Double 0. Otherwise the result is the String
    ''' produced by Format.
    ''' </summary>
    Public Function ReturnRound(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional ByVal constring As String = "")
        ' A failed open or query raises its error to the caller, so no balance missing those
        ' totals is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        ' Every sum below runs on this connection, even when both recordsets are supplied, so
        ' constring must always be usable. Each return path that follows the company read closes
        ' it first.
        Dim csm1 As New ADODB.Connection
        csm1.Open(constring)
        Dim total23 As Double
        ' On any one call, some totals are never assigned and stay at their default 0 when the
        ' final sum reads them. The debit-side set (tot11–tot15) and the credit-side set
        ' (tot1–tot5) are filled by only one branch each.
        Dim tot1, tot2, tot3, tot4, tot5, tot6, tot7, tot8, tot9, tot10, tot11, tot12, tot13, tot14, tot15, tot16, tot17, tot18, tot19, tot20, tot21 As Double
        Dim rsvout As New ADODB.Recordset
        Dim rsvoutb As New ADODB.Recordset
        Dim rsjout As New ADODB.Recordset
        Dim rsjoutb As New ADODB.Recordset
        Dim rsmjout As New ADODB.Recordset
        Dim rsmjoutb As New ADODB.Recordset
        Dim rsfooterout As New ADODB.Recordset
        Dim rsfooteroutb As New ADODB.Recordset
        Dim rss As New ADODB.Recordset
        Dim rspurout As New ADODB.Recordset
        Dim rssaleout As New ADODB.Recordset
        Dim rsbtinout As New ADODB.Recordset
        Dim rsbtoutout As New ADODB.Recordset
        Dim rswholesaleout As New ADODB.Recordset
        Dim rsdebitout As New ADODB.Recordset
        Dim rsmoneyout As New ADODB.Recordset
        Dim rsmoneyoutb As New ADODB.Recordset
        Dim rscrncoutb As New ADODB.Recordset
        Dim rsqry As New ADODB.Recordset
        Dim rscom As New ADODB.Recordset
        Dim recposb As Double
        Dim recpos As Double
        Dim sessb As Double
        Dim total22 As Double
        Dim total2 As Double
        Dim constart, exp As Date
        Dim qrys As String
        total22 = 0
        total2 = 0
        ' A supplied party recordset is cloned, and the pcode filter is set on the clone. The
        ' check below then sees only the rows for acc, and the filter is not set on the caller's
        ' recordset.
        If IsNothing(xMytablep333) = False Then
            rsqry = Nothing
            rsqry = New ADODB.Recordset
            rsqry = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            rsqry.Filter = "pcode =" & acc
        Else
            ' acc is an Integer, so the code is appended as a bare number with no quoting.
            qrys = "select * from party where pcode=" & acc & " order by pname"
            If rsqry.State = 1 Then rsqry.Close()
            rsqry = Nothing
            rsqry = New ADODB.Recordset
            rsqry.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)
        End If

        ' The company recordset is used as given, without a filter. Only the yearfrom field of its
        ' current row is read.
        If IsNothing(xMytablec11000) = False Then
            rscom = Nothing
            rscom = New ADODB.Recordset
            rscom = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            qrys = "select * from company"
            If rscom.State = 1 Then rscom.Close()
            rscom = Nothing
            rscom = New ADODB.Recordset
            rscom.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)
        End If
        ' No row for this party means nothing is summed. The function exits without assigning a
        ' result, so the caller receives Nothing rather than 0.
        If rsqry.RecordCount <= 0 Then
            If rsqry.State = 1 Then rsqry.Close()
            If rscom.State = 1 Then rscom.Close()
            If csm1.State = 1 Then
                csm1.Close()
                csm1 = Nothing
            End If
            Exit Function
        End If

        exp = cdtt2
        ' If the yearfrom read fails, for example when the company recordset is empty, the error
        ' is ignored. constart then keeps its default Date value, the earliest possible date, and
        ' that value can never pass the check below.
        On Error Resume Next
        constart = rscom.Fields("yearfrom").Value
        On Error GoTo 0
        ' If the company year starts after the range start, the method returns 0 with no queries.
        ' Example: yearfrom is 1 April and cdtt is 15 March, so 0 is returned. When cdtt is 1 May,
        ' the method carries on instead.
        If constart > cdtt Then
            total23 = total2
            If csm1.State = 1 Then
                csm1.Close()
                csm1 = Nothing
            End If
            ReturnRound = total23
            GoTo a2
        Else
            ' The summing window begins at cdtt itself, not at yearfrom. The year start only
            ' decides whether any summing happens at all.
            constart = cdtt
        End If
        Dim strrc As String
        ' strrc names the column that the sale, purchase, transfer and debit-note sums read and
        ' filter on. It is assigned only when acc is 8.
        If acc = 8 Then strrc = "roundedoff"
        'Total of Debit/Credit if Required
        '==================================
        If DC = 2 Then

            'Total of payment made from money
            '--------------------------------
            If rsmoneyout.State = 1 Then rsmoneyout.Close()
            ' Each date reaches Jet as a #mm-dd-yyyy# literal, whatever the culture. BETWEEN
            ' includes both end dates. The money table is bracketed because MONEY is a reserved
            ' word in Jet SQL.
            qrys = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            ' On the credit side, each ledger query sums cramount for lines posted to acc. A line
            ' counts when its header voucher's mdate falls in the window.
            rsmoneyout = Nothing
            rsmoneyout = New ADODB.Recordset
            rsmoneyout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of payment made from voucher
            '--------------------------------
            qrys = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))


            If rsvout.State = 1 Then rsvout.Close()
            rsvout = Nothing
            rsvout = New ADODB.Recordset
            rsvout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of payment made from journal
            '--------------------------------
            qrys = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

            If rsjout.State = 1 Then rsjout.Close()
            rsjout = Nothing
            rsjout = New ADODB.Recordset
            rsjout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of payment made from footer
            '--------------------------------
            qrys = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

            ' The footer query differs from the other four ledgers. Its subquery reads
            ' footerdetail itself, so lines are chosen by footerdetail's own mdate rather than by
            ' a header table.
            If rsfooterout.State = 1 Then rsfooterout.Close()
            rsfooterout = Nothing
            rsfooterout = New ADODB.Recordset
            rsfooterout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of payment made from mjournal
            '--------------------------------
            qrys = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

            If rsmjout.State = 1 Then rsmjout.Close()
            rsmjout = Nothing
            rsmjout = New ADODB.Recordset
            rsmjout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of sale
            '-------------
            qrys = "select sum(sale." & strrc & ") as billtot from  sale where invdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " >=0 "
            If rssaleout.State = 1 Then rssaleout.Close()
            rssaleout = Nothing
            rssaleout = New ADODB.Recordset
            rssaleout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of purchase
            '-----------------
            qrys = "select sum(purchase." & strrc & ") as billtot from  purchase where sdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " <=0 "
            If rspurout.State = 1 Then rspurout.Close()
            rspurout = Nothing
            rspurout = New ADODB.Recordset
            rspurout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of Transferout
            '----------------------------------
            qrys = "select sum(transferout." & strrc & ") as billtot from  transferout where invdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " >=0 and postinginaccount = true"
            If rsbtoutout.State = 1 Then rsbtoutout.Close()
            rsbtoutout = Nothing
            rsbtoutout = New ADODB.Recordset
            rsbtoutout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of transferin
            '-----------------
            qrys = "select sum(transferin." & strrc & ") as billtot from  transferin where sdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " <=0 and postinginaccount = true"
            If rsbtinout.State = 1 Then rsbtinout.Close()
            rsbtinout = Nothing
            rsbtinout = New ADODB.Recordset
            rsbtinout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)


            'Total of wholesale
            '-------------
            qrys = "select sum(wholesale." & strrc & ") as billtot from  wholesale where invdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " >= 0"
            If rswholesaleout.State = 1 Then rswholesaleout.Close()
            rswholesaleout = Nothing
            rswholesaleout = New ADODB.Recordset
            rswholesaleout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)
            'Total of creditnote 
            '--------------------

            qrys = "select sum(credit.roundedoff) as purtot from  credit where creditdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & "<= 0 and postinginaccount = true"


            ' The credit-note query always sums the roundedoff column. Its sign filter, however,
            ' uses strrc like the other bill queries.
            If rscrncoutb.State = 1 Then rscrncoutb.Close()
            rscrncoutb = Nothing
            rscrncoutb = New ADODB.Recordset
            rscrncoutb.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            'Total of debitnote 
            '--------------------

            qrys = "select sum(debit." & strrc & ") as purtot from  debit where creditdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & "> 0 and postinginaccount = true"


            ' Debit notes use a strict > 0 filter, so a zero rounding is left out here. Credit
            ' notes use <= 0, which includes zero.
            If rsdebitout.State = 1 Then rsdebitout.Close()
            rsdebitout = Nothing
            rsdebitout = New ADODB.Recordset
            rsdebitout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

            ' An empty match gives SUM a NULL result, which is read as 0. Every total below
            ' follows the same NULL-to-zero rule.
            If IsDBNull(rsmoneyout.Fields("mfromtot").Value) Then
                tot1 = 0
            Else
                ' Formatting to 0.00 and converting back rounds the sum to two decimals, so
                ' 12.3456 becomes 12.35. The leading # signs are optional digits, so their
                ' differing counts across these lines do not limit large values.
                tot1 = CDbl(Format(rsmoneyout.Fields("mfromtot").Value, "##########0.00"))
            End If
            If IsDBNull(rsvout.Fields("vfromtot").Value) Then
                tot2 = 0
            Else
                tot2 = CDbl(Format(rsvout.Fields("vfromtot").Value, "##########0.00"))
            End If
            If IsDBNull(rsjout.Fields("vfromtot").Value) Then
                tot3 = 0
            Else
                tot3 = CDbl(Format(rsjout.Fields("vfromtot").Value, "###########0.00"))
            End If
            If IsDBNull(rsfooterout.Fields("vfromtot").Value) Then
                tot4 = 0
            Else
                tot4 = CDbl(Format(rsfooterout.Fields("vfromtot").Value, "#########0.00"))
            End If
            If IsDBNull(rsmjout.Fields("vfromtot").Value) Then
                tot5 = 0
            Else
                tot5 = CDbl(Format(rsmjout.Fields("vfromtot").Value, "#########0.00"))
            End If
        Else
            ' The debit side mirrors the credit side. The ledgers sum dramount instead of
            ' cramount, and every bill sign filter is reversed: sales, outward transfers,
            ' wholesale and debit notes take negative rounding, while purchases, inward transfers
            ' and credit notes take positive rounding.
            If DC = 1 Then
                'Total of payment made from money
                '--------------------------------
                qrys = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

                ' The debit side opens its own ledger recordsets, the "b" names. The credit-side
                ' ledger recordsets are left unopened on this path.
                If rsmoneyoutb.State = 1 Then rsmoneyoutb.Close()
                rsmoneyoutb = Nothing
                rsmoneyoutb = New ADODB.Recordset
                rsmoneyoutb.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of payment made from voucher
                '--------------------------------
                qrys = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

                If rsvoutb.State = 1 Then rsvoutb.Close()
                rsvoutb = Nothing
                rsvoutb = New ADODB.Recordset
                rsvoutb.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of payment made from journal
                '--------------------------------
                qrys = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

                If rsjoutb.State = 1 Then rsjoutb.Close()
                rsjoutb = Nothing
                rsjoutb = New ADODB.Recordset
                rsjoutb.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of payment made from footer
                '--------------------------------
                qrys = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

                If rsfooteroutb.State = 1 Then rsfooteroutb.Close()
                rsfooteroutb = Nothing
                rsfooteroutb = New ADODB.Recordset
                rsfooteroutb.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of payment made from mjournal
                '--------------------------------
                qrys = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))

                If rsmjoutb.State = 1 Then rsmjoutb.Close()
                rsmjoutb = Nothing
                rsmjoutb = New ADODB.Recordset
                rsmjoutb.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of sale
                '-------------
                qrys = "select sum(sale." & strrc & ") as billtot from  sale where invdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " <0 "

                ' The bill recordsets are shared by both branches. Whichever branch ran fills them
                ' before the common reads below.
                If rssaleout.State = 1 Then rssaleout.Close()
                rssaleout = Nothing
                rssaleout = New ADODB.Recordset
                rssaleout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of transferout
                '-----------------
                qrys = "select sum(transferout." & strrc & ") as billtot from  transferout where invdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " <0 and postinginaccount = true"

                If rsbtoutout.State = 1 Then rsbtoutout.Close()
                rsbtoutout = Nothing
                rsbtoutout = New ADODB.Recordset
                rsbtoutout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of wholesale
                '-------------
                qrys = "select sum(wholesale." & strrc & ") as billtot from  wholesale where invdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " < 0"
                If rswholesaleout.State = 1 Then rswholesaleout.Close()
                rswholesaleout = Nothing
                rswholesaleout = New ADODB.Recordset
                rswholesaleout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)
                'Total of creditnote 
                '--------------------

                qrys = "select sum(credit.roundedoff) as purtot from  credit where creditdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & "> 0 and postinginaccount = true"


                If rscrncoutb.State = 1 Then rscrncoutb.Close()
                rscrncoutb = Nothing
                rscrncoutb = New ADODB.Recordset
                rscrncoutb.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)


                'Total of Purchase
                '----------------------------------
                qrys = "select sum(purchase." & strrc & ") as billtot from  purchase where sdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " >0 "

                ' Purchases with strictly positive rounding count on the debit side, opposite to
                ' the <= 0 rule of the credit side.
                If rspurout.State = 1 Then rspurout.Close()
                rspurout = Nothing
                rspurout = New ADODB.Recordset
                rspurout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                ' Inward transfers on the debit side need postinginaccount true and strictly
                ' positive rounding.
                qrys = "select sum(transferin." & strrc & ") as billtot from  transferin where sdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & " >0 and postinginaccount = true"
                If rsbtinout.State = 1 Then rsbtinout.Close()
                rsbtinout = Nothing
                rsbtinout = New ADODB.Recordset
                rsbtinout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                'Total of debitnote
                '----------------------------------
                qrys = "select sum(debit." & strrc & ") as purtot from  debit where creditdate between #" & Format(constart, "MM-dd-yyyy") & "# and #" & Format(exp, "MM-dd-yyyy") & "# and " & strrc & "< 0 and postinginaccount = true"


                ' Debit notes with negative rounding count here. A zero rounding is left out of
                ' both sides.
                If rsdebitout.State = 1 Then rsdebitout.Close()
                rsdebitout = Nothing
                rsdebitout = New ADODB.Recordset
                rsdebitout.Open(qrys, csm1, 3, LockTypeEnum.adLockUnspecified)

                ' These five debit totals feed the added part of the final sum, in place of
                ' tot1–tot5.
                If IsDBNull(rsmoneyoutb.Fields("mtotot").Value) Then
                    tot11 = 0
                Else
                    tot11 = CDbl(Format(rsmoneyoutb.Fields("mtotot").Value, "##########0.00"))
                End If
                If IsDBNull(rsvoutb.Fields("vtotot").Value) Then
                    tot12 = 0
                Else
                    tot12 = CDbl(Format(rsvoutb.Fields("vtotot").Value, "#########0.00"))
                End If
                If IsDBNull(rsjoutb.Fields("vtotot").Value) Then
                    tot13 = 0
                Else
                    tot13 = CDbl(Format(rsjoutb.Fields("vtotot").Value, "########0.00"))
                End If
                If IsDBNull(rsfooteroutb.Fields("vtotot").Value) Then
                    tot14 = 0
                Else
                    tot14 = CDbl(Format(rsfooteroutb.Fields("vtotot").Value, "##########0.00"))
                End If
                If IsDBNull(rsmjoutb.Fields("vtotot").Value) Then
                    tot15 = 0
                Else
                    tot15 = CDbl(Format(rsmjoutb.Fields("vtotot").Value, "#########0.00"))
                End If
            End If
        End If
        ' The bill reads below run for both sides. DC must be 1 or 2: any other value leaves these
        ' recordsets unopened, and reading their fields raises an error to the caller.
        If IsDBNull(rssaleout.Fields("billtot").Value) Then
            total22 = 0
        Else
            total22 = CDbl(Format(rssaleout.Fields("billtot").Value, "##########0.00"))
        End If

        If IsDBNull(rspurout.Fields("billtot").Value) Then
            tot9 = 0
        Else
            tot9 = CDbl(Format(rspurout.Fields("billtot").Value, "###########0.00"))
        End If
        If IsDBNull(rsbtinout.Fields("billtot").Value) Then
            tot6 = 0
        Else
            tot6 = CDbl(Format(rsbtinout.Fields("billtot").Value, "#########0.00"))
        End If
        tot10 = 0
        If IsDBNull(rswholesaleout.Fields("billtot").Value) Then
            tot10 = 0
        Else
            tot10 = CDbl(Format(rswholesaleout.Fields("billtot").Value, "#########0.00"))
        End If
        tot7 = 0
        If IsDBNull(rscrncoutb.Fields("purtot").Value) Then
            tot7 = 0
        Else
            tot7 = CDbl(Format(rscrncoutb.Fields("purtot").Value, "##########0.00"))
        End If
        If IsDBNull(rsdebitout.Fields("purtot").Value) Then
            tot8 = 0
        Else
            tot8 = CDbl(Format(rsdebitout.Fields("purtot").Value, "##########0.00"))
        End If
        ' No purchase-return query is run, so tot16 stays 0 in the subtraction.
        tot16 = 0
        'Total of purchasereturn 
        '------------------

        tot16 = 0
        If IsDBNull(rsbtoutout.Fields("billtot").Value) Then
            tot17 = 0
        Else
            tot17 = CDbl(Format(rsbtoutout.Fields("billtot").Value, "#########0.00"))
        End If
        ' tot18 and tot19, like total2, appear in the formula but are always 0.
        tot18 = 0
        tot19 = 0
        tot20 = 0
        tot21 = 0
        ' In the formula, ledger debits, purchases, inward transfers and credit notes are added,
        ' while ledger credits, sales, wholesale, outward transfers and debit notes are
        ' subtracted. Example on the debit side: ledger debits of 100, sale rounding of -0.40 and
        ' purchase rounding of 0.25 give 100 + 0.25 - (-0.40) = 100.65.
        total23 = Val(tot11) + Val(tot12) + Val(tot13) + Val(tot14) + Val(tot15) + Val(tot18) + Val(tot19) + Val(total2) + Val(tot7) + Val(tot9) + Val(tot6) - (Val(tot1) + Val(tot2) + Val(tot3) + Val(tot4) + Val(tot5) + Val(total22) + Val(tot10) + Val(tot17) + Val(tot16) + Val(tot8))
        If csm1.State = 1 Then
            csm1.Close()
            csm1 = Nothing
        End If
        ' The result is assigned as a two-decimal string, such as "100.65", not as a Double.
        ReturnRound = Format(total23, "##########0.00")
' The year-start gate jumps here after closing the connection, so its result is the 0 set before
' the jump.
a2:



    End Function
End Class
