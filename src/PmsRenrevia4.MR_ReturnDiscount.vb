' Computes a cash-discount balance for one party account over a date range and returns it as a
' two-decimal figure. MR_ReturnDiscount first checks that the party exists, using either a clone
' of a caller-supplied party recordset or a fresh query, and reads the financial-year start from
' the company recordset. Then, depending on DC, it runs three summing queries: discounts from
' sale, transferout and wholesale; discounts from purchase, transferin and credit; and debit or
' credit amounts for the party from five ledger-detail tables. The three sums are combined into
' one balance. All queries run on one connection opened at the start and closed on each exit path,
' and errors are suppressed throughout by On Error Resume Next.
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.type
Imports ADODB


Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' acc is the party code, cdtt and cdtt2 bound the date range, and DC picks the side: 1 sums
    ''' debit-side figures, 2 credit-side ones. The optional recordsets let a caller pass tables it
    ''' has already loaded, so they are cloned instead of queried. The result is a Double zero when
    ''' cdtt falls before the financial-year start, and otherwise the string produced by Format.
    ''' </summary>
    Public Function MR_ReturnDiscount(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object

        ' A failing statement is skipped and execution carries on, so a failed Open leaves its
        ' recordset closed. The State = 1 checks below are what keep a balance at its earlier
        ' value instead of reading from a closed recordset.
        On Error Resume Next
        Dim x1 As New clsPmsErrorLog
        Dim ccon As New ADODB.Connection()
        ' This single connection serves every query in the function; each exit path closes it and
        ' sets it to Nothing.
        ccon.Open(constring)
        Dim s, s0, s1, s5, s2, s3, s4 As Object
        Dim tdate, edate As Date
        Dim rs As Double = 0
        Dim rs1 As Double = 0
        Dim rs2 As Double = 0
        Dim rs3 As Double = 0
        Dim xbal As Double = 0
        Dim salebal, opbal, purbal, drbal, crbal As Object
        Dim calbal1, calbal2, dbal, st, st1, tbal As Object
        ' Only salebal and opbal start at zero; purbal, drbal and crbal get a value only when
        ' their query runs and returns a result.
        salebal = 0
        opbal = 0
        ' Dim with As New over a list gives each of these names its own new Recordset instance.
        Dim Mytablec1100, Mytablep33, trec, tempm33, Trec1, tempm44, Tempy, Tempy1, tempm22, Tempy2, Tempy3, Tempy4, Tempy5, tempm55, Tempy6, Tempy7, tempm11, tempm111 As New ADODB.Recordset
        If Mytablec1100.State = 1 Then
            Mytablec1100.Close()
        End If
        If Mytablep33.State = 1 Then
            Mytablep33.Close()
        End If
        ' A supplied party recordset is cloned rather than reopened, and the Filter on the clone
        ' narrows it to rows whose pcode equals acc, so RecordCount below counts only this party
        ' in either branch.
        If Not IsNothing(xMytablep333) Then
            Mytablep33 = Nothing
            Mytablep33 = New ADODB.Recordset
            Mytablep33 = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            Mytablep33.Filter = "pcode =" & acc
        Else

            ' Cursor type 3 is a static cursor, which gives RecordCount a real count for the
            ' existence check below.
            s = "select * from party where pcode=" & (acc) & " order by pname"
            Mytablep33 = Nothing
            Mytablep33 = New ADODB.Recordset
            Mytablep33.Open(s, ccon, 3)
        End If

        If Not IsNothing(xMytablec11000) Then
            Mytablec1100 = Nothing
            Mytablec1100 = New ADODB.Recordset
            Mytablec1100 = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else

            s = "select * from company"
            Mytablec1100 = Nothing
            Mytablec1100 = New ADODB.Recordset
            Mytablec1100.Open(s, ccon, 3)
        End If

        ' The calculation runs only when the party exists; otherwise the Else branch just releases
        ' resources.
        If Mytablep33.RecordCount > 0 Then


            edate = cdtt2

            ' yearfrom is read from the current company record and is used only as the cut-off
            ' compared with cdtt.
            tdate = Mytablec1100.Fields("yearfrom").Value


            ' When the requested start date lies before the financial-year start, no query runs
            ' and zero is returned.
            If tdate > cdtt Then
                xbal = opbal
                If ccon.State = 1 Then
                    ccon.Close()
                    ccon = Nothing
                End If
                MR_ReturnDiscount = xbal

            Else
                ' From here on tdate is the caller's start date, not yearfrom, so each query
                ' covers cdtt through cdtt2, with BETWEEN including both ends.
                tdate = cdtt
                'bal calculate
                Dim itd As Object
                ' The sale, transfer-out and wholesale queries take their column
                ' name from itd.
                itd = "cashdiscount"
                ' DC = 1 takes positive sales-side discounts, negative purchase-side discounts and
                ' debit amounts. DC = 2 takes the opposite signs and credit amounts. Any other DC
                ' value runs no query.
                If DC = 1 Then

                    ' Each date is turned into text and rebuilt as a #month-day-year# literal:
                    ' characters 4-5 become the month, 1-2 the day and 7-10 the year. That only
                    ' works when the date's string form in the current culture puts a two-digit
                    ' day first, then a two-digit month, then a four-digit year starting at
                    ' position 7. Unlike the ledger queries further down, these discount sums are
                    ' not limited to acc.
                    s0 = "select sum(sale." + itd + ") as billtot from  sale where invdate between " + "#" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#" + " and " + "#" + Mid(edate, 4, 2) + "-" + Mid(edate, 1, 2) + "-" + Mid(edate, 7, 4) + "# and " + itd + " > 0 "

                    ' Transfer-out rows count only when postinginaccount is true; sale and
                    ' wholesale rows have no such condition.
                    s1 = "select sum(transferout." + itd + ") as billtot from  transferout where invdate between " + "#" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#" + " and " + "#" + Mid(edate, 4, 2) + "-" + Mid(edate, 1, 2) + "-" + Mid(edate, 7, 4) + "# and " + itd + " > 0 and postinginaccount = true"


                    s5 = "select sum(wholesale." + itd + ") as billtot from  wholesale where invdate between " + "#" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#" + " and " + "#" + Mid(edate, 4, 2) + "-" + Mid(edate, 1, 2) + "-" + Mid(edate, 7, 4) + "# and " + itd + " > 0 "

                    ' The partial sums are stacked with UNION ALL and summed again. UNION ALL
                    ' keeps equal totals from different tables, which plain UNION would merge into
                    ' one row. A table with no matching rows contributes NULL, which the outer SUM
                    ' ignores.
                    s = "select sum(billtot) as temp from (" & s0 & Chr(13) & " UNION ALL " & Chr(13) & s1 & " UNION ALL " & Chr(13) & s5 & ") "


                    tempm44 = Nothing
                    tempm44 = New ADODB.Recordset
                    tempm44.Open(s, ccon, 3)
                    If tempm44.State = 1 Then
                        If tempm44.RecordCount > 0 Then

                            ' If no table has a matching row, the outer SUM is NULL and the
                            ' balance becomes zero. Otherwise Format turns the total into a
                            ' two-decimal string, which Val converts back to a number at the end.
                            If IsDBNull(tempm44.Fields("temp").Value) Then
                                salebal = 0
                            Else
                                salebal = Format(tempm44.Fields("temp").Value, "#########0.00")

                            End If
                        End If
                        tempm44.Close()
                    End If
                    'add purchase
                    s2 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "# and cashdiscountamount < 0 "
                    ' On this side only negative cashdiscountamount (cashdiscountamt in credit) is
                    ' summed, and transferin and credit rows also need postinginaccount true.
                    s3 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " + "#" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#" + " and " + "#" + Mid(edate, 4, 2) + "-" + Mid(edate, 1, 2) + "-" + Mid(edate, 7, 4) + "# and cashdiscountamount < 0 and postinginaccount = true"
                    s4 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "# and cashdiscountamt < 0 and postinginaccount = true"
                    s = "select sum(billtot) as temp from (" & s2 & " UNION ALL " & Chr(13) & s3 & " UNION ALL " & Chr(13) & s4 & ") "
                    tempm33 = Nothing
                    tempm33 = New ADODB.Recordset
                    tempm33.Open(s, ccon, 3)
                    If tempm33.State = 1 Then
                        If tempm33.RecordCount > 0 Then

                            If IsDBNull(tempm33.Fields("temp").Value) Then
                                purbal = 0
                            Else
                                purbal = Format(tempm33.Fields("temp").Value, "#########0.00")

                            End If
                        End If
                        tempm33.Close()
                    End If


                    ' The ledger sums are the only ones tied to acc: detail rows with this pcode
                    ' whose mno belongs to a header dated within the range. Str puts a leading
                    ' space before a non-negative number, which LTrim removes.
                    s0 = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))
                    s2 = "select sum(voucherdetail.dramount) as mtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))
                    s1 = "select sum(journaldetail.dramount) as mtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))
                    ' Here the date filter comes from footerdetail itself rather than from a
                    ' separate header table.
                    s3 = "select sum(footerdetail.dramount) as mtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))

                    s5 = "select sum(mjournaldetail.dramount) as mtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))


                    ' The five debit totals are combined the same way as the discount sums, giving
                    ' drbal; crbal is not computed in this branch.
                    s = "select sum(mtotot) as temp from (" & s0 & Chr(13) & " UNION ALL " & Chr(13) & s2 & " UNION ALL " & Chr(13) & s1 & " UNION ALL " & Chr(13) & s3 & " UNION ALL " & Chr(13) & s5 & ") "
                    tempm55 = Nothing
                    tempm55 = New ADODB.Recordset
                    tempm55.Open(s, ccon, 3)
                    If tempm55.State = 1 Then
                        If tempm55.RecordCount > 0 Then

                            If IsDBNull(tempm55.Fields("temp").Value) Then
                                drbal = 0
                            Else
                                drbal = Format(tempm55.Fields("temp").Value, "#########0.00")

                            End If
                        End If
                        tempm55.Close()
                    End If
                Else
                    ' This branch mirrors the first one with the sign conditions reversed, so
                    ' salebal gets the negative sales-side discounts and purbal the positive
                    ' purchase-side ones.
                    If DC = 2 Then
                        s0 = "select sum(sale." + itd + ") as billtot from  sale where invdate between " + "#" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#" + " and " + "#" + Mid(edate, 4, 2) + "-" + Mid(edate, 1, 2) + "-" + Mid(edate, 7, 4) + "# and " + itd + " < 0 "
                        s1 = "select sum(transferout." + itd + ") as billtot from  transferout where invdate between " + "#" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#" + " and " + "#" + Mid(edate, 4, 2) + "-" + Mid(edate, 1, 2) + "-" + Mid(edate, 7, 4) + "# and " + itd + " < 0 and postinginaccount = true"


                        s5 = "select sum(wholesale." + itd + ") as billtot from  wholesale where invdate between " + "#" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#" + " and " + "#" + Mid(edate, 4, 2) + "-" + Mid(edate, 1, 2) + "-" + Mid(edate, 7, 4) + "# and " + itd + " < 0 "
                        s = "select sum(billtot) as temp from (" & s0 & Chr(13) & " UNION ALL " & Chr(13) & s1 & " UNION ALL " & Chr(13) & s5 & ") "

                        tempm44 = Nothing
                        tempm44 = New ADODB.Recordset
                        tempm44.Open(s, ccon, 3)
                        If tempm44.State = 1 Then
                            If tempm44.RecordCount > 0 Then
                                If IsDBNull(tempm44.Fields("temp").Value) Then
                                    salebal = 0
                                Else
                                    salebal = Format(tempm44.Fields("temp").Value, "#########0.00")

                                End If
                            End If
                            tempm44.Close()
                        End If


                        'add purchase
                        s2 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "# and cashdiscountamount > 0 "
                        s3 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "# and cashdiscountamount > 0 and postinginaccount = true"
                        s4 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "# and cashdiscountamt > 0 and postinginaccount = true"
                        s = "select sum(billtot) as temp from (" & s2 & " UNION ALL " & Chr(13) & s3 & " UNION ALL " & Chr(13) & s4 & ") "
                        tempm33 = Nothing
                        tempm33 = New ADODB.Recordset
                        tempm33.Open(s, ccon, 3)
                        If tempm33.State = 1 Then
                            If tempm33.RecordCount > 0 Then

                                If IsDBNull(tempm33.Fields("temp").Value) Then
                                    purbal = 0
                                Else
                                    purbal = Format(tempm33.Fields("temp").Value, "#########0.00")

                                End If
                            End If
                            tempm33.Close()
                        End If


                        ' The credit totals for acc feed crbal here; drbal is not computed in this
                        ' branch.
                        s0 = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))

                        s2 = "select sum(voucherdetail.cramount) as mfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))
                        s1 = "select sum(journaldetail.cramount) as mfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))
                        s3 = "select sum(footerdetail.cramount) as mfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))

                        s5 = "select sum(mjournaldetail.cramount) as mfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between " & "#" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#" & " and " & "#" & Mid(edate, 4, 2) & "-" & Mid(edate, 1, 2) & "-" & Mid(edate, 7, 4) & "#" & ") and pcode = " & LTrim(Str(acc))

                        ' The five credit totals are stacked and summed the same way as the debit
                        ' totals in the DC = 1 branch.
                        s = "select sum(mfromtot) as temp from (" & s0 & Chr(13) & " UNION ALL " & Chr(13) & s2 & " UNION ALL " & Chr(13) & s1 & " UNION ALL " & Chr(13) & s3 & " UNION ALL " & Chr(13) & s5 & ") "
                        tempm55 = Nothing
                        tempm55 = New ADODB.Recordset
                        tempm55.Open(s, ccon, 3)
                        If tempm55.State = 1 Then
                            If tempm55.RecordCount > 0 Then

                                If IsDBNull(tempm55.Fields("temp").Value) Then
                                    crbal = 0
                                Else
                                    crbal = Format(tempm55.Fields("temp").Value, "#########0.00")

                                End If
                            End If
                            tempm55.Close()
                        End If

                    End If
                End If

                dbal = 0
                calbal1 = 0
                calbal2 = 0
                st = 0
                st1 = 0
                tbal = 0


                ' The debit side minus the credit side. For example, drbal 150.00, salebal 20.00,
                ' crbal 0 and purbal -5.00 give 150 + 20 - (0 - 5) = 175. Val parses the formatted
                ' strings back into numbers.
                xbal = Val(drbal) + Val(salebal) - (Val(crbal) + Val(purbal))
                ' These closes catch any recordset left open, such as when an error skipped the
                ' Close after its query; the State checks avoid closing one that is already
                ' closed.
                If tempm22.State = 1 Then tempm22.Close()
                If tempm55.State = 1 Then tempm55.Close()
                If tempm44.State = 1 Then tempm44.Close()
                If tempm33.State = 1 Then tempm33.Close()
                If Mytablep33.State = 1 Then Mytablep33.Close()
                If Mytablec1100.State = 1 Then Mytablec1100.Close()



                If ccon.State = 1 Then
                    ccon.Close()
                    ccon = Nothing
                End If
                ' On this path the caller receives a formatted string such as 175.00, not a
                ' number.
                MR_ReturnDiscount = Format(xbal, "########0.00")
            End If

        Else
            ' With no matching party nothing is computed and the function's return value is never
            ' assigned, so the caller receives Nothing.
            If Mytablep33.State = 1 Then Mytablep33.Close()
            If Mytablec1100.State = 1 Then Mytablec1100.Close()
            If ccon.State = 1 Then
                ccon.Close()
                ccon = Nothing
            End If
        End If

    End Function
End Class
