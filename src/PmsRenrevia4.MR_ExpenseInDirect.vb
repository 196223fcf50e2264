' Computes a signed period total for one account group. It adds discounts on sale, transferout and
' wholesale bills, discounts on purchase, transferin and credit rows, and either the debit or the
' credit amounts posted to the group's parties in five ledger tables. The caller picks the side
' with DC, passes the account type and a from/to date pair, and may hand in preloaded party and
' company recordsets to be cloned instead of queried. Each group of tables is added up in one
' UNION ALL query whose outer SUM becomes a formatted text subtotal, and the subtotals are
' combined into one figure. The connection opened at the start is closed on every path that
' returns normally.
Option Strict Off
Option Explicit On

Imports ADODB


Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' acc is matched against party.accounttype and groupaccount.groupaccno, and cdtt and cdtt2
    ''' bound an inclusive date range. DC 1 gathers the debit side and DC 2 the credit side; any
    ''' other value leaves all four subtotals unset, so the result is "0.00". The main path returns
    ''' text such as "730.00", the early year-start exit returns the number 0, and an account type
    ''' with no parties returns Nothing.
    ''' </summary>
    Function MR_ExpenseInDirect(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As DateTime, ByVal cdtt2 As DateTime, ByVal DC As Object, Optional ByVal xMytablep333 As Recordset = Nothing, Optional ByVal xMytablec11000 As Recordset = Nothing) As Object
        ' A failing statement raises its error to the caller, so no total built from partial sums
        ' is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        ' The subtotals are Objects so they can hold either Nothing or the text returned by
        ' Format. A subtotal that is never filled stays Nothing, which CDbl later reads as 0.
        Dim xsaledisc, xtran, s, xcdisp, xxa, xxb, xxc, xxd, xxe, xxf, xpurdisc, xdramt, xcramt, xtot1, xtot2, xtot3, xtot4, xtot5, xtot6 As Object
        Dim pt As New clsPmsErrorLog
        Dim cn9 As New ADODB.Connection
        ' One connection serves every query below. It is opened before the optional recordsets are
        ' checked, so it is opened even when both are supplied.
        cn9.Open(constring)
        Dim xdate, xtdate As Object
        Dim xtotp1 As Double = 0
        Dim xtott1 As Double = 0
        Dim xtotd As Double = 0
        Dim xtotc As Double = 0
        Dim xampt As Double = 0
        xsaledisc = 0
        xtran = 0
        Dim rsta1 As New ADODB.Recordset
        Dim rstb1 As New ADODB.Recordset
        Dim rsa11 As New ADODB.Recordset
        Dim rsb11 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rsc7 As New ADODB.Recordset
        Dim rsd7 As New ADODB.Recordset
        Dim rs1c As New ADODB.Recordset
        Dim rs1d As New ADODB.Recordset
        Dim rs12a As New ADODB.Recordset
        Dim rs12b As New ADODB.Recordset
        Dim rs12c As New ADODB.Recordset
        Dim rs12d As New ADODB.Recordset
        Dim rs77 As New ADODB.Recordset

        If rsta1.State = 1 Then rsta1.Close()
        If rstb1.State = 1 Then rstb1.Close()

        ' A supplied party recordset is cloned and filtered rather than queried. The filter
        ' narrows only the clone, so its RecordCount counts just the parties of this account type.
        If Not IsNothing(xMytablep333) Then
            rstb1 = Nothing
            rstb1 = New Recordset
            rstb1 = xMytablep333.Clone
            rstb1.Filter = "accounttype =" & acc
        Else
            s = "select * from party where accounttype=" & acc & " order by pname"
            rstb1 = Nothing
            rstb1 = New Recordset
            ' A static cursor makes RecordCount give the real row count that the party check
            ' relies on; a forward-only cursor would report -1.
            rstb1.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        If Not IsNothing(xMytablec11000) Then
            rsta1 = Nothing
            rsta1 = New Recordset
            ' The company clone starts on its first record, and that is the row whose yearfrom is
            ' read below.
            rsta1 = xMytablec11000.Clone
        Else
            s = "select * from company"
            rsta1 = Nothing
            rsta1 = New Recordset
            rsta1.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' Party rows are only counted, never read. With none for this account type, no query runs
        ' and the result is left unset.
        If rstb1.RecordCount > 0 Then
            xtdate = cdtt2
            On Error Resume Next
            xdate = rsta1.Fields("yearfrom").Value
            On Error GoTo 0
            ' A financial year that starts after the from-date ends the call before any query,
            ' returning xtran, which is still 0.
            If xdate > cdtt Then
                xampt = xtran
                If cn9.State = 1 Then
                    cn9.Close()
                    cn9 = Nothing
                End If
                MR_ExpenseInDirect = xampt
                Exit Function
            Else
                ' Formatting with the invariant culture keeps the Gregorian calendar and the '/'
                ' separator whatever the machine culture is, so the character positions read by
                ' Mid stay fixed.
                xdate = CDate(cdtt).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                xtdate = CDate(xtdate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' Only account type 11 sets the column name used in the sale, transferout and
                ' wholesale queries. The purchase-side queries name their columns directly.
                If acc = 11 Then
                    xcdisp = "cashdiscount"
                End If

                ' The debit side keeps sales-side discounts above zero and purchase-side discounts
                ' below zero, and sums the ledgers' debit amounts. The DC = 2 branch mirrors each
                ' sign test and reads credit amounts instead.
                If DC = 1 Then
                    ' The day/month/year text from the date is reordered into #MM-dd-yyyy# for the
                    ' database date literal. Characters 4-5 are the month, 1-2 the day and 7-10
                    ' the year, since both dates were turned into dd/MM/yyyy text above.
                    xxa = "select sum(sale." + xcdisp + ") as billtot from  sale where invdate between " + "#" + Mid(xdate, 4, 2) + "-" + Mid(xdate, 1, 2) + "-" + Mid(xdate, 7, 4) _
          + "#" + " and " + "#" + Mid(xtdate, 4, 2) + "-" + Mid(xtdate, 1, 2) + "-" + Mid(xtdate, 7, 4) + "# and " + xcdisp + " > 0 "
                    ' Transfers out count only when postinginaccount is true; sale and wholesale
                    ' rows have no such test.
                    xxb = "select sum(transferout." + xcdisp + ") as billtot from  transferout where invdate between " + "#" + Mid(xdate, 4, 2) + "-" + Mid(xdate, 1, 2) + "-" + Mid(xdate, 7, 4) _
         + "#" + " and " + "#" + Mid(xtdate, 4, 2) + "-" + Mid(xtdate, 1, 2) + "-" + Mid(xtdate, 7, 4) + "# and " + xcdisp + " > 0 and postinginaccount = true"
                    xxc = "select sum(wholesale." + xcdisp + ") as billtot from  wholesale where invdate between " + "#" + Mid(xdate, 4, 2) + "-" + Mid(xdate, 1, 2) + "-" + Mid(xdate, 7, 4) + "#" _
         + " and " + "#" + Mid(xtdate, 4, 2) + "-" + Mid(xtdate, 1, 2) + "-" + Mid(xtdate, 7, 4) + "# and " + xcdisp + " > 0 "
                    ' UNION ALL keeps one row per table even when two tables give the same sum.
                    ' Plain UNION would merge them, so if sale and wholesale each gave 50.00, only
                    ' one 50.00 would be added. The outer SUM skips a table whose inner sum is
                    ' Null, and it is Null only when every table's sum is.
                    s = "select sum(billtot) as temp from (" & xxa & Chr(13) & " UNION ALL " & Chr(13) & xxb & " UNION ALL " & Chr(13) & xxc & ") "
                    rs10 = Nothing
                    rs10 = New Recordset
                    rs10.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    ' State 1 means the query opened.
                    If rs10.State = 1 Then
                        If rs10.RecordCount > 0 Then
                            ' A Null temp arises when no row in any of the three tables matched,
                            ' and it is stored as 0.
                            If IsDBNull(rs10.Fields("temp").Value) Then
                                xsaledisc = 0
                            Else
                                ' Format rounds to two decimals and returns text with at least one
                                ' digit before the point, so 0.5 becomes "0.50".
                                xsaledisc = Format(rs10.Fields("temp").Value, "#########0.00")
                            End If
                        End If
                        rs10.Close()
                    End If

                    'purchase
                    xxd = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) _
          & "#" & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and cashdiscountamount < 0 "
                    ' Purchase-side amounts come from purchase, transferin and credit. This branch
                    ' keeps only negative ones, which the final formula subtracts, so they raise
                    ' the result.
                    xxe = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " + "#" + Mid(xdate, 4, 2) + "-" + Mid(xdate, 1, 2) + "-" + Mid(xdate, 7, 4) _
         + "#" + " and " + "#" + Mid(xtdate, 4, 2) + "-" + Mid(xtdate, 1, 2) + "-" + Mid(xtdate, 7, 4) + "# and cashdiscountamount < 0 and postinginaccount = true"
                    xxf = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
         & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and cashdiscountamt < 0 and postinginaccount = true"
                    s = "select sum(billtot) as temp from (" & xxd & " UNION ALL " & Chr(13) & xxe & " UNION ALL " & Chr(13) & xxf & ") "
                    rs11 = Nothing
                    rs11 = New Recordset
                    rs11.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If rs11.State = 1 Then
                        If rs11.RecordCount > 0 Then
                            If IsDBNull(rs11.Fields("temp").Value) Then
                                xpurdisc = 0
                            Else
                                xpurdisc = Format(rs11.Fields("temp").Value, "#########0.00")
                            End If
                        End If
                        rs11.Close()
                    End If

                    ' Each ledger query sums detail debit amounts between its header dates,
                    ' keeping only detail lines whose party's accounttype equals acc. The WHERE
                    ' test on groupaccount drops rows where the left joins found no party or
                    ' group, so the joins act as inner joins here. LTrim removes the leading space
                    ' Str puts before a positive number, so 11 becomes "11".
                    xxa = "select sum(moneydetail.dramount) as mtotot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    xxd = "select sum(voucherdetail.dramount) as mtotot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    xxb = "select sum(journaldetail.dramount) as mtotot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    ' footerdetail is queried without a header table, so its date test uses an
                    ' unqualified mdate column.
                    xxe = "select sum(footerdetail.dramount) as mtotot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    xxc = "select sum(mjournaldetail.dramount) as mtotot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    ' The five ledger sums are combined the same way as the discount unions, with
                    ' UNION ALL and an outer SUM, so equal sums from different ledgers are each
                    ' counted.
                    s = "select sum(mtotot) as temp from (" & xxa & Chr(13) & " UNION ALL " & Chr(13) & xxd & " UNION ALL " & Chr(13) & xxb & " UNION ALL " & Chr(13) & xxe & " UNION ALL " & Chr(13) & xxc & ") "
                    rs13 = Nothing
                    rs13 = New Recordset
                    rs13.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If rs13.State = 1 Then
                        If rs13.RecordCount > 0 Then
                            If IsDBNull(rs13.Fields("temp").Value) Then
                                ' In this branch only xdramt is set; xcramt stays Nothing and
                                ' counts as 0 in the final formula.
                                xdramt = 0
                            Else
                                xdramt = Format(rs13.Fields("temp").Value, "#########0.00")
                            End If
                        End If
                        rs13.Close()
                    End If

                ElseIf DC = 2 Then
                    ' On the credit side, sales-side discounts below zero are kept, so adding them
                    ' pulls the result down.
                    xxa = "select sum(sale." + xcdisp + ") as billtot from  sale where invdate between " + "#" + Mid(xdate, 4, 2) + "-" + Mid(xdate, 1, 2) + "-" + Mid(xdate, 7, 4) _
         + "#" + " and " + "#" + Mid(xtdate, 4, 2) + "-" + Mid(xtdate, 1, 2) + "-" + Mid(xtdate, 7, 4) + "# and " + xcdisp + " < 0 "
                    xxb = "select sum(transferout." + xcdisp + ") as billtot from  transferout where invdate between " + "#" + Mid(xdate, 4, 2) + "-" + Mid(xdate, 1, 2) + "-" + Mid(xdate, 7, 4) _
         + "#" + " and " + "#" + Mid(xtdate, 4, 2) + "-" + Mid(xtdate, 1, 2) + "-" + Mid(xtdate, 7, 4) + "# and " + xcdisp + " < 0 and postinginaccount = true"
                    xxc = "select sum(wholesale." + xcdisp + ") as billtot from  wholesale where invdate between " + "#" + Mid(xdate, 4, 2) + "-" + Mid(xdate, 1, 2) + "-" + Mid(xdate, 7, 4) + "#" _
         + " and " + "#" + Mid(xtdate, 4, 2) + "-" + Mid(xtdate, 1, 2) + "-" + Mid(xtdate, 7, 4) + "# and " + xcdisp + " < 0 "
                    s = "select sum(billtot) as temp from (" & xxa & Chr(13) & " UNION ALL " & Chr(13) & xxb & " UNION ALL " & Chr(13) & xxc & ") "
                    rs10 = Nothing
                    rs10 = New Recordset
                    rs10.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If rs10.State = 1 Then
                        If rs10.RecordCount > 0 Then
                            If IsDBNull(rs10.Fields("temp").Value) Then
                                xsaledisc = 0
                            Else
                                xsaledisc = Format(rs10.Fields("temp").Value, "#########0.00")
                            End If
                        End If
                        rs10.Close()
                    End If

                    'purchase
                    xxd = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) _
         & "#" & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and cashdiscountamount > 0 "
                    ' Purchase-side discounts above zero are kept here, and the final formula
                    ' subtracts them.
                    xxe = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) _
         & "#" & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and cashdiscountamount > 0 and postinginaccount = true"
                    xxf = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
         & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and cashdiscountamt > 0 and postinginaccount = true"
                    s = "select sum(billtot) as temp from (" & xxd & " UNION ALL " & Chr(13) & xxe & " UNION ALL " & Chr(13) & xxf & ") "
                    rs11 = Nothing
                    rs11 = New Recordset
                    rs11.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If rs11.State = 1 Then
                        If rs11.RecordCount > 0 Then
                            If IsDBNull(rs11.Fields("temp").Value) Then
                                xpurdisc = 0
                            Else
                                xpurdisc = Format(rs11.Fields("temp").Value, "#########0.00")
                            End If
                        End If
                        rs11.Close()
                    End If

                    ' These are the same five ledgers and joins as on the debit side, summing
                    ' cramount instead. xdramt stays Nothing in this branch and counts as 0.
                    xxa = "select sum(moneydetail.cramount) as mfromtot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    xxd = "select sum(voucherdetail.cramount) as mfromtot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    xxb = "select sum(journaldetail.cramount) as mfromtot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    xxe = "select sum(footerdetail.cramount) as mfromtot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    xxc = "select sum(mjournaldetail.cramount) as mfromtot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between " & "#" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "#" _
                            & " and " & "#" & Mid(xtdate, 4, 2) & "-" & Mid(xtdate, 1, 2) & "-" & Mid(xtdate, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
                    s = "select sum(mfromtot) as temp from (" & xxa & Chr(13) & " UNION ALL " & Chr(13) & xxd & " UNION ALL " & Chr(13) & xxb & " UNION ALL " & Chr(13) & xxe & " UNION ALL " & Chr(13) & xxc & ") "
                    rs13 = Nothing
                    rs13 = New Recordset
                    rs13.Open(s, cn9, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If rs13.State = 1 Then
                        If rs13.RecordCount > 0 Then
                            If IsDBNull(rs13.Fields("temp").Value) Then
                                xcramt = 0
                            Else
                                xcramt = Format(rs13.Fields("temp").Value, "#########0.00")
                            End If
                        End If
                        rs13.Close()
                    End If
                End If

                xtot1 = 0
                xtot2 = 0
                xtot3 = 0
                xtot4 = 0
                xtot5 = 0
                xtot6 = 0

                ' The result is debits plus sales-side discount minus credits and purchase-side
                ' discount. For example, 1000.00 debits and 50.00 sales discount against 300.00
                ' credits and 20.00 purchase discount give 730.00. Each total arrives as text from
                ' Format in the culture's decimal form, and CDbl reads it back as a number.
                xampt = CDbl(xdramt) + CDbl(xsaledisc) - (CDbl(xcramt) + CDbl(xpurdisc))
                ' Every recordset that may still be open is closed before the connection. Those
                ' already closed after reading are passed over by the State test.
                If rs12.State = 1 Then
                    rs12.Close()
                End If
                If rs13.State = 1 Then
                    rs13.Close()
                End If
                If rs10.State = 1 Then
                    rs10.Close()
                End If
                If rs11.State = 1 Then
                    rs11.Close()
                End If
                If rstb1.State = 1 Then
                    rstb1.Close()
                End If
                If rsta1.State = 1 Then
                    rsta1.Close()
                End If

                ' The connection is released after its recordsets, the same order used on the
                ' other two exits.
                If cn9.State = 1 Then
                    cn9.Close()
                    cn9 = Nothing
                End If
                ' The total is returned as two-decimal text, so a credit-side total of -320 comes
                ' back as "-320.00".
                MR_ExpenseInDirect = Format(xampt, "########0.00")
            End If
        Else
            ' When there are no parties of this account type, the loaded recordsets and the
            ' connection are closed and nothing is assigned to the function's result.
            If rstb1.State = 1 Then
                rstb1.Close()
            End If
            If rsta1.State = 1 Then
                rsta1.Close()
            End If
            If cn9.State = 1 Then
                cn9.Close()
                cn9 = Nothing
            End If
        End If
    End Function


End Class
