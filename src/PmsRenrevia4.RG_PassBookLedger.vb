' Builds a passbook-style ledger for one party between two dates and writes it into the temp3
' table for reporting. It reads the party row and an opening balance from ReturnBalance, then
' pulls sale, credit, debit, transfer, money, voucher, journal, mjournal, purchase, transfer-in
' and footer entries for the party in one UNION ALL query. Each fetched entry becomes a row in the
' in-memory table newtbl, with a contra-party description, a debit or credit amount, and a running
' balance carried in qw. Finally the rows of newtbl after the optional two header rows are
' inserted into temp3, which is emptied at the start of the method.
Imports System.Math
Imports ADODB
Partial Public Class PmsRenrevia4
    Public Sub RG_PassBookLedger(ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal PC As Long, ByVal pname As String)
        ' With this in force, any statement that raises an error is skipped and execution
        ' continues with the next one, so a failed query or a missing row leaves fields blank
        ' instead of ending the report.
        On Error Resume Next
        Dim cerrorlog As New clsPmsErrorLog
        Dim cnstr = constring
        Dim cnpb As New OleDb.OleDbConnection
        cnpb.ConnectionString = constring
        ' cnpb is the OleDb connection used for every query and for the final temp3 insert; it
        ' stays open until the last line of the method.
        cnpb.Open()

        Dim newtbl As New DataTable
        Dim newtblr As DataRow

        Dim strmno, t3 As String
        Dim stra As Object
        Dim pview As New DataTable
        Dim newvar As String
        Dim ct As Integer
        Dim tbl1 As New DataTable
        Dim tbl11 As New DataTable
        Dim tbl12 As New DataTable
        Dim da As New OleDb.OleDbDataAdapter
        Dim mview As New DataTable
        Dim tview As New DataTable
        Dim mview1 As New DataTable
        Dim dtbl1 As DataTable
        Dim dtbl2 As New DataTable
        Dim tbl13 As New DataTable

        stra = "SELECT * FROM PARAMETER"
        da = New OleDb.OleDbDataAdapter(stra, cnpb)
        da.Fill(tbl13)
        da.Dispose()

        'Set New Accountdb
        Dim cnac As New ADODB.Connection
        ' A separate ADODB connection on the same connection string is used only to clear temp3,
        ' and it is closed again after the opening balance is read.
        cnac.Open(cnstr)

        ' Dates are written as MM/dd/yyyy with escaped slashes so they fit inside Access-style
        ' #...# date literals whatever the current culture; the fifth of March becomes 03/05
        ' followed by the four-digit year.
        Dim st1 As Object = Format(cdt1, "MM\/dd\/yyyy")
        Dim st2 As Object = Format(cdt2, "MM\/dd\/yyyy")
        ' temp3 is emptied before anything is built, so the inserts at the end add this party's
        ' ledger to an empty table.
        cnac.Execute("delete * from temp3")
        ' Column order matters: the header row writes the party name by index 1, which is
        ' Particulars.
        newtbl.Columns.Add("Date")
        newtbl.Columns.Add("Particulars")
        newtbl.Columns.Add("No")
        newtbl.Columns.Add("DebitAmt")
        newtbl.Columns.Add("CreditAmt")
        newtbl.Columns.Add("Balance")
        newtbl.Columns.Add("Naration")
        newtbl.Columns.Add("Adjustment")
        newtbl.Columns.Add("DD/CHDetails")

        Dim tblG As New DataTable
        Dim pct As New DataTable
        Dim pcnt As Integer

        pcnt = 0
        ' Only the first returned party row is read, for its ACCOUNTTYPE, when deciding whether
        ' the header rows are written.
        stra = "SELECT party.* FROM party WHERE party.pcode =" & PC & ""
        tblG.Clear()
        da = New OleDb.OleDbDataAdapter(stra, cnpb)
        da.Fill(tblG)
        da.Dispose()

        Dim qw As Double
        ' qw starts as the balance returned for the party at cdt1 and then moves with each entry:
        ' debits add and credits subtract, so a positive value means Dr and a negative one means
        ' Cr.
        qw = ReturnBalance(PC, cdt1, constring)

        cnac.Close()

        Dim tot As Object
        tot = 0

        ' Every branch of the union returns the same sixteen columns in the same order, which
        ' UNION ALL requires; type1 is a text tag from 1 to 11, and type is the prefix shown in
        ' the No column. PC is inserted as text through Str, and LTrim removes the leading space
        ' Str gives positive numbers.
        stra = "select '1' as Type1, 'SALE-' AS type, sale.invno as mno, sale.gross as dramount, sale.gross as cramount,'Dr' as acctype,sale.invdate as mdate,'' as mop, sale.remarks as narration,invdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, invdate as cleardate,party.pname,sale.pcode from sale left join party on sale.pcode = party.pcode where invdate between #" & st1 & "#" & " and " & "#" & st2 & "# and sale.pcode = " & LTrim(Str(PC)) & " "
        tot = 0
        Dim tot1 As Object = 0
        ' Credit, debit, transfer-out and transfer-in documents are included only when
        ' postinginaccount is 1; sales and purchases have no such filter.
        Dim stry As Object = "select '3' as Type1, 'CDT-' AS type, credit.creditno as mno, credit.gross as dramount, credit.gross as cramount,'Cr' as acctype,credit.creditdate as mdate,'' as mop, credit.remarks as narration,creditdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, creditdate as cleardate,party.pname,credit.pcode from credit left join party on credit.pcode = party.pcode where creditdate between #" & st1 & "#" & " and " & "#" & st2 & "# and credit.pcode = " & LTrim(Str(PC)) & " and postinginaccount=1"
        Dim stry1 As Object = 0
        Dim stry2 As Object = "select '6' as Type1, 'DBT-' AS type, debit.creditno as mno, debit.gross as dramount, debit.gross as cramount,'Dr' as acctype,debit.creditdate as mdate,' ' as mop, debit.remarks as narration,creditdate as mopdate,'' as mopno,'' as mopbank,'' as moppay,creditdate as cleardate,party.pname,debit.pcode from debit left join party on debit.pcode = party.pcode where creditdate between #" & st1 & "#" & " and " & "#" & st2 & "# and debit.pcode = " & LTrim(Str(PC)) & " and postinginaccount=1 "
        Dim strt1 As Object = 0
        Dim strt2 As Object = "select '2' as Type1, 'TOUT-' AS type, transferout.invno as mno, transferout.gross as dramount, transferout.gross as cramount,'Dr' as acctype,transferout.invdate as mdate,'' as mop, transferout.remarks as narration,invdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, invdate as cleardate,party.pname,transferout.pcode from transferout left join party on transferout.pcode = party.pcode where invdate between #" & st1 & "#" & " and " & "#" & st2 & "# and transferout.pcode = " & LTrim(Str(PC)) & " and postinginaccount=1 "
        Dim str1 As Object = 0
        ' The money, voucher, journal and mjournal branches return one row per detail line for the
        ' party. They take the account side from the detail's acctype and the payment fields from
        ' the header table joined on mno.
        Dim str2 As Object = "select '7' as type1, 'MRT-' as type, moneydetail.mno,moneydetail.dramount,moneydetail.cramount,moneydetail.acctype,moneydetail.mdate,[money].mop,[money].narration, [money].mopdate,[money].mopno,[money].mopbank,[money].moppay, [money].cleardate,party.pname,party.pcode from (moneydetail inner join [money] on moneydetail.mno =[money].mno) left join party on moneydetail.pcode = party.pcode where moneydetail.mdate between #" & st1 & "# and  #" & st2 & "# and moneydetail.pcode = " & LTrim(Str(PC)) & ""
        Dim str3 As Object = 0
        Dim str4 As Object = "select '9' as type1, 'VHR-' as type, voucherdetail.mno,voucherdetail.dramount,voucherdetail.cramount,voucherdetail.acctype,voucherdetail.mdate,voucher.mop,voucher.narration, voucher.mopdate,voucher.mopno,voucher.mopbank,voucher.moppay,voucher.cleardate,party.pname,party.pcode from (voucherdetail inner join voucher on voucherdetail.mno =voucher.mno) left join party on voucherdetail.pcode = party.pcode where voucherdetail.mdate between #" & st1 & "# and #" & st2 & "# and voucherdetail.pcode = " & LTrim(Str(PC)) & ""
        Dim strj As Object = 0
        Dim strj1 As Object = "select '8' as type1, 'JRL-' as type, journaldetail.mno,journaldetail.dramount,journaldetail.cramount,journaldetail.acctype,journaldetail.mdate,journal.mop,journal.narration, journal.mopdate,journal.mopno,journal.mopbank,journal.moppay, journal.cleardate,party.pname,party.pcode from (journaldetail inner join journal on journaldetail.mno =journal.mno) left join party on journaldetail.pcode = party.pcode where journaldetail.mdate between #" & st1 & "# and #" & st2 & "# and journaldetail.pcode = " & LTrim(Str(PC)) & ""
        Dim strj11 As Object = "select '10' as type1, 'ADL-' as type, mjournaldetail.mno,mjournaldetail.dramount,mjournaldetail.cramount,mjournaldetail.acctype,mjournaldetail.mdate,mjournal.mop,mjournal.narration, mjournal.mopdate,mjournal.mopno,mjournal.mopbank,mjournal.moppay, mjournal.cleardate,party.pname,party.pcode from (mjournaldetail inner join mjournal on mjournaldetail.mno =mjournal.mno) left join party on mjournaldetail.pcode = party.pcode where mjournaldetail.mdate between #" & st1 & "# and #" & st2 & "# and mjournaldetail.pcode = " & LTrim(Str(PC)) & ""
        Dim strp1 As Object = 0
        ' Purchases and transfers in are credits, and the amount posted is invamt, because
        ' cramount is taken from invamt while dramount holds gross.
        Dim strp As Object = "select '4' as Type1, 'PUR-' AS type, purchase.sno as mno, purchase.gross as dramount, purchase.invamt as cramount,'Cr' as acctype,purchase.sdate as mdate,'' as mop, purchase.remarks as narration,sdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, sdate as cleardate,party.pname,purchase.pcode from purchase left join party on purchase.pcode = party.pcode where sdate between #" & st1 & "#" & " and " & "#" & st2 & "# and purchase.pcode = " & LTrim(Str(PC)) & "  "
        Dim stri1 As Object = 0
        Dim stri As Object = "select '5' as Type1, 'TIN-' AS type, transferin.sno as mno, transferin.gross as dramount, transferin.invamt as cramount,'Cr' as acctype,transferin.sdate as mdate,'' as mop, transferin.remarks as narration,sdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, sdate as cleardate,party.pname,transferin.pcode from transferin left join party on transferin.pcode = party.pcode where sdate between  #" & st1 & "#  and #" & st2 & "# and transferin.pcode = " & LTrim(Str(PC)) & " and postinginaccount=1 "
        ' Footer lines use an inner join, so a footer row whose pcode has no party row is dropped,
        ' unlike the left-joined branches.
        Dim stro1 As Object = "select '11' as type1, 'foot-' as type, footerdetail.mno,footerdetail.dramount,footerdetail.cramount,footerdetail.acctype,footerdetail.mdate,'' as mop,'' as narration, '' as mopdate,'' as mopno,'' as mopbank,'' as moppay, '' as cleardate,party.pname,party.pcode from footerdetail inner join party  on footerdetail.pcode =party.pcode where footerdetail.mdate between #" & st1 & "# and #" & st2 & "# and footerdetail.pcode = " & LTrim(Str(PC)) & ""


        ' UNION ALL keeps rows that are identical across every column. Rows are sorted by date, then
        ' type1. Type1 is text, so on the same date '10' and '11' sort between '1' and '2'.
        stra = "" & stra & " Union All " & stry & " Union All " & stry2 & " Union All " & strt2 & "Union All " & str2 & " union all " & str4 & " Union All " & strj1 & " Union All " & strj11 & " Union All " & strp & " Union All " & stri & " union all " & stro1 & " order by mdate, type1,type "
        mview.Clear()
        da = New OleDb.OleDbDataAdapter(stra, cnpb)
        da.Fill(mview)
        da.Dispose()

        Dim strchk As String
        Dim m As Object = 10
        Dim t1 As String
        Dim t2 As String
        Dim hdr As Integer = 0


        ' Parties with ACCOUNTTYPE 12, 13 or 20, and party codes 4, 8, 9 and 10, get no name or
        ' opening-balance rows. hdr then stays 0, so the temp3 copy starts at row 0 and leaves
        ' curbal unset.
        If (tblG.Rows(0).Item("ACCOUNTTYPE") = 12 Or tblG.Rows(0).Item("ACCOUNTTYPE") = 13 Or tblG.Rows(0).Item("ACCOUNTTYPE") = 20 Or PC = 8 Or PC = 9 Or PC = 10 Or PC = 4) Then
        Else
            hdr = 2
            newtblr = newtbl.NewRow
            newtblr(1) = pname
            newtbl.Rows.Add(newtblr)

            newtblr = newtbl.NewRow
            newtblr("Particulars") = "Op. Bal. :"
            ' A zero opening balance shows as Dr here, while the running balance below shows zero
            ' as Cr. For example, a qw of -150.5 is shown as 150.50 Cr.
            If qw >= 0 Then
                newtblr("Balance") = Format(Val(qw), "#########0.00") + " Dr."
            ElseIf qw < 0 Then
                newtblr("Balance") = Format(Val(qw * -1), "########0.00") + " Cr."
            End If
            newtbl.Rows.Add(newtblr)


        End If


        Dim vdt As Object
        vdt = cdt1
        tot1 = 0
        Dim q As Object
        Dim i1 As Integer
        i1 = 0
        Dim k As Object = 2
        Dim tblff As DataTable = Nothing
        t1 = " "
        t2 = " "
        t3 = " "
        Dim i As Integer
        i = 0

        ' One newtbl row is produced for each fetched entry, in the query's date and type order,
        ' so the balance column is a running balance in that order.
        While (i < mview.Rows.Count)
            dtbl1 = mview
            tbl12.Clear()
            ' Each type sets t1 to the detail table used for the contra-party lookup, t2 to the
            ' prefix shown in No, and q to the tag. For ADL- and foot- entries t2 is empty.
            If dtbl1.Rows(i).Item("type") = "MRT-" Then
                tblff = mview1
                t1 = "moneydetail"
                t3 = "[Money]"
                t2 = "MRT-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "JRL-" Then
                t1 = "journaldetail"
                t3 = "Journal"
                t2 = "JRL-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "VHR-" Then
                tblff = tview
                t1 = "voucherdetail"
                t3 = "Voucher"
                t2 = "VHR-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "foot-" Then
                tblff = Nothing
                t1 = "footerdetail"
                t3 = ""
                t2 = ""
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "ADL-" Then
                tblff = Nothing
                t1 = "mjournaldetail"
                t3 = "Mjournal"
                t2 = ""
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "SALE-" Then
                tblff = Nothing
                t1 = "saledetail"
                t3 = "sale"
                t2 = "SALE-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "TOUT-" Then
                tblff = Nothing
                t1 = "transferoutdetail"
                t3 = "transferout"
                t2 = "TOUT-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "CDT-" Then
                tblff = Nothing
                t1 = "creditdetail"
                t3 = "credit"
                t2 = "CDT-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "DBT-" Then
                tblff = Nothing
                t1 = "debitdetail"
                t3 = "debit"
                t2 = "DBT-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "PUR-" Then
                tblff = Nothing
                t1 = "purchasedetail"
                t3 = "purchase"
                t2 = "PUR-"
                q = dtbl1.Rows(i).Item("type1")
            ElseIf dtbl1.Rows(i).Item("type") = "TIN-" Then
                tblff = Nothing
                t1 = "transferindetail"
                t3 = "transferin"
                t2 = "TIN-"
                q = dtbl1.Rows(i).Item("type1")
            End If

            If dtbl1.Rows(i).Item("pcode") = PC Then
                newtblr = newtbl.NewRow
                newtblr("date") = Format(dtbl1.Rows(i).Item("mdate"), "dd/MM/yy")
                ' q holds the text tag, and comparing it with a number converts it, so "11"
                ' matches 11. Footer rows take their prefix from the type column, ADL- rows show
                ' only their number, and a money receipt numbered 42 shows as MRT-42.
                If q <> 11 Then
                    newtblr("no") = t2 + LTrim(dtbl1.Rows(i).Item("mno"))
                Else
                    newtblr("no") = dtbl1.Rows(i).Item("type") & "" & LTrim(dtbl1.Rows(i).Item("mno"))
                End If

                strmno = LTrim(dtbl1.Rows(i).Item("mno"))
                ' acctype is compared in upper case, so dr and Dr both count as debits. A row
                ' whose acctype is neither leaves the amounts and qw unchanged but still gets a
                ' balance and is added.
                If UCase(dtbl1.Rows(i).Item("acctype")) = "DR" Then
                    ' For money, journal, voucher and mjournal entries (tags 7 to 10), the contra
                    ' party is looked up in the same document's Cr lines by mno. tbl12 is cleared
                    ' before each fill, so only the current lookup's rows remain.
                    If q <> 11 And q <> 1 And q <> 2 And q <> 3 And q <> 4 And q <> 5 And q <> 6 Then
                        strchk = "select " + (t1) + ".pcode,party.pname as p2str from " + t1 + " inner join party on " + t1 + ".pcode = party.pcode where mno = ? and acctype = 'Cr'"
                        tbl12.Clear()
                        da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                        da.SelectCommand.Parameters.AddWithValue("?", LTrim(strmno))
                        da.Fill(tbl12)
                        da.Dispose()
                    Else
                        If q = 11 Then
                            ' Footer lines store the party in partycode, and the lookup takes
                            ' lines on the same side: Dr here, Cr in the credit branch.
                            strchk = "select " + (t1) + ".partycode,party.pname as p2str from " + t1 + "  inner join party on " + t1 + ".partycode = party.pcode where mno = ? and acctype = 'Dr' "
                            tbl12.Clear()
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            da.SelectCommand.Parameters.AddWithValue("?", LTrim(strmno))
                            da.Fill(tbl12)
                            da.Dispose()

                        ElseIf q = 1 Or q = 2 Then
                            ' Sales, transfers, credit and debit notes and purchases have no
                            ' detail-based contra party, so a fixed party row is read instead:
                            ' code 3 for tags 1 and 2, code 6 for tags 5 and 6, code 2 for tag 4,
                            ' and code 7 for tag 3.
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 3"
                            tbl12.Clear()
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            da.Fill(tbl12)
                            da.Dispose()
                        ElseIf (q = 5 Or q = 6) Then
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 6"
                            tbl12.Clear()
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            da.Fill(tbl12)
                            da.Dispose()
                        ElseIf q = 4 Then
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 2"
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            tbl12.Clear()
                            da.Fill(tbl12)
                            da.Dispose()
                        ElseIf q = 3 Then
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 7"
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            tbl12.Clear()
                            da.Fill(tbl12)
                            da.Dispose()
                        End If

                    End If
                    ' Sales, transfers out and debit notes read as "To- name (amount)", and other
                    ' debits read as "By name" without the amount. Only the first lookup row is
                    ' used, so a document with several contra lines shows the first one.
                    If q = 1 Or q = 2 Or q = 6 Then
                        newtblr("Particulars") = "To- " & tbl12.Rows(0).Item("p2str") & " (" & Format(Val(dtbl1.Rows(i).Item("dramount")), "########0.00") & ")"
                    Else
                        newtblr("Particulars") = "By " & tbl12.Rows(0).Item("p2str")
                    End If

                    newtblr("DebitAmt") = Format(Val(dtbl1.Rows(i).Item("dramount")), "#########0.00")

                    ' tot and tot1 add up the period's debits and credits separately from qw,
                    ' which also carries the opening balance.
                    qw += Val(dtbl1.Rows(i).Item("dramount"))
                    tot = tot + Val(dtbl1.Rows(i).Item("dramount"))

                ElseIf UCase(dtbl1.Rows(i).Item("acctype")) = "CR" Then
                    ' This mirrors the debit branch, except that the tag 7 to 10 lookup takes the
                    ' document's Dr lines to find who was debited against this party's credit.
                    If q <> 11 And q <> 1 And q <> 2 And q <> 3 And q <> 4 And q <> 5 And q <> 6 Then
                        strchk = "select " + (t1) + ".pcode,party.pname as p2str from " + t1 + " inner join party on " + t1 + ".pcode = party.pcode where mno = ? and acctype = 'Dr' "
                        tbl12.Clear()
                        da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                        da.SelectCommand.Parameters.AddWithValue("?", LTrim(strmno))
                        da.Fill(tbl12)
                        da.Dispose()
                    Else
                        If q = 11 Then
                            strchk = "select " + (t1) + ".partycode,party.pname as p2str from " + t1 + " inner join party on " + t1 + ".partycode = party.pcode where mno = ? and acctype = 'Cr' "
                            tbl12.Clear()
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            da.SelectCommand.Parameters.AddWithValue("?", LTrim(strmno))
                            da.Fill(tbl12)
                            da.Dispose()

                        ElseIf q = 1 Or q = 2 Then
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 3"
                            tbl12.Clear()
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            da.Fill(tbl12)
                            da.Dispose()
                        ElseIf (q = 5 Or q = 6) Then
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 6"
                            tbl12.Clear()
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            da.Fill(tbl12)
                            da.Dispose()
                        ElseIf q = 4 Then
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 2"
                            tbl12.Clear()
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            da.Fill(tbl12)
                            da.Dispose()
                        ElseIf q = 3 Then
                            strchk = "select party.pcode,party.pname as p2str from  party where pcode = 7"
                            da = New OleDb.OleDbDataAdapter(strchk, cnpb)
                            tbl12.Clear()
                            da.Fill(tbl12)
                            da.Dispose()
                        End If

                    End If

                    ' Only this branch guards against an empty lookup, leaving Particulars blank.
                    ' Credit notes, purchases and transfers in (tags 3, 4 and 5) append the raw,
                    ' unformatted cramount in parentheses.
                    If tbl12.Rows.Count > 0 Then
                        If q = 4 Or q = 5 Or q = 3 Then
                            newtblr("Particulars") = "By- " & tbl12.Rows(0).Item("p2str") & "(" & dtbl1.Rows(i).Item("cramount") & ")"
                        Else
                            newtblr("Particulars") = "By- " & tbl12.Rows(0).Item("p2str")
                        End If
                    End If
                    If dtbl1.Rows.Count > 0 Then
                        newtblr("CreditAmt") = Format(Val(dtbl1.Rows(i).Item("cramount")), "########0.00")
                    End If
                    tot1 = tot1 + Val(dtbl1.Rows(i).Item("cramount"))
                    ' Worked trace: an opening qw of 1000 plus a sale of 250 gives 1250, shown as
                    ' 1250.00 Dr.; a receipt of 1500 then gives -250, shown as 250.00 Cr.
                    qw -= Val(dtbl1.Rows(i).Item("cramount"))

                End If

                ' Only strictly positive balances are Dr; zero and negative balances are shown as
                ' Cr with the sign removed.
                If (qw > 0) Then
                    newtblr("Balance") = Format(Val(qw), "########0.00") + " Dr."
                Else
                    newtblr("Balance") = Format(Val(qw * -1), "########0.00") + " Cr."
                End If

                ' Footer lines return an empty narration column, so it is not copied for them.
                If q <> 11 Then
                    newtblr("Naration") = dtbl1.Rows(i).Item("narration")

                End If
            Else
                newtblr("Naration") = dtbl1.Rows(i).Item("narration")
            End If

            Dim vch As String
            vch = ""
            ' A mode of payment of C leaves the cheque detail empty; any other mode, including the
            ' empty text the document branches return, copies mopno.
            If dtbl1.Rows(i).Item("mop").ToString = "C" Then
            Else
                vch = dtbl1.Rows(i).Item("mopno").ToString
            End If
            newtblr("DD/CHDetails") = vch

            If (ct > 0) Then
                newvar += ")"
                newtblr("Adjustment") = newvar
            End If
            ' Each row is added only after all its fields are set, so newtbl keeps mview's sorted
            ' order.
            newtbl.Rows.Add(newtblr)
            tbl12.Dispose()
            k += 1
            i += 1
        End While


        ' NEW POINTER
        Dim tbl5 As New DataTable
        ' Selecting from temp3 gives tbl5 the table's columns, and the CommandBuilder uses that
        ' select to generate the INSERT that Update runs.
        da = New OleDb.OleDbDataAdapter("select * from temp3", cnpb)
        Dim cb As New OleDb.OleDbCommandBuilder(da)
        da.Fill(tbl5)
        Dim r As DataRow
        ' When rows 0 and 1 hold the party name and opening balance, entries start at row 2, and
        ' every temp3 row repeats that name and balance.
        For k = hdr To newtbl.Rows.Count - 1
            r = tbl5.NewRow
            r.Item("pname") = pname
            ' curbal repeats the formatted opening balance text, for example 1000.00 Dr., on every
            ' row.
            If hdr = 2 Then r.Item("curbal") = newtbl.Rows(1).Item("Balance")
            r.Item("AdjBillno") = newtbl.Rows(k).Item("no").ToString()
            r.Item("AdjBillDate") = newtbl.Rows(k).Item("date")
            r.Item("string1") = newtbl.Rows(k).Item("Particulars").ToString()
            r.Item("AdjBillGross") = newtbl.Rows(k).Item("DebitAmt")
            r.Item("AdjAmt") = newtbl.Rows(k).Item("CreditAmt")
            r.Item("AdjBalance") = newtbl.Rows(k).Item("Balance").ToString()
            ' Text fields are cut to their first 250 characters with Mid before insertion; shorter
            ' values pass through unchanged.
            r.Item("string3") = Mid(newtbl.Rows(k).Item("Naration").ToString(), 1, 250)
            r.Item("string4") = Mid(newtbl.Rows(k).Item("Adjustment").ToString(), 1, 250)
            r.Item("string5") = Mid(newtbl.Rows(k).Item("DD/CHDetails").ToString(), 1, 250)

            tbl5.Rows.Add(r)

        Next
        ' Update inserts each row added to tbl5 into temp3 through the generated command, on the
        ' connection that is still open.
        da.Update(tbl5)

        ' cnpb is closed only here, after every adapter that used it has finished.
        cnpb.Close()

    End Sub
End Class
