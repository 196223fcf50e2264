' Computes a party account's balance at an end date. The balance is the opening (debit opening
' less credit opening) plus the period's debit-side totals, minus its credit-side totals. The
' party row comes from a filtered clone of a recordset the caller passes in, or from a fresh
' query, and the company row is found the same way. The company's year start decides whether any
' period totals are read at all. Each total is one SUM query over the date range on a connection
' opened per call. NULL sums count as zero, each figure is rounded to two decimals before the
' final sum, and the connection is closed before either return.
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports ADODB.ObjectStateEnum
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' acc is matched against pcode, and cdtt and cdtt2 bound the date range of every query.
    ''' Passing the party and company recordsets skips their queries. No return type is declared, so
    ''' the result is Object: the early path returns the opening as a Double, and the main path
    ''' returns a two-decimal string such as "70.25".
    ''' </summary>
    Function ReturnRoundBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional ByVal constring As String = "")
        ' A failed open or query raises its error to the caller, so no balance missing those
        ' totals is returned in its place. A missing company row or a NULL opening is skipped.
        On Error GoTo 0
        Dim obcon As New ADODB.Connection
        ' The connection is opened even when both recordsets are passed, because the period totals
        ' always need it.
        obcon.Open(constring)

        Dim dt1, dt1Round, yearfrom As Date
        Dim roundoff, Sale, Purchase, WholeSale, purchaseretn, TransOut, TransIN, totbal2 As Double
        Dim Receipt1, Payment1, PROBA As Double
        Dim MoneyCR, MoneyDR, VoucherCR, VoucherDR, JournalCR, JournalDR, MJournalCR, MJournalDR, FooterCR, FooterDR As Double
        Dim tname As String
        Dim SqlStr As String
        Dim rd88, rd55, rd77, rd44, rd4, rd9, rd33, rd333, rd6, rd5, rd10, rs, rd11, rd2, rd3, rd, rd7 As New ADODB.Recordset
        Dim dtAcc As New ADODB.Recordset
        Dim dtCompany As New ADODB.Recordset
        roundoff = 0
        Sale = 0
        ' totbal2 must start at 0, since a failed opening read below leaves it untouched and it is
        ' still returned or summed.
        totbal2 = 0

        ' The clone is cut down to the one party code; acc is concatenated as a bare number, with
        ' no quotes.
        If IsNothing(xMytablep333) = False Then
            dtAcc = Nothing
            dtAcc = New ADODB.Recordset
            dtAcc = xMytablep333.Clone
            dtAcc.Filter = "pcode =" & acc
        Else
            SqlStr = "select * from party where pcode=" & acc & " order by pname"
            If dtAcc.State = adStateOpen Then dtAcc.Close()
            dtAcc = Nothing
            dtAcc = New ADODB.Recordset
            dtAcc.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
        End If

        ' The company clone is not filtered; only yearfrom from its first row is read below.
        If IsNothing(xMytablec11000) = False Then
            dtCompany = Nothing
            dtCompany = New ADODB.Recordset
            dtCompany = xMytablec11000.Clone
        Else

            SqlStr = "select * from company"
            If dtCompany.State = adStateOpen Then dtCompany.Close()
            dtCompany = Nothing
            dtCompany = New ADODB.Recordset
            dtCompany.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
        End If

        ' With no matching party row, none of the balance work runs.
        If dtAcc.RecordCount > 0 Then
            dt1Round = cdtt2
            ' If the yearfrom read fails, yearfrom keeps the Date default, the earliest date. The
            ' test below is then false, so the period path runs.
            On Error Resume Next
            yearfrom = dtCompany.Fields("yearfrom").Value
            totbal2 = dtAcc.Fields("dropening").Value - dtAcc.Fields("cropening").Value
            On Error GoTo 0
            ' When the year starts after the end date, no transactions are summed and the balance
            ' is just the opening: dropening 100 and cropening 40 give 60.
            If yearfrom > cdtt2 Then

                roundoff = totbal2
                ' State 1 is adStateOpen; the connection is released before this early return.
                If obcon.State = 1 Then
                    obcon.Close()
                    obcon = Nothing
                End If
                ReturnRoundBalance = roundoff
                Exit Function
            Else

                dt1 = cdtt
                ' The invoice, transfer, credit and debit sums read the column named by tname,
                ' which is set to roundedoff here when acc is 8.
                If acc = 8 Then
                    tname = "roundedoff"
                End If
                ' Each date is written as a #mm-dd-yyyy# literal for the query, whatever the
                ' culture.
                SqlStr = "select sum(sale." + tname + ") as billtot from  sale where invdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "# "
                ' Each recordset is closed if open and replaced by a new one before opening; every
                ' query below follows the same pattern. Between includes both ends, so rows dated
                ' cdtt and cdtt2 both count.
                If rd.State = 1 Then rd.Close()
                rd = Nothing
                rd = New ADODB.Recordset
                rd.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                SqlStr = "select sum(purchase." + tname + ") as billtot from  purchase where sdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "# "
                If rd3.State = 1 Then rd3.Close()
                rd3 = Nothing
                rd3 = New ADODB.Recordset
                rd3.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                ' The sale, purchase and wholesale sums cover every row in the range, not only
                ' this account, and they have no posting flag. Transfers, and the credit and debit
                ' notes below, count only rows with postinginaccount true.
                SqlStr = "select sum(transferout." + tname + ") as billtot from  transferout where invdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "# and postinginaccount = true"
                If rd2.State = 1 Then rd2.Close()
                rd2 = Nothing
                rd2 = New ADODB.Recordset
                rd2.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                SqlStr = "select sum(transferin." + tname + ") as billtot from  transferin where sdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "# and postinginaccount = true"
                If rd11.State = 1 Then rd11.Close()
                rd11 = Nothing
                rd11 = New ADODB.Recordset
                rd11.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                SqlStr = "select sum(wholesale." + tname + ") as billtot from  wholesale where invdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#"
                If rs.State = 1 Then rs.Close()
                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                'Invoice Total End


                If acc = 8 Then
                    tname = "roundedoff"
                End If
                ' The credit table total becomes purchaseretn, which is added on the debit side.
                SqlStr = "select sum(credit." + tname + ") as purtot from credit where creditdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "# and postinginaccount = true"
                If rd7.State = 1 Then rd7.Close()
                rd7 = Nothing
                rd7 = New ADODB.Recordset
                rd7.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                ' The debit table also filters on a column named creditdate, and its total becomes
                ' purretadj1, which is subtracted on the credit side.
                SqlStr = "select sum(debit." + tname + ") as purtot from  debit where creditdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "# and postinginaccount = true"
                If rd10.State = 1 Then rd10.Close()
                rd10 = Nothing
                rd10 = New ADODB.Recordset
                rd10.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                ' An empty range makes SUM return NULL, which counts as 0 here and for every total
                ' below. Formatting to two decimals and converting back to Double rounds each
                ' total: 7.126 becomes "7.13", then 7.13.
                If IsDBNull(rd.Fields("billtot").Value) = True Then
                    Sale = 0
                Else
                    Sale = Format(rd.Fields("billtot").Value, "#########0.00")
                End If

                If IsDBNull(rd3.Fields("billtot").Value) = True Then
                    Purchase = 0
                Else
                    Purchase = Format(rd3.Fields("billtot").Value, "##########0.00")
                End If


                ' Each total is reset to 0 before its NULL check, so a value left from before
                ' cannot carry over.
                WholeSale = 0
                If IsDBNull(rs.Fields("billtot").Value) = True Then
                    WholeSale = 0
                Else
                    WholeSale = Format(rs.Fields("billtot").Value, "#########0.00")
                End If


                purchaseretn = 0
                If IsDBNull(rd7.Fields("purtot").Value) = True Then
                    purchaseretn = 0
                Else
                    purchaseretn = Format(rd7.Fields("purtot").Value, "##########0.00")
                End If


                Dim purretadj1 As Double
                purretadj1 = 0
                If IsDBNull(rd10.Fields("purtot").Value) = True Then
                    purretadj1 = 0
                Else
                    purretadj1 = Format(rd10.Fields("purtot").Value, "##########0.00")
                End If

                ' PROBA stays 0, so it adds nothing to the credit side of the final sum.
                PROBA = 0
                If IsDBNull(rd2.Fields("billtot").Value) = True Then
                    TransOut = 0
                Else
                    TransOut = Format(rd2.Fields("billtot").Value, "##########0.00")
                End If

                If IsDBNull(rd11.Fields("billtot").Value) = True Then
                    TransIN = 0
                Else
                    TransIN = Format(rd11.Fields("billtot").Value, "#########0.00")
                End If
                ' Receipt1 and Payment1 also stay 0; they appear in the final sum but contribute
                ' nothing.
                Receipt1 = 0
                Payment1 = 0

                'Money Receipt Start
                SqlStr = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                ' Detail rows count only when they carry this party's pcode and their header's
                ' mdate falls in the range. Str puts a leading space before a positive number,
                ' which LTrim removes. The money, voucher, journal and mjournal queries all take
                ' cramount for the credit side and dramount for the debit side.
                If rd5.State = 1 Then rd5.Close()
                rd5 = Nothing
                rd5 = New ADODB.Recordset
                rd5.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                'Money Payment Start
                SqlStr = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd6.State = 1 Then rd6.Close()
                rd6 = Nothing
                rd6 = New ADODB.Recordset
                rd6.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                'Money Payment End

                'Voucher Receipt Start
                SqlStr = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd333.State = 1 Then rd333.Close()
                rd333 = Nothing
                rd333 = New ADODB.Recordset
                rd333.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                'Voucher Payment Start
                SqlStr = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd33.State = 1 Then rd33.Close()
                rd33 = Nothing
                rd33 = New ADODB.Recordset
                rd33.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                'Voucher Payment End
                'Journal Voucher Receipt Start
                SqlStr = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd9.State = 1 Then rd9.Close()
                rd9 = Nothing
                rd9 = New ADODB.Recordset
                rd9.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                'Journal Voucher Payment Start
                SqlStr = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd4.State = 1 Then rd4.Close()
                rd4 = Nothing
                rd4 = New ADODB.Recordset
                rd4.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                'MJournal Voucher Receipt Start
                SqlStr = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd44.State = 1 Then rd44.Close()
                rd44 = Nothing
                rd44 = New ADODB.Recordset
                rd44.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)
                'MJournal Voucher Payment Start
                SqlStr = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd77.State = 1 Then rd77.Close()
                rd77 = Nothing
                rd77 = New ADODB.Recordset
                rd77.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                'Footer Voucher Receipt Start
                SqlStr = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                ' Footer queries take mdate from footerdetail itself, so the subquery reads the
                ' same table as the outer sum.
                If rd55.State = 1 Then rd55.Close()
                rd55 = Nothing
                rd55 = New ADODB.Recordset
                rd55.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                'Footer Voucher Payment Start
                SqlStr = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt1Round, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                If rd88.State = 1 Then rd88.Close()
                rd88 = Nothing
                rd88 = New ADODB.Recordset
                rd88.Open(SqlStr, obcon, adOpenStatic, adLockUnspecified)

                ' The ten detail totals are read back the same way as the invoice totals: NULL
                ' becomes 0, and anything else is rounded to two decimals.
                If IsDBNull(rd5.Fields("mfromtot").Value) = True Then
                    MoneyCR = 0
                Else
                    MoneyCR = Format(rd5.Fields("mfromtot").Value, "##########0.00")
                End If

                If IsDBNull(rd333.Fields("vfromtot").Value) = True Then
                    VoucherCR = 0
                Else
                    VoucherCR = Format(rd333.Fields("vfromtot").Value, "#########0.00")
                End If


                If IsDBNull(rd6.Fields("mtotot").Value) = True Then
                    MoneyDR = 0
                Else
                    MoneyDR = Format(rd6.Fields("mtotot").Value, "##########0.00")
                End If


                If IsDBNull(rd33.Fields("vtotot").Value) = True Then
                    VoucherDR = 0
                Else
                    VoucherDR = Format(rd33.Fields("vtotot").Value, "#########0.00")
                End If


                If IsDBNull(rd9.Fields("vfromtot").Value) = True Then
                    JournalCR = 0
                Else
                    JournalCR = Format(rd9.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(rd44.Fields("vfromtot").Value) = True Then
                    MJournalCR = 0
                Else
                    MJournalCR = Format(rd44.Fields("vfromtot").Value, "#########0.00")
                End If


                ' FooterCR and FooterDR fall to 0 when no footerdetail row matches both the range
                ' and the party.
                If IsDBNull(rd55.Fields("vfromtot").Value) = True Then
                    FooterCR = 0
                Else
                    FooterCR = Format(rd55.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(rd4.Fields("vtotot").Value) = True Then
                    JournalDR = 0
                Else
                    JournalDR = Format(rd4.Fields("vtotot").Value, "##########0.00")
                End If

                If IsDBNull(rd77.Fields("vtotot").Value) = True Then
                    MJournalDR = 0
                Else
                    MJournalDR = Format(rd77.Fields("vtotot").Value, "#########0.00")
                End If

                If IsDBNull(rd88.Fields("vtotot").Value) = True Then
                    FooterDR = 0
                Else
                    FooterDR = Format(rd88.Fields("vtotot").Value, "#########0.00")
                End If

                ' The debit side is the five dramount totals plus the opening, purchase,
                ' transfer-in and credit-note totals. The credit side is the five cramount totals
                ' plus sale, wholesale, transfer-out and debit-note totals. For example, opening
                ' 60, Purchase 25.50, Sale 10.25 and MoneyCR 5 give 60 + 25.50 - 10.25 - 5 =
                ' 70.25.
                roundoff = Val(MoneyDR) + Val(VoucherDR) + Val(JournalDR) + Val(MJournalDR) + Val(FooterDR) + Val(Receipt1) + Val(Payment1) + Val(totbal2) + Val(purchaseretn) + Val(Purchase) + Val(TransIN) - (Val(MoneyCR) + Val(VoucherCR) + Val(JournalCR) + Val(MJournalCR) + Val(FooterCR) + Val(Sale) + Val(WholeSale) + Val(TransOut) + Val(PROBA) + Val(purretadj1))
                ' The connection is closed before returning, as on the early path.
                If obcon.State = 1 Then
                    obcon.Close()
                    obcon = Nothing
                End If
                ' The pattern has no grouping separator, so a roundoff of 1234.5 is returned as
                ' "1234.50".
                ReturnRoundBalance = Format(roundoff, "#########0.00")
            End If
        End If
    End Function

End Class
