' Builds a month-by-month table of party credit amounts and the amounts paid against them for a
' date range, then returns that range to the caller. The range comes from the shared cdt1 and cdt2
' or, when these hold no real date, from the company's financial year. The user then picks voucher
' types on SK_FrmCusparty. Credit lines in the chosen journals are summed per party, journal and
' date, and the debit-voucher amounts adjusted against each journal are summed beside them. Each
' pair becomes one row of temp1, which is emptied first, and crptdic returns the two dates under
' keys "1" and "2".
Imports ADODB
Partial Public Class PmsRenrevia4
    Public Function MR_MonthlyExpense_G19072019(ByVal constring As String) As Object
        ' A connection that cannot open raises to the caller. After it, a failing statement is
        ' skipped and the next one runs, so a query that fails leaves its recordset closed rather
        ' than stopping the report.
        On Error GoTo 0
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        On Error Resume Next
        Dim strsql As String
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim frmdate As Object
        Dim todate As Object
        Dim dr As Object
        ' The shared cdt1 and cdt2 take whatever frmdate and todate hold at this point, and the
        ' checks below decide whether they count as a usable range.
        cdt1 = frmdate
        cdt2 = todate
        If dr = False Then
            Dim rsendday As New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rsendday.Open(strsql, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A bound that is not a date, or that equals midnight of the zero date, is treated as
            ' missing; if either bound is missing, both are replaced by the company's yearfrom and
            ' yearto.
            If ((Not IsDate(cdt1)) Or cdt1 = CDate("12:00:00 AM")) Or ((Not IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rsendday.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsendday.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsendday.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = frmdate
                cdt2 = todate
            End If
            rsendday.Close()
            ' Sk_CallDateDialog runs in both branches; a return of 5 closes the connection and
            ' ends the function with no dictionary.
            If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
        Else
            If ((Not IsDate(cdt1)) Or cdt1 = CDate("12:00:00 AM")) Or ((Not IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
            End If
        End If
        ' Jet-style #...# date literals in the queries below are read month first, so the range is
        ' formatted as MM/dd/yyyy whatever the user's culture.
        Dim yyyymmdd11_cdt1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim yyyymmdd11_cdt2 As String = Format(cdt2, "MM/dd/yyyy")
        frmdate = cdt1
        todate = cdt2

        ' Lists each distinct journal type in the range, so the picker only offers types that have
        ' entries.
        Dim strvou1 As String = "SELECT distinct mjournal.Type from mjournal where mjournal.mdate between #" & yyyymmdd11_cdt1 & "# and # " & yyyymmdd11_cdt2 & " #"
        Dim savechkvou As String = "Multi Voucher Type:"

        Dim SkipSvChk As String = "3000"
        Dim selectedvoucher As String = "1"
        Dim tmpCapString As String = "Select Multi Voucher Type "
        Sk_LoadCusparty(strvou1, 0, savechkvou, SkipSvChk, selectedvoucher, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim Vchtype As String
        Dim TypeSvChk As String
        Dim TypeCount As Object
        Dim rowCount As Object
        Dim chkCount As Integer
        Dim rsCount As Object
        ' When the picker's reject box is checked, the connection is closed and the function falls
        ' through to its end without returning a dictionary.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            conn.Close()
        Else
            Vchtype = ""
            TypeSvChk = ""
            chkCount = 0
            ' Row 0 is the grid header. Column 1 holds 1 for a ticked row and column 2 holds the
            ' type. Each type is trimmed, its quotes are doubled and it is wrapped in quotes for
            ' the IN list, so ticked JV and O'B give 'JV','O''B'.
            For rowCount = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowCount, 1) = 1 Then
                    If Vchtype = "" Then
                        Vchtype = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowCount, 2))), "'", "''") & "'"
                    Else
                        Vchtype = Vchtype & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowCount, 2))), "'", "''") & "'"
                    End If
                    TypeCount = TypeCount + 1
                    chkCount = chkCount + 1
                End If
            Next rowCount
            ' With nothing ticked, every listed type is used instead, so the IN clause is never
            ' empty while the grid has rows.
            If chkCount = 0 Then
                For rowCount = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
                    If Vchtype = "" Then
                        Vchtype = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowCount, 2))), "'", "''") & "'"
                    Else
                        Vchtype = Vchtype & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowCount, 2))), "'", "''") & "'"
                    End If
                    TypeCount = TypeCount + 1
                Next rowCount
            End If
            SK_FrmCusparty.Close()
            Dim t2cramt As String = ""
            Dim sumt2cramt As Object = 0

            Dim tstr10 As String = ""
            Dim sumt2dramt As Object = 0

            Dim tstr12 As String = ""
            Dim t2balfnl As String = ""
            Dim sumt2balfnl As Object = 0
            strsql = "Select yearfrom,yearto from company"
            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open(strsql, conn, ADODB.CursorTypeEnum.adOpenStatic)


            Dim pg As Object
            Dim pgrno As Object
            Dim rowno As Object
            Dim pb As Object


            pg = 1000
            ' rowno starts unset and counts as 0, so after this step pb is 1 and the progress
            ' window below is opened.
            pgrno = pgrno + 1
            rowno = rowno + 1
            Dim tmpreporttitle As String
            Dim preptitle As Object
            Dim dg As String
            pb = rowno
            tmpreporttitle = "Monthly Expense Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(pb) = 1 Then
                preptitle = pmsSetProcess("Please Wait !!! Preparing Report.....", tmpreporttitle)
            End If
            Dim Tprcstatus = "Gathering Information....."
            ' Inner query: CR lines of parties whose accounttype is 10 or 11, from journals of the
            ' chosen types within the range, summed per party, journal number and date. The nested
            ' iif turns the 'MMM' month name into 1 to 12, so 'Mar' gives 3. myear is ' yy' with a
            ' leading space.
            Dim partyfrm As String = "Select party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate as invdt ,Format(mjournaldetail.mdate,'MMM yy') as invdate,Format(mjournaldetail.mdate,' yy') as myear,iif(Format(mjournaldetail.mdate,'MMM')='Jan',1,iif(Format(mjournaldetail.mdate,'MMM')='Feb',2,iif(Format(mjournaldetail.mdate,'MMM')='Mar',3,iif(Format(mjournaldetail.mdate,'MMM')='Apr',4,iif(Format(mjournaldetail.mdate,'MMM')='May',5,iif(Format(mjournaldetail.mdate,'MMM')='Jun',6,iif(Format(mjournaldetail.mdate,'MMM')='Jul',7,iif(Format(mjournaldetail.mdate,'MMM')='Aug',8,iif(Format(mjournaldetail.mdate,'MMM')='Sep',9,iif(Format(mjournaldetail.mdate,'MMM')='Oct',10,iif(Format(mjournaldetail.mdate,'MMM')='Nov',11,iif(Format(mjournaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(mjournaldetail.cramount) as pamt from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode where mjournaldetail.acctype='CR' and party.accounttype in (10,11) and mjournal.type in (" & Vchtype & ") and mjournaldetail.mdate between #" & yyyymmdd11_cdt1 & "# and #" & yyyymmdd11_cdt2 & "# group by party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate order by party.pname"

            ' Re-sums the inner rows into one credit amount per party, journal, date and month
            ' label, ordered by party name, then year text, then month number.
            strsql = "Select pcode,pname as party,mno,invdt,invdate,myear,mmonth,sum(pamt) as cramt from (" & partyfrm & ") group by pcode,pname,mno,invdt,invdate,myear,mmonth order by pname,myear,mmonth"
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(strsql, conn, ADODB.CursorTypeEnum.adOpenStatic)
            rsCount = rs.RecordCount
            ' When pmsProcessStatus reports True, the recordset and connection are closed and the
            ' function ends without returning a dictionary.
            If pmsProcessStatus(preptitle, "") = True Then rs.Close() : conn.Close() : Exit Function
            Dim mcnt As Integer
            mcnt = 0

            ' temp1 is rebuilt from scratch on each run; every row of rs adds exactly one row to
            ' it below.
            conn.Execute("delete from temp1")
            dg = ""

            If rsCount > 0 Then
                While rs.EOF = False
                    Dim queryh As String
                    ' For the current journal number and party, sums adjustvalue amounts of type 4
                    ' that link Dr voucher lines in the range to that journal. The outer query
                    ' folds these into one dramt per party.
                    queryh = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear,iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3,iif(Format(voucherdetail.mdate,'MMM')='Apr',4,iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6,iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8,iif(Format(voucherdetail.mdate,'MMM')='Sep',9,iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from (((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join adjustvalue on voucher.mno=adjustvalue.fromno)left join mjournal on adjustvalue.tono=mjournal.mno) left join party on voucherdetail.pcode=party.pcode where voucherdetail.acctype='Dr'  and adjustvalue.type=4 and totype='MJournal' AND adjustvalue.tono='" & Replace(rs.Fields("mno").Value.ToString, "'", "''") & "' and voucherdetail.mdate  between #" & yyyymmdd11_cdt1 & "# and #" & yyyymmdd11_cdt2 & "#  and party.pcode =" & rs.Fields("pcode").Value.ToString & " group by party.pcode,party.pname,voucherdetail.mdate order by party.pname"

                    strsql = "Select pcode,pname,sum(pamt) as dramt from (" & queryh & ") group by pcode,pname order by pname"
                    rs1 = Nothing
                    rs1 = New ADODB.Recordset
                    rs1.Open(strsql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    ' Derives the month number from the first three letters of the label, so "Mar
                    ' 19" gives 3. A label matching no month leaves mcnt at its value from the
                    ' previous row.
                    If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "JAN" Then
                        mcnt = 1
                    Else
                        If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "FEB" Then
                            mcnt = 2
                        Else
                            If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "MAR" Then
                                mcnt = 3
                            Else
                                If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "APR" Then
                                    mcnt = 4
                                Else
                                    If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "MAY" Then
                                        mcnt = 5
                                    Else
                                        If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "JUN" Then
                                            mcnt = 6
                                        Else
                                            If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "JUL" Then
                                                mcnt = 7
                                            Else
                                                If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "AUG" Then
                                                    mcnt = 8
                                                Else
                                                    If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "SEP" Then
                                                        mcnt = 9
                                                    Else
                                                        If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "OCT" Then
                                                            mcnt = 10
                                                        Else
                                                            If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "NOV" Then
                                                                mcnt = 11
                                                            Else
                                                                If UCase(LTrim(RTrim(Mid(rs.Fields("Invdate").Value.ToString, 1, 3)))) = "DEC" Then
                                                                    mcnt = 12
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    Dim tstr1 As String

                    tstr1 = rs.Fields("Party").Value.ToString

                    t2cramt = rs.Fields("cramt").Value.ToString
                    Dim t2date As Date
                    Dim tstr11 As String
                    t2date = rs.Fields("Invdt").Value.ToString ''Changed For order of dd/MM/yy
                    tstr10 = rs.Fields("Invdate").Value.ToString
                    ' Builds the key that dstring2 receives from the label's last two characters
                    ' and the month number, so "Mar 19" gives "Paid193" and "Oct 19" gives
                    ' "Paid1910".
                    tstr12 = "Paid" & Microsoft.VisualBasic.Right(rs.Fields("Invdate").Value.ToString, 2) & Val(mcnt)

                    ' rs1 is only read when it opened (State 1) and returned a row. Because errors
                    ' resume, a failed query leaves it closed and the paid amount falls back to 0.
                    If rs1.State = 1 Then
                        If rs1.RecordCount > 0 Then
                            tstr11 = Val(rs1.Fields("dramt").Value.ToString)
                        Else
                            tstr11 = 0
                        End If
                    Else
                        tstr11 = 0
                    End If

                    ' Fields go as party name, date, month label, key, credit and paid amount. The
                    ' credit text is rewritten with a dot separator, so a culture that writes
                    ' 1234,5 still inserts the number 1234.5.
                    dg = "insert into temp1(dstring,ddate1,dstring1,dstring2,ddouble,ddouble1) values ('" & Replace(tstr1, "'", "''") & "','" & t2date & "','" & tstr10 & "','" & tstr12 & "'," & Replace(t2cramt, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".") & "," & tstr11 & ")"
                    conn.Execute(dg)
                    ' rs advances before rs1 is closed, and rs1 is reopened as a new recordset on
                    ' the next pass, so each journal gets its own paid-amount query.
                    rs.MoveNext()
                    If rs1.State = 1 Then
                        rs1.Close()
                    End If

                End While
            End If
            If IsNothing(rs) = False Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
            ' The progress window is closed only after every temp1 row has been written.
            pmsCloseProcess(preptitle)
            If conn.State = 1 Then
                conn.Close()
            End If
            ' crptdic is cleared before the dates are added, so repeated runs do not fail on the
            ' duplicate keys "1" and "2".
            crptdic.Clear()
            crptdic.Add("1", cdt1)
            crptdic.Add("2", cdt2)
            Return crptdic
        End If
    End Function
End Class
