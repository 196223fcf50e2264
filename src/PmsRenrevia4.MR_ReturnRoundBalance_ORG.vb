' Computes an account's balance up to an end date from an ADO ledger database. It reads the
' account's opening debit and credit from the party table and the year start from the company
' table. It then sums document and ledger-detail amounts dated between the two given dates. The
' party and company rows come either from recordsets the caller passes in, which are cloned, or
' from fresh queries on a connection opened from the given string. Each SQL sum becomes a
' two-decimal string, or 0 when it is NULL, and the sums are combined as debits minus credits. The
' connection is closed before each return.
Option Strict Off
Option Explicit On
Imports ADODB
Imports ADODB.CursorTypeEnum
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The result is declared without a type, so it is Object, and the three exit paths give
    ''' different kinds. With no party row it is Nothing. When the year start falls after cdtt2 it
    ''' is the opening balance as a Double. Otherwise it is a two-decimal string. cdtt and cdtt2
    ''' bound every date range below, and both ends are included.
    ''' </summary>
    Public Function MR_ReturnRoundBalance_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A failing statement raises its error to the caller, so no balance built from partial
        ' sums is returned in its place. A missing company row or a NULL opening is skipped.
        On Error GoTo 0
        ' The totals are Object so each can hold either the integer 0 or the string that Format
        ' returns. CDbl in the final sum accepts both forms.
        Dim strsql As Object
        Dim stm As Object
        Dim purchaseamt As Object
        Dim wholesaleamt As Object
        Dim creditamt As Object
        Dim debitamt As Object
        Dim troutamt As Object
        Dim trouttot As Object
        Dim trintot As Object
        Dim extradr1, extradr2, extracr1, extracr2 As Object
        Dim mfromtot, vfromtot, mtotot, vtotot, vftot, vfromtot1, vfromtot2, vtotot1, vtotot2, vttot As Object
        Dim errlog As New clsPmsErrorLog
        Dim scnn As New ADODB.Connection
        ' The connection is opened before any check, so each return path below has to close it
        ' itself.
        scnn.Open(constring)
        Dim dt1 As Date
        Dim dt2 As Date
        Dim uptodate As Double
        Dim totsale As Double
        Dim tottrin As Double
        Dim tottrout As Double
        Dim totws As Double
        Dim mtot13 As New ADODB.Recordset
        Dim mtot14 As New ADODB.Recordset
        Dim mtot15 As New ADODB.Recordset
        Dim mtot16 As New ADODB.Recordset
        Dim mtot17 As New ADODB.Recordset
        Dim mtot18 As New ADODB.Recordset
        Dim mtot18a As New ADODB.Recordset
        Dim mtot11 As New ADODB.Recordset
        Dim mtot12 As New ADODB.Recordset
        Dim mtot9 As New ADODB.Recordset
        Dim mtot10 As New ADODB.Recordset
        Dim mtot5 As New ADODB.Recordset
        Dim mtot6 As New ADODB.Recordset
        Dim mtot7 As New ADODB.Recordset
        Dim mtot8 As New ADODB.Recordset
        Dim mtot19 As New ADODB.Recordset
        Dim mtot20 As New ADODB.Recordset
        Dim mtot21 As New ADODB.Recordset
        Dim mtot22 As New ADODB.Recordset
        Dim mtot23 As New ADODB.Recordset
        totsale = 0
        tottrin = 0
        tottrout = 0
        totws = 0
        uptodate = 0
        Dim saleamt As Object = 0
        Dim openingbal As Object = 0
        ' With a cached party table, Clone gives a separate cursor over the caller's rows. Filter
        ' then keeps only rows whose pcode equals acc, so the RecordCount test below counts just
        ' this account.
        If Not IsNothing(xMytablep333) Then
            mtot23 = Nothing
            mtot23 = New ADODB.Recordset
            mtot23 = xMytablep333.Clone
            mtot23.Filter = "pcode =" & acc
        Else
            ' The static cursor lets RecordCount report the real row count instead of -1, which
            ' the empty-account test depends on.
            strsql = "select * from party where pcode=" & acc & " order by pname"
            mtot23 = Nothing
            mtot23 = New ADODB.Recordset
            mtot23.Open(strsql, scnn, adOpenStatic)
        End If
        ' The company cache is cloned without a filter, and only the current row's yearfrom is
        ' read from it.
        If Not IsNothing(xMytablec11000) Then
            mtot22 = Nothing
            mtot22 = New ADODB.Recordset
            mtot22 = xMytablec11000.Clone
        Else
            strsql = "select * from company"
            mtot22 = Nothing
            mtot22 = New ADODB.Recordset
            mtot22.Open(strsql, scnn, adOpenStatic)
        End If
        ' No party row: the function's own name is returned, and since it was never assigned the
        ' caller gets Nothing.
        If mtot23.RecordCount <= 0 Then
            If scnn.State = 1 Then
                scnn.Close()
                scnn = Nothing
            End If
            Return MR_ReturnRoundBalance_ORG
        End If
        dt2 = cdtt2
        ' If these reads fail, dt1 keeps the minimum Date and openingbal stays 0. The year-start
        ' test below is then false, and the full calculation runs.
        On Error Resume Next
        dt1 = mtot22.Fields("yearfrom").Value
        openingbal = mtot23.Fields("dropening").Value - mtot23.Fields("cropening").Value
        On Error GoTo 0
        ' Example: yearfrom 1 April 2024 with cdtt2 31 March 2024 puts the whole range before the
        ' year. No sums are queried, and the opening balance alone is returned.
        If dt1 > cdtt2 Then
            uptodate = openingbal
            If scnn.State = 1 Then
                scnn.Close()
                scnn = Nothing
            End If
            Return uptodate
        End If
        ' The year start is only used for the test above. The summing range runs from cdtt to
        ' cdtt2.
        dt1 = cdtt
        ' For account 8 the column summed in each document table is roundedoff.
        If acc = 8 Then stm = "roundedoff"
        ' The dates are written in the #mm-dd-yyyy# literal form, whatever the culture. For
        ' example, 5 March 2024 becomes #03-05-2024#. BETWEEN includes both end dates. These document-table sums are not
        ' filtered by account.
        strsql = "select sum(sale." + stm + ") as billtot from  sale where invdate between " + "#" + Format(dt1, "MM-dd-yyyy") + "#" + " and " + "#" + Format(dt2, "MM-dd-yyyy") + "# "
        mtot21 = Nothing
        mtot21 = New ADODB.Recordset
        mtot21.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(purchase." + stm + ") as billtot from  purchase where sdate between " + "#" + Format(dt1, "MM-dd-yyyy") + "#" + " and " + "#" + Format(dt2, "MM-dd-yyyy") + "# "
        mtot20 = Nothing
        mtot20 = New ADODB.Recordset
        mtot20.Open(strsql, scnn, adOpenStatic)
        ' Transfer, credit-note and debit-note sums count only rows with postinginaccount true.
        ' Sale, purchase and wholesale rows have no such condition.
        strsql = "select sum(transferout." + stm + ") as billtot from  transferout where invdate between " + "#" + Format(dt1, "MM-dd-yyyy") + "#" + " and " + "#" + Format(dt2, "MM-dd-yyyy") + "# and postinginaccount = true"
        mtot18a = Nothing
        mtot18a = New ADODB.Recordset
        mtot18a.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(transferin." + stm + ") as billtot from  transferin where sdate between " + "#" + Format(dt1, "MM-dd-yyyy") + "#" + " and " + "#" + Format(dt2, "MM-dd-yyyy") + "# and postinginaccount = true"
        mtot18 = Nothing
        mtot18 = New ADODB.Recordset
        mtot18.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(wholesale." + stm + ") as billtot from  wholesale where invdate between " + "#" + Format(dt1, "MM-dd-yyyy") + "#" + " and " + "#" + Format(dt2, "MM-dd-yyyy") + "#"
        mtot17 = Nothing
        mtot17 = New ADODB.Recordset
        mtot17.Open(strsql, scnn, adOpenStatic)
        If acc = 8 Then stm = "roundedoff"
        strsql = "select sum(credit." + stm + ") as purtot from credit where creditdate between " + "#" + Format(dt1, "MM-dd-yyyy") + "#" + " and " + "#" + Format(dt2, "MM-dd-yyyy") + "# and postinginaccount = true"
        mtot16 = Nothing
        mtot16 = New ADODB.Recordset
        mtot16.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(debit." + stm + ") as purtot from  debit where creditdate between " + "#" + Format(dt1, "MM-dd-yyyy") + "#" + " and " + "#" + Format(dt2, "MM-dd-yyyy") + "# and postinginaccount = true"
        mtot15 = Nothing
        mtot15 = New ADODB.Recordset
        mtot15.Open(strsql, scnn, adOpenStatic)
        ' Each aggregate query returns one row, and SUM over no matching rows yields NULL, which
        ' is mapped to 0. A non-NULL sum is rounded by Format into a two-decimal string, so
        ' 1234.567 becomes "1234.57".
        If IsDBNull(mtot21.Fields("billtot").Value) Then
            saleamt = 0
        Else
            saleamt = Format(mtot21.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(mtot20.Fields("billtot").Value) Then
            purchaseamt = 0
        Else
            purchaseamt = Format(mtot20.Fields("billtot").Value, "##########0.00")
        End If
        wholesaleamt = 0
        If IsDBNull(mtot17.Fields("billtot").Value) Then
            wholesaleamt = 0
        Else
            wholesaleamt = Format(mtot17.Fields("billtot").Value, "#########0.00")
        End If
        creditamt = 0
        If IsDBNull(mtot16.Fields("purtot").Value) Then
            creditamt = 0
        Else
            creditamt = Format(mtot16.Fields("purtot").Value, "##########0.00")
        End If
        debitamt = 0
        If IsDBNull(mtot15.Fields("purtot").Value) Then
            debitamt = 0
        Else
            debitamt = Format(mtot15.Fields("purtot").Value, "##########0.00")
        End If
        ' The transfer-out sum goes into trouttot, while troutamt stays 0. Both are on the credit
        ' side of the final total.
        troutamt = 0
        If IsDBNull(mtot18a.Fields("billtot").Value) Then
            trouttot = 0
        Else
            trouttot = Format(mtot18a.Fields("billtot").Value, "##########0.00")

        End If
        If IsDBNull(mtot18.Fields("billtot").Value) Then
            trintot = 0
        Else
            trintot = Format(mtot18.Fields("billtot").Value, "#########0.00")
        End If
        extradr1 = 0
        extradr2 = 0
        extracr1 = 0
        extracr2 = 0
        ' Unlike the document sums, the detail sums are limited to this account by pcode. They are
        ' limited to the date range through the header table's mno. Str puts a leading space
        ' before a positive number and LTrim removes it, so acc 8 gives " 8" and then "8".
        strsql = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot14 = Nothing
        mtot14 = New ADODB.Recordset
        mtot14.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot13 = Nothing
        mtot13 = New ADODB.Recordset
        mtot13.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot12 = Nothing
        mtot12 = New ADODB.Recordset
        mtot12.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot11 = Nothing
        mtot11 = New ADODB.Recordset
        mtot11.Open(strsql, scnn, adOpenStatic)
        ' The journal, mjournal and footer queries reuse the aliases vfromtot and vtotot, so the
        ' reads below tell them apart only by which recordset they use.
        strsql = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot10 = Nothing
        mtot10 = New ADODB.Recordset
        mtot10.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot9 = Nothing
        mtot9 = New ADODB.Recordset
        mtot9.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot8 = Nothing
        mtot8 = New ADODB.Recordset
        mtot8.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot7 = Nothing
        mtot7 = New ADODB.Recordset
        mtot7.Open(strsql, scnn, adOpenStatic)

        strsql = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot6 = Nothing
        mtot6 = New ADODB.Recordset
        mtot6.Open(strsql, scnn, adOpenStatic)
        strsql = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
        mtot5 = Nothing
        mtot5 = New ADODB.Recordset
        mtot5.Open(strsql, scnn, adOpenStatic)

        ' Money and voucher sums: cramount goes to mfromtot and vfromtot on the credit side,
        ' dramount goes to mtotot and vtotot on the debit side.
        If IsDBNull(mtot14.Fields("mfromtot").Value) Then
            mfromtot = 0
        Else
            mfromtot = Format(mtot14.Fields("mfromtot").Value, "##########0.00")
        End If
        If IsDBNull(mtot12.Fields("vfromtot").Value) Then
            vfromtot = 0
        Else
            vfromtot = Format(mtot12.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(mtot13.Fields("mtotot").Value) Then
            mtotot = 0
        Else
            mtotot = Format(mtot13.Fields("mtotot").Value, "##########0.00")
        End If
        If IsDBNull(mtot11.Fields("vtotot").Value) Then
            vtotot = 0
        Else
            vtotot = Format(mtot11.Fields("vtotot").Value, "#########0.00")
        End If
        ' Credit-side detail sums: journal cramount goes to vftot, mjournal to vfromtot1, footer
        ' to vfromtot2.
        If IsDBNull(mtot10.Fields("vfromtot").Value) Then
            vftot = 0
        Else
            vftot = Format(mtot10.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(mtot8.Fields("vfromtot").Value) Then
            vfromtot1 = 0
        Else
            vfromtot1 = Format(mtot8.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(mtot6.Fields("vfromtot").Value) Then
            vfromtot2 = 0
        Else
            vfromtot2 = Format(mtot6.Fields("vfromtot").Value, "#########0.00")
        End If
        ' Debit-side detail sums: journal dramount goes to vttot, mjournal to vtotot1, footer to
        ' vtotot2.
        If IsDBNull(mtot9.Fields("vtotot").Value) Then
            vttot = 0
        Else
            vttot = Format(mtot9.Fields("vtotot").Value, "##########0.00")
        End If
        If IsDBNull(mtot7.Fields("vtotot").Value) Then
            vtotot1 = 0
        Else
            vtotot1 = Format(mtot7.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(mtot5.Fields("vtotot").Value) Then
            vtotot2 = 0
        Else
            vtotot2 = Format(mtot5.Fields("vtotot").Value, "#########0.00")
        End If
        ' Debit side minus credit side. Debits are opening, credit notes, purchases, transfers in,
        ' and all dramount totals. Credits are sales, wholesale, transfers out, debit notes, and
        ' all cramount totals. For example, opening 100 + purchases 50 - sales 30 = 120. CDbl turns
        ' the formatted strings back into numbers in the same culture, so a decimal comma keeps
        ' the paise.
        uptodate = (CDbl(mtotot) + CDbl(vtotot) + CDbl(vttot) + CDbl(vtotot1) + CDbl(vtotot2) + CDbl(extradr1) + CDbl(extradr2) + CDbl(openingbal) + CDbl(creditamt) + CDbl(purchaseamt) + CDbl(trintot)) - (CDbl(mfromtot) + CDbl(vfromtot) + CDbl(vftot) + CDbl(vfromtot1) + CDbl(vfromtot2) + CDbl(saleamt) + CDbl(wholesaleamt) + CDbl(trouttot) + CDbl(troutamt) + CDbl(debitamt))
        ' 1 is the ADO open state. The connection is closed only if it is still open.
        If scnn.State = 1 Then
            scnn.Close()
            scnn = Nothing
        End If
        ' This path returns a two-decimal string, so a balance of 120 comes back as "120.00". The
        ' early return above gives a bare Double instead.
        Return Format(uptodate, "#########0.00")
    End Function
End Class
