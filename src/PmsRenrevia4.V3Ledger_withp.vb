Imports ADODB


Partial Public Class PmsRenrevia4

    Public Function V3Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row or a Null field of the party is skipped, and so is a failing step while the grid is
        ' filled.
        On Error GoTo 0
        Dim Err1 As New clsPmsErrorLog
        Dim RsMoney, RsVoucher, cnset, RsJournal As New ADODB.Recordset
        Dim Cn As New ADODB.Connection
        ' This one connection serves every query below. It is closed either on the party-not-found
        ' exit or after the TOTAL row is written.
        Cn.Open(Constring)
        Dim SqlStr As String
        Dim intMoney, intJournal, CrCount, j, DrCount, intCredit, intVoucher As Integer
        Dim CompFromDate, Date2 As Date
        Dim TotalCr, TotalDr, f1 As Double
        Dim fldname, PurchaseDate1, SaleDate1, MTYPE As String
        Dim IgrossAmt, TotalDrCr As Double
        Dim WhatFieldIs As String
        Dim RPTParameter As New ADODB.Recordset

        TotalCr = 0
        TotalDr = 0

        ' Each query adds its own # delimiters around these strings, so any # the caller already
        ' put around them is removed first. A value passed as #d# becomes d.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' PARAMETER is read for two fields, tinreportword and toutreportword. They become the
        ' document prefixes for transfers in and transfers out. Because the cursor is never moved,
        ' both are taken from the first row.
        sqlstr = "SELECT * FROM PARAMETER"
        RPTParameter = Nothing

        RPTParameter = New ADODB.Recordset
        RPTParameter.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        ' cnset keeps every party row. The inward and outward document loops set its Filter to one
        ' pcode at a time to print that party's name, instead of running a query per row.
        sqlstr = "SELECT * FROM Party"
        cnset = Nothing
        cnset = New ADODB.Recordset
        cnset.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)

        sqlstr = "SELECT * FROM [money]"
        RsMoney = Nothing
        RsMoney = New ADODB.Recordset
        RsMoney.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)

        sqlstr = "SELECT * FROM voucher"
        RsVoucher = Nothing
        RsVoucher = New ADODB.Recordset
        RsVoucher.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)

        sqlstr = "SELECT * FROM journal"
        RsJournal = Nothing
        RsJournal = New ADODB.Recordset
        RsJournal.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)

        Dim Rd, rs1, rs2, RsMoneydetail, RsVoucherDetail, rs3, Rsdetail, rs5 As New ADODB.Recordset
        Dim dramount(0 To 7) As String
        Dim PurchaseRs, rsTransferin, saleRs, WholesaleRs, TransferoutRs, CreditRs, rsDebit, rsJournaldetail, RsFooterDetail, rsmjournaldetail, rsset, CpRs As New ADODB.Recordset
        Dim GroupCode As String
        Dim PartyGroup As String

        ' PC is an Integer, so it goes straight into the SQL text. The party must exist. With no
        ' row, a message box is shown, the connection is closed and the function leaves without
        ' assigning its return value.
        sqlstr = "Select * from Party Where party.pcode= " & PC & ""
        rsset = Nothing
        rsset = New ADODB.Recordset
        rsset.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)

        If rsset.RecordCount > 0 Then
            On Error Resume Next
            GroupCode = rsset.Fields("pname").Value
            PartyGroup = rsset.Fields("accounttype").Value
            On Error GoTo 0
        Else
            Call MsgBox("Party Not Found...!!!")
            Cn.Close()
            Exit Function
        End If

        CpRs = Nothing
        CpRs = New ADODB.Recordset
        ' Only yearfrom of the current first company row is read. If the table is empty, the read
        ' fails and is skipped, and CompFromDate keeps the default Date value.
        CpRs.Open("select * from company", Cn, CursorTypeEnum.adOpenStatic)
        On Error Resume Next
        CompFromDate = CpRs.Fields("yearfrom").Value
        On Error GoTo 0

        Dim valueforbal As Double

        ' The opening balance runs from the company year start to the day before p_dt11. In the
        ' grid a positive balance is shown as Dr and a negative one as Cr, and every posting below
        ' moves this same variable.
        valueforbal = ReturnRoundBalance_p(PC, CompFromDate, p_dt11.AddDays(-1), Nothing, Constring)

        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        DrCount = 0
        CrCount = 0
        ' Purchases are read for all parties in the range, with no pcode filter. The day loop
        ' decides what gets posted. val(sno) sorts numeric text by value, so "10" follows "9".
        ' Each counting loop walks to EOF and then rewinds, and the day loop rewinds again before
        ' every pass.
        sqlstr = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# Order by [sdate],val(sno)"
        PurchaseRs = Nothing
        PurchaseRs = New ADODB.Recordset
        PurchaseRs.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If PurchaseRs.RecordCount > 0 Then
            PurchaseRs.MoveFirst()
            While PurchaseRs.EOF = False
                CrCount = CrCount + 1
                PurchaseRs.MoveNext()
            End While
        End If
        If PurchaseRs.RecordCount > 0 Then
            PurchaseRs.MoveFirst()
        End If

        Dim intTransferin As Integer = 0
        ' Transfers in, transfers out, credits and debits are all limited to rows with
        ' postinginaccount = true.
        sqlstr = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],val(sno)"
        rsTransferin = Nothing
        rsTransferin = New ADODB.Recordset
        rsTransferin.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If rsTransferin.RecordCount > 0 Then
            rsTransferin.MoveFirst()
            While rsTransferin.EOF = False
                intTransferin = intTransferin + 1
                rsTransferin.MoveNext()
            End While
        End If
        If rsTransferin.RecordCount > 0 Then
            rsTransferin.MoveFirst()
        End If

        ' Sales are ordered by invdate then autoinc, and wholesale rows by invdate then invno as
        ' text.
        sqlstr = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        saleRs = Nothing
        saleRs = New ADODB.Recordset
        saleRs.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If saleRs.RecordCount > 0 Then
            saleRs.MoveFirst()
            While saleRs.EOF = False
                DrCount = DrCount + 1
                saleRs.MoveNext()
            End While
        End If
        If saleRs.RecordCount > 0 Then
            saleRs.MoveFirst()
        End If
        ' DrCount restarts here, so after the next two loops it holds the wholesale plus
        ' transfer-out rows only.
        DrCount = 0
        sqlstr = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        WholesaleRs = Nothing
        WholesaleRs = New ADODB.Recordset
        WholesaleRs.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If WholesaleRs.RecordCount > 0 Then
            WholesaleRs.MoveFirst()
            While WholesaleRs.EOF = False
                DrCount = DrCount + 1
                WholesaleRs.MoveNext()
            End While
        End If
        If WholesaleRs.RecordCount > 0 Then
            WholesaleRs.MoveFirst()
        End If

        TotalDrCr = 0

        sqlstr = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        TransferoutRs = Nothing
        TransferoutRs = New ADODB.Recordset
        TransferoutRs.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If TransferoutRs.RecordCount > 0 Then
            TransferoutRs.MoveFirst()
            While TransferoutRs.EOF = False
                DrCount = DrCount + 1
                TransferoutRs.MoveNext()
            End While
        End If
        If TransferoutRs.RecordCount > 0 Then
            TransferoutRs.MoveFirst()
        End If

        intCredit = 0
        ' Credits and debits share the column names creditdate and creditno. Both are ordered by
        ' date, then by the numeric value of creditno.
        sqlstr = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        CreditRs = Nothing
        CreditRs = New ADODB.Recordset
        CreditRs.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If CreditRs.RecordCount > 0 Then
            CreditRs.MoveFirst()
            While CreditRs.EOF = False
                intCredit = intCredit + 1
                CreditRs.MoveNext()
            End While
        End If
        If CreditRs.RecordCount > 0 Then
            CreditRs.MoveFirst()
        End If

        Dim intDebit As Integer = 0
        sqlstr = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsDebit = Nothing
        rsDebit = New ADODB.Recordset
        rsDebit.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If rsDebit.RecordCount > 0 Then
            rsDebit.MoveFirst()
            While rsDebit.EOF = False
                intDebit = intDebit + 1
                rsDebit.MoveNext()
            End While
        End If
        If rsDebit.RecordCount > 0 Then
            rsDebit.MoveFirst()
        End If

        intMoney = 0
        ' Unlike the trade tables, the money, voucher, journal, footer and mjournal detail queries
        ' are filtered to party PC in SQL. LTrim$(CStr(Val(PC))) renders the code as plain digits
        ' for the query text.
        sqlstr = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim$(CStr(Val(PC))) & " order by [mdate],val(mno)"
        RsMoneydetail = Nothing
        RsMoneydetail = New ADODB.Recordset
        RsMoneydetail.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If RsMoneydetail.RecordCount > 0 Then
            RsMoneydetail.MoveFirst()
            While RsMoneydetail.EOF = False
                intMoney = intMoney + 1
                RsMoneydetail.MoveNext()
            End While
        End If

        intVoucher = 0

        ' The left join keeps voucher detail rows even when their voucher header is absent. Only
        ' detail columns are selected.
        sqlstr = "select voucherdetail.* from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno) where voucherdetail.pcode  in( " & LTrim$(CStr(Val(PC))) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucherdetail.mno)"
        RsVoucherDetail = Nothing
        RsVoucherDetail = New ADODB.Recordset
        RsVoucherDetail.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)

        If RsVoucherDetail.RecordCount > 0 Then
            RsVoucherDetail.MoveFirst()
            While RsVoucherDetail.EOF = False
                intVoucher = intVoucher + 1
                RsVoucherDetail.MoveNext()
            End While
        End If

        intJournal = 0

        sqlstr = "select journaldetail.* from (journaldetail left join journal on journaldetail.mno = journal.mno) where  journaldetail.pcode in (" & LTrim$(CStr(Val(PC))) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"
        rsJournaldetail = Nothing
        rsJournaldetail = New ADODB.Recordset
        rsJournaldetail.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)


        If rsJournaldetail.RecordCount > 0 Then
            rsJournaldetail.MoveFirst()
            While rsJournaldetail.EOF = False
                intVoucher = intVoucher + 1
                rsJournaldetail.MoveNext()
            End While
        End If
        ' Footer and mjournal details are only rewound, not counted. Their rows are ordered by
        ' date, then by the numeric value of mno.
        sqlstr = "select footerdetail.* from  footerdetail  where pcode in (" & LTrim$(CStr(Val(PC))) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        RsFooterDetail = Nothing
        RsFooterDetail = New ADODB.Recordset
        RsFooterDetail.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        If RsFooterDetail.RecordCount > 0 Then
            RsFooterDetail.MoveFirst()
        End If

        sqlstr = "select mjournaldetail.* from ( mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno) where mjournaldetail.pcode in ( " & LTrim$(CStr(Val(PC))) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"
        rsmjournaldetail = Nothing
        rsmjournaldetail = New ADODB.Recordset
        rsmjournaldetail.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
        ' This setting stays in force to the end of the function. The opening row, every posting,
        ' the totals, the connection close and the user log all continue past a statement that
        ' fails.
        On Error Resume Next
        If rsmjournaldetail.RecordCount > 0 Then
            rsmjournaldetail.MoveFirst()
        End If

        myform.MSHFlexGrid1.Rows = (I + 1)

        Date2 = cdt1

        f1 = 0

        ' A zero opening balance leaves column 8 blank. A negative one is shown without its sign,
        ' so -1250.5 prints as "1250.50 Cr.".
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")
        If (valueforbal) > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal), "########0.00") & " Dr.")
        Else
            If valueforbal < 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal * -1), "########0.00") & " Cr.")
            End If
        End If
        I = I + 1
        ' There is one pass per calendar day, from cdt1 to cdt2 inclusive. Within a day, rows are
        ' emitted in a fixed order: purchases, transfers in, sales, wholesale, transfers out,
        ' credits, debits, then the money, journal, voucher, footer and mjournal details. Every
        ' recordset is rescanned from its start each day, so the work grows with days times rows.
        While Date2 <= cdt2
            Rsdetail = Nothing
            SaleDate1 = " "
            PurchaseDate1 = " "
            ' The two inward document kinds share one body. j picks the recordset and the column 2
            ' prefix: PUR- for purchases, or the PARAMETER word plus a dash for transfers in.
            For j = 1 To 2
                If j = 1 Then
                    Rsdetail = PurchaseRs
                    PurchaseDate1 = "PUR-"
                    SaleDate1 = "purchasedetail"
                ElseIf j = 2 Then
                    Rsdetail = rsTransferin
                    PurchaseDate1 = RPTParameter.Fields("tinreportword").Value + "-"
                    SaleDate1 = "transferindetail"
                End If
                If Rsdetail.RecordCount > 0 Then
                    Rsdetail.MoveFirst()
                End If
                While Rsdetail.EOF = False
                    ' Only rows dated on the current day are posted. Any other row just advances
                    ' the scan.
                    If Rsdetail.Fields("sdate").Value = Date2 Then
                        ' WhatFieldIs is assigned only when PC is 8. The amount read is then the
                        ' row's roundedoff value.
                        If PC = 8 Then
                            WhatFieldIs = "roundedoff"
                        End If
                        IgrossAmt = Rsdetail.Fields(WhatFieldIs).Value
                        If IgrossAmt <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Date2, "dd/MM/yy"))
                            ' The filter narrows cnset to the document's party. With no match,
                            ' column 1 is left empty. Otherwise it reads "By - name  (gross)",
                            ' with Val turning the gross field into a number.
                            cnset.Filter = "pcode=" & Rsdetail.Fields("pcode").Value
                            If cnset.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim$(cnset.Fields("pname").Value) & "  (" & Val(Rsdetail.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, PurchaseDate1 & (LTrim$(Rsdetail.Fields("sno").Value)))
                            ' For inward documents, a positive amount goes to Dr column 6 and
                            ' raises the balance. A negative amount shows as positive in Cr column
                            ' 7 and lowers it. Example: opening 500 Dr plus a purchase of -0.30
                            ' gives Cr 0.30 and a balance of "499.70 Dr.". The Dr cell gets the
                            ' raw number, while the Cr cell is formatted to two decimals.
                            If PC = 8 Then
                                If IgrossAmt > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, IgrossAmt)
                                    TotalDr = TotalDr + IgrossAmt
                                    valueforbal = valueforbal + IgrossAmt
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Format(IgrossAmt * -1, "#########0.00"))
                                    TotalCr = TotalCr + (IgrossAmt * -1)
                                    valueforbal = valueforbal - (IgrossAmt * -1)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                End If
                            End If
                            ' Column 8 is the running balance after this entry. Unlike the opening
                            ' row, a zero balance here falls to the else branch and prints "0.00
                            ' Cr.".
                            If valueforbal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, Rsdetail.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                    End If
                    Rsdetail.MoveNext()
                End While
            Next

            Rsdetail = Nothing
            SaleDate1 = " "
            PurchaseDate1 = " "
            ' Outward documents mirror the inward loop, matched on invdate and numbered by invno.
            ' The prefixes are SALE-, WHL-, or the PARAMETER transfer-out word plus a dash.
            For j = 1 To 3
                If j = 1 Then
                    Rsdetail = saleRs
                    PurchaseDate1 = "SALE-"
                    SaleDate1 = "saledetail"
                ElseIf j = 2 Then
                    Rsdetail = WholesaleRs
                    PurchaseDate1 = "WHL-"
                    SaleDate1 = "wholesaledetail"
                ElseIf j = 3 Then
                    Rsdetail = TransferoutRs
                    PurchaseDate1 = RPTParameter.Fields("toutreportword").Value + "-"
                    SaleDate1 = "transferoutdetail"
                End If
                If Rsdetail.RecordCount > 0 Then
                    Rsdetail.MoveFirst()
                End If
                While Rsdetail.EOF = False
                    If Rsdetail.Fields("invdate").Value = Date2 Then
                        If PC = 8 Then
                            WhatFieldIs = "roundedoff"
                        End If
                        IgrossAmt = Rsdetail.Fields(WhatFieldIs).Value

                        If IgrossAmt <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Date2, "dd/MM/yy"))

                            cnset.Filter = "pcode=" & Rsdetail.Fields("pcode").Value
                            If cnset.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim$(cnset.Fields("pname").Value) & "  (" & Val(Rsdetail.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, PurchaseDate1 & (LTrim$(Rsdetail.Fields("invno").Value)))
                            ' Outward documents use the reverse sign. A positive amount is a Cr
                            ' that lowers the balance, and a negative one is a Dr that raises it.
                            ' Example: from 499.70 Dr, a sale with roundedoff 0.45 gives Cr 0.45
                            ' and "499.25 Dr.". Both cells are written unformatted here.
                            If PC = 8 Then
                                If IgrossAmt > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, IgrossAmt)
                                    TotalCr = TotalCr + IgrossAmt
                                    valueforbal = valueforbal - IgrossAmt
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, IgrossAmt * -1)
                                    TotalDr = TotalDr + (IgrossAmt * -1)
                                    valueforbal = valueforbal + (IgrossAmt * -1)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                End If
                            End If
                            If valueforbal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, Rsdetail.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                    End If
                    Rsdetail.MoveNext()
                End While
            Next

            ' Credits follow the purchase sign rule: positive goes to Dr and raises the balance.
            ' The party name and gross come from the credit row's own pname and gross fields,
            ' joined by a single space without parentheses. The reference is "CDT - " plus
            ' creditno.
            If CreditRs.RecordCount > 0 Then
                CreditRs.MoveFirst()
            End If
            While CreditRs.EOF = False
                If CreditRs.Fields("creditdate").Value = Date2 Then
                    If PC = 8 Then
                        WhatFieldIs = "roundedoff"
                    End If
                    IgrossAmt = CreditRs.Fields(WhatFieldIs).Value

                    If IgrossAmt <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Date2, "dd/MM/yy"))

                        cnset.Filter = "pcode=" & CreditRs.Fields("pcode").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim$(RTrim(CreditRs.Fields("pname").Value)) & " " & Val(CreditRs.Fields("gross").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim$(RTrim(CreditRs.Fields("creditno").Value)))

                        If PC = 8 Then
                            If IgrossAmt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, IgrossAmt)
                                TotalDr = TotalDr + IgrossAmt
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                valueforbal = valueforbal + IgrossAmt
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, IgrossAmt * -1)
                                TotalCr = TotalCr + (IgrossAmt * -1)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                valueforbal = valueforbal - (IgrossAmt * -1)
                            End If
                        End If
                        If valueforbal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, CreditRs.Fields("remarks").Value.ToString)
                        I = I + 1
                    End If
                End If
                CreditRs.MoveNext()
            End While

            ' Debits follow the sale sign rule: positive goes to Cr and lowers the balance. The
            ' text is "To - name gross" and the reference is "DBT- " plus creditno.
            If rsDebit.RecordCount > 0 Then
                rsDebit.MoveFirst()
            End If
            While rsDebit.EOF = False
                If rsDebit.Fields("creditdate").Value = Date2 Then
                    If PC = 8 Then
                        WhatFieldIs = "roundedoff"
                    End If
                    IgrossAmt = rsDebit.Fields(WhatFieldIs).Value

                    If IgrossAmt <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Date2, "dd/MM/yy"))

                        cnset.Filter = "pcode=" & rsDebit.Fields("pcode").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim$(RTrim(rsDebit.Fields("pname").Value)) & " " & Val(rsDebit.Fields("gross").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT- " & LTrim$(RTrim(rsDebit.Fields("creditno").Value)))

                        If PC = 8 Then
                            If IgrossAmt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, IgrossAmt)
                                TotalCr = TotalCr + IgrossAmt
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                valueforbal = valueforbal - IgrossAmt
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, IgrossAmt * -1)
                                TotalDr = TotalDr + (IgrossAmt * -1)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                valueforbal = valueforbal + (IgrossAmt * -1)
                            End If
                        End If
                        If valueforbal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsDebit.Fields("remarks").Value.ToString)
                        I = I + 1
                    End If
                End If
                rsDebit.MoveNext()
            End While

            Rsdetail = Nothing
            SaleDate1 = " "
            PurchaseDate1 = " "
            fldname = " "
            ' The five detail sources share one body. j picks the detail recordset, the detail
            ' table SaleDate1 used for contra-party lookups, the header table fldname used for
            ' narration, and the column 2 prefix. Footer (j = 4) has no header table and takes its
            ' prefix from its own type field. Mjournal has an empty prefix, so only mno shows.
            For j = 1 To 5
                If j = 1 Then
                    Rsdetail = RsMoneydetail
                    rs5 = RsMoney
                    SaleDate1 = "moneydetail"
                    fldname = "[Money]"
                    PurchaseDate1 = "MRT-"
                ElseIf j = 2 Then
                    Rsdetail = rsJournaldetail
                    rs5 = RsJournal
                    SaleDate1 = "journaldetail"
                    fldname = "Journal"
                    PurchaseDate1 = "JRL-"
                ElseIf j = 3 Then
                    Rsdetail = RsVoucherDetail
                    rs5 = RsVoucher
                    SaleDate1 = "voucherdetail"
                    fldname = "Voucher"
                    PurchaseDate1 = "VHR-"
                ElseIf j = 4 Then
                    Rsdetail = RsFooterDetail
                    rs5 = Nothing
                    SaleDate1 = "footerdetail"
                    fldname = ""
                    PurchaseDate1 = ""
                ElseIf j = 5 Then
                    Rsdetail = rsmjournaldetail
                    rs5 = Nothing
                    SaleDate1 = "mjournaldetail"
                    fldname = "Mjournal"
                    PurchaseDate1 = ""
                End If

                If Rsdetail.RecordCount > 0 Then
                    Rsdetail.MoveFirst()
                End If

                While Rsdetail.EOF = False
                    ' A row is posted only when it falls on the current day and carries pcode =
                    ' PC. Here the amounts come from dramount and cramount, not roundedoff, and a
                    ' row is added even when the amount is zero.
                    If Rsdetail.Fields("mdate").Value = Date2 Then
                        If Rsdetail.Fields("pcode").Value = PC Then


                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Date2, "dd/MM/yy"))
                            If Not j = 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, PurchaseDate1 & LTrim$(Rsdetail.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Rsdetail.Fields("type").Value & "-" & LTrim$(Rsdetail.Fields("mno").Value))
                            End If


                            ' MTYPE holds the trimmed mno, which finds the other lines of the same
                            ' entry. Quotes are doubled so the value stays inside the SQL string
                            ' literal. The lookup matches on mno alone, not on date.
                            MTYPE = LTrim(Rsdetail.Fields("mno").Value)
                            ' UCase lets "dr" or "Dr" match. For a DR line, the contra party is
                            ' the first CR line, with the lowest autoinc, of the same mno in the
                            ' same detail table. Example: mno 15 with PC DR 1000, A CR 600 and B
                            ' CR 400 shows "To A" and Dr 1000. For footer, the query joins on
                            ' partycode and takes DR lines instead. A line that is neither DR nor
                            ' CR gets no amount and leaves the balance unchanged.
                            If UCase(Rsdetail.Fields("acctype").Value) = "DR" Then
                                If Not j = 4 Then
                                    sqlstr = "select " & SaleDate1 & ".pcode,party.pname as p2str from  " & SaleDate1 & " inner join party on " & SaleDate1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(MTYPE), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    sqlstr = "select " & SaleDate1 & ".partycode,party.pname as p2str from  " & SaleDate1 & " inner join party on " & SaleDate1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(MTYPE), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                End If

                                Rd = Nothing
                                Rd = New ADODB.Recordset
                                Rd.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
                                ' Rd is read at its first row. When no contra line matches, the
                                ' read at EOF fails and column 1 stays empty.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & Rd.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                TotalDr = TotalDr + Rsdetail.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rsdetail.Fields("dramount").Value)
                                valueforbal = valueforbal + Rsdetail.Fields("dramount").Value
                            ElseIf UCase(Rsdetail.Fields("acctype").Value) = "CR" Then
                                If Not j = 4 Then
                                    sqlstr = "select " & SaleDate1 & ".pcode,party.pname as p2str from  " & SaleDate1 & " inner join party on " & SaleDate1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(MTYPE), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                Else
                                    sqlstr = "select " & SaleDate1 & ".partycode,party.pname as p2str from  " & SaleDate1 & " inner join party on " & SaleDate1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(MTYPE), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                End If

                                Rd = Nothing
                                Rd = New ADODB.Recordset
                                Rd.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & Rd.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, Rsdetail.Fields("cramount").Value)
                                TotalCr = TotalCr + Rsdetail.Fields("cramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                valueforbal = valueforbal - Rsdetail.Fields("cramount").Value
                            End If
                            If valueforbal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal * -1), "########0.00") & " Cr.")
                            End If
                            ' For all but footer, the header row with the same mno is fetched from
                            ' the money, journal, voucher or mjournal table, and its narration
                            ' goes to column 9. When mop is anything but "C", column 11 gets "No.
                            ' mopno Dt.mopdate, moppay, mopbank C. Dt.cleardate". ToString turns a
                            ' Null mop into an empty string, so such a row also gets the details.
                            If Not j = 4 Then
                                sqlstr = "select " & fldname & ".* from  " & fldname & " where mno='" & Replace(LTrim(Rsdetail.Fields("mno").Value), "'", "''") & "'"
                                rs2 = Nothing
                                rs2 = New ADODB.Recordset
                                rs2.Open(sqlstr, Cn, CursorTypeEnum.adOpenStatic)
                                If rs2.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, (rs2.Fields("narration").Value))
                                    If rs2.Fields("mop").Value.ToString <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(rs2.Fields("mopno").Value)) & " Dt." & Format(rs2.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rs2.Fields("moppay").Value)) & ", " & LTrim(RTrim(rs2.Fields("mopbank").Value)) & " C. Dt." & Format(rs2.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                ' Footer rows have no header table, so their own remarks fill
                                ' column 9.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, Rsdetail.Fields("remarks").Value.ToString)
                            End If

                            I = I + 1
                        End If
                    End If
                    Rsdetail.MoveNext()
                End While
            Next

            ' Advancing by whole days ends the loop after the pass for cdt2.
            Date2 = Date2.AddDays(1)
        End While

        I = I + 2

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        I = myform.MSHFlexGrid1.Rows - 1

        ' CellBackColor and CellFontBold act on the grid's current cell, so Row and Col are set
        ' before each. Column 0 of the row just above the totals turns blue; that is the last
        ' entry, or the opening row when nothing was posted.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue


        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellFontBold = True
        ' The totals are written unformatted: TotalCr in column 7 and TotalDr in column 6. They
        ' sum only the posted entries, so the closing balance in column 8 equals the opening
        ' balance plus TotalDr minus TotalCr.
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, TotalCr)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 6, TotalDr)

        ' Column 5 of the TOTAL row is made bold, but nothing is written there.
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True

        If valueforbal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(valueforbal * -1), "########0.00") & " Cr.")
        End If
        ' The connection is closed only if it is still open, since with errors resumed an earlier
        ' failure may have left it in another state.
        If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            Cn.Close()
            Cn = Nothing
        End If

        ' The caller receives the TOTAL row index. The user log then gets the form caption and at
        ' most the first 200 characters of Label3's text.
        V3Ledger_withp = I
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
    End Function
End Class
