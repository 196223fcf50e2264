' Builds a party ledger inside the grid of a form passed in, for the party code PC. The method
' opens its own connection, loads the lookup tables, and runs one date-filtered query per source:
' sale, purchase, wholesale, transfer, credit and debit headers, plus the money, journal, voucher,
' footer and mjournal detail rows. It then walks day by day from Module1.cdt1 to Module1.cdt2 and
' writes one grid row for each matching entry, updating a running balance as it goes. Rows that
' the query date strings admit but that fall outside the Module1 days are loaded and never
' written.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Runs a text query whose two ? markers are bound by position, d1 first and d2 second. The
    ''' cursor is static, so RecordCount is known and MoveFirst can rewind the set, which the day
    ''' loop in V4Ledger_withp does once per day for every source.
    ''' </summary>
    Private Function OpenDateRangeRecordset(ByVal sCon As Connection, ByVal sql As String, ByVal d1 As String, ByVal d2 As String) As Recordset
        Dim cmd As New Command
        cmd.ActiveConnection = sCon
        cmd.CommandText = sql
        cmd.CommandType = CommandTypeEnum.adCmdText
        ' The size is Math.Max(1, Len) so that an empty date string still gets a positive
        ' parameter size.
        cmd.Parameters.Append(cmd.CreateParameter("d1", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(d1)), d1))
        cmd.Parameters.Append(cmd.CreateParameter("d2", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(d2)), d2))
        Dim rs As New Recordset
        rs.Open(cmd, System.Reflection.Missing.Value, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Return rs
    End Function

    Public Function V4Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row or a Null field of the party is skipped, and so is a failing step while the grid is
        ' filled.
        On Error GoTo 0
        Dim errlog As New clsPmsErrorLog
        Dim sCon As Connection
        sCon = New Connection
        sCon.Open(Constring)
        Dim rscbk As Recordset = New Recordset
        Dim rsparty As Recordset = New Recordset
        Dim rsMoney As Recordset = New Recordset
        Dim rsVoucher As Recordset = New Recordset
        Dim rsjournal As Recordset = New Recordset
        Dim tSQLStr$, ptype$, psname$
        Dim CI As Integer
        Dim J3 As Integer
        Dim titdbn, tinw, sidbn, stinwa, stinwd, shwhl As Integer
        Dim K As Integer
        Dim dt As Date
        Dim tdate As Date
        Dim TMPIT3 As Double
        Dim tablename, tablename1, Tranname, Tmno As String
        Dim rcm22 As Double
        Dim tampcramount As Double
        Dim tampcramount1 As Double
        Dim TMPStrNot As String
        Dim rsoppmno As New Recordset
        Dim rsmdetail As New Recordset
        Dim rsrcm2 As New Recordset
        Dim rstotal As New Recordset
        Dim rssetp As New Recordset
        Dim rspname5 As New Recordset
        Dim rshsale As New Recordset
        Dim rshpur As New Recordset
        Dim rshtoutw As New Recordset
        Dim rshtoutwdet As New Recordset
        Dim rstinwdet As New Recordset
        Dim rstinwa As New Recordset
        Dim rshcrn As New Recordset
        Dim rsfdetail As New Recordset
        Dim rsfooterdetail As New Recordset
        Dim rsmjdetail As New Recordset
        Dim rspc As New Recordset
        Dim rscom As New Recordset
        Dim Tfld(7) As String
        Dim tamt As Double
        Dim rsPara As New Recordset

        ' PARAMETER supplies the transfer report words, and Party is filtered per entry to find
        ' the name of the other party. Both are read through their current row with no Filter
        ' cleared in between.
        tSQLStr = "SELECT * FROM PARAMETER"
        rsPara = Nothing
        rsPara = New Recordset
        rsPara.Open(tSQLStr, sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        tSQLStr = "SELECT * FROM Party"
        rsparty = Nothing
        rsparty = New Recordset
        rsparty.Open(tSQLStr, sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        tSQLStr = "SELECT * FROM [money]"
        rsMoney = Nothing
        rsMoney = New Recordset
        rsMoney.Open(tSQLStr, sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        tSQLStr = "SELECT * FROM voucher"
        rsVoucher = Nothing
        rsVoucher = New Recordset
        rsVoucher.Open(tSQLStr, sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        tSQLStr = "SELECT * FROM journal"
        rsjournal = Nothing
        rsjournal = New Recordset
        rsjournal.Open(tSQLStr, sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' PC is an Integer, so only digits are concatenated into the WHERE clause.
        tSQLStr = "Select * from Party Where party.pcode= " & PC & ""
        rspc = Nothing
        rspc = New Recordset
        rspc.Open(tSQLStr, sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rspc.RecordCount > 0 Then
            On Error Resume Next
            psname = rspc.Fields("pname").Value
            ptype = rspc.Fields("accounttype").Value
            On Error GoTo 0
        Else
            MsgBox("party Not Found")
            sCon.Close()
            Exit Function
        End If
        rscom = Nothing
        rscom = New Recordset
        rscom.Open("select * from company", sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        ' Only the first company row is read. If there is none, dt keeps the default Date value,
        ' and the opening balance then starts from that value.
        dt = rscom.Fields("yearfrom").Value
        On Error GoTo 0

        ' tamt starts as the balance from the company's yearfrom up to the day before p_dt11 and then
        ' carries the running balance. Positive means Dr, negative means Cr.
        tamt = ReturnDiscountBalance_p(PC, dt, p_dt11.AddDays(-1), Nothing, Constring)
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        ' Each source query is walked once to its end and then rewound with MoveFirst, so it sits
        ' on its first row before the day loop begins.
        J3 = 0
        ' Ordering by date and then autoinc keeps entries of the same day in entry order within
        ' each source.
        tSQLStr = "select sale.* from  sale where invdate between ? and ? order by [invdate],autoinc"
        rshsale = Nothing
        rshsale = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)
        If rshsale.RecordCount > 0 Then
            rshsale.MoveFirst()
            Do While rshsale.EOF = False
                J3 = J3 + 1

                rshsale.MoveNext()
            Loop
        End If
        If rshsale.RecordCount > 0 Then rshsale.MoveFirst()
        ' val(sno) sorts bill numbers numerically, so 2 comes before 10, where a text sort would
        ' put "10" first.
        tSQLStr = "select purchase.* from  purchase where sdate between ? and ? order by [sdate],val(sno)"
        rshpur = Nothing
        rshpur = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rshpur.RecordCount > 0 Then
            rshpur.MoveFirst()
            Do While rshpur.EOF = False
                CI = CI + 1

                rshpur.MoveNext()
            Loop
        End If
        If rshpur.RecordCount > 0 Then rshpur.MoveFirst()
        J3 = 0
        tSQLStr = "select wholesale.* from  wholesale where invdate between ? and ? order by [invdate],[invno]"
        rshtoutw = Nothing
        rshtoutw = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rshtoutw.RecordCount > 0 Then
            rshtoutw.MoveFirst()

            Do While rshtoutw.EOF = False
                J3 = J3 + 1

                rshtoutw.MoveNext()
            Loop
        End If
        If rshtoutw.RecordCount > 0 Then rshtoutw.MoveFirst()


        ' Transfers, credit notes and debit notes count only when postinginaccount is true.
        tSQLStr = "select transferout.* from  transferout where invdate between ? and ? and postinginaccount = true Order by [invdate],autoinc"
        rshtoutwdet = Nothing
        rshtoutwdet = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rshtoutwdet.RecordCount > 0 Then
            rshtoutwdet.MoveFirst()
            Do While rshtoutwdet.EOF = False
                J3 = J3 + 1

                rshtoutwdet.MoveNext()
            Loop
        End If
        If rshtoutwdet.RecordCount > 0 Then rshtoutwdet.MoveFirst()

        sidbn = 0
        tSQLStr = "select transferin.* from  transferin where sdate between ? and ? and postinginaccount = true Order by [sdate],val(sno)"
        rstinwdet = Nothing
        rstinwdet = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rstinwdet.RecordCount > 0 Then
            rstinwdet.MoveFirst()
            Do While rstinwdet.EOF = False
                sidbn = sidbn + 1

                rstinwdet.MoveNext()
            Loop
        End If
        If rstinwdet.RecordCount > 0 Then rstinwdet.MoveFirst()

        stinwa = 0
        tSQLStr = "select credit.* from  credit where creditdate between ? and ? and postinginaccount = true order by [creditdate],val(creditno)"
        rstinwa = Nothing
        rstinwa = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rstinwa.RecordCount > 0 Then
            rstinwa.MoveFirst()
            Do While rstinwa.EOF = False
                stinwa = stinwa + 1
                rstinwa.MoveNext()
            Loop
        End If
        If rstinwa.RecordCount > 0 Then rstinwa.MoveFirst()

        stinwd = 0
        ' The debit table is filtered and sorted on the same creditdate and creditno columns as
        ' the credit table.
        tSQLStr = "select debit.* from  debit where creditdate between ? and ? and postinginaccount = true order by [creditdate],val(creditno)"
        rshcrn = Nothing
        rshcrn = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rshcrn.RecordCount > 0 Then
            rshcrn.MoveFirst()
            Do While rshcrn.EOF = False
                stinwd = stinwd + 1
                rshcrn.MoveNext()
            Loop
        End If
        If rshcrn.RecordCount > 0 Then rshcrn.MoveFirst()

        titdbn = 0

        ' Detail queries are limited to the single party PC at the database, so the pcode check
        ' inside the day loop only repeats that filter.
        tSQLStr = "select moneydetail.* from  moneydetail where mdate between ? and ? and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        rsmdetail = Nothing
        rsmdetail = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rsmdetail.RecordCount > 0 Then
            rsmdetail.MoveFirst()
            Do While rsmdetail.EOF = False
                titdbn = titdbn + 1

                rsmdetail.MoveNext()
            Loop
        End If

        shwhl = 0
        ' The LEFT JOIN keeps detail rows even when no voucher header matches, and only
        ' voucherdetail columns are returned.
        tSQLStr = "select voucherdetail.* from ( voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO=VOUCHER.MNO) WHERE VOUCHERDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  VOUCHERDETAIL.mdate between ? and ? order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        rsrcm2 = Nothing
        rsrcm2 = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)
        If rsrcm2.RecordCount > 0 Then
            rsrcm2.MoveFirst()
            Do While rsrcm2.EOF = False
                shwhl = shwhl + 1

                rsrcm2.MoveNext()
            Loop
        End If

        tinw = 0
        tSQLStr = "select journaldetail.* from ( journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)where JOURNALDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  JOURNALDETAIL.mdate between ? and ? order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        rsfdetail = Nothing
        rsfdetail = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)
        If rsfdetail.RecordCount > 0 Then
            rsfdetail.MoveFirst()
            Do While rsfdetail.EOF = False
                shwhl = shwhl + 1

                rsfdetail.MoveNext()
            Loop
        End If

        ' Footer rows are chosen here by pcode, while the counterpart lookup in the day loop joins
        ' footerdetail on its partycode column.
        tSQLStr = "select footerdetail.* from  footerdetail where  pcode IN ( " & LTrim(Val(PC)) & ") and  mdate between ? and ? order by [mdate],val(mno)"
        rsfooterdetail = Nothing
        rsfooterdetail = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)

        If rsfooterdetail.RecordCount > 0 Then
            rsfooterdetail.MoveFirst()
        End If

        tSQLStr = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO) WHERE MJOURNALDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  MJOURNALDETAIL.mdate between ? and ? order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        rsmjdetail = Nothing
        rsmjdetail = OpenDateRangeRecordset(sCon, tSQLStr, p_Dt1, p_Dt2)
        On Error Resume Next
        If rsmjdetail.RecordCount > 0 Then
            rsmjdetail.MoveFirst()
        End If

        myform.MSHFlexGrid1.Rows = I + 1
        tdate = Module1.cdt1
        TMPIT3 = 0
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")
        If tamt > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt), "########0.00") & " Dr.")
        ElseIf tamt < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt * -1), "########0.00") & " Cr.")
        End If
        I = I + 1
        ' Every day rescans every source from its first row, so the work grows as days times rows.
        ' Within one day the order is purchase, transfer-in, sale, wholesale, transfer-out, credit
        ' note, and then the money, journal, voucher, footer and mjournal details.
        Do While tdate <= Module1.cdt2
            rssetp = Nothing
            tablename = " "
            tablename1 = " "

            For K = 1 To 2
                If K = 1 Then
                    rssetp = rshpur
                    tablename = "purchasedetail"
                    tablename1 = "PUR-"
                ElseIf K = 2 Then
                    rssetp = rstinwdet
                    tablename = "transferindetail"
                    ' The report word from the first PARAMETER row prefixes transfer-in numbers.
                    ' With a word of "TIN", sno 15 shows as "TIN-15".
                    tablename1 = rsPara.Fields("tinreportword").Value + "-"
                End If
                'YA PER SNO ACCORDING DATE DETAIL BHARO
                If rssetp.RecordCount > 0 Then rssetp.MoveFirst()                                    'YA DATE KI PER ACCORDING DETAIL
                Do While rssetp.EOF = False

                    ' Only header rows dated the current loop day are written.
                    If rssetp.Fields("sdate").Value = tdate Then
                        ' When PC is 9, purchase and transfer-in rows read the cashdiscountamount
                        ' column.
                        If PC = 9 Then
                            TMPStrNot = "cashdiscountamount"
                        End If
                        ' Formatting to two decimals and converting back rounds the amount, so
                        ' 12.346 becomes 12.35. A row whose rounded amount is 0 writes nothing.
                        rcm22 = Format(rssetp.Fields(TMPStrNot).Value, "########0.00")
                        If rcm22 <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((tdate), "dd/MM/yy"))

                            ' Each assignment replaces the previous Filter on rsparty, and
                            ' RecordCount then counts only the matching parties. When none match,
                            ' the name column stays empty.
                            rsparty.Filter = "pcode=" & rssetp.Fields("pcode").Value

                            If rsparty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim((rsparty.Fields("pname").Value)) & "  (" & Val(rssetp.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, tablename1 & LTrim((rssetp.Fields("sno").Value)))

                            If PC = 9 Then
                                ' On the purchase side a positive discount is a credit. It goes to
                                ' column 7, adds to tampcramount and lowers tamt. With tamt = 100
                                ' and rcm22 = 30, the balance becomes "70.00 Dr.". A negative
                                ' amount is posted as a positive debit in column 6.
                                If rcm22 > 0 Then

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, rcm22)
                                    tampcramount = tampcramount + rcm22
                                    tamt = tamt - rcm22

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rcm22 * -1)
                                    tampcramount1 = tampcramount1 + (rcm22 * -1)
                                    tamt = tamt + (rcm22 * -1)

                                End If
                            End If

                            ' A balance of exactly 0 falls to the Else branch and shows "0.00
                            ' Cr.".
                            If tamt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt * -1), "########0.00") & " Cr.")
                            End If
                            ' A Null remark becomes an empty string through DBNull.ToString.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, rssetp.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                    End If
                    rssetp.MoveNext()
                Loop
            Next K

            rssetp = Nothing
            tablename = " "
            tablename1 = " "

            ' The sale, wholesale and transfer-out headers use invdate and invno in place of sdate
            ' and sno.
            For K = 1 To 3
                If K = 1 Then
                    rssetp = rshsale
                    tablename = "saledetail"
                    tablename1 = "SALE-"
                ElseIf K = 2 Then
                    rssetp = rshtoutw
                    tablename = "wholesaledetail"
                    tablename1 = "WHL-"
                ElseIf K = 3 Then
                    rssetp = rshtoutwdet
                    tablename = "transferoutdetail"
                    tablename1 = rsPara.Fields("toutreportword").Value + "-"

                End If
                'YA PER SNO ACCORDING DATE DETAIL BHARO
                If rssetp.RecordCount > 0 Then rssetp.MoveFirst()                                    'YA DATE KI PER ACCORDING DETAIL
                Do While rssetp.EOF = False

                    If rssetp.Fields("invdate").Value = tdate Then
                        ' When PC is 9, these rows read the cashdiscount column.
                        If PC = 9 Then
                            TMPStrNot = "cashdiscount"
                        End If
                        rcm22 = Format(rssetp.Fields(TMPStrNot).Value, "########0.00")
                        If rcm22 <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((tdate), "dd/MM/yy"))
                            rsparty.Filter = "pcode=" & rssetp.Fields("pcode").Value

                            If rsparty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim((rsparty.Fields("pname").Value)) & "  (" & Val(rssetp.Fields("gross").Value) & ")")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, tablename1 & LTrim((rssetp.Fields("invno").Value)))
                            If PC = 9 Then
                                ' The signs here are the reverse of the purchase side: a positive
                                ' discount is a debit that raises tamt. With tamt = -50 and rcm22
                                ' = 20, the balance becomes "30.00 Cr.". The opposite amount
                                ' column is cleared.
                                If rcm22 > 0 Then

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rcm22)
                                    tampcramount1 = tampcramount1 + rcm22

                                    tamt = tamt + rcm22
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")

                                Else

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, rcm22 * -1)
                                    tampcramount = tampcramount + (rcm22 * -1)
                                    tamt = tamt - (rcm22 * -1)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                End If

                            End If
                            If tamt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, rssetp.Fields("remarks").Value.ToString)
                            I = I + 1
                        End If
                    End If
                    rssetp.MoveNext()
                Loop
            Next K


            'Credit Note
            If rstinwa.RecordCount > 0 Then rstinwa.MoveFirst()
            Do While rstinwa.EOF = False
                If rstinwa.Fields("creditdate").Value = tdate Then
                    If PC = 9 Then
                        TMPStrNot = "cashdiscountamt"
                    End If
                    rcm22 = Format(rstinwa.Fields(TMPStrNot).Value, "########0.00")
                    If rcm22 <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((tdate), "dd/MM/yy"))

                        rsparty.Filter = "pcode=" & rstinwa.Fields("pcode").Value

                        If rsparty.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim((rsparty.Fields("pname").Value)) & "  (" & Val(rstinwa.Fields("gross").Value) & ")")

                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT-" & LTrim((rstinwa.Fields("creditno").Value)))
                        If PC = 9 Then
                            If rcm22 > 0 Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, rcm22)
                                tampcramount = tampcramount + rcm22

                                tamt = tamt - rcm22
                            Else

                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rcm22 * -1)
                                tampcramount1 = tampcramount1 + (rcm22 * -1)
                                tamt = tamt + (rcm22 * -1)
                            End If
                        End If
                        If tamt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt * -1), "########0.00") & " Cr.")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, rstinwa.Fields("remarks").Value.ToString)

                        I = I + 1

                    End If
                End If
                rstinwa.MoveNext()
            Loop
            rssetp = Nothing
            tablename = " "
            tablename1 = " "
            Tranname = " "
            ' Each detail source is paired with a prefix and a header table. The header table name
            ' in Tranname is used below to fetch narration and payment details. Footer rows have
            ' no header table.
            For K = 1 To 5
                If K = 1 Then
                    rssetp = rsmdetail
                    rspname5 = rsMoney
                    tablename = "moneydetail"
                    Tranname = "[Money]"
                    tablename1 = "MRT-"

                ElseIf K = 2 Then
                    rssetp = rsfdetail
                    rspname5 = rsjournal
                    tablename = "journaldetail"
                    Tranname = "Journal"
                    tablename1 = "JRL-"
                ElseIf K = 3 Then
                    rssetp = rsrcm2
                    rspname5 = rsVoucher
                    tablename = "voucherdetail"
                    Tranname = "Voucher"
                    tablename1 = "VHR-"
                ElseIf K = 4 Then

                    rssetp = rsfooterdetail
                    rspname5 = Nothing

                    tablename = "footerdetail"
                    Tranname = ""
                    tablename1 = ""

                ElseIf K = 5 Then
                    rssetp = rsmjdetail
                    rspname5 = Nothing

                    tablename = "mjournaldetail"
                    Tranname = "Mjournal"
                    tablename1 = ""

                End If
                If rssetp.RecordCount > 0 Then rssetp.MoveFirst()
                Do While rssetp.EOF = False
                    If rssetp.Fields("mdate").Value = tdate Then
                        ' Rows of other parties are skipped, so each written row belongs to PC.
                        If rssetp.Fields("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((tdate), "dd/MM/yy"))
                            ' Footer rows build their number from their own type field, for
                            ' example type "X" and mno 7 give "X-7". The other sources use the
                            ' fixed prefix in tablename1.
                            If K <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, tablename1 & LTrim(rssetp.Fields("mno").Value))

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rssetp.Fields("type").Value & "-" & LTrim(rssetp.Fields("mno").Value))

                            End If
                            Tmno = LTrim(rssetp.Fields("mno").Value)

                            ' UCase lets "dr", "Dr" and "DR" all match. A row whose acctype is
                            ' neither DR nor CR still gets a dated row, but with no amount and no
                            ' change to the balance.
                            If UCase(rssetp.Fields("acctype").Value) = "DR" Then

                                rscbk = Nothing
                                rscbk = New Recordset
                                If K <> 4 Then
                                    ' For a DR line, the first CR line of the same mno in the same
                                    ' detail table names the other side ("To <name>"). For footer
                                    ' rows, the lookup uses partycode and the same acctype.
                                    ' Doubling quotes keeps an apostrophe in mno literal.
                                    rscbk.Open("select " & tablename & ".pcode,party.pname as p2str from  " & tablename & " inner join party on " & tablename & ".pcode = party.pcode where mno ='" & Replace(VB.LTrim(Tmno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                Else
                                    rscbk.Open("select " & tablename & ".partycode,party.pname as p2str from  " & tablename & " inner join party on " & tablename & ".partycode = party.pcode where mno ='" & Replace(VB.LTrim(Tmno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                End If

                                ' If the counterpart lookup returns no row, reading p2str raises
                                ' and the name cell stays empty. The amount and balance updates
                                ' that follow still run.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rscbk.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                tampcramount1 = tampcramount1 + rssetp.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rssetp.Fields("dramount").Value)
                                ' A DR line adds dramount to tamt and to the debit total
                                ' tampcramount1, which feeds column 6 of the total row.
                                tamt = tamt + rssetp.Fields("dramount").Value
                            Else

                                If UCase(rssetp.Fields("acctype").Value) = "CR" Then
                                    rscbk = Nothing
                                    rscbk = New Recordset
                                    If K <> 4 Then
                                        rscbk.Open("select " & tablename & ".pcode,party.pname as p2str from  " & tablename & " inner join party on " & tablename & ".pcode = party.pcode where mno ='" & Replace(VB.LTrim(Tmno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                    Else
                                        rscbk.Open("select " & tablename & ".partycode,party.pname as p2str from  " & tablename & " inner join party on " & tablename & ".partycode = party.pcode where mno ='" & Replace(VB.LTrim(Tmno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                    End If

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rscbk.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, rssetp.Fields("cramount").Value)
                                    tampcramount = tampcramount + rssetp.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")

                                    ' A CR line subtracts cramount from tamt and adds it to the
                                    ' credit total tampcramount, which feeds column 7 of the total
                                    ' row.
                                    tamt = tamt - rssetp.Fields("cramount").Value

                                End If
                            End If

                            If tamt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt * -1), "########0.00") & " Cr.")
                            End If

                            ' For every source except footer, the header row with the same mno
                            ' supplies the narration for column 9. When mop is not "C", column 11
                            ' gets the payment details in the form "No. <mopno> Dt.<date>,
                            ' <moppay>, <mopbank> C. Dt.<cleardate>".
                            If K <> 4 Then
                                rsoppmno = Nothing
                                rsoppmno = New Recordset
                                rsoppmno.Open("select " & Tranname & ".* from  " & Tranname & " where mno='" & Replace(VB.LTrim(rssetp.Fields("mno").Value), "'", "''") & "'", sCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                If rsoppmno.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsoppmno.Fields("narration").Value)
                                    If rsoppmno.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(VB.RTrim(rsoppmno.Fields("mopno").Value)) & " Dt." & Format((rsoppmno.Fields("mopdate").Value), "dd/MM/yy") & ", " & LTrim(VB.RTrim(rsoppmno.Fields("moppay").Value)) & ", " & LTrim(VB.RTrim(rsoppmno.Fields("mopbank").Value)) & " C. Dt." & Format((rsoppmno.Fields("cleardate").Value), "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                ' Footer rows have no header table, so their own remarks fill
                                ' column 9.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rssetp.Fields("remarks").Value.ToString)
                            End If


                            I = I + 1
                        End If

                    End If
                    rssetp.MoveNext()

                Loop
            Next K

            ' The day loop ends once tdate passes Module1.cdt2. An empty range writes only the
            ' opening and total rows.
            tdate = tdate.AddDays(1)
        Loop

        I = I + 2

        ' After the day loop Rows equals I, so the new last row gets index I. I - 1 is then the
        ' last entry row, or the opening balance row if nothing was written.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        ' Cell formatting works on the cell selected through Row and Col, so each property is set
        ' only after both are assigned.
        myform.MSHFlexGrid1.Row = (I - 1)
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        ' The column totals leave out the opening balance. The closing tamt therefore equals
        ' opening + tampcramount1 − tampcramount. For example, 100 Dr + 50 − 200 = -50, shown as
        ' "50.00 Cr.".
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, tampcramount)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 6, tampcramount1)


        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        If tamt > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(tamt * -1), "########0.00") & " Cr.")
        End If
        ' State 1 is the ADO open state. The connection is closed only when it is still open.
        If sCon.State = 1 Then
            sCon.Close()
            sCon = Nothing
        End If
        ' The result is assigned before the user log is written, so the caller receives the total
        ' row index. The log call records the form caption and the first 200 characters of Label3.
        V4Ledger_withp = I
        WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), "", "")
        Exit Function


    End Function
End Class
