' Builds a receipt statement from journal data by filling two work tables through one ADODB
' connection. The function first empties temp1 and copies every credit-side journal row dated
' inside the requested range into it, one row per journal, party and account head, with the summed
' amount. It then empties temp3 and computes a brought-forward balance for each account head: the
' opening balance from accountgrouphead plus credit amounts dated before the range. Each balance
' goes into temp3 and also into temp1 as a "BBF" row, so temp1 holds both the period detail and
' the carried-forward lines.
Partial Public Class PmsRenrevia4

    Public Function MR_PaymentMjournalReceiptStatement_g22042019(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
        ' On Error Resume Next
        Dim Raccountid, RaccountName As Object
        Dim Radrop, Radrop1 As Object
        Dim acckey, prevacckey As Object
        Dim clsObj As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim Ssql, Asql As String
        Dim RbDate As Date
        Dim P_Rmno, P_tRmno1, P_RaccountName As Object
        Dim P_pcode, P_csno As Object
        Dim P_date As Date
        Dim P_narration, P_pname As Object
        Dim P_AccCode, P_balance As Object
        Dim Str1 As String
        ' Both bounds are reformatted as yyyy-MM-dd so they can sit between # delimiters as date
        ' literals, whatever the input's regional format.
        Dim Dt1Lit As String = Format(CDate(P_Dt1), "yyyy-MM-dd")
        Dim Dt2Lit As String = Format(CDate(P_Dt2), "yyyy-MM-dd")

        Dim rcp, rcp1 As New ADODB.Recordset

        P_tRmno1 = ""
        P_RaccountName = ""
        P_pcode = 0
        P_csno = 0
        P_narration = ""
        P_pname = ""
        P_balance = 0
        Ssql = "Select  mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amt " _
                  & "from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno " _
                  & "where mjournal.mdate between #" & Dt1Lit & "# and #" & Dt2Lit & "# and mjournaldetail.acctype='CR' and accountgrouphead.acgrouphead<>'' " _
                  & "group by mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead " _
                  & "order by mjournal.mdate,mjournal.csno"

        Cn.Execute("delete from temp1")

        str1 = ""
        rcp = Nothing
        rcp = New ADODB.Recordset
        rcp.Open(Ssql, Cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' A static cursor is opened so RecordCount gives a real count rather than an unknown
        ' value.
        If rcp.RecordCount > 0 Then
            ' Rows are ordered by mdate, so this is the earliest date in the range; it later dates
            ' the brought-forward rows.
            P_date = CDate(rcp.Fields("mdate").Value)
            Do While Not rcp.EOF
                P_AccCode = Val(rcp.Fields("sno").Value.ToString())
                P_tRmno1 = rcp.Fields("mno").Value.ToString()
                P_csno = Val(rcp.Fields("csno").Value.ToString())
                RbDate = rcp.Fields("mdate").Value.ToString()
                P_narration = rcp.Fields("narration").Value.ToString()
                P_pcode = Val(rcp.Fields("pcode").Value.ToString())
                P_pname = rcp.Fields("pname").Value.ToString()
                P_RaccountName = rcp.Fields("achead").Value.ToString()
                P_balance = Val(rcp.Fields("amt").Value.ToString())

                ' Single quotes in text fields are doubled so the values stay inside their SQL
                ' string literals; RbDate is written in its default string form.
                str1 = "insert into temp1(dinteger,dstring,dlong,ddate1,dstring1,dlong1,dstring2,dstring3,ddouble) values " _
                   & "(" & P_AccCode & ",'" & Replace(P_tRmno1, "'", "''") & "'," & P_csno & ",'" & RbDate & "','" & Replace(P_narration, "'", "''") & "'," & P_pcode & ",'" & Replace(P_pname, "'", "''") & "','" & Replace(P_RaccountName, "'", "''") & "'," & P_balance & ")"
                Cn.Execute(str1)
                rcp.MoveNext()
            Loop
        End If
        If Not (IsNothing(rcp)) Then
            If (rcp.State = 1) Then
                rcp.Close()
            End If
            rcp = Nothing
        End If

        Dim NewS As Object, CrQry As String
        ' This recordset is kept open as an opening-balance lookup and is filtered by sno inside
        ' the later loop.
        Asql = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,accountgrouphead.DrOpening from accountgrouphead order by accountgrouphead.sno"
        rcp1 = Nothing
        rcp1 = New ADODB.Recordset


        rcp1.Open(Asql, Cn, ADODB.CursorTypeEnum.adOpenStatic)

        P_RaccountName = ""

        P_balance = 0
        ' Lists each head active in the range with a zero amount, so it still gets a
        ' brought-forward row when it has no earlier entries.
        NewS = "Select distinct sno,achead,'0' as amtt from(" _
                & "Select  mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amt " _
                & "from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno " _
                & "where mjournal.mdate between #" & Dt1Lit & "# and #" & Dt2Lit & "# and mjournaldetail.acctype='CR' and accountgrouphead.acgrouphead<>'' " _
                & "group by mjournal.mno,mjournal.csno,mjournal.mdate,mjournal.narration,party.pcode,party.pname,accountgrouphead.sno,accountgrouphead.acgrouphead " _
                & "order by mjournal.mdate,mjournal.csno)"


        ' Sums credit amounts per head for all entries dated strictly before the start date; heads
        ' with none are absent here.
        CrQry = "Select accountgrouphead.sno,accountgrouphead.acgrouphead as achead,sum(accountgroupheaddetails.amount) as amtt " _
               & "from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join accountgroupheaddetails on mjournal.mno=accountgroupheaddetails.invno) left join accountgrouphead on accountgroupheaddetails.acno=accountgrouphead.sno " _
               & "where mjournal.mdate < #" & Dt1Lit & "#  and mjournaldetail.acctype='CR' and accountgrouphead.acgrouphead<>'' " _
               & "group by accountgrouphead.sno,accountgrouphead.acgrouphead"


        ' The union and regrouping yield one row per head with its prior-period total. For
        ' example, a head with earlier entries of 120 and 80 sums to 200, and a head seen only in
        ' the range gets 0.
        Asql = "Select sno,achead,sum(amtt) as amt from (" & CrQry & " union all " & NewS & ") " _
               & "group by sno,achead order by sno,achead"

        Cn.Execute("delete from temp3")


        str1 = ""
        P_AccCode = 0

        P_Rmno = ""
        P_csno = 0
        RbDate = Nothing

        ' P_date still holds its default value when the first query returned no rows, so the start
        ' date is used instead.
        If P_date = Nothing Then
            ' Only the day part of the date is kept.
            RbDate = CDate(P_Dt1).Date
        Else
            RbDate = P_date.Date
        End If
        acckey = ""
        prevacckey = ""
        P_narration = ""
        P_pcode = 0
        ' Brought-forward rows are labelled "BBF" in the party-name column of temp1.
        P_pname = "BBF"
        P_RaccountName = ""
        P_balance = 0

        rcp = Nothing
        rcp = New ADODB.Recordset
        rcp.Open(Asql, Cn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rcp.EOF
            Raccountid = Val(rcp.Fields("sno").Value.ToString())
            RaccountName = rcp.Fields("achead").Value.ToString()
            Radrop = 0

            acckey = rcp.Fields("achead").Value.ToString() & Val(rcp.Fields("sno").Value.ToString())
            ' The opening balance is looked up only when the head key changes from the previous
            ' row. The grouping already makes each key unique, so normally every row does a
            ' lookup.
            If acckey <> prevacckey Then
                If rcp1.EOF = False Then
                    rcp1.Filter = "sno=" & Val(rcp.Fields("sno").Value.ToString())
                    If rcp1.RecordCount > 0 Then
                        Radrop1 = Val(rcp1.Fields("DrOpening").Value.ToString())
                        Radrop = Radrop1

                    End If
                End If
            End If
            ' The filter is cleared so the next lookup searches all heads again.
            rcp1.Filter = ADODB.FilterGroupEnum.adFilterNone
            prevacckey = rcp.Fields("achead").Value.ToString() & Val(rcp.Fields("sno").Value.ToString())
            ' The balance equals the opening balance plus prior-period credits. For example, an
            ' opening of 500 plus 200 gives 700.
            Radrop = Radrop + Val(rcp.Fields("amt").Value.ToString())

            ' temp3 stores the balance per head, using sno as pcode.
            str1 = "insert into temp3(pcode,AccName,TotalTaxAmt) values " _
            & "(" & Raccountid & ",'" & Replace(RaccountName, "'", "''") & "'," & Radrop & ")"
            Cn.Execute(str1)

            P_AccCode = Val(rcp.Fields("sno").Value.ToString())
            P_Rmno = ""
            P_csno = 0
            P_date = RbDate
            P_narration = ""
            P_pcode = 0
            P_pname = P_pname
            P_RaccountName = rcp.Fields("achead").Value.ToString()
            P_balance = P_balance
            ' Writes the same balance into temp1 as a dated "BBF" row, leaving the journal fields
            ' empty.
            str1 = "insert into temp1(dinteger,ddate1,dstring2,dstring3,ddouble) values" _
            & "(" & P_AccCode & ",'" & RbDate & "','" & Replace(P_pname, "'", "''") & "','" & Replace(P_RaccountName, "'", "''") & "'," & Radrop & ")"
            Cn.Execute(str1)


            rcp.MoveNext()
        Loop
        If Not (IsNothing(rcp)) Then
            If (rcp.State = 1) Then
                rcp.Close()
            End If
            rcp = Nothing
        End If

        ' The connection is closed only after both loops have finished, because every insert uses
        ' it.
        Cn.Close()
        rcp = Nothing
        System.GC.Collect()
    End Function
End Class
