' Works out the balance of one tax ledger account, acc, over a date range and returns it as a
' two-decimal string. Tax is worked out line by line through taxcal_p for purchase, transfer-in,
' sale, transfer-out, credit-note and debit-note details whose tax name maps to acc in taxplan.
' Those tax totals are then combined with the plain debit and credit sums posted to acc in money,
' voucher and journal details. All queries run on one ADODB connection, which is closed before the
' result is returned. A range that ends before the company's year start returns zero without any
' of this work.
Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' acc is the ledger account code matched against taxplan.account and the pcode columns, and
    ''' cdtt to cdtt2 is the inclusive date range. Pass either an open Con or a connection string.
    ''' The result is the formatted string held in an untyped Object.
    ''' </summary>
    Function ReturnTaxBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "")
        ' A connection or query that cannot open raises to the caller. A missing company row or a
        ' NULL field of a bill line is skipped.
        On Error GoTo 0
        Dim lg As New clsPmsErrorLog
        ' Both s and ai are Date, so s starts at Date.MinValue. If yearfrom cannot be read below,
        ' the early-exit test fails and the full calculation runs.
        Dim s, ai As Date
        Dim con1 As New ADODB.Connection
        ' A non-empty constring gets a private connection. Otherwise the caller's Con is used as
        ' is, and the blank connection created above is dropped.
        If constring <> "" Then
            con1.Open(constring)
        Else
            ' con1 now refers to the caller's object, so closing con1 later also closes the
            ' caller's connection.
            con1 = Con
        End If

        Dim rsStock As New ADODB.Recordset
        Dim rsstocki As New ADODB.Recordset
        Dim rsStockw As New ADODB.Recordset
        Dim rsfromsale As New ADODB.Recordset
        Dim rstosale As New ADODB.Recordset
        Dim rsstockir As New ADODB.Recordset
        Dim rsvoucher1 As New ADODB.Recordset
        Dim rsvoucher2 As New ADODB.Recordset
        Dim rsindirect1 As New ADODB.Recordset
        Dim rsindirect2 As New ADODB.Recordset
        Dim saletot, saletot1, saletot2, saletot4, saletot5, saletot6, saletot7 As Double
        Dim i1, i2, i3, i4 As Double
        Dim Fromtr As Double
        Dim store1, store2, store3 As Double
        Dim rssp As New ADODB.Recordset
        Dim rssp2 As New ADODB.Recordset
        Dim tot As Double
        Dim t2, t3, t4, t5 As Double
        Dim jk, kj As Double
        Dim excise, xcp As Double
        i1 = 0
        i2 = 0
        i3 = 0
        i4 = 0
        Fromtr = 0
        tot = 0
        saletot5 = 0
        rssp2 = Nothing
        rssp2 = New ADODB.Recordset

        ' Only the first company row is read. A CursorType of 3 is static, which gives a usable
        ' RecordCount in the loops below.
        rssp2.Open("select * from company", con1, 3, -1)
        ai = cdtt2
        On Error Resume Next
        s = rssp2.Fields("yearfrom").Value
        On Error GoTo 0
        ' Only the end date is compared with yearfrom. A range ending before the year starts
        ' returns "0.00", since saletot5 is still zero here.
        If s > cdtt2 Then
            If con1.State = 1 Then
                con1.Close()
                con1 = Nothing
            End If
            Fromtr = saletot5
            ReturnTaxBalance_p = Format$(Fromtr, "#########0.00")
        Else
            ' From here on, s holds the range start and ai the range end, and every query uses
            ' this same pair.
            s = cdtt
            jk = 0
            saletot1 = 0
            kj = 0

            Dim q, t1 As String
            Dim mrpv, mrp1234 As Double
            Dim cop, pluspos As String
            Dim lop, schemelen, gop, hcp, bcp As Double
            Dim kk1, lll As Double

            ' Str puts a leading space before a non-negative number and LTrim removes it, so acc =
            ' 15 gives "15". The where clause tests purchase and taxplan columns, so lines without
            ' a matching header or plan do not survive the left joins.
            t1 = "select purchasedetail.* from  (purchasedetail left join purchase on purchase.sno=purchasedetail.sno)left join taxplan on taxplan.taxname=purchasedetail.taxper where purchase.sdate between # " & VB.Format(s, "MM-dd-yyyy") & " # and # " & VB.Format(ai, "MM-dd-yyyy") & "# and  taxplan.account = " & LTrim(Str(acc)) & " "
            rsfromsale = Nothing
            rsfromsale = New ADODB.Recordset

            rsfromsale.Open(t1, con1, 3, -1)
            On Error Resume Next
            ' Errors are resumed from here on. A NULL field on a bill line then leaves its
            ' variable unchanged instead of stopping the total.
            If rsfromsale.RecordCount > 0 Then
                rsfromsale.MoveFirst()
            End If
            While rsfromsale.EOF = False
                q = rsfromsale.Fields("taxper").Value
                ' mrpv is reset before the read so that a failed NULL read leaves 0 rather than
                ' the previous line's value. The line then falls back to mrp.
                mrpv = 0
                mrpv = rsfromsale.Fields("orgmrp").Value
                ' A nonzero orgmrp takes priority over mrp. For example, orgmrp 120 and mrp 110
                ' use 120, while orgmrp 0 uses 110.
                If mrpv <> 0 Then
                    mrp1234 = mrpv
                Else
                    mrp1234 = rsfromsale.Fields("mrp").Value
                End If
                ' The purchase line's excise and cstsuffered are added together and passed as one
                ' argument. taxcal_p receives constring and Nothing rather than con1. Results for
                ' purchases and transfers in add up in jk.
                kj = taxcal_p(rsfromsale.Fields("purchaserate").Value, mrp1234, rsfromsale.Fields("qtybilled").Value, rsfromsale.Fields("qtyfree").Value, rsfromsale.Fields("discountper").Value, q, rsfromsale.Fields("excise").Value + rsfromsale.Fields("cstsuffered").Value, acc, 0, 0, Nothing, constring)
                jk = jk + kj

                rsfromsale.MoveNext()
            End While

            If IsNothing(rsfromsale) <> True Then
                If rsfromsale.State = 1 Then
                    rsfromsale.Close()
                End If
                rsfromsale = Nothing
            End If
            kj = 0
            ' Transfers in add to the same jk total as purchases, but only documents flagged
            ' postinginaccount are included. Opening the query is done with errors raised again,
            ' then resumed for the loop.
            t1 = "select transferindetail.* from  (transferindetail left join transferin on transferin.sno=transferindetail.sno)left join taxplan on taxplan.taxname=transferindetail.taxper where transferin.sdate between # " & VB.Format(s, "MM-dd-yyyy") & " # and # " & VB.Format(ai, "MM-dd-yyyy") & "# and transferin.postinginaccount=true  and  taxplan.account = " & LTrim(Str(acc)) & " "
            rsfromsale = Nothing
            rsfromsale = New ADODB.Recordset

            On Error GoTo 0
            rsfromsale.Open(t1, con1, 3, -1)
            On Error Resume Next
            If rsfromsale.RecordCount > 0 Then
                rsfromsale.MoveFirst()
            End If
            While rsfromsale.EOF = False
                q = rsfromsale.Fields("taxper").Value
                mrpv = 0
                mrpv = rsfromsale.Fields("orgmrp").Value
                If mrpv <> 0 Then
                    mrp1234 = mrpv
                Else
                    mrp1234 = rsfromsale.Fields("mrp").Value
                End If
                kj = taxcal_p(rsfromsale.Fields("purchaserate").Value, mrp1234, rsfromsale.Fields("qtybilled").Value, rsfromsale.Fields("qtyfree").Value, rsfromsale.Fields("discountper").Value, q, rsfromsale.Fields("excise").Value + rsfromsale.Fields("cstsuffered").Value, acc, 0, 0, Nothing, constring)
                jk = jk + kj

                rsfromsale.MoveNext()
            End While

            If IsNothing(rsfromsale) <> True Then
                If rsfromsale.State = 1 Then
                    rsfromsale.Close()
                End If
                rsfromsale = Nothing
            End If
            saletot1 = 0
            kj = 0

            ' Sale lines are picked by invoice date and by a taxper found among acc's taxplan
            ' names, using subqueries instead of joins. Their tax adds up in tot, which is
            ' subtracted in the final balance.
            t1 = "select saledetail.* from  saledetail where invno in (select sale.invno from  sale where invdate between # " & VB.Format(s, "MM-dd-yyyy") & " # and # " & VB.Format(ai, "MM-dd-yyyy") & "# ) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            rsstocki = Nothing
            rsstocki = New ADODB.Recordset
            On Error GoTo 0
            rsstocki.Open(t1, con1, 3, -1)
            On Error Resume Next
            If rsstocki.RecordCount > 0 Then
                rsstocki.MoveFirst()
            End If
            While rsstocki.EOF = False
                mrpv = 0
                mrpv = rsstocki.Fields("orgmrp").Value
                If mrpv <> 0 Then
                    mrp1234 = mrpv
                Else
                    mrp1234 = rsstocki.Fields("mrp").Value
                End If
                ' The sale line's disfornet and discountrs are summed into one argument for
                ' taxcal_p.
                kj = taxcal_p(rsstocki.Fields("rate").Value, mrp1234, rsstocki.Fields("quantity").Value, rsstocki.Fields("freequantity").Value, rsstocki.Fields("discountper").Value, rsstocki.Fields("taxper").Value, excise, acc, 0, rsstocki.Fields("disfornet").Value + rsstocki.Fields("discountrs").Value, Nothing, constring)
                tot = tot + kj
                rsstocki.MoveNext()
            End While
            If IsNothing(rsstocki) <> True Then
                If rsstocki.State = 1 Then
                    rsstocki.Close()
                End If
                rsstocki = Nothing
            End If
            kj = 0
            rsstocki = Nothing
            rsstocki = New ADODB.Recordset
            ' Only transfer-out documents posted in the account are included, and their tax joins
            ' the sale tax in tot.
            t1 = "select transferoutdetail.* from  transferoutdetail where invno in (select transferout.invno from  transferout where invdate between # " & VB.Format(s, "MM-dd-yyyy") & " # and # " & VB.Format(ai, "MM-dd-yyyy") & "# and postinginaccount=true) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            On Error GoTo 0
            rsstocki.Open(t1, con1, 3, -1)
            On Error Resume Next
            If rsstocki.RecordCount > 0 Then
                rsstocki.MoveFirst()
            End If
            While rsstocki.EOF = False
                mrpv = 0
                mrpv = rsstocki.Fields("orgmrp").Value
                If mrpv <> 0 Then
                    mrp1234 = mrpv
                Else
                    mrp1234 = rsstocki.Fields("mrp").Value
                End If
                kj = taxcal_p(rsstocki.Fields("rate").Value, mrp1234, rsstocki.Fields("quantity").Value, rsstocki.Fields("freequantity").Value, rsstocki.Fields("discountper").Value, rsstocki.Fields("taxper").Value, excise, acc, 0, rsstocki.Fields("disfornet").Value + rsstocki.Fields("discountrs").Value, Nothing, constring)
                tot = tot + kj
                rsstocki.MoveNext()
            End While
            If IsNothing(rsstocki) <> True Then
                If rsstocki.State = 1 Then
                    rsstocki.Close()
                End If
                rsstocki = Nothing
            End If

            kk1 = 0
            saletot2 = 0
            ' Credit note lines match acc by taxtype rather than taxper, and their tax adds up in
            ' kk1.
            t1 = "select creditdetail.*  from  creditdetail where creditno in (select credit.creditno  from  credit where creditdate between # " & VB.Format(s, "MM-dd-yyyy") & " # and # " & VB.Format(ai, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            rsstocki = Nothing
            rsstocki = New ADODB.Recordset
            On Error GoTo 0
            rsstocki.Open(t1, con1, 3, -1)
            On Error Resume Next
            If rsstocki.RecordCount > 0 Then
                rsstocki.MoveFirst()
            End If
            While rsstocki.EOF <> True
                ' Statuses F, B and E work out a per-unit rate from rate1, while status P uses the
                ' difference rate2 - rate1.
                If rsstocki.Fields("status").Value = "F" Or rsstocki.Fields("status").Value = "B" Or rsstocki.Fields("status").Value = "E" Then
                    cop = rsstocki.Fields("scheme").Value
                    If cop = "" Then
                        lop = rsstocki.Fields("rate1").Value * rsstocki.Fields("quantity").Value
                    Else
                        ' pluspos holds the position of "+" as a String. With Option Strict Off it
                        ' converts back to a number for the arithmetic below.
                        pluspos = InStr(cop, "+")
                        schemelen = Len(LTrim(RTrim(cop)))
                        ' Val reads the leading number of each part of a scheme like "10+2". Here
                        ' that gives gop = 10 and hcp = 2.
                        gop = Val(Mid(cop, 1, pluspos - 1))
                        hcp = Val(Mid(cop, pluspos + 1, schemelen))
                        bcp = gop + hcp
                        ' The value is spread so that only the gop paid units carry the rate. With
                        ' rate1 60, scheme "10+2" and quantity 24, lop = 10 * 60 / 12 * 24 = 1200.
                        lop = gop * rsstocki.Fields("rate1").Value / bcp * rsstocki.Fields("quantity").Value
                    End If
                    ' Dividing by quantity turns lop back into a per-unit rate. In the example,
                    ' 1200 / 24 = 50, which equals rate1 * gop / (gop + hcp).
                    xcp = lop / rsstocki.Fields("quantity").Value
                Else
                    If rsstocki.Fields("status").Value = "P" Then
                        xcp = rsstocki.Fields("rate2").Value - rsstocki.Fields("rate1").Value
                    End If
                End If
                mrpv = 0
                mrpv = rsstocki.Fields("orgmrp").Value
                If mrpv <> 0 Then
                    mrp1234 = mrpv
                Else
                    mrp1234 = rsstocki.Fields("mrp").Value
                End If
                ' Excise and the extra discount are passed as 0 for credit and debit notes. The
                ' per-unit rate is xcp instead of the stored rate.
                saletot2 = taxcal_p(xcp, mrp1234, rsstocki.Fields("quantity").Value, rsstocki.Fields("quantityfree").Value, rsstocki.Fields("discountper").Value, rsstocki.Fields("taxtype").Value, 0, acc, 0, 0, Nothing, constring)
                kk1 = kk1 + saletot2
                rsstocki.MoveNext()
            End While
            If IsNothing(rsstocki) <> True Then
                If rsstocki.State = 1 Then
                    rsstocki.Close()
                End If
                rsstocki = Nothing
            End If
            lll = 0
            saletot2 = 0
            ' Debit note lines use the same status and scheme rules as credit notes, but their tax
            ' adds up in lll, which is subtracted.
            t1 = "select debitdetail.*  from  debitdetail where creditno in (select debit.creditno  from  debit where creditdate between # " & VB.Format(s, "MM-dd-yyyy") & " # and # " & VB.Format(ai, "MM-dd-yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
            rsstocki = Nothing
            rsstocki = New ADODB.Recordset
            On Error GoTo 0
            rsstocki.Open(t1, con1, 3, -1)
            On Error Resume Next
            If rsstocki.RecordCount > 0 Then
                rsstocki.MoveFirst()
            End If
            While rsstocki.EOF <> True
                If rsstocki.Fields("status").Value = "F" Or rsstocki.Fields("status").Value = "B" Or rsstocki.Fields("status").Value = "E" Then
                    cop = rsstocki.Fields("scheme").Value
                    If cop = "" Then
                        lop = rsstocki.Fields("rate1").Value * rsstocki.Fields("quantity").Value
                    Else
                        pluspos = InStr(cop, "+")
                        schemelen = Len(LTrim(RTrim(cop)))
                        gop = Val(Mid(cop, 1, pluspos - 1))
                        hcp = Val(Mid(cop, pluspos + 1, schemelen))
                        bcp = gop + hcp
                        lop = gop * rsstocki.Fields("rate1").Value / bcp * rsstocki.Fields("quantity").Value
                    End If
                    xcp = lop / rsstocki.Fields("quantity").Value
                Else
                    If rsstocki.Fields("status").Value = "P" Then
                        xcp = rsstocki.Fields("rate2").Value - rsstocki.Fields("rate1").Value
                    End If
                End If
                mrpv = 0
                ' Converting with the invariant culture keeps "." as the decimal separator, and
                ' that is the only separator Val reads.
                mrpv = Val(Convert.ToString(rsstocki.Fields("orgmrp").Value, System.Globalization.CultureInfo.InvariantCulture))
                If mrpv <> 0 Then
                    mrp1234 = mrpv
                Else
                    mrp1234 = rsstocki.Fields("mrp").Value
                End If
                saletot2 = taxcal_p(xcp, mrp1234, rsstocki.Fields("quantity").Value, rsstocki.Fields("quantityfree").Value, rsstocki.Fields("discountper").Value, rsstocki.Fields("taxtype").Value, 0, acc, 0, 0, Nothing, constring)
                lll = lll + saletot2
                rsstocki.MoveNext()
            End While
            If IsNothing(rsstocki) <> True Then
                If rsstocki.State = 1 Then
                    rsstocki.Close()
                End If
                rsstocki = Nothing
            End If
            store1 = 0
            store2 = 0
            store3 = 0
            On Error GoTo 0
            Dim dt1, dt2 As String
            ' The # literals take the dates as mm-dd-yyyy, whatever the machine's short date
            ' layout.
            dt1 = VB.Format(s, "MM-dd-yyyy")
            dt2 = VB.Format(ai, "MM-dd-yyyy")
            ' money is bracketed because it is a reserved word in this SQL dialect. This query and
            ' the next five add up raw credit and debit amounts posted to acc itself in money,
            ' voucher and journal details.
            t1 = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select mno from  [money] where mdate between #" & dt1 & "# and #" & dt2 & "#) and pcode = " & LTrim(Str(acc))
            rstosale = Nothing
            rstosale = New ADODB.Recordset
            rstosale.Open(t1, con1, 3, -1)

            t1 = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select mno from  [money] where mdate between #" & VB.Format(s, "MM-dd-yyyy") & "# and #" & VB.Format(ai, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsstockir = Nothing
            rsstockir = New ADODB.Recordset
            rsstockir.Open(t1, con1, 3, -1)
            t1 = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & VB.Format(s, "MM-dd-yyyy") & "# and #" & VB.Format(ai, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsvoucher1 = Nothing
            rsvoucher1 = New ADODB.Recordset
            rsvoucher1.Open(t1, con1, 3, -1)
            t1 = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & VB.Format(s, "MM-dd-yyyy") & "# and #" & VB.Format(ai, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsvoucher2 = Nothing
            rsvoucher2 = New ADODB.Recordset
            rsvoucher2.Open(t1, con1, 3, -1)
            t1 = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & VB.Format(s, "MM-dd-yyyy") & "# and #" & VB.Format(ai, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsindirect1 = Nothing
            rsindirect1 = New ADODB.Recordset
            rsindirect1.Open(t1, con1, 3, -1)
            t1 = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & VB.Format(s, "MM-dd-yyyy") & "# and #" & VB.Format(ai, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
            rsindirect2 = Nothing
            rsindirect2 = New ADODB.Recordset
            rsindirect2.Open(t1, con1, 3, -1)
            ' SUM gives NULL when no detail row matches, so each NULL total counts as 0.
            If IsDBNull(rstosale.Fields("mfromtot").Value) Then
                saletot1 = 0
            Else
                saletot1 = rstosale.Fields("mfromtot").Value
            End If
            If IsDBNull(rsvoucher1.Fields("vfromtot").Value) Then
                saletot2 = 0
            Else
                saletot2 = rsvoucher1.Fields("vfromtot").Value
            End If
            If IsDBNull(rsstockir.Fields("mtotot").Value) Then
                saletot = 0
            Else
                saletot = rsstockir.Fields("mtotot").Value
            End If
            If IsDBNull(rsvoucher2.Fields("vtotot").Value) Then
                saletot4 = 0
            Else
                saletot4 = rsvoucher2.Fields("vtotot").Value
            End If
            If IsDBNull(rsindirect1.Fields("vfromtot").Value) Then
                saletot6 = 0
            Else
                saletot6 = rsindirect1.Fields("vfromtot").Value
            End If
            If IsDBNull(rsindirect2.Fields("vtotot").Value) Then
                saletot7 = 0
            Else
                saletot7 = rsindirect2.Fields("vtotot").Value
            End If

            ' The connection is closed only after every recordset has been read, since the balance
            ' needs all of them.
            If con1.State = 1 Then
                con1.Close()
                con1 = Nothing
            End If
            ' The balance is the debits to acc (money, voucher, journal) plus the purchase,
            ' transfer-in and credit-note tax. From that are taken the credits to acc plus the
            ' sale, transfer-out and debit-note tax.
            Fromtr = Val(saletot) + Val(saletot4) + Val(saletot7) + Val(t2) + Val(t3) + Val(saletot5) + Val(store3) + Val(kk1) + Val(jk) - (Val(saletot1) + Val(saletot2) + Val(saletot6) + Val(tot) + Val(t4) + Val(t5) + Val(store2) + Val(store1) + Val(lll))
            ' The result has two decimals and no grouping. For example, 1234.5 gives "1234.50" and
            ' -80 gives "-80.00".
            ReturnTaxBalance_p = Format$(Fromtr, "##########0.00")
        End If
    End Function
End Class
