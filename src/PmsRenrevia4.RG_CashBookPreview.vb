' Builds a cash-book listing for party code 1 over a date range and stores it in the temp3 table
' for reporting. RG_CashBookPreview first runs the selection form through Sk_LoadCusparty and
' reads three switches from its grids. It then unions party 1's detail lines from five voucher
' tables and walks them in date order, keeping a running balance and collecting display rows in an
' in-memory table. Those rows, minus the leading blank, opening-balance and total rows, are
' inserted into temp3 through a command builder. The OleDb connection does the reads and inserts,
' while the ADODB connection is handed to the form loader and used to empty temp3.
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' cdt1 and cdt2 bound the period inclusively, and cdt1 is also the date passed to
    ''' ReturnBalance for the opening balance. constring must open both an OleDb and an ADODB
    ''' connection, since it is used for both.
    ''' </summary>
    Public Sub RG_CashBookPreview(ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date)
        ' With Resume Next, a failing statement is skipped and the next one runs, so errors never
        ' reach the caller. For example, a missing counterpart row leaves the particulars cell
        ' blank but the row is still added.
        On Error Resume Next
        Dim cn As OleDbConnection
        Dim da As Object
        Dim dt, dt1, dt2, dt3 As DataTable
        Dim dr2, dr3 As DataRow
        Dim selqrystring, selqrystring1, selqrystring2, selqrystring3, selqrystring4, selqrystring5, selqrystring6 As Object
        Dim i, j, k, partycode As Object
        Dim RestoreFrom As Date
        Dim cmdbuild As Object
        Dim St As String
        Dim lng As Object
        Dim nrows As Long
        Dim itm As String
        Dim acty As Object
        Dim title As Object
        Dim rowno, prevcode, pflag, lastrow As Object

        Dim clsME4 As New clsPmsErrorLog
        Dim cn1 As ADODB.Connection

        '--------------------------------------------------------------------
        cn = New OleDbConnection
        cn.ConnectionString = constring
        cn.Open()

        dt = New DataTable
        dt2 = New DataTable
        dt1 = New DataTable
        '-------------------------------------------------------------------------------------------------------

        cn1 = New ADODB.Connection
        cn1.Open(constring)

        '------------------------------------------------------------------------------------------------------
        Call Sk_LoadCusparty("|SL|Detail", 1, "SELECT", "4000", "1", 1, cn1, 0, "", "", "|SL|DrDetail,|SL|CrDetail", 1, "", "4000", "1", 1, cn1, "Summary Of Cash Receipt", 1, "", "3000", "1", 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Ticking the reject box on the selection form ends the method before temp3 is touched, so
        ' its earlier contents stay.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            cn1.Close()
            Exit Sub
        End If


        '---------------------------------------------------------------------------------------------

        cn1.Execute("delete * from temp3")

        ' temp3 has already been emptied by this point, so exiting here for a grid that holds only
        ' its header row leaves the table empty.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            cn1.Close()
            Exit Sub
        End If
        '----------------------------------------------------
        i = 0
        j = 0
        ' With i = 1 each debit line is listed on its own; with i = 0 debits are folded into one
        ' Day Total row per date. j does the same for credits and is read from the second row of
        ' the same grid.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            i = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            j = 1
        End If

        k = 0
        ' With k = 1, moneydetail is dropped from the itemised union and its lines are appended
        ' after the loop, grouped by date, side and party.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            k = 1
        End If


        '-----------------------------------------------------
        RestoreFrom = cdt1
        ' The book is always built for party code 1: every query below filters on it, and
        ' ReturnBalance is asked for its balance.
        partycode = 1
        title = "Cash Book From : " & cdt1 & " To " & cdt2


        '-----------------------------------------------------------------------------------
        dt2.Columns.Add("DATE")
        dt2.Columns.Add("PARTICULAR")
        dt2.Columns.Add("No")
        dt2.Columns.Add("NARRATION")
        dt2.Columns.Add("DEBIT")
        dt2.Columns.Add("CREDIT")
        dt2.Columns.Add("BALANCE")
        dt2.Columns.Add("pcode")
        '-----------------------------------
        dr2 = dt2.NewRow
        dt2.Rows.Add(dr2)
        '------------------------------------------------------------------------------------------------

        Dim x1 As Object
        Dim x2 As Object
        ' The escaped slash forces a literal '/' whatever the locale's date separator. This gives
        ' month/day/year text for the #...# Jet date literals, which BETWEEN treats as inclusive
        ' bounds.
        x1 = Format(cdt1, "MM\/dd\/yyyy")
        x2 = Format(cdt2, "MM\/dd\/yyyy")

        ' Each branch tags its rows with a one-character type1, so within one date the sort puts
        ' money lines first, then journal, voucher, mjournal and footer. The footer branch
        ' supplies 0 for paid and padjustment and its remarks as narration, so its columns line up
        ' for UNION ALL.
        selqrystring1 = "select '1' as Type1, " & _
                        "moneydetail.mno," & _
                        "moneydetail.mdate," & _
                        "moneydetail.acctype," & _
                        "moneydetail.pcode," & _
                        "moneydetail.dramount," & _
                        "moneydetail.cramount," & _
                        "moneydetail.paid,moneydetail.padjustment,moneydetail.type,[money].narration,party.pname from " & _
                        "(moneydetail left join [money] on moneydetail.mno = [money].mno)" & _
                        "Left join party on moneydetail.pcode = party.pcode" & _
                        "  where moneydetail.pcode = " & LTrim(Str(partycode)) & _
                        " and (moneydetail.mdate between #" & x1 & _
                        "# and #" & x2 & "#) "

        '-------------------------------------------------------
        selqrystring2 = "select '3' as Type1, " & _
                        "voucherdetail.mno," & _
                        "voucherdetail.mdate," & _
                        "voucherdetail.acctype," & _
                        "voucherdetail.pcode," & _
                        "voucherdetail.dramount," & _
                        "voucherdetail.cramount," & _
                        "voucherdetail.paid,voucherdetail.padjustment,voucherdetail.type,voucher.narration,party.pname from " & _
                        "(voucherdetail left join [voucher] on voucherdetail.mno = [voucher].mno)" & _
                        "Left join party on voucherdetail.pcode = party.pcode" & _
                        " where voucherdetail.pcode = " & LTrim(Str(partycode)) & _
                        " and (voucherdetail.mdate between #" & x1 & _
                        "# and #" & x2 & "#) "

        '--------------------------------------------------------------
        selqrystring3 = "select '2' as type1, " & _
                        "journaldetail.mno," & _
                        "journaldetail.mdate," & _
                        "journaldetail.acctype," & _
                        "journaldetail.pcode," & _
                        "journaldetail.dramount," & _
                        "journaldetail.cramount," & _
                        "journaldetail.paid,journaldetail.padjustment,journaldetail.type,journal.narration,party.pname from " & _
                        "(journaldetail left join [journal] on journaldetail.mno = [journal].mno)" & _
                        "Left join party on journaldetail.pcode = party.pcode" & _
                        " where journaldetail.pcode = " & LTrim(Str(partycode)) & _
                        " and (journaldetail.mdate between #" & x1 & _
                        "# and #" & x2 & "#) "

        '----------------------------------------------------------------
        selqrystring4 = "select '5' as type1, " & _
                        "footerdetail.mno," & _
                        "footerdetail.mdate," & _
                        "footerdetail.acctype," & _
                        "footerdetail.pcode," & _
                        "footerdetail.dramount," & _
                        "footerdetail.cramount,0 AS paid,0 AS padjustment,footerdetail.type,footerdetail.remarks as narration,party.pname from footerdetail " & _
                        "LEFT JOIN party ON party.pcode=Footerdetail.pcode " & _
                        "where footerdetail.pcode = " & LTrim(Str(partycode)) & _
                        " and (footerdetail.mdate between #" & x1 & _
                        "# and #" & x2 & "#) "

        '----------------------------------------------------------------
        selqrystring5 = "select '4' as type1, " & _
                        "mjournaldetail.mno," & _
                        "mjournaldetail.mdate," & _
                        "mjournaldetail.acctype," & _
                        "mjournaldetail.pcode," & _
                        "mjournaldetail.dramount," & _
                        "mjournaldetail.cramount," & _
                        "mjournaldetail.paid,mjournaldetail.padjustment,mjournaldetail.type,mjournal.narration,party.pname from " & _
                        "(mjournaldetail left join [mjournal] on mjournaldetail.mno = [mjournal].mno) " & _
                        "LEFT JOIN party ON Mjournaldetail.pcode=party.pcode " & _
                        "where mjournaldetail.pcode = " & LTrim(Str(partycode)) & _
                        " and (mjournaldetail.mdate between #" & x1 & _
                        "# and #" & x2 & "#) "


        '---------------------------------------------------------------------------
        If k = 1 Then
            ' Here only the other four tables feed the itemised lines; the grouped money lines are
            ' added after the loop.
            selqrystring = selqrystring2 & " Union All " & selqrystring3 & " Union All " & selqrystring4 & " Union All " & selqrystring5 & " Order by MDATE,type1"
        Else
            selqrystring = selqrystring1 & " Union All " & selqrystring2 & " Union All " & selqrystring3 & " Union All " & selqrystring4 & " Union All " & selqrystring5 & " Order by MDATE,type1"
        End If

        '--------------------------------------------------------------
        dt.Clear()

        da = New OleDbDataAdapter(selqrystring, cn)
        da.Fill(dt)
        da.Dispose()
        '-----------------------------------------------------------------------------------------------------------------

        '-----------------------------
        rowno = 0
        prevcode = 0
        lng = 1
        acty = 0
        Dim pdrt As Object
        Dim pcrt As Object
        Dim pdrtt As Object
        Dim pcrtt As Object
        Dim tdrt As Object
        Dim tcrt As Object
        ' pdrtt and pcrtt sum every debit and credit for the Total row. tdrt and tcrt sum one
        ' day's debits and credits for the Day Total rows and are reset once written.
        pcrtt = 0
        pdrtt = 0
        pcrt = 0
        lng = 2
        pdrt = 0
        ' pdrt is the running balance, where a positive value means debit. Credits lower it and
        ' debits raise it: from 500 opening, a credit of 200 shows 300.00 Dr., and a further
        ' credit of 400 shows 100.00 Cr.
        pdrt = ReturnBalance(partycode, RestoreFrom, constring)
        dr2 = dt2.NewRow()
        dr2(1) = "Op. Bal."
        ' The opening row uses ' Dr' or ' Cr' without the period used on later rows, and a zero
        ' balance counts as Dr.
        If pdrt >= 0 Then
            dr2(6) = Format(Val(pdrt), "########0.00") & " Dr"
        ElseIf pdrt < 0 Then
            dr2(6) = Format(Val(pdrt * -1), "########0.00") & " Cr"
        End If
        dt2.Rows.Add(dr2)
        '------------------------------------
        lng = 2
        nrows = 0
        ' If the union returns no lines, the loop does not run and dt2 holds only the blank,
        ' opening and total rows, none of which reach temp3.
        nrows = dt.Rows.Count
        For lng = 0 To nrows - 1
            Dim pmvnamt As Object = " "
            Dim sti As Object = " "

            ' sti prefixes the voucher number with the line's type code, so type VHR with mno 12
            ' is shown as VHR-12.
            sti = (dt.Rows(lng)("type") & "-")

            ' The type code chooses which detail table is searched for the other side of the same
            ' voucher.
            If dt.Rows(lng)("type") = "MRT" Then
                pmvnamt = "moneydetail"
            End If

            If dt.Rows(lng)("type") = "VHR" Then
                pmvnamt = "voucherdetail"
            End If

            If dt.Rows(lng)("type") = "JRL" Then
                pmvnamt = "journaldetail"
            End If

            If dt.Rows(lng)("type") = "ADL" Then
                pmvnamt = "mjournaldetail"
            End If

            pflag = 0
            pflag = 1
            itm = LTrim(dt.Rows(lng)("mno"))


            ' For a credit line, the counterpart is looked up among the Dr lines that share its
            ' mno in the same detail table. Only the first match, row 0 of dt1, supplies the
            ' particulars and pcode.
            If dt.Rows(lng)("acctype") = "Cr" Then

                selqrystring = "select " & pmvnamt & ".pcode,party.pname from " & pmvnamt & " left join party on " & pmvnamt & ".pcode = party.pcode  where mno = ? and acctype = 'Dr' "

                da = New OleDbDataAdapter(selqrystring, cn)
                ' OleDb binds ? placeholders by position, so the name given here plays no part in
                ' matching; this single parameter fills the one ?.
                da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(dt.Rows(lng)("mno")))

                da.Fill(dt1)
                da.Dispose()

                pcrtt = pcrtt + dt.Rows(lng)("cramount")
                tcrt = tcrt + dt.Rows(lng)("cramount")
                pdrt = pdrt - dt.Rows(lng)("cramount")

                If j = 1 Then
                    dr2 = dt2.NewRow()
                    ' Displayed dates use day/month/year, unlike the month/day/year text used in
                    ' the SQL.
                    dr2(0) = Format(dt.Rows(lng)("mdate"), "dd/MM/yy")
                    dr2(2) = sti & LTrim(dt.Rows(lng)("mno"))
                    dr2(3) = dt.Rows(lng)("narration")
                    dr2(1) = dt1.Rows(0)("pname")
                    dr2(7) = dt1.Rows(0)("pcode")
                    dr2(4) = " "
                    dr2(5) = Format(Val(dt.Rows(lng)("cramount")), "########0.00")
                    If pdrt >= 0 Then
                        dr2(6) = Format(Val(pdrt), "########0.00") & " Dr."
                    ElseIf pdrt < 0 Then
                        dr2(6) = Format(Val(pdrt * -1), "########0.00") & " Cr."
                    End If
                    dt2.Rows.Add(dr2)
                End If


                ' dt1 is cleared after each lookup because Fill appends rows. Without this, row 0
                ' on the next line would still be an earlier line's counterpart.
                dt1.Clear()
            ElseIf dt.Rows(lng)("acctype") = "Dr" Then


                ' This mirrors the credit branch. A debit line takes its counterpart from the Cr
                ' lines of the same voucher, adds to the debit totals, raises the balance and is
                ' itemised only when i = 1.
                selqrystring6 = "select " & pmvnamt & ".pcode,party.pname from " & pmvnamt & " left join party on " & pmvnamt & ".pcode = party.pcode where mno = ? and acctype = 'Cr' "

                da = New OleDbDataAdapter(selqrystring6, cn)
                da.SelectCommand.Parameters.AddWithValue("@mno", itm)

                da.Fill(dt1)
                da.Dispose()
                pdrtt = pdrtt + dt.Rows(lng)("dramount")
                tdrt = tdrt + dt.Rows(lng)("dramount")
                pdrt = pdrt + dt.Rows(lng)("dramount")
                If i = 1 Then
                    dr2 = dt2.NewRow()
                    dr2(0) = Format(dt.Rows(lng)("mdate"), "dd/MM/yy")
                    dr2(2) = sti & LTrim(dt.Rows(lng)("mno"))
                    dr2(3) = dt.Rows(lng)("narration")
                    dr2(1) = dt1.Rows(0)("pname")
                    dr2(7) = dt1.Rows(0)("pcode")
                    dr2(5) = " "
                    dr2(4) = Format(Val(dt.Rows(lng)("dramount")), "########0.00")
                    If pdrt >= 0 Then
                        dr2(6) = Format(Val(pdrt), "########0.00") & " Dr."
                    ElseIf pdrt < 0 Then
                        dr2(6) = Format(Val(pdrt * -1), "########0.00") & " Cr."
                    End If
                    dt2.Rows.Add(dr2)
                End If

                dt1.Clear()
            End If

            ' acty is the index of the next row, or of the current row on the last one, so the
            ' date comparison below never reads past the end. The last row triggers its totals
            ' through the lng check instead.
            If lng < dt.Rows.Count - 1 Then
                acty = lng + 1
            Else
                acty = lng
            End If
            ' Like the debit check below, a credit day total is written only when tcrt > 0 and
            ' the date changes or this is the last row.
            If j = 0 And tcrt > 0 And (dt.Rows(lng)("MDATE") <> dt.Rows(acty)("MDATE") Or lng = dt.Rows.Count - 1) Then
                ' For one date, the credit Day Total row is added before the debit one, and both
                ' carry pcode 0.
                dr2 = dt2.NewRow()
                dr2(0) = Format(dt.Rows(lng)("MDATE"), "dd/MM/yy")
                dr2(1) = "Day Total "
                dr2(7) = 0
                dr2(5) = Format(tcrt, "########0.00")
                If pdrt >= 0 Then
                    dr2(6) = Format(Val(pdrt), "########0.00") & " Dr."
                ElseIf pdrt < 0 Then
                    dr2(6) = Format(Val(pdrt * -1), "########0.00") & " Cr."
                End If
                tcrt = 0
                dt2.Rows.Add(dr2)
            End If

            '----------------------------------------------------------
            If i = 0 And tdrt > 0 And (dt.Rows(lng)("MDATE") <> dt.Rows(acty)("MDATE") Or lng = dt.Rows.Count - 1) Then
                ' When debits are folded (i = 0), one row per date gets the day's debit sum in the
                ' DEBIT column and the balance after that date's last line. For example, debits of
                ' 100 and 50 on one date give Day Total 150.00.
                dr2 = dt2.NewRow()
                dr2(0) = Format(dt.Rows(lng)("MDATE"), "dd/MM/yy")
                dr2(1) = "Day Total "
                dr2(7) = 0
                dr2(4) = Format(Val(tdrt), "########0.00")
                If pdrt >= 0 Then
                    dr2(6) = Format(Val(pdrt), "########0.00") & " Dr."
                ElseIf pdrt < 0 Then
                    dr2(6) = Format(Val(pdrt * -1), "########0.00") & " Cr."
                End If
                tdrt = 0
                dt2.Rows.Add(dr2)
            End If

        Next

        '------------------------------------------------------------------------------------------------------------------
        dt3 = New DataTable
        ' The grouped money rows are appended after every itemised line, not merged by date. Each
        ' row covers one date, side and party, shows both its debit and credit sums, and moves the
        ' balance by their difference; for example, a group with 300 debit and 0 credit raises the
        ' balance by 300.
        If k = 1 Then
            selqrystring1 = "select " & "moneydetail.mdate," & "moneydetail.acctype," & _
                            "moneydetail.pcode," & "sum(moneydetail.dramount) as dramt," & _
                            "sum(moneydetail.cramount) as cramt," & "sum(moneydetail.paid) as paidamt, " & _
                            "sum(moneydetail.padjustment) as padj,party.pname from " & _
                            "(moneydetail left join [money] on moneydetail.mno = [money].mno)" & _
                            "Left join party on moneydetail.pcode = party.pcode" & _
                            "  where moneydetail.pcode = " & LTrim(Str(partycode)) & _
                            " and (moneydetail.mdate between #" & x1 & _
                            "# and #" & x2 & "#) group by moneydetail.mdate,moneydetail.acctype,moneydetail.pcode,party.pname " & _
                            "order by moneydetail.mdate"

            da = New OleDbDataAdapter(selqrystring1, cn)
            dt3 = New DataTable
            da.Fill(dt3)
            St = ""
            For lng1 As Integer = 0 To dt3.Rows.Count - 1
                lng = lng + 1

                dr2 = dt2.NewRow
                dr2(0) = Format(dt3.Rows(lng1)("mdate"), "dd/MM/yy")
                dr2(1) = dt3.Rows(lng1)("pname")
                dr2(7) = dt3.Rows(lng1)("pcode")
                dr2(5) = Format(Val(dt3.Rows(lng1)("cramt")), "########0.00")
                dr2(4) = Format(Val(dt3.Rows(lng1)("dramt")), "########0.00")
                pdrt = pdrt + dt3.Rows(lng1)("dramt") - dt3.Rows(lng1)("cramt")
                pdrtt = pdrtt + dt3.Rows(lng1)("dramt")
                pcrtt = pcrtt + dt3.Rows(lng1)("cramt")

                If pdrt >= 0 Then
                    dr2(6) = Format(Val(pdrt), "########0.00") & " Dr."
                ElseIf pdrt < 0 Then
                    dr2(6) = Format(Val(pdrt * -1), "########0.00") & " Cr."
                End If
                dt2.Rows.Add(dr2)

            Next
        End If
        '------------------------------------------------------------------
        dr2 = dt2.NewRow
        ' The Total row holds the period's debit and credit sums and the closing balance. Because
        ' it is last in dt2, it supplies the totals copied onto every temp3 row.
        dr2(1) = "Total :"
        dr2(4) = Format(Val(pdrtt), "0.00")
        dr2(5) = Format(Val(pcrtt), "0.00")
        If pdrt >= 0 Then
            dr2(6) = Format(Val(pdrt), "0.00") & " Dr."
        ElseIf pdrt < 0 Then
            dr2(6) = Format(Val(pdrt * -1), "0.00") & " Cr."
        End If
        dt2.Rows.Add(dr2)
        ' temp3 was emptied at the start, so this Fill mainly gives dt3 the temp3 columns, and the
        ' command builder derives from this select the insert command that Update needs. If k = 1,
        ' dt3 still holds the grouped rows, but Fill marked them unchanged, so Update inserts only
        ' the rows added below.
        da = New OleDbDataAdapter("select * from temp3", cn)
        cmdbuild = New OleDbCommandBuilder(da)
        da.Fill(dt3)
        lastrow = 0
        lastrow = dt2.Rows.Count - 1
        ' Index 0 (blank), index 1 (opening balance) and the last index (total) are skipped. With
        ' five rows in dt2, only indices 2 and 3 are copied. rate keeps each row's dt2 position,
        ' so the cash-book order can be rebuilt from temp3.
        For lng = 2 To dt2.Rows.Count - 2

            dr3 = dt3.NewRow()
            dr3("AdjBillDate") = dt2.Rows(lng)("date")
            dr3("string5") = dt2.Rows(lng)("Particular").ToString
            dr3("AdjBillno") = dt2.Rows(lng)("no").ToString
            dr3("string1") = dt2.Rows(lng)("Narration").ToString
            dr3("string2") = dt2.Rows(lng)("debit").ToString
            dr3("string3") = dt2.Rows(lng)("credit").ToString
            dr3("string4") = dt2.Rows(lng)("Balance").ToString
            dr3("rate") = lng
            ' Every temp3 row repeats the period totals, the opening balance text from row 1 and
            ' the closing balance from the total row.
            dr3("double1") = dt2.Rows(lastrow)("debit")
            dr3("double2") = dt2.Rows(lastrow)("credit")
            dr3("curbal") = dt2.Rows(1)("Balance")
            dr3("AdjBalance") = dt2.Rows(lastrow)("Balance").ToString
            dr3("pcode") = dt2.Rows(lng)("pcode")
            dt3.Rows.Add(dr3)

        Next
        ' Nothing reaches temp3 until this call, which inserts the rows added in the loop above.
        da.Update(dt3)
        '------------------------------------------------------------------
        Call SK_FrmCusparty.Close()
        ' Both connections are opened at the start and closed here, or before an early return.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        ' For an ADODB connection, State 1 means the connection is open.
        If cn1.State = 1 Then
            cn1.Close()
        End If
        '------------------------------------------------------------------

    End Sub

End Class
