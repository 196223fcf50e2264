' Builds a day-by-day ledger on the caller's MSHFlexGrid1, starting at grid row I. It writes an
' opening-balance row, then one row per matching entry, then a totals row. Each entry row puts a
' debit in column 6, a credit in column 7 and the running Dr./Cr. balance in column 8. Every
' source recordset is loaded once for the p_Dt1..p_Dt2 range and then rescanned for each day from
' Module1.cdt1 to cdt2. Within a day, rows appear in this order: purchases and transfers in, then
' sales, wholesale and transfers out, then credit notes, debit notes and the money, journal,
' voucher, footer and mjournal detail lines. The running balance opb is seeded by
' ReturnFreightBalance_p, while copb and crtot collect the column totals printed at the end.
Partial Public Class PmsRenrevia4
    Public Function V5Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object

        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row or a Null field of the party is skipped, and so is a failing step while the grid is
        ' filled.
        On Error GoTo 0
        Dim Er As New clsPmsErrorLog
        Dim CN As New ADODB.Connection
        ' One connection serves every query and sub-query below and is closed only at the end, or
        ' on the party-not-found exit.
        CN.Open(Constring)
        Dim rs2 As New ADODB.Recordset
        Dim Party As New ADODB.Recordset
        Dim PmoneyHA As New ADODB.Recordset
        Dim PvoucherHA As New ADODB.Recordset
        Dim PjournalHA As New ADODB.Recordset
        Dim strsql, accdrcr, pname, accname As String
        Dim autoinc, maxrows, Votype As Integer
        Dim tdr, tcr, vamt As Double
        Dim mdt, d As Date
        Dim Runit1, Mbody, Fillcol, delhead, vou, rptword, sgstring, srunit1, sPcode, sparty, stype As String
        Dim barcode, MainKey As String
        Dim vAmnt1, tamt, vrate, tprt, vbody, flt, ibt As Double
        Dim mno, fname As String
        Dim prs2 As New ADODB.Recordset
        Dim PmoneyH As New ADODB.Recordset
        Dim PVoucherDA As New ADODB.Recordset
        Dim PVoucherD As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset

        Dim PSaleDetailA As New ADODB.Recordset
        Dim PPurchaseDetailA As New ADODB.Recordset
        Dim PWholsaleDetailA As New ADODB.Recordset
        Dim PTranOutDetailA As New ADODB.Recordset
        Dim PTranIndetailA As New ADODB.Recordset
        Dim PCrnptA As New ADODB.Recordset
        Dim PDbnptA As New ADODB.Recordset

        Dim pmnoH, pmnoA As Integer
        Dim pmnoD As Integer
        Dim PJournalDA As New ADODB.Recordset
        Dim PmodeD As New ADODB.Recordset
        Dim PMJournalD As New ADODB.Recordset
        Dim pfDetail() As String
        ReDim pfDetail(7)
        Dim Point, sTyp As String
        Dim n4 As Integer
        Dim LastType, fmno, tmno As Integer
        Dim parameter As New ADODB.Recordset
        Dim Rs5 As New ADODB.Recordset
        Dim drt, crt As Double
        ' opb starts as the opening balance and becomes the running balance (positive means Dr.,
        ' negative Cr.). copb sums the debit column and crtot the credit column; both start at zero
        ' as VB Doubles do.
        Dim opb, rst, crtot, RT, copb As Double
        Dim rstr, headtable As String
        Dim Reporting, Amtrtn As Double
        Dim Index, reccount As Integer
        Dim qty1, qty2 As Double
        strsql = "SELECT * FROM Party"
        Party = Nothing
        Party = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, so RecordCount is exact. The RecordCount > 0 tests and
        ' the Party.Filter lookups further down rely on that.
        Party.Open(strsql, CN, 3)

        strsql = "SELECT * FROM [money]"
        PmoneyHA = Nothing
        PmoneyHA = New ADODB.Recordset
        ' The [money], voucher and journal header tables are read whole here. The narration and
        ' payment details are later fetched per mno with separate queries instead.
        PmoneyHA.Open(strsql, CN, 3)

        strsql = "SELECT * FROM voucher"
        PvoucherHA = Nothing
        PvoucherHA = New ADODB.Recordset
        PvoucherHA.Open(strsql, CN, 3)

        strsql = "SELECT * FROM journal"
        PjournalHA = Nothing
        PjournalHA = New ADODB.Recordset
        PjournalHA.Open(strsql, CN, 3)
        strsql = "SELECT * FROM PARAMETER"
        parameter = Nothing
        parameter = New ADODB.Recordset
        ' Only the first PARAMETER row is read. Its tinreportword and toutreportword fields supply
        ' the reference prefixes for transfer-in and transfer-out rows.
        parameter.Open(strsql, CN, 3)
        Dim PP As New ADODB.Recordset
        strsql = "Select * from Party Where party.pcode= " & PC & ""
        PP = Nothing
        PP = New ADODB.Recordset
        ' PC is concatenated as a bare number, so pcode is matched numerically.
        PP.Open(strsql, CN, 3)
        ' pname and accname are read under Resume Next, so a Null field leaves the variable unset
        ' and the report goes on.
        If PP.RecordCount > 0 Then
            On Error Resume Next
            pname = PP.Fields("pname").Value
            accname = PP.Fields("accounttype").Value
            On Error GoTo 0
        Else
            ' With no matching party, the connection is closed and the function exits without
            ' assigning a result, so the caller receives Nothing.
            MsgBox("party Not Found")
            CN.Close()
            Exit Function
        End If

        Rs5 = Nothing
        Rs5 = New ADODB.Recordset
        Rs5.Open("select * from company", CN, 3)

        ' The opening balance covers the span from the first company record's yearfrom up to
        ' the day before p_dt11.
        On Error Resume Next
        mdt = Rs5.Fields("yearfrom").Value
        On Error GoTo 0

        ' The result seeds opb, which the loops below turn into the running balance row by row. A
        ' positive value prints as Dr. and a negative one as Cr.
        opb = ReturnFreightBalance_p(PC, mdt, p_dt11.AddDays(-1), Nothing, Constring)

        If myform.MSHFlexGrid1.Visible = False Then
            ' The grid is made visible before any rows are added, so the ledger appears on the
            ' form as it is filled.
            myform.MSHFlexGrid1.Visible = True
        End If
        Dim mode As Integer


        Dim counter As Integer

        ' Any # already in the caller's strings is removed, because each query adds its own #
        ' delimiters around the dates.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        counter = 0
        ' Sales are loaded for every party, not just PC. Each row later shows its own party name,
        ' and an amount is posted only when PC is 10.
        strsql = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        PSaleDetailA = Nothing
        PSaleDetailA = New ADODB.Recordset
        PSaleDetailA.Open(strsql, CN, 3)
        If PSaleDetailA.RecordCount > 0 Then
            ' Walking to EOF and then calling MoveFirst leaves the cursor on the first row. The
            ' day loop still rewinds each recordset itself before scanning it.
            PSaleDetailA.MoveFirst()
            Do While PSaleDetailA.EOF = False
                counter = counter + 1
                PSaleDetailA.MoveNext()
            Loop
        End If
        If PSaleDetailA.RecordCount > 0 Then
            PSaleDetailA.MoveFirst()
        End If

        ' Purchases are selected on sdate but sorted by invdate. The day loop below matches
        ' purchase rows on sdate.
        strsql = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        PPurchaseDetailA = Nothing
        PPurchaseDetailA = New ADODB.Recordset
        PPurchaseDetailA.Open(strsql, CN, 3)
        If PPurchaseDetailA.RecordCount > 0 Then
            PPurchaseDetailA.MoveFirst()
            Do While PPurchaseDetailA.EOF = False
                PPurchaseDetailA.MoveNext()
            Loop
        End If
        If PPurchaseDetailA.RecordCount > 0 Then
            PPurchaseDetailA.MoveFirst()
        End If

        counter = 0
        strsql = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        PWholsaleDetailA = New ADODB.Recordset
        PWholsaleDetailA.Open(strsql, CN, 3)
        If PWholsaleDetailA.RecordCount > 0 Then
            PWholsaleDetailA.MoveFirst()
            Do While PWholsaleDetailA.EOF = False
                counter = counter + 1
                PWholsaleDetailA.MoveNext()
            Loop
        End If
        If PWholsaleDetailA.RecordCount > 0 Then
            PWholsaleDetailA.MoveFirst()
        End If
        Dim Balance As Double
        Balance = 0
        ' Transfers out and transfers in are limited to rows with postinginaccount set. The same
        ' holds for credit and debit notes below.
        strsql = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        PTranOutDetailA = Nothing
        PTranOutDetailA = New ADODB.Recordset
        PTranOutDetailA.Open(strsql, CN, 3)
        If PTranOutDetailA.RecordCount > 0 Then
            PTranOutDetailA.MoveFirst()
            Do While PTranOutDetailA.EOF = False
                counter = counter + 1
                PTranOutDetailA.MoveNext()
            Loop
        End If
        If PTranOutDetailA.RecordCount > 0 Then
            PTranOutDetailA.MoveFirst()
        End If

        strsql = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],autoinc"
        PTranIndetailA = Nothing
        PTranIndetailA = New ADODB.Recordset
        PTranIndetailA.Open(strsql, CN, 3)
        If PTranIndetailA.RecordCount > 0 Then
            PTranIndetailA.MoveFirst()
            Do While PTranIndetailA.EOF = False
                PTranIndetailA.MoveNext()
            Loop
        End If
        If PTranIndetailA.RecordCount > 0 Then
            PTranIndetailA.MoveFirst()
        End If

        Dim autoinc1 As Integer
        autoinc1 = 0
        strsql = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        PCrnptA = Nothing
        PCrnptA = New ADODB.Recordset
        PCrnptA.Open(strsql, CN, 3)
        If PCrnptA.RecordCount > 0 Then
            PCrnptA.MoveFirst()
            Do While PCrnptA.EOF = False
                autoinc1 = autoinc1 + 1
                PCrnptA.MoveNext()
            Loop
        End If
        If PCrnptA.RecordCount > 0 Then
            PCrnptA.MoveFirst()
        End If
        ' Debit notes come from the debit table but use the creditdate and creditno columns, just
        ' as credit notes do.
        strsql = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        PDbnptA = Nothing
        PDbnptA = New ADODB.Recordset
        PDbnptA.Open(strsql, CN, 3)
        If PDbnptA.RecordCount > 0 Then
            PDbnptA.MoveFirst()
            Do While PDbnptA.EOF = False
                PDbnptA.MoveNext()
            Loop
        End If
        If PDbnptA.RecordCount > 0 Then
            PDbnptA.MoveFirst()
        End If
        Dim autoinc2 As Integer
        autoinc2 = 0
        ' Unlike the sale and purchase sets, the money, voucher, journal, footer and mjournal
        ' detail sets are already filtered to party PC. LTrim(Val(PC)) renders the code as plain
        ' digits.
        strsql = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        PmoneyH = Nothing
        PmoneyH = New ADODB.Recordset
        PmoneyH.Open(strsql, CN, 3)
        If PmoneyH.RecordCount > 0 Then
            PmoneyH.MoveFirst()
            Do While PmoneyH.EOF = False
                autoinc2 = autoinc2 + 1
                PmoneyH.MoveNext()
            Loop
        End If

        Dim autoinc3 As Integer
        autoinc3 = 0
        ' The LEFT JOIN to VOUCHER keeps every detail line of the party even when no header row
        ' exists. Only voucherdetail columns are returned.
        strsql = "select voucherdetail.* from  (voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO = VOUCHER.MNO)where VOUCHERDETAIL.pcode IN ( " & LTrim(Val(PC)) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        PVoucherDA = Nothing
        PVoucherDA = New ADODB.Recordset
        PVoucherDA.Open(strsql, CN, 3)
        If PVoucherDA.RecordCount > 0 Then
            PVoucherDA.MoveFirst()
            Do While PVoucherDA.EOF = False
                autoinc3 = autoinc3 + 1
                PVoucherDA.MoveNext()
            Loop
        End If
        Dim autoinc4 As Integer
        autoinc4 = 0
        strsql = "select journaldetail.* from  (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO) where JOURNALDETAIL.pcode IN ( " & LTrim(Val(PC)) & ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        PJournalDA = Nothing
        PJournalDA = New ADODB.Recordset
        PJournalDA.Open(strsql, CN, 3)
        If PJournalDA.RecordCount > 0 Then
            PJournalDA.MoveFirst()
            Do While PJournalDA.EOF = False
                autoinc3 = autoinc3 + 1
                PJournalDA.MoveNext()
            Loop
        End If

        ' Footer detail lines carry their own type field. The day loop uses it as the reference
        ' prefix in place of a fixed word.
        strsql = "select footerdetail.* from  footerdetail WHERE pcode IN ( " & LTrim(Val(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        PmodeD = Nothing
        PmodeD = New ADODB.Recordset
        PmodeD.Open(strsql, CN, 3)
        If PmodeD.RecordCount > 0 Then
            PmodeD.MoveFirst()
        End If

        strsql = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)where MJOURNALDETAIL.pcode IN  (" & LTrim(Val(PC)) & ") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        PMJournalD = Nothing
        PMJournalD = New ADODB.Recordset
        PMJournalD.Open(strsql, CN, 3)
        ' From here to the end, errors are skipped, so a failed field read or sub-query leaves
        ' that cell blank and the loop carries on.
        On Error Resume Next
        If PMJournalD.RecordCount > 0 Then
            PMJournalD.MoveFirst()
        End If
        myform.MSHFlexGrid1.Rows = I + 1
        Dim CurrentDate, Fdate As Date
        Dim cshn As Integer
        Dim cr, Totalcr, totaldr, Totalamt, Totalts As Double
        Dim StrCTamt, Fstrsql As String
        Dim Tamount As Double

        ' The day loop runs over Module1.cdt1..cdt2, while the queries use p_Dt1..p_Dt2. A row is
        ' listed only if its date lies in both ranges.
        Fdate = Module1.cdt1
        Totalcr = 0
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")
        ' When the opening balance is exactly zero, nothing goes in column 8 of this row.
        If opb > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
        ElseIf opb < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
        End If




        Dim Mnumber As String
        I = I + 1
        ' One pass of this loop handles one calendar day and emits that day's rows in a fixed
        ' source order. Every recordset is rewound and scanned in full on each pass, so the work
        ' grows with days times rows.
        While Fdate <= cdt2
            Dim PChek As Integer
            Dim SJNo, JNo, CRNo, VNo, Partycode, Type1 As String
            Dim Crno1, Jno1, vno1 As Integer
            rs7 = Nothing
            rstr = " "
            Type1 = " "
            PChek = 1
            ' PChek 1 and 2 pick the purchase and transfer-in recordsets in turn. Both share the
            ' sdate, sno, frieght, gross and remarks columns read below.
            Do While PChek <= 2
                Select Case PChek
                    Case 1
                        rs7 = PPurchaseDetailA


                        rstr = "purchasedetail"

                        Type1 = "PUR-"

                    Case 2

                        rs7 = PTranIndetailA


                        rstr = "transferindetail"
                        ' The transfer-in prefix is the tinreportword value followed by a hyphen.
                        Type1 = parameter.Fields("tinreportword").Value + "-"
                End Select


                ' The rewind is needed because the previous day's scan left the cursor at EOF.
                If rs7.RecordCount > 0 Then
                    rs7.MoveFirst()

                End If

                Do While rs7.EOF = False
                    ' Only rows whose sdate equals the current day are listed. The date column was
                    ' already filtered by the query, so this only splits the rows by day.
                    If rs7.Fields("sdate").Value = Fdate Then

                        If PC = 10 Then
                            ' The amount column is frieght only when PC is 10. No other branch
                            ' sets fname here.
                            fname = "frieght"
                        Else

                        End If
                        ' A zero amount produces no grid row at all, so days with zero freight
                        ' leave no trace.
                        Amtrtn = rs7.Fields(fname).Value
                        If Amtrtn = 0 Then

                        Else
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Fdate, "dd/MM/yy"))

                            ' The filter narrows the in-memory Party set to this row's party. The
                            ' filter stays in place until the next lookup resets it.
                            Party.Filter = "pcode=" & rs7.Fields("pcode").Value
                            If Party.RecordCount > 0 Then
                                ' Column 1 shows the party name with the row's gross value in
                                ' brackets, as in "To - name  (1200)".
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(Party.Fields("pname").Value) & "  (" & Val(rs7.Fields("gross").Value) & ")")

                            End If
                            ' Column 2 holds the reference, such as PUR- plus the sno value, or
                            ' the transfer-in word plus the number.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Type1 & LTrim(rs7.Fields("sno").Value))


                            ' Purchases and transfers in: positive freight is a debit in column 6
                            ' and raises opb; negative freight is shown unsigned in column 7 as a
                            ' credit. Example: freight -25 puts 25 in column 7, adds 25 to crtot
                            ' and lowers opb by 25.
                            If PC = 10 Then
                                If Amtrtn > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Amtrtn)
                                    copb = copb + Amtrtn
                                    opb = opb + Amtrtn
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Amtrtn * -1)
                                    crtot = crtot + (Amtrtn * -1)
                                    opb = opb - Amtrtn * -1
                                End If
                            End If
                            ' A balance of exactly zero takes the Cr. branch and prints "0.00
                            ' Cr.". This is the same in every entry loop below.
                            If opb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                            End If
                            ' ToString turns the remarks value into text for column 9.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs7.Fields("remarks").Value.ToString)
                            I = I + 1

                        End If

                    End If
                    rs7.MoveNext()
                Loop
                PChek = PChek + 1
            Loop

            rs7 = Nothing
            rstr = " "
            Type1 = " "
            PChek = 1
            ' PChek 1 to 3 pick sales, wholesale and transfers out. All three are matched on
            ' invdate and referenced by invno.
            Do While PChek <= 3
                Select Case PChek
                    Case 1
                        rs7 = PSaleDetailA
                        rstr = "saledetail"
                        Type1 = "SALE-"
                    Case 2
                        rs7 = PWholsaleDetailA
                        rstr = "wholesaledetail"
                        Type1 = "WHL-"
                    Case 3
                        rs7 = PTranOutDetailA
                        rstr = "transferoutdetail"
                        ' The transfer-out prefix is the toutreportword value followed by a
                        ' hyphen.
                        Type1 = parameter.Fields("toutreportword").Value + "-"
                End Select


                If rs7.RecordCount > 0 Then
                    rs7.MoveFirst()

                End If

                Do While rs7.EOF = False
                    If rs7.Fields("invdate").Value = Fdate Then

                        If PC = 10 Then
                            fname = "frieght"
                        Else

                        End If
                        ' Formatting to two decimals before assigning to the Double rounds the
                        ' amount. A value such as 0.004 becomes 0 and is skipped like a zero.
                        Amtrtn = Format(rs7.Fields(fname).Value, "########0.00")
                        If Amtrtn = 0 Then

                        Else
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Fdate, "dd/MM/yy"))

                            Party.Filter = "pcode=" & rs7.Fields("pcode").Value
                            If Party.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(Party.Fields("pname").Value) & "  (" & Val(rs7.Fields("gross").Value) & ")")

                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Type1 & LTrim(rs7.Fields("invno").Value))


                            ' Outbound documents post the other way from purchases. Positive
                            ' freight is a credit that lowers opb, and negative freight is shown
                            ' unsigned as a debit. For example, freight 40 on a sale puts 40 in
                            ' column 7, adds 40 to crtot and lowers opb by 40. The opposite column
                            ' is blanked.
                            If PC = 10 Then
                                If Amtrtn > 0 Then

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Amtrtn)
                                    crtot = crtot + Amtrtn
                                    opb = opb - Amtrtn
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Amtrtn * -1)
                                    copb = copb + (Amtrtn * -1)
                                    opb = opb + Amtrtn * -1

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")

                                End If
                            End If
                            If opb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs7.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                    End If
                    rs7.MoveNext()
                Loop
                PChek = PChek + 1
            Loop
            If PCrnptA.RecordCount > 0 Then
                PCrnptA.MoveFirst()
            End If
            ' Credit notes are scanned from the start for each day, in creditdate then creditno
            ' order.
            Do While PCrnptA.EOF = False
                If PCrnptA.Fields("creditdate").Value = Fdate Then

                    If PC = 10 Then
                        ' Credit notes read their amount from the freight column.
                        fname = "freight"
                    Else

                    End If
                    Amtrtn = Format(PCrnptA.Fields(fname).Value, "########0.00")
                    If Amtrtn = 0 Then

                    Else
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Fdate, "dd/MM/yy"))
                        Party.Filter = "pcode=" & PCrnptA.Fields("pcode").Value
                        If Party.RecordCount > 0 Then
                            ' Credit-note rows start with "By - ", while the purchase, sale and
                            ' debit-note rows start with "To - ".
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(Party.Fields("pname").Value) & "  (" & Val(PCrnptA.Fields("gross").Value) & ")")

                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT-" & LTrim(PCrnptA.Fields("creditno").Value))

                        If PC = 10 Then

                            ' On a credit note, positive freight is a debit that raises opb, and
                            ' negative freight is a credit. For example, 15 goes to column 6 and
                            ' raises opb by 15.
                            If Amtrtn > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, Amtrtn)
                                copb = copb + Amtrtn
                                opb = opb + Amtrtn
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, Amtrtn * -1)

                                crtot = crtot + (Amtrtn * -1)
                                opb = opb - Amtrtn * -1

                            End If
                        End If
                        If opb > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, PCrnptA.Fields("remarks").Value.ToString)
                        I = I + 1
                    End If

                End If
                PCrnptA.MoveNext()
            Loop
            If PDbnptA.RecordCount > 0 Then
                PDbnptA.MoveFirst()
            End If
            Do While PDbnptA.EOF = False
                If PDbnptA.Fields("creditdate").Value = Fdate Then


                    If PC = 10 Then
                        ' Debit notes take their amount from otheradj, not from a freight column.
                        fname = "otheradj"
                    Else

                    End If
                    Amtrtn = Format(PDbnptA.Fields(fname).Value, "########0.00")
                    If Amtrtn = 0 Then

                    Else
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Fdate, "dd/MM/yy"))


                        Party.Filter = "pcode=" & PDbnptA.Fields("pcode").Value
                        If Party.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(Party.Fields("pname").Value) & "  (" & Val(PDbnptA.Fields("gross").Value) & ")")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT-" & LTrim(PDbnptA.Fields("creditno").Value))

                        If PC = 10 Then

                            ' On a debit note, a positive otheradj is a credit that lowers opb,
                            ' and a negative one is shown unsigned as a debit that raises it.
                            If Amtrtn > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, Amtrtn)
                                crtot = crtot + Amtrtn
                                opb = opb - Amtrtn
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, Amtrtn * -1)
                                copb = copb + (Amtrtn * -1)
                                opb = opb + Amtrtn * -1
                            End If
                        End If

                        If opb > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, PDbnptA.Fields("remarks").Value.ToString)
                        I = I + 1

                    End If
                End If
                PDbnptA.MoveNext()
            Loop

            rs7 = Nothing
            rstr = " "
            headtable = " "
            Type1 = " "
            PChek = 1
            ' The five detail sources are money (MRT-), journal (JRL-), voucher (VHR-), footer
            ' (typed per row) and mjournal (no prefix). All five are already limited to party PC
            ' and are split by mdate here.
            Do While PChek <= 5
                Select Case PChek
                    Case 1
                        rs7 = PmoneyH
                        rs8 = PmoneyHA
                        rstr = "moneydetail"
                        headtable = "[Money]"
                        Type1 = "MRT-"
                    Case 2
                        rs7 = PJournalDA
                        rs8 = PjournalHA
                        rstr = "journaldetail"
                        headtable = "Journal"
                        Type1 = "JRL-"
                    Case 3
                        rs7 = PVoucherDA
                        rs8 = PvoucherHA
                        rstr = "voucherdetail"
                        headtable = "Voucher"
                        Type1 = "VHR-"
                    Case 4
                        rs7 = PmodeD
                        ' Footer and mjournal lines have no header recordset. Footer lines take
                        ' column 9 from their own remarks field, not from a header narration.
                        rs8 = Nothing
                        rstr = "footerdetail"
                        headtable = ""
                        Type1 = ""
                    Case 5

                        rs7 = PMJournalD
                        rs8 = Nothing
                        rstr = "mjournaldetail"
                        headtable = "Mjournal"
                        Type1 = ""
                End Select


                If rs7.RecordCount > 0 Then
                    rs7.MoveFirst()

                End If

                Do While rs7.EOF = False
                    If rs7.Fields("mdate").Value = Fdate Then

                        ' The pcode test repeats the query filter. A row of another party is
                        ' skipped without using a grid row.
                        If (rs7.Fields("pcode").Value = PC) Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Fdate, "dd/MM/yy"))

                            If Not PChek = 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Type1 & LTrim(rs7.Fields("mno").Value))

                            Else
                                ' Footer rows build the reference from their own type field, as
                                ' type-mno.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs7.Fields("type").Value & "-" & LTrim(rs7.Fields("mno").Value))
                            End If

                            mno = LTrim(rs7.Fields("mno").Value)

                            ' acctype is compared in upper case, so dr and DR both count. A line
                            ' that is neither DR nor CR still gets a row with its date and
                            ' reference, no amount, and the unchanged balance.
                            If UCase(rs7.Fields("acctype").Value) = "DR" Then

                                rs2 = Nothing
                                rs2 = New ADODB.Recordset
                                If Not PChek = 4 Then
                                    ' The other party's name comes from the opposite-side lines of
                                    ' the same mno, joined to party. With several such lines, the
                                    ' first by autoinc is used. Quotes in mno are doubled so the
                                    ' value stays a valid SQL literal.
                                    rs2.Open("select " & rstr & ".pcode,party.pname as p2str from  " & rstr & " inner join party on " & rstr & ".pcode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", CN, 3)
                                Else
                                    ' Footer lines join on partycode instead of pcode and look for
                                    ' lines with the same acctype, not the opposite one.
                                    rs2.Open("select " & rstr & ".partycode,party.pname as p2str from  " & rstr & " inner join party on " & rstr & ".partycode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", CN, 3)
                                End If


                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rs2.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")

                                ' A DR line adds dramount to the debit total and to the running
                                ' balance. For example, opb 100 Dr. plus dramount 50 gives 150.00
                                ' Dr.
                                copb = copb + rs7.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs7.Fields("dramount").Value)
                                opb = opb + rs7.Fields("dramount").Value
                            Else

                                If UCase(rs7.Fields("acctype").Value) = "CR" Then

                                    rs2 = Nothing
                                    rs2 = New ADODB.Recordset
                                    If Not PChek = 4 Then
                                        rs2.Open("select " & rstr & ".pcode,party.pname as p2str from  " & rstr & " inner join party on " & rstr & ".pcode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", CN, 3)
                                    Else
                                        rs2.Open("select " & rstr & ".partycode,party.pname as p2str from  " & rstr & " inner join party on " & rstr & ".partycode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", CN, 3)
                                    End If
                                    ' For a CR line, the name shown after "By" comes from the
                                    ' DR-side lines of the same mno, or from the CR lines for
                                    ' footer rows.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rs2.Fields("p2str").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, rs7.Fields("cramount").Value)
                                    crtot = crtot + rs7.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")

                                    ' cramount lowers opb. For example, opb 30 minus cramount 50
                                    ' gives -20, which prints as "20.00 Cr.".
                                    opb = opb - rs7.Fields("cramount").Value
                                End If
                            End If

                            If opb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
                            End If

                            If Not PChek = 4 Then
                                prs2 = Nothing
                                prs2 = New ADODB.Recordset
                                ' The header row is fetched by mno from the table named in headtable,
                                ' which supplies the narration for column 9.
                                prs2.Open("select " & headtable & ".* from  " & headtable & " where mno='" & Replace(LTrim(rs7.Fields("mno").Value), "'", "''") & "'", CN, 3)
                                If prs2.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, prs2.Fields("narration").Value)
                                    ' Any mop other than "C" adds payment details to column 11:
                                    ' the instrument number and date, the payee, the bank and the
                                    ' clearing date.
                                    If prs2.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(prs2.Fields("mopno").Value)) & " Dt." & Format(prs2.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(prs2.Fields("moppay").Value)) & ", " & LTrim(RTrim(prs2.Fields("mopbank").Value)) & " C. Dt." & Format(prs2.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs7.Fields("remarks").Value.ToString)
                            End If
                            I = I + 1
                        End If
                    End If
                    rs7.MoveNext()
                Loop
                PChek = PChek + 1
            Loop
            ' The day advances only after all ten sources have been scanned for this day.
            Fdate = Fdate.AddDays(1)
        End While
        ' The value set here is overwritten two lines down. After one more row is added, the
        ' totals go on the last grid row.
        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        ' The colour is set on column 0 of the row just above the totals row, which is the last
        ' row written.
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        ' Column 7 receives the credit total and column 6 the debit total, as raw Doubles without
        ' the two-decimal format used for balances.
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, crtot)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        ' Bold is applied to columns 1, 3, 4 and 5 of the totals row. Each cell needs Row and Col
        ' set before CellFontBold.
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 6, copb)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        ' The closing balance follows the same sign rule as the entry rows, so a zero total prints
        ' "0.00 Cr.".
        If opb > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(opb * -1), "########0.00") & " Cr.")
        End If

        ' The connection is closed only if it is still open.
        If CN.State = ADODB.ObjectStateEnum.adStateOpen Then
            CN.Close()
            CN = Nothing
        End If
        I = I + 1
        ' The result is the row after the totals row. The caller can use it to append more output
        ' to the same grid.
        V5Ledger_withp = I
    End Function
End Class
