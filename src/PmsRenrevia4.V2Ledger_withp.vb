Imports System.Math
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 for party PC, starting at grid row I. It writes an opening balance
    ''' row, then one row per posted document or account entry, then a totals row. Every posted
    ''' entry moves the running balance opb: Dr-side entries raise it and Cr-side entries lower it.
    ''' Document amounts are summed from taxcal_p per detail line, while account entries use their
    ''' own dramount or cramount. The function returns the index of the totals row.
    ''' </summary>
    Public Function V2Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object

        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row is skipped, and so is a failing step while the grid is filled.
        On Error GoTo 0
        ' Every query below wraps these strings in its own # delimiters. Any # already in the
        ' incoming value is stripped so the delimiters are not doubled inside the SQL.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        Dim errlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(Constring)
        Dim Rs As New ADODB.Recordset
        Dim rs0 As New ADODB.Recordset
        Dim q, q8, q2, q3, q10, q5, q6, ss2, q7, ss5 As Double
        Dim t1, mName As String
        Dim int5, int3, int1, i4, int2, ctr1, int4, int6, int7, ctr3 As Integer
        Dim D1 As Date
        Dim tot As Double = 0
        Dim tot2 As Double = 0
        Dim pbal2d As Double
        Dim str5, str2, str1, p1 As String
        Dim tax, ss3, ss4, ss1 As Double
        Dim str4, str3 As String
        Dim lenScheme As Long
        Dim yrdate As Date
        Dim q1, q9 As Double
        Dim rsa As New ADODB.Recordset
        Dim rs00 As New ADODB.Recordset
        Dim rsd As New ADODB.Recordset
        Dim rso As New ADODB.Recordset
        Dim rsn As New ADODB.Recordset
        Dim rse As New ADODB.Recordset
        Dim rsf As New ADODB.Recordset
        Dim rsg As New ADODB.Recordset
        Dim rsh As New ADODB.Recordset
        Dim rsPurchase As New ADODB.Recordset
        Dim rsTransferIn As New ADODB.Recordset
        Dim rsc As New ADODB.Recordset
        Dim rsTransferOut As New ADODB.Recordset
        Dim rsCredit As New ADODB.Recordset
        Dim rsSale As New ADODB.Recordset
        Dim rsi As New ADODB.Recordset
        Dim rsj As New ADODB.Recordset
        Dim rsl As New ADODB.Recordset
        Dim rsm As New ADODB.Recordset
        Dim rsk As New ADODB.Recordset
        Dim rsCompany As New ADODB.Recordset
        Dim rsx As New ADODB.Recordset
        Dim strTableFields(7) As String

        ' The font is rebuilt from Label3's own name and size with bold style, so only the weight
        ' changes.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        ' The caption uses cdt1 and cdt2, which are also the bounds the day loop walks. The p_dt11
        ' parameter only feeds the opening balance call, and p_dt22 is not read.
        myform.Label3.Text = "Ledger With Product Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' The whole Party table stays open as rse. Each posted document later sets rse.Filter to
        ' its pcode and reads pname from the filtered current record, replacing whatever filter
        ' the previous row left.
        t1 = "SELECT * FROM Party"
        rse = Nothing
        rse = New ADODB.Recordset
        rse.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

        t1 = "SELECT * FROM [money]"
        rsf = Nothing
        rsf = New ADODB.Recordset
        rsf.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

        t1 = "SELECT * FROM voucher"
        rsg = Nothing
        rsg = New ADODB.Recordset
        rsg.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

        t1 = "SELECT * FROM journal"
        rsh = Nothing
        rsh = New ADODB.Recordset
        rsh.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

        rsCompany = Nothing
        rsCompany = New ADODB.Recordset
        rsCompany.Open("select * from company", conn, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next
        ' Only the first company row's yearfrom is read. With no company row the read fails,
        ' Resume Next skips it, and yrdate keeps its default Date value.
        yrdate = rsCompany.Fields("yearfrom").Value
        On Error GoTo 0

        ' The opening balance is asked for from yrdate up to the day before p_dt11. The result
        ' becomes the starting value of opb, which every posted entry below updates in place.
        Dim opb As Double = ReturnTaxBalance_p(PC, yrdate, p_dt11.AddDays(-1), Nothing, Constring)
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        int1 = 0
        int2 = 1
        ' Purchases are fetched for every party, not only PC, ordered by date and then by the
        ' numeric value of sno, so "10" sorts after "9". The queries use Jet/Access SQL: # ... #
        ' date literals, val, and later ucase.
        t1 = "select purchase.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (purchase LEFT JOIN PARTY ON PARTY.PCODE=PURCHASE.PCODE) " & _
        " where PURCHASE.sdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
        "# order by PURCHASE.[sdate],val(PURCHASE.sno)"
        rsPurchase = Nothing
        rsPurchase = New ADODB.Recordset
        rsPurchase.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Walking to EOF counts the rows and leaves the cursor at EOF, so MoveFirst rewinds it.
        ' The same count-then-rewind pattern is repeated for each set below, and the day loop
        ' rewinds every set again before scanning it.
        If rsPurchase.RecordCount > 0 Then
            rsPurchase.MoveFirst()
            Do While Not rsPurchase.EOF
                int2 += 1
                rsPurchase.MoveNext()
            Loop
        End If
        If rsPurchase.RecordCount > 0 Then
            rsPurchase.MoveFirst()
        End If
        ctr1 = 0
        ' Transfers-in are limited to rows flagged postinginaccount. Like purchases, they are
        ' keyed by sdate and sno and are not filtered by party.
        t1 = "select transferin.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (transferin LEFT JOIN PARTY ON PARTY.PCODE =TRANSFERIN.PCODE)" & _
         " where TRANSFERIN.sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true " & _
        "Order by TRANSFERIN.[sdate],val(TRANSFERIN.sno)"
        rsTransferIn = Nothing
        rsTransferIn = New ADODB.Recordset
        rsTransferIn.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsTransferIn.RecordCount > 0 Then
            rsTransferIn.MoveFirst()
            Do While Not rsTransferIn.EOF
                int1 += 1
                rsTransferIn.MoveNext()
            Loop
        End If
        If rsTransferIn.RecordCount > 0 Then
            rsTransferIn.MoveFirst()
        End If
        ' Sales are matched on invdate and ordered by autoinc within a day. Wholesale orders by
        ' invno as stored, while transfers-out order by the numeric value of invno.
        t1 = "select sale.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (sale LEFT JOIN PARTY ON PARTY.PCODE = SALE.PCODE) where SALE.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
        "# order by SALE.[invdate],SALE.autoinc"

        rsSale = Nothing
        rsSale = New ADODB.Recordset
        rsSale.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

        If rsSale.RecordCount > 0 Then
            rsSale.MoveFirst()
            Do While Not rsSale.EOF
                int1 += 1
                rsSale.MoveNext()
            Loop
        End If
        If rsSale.RecordCount > 0 Then
            rsSale.MoveFirst()
        End If

        int1 = 0
        t1 = "select wholesale.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (wholesale LEFT JOIN PARTY ON PARTY.PCODE =WHOLESALE.PCODE) where WHOLESALE.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
        "# order by WHOLESALE.[invdate],WHOLESALE.[invno]"
        rsc = Nothing
        rsc = New ADODB.Recordset
        rsc.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

        If rsc.RecordCount > 0 Then
            rsc.MoveFirst()
            Do While Not rsc.EOF
                int1 += 1
                rsc.MoveNext()
            Loop
        End If

        If rsc.RecordCount > 0 Then
            rsc.MoveFirst()
        End If

        Dim ss2old As Double = 0
        ' Transfers-out, like transfers-in, are limited to postinginaccount rows and cover all
        ' parties.
        t1 = "select transferout.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (transferout LEFT JOIN PARTY ON PARTY.PCODE = TRANSFEROUT.PCODE) where TRANSFEROUT.invdate between # " & p_Dt1 & _
        " # and # " & p_Dt2 & "# and TRANSFEROUT.postinginaccount = true Order by TRANSFEROUT.[invdate],val(TRANSFEROUT.invno)"
        rsTransferOut = Nothing
        rsTransferOut = New ADODB.Recordset
        rsTransferOut.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsTransferOut.RecordCount > 0 Then
            rsTransferOut.MoveFirst()
            Do While Not rsTransferOut.EOF
                int1 += 1
                rsTransferOut.MoveNext()
            Loop
        End If
        If rsTransferOut.RecordCount > 0 Then
            rsTransferOut.MoveFirst()
        End If

        int7 = 0
        ' Credit and debit notes share column names (creditdate, creditno) and the
        ' postinginaccount flag. Neither query is filtered by party, so every party's notes are
        ' scanned each day.
        t1 = "select credit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from ( credit LEFT JOIN PARTY ON PARTY.PCODE =CREDIT.PCODE)" & _
        " where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsCredit = Nothing
        rsCredit = New ADODB.Recordset
        rsCredit.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsCredit.RecordCount > 0 Then
            rsCredit.MoveFirst()
            Do While Not rsCredit.EOF
                int7 += 1
                rsCredit.MoveNext()
            Loop
        End If
        If rsCredit.RecordCount > 0 Then
            rsCredit.MoveFirst()
        End If
        int6 = 0
        t1 = "select debit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from ( debit LEFT JOIN PARTY ON PARTY.PCODE= DEBIT.PCODE)" & _
        " where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsk = Nothing
        rsk = New ADODB.Recordset
        rsk.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsk.RecordCount > 0 Then
            rsk.MoveFirst()
            Do While Not rsk.EOF
                int6 += 1
                rsk.MoveNext()
            Loop
        End If
        If rsk.RecordCount > 0 Then
            rsk.MoveFirst()
        End If

        int5 = 0
        ' From here on every source is limited to PC. LTrim(Str(PC)) yields bare digits: Str(42)
        ' gives " 42" with a leading sign space, and LTrim leaves "42". Only moneydetail and party
        ' columns are selected; the money header is re-queried per entry later.
        t1 = "select moneydetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (moneydetail LEFT JOIN [MONEY] ON MONEYDETAIL.MNO = MONEY.MNO)" & _
        "LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE where MONEYDETAIL.mdate between # " & p_Dt1 & _
        " # and # " & p_Dt2 & "# and MONEYDETAIL.pcode = " & LTrim(Str(PC)) & _
        " order by MONEYDETAIL.[mdate],val(MONEYDETAIL.mno)"
        rsd = Nothing
        rsd = New ADODB.Recordset
        rsd.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsd.RecordCount > 0 Then
            rsd.MoveFirst()
            Do While Not rsd.EOF
                int5 += 1
                rsd.MoveNext()
            Loop
        End If

        If rsd.RecordCount > 0 Then
            rsd.MoveFirst()
        End If

        ctr3 = 0
        ' Voucher and journal details are both matched through IN (PC), which holds exactly one
        ' code, plus the date range.
        t1 = "select voucherdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (voucherdetail LEFT JOIN VOUCHER ON VOUCHER.MNO = VOUCHERDETAIL.MNO)" & _
        "LEFT JOIN PARTY ON PARTY.PCODE=VOUCHERDETAIL.PCODE where VOUCHERDETAIL.pcode IN (" & _
        LTrim(Str(PC)) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & _
        " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.mdate,VAL(VOUCHERDETAIL.mno)"
        rsi = Nothing
        rsi = New ADODB.Recordset
        rsi.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsi.RecordCount > 0 Then
            rsi.MoveFirst()
            Do While Not rsi.EOF
                ctr3 += 1
                rsi.MoveNext()
            Loop
        End If
        If rsi.RecordCount > 0 Then
            rsi.MoveFirst()
        End If

        int3 = 0
        t1 = "select journaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO = JOURNALDETAIL.MNO)" & _
        "LEFT JOIN PARTY ON PARTY.PCODE=JOURNALDETAIL.PCODE WHERE " & _
        "JOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & ")" & _
        " and  JOURNALDETAIL.mdate between # " & p_Dt1 & _
        " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        rsj = Nothing
        rsj = New ADODB.Recordset
        rsj.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsj.RecordCount > 0 Then
            rsj.MoveFirst()
            Do While Not rsj.EOF
                ctr3 += 1
                rsj.MoveNext()
            Loop
        End If
        If rsj.RecordCount > 0 Then
            rsj.MoveFirst()
        End If

        ' Footer rows are filtered on pcode here. In the account loop, however, their
        ' counter-party lookup joins on partycode, and their number column is built from their own
        ' type field.
        t1 = "select footerdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (footerdetail LEFT JOIN PARTY ON PARTY.PCODE=FOOTERDETAIL.PCODE )where FOOTERDETAIL.pcode IN (" & _
        LTrim(Str(PC)) & ") and  mdate between # " & p_Dt1 & _
        " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        rsl = Nothing
        rsl = New ADODB.Recordset
        rsl.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The footer and mjournal sets skip the counting walk; MoveFirst alone positions them.
        If rsl.RecordCount > 0 Then
            rsl.MoveFirst()
        End If
        t1 = "select mjournaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME" & _
        " from  (Mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO = MJOURNALDETAIL.MNO)" & _
        "LEFT JOIN PARTY ON PARTY.PCODE=MJOURNALDETAIL.PCODE where " & _
        "MJOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & ")" & _
        " and  MJOURNALDETAIL.mdate between # " & p_Dt1 & _
        " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        rsm = Nothing
        rsm = New ADODB.Recordset
        rsm.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsm.RecordCount > 0 Then
            rsm.MoveFirst()
        End If
        t1 = "select pname from party where pcode = " & LTrim(Str(Val(PC)))
        Rs = Nothing
        Rs = New ADODB.Recordset
        Rs.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Resume Next stays in force from here to the end. For example, when rse's filter matches
        ' no party, the statement writing column 1 raises and is skipped. That row then has a
        ' date, number and amount but an empty description.
        On Error Resume Next
        Dim n As Integer = 0
        n = Rs.RecordCount
        If n > 0 Then
            mName = Rs.Fields("pname").Value
        End If

        D1 = cdt1
        pbal2d = 0
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellfontbold = True
        ' Positive balances read Dr; negative ones are shown as their absolute value with Cr, e.g.
        ' opb = -250.5 gives "250.50 Cr.". Here and in the totals row a zero reads Dr. The
        ' per-entry rows test opb > 0, so a zero balance there reads Cr.
        If opb >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")

        ElseIf opb < 0 Then

            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")

        End If
        I += 1
        ' For each day from cdt1 to cdt2, every recordset is rewound and scanned in full, and only
        ' rows dated D1 post, so the work grows with days times rows. Within one day the order is
        ' purchases, transfers-in, sales, wholesale, transfers-out, credit notes, debit notes,
        ' then money, journal, voucher, footer and mjournal entries. The running balance follows
        ' that order.
        Do While D1 <= cdt2
            rsa = Nothing
            str1 = " "
            str2 = " "
            i4 = 1
            ' Pass 1 takes purchases (prefix PUR-) and pass 2 takes transfers-in (TIN-). rsa is
            ' only a second reference, so setting it to Nothing after a pass leaves rsPurchase and
            ' rsTransferIn intact for the next day.
            Do While i4 <= 2
                If i4 = 1 Then

                    rsa = rsPurchase
                    str1 = "purchasedetail"
                    str2 = "PUR-"
                ElseIf i4 = 2 Then

                    rsa = rsTransferIn
                    str1 = "transferindetail"
                    str2 = "TIN-"

                End If
                q = 0
                If rsa.RecordCount > 0 Then
                    rsa.MoveFirst()
                End If
                Do While Not rsa.EOF
                    ss5 = 0
                    If rsa.Fields("sdate").Value = D1 Then
                        ' The number is left-trimmed and every apostrophe doubled so it stays
                        ' inside the quoted literal, e.g. A'7 becomes 'A''7'.
                        t1 = "select " & str1 & ".* from  " & str1 & " where sno ='" & Replace(LTrim(rsa.Fields("sno").Value), "'", "''") & "'"
                        rs0 = Nothing
                        rs0 = New ADODB.Recordset
                        rs0.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        If rs0.RecordCount > 0 Then
                            rs0.MoveFirst()
                            Do While Not rs0.EOF

                                q7 = rs0.Fields("total").Value
                                q8 = rs0.Fields("discountamount").Value
                                q3 = 0
                                ss2 = 0
                                q3 = q7
                                q = 0
                                q6 = 0
                                q5 = 0
                                q2 = 0
                                q10 = 0
                                q10 = rs0.Fields("orgmrp").Value
                                ' The MRP handed on is orgmrp when nonzero, otherwise mrp. For
                                ' example, orgmrp 0 and mrp 45 pass 45.
                                If q10 <> 0 Then
                                    q9 = q10
                                Else
                                    q9 = rs0.Fields("mrp").Value
                                End If
                                ' Each detail line gives one taxcal_p value, built from purchase
                                ' rate, the chosen MRP, billed and free quantity, discount and tax
                                ' percentages, and excise plus cstsuffered as one sum. ss5 totals
                                ' these values for the whole bill.
                                q = taxcal_p(rs0.Fields("purchaserate").Value, q9, rs0.Fields("qtybilled").Value, rs0.Fields("qtyfree").Value, rs0.Fields("discountper").Value, rs0.Fields("taxper").Value, rs0.Fields("excise").Value + rs0.Fields("cstsuffered").Value, PC, 0, 0, Nothing, Constring)
                                ss5 += q
                                rs0.MoveNext()
                            Loop
                            If Not IsNothing(rs0) Then
                                If rs0.State = ADODB.ObjectStateEnum.adStateOpen Then
                                    rs0.Close()
                                End If
                                rs0 = Nothing
                            End If
                        End If
                        ' A bill posts only when its total is positive; zero or negative totals
                        ' add no row. The row goes on the Dr side: column 6 gets ss5 and both tot2
                        ' and opb grow by it. Column 1 shows the party name with the header's
                        ' invamt in brackets.
                        If ss5 > 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D1, "dd/MM/yy"))

                            rse.Filter = "pcode=" & rsa.Fields("pcode").Value
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rse.Fields("pname").Value)) & " ( " & Val(rsa.Fields("invamt").Value) & " )")
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, str2 & LTrim(RTrim(rsa.Fields("sno").Value)))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, ss5)
                            tot2 += ss5
                            opb += ss5
                            If opb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsa.Fields("remarks").Value.ToString)
                            I += 1
                        End If
                    End If
                    rsa.MoveNext()
                Loop
                rsa = Nothing
                str1 = " "
                str2 = " "
                i4 += 1
            Loop

            rsa = Nothing
            str1 = " "
            str2 = " "
            i4 = 1
            ' Passes 1 to 3 take sales (SALE-), wholesale (WHL-) and transfers-out (TOUT-). Each
            ' is matched on invdate, and its lines are fetched by invno.
            Do While i4 <= 3
                If i4 = 1 Then

                    rsa = rsSale
                    str1 = "saledetail"
                    str2 = "SALE-"
                ElseIf i4 = 2 Then

                    rsa = rsc
                    str1 = "wholesaledetail"
                    str2 = "WHL-"

                ElseIf i4 = 3 Then

                    rsa = rsTransferOut
                    str1 = "transferoutdetail"
                    str2 = "TOUT-"


                End If
                If rsa.RecordCount > 0 Then
                    rsa.MoveFirst()
                End If
                Do While Not rsa.EOF
                    ss5 = 0
                    If rsa.Fields("invdate").Value = D1 Then
                        t1 = "select " & str1 & ".* from  " & str1 & " where invno ='" & Replace(LTrim(rsa.Fields("invno").Value), "'", "''") & "'"

                        rs0 = Nothing
                        rs0 = New ADODB.Recordset
                        rs0.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

                        If rs0.RecordCount > 0 Then
                            rs0.MoveFirst()
                            Do While Not rs0.EOF
                                q10 = 0
                                q10 = rs0.Fields("orgmrp").Value
                                If q10 <> 0 Then
                                    q9 = q10
                                Else
                                    q9 = rs0.Fields("mrp").Value
                                End If
                                ' Sale-side lines pass rate, quantity, freequantity, discount and
                                ' tax percentages and a zero in the excise position. disfornet
                                ' plus discountrs is passed as a separate amount argument.
                                q = taxcal_p(rs0.Fields("rate").Value, q9, rs0.Fields("quantity").Value, rs0.Fields("freequantity").Value, rs0.Fields("discountper").Value, rs0.Fields("taxper").Value, 0, PC, 0, rs0.Fields("disfornet").Value + rs0.Fields("discountrs").Value, Nothing, Constring)
                                ss5 += q
                                rs0.MoveNext()
                            Loop
                            If Not IsNothing(rs0) Then
                                If rs0.State = ADODB.ObjectStateEnum.adStateOpen Then
                                    rs0.Close()
                                End If
                                rs0 = Nothing
                            End If
                        End If
                        ' Outward documents also need a positive total, but they post on the Cr
                        ' side. Column 7 gets ss5, column 6 is blanked, tot grows and opb falls.
                        ' Column 1 brackets the header's gross.
                        If ss5 > 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D1, "dd/MM/yy"))

                            rse.Filter = "pcode=" & rsa.Fields("pcode").Value
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RTrim(rse.Fields("pname").Value)) & " ( " & Val(rsa.Fields("gross").Value) & " )")
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, str2 & LTrim(RTrim(rsa.Fields("invno").Value)))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 7, ss5)
                            tot += ss5
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                            opb -= ss5
                            If opb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsa.Fields("remarks").Value.ToString.ToString)
                            I += 1

                        End If

                    End If
                    rsa.MoveNext()
                Loop
                rsa = Nothing
                str1 = " "
                str2 = " "
                i4 += 1
            Loop

            If rsCredit.RecordCount > 0 Then
                rsCredit.MoveFirst()
            End If
            Do While Not rsCredit.EOF
                If rsCredit.Fields("creditdate").Value = D1 Then
                    ss5 = 0
                    tax = 0
                    t1 = "select creditdetail.* from  creditdetail" & _
                    " where creditno ='" & Replace(LTrim(rsCredit.Fields("creditno").Value), "'", "''") & "'"
                    rs0 = Nothing
                    rs0 = New ADODB.Recordset
                    rs0.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rs0.RecordCount > 0 Then
                        rs0.MoveFirst()
                        Do While Not rs0.EOF

                            ' For status F, B or E the unit value comes from rate1. When a
                            ' "paid+free" scheme is present, rate1 is scaled to the paid share.
                            ' Example: scheme "10+2", rate1 12, quantity 5 gives ss3 = 10, ss4 =
                            ' 2, ss1 = 12, ss2 = 10 × 12 / 12 × 5 = 50, and q1 = 50 / 5 = 10. With
                            ' an empty scheme q1 is simply rate1.
                            If rs0.Fields("status").Value = "F" Or rs0.Fields("status").Value = "B" Or rs0.Fields("status").Value = "E" Then
                                str4 = rs0.Fields("scheme").Value
                                If str4 = "" Then
                                    ss2 = rs0.Fields("rate1").Value * rs0.Fields("quantity").Value
                                Else
                                    str3 = InStr(str4, "+")
                                    lenScheme = Len(LTrim(RTrim(str4)))
                                    ss3 = Val(Mid(str4, 1, str3 - 1))
                                    ss4 = Val(Mid(str4, str3 + 1, lenScheme))
                                    ss1 = ss3 + ss4
                                    ss2 = (ss3 * rs0.Fields("rate1").Value / ss1) * rs0.Fields("quantity").Value
                                End If
                                q1 = ss2 / rs0.Fields("quantity").Value
                            ElseIf rs0.Fields("status").Value = "P" Then
                                ' Status P uses the rate difference as the unit value, e.g. rate2
                                ' 15 and rate1 12 give q1 = 3.
                                q1 = (rs0.Fields("rate2").Value - rs0.Fields("rate1").Value)
                            End If
                            q10 = 0
                            q10 = rs0.Fields("orgmrp").Value
                            If q10 <> 0 Then
                                q9 = q10
                            Else
                                q9 = rs0.Fields("mrp").Value
                            End If
                            ' Note lines pass taxtype where purchase and sale lines pass taxper,
                            ' and quantityfree as the free quantity. The excise and amount
                            ' arguments are zero.
                            tax = taxcal_p(q1, q9, rs0.Fields("quantity").Value, rs0.Fields("quantityfree").Value, rs0.Fields("discountper").Value, rs0.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)
                            If tax <> 0 Then
                                int4 += 1
                                ss5 += tax

                            End If
                            rs0.MoveNext()
                        Loop
                    End If
                    ' Since int4 rises whenever a line adds a nonzero value, this test amounts to
                    ' ss5 <> 0. Unlike purchases, a negative total therefore also posts and lowers
                    ' opb. Credit notes go on the Dr side: prefix CDT-, column 6, and both tot2
                    ' and opb grow.
                    If int4 > 0 And ss5 <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D1, "dd/MM/yy"))
                        rse.Filter = "pcode=" & rsCredit.Fields("pcode").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rse.Fields("pname").Value)) & " ( " & Val(rsCredit.Fields("gross").Value) & " )")
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(rsCredit.Fields("creditno").Value)))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, ss5)
                        tot2 += ss5
                        myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                        opb += ss5
                        If opb > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsCredit.Fields("remarks").Value.ToString)
                        I += 1
                    End If
                End If
                rsCredit.MoveNext()
            Loop
            If rsk.RecordCount > 0 Then
                rsk.MoveFirst()
            End If
            Do While Not rsk.EOF
                If rsk.Fields("creditdate").Value = D1 Then
                    ss5 = 0
                    tax = 0
                    ' int4 restarts for each debit note, so it counts only that note's lines with
                    ' a nonzero value.
                    int4 = 0
                    t1 = "select debitdetail.* from  debitdetail" & _
                    " where creditno ='" & Replace(LTrim(rsk.Fields("creditno").Value), "'", "''") & "'"
                    rs0 = Nothing
                    rs0 = New ADODB.Recordset
                    rs0.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rs0.RecordCount > 0 Then
                        rs0.MoveFirst()
                        Do While Not rs0.EOF
                            If rs0.Fields("status").Value = "F" Or rs0.Fields("status").Value = "B" Or rs0.Fields("status").Value = "E" Then
                                str4 = rs0.Fields("scheme").Value
                                If str4 = "" Then
                                    ss2 = rs0.Fields("rate1").Value * rs0.Fields("quantity").Value
                                Else
                                    str3 = InStr(str4, "+")
                                    lenScheme = Len(LTrim(RTrim(str4)))
                                    ss3 = Val(Mid(str4, 1, str3 - 1))
                                    ss4 = Val(Mid(str4, str3 + 1, lenScheme))
                                    ss1 = ss3 + ss4
                                    ss2 = (ss3 * rs0.Fields("rate1").Value / ss1) * rs0.Fields("quantity").Value
                                End If
                                q1 = ss2 / rs0.Fields("quantity").Value
                            ElseIf rs0.Fields("status").Value = "P" Then
                                q1 = (rs0.Fields("rate2").Value - rs0.Fields("rate1").Value)
                            End If
                            q10 = 0
                            ' Here orgmrp is read through Val(ToString), so a Null becomes 0 and
                            ' mrp is used instead.
                            q10 = Val(rs0.Fields("orgmrp").Value.ToString)
                            If q10 <> 0 Then
                                q9 = q10
                            Else
                                q9 = rs0.Fields("mrp").Value
                            End If
                            tax = taxcal_p(q1, q9, rs0.Fields("quantity").Value, rs0.Fields("quantityfree").Value, rs0.Fields("discountper").Value, rs0.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)
                            If tax <> 0 Then
                                int4 += 1
                                ss5 += tax
                            End If
                            rs0.MoveNext()
                        Loop
                    End If
                    ' Debit notes mirror credit notes on the Cr side. They use prefix DBT-, column
                    ' 7 gets ss5, tot grows and opb falls, and a negative total raises opb.
                    If int4 > 0 And ss5 <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D1, "dd/MM/yy"))
                        rse.Filter = "pcode=" & rsk.Fields("pcode").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RTrim(rse.Fields("pname").Value)) & " ( " & Val(rsk.Fields("gross").Value) & " )")
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT - " & LTrim(RTrim(rsk.Fields("creditno").Value)))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 7, ss5)
                        tot += ss5
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                        opb -= ss5
                        If opb > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsk.Fields("remarks").Value.ToString)
                        I += 1
                    End If
                End If
                rsk.MoveNext()
            Loop
            rsa = Nothing
            str1 = " "
            str2 = " "
            str5 = " "
            i4 = 1
            ' Passes 1 to 5 take money (MRT-), journal (JRL-), voucher (VHR-), footer and mjournal
            ' entries. str1 names the detail table used to find the counter-party, and str5 names
            ' the header table holding narration. Footer has no header table, and mjournal has no
            ' number prefix.
            Do While i4 <= 5
                If i4 = 1 Then

                    rsa = rsd
                    str1 = "moneydetail"
                    str5 = "[Money]"
                    str2 = "MRT-"
                ElseIf i4 = 2 Then

                    rsa = rsj
                    str1 = "journaldetail"
                    str5 = "Journal"
                    str2 = "JRL-"
                ElseIf i4 = 3 Then

                    rsa = rsi
                    str1 = "voucherdetail"
                    str5 = "Voucher"
                    str2 = "VHR-"
                ElseIf i4 = 4 Then

                    rsa = rsl
                    str1 = "footerdetail"
                    str5 = ""
                    str2 = ""
                ElseIf i4 = 5 Then

                    rsa = rsm
                    str1 = "mjournaldetail"
                    str5 = "Mjournal"
                    str2 = ""
                End If
                If rsa.RecordCount > 0 Then
                    rsa.MoveFirst()

                End If
                Do While Not rsa.EOF

                    If rsa.Fields("mdate").Value = D1 Then
                        ' Every PC row dated D1 adds a grid row with date and number. An acctype
                        ' other than DR or CR writes no amount and leaves opb unchanged, but the
                        ' row still shows the balance.
                        If rsa.Fields("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D1, "dd/MM/yy"))
                            If i4 <> 4 Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, str2 & LTrim(rsa.Fields("mno").Value))

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rsa.Fields("type").Value & "-" & LTrim(rsa.Fields("mno").Value))

                            End If
                            p1 = LTrim(rsa.Fields("mno").Value)
                            ' For a DR entry the description names the first CR line, by autoinc,
                            ' of the same mno; Rs.Fields reads that first row's party name. Footer
                            ' entries instead take the first DR line matched through partycode.
                            ' dramount goes to column 6 and raises tot2 and opb.
                            If UCase(rsa.Fields("acctype").Value) = "DR" Then
                                If i4 <> 4 Then
                                    t1 = "select " & str1 & ".pcode,party.pname as p2str from  " & str1 & " " & "inner join party on " & str1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(p1), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    t1 = "select " & str1 & ".partycode,party.pname as p2str from  " & str1 & " " & "inner join party on " & str1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(p1), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc"
                                End If
                                Rs = Nothing
                                Rs = New ADODB.Recordset
                                Rs.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & Rs.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                tot2 += rsa.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rsa.Fields("dramount").Value)
                                opb += rsa.Fields("dramount").Value
                            ElseIf UCase(rsa.Fields("acctype").Value) = "CR" Then
                                If i4 <> 4 Then
                                    t1 = "select " & str1 & ".pcode,party.pname as p2str from  " & str1 & " inner join party on " & str1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(p1), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                Else
                                    t1 = "select " & str1 & ".partycode,party.pname as p2str from  " & str1 & " " & _
                                    "inner join party on " & str1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(p1), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                End If
                                Rs = Nothing
                                Rs = New ADODB.Recordset
                                Rs.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & Rs.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, rsa.Fields("cramount").Value)
                                tot += rsa.Fields("cramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                opb -= rsa.Fields("cramount").Value
                            End If
                            If opb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                            End If
                            ' Narration comes from the header row in str5 with the same mno. When
                            ' mop is anything but "C", column 11 is built from mopno, mopdate,
                            ' moppay, mopbank and cleardate. Footer entries show their own remarks
                            ' in column 9 instead.
                            If i4 <> 4 Then
                                t1 = "select " & str5 & ".* from  " & str5 & " where mno='" & Replace(LTrim(rsa.Fields("mno").Value), "'", "''") & "'"
                                rsn = Nothing
                                rsn = New ADODB.Recordset
                                rsn.Open(t1, conn, ADODB.CursorTypeEnum.adOpenStatic)

                                If rsn.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsn.Fields("narration").Value)
                                    If rsn.Fields("mop").Value <> "C" Then

                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(rsn.Fields("mopno").Value)) & " Dt." & Format(rsn.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rsn.Fields("moppay").Value)) & ", " & LTrim(RTrim(rsn.Fields("mopbank").Value)) & " C. Dt." & Format(rsn.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else

                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsa.Fields("remarks").Value.ToString)

                            End If
                            I += 1

                        End If
                    End If
                    rsa.MoveNext()
                Loop
                i4 += 1
            Loop
            ' The next day starts with every recordset rewound again by the loops above.
            D1 = D1.AddDays(1)
        Loop


        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        ' The cell above the totals, column 0 of the last entry row (or of the opening row when
        ' nothing posted), gets a blue background.
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        ' Column 7 shows tot, the sum of Cr-side amounts, and column 6 shows tot2, the Dr-side
        ' sum. Each entry changed opb by the same amount it added to one of these totals, so the
        ' closing balance equals opening + tot2 - tot. For example, 100 + 40 - 150 = -10 shows as
        ' "10.00 Cr.".
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, tot)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 6, tot2)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        If opb >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
        End If

        ' Only the connection is explicitly closed; the open recordsets are released when their
        ' references go out of scope.
        If conn.State = ADODB.ObjectStateEnum.adStateOpen Then
            conn.Close()


            conn = Nothing
        End If
        ' The return value is the totals row index, not a balance.
        V2Ledger_withp = I

        ' The user log receives the form title and at most the first 200 characters of the caption
        ' with its date range.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")

    End Function

End Class
