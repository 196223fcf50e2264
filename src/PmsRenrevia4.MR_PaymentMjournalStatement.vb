' Fills the temp1 and temp3 tables for two journal statement reports over a date range: one for
' debit-side journal lines, paired with each account head's CrOpening, and one for credit-side
' lines, paired with DrOpening. Each public method opens its own connection and empties temp1. It
' copies the period's journal lines, grouped per journal, party and account head, into temp1. It
' then empties temp3 and writes one "BBF" (brought forward) row per account head into both temp3
' and temp1. Both methods clear and rewrite the same two tables, so a later call replaces the
' output of an earlier one. Date strings become ADO parameters through MR_OpenWithDates.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Runs a query whose ? markers are bound by position to the given date strings, so the caller
    ''' must pass exactly one date per marker, in the order the markers appear in the SQL text.
    ''' </summary>
    Private Function MR_OpenWithDates(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal ParamArray dates() As String) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        cmd.CommandType = CommandTypeEnum.adCmdText
        ' Each string goes through CDate, so a string that cannot be read as a date raises an
        ' error before the query runs.
        For Each d As String In dates
            cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, CDate(d)))
        Next
        Dim rs As New ADODB.Recordset
        ' The static cursor lets the callers read RecordCount before walking the rows and apply
        ' Filter to the result.
        rs.Open(cmd, , CursorTypeEnum.adOpenStatic)
        Return rs
    End Function
    'Reports Code Start From 27-12-2021
    Public Function MR_PaymentMjournalStatement(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
        ' Error trapping is turned off, so a failed open, query or insert is raised to the
        ' caller.
        On Error GoTo 0
        Dim cnJV As ADODB.Connection
        Dim rsMjournal As ADODB.Recordset
        Dim rsOpeningData As ADODB.Recordset

        Dim jvnoo As Object : Dim jvno As Object : Dim narration As Object : Dim cldate As Date : Dim Trdate As Date

        Dim pcd As Object : Dim pnm As Object : Dim achead As Object : Dim amount As Object

        Dim qrystr As String : Dim qrystr2 As String : Dim sqlstr As Object : Dim sqlstr1 As Object : Dim sqlstr2 As Object

        Dim pnameha As Object
        Dim accsno As Object

        Dim accnoha As Object : Dim accnameha As Object
        Dim qrystr1 As String
        Dim msgstr As Object

        ' The connection and recordsets opened below are closed only on the normal path; an error
        ' raised midway leaves them to the caller's error handling.
        Dim clserrlog As New clsPmsErrorLog
        cnJV = New ADODB.Connection
        cnJV.Open(constring)
        rsMjournal = New ADODB.Recordset
        rsOpeningData = New ADODB.Recordset
        jvnoo = ""
        jvno = 0
        narration = ""
        pcd = 0
        pnm = ""
        achead = ""
        amount = 0
        ' Gives one row per journal, party and account head pair for debit lines in the period,
        ' with the head's amounts summed. Rows come back ordered by date and then csno, so the
        ' first row carries the earliest date.
        qrystr2 = "Select  mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno where mjournal.mdate between ? and ? and mjournaldetail.acctype='DR' and accountgrouphead.acgrouphead<>'' group by mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead order by mjournal.mdate,mjournal.csno"
        ' temp1 is emptied before any insert, so the table holds only this run's rows.
        cnJV.Execute("delete from temp1")
        qrystr1 = ""
        rsMjournal = Nothing
        ' The two markers are the start and end of the BETWEEN range.
        rsMjournal = MR_OpenWithDates(cnJV, qrystr2, P_Dt1, P_Dt2)
        If rsMjournal.RecordCount > 0 Then
            ' Trdate keeps the first row's date, the earliest in the period. If there are no rows
            ' it keeps its default Date.MinValue, which is tested further down.
            Trdate = rsMjournal.Fields("mdate").Value
            While Not rsMjournal.EOF
                ' A null field becomes an empty string through ToString, and Val turns that into
                ' 0. For example, a line with no matching party row writes pcode 0.
                accsno = Val(rsMjournal.Fields("sno").Value.ToString)

                jvnoo = rsMjournal.Fields("mno").Value.ToString
                jvno = Val(rsMjournal.Fields("csno").Value.ToString)

                ' Option Strict Off lets the date text convert back to a Date implicitly.
                cldate = rsMjournal.Fields("mdate").Value.ToString
                narration = rsMjournal.Fields("narration").Value.ToString
                pcd = Val(rsMjournal.Fields("pcode").Value.ToString)

                pnm = rsMjournal.Fields("pname").Value.ToString
                achead = rsMjournal.Fields("achead").Value.ToString
                amount = Val(rsMjournal.Fields("amt").Value.ToString)

                ' Single quotes inside text fields are doubled so they stay inside the SQL
                ' literals; numbers and the date are concatenated in as they are.
                qrystr1 = "insert into temp1(dinteger,dstring,dlong,ddate1,dstring1,dlong1,dstring2,dstring3,ddouble) values (" & accsno & ",'" & Replace(jvnoo, "'", "''") & "'," & jvno & ",'" & cldate & "','" & Replace(narration, "'", "''") & "'," & pcd & ",'" & Replace(pnm, "'", "''") & "','" & Replace(achead, "'", "''") & "'," & amount & ")"
                cnJV.Execute(qrystr1)
                rsMjournal.MoveNext()
            End While
        End If
        ' State 1 is adStateOpen, so only an open recordset is closed.
        If Not IsNothing(rsMjournal) Then
            If rsMjournal.State = 1 Then rsMjournal.Close()
            rsMjournal = Nothing
        End If
        'CrOpening
        qrystr = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,accountgrouphead.CrOpening from accountgrouphead order by accountgrouphead.sno"
        ' Opening balances for every account head are loaded once and searched per head with
        ' Filter in the loop below.
        rsOpeningData = Nothing
        rsOpeningData = New ADODB.Recordset
        rsOpeningData.Open(qrystr, cnJV, CursorTypeEnum.adOpenStatic)

        achead = ""
        amount = 0
        ' The distinct list of heads with debit lines in the period, each with a zero amount, so
        ' that such heads still get a row when they have no earlier activity.
        sqlstr = "Select distinct sno,achead,'0' as amttt from(Select  mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno where mjournal.mdate between ? and ? and mjournaldetail.acctype='DR' and accountgrouphead.acgrouphead<>'' group by mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead order by mjournal.mdate,mjournal.csno)"
        ' Heads with a positive CrOpening are added with a zero amount, so they appear even with
        ' no journal activity at all.
        sqlstr1 = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,0 as amttt  from accountgrouphead where accountgrouphead.CrOpening> 0"
        sqlstr2 = "Select distinct sno,achead,'0' as amtt from(" & sqlstr & " union all " & sqlstr1 & ")"
        ' Sums each head's debit lines dated before the period start: the movement before the
        ' range.
        qrystr = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amtt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno where mjournal.mdate < ?  and mjournaldetail.acctype='DR' and accountgrouphead.acgrouphead<>'' group by accountgrouphead.sno,accountgrouphead.acgrouphead"
        ' Combines the earlier sums with the zero rows and groups by head. This gives one row for
        ' each head with earlier activity, activity in the period, or a positive opening. Its amt
        ' is the earlier sum, or 0. The markers run in order: the "<" date, then the BETWEEN start
        ' and end.
        qrystr2 = "Select sno,achead,sum(amtt) as amt from (" & qrystr & " union all " & sqlstr2 & ") group by sno,achead order by sno,achead"
        ' temp3 is cleared here, after temp1 has been filled, so it holds only the brought-forward
        ' totals of this run.
        cnJV.Execute("delete from temp3")
        qrystr1 = ""
        accsno = 0
        jvnoo = "" : jvno = 0 : cldate = #12:00:00 AM#
        ' The brought-forward rows are dated at the first transaction in the period. When the
        ' period has none, they are dated at the period start instead.
        If Trdate = Date.MinValue Then
            cldate = CDate(P_Dt1).Date
        Else
            cldate = Trdate.Date
        End If
        accnameha = "" : pnameha = ""
        narration = ""
        ' pnm is set to "BBF" once and written as dstring2 on every brought-forward row, to set
        ' them apart from the journal rows.
        pcd = 0 : pnm = "BBF" : achead = "" : amount = 0
        rsMjournal = Nothing
        ' P_Dt1 is passed twice because the "<" marker and the BETWEEN start both need the period
        ' start.
        rsMjournal = MR_OpenWithDates(cnJV, qrystr2, P_Dt1, P_Dt1, P_Dt2)
        While Not rsMjournal.EOF
            accnoha = Val(rsMjournal.Fields("sno").Value.ToString)
            achead = rsMjournal.Fields("achead").Value.ToString
            amount = 0

            accnameha = rsMjournal.Fields("achead").Value.ToString & Val(rsMjournal.Fields("sno").Value.ToString)
            ' pnameha holds the previous row's head name joined with its sno, so the opening is
            ' looked up only when the head changes.
            If accnameha <> pnameha Then
                ' An empty accountgrouphead table gives an EOF recordset, and then no opening is
                ' added.
                If Not rsOpeningData.EOF Then
                    ' Filter limits the opening data to this head's sno, and RecordCount then
                    ' counts only the matching rows.
                    rsOpeningData.Filter = "sno=" & Val(rsMjournal.Fields("sno").Value.ToString)
                    If rsOpeningData.RecordCount > 0 Then
                        amount = Val(rsOpeningData.Fields("CrOpening").Value.ToString)
                    End If
                End If
            End If
            ' The filter is cleared on every pass so the next head searches the whole table again.
            rsOpeningData.Filter = FilterGroupEnum.adFilterNone
            pnameha = rsMjournal.Fields("achead").Value.ToString & Val(rsMjournal.Fields("sno").Value.ToString)

            ' Example: a head with CrOpening 1000 and 250 of debit lines before the period gets
            ' 1000 + 250 = 1250. A head known only through its opening gets 1000 + 0.
            amount = amount + Val(rsMjournal.Fields("amt").Value.ToString)
            ' temp3 gets the head's sno, name and brought-forward total.
            qrystr1 = "insert into temp3(pcode,AccName,TotalTaxAmt) values (" & accnoha & ",'" & Replace(achead, "'", "''") & "'," & amount & ")"
            cnJV.Execute(qrystr1)

            accsno = Val(rsMjournal.Fields("sno").Value.ToString)
            jvnoo = "" : jvno = 0 : cldate = cldate : narration = "" : pcd = 0 : pnm = pnm : achead = rsMjournal.Fields("achead").Value.ToString : amount = amount
            ' The same total goes into temp1 as a partial row: sno, date, "BBF", head name and
            ' amount. The journal columns are left unset, so these rows sit beside the journal
            ' lines copied earlier.
            msgstr = "insert into temp1(dinteger,ddate1,dstring2,dstring3,ddouble) values(" & accsno & ",'" & cldate & "','" & Replace(pnm, "'", "''") & "','" & Replace(achead, "'", "''") & "'," & amount & ")"
            cnJV.Execute(msgstr)
            rsMjournal.MoveNext()
        End While
        If Not IsNothing(rsMjournal) Then
            If rsMjournal.State = 1 Then rsMjournal.Close()
            rsMjournal = Nothing
        End If

        ' The connection is closed only after both loops, because every insert runs on it.
        cnJV.Close()
        rsMjournal = Nothing
        GC.Collect()

    End Function
    ''' <summary>
    ''' Mirrors MR_PaymentMjournalStatement with the sides swapped. It copies credit ('CR') journal
    ''' lines and brings forward each head's earlier credit lines plus its DrOpening. It writes to
    ''' the same temp1 and temp3 tables, so it replaces the other method's output.
    ''' </summary>
    Public Function MR_PaymentMjournalReceiptStatement(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
        On Error GoTo 0
        Dim cnJV As ADODB.Connection
        Dim rsMjournal As ADODB.Recordset
        Dim rsOpeningData As ADODB.Recordset

        Dim jvnoo As Object : Dim jvno As Object : Dim narration As Object : Dim cldate As Date : Dim Trdate As Date

        Dim pcd As Object : Dim pnm As Object : Dim achead As Object : Dim amount As Object

        Dim qrystr As String : Dim qrystr2 As String : Dim sqlstr As Object : Dim sqlstr1 As Object : Dim sqlstr2 As Object

        Dim pnameha As Object
        Dim accsno As Object

        Dim accnoha As Object : Dim accnameha As Object
        Dim qrystr1 As String
        Dim msgstr As Object

        Dim clserrlog As New clsPmsErrorLog
        cnJV = New ADODB.Connection
        cnJV.Open(constring)
        rsMjournal = New ADODB.Recordset
        rsOpeningData = New ADODB.Recordset
        jvnoo = ""
        jvno = 0
        narration = ""
        pcd = 0
        pnm = ""
        achead = ""
        amount = 0
        ' Same grouping and order as the debit version, but only lines whose acctype is 'CR' are
        ' kept.
        qrystr2 = "Select  mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno where mjournal.mdate between ? and ? and mjournaldetail.acctype='CR' and accountgrouphead.acgrouphead<>'' group by mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead order by mjournal.mdate,mjournal.csno"
        cnJV.Execute("delete from temp1")
        qrystr1 = ""
        rsMjournal = Nothing
        rsMjournal = MR_OpenWithDates(cnJV, qrystr2, P_Dt1, P_Dt2)
        If rsMjournal.RecordCount > 0 Then
            ' As in the debit version, Trdate stays Date.MinValue when the period has no credit
            ' lines, and the period start is used instead.
            Trdate = rsMjournal.Fields("mdate").Value
            While Not rsMjournal.EOF
                accsno = Val(rsMjournal.Fields("sno").Value.ToString)

                jvnoo = rsMjournal.Fields("mno").Value.ToString
                jvno = Val(rsMjournal.Fields("csno").Value.ToString)

                cldate = rsMjournal.Fields("mdate").Value.ToString
                narration = rsMjournal.Fields("narration").Value.ToString
                pcd = Val(rsMjournal.Fields("pcode").Value.ToString)

                pnm = rsMjournal.Fields("pname").Value.ToString
                achead = rsMjournal.Fields("achead").Value.ToString
                amount = Val(rsMjournal.Fields("amt").Value.ToString)

                ' Quotes in text fields are doubled before concatenation. Null numeric fields have
                ' already become 0 through Val.
                qrystr1 = "insert into temp1(dinteger,dstring,dlong,ddate1,dstring1,dlong1,dstring2,dstring3,ddouble) values (" & accsno & ",'" & Replace(jvnoo, "'", "''") & "'," & jvno & ",'" & cldate & "','" & Replace(narration, "'", "''") & "'," & pcd & ",'" & Replace(pnm, "'", "''") & "','" & Replace(achead, "'", "''") & "'," & amount & ")"
                cnJV.Execute(qrystr1)
                rsMjournal.MoveNext()
            End While
        End If
        If Not IsNothing(rsMjournal) Then
            If rsMjournal.State = 1 Then rsMjournal.Close()
            rsMjournal = Nothing
        End If
        'DrOpening
        qrystr = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,accountgrouphead.DrOpening from accountgrouphead order by accountgrouphead.sno"
        ' Loads DrOpening, the opening balance that is paired with credit lines in this report.
        rsOpeningData = Nothing
        rsOpeningData = New ADODB.Recordset
        rsOpeningData.Open(qrystr, cnJV, CursorTypeEnum.adOpenStatic)

        achead = ""
        amount = 0
        sqlstr = "Select distinct sno,achead,'0' as amttt from(Select  mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno where mjournal.mdate between ? and ? and mjournaldetail.acctype='CR' and accountgrouphead.acgrouphead<>'' group by mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead order by mjournal.mdate,mjournal.csno)"
        ' Heads with a positive DrOpening get a zero row, so they still receive a brought-forward
        ' line.
        sqlstr1 = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,0 as amttt  from accountgrouphead where accountgrouphead.DrOpening> 0"
        sqlstr2 = "Select distinct sno,achead,'0' as amtt from(" & sqlstr & " union all " & sqlstr1 & ")"
        qrystr = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amtt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno where mjournal.mdate < ?  and mjournaldetail.acctype='CR' and accountgrouphead.acgrouphead<>'' group by accountgrouphead.sno,accountgrouphead.acgrouphead"
        ' One row per head: the sum of credit lines before P_Dt1, or 0 for heads known only
        ' through the period or their opening.
        qrystr2 = "Select sno,achead,sum(amtt) as amt from (" & qrystr & " union all " & sqlstr2 & ") group by sno,achead order by sno,achead"
        cnJV.Execute("delete from temp3")
        qrystr1 = ""
        accsno = 0
        jvnoo = "" : jvno = 0 : cldate = #12:00:00 AM#
        If Trdate = Date.MinValue Then
            cldate = CDate(P_Dt1).Date
        Else
            cldate = Trdate.Date
        End If
        accnameha = "" : pnameha = ""
        narration = ""
        pcd = 0 : pnm = "BBF" : achead = "" : amount = 0
        rsMjournal = Nothing
        ' The markers again run "<" start, then BETWEEN start and end, so P_Dt1 appears twice.
        rsMjournal = MR_OpenWithDates(cnJV, qrystr2, P_Dt1, P_Dt1, P_Dt2)
        While Not rsMjournal.EOF
            accnoha = Val(rsMjournal.Fields("sno").Value.ToString)
            achead = rsMjournal.Fields("achead").Value.ToString
            amount = 0

            accnameha = rsMjournal.Fields("achead").Value.ToString & Val(rsMjournal.Fields("sno").Value.ToString)
            If accnameha <> pnameha Then
                If Not rsOpeningData.EOF Then
                    rsOpeningData.Filter = "sno=" & Val(rsMjournal.Fields("sno").Value.ToString)
                    If rsOpeningData.RecordCount > 0 Then
                        ' DrOpening is read only when the filtered opening data has a row for this
                        ' sno. Otherwise the opening counts as 0.
                        amount = Val(rsOpeningData.Fields("DrOpening").Value.ToString)
                    End If
                End If
            End If
            rsOpeningData.Filter = FilterGroupEnum.adFilterNone
            pnameha = rsMjournal.Fields("achead").Value.ToString & Val(rsMjournal.Fields("sno").Value.ToString)

            ' The brought-forward amount is the head's DrOpening plus its earlier credit movement.
            amount = amount + Val(rsMjournal.Fields("amt").Value.ToString)
            qrystr1 = "insert into temp3(pcode,AccName,TotalTaxAmt) values (" & accnoha & ",'" & Replace(achead, "'", "''") & "'," & amount & ")"
            cnJV.Execute(qrystr1)

            accsno = Val(rsMjournal.Fields("sno").Value.ToString)
            jvnoo = "" : jvno = 0 : cldate = cldate : narration = "" : pcd = 0 : pnm = pnm : achead = rsMjournal.Fields("achead").Value.ToString : amount = amount
            ' Written to temp1 as a "BBF" row dated cldate, next to the credit journal lines
            ' inserted earlier.
            msgstr = "insert into temp1(dinteger,ddate1,dstring2,dstring3,ddouble) values(" & accsno & ",'" & cldate & "','" & Replace(pnm, "'", "''") & "','" & Replace(achead, "'", "''") & "'," & amount & ")"
            cnJV.Execute(msgstr)
            rsMjournal.MoveNext()
        End While
        If Not IsNothing(rsMjournal) Then
            If rsMjournal.State = 1 Then rsMjournal.Close()
            rsMjournal = Nothing
        End If

        ' The recordsets are closed or dropped before the shared connection is closed.
        cnJV.Close()
        rsMjournal = Nothing
        GC.Collect()

    End Function

End Class
