' Computes one account's balance over a date range by summing amounts in an ADODB database, and
' returns it as text with two decimals. The function opens a connection or borrows one, then reads
' the company's year start. It then runs one aggregate query per table: a chosen column from the
' sale, purchase, transfer and wholesale tables, fixed columns from credit and debit, and the
' credit and debit amounts posted to the account in the money, voucher, journal, footer and
' mjournal detail tables. Each sum is checked for NULL, rounded to two places, and placed in one
' of two groups, and the second group is subtracted from the first. The connection is closed
' before the result is returned.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Returns an untyped value that holds the formatted balance string, such as "350.00". Either
    ''' constring or Con must supply the connection. The dates cdtt and cdtt2 bound the range, and
    ''' BETWEEN includes both ends.
    ''' </summary>
    Public Function ReturnFreightBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "")
        ' A failed open or query, or no connection at all, raises its error to the caller, so no
        ' balance built from zero sums is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        Dim consql As clsPmsErrorLog
        consql = New clsPmsErrorLog
        Dim fildate, pdate As Date
        Dim m_cn1 As New ADODB.Connection
        ' A non-empty constring wins and opens a new connection; otherwise Con is used as it is.
        ' In both cases m_cn1 is closed at the end, so a connection passed in through Con is also
        ' closed for the caller.
        If constring <> "" Then
            m_cn1.Open(constring, "", "", -1)
        Else
            m_cn1 = Con
        End If
        ' Each Double here receives one query's sum, and the reads after the queries set which sum
        ' goes where. For example, returnm holds the moneydetail credit total. oldm is never
        ' assigned, so it adds 0 to the final sum.
        Dim voucherm, billm, oldmoneydet, oldm, chkm, returnm, purchasem, omoneydet, nmoneydet, wholesaleb, transferoutb, transferoutm, transferinm As Double
        Dim prevcnt2, prevcnt As String
        Dim transferinb, oldfreightamt, creditb, balb, saleb, purchaseb, debitb, footeramt As Double
        Dim rs1, rs2, rs3, rs4, rs5, rs6, rs7, rs8, rs9 As New Recordset
        Dim rs10, rs11, rs12, rs13, rs14, rs15, rs16, rs17, rs18 As New Recordset
        Dim m_rs As New ADODB.Recordset
        prevcnt = ""
        Dim oldfreight As Double = 0
        Dim oldcharges As Double = 0
        Dim oldexp As Double = 0
        Dim oldroff As Double = 0
        Dim oldredeemed As Double = 0
        saleb = 0 : footeramt = 0
        rs14.Index = "party1"
        rs18 = Nothing
        rs18 = New Recordset
        ' Only the current row of company is read, for yearfrom.
        rs18.Open("Select * from company", m_cn1, 3, -1)
        pdate = (cdtt2)
        On Error Resume Next
        ' If company has no rows or no yearfrom, the read fails silently and fildate keeps the
        ' default Date value. That value is never later than cdtt2, so the full calculation still
        ' runs from cdtt.
        fildate = rs18.Fields("yearfrom").Value
        On Error GoTo 0
        ' A range that ends before the year start returns at once. For example, a yearfrom one day
        ' after cdtt2 gives fildate > cdtt2 and takes this branch.
        If fildate > cdtt2 Then
            If m_cn1.State = 1 Then
                m_cn1.Close()
                m_cn1 = Nothing
            End If
            ' footeramt is still 0 here, so the early result is always "0.00".
            oldredeemed = footeramt
            ReturnFreightBalance_p = Format(oldredeemed, "#########0.00")
            Exit Function
        Else
            ' From here on, fildate is the range start and holds cdtt, not yearfrom.
            fildate = (cdtt)
        End If
        ' The column summed by the next five queries comes from prevcnt, which is set only when
        ' acc is 10.
        If acc = 10 Then
            prevcnt = "frieght"
        End If
        ' The dates are written in month-day order for the # literal. For example, day 05 and
        ' month 03 become 03-05.
        Dim fromdate As String = Format(fildate, "MM-dd-yyyy")
        Dim todate As String = Format(pdate, "MM-dd-yyyy")
        ' Each aggregate query returns a single row. Its billtot is NULL when no rows match, and
        ' the reads below rely on that single row.
        prevcnt2 = "Select sum(sale." & prevcnt & ") As billtot from sale where invdate between #" & fromdate & "# And #" & todate & "# "
        rs9 = Nothing
        rs9 = New Recordset
        rs9.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(purchase." & prevcnt & ") As billtot from purchase where sdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# "
        rs10 = Nothing
        rs10 = New Recordset
        rs10.Open(prevcnt2, m_cn1, 3, -1)
        ' The transferout, transferin, credit and debit queries count only rows with
        ' postinginaccount set. The sale, purchase and wholesale queries count every row in the
        ' range.
        prevcnt2 = "Select sum(transferout." & prevcnt & ") As billtot from transferout where invdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And postinginaccount = True"
        rs11 = Nothing
        rs11 = New Recordset
        rs11.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(transferin." & prevcnt & ") As billtot from transferin where sdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And postinginaccount = True"
        rs12 = Nothing
        rs12 = New Recordset
        rs12.Open(prevcnt2, m_cn1, 3, -1)

        prevcnt2 = "Select sum(wholesale." & prevcnt & ") As billtot from wholesale where invdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "#"
        rs13 = Nothing
        rs13 = New Recordset
        rs13.Open(prevcnt2, m_cn1, 3, -1)

        ' The credit and debit queries sum fixed columns, freight and otheradj, whatever acc is.
        prevcnt2 = "Select sum(credit.freight) As billtot from credit where creditdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And postinginaccount = True"
        rs15 = Nothing
        rs15 = New Recordset
        rs15.Open(prevcnt2, m_cn1, 3, -1)

        prevcnt2 = "Select sum(debit.otheradj) As billtot from debit where creditdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And postinginaccount = True"
        rs17 = Nothing
        rs17 = New Recordset
        rs17.Open(prevcnt2, m_cn1, 3, -1)


        If IsDBNull(rs9) Then
            saleb = 0
        Else
            If Not IsDBNull(rs9.Fields("billtot").Value) Then
                ' Format rounds to two decimals and yields text, which turns back into a Double on
                ' assignment. For example, 12.347 becomes "12.35" and then 12.35. The extra #
                ' signs never cut off integer digits.
                saleb = Format(rs9.Fields("billtot").Value, "#########0.00")
            End If
        End If
        ' NULL means no row matched, so that total counts as 0.
        If IsDBNull(rs10.Fields("billtot").Value) Then
            purchaseb = 0
        Else
            purchaseb = Format(rs10.Fields("billtot").Value, "########0.00")
        End If
        If IsDBNull(rs12.Fields("billtot").Value) Then
            transferinb = 0
        Else
            transferinb = Format(rs12.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(rs15.Fields("billtot").Value) Then
            oldfreightamt = 0
        Else
            oldfreightamt = Format(rs15.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(rs17.Fields("billtot").Value) Then
            debitb = 0
        Else
            debitb = Format(rs17.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(rs13.Fields("billtot").Value) Then
            wholesaleb = 0
        Else
            wholesaleb = Format(rs13.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(rs11.Fields("billtot").Value) Then
            transferoutb = 0
        Else
            transferoutb = Format(rs11.Fields("billtot").Value, "#########0.00")
        End If
        balb = 0
        creditb = 0
        ' The money, voucher, journal and mjournal queries join detail lines to their headers on
        ' mno and filter by the header's mdate. footerdetail uses its own mdate. The In list holds
        ' only acc, so it matches the same rows as the = tests below.
        prevcnt2 = "Select sum(moneydetail.cramount) As mfromtot from (moneydetail left join [money] On money.mno=moneydetail.mno) where money.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And moneydetail.pcode In( " & LTrim(Str(acc)) & ")"
        rs8 = Nothing
        rs8 = New Recordset
        rs8.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(moneydetail.dramount) As mtotot from (moneydetail left join [money] On money.mno=moneydetail.mno) where money.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And moneydetail.pcode = " & LTrim(Str(acc)) & ""
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(voucherdetail.cramount) As vfromtot from " & _
        "voucherdetail left join voucher On voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And voucherdetail.pcode =" & LTrim(Str(acc)) & ""
        rs2 = Nothing
        rs2 = New Recordset
        rs2.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(voucherdetail.dramount) As vtotot from voucherdetail left join " & _
        "voucher On voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And voucherdetail.pcode =" & LTrim(Str(acc)) & ""
        rs3 = Nothing
        rs3 = New Recordset
        rs3.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(journaldetail.cramount) As vfromtot from  journaldetail left join journal On journal.mno=journaldetail.mno where journal.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And journaldetail.pcode =" & LTrim(Str(acc)) & ""
        rs4 = Nothing
        rs4 = New Recordset
        rs4.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(journaldetail.dramount) As vtotot from journaldetail left join journal On journal.mno=journaldetail.mno where journal.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And journaldetail.pcode =" & LTrim(Str(acc)) & ""
        rs5 = Nothing
        rs5 = New Recordset
        rs5.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(footerdetail.cramount) As vfromtot from footerdetail where mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And pcode =" & LTrim(Str(acc)) & ""
        rs7 = Nothing
        rs7 = New Recordset
        rs7.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(footerdetail.dramount) As vtotot from footerdetail where mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And pcode =" & LTrim(Str(acc)) & ""
        rs6 = Nothing
        rs6 = New Recordset
        rs6.Open(prevcnt2, m_cn1, 3, -1)
        prevcnt2 = "Select sum(mjournaldetail.cramount) As vfromtot from (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno) where mjournal.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "# And mjournaldetail.pcode = " & LTrim(Str(acc)) & ""
        rs16 = Nothing
        rs16 = New Recordset
        rs16.Open(prevcnt2, m_cn1, 3, -1)
        ' The mjournal debit query first picks the header numbers in range through a subquery,
        ' then filters their detail lines by acc. The credit side uses a direct join instead.
        prevcnt2 = "Select sum(mjournaldetail.dramount) As vtotot from mjournaldetail where mno In " & _
                    "(Select mjournal.mno from (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno) where mjournal.mdate between #" & Format(fildate, "MM-dd-yyyy") & "# And #" & Format(pdate, "MM-dd-yyyy") & "#) And mjournaldetail.pcode = " & LTrim(Str(acc)) & ""
        m_rs = Nothing
        m_rs = New Recordset
        m_rs.Open(prevcnt2, m_cn1, 3, -1)
        ' Each recordset feeds one variable. rs8 and rs1 hold the moneydetail credit and debit
        ' sums, rs2 and rs3 the voucherdetail sums, rs4 and rs5 the journaldetail sums, rs7 and
        ' rs6 the footerdetail sums, and rs16 and m_rs the mjournaldetail sums.
        If IsDBNull(rs8.Fields("mfromtot").Value) Then
            returnm = 0
        Else
            returnm = Format(rs8.Fields("mfromtot").Value, "##########0.00")
        End If
        If IsDBNull(rs2.Fields("vfromtot").Value) Then
            purchasem = 0
        Else
            purchasem = Format(rs2.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rs1.Fields("mtotot").Value) Then
            transferoutm = 0
        Else
            transferoutm = Format(rs1.Fields("mtotot").Value, "#########0.00")
        End If
        If IsDBNull(rs3.Fields("vtotot").Value) Then
            transferinm = 0
        Else
            transferinm = Format(rs3.Fields("vtotot").Value, "##########0.00")
        End If
        If IsDBNull(rs4.Fields("vfromtot").Value) Then
            omoneydet = 0
        Else
            omoneydet = Format(rs4.Fields("vfromtot").Value, "##########0.00")
        End If
        If IsDBNull(rs5.Fields("vtotot").Value) Then
            nmoneydet = 0
        Else
            nmoneydet = Format(rs5.Fields("vtotot").Value, "##########0.00")
        End If
        If IsDBNull(rs7.Fields("vfromtot").Value) Then
            chkm = 0
        Else
            chkm = Format(rs7.Fields("vfromtot").Value, "##########0.00")
        End If
        If IsDBNull(rs6.Fields("vtotot").Value) Then
            oldmoneydet = 0
        Else
            oldmoneydet = Format(rs6.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(rs16.Fields("vfromtot").Value) Then
            billm = 0
        Else
            billm = Format(rs16.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(m_rs.Fields("vtotot").Value) Then
            voucherm = 0
        Else
            voucherm = Format(m_rs.Fields("vtotot").Value, "#########0.00")
        End If
        ' Every field is read into a local before this close, and nothing reads the recordsets
        ' after it.
        If m_cn1.State = 1 Then
            m_cn1.Close()
            m_cn1 = Nothing
        End If
        ' Adds every detail debit sum plus the purchase, transferin and credit.freight totals. It
        ' then subtracts every detail credit sum plus the sale, wholesale, transferout and
        ' debit.otheradj totals. For example, moneydetail debits of 500, voucher debits of 200 and
        ' a purchase total of 50, against a sale total of 300 and journal credits of 100, give 750
        ' - 400 = 350. footeramt and oldm add 0.
        oldredeemed = Val(transferoutm) + Val(transferinm) + Val(nmoneydet) + Val(oldmoneydet) + Val(voucherm) + Val(footeramt) + Val(oldm) + Val(purchaseb) + Val(transferinb) + Val(oldfreightamt) - _
                      (Val(returnm) + Val(purchasem) + Val(omoneydet) + Val(chkm) + Val(billm) + Val(saleb) + Val(wholesaleb) + Val(transferoutb) + Val(debitb))
        ' The balance is returned as text, and a negative value keeps its sign. For example, -120
        ' becomes "-120.00".
        ReturnFreightBalance_p = Format(oldredeemed, "########0.00")
    End Function
End Class
