Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills myform's MSHFlexGrid1 with one party's ledger, starting at grid row I. It writes an
    ''' opening-balance row, then one row per matching document for each day from cdt1 to cdt2, then
    ''' a bold TOTAL row. The party's accounttype picks the extra sources: 13 reads sale, wholesale,
    ''' transfer-out and credit notes, and 12 reads purchase, transfer-in and debit notes. Money,
    ''' journal, voucher, footer and mjournal entries are read for every party. The return value is
    ''' the grid's final row count.
    ''' </summary>
    Public Function VLedger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object

        ' A connection or ledger query that cannot open raises to the caller. A Null field of the
        ' party is skipped, and so is a failing step while the grid is filled.
        On Error GoTo 0
        Dim Clserror As clsPmsErrorLog
        Clserror = New clsPmsErrorLog

        Dim cnn As New ADODB.Connection
        ' This one connection serves every query below and is closed either on the party-not-found
        ' exit or after the total row is written.
        cnn.Open(Constring)

        Dim MQRY, mAcc, mcmp1 As String
        ' CrAmt collects every amount written to column 7 in this call, and each of those amounts
        ' is subtracted from Bal.
        Dim mSno As Integer, CrAmt As Double, Taxv As Double
        Dim a1 As Integer, a2 As Integer, a3 As Integer, a4 As Integer, a5 As Integer, J As Integer, K As Integer, a6 As Integer, a7 As Integer, a8 As Integer
        ' TotalSale collects every amount written to column 6, and each of those amounts is added
        ' to Bal, so the closing Bal equals the opening Bal plus TotalSale minus CrAmt when each
        ' row's steps complete.
        Dim MDT As Date, TotalSale As Double, tsale As Double, TSales As Double, mno As String, mTyp As String, Ref As String, ParAmt As Double
        Dim mQry3 As String, mQry4 As String, mQry5 As String, cs As String
        Dim rssTeam As New ADODB.Recordset
        Dim rssTeam2 As New ADODB.Recordset
        Dim rssTeam3 As New ADODB.Recordset
        Dim rssc4 As New ADODB.Recordset
        Dim rssd1 As New ADODB.Recordset
        Dim rssd2 As New ADODB.Recordset
        Dim rss As New ADODB.Recordset
        Dim rss3 As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rs14 As New ADODB.Recordset
        Dim CsNo(7) As String
        ' Bal is the running balance. A positive value is shown as Dr. and a negative one as Cr.
        ' with its sign removed.
        Dim Bal As Double
        Dim rs15 As New ADODB.Recordset


        ' A Font's style cannot be changed in place, so a new Font with the same name and size but
        ' bold style replaces the label's font.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        ' The heading shows cdt1 and cdt2, the same variables that bound the day loop below, so
        ' the printed range matches the days walked.
        myform.Label3.Text = "Ledger With Product Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' The PARAMETER row read here supplies tinreportword and toutreportword, which are used as
        ' the prefixes for transfer-in and transfer-out document numbers.
        MQRY = "SELECT * FROM PARAMETER"
        rs15 = Nothing
        rs15 = New ADODB.Recordset
        rs15.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)

        ' PC is an Integer, so it is concatenated unquoted and becomes a numeric literal in the
        ' WHERE clause.
        MQRY = "Select * from Party Where party.pcode= " & PC & ""
        rs14 = Nothing
        rs14 = New ADODB.Recordset
        rs14.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        ' All recordsets here are opened with a static cursor, which lets RecordCount report a
        ' real count instead of -1 and allows MoveFirst to rewind for the repeated daily scans.
        If rs14.RecordCount > 0 Then
            On Error Resume Next
            mcmp1 = rs14.Fields("pname").Value
            mAcc = rs14.Fields("accounttype").Value
            On Error GoTo 0
        Else
            ' If the party is missing, the function exits before the grid is touched and its
            ' return value is never assigned, so the caller receives Nothing.
            MsgBox("party Not Found")
            If rs14.State = 1 Then rs14.Close()
            If rs15.State = 1 Then rs15.Close()
            If cnn.State = 1 Then cnn.Close()
            Exit Function
        End If

        ' ReturnBalance_p supplies the balance brought forward to p_dt11, and every grid row after
        ' this one adjusts that balance.
        Bal = ReturnBalance_p(PC, p_dt11, Nothing, Constring)


        a2 = 0


        ' Each source recordset is opened once for the whole range and then rescanned from its
        ' start for every day in the loop below. The counting loops step through the rows and
        ' rewind with MoveFirst afterwards.
        If mAcc = 13 Then
            ' All sales in the range are read, not only this party's. The per-invoice tax-plan
            ' filter in the day loop decides which amounts belong to this account, and the party
            ' join only supplies pname for the description. The date strings sit between #
            ' delimiters as given, so p_Dt1 and p_Dt2 must already be in a form the database reads
            ' as a date.
            MQRY = "select sale.*,party.pname from  (sale left join party on party.pcode=sale.pcode) where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by [invdate],autoinc" ''towards debit 
            rssTeam2 = Nothing
            rssTeam2 = New ADODB.Recordset
            rssTeam2.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rssTeam2.RecordCount > 0 Then
                rssTeam2.MoveFirst()
                Do While rssTeam2.EOF <> True
                    a2 = a2 + 1
                    rssTeam2.MoveNext()
                Loop
            End If
            If rssTeam2.RecordCount > 0 Then
                rssTeam2.MoveFirst()
            End If
            a2 = 0
            ' Wholesale rows carry no pname column. The description written for them later reads
            ' pname and depends on the error handling in force at that point.
            MQRY = "select wholesale.* from  wholesale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by [invdate],[invno]"
            rss = Nothing
            rss = New ADODB.Recordset
            rss.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rss.RecordCount > 0 Then
                rss.MoveFirst()
                Do While rss.EOF <> True
                    a2 = a2 + 1
                    rss.MoveNext()
                Loop
            End If
            If rss.RecordCount > 0 Then
                rss.MoveFirst()
            End If

            TSales = 0
            ' Only transfer-outs flagged postinginaccount are read. The val(invno) sort orders the
            ' text numbers numerically, so "10" comes after "9" rather than before "2".
            MQRY = "select transferout.*,party.pname from  (transferout left join party on party.pcode=transferout.pcode) where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"    ''towards debit 
            rssc4 = Nothing
            rssc4 = New ADODB.Recordset
            rssc4.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rssc4.RecordCount > 0 Then
                rssc4.MoveFirst()
                Do While rssc4.EOF <> True
                    a2 = a2 + 1
                    rssc4.MoveNext()
                Loop
            End If
            If rssc4.RecordCount > 0 Then
                rssc4.MoveFirst()
            End If

            a4 = 0
            ' Credit notes, also limited to rows posted in account, are kept in rs5 for the day
            ' loop.
            MQRY = "select credit.*,party.pname from  (credit left join party on party.pcode=credit.pcode) where creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"   ''Debit
            rs5 = Nothing
            rs5 = New ADODB.Recordset
            rs5.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rs5.RecordCount > 0 Then
                rs5.MoveFirst()
                Do While rs5.EOF <> True
                    a4 = a4 + 1
                    rs5.MoveNext()
                Loop
            End If
            If rs5.RecordCount > 0 Then
                rs5.MoveFirst()
            End If
        ElseIf mAcc = 12 Then


            a3 = 0
            ' Purchases are matched on sdate and, unlike the other sources, are not filtered on
            ' postinginaccount.
            MQRY = "select purchase.*, party.pname from  (purchase left join party on party.pcode=purchase.pcode) where sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by [sdate]"
            rss3 = Nothing
            rss3 = New ADODB.Recordset
            rss3.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rss3.RecordCount > 0 Then
                rss3.MoveFirst()
                Do While rss3.EOF <> True
                    a3 = a3 + 1
                    rss3.MoveNext()
                Loop
            End If
            If rss3.RecordCount > 0 Then
                rss3.MoveFirst()
            End If
            a5 = 0
            ' The transfer-in count is added to a3 together with the purchase count.
            MQRY = "select transferin.*,party.pname from  (transferin left join party on party.pcode=transferin.pcode) where sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true order by [sdate],val(sno)"  ''Towards Credit
            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
                Do While rs2.EOF <> True
                    a3 = a3 + 1
                    rs2.MoveNext()
                Loop
            End If
            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
            End If


            a6 = 0
            ' Debit notes use the same creditdate and creditno columns as credit notes, but come
            ' from the debit and debitdetail tables.
            MQRY = "select debit.*,party.pname from  (debit left join party on party.pcode=debit.pcode) where creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
            rs7 = Nothing
            rs7 = New ADODB.Recordset
            rs7.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rs7.RecordCount > 0 Then
                rs7.MoveFirst()
                Do While rs7.EOF <> True
                    a6 = a6 + 1
                    rs7.MoveNext()
                Loop
            End If
            If rs7.RecordCount > 0 Then
                rs7.MoveFirst()
            End If
        End If
        a1 = 0
        ' LTrim(Val(PC)) renders PC as plain digits. The money rows are filtered on this party's
        ' pcode directly, unlike the voucher and journal sources below.
        MQRY = "select moneydetail.* from  moneydetail where mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"  ''towards credit
        rs4 = Nothing
        rs4 = New ADODB.Recordset
        rs4.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs4.RecordCount > 0 Then
            rs4.MoveFirst()
            Do While rs4.EOF <> True
                a1 = a1 + 1
                rs4.MoveNext()
            Loop
        End If

        a8 = 0
        ' The inner subquery finds voucher numbers that have a line for this party, and the outer
        ' query returns every detail line of those vouchers, including other parties' lines. The
        ' day loop keeps only lines whose pcode equals PC.
        MQRY = "select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Val(PC)) & ") and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)" ''towards credit universal
        rs6 = Nothing
        rs6 = New ADODB.Recordset
        rs6.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs6.RecordCount > 0 Then
            rs6.MoveFirst()
            Do While rs6.EOF <> True
                a8 = a8 + 1
                rs6.MoveNext()
            Loop
        End If

        a7 = 0
        ' Journals use the same two-level selection as vouchers, so rs13 also holds the other
        ' parties' lines of each qualifying journal.
        MQRY = "select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Val(PC)) & ") and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)"  ''towards credit universal
        rs13 = Nothing
        rs13 = New ADODB.Recordset
        rs13.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs13.RecordCount > 0 Then
            rs13.MoveFirst()
            Do While rs13.EOF <> True
                a8 = a8 + 1
                rs13.MoveNext()
            Loop
        End If

        ' For footerdetail both the pcode and the date tests sit in the subquery on the detail
        ' table itself. The outer query still returns every line of the matching entry numbers.
        MQRY = "select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Val(PC)) & " and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)"  ''towards credit universal
        rs12 = Nothing
        rs12 = New ADODB.Recordset
        rs12.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs12.RecordCount > 0 Then
            rs12.MoveFirst()
        End If
        MQRY = "select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Val(PC)) & ") and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)"  ''towards credit universal
        ' rs11 is still the fresh Recordset from its declaration, so it is opened without being
        ' recreated first.
        rs11.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        ' This handler stays in force to the end of the function, so the total row and the
        ' connection close still run after a row step fails.
        On Error Resume Next
        If rs11.RecordCount > 0 Then
            rs11.MoveFirst()
        End If

        ' Each day rescans every source from its start. The output is therefore in date order, and
        ' within one day it follows the block order below: purchase-side or sale-side documents
        ' first, then the universal entries.
        MDT = cdt1

        ParAmt = 0
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True


        ' The grid columns used are 0 for the date, 1 for the description, 2 for the document
        ' number, 6 for amounts that raise Bal, 7 for amounts that lower it, 8 for the running
        ' balance, 9 for remarks or narration, and 11 for payment details.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellfontbold = True
        ' For example, Bal = -250.5 prints "250.50 Cr." and Bal = 0 prints "0.00 Dr." here. Later
        ' rows test Bal > 0, so a zero balance on those rows prints "0.00 Cr.".
        If Bal >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal), "########0.00") & " Dr.")

        ElseIf Bal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal * (-1)), "########0.00") & " Cr.")
        End If
        I = I + 1

        myform.MSHFlexGrid1.Rows = I + 1
        Do Until MDT > cdt2

            If mAcc = 12 Then
                'tsalePUR
                rs = Nothing
                mQry4 = " "
                mQry3 = " "
                a1 = 1
                ' The counter a1 is reused as a source index: 1 for purchases and 2 for
                ' transfer-ins. The variable rs aliases the chosen recordset so that one loop body
                ' serves both sources.
                Do Until a1 > 2
                    If a1 = 1 Then
                        rs = rss3
                        mQry3 = "PUR-"
                        mQry4 = "purchasedetail"   ''Towards Debit Purchase
                    ElseIf a1 = 2 Then
                        rs = rs2
                        mQry3 = rs15.Fields("tinreportword").Value + "-"
                        mQry4 = "transferindetail"   ''Towards Debit TransferIn
                    End If
                    If rs.RecordCount > 0 Then
                        rs.MoveFirst()
                    End If
                    Do While rs.EOF <> True
                        ' Only documents whose sdate equals the current day exactly are listed on
                        ' that day.
                        If rs.Fields("sdate").Value = MDT Then
                            Ref = rs.Fields("sno").Value

                            ' The query sums total+excisecstamt+kotamount-discountamount over this
                            ' document's lines whose taxper belongs to the party's tax plan. For
                            ' example, a line with total 1000, excise 50, kot 0 and discount 20
                            ' adds 1030. If no line matches, SUM yields Null and the document gets
                            ' no row.
                            MQRY = "select sum(total+excisecstamt+kotamount-discountamount) as TSale from  " & mQry4 & "  where sno ='" & LTrim(Ref) & "' and taxper in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Val(PC)) & ") "
                            rs8 = Nothing
                            rs8 = New ADODB.Recordset
                            rs8.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                            If Not IsDBNull(rs8.Fields("TSALE").Value) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs8.Fields("TSALE").Value)
                                TotalSale = TotalSale + rs8.Fields("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(MDT, "dd/MM/yy"))

                                If Not IsDBNull(rs.Fields("pname").Value) Then
                                    ' The party name is followed by the document's gross in
                                    ' parentheses. The row is still written when pname is Null,
                                    ' just without a description.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs.Fields("pname").Value)) & " (" & Val(rs.Fields("gross").Value) & " )")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, mQry3 & LTrim$(RTrim$(rs.Fields("sno").Value)))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                ' Purchase and transfer-in amounts go to column 6 and TotalSale
                                ' and raise Bal. For example, an opening 0 plus a purchase of 1030
                                ' gives "1030.00 Dr.".
                                Bal = Bal + rs8.Fields("TSALE").Value
                                If Bal > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal), "########0.00") & " Dr.")

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal * (-1)), "########0.00") & " Cr.")
                                End If


                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs.Fields("remarks").Value.ToString)
                                I = I + 1
                            End If
                            ' rs8 is closed and released after each document, so the next document
                            ' opens a fresh recordset.
                            If Not IsNothing(rs8) Then
                                If rs8.State = 1 Then rs8.Close()
                                rs8 = Nothing
                            End If
                        End If
                        rs.MoveNext()
                    Loop
                    a1 = a1 + 1
                Loop
                If rs7.RecordCount > 0 Then
                    rs7.MoveFirst()
                End If
                Do While rs7.EOF <> True
                    If rs7.Fields("creditdate").Value = MDT Then
                        Ref = rs7.Fields("creditno").Value
                        ' Debit-note lines are summed as amount - discount, filtered on the
                        ' taxtype column against the party's tax plan. LTrim(Str(PC)) yields the
                        ' same digits as LTrim(Val(PC)).
                        MQRY = "select sum(amount-discount) as TSale from  debitdetail  where creditno ='" & LTrim(RTrim(Ref)) & "' and taxtype in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                        rs8 = Nothing
                        rs8 = New ADODB.Recordset
                        rs8.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rs8.Fields("TSALE").Value) Then
                            ' A debit note lowers Bal through column 7 and CrAmt. For example, Bal
                            ' 500 less a debit note of 120 shows "380.00 Dr.".
                            myform.MSHFlexGrid1.set_TextMatrix(I, 7, rs8.Fields("TSALE").Value)
                            ''CrAmtLook
                            CrAmt = CrAmt + rs8.Fields("TSALE").Value
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(MDT, "dd/MM/yy"))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs7.Fields("pname").Value)) & " " & Val(rs7.Fields("gross").Value))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT - " & LTrim(RTrim(rs7.Fields("creditno").Value)))   ''towards Debit

                            Bal = Bal - rs8.Fields("TSALE").Value
                            If Bal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal * (-1)), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs7.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                        If Not IsNothing(rs8) Then
                            If rs8.State = 1 Then rs8.Close()
                            rs8 = Nothing
                        End If
                    End If
                    rs7.MoveNext()
                Loop
            End If

            If mAcc = 13 Then
                rs = Nothing
                mQry4 = " "
                mQry3 = " "
                a1 = 1
                ' Here a1 indexes three sources: 1 for sale, 2 for wholesale and 3 for
                ' transfer-out. The mQry3 prefix marks the document type, and mQry4 names that
                ' source's detail table.
                Do Until a1 > 3
                    If a1 = 1 Then
                        rs = rssTeam2
                        mQry3 = "SALE-"
                        mQry4 = "saledetail"    ''towardsCredit
                        rs9 = rssd1
                    ElseIf a1 = 2 Then
                        rs = rss
                        mQry3 = "WHL-"
                        mQry4 = "wholesaledetail"    ''towardsCredit
                        rs9 = rssd1
                    ElseIf a1 = 3 Then
                        rs = rssc4
                        mQry3 = rs15.Fields("toutreportword").Value + "-"
                        mQry4 = "transferoutdetail"    ''towardsCredit
                        rs9 = rssd2
                    End If
                    If rs.RecordCount > 0 Then
                        rs.MoveFirst()
                    End If
                    Do While rs.EOF <> True
                        ' Sale-side documents are matched on invdate against the current day.
                        If rs.Fields("invdate").Value = MDT Then
                            ''Check Whether Tax Is Applicable
                            Ref = rs.Fields("invno").Value

                            ' The tax is computed from saledetail only, whichever source is
                            ' current. When afterbefore is 1 the percent applies after the
                            ' discount, otherwise to the gross amount. For example, amount 1000,
                            ' discount 100 and 5 percent give 45 or 50.
                            MQRY = "select sum(iif(taxplan.afterbefore=1,((saledetail.amount-saledetail.discount)*taxplan.percent/100),saledetail.amount*taxplan.percent /100)) as taxv from  saledetail inner join  taxplan on saledetail.taxper = taxplan.taxname where (saledetail.taxper in (select taxplan.taxname from taxplan where taxplanaccount = " & LTrim(Str(PC)) & ")) And saledetail.invno ='" & LTrim(RTrim(Ref)) & "'"
                            rs1 = Nothing
                            rs1 = New ADODB.Recordset
                            rs1.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)


                            ''TaxaccountLooks
                            MQRY = "select sum(" & mQry4 & ".amount - " & mQry4 & ".discount) as TSale from  " & mQry4 & "  where invno ='" & LTrim(RTrim(Ref)) & "' and taxper in (select taxplan.taxname from  taxplan where  taxplanaccount =" & LTrim(Val(PC)) & ")"
                            ' The query sums amount - discount over this document's lines in mQry4
                            ' whose taxper is in the party's tax plan. The saledetail,
                            ' wholesaledetail and transferoutdetail tables therefore all need
                            ' invno, amount, discount and taxper columns.
                            rs8 = Nothing
                            rs8 = New ADODB.Recordset
                            rs8.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' Sale-side amounts go to column 7 and CrAmt and lower Bal. For
                            ' example, Bal 0 less a sale of 300 shows "300.00 Cr.".
                            If Not IsDBNull(rs8.Fields("TSALE").Value) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, rs8.Fields("TSALE").Value)
                                CrAmt = CrAmt + rs8.Fields("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(MDT, "dd/MM/yy"))
                                ' Sale-side rows begin with "To -", while purchase, debit-note and
                                ' credit-note rows begin with "By -".
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(rs.Fields("pname").Value) & " (" & Val(rs.Fields("gross").Value) & ")")
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, mQry3 & LTrim(rs.Fields("invno").Value))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                Bal = Bal - rs8.Fields("TSALE").Value
                                If Bal > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal), "########0.00") & " Dr.")

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal * (-1)), "########0.00") & " Cr.")
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs.Fields("remarks").Value.ToString)
                                I = I + 1
                            End If


                            If Not IsNothing(rs8) Then
                                If rs8.State = 1 Then rs8.Close()
                                rs8 = Nothing
                            End If

                        End If
                        rs.MoveNext()

                    Loop
                    a1 = a1 + 1
                Loop
                If rs5.RecordCount > 0 Then
                    rs5.MoveFirst()
                End If
                ' Credit notes go the other way from sales: the amount goes into column 6, is
                ' added to TotalSale and raises Bal.
                Do While rs5.EOF <> True
                    If rs5.Fields("creditdate").Value = MDT Then
                        Ref = rs5.Fields("creditno").Value
                        MQRY = "select sum(amount-discount) as TSale from  creditdetail  where creditno ='" & LTrim(RTrim(Ref)) & "' and taxtype in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                        rs8 = Nothing
                        rs8 = New ADODB.Recordset
                        rs8.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rs8.Fields("TSALE").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs8.Fields("TSALE").Value)
                            TotalSale = TotalSale + rs8.Fields("TSALE").Value
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(MDT, "dd/MM/yy"))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs5.Fields("pname").Value)) & " " & Val(rs5.Fields("gross").Value))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(rs5.Fields("creditno").Value)))
                            Bal = Bal + rs8.Fields("TSALE").Value
                            If Bal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal * (-1)), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs5.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If


                        If Not IsNothing(rs8) Then
                            If rs8.State = 1 Then rs8.Close()
                            rs8 = Nothing
                        End If
                    End If
                    rs5.MoveNext()
                Loop

            End If

            rs = Nothing
            mQry4 = " "
            mQry3 = " "
            mQry5 = " "
            a1 = 1
            ' Here a1 indexes five entry sources: 1 for money, 2 for journal, 3 for voucher, 4 for
            ' footer and 5 for mjournal. mQry5 names the header table that holds narration and
            ' payment mode. Footer has no header table, so its remarks come from the detail line
            ' itself.
            Do Until a1 > 5
                If a1 = 1 Then
                    rs = rs4
                    mQry4 = "moneydetail"
                    mQry5 = "[Money]"   ''towards credit universal
                    mQry3 = "MRT-"
                ElseIf a1 = 2 Then
                    rs = rs13
                    mQry4 = "journaldetail"
                    mQry5 = "Journal"   ''towards credit universal
                    mQry3 = "JRL-"
                ElseIf a1 = 3 Then
                    rs = rs6
                    mQry4 = "voucherdetail"
                    mQry5 = "Voucher"   ''towards credit universal
                    mQry3 = "VHR-"
                ElseIf a1 = 4 Then
                    rs = rs12
                    rs9 = Nothing
                    mQry4 = "footerdetail"
                    mQry5 = ""   ''towards credit universal
                    mQry3 = ""
                ElseIf a1 = 5 Then
                    rs = rs11
                    rs9 = Nothing
                    mQry4 = "mjournaldetail"
                    mQry5 = "Mjournal"   ''towards credit universal
                    mQry3 = ""
                End If
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                End If
                Do While rs.EOF <> True
                    ' Several of these sources hold other parties' lines of the same entry, so a
                    ' row is written only when both the date and the pcode match.
                    If rs.Fields("mdate").Value = MDT Then
                        If rs.Fields("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(MDT, "dd/MM/yy"))


                            If Not mQry4 = "footerdetail" Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, mQry3 & LTrim(rs.Fields("mno").Value))
                            Else
                                ' Footer entries take their number prefix from their own type
                                ' field rather than from mQry3.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs.Fields("type").Value & "-" & LTrim(rs.Fields("mno").Value))
                            End If
                            cs = LTrim(rs.Fields("mno").Value)
                            ' For a DR line of this party, the description names the counter party
                            ' from the same entry's CR lines, read from the first record in
                            ' autoinc order. Footer lines are looked up by partycode on lines with
                            ' the same acctype instead.
                            If UCase(rs.Fields("acctype").Value) = "DR" Then
                                If Not mQry4 = "footerdetail" Then
                                    MQRY = "select " & mQry4 & ".pcode,party.pname as p2str from  " & mQry4 & " inner join party on " & mQry4 & ".pcode = party.pcode where mno ='" & LTrim(cs) & "' and ucase(acctype) = 'CR' order by autoinc "    'towards Credit
                                Else
                                    MQRY = "select " & mQry4 & ".partycode,party.pname as p2str from  " & mQry4 & " inner join party on " & mQry4 & ".partycode = party.pcode where mno ='" & LTrim(cs) & "' and ucase(acctype) = 'DR' order by autoinc "    'towards Credit
                                End If
                                rs3 = Nothing
                                rs3 = New ADODB.Recordset
                                rs3.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " + rs3.Fields("P2STR").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                ' The DR amount goes to column 6 and TotalSale and raises Bal. For
                                ' example, an opening 200 Dr. plus a DR line of 500 gives "700.00
                                ' Dr.".
                                TotalSale = TotalSale + rs.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs.Fields("dramount").Value)      ''towards credit
                                ''For personal LeDger dr and cr are on the place of cr and dr.
                                Bal = Bal + rs.Fields("dramount").Value
                                If Not IsNothing(rs3) Then
                                    If rs3.State = 1 Then rs3.Close()
                                    rs3 = Nothing
                                End If
                            Else
                                ' A line whose acctype is neither DR nor CR still gets a row with
                                ' its date and number, but no amount or description, and Bal is
                                ' left unchanged.
                                If UCase(rs.Fields("acctype").Value) = "CR" Then
                                    If Not mQry4 = "footerdetail" Then
                                        MQRY = "select " & mQry4 & ".pcode,party.pname as p2str from  " & mQry4 & " inner join party on " & mQry4 & ".pcode = party.pcode where mno ='" & LTrim(cs) & "' and ucase(acctype) = 'DR' order by autoinc "    'towards Credit
                                    Else
                                        MQRY = "select " & mQry4 & ".partycode,party.pname as p2str from  " & mQry4 & " inner join party on " & mQry4 & ".partycode = party.pcode where mno ='" & LTrim(cs) & "' and ucase(acctype) = 'CR' order by autoinc "    'towards Credit
                                    End If
                                    rs3 = Nothing
                                    rs3 = New ADODB.Recordset
                                    rs3.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " + rs3.Fields("P2STR").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, rs.Fields("cramount").Value)
                                    ' The CR amount goes to column 7 and CrAmt and lowers Bal. For
                                    ' example, 200 Dr. less 500 gives -300, shown as "300.00 Cr.".
                                    CrAmt = CrAmt + rs.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")      ''towards credit
                                    Bal = Bal - rs.Fields("cramount").Value
                                    If Not IsNothing(rs3) Then
                                        If rs3.State = 1 Then rs3.Close()
                                        rs3 = Nothing
                                    End If
                                End If
                            End If


                            If Bal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal * (-1)), "########0.00") & " Cr.")
                            End If
                            If Not mQry4 = "footerdetail" Then
                                ' The narration and payment details come from the header row with
                                ' the same mno in table mQry5.
                                MQRY = "select " & mQry5 & ".* from  " & mQry5 & " where mno='" & LTrim(rs.Fields("mno").Value) & "'"     ''towards Credit
                                rs10 = Nothing
                                rs10 = New ADODB.Recordset
                                rs10.Open(MQRY, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                If rs10.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs10.Fields("narration").Value)      ''towards credit


                                    ' Any mop other than "C" adds column 11, built from the
                                    ' payment number and date, payee, bank and clearing date of
                                    ' the header row.
                                    If rs10.Fields("mop").Value <> "C" Then ''Check The CheqNo
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(rs10.Fields("mopno").Value)) & " Dt." & Format(rs10.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rs10.Fields("moppay").Value)) & ", " & LTrim(RTrim(rs10.Fields("mopbank").Value)) & " C. Dt." & Format(rs10.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If

                                End If
                            Else
                                ' Footer rows take their remarks from the detail line, because
                                ' there is no header table to read.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs.Fields("remarks").Value.ToString)
                            End If
                            I = I + 1

                        End If
                    End If
                    rs.MoveNext()
                Loop
                a1 = a1 + 1
            Loop
            ' The loop stops once MDT passes cdt2. If cdt1 is later than cdt2, the body never runs
            ' and only the opening and total rows appear.
            MDT = MDT.AddDays(1)
        Loop

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The total goes on the single row appended just above, at index Rows - 1, directly after
        ' the last detail row.
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True

        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")



        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 7
        myform.MSHFlexGrid1.cellfontbold = True

        ' The totals print as raw numbers, while the balance cells use the "########0.00" format.
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, CrAmt)
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.cellfontbold = True

        myform.MSHFlexGrid1.set_TextMatrix(I, 6, TotalSale)


        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellfontbold = True
        ' The closing balance uses the same sign rule as the detail rows. For example, an opening
        ' 1000 Dr. with debits of 500 and credits of 2000 ends at -500, shown as "500.00 Cr.".
        If Bal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal), "########0.00") & " Dr.")

        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(Bal * (-1)), "########0.00") & " Cr.")
        End If

        ' The connection is released only if it is still open, so closing it does not raise when
        ' it is already shut.
        If cnn.State = 1 Then
            cnn.Close()
            cnn = Nothing
        End If

        ' The function returns Rows, which is one past the total row's index, so a caller can
        ' write its next section starting at that row.
        I = myform.MSHFlexGrid1.Rows
        '' End of First
        VLedger_withp = I
    End Function


End Class
