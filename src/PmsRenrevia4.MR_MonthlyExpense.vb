' Builds a monthly expense report for a chosen date range and voucher types, filling the temp1
' table and returning the range in a dictionary. It opens one ADODB connection, settles the dates
' from the company year or a date dialog, and has the user pick voucher types on SK_FrmCusparty.
' Those choices select credit lines from mjournal, journal or both. For each credit line it sums
' the debit voucher amounts adjusted against it and writes one temp1 row. Every early exit closes
' the connection and returns Nothing; a finished run returns crptdic.
Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Holds the report range after a run, key "1" for the from date and key "2" for the to date;
    ''' each call clears and refills this same instance and returns it.
    ''' </summary>
    Public crptdic As System.Collections.Specialized.ListDictionary

    ''' <summary>
    ''' Returns crptdic on success, or Nothing when the date dialog returns 5, the selection form is
    ''' rejected or the progress status check returns True.
    ''' </summary>
    Public Function MR_MonthlyExpense(ByVal constring As String) As Object

        ' A connection, query or insert that fails raises to the caller. A missing company row is
        ' skipped, and so is the report query when nothing was chosen.
        On Error GoTo 0
        Dim errlog As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        Dim fdt, tdt
        Dim rDate
        ' The connection stays open until an exit path or the normal end closes it.
        con.Open(constring)
        '-- check for date or not

        Dim str1 As String
        Dim entrydt As Date
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        cdt1 = fdt
        cdt2 = tdt
        Dim rsdlc As ADODB.Recordset
        ' rDate is never assigned here, so as an empty Object it compares equal to False and this
        ' branch runs.
        If rDate = False Then
            rsdlc = New ADODB.Recordset
            str1 = "SELECT yearfrom, yearto,prefix From company"
            rsdlc.Open(str1, con, CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or equals 12:00:00 AM (the text VB gives a date with no
            ' date part), counts as missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                On Error Resume Next
                cdt1 = rsdlc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdlc.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsdlc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                On Error GoTo 0
            Else
                cdt1 = fdt
                cdt2 = tdt
            End If
            rsdlc.Close()
            ' A dialog result of 5 ends the report with the connection closed and Nothing
            ' returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
        ElseIf IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
            ' In this branch the dialog appears only when a date is missing.
            If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
        End If

        Dim cfdate, ctdate
        ' The escaped slashes stay literal whatever the culture's date separator, giving the
        ' month-first text the # literals below expect. Example: 5 March 2024 gives "03/05/2024".
        cfdate = Format(cdt1, "MM\/dd\/yyyy")
        ctdate = Format(cdt2, "MM\/dd\/yyyy")
        fdt = cdt1
        tdt = cdt2

        Dim vtype As String
        Dim vtstr As String
        vtstr = "SELECT distinct mjournal.Type from mjournal where mjournal.mdate "
        Dim vtcsno1 As String
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(vtstr, con, CursorTypeEnum.adOpenStatic)
        ' Each distinct type is added to a comma list, for example "Sales,Purchase".
        If rs2.RecordCount > 0 Then
            Do While rs2.EOF = False
                If vtcsno1 = "" Then
                    vtcsno1 = rs2.Fields("Type").Value.ToString
                Else
                    vtcsno1 = vtcsno1 & "," & rs2.Fields("Type").Value.ToString
                End If
                rs2.MoveNext()
            Loop
        End If
        ' Journal is appended last, and the grid code below treats the last grid row as the
        ' journal choice.
        If vtcsno1 <> "" Then
            vtype = vtcsno1 & ",Journal"
        Else
            vtype = "Journal"
        End If
        '---- Show Voucher Type
        Dim M_SCaption As String
        Dim M_Width As String
        Dim M_Line As String
        Dim M_Mcaption As String
        M_SCaption = "Select Voucher Type:"
        M_Width = "3000"
        M_Line = "1"
        M_Mcaption = "Select Voucher Type "
        ' The form is read back below: cbCheckReject ends the report, and in MSHFlexGrid1 column 1
        ' holds a 1 or 0 tick and column 2 the type text.
        Sk_LoadCusparty(vtype, 1, M_SCaption, M_Width, M_Line, 1, con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A rejected form closes the connection and falls through to the end, returning Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If con.State = 1 Then con.Close()
        Else

            Dim cal As Object
            Dim pby As Integer
            Dim pcnt As Object
            Dim pp As Object
            Dim Selcnd As Object
            Dim vcno As String
            Dim mchr As String
            Dim Ocnt As Integer
            cal = 0
            pcnt = 0
            pp = 0
            vcno = ""
            mchr = ""
            Ocnt = 0
            ' Row 0 is the header, rows 1 to Rows-2 are voucher types and row Rows-1 is the
            ' journal row. With Rows = 4, rows 1 and 2 are scanned and row 3 is the journal row.
            cal = Val((SK_FrmCusparty.MSHFlexGrid1.Rows - 1))
            If cal > 1 Then
                For Selcnd = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 2
                    ' Each ticked type becomes a quoted item, for example "'Sales','Purchase'",
                    ' for the IN list, and pp turns on the mjournal source.
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Selcnd, 1) = 1 Then
                        pp = 1
                        If vcno = "" Then
                            vcno = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Selcnd, 2))) & "'"
                        Else
                            vcno = vcno & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Selcnd, 2))) & "'"
                        End If
                        pby = pby + 1
                        Ocnt = Ocnt + 1
                    End If
                Next Selcnd
                ' With no type ticked and the journal row unticked, every type row is added and
                ' both pp and pcnt are set, so choosing nothing reports everything. If the journal
                ' row is ticked, vcno stays empty and only the journal source is used.
                If Ocnt = 0 Then
                    For Selcnd = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 2
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(Val(SK_FrmCusparty.MSHFlexGrid1.Rows - 1)), 1) = 0 Then
                            If vcno = "" Then
                                vcno = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Selcnd, 2))) & "'"
                            Else
                                vcno = vcno & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Selcnd, 2))) & "'"
                            End If
                            pby = pby + 1
                        End If
                    Next Selcnd
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(Val(SK_FrmCusparty.MSHFlexGrid1.Rows - 1)), 1) = 0 Then
                        pp = 1
                        pcnt = 1
                    End If
                End If
            End If
            ' A ticked journal row turns on the journal table source.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(Val(SK_FrmCusparty.MSHFlexGrid1.Rows - 1)), 1) = 1 Then
                pcnt = 1
            End If
            SK_FrmCusparty.Close()

            Dim ctitle, spacect, Lastdtect, vchct
            Dim partyname, cramtstr, monthlabel, paidkey
            Dim selstr, selstr1, selstr2, selstr3
            cramtstr = ""
            spacect = 0
            monthlabel = ""
            Lastdtect = 0
            paidkey = ""
            ctitle = ""
            vchct = 0
            Dim Inccnt
            selstr1 = "Select yearfrom,yearto from company"
            rs4 = Nothing
            rs4 = New ADODB.Recordset
            rs4.Open(selstr1, con, CursorTypeEnum.adOpenStatic)
            Dim timg, strmsg As String
            Dim timgcnt As Integer
            Dim paid As String
            Dim intcno As Object
            Dim n As Integer
            timgcnt = 1000
            ' n and Inccnt start at zero, so paid is 1 and the progress window opens on every
            ' call; intcno is passed later to pmsProcessStatus and pmsCloseProcess.
            Inccnt = Inccnt + 1
            n = n + 1
            paid = n
            timg = "Monthly Expense Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(paid) = 1 Then
                intcno = pmsSetProcess("Please Wait !!! Preparing Report.....", timg)
            End If
            strmsg = "Gathering Information....."
            ' Selects credit lines of the chosen mjournal types for parties of accounttype 2, 10
            ' or 11, one row per party, voucher and date. mmonth turns the month abbreviation into
            ' 1 to 12 so months sort by calendar. Example: 15 Mar 2024 gives invdate "Mar 24",
            ' myear " 24" and mmonth 3.
            selstr = "Select party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate as invdt ,Format(mjournaldetail.mdate,'MMM yy') as invdate,Format(mjournaldetail.mdate,' yy') as myear,iif(Format(mjournaldetail.mdate,'MMM')='Jan',1,iif(Format(mjournaldetail.mdate,'MMM')='Feb',2,iif(Format(mjournaldetail.mdate,'MMM')='Mar',3,iif(Format(mjournaldetail.mdate,'MMM')='Apr',4,iif(Format(mjournaldetail.mdate,'MMM')='May',5,iif(Format(mjournaldetail.mdate,'MMM')='Jun',6,iif(Format(mjournaldetail.mdate,'MMM')='Jul',7,iif(Format(mjournaldetail.mdate,'MMM')='Aug',8,iif(Format(mjournaldetail.mdate,'MMM')='Sep',9,iif(Format(mjournaldetail.mdate,'MMM')='Oct',10,iif(Format(mjournaldetail.mdate,'MMM')='Nov',11,iif(Format(mjournaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(mjournaldetail.cramount) as pamt from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode where mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & vcno & ") and mjournaldetail.mdate between #" & cfdate & "# and #" & ctdate & "# group by party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate "
            ' Same selection from the journal tables, with no type filter because the journal is a
            ' single choice.
            selstr2 = "Select party.pcode,party.pname,journaldetail.mno,journaldetail.mdate as invdt ,Format(journaldetail.mdate,'MMM yy') as invdate,Format(journaldetail.mdate,' yy') as myear,iif(Format(journaldetail.mdate,'MMM')='Jan',1,iif(Format(journaldetail.mdate,'MMM')='Feb',2,iif(Format(journaldetail.mdate,'MMM')='Mar',3,iif(Format(journaldetail.mdate,'MMM')='Apr',4,iif(Format(journaldetail.mdate,'MMM')='May',5,iif(Format(journaldetail.mdate,'MMM')='Jun',6,iif(Format(journaldetail.mdate,'MMM')='Jul',7,iif(Format(journaldetail.mdate,'MMM')='Aug',8,iif(Format(journaldetail.mdate,'MMM')='Sep',9,iif(Format(journaldetail.mdate,'MMM')='Oct',10,iif(Format(journaldetail.mdate,'MMM')='Nov',11,iif(Format(journaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(journaldetail.cramount) as pamt from (journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode where journaldetail.acctype='CR' and party.accounttype in (2,10,11) and journaldetail.mdate between #" & cfdate & "# and #" & ctdate & "# group by party.pcode,party.pname,journaldetail.mno,journaldetail.mdate "
            ' union all keeps equal rows from both sources rather than merging them.
            If pcnt = 1 And pp = 1 Then
                selstr3 = selstr & " union all " & selstr2 & " order by pname"
            Else
                If pp = 1 Then
                    selstr3 = selstr & " order by party.pname"
                Else
                    If pcnt = 1 Then selstr3 = selstr2 & " order by party.pname"
                End If
            End If
            ' Re-sums the amounts for each voucher line and orders by party, year and month. Rows
            ' with the same keys from both sources merge here, so 100 and 50 become cramt 150.
            selstr1 = "Select pcode,pname as party,mno,invdt,invdate,myear,mmonth,sum(pamt) as cramt from (" & selstr3 & ") group by pcode,pname,mno,invdt,invdate,myear,mmonth order by pname,myear,mmonth"
            rs2 = Nothing
            rs2 = New ADODB.Recordset
            ' With neither a voucher type nor the journal chosen there is no query to run; it is
            ' skipped and the statement stays empty.
            On Error Resume Next
            rs2.Open(selstr1, con, CursorTypeEnum.adOpenStatic)
            Dim cmnt As Object
            ' If the open was skipped, RecordCount also fails and cmnt stays empty. That compares
            ' as not above zero, so the loop is skipped and temp1 is only cleared.
            cmnt = rs2.RecordCount
            On Error GoTo 0
            ' A True status closes everything and returns Nothing before temp1 is touched.
            If pmsProcessStatus(intcno, "") = True Then
                If rs4.State = 1 Then rs4.Close()
                If rs2.State = 1 Then rs2.Close()
                If con.State = 1 Then con.Close()
                Exit Function
            End If
            Dim smth As Integer
            Dim seldrcr As Object
            smth = 0
            ' temp1 is emptied so it holds only this run's rows.
            con.Execute("delete from temp1")
            selstr3 = ""
            If cmnt > 0 Then
                Do While rs2.EOF = False
                    ' Sums the Dr voucher amounts adjusted (adjustvalue type 4, toward MJournal or
                    ' Journal) against this credit's voucher number for the same party within the
                    ' range; quotes in mno are doubled.
                    selstr = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear,iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3,iif(Format(voucherdetail.mdate,'MMM')='Apr',4,iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6,iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8,iif(Format(voucherdetail.mdate,'MMM')='Sep',9,iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from ((((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join adjustvalue on voucher.mno=adjustvalue.fromno)left join mjournal on adjustvalue.tono=mjournal.mno)left join journal on adjustvalue.tono=journal.mno) left join party on voucherdetail.pcode=party.pcode where voucherdetail.acctype='Dr'  and adjustvalue.type=4 and (totype='MJournal' or totype='Journal') AND adjustvalue.tono='" & Replace(rs2.Fields("mno").Value.ToString, "'", "''") & "' and voucherdetail.mdate  between #" & cfdate & "# and #" & ctdate & "#  and party.pcode =" & rs2.Fields("pcode").Value.ToString & " group by party.pcode,party.pname,voucherdetail.mdate order by party.pname"
                    ' Collapses the adjustments to one dramt per party.
                    selstr1 = "Select pcode,pname,sum(pamt) as dramt from (" & selstr & ") group by pcode,pname order by pname"
                    rs3 = Nothing
                    rs3 = New ADODB.Recordset
                    rs3.Open(selstr1, con, CursorTypeEnum.adOpenStatic)
                    ' The month number comes from the label's first three letters. A label that
                    ' matches none keeps the previous row's number, or 0 on the first row.
                    If UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "JAN" Then
                        smth = 1
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "FEB" Then
                        smth = 2
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "MAR" Then
                        smth = 3
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "APR" Then
                        smth = 4
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "MAY" Then
                        smth = 5
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "JUN" Then
                        smth = 6
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "JUL" Then
                        smth = 7
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "AUG" Then
                        smth = 8
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "SEP" Then
                        smth = 9
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "OCT" Then
                        smth = 10
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "NOV" Then
                        smth = 11
                    ElseIf UCase(LTrim(RTrim(Mid(rs2.Fields("Invdate").Value.ToString, 1, 3)))) = "DEC" Then
                        smth = 12
                    End If
                    partyname = rs2.Fields("Party").Value.ToString
                    ' Invariant culture keeps a period as the decimal mark in the SQL text, so
                    ' 1234.5 stays "1234.5"; Str below also uses a period.
                    cramtstr = Convert.ToString(rs2.Fields("cramt").Value, System.Globalization.CultureInfo.InvariantCulture)
                    entrydt = rs2.Fields("Invdt").Value.ToString
                    monthlabel = rs2.Fields("Invdate").Value.ToString
                    ' Builds the key for the paid column from the year digits and month
                    ' number. Example: "Mar 24" gives smth 3 and paidkey "Paid243", and "Nov 24"
                    ' gives "Paid2411".
                    paidkey = "Paid" & Right(rs2.Fields("Invdate").Value.ToString, 2) & Val(smth)
                    ' A closed or empty adjustment result counts as 0 paid.
                    If rs3.State = 1 Then
                        If rs3.RecordCount > 0 Then
                            seldrcr = Val(Convert.ToString(rs3.Fields("dramt").Value, System.Globalization.CultureInfo.InvariantCulture))
                        Else
                            seldrcr = 0
                        End If
                    Else
                        seldrcr = 0
                    End If
                    ' One temp1 row per credit line: party, date, month label, paid key, credit
                    ' amount and adjusted amount. Example: a credit of 500 with 200 adjusted in
                    ' "Mar 24" stores 500, 200 and "Paid243".
                    selstr3 = "insert into temp1(dstring,ddate1,dstring1,dstring2,ddouble,ddouble1) values ('" & Replace(partyname, "'", "''") & "','" & entrydt & "','" & monthlabel & "','" & paidkey & "'," & cramtstr & "," & Str(seldrcr) & ")"
                    con.Execute(selstr3)
                    rs2.MoveNext()
                    ' rs3 is closed each pass so the next row opens a fresh result.
                    If rs3.State = 1 Then rs3.Close()
                Loop
            End If
            If Not (IsNothing(rs2)) Then
                If rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
            End If
            pmsCloseProcess(intcno)
            If con.State = 1 Then con.Close()
            ' The shared field itself is returned, so the next call clears what a caller holds.
            crptdic.Clear()
            crptdic.Add("1", cdt1)
            crptdic.Add("2", cdt2)
            Return crptdic
        End If

    End Function

End Class
