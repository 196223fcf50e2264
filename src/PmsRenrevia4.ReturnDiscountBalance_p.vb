' Works out one party's balance over a date range: the party's net opening figure, plus its own
' debit and credit postings from five ledgers, adjusted by cash-discount totals from sales-type
' and purchase-type tables. It first reads the party row and the company row. If the financial
' year begins after the range ends, it returns only the net opening figure. Otherwise it runs four
' UNION ALL aggregate queries in a fixed order, adding each query's rows into its own running
' total and skipping null sums. All queries share one connection, which is closed before the
' result is returned as a two-decimal string.
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports PmsRenreviaNet.PmsRenrevia4
Imports ADODB.DataTypeEnum
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' acc is matched against party.pcode, and cdtt and cdtt2 bound the period. Because there is no
    ''' As clause, the return type is Object: Nothing, a Double or a String, depending on the path
    ''' taken. The connection comes either from constring or from Con.
    ''' </summary>
    Public Function ReturnDiscountBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "")
        ' Any runtime error is swallowed and execution continues with the next statement, so
        ' failures never reach the caller as exceptions.
        On Error Resume Next
        Dim xerr As New clsPmsErrorLog
        Dim openbal, dramount, cramount, tdramount, tcramount, balance, billamount, receiveamount As Double
        Dim cdate1, fromdate, todate, strsdate, cdate2 As Date
        Dim strcrampm As String
        Dim salestr, transfertr, pdramountstr, crramountstr As String
        Dim tmpMoneystr, mvouchercontrstr, tmpcashbook2str As String
        Dim tempstr, CostCenterstr As String
        Dim pstr, tmpDracstr, tmpcrackstr, cashreceiptstr As String
        Dim tempdramount, tempcramount As Double
        Dim dc As New ADODB.Connection
        ' A non-empty constring opens a fresh connection; otherwise the caller's Con is used, so
        ' one of the two has to be supplied.
        If constring <> "" Then
            dc.Open(constring, "", "", -1)
        Else
            dc = Con
        End If


        Dim ctr As Integer
        Dim xtmonth As String

        Dim pdramount As Double
        Dim cdramount As Double
        Dim dr As Double
        Dim cr As Double
        Dim tmpbal As Double
        Dim purchasedis, salesdis, stnew As String
        Dim rscompany As New ADODB.Recordset

        Dim salediscount As Double = 0
        Dim purchasediscount As Double = 0
        Dim tpurchasediscount As Double = 0
        Dim tsalediscount As Double = 0
        Dim dropening As Double = 0
        Dim cropening As Double = 0
        Dim openingbalance As Double = 0
        Dim billdis As String

        Dim rsparty As New ADODB.Recordset
        Dim rs As New ADODB.Recordset


        ' The party code is concatenated as a bare number, so pcode is compared numerically.
        stnew = "select * from party where pcode =" & acc & ""
        rsparty = Nothing
        rsparty = New ADODB.Recordset
        rsparty.Open(stnew, dc, adOpenStatic)

        ' With no matching party, the function leaves without assigning a result, so the caller
        ' receives Nothing.
        If rsparty.RecordCount = 0 Then
            Exit Function
        End If
        rscompany.Open("select * from company", dc, adOpenStatic)

        todate = cdtt2
        ' The financial year start is taken from the first row of the company table.
        fromdate = rscompany.Fields("yearfrom").Value
        ' Debit opening minus credit opening gives the net opening, positive when the party is net
        ' debit. From here on, cropening holds this net figure rather than the credit column.
        cropening = rsparty.Fields("dropening").Value - rsparty.Fields("cropening").Value
        rsparty.Close()

        ' When the year starts after the range end, no movements are summed at all. The connection
        ' is closed and the net opening is returned as an unformatted Double.
        If fromdate > cdtt2 Then
            If dc.State = 1 Then
                dc.Close()
                dc = Nothing
            End If
            openingbalance = cropening
            Return openingbalance
            Exit Function
        End If

        ' The summing window now starts at cdtt, so only movements dated from cdtt to cdtt2 are
        ' layered on top of the opening figure.
        fromdate = cdtt

        ' This names the discount column summed in the three sale-side queries; it is assigned
        ' only for account 9.
        If acc = 9 Then
            billdis = "cashdiscount"
        End If

        ' Mid on a Date works on its string form: characters 4-5, 1-2 and 7-10 are rearranged as
        ' month-day-year inside # delimiters, forming a Jet-style date literal. This only comes
        ' out right when that string is day/month/year with two-digit day and month. BETWEEN
        ' includes both end dates.
        salestr = "select sum(sale." & billdis & ") as billtot from  sale " & _
                   "where invdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) & "# "

        ' Outgoing transfers count only when postinginaccount is true.
        transfertr = "select sum(transferout." & billdis & ") as billtot from  transferout " & _
                   "where invdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) & "# and postinginaccount = true"

        cashreceiptstr = "select sum(wholesale." & billdis & ") as billtot from  wholesale " & _
                   "where invdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) & "#"


        ' Each SELECT is an aggregate without GROUP BY, so each yields exactly one row. UNION ALL
        ' keeps all three rows even when two totals are equal, where plain UNION would merge them.
        stnew = salestr & " UNION ALL " & transfertr & " UNION ALL " & cashreceiptstr
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(stnew, dc, adOpenStatic)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            While Not rs.EOF
                ' SUM over no matching rows comes back as Null, so such a row adds nothing instead
                ' of breaking the addition.
                If Not IsDBNull(rs.Fields("billtot").Value) Then
                    tsalediscount = tsalediscount + rs.Fields("billtot").Value
                Else
                    tsalediscount = tsalediscount + 0
                End If

                rs.MoveNext()
            End While
        End If
        rs.Close()

        ' The purchase-side discount combines purchase, posted transferin and posted credit rows;
        ' the credit table's column is cashdiscountamt, not cashdiscountamount. None of these
        ' three queries filters by party.
        pdramountstr = "select sum(purchase.cashdiscountamount) as billtot from  purchase " & _
                   "where sdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) & "# "

        transfertr = "select sum(transferin.cashdiscountamount) as billtot from  transferin " & _
                "where sdate between #" & Mid(fromdate, 4, 2) _
                   & "-" & Mid(fromdate, 1, 2) _
                   & "-" & Mid(fromdate, 7, 4) _
                   & "# and #" & Mid(todate, 4, 2) _
                   & "-" & Mid(todate, 1, 2) _
                   & "-" & Mid(todate, 7, 4) & "# and postinginaccount = true"

        crramountstr = "select sum(credit.cashdiscountamt) as billtot from  credit " & _
                   "where creditdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) & "# and postinginaccount = true"

        stnew = pdramountstr & " UNION ALL " & transfertr & " UNION ALL " & crramountstr
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(stnew, dc, adOpenStatic)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            While Not rs.EOF
                If Not IsDBNull(rs.Fields("billtot").Value) Then
                    ' All three purchase-side rows accumulate into tpurchasediscount, which is
                    ' later subtracted.
                    tpurchasediscount = tpurchasediscount + rs.Fields("billtot").Value
                Else
                    tpurchasediscount = tpurchasediscount + 0
                End If
                rs.MoveNext()
            End While
        End If
        rs.Close()

        dramount = 0
        pdramount = 0
        dr = 0
        cramount = 0
        cdramount = 0

        ' Debit side, filtered by party. Str puts a leading space before a non-negative number and
        ' LTrim removes it. Because the WHERE tests the header's mdate, detail rows without a
        ' matching header are dropped, so each left join behaves like an inner join.
        pdramountstr = "select sum(moneydetail.dramount) as mt1 from  (moneydetail left join [money] on moneydetail.mno=money.mno) " & _
                   "where money.mdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) _
                      & "# and moneydetail.pcode = " & LTrim(Str(acc))


        transfertr = "select sum(voucherdetail.dramount) as mt1 from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno) " & _
                "where voucher.mdate between #" & Mid(fromdate, 4, 2) _
                  & "-" & Mid(fromdate, 1, 2) _
                  & "-" & Mid(fromdate, 7, 4) _
                  & "# and #" & Mid(todate, 4, 2) _
                  & "-" & Mid(todate, 1, 2) _
                  & "-" & Mid(todate, 7, 4) _
                  & "# and voucherdetail.pcode = " & LTrim(Str(acc))

        crramountstr = "select sum(journaldetail.dramount) as mt1 from  (journaldetail left join journal on journal.mno=journaldetail.mno)" & _
                   "where journal.mdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) _
                      & "# and journaldetail.pcode = " & LTrim(Str(acc))

        ' footerdetail carries its own mdate and pcode, so it needs no header join.
        tmpcashbook2str = "select sum(footerdetail.dramount) as mt1 from  footerdetail  where mdate between #" & Mid(fromdate, 4, 2) _
                        & "-" & Mid(fromdate, 1, 2) _
                        & "-" & Mid(fromdate, 7, 4) _
                        & "# and #" & Mid(todate, 4, 2) _
                        & "-" & Mid(todate, 1, 2) _
                        & "-" & Mid(todate, 7, 4) _
                        & "# and pcode = " & LTrim(Str(acc))

        mvouchercontrstr = "select sum(mjournaldetail.dramount) as mt1 from  (mjournaldetail left join mjournal on mjournaldetail.mno=mjournal.mno)" & _
                   "where mjournal.mdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) _
                      & "# and mjournaldetail.pcode = " & LTrim(Str(acc))

        ' The five one-row debit totals are combined and then summed into tdramount.
        stnew = pdramountstr & " UNION ALL " & transfertr & " UNION ALL " & crramountstr & " UNION ALL " & tmpcashbook2str & " UNION ALL " & mvouchercontrstr

        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(stnew, dc, adOpenStatic)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            While Not rs.EOF
                If Not IsDBNull(rs.Fields("mt1").Value) Then
                    tdramount = tdramount + rs.Fields("mt1").Value
                Else
                    tdramount = tdramount + 0
                End If
                rs.MoveNext()
            End While
        End If
        rs.Close()

        ' The credit side mirrors the debit queries, using cramount and the alias mf1, which the
        ' loop below reads.
        pdramountstr = "select sum(moneydetail.cramount) as mf1 from  (moneydetail left join [money] on moneydetail.mno=money.mno) " & _
                   "where money.mdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) _
                      & "# and moneydetail.pcode = " & LTrim(Str(acc))


        transfertr = "select sum(voucherdetail.cramount) as mf1 from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno) " & _
                "where voucher.mdate between #" & Mid(fromdate, 4, 2) _
                  & "-" & Mid(fromdate, 1, 2) _
                  & "-" & Mid(fromdate, 7, 4) _
                  & "# and #" & Mid(todate, 4, 2) _
                  & "-" & Mid(todate, 1, 2) _
                  & "-" & Mid(todate, 7, 4) _
                  & "# and voucherdetail.pcode = " & LTrim(Str(acc))

        crramountstr = "select sum(journaldetail.cramount) as mf1 from  (journaldetail left join journal on journal.mno=journaldetail.mno)" & _
                   "where journal.mdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) _
                      & "# and journaldetail.pcode = " & LTrim(Str(acc))

        tmpcashbook2str = "select sum(footerdetail.cramount) as mf1 from  footerdetail where mdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) _
                      & "# and pcode = " & LTrim(Str(acc))

        mvouchercontrstr = "select sum(mjournaldetail.cramount) as mf1 from  (mjournaldetail left join mjournal on mjournaldetail.mno=mjournal.mno)" & _
                   "where mjournal.mdate between #" & Mid(fromdate, 4, 2) _
                      & "-" & Mid(fromdate, 1, 2) _
                      & "-" & Mid(fromdate, 7, 4) _
                      & "# and #" & Mid(todate, 4, 2) _
                      & "-" & Mid(todate, 1, 2) _
                      & "-" & Mid(todate, 7, 4) _
                      & "# and mjournaldetail.pcode = " & LTrim(Str(acc))

        ' The five credit totals feed tcramount.
        stnew = pdramountstr & " UNION ALL " & transfertr & " UNION ALL " & crramountstr & " UNION ALL " & tmpcashbook2str & " UNION ALL " & mvouchercontrstr

        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(stnew, dc, adOpenStatic)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            While Not rs.EOF
                If Not IsDBNull(rs.Fields("mf1").Value) Then
                    tcramount = tcramount + rs.Fields("mf1").Value
                Else
                    tcramount = tcramount + 0
                End If
                rs.MoveNext()
            End While
        End If
        rs.Close()


        ' State 1 means open. A connection passed in through Con is closed here too, so the caller
        ' gets it back closed.
        If dc.State = 1 Then
            dc.Close()
            dc = Nothing
        End If
        ' Debits and sale discounts raise the balance, while credits and purchase discounts lower
        ' it. For example, tdramount 500, net opening 200, sale discount 30, tcramount 150 and
        ' purchase discount 20 give 500+200+30-(150+20) = 560.
        openingbalance = Val(tdramount) + Val(cropening) + Val(tsalediscount) - (Val(tcramount) + Val(tpurchasediscount))
        ' The pattern forces two decimals with no thousands separators, so 560 becomes "560.00",
        ' and a negative balance keeps its minus sign.
        Return Format(openingbalance, "#########0.00")

    End Function

End Class
