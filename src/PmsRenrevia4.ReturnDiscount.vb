' Computes one signed total for a single account (pcode) over a date range, using sums from
' Jet-style tables read through ADODB. DC picks the side. With 1, it sums the debit amounts, the
' positive outgoing cash discounts and the negative incoming cash discounts. With 2, it sums the
' credit amounts and the opposite-signed discounts. Party and company rows come from recordsets
' the caller passes in, or are queried when none are passed; the company's yearfrom value gates
' the start date. Option Strict Off lets each Format string be assigned straight back into a
' Double.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' acc is used both as the party pcode and in the pcode filter of the detail-table queries, and
    ''' cdtt to cdtt2 is the range. The Object result varies by path: Nothing when the party is not
    ''' found, Double 0 when cdtt precedes yearfrom, and otherwise a two-decimal string.
    ''' </summary>
    Public Function ReturnDiscount(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional ByVal constring As String = "") As Object
        ' A failing statement is skipped and execution continues at the next one. A bad connection
        ' string or query raises nothing: the recordset stays closed, and any variable that should
        ' have been set from it keeps its previous value.
        On Error Resume Next
        Dim clcon As New ADODB.Connection
        ' The connection is opened even when both recordsets are supplied, because every sum query
        ' below runs on it. It is closed on each of the three return paths.
        clcon.Open(constring)
        Dim prdate, prdtto As Date
        Dim roundof, closingtotalp As Double
        Dim billl1 As Double
        Dim billl2 As Double
        Dim billl3 As Double
        Dim billl4 As Double
        Dim billl5 As Double
        Dim billl6 As Double
        Dim totp1 As Double
        Dim totp2 As Double
        Dim totp4 As Double
        Dim totp5 As Double
        Dim totp6 As Double
        Dim billt1 As Double
        Dim billt2 As Double
        Dim billt3 As Double
        Dim billt4 As Double
        Dim billt5 As Double
        Dim billt6 As Double
        Dim saledisc As Double
        Dim wholesaledisc As Double
        Dim transferoutdisc As Double
        Dim p As Double
        Dim q As Double
        Dim x As Double
        Dim y As Double
        Dim zz2 As String
        Dim cdtt22 As String
        Dim myRecddo As ADODB.Recordset = New ADODB.Recordset
        Dim myRecppo As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco As ADODB.Recordset = New ADODB.Recordset
        Dim myRecppf As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco2 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco3 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco4 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco5 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco6 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco7 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco8 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco9 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco10 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco11 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco12 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco13 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco14 As ADODB.Recordset = New ADODB.Recordset
        Dim myReccco15 As ADODB.Recordset = New ADODB.Recordset

        ' A supplied party recordset is cloned so the filter below does not disturb the caller's
        ' recordset; without one, the party row is queried directly.
        If IsNothing(xMytablep333) = False Then
            myRecppo = Nothing
            myRecppo = New ADODB.Recordset
            myRecppo = xMytablep333.Clone
            ' The filter narrows the clone to the requested party, so RecordCount below reflects
            ' only that pcode.
            myRecppo.Filter = "pcode =" & acc
        Else
            cdtt22 = "select * from party where pcode=" & acc & " order by pname"
            If myRecppo.State = 1 Then myRecppo.Close()
            myRecppo = Nothing
            myRecppo = New ADODB.Recordset
            myRecppo.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)
        End If

        If IsNothing(xMytablec11000) = False Then
            myRecddo = Nothing
            myRecddo = New ADODB.Recordset
            ' The company clone is not filtered, so yearfrom is read from its current row, which
            ' is the first row of a fresh clone.
            myRecddo = xMytablec11000.Clone
        Else
            cdtt22 = "select * from company"
            If myRecddo.State = 1 Then myRecddo.Close()
            myRecddo = Nothing
            myRecddo = New ADODB.Recordset
            myRecddo.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)
        End If


        ' With no matching party the function leaves without assigning a result, so the caller
        ' receives Nothing and no sums are run.
        If myRecppo.RecordCount <= 0 Then
            If clcon.State = 1 Then clcon.Close() : clcon = Nothing
            Exit Function
        End If

        prdtto = cdtt2
        ' The company's yearfrom value is the earliest start date the function accepts; the end of
        ' the range is taken from cdtt2 unchanged.
        prdate = myRecddo.Fields("yearfrom").Value

        ' When the requested start precedes yearfrom, nothing is summed. y has not been assigned
        ' yet, so the result is Double 0, returned unformatted, unlike the string on the normal
        ' path.
        If prdate > cdtt Then
            closingtotalp = y
            If clcon.State = 1 Then clcon.Close() : clcon = Nothing
            ReturnDiscount = closingtotalp
        Else
            ' From here the range is cdtt to cdtt2, and BETWEEN in each query includes both ends.
            prdate = cdtt

            ' zz2 supplies the discount column name spliced into the sale, transferout and
            ' wholesale queries. It is assigned only when acc is 9.
            If acc = 9 Then
                zz2 = "cashdiscount"
            End If


            ' DC 1 collects the amounts that are added in the final total, plus the negative
            ' purchase, transferin and credit discounts that are subtracted there.
            If DC = 1 Then

                ' Each date literal is rebuilt from the Date's string form: characters 4-5, 1-2
                ' and 7-10 turn a dd/MM/yyyy rendering into #MM-dd-yyyy#, the month-first order
                ' Jet reads inside #. This holds only when the current culture renders dates as
                ' two-digit day, two-digit month, four-digit year. Every query below repeats the
                ' pattern. The > 0 test keeps only positive sale discounts on this side.
                cdtt22 = "select sum(sale." & zz2 & ") as billtot from  sale where invdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and " & zz2 & " > 0 "
                If myRecppf.State = 1 Then myRecppf.Close()
                myRecppf = Nothing
                myRecppf = New ADODB.Recordset
                myRecppf.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                ' Only negative purchase discounts are summed here. They land in p, which is
                ' subtracted, so a sum of -10 raises the total by 10.
                cdtt22 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and cashdiscountamount < 0 "
                If myReccco2.State = 1 Then myReccco2.Close()
                myReccco2 = Nothing
                myReccco2 = New ADODB.Recordset
                myReccco2.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                ' Transferout, transferin and credit rows count only when postinginaccount is
                ' true. Sale, wholesale and purchase rows carry no such test.
                cdtt22 = "select sum(transferout." & zz2 & ") as billtot from  transferout where invdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and " & zz2 & " > 0 and postinginaccount = true"
                If myReccco5.State = 1 Then myReccco5.Close()
                myReccco5 = Nothing
                myReccco5 = New ADODB.Recordset
                myReccco5.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and cashdiscountamount < 0 and postinginaccount = true"
                If myReccco4.State = 1 Then myReccco4.Close()
                myReccco4 = Nothing
                myReccco4 = New ADODB.Recordset
                myReccco4.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(wholesale." & zz2 & ") as billtot from  wholesale where invdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and " & zz2 & " > 0 "
                If myReccco6.State = 1 Then myReccco6.Close()
                myReccco6 = Nothing
                myReccco6 = New ADODB.Recordset
                myReccco6.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                ' The credit table's column is cashdiscountamt, not cashdiscountamount as in
                ' purchase and transferin.
                cdtt22 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and cashdiscountamt < 0 and postinginaccount = true"
                If myReccco3.State = 1 Then myReccco3.Close()
                myReccco3 = Nothing
                myReccco3 = New ADODB.Recordset
                myReccco3.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                ' Debit side for the account: dramount is summed over detail rows whose mno
                ' belongs to a money header dated in range. The table name is bracketed so it is
                ' not read as a keyword. Voucher, journal, footer and mjournal follow with the
                ' same shape.
                cdtt22 = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco7.State = 1 Then myReccco7.Close()
                myReccco7 = Nothing
                myReccco7 = New ADODB.Recordset
                myReccco7.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco8.State = 1 Then myReccco8.Close()
                myReccco8 = Nothing
                myReccco8 = New ADODB.Recordset
                myReccco8.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco9.State = 1 Then myReccco9.Close()
                myReccco9 = Nothing
                myReccco9 = New ADODB.Recordset
                myReccco9.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco10.State = 1 Then myReccco10.Close()
                myReccco10 = Nothing
                myReccco10 = New ADODB.Recordset
                myReccco10.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco11.State = 1 Then myReccco11.Close()
                myReccco11 = Nothing
                myReccco11 = New ADODB.Recordset
                myReccco11.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                ' SUM over no rows gives Null, in which case totp1 takes billl1, which is still 0
                ' at this point. Otherwise Format rounds to two decimals and the string converts
                ' back to Double, so 123.456 becomes 123.46. The four reads below follow the same
                ' pattern.
                If IsDBNull(myReccco7.Fields("mtotot").Value) Then
                    totp1 = billl1
                Else
                    totp1 = Format(myReccco7.Fields("mtotot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco8.Fields("vtotot").Value) Then
                    totp2 = billl2
                Else
                    totp2 = Format(myReccco8.Fields("vtotot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco9.Fields("vtotot").Value) Then
                    totp4 = billl4
                Else
                    totp4 = Format(myReccco9.Fields("vtotot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco10.Fields("vtotot").Value) Then
                    totp5 = billl5
                Else
                    totp5 = Format(myReccco10.Fields("vtotot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco11.Fields("vtotot").Value) Then
                    totp6 = billl6
                Else
                    totp6 = Format(myReccco11.Fields("vtotot").Value, "#########0.00")
                End If
            End If

            ' DC 2 mirrors DC 1 with every sign test flipped and cramount summed instead of
            ' dramount. Its detail sums go into billt variables, which the final total subtracts,
            ' so this side usually comes out negative.
            If DC = 2 Then


                ' Only negative sale discounts are summed here; they are later added, lowering the
                ' total.
                cdtt22 = "select sum(sale." & zz2 & ") as billtot from  sale where invdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and " & zz2 & " < 0 "
                If myRecppf.State = 1 Then myRecppf.Close()
                myRecppf = Nothing
                myRecppf = New ADODB.Recordset
                myRecppf.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                ' Positive purchase discounts go into p and are subtracted; transferin and credit
                ' below are handled the same way.
                cdtt22 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and cashdiscountamount > 0 "
                If myReccco2.State = 1 Then myReccco2.Close()
                myReccco2 = Nothing
                myReccco2 = New ADODB.Recordset
                myReccco2.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(transferout." & zz2 & ") as billtot from  transferout where invdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and " & zz2 & " < 0 and postinginaccount = true"
                If myReccco5.State = 1 Then myReccco5.Close()
                myReccco5 = Nothing
                myReccco5 = New ADODB.Recordset
                myReccco5.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and cashdiscountamount > 0 and postinginaccount = true"
                If myReccco4.State = 1 Then myReccco4.Close()
                myReccco4 = Nothing
                myReccco4 = New ADODB.Recordset
                myReccco4.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(wholesale." & zz2 & ") as billtot from  wholesale where invdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and " & zz2 & " < 0 "
                If myReccco6.State = 1 Then myReccco6.Close()
                myReccco6 = Nothing
                myReccco6 = New ADODB.Recordset
                myReccco6.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "# and cashdiscountamt > 0 and postinginaccount = true"
                If myReccco3.State = 1 Then myReccco3.Close()
                myReccco3 = Nothing
                myReccco3 = New ADODB.Recordset
                myReccco3.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                ' Credit sums map as follows: money to billt1, voucher to billt2, journal to
                ' billt6 via myReccco, footer to billt4 and mjournal to billt5. The order of the
                ' reads below depends on this mapping.
                cdtt22 = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco12.State = 1 Then myReccco12.Close()
                myReccco12 = Nothing
                myReccco12 = New ADODB.Recordset
                myReccco12.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco13.State = 1 Then myReccco13.Close()
                myReccco13 = Nothing
                myReccco13 = New ADODB.Recordset
                myReccco13.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco.State = 1 Then myReccco.Close()
                myReccco = Nothing
                myReccco = New ADODB.Recordset
                myReccco.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco15.State = 1 Then myReccco15.Close()
                myReccco15 = Nothing
                myReccco15 = New ADODB.Recordset
                myReccco15.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)

                cdtt22 = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(prdate, 4, 2) & "-" & Mid(prdate, 1, 2) & "-" & Mid(prdate, 7, 4) & "# and #" & Mid(prdtto, 4, 2) & "-" & Mid(prdtto, 1, 2) & "-" & Mid(prdtto, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
                If myReccco14.State = 1 Then myReccco14.Close()
                myReccco14 = Nothing
                myReccco14 = New ADODB.Recordset
                myReccco14.Open(cdtt22, clcon, CursorTypeEnum.adOpenStatic)


                ' As on the debit side, a Null sum falls back to a billl variable that is still 0,
                ' and a non-null sum is rounded to two decimals.
                If IsDBNull(myReccco12.Fields("mfromtot").Value) Then
                    billt1 = billl1
                Else
                    billt1 = Format(myReccco12.Fields("mfromtot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco13.Fields("vfromtot").Value) Then
                    billt2 = billl2
                Else
                    billt2 = Format(myReccco13.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco.Fields("vfromtot").Value) Then
                    billt6 = billl6
                Else
                    billt6 = Format(myReccco.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco15.Fields("vfromtot").Value) Then
                    billt4 = billl4
                Else
                    billt4 = Format(myReccco15.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(myReccco14.Fields("vfromtot").Value) Then
                    billt5 = billl5
                Else
                    billt5 = Format(myReccco14.Fields("vfromtot").Value, "########0.00")
                End If
            End If

            ' These six discount reads run for both DC values, each from the recordset that the
            ' chosen branch opened. The sale, wholesale and transferout sums become 0 when Null.
            If IsDBNull(myRecppf.Fields("billtot").Value) Then
                saledisc = 0
            Else
                saledisc = Format(myRecppf.Fields("billtot").Value, "##########0.00")
            End If

            If IsDBNull(myReccco6.Fields("billtot").Value) Then
                wholesaledisc = 0
            Else
                wholesaledisc = Format(myReccco6.Fields("billtot").Value, "#########0.00")
            End If

            If IsDBNull(myReccco5.Fields("billtot").Value) Then
                transferoutdisc = 0
            Else
                transferoutdisc = Format(myReccco5.Fields("billtot").Value, "#########0.00")
            End If

            ' x holds the credit discount sum, p the purchase sum and y the transferin sum. All
            ' three sit in the subtracted group of the total.
            If IsDBNull(myReccco3.Fields("billtot").Value) Then
                x = billl2
            Else
                x = Format(myReccco3.Fields("billtot").Value, "#########0.00")
            End If

            If IsDBNull(myReccco2.Fields("billtot").Value) Then
                p = billl3
            Else
                p = Format(myReccco2.Fields("billtot").Value, "#########0.00")
            End If

            If IsDBNull(myReccco4.Fields("billtot").Value) Then
                y = billl6
            Else
                y = Format(myReccco4.Fields("billtot").Value, "#########0.00")
            End If
            ' The billl variables are zero both before and after these assignments, so together
            ' with q, which is never assigned, their terms in the total contribute nothing.
            billl1 = 0
            billl4 = 0
            billl2 = 0
            billl5 = 0
            billl3 = 0
            billl6 = 0

            ' Worked case for DC 1: money debits 500, other detail sums Null, sale discounts 120,
            ' transferout 30, wholesale Null, credit -40, purchase -10, transferin Null. The total
            ' is 500 + 120 + 30 - (-40 - 10) = 700. For DC 2 with money credits 300, sale -20 and
            ' purchase 15, it is -20 - (300 + 15) = -335. Val converts each Double through its
            ' string form.
            closingtotalp = (Val(totp1) + Val(totp2) + Val(totp4) + Val(totp5) + Val(totp6) + Val(q) + Val(billl1) + Val(saledisc) + Val(wholesaledisc) + Val(transferoutdisc) - (Val(billt1) + Val(billt2) + Val(billt6) + Val(billt4) + Val(billt5) + Val(billl2) + Val(billl5) + Val(billl4) + Val(x) + Val(p) + Val(y)))


            If clcon.State = 1 Then clcon.Close() : clcon = Nothing

            ' Format returns text, so on this path the Object result is a string such as "700.00".
            ' Callers that need a number must convert it.
            ReturnDiscount = Format(closingtotalp, "########0.00")
        End If

    End Function
End Class
