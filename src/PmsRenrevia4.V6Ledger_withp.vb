' Builds a running ledger for one party (code PC) in a flex grid on the form passed in. It starts
' from an opening balance and walks every day from just before the company year to just after it.
' For each day it first writes any amounts returned by ReturnOpeningStockValueTotal_p, then rows
' from five detail tables read once up front (money, journal, voucher, footer, mjournal). It keeps
' a signed running balance in which positive means Dr and negative means Cr, and a final row holds
' the debit and credit totals and the closing balance. Option Strict Off is what lets MSHFlexGrid1
' and Label3 be reached through a parameter typed Object.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4

    Public Function V6Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' With this handler any failing statement is skipped and the next one runs, so a missing
        ' field or a failed query leaves the grid partly filled instead of stopping the report.
        On Error Resume Next
        Dim objErr As New clsPmsErrorLog
        Dim rs3 As ADODB.Recordset
        rs3 = New ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        rs2 = New ADODB.Recordset
        Dim RS4 As ADODB.Recordset
        RS4 = New ADODB.Recordset
        Dim RS5 As ADODB.Recordset
        RS5 = New ADODB.Recordset
        Dim conn As ADODB.Connection
        Dim rsstock As ADODB.Recordset
        conn = New ADODB.Connection
        ' One connection serves every recordset opened in this function, including the
        ' counter-party and head lookups made per row.
        conn.Open(Constring)

        Dim acc_sql As String
        acc_sql = "SELECT * FROM Party"
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        acc_sql = "SELECT * FROM [money]"
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        acc_sql = "SELECT * FROM voucher"
        RS4 = Nothing
        RS4 = New ADODB.Recordset
        RS4.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        acc_sql = "SELECT * FROM journal"
        RS5 = Nothing
        RS5 = New ADODB.Recordset
        RS5.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' rs3 is reused: its Party recordset is closed and replaced with the PARAMETER table
        ' before the party lookup below.
        acc_sql = "SELECT * FROM PARAMETER"
        If Not IsNothing(rs3) Then
            If rs3.State = 1 Then rs3.Close()
            rs3 = Nothing
        End If
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)

        Dim sqltmp, pname, ptype3, s, s1, s2, s3 As String
        Dim pcodes As Integer
        Dim tmoneydate, tvoucherdate, tjournaldate As Date
        ' Looks up the party by its numeric code; pname and ptype3 are read from the first
        ' matching row.
        sqltmp = "Select * from Party Where party.pcode= " & CStr(PC) & ""

        Dim rstmp2 As ADODB.Recordset
        rstmp2 = New ADODB.Recordset
        rstmp2.Open(sqltmp, conn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim MYITEM As Integer

        ' The party must exist; otherwise every recordset opened so far and the connection are
        ' closed, and the function leaves before any grid output.
        If rstmp2.RecordCount > 0 Then
            pname = rstmp2("pname").Value
            ptype3 = rstmp2("accounttype").Value
        Else
            MsgBox("party Not Found")
            If rstmp2.State = 1 Then rstmp2.Close()
            If rs2.State = 1 Then rs2.Close()
            If rs3.State = 1 Then rs3.Close()
            If RS4.State = 1 Then RS4.Close()
            If RS5.State = 1 Then RS5.Close()
            If conn.State = 1 Then conn.Close()
            Exit Function
        End If

        Dim RECORDCHECK As Integer
        Dim mpararecordset As ADODB.Recordset
        mpararecordset = New ADODB.Recordset
        Dim rstmp1 As ADODB.Recordset
        rstmp1 = New ADODB.Recordset
        Dim yearfromdt As Date
        Dim MPARA_sql, msplitpara As String
        ' Only the first company row is read; its yearfrom and yearto, widened by one at each end,
        ' become cdt1 and cdt2, the inclusive range of the day loop below.
        rstmp1.Open("select * from company", conn, ADODB.CursorTypeEnum.adOpenStatic)
        yearfromdt = rstmp1("yearfrom").Value
        cdt1 = rstmp1("yearfrom").Value - 1
        cdt2 = rstmp1("yearto").Value + 1

        Dim op_bsub As Double
        ' Mode 1 gives the opening balance from the year start up to p_dt11; its sign decides Dr
        ' or Cr, and it seeds the running balance op_bsub.
        op_bsub = ReturnOpeningStockValueTotal_p(rstmp1("yearfrom").Value, p_dt11, 1, Nothing, Constring)
        If MyForm.MSHFlexGrid1.Visible = False Then
            MyForm.MSHFlexGrid1.Visible = True
        End If
        Dim RECORDCounttmp, recordcounts2, recordcounts3, recordcounts4, recordcounts5, recordcounts6 As Integer
        RECORDCounttmp = 0
        ' Any # delimiters are stripped so the values can be wrapped once in # below as date
        ' literals.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        ' Money detail rows for the party inside the date range, ordered by date and then by mno
        ' as a number, so that mno 10 follows 9 rather than 1; the loop that follows counts them
        ' into RECORDCounttmp.
        sqltmp = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        Dim rstmp3 As ADODB.Recordset
        rstmp3 = New ADODB.Recordset
        rstmp3.Open(sqltmp, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rstmp3.RecordCount > 0 Then
            rstmp3.MoveFirst()
            Do While Not rstmp3.EOF
                RECORDCounttmp = RECORDCounttmp + 1
                rstmp3.MoveNext()
            Loop
        End If
        '....VOUCHER
        recordcounts2 = 0

        ' Voucher detail rows are selected the same way; the left join to voucher supplies the mno
        ' used for ordering.
        sqltmp = "select voucherdetail.* from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno ) where voucherdetail.pcode in ( " & LTrim(Val(PC)) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucher.mno)"
        Dim rstmp4 As ADODB.Recordset
        rstmp4 = New ADODB.Recordset
        rstmp4.Open(sqltmp, conn, ADODB.CursorTypeEnum.adOpenStatic)

        If rstmp4.RecordCount > 0 Then
            rstmp4.MoveFirst()
            Do While Not rstmp4.EOF
                recordcounts2 = recordcounts2 + 1
                rstmp4.MoveNext()
            Loop
        End If
        '....journal 
        recordcounts3 = 0

        sqltmp = "select journaldetail.* from  (journaldetail left join journal on journal.mno=journaldetail.mno) where journaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"
        Dim rstmp5 As ADODB.Recordset
        rstmp5 = New ADODB.Recordset
        rstmp5.Open(sqltmp, conn, ADODB.CursorTypeEnum.adOpenStatic)

        If rstmp5.RecordCount > 0 Then
            rstmp5.MoveFirst()
            Do While Not rstmp5.EOF
                recordcounts2 = recordcounts2 + 1
                rstmp5.MoveNext()
            Loop
        End If
        '....footer 

        sqltmp = "select footerdetail.* from  footerdetail where  footerdetail.pcode in (" & LTrim(Val(PC)) & ") and  footerdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by footerdetail.[mdate],val(footerdetail.mno)"
        ' Footer and mjournal rows are only opened and rewound here; their rows are read in the
        ' day loop.
        Dim rstmp6 As ADODB.Recordset
        rstmp6 = New ADODB.Recordset
        rstmp6.Open(sqltmp, conn, ADODB.CursorTypeEnum.adOpenStatic)

        If rstmp6.RecordCount > 0 Then
            rstmp6.MoveFirst()
        End If
        '  ....MJOURNAL 

        sqltmp = "select mjournaldetail.* from  (mjournaldetail left join mjournal on mjournal.mno = mjournaldetail.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"
        Dim rstmp7 As ADODB.Recordset
        rstmp7 = New ADODB.Recordset
        rstmp7.Open(sqltmp, conn, ADODB.CursorTypeEnum.adOpenStatic)

        If rstmp7.RecordCount > 0 Then
            rstmp7.MoveFirst()
        End If

        Dim rsdetail As ADODB.Recordset
        rsdetail = New ADODB.Recordset
        Dim rsheadtable As ADODB.Recordset
        rsheadtable = New ADODB.Recordset
        Dim rsparty As ADODB.Recordset
        rsparty = New ADODB.Recordset
        Dim rshead As ADODB.Recordset
        rshead = New ADODB.Recordset

        Dim chk, trun, j2, cnt2, cnt3, cnt4, cnt5, cnt6 As Integer
        Dim dOpendb, dOpencr, drTotal, crTotal, dr2, cr2, dr3, cr3 As Double
        Dim mopnostr, tablename1, tablename2, mop As String
        Dim [cdate] As Date
        [cdate] = cdt1
        dr2 = 0
        cr2 = 0
        dr3 = 0
        ' Sizes the grid for the opening row plus one spare; later rows are added one at a time
        ' just before they are written.
        MyForm.MSHFlexGrid1.Rows = I + 2
        MyForm.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        ' A zero opening balance leaves column 8 blank on this row, unlike later rows, which
        ' always print a figure.
        If op_bsub > 0 Then
            MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub), "########0.00") & " Dr.")
        ElseIf op_bsub < 0 Then

            MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub * -1), "########0.00") & " Cr.")
        End If
        I = I + 1

        ' One pass per calendar day from cdt1 to cdt2 inclusive; each pass rescans all five detail
        ' recordsets, so the work grows with days times rows.
        Do While [cdate] <= cdt2
            dOpendb = 0
            dOpencr = 0

            ' Modes 2 and 3 return that single day's debit and credit amounts, which are written
            ' as one extra row before the day's transactions when either is non-zero.
            dOpendb = ReturnOpeningStockValueTotal_p([cdate], [cdate], 2, Nothing, Constring)
            dOpencr = ReturnOpeningStockValueTotal_p([cdate], [cdate], 3, Nothing, Constring)

            If dOpendb <> 0 Or dOpencr <> 0 Then
                MyForm.MSHFlexGrid1.set_TextMatrix(I, 0, Format([cdate], "dd/MM/yy"))
                MyForm.MSHFlexGrid1.Rows = MyForm.MSHFlexGrid1.Rows + 1
                ' Both branches treat the debit the same way: a negative amount is shown with its
                ' sign and lowers the balance.
                If dOpendb >= 0 Then
                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 6, Format(dOpendb, "########0.00"))
                    op_bsub = op_bsub + dOpendb
                    dr2 = dr2 + dOpendb
                ElseIf dOpendb < 0 Then
                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 6, Format(dOpendb, "########0.00"))
                    op_bsub = op_bsub + dOpendb
                    dr2 = dr2 + dOpendb
                End If
                If dOpencr >= 0 Then
                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 7, Format(dOpencr, "########0.00"))
                    op_bsub = op_bsub - dOpencr
                    cr2 = cr2 + dOpencr
                ElseIf dOpencr < 0 Then
                    ' A negative credit is shown and counted by its magnitude: with op_bsub 100
                    ' and dOpencr -50, column 7 shows 50.00 and the balance becomes 100 - 50 = 50.
                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 7, Format(dOpencr * -1, "########0.00"))
                    op_bsub = op_bsub - dOpencr * -1
                    cr2 = cr2 + dOpencr * -1
                End If
                ' Here a zero balance prints as Dr., while the transaction rows below print zero
                ' as Cr.
                If op_bsub >= 0 Then
                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub), "########0.00") & " Dr.")
                ElseIf op_bsub < 0 Then
                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub * -1), "########0.00") & " Cr.")
                End If
                I = I + 1
            End If
            s = " "
            s1 = " "
            s2 = " "
            j2 = 1
            ' j2 picks the source: 1 money (prefix MRT-, head table [Money]), 2 journal, 3
            ' voucher, 4 footer with no head table, 5 mjournal with no prefix. This sequence fixes
            ' the order of rows within a day.
            Do While j2 <= 5
                If j2 = 1 Then
                    rsdetail = rstmp3
                    rsheadtable = rs2
                    s = "moneydetail"
                    s2 = "[Money]"
                    s1 = "MRT-"
                ElseIf j2 = 2 Then
                    rsdetail = rstmp5
                    rsheadtable = RS5
                    s = "journaldetail"
                    s2 = "Journal"
                    s1 = "JRL-"
                ElseIf j2 = 3 Then
                    rsdetail = rstmp4
                    rsheadtable = RS4
                    s = "voucherdetail"
                    s2 = "Voucher"
                    s1 = "VHR-"
                ElseIf j2 = 4 Then
                    rsdetail = rstmp6
                    rsheadtable = Nothing
                    s = "footerdetail"
                    s2 = ""
                    s1 = ""
                ElseIf j2 = 5 Then
                    rsdetail = rstmp7
                    rsheadtable = Nothing
                    s = "mjournaldetail"
                    s2 = "Mjournal"
                    s1 = ""
                End If
                ' Each source is rewound for every day because the previous day's pass left it at
                ' EOF.
                If rsdetail.RecordCount > 0 Then rsdetail.MoveFirst()
                Do While rsdetail.EOF <> True
                    ' Only rows dated the current day and, as a second check, belonging to party
                    ' PC produce output; other rows are skipped.
                    If rsdetail.Fields("mdate").Value = [cdate] Then
                        If rsdetail.Fields("pcode").Value = PC Then
                            MyForm.MSHFlexGrid1.Rows = MyForm.MSHFlexGrid1.Rows + 1
                            MyForm.MSHFlexGrid1.set_TextMatrix(I, 0, Format([cdate], "dd/MM/yy"))
                            If j2 <> 4 Then
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 2, s1 & LTrim(rsdetail.Fields("mno").Value))
                            Else
                                ' Footer rows have no fixed prefix; their number is built from
                                ' their own type field, so type R and mno 7 give R-7.
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 2, rsdetail.Fields("type").Value & "-" & LTrim(rsdetail.Fields("mno").Value))
                            End If
                            Dim mnostr, ac_type As String
                            mnostr = LTrim(rsdetail.Fields("mno").Value)
                            ' acctype picks the side: DR rows go to the debit column and raise the
                            ' balance, and CR rows go to credit and lower it. A row with any other
                            ' value still gets a line with date, number and balance but no
                            ' amounts.
                            If UCase(rsdetail.Fields("acctype").Value) = "DR" Then
                                If j2 <> 4 Then
                                    ' The counter-party is the first row, by autoinc, of the same
                                    ' entry number on the opposite side in the same detail table;
                                    ' footer rows instead match partycode on the same side.
                                    acc_sql = "select " & s & ".pcode,party.pname as p2str from  " & s & " inner join party on " & s & ".pcode = party.pcode where mno ='" & Replace(LTrim(mnostr), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    acc_sql = "select " & s & ".partycode,party.pname as p2str from  " & s & " inner join party on " & s & ".partycode = party.pcode where mno ='" & Replace(LTrim(mnostr), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                End If
                                rsparty = Nothing
                                rsparty = New ADODB.Recordset
                                rsparty.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)

                                ' Only the first counter-party row is shown, prefixed To for
                                ' debits and By for credits.
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rsparty.Fields("p2str").Value.ToString)
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                dr2 = dr2 + rsdetail.Fields("dramount").Value
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 6, (rsdetail.Fields("dramount").Value))
                                op_bsub = op_bsub + rsdetail.Fields("dramount").Value
                                If Not IsNothing(rsparty) Then
                                    If rsparty.State = 1 Then rsparty.Close()
                                    rsparty = Nothing
                                End If
                            Else
                                ' This branch mirrors the DR one with the sides swapped: the
                                ' amount goes to column 7 and is subtracted from the balance.
                                If UCase(rsdetail.Fields("acctype").Value) = "CR" Then
                                    If j2 <> 4 Then
                                        acc_sql = "select " & s & ".pcode,party.pname as p2str from  " & s & " inner join party on " & s & ".pcode = party.pcode where mno ='" & Replace(LTrim(mnostr), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else
                                        acc_sql = "select " & s & ".partycode,party.pname as p2str from  " & s & " inner join party on " & s & ".partycode = party.pcode where mno ='" & Replace(LTrim(mnostr), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                    End If
                                    rsparty = Nothing
                                    rsparty = New ADODB.Recordset
                                    rsparty.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)

                                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rsparty.Fields("p2str").Value.ToString)
                                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 7, (rsdetail.Fields("cramount").Value))
                                    cr2 = cr2 + rsdetail.Fields("cramount").Value
                                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                    op_bsub = op_bsub - rsdetail.Fields("cramount").Value
                                    If Not IsNothing(rsparty) Then
                                        If rsparty.State = 1 Then rsparty.Close()
                                        rsparty = Nothing
                                    End If
                                End If
                            End If
                            ' The balance column shows the absolute value with Dr. when positive
                            ' and Cr. otherwise, so a 100 debit on a 40 Cr opening (op_bsub -40)
                            ' gives -40 + 100 = 60 and reads 60.00 Dr.
                            If op_bsub > 0 Then
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub), "########0.00") & " Dr.")
                            Else
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub * -1), "########0.00") & " Cr.")
                            End If
                            ' For non-footer sources, the head table named by s2 is queried by mno
                            ' to fill the narration in column 9. When mop is not C, it also fills
                            ' payment instrument details in column 11, while footer rows use their
                            ' own remarks.
                            If j2 <> 4 Then
                                acc_sql = "select " & s2 & ".* from  " & s2 & " where mno='" & Replace(LTrim(rsdetail.Fields("mno").Value), "'", "''") & "'"
                                rshead = Nothing
                                rshead = New ADODB.Recordset
                                rshead.Open(acc_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                                If rshead.RecordCount > 0 Then

                                    MyForm.MSHFlexGrid1.set_TextMatrix(I, 9, rshead.Fields("narration").Value)
                                    If rshead.Fields("mop").Value <> "C" Then
                                        MyForm.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(rshead.Fields("mopno").Value)) & " Dt." & Format(rshead.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rshead.Fields("moppay").Value)) & ", " & LTrim(RTrim(rshead.Fields("mopbank").Value)) & " C. Dt." & Format(rshead.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If

                            Else
                                MyForm.MSHFlexGrid1.set_TextMatrix(I, 9, rsdetail.Fields("remarks").Value.ToString)
                            End If
                            If Not IsNothing(rshead) Then
                                If rshead.State = 1 Then rshead.Close()
                                rshead = Nothing
                            End If

                            I = I + 1
                        End If
                    End If
                    rsdetail.MoveNext()
                Loop
                j2 = j2 + 1
            Loop
            [cdate] = [cdate].AddDays(1)
        Loop
        I = I + 2
        MyForm.MSHFlexGrid1.Rows = MyForm.MSHFlexGrid1.Rows + 1
        I = CInt(MyForm.MSHFlexGrid1.Rows - 1)
        MyForm.MSHFlexGrid1.Row = I - 1
        MyForm.MSHFlexGrid1.Col = 0
        ' Marks the first column of the row above the totals in blue.
        MyForm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue

        ' Bold is applied to columns 1, 4, 3 and 5 of the totals row through Row/Col selection,
        ' while the totals themselves go to columns 6 and 7.
        MyForm.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        MyForm.MSHFlexGrid1.Row = I
        MyForm.MSHFlexGrid1.Col = 1
        MyForm.MSHFlexGrid1.CellFontBold = True

        ' cr2 and dr2 include both the daily amounts from modes 2 and 3 and the transaction
        ' amounts, but not the opening balance.
        MyForm.MSHFlexGrid1.set_TextMatrix(I, 7, (cr2))
        MyForm.MSHFlexGrid1.Row = I
        MyForm.MSHFlexGrid1.Col = 4
        MyForm.MSHFlexGrid1.CellFontBold = True
        MyForm.MSHFlexGrid1.set_TextMatrix(I, 6, (dr2))
        MyForm.MSHFlexGrid1.Row = I
        MyForm.MSHFlexGrid1.Col = 3
        MyForm.MSHFlexGrid1.CellFontBold = True
        MyForm.MSHFlexGrid1.Row = I
        MyForm.MSHFlexGrid1.Col = 5
        MyForm.MSHFlexGrid1.CellFontBold = True
        ' The closing balance is op_bsub after every row, formatted like the transaction rows,
        ' with zero shown as Cr.
        If op_bsub > 0 Then
            MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub), "########0.00") & " Dr.")
        Else
            MyForm.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(op_bsub * -1), "########0.00") & " Cr.")
        End If

        ' The connection is closed only if it is still open.
        If conn.State = 1 Then
            conn.Close()
            conn = Nothing
        End If
        ' Records the run in the user log with the form caption and at most the first 200
        ' characters of Label3.
        SK_ModGlobal.WriteUserlog(MyForm.Text, Mid(MyForm.Label3.Text, 1, 200), "", "")
    End Function

End Class
