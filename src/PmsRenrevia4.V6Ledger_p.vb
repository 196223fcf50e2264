Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

    Public Function V6Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row or a Null field of the party is skipped, and so is a failing step while the grid is
        ' filled.
        On Error GoTo 0
        Dim Errlog As New clsPmsErrorLog
        Dim r0, rsm, rsv, rsj As New ADODB.Recordset
        Dim cnt As New ADODB.Connection
        ' One connection is shared by every recordset below. It is closed on the party-not-found
        ' exit and after the grid is filled.
        cnt.Open(Constring)
        Dim RS As String
        ' toflag counts moneydetail rows, and cntflag counts voucher and journal detail rows
        ' together.
        Dim toflag, cntr, cntflag As Integer
        Dim dt, dts As Date
        ' closestock sums debits and opstockcredit sums credits, for the TOTAL row's columns 3 and
        ' 4.
        Dim openstock, closestock, opstockcredit As Double
        Dim mno As String
        Dim rs18 As New ADODB.Recordset
        Dim rsp As New ADODB.Recordset
        Dim rsh As New ADODB.Recordset
        Dim r1 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rsjd As New ADODB.Recordset
        Dim rsf1 As New ADODB.Recordset
        Dim rsmj As New ADODB.Recordset
        Dim rs17 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim RsAll As New ADODB.Recordset
        Dim r3 As New ADODB.Recordset
        RS = "SELECT * FROM PARAMETER"
        rs18 = Nothing
        rs18 = New ADODB.Recordset
        rs18.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        ' The party code is joined into the SQL as a bare number, so pcode is compared
        ' numerically.
        RS = "Select * from Party Where party.pcode= " & PC & ""
        r3 = Nothing
        r3 = New ADODB.Recordset
        r3.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim pname, pcat As String
        ' With a static cursor RecordCount is exact, so zero means no party has this code. The
        ' function then leaves before the grid is touched.
        If r3.RecordCount > 0 Then
            On Error Resume Next
            pname = r3.Fields("pname").Value
            pcat = r3.Fields("accounttype").Value
            On Error GoTo 0

        Else
            MsgBox("party Not Found")
            cnt.Close()
            Exit Function
        End If
        ' Party, money, voucher and journal are opened whole. rsm, rsv and rsj are later paired
        ' with their detail sets as RsAll inside the per-source loop.
        RS = "SELECT * FROM Party"
        r0 = Nothing
        r0 = New ADODB.Recordset
        r0.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        RS = "SELECT * FROM [money]"
        rsm = Nothing
        rsm = New ADODB.Recordset
        rsm.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        RS = "SELECT * FROM voucher"
        rsv = Nothing
        rsv = New ADODB.Recordset
        rsv.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        RS = "SELECT * FROM journal"
        rsj = Nothing
        rsj = New ADODB.Recordset
        rsj.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        rs16 = Nothing
        rs16 = New ADODB.Recordset
        rs16.Open("select * from company", cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' The company row's yearfrom and yearto set cdt1 and cdt2, which bound the day-by-day walk
        ' below. If the company table is empty, the failing reads are skipped and the earlier
        ' values of those variables stay.
        On Error Resume Next
        dt = rs16.Fields("yearfrom").Value
        cdt1 = rs16.Fields("yearfrom").Value
        cdt2 = rs16.Fields("yearto").Value
        Dim openingstock As Double
        ' Mode 1 asks for the balance from the year start to p_dt11. Modes 2 and 3 are used per
        ' day below. A positive result is shown as Dr and a negative one as Cr.
        openingstock = ReturnOpeningStockValueTotal_p(rs16.Fields("yearfrom").Value, p_dt11, 1, Nothing, Constring) 'gives value of Opstock Quanitity
        On Error GoTo 0
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        toflag = 0

        ' The queries add their own # date delimiters, so any # already in the texts is removed
        ' first. For example, "#d#" becomes "d" and is then wrapped as "# d #".
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        '--------------------------------------------MONEY-----------------------------------------------------------------
        RS = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"

        r1 = Nothing
        r1 = New ADODB.Recordset
        r1.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Counting leaves r1 at EOF. The per-day loop rewinds it with MoveFirst before reading.
        If r1.RecordCount > 0 Then
            r1.MoveFirst()
            Do While r1.EOF = False
                toflag = toflag + 1
                r1.MoveNext()
            Loop

        End If


        '--------------------------------------------VOUCHER-----------------------------------------------------------------
        cntflag = 0
        ' The left join to voucher is there only to order rows by the numeric voucher number. IN
        ' with a single code acts as an equality test.
        RS = "select voucherdetail.* from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno ) where voucherdetail.pcode in ( " & LTrim(Val(PC)) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucher.mno)"

        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If rs5.RecordCount > 0 Then
            rs5.MoveFirst()
            Do While rs5.EOF = False
                cntflag = cntflag + 1
                rs5.MoveNext()
            Loop

        End If

        '--------------------------------------------JOURNAL-----------------------------------------------------------------
        cntr = 0
        ' Journal detail rows for the party. Their count is added to cntflag, not to cntr.
        RS = "select journaldetail.* from  (journaldetail left join journal on journal.mno=journaldetail.mno) where journaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"

        rsjd = Nothing
        rsjd = New ADODB.Recordset
        rsjd.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If rsjd.RecordCount > 0 Then
            rsjd.MoveFirst()
            Do While rsjd.EOF = False
                cntflag = cntflag + 1
                rsjd.MoveNext()
            Loop

        End If

        ' footerdetail has no header join. Its rows are read later through their type, partycode
        ' and remarks fields.
        RS = "select footerdetail.* from  footerdetail where  footerdetail.pcode in (" & LTrim(Val(PC)) & ") and  footerdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by footerdetail.[mdate],val(footerdetail.mno)"

        rsf1 = Nothing
        rsf1 = New ADODB.Recordset
        rsf1.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Only a positioning step; footer rows are not counted.
        If rsf1.RecordCount > 0 Then
            rsf1.MoveFirst()

        End If
        ' -------------------------------------------Journal------------------------------------------------------------------
        '------------------------------------------------------------------------------------------------------------------

        RS = "select mjournaldetail.* from  (mjournaldetail left join mjournal on mjournal.mno = mjournaldetail.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"
        ' mjournaldetail rows for the party in the range, ordered by date and numeric mno.
        rsmj = Nothing
        rsmj = New ADODB.Recordset
        rsmj.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        If rsmj.RecordCount > 0 Then
            rsmj.MoveFirst()

        End If

        ' The walk starts at the year start cdt1, not at p_Dt1. Days outside the query range can
        ' therefore still add rows from the mode 2 and 3 opening-stock figures, but no detail
        ' entries.
        dts = cdt1
        ' The running totals start from zero. openingstock already holds the opening balance and
        ' becomes the running balance.
        openstock = 0
        closestock = 0
        opstockcredit = 0

        '------------------------------------------------------------------------------------------------------------------

        myform.MSHFlexGrid1.Rows = I + 2

        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        ' A zero opening balance leaves column 5 blank. For example, -250 is shown as "250.00
        ' Cr.".
        If openingstock > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock), "########0.00") & " Dr.")
        ElseIf openingstock < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock * -1), "########0.00") & " Cr.")
        End If
        I = I + 1

        ' The end date is inclusive. Each pass handles one calendar day across all five sources.
        Do Until dts > cdt2

            Dim opdebit, opcredit As Double
            opdebit = 0
            opcredit = 0

            ' The day's opening-stock debit and credit for date dts. A row is written only if
            ' either is non-zero.
            opdebit = ReturnOpeningStockValueTotal_p(dts, dts, 2, Nothing, Constring) 'gives value of Opstock Quanitity
            opcredit = ReturnOpeningStockValueTotal_p(dts, dts, 3, Nothing, Constring) 'gives value of Opstock Quanitity

            If (opdebit <> 0) Or (opcredit <> 0) Then
                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dts, "dd/MM/yy"))

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ' Both branches add opdebit as it is. A negative debit therefore lowers the
                ' balance and is shown with its minus sign.
                If opdebit >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(opdebit, "########0.00"))
                    openingstock = openingstock + opdebit
                    closestock = closestock + opdebit

                ElseIf opdebit < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(opdebit, "########0.00"))
                    openingstock = openingstock + opdebit
                    closestock = closestock + opdebit
                End If
                If opcredit >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(opcredit, "########0.00"))
                    openingstock = openingstock - opcredit
                    opstockcredit = opstockcredit + opcredit
                ElseIf opcredit < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(opcredit * -1, "########0.00"))
                    openingstock = openingstock - (opcredit * -1)
                    opstockcredit = opstockcredit + (opcredit * -1)
                End If
                ' Here a zero balance is shown as "0.00 Dr.", while the entry rows below show zero
                ' as "0.00 Cr.".
                If openingstock >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock), "########0.00") & " Dr.")
                ElseIf openingstock < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock * -1), "########0.00") & " Cr.")
                End If

                I = I + 1
            End If

            '--------------------------------------------------------------------------------------------------------
            Dim RptInteger As Integer
            ' RptString is the number prefix for column 2, RptString2 the detail table, and
            ' RptString3 the header table used for narration.
            Dim RptString, RptString2, RptString3 As String
            RptString2 = " "
            RptString = " "
            RptString3 = " "

            ' Sources run in a fixed order: money, journal, voucher, footer, mjournal. Within one
            ' day, rows appear grouped in that order, each group in its query's order.
            For RptInteger = 1 To 5

                If RptInteger = 1 Then
                    Rs4 = r1
                    RsAll = rsm
                    RptString2 = "moneydetail"
                    RptString3 = "[Money]"
                    RptString = "MRT-"
                ElseIf RptInteger = 2 Then
                    Rs4 = rsjd
                    RsAll = rsj
                    RptString2 = "journaldetail"
                    RptString3 = "Journal"
                    RptString = "JRL-"
                ElseIf RptInteger = 3 Then
                    Rs4 = rs5
                    RsAll = rsv
                    RptString2 = "voucherdetail"
                    RptString3 = "Voucher"
                    RptString = "VHR-"
                ElseIf RptInteger = 4 Then
                    ' Footer rows have no header table or fixed prefix. Their label comes from the
                    ' row's own type field.
                    Rs4 = rsf1
                    RsAll = Nothing
                    RptString2 = "footerdetail"
                    RptString3 = ""
                    RptString = ""
                ElseIf RptInteger = 5 Then
                    Rs4 = rsmj
                    RsAll = Nothing
                    RptString2 = "mjournaldetail"
                    RptString3 = "Mjournal"
                    RptString = ""
                End If

                ' The previous day's pass left this set at EOF, so it is rewound. Every detail row
                ' is rescanned on every day of the year.
                If Rs4.RecordCount > 0 Then
                    Rs4.MoveFirst()
                End If

                Do While Rs4.EOF = False

                    ' Only rows whose mdate equals the current day are written. The pcode test
                    ' repeats the query's filter.
                    If Rs4.Fields("mdate").Value = dts Then

                        If Rs4.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dts, "dd/MM/yy"))
                            ' For example, money mno 12 gives "MRT-12", and a footer row of type X
                            ' with mno 7 gives "X-7".
                            If RptInteger <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, RptString & LTrim(Rs4.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Rs4.Fields("type").Value & "-" & LTrim(Rs4.Fields("mno").Value))
                            End If

                            mno = LTrim(Rs4.Fields("mno").Value)

                            ' For a DR row the counter-party is the first CR row of the same mno
                            ' in the same detail table, taken in autoinc order. Footer rows
                            ' instead look up DR rows through partycode.
                            If UCase(Rs4.Fields("acctype").Value) = "DR" Then

                                If RptInteger <> 4 Then
                                    RS = "select " & RptString2 & ".pcode,party.pname as p2str from  " & RptString2 & " inner join party on " & RptString2 & ".pcode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    RS = "select " & RptString2 & ".partycode,party.pname as p2str from  " & RptString2 & " inner join party on " & RptString2 & ".partycode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                End If
                                rsp = Nothing
                                rsp = New ADODB.Recordset
                                rsp.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                ' If the counter-party query returns no row, this read fails and
                                ' is skipped, so column 1 stays empty.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rsp.Fields("p2str").Value.ToString)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")

                                ' The debit goes into the debit total and the running balance.
                                ' Column 3 gets the raw field value, not the formatted text.
                                closestock = closestock + Rs4.Fields("dramount").Value

                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, Rs4.Fields("dramount").Value)

                                openingstock = openingstock + Rs4.Fields("dramount").Value
                                ' State 1 means open. rsp is closed and cleared so the next entry
                                ' opens a fresh recordset.
                                If Not IsNothing(rsp) Then

                                    If rsp.State = 1 Then
                                        rsp.Close()
                                    End If

                                    rsp = Nothing
                                End If

                            Else
                                ' A CR row mirrors the DR case. It takes the counter-party from DR
                                ' rows, uses the prefix "By ", puts the credit in column 4 and the
                                ' credit total, and subtracts it from the balance. A row that is
                                ' neither DR nor CR still gets its date, number, balance and
                                ' narration, but no amount.
                                If UCase(Rs4.Fields("acctype").Value) = "CR" Then

                                    If RptInteger <> 4 Then
                                        RS = "select " & RptString2 & ".pcode,party.pname as p2str from  " & RptString2 & " inner join party on " & RptString2 & ".pcode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else
                                        RS = "select " & RptString2 & ".partycode,party.pname as p2str from  " & RptString2 & " inner join party on " & RptString2 & ".partycode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                    End If
                                    rsp = Nothing
                                    rsp = New ADODB.Recordset
                                    rsp.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rsp.Fields("p2str").Value.ToString)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Rs4.Fields("cramount").Value)


                                    opstockcredit = opstockcredit + Rs4.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")


                                    openingstock = openingstock - Rs4.Fields("cramount").Value
                                    If Not IsNothing(rsp) Then
                                        If rsp.State = 1 Then
                                            rsp.Close()
                                        End If
                                        rsp = Nothing
                                    End If

                                End If
                            End If
                            ' A zero balance falls into the else branch and shows as "0.00 Cr.".
                            If openingstock > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock * -1), "########0.00") & " Cr.")
                            End If

                            ' Narration comes from the header row with the same mno. A mode other
                            ' than "C" adds payment details to column 8: number, date, payee, bank
                            ' and clearing date.
                            If RptInteger <> 4 Then
                                RS = "select " & RptString3 & ".* from  " & RptString3 & " where mno='" & Replace(LTrim(Rs4.Fields("mno").Value), "'", "''") & "'"
                                rsh = Nothing
                                rsh = New ADODB.Recordset
                                rsh.Open(RS, cnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                If rsh.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rsh.Fields("narration").Value)

                                    If rsh.Fields("mop").Value <> "C" Then

                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(rsh.Fields("mopno").Value)) & " Dt." & Format(rsh.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rsh.Fields("moppay").Value)) & ", " & LTrim(RTrim(rsh.Fields("mopbank").Value)) & " C. Dt." & Format(rsh.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If

                                End If
                            Else
                                ' Footer rows use their own remarks as the narration.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs4.Fields("remarks").Value.ToString)
                            End If

                            If Not IsNothing(rsh) Then
                                If rsh.State = 1 Then
                                    rsh.Close()
                                End If
                                rsh = Nothing
                            End If
                            I = I + 1
                        End If
                    End If

                    Rs4.MoveNext()
                Loop

            Next RptInteger
            ' AddDays returns a new date, which is assigned back to move to the next day.
            dts = dts.AddDays(1)
        Loop

        '------------------------------------------------------------------------------------------------

        I = I + 2


        ' The total goes on a newly added last row. Its index comes from Rows, not from the
        ' earlier value of I.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = (myform.MSHFlexGrid1.Rows - 1)
        ' Column 0 of the row above the total gets a blue background.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        ' Each Row and Col pair selects the cell that the next CellFontBold applies to. In order,
        ' this bolds columns 1, 4, 3 and 5 of the total row.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        ' The credit total goes in column 4 and the debit total in column 3. The closing balance
        ' goes in column 5 with Dr or Cr.
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, opstockcredit)


        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, closestock)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        If openingstock > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(openingstock * -1), "########0.00") & " Cr.")
        End If

        ' Only the connection is closed here; recordsets still open are left as they are.
        If cnt.State = 1 Then
            cnt.Close()
            cnt = Nothing
        End If
        ' The form caption and the first 200 characters of Label3 are passed to WriteUserlog.
        WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")

    End Function
End Class
