Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Data.OleDb
Imports System.Drawing.Color

Partial Public Class PmsRenrevia4
    Public Function V2Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row is skipped, and so is a failing step while the grid is filled (a missing field or
        ' an empty lookup leaves its grid cell or variable unchanged).
        On Error GoTo 0
        Dim errlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        ' This one connection, opened from Constring, serves every query below and is closed only
        ' at the end. Constring is also handed on to ReturnTaxBalance_p and taxcal_p.
        conn.Open(Constring)

        Dim taxamount, disamount, taxrate, taxable, purrate, gross, disper, vatamt, mf, amount As Double
        Dim cmd, header_pname As String
        Dim mp As Integer
        Dim cdt3 As Date
        ' totalcr and totaldp collect the credit-column and debit-column amounts of every row this
        ' call writes, and they end up on the TOTAL line. Both start at zero, so they never
        ' include the opening balance.
        Dim totalcr As Double = 0
        Dim totaldp As Double = 0
        Dim amt As Double
        Dim tmp_db, exstr, acctype As String
        Dim grandamt, freepart, qualpost, totpart As Double
        Dim psch, freepost As String
        Dim ln As Long
        Dim mrp As Double
        Dim c As Integer
        Dim mt As Double

        Dim rSet_Party As New ADODB.Recordset
        Dim rSet_Money As New ADODB.Recordset
        Dim rset_voucher As New ADODB.Recordset
        Dim rset_journal As New ADODB.Recordset
        Dim rset_moneydetail As New ADODB.Recordset
        Dim rset1 As New ADODB.Recordset
        Dim tmprset As New ADODB.Recordset
        Dim rset_tempwholesale As New ADODB.Recordset
        Dim rset_mjournal As New ADODB.Recordset
        Dim rset_creditdetail As New ADODB.Recordset
        Dim rset_debitdetail As New ADODB.Recordset
        Dim rset_itemtran As New ADODB.Recordset
        Dim rset4 As New ADODB.Recordset
        Dim rset_purchase As New ADODB.Recordset
        Dim rset_transferin As New ADODB.Recordset
        Dim rset_wsale As New ADODB.Recordset
        Dim rset_transferout As New ADODB.Recordset
        Dim rset_credit As New ADODB.Recordset
        Dim rset_sale As New ADODB.Recordset
        Dim rset_voucherdetail As New ADODB.Recordset
        Dim rset_journaldetail As New ADODB.Recordset
        Dim rset_footerdetail As New ADODB.Recordset
        Dim rset_mjournaldetail As New ADODB.Recordset
        Dim rset_debit As New ADODB.Recordset
        Dim rset_compdate As New ADODB.Recordset
        Dim rset_temp1 As New ADODB.Recordset
        Dim rset_head As New ADODB.Recordset
        Dim rset_chart As New ADODB.Recordset

        Dim tpstr(7) As String

        ' Party, money, voucher and journal are read whole. rSet_Party is later narrowed with
        ' Filter to look up a name for each document row, and the other three are assigned to
        ' rset_head next to their detail sets.
        cmd = "SELECT * FROM Party"
        rSet_Party = Nothing
        rSet_Party = New ADODB.Recordset
        ' Every recordset here uses a static cursor. This lets RecordCount return the real count
        ' and lets MoveFirst rewind the set for each day of the loop below.
        rSet_Party.Open(cmd, conn, CursorTypeEnum.adOpenStatic)

        cmd = "SELECT * FROM [money]"
        rSet_Money = Nothing
        rSet_Money = New ADODB.Recordset
        rSet_Money.Open(cmd, conn, CursorTypeEnum.adOpenStatic)

        cmd = "SELECT * FROM voucher"
        rset_voucher = Nothing
        rset_voucher = New ADODB.Recordset
        rset_voucher.Open(cmd, conn, CursorTypeEnum.adOpenStatic)

        cmd = "SELECT * FROM journal"
        rset_journal = Nothing
        rset_journal = New ADODB.Recordset
        rset_journal.Open(cmd, conn, CursorTypeEnum.adOpenStatic)

        ' Only the first company row is read. Its yearfrom is passed with the day before p_dt11 to
        ' ReturnTaxBalance_p to get the opening balance.
        rset_compdate.Open("select * from company", conn, CursorTypeEnum.adOpenStatic)
        Dim yearstartdate As Date
        ' If the company table has no row, reading yearfrom fails, the error is passed over, and
        ' yearstartdate keeps the default Date value.
        On Error Resume Next
        yearstartdate = rset_compdate.Fields("yearfrom").Value
        On Error GoTo 0
        Dim obal As Double
        ' The balance up to p_dt11 minus one day is the starting value of obal. Each posted row
        ' then moves obal: debit-column amounts add to it and credit-column amounts subtract from
        ' it.
        obal = ReturnTaxBalance_p(PC, yearstartdate, p_dt11.AddDays(-1), Nothing, Constring)
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        Dim pcount, ccount As Integer
        ccount = 0
        pcount = 1

        ' Purchases have no party filter, so every purchase in the range is a candidate. The LEFT
        ' JOIN keeps purchases whose pcode has no party row. Sorting by date and then by the
        ' numeric value of sno sets the order of purchase rows within a day.
        cmd = "select purchase.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (purchase LEFT JOIN PARTY ON PARTY.PCODE=PURCHASE.PCODE) " & _
        " where PURCHASE.sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" & _
        " order by PURCHASE.[sdate],val(PURCHASE.sno)"
        rset_purchase = Nothing
        rset_purchase = New ADODB.Recordset
        rset_purchase.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        ' The walk to EOF tallies rows into pcount, which starts at 1 and so ends at the row count
        ' plus one. The MoveFirst after it puts the cursor back on the first row. The same
        ' count-and-rewind pattern follows each query below.
        If rset_purchase.RecordCount > 0 Then
            rset_purchase.MoveFirst()
            Do Until rset_purchase.EOF = True
                pcount = pcount + 1
                rset_purchase.MoveNext()
            Loop
        End If
        If rset_purchase.RecordCount > 0 Then rset_purchase.MoveFirst()

        Dim tc As Integer
        tc = 0


        ' Only transfers with postinginaccount true are read. Transfers out, credit notes and
        ' debit notes need the same flag, but purchases, sales and wholesale do not.
        cmd = "select transferin.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (transferin LEFT JOIN PARTY ON PARTY.PCODE =TRANSFERIN.PCODE)" & _
        " where TRANSFERIN.sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true" & _
        " Order by TRANSFERIN.[sdate],val(TRANSFERIN.sno)"
        rset_transferin = Nothing
        rset_transferin = New ADODB.Recordset
        rset_transferin.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_transferin.RecordCount > 0 Then
            rset_transferin.MoveFirst()
            Do Until rset_transferin.EOF = True
                ccount = ccount + 1
                rset_transferin.MoveNext()
            Loop
        End If
        If rset_transferin.RecordCount > 0 Then rset_transferin.MoveFirst()

        ' Sales are ordered by invdate and autoinc, wholesale by invdate and invno as text, and
        ' transfers out by the numeric value of invno. This decides the row order within a day for
        ' each source.
        cmd = "select sale.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (sale LEFT JOIN PARTY ON PARTY.PCODE = SALE.PCODE)" & _
        " where SALE.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" & _
        " order by SALE.[invdate],SALE.autoinc"
        rset_sale = Nothing
        rset_sale = New ADODB.Recordset
        rset_sale.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_sale.RecordCount > 0 Then
            rset_sale.MoveFirst()
            Do Until rset_sale.EOF = True
                ccount = ccount + 1
                rset_sale.MoveNext()
            Loop
        End If
        If rset_sale.RecordCount > 0 Then rset_sale.MoveFirst()

        ' ccount is reset here, so its final value counts only wholesale and transfer-out rows.
        ' The transfer-in and sale rows tallied above are not kept in it.
        ccount = 0

        cmd = "select wholesale.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (wholesale LEFT JOIN PARTY ON PARTY.PCODE =WHOLESALE.PCODE)" & _
        " where WHOLESALE.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" & _
        " order by WHOLESALE.[invdate],WHOLESALE.[invno]"
        rset_wsale = Nothing
        rset_wsale = New ADODB.Recordset
        rset_wsale.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_wsale.RecordCount > 0 Then
            rset_wsale.MoveFirst()
            Do Until rset_wsale.EOF = True
                ccount = ccount + 1
                rset_wsale.MoveNext()
            Loop
        End If
        If rset_wsale.RecordCount > 0 Then rset_wsale.MoveFirst()

        Dim p, amt1 As Double
        p = 0
        cmd = "select transferout.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (transferout LEFT JOIN PARTY ON PARTY.PCODE = TRANSFEROUT.PCODE)" & _
        " where TRANSFEROUT.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and TRANSFEROUT.postinginaccount = true" & _
        " Order by TRANSFEROUT.[invdate],val(TRANSFEROUT.invno)"
        rset_transferout = Nothing
        rset_transferout = New ADODB.Recordset
        rset_transferout.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_transferout.RecordCount > 0 Then
            rset_transferout.MoveFirst()
            Do Until rset_transferout.EOF = True
                ccount = ccount + 1
                rset_transferout.MoveNext()
            Loop
        End If
        If rset_transferout.RecordCount > 0 Then rset_transferout.MoveFirst()

        Dim ccount1, ccount2 As Integer
        ccount1 = 0
        cmd = "select credit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from" & _
        " ( credit LEFT JOIN PARTY ON PARTY.PCODE =CREDIT.PCODE)" & _
        " where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true" & _
        " order by [creditdate],val(creditno)"
        rset_credit = Nothing
        rset_credit = New ADODB.Recordset
        rset_credit.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_credit.RecordCount > 0 Then
            rset_credit.MoveFirst()
            Do Until rset_credit.EOF = True
                ccount1 = ccount1 + 1
                rset_credit.MoveNext()
            Loop
        End If
        If rset_credit.RecordCount > 0 Then rset_credit.MoveFirst()

        ccount2 = 0
        cmd = "select debit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from" & _
        " ( debit LEFT JOIN PARTY ON PARTY.PCODE= DEBIT.PCODE)" & _
        " where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true" & _
        " order by [creditdate],val(creditno)"
        rset_debit = Nothing
        rset_debit = New ADODB.Recordset
        rset_debit.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_debit.RecordCount > 0 Then
            rset_debit.MoveFirst()
            Do Until rset_debit.EOF = True
                ccount2 = ccount2 + 1
                rset_debit.MoveNext()
            Loop
        End If
        If rset_debit.RecordCount > 0 Then rset_debit.MoveFirst()


        Dim mc As Integer
        mc = 0
        ' From here on the queries are limited to party PC. Str gives a positive number a leading
        ' blank, which LTrim removes, so 42 becomes " 42" and then "42".
        cmd = "select moneydetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (moneydetail LEFT JOIN [MONEY] ON MONEYDETAIL.MNO = MONEY.MNO)LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE" & _
        " where MONEYDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and MONEYDETAIL.pcode = " & LTrim(Str(PC)) & _
        " order by MONEYDETAIL.[mdate],val(MONEYDETAIL.mno)"
        rset_moneydetail = Nothing
        rset_moneydetail = New ADODB.Recordset
        rset_moneydetail.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_moneydetail.RecordCount > 0 Then
            rset_moneydetail.MoveFirst()
            Do Until rset_moneydetail.EOF = True
                mc = mc + 1
                rset_moneydetail.MoveNext()
            Loop
        End If
        If rset_moneydetail.RecordCount > 0 Then rset_moneydetail.MoveFirst()
        Dim vc As Integer
        vc = 0
        cmd = "select voucherdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (voucherdetail LEFT JOIN VOUCHER ON VOUCHER.MNO = VOUCHERDETAIL.MNO)LEFT JOIN PARTY ON PARTY.PCODE=VOUCHERDETAIL.PCODE" & _
        " where VOUCHERDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" & _
        " order by VOUCHERDETAIL.mdate,VAL(VOUCHERDETAIL.mno)"
        rset_voucherdetail = Nothing
        rset_voucherdetail = New ADODB.Recordset
        rset_voucherdetail.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_voucherdetail.RecordCount > 0 Then
            rset_voucherdetail.MoveFirst()
            Do Until rset_voucherdetail.EOF = True
                vc = vc + 1
                rset_voucherdetail.MoveNext()
            Loop
        End If
        If rset_voucherdetail.RecordCount > 0 Then rset_voucherdetail.MoveFirst()

        Dim jc As Integer
        jc = 0
        cmd = "select journaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO = JOURNALDETAIL.MNO)LEFT JOIN PARTY ON PARTY.PCODE=JOURNALDETAIL.PCODE" & _
        " WHERE JOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" & _
        " order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        rset_journaldetail = Nothing
        rset_journaldetail = New ADODB.Recordset
        rset_journaldetail.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_journaldetail.RecordCount > 0 Then
            rset_journaldetail.MoveFirst()

            Do Until rset_journaldetail.EOF = True
                ' Journal detail rows are added to the same vc as voucher detail rows, so after
                ' both walks vc holds their combined count.
                vc = vc + 1
                rset_journaldetail.MoveNext()
            Loop

        End If
        If rset_journaldetail.RecordCount > 0 Then rset_journaldetail.MoveFirst()

        cmd = "select footerdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (footerdetail LEFT JOIN PARTY ON PARTY.PCODE=FOOTERDETAIL.PCODE )" & _
        "where FOOTERDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" & _
        " order by [mdate],val(mno)"

        rset_footerdetail = Nothing
        rset_footerdetail = New ADODB.Recordset
        rset_footerdetail.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        ' The footer and mjournal sets are rewound but not counted.
        If rset_footerdetail.RecordCount > 0 Then
            rset_footerdetail.MoveFirst()
        End If

        cmd = "select mjournaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " & _
        " (Mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO = MJOURNALDETAIL.MNO)LEFT JOIN PARTY ON PARTY.PCODE=MJOURNALDETAIL.PCODE where MJOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" & _
        " order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"

        rset_mjournaldetail = Nothing
        rset_mjournaldetail = New ADODB.Recordset

        rset_mjournaldetail.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        If rset_mjournaldetail.RecordCount > 0 Then
            rset_mjournaldetail.MoveFirst()
        End If

        cmd = "select pname from party where pcode = " & LTrim(Str(Val(PC)))
        rset1 = Nothing
        rset1 = New ADODB.Recordset
        rset1.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
        On Error Resume Next


        Dim count As Integer
        count = 0

        count = rset1.RecordCount

        If count > 0 Then
            header_pname = rset1.Fields("pname").Value
        End If
        ' The days walked come from Module1.cdt1 and Module1.cdt2, not from p_Dt1 and p_Dt2. A
        ' document appears only if its date is one of these days and it also fell inside the query
        ' range.
        cdt3 = Module1.cdt1

        amt = 0
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        ' The opening and closing balances treat zero as Dr (>= 0), but the per-row balances use >
        ' 0, so a running balance of exactly zero prints "0.00 Cr.". Negative values are flipped,
        ' so -250.5 prints "250.50 Cr.".
        If obal >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal), "########0.00") & " Dr.")
        ElseIf obal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal * -1), "########0.00") & " Cr.")
        End If

        I = I + 1

        ' One pass runs per day, up to and including Module1.cdt2. Every recordset is rewound and
        ' scanned in full each day, so the work grows with the number of days times the number of
        ' rows. Row order within a date follows the fixed source order, not the time of entry.
        Do Until cdt3 > Module1.cdt2
            rset_temp1 = Nothing
            exstr = " "
            tmp_db = " "
            mp = 1

            ' mp selects the incoming source: 1 is purchases with purchasedetail and 2 is
            ' transfers in with transferindetail. tmp_db is the prefix shown in the reference
            ' column.
            Do Until mp > 2
                If mp = 1 Then
                    rset_temp1 = rset_purchase
                    exstr = "purchasedetail"
                    tmp_db = "PUR-"
                ElseIf mp = 2 Then
                    rset_temp1 = rset_transferin
                    exstr = "transferindetail"
                    tmp_db = "TIN-"
                End If
                taxamount = 0

                If rset_temp1.RecordCount > 0 Then rset_temp1.MoveFirst()
                Do Until rset_temp1.EOF = True
                    amt1 = 0
                    ' Only documents dated on the current day are posted. Their detail lines are
                    ' fetched by sno, with single quotes doubled so that a quote inside sno cannot
                    ' end the SQL literal.
                    If rset_temp1.Fields("sdate").Value = cdt3 Then
                        cmd = "select " & exstr & ".* from  " & exstr & _
                            " where sno ='" & Replace(LTrim(rset_temp1.Fields("sno").Value), "'", "''") & "'"
                        tmprset = Nothing
                        tmprset = New ADODB.Recordset
                        tmprset.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
                        If tmprset.RecordCount > 0 Then
                            tmprset.MoveFirst()
                            Do Until tmprset.EOF
                                amount = tmprset.Fields("total").Value
                                disamount = tmprset.Fields("discountamount").Value
                                taxable = 0
                                mf = 0
                                gross = amount
                                taxable = gross
                                taxamount = 0
                                vatamt = 0
                                disper = 0
                                taxrate = 0
                                purrate = 0
                                purrate = tmprset.Fields("orgmrp").Value

                                ' A non-zero orgmrp replaces mrp as the value passed to taxcal_p.
                                ' Every source below makes the same choice.
                                If purrate <> 0 Then
                                    mrp = purrate
                                Else
                                    mrp = tmprset.Fields("mrp").Value
                                End If
                                ' Purchase lines pass purchaserate, qtybilled, qtyfree,
                                ' discountper and taxper, with excise plus cstsuffered in the
                                ' seventh slot and zeros in the ninth and tenth. amt1 is the sum
                                ' of taxcal_p over all lines of the document.
                                taxamount = taxcal_p(tmprset.Fields("purchaserate").Value, mrp, tmprset.Fields("qtybilled").Value, tmprset.Fields("qtyfree").Value, tmprset.Fields("discountper").Value, tmprset.Fields("taxper").Value, tmprset.Fields("excise").Value + tmprset.Fields("cstsuffered").Value, PC, 0, 0, Nothing, Constring)
                                amt1 = amt1 + taxamount

                                tmprset.MoveNext()
                            Loop
                            tmprset.Close()
                        End If

                        ' A purchase or transfer-in is posted only when its sum is positive, so a
                        ' zero or negative sum leaves no row. The amount goes to the debit column
                        ' and is added to both obal and totaldp.
                        If amt1 > 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(cdt3, "dd/MM/yy"))
                            ' The filter narrows rSet_Party to this document's party so that the
                            ' next line reads its pname. Each later Filter replaces this one.
                            rSet_Party.Filter = "pcode=" & rset_temp1.Fields("pcode").Value

                            ' Column 1 shows the party name with the document's invamt in
                            ' brackets.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rSet_Party.Fields("pname").Value)) & " ( " & Val(rset_temp1.Fields("invamt").Value) & " )")

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, tmp_db & LTrim(RTrim((rset_temp1.Fields("sno").Value))))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 3, amt1)
                            totaldp = totaldp + amt1
                            obal = obal + amt1
                            If obal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal * -1), "########0.00") & " Cr.")
                            End If
                            ' ToString on the field value turns a DBNull remark into empty text.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, rset_temp1.Fields("remarks").Value.ToString.ToString)
                            I = I + 1

                        End If
                    End If
                    rset_temp1.MoveNext()
                Loop
                ' Clearing rset_temp1 drops only this alias. The source recordset keeps its rows
                ' for the next day's pass.
                rset_temp1 = Nothing
                exstr = " "
                tmp_db = " "
                mp = mp + 1
            Loop


            rset_temp1 = Nothing
            exstr = " "
            tmp_db = " "
            mp = 1

            ' mp 1 to 3 walk sales, wholesale and transfers out. These are matched to their detail
            ' tables by invno and posted on the credit side.
            Do Until mp > 3
                If mp = 1 Then
                    rset_temp1 = rset_sale
                    exstr = "saledetail"
                    tmp_db = "SALE-"
                ElseIf mp = 2 Then
                    rset_temp1 = rset_wsale
                    exstr = "wholesaledetail"
                    tmp_db = "WHL-"
                ElseIf mp = 3 Then
                    rset_temp1 = rset_transferout
                    exstr = "transferoutdetail"
                    tmp_db = "TOUT-"
                End If

                If rset_temp1.RecordCount > 0 Then rset_temp1.MoveFirst()
                Do Until rset_temp1.EOF = True
                    amt1 = 0

                    If rset_temp1.Fields("invdate").Value = cdt3 Then
                        cmd = "select " & exstr & ".* from  " & exstr & _
                            " where invno ='" & Replace(LTrim(rset_temp1.Fields("invno").Value), "'", "''") & "'"
                        tmprset = Nothing
                        tmprset = New ADODB.Recordset
                        tmprset.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
                        If tmprset.RecordCount > 0 Then
                            tmprset.MoveFirst()
                            Do Until tmprset.EOF
                                purrate = 0
                                purrate = tmprset.Fields("orgmrp").Value
                                If purrate <> 0 Then
                                    mrp = purrate
                                Else
                                    mrp = tmprset.Fields("mrp").Value
                                End If

                                ' Sale lines pass rate, quantity, freequantity, discountper and
                                ' taxper, with zero in the seventh slot. The tenth slot gets
                                ' disfornet plus discountrs, which purchase lines leave at zero.
                                taxamount = taxcal_p(tmprset.Fields("rate").Value, mrp, tmprset.Fields("quantity").Value, tmprset.Fields("freequantity").Value, tmprset.Fields("discountper").Value, tmprset.Fields("taxper").Value, 0, PC, 0, tmprset.Fields("disfornet").Value + tmprset.Fields("discountrs").Value, Nothing, Constring)
                                amt1 = amt1 + taxamount

                                tmprset.MoveNext()
                            Loop
                            tmprset.Close()

                        End If

                        ' An outgoing document with a positive sum goes to the credit column, and
                        ' column 3 is blanked. The amount is subtracted from obal and added to
                        ' totalcr. Column 1 shows the document's gross, not its invamt.
                        If amt1 > 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(cdt3, "dd/MM/yy"))
                            rSet_Party.Filter = "pcode=" & rset_temp1.Fields("pcode").Value

                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RTrim(rSet_Party.Fields("pname").Value)) & " ( " & Val(rset_temp1.Fields("gross").Value) & " )")

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, tmp_db & LTrim(RTrim((rset_temp1.Fields("invno").Value))))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 4, amt1)
                            totalcr = totalcr + amt1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                            obal = obal - amt1
                            If obal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal * -1), "########0.00") & " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, rset_temp1.Fields("remarks").Value.ToString.ToString)
                            I = I + 1

                        End If
                    End If
                    rset_temp1.MoveNext()
                Loop
                rset_temp1 = Nothing
                exstr = " "
                tmp_db = " "
                mp = mp + 1
            Loop

            '--- Credit Note ---
            If rset_credit.RecordCount > 0 Then rset_credit.MoveFirst()
            ' A credit note is matched to its lines in creditdetail by creditno and posted on the
            ' debit side, like a purchase, under the CDT prefix.
            Do Until rset_credit.EOF = True
                If rset_credit.Fields("creditdate").Value = cdt3 Then
                    amt1 = 0
                    grandamt = 0
                    cmd = "select creditdetail.* from " & _
                       " creditdetail where creditno ='" & Replace(LTrim(rset_credit.Fields("creditno").Value), "'", "''") & "'"
                    tmprset = Nothing
                    tmprset = New ADODB.Recordset
                    tmprset.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
                    If tmprset.RecordCount > 0 Then
                        tmprset.MoveFirst()
                        Do Until tmprset.EOF
                            ' Status F, B or E derives the per-unit value mt from the scheme, and
                            ' P uses rate2 minus rate1, so rate2 120 and rate1 100 give mt 20. For
                            ' any other status mt keeps the value it had before.
                            If tmprset.Fields("status").Value = "F" Or tmprset.Fields("status").Value = "B" Or tmprset.Fields("status").Value = "E" Then
                                psch = tmprset.Fields("scheme").Value
                                If psch = "" Then
                                    mf = tmprset.Fields("rate1").Value * tmprset.Fields("quantity").Value
                                Else
                                    ' The scheme is read as "a+b": the number before the plus goes
                                    ' to freepart and the one after goes to qualpost. For scheme
                                    ' "10+1", rate1 55 and quantity 4, totpart is 11, mf =
                                    ' 10*55/11*4 = 200, and mt = 200/4 = 50. With an empty scheme,
                                    ' mt is simply rate1.
                                    freepost = InStr(psch, "+")
                                    ln = Len(LTrim(RTrim(psch)))
                                    freepart = Val(Mid(psch, 1, freepost - 1))
                                    qualpost = Val(Mid(psch, freepost + 1, ln))
                                    totpart = freepart + qualpost
                                    mf = (freepart * tmprset.Fields("rate1").Value) / totpart * tmprset.Fields("quantity").Value
                                End If
                                mt = mf / tmprset.Fields("quantity").Value

                            ElseIf tmprset.Fields("status").Value = "P" Then
                                mt = tmprset.Fields("rate2").Value - tmprset.Fields("rate1").Value
                            End If

                            purrate = 0
                            purrate = tmprset.Fields("orgmrp").Value
                            If purrate <> 0 Then
                                mrp = purrate
                            Else
                                mrp = tmprset.Fields("mrp").Value
                            End If

                            ' Note lines pass mt as the rate and taxtype in the slot that purchase
                            ' and sale lines fill with taxper. c is raised for each line with a
                            ' non-zero result, and amt1 sums those results.
                            grandamt = taxcal_p(mt, mrp, tmprset.Fields("quantity").Value, tmprset.Fields("quantityfree").Value, tmprset.Fields("discountper").Value, tmprset.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)
                            If grandamt <> 0 Then
                                c = c + 1
                                amt1 = amt1 + grandamt
                            End If


                            tmprset.MoveNext()
                        Loop
                        tmprset.Close()
                    End If

                    ' A note is posted when c is above zero and amt1 is non-zero, so unlike
                    ' purchases and sales a negative sum still makes a row. c is not reset before
                    ' each credit note, so its count carries across notes and days.
                    If (c > 0 And amt1 <> 0) Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(cdt3, "dd/MM/yy"))
                        rSet_Party.Filter = "pcode=" & rset_credit.Fields("pcode").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rSet_Party.Fields("pname").Value)) & " ( " & Val(rset_credit.Fields("gross").Value) & " )")

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(rset_credit.Fields("creditno").Value)))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 3, amt1)
                        totaldp = totaldp + amt1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                        obal = obal + amt1
                        If obal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal * -1), "########0.00") & " Cr.")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, rset_credit.Fields("remarks").Value.ToString.ToString)

                        I = I + 1

                    End If
                End If
                rset_credit.MoveNext()
            Loop

            '--- Debit Note ---

            If rset_debit.RecordCount > 0 Then rset_debit.MoveFirst()
            ' Debit notes follow the credit-note steps with three differences. They read
            ' debitdetail, they reset c for each note, and they post on the credit side with the
            ' DBT prefix.
            Do Until rset_debit.EOF = True
                If rset_debit.Fields("creditdate").Value = cdt3 Then
                    amt1 = 0
                    grandamt = 0
                    c = 0

                    cmd = "select debitdetail.* from " & _
                       " debitdetail where creditno ='" & Replace(LTrim(rset_debit.Fields("creditno").Value), "'", "''") & "'"
                    tmprset = Nothing
                    tmprset = New ADODB.Recordset
                    tmprset.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
                    If tmprset.RecordCount > 0 Then
                        tmprset.MoveFirst()
                        Do Until tmprset.EOF
                            If tmprset.Fields("status").Value = "F" Or tmprset.Fields("status").Value = "B" Or tmprset.Fields("status").Value = "E" Then
                                psch = tmprset.Fields("scheme").Value
                                If psch = "" Then
                                    mf = tmprset.Fields("rate1").Value * tmprset.Fields("quantity").Value
                                Else
                                    freepost = InStr(psch, "+")
                                    ln = Len(LTrim(RTrim(psch)))
                                    freepart = Val(Mid(psch, 1, freepost - 1))
                                    qualpost = Val(Mid(psch, freepost + 1, ln))
                                    totpart = freepart + qualpost
                                    mf = (freepart * tmprset.Fields("rate1").Value) / totpart * tmprset.Fields("quantity").Value
                                End If
                                mt = mf / tmprset.Fields("quantity").Value

                            ElseIf tmprset.Fields("status").Value = "P" Then
                                mt = tmprset.Fields("rate2").Value - tmprset.Fields("rate1").Value
                            End If

                            purrate = 0
                            purrate = tmprset.Fields("orgmrp").Value
                            If purrate <> 0 Then
                                mrp = purrate
                            Else
                                mrp = tmprset.Fields("mrp").Value
                            End If

                            grandamt = taxcal_p(mt, mrp, tmprset.Fields("quantity").Value, tmprset.Fields("quantityfree").Value, tmprset.Fields("discountper").Value, tmprset.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)
                            If grandamt <> 0 Then
                                c = c + 1
                                amt1 = amt1 + grandamt
                            End If


                            tmprset.MoveNext()
                        Loop
                        tmprset.Close()
                    End If

                    ' The amount goes to column 4, is subtracted from obal and is added to
                    ' totalcr, with column 3 left blank.
                    If (c > 0 And amt1 <> 0) Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(cdt3, "dd/MM/yy"))
                        rSet_Party.Filter = "pcode=" & rset_debit.Fields("pcode").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RTrim(rSet_Party.Fields("pname").Value)) & " ( " & Val(rset_debit.Fields("gross").Value) & " )")

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT - " & LTrim(RTrim(rset_debit.Fields("creditno").Value)))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 4, amt1)
                        totalcr = totalcr + amt1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                        obal = obal - amt1

                        If obal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal * -1), "########0.00") & " Cr.")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, rset_debit.Fields("remarks").Value.ToString.ToString)

                        I = I + 1

                    End If
                End If
                rset_debit.MoveNext()
            Loop

            rset_temp1 = Nothing
            exstr = " "
            tmp_db = " "
            ' In the pass below, header_pname holds the name of the head table queried for each
            ' source's narration. Money is bracketed here as in the earlier query.
            header_pname = " "
            mp = 1

            ' mp 1 to 5 walk the account lines for PC: money, journal, voucher, footer and
            ' mjournal details. Footer (mp 4) has no head table and no prefix. Its reference is
            ' built from its own type field, and its remarks fill column 6.
            Do Until mp > 5
                If mp = 1 Then
                    rset_temp1 = rset_moneydetail
                    rset_head = rSet_Money
                    exstr = "moneydetail"
                    header_pname = "[Money]"
                    tmp_db = "MRT-"
                ElseIf mp = 2 Then
                    rset_temp1 = rset_journaldetail
                    rset_head = rset_journal
                    exstr = "journaldetail"
                    header_pname = "Journal"
                    tmp_db = "JRL-"
                ElseIf mp = 3 Then
                    rset_temp1 = rset_voucherdetail
                    rset_head = rset_voucher
                    exstr = "voucherdetail"
                    header_pname = "Voucher"
                    tmp_db = "VHR-"
                ElseIf mp = 4 Then
                    rset_temp1 = rset_footerdetail
                    rset_head = Nothing
                    exstr = "footerdetail"
                    header_pname = ""
                    tmp_db = ""
                ElseIf mp = 5 Then
                    rset_temp1 = rset_mjournaldetail
                    rset_head = Nothing
                    exstr = "mjournaldetail"
                    header_pname = "Mjournal"
                    tmp_db = ""
                End If

                If rset_temp1.RecordCount > 0 Then rset_temp1.MoveFirst()
                Do Until rset_temp1.EOF = True
                    ' A line is shown when its mdate is the current day and its pcode is PC. Each
                    ' such line makes one row, whatever its acctype.
                    If rset_temp1.Fields("mdate").Value = cdt3 Then
                        If rset_temp1.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(cdt3, "dd/MM/yy"))

                            If mp <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, tmp_db & LTrim(rset_temp1.Fields("mno").Value))
                            Else
                                ' A footer reference reads type-mno, so type "JV" with mno "12"
                                ' gives "JV-12".
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rset_temp1.Fields("type").Value & "-" & LTrim(rset_temp1.Fields("mno").Value))
                            End If
                            ' Here acctype holds the trimmed mno of the current line and is used
                            ' as the key for the contra-party lookup.
                            acctype = LTrim(rset_temp1.Fields("mno").Value)
                            ' For a DR line of PC, the row names the party on the first CR line of
                            ' the same mno (by autoinc). It shows dramount in the debit column and
                            ' adds it to obal and totaldp. Footer lines look up partycode instead,
                            ' and on the DR side.
                            If UCase(rset_temp1.Fields("acctype").Value) = "DR" Then
                                If mp <> 4 Then
                                    cmd = "select " & exstr & ".pcode,party.pname as p2str from " & _
                                        " " & exstr & " inner join party on " & exstr & ".pcode = party.pcode" & _
                                        " where mno ='" & Replace(LTrim(acctype), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    cmd = "select " & exstr & ".partycode,party.pname as p2str from " & _
                                        " " & exstr & " inner join party on " & exstr & ".partycode = party.pcode" & _
                                        " where mno ='" & Replace(LTrim(acctype), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc"

                                End If
                                rset1 = Nothing
                                rset1 = New ADODB.Recordset
                                rset1.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
                                ' Only the first row of the lookup is read, so when a voucher has
                                ' several contra lines, only the first party is named.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rset1.Fields("p2str").Value)
                                rset1.Close()

                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                totaldp = totaldp + rset_temp1.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, rset_temp1.Fields("dramount").Value)
                                obal = obal + rset_temp1.Fields("dramount").Value
                            Else
                                ' A CR line mirrors the DR case. The first DR line of the same mno
                                ' names the party, with footer lines matching the CR side, and
                                ' cramount goes to the credit column and is subtracted from obal.
                                ' A line marked neither DR nor CR still gets a row with its date,
                                ' reference, balance and narration, but no amount.
                                If UCase(rset_temp1.Fields("acctype").Value) = "CR" Then
                                    If mp <> 4 Then
                                        cmd = "select " & exstr & ".pcode,party.pname as p2str from " & _
                                            " " & exstr & " inner join party on " & exstr & ".pcode = party.pcode" & _
                                            " where mno ='" & Replace(LTrim(acctype), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else

                                        cmd = "select " & exstr & ".partycode,party.pname as p2str from " & _
                                            " " & exstr & " inner join party on " & exstr & ".partycode = party.pcode" & _
                                            " where mno ='" & Replace(LTrim(acctype), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "

                                    End If

                                    rset1 = Nothing
                                    rset1 = New ADODB.Recordset
                                    rset1.Open(cmd, conn, CursorTypeEnum.adOpenStatic)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rset1.Fields("p2str").Value)
                                    rset1.Close()
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, rset_temp1.Fields("cramount").Value)
                                    totalcr = totalcr + rset_temp1.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                    obal = obal - rset_temp1.Fields("cramount").Value
                                End If
                            End If
                            If obal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal * -1), "########0.00") & " Cr.")

                            End If

                            ' For every source except footer, the narration comes from the head
                            ' table named in header_pname, matched on this line's mno, and fills
                            ' column 6.
                            If mp <> 4 Then
                                cmd = "select " & header_pname & ".* from " & _
                                   " " & header_pname & " where mno='" & Replace(LTrim(rset_temp1.Fields("mno").Value), "'", "''") & "'"
                                rset4 = Nothing
                                rset4 = New ADODB.Recordset
                                rset4.Open(cmd, conn, CursorTypeEnum.adOpenStatic)
                                If rset4.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rset4.Fields("narration").Value)

                                    ' mop is read from rset4, the head row of this mno. When it is
                                    ' anything but C, column 8 gets mopno, mopdate, moppay,
                                    ' mopbank and cleardate from rset4.
                                    If Not rset4.Fields("mop").Value.ToString = "C" Then

                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(rset4.Fields("mopno").Value)) & " " & "Dt." & VB.Format(rset4.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rset4.Fields("moppay").Value)) & ", " & LTrim(RTrim(rset4.Fields("mopbank").Value)) & " C. Dt." & VB.Format(rset4.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                                ' rset4 is closed whether or not a head row was found, before the
                                ' next line replaces it with a new recordset.
                                rset4.Close()

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rset_temp1.Fields("remarks").Value.ToString())
                            End If
                            I = I + 1


                        End If
                    End If
                    rset_temp1.MoveNext()
                Loop
                mp = mp + 1
            Loop
            ' The day advances only after all sources are done, which keeps rows grouped by date
            ' in ascending order.
            cdt3 = cdt3.AddDays(1)
        Loop


        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        ' Row I-1 is the last entry, or the opening-balance row when nothing was posted, and its
        ' first cell is coloured blue. Row and Col pick the cell that CellBackColor and
        ' CellFontBold act on, so they are set before each style.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        ' Columns 3 and 4 total only the amounts this call posted. Column 5 shows the closing
        ' obal, which also carries the opening balance.
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, totalcr)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, totaldp)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        If obal >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(obal * -1), "########0.00") & " Cr.")
        End If


        ' The connection is closed only if it is still open.
        If conn.State = ADODB.ObjectStateEnum.adStateOpen Then
            conn.Close()
            conn = Nothing
        End If
        ' The return value is the index of the TOTAL row.
        V2Ledger_p = I
        ' The user log is written after the connection is closed, with the form's caption and at
        ' most the first 200 characters of Label3.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
    End Function

End Class
