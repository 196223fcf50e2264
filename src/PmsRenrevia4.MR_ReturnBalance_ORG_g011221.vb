' Works out an account's balance as of the end of the day before a given date. It starts from the
' party's opening balance and adds everything posted from the company's year start up to that day.
' The party row and the company row come either from clones of recordsets the caller passes in or
' from new queries on a connection opened here. Each source table gives a per-account sum, rounded
' to two decimals. These sums are combined as debits minus credits on top of the opening balance.
' Account codes 2, 3, 4, 6 and 7 also pull extra totals that cover all parties or opening stock.
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' acc is the party code matched against pcode, and cdtt is the cut-off date, which is itself
    ''' excluded. Sales and transfer-outs are counted only when showsale or showtout is 1 in the
    ''' type 1/2 branch, but they are left out only when the flag is 0 in the account 3 branch. The
    ''' function has no declared return type, so it returns Object. It returns Nothing when no party
    ''' row matches.
    ''' </summary>
    Public Function MR_ReturnBalance_ORG_g011221(ByVal constring As String, ByRef acc As Integer, ByRef cdtt As DateTime, Optional ByRef showsale As Object = 1, Optional ByRef showtout As Object = 1, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' Any failing query, field read or conversion is skipped and execution goes on with the
        ' next statement. A total whose read fails therefore keeps its previous value, usually the
        ' 0 it started with.
        On Error Resume Next
        Dim qr As String
        Dim acctyp As Integer
        Dim todt, fromdt As Date

        Dim creditactot, tinactot, totpurctotal, totdebitadj As Double
        Dim stocktot As Double
        Dim billtot As Double
        Dim purctot As Double, banktrbal As Double
        Dim closingbal, salectot, toutactot, openbal, moneyfromtot, moneytotot, voucherfromtot, vouchertotot, journalfromtot, journaltotot, allfromtot, alltotot As Double
        Dim mjournalfromtot, mjournaltotot As Double
        Dim cnmst As ADODB.Connection
        Dim debitamt, purchasetot, credittot, tintot As Double
        Dim errLog As New clsPmsErrorLog
        cnmst = New ADODB.Connection
        ' Every query below runs on this one connection, and it is closed on each exit path of the
        ' function.
        cnmst.Open(constring, , , -1)

        Dim touttot, saletot As Double

        Dim rs5 As New ADODB.Recordset
        Dim r As New ADODB.Recordset
        Dim r0 As New ADODB.Recordset
        Dim r1 As New ADODB.Recordset
        Dim r2 As New ADODB.Recordset
        Dim r3 As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rp As New ADODB.Recordset
        Dim rp1 As New ADODB.Recordset
        Dim rp2 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs22 As New ADODB.Recordset
        Dim rs33 As New ADODB.Recordset
        Dim rs422 As New ADODB.Recordset
        Dim rs531 As New ADODB.Recordset
        Dim rs777 As New ADODB.Recordset
        Dim rs888 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim rsc As New ADODB.Recordset
        Dim rs412 As New ADODB.Recordset
        Dim rs As New ADODB.Recordset

        stocktot = 0
        purctot = 0
        billtot = 0
        banktrbal = 0
        closingbal = 0
        saletot = 0
        openbal = 0

        ' The filter is set on the clone, so RecordCount below counts only the rows whose pcode
        ' equals acc.
        If (IsNothing(xMytablep333) = False) Then
            rs = Nothing
            rs = New ADODB.Recordset
            rs = xMytablep333.Clone

            rs.Filter = "pcode =" & acc
        Else
            ' Cursor type 3 (static) is used here and for every later Open. This gives RecordCount
            ' a real count, which the test below depends on.
            qr = "select * from party" & " where pcode=" & acc & " order by pname"
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(qr, cnmst, 3, -1, -1)
        End If

        ' Only the current row is read from the company recordset. For a new clone or a new query,
        ' that is the first row.
        If (IsNothing(xMytablec11000) = False) Then
            rsc = Nothing
            rsc = New ADODB.Recordset
            rsc = xMytablec11000.Clone
        Else
            qr = "select * from company"
            rsc = Nothing
            rsc = New ADODB.Recordset
            rsc.Open(qr, cnmst, 3, -1, -1)
        End If

        ' When no party row matches, the outer Else closes up and never assigns the function
        ' result.
        If rs.RecordCount > 0 Then


            acctyp = rs.Fields("accounttype").Value
            ' todt is one day before cdtt. The inclusive BETWEEN ranges below therefore cover the
            ' year start through the day before cdtt, and transactions dated on cdtt itself are
            ' left out.
            todt = cdtt.AddDays(-1)

            fromdt = rsc.Fields("yearfrom").Value
            ' The opening balance is debit minus credit. For example, dropening 500 and cropening
            ' 200 give 300, and a negative result means a credit opening.
            openbal = rs.Fields("dropening").Value - rs.Fields("cropening").Value
            If acc = 4 Then
                rs5 = Nothing
                rs5 = New ADODB.Recordset
                ' Account code 4 also adds the value of opening stock, with free quantity priced
                ' at the purchase rate. For example, quantity 10, quantityfree 2 and purchaserate
                ' 5 give 60.
                rs5.Open("Select sum((quantity+quantityfree) *purchaserate) As ss2 from prodstockopening ", cnmst, 3, -1, -1)
                ' SUM over an empty table returns Null, which fails IsNumeric, so the opening
                ' balance is then left unchanged.
                If IsNumeric(rs5.Fields("ss2").Value) Then openbal = openbal + Format(rs5.Fields("ss2").Value, "#########0.00")
            End If

            ' When the year start is on or after cdtt, there is no period to sum, so the opening
            ' balance (plus any opening stock) is returned as it is.
            If fromdt >= cdtt Then


                ' Only the recordsets that can be open at this point are closed: rs5 (account 4
                ' only), the company row, the party row and the connection.
                closingbal = openbal
                MR_ReturnBalance_ORG_g011221 = closingbal
                If rs5.State = 1 Then rs5.Close()
                If rsc.State = 1 Then rsc.Close()
                If rs.State = 1 Then rs.Close()
                If cnmst.State = 1 Then cnmst.Close()
            Else

                ' Parties of account type 1 or 2 get the totals of their own trade documents, each
                ' filtered by pcode = acc.
                If rs.Fields("accounttype").Value = 1 Or rs.Fields("accounttype").Value = 2 Then
                    ' Any showsale value other than 1 picks the placeholder query. It yields
                    ' either no rows or rows whose billtot is the constant 0, so sales add nothing
                    ' either way.
                    If showsale = 1 Then
                        r = Nothing
                        r = New ADODB.Recordset
                        ' Mid over a Date uses its string form. Positions 4-5, 1-2 and 7-10 assume
                        ' dd/mm/yyyy text and rearrange it into mm-dd-yyyy inside # delimiters as
                        ' a date literal. The same pattern builds every date range below. LTrim
                        ' removes the leading space that Str puts before a positive number.
                        r.Open("Select sum(sale.gross) As billtot from sale where invdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# And #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# And pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)
                    Else
                        r = Nothing
                        r = New ADODB.Recordset
                        r.Open("Select 0 As billtot from sale where invno='0' and pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)
                    End If
                    If showtout = 1 Then
                        r0 = Nothing
                        r0 = New ADODB.Recordset
                        ' Transfer-outs count only when postinginaccount is true. Their gross adds
                        ' to the debit side, like sales.
                        r0.Open("select sum(transferout.gross) as billtot from transferout where invdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)
                    Else
                        r0 = Nothing
                        r0 = New ADODB.Recordset
                        r0.Open("select 0 as billtot from transferout where invno='0'  and postinginaccount = true and pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)
                    End If


                    r1 = Nothing
                    r1 = New ADODB.Recordset
                    r2 = Nothing
                    r2 = New ADODB.Recordset
                    r3 = Nothing
                    r3 = New ADODB.Recordset

                    If rs1.State = 1 Then rs1.Close()

                    ' Purchases (invamt) and transfer-ins go to the credit side of the party's
                    ' balance, and debit notes go to the debit side. For credit notes,
                    ' transfer-ins and debit notes, only rows with postinginaccount true are
                    ' summed, but every purchase in range is summed.
                    r1.Open("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)
                    r2.Open("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)
                    r3.Open("select sum(credit.gross) as purtot from credit where creditdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true", cnmst, 3, -1, -1)
                    rs1.Open("select sum(debit.gross) as purtot from debit where creditdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                    ' A SUM with no matching rows comes back as Null and is treated as 0.
                    ' Otherwise Format rounds to two decimals as text, for example 1234.567
                    ' becomes "1234.57", and the assignment turns it back into a Double.
                    If IsDBNull(r.Fields("billtot").Value) Then
                        saletot = 0
                    Else
                        saletot = Format(r.Fields("billtot").Value, "#########0.00")
                    End If

                    If IsDBNull(r3.Fields("purtot").Value) Then
                        credittot = 0
                    Else
                        credittot = Format(r3.Fields("purtot").Value, "#########0.00")
                    End If

                    If IsDBNull(rs1.Fields("purtot").Value) Then
                        debitamt = 0
                    Else
                        debitamt = Format(rs1.Fields("purtot").Value, "#########0.00")
                    End If

                    If IsDBNull(r0.Fields("billtot").Value) Then
                        touttot = 0
                    Else
                        touttot = Format(r0.Fields("billtot").Value, "#########0.00")
                    End If

                    If IsDBNull(r1.Fields("purtot").Value) Then
                        purchasetot = 0
                    Else
                        purchasetot = Format(r1.Fields("purtot").Value, "#########0.00")
                    End If

                    If IsDBNull(r2.Fields("purtot").Value) Then
                        tintot = 0
                    Else
                        tintot = Format(r2.Fields("purtot").Value, "#########0.00")
                    End If
                End If

                ' Reset because both variables always enter the closing formula, even for accounts
                ' that never set them.
                totpurctotal = 0
                salectot = 0

                ' Account code 2 sums purchases of all parties, with no pcode filter, and adds
                ' them to the debit side. For example, total 1000, exciseamt 50, kotamt 10 and
                ' proddis 20 give 1040.
                If acc = 2 Then
                    rp = Nothing
                    rp = New ADODB.Recordset
                    rp.Open("select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#", cnmst, 3, -1, -1)
                    ' A Null sum leaves totpurctotal at the 0 set above. tinactot likewise keeps
                    ' its initial 0 when the transfer-in sum is Null.
                    If IsDBNull(rp.Fields("puractot").Value) Then
                    Else
                        totpurctotal = Format(rp.Fields("puractot").Value, "#########0.00")
                    End If
                    rp1 = Nothing
                    rp1 = New ADODB.Recordset
                    rp1.Open("select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true ", cnmst, 3, -1, -1)
                    If IsDBNull(rp1.Fields("puractot").Value) Then
                    Else
                        tinactot = Format(rp1.Fields("puractot").Value, "#########0.00")
                    End If
                Else
                    If acc = 6 Then
                        rp2 = Nothing
                        rp2 = New ADODB.Recordset

                        ' Account code 6 sums debit notes of all parties, net of lessdiscount. The
                        ' sum goes to the credit side as totdebitadj.
                        rp2.Open("select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true ", cnmst, 3, -1, -1)
                        If IsDBNull(rp2.Fields("puractot").Value) Then
                        Else
                            totdebitadj = Format(rp2.Fields("puractot").Value, "#########0.00")
                        End If


                        ' The purchase otheradj total below counts only when the period has no
                        ' debit note, as in MR_ReturnBalance.
                        rp2 = Nothing
                        rp2 = New ADODB.Recordset

                        rp2.Open("select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# ", cnmst, 3, -1, -1)
                        ' A non-zero totdebitadj from the debit notes skips this block. When it
                        ' runs, the sign of the otheradj sum is dropped, so -75 and 75 both give
                        ' 75.
                        If IsDBNull(rp2.Fields("puractot").Value) Or totdebitadj <> 0 Then
                        Else
                            If rp2.Fields("puractot").Value > 0 Then
                                totdebitadj = Format(rp2.Fields("puractot").Value, "#########0.00")
                            Else
                                totdebitadj = Format(rp2.Fields("puractot").Value * -1, "#########0.00")
                            End If
                        End If
                    Else
                        If acc = 7 Then
                            rs4 = Nothing
                            rs4 = New ADODB.Recordset
                            ' Account code 7 sums credit notes of all parties, net of
                            ' lessdiscount, and adds them to the debit side.
                            rs4.Open("select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true", cnmst, 3, -1, -1)
                            If IsDBNull(rs4.Fields("saleactot").Value) Then
                            Else
                                creditactot = Format(rs4.Fields("saleactot").Value, "#########0.00")
                            End If
                        Else
                            ' Account code 3 sums sales and transfer-outs of all parties, net of
                            ' product-wise discount, and subtracts them. Here a flag of exactly 0
                            ' selects the placeholder query, which gives 0 or no rows.
                            If acc = 3 Then
                                If showsale = 0 Then
                                    rs6 = Nothing
                                    rs6 = New ADODB.Recordset
                                    rs6.Open("select 0 as saleactot from sale where invdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#", cnmst, 3, -1, -1)
                                Else
                                    rs6 = Nothing
                                    rs6 = New ADODB.Recordset
                                    rs6.Open("select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#", cnmst, 3, -1, -1)
                                End If

                                If IsDBNull(rs6.Fields("saleactot").Value) Then
                                Else
                                    salectot = Format(rs6.Fields("saleactot").Value, "#########0.00")
                                End If
                                If showtout = 0 Then
                                    rs7 = Nothing
                                    rs7 = New ADODB.Recordset
                                    rs7.Open("select 0 as saleactot from transferout where invdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true ", cnmst, 3, -1, -1)
                                Else
                                    rs7 = Nothing
                                    rs7 = New ADODB.Recordset
                                    ' prodwisediscount is not qualified with a table name. It
                                    ' resolves against transferout, the only table in the query.
                                    rs7.Open("select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "# and postinginaccount = true ", cnmst, 3, -1, -1)
                                End If
                                If IsDBNull(rs7.Fields("saleactot").Value) Then
                                Else
                                    toutactot = Format(rs7.Fields("saleactot").Value, "#########0.00")
                                End If
                            End If
                        End If
                    End If
                End If


                ' New recordsets are created for the five ledger sources. Each source gives a
                ' credit sum (cramount) and a debit sum (dramount) for the party, filtered by the
                ' date range and the detail row's pcode.
                rs11 = Nothing
                rs11 = New ADODB.Recordset

                rs22 = Nothing
                rs22 = New ADODB.Recordset

                rs33 = Nothing
                rs33 = New ADODB.Recordset

                rs422 = Nothing
                rs422 = New ADODB.Recordset

                rs531 = Nothing
                rs531 = New ADODB.Recordset

                rs777 = Nothing
                rs777 = New ADODB.Recordset

                rs888 = Nothing
                rs888 = New ADODB.Recordset

                rs9 = Nothing
                rs9 = New ADODB.Recordset

                rs10 = Nothing
                rs10 = New ADODB.Recordset

                rs412 = Nothing
                rs412 = New ADODB.Recordset

                ' The date test is on the joined header. A detail row with no matching header has
                ' a Null mdate, so it falls outside the range and is not counted. The table name
                ' money is written in square brackets so that it is read as a table name.
                rs11.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail left join [money] on moneydetail.mno = [money].mno " _
                & "where ([money].mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and moneydetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                rs22.Open("select sum(moneydetail.dramount) as mtotot from moneydetail left join [money] on moneydetail.mno = [money].mno " _
                & " where ([money].mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and moneydetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                rs33.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and voucherdetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                rs422.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and voucherdetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                rs531.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                rs777.Open("select sum(journaldetail.dramount) as vtotot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                ' footerdetail has its own mdate column, so it is filtered directly without a join
                ' to a header table.
                rs888.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where (mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                rs9.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where (mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                rs10.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)
                rs412.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(fromdt, 4, 2) & "-" & Mid(fromdt, 1, 2) & "-" & Mid(fromdt, 7, 4) & "# and #" & Mid(todt, 4, 2) & "-" & Mid(todt, 1, 2) & "-" & Mid(todt, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Str(acc)), cnmst, 3, -1, -1)

                ' Each Null sum becomes 0, as with the trade totals, and each non-Null sum is
                ' rounded to two decimals.
                If IsDBNull(rs11.Fields("mfromtot").Value) Then
                    moneyfromtot = 0
                Else
                    moneyfromtot = Format(rs11.Fields("mfromtot").Value, "#########0.00")
                End If

                If IsDBNull(rs33.Fields("vfromtot").Value) Then
                    voucherfromtot = 0
                Else
                    voucherfromtot = Format(rs33.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(rs22.Fields("mtotot").Value) Then
                    moneytotot = 0
                Else
                    moneytotot = Format(rs22.Fields("mtotot").Value, "#########0.00")
                End If

                If IsDBNull(rs422.Fields("vtotot").Value) Then
                    vouchertotot = 0
                Else
                    vouchertotot = Format(rs422.Fields("vtotot").Value, "#########0.00")
                End If

                If IsDBNull(rs531.Fields("vfromtot").Value) Then
                    journalfromtot = 0
                Else
                    journalfromtot = Format(rs531.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(rs777.Fields("vtotot").Value) Then
                    journaltotot = 0
                Else
                    journaltotot = Format(rs777.Fields("vtotot").Value, "#########0.00")
                End If

                If IsDBNull(rs888.Fields("vfromtot").Value) Then
                    allfromtot = 0
                Else
                    allfromtot = Format(rs888.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(rs9.Fields("vtotot").Value) Then
                    alltotot = 0
                Else
                    alltotot = Format(rs9.Fields("vtotot").Value, "##########0.00")
                End If

                If IsDBNull(rs10.Fields("vfromtot").Value) Then
                    mjournalfromtot = 0
                Else
                    mjournalfromtot = Format(rs10.Fields("vfromtot").Value, "#########0.00")
                End If

                If IsDBNull(rs412.Fields("vtotot").Value) Then
                    mjournaltotot = 0
                Else
                    mjournaltotot = Format(rs412.Fields("vtotot").Value, "##########0.00")
                End If

                ' Debits minus credits: all dramount sums, sales, transfer-outs, debit notes, the
                ' opening balance and the account 2 and account 7 extras, minus all cramount sums,
                ' purchases, transfer-ins, credit notes and the account 3 and account 6 extras.
                ' For example, openbal 300, saletot 1000, moneyfromtot 400 and purchasetot 200
                ' give 300 + 1000 - 600 = 700.
                closingbal = Val(moneytotot) + Val(vouchertotot) + Val(journaltotot) + Val(alltotot) + Val(mjournaltotot) + Val(saletot) + Val(touttot) + Val(openbal) + Val(debitamt) + Val(totpurctotal) + Val(tinactot) + Val(creditactot) - (Val(moneyfromtot) + Val(voucherfromtot) + Val(journalfromtot) + Val(allfromtot) + Val(mjournalfromtot) + Val(purchasetot) + Val(tintot) + Val(toutactot) + Val(salectot) + Val(credittot) + Val(totdebitadj))

                ' State 1 means open. Recordsets that this path never opened, such as rp when acc
                ' is not 2, fail the test and are skipped.
                If IsNothing(rs11) = False Then
                    If rs11.State = 1 Then
                        rs11.Close()
                        rs11 = Nothing
                    End If
                End If
                If IsNothing(rs22) = False Then
                    If rs22.State = 1 Then
                        rs22.Close()
                        rs22 = Nothing
                    End If
                End If
                If IsNothing(rs33) = False Then
                    If rs33.State = 1 Then
                        rs33.Close()
                        rs33 = Nothing
                    End If
                End If
                If IsNothing(rs422) = False Then
                    If rs422.State = 1 Then
                        rs422.Close()
                        rs422 = Nothing
                    End If
                End If
                If IsNothing(rs531) = False Then
                    If rs531.State = 1 Then
                        rs531.Close()
                        rs531 = Nothing
                    End If
                End If
                If IsNothing(rs777) = False Then
                    If rs777.State = 1 Then
                        rs777.Close()
                        rs777 = Nothing
                    End If
                End If
                If IsNothing(rs888) = False Then
                    If rs888.State = 1 Then
                        rs888.Close()
                        rs888 = Nothing
                    End If
                End If
                If IsNothing(rs9) = False Then
                    If rs9.State = 1 Then
                        rs9.Close()
                        rs9 = Nothing
                    End If
                End If
                If IsNothing(rs10) = False Then
                    If rs10.State = 1 Then
                        rs10.Close()
                        rs10 = Nothing
                    End If
                End If
                If IsNothing(rs412) = False Then
                    If rs412.State = 1 Then
                        rs412.Close()
                        rs412 = Nothing
                    End If
                End If
                If IsNothing(rs7) = False Then
                    If rs7.State = 1 Then
                        rs7.Close()
                        rs7 = Nothing
                    End If
                End If
                If IsNothing(rs6) = False Then
                    If rs6.State = 1 Then
                        rs6.Close()
                        rs6 = Nothing
                    End If
                End If
                If IsNothing(rs4) = False Then
                    If rs4.State = 1 Then
                        rs4.Close()
                        rs4 = Nothing
                    End If
                End If
                If IsNothing(rp2) = False Then
                    If rp2.State = 1 Then
                        rp2.Close()
                        rp2 = Nothing
                    End If
                End If
                If IsNothing(rp1) = False Then
                    If rp1.State = 1 Then
                        rp1.Close()
                        rp1 = Nothing
                    End If
                End If
                If IsNothing(rp) = False Then
                    If rp.State = 1 Then
                        rp.Close()
                        rp = Nothing
                    End If
                End If
                If IsNothing(r1) = False Then
                    If r1.State = 1 Then
                        r1.Close()
                        r1 = Nothing
                    End If
                End If
                If IsNothing(r2) = False Then
                    If r2.State = 1 Then
                        r2.Close()
                        r2 = Nothing
                    End If
                End If
                If IsNothing(r3) = False Then
                    If r3.State = 1 Then
                        r3.Close()
                        r3 = Nothing
                    End If
                End If
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then
                        rs1.Close()
                        rs1 = Nothing
                    End If
                End If
                If IsNothing(r0) = False Then
                    If r0.State = 1 Then
                        r0.Close()
                        r0 = Nothing
                    End If
                End If
                If IsNothing(r) = False Then
                    If r.State = 1 Then
                        r.Close()
                        r = Nothing
                    End If
                End If
                If IsNothing(rs5) = False Then
                    If rs5.State = 1 Then
                        rs5.Close()
                        rs5 = Nothing
                    End If
                End If
                If IsNothing(rsc) = False Then
                    If rsc.State = 1 Then
                        rsc.Close()
                        rsc = Nothing
                    End If
                End If
                If IsNothing(rs) = False Then
                    If rs.State = 1 Then
                        rs.Close()
                        rs = Nothing
                    End If
                End If
                ' The connection reference is released whether or not it is still open.
                If IsNothing(cnmst) = False Then
                    If cnmst.State = 1 Then
                        cnmst.Close()
                        cnmst = Nothing
                    Else
                        cnmst = Nothing
                    End If
                End If
                ' A positive result is a debit balance and a negative result is a credit balance,
                ' the same convention as openbal.
                MR_ReturnBalance_ORG_g011221 = closingbal
            End If
        Else
            ' No party row was found. The recordsets and the connection are closed, and the
            ' function result is never assigned, so the caller gets Nothing.
            If rsc.State = 1 Then rsc.Close()
            If rs.State = 1 Then rs.Close()
            If cnmst.State = 1 Then cnmst.Close()
        End If


    End Function

End Class
