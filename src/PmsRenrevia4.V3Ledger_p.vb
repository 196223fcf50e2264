' Builds a ledger for one party in the form's flex grid. It opens one ADODB connection and loads
' lookup tables. It then loads one recordset for each document source: purchases, transfers in,
' sales, wholesale, transfers out, credit, debit, and the money, journal, voucher, footer and
' mjournal detail lines. A loop walks day by day and rescans every source for rows dated that day,
' writing one grid row per entry with a running Dr/Cr balance that starts from
' ReturnRoundBalance_p. Totrcv and TotPay collect the two amount columns for the closing TOTAL
' row, and the index of that row is returned and logged through WriteUserlog.
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4
    Public Function V3Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)

        ' With Resume Next active, a failing statement is skipped and the next one runs. A missing
        ' field or an empty recordset read therefore leaves a grid cell unwritten instead of
        ' stopping the report.
        On Error Resume Next
        Dim objError As New clsPmsErrorLog
        Dim dbAmountField As String
        Dim drjournal As New ADODB.Recordset
        Dim drmoney As New ADODB.Recordset
        Dim drvoucher As New ADODB.Recordset
        Dim dr2 As New ADODB.Recordset
        Dim drparameter As New ADODB.Recordset
        Dim sql As String
        Dim cn As New ADODB.Connection
        ' Every query below shares this connection. It is closed only on the party-not-found exit
        ' and in the State check at the end.
        cn.Open(Constring)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        ' The header shows cdt1 and cdt2 in dd/MM/yy. These are the same bounds the day loop below
        ' walks, not the p_Dt1/p_Dt2 strings used in the SQL.
        myform.Label3.Text = "Ledger With Product Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim partyname As String
        Dim pAccounttype As String
        Dim sr, cr, salsr As Integer
        Dim openbal, Totrcv, TotPay As Double
        ' Cursor type 3 (adOpenStatic) is used throughout because it gives a real RecordCount and
        ' supports MoveFirst and Filter. The scans below depend on all three. Party stays loaded
        ' whole so each entry can look up a name by setting dr2.Filter.
        sql = "SELECT * FROM Party"
        dr2 = Nothing
        dr2 = New ADODB.Recordset
        dr2.Open(sql, cn, 3)
        sql = "SELECT * FROM [money]"
        drmoney = Nothing
        drmoney = New ADODB.Recordset
        drmoney.Open(sql, cn, 3)
        sql = "SELECT * FROM voucher"
        drvoucher = Nothing
        drvoucher = New ADODB.Recordset
        drvoucher.Open(sql, cn, 3)
        sql = "SELECT * FROM journal"
        drjournal = Nothing
        drjournal = New ADODB.Recordset
        drjournal.Open(sql, cn, 3)
        ' Only the current, first PARAMETER row is ever read. It supplies the tinreportword and
        ' toutreportword prefixes used for transfer references.
        sql = "SELECT * FROM PARAMETER"
        drparameter = Nothing
        drparameter = New ADODB.Recordset
        drparameter.Open(sql, cn, 3)
        Dim openbalance As Double
        Dim drmoneydetail, drvoucherdetail, dr3, dr5, dr As New ADODB.Recordset
        Dim strArr(7) As String
        Dim totalamount As Double

        Dim mod2 As String
        Dim tmno As String
        Dim drqrydr, p2qrydr, purqrydr, TSQRDR, salqrydr, whlsalesqrydr, toutqrydr, dbqrydr, qrydr, drjournaldetail, dr4, drt, pp, pd As New ADODB.Recordset
        ' When the party code has no row, the user sees a message and the function returns before
        ' the grid is touched.
        sql = "Select * from Party Where party.pcode= " & PC & ""
        pp = Nothing
        pp = New ADODB.Recordset
        pp.Open(sql, cn, 3)
        If pp.RecordCount > 0 Then
            partyname = pp.Fields("pname").Value
            pAccounttype = pp.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            cn.Close()
            Exit Function
        End If
        pd = Nothing
        pd = New ADODB.Recordset
        ' The financial-year start is taken from whichever company row is current after opening,
        ' which is the first one.
        pd.Open("select * from company", cn, 3)
        Dim dp As Date
        dp = pd.Fields("yearfrom").Value
        ' The opening balance runs from the company's yearfrom up to the day before p_dt11. A
        ' positive result is Dr and a negative one is Cr, and it becomes the running balance for
        ' every row below.
        openbalance = ReturnRoundBalance_p(PC, dp, p_dt11.AddDays(-1), Nothing, Constring)
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        sr = 0
        ' Purchases are listed for every party in the range, not only PC, because there is no
        ' pcode filter. The name shown on each row comes from that row's own pcode. Ordering is by
        ' date, then sno converted with val() so that 10 sorts after 9.
        sql = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# Order by [sdate],val(sno)"
        purqrydr = Nothing
        purqrydr = New ADODB.Recordset
        purqrydr.Open(sql, cn, 3)
        ' Each source is walked once to count its rows and then rewound. The day loop calls
        ' MoveFirst again before every scan, so the report does not depend on this rewind.
        If purqrydr.RecordCount > 0 Then
            purqrydr.MoveFirst()
            While purqrydr.EOF = False
                sr = sr + 1
                purqrydr.MoveNext()
            End While
        End If
        If purqrydr.RecordCount > 0 Then
            purqrydr.MoveFirst()
        End If
        cr = 0
        ' Only transfers flagged postinginaccount = true reach the ledger. The same flag limits
        ' transfers out, credit notes and debit notes below.
        sql = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],val(sno)"
        TSQRDR = Nothing
        TSQRDR = New ADODB.Recordset
        TSQRDR.Open(sql, cn, 3)
        If TSQRDR.RecordCount > 0 Then
            TSQRDR.MoveFirst()
            While TSQRDR.EOF = False
                cr = cr + 1
                TSQRDR.MoveNext()
            End While
        End If
        If TSQRDR.RecordCount > 0 Then
            TSQRDR.MoveFirst()
        End If
        sql = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        salqrydr = Nothing
        salqrydr = New ADODB.Recordset
        salqrydr.Open(sql, cn, 3)
        If salqrydr.RecordCount > 0 Then
            salqrydr.MoveFirst()
            While salqrydr.EOF = False
                salsr = salsr + 1
                salqrydr.MoveNext()
            End While
        End If
        If salqrydr.RecordCount > 0 Then
            salqrydr.MoveFirst()
        End If
        ' salsr is reset after the sale count, so it ends up holding wholesale plus transfer-out
        ' rows only.
        salsr = 0
        sql = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        whlsalesqrydr = Nothing
        whlsalesqrydr = New ADODB.Recordset
        whlsalesqrydr.Open(sql, cn, 3)
        If whlsalesqrydr.RecordCount > 0 Then
            whlsalesqrydr.MoveFirst()
            While whlsalesqrydr.EOF = False
                salsr = salsr + 1
                whlsalesqrydr.MoveNext()
            End While
        End If
        If whlsalesqrydr.RecordCount > 0 Then
            whlsalesqrydr.MoveFirst()
        End If
        openbal = 0
        sql = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        toutqrydr = Nothing
        toutqrydr = New ADODB.Recordset
        toutqrydr.Open(sql, cn, 3)
        If toutqrydr.RecordCount > 0 Then
            toutqrydr.MoveFirst()
            While toutqrydr.EOF = False
                salsr = salsr + 1
                toutqrydr.MoveNext()
            End While
        End If
        If toutqrydr.RecordCount > 0 Then
            toutqrydr.MoveFirst()
        End If
        Dim crsr As Integer
        crsr = 0
        sql = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        dbqrydr = Nothing
        dbqrydr = New ADODB.Recordset
        dbqrydr.Open(sql, cn, 3)
        If dbqrydr.RecordCount > 0 Then
            dbqrydr.MoveFirst()
            While dbqrydr.EOF = False
                crsr = crsr + 1
                dbqrydr.MoveNext()
            End While
        End If
        If dbqrydr.RecordCount > 0 Then
            dbqrydr.MoveFirst()
        End If
        Dim dbsr As Integer
        dbsr = 0
        ' Debit notes are filtered and ordered on columns named creditdate and creditno, the same
        ' names the credit table uses.
        sql = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        qrydr = Nothing
        qrydr = New ADODB.Recordset
        qrydr.Open(sql, cn, 3)
        If qrydr.RecordCount > 0 Then
            qrydr.MoveFirst()
            While qrydr.EOF = False
                dbsr = dbsr + 1
                qrydr.MoveNext()
            End While
        End If
        If qrydr.RecordCount > 0 Then
            qrydr.MoveFirst()
        End If
        Dim pursr As Integer
        pursr = 0
        ' Unlike the document tables above, the detail sources from here on are restricted to PC
        ' in SQL. LTrim(Val(PC)) turns the code into plain digits for the query text.
        sql = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        drmoneydetail = Nothing
        drmoneydetail = New ADODB.Recordset
        drmoneydetail.Open(sql, cn, 3)
        If drmoneydetail.RecordCount > 0 Then
            drmoneydetail.MoveFirst()
            While drmoneydetail.EOF = False
                pursr = pursr + 1
                drmoneydetail.MoveNext()
            End While
        End If
        Dim vousr As Integer
        vousr = 0
        ' The left join to voucher adds no columns because only voucherdetail.* is selected.
        ' Narration is fetched later per mno instead.
        sql = "select voucherdetail.* from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno) where voucherdetail.pcode  in( " & LTrim(Val(PC)) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucherdetail.mno)"
        drvoucherdetail = Nothing
        drvoucherdetail = New ADODB.Recordset
        drvoucherdetail.Open(sql, cn, 3)
        If drvoucherdetail.RecordCount > 0 Then
            drvoucherdetail.MoveFirst()
            While drvoucherdetail.EOF = False
                vousr = vousr + 1
                drvoucherdetail.MoveNext()
            End While
        End If
        ' Journal detail rows are added to the same vousr counter as voucher detail rows.
        sql = "select journaldetail.* from (journaldetail left join journal on journaldetail.mno = journal.mno) where  journaldetail.pcode in (" & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"
        drjournaldetail = Nothing
        drjournaldetail = New ADODB.Recordset
        drjournaldetail.Open(sql, cn, 3)
        If drjournaldetail.RecordCount > 0 Then
            drjournaldetail.MoveFirst()
            While drjournaldetail.EOF = False
                vousr = vousr + 1
                drjournaldetail.MoveNext()
            End While
        End If
        sql = "select footerdetail.* from  footerdetail  where pcode in (" & LTrim(Val(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        dr4 = Nothing
        dr4 = New ADODB.Recordset
        dr4.Open(sql, cn, 3)
        If dr4.RecordCount > 0 Then
            dr4.MoveFirst()

        End If
        sql = "select mjournaldetail.* from ( mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"
        drt = Nothing
        drt = New ADODB.Recordset
        drt.Open(sql, cn, 3)
        If drt.RecordCount > 0 Then

            drt.MoveFirst()


        End If
        myform.MSHFlexGrid1.Rows = I + 1

        Dim ppdate As Date
        Dim dbcr As Double
        Dim tincol As Integer
        Dim tname As String
        ppdate = cdt1
        totalamount = 0
        ' A zero opening balance matches neither branch, so column 5 stays blank on this row only.
        ' Entry rows below print a zero balance as "0.00 Cr." instead.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")
        If openbalance > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance), "########0.00") & " Dr.")
        ElseIf openbalance < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance * -1), "########0.00") & " Cr.")
        End If
        I = I + 1

        ' The loop includes cdt2. Every day rescans every source from its first row, so within a
        ' day the rows appear in a fixed order: purchases, transfers in, sales, wholesale,
        ' transfers out, credit, debit, money, journal, voucher, footer, then mjournal.
        Do Until ppdate > cdt2
            dr5 = Nothing
            tmno = " "
            mod2 = " "
            tincol = 1

            ' dr5 is the same object as the chosen recordset, not a copy. MoveFirst and MoveNext
            ' here move purqrydr's or TSQRDR's own cursor.
            Do Until tincol > 2
                If tincol = 1 Then
                    dr5 = purqrydr
                    mod2 = "PUR-"
                    tmno = "purchasedetail"
                ElseIf tincol = 2 Then
                    dr5 = TSQRDR
                    mod2 = drparameter.Fields("tinreportword").Value + "-"

                    tmno = "transferindetail"
                End If
                If dr5.RecordCount > 0 Then
                    dr5.MoveFirst()
                End If
                Do Until dr5.EOF = True
                    ' Only rows whose sdate equals the day being walked are written, and the rest
                    ' are passed over. Each source is read in full once per day.
                    If dr5.Fields("sdate").Value = ppdate Then
                        ' The amount column is chosen only when PC equals 8. That branch names
                        ' roundedoff.
                        If PC = 8 Then
                            dbAmountField = "roundedoff"
                        End If
                        dbcr = dr5.Fields(dbAmountField).Value
                        ' Zero amounts produce no grid row and leave the balance unchanged.
                        If dbcr <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(ppdate, "dd/MM/yy"))
                            ' The Party filter narrows dr2 to the document's own party, whose name
                            ' is shown with the gross value in brackets.
                            dr2.Filter = "pcode=" & dr5.Fields("pcode").Value
                            If dr2.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(dr2.Fields("pname").Value) & "  (" & Val(dr5.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, mod2 & LTrim(dr5.Fields("sno").Value))

                            ' For purchases and transfers in, a positive amount goes to column 3
                            ' and raises the balance. A negative one goes to column 4 as a
                            ' positive figure and lowers it. Example: dbcr = -250 with a balance
                            ' of 100 Dr gives 250 in column 4, TotPay + 250, and a balance of
                            ' -150, shown as "150.00 Cr.".
                            If PC = 8 Then
                                If dbcr > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, dbcr)
                                    Totrcv = Totrcv + dbcr
                                    openbalance = openbalance + dbcr
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, dbcr * -1)
                                    TotPay = TotPay + dbcr * -1
                                    openbalance = openbalance - dbcr * -1
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                End If

                            End If
                            ' Column 5 always shows the absolute balance with a Dr. or Cr. suffix.
                            ' Any value that is not above zero, including exactly zero, takes the
                            ' Cr. branch.
                            If openbalance > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance * -1), "########0.00") & " Cr.")

                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, dr5.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                    End If
                    dr5.MoveNext()

                Loop
                tincol = tincol + 1
            Loop
            dr5 = Nothing
            tmno = " "
            mod2 = " "
            tincol = 1

            Do Until tincol > 3

                If tincol = 1 Then
                    dr5 = salqrydr
                    mod2 = "SALE-"
                    tmno = "saledetail"

                ElseIf tincol = 2 Then
                    dr5 = whlsalesqrydr
                    mod2 = "WHL-"
                    tmno = "wholesaledetail"
                ElseIf tincol = 3 Then
                    dr5 = toutqrydr

                    mod2 = drparameter.Fields("toutreportword").Value + "-"

                    tmno = "transferoutdetail"
                End If

                If dr5.RecordCount > 0 Then
                    dr5.MoveFirst()
                End If
                Do Until dr5.EOF = True
                    ' Sales, wholesale and transfers out match on invdate, are labelled "To -",
                    ' and use invno as the reference.
                    If dr5.Fields("invdate").Value = ppdate Then
                        If PC = 8 Then
                            dbAmountField = "roundedoff"
                        End If
                        dbcr = dr5.Fields(dbAmountField).Value
                        If dbcr <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(ppdate, "dd/MM/yy"))
                            dr2.Filter = "pcode=" & dr5.Fields("pcode").Value
                            If dr2.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(dr2.Fields("pname").Value) & "  (" & Val(dr5.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, mod2 & LTrim(dr5.Fields("invno").Value))

                            ' The sign rule is the reverse of the purchase side: a positive amount
                            ' goes to column 4 and lowers the balance. Example: dbcr = 500 with a
                            ' balance of 200 Dr gives 500 in column 4 and -300, shown as "300.00
                            ' Cr.".
                            If PC = 8 Then
                                If dbcr > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, dbcr)

                                    TotPay = TotPay + dbcr
                                    openbalance = openbalance - dbcr
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, dbcr * -1)
                                    Totrcv = Totrcv + dbcr * -1
                                    openbalance = openbalance + dbcr * -1
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")

                                End If
                            End If

                            If openbalance > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance * -1), "########0.00") & " Cr.")

                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, dr5.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                    End If
                    dr5.MoveNext()
                Loop
                tincol = tincol + 1
            Loop
            If dbqrydr.RecordCount > 0 Then
                dbqrydr.MoveFirst()
            End If
            ' Credit notes follow the purchase direction, where positive goes to column 3 and
            ' raises the balance. They are labelled "By -" with a "CDT - " reference.
            Do Until dbqrydr.EOF = True
                If dbqrydr.Fields("creditdate").Value = ppdate Then
                    If PC = 8 Then
                        dbAmountField = "roundedoff"
                    End If
                    dbcr = dbqrydr.Fields(dbAmountField).Value
                    If dbcr <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(ppdate, "dd/MM/yy"))
                        dr2.Filter = "pcode=" & dbqrydr.Fields("pcode").Value

                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(dr2.Fields("pname").Value)) & " " & Val(dbqrydr.Fields("gross").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(dbqrydr.Fields("creditno").Value)))

                        If PC = 8 Then
                            If dbcr > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, dbcr)

                                Totrcv = Totrcv + dbcr
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                openbalance = openbalance + dbcr
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, dbcr * -1)
                                TotPay = TotPay + dbcr * -1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                openbalance = openbalance - (dbcr * -1)
                            End If
                        End If
                        If openbalance > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance), "########0.00") & " Dr.")

                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance * -1), "########0.00") & " Cr.")

                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, dbqrydr.Fields("remarks").Value.ToString)
                        I = I + 1
                    End If
                End If
                dbqrydr.MoveNext()
            Loop
            If qrydr.RecordCount > 0 Then
                qrydr.MoveFirst()
            End If
            Do Until qrydr.EOF = True
                If qrydr.Fields("creditdate").Value = ppdate Then
                    If PC = 8 Then
                        dbAmountField = "roundedoff"
                    End If
                    ' The debit amount passes through Format before landing in a Double, so it is
                    ' rounded to two decimals first; for example, 12.3456 becomes 12.35.
                    dbcr = Format(qrydr.Fields(dbAmountField).Value, "########0.00")
                    If dbcr <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(ppdate, "dd/MM/yy"))
                        dr2.Filter = "pcode=" & qrydr.Fields("pcode").Value

                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RTrim(dr2.Fields("pname").Value)) & " " & Val(qrydr.Fields("gross").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT- " & LTrim(RTrim(qrydr.Fields("creditno").Value)))

                        ' Debit notes follow the sales direction, where positive goes to column 4
                        ' and lowers the balance. They are labelled "To -" with a "DBT- "
                        ' reference.
                        If PC = 8 Then
                            If dbcr > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, dbcr)

                                TotPay = TotPay + dbcr
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                openbalance = openbalance - dbcr
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, dbcr * -1)
                                Totrcv = Totrcv + dbcr * -1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                openbalance = openbalance + (dbcr * -1)
                            End If
                        End If
                        If openbalance > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance), "########0.00") & " Dr.")

                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance * -1), "########0.00") & " Cr.")

                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, qrydr.Fields("remarks").Value.ToString)

                        I = I + 1
                    End If
                End If
                qrydr.MoveNext()
            Loop
            dr5 = Nothing
            tmno = " "
            mod2 = " "
            tname = " "
            tincol = 1
            ' The five detail sources share one row layout. tmno names the detail table used to
            ' find the other side of the entry, and tname names the header table read for
            ' narration. Footer (tincol 4) has no header table and takes its text from remarks.
            Do Until tincol > 5

                If tincol = 1 Then
                    dr5 = drmoneydetail
                    dr = drmoney
                    tmno = "moneydetail"
                    tname = "[Money]"
                    mod2 = "MRT-"
                ElseIf tincol = 2 Then
                    dr5 = drjournaldetail
                    dr = drjournal
                    tmno = "journaldetail"
                    tname = "Journal"
                    mod2 = "JRL-"
                ElseIf tincol = 3 Then
                    dr5 = drvoucherdetail
                    dr = drvoucher
                    tmno = "voucherdetail"
                    tname = "Voucher"
                    mod2 = "VHR-"
                ElseIf tincol = 4 Then
                    dr5 = dr4
                    dr = Nothing
                    tmno = "footerdetail"
                    tname = ""
                    mod2 = ""
                ElseIf tincol = 5 Then
                    dr5 = drt
                    dr = Nothing
                    tmno = "mjournaldetail"
                    tname = "Mjournal"
                    mod2 = ""
                End If
                If dr5.RecordCount > 0 Then
                    dr5.MoveFirst()
                End If

                Do Until dr5.EOF = True
                    If dr5.Fields("mdate").Value = ppdate Then
                        ' The detail queries already limit pcode to PC. This check repeats that
                        ' limit for each row.
                        If dr5.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(ppdate, "dd/MM/yy"))
                            ' Footer rows build their reference from their own type field.
                            ' Mjournal rows have an empty prefix, so only the bare mno appears.
                            If tincol <> 4 Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, mod2 & LTrim(dr5.Fields("mno").Value))

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, dr5.Fields("type").Value & "-" & LTrim(dr5.Fields("mno").Value))


                            End If

                            Dim tmno1 As String
                            tmno1 = LTrim(dr5.Fields("mno").Value)
                            ' For a DR line, the opposite party is the first CR line of the same
                            ' mno, in autoinc order. Footer rows instead use partycode and look
                            ' for DR lines. Example: a money entry where this party is debited
                            ' 1000 shows "To" with the credited party's name, puts 1000 in column
                            ' 3, and adds it to the balance.
                            If UCase(dr5.Fields("acctype").Value) = "DR" Then
                                If tincol <> 4 Then
                                    ' mno is compared as quoted text, with any single quote
                                    ' doubled so it stays inside the literal.
                                    sql = "select " & tmno & ".pcode,party.pname as p2str from  " & tmno _
                                    & " inner join party on " & tmno & ".pcode = party.pcode where mno ='" & LTrim(tmno1).Replace("'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    sql = "select " & tmno & ".partycode,party.pname as p2str from  " & tmno _
                                                                    & " inner join party on " & tmno & ".partycode = party.pcode where mno ='" & LTrim(tmno1).Replace("'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "

                                End If
                                p2qrydr = Nothing
                                p2qrydr = New ADODB.Recordset
                                ' Only the first matching row is read. When the entry has several
                                ' opposite lines, the name of the earliest one by autoinc is
                                ' shown.
                                p2qrydr.Open(sql, cn, 3)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & p2qrydr.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Totrcv = Totrcv + dr5.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, dr5.Fields("dramount").Value)
                                openbalance = openbalance + dr5.Fields("dramount").Value
                            Else
                                ' The CR side mirrors the DR side: cramount goes to column 4, is
                                ' added to TotPay, and lowers the balance. A line whose acctype is
                                ' neither DR nor CR still gets a row with date, reference and
                                ' balance, but no amount or name.
                                If UCase(dr5.Fields("acctype").Value) = "CR" Then
                                    If tincol <> 4 Then
                                        sql = "select " & tmno & ".pcode,party.pname as p2str from  " & tmno _
                                        & " inner join party on " & tmno & ".pcode = party.pcode where mno ='" & LTrim(tmno1).Replace("'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else
                                        sql = "select " & tmno & ".partycode,party.pname as p2str from  " & tmno _
                            & " inner join party on " & tmno & ".partycode = party.pcode where mno ='" & LTrim(tmno1).Replace("'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "

                                    End If
                                    p2qrydr = Nothing
                                    p2qrydr = New ADODB.Recordset
                                    p2qrydr.Open(sql, cn, 3)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & p2qrydr.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, dr5.Fields("cramount").Value)
                                    TotPay = TotPay + dr5.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                    openbalance = openbalance - dr5.Fields("cramount").Value
                                End If
                            End If

                            If openbalance > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance * -1), "########0.00") & " Cr.")

                            End If
                            ' The header row with the same mno supplies the narration. When mop is
                            ' anything other than "C", column 8 also gets the instrument number,
                            ' date, payee, bank and clearing date, with dates shown as dd/MM/yy.
                            If tincol <> 4 Then
                                sql = "select " & tname & ".* from  " & tname _
                               & " where mno='" & LTrim(dr5.Fields("mno").Value).Replace("'", "''") & "'"

                                drqrydr = Nothing
                                drqrydr = New ADODB.Recordset
                                drqrydr.Open(sql, cn, 3)
                                If drqrydr.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, drqrydr.Fields("narration").Value)
                                    If drqrydr.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(drqrydr.Fields("mopno").Value)) & " Dt." & Format(drqrydr.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(drqrydr.Fields("moppay").Value)) & ", " & LTrim(RTrim(drqrydr.Fields("mopbank").Value)) & " C. Dt." & Format(drqrydr.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, dr5.Fields("remarks").Value.ToString)

                            End If
                            I = I + 1
                        End If
                    End If
                    dr5.MoveNext()
                Loop

                tincol = tincol + 1

            Loop
            ' Moving to the next day relies on every source having been rescanned from MoveFirst,
            ' so no cursor position carries over between days.
            ppdate = ppdate.AddDays(1)
        Loop
        I = I + 2
        ' Adding one row and taking Rows - 1 puts the totals row directly after the last written
        ' row. Row I - 1 is therefore the last entry, or the opening-balance row when nothing
        ' matched.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1

        ' CellBackColor and CellFontBold act on the current cell, so Row and Col are set before
        ' each of them.
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, TotPay)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, Totrcv)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        ' The closing balance uses the same sign rule as the entry rows, so a zero balance reads
        ' "0.00 Cr.".
        If openbalance > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance), "########0.00") & " Dr.")

        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openbalance * -1), "########0.00") & " Cr.")

        End If
        ' State 1 is adStateOpen, so the connection is closed only if it is still open.
        If cn.State = 1 Then
            cn.Close()
            cn = Nothing
        End If
        ' The caller receives the totals-row index and can continue writing below it.
        V3Ledger_p = I
        ' The log entry records the form caption and at most the first 200 characters of the
        ' heading, including its date range.
        WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")
    End Function

End Class
