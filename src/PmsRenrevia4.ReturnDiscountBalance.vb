' Works out one party's running balance up to an end date: opening balance, then debits minus
' credits from the money, voucher, journal, footer and mjournal detail tables, plus cash-discount
' totals from sale, wholesale, transferout, purchase, transferin and credit. Callers can pass
' pre-loaded party and company recordsets; otherwise both are read over the connection opened from
' constring. The company's yearfrom decides whether the range is needed at all. Each total is a
' single-row SUM query, read with a DBNull-to-zero guard and rounded to two decimals. The result
' comes back as a two-decimal string.
Imports ADODB
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' acc is the party's pcode, and cdtt to cdtt2 is the date range. There is no As clause, so the
    ''' return type is Object. It holds a formatted string on the normal paths, and nothing is
    ''' assigned when the party is not found.
    ''' </summary>
    Public Function ReturnDiscountBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional ByVal constring As String = "")
        ' Any failing statement is skipped and execution carries on at the next one, so a query
        ' that does not open still lets the function reach its return.
        On Error Resume Next
        Dim cnz As New ADODB.Connection
        ' Every query below runs on this one connection, including the party and company reads
        ' when no recordsets are passed.
        cnz.Open(constring)
        Dim gdate22 As Date, gvsDate As Date
        Dim rs3 As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        Dim rsmoneydetail As New ADODB.Recordset
        Dim rsvoucher As New ADODB.Recordset
        Dim rsvoucher2 As New ADODB.Recordset
        Dim rsjournal As New ADODB.Recordset
        Dim rsjournal2 As New ADODB.Recordset
        Dim rsmjournal As New ADODB.Recordset
        Dim rscommision As New ADODB.Recordset
        Dim rsfooter As New ADODB.Recordset
        Dim rsfooter2 As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim rscompany As New ADODB.Recordset
        Dim rsout2cashdisc As New ADODB.Recordset
        Dim rsout2adischarge As New ADODB.Recordset
        Dim rspurcashdisc As New ADODB.Recordset
        Dim rsincashdisc As New ADODB.Recordset
        Dim rsinoutcashdisc As New ADODB.Recordset
        ' querystr is reused for each query. Each recordset is closed if open, replaced with a new
        ' instance and then reopened.
        Dim querystr As String, cropeningbal As Double
        Dim rsbill7 As New ADODB.Recordset
        Dim rsbill5 As New ADODB.Recordset
        Dim fdrpbillot3 As Double, fcrpbillot3 As Double, fdrpbillot4 As Double, fcrpbillot4 As Double
        Dim moneycr As Double, moneydr As Double, vouchercr As Double, footerdr As Double
        Dim d11title As String
        Dim ftotal As Double
        ' The rsiof* and rso* fields are set to zero below and never assigned a query result, so
        ' they add nothing to the final formula.
        Dim rssaledisc As Double, rswholesaledisc As Double, rspurchasedisc As Double, rscoutout2cashdisc As Double, rspurgodpluschal As Double, rsreturngodpluschal As Double
        Dim rsiofsale As Double, rsiofsreturn As Double, rsiofpurchase As Double, rsiofpreturn As Double, rsoaddcharge As Double, rsoadischarge As Double
        Dim NewBal As Double, Rsopening As Double, rsreturn As Double, rsopeningdebit As Double, rsopeningcredit As Double
        NewBal = 0
        Rsopening = 0
        rsreturn = 0
        rsopeningdebit = 0
        rsopeningcredit = 0
        rssaledisc = 0
        If Not IsNothing(xMytablep333) Then
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            rsparty = xMytablep333.Clone
            ' The pcode filter is applied to the clone, not to xMytablep333 itself, so the
            ' caller's recordset keeps its own filter.
            rsparty.Filter = "pcode =" & acc
        Else
            querystr = "select * from party where pcode=" & acc & " order by pname"
            If rsparty.State = 1 Then rsparty.Close()
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' Cursor type 3 is a static cursor, which gives a real RecordCount for the not-found
            ' check further down.
            rsparty.Open(querystr, cnz, 3)
        End If
        If Not IsNothing(xMytablec11000) Then
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            ' Only the first row's yearfrom is read later, so this clone is used without a filter.
            rscompany = xMytablec11000.Clone
        Else
            If rscompany.State = 1 Then rscompany.Close()
            querystr = "select * from company"
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany.Open(querystr, cnz, 3)
        End If
        ' With no matching party the function returns without assigning a value.
        If rsparty.RecordCount <= 0 Then
            Exit Function
        End If
        gvsDate = rscompany.Fields("yearfrom").Value
        gdate22 = cdtt2
        ' The opening balance is stored as debit minus credit. For example, dropening 500 and
        ' cropening 200 give 300, and a negative value means a credit opening.
        rsopeningdebit = rsparty.Fields("dropening").Value - rsparty.Fields("cropening").Value
        ' When the financial year starts after the end date, no transactions can count, so the
        ' opening balance alone is returned.
        If gvsDate > cdtt2 Then
            NewBal = rsopeningdebit
            If cnz.State = 1 Then
                cnz.Close()
                cnz = Nothing
            End If
            ReturnDiscountBalance = NewBal
            Exit Function
        End If
        ' From here on, gvsDate is the range start. It is only compared with yearfrom before this
        ' point.
        gvsDate = cdtt
        ' Only account 9 sets the column name that the sale, transferout and wholesale sums use.
        If acc = 9 Then d11title = "cashdiscount"
        ' Each Date is turned into text and its characters 4–5, 1–2 and 7–10 are laid out as
        ' month-day-year inside # delimiters. This assumes the text form is dd/mm/yyyy with
        ' two-digit parts. Like the other document sums here, this one is not filtered by pcode.
        querystr = "select sum(sale." & d11title & ") as billtot from  sale where invdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "# "
        If rsout2cashdisc.State = 1 Then rsout2cashdisc.Close()
        rsout2cashdisc = Nothing
        rsout2cashdisc = New ADODB.Recordset
        rsout2cashdisc.Open(querystr, cnz, 3)
        ' The purchase cash-discount total later goes on the credit side, as rspurchasedisc.
        querystr = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "# "
        If rsout2adischarge.State = 1 Then rsout2adischarge.Close()
        rsout2adischarge = Nothing
        rsout2adischarge = New ADODB.Recordset
        rsout2adischarge.Open(querystr, cnz, 3)
        'another discount
        querystr = "select sum(transferout." & d11title & ") as billtot from  transferout where invdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "# and postinginaccount = true"
        ' This recordset holds the transferout sum, counting only rows with postinginaccount =
        ' true. It goes on the debit side as rspurgodpluschal.
        If rspurcashdisc.State = 1 Then rspurcashdisc.Close()
        rspurcashdisc = Nothing
        rspurcashdisc = New ADODB.Recordset
        rspurcashdisc.Open(querystr, cnz, 3)
        ' The transferin cash-discount total, for posted rows only, later goes on the credit side
        ' as rscoutout2cashdisc.
        querystr = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "# and postinginaccount = true"
        If rsincashdisc.State = 1 Then rsincashdisc.Close()
        rsincashdisc = Nothing
        rsincashdisc = New ADODB.Recordset
        rsincashdisc.Open(querystr, cnz, 3)
        ' The wholesale sum has no posting filter. It goes on the debit side as rswholesaledisc.
        querystr = "select sum(wholesale." & d11title & ") as billtot from  wholesale where invdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#"
        If rsinoutcashdisc.State = 1 Then rsinoutcashdisc.Close()
        rsinoutcashdisc = Nothing
        rsinoutcashdisc = New ADODB.Recordset
        rsinoutcashdisc.Open(querystr, cnz, 3)
        ' The credit-note cash discount, for posted rows only, goes on the credit side as
        ' rsreturngodpluschal.
        querystr = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "# and postinginaccount = true"
        If rscommision.State = 1 Then rscommision.Close()
        rscommision = Nothing
        rscommision = New ADODB.Recordset
        rscommision.Open(querystr, cnz, 3)
        ' SUM over no rows gives DBNull, so it is mapped to 0. Otherwise Format followed by CDbl
        ' rounds to two decimals, for example 12.3456 → "12.35" → 12.35.
        If IsDBNull(rsout2cashdisc.Fields("billtot").Value) Then rssaledisc = 0 _
            Else rssaledisc = CDbl(Format(rsout2cashdisc.Fields("billtot").Value, "#########0.00"))
        If IsDBNull(rsinoutcashdisc.Fields("billtot").Value) Then rswholesaledisc = 0 _
            Else rswholesaledisc = CDbl(Format(rsinoutcashdisc.Fields("billtot").Value, "#########0.00"))
        If IsDBNull(rspurcashdisc.Fields("billtot").Value) Then rspurgodpluschal = 0 _
            Else rspurgodpluschal = CDbl(Format(rspurcashdisc.Fields("billtot").Value, "##########0.00"))
        If IsDBNull(rscommision.Fields("billtot").Value) Then rsreturngodpluschal = 0 _
            Else rsreturngodpluschal = CDbl(Format(rscommision.Fields("billtot").Value, "##########0.00"))
        If IsDBNull(rsout2adischarge.Fields("billtot").Value) Then rspurchasedisc = 0 _
            Else rspurchasedisc = CDbl(Format(rsout2adischarge.Fields("billtot").Value, "#########0.00"))
        If IsDBNull(rsincashdisc.Fields("billtot").Value) Then rscoutout2cashdisc = 0 _
            Else rscoutout2cashdisc = CDbl(Format(rsincashdisc.Fields("billtot").Value, "#########0.00"))
        ' These stay zero. They keep their slots in the NewBal expression without affecting it.
        rsiofsale = 0
        rsiofsreturn = 0
        rsiofpurchase = 0
        rsiofpreturn = 0
        rsoaddcharge = 0
        rsoadischarge = 0
        'rsbill7 opening amount
        querystr = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        ' rsbill7 receives the money credits for this party. The date range is applied to the
        ' money header through its mno and the pcode to the detail rows.
        If rsbill7.State = 1 Then rsbill7.Close()
        rsbill7 = Nothing
        rsbill7 = New ADODB.Recordset
        rsbill7.Open(querystr, cnz, 3)
        ' rsbill5 holds the matching money debits, read later as moneydr.
        querystr = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsbill5.State = 1 Then rsbill5.Close()
        rsbill5 = Nothing
        rsbill5 = New ADODB.Recordset
        rsbill5.Open(querystr, cnz, 3)
        ' Voucher credits give vouchercr, using the same header-range and detail-pcode pattern.
        querystr = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsvoucher.State = 1 Then rsvoucher.Close()
        rsvoucher = Nothing
        rsvoucher = New ADODB.Recordset
        rsvoucher.Open(querystr, cnz, 3)
        ' Voucher debits are read into ftotal, which joins the debit side.
        querystr = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsvoucher2.State = 1 Then rsvoucher2.Close()
        rsvoucher2 = Nothing
        rsvoucher2 = New ADODB.Recordset
        rsvoucher2.Open(querystr, cnz, 3)
        ' Despite its name, rsmoneydetail here holds journal credits, read later as fcrpbillot4.
        querystr = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsmoneydetail.State = 1 Then rsmoneydetail.Close()
        rsmoneydetail = Nothing
        rsmoneydetail = New ADODB.Recordset
        rsmoneydetail.Open(querystr, cnz, 3)
        ' rsjournal holds journal debits, read later as fdrpbillot3.
        querystr = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsjournal.State = 1 Then rsjournal.Close()
        rsjournal = Nothing
        rsjournal = New ADODB.Recordset
        rsjournal.Open(querystr, cnz, 3)
        ' The footer sums restrict mno through footerdetail's own mdate rather than a separate
        ' header table. Credits become cropeningbal.
        querystr = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsfooter.State = 1 Then rsfooter.Close()
        rsfooter = Nothing
        rsfooter = New ADODB.Recordset
        rsfooter.Open(querystr, cnz, 3)
        ' Footer debits become footerdr.
        querystr = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsfooter2.State = 1 Then rsfooter2.Close()
        rsfooter2 = Nothing
        rsfooter2 = New ADODB.Recordset
        rsfooter2.Open(querystr, cnz, 3)
        ' rsmjournal holds mjournal credits, read later as fcrpbillot3.
        querystr = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsmjournal.State = 1 Then rsmjournal.Close()
        rsmjournal = Nothing
        rsmjournal = New ADODB.Recordset
        rsmjournal.Open(querystr, cnz, 3)
        ' rsjournal2 holds mjournal debits, read later as fdrpbillot4.
        querystr = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Mid(gvsDate, 4, 2) & "-" & Mid(gvsDate, 1, 2) & "-" & Mid(gvsDate, 7, 4) & "#" & " and #" & Mid(gdate22, 4, 2) & "-" & Mid(gdate22, 1, 2) & "-" & Mid(gdate22, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If rsjournal2.State = 1 Then rsjournal2.Close()
        rsjournal2 = Nothing
        rsjournal2 = New ADODB.Recordset
        rsjournal2.Open(querystr, cnz, 3)
        ' Each detail total uses the same DBNull guard and two-decimal rounding. Any table with no
        ' rows for the party in the range contributes 0.
        If IsDBNull(rsbill7.Fields("mfromtot").Value) Then moneycr = 0 _
            Else moneycr = CDbl(Format(rsbill7.Fields("mfromtot").Value, "#########0.00"))
        If IsDBNull(rsvoucher.Fields("vfromtot").Value) Then vouchercr = 0 _
            Else vouchercr = CDbl(Format(rsvoucher.Fields("vfromtot").Value, "##########0.00"))
        If IsDBNull(rsbill5.Fields("mtotot").Value) Then moneydr = 0 _
            Else moneydr = CDbl(Format(rsbill5.Fields("mtotot").Value, "#########0.00"))
        If IsDBNull(rsvoucher2.Fields("vtotot").Value) Then ftotal = 0 _
            Else ftotal = CDbl(Format(rsvoucher2.Fields("vtotot").Value, "#########0.00"))
        ' fcrpbillot4 carries journal credits, from the recordset named rsmoneydetail.
        If IsDBNull(rsmoneydetail.Fields("vfromtot").Value) Then fcrpbillot4 = 0 _
            Else fcrpbillot4 = CDbl(Format(rsmoneydetail.Fields("vfromtot").Value, "#########0.00"))
        If IsDBNull(rsjournal.Fields("vtotot").Value) Then fdrpbillot3 = 0 _
            Else fdrpbillot3 = CDbl(Format(rsjournal.Fields("vtotot").Value, "#########0.00"))
        ' cropeningbal carries footer credits, not an opening figure, and goes on the credit side.
        If IsDBNull(rsfooter.Fields("vfromtot").Value) Then cropeningbal = 0 _
            Else cropeningbal = CDbl(Format(rsfooter.Fields("vfromtot").Value, "########0.00"))
        If IsDBNull(rsfooter2.Fields("vtotot").Value) Then footerdr = 0 _
            Else footerdr = CDbl(Format(rsfooter2.Fields("vtotot").Value, "#########0.00"))
        If IsDBNull(rsmjournal.Fields("vfromtot").Value) Then fcrpbillot3 = 0 _
            Else fcrpbillot3 = CDbl(Format(rsmjournal.Fields("vfromtot").Value, "#########0.00"))
        ' After this read, every detail total is in place for the balance expression below.
        If IsDBNull(rsjournal2.Fields("vtotot").Value) Then fdrpbillot4 = 0 _
          Else fdrpbillot4 = CDbl(Format(rsjournal2.Fields("vtotot").Value, "#########0.00"))
        '***********new calculation amount start*************
        NewBal = (Val(moneydr) + Val(ftotal) + Val(fdrpbillot3) + Val(footerdr) + Val(fdrpbillot4) + Val(rsopeningdebit) + Val(rsiofsale) + Val(rssaledisc) + Val(rswholesaledisc) + Val(rspurgodpluschal)) - _
               (Val(moneycr) + Val(vouchercr) + Val(fcrpbillot4) + Val(cropeningbal) + Val(fcrpbillot3) + Val(rsiofpurchase) + Val(rsiofpreturn) + Val(rsiofsreturn) + Val(rsreturngodpluschal) + Val(rspurchasedisc) + Val(rscoutout2cashdisc))
        '***********new calculation amount end hree*************
        If cnz.State = 1 Then
            ' The connection is closed only on this path and on the early yearfrom return.
            cnz.Close()
            cnz = Nothing
        End If
        ' NewBal is the debits minus the credits. The debits are the money, voucher, journal,
        ' footer and mjournal debits, the opening balance, and the sale, wholesale and transferout
        ' sums. The credits are the matching detail credits and the credit, purchase and
        ' transferin sums. For example, debits of 1000 and credits of 250 give 750, which comes
        ' back as the string "750.00" with no thousands separator.
        ReturnDiscountBalance = Format(NewBal, "#########0.00")
    End Function
End Class
