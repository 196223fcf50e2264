' Builds a monthly expense listing for a chosen period. It settles the date range, lets the user
' pick journal voucher types, totals credit amounts per party and journal entry, looks up how much
' of each entry was paid through adjusted vouchers, and writes one row per entry into temp1. The
' period comes from cdt1 and cdt2 or, failing that, from the company table, and Sk_CallDateDialog
' may end the run. The voucher-type grid on SK_FrmCusparty must be read before that form is
' closed.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns crptdic holding the period under keys "1" and "2". Every early exit returns Nothing,
    ''' because no return value is set before Exit Function.
    ''' </summary>
    Public Function MR_MonthlyExpense_g20072019(ByVal constring As String) As Object
        ' A connection that cannot open raises to the caller. From there on, a failing statement
        ' is skipped and the next one runs, so a failed query leaves its recordset empty instead of
        ' stopping the report.
        On Error GoTo 0
        Dim ocdt1 As Object
        Dim ocdt2 As Object
        Dim company As Object
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        On Error Resume Next
        Dim sSql As String
        Dim newd As Date
        Dim mrs As New ADODB.Recordset
        Dim mrs1 As New ADODB.Recordset
        Dim strs As New ADODB.Recordset
        Dim mrs_sale As New ADODB.Recordset
        Dim mrs_cash As New ADODB.Recordset

        cdt1 = ocdt1
        cdt2 = ocdt2
        ' When company equals False, the period is read from the company table's yearfrom and
        ' yearto. Otherwise cdt1 and cdt2 are kept, and Sk_CallDateDialog is called only when
        ' either one is missing.
        If company = False Then
            Dim lrs As New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            lrs.Open(sSql, cnn, 3)
            ' A value equal to CDate("12:00:00 AM") is the default Date value, so it counts the
            ' same as a non-date and the company year is used.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = lrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = lrs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = lrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = ocdt1
                cdt2 = ocdt2
            End If
            lrs.Close()
            ' A result of 5 from Sk_CallDateDialog ends the run with the connection closed.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cnn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cnn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Jet date literals between # signs are read as month/day/year, so the period is formatted
        ' that way whatever the current culture is: 5 March 2019 becomes 03/05/2019.
        Dim d_cdt1 = Format(cdt1, "MM/dd/yyyy")
        Dim d_cdt2 = Format(cdt2, "MM/dd/yyyy")
        ocdt1 = cdt1
        ocdt2 = cdt2

        ' Only voucher types that occur in mjournal within the period are offered for selection.
        sSql = "SELECT distinct mjournal.Type from mjournal where mjournal.mdate between #" & d_cdt1 & "# and # " & d_cdt2 & " #"
        Sk_ModCusparty.Sk_LoadCusparty(sSql, 0, CStr("Multi Voucher Type:"), CStr("3000"), CStr("1"), 1, cnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' If the reject box on the selection form is ticked, the report is abandoned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnn.Close()
            Exit Function
        End If
        Dim mno As String = ""
        Dim ssql1 As String = ""
        Dim tickcount As Integer
        Dim j As Object
        tickcount = 0
        ' Row 0 is skipped. Each row whose column 1 reads 1 adds its column 2 value to a quoted
        ' list, trimmed and with single quotes doubled, such as 'JV','O''B', which is used in the
        ' IN clause below.
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                If mno = "" Then
                    mno = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2))), "'", "''") & "'"
                Else
                    mno = mno & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2))), "'", "''") & "'"
                End If
                tickcount = tickcount + 1
            End If
        Next j
        ' With nothing ticked, every listed type is used, so an empty selection means all types.
        If tickcount = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If mno = "" Then
                    mno = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2))), "'", "''") & "'"
                Else
                    mno = mno & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2))), "'", "''") & "'"
                End If
            Next j
        End If
        ' The grid lives on this form, so the form is closed only after mno is complete.
        SK_FrmCusparty.Close()
        Dim cramtstr As Object = ""
        Dim pur_debitamt As Object = 0
        Dim monthlabel As Object = ""
        Dim tot_debitamt As Object = 0
        Dim paidkey As Object = ""
        Dim Billtype As Object = ""
        Dim invsno As Object = 0
        Dim inv_party As Object
        Dim paidamt As Object
        sSql = "Select yearfrom,yearto from company"
        strs = Nothing
        strs = New ADODB.Recordset
        strs.Open(sSql, cnn, 3)
        Dim ipart As Integer = 1000
        Dim ncol As Object
        Dim ncol1 As Object
        Dim pbar As Object
        Dim ntotrec As Object
        Dim ctotrec As Object
        ncol += 1
        ncol1 += 1
        Dim caption As String = "Monthly Expense Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The progress display is created only when ncol1 is 1 after the increment; otherwise pbar
        ' stays unset.
        If Val(ncol1) = 1 Then
            pbar = pmsSetProcess("Please Wait !!! Preparing Report.....", caption)
        End If
        ntotrec = "Gathering Information....."
        ' The inner query sums the cramount of credit lines per party, journal number and date,
        ' limited to parties of account type 2, 10 or 11, the chosen types and the period. mmonth
        ' turns the three-letter month into 1 to 12 so that months sort by number. The left joins
        ' behave as inner joins because the WHERE clause tests columns of mjournaldetail and
        ' party.
        ssql1 = "Select party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate as invdt ,Format(mjournaldetail.mdate,'MMM yy') as invdate,Format(mjournaldetail.mdate,' yy') as myear,iif(Format(mjournaldetail.mdate,'MMM')='Jan',1,iif(Format(mjournaldetail.mdate,'MMM')='Feb',2,iif(Format(mjournaldetail.mdate,'MMM')='Mar',3,iif(Format(mjournaldetail.mdate,'MMM')='Apr',4,iif(Format(mjournaldetail.mdate,'MMM')='May',5,iif(Format(mjournaldetail.mdate,'MMM')='Jun',6,iif(Format(mjournaldetail.mdate,'MMM')='Jul',7,iif(Format(mjournaldetail.mdate,'MMM')='Aug',8,iif(Format(mjournaldetail.mdate,'MMM')='Sep',9,iif(Format(mjournaldetail.mdate,'MMM')='Oct',10,iif(Format(mjournaldetail.mdate,'MMM')='Nov',11,iif(Format(mjournaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(mjournaldetail.cramount) as pamt from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode where mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & mno & ") and mjournaldetail.mdate between #" & d_cdt1 & "# and #" & d_cdt2 & "# group by party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate order by party.pname"
        ' The outer query regroups on the same keys and orders by party name, then year text, then
        ' month number, which is the order in which rows reach temp1.
        sSql = "Select pcode,pname as party,mno,invdt,invdate,myear,mmonth,sum(pamt) as cramt from (" & ssql1 & ") group by pcode,pname,mno,invdt,invdate,myear,mmonth order by pname,myear,mmonth"
        mrs = Nothing
        mrs = New ADODB.Recordset
        mrs.Open(sSql, cnn, 3)
        ' RecordCount is filled because the recordset is opened with cursor type 3, a static
        ' cursor.
        ctotrec = mrs.RecordCount
        ' A true result from pmsProcessStatus stops the run after the recordset and connection are
        ' closed.
        If pmsProcessStatus(pbar, "") Then
            If mrs.State = 1 Then mrs.Close()
            cnn.Close()
            Exit Function
        End If
        Dim t_month As Integer
        t_month = 0
        ' temp1 is emptied before the loop, so afterwards it holds only this run's rows.
        cnn.Execute("delete from temp1")
        sSql = ""
        If ctotrec > 0 Then
            While Not mrs.EOF
                ' For the current journal entry, this sums the adjustvalue amounts of type 4 that
                ' link a voucher with a Dr line for the same party to this journal number (tono)
                ' within the period. The result is the paid part of the entry.
                ssql1 = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear,iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3,iif(Format(voucherdetail.mdate,'MMM')='Apr',4,iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6,iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8,iif(Format(voucherdetail.mdate,'MMM')='Sep',9,iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from (((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join adjustvalue on voucher.mno=adjustvalue.fromno)left join mjournal on adjustvalue.tono=mjournal.mno) left join party on voucherdetail.pcode=party.pcode where voucherdetail.acctype='Dr'  and adjustvalue.type=4 and totype='MJournal' AND adjustvalue.tono='" & Replace(mrs.Fields("mno").Value.ToString, "'", "''") & "' and voucherdetail.mdate  between #" & d_cdt1 & "# and #" & d_cdt2 & "#  and party.pcode =" & mrs.Fields("pcode").Value.ToString & " group by party.pcode,party.pname,voucherdetail.mdate order by party.pname"
                sSql = "Select pcode,pname,sum(pamt) as dramt from (" & ssql1 & ") group by pcode,pname order by pname"
                mrs1 = Nothing
                mrs1 = New ADODB.Recordset
                mrs1.Open(sSql, cnn, 3)
                ' t_month comes from the first three letters of Invdate: "Mar 19" gives 3. If none
                ' of them match, t_month keeps the previous row's value.
                If UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "JAN" Then
                    t_month = 1
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "FEB" Then
                    t_month = 2
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "MAR" Then
                    t_month = 3
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "APR" Then
                    t_month = 4
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "MAY" Then
                    t_month = 5
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "JUN" Then
                    t_month = 6
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "JUL" Then
                    t_month = 7
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "AUG" Then
                    t_month = 8
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "SEP" Then
                    t_month = 9
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "OCT" Then
                    t_month = 10
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "NOV" Then
                    t_month = 11
                ElseIf UCase(LTrim(RTrim(Mid(mrs.Fields("Invdate").Value.ToString, 1, 3)))) = "DEC" Then
                    t_month = 12
                End If

                inv_party = mrs.Fields("Party").Value.ToString
                cramtstr = mrs.Fields("cramt").Value.ToString
                newd = CDate(mrs.Fields("Invdt").Value.ToString)
                monthlabel = mrs.Fields("Invdate").Value.ToString
                ' paidkey joins "Paid", the last two characters of Invdate and the month number:
                ' "Mar 19" gives "Paid193" and "Nov 19" gives "Paid1911".
                paidkey = "Paid" & Right(mrs.Fields("Invdate").Value.ToString, 2) & CStr(Val(t_month))
                ' paidamt is 0 when the paid query did not open or returned no row; otherwise it
                ' is the first row's dramt.
                If mrs1.State = 1 Then
                    If mrs1.RecordCount > 0 Then
                        paidamt = Val(mrs1.Fields("dramt").Value.ToString)
                    Else
                        paidamt = 0
                    End If
                Else
                    paidamt = 0
                End If
                ' Amounts are written as SQL number literals, so the culture's decimal separator
                ' is replaced with a point: under a comma culture, 1234,5 becomes 1234.5. The
                ' columns receive party, entry date, month label, paid key, credit amount and paid
                ' amount.
                sSql = "insert into temp1(dstring,ddate1,dstring1,dstring2,ddouble,ddouble1) values ('" & Replace(inv_party, "'", "''") & "','" & newd & "','" & monthlabel & "','" & paidkey & "'," & Replace(CStr(cramtstr), Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".") & "," & Replace(CStr(paidamt), Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".") & ")"
                cnn.Execute(sSql)

                mrs.MoveNext()
                ' mrs1 is closed on each pass before the next iteration replaces it with a new
                ' recordset.
                If mrs1.State = 1 Then
                    mrs1.Close()
                End If
            End While
        End If
        If Not IsNothing(mrs) Then
            If mrs.State = 1 Then mrs.Close()
            mrs = Nothing
        End If
        pmsCloseProcess(pbar)
        If cnn.State = 1 Then cnn.Close()

        ' crptdic is cleared first, so a repeated run can add keys "1" and "2" again and only the
        ' current period is returned.
        crptdic.Clear()
        crptdic.Add("1", cdt1)
        crptdic.Add("2", cdt2)
        Return crptdic
    End Function

End Class
