' Computes a balance for one account group (acc) over the dates cdtt to cdtt2: the parties'
' opening balances, plus ledger debits and purchase-side rounding, minus ledger credits and
' sale-side rounding. One ADODB connection opened from constring serves every query. When the
' optional party and company recordsets are passed, clones of them are used instead of new
' queries. The party set only decides whether the work goes on, and the company row's yearfrom
' only decides an early return. Each SQL total is kept as text, turned back into a number with
' CDbl, and all are combined once at the end.
Imports ADODB
Imports System.Data.OleDb
Imports clsPmsErrorlogNet

Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' The result has three shapes. It is Nothing when acc has no parties, a Double when the
    ''' company year starts after cdtt2, and two-decimal text otherwise, so callers must handle all
    ''' three.
    ''' </summary>
    Public Function MR_INCOMEACNTOpng(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As Recordset = Nothing, Optional xMytablec11000 As Recordset = Nothing) As Object
        ' A failed open or query raises its error to the caller, so no balance built from the
        ' zeros set earlier is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        'this function can work where the difference amount in money & moneydetail etc is checked out
        'that is in money & moneydetail crtot will be equal to drtot
        Dim ipn As Object
        Dim iCrtot As Object
        Dim iDrtot As Object
        Dim sql As Object
        Dim litm As Object
        Dim itms As Object
        Dim i As Object
        Dim p As Object
        Dim rounoff As Object
        Dim sq11
        Dim sq12
        Dim sq13
        Dim sq14
        Dim sq15
        Dim sq16
        Dim sq17
        Dim sq18
        Dim sq19

        Dim iccod As Object
        Dim s1 As Object
        Dim s2 As Object
        Dim s3 As Object
        Dim s4 As Object
        Dim s5 As Object
        Dim sres
        Dim s7
        Dim opncol As Object
        Dim opntkn1 As Object, opntkn2 As Object, opntkn3 As Object, opntkn4 As Object, itm2 As Object
        Dim rmfromtot As Object, rmtotot As Object


        Dim errlog As New clsPmsErrorLog

        Dim newACNT As ADODB.Connection
        newACNT = New ADODB.Connection
        ' The connection opens before any check, so each exit below closes it, and a bad constring
        ' raises its error here.
        newACNT.Open(constring)

        Dim ENTRY1 As Date
        Dim ENTRY2 As Date
        Dim ac1 As Double
        Dim ac2 As Double

        Dim ac3 As Double
        Dim ac4 As Double
        Dim ac5 As Double

        Dim rysett As New ADODB.Recordset
        Dim rscmpny As New ADODB.Recordset

        Dim rysett11 As New ADODB.Recordset
        Dim rysett12 As New ADODB.Recordset
        Dim rysett13 As New ADODB.Recordset
        Dim rysett14 As New ADODB.Recordset
        Dim rysett15 As New ADODB.Recordset
        Dim rysett16 As New ADODB.Recordset
        Dim rysett17 As New ADODB.Recordset
        Dim rysett18 As New ADODB.Recordset
        Dim rysett19 As New ADODB.Recordset

        Dim rysett20 As New ADODB.Recordset
        Dim rysett21 As New ADODB.Recordset
        Dim rysett22 As New ADODB.Recordset
        Dim rysett23 As New ADODB.Recordset

        Dim rysett24 As New ADODB.Recordset
        Dim rysett25 As New ADODB.Recordset

        Dim rysett26 As New ADODB.Recordset
        Dim rysett27 As New ADODB.Recordset
        Dim rysett28 As New ADODB.Recordset
        Dim rysett29 As New ADODB.Recordset

        ac1 = 0
        ac2 = 0
        ac3 = 0
        ac4 = 0
        ac5 = 0
        Dim openingbal As Object
        Dim saleside As Object


        openingbal = 0
        saleside = 0

        ' A passed party recordset is cloned and then filtered, so the caller's own recordset
        ' keeps its filter while this copy narrows to acc.
        If Not IsNothing(xMytablep333) Then
            rysett26 = Nothing
            rysett26 = New Recordset
            rysett26 = xMytablep333.Clone 'pehle ye cheej by reff matcher thi ebhyab clone se karke kama dethe h
            rysett26.Filter = "ACCOUNTTYPE =" & acc
        Else
            ' acc is an Integer, so joining it into the SQL gives a plain numeric literal.
            sql = "select * from party where ACCOUNTTYPE=" & acc & " order by pname"
            rysett26 = Nothing
            rysett26 = New Recordset
            rysett26.Open(sql, newACNT, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' The company set is read only for yearfrom, taken from the row the recordset is on, its
        ' first row.
        If Not IsNothing(xMytablec11000) Then
            rscmpny = Nothing
            rscmpny = New Recordset
            rscmpny = xMytablec11000.Clone 'pehle ye cheej by reff matcher thi ebhyab clone se karke kama dethe h
        Else
            sql = "select * from company"
            rscmpny = Nothing
            rscmpny = New Recordset
            rscmpny.Open(sql, newACNT, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If

        ' An account group with no parties ends the call before any sum is built, and the function
        ' value is left as Nothing.
        If rysett26.RecordCount <= 0 Then
            If rysett26.State = 1 Then : rysett26.Close() : End If
            If rscmpny.State = 1 Then : rscmpny.Close() : End If
            If newACNT.State = 1 Then : newACNT.Close() : newACNT = Nothing : End If
            Exit Function
        End If



        Dim ttm As Object
        Dim tdt As Object
        ttm = cdtt2
        On Error Resume Next
        tdt = rscmpny.Fields("yearfrom").Value
        ' Error raising comes back straight away, so a failed query later on still reaches the
        ' caller.
        On Error GoTo 0

        ' The opening balance is summed in SQL over all parties of acc, as debit opening minus
        ' credit opening. It is taken from the party table directly, not from the party set above.
        sql = "select sum(dropening-cropening) as opng from party where accounttype=" & acc
        rysett28 = Nothing
        rysett28 = New Recordset
        rysett28.Open(sql, newACNT, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Converting with the invariant culture keeps the decimal point a dot, the only separator
        ' Val reads. In a comma culture, text such as 12,5 would come back from Val as 12.
        openingbal = Val(Convert.ToString(rysett28.Fields("opng").Value, System.Globalization.CultureInfo.InvariantCulture))

        If rysett28.State = 1 Then : rysett28.Close() : End If

        ' When the financial year begins after the end date, no movement is summed. The opening
        ' sum alone is returned, as an unformatted Double, and none of the bill or ledger queries
        ' run.
        If tdt > cdtt2 Then
            ac5 = openingbal
            If newACNT.State = 1 Then : newACNT.Close() : newACNT = Nothing : End If
            MR_INCOMEACNTOpng = ac5
            Exit Function
        End If

        ' From here tdt no longer holds yearfrom. It holds the range start from cdtt, so every sum
        ' below runs from cdtt and not from the year start.
        tdt = cdtt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        ttm = CDate(ttm).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        ' When acc is 15 or 8, the bill tables are summed on roundedoff.
        If (acc = 15) Then
            opncol = "roundedoff"
        End If
        If (acc = 8) Then
            opncol = "roundedoff"
        End If
        ' tdt and ttm are dd/MM/yyyy text whatever the culture, so positions 1-2, 4-5 and 7-10
        ' hold day, month and year. They are rearranged into an Access
        ' literal #mm-dd-yyyy#, which Access reads month first. Every date literal in this
        ' function relies on the same layout.
        opntkn1 = "select sum(purchase." + opncol + ") as billtot from  purchase where sdate between " + "#" + Mid(tdt, 4, 2) + "-" + Mid(tdt, 1, 2) + "-" + Mid(tdt, 7, 4) + "#" + " and " + "#" + Mid(ttm, 4, 2) + "-" + Mid(ttm, 1, 2) + "-" + Mid(ttm, 7, 4) + "# "
        ' Transfers in and credit notes count only when postinginaccount is true, while purchases
        ' count whatever that flag says.
        opntkn2 = "select sum(transferin." + opncol + ") as billtot from  transferin where sdate between " + "#" + Mid(tdt, 4, 2) + "-" + Mid(tdt, 1, 2) + "-" + Mid(tdt, 7, 4) + "#" + " and " + "#" + Mid(ttm, 4, 2) + "-" + Mid(ttm, 1, 2) + "-" + Mid(ttm, 7, 4) + "# and postinginaccount = true"
        opntkn3 = "select sum(credit." + opncol + ") as billtot from credit where creditdate between " + "#" + Mid(tdt, 4, 2) + "-" + Mid(tdt, 1, 2) + "-" + Mid(tdt, 7, 4) + "#" + " and " + "#" + Mid(ttm, 4, 2) + "-" + Mid(ttm, 1, 2) + "-" + Mid(ttm, 7, 4) + "# and postinginaccount = true"

        ' Each inner query gives one sum row, which is null when no row matches, and the outer sum
        ' skips those nulls. Union all keeps equal subtotals, for example two sources both at
        ' 50.00, which a plain union would merge into a single 50.00.
        sql = "select sum(billtot) as billtot2 from (" & opntkn1 & " union all " & opntkn2 & " union all " & opntkn3 & ")"

        If rysett22.State = 1 Then : rysett22.Close() : End If
        rysett22 = Nothing
        rysett22 = New Recordset
        rysett22.Open(sql, newACNT, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        ' The sale side mirrors the purchase side: transfers out and debit notes need
        ' postinginaccount true, while sales and wholesale bills always count.
        opntkn1 = "select sum(sale." + opncol + ") as billtot from  sale where invdate between " + "#" + Mid(tdt, 4, 2) + "-" + Mid(tdt, 1, 2) + "-" + Mid(tdt, 7, 4) + "#" + " and " + "#" + Mid(ttm, 4, 2) + "-" + Mid(ttm, 1, 2) + "-" + Mid(ttm, 7, 4) + "# "
        opntkn2 = "select sum(transferout." + opncol + ") as billtot from  transferout where invdate between " + "#" + Mid(tdt, 4, 2) + "-" + Mid(tdt, 1, 2) + "-" + Mid(tdt, 7, 4) + "#" + " and " + "#" + Mid(ttm, 4, 2) + "-" + Mid(ttm, 1, 2) + "-" + Mid(ttm, 7, 4) + "# and postinginaccount = true"
        opntkn3 = "select sum(wholesale." + opncol + ") as billtot from  wholesale where invdate between " + "#" + Mid(tdt, 4, 2) + "-" + Mid(tdt, 1, 2) + "-" + Mid(tdt, 7, 4) + "#" + " and " + "#" + Mid(ttm, 4, 2) + "-" + Mid(ttm, 1, 2) + "-" + Mid(ttm, 7, 4) + "#"
        opntkn4 = "select sum(debit." + opncol + ") as billtot from  debit where creditdate between " + "#" + Mid(tdt, 4, 2) + "-" + Mid(tdt, 1, 2) + "-" + Mid(tdt, 7, 4) + "#" + " and " + "#" + Mid(ttm, 4, 2) + "-" + Mid(ttm, 1, 2) + "-" + Mid(ttm, 7, 4) + "# and postinginaccount = true"

        ' Four sources feed the sale-side total, and the result is subtracted at the end, while
        ' the purchase-side total is added.
        sql = "select sum(billtot) as billtot2 from (" & opntkn1 & " union all " & opntkn2 & " union all " & opntkn3 & " union all " & opntkn4 & ")"

        If rysett23.State = 1 Then : rysett23.Close() : End If
        rysett23 = Nothing
        rysett23 = New Recordset
        rysett23.Open(sql, newACNT, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        ' A null overall sum means no matching bills in the range and becomes 0. Otherwise Format
        ' rounds the value to two decimals and keeps it as text until the final CDbl.
        If IsDBNull(rysett22.Fields("billtot2").Value) Then
            rounoff = 0
        Else
            rounoff = Format(rysett22.Fields("billtot2").Value, "##########0.00")
        End If

        If IsDBNull(rysett23.Fields("billtot2").Value) Then
            saleside = 0
        Else
            saleside = Format(rysett23.Fields("billtot2").Value, "#########0.00")
        End If

        sq11 = 0
        sq12 = 0
        sq13 = 0
        sq14 = 0

        ' Ledger credits come from the money, voucher, journal and mjournal details plus
        ' footerdetail. The joins are left joins, but the where test on groupaccount.groupaccno
        ' drops rows whose party or group is missing, so only parties in group acc count. Str puts
        ' a space before a positive number, and LTrim removes it.
        opntkn1 = "select sum(moneydetail.cramount) as mfromtot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        opntkn2 = "select sum(voucherdetail.cramount) as mfromtot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        opntkn3 = "select sum(journaldetail.cramount) as mfromtot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        opntkn4 = "select sum(mjournaldetail.cramount) as mfromtot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        itm2 = "select sum(footerdetail.cramount) as mfromtot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))

        ' The five credit subtotals are added in the same null-skipping union all form as the bill
        ' totals.
        sql = "select sum(mfromtot) as mfromtot2 from (" & opntkn1 & " union all " & opntkn2 & " union all " & opntkn3 & " union all " & opntkn4 & " union all " & itm2 & ")"

        If rysett11.State = 1 Then : rysett11.Close() : End If
        rysett11 = Nothing
        rysett11 = New Recordset
        rysett11.Open(sql, newACNT, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' The same five sources are queried again, this time summing dramount for the debit side
        ' of the ledger.
        opntkn1 = "select sum(moneydetail.dramount) as mtotot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        opntkn2 = "select sum(voucherdetail.dramount) as mtotot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        opntkn3 = "select sum(journaldetail.dramount) as mtotot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        opntkn4 = "select sum(mjournaldetail.dramount) as mtotot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
        itm2 = "select sum(footerdetail.dramount) as mtotot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where footerdetail.mdate between #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and #" & Mid(ttm, 4, 2) & "-" & Mid(ttm, 1, 2) & "-" & Mid(ttm, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))

        sql = "select sum(mtotot) as mtotot2 from (" & opntkn1 & " union all " & opntkn2 & " union all " & opntkn3 & " union all " & opntkn4 & " union all " & itm2 & ")"

        If rysett12.State = 1 Then : rysett12.Close() : End If
        rysett12 = Nothing
        rysett12 = New Recordset
        rysett12.Open(sql, newACNT, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Null ledger sums, meaning no entries for the group in the range, become 0 so the final
        ' arithmetic still works.
        If IsDBNull(rysett11.Fields("mfromtot2").Value) Then
            rmfromtot = 0
        Else
            rmfromtot = Format(rysett11.Fields("mfromtot2").Value, "##########0.00")
        End If

        If IsDBNull(rysett12.Fields("mtotot2").Value) Then
            rmtotot = 0
        Else
            rmtotot = Format(rysett12.Fields("mtotot2").Value, "##########0.00")
        End If

        ' Debits, opening balance and purchase-side rounding add; credits and sale-side rounding
        ' subtract. For example, opening 100, debits 500, rounoff 0.30, credits 200 and saleside
        ' 0.50 give 100 + 500 + 0.30 - 200 - 0.50 = 399.80.
        ac5 = CDbl(rmtotot) + CDbl(openingbal) + CDbl(rounoff) - (CDbl(rmfromtot) + CDbl(saleside))

        ' Every recordset opened or cloned on the way is closed before the connection, so nothing
        ' stays open after a normal return.
        If rysett11.State = 1 Then : rysett11.Close() : End If
        If rysett12.State = 1 Then : rysett12.Close() : End If
        If rysett23.State = 1 Then : rysett23.Close() : End If
        If rysett22.State = 1 Then : rysett22.Close() : End If

        If rysett26.State = 1 Then : rysett26.Close() : End If
        If rscmpny.State = 1 Then : rscmpny.Close() : End If

        If newACNT.State = 1 Then : newACNT.Close() : newACNT = Nothing : End If

        ' Format rounds to two decimals and returns text, so the balance 399.8 comes back as
        ' "399.80" rather than as a number.
        MR_INCOMEACNTOpng = Format(ac5, "#########0.00")

    End Function


End Class
