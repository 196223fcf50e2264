' Builds a party ledger report in the form's MSHFlexGrid1 over an ADO connection, using discount
' amounts from purchase, transfer, sale, wholesale and credit documents, and posted entries from
' money, journal, voucher, footer and mjournal details. It opens the lookup and date-ranged
' recordsets first and computes an opening balance. It then walks the report period one day at a
' time, scanning every source in a fixed order and appending one grid row per matching entry, with
' its date, party text, reference, amount and running balance. All passes share one balance, DBal:
' column 3 amounts add to it and are summed in CRB, and column 4 amounts subtract from it and are
' summed in drb. After the last day it adds a bold totals row, closes the connection, returns that
' row's index and writes a user log entry.
Imports System.Math
Imports System.Windows.Forms
Imports System.Drawing
Imports ADODB
Partial Public Class PmsRenrevia4

    Public Function V4Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row or a Null field of the party is skipped, and so is a failing step while the grid is
        ' filled.
        On Error GoTo 0
        Dim o As New clsPmsErrorLog
        Dim CNt As New Connection
        CNt.Open(Constring)
        Dim qry, partyname, acctype, FieldValue As String
        Dim RRS, VRS, JRS, LRS As New Recordset
        ' drb sums every amount written to column 4 and CRB every amount written to column 3. Both
        ' start at zero, and both end up in the totals row.
        Dim drb, CRB As Double
        drb = 0
        CRB = 0
        Dim DrRS, DrRs1, MRS As New Recordset
        Dim SaleRS, PurRS, WholesaleRS, TransferoutRS, TransferinRS, CreditRS, DebitRS, MoneyRS, VoucherRS, JournalRS1, FooterRS, MJournalRS1, r, r1 As New Recordset
        Dim drc, crc, drt, crt As Integer
        Dim xl() As String
        ReDim xl(7)
        Dim TOp1, TOp As Double
        Dim ParamRs1, partyfillRS1, CompanyRS1 As New Recordset
        ' Any # delimiters are stripped because every query below wraps the dates in its own #
        ' marks, so a caller may pass the dates with or without them.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        ' RRS holds every party and is later narrowed with Filter to look up the name for one
        ' document's pcode.
        qry = "SELECT * FROM Party"
        RRS = Nothing
        RRS = New Recordset()
        RRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        qry = "SELECT * FROM [money]"
        VRS = Nothing
        VRS = New Recordset()
        VRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        qry = "SELECT * FROM voucher"
        JRS = Nothing
        JRS = New Recordset()
        JRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        qry = "SELECT * FROM journal"
        LRS = Nothing
        LRS = New Recordset()
        LRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        qry = "SELECT * FROM PARAMETER"
        ParamRs1 = Nothing
        ParamRs1 = New Recordset()
        ParamRs1.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' PC goes straight into the SQL as a number. A code with no Party row ends the report.
        qry = "Select * from Party Where party.pcode= " & PC & ""
        partyfillRS1 = Nothing
        partyfillRS1 = New Recordset()
        partyfillRS1.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' With a static cursor RecordCount is the real row count, so zero here means the party
        ' does not exist.
        If partyfillRS1.RecordCount > 0 Then
            On Error Resume Next
            partyname = partyfillRS1.Fields("pname").Value
            acctype = partyfillRS1.Fields("accounttype").Value
            On Error GoTo 0
        Else
            ' The user is told, the connection is closed and the function returns with no value
            ' set, so the grid is left untouched.
            MsgBox("party Not Found")
            CNt.Close()
            Exit Function
        End If

        CompanyRS1 = Nothing
        CompanyRS1 = New Recordset()
        CompanyRS1.Open("select * from company", CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        On Error Resume Next
        ' Only the first company row's yearfrom is read. If the read fails, ffd keeps Date's
        ' default value.
        Dim ffd As Date = CompanyRS1.Fields("yearfrom").Value
        On Error GoTo 0
        ' DBal starts as the opening balance, computed from the company's yearfrom up to the day
        ' before p_dt11. A positive value means Dr and a negative value means Cr.
        Dim DBal As Double = ReturnDiscountBalance_p(PC, ffd, p_dt11.AddDays(-1), Nothing, Constring)

        ' The grid is made visible before any rows are written.
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        Dim I1 As Integer

        I1 = 0
        ' Sales are fetched for every party in the period, not just PC, and are ordered by date
        ' and then by autoinc so rows of the same day appear in entry order.
        qry = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        SaleRS = Nothing
        SaleRS = New Recordset()
        SaleRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If SaleRS.RecordCount > 0 Then
            ' Each counting pass walks the recordset to EOF, so the following MoveFirst puts the
            ' cursor back on the first record.
            SaleRS.MoveFirst()
            While SaleRS.EOF = False
                I1 = I1 + 1
                SaleRS.MoveNext()
            End While
        End If
        If SaleRS.RecordCount > 0 Then SaleRS.MoveFirst()

        ' val(sno) sorts serial numbers stored as text in numeric order, so "10" follows "9"
        ' rather than "1".
        qry = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [sdate],val(sno)"
        PurRS = Nothing
        PurRS = New Recordset()
        PurRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If PurRS.RecordCount > 0 Then
            PurRS.MoveFirst()
            While PurRS.EOF = False
                crc = crc + 1
                PurRS.MoveNext()
            End While
        End If
        If PurRS.RecordCount > 0 Then PurRS.MoveFirst()


        I1 = 0
        qry = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        WholesaleRS = Nothing
        WholesaleRS = New Recordset()
        WholesaleRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If WholesaleRS.RecordCount > 0 Then
            WholesaleRS.MoveFirst()
            While WholesaleRS.EOF = False
                I1 = I1 + 1
                WholesaleRS.MoveNext()
            End While
        End If
        If WholesaleRS.RecordCount > 0 Then WholesaleRS.MoveFirst()

        TOp = 0
        ' Only transfer-outs flagged postinginaccount = true are included. The transfer-in and
        ' credit queries below apply the same flag.
        qry = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],autoinc"
        TransferoutRS = Nothing
        TransferoutRS = New Recordset()
        TransferoutRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If TransferoutRS.RecordCount > 0 Then
            TransferoutRS.MoveFirst()
            While TransferoutRS.EOF = False
                I1 = I1 + 1
                TransferoutRS.MoveNext()
            End While
        End If
        If TransferoutRS.RecordCount > 0 Then TransferoutRS.MoveFirst()


        Dim TIn As Integer = 0
        qry = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],val(sno)"
        TransferinRS = Nothing
        TransferinRS = New Recordset()
        TransferinRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If TransferinRS.RecordCount > 0 Then
            TransferinRS.MoveFirst()
            While TransferinRS.EOF = False
                TIn = TIn + 1
                TransferinRS.MoveNext()
            End While
        End If
        If TransferinRS.RecordCount > 0 Then TransferinRS.MoveFirst()

        Dim CrD As Integer = 0
        qry = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        CreditRS = Nothing
        CreditRS = New Recordset()
        CreditRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If CreditRS.RecordCount > 0 Then
            CreditRS.MoveFirst()
            While CreditRS.EOF = False
                CrD = CrD + 1
                CreditRS.MoveNext()

            End While
        End If
        If CreditRS.RecordCount > 0 Then CreditRS.MoveFirst()

        Dim drd As Integer = 0
        qry = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        DebitRS = Nothing
        DebitRS = New Recordset()
        DebitRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If DebitRS.RecordCount > 0 Then
            DebitRS.MoveFirst()
            While DebitRS.EOF = False
                drd = drd + 1
                DebitRS.MoveNext()

            End While
        End If
        If DebitRS.RecordCount > 0 Then DebitRS.MoveFirst()

        Dim I3 As Integer

        I3 = 0
        ' LTrim(Val(PC)) writes the code as plain digits, so 15 becomes pcode = 15. Unlike the
        ' trade documents, this source and the detail sources below are limited to the party.
        qry = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"

        MoneyRS = Nothing
        MoneyRS = New Recordset()
        MoneyRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If MoneyRS.RecordCount > 0 Then
            MoneyRS.MoveFirst()
            While MoneyRS.EOF = False
                I3 = I3 + 1
                MoneyRS.MoveNext()
            End While
        End If

        Dim I4 As Integer
        I4 = 0
        ' The LEFT JOIN keeps detail rows whose voucher header is absent, and only voucherdetail
        ' columns are returned.
        qry = "select voucherdetail.* from ( voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO=VOUCHER.MNO) WHERE VOUCHERDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        VoucherRS = Nothing
        VoucherRS = New Recordset()
        VoucherRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If VoucherRS.RecordCount > 0 Then
            VoucherRS.MoveFirst()
            While VoucherRS.EOF = False
                I4 = I4 + 1
                VoucherRS.MoveNext()
            End While
        End If

        Dim I2 As Integer

        I2 = 0
        ' Journal detail rows are added to the same counter I4 as voucher rows.
        qry = "select journaldetail.* from ( journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)where JOURNALDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        JournalRS1 = Nothing
        JournalRS1 = New Recordset()
        JournalRS1.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If JournalRS1.RecordCount > 0 Then
            JournalRS1.MoveFirst()
            While JournalRS1.EOF = False
                I4 = I4 + 1
                JournalRS1.MoveNext()
            End While
        End If

        ' Footer detail has no header table, which is why it is handled without a header lookup in
        ' the day loop.
        qry = "select footerdetail.* from  footerdetail where  pcode IN ( " & LTrim(Val(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        FooterRS = Nothing
        FooterRS = New Recordset()
        FooterRS.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If FooterRS.RecordCount > 0 Then FooterRS.MoveFirst()

        qry = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO) WHERE MJOURNALDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        MJournalRS1 = Nothing
        MJournalRS1 = New Recordset()
        MJournalRS1.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        On Error Resume Next

        If MJournalRS1.RecordCount > 0 Then MJournalRS1.MoveFirst()

        myform.MSHFlexGrid1.Rows = I + 1
        Dim dt3 As Date
        dt3 = Cdt1
        ' When DBal is exactly zero, neither branch runs and column 5 of the opening row stays
        ' empty.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        If DBal > 0 Then
            ' A balance of 1234.5 shows as "1234.50 Dr."; -80 shows as "80.00 Cr.".
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal), "########0.00") & " Dr.")
        ElseIf DBal < 0 Then

            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal * -1), "########0.00") & " Cr.")

        End If
        I = I + 1
        ' Each day from Cdt1 through Cdt2 is processed in turn. Within one day, rows come from
        ' purchases and transfer-ins, then sales, wholesale and transfer-outs, then credit notes,
        ' then money, journal, voucher, footer and mjournal details.
        While dt3 <= Cdt2
            DrRS = Nothing
            Dim pstring As String = " "
            Dim invprefix As String = " "
            drc = 1
            ' Purchases and transfer-ins share the sdate and sno fields, so one loop body serves
            ' both, with drc selecting the recordset and reference prefix.
            While drc <= 2
                If drc = 1 Then
                    DrRS = PurRS
                    pstring = "purchasedetail"
                    invprefix = "PUR-"
                ElseIf drc = 2 Then
                    DrRS = TransferinRS
                    pstring = "transferindetail"
                    ' The transfer-in prefix is taken from the first PARAMETER row's tinreportword
                    ' followed by a dash.
                    invprefix = ParamRs1.Fields("tinreportword").Value + "-"
                End If
                ' Every recordset is rescanned from the top for each day, and only records whose
                ' date equals dt3 produce rows.
                If DrRS.RecordCount > 0 Then DrRS.MoveFirst()
                While DrRS.EOF = False
                    ' sdate must equal dt3 exactly, so a stored time part would keep a record off
                    ' the report.
                    If DrRS.Fields("sdate").Value = dt3 Then
                        If PC = 9 Then
                            FieldValue = "cashdiscountamount"
                        End If
                        ' The amount comes from the field named by FieldValue, which is the cash
                        ' discount field when PC is 9.
                        Dim CDAmt As Double = DrRS.Fields(FieldValue).Value()
                        If CDAmt <> 0 Then
                            ' Documents with a zero amount add no row.
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dt3, "dd/MM/yy"))
                            ' The filter finds the document's party. If no party matches, the name
                            ' and gross text in column 1 is left empty.
                            RRS.Filter = "pcode=" & DrRS.Fields("pcode").Value

                            If RRS.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim((RRS.Fields("pname").Value)) & "  (" & Val(DrRS.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, invprefix & LTrim((DrRS.Fields("sno").Value)))
                            ' For purchases and transfer-ins, a positive amount goes to column 4
                            ' and lowers DBal. A negative amount goes to column 3 as a positive
                            ' value and raises DBal. For example, 30 turns 100 Dr into 70 Dr, and
                            ' -20 turns it into 120 Dr.
                            If PC = 9 Then

                                If CDAmt > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, CDAmt)
                                    drb = drb + CDAmt
                                    DBal = DBal - CDAmt
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, CDAmt * -1)
                                    CRB = CRB + CDAmt * -1
                                    DBal = DBal + CDAmt * -1
                                End If
                            End If
                            ' Each row shows the balance after its entry. Unlike the opening row,
                            ' a zero balance prints here as "0.00 Cr.".
                            If DBal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal * -1), "########0.00") & " Cr.")

                            End If
                            ' Column 6 shows the document's remarks.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, DrRS.Fields("remarks").Value.ToString)
                            I = I + 1


                        End If
                    End If
                    DrRS.MoveNext()

                End While
                drc = drc + 1
            End While

            DrRS = Nothing
            pstring = " "
            invprefix = " "
            drc = 1
            ' Sales, wholesale and transfer-outs share the invdate and invno fields and are
            ' handled by one loop with the opposite sign rule to purchases.
            While drc <= 3
                If drc = 1 Then
                    DrRS = SaleRS
                    pstring = "saledetail"
                    invprefix = "SALE-"
                ElseIf drc = 2 Then
                    DrRS = WholesaleRS
                    pstring = "wholesaledetail"
                    invprefix = "WHL-"
                ElseIf drc = 3 Then
                    DrRS = TransferoutRS
                    pstring = "transferoutdetail"
                    invprefix = ParamRs1.Fields("toutreportword").Value + "-"

                End If
                If DrRS.RecordCount > 0 Then DrRS.MoveFirst()
                While DrRS.EOF = False
                    ' Only records dated on the current day take part.
                    If DrRS.Fields("invdate").Value = dt3 Then
                        If PC = 9 Then
                            FieldValue = "cashdiscount"
                        End If
                        ' The amount field is cashdiscount when PC is 9.
                        Dim CDAmt As Double = DrRS.Fields(FieldValue).Value()
                        If CDAmt <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dt3, "dd/MM/yy"))
                            RRS.Filter = "pcode=" & DrRS.Fields("pcode").Value
                            If RRS.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim((RRS.Fields("pname").Value)) & "  (" & Val(DrRS.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, invprefix & LTrim(DrRS.Fields("invno").Value))
                            ' A positive sale-side amount goes to column 3 and raises DBal. A
                            ' negative one goes to column 4 as a positive value and lowers DBal.
                            ' The other amount column is explicitly cleared.
                            If PC = 9 Then
                                If CDAmt > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, CDAmt)
                                    CRB = CRB + CDAmt
                                    DBal = DBal + CDAmt
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, CDAmt * -1)
                                    drb = drb + CDAmt * -1
                                    DBal = DBal - CDAmt * -1
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                End If
                            End If
                            If DBal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, DrRS.Fields("remarks").Value.ToString)
                            I = I + 1


                        End If
                    End If
                    DrRS.MoveNext()

                End While
                drc = drc + 1
            End While
            ' Credit notes use creditdate and creditno and follow the purchase sign rule: positive
            ' amounts go to column 4 and lower DBal.
            If CreditRS.RecordCount > 0 Then CreditRS.MoveFirst()
            While CreditRS.EOF = False
                If CreditRS.Fields("creditdate").Value = dt3 Then

                    If PC = 9 Then
                        FieldValue = "cashdiscountamt"
                    End If
                    ' The value passes through Format with two decimals before becoming a Double,
                    ' so the amount is rounded to two places before it is compared or summed.
                    Dim CDAmt As Double = Format(CreditRS.Fields(FieldValue).Value(), "########0.00")
                    If CDAmt <> 0 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dt3, "dd/MM/yy"))
                        ' The party name and gross are looked up the same way as for trade
                        ' documents, but the reference is "CDT-" followed by creditno.
                        RRS.Filter = "pcode=" & CreditRS.Fields("pcode").Value
                        If RRS.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim((RRS.Fields("pname").Value)) & "  (" & Val(CreditRS.Fields("gross").Value) & ")")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT-" & LTrim(CreditRS.Fields("creditno").Value))
                        If PC = 9 Then

                            If CDAmt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, CDAmt)
                                drb = drb + CDAmt
                                DBal = DBal - CDAmt
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, CDAmt * -1)
                                CRB = CRB + CDAmt * -1
                                DBal = DBal + CDAmt * -1
                            End If

                        End If
                        If DBal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, CreditRS.Fields("remarks").Value.ToString)
                        I = I + 1

                    End If
                End If
                CreditRS.MoveNext()
            End While
            DrRS = Nothing
            pstring = " "
            invprefix = " "
            Dim jr1 As String = " "
            drc = 1
            ' The five posted-entry sources share mdate, mno, pcode and acctype. drc picks the
            ' detail recordset, pstring names its table for contra lookups, jr1 names the header
            ' table for narration, and invprefix sets the reference prefix.
            While drc <= 5
                If drc = 1 Then
                    DrRS = MoneyRS
                    DrRs1 = VRS
                    pstring = "moneydetail"
                    jr1 = "[Money]"
                    invprefix = "MRT-"

                ElseIf drc = 2 Then
                    DrRS = JournalRS1
                    DrRs1 = LRS
                    pstring = "journaldetail"
                    jr1 = "Journal"
                    invprefix = "JRL-"

                ElseIf drc = 3 Then
                    DrRS = VoucherRS
                    DrRs1 = JRS
                    pstring = "voucherdetail"
                    jr1 = "Voucher"
                    invprefix = "VHR-"
                ElseIf drc = 4 Then
                    DrRS = FooterRS
                    DrRs1 = Nothing
                    pstring = "footerdetail"
                    jr1 = ""
                    invprefix = ""

                ElseIf drc = 5 Then
                    DrRS = MJournalRS1
                    DrRs1 = Nothing
                    pstring = "mjournaldetail"
                    jr1 = "Mjournal"
                    invprefix = ""

                End If
                ' The cursor is reset before each day's scan, so the earlier counting loops that
                ' left it at EOF do no harm.
                If DrRS.RecordCount > 0 Then DrRS.MoveFirst()
                While DrRS.EOF = False
                    ' A row is added only for details dated on dt3 whose pcode is PC. Rows whose
                    ' acctype is neither DR nor CR still get a date, reference and balance, but no
                    ' amount.
                    If DrRS.Fields("mdate").Value = dt3 Then
                        If DrRS.Fields("pcode").Value = PC Then


                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dt3, "dd/MM/yy"))
                            ' Footer rows use their type field plus "-" and mno as the reference,
                            ' while the other sources use their fixed prefix.
                            If drc <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, invprefix & LTrim((DrRS.Fields("mno").Value)))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, (DrRS.Fields("type").Value) & "-" & LTrim((DrRS.Fields("mno").Value)))
                            End If
                            Dim xy As String
                            xy = LTrim(DrRS.Fields("mno").Value)
                            ' A DR line of the party shows the contra party as "To" plus the first
                            ' line of the same mno, in autoinc order, on the CR side.
                            If UCase(DrRS.Fields("acctype").Value) = "DR" Then
                                r = Nothing
                                r = New Recordset()
                                If drc <> 4 Then
                                    ' The contra query joins the detail table named by pstring to
                                    ' Party on pcode. Any quote in mno is doubled so the text
                                    ' literal stays intact.
                                    qry = "select " & pstring & ".pcode,party.pname as p2str from  " & pstring & " inner join party on " & pstring & ".pcode = party.pcode where mno ='" & Replace(LTrim(xy), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                    r.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                Else
                                    ' footerdetail joins on its partycode column, and the query
                                    ' picks lines of the same DR side, not the opposite side.
                                    qry = "select " & pstring & ".partycode,party.pname as p2str from  " & pstring & " inner join party on " & pstring & ".partycode = party.pcode where mno ='" & Replace(LTrim(xy), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                    r.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & r.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                ' The DR amount goes to column 3, is added to CRB and raises DBal.
                                ' For example, 500 turns 200 Cr into 300 Dr.
                                CRB = CRB + DrRS.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, DrRS.Fields("dramount").Value)
                                DBal = DBal + DrRS.Fields("dramount").Value

                            Else
                                ' A CR line of the party mirrors the DR case. The contra name is
                                ' read from the DR lines (or the CR lines for footers), and
                                ' cramount goes to column 4, adds to drb and lowers DBal.
                                If UCase(DrRS.Fields("acctype").Value) = "CR" Then


                                    r = Nothing
                                    r = New Recordset()
                                    If drc <> 4 Then
                                        qry = "select " & pstring & ".pcode,party.pname as p2str from  " & pstring & " inner join party on " & pstring & ".pcode = party.pcode where mno ='" & Replace(LTrim(xy), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                        r.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                    Else
                                        qry = "select " & pstring & ".partycode,party.pname as p2str from  " & pstring & " inner join party on " & pstring & ".partycode = party.pcode where mno ='" & Replace(LTrim(xy), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                        r.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                    End If
                                    ' An empty contra result makes this read fail, and the step is
                                    ' skipped under Resume Next, leaving column 1 blank.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & r.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, DrRS.Fields("cramount").Value)
                                    drb = drb + DrRS.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                    DBal = DBal - DrRS.Fields("cramount").Value


                                End If
                            End If

                            ' The running balance uses the same Dr/Cr format as the trade rows.
                            If DBal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal * -1), "########0.00") & " Cr.")
                            End If
                            ' Except for footer rows, the header table named in jr1 is read by
                            ' mno. Its narration goes to column 6, and for any mop other than "C",
                            ' instrument details go to column 8.
                            If drc <> 4 Then
                                r1 = Nothing
                                r1 = New Recordset()
                                ' jr1 holds "[Money]" in brackets so that the table name works in
                                ' this query.
                                qry = "select " & jr1 & ".* from  " & jr1 & " where mno='" & Replace(LTrim(DrRS.Fields("mno").Value), "'", "''") & "'"
                                r1.Open(qry, CNt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                If r1.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, r1.Fields("narration").Value)
                                    ' Column 8 is built as "No. <mopno> Dt.<mopdate>, <moppay>,
                                    ' <mopbank> C. Dt.<cleardate>", with both dates formatted
                                    ' dd/MM/yy.
                                    If r1.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(r1.Fields("mopno").Value)) & " Dt." & Format(r1.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim((r1.Fields("moppay").Value))) & ", " & LTrim(RTrim((r1.Fields("mopbank").Value))) & " C. Dt." & Format(r1.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                ' Footer rows have no header table, so their own remarks fill
                                ' column 6.
                                If Not IsDBNull(DrRS.Fields("remarks").Value.ToString) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, DrRS.Fields("remarks").Value.ToString)

                                End If
                            End If
                            I = I + 1

                        End If
                    End If
                    DrRS.MoveNext()

                End While
                drc = drc + 1
            End While
            ' Moving one day forward ends the loop once dt3 passes Cdt2.
            dt3 = dt3.AddDays(1)

        End While


        I = I + 2

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        ' Column 0 of the row above the totals, which is the last entry or the opening row, is
        ' coloured blue.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True


        ' Column 4 of the totals row holds drb and column 3 holds CRB, matching the columns each
        ' entry wrote to.
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, drb)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, CRB)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True

        ' The closing balance is DBal after every day and every source, formatted with the same
        ' Dr/Cr rule as the running rows.
        If DBal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(DBal * -1), "########0.00") & " Cr.")
        End If

        ' The connection is closed only if it is still open, and the reference is then released.
        If CNt.State = ADODB.ObjectStateEnum.adStateOpen Then
            CNt.Close()
            CNt = Nothing
        End If

        ' Returning the totals row index tells the caller where the report ends in the grid.
        V4Ledger_p = I

        ' The log call receives the form's text and up to the first 200 characters of Label3.
        WriteUserlog(myform.text, Mid(myform.Label3.Text, 1, 200), "", "")
    End Function


End Class
