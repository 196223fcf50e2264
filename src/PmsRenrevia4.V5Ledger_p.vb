' Builds a freight-style ledger for one party in a grid on the caller's form, one row per posting,
' with a running balance and a totals row. It reads an opening balance from
' ReturnFreightBalance_p, then loads trade documents (purchases, transfers, sales, wholesale,
' credit and debit notes) and accounting details (money, journal, voucher, footer and mjournal)
' for the date range. A day-by-day loop walks every loaded set and appends a row for each entry
' dated that day. Each posting updates the debit total, the credit total and the balance. The
' function returns the next free grid row after the totals row.
Imports ADODB

Partial Public Class PmsRenrevia4
    Public Function V5Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                        ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, _
                                        ByVal I As Integer)
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row or a Null field of the party is skipped, and so is a failing step while the grid is
        ' filled.
        On Error GoTo 0
        Dim objLog As New clsPmsErrorLog
        ' One connection serves every query in the function. It is closed both on the
        ' party-not-found exit and after the grid is finished.
        Dim cnH As New ADODB.Connection
        cnH.Open(Constring)
        Dim rsParameterH As New Recordset, rsPartyH As New Recordset, rsMoneyH As New Recordset, rsVoucherH As New Recordset, _
            rsJournalH As New Recordset
        ' tpurchaseH sums the debit column (grid column 3), sdateH sums the credit column (column
        ' 4), and balH is the running balance (column 5). As locals, the two totals start at zero
        ' on each call.
        Dim StrH As String, AcCodeH As String, AcNameH As String, FDateH As Date, LedgerTypeH As Integer, AccountTypeH As String, _
             TDateH As Date, J1H As Integer, J3H As Integer, J4H As Integer, J5H As Integer, J6H As Integer, MNOH As String, _
             snodrH As String, snocrH As String, ChqnoH As String, tamountH As Double, balH As Double, tpurchaseH As Double, _
            sdateH As Double, bdateH As Date, SHead As String, CurDateH As Date, J7H As Integer
        Dim BankAccH As New Recordset, CreditAccH As New Recordset, DebitAccH As New Recordset, MoneyAccH As New Recordset, _
            JournalAccH As New Recordset, VoucherAccH As New Recordset, PurchaseAccH As New Recordset, SaleAccH As New Recordset, _
            WholeSaleA As New Recordset, TransferINA As New Recordset, TransferOutA As New Recordset, GenAccH As New Recordset, _
            rsTdate2H As New Recordset, MJournalAccH As New Recordset
        Dim AmtH(7) As String, OpbalH As Double, RSLocH As New Recordset, TempPartyH As New Recordset, TransferOUTQ As Double, _
        TempRateH As Double, RSwodH As New Recordset, RSProdH As New Recordset, RSTransH As New Recordset, Column As String, _
                FIndexH As Integer, Prodname As String
        Dim X As Integer, cdt1_i As Date, AccountH As New Recordset, RSAcc As New Recordset, SpecialAcc As New Recordset, _
            SChq As String, FMNO As String
        'Construction of the recordsets
        StrH = "SELECT * FROM PARAMETER"
        rsParameterH = Nothing
        rsParameterH = New Recordset
        ' The first PARAMETER row is the current record of this static recordset. It supplies the
        ' tinreportword and toutreportword prefixes for transfer document numbers.
        rsParameterH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        StrH = "SELECT * FROM Party"
        rsPartyH = Nothing
        rsPartyH = New Recordset
        ' The whole Party table is loaded once. For each trade row, a Filter narrows it to that
        ' row's pcode so the other party's name can be shown.
        rsPartyH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        StrH = "SELECT * FROM [money]"
        rsMoneyH = Nothing
        rsMoneyH = New Recordset
        rsMoneyH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        StrH = "SELECT * FROM voucher"
        rsVoucherH = Nothing
        rsVoucherH = New Recordset
        rsVoucherH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        StrH = "SELECT * FROM journal"
        rsJournalH = Nothing
        rsJournalH = New Recordset
        rsJournalH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        'End of recordsets
        Dim spcode As String
        ' PC is an Integer, so it is concatenated into the SQL as a bare number.
        StrH = "Select * from Party Where party.pcode= " & PC & ""
        RSLocH = Nothing
        RSLocH = New Recordset
        RSLocH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        ' A static cursor reports a real RecordCount, so a count of zero means no party with this
        ' code exists.
        If RSLocH.RecordCount > 0 Then
            ' A Null pname or accounttype cannot be assigned to a String. Resuming past the error
            ' leaves that variable unset instead of stopping the report.
            On Error Resume Next
            SHead = RSLocH.Fields("pname").Value
            AccountTypeH = RSLocH.Fields("accounttype").Value
            On Error GoTo 0
        Else
            ' The function leaves here without setting a result, and nothing is written to the
            ' grid.
            MsgBox("party Not Found")
            cnH.Close()
            Exit Function
        End If
        'End of party Routine

        Dim RSCom As New Recordset
        RSCom = Nothing
        RSCom = New Recordset
        ' Only the first company row is read. Its yearfrom value is the start date handed to the
        ' opening-balance routine.
        RSCom.Open("select * from company", cnH, CursorTypeEnum.adOpenStatic)
        ' If the company table is empty, reading the field raises an error. CurDateH then keeps
        ' its default Date value.
        On Error Resume Next
        CurDateH = RSCom.Fields("yearfrom").Value
        On Error GoTo 0
        ' The opening balance covers everything up to the day before p_dt11. A positive result is
        ' shown as Dr and a negative one as Cr.
        balH = ReturnFreightBalance_p(PC, CurDateH, p_dt11.AddDays(-1), Nothing, Constring)
        'the Table 1 to contain the opening balance
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        J7H = 0

        ' The date strings go inside # delimiters, Jet/Access date-literal syntax, so p_Dt1 and
        ' p_Dt2 must be in a form that database parses as dates. Sale and wholesale filter on
        ' invdate, while purchase and transfer-in filter on sdate; the day loop later matches
        ' those same fields.
        StrH = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        SaleAccH = Nothing
        SaleAccH = New Recordset
        SaleAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        ' The set is walked to EOF and then rewound to its first row. The day loop also calls
        ' MoveFirst on each set before scanning it.
        If SaleAccH.RecordCount > 0 Then
            SaleAccH.MoveFirst()
            Do While SaleAccH.EOF = False
                J7H = J7H + 1
                SaleAccH.MoveNext()
            Loop
        End If
        If SaleAccH.RecordCount > 0 Then
            SaleAccH.MoveFirst()
        End If
        ' Purchases are selected by sdate but ordered by invdate. The day loop matches them on
        ' sdate.
        StrH = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        PurchaseAccH = Nothing
        PurchaseAccH = New Recordset
        PurchaseAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If PurchaseAccH.RecordCount > 0 Then
            PurchaseAccH.MoveFirst()
            Do While PurchaseAccH.EOF = False
                PurchaseAccH.MoveNext()
            Loop
        End If
        If PurchaseAccH.RecordCount > 0 Then
            PurchaseAccH.MoveFirst()
        End If
        J7H = 0
        StrH = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        WholeSaleA = Nothing
        WholeSaleA = New Recordset
        WholeSaleA.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If WholeSaleA.RecordCount > 0 Then
            WholeSaleA.MoveFirst()
            Do While WholeSaleA.EOF = False
                J7H = J7H + 1
                WholeSaleA.MoveNext()
            Loop
        End If
        If WholeSaleA.RecordCount > 0 Then
            WholeSaleA.MoveFirst()
        End If
        TransferOUTQ = 0
        ' Only transfers flagged postinginaccount = true are included. val(invno) orders text
        ' invoice numbers numerically, so "10" sorts after "9".
        StrH = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        TransferOutA = Nothing
        TransferOutA = New Recordset
        TransferOutA.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If TransferOutA.RecordCount > 0 Then
            TransferOutA.MoveFirst()
            Do While TransferOutA.EOF = False
                J7H = J7H + 1
                TransferOutA.MoveNext()
            Loop
        End If
        If TransferOutA.RecordCount > 0 Then
            TransferOutA.MoveFirst()
        End If
        StrH = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],autoinc"
        TransferINA = Nothing
        TransferINA = New Recordset
        TransferINA.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If TransferINA.RecordCount > 0 Then
            TransferINA.MoveFirst()
            Do While TransferINA.EOF = False
                TransferINA.MoveNext()
            Loop
        End If
        If TransferINA.RecordCount > 0 Then
            TransferINA.MoveFirst()
        End If
        J5H = 0
        ' Credit and debit notes share the creditdate and creditno field names, and both are
        ' limited to rows posted in accounts.
        StrH = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        CreditAccH = Nothing
        CreditAccH = New Recordset
        CreditAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If CreditAccH.RecordCount > 0 Then
            CreditAccH.MoveFirst()
            Do While CreditAccH.EOF = False
                J5H = J5H + 1
                CreditAccH.MoveNext()
            Loop
        End If
        If CreditAccH.RecordCount > 0 Then
            CreditAccH.MoveFirst()
        End If
        StrH = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        DebitAccH = Nothing
        DebitAccH = New Recordset
        DebitAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If DebitAccH.RecordCount > 0 Then
            DebitAccH.MoveFirst()
            Do While DebitAccH.EOF = False
                DebitAccH.MoveNext()
            Loop
        End If
        If DebitAccH.RecordCount > 0 Then
            DebitAccH.MoveFirst()
        End If
        'three kinds of money transactions
        J3H = 0
        ' Unlike the trade tables above, the accounting detail tables are filtered to the party
        ' PC. The trade tables contribute rows from every party.
        StrH = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        MoneyAccH = Nothing
        MoneyAccH = New Recordset
        MoneyAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If MoneyAccH.RecordCount > 0 Then
            MoneyAccH.MoveFirst()
            Do While MoneyAccH.EOF = False
                J3H = J3H + 1
                MoneyAccH.MoveNext()
            Loop
        End If
        J6H = 0
        ' The LEFT JOIN leaves the selected columns as voucherdetail's only. IN holds just the
        ' single code PC.
        StrH = "select voucherdetail.* from  (voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO = VOUCHER.MNO)where" _
        & " VOUCHERDETAIL.pcode IN ( " & LTrim(Val(PC)) & ") and " _
        & " VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        VoucherAccH = Nothing
        VoucherAccH = New Recordset
        VoucherAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If VoucherAccH.RecordCount > 0 Then
            VoucherAccH.MoveFirst()
            Do While VoucherAccH.EOF = False
                J6H = J6H + 1
                VoucherAccH.MoveNext()
            Loop
        End If
        J4H = 0
        StrH = "select journaldetail.* from  (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO) where" _
        & " JOURNALDETAIL.pcode IN ( " & LTrim(Val(PC)) & ") and " _
        & " JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        JournalAccH = Nothing
        JournalAccH = New Recordset
        JournalAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If JournalAccH.RecordCount > 0 Then
            JournalAccH.MoveFirst()
            Do While JournalAccH.EOF = False
                J6H = J6H + 1
                JournalAccH.MoveNext()
            Loop
        End If
        ' Footer details carry their own type and remarks. The grid later uses these in place of a
        ' header-table lookup.
        StrH = "select footerdetail.* from  footerdetail WHERE " _
         & "pcode IN ( " & LTrim(Val(PC)) & ") and " _
        & " mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        GenAccH = Nothing
        GenAccH = New Recordset
        GenAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        If GenAccH.RecordCount > 0 Then
            GenAccH.MoveFirst()
        End If
        StrH = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)" _
         & "where MJOURNALDETAIL.pcode IN " & " (" & LTrim(Val(PC)) & ") and " _
        & " MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        MJournalAccH = Nothing
        MJournalAccH = New Recordset
        MJournalAccH.Open(StrH, cnH, CursorTypeEnum.adOpenStatic)
        ' From here to the end, any failing statement is skipped and the next one runs. A missing
        ' field, a Null value or an empty lookup leaves that grid cell unchanged.
        On Error Resume Next
        If MJournalAccH.RecordCount > 0 Then
            MJournalAccH.MoveFirst()
        End If
        myform.MSHFlexGrid1.Rows = (I + 1)
        ' The day loop runs from cdt1 to cdt2, not from p_dt11/p_dt22. Entries loaded by the
        ' queries show only when their date falls inside this range.
        cdt1_i = cdt1
        TransferOUTQ = 0
        'transferring the values into first two columns of the columns & date increment.
        myform.MSHFlexGrid1.TextMatrix(I, 1) = "Op. Bal. :"
        ' A zero opening balance leaves column 5 blank. For example, balH = -250.5 prints "250.50
        ' Cr.".
        If balH > 0 Then
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH), "########0.00") & " Dr."
        ElseIf balH < 0 Then
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH * -1), "########0.00") & " Cr."
        End If
        I = I + 1
        ' Within each day, rows come in a fixed order: purchases, transfer-ins, sales, wholesale,
        ' transfer-outs, credit notes, debit notes, then money, journal, voucher, footer and
        ' mjournal. Every loaded set is scanned in full once per day.
        Do While cdt1_i <= cdt2
            TempPartyH = Nothing
            SHead = " "
            ChqnoH = " "
            X = 1
            ' X chooses which recordset the shared inner loop reads. Purchases and transfer-ins
            ' are handled alike, with prefixes PUR- and the parameter word.
            Do While X <= 2
                If X = 1 Then
                    ' TempPartyH refers to the same recordset object, so moving it moves
                    ' PurchaseAccH's own cursor.
                    TempPartyH = PurchaseAccH
                    SHead = "purchasedetail"
                    ChqnoH = "PUR-"
                ElseIf X = 2 Then
                    TempPartyH = TransferINA
                    SHead = "transferindetail"
                    ' The document number prefix for transfer-ins comes from the PARAMETER row,
                    ' followed by a hyphen.
                    ChqnoH = rsParameterH!tinreportword + "-"
                End If
                If TempPartyH.RecordCount > 0 Then TempPartyH.MoveFirst()
                Do Until TempPartyH.EOF
                    ' A row matches only when its stored sdate equals the current day exactly.
                    If TempPartyH.Fields("sdate").Value = cdt1_i Then
                        ' Column is assigned only when PC is 10. The amount posted to the ledger
                        ' is the freight field of each document.
                        If PC = 10 Then Column = "frieght"
                        TempRateH = 0
                        ' Going through Format rounds the amount to two decimals before it becomes
                        ' a Double. For example, 120.456 becomes 120.46.
                        TempRateH = Format(TempPartyH.Fields(Column).Value, "########0.00")
                        If TempRateH <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1_i, "dd/MM/yy")
                            ' If no party matches the row's pcode, the description cell stays
                            ' empty. The name is followed by the document's gross value in
                            ' parentheses.
                            rsPartyH.Filter = "pcode=" & TempPartyH.Fields("pcode").Value
                            If rsPartyH.RecordCount > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(rsPartyH.Fields("pname").Value) & "  (" & Val(TempPartyH.Fields("gross").Value) & ")"
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = ChqnoH & LTrim(TempPartyH.Fields("sno").Value)
                            ' For purchases and transfer-ins, positive freight is a debit that
                            ' raises the balance, and negative freight is a credit of its
                            ' magnitude. For example, balH 100 plus freight 120.46 gives 220.46
                            ' Dr.
                            If PC = 10 Then
                                If TempRateH > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = TempRateH
                                    tpurchaseH = tpurchaseH + TempRateH
                                    balH = balH + TempRateH
                                Else
                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = TempRateH * -1
                                    sdateH = sdateH + TempRateH * -1
                                    balH = balH - TempRateH * -1
                                End If
                            End If
                            'changes in fright status and in total fright balance has been done
                            If balH > 0 Then
                                ' A balance of exactly zero falls to the Cr branch and prints
                                ' "0.00 Cr.".
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH), "########0.00") & " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH * -1), "########0.00") & " Cr."
                            End If
                            ' ToString turns a Null remark into an empty string rather than
                            ' failing.
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = TempPartyH.Fields("remarks").Value.ToString
                            I = I + 1
                        End If
                    End If
                    TempPartyH.MoveNext()
                Loop
                X = X + 1
            Loop
            TempPartyH = Nothing
            SHead = " "
            ChqnoH = " "
            X = 1
            Do While X <= 3
                If X = 1 Then
                    ' Sales, wholesale and transfer-outs use the opposite sign to purchases. They
                    ' are matched on invdate and numbered from invno.
                    TempPartyH = SaleAccH
                    SHead = "saledetail"
                    ChqnoH = "SALE-"
                ElseIf X = 2 Then
                    TempPartyH = WholeSaleA
                    SHead = "wholesaledetail"
                    ChqnoH = "WHL-"
                ElseIf X = 3 Then
                    TempPartyH = TransferOutA
                    SHead = "transferoutdetail"
                    ChqnoH = rsParameterH!toutreportword + "-"
                End If
                If TempPartyH.RecordCount > 0 Then TempPartyH.MoveFirst()
                Do Until TempPartyH.EOF
                    If TempPartyH.Fields("invdate").Value = cdt1_i Then
                        If PC = 10 Then Column = "frieght"
                        TempRateH = Format(TempPartyH.Fields(Column).Value, "########0.00")
                        If TempRateH <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1_i, "dd/MM/yy")
                            rsPartyH.Filter = "pcode=" & TempPartyH.Fields("pcode").Value
                            If rsPartyH.RecordCount > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(rsPartyH.Fields("pname").Value) & "  (" & Val(TempPartyH.Fields("gross").Value) & ")"
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = ChqnoH & LTrim(TempPartyH.Fields("invno").Value)
                            If PC = 10 Then
                                ' Positive freight on an outgoing document is a credit that lowers
                                ' the balance. The debit cell of the row is cleared.
                                If TempRateH > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = TempRateH
                                    sdateH = sdateH + TempRateH
                                    balH = balH - TempRateH
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                                Else
                                    ' Negative freight on an outgoing document is posted as a
                                    ' debit of its magnitude and raises the balance.
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = TempRateH * -1
                                    tpurchaseH = tpurchaseH + TempRateH * -1
                                    balH = balH + TempRateH * -1
                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                                End If
                            End If
                            If balH > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH), "########0.00") & " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH * -1), "########0.00") & " Cr."
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = TempPartyH.Fields("remarks").Value.ToString
                            I = I + 1
                        End If
                    End If
                    TempPartyH.MoveNext()
                Loop
                X = X + 1
            Loop
            ' Credit notes are rewound and scanned for the current day. Their rows are labelled
            ' "By -" and numbered CDT-.
            If CreditAccH.RecordCount > 0 Then CreditAccH.MoveFirst()
            Do While CreditAccH.EOF = False
                If CreditAccH.Fields("creditdate").Value = cdt1_i Then
                    ' Credit notes take their amount from the field named freight.
                    If PC = 10 Then Column = "freight"
                    TempRateH = Format(CreditAccH.Fields(Column).Value, "########0.00")
                    If TempRateH <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1_i, "dd/MM/yy")
                        rsPartyH.Filter = "pcode=" & CreditAccH.Fields("pcode").Value
                        If rsPartyH.RecordCount > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(rsPartyH.Fields("pname").Value) & "  (" & Val(CreditAccH.Fields("gross").Value) & ")"
                        End If
                        myform.MSHFlexGrid1.TextMatrix(I, 2) = "CDT-" & LTrim(CreditAccH.Fields("creditno").Value)
                        If PC = 10 Then
                            ' A positive credit-note amount is a debit that raises the balance. A
                            ' negative one is a credit shown formatted to two decimals.
                            If TempRateH > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 3) = TempRateH
                                tpurchaseH = tpurchaseH + TempRateH
                                balH = balH + TempRateH
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(TempRateH * -1, "########0.00")
                                sdateH = sdateH + TempRateH * -1
                                balH = balH - TempRateH * -1
                            End If
                        End If
                        If balH > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH), "########0.00") & " Dr."
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH * -1), "########0.00") & " Cr."
                        End If
                        myform.MSHFlexGrid1.TextMatrix(I, 6) = CreditAccH.Fields("remarks").Value.ToString
                        I = I + 1
                    End If
                End If
                CreditAccH.MoveNext()
            Loop
            If DebitAccH.RecordCount > 0 Then DebitAccH.MoveFirst()
            Do While DebitAccH.EOF = False
                If DebitAccH.Fields("creditdate").Value = cdt1_i Then
                    ' Debit notes take their amount from otheradj. A positive value is a credit
                    ' that lowers the balance.
                    If PC = 10 Then Column = "otheradj"
                    TempRateH = Format(DebitAccH.Fields(Column).Value, "########0.00")
                    If TempRateH <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1_i, "dd/MM/yy")
                        rsPartyH.Filter = "pcode=" & DebitAccH.Fields("pcode").Value
                        If rsPartyH.RecordCount > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(rsPartyH.Fields("pname").Value) & "  (" & Val(DebitAccH.Fields("gross").Value) & ")"
                        End If
                        myform.MSHFlexGrid1.TextMatrix(I, 2) = "DBT-" & LTrim(DebitAccH.Fields("creditno").Value)
                        If PC = 10 Then
                            If TempRateH > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 4) = TempRateH
                                sdateH = sdateH + TempRateH
                                balH = balH - TempRateH
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 3) = TempRateH * -1
                                tpurchaseH = tpurchaseH + TempRateH * -1
                                balH = balH + TempRateH * -1
                            End If
                        End If
                        If balH > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH), "########0.00") & " Dr."
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH * -1), "########0.00") & " Cr."
                        End If
                        myform.MSHFlexGrid1.TextMatrix(I, 6) = DebitAccH.Fields("remarks").Value.ToString
                        I = I + 1
                    End If
                End If
                DebitAccH.MoveNext()
            Loop
            TempPartyH = Nothing
            SHead = " "
            SChq = " "
            ChqnoH = " "
            X = 1
            ' Five accounting detail sets share one loop. ChqnoH names each set's header table,
            ' used later for narration, and SChq is its number prefix.
            Do While X <= 5
                If X = 1 Then
                    TempPartyH = MoneyAccH
                    SpecialAcc = rsMoneyH
                    SHead = "moneydetail"
                    ChqnoH = "[Money]"
                    SChq = "MRT-"
                ElseIf X = 2 Then
                    TempPartyH = JournalAccH
                    SpecialAcc = rsJournalH
                    SHead = "journaldetail"
                    ChqnoH = "Journal"
                    SChq = "JRL-"
                ElseIf X = 3 Then
                    TempPartyH = VoucherAccH
                    SpecialAcc = rsVoucherH
                    SHead = "voucherdetail"
                    ChqnoH = "Voucher"
                    SChq = "VHR-"
                ElseIf X = 4 Then
                    ' Footer rows have no header table lookup. Their number is built from the
                    ' row's own type field.
                    TempPartyH = GenAccH
                    SpecialAcc = Nothing
                    SHead = "footerdetail"
                    ChqnoH = ""
                    SChq = ""
                ElseIf X = 5 Then
                    TempPartyH = MJournalAccH
                    SpecialAcc = Nothing
                    SHead = "mjournaldetail"
                    ChqnoH = "Mjournal"
                    SChq = ""
                End If

                If TempPartyH.RecordCount > 0 Then TempPartyH.MoveFirst()
                Do Until TempPartyH.EOF
                    If TempPartyH.Fields("mdate").Value = cdt1_i Then
                        ' The pcode check repeats the SQL filter, so every posted row belongs to
                        ' party PC.
                        If TempPartyH.Fields("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1_i, "dd/MM/yy")
                            If X <> 4 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = SChq & LTrim(TempPartyH.Fields("mno").Value)
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = TempPartyH.Fields("type").Value & "-" & LTrim(TempPartyH.Fields("mno").Value)
                            End If
                            'made to accomadate string mno for sno from code 
                            FMNO = LTrim(TempPartyH.Fields("mno").Value)
                            ' The side of the posting (acctype, case-insensitive) decides both the
                            ' column and the counter-party lookup.
                            Select Case UCase(TempPartyH.Fields("acctype").Value)
                                Case "DR"
                                    AccountH = Nothing
                                    AccountH = New Recordset
                                    ' The counter-party is the first row, by autoinc, in the same
                                    ' detail table with the same mno and the opposite side. Footer
                                    ' rows match on partycode and the same side instead. Quotes in
                                    ' mno are doubled so the literal stays valid.
                                    If X <> 4 Then
                                        AccountH.Open("select " & SHead & ".pcode,party.pname as p2str from  " & _
                                                                        SHead & " inner join party on " & SHead & ".pcode = party.pcode where mno ='" _
                                                                    & Replace(LTrim(FMNO), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", cnH, CursorTypeEnum.adOpenStatic)
                                    Else
                                        AccountH.Open("select " & SHead & ".partycode,party.pname as p2str from  " & _
                                                                    SHead & " inner join party on " & SHead & ".partycode = party.pcode where mno ='" _
                                                                & Replace(LTrim(FMNO), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", cnH, CursorTypeEnum.adOpenStatic)
                                    End If
                                    ' If no counter-party row is found, reading p2str fails, the
                                    ' error is skipped, and the description stays blank.
                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "To " & AccountH.Fields("p2str").Value
                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                                    ' A DR row adds dramount to the debit total and raises the
                                    ' running balance.
                                    tpurchaseH = tpurchaseH + TempPartyH.Fields("dramount").Value
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = TempPartyH.Fields("dramount").Value
                                    balH = balH + TempPartyH.Fields("dramount").Value
                                ' Any acctype other than DR or CR posts no amount. The row still
                                ' receives a date, a number and the unchanged balance.
                                Case Else
                                    Select Case UCase(TempPartyH.Fields("acctype").Value)
                                        Case "CR"
                                            AccountH = Nothing
                                            AccountH = New Recordset
                                            If X <> 4 Then
                                                AccountH.Open("select " & SHead & ".pcode,party.pname as p2str from  " & _
                                                                   SHead & " inner join party on " & SHead & ".pcode = party.pcode where mno ='" _
                                                                   & Replace(LTrim(FMNO), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", cnH, CursorTypeEnum.adOpenStatic)
                                            Else
                                                AccountH.Open("select " & SHead & ".partycode,party.pname as p2str from  " & _
                                                                   SHead & " inner join party on " & SHead & ".partycode = party.pcode where mno ='" _
                                                                   & Replace(LTrim(FMNO), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", cnH, CursorTypeEnum.adOpenStatic)
                                            End If
                                            ' A CR row shows the counter-party with "By" and moves
                                            ' cramount into the credit column. The balance is
                                            ' lowered by that amount.
                                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By " & AccountH.Fields("p2str").Value
                                            myform.MSHFlexGrid1.TextMatrix(I, 4) = TempPartyH.Fields("cramount").Value
                                            sdateH = sdateH + TempPartyH.Fields("cramount").Value
                                            myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                                            balH = balH - TempPartyH.Fields("cramount").Value
                                    End Select
                            End Select
                            'changes in fright status and in total fright balance has been done
                            If balH > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH), "########0.00") & " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH * -1), "########0.00") & " Cr."
                            End If
                            ' Money, journal, voucher and mjournal rows look up their header
                            ' record by mno to get the narration.
                            If X <> 4 Then
                                RSAcc = Nothing
                                RSAcc = New Recordset
                                RSAcc.Open("select " & ChqnoH & ".* from  " & ChqnoH & " where mno='" & Replace(LTrim(TempPartyH.Fields("mno").Value), "'", "''") & "'", cnH, CursorTypeEnum.adOpenStatic)
                                If RSAcc.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 6) = RSAcc.Fields("narration").Value
                                    ' When the mode of payment is anything other than "C", column
                                    ' 8 lists the instrument number, its date, the payee, the bank
                                    ' and the clearing date.
                                    If RSAcc.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.TextMatrix(I, 8) = "No. " & LTrim(RTrim(RSAcc.Fields("mopno").Value)) & " Dt." & Format(RSAcc.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(RSAcc.Fields("moppay").Value)) & ", " & _
                                         LTrim(RTrim(RSAcc.Fields("mopbank").Value)) & " C. Dt." & Format(RSAcc.Fields("cleardate").Value, "dd/MM/yy")
                                    End If
                                End If
                            Else
                                ' Footer rows use their own remarks field as the narration.
                                If Not IsDBNull(TempPartyH.Fields("remarks").Value.ToString) Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 6) = TempPartyH.Fields("remarks").Value.ToString
                                End If
                            End If
                            I = I + 1
                        End If
                    End If
                    TempPartyH.MoveNext()
                Loop
                X = X + 1
            Loop
            ' The loop moves to the next calendar day until it passes cdt2.
            cdt1_i = cdt1_i.AddDays(1)
        Loop
        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        ' The date cell of the row just above the totals, the last entry or the opening balance,
        ' is coloured blue.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
        myform.MSHFlexGrid1.TextMatrix(I, 1) = "TOTAL : "
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        ' Cell formatting in the grid applies to the current cell, so Row and Col are set before
        ' each CellFontBold.
        myform.MSHFlexGrid1.CellFontBold = True

        ' The credit total goes in column 4 and the debit total in column 3, as unformatted
        ' numbers.
        myform.MSHFlexGrid1.TextMatrix(I, 4) = sdateH
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.TextMatrix(I, 3) = tpurchaseH
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        ' The closing balance follows the same rule as every row: positive is Dr, while zero or
        ' negative is Cr.
        If balH > 0 Then
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH), "########0.00") & " Dr."
        Else
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(balH * -1), "########0.00") & " Cr."
        End If
        ' The connection is closed only if it is still open.
        If cnH.State = ADODB.ObjectStateEnum.adStateOpen Then
            cnH.Close()
            cnH = Nothing
        End If

        I = I + 1
        ' The result is one past the totals row. For example, with the opening balance at row 5
        ' and three entries in rows 6 to 8, the totals land in row 9 and the function returns 10.
        V5Ledger_p = I


    End Function
End Class
