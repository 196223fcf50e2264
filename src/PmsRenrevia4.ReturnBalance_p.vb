' Computes an account's balance at the start of a given date by adding its stored opening figures
' to the movements posted from the financial year start up to the day before. The one method
' either opens its own ADO connection or uses the caller's. It reads the company year start and
' the party's opening debit and credit, then sums aggregate queries over the sale, purchase,
' transfer and note tables and over the money, voucher, journal, footer and mjournal detail
' tables. Some fixed account codes take totals across all parties rather than just their own. The
' date-bounded queries are plain concatenated SQL with #MM-dd-yyyy# literals, and each normal exit
' closes the connection.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class PmsRenrevia4
    Inherits PmsRenrevia3
    ''' <summary>
    ''' Returns the balance of account acc at the start of cdtt: the opening balance plus debit
    ''' movements minus credit movements from the year start up to the day before cdtt. The return
    ''' type is undeclared, so it is an Object.
    ''' </summary>
    Function ReturnBalance_p(ByVal acc As Integer, ByVal cdtt As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "")
        ' A connection or query that cannot open raises to the caller. A missing company row or a
        ' NULL opening is skipped.
        On Error GoTo 0
        Dim t As New clsPmsErrorLog
        Dim dd1, dd2 As Date
        Dim DCon1 As New ADODB.Connection

        ' A non-empty constring opens a fresh connection. Otherwise DCon1 refers to the caller's
        ' Con, and every exit below that closes DCon1 therefore hands Con back closed.
        If (constring <> "") Then
            DCon1.Open(constring)
        Else
            DCon1 = Con
        End If

        Dim q, q0, q1, q2, q3, tt As String
        Dim bamt As Double
        Dim bdact, bldopn, bcact As Double
        Dim drb, crb, pp, ss, pr, sr, ssup, ssr, trcr, trdr, srr, ret33 As Double
        Dim rst0, rst1, rst2, rst3, rst4, rst5, rst6, rst7, rst8, rst9, rst10, rst11, rstc As New Recordset
        Dim bopn As Double

        bdact = 0 : bcact = 0 : bamt = 0 : bldopn = 0
        ret33 = 0 : drb = 0 : bopn = 0

        'company opening
        rst11 = Nothing

        rst11 = New ADODB.Recordset
        ' Static cursors are used throughout so that RecordCount gives the real row count, which
        ' the party check and each UNION loop below rely on; a forward-only cursor would report
        ' -1. Only the first company row is read, for yearfrom.
        rst11.Open("select * from company", DCon1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        'load parties
        q = "select * from party where pcode =" & acc & ""
        rst0 = Nothing
        rst0 = New ADODB.Recordset
        rst0.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' An unknown pcode returns 0, not an opening-only balance.
        If rst0.RecordCount = 0 Then
            If DCon1.State = 1 Then
                DCon1.Close()
                DCon1 = Nothing
            End If
            ReturnBalance_p = 0
            Exit Function
        End If
        ' A party recordset left closed also returns 0.
        If rst0.State = 0 Then
            If DCon1.State = 1 Then
                DCon1.Close()
                DCon1 = Nothing
            End If
            ReturnBalance_p = 0
            Exit Function
        End If
        ' Until the next On Error GoTo 0, a statement that fails is skipped and its variable keeps
        ' its earlier value. With no company row, dd1 keeps Date's default, far before any cdtt,
        ' so the period then starts from that default.
        On Error Resume Next
        tt = rst0.Fields("accounttype").Value
        ' The between tests are inclusive at both ends, so the upper bound is the day before
        ' cdtt and entries dated cdtt itself are left out: the result is the balance at the start
        ' of cdtt, which a ledger from cdtt opens with before it lists that day's entries.
        dd2 = DateAdd("d", -1, cdtt)
        dd1 = CDate(rst11.Fields("yearfrom").Value)
        bopn = rst0.Fields("dropening").Value - rst0.Fields("cropening").Value
        On Error GoTo 0
        ' Account code 4 also carries the value of opening stock at purchase rate, free quantity
        ' included, with no date filter. Because it is added to bopn, it is part of the early
        ' return below too. Example: 10 units plus 2 free at rate 5 adds 60.
        If acc = 4 Then
            q = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
            rst9 = Nothing
            rst9 = New ADODB.Recordset
            rst9.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsNumeric(rst9.Fields("ss2").Value) = True Then
                bopn = bopn + rst9.Fields("ss2").Value
            End If

        End If
        ' When the year starts on or after cdtt, nothing can precede it, so only the opening is
        ' returned. Example: with yearfrom 1 Apr, cdtt 1 Apr returns bopn, while cdtt 15 Apr goes
        ' on and sums 1 Apr to 14 Apr.
        If dd1 >= cdtt Then
            If DCon1.State = 1 Then
                DCon1.Close()
                DCon1 = Nothing
            End If
            ret33 = bopn
            ReturnBalance_p = ret33
            Exit Function
        End If

        ' Only account types 1 and 2 take their own sale, transfer and note totals. Sales,
        ' transfers out and debit notes go to drb; purchases, transfers in and credit notes go to
        ' crb.
        If (rst0.Fields("accounttype").Value = 1 Or rst0.Fields("accounttype").Value = 2) Then 'sale of same acc

            ' Dates are written as the #MM-dd-yyyy# literal the query reads, whatever the
            ' machine's short date layout.
            q = "select sum(sale.gross) as billtot from sale where invdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and pcode = " & VB.LTrim(Str(acc)) & ""

            ' Transfers and debit notes count only when flagged postinginaccount, whereas plain
            ' sales count whatever their flags.
            tt = "select sum(transferout.gross) as billtot from transferout where invdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & VB.LTrim(Str(acc)) & ""

            q0 = "select sum(debit.gross) as billtot from debit where creditdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & VB.LTrim(Str(acc)) & ""
            ' UNION ALL, not UNION, keeps one row per source even when two totals are equal. With
            ' sale 500 and debit 500, UNION would collapse them into one row and leave drb 500
            ' short. Each branch yields one sum row, which is NULL when it matched nothing.
            q = q + " UNION ALL " & tt + " UNION ALL " & q0

            rstc = Nothing
            rstc = New ADODB.Recordset
            rstc.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rstc.RecordCount > 0 Then
                rstc.MoveFirst()
                While rstc.EOF <> True
                    ' A NULL row comes from a source with no entries in the period and adds
                    ' nothing.
                    If IsDBNull(rstc.Fields("billtot").Value) = True Then
                        drb = drb + 0
                    Else
                        drb = drb + rstc.Fields("billtot").Value
                    End If
                    rstc.MoveNext()
                End While
            End If
            ' rstc is closed and released so the next query can reuse the same variable.
            If IsNothing(rstc) = False Then
                If rstc.State = 1 Then
                    rstc.Close()
                End If
                rstc = Nothing
            End If

            'again for Pur

            q = "select sum(purchase.invamt) as purtot from purchase where sdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and pcode = " & VB.LTrim(Str(acc)) & ""

            ' This is the same three-way union for the credit side, summed into crb. Plain
            ' purchases are not filtered on postinginaccount, while transfers in and credit notes
            ' are.
            tt = "select sum(transferin.invamt) as purtot from transferin where sdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and postinginaccount = true and pcode = " & VB.LTrim(Str(acc)) & ""

            q0 = "select sum(credit.gross) as purtot from credit where creditdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and pcode = " & VB.LTrim(Str(acc)) & " and postinginaccount = true"
            q = q + " UNION ALL " & tt + " UNION ALL " & q0

            rstc = Nothing
            rstc = New ADODB.Recordset
            rstc.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rstc.RecordCount > 0 Then
                rstc.MoveFirst()
                While rstc.EOF <> True
                    If IsDBNull(rstc.Fields("purtot").Value) = True Then
                        crb = crb + 0
                    Else
                        crb = crb + rstc.Fields("purtot").Value
                    End If
                    rstc.MoveNext()
                End While
            End If
            If IsNothing(rstc) = False Then
                If rstc.State = 1 Then
                    rstc.Close()
                End If
                rstc = Nothing
            End If
        End If



        'party sale purchase
        pp = 0
        sr = 0

        ' The fixed account codes below sum over all parties, with no pcode filter. In the final
        ' formula pp, pr and ssup are added, while ss, sr and ssr are subtracted.
        If acc = 2 Then
            rst1 = Nothing
            rst1 = New ADODB.Recordset
            ' This is net purchase value: total plus excise and kot amounts less product discount.
            ' Example: 1000 + 50 + 20 - 30 gives 1040.
            q = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#"
            rst1.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDBNull(rst1.Fields("puractot").Value) = False Then
                pp = rst1.Fields("puractot").Value
            End If


            If IsNothing(rst1) = False Then
                If rst1.State = 1 Then
                    rst1.Close()
                End If
                rst1 = Nothing
            End If

            rst10 = Nothing
            rst10 = New ADODB.Recordset
            q = "select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and postinginaccount = true "
            rst10.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDBNull(rst10.Fields("puractot").Value) = False Then
                pr = rst10.Fields("puractot").Value
            End If


            If IsNothing(rst10) = False Then
                If rst10.State = 1 Then
                    rst10.Close()
                End If
                rst10 = Nothing
            End If
        ElseIf acc = 6 Then
            rst2 = Nothing
            rst2 = New ADODB.Recordset
            ' ss starts as the posted debit-note amount less discount; the otheradj fallback
            ' follows only when this is zero or NULL.
            q = "select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and postinginaccount = true "
            rst2.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDBNull(rst2.Fields("puractot").Value) = False Then
                ss = rst2.Fields("puractot").Value
            End If

            If IsNothing(rst2) = False Then
                If rst2.State = 1 Then
                    rst2.Close()
                End If
                rst2 = Nothing
            End If

            rst2 = Nothing
            rst2 = New ADODB.Recordset
            q = "select sum(purchase.otheradj) as puractot from purchase where sdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# "
            rst2.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The otheradj total counts only when the period has no debit note, as in
            ' MR_ReturnBalance. Only its magnitude is kept, so subtracting ss always
            ' lowers the balance.
            If IsDBNull(rst2.Fields("puractot").Value) = False And ss = 0 Then
                If rst2.Fields("puractot").Value > 0 Then
                    ss = rst2.Fields("puractot").Value
                Else
                    ss = rst2.Fields("puractot").Value * -1
                End If
            End If

            If IsNothing(rst2) = False Then
                If rst2.State = 1 Then
                    rst2.Close()
                End If
                rst2 = Nothing
            End If
        ElseIf acc = 7 Then
            rst3 = Nothing
            rst3 = New ADODB.Recordset
            ' ssup is the posted credit-note amount less discount, and it raises the balance.
            q = "select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and postinginaccount = true"
            rst3.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDBNull(rst3.Fields("saleactot").Value) = False Then
                ssup = rst3.Fields("saleactot").Value
            End If


            If IsNothing(rst3) = False Then
                If rst3.State = 1 Then
                    rst3.Close()
                End If
                rst3 = Nothing
            End If
        ElseIf acc = 3 Then
            rst4 = Nothing
            rst4 = New ADODB.Recordset
            ' Sales net of product-wise discount go to sr, and posted transfers out go to ssr;
            ' both lower the balance.
            q = "select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#"
            rst4.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDBNull(rst4.Fields("saleactot").Value) = False Then
                sr = rst4.Fields("saleactot").Value
            End If

            If IsNothing(rst4) = False Then
                If rst4.State = 1 Then
                    rst4.Close()
                End If
                rst4 = Nothing
            End If

            rst5 = Nothing
            rst5 = New ADODB.Recordset
            q = "select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "# and postinginaccount = true "
            rst5.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDBNull(rst5.Fields("saleactot").Value) = False Then
                ssr = rst5.Fields("saleactot").Value
            End If

            If IsNothing(rst5) = False Then
                If rst5.State = 1 Then
                    rst5.Close()
                End If
                rst5 = Nothing
            End If
        End If


        ' This sums the credit side of every money, voucher, journal, footer and mjournal line for
        ' this pcode into trcr. The WHERE test on the header's mdate drops detail rows that have
        ' no matching header, because their NULL date fails between. footerdetail has no header
        ' table and is filtered on its own mdate.
        q1 = "select sum(moneydetail.cramount) as mf1 from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & VB.LTrim(Str(acc)) & ""
        tt = "select sum(voucherdetail.cramount) as mf1 from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & VB.LTrim(Str(acc)) & ""
        q0 = "select sum(journaldetail.cramount) as mf1 from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & VB.LTrim(Str(acc)) & ""
        q2 = "select sum(footerdetail.cramount) as mf1 from footerdetail where (mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & VB.LTrim(Str(acc)) & ""
        q3 = "select sum(mjournaldetail.cramount) as mf1 from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & VB.LTrim(Str(acc)) & ""
        q = q1 + " UNION ALL " & tt + " UNION ALL " & q0 + " UNION ALL " & q2 + " UNION ALL " & q3
        rstc = Nothing
        rstc = New ADODB.Recordset
        rstc.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rstc.RecordCount > 0 Then
            rstc.MoveFirst()
            While rstc.EOF <> True
                If IsDBNull(rstc.Fields("mf1").Value) = True Then
                    trcr = trcr + 0
                Else
                    trcr = trcr + rstc.Fields("mf1").Value
                End If
                rstc.MoveNext()
            End While
        End If
        If IsNothing(rstc) = False Then
            If rstc.State = 1 Then
                rstc.Close()
            End If
            rstc = Nothing
        End If

        ' This sums the debit side of the same five sources into trdr. Val(acc) here gives the
        ' same text as Str(acc) above once LTrim strips the leading space that Str adds to
        ' non-negative numbers, e.g. " 15" becomes "15".
        q1 = "select sum(moneydetail.dramount) as mt from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & VB.LTrim(Val(acc)) & ""

        tt = "select sum(voucherdetail.dramount) as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & VB.LTrim(Val(acc)) & ""

        q0 = "select sum(journaldetail.dramount) as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & VB.LTrim(Val(acc)) & ""
        q2 = "select sum(footerdetail.dramount) as mt from footerdetail where (mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & VB.LTrim(Val(acc)) & ""
        q3 = "select sum(mjournaldetail.dramount) as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & VB.Format(dd1, "MM-dd-yyyy") & "# and #" & VB.Format(dd2, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & VB.LTrim(Val(acc)) & ""
        q = q1 + " UNION ALL " & tt + " UNION ALL " & q0 + " UNION ALL " & q2 + " UNION ALL " & q3

        rstc = Nothing
        rstc = New ADODB.Recordset
        rstc.Open(q, DCon1, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rstc.RecordCount > 0 Then
            rstc.MoveFirst()
            While rstc.EOF <> True
                If IsDBNull(rstc.Fields("mt").Value) = True Then
                    trdr = trdr + 0
                Else
                    trdr = trdr + rstc.Fields("mt").Value
                End If
                rstc.MoveNext()
            End While
        End If
        If IsNothing(rstc) = False Then
            If rstc.State = 1 Then
                rstc.Close()
            End If
            rstc = Nothing
        End If

        If DCon1.State = 1 Then
            DCon1.Close()
            DCon1 = Nothing
        End If

        ' Debits add and credits subtract, so a negative result is a credit balance, matching bopn
        ' as debit opening minus credit opening. Example: bopn 1000, trdr 200, drb 500, crb 300
        ' and trcr 100 give 1000 + 200 + 500 - (100 + 300) = 1300.
        ret33 = Val(trdr) + Val(drb) + Val(pp) + Val(pr) + Val(ssup) + Val(bopn) - (Val(trcr) + Val(crb) + Val(ssr) + Val(sr) + Val(srr) + Val(ss))

        ReturnBalance_p = ret33


    End Function


End Class
