Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Lists the journal and multi-type journal vouchers dated p_Dt1 to p_Dt2 (MM/dd/yyyy text)
    ''' with their debit and credit lines: voucher number and date on the first line, one line a
    ''' party, and a grand total. lgacct limits it to the vouchers that post to a party of those
    ''' account groups (comma list of groupaccno); an empty lgacct takes every voucher.
    ''' letterformat 0 shows the form, any other value keeps it hidden.
    ''' </summary>
    Public Sub JournalRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal ryear As Date, ByVal lgacct As Object, ByVal letterformat As Integer)
        ' Any runtime error skips just the statement that raised it, so the routine runs on to the
        ' end instead of stopping.
        On Error Resume Next
        Dim objConnection As New ADODB.Connection
        objConnection.Open(constring)
        Dim rs As New ADODB.Recordset
        ' The invariant culture reads the text month first, and the parsed dates are used both for
        ' the heading and as the query bounds.
        Dim fromDate As Date = Date.Parse(Trim(p_Dt1), Globalization.CultureInfo.InvariantCulture)
        Dim toDate As Date = Date.Parse(Trim(p_Dt2), Globalization.CultureInfo.InvariantCulture)
        Dim expl, MyProcessId As Integer
        Dim DrTotal, CrTotal As Double
        Dim prevVoucher, query1, query2, groupFilter As String

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| Journal Register ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Journal Register From : " & Format$(fromDate, "dd/MM/yy") & " To " & Format$(toDate, "dd/MM/yy")
        With myform.MSHFlexGrid1
            ' Two rows with one fixed leaves a blank row under the header, so the first voucher
            ' line goes into row 2.
            .Rows = 2
            .set_Cols(6)
            .FixedRows = 1
            .set_TextMatrix(0, 0, "VOUCHER NO")
            .set_ColWidth(0, 1500)
            .set_TextMatrix(0, 1, "DATE")
            .set_ColWidth(1, 1100)
            .set_TextMatrix(0, 2, "PARTICULARS")
            .set_ColWidth(2, 3000)
            .set_TextMatrix(0, 3, "DR AMT")
            .set_ColWidth(3, 1500)
            ' Alignment 7 right-aligns the amounts so decimals line up.
            .set_ColAlignment(3, 7)
            .set_TextMatrix(0, 4, "CR AMT")
            .set_ColWidth(4, 1500)
            .set_ColAlignment(4, 7)
            .set_TextMatrix(0, 5, "NARRATION")
            .set_ColWidth(5, 3000)
        End With

        ' One query a voucher table; each keeps only the vouchers that have a line for a party of
        ' the chosen groups, and shows all of their lines, debits first.
        groupFilter = ""
        ' With a group list, a voucher qualifies when any of its lines posts to a party of those
        ' groups, yet all of its lines are still shown.
        If CStr(lgacct) <> "" Then groupFilter = " and journal.mno in (select jd.mno from journaldetail as jd inner join party as jp on jd.pcode = jp.pcode where jp.accounttype in ({list}))"
        query1 = "select 'H' as doctype, 'JRL-' & journal.mno as vno, journal.mno, journal.mdate, party.pname, journaldetail.dramount, journaldetail.cramount, journal.narration from (journal inner join journaldetail on journal.mno = journaldetail.mno) left join party on journaldetail.pcode = party.pcode where journal.mdate between ? and ?" & groupFilter
        ' Every occurrence of "journal" is renamed, so journaldetail becomes mjournaldetail too.
        ' The 'H' and 'L' tags sort journal vouchers before multi-type vouchers on the same date.
        query2 = Replace(Replace(query1, "journal", "mjournal"), "'H' as doctype, 'JRL-'", "'L' as doctype, 'MJRL-'")
        If CStr(lgacct) <> "" Then
            ' Arguments follow the order of the placeholders in the union: query1's dates and
            ' group list, then query2's.
            rs.Open(LedgerCommand(objConnection, "select * from (" & query1 & " union all " & query2 & ") order by mdate, doctype, mno, cramount", fromDate, toDate, CStr(lgacct), fromDate, toDate, CStr(lgacct)), , ADODB.CursorTypeEnum.adOpenStatic)
        Else
            ' Without a filter each half needs only its two dates.
            rs.Open(LedgerCommand(objConnection, "select * from (" & query1 & " union all " & query2 & ") order by mdate, doctype, mno, cramount", fromDate, toDate, fromDate, toDate), , ADODB.CursorTypeEnum.adOpenStatic)
        End If

        prevVoucher = ""
        With myform.MSHFlexGrid1
            Do While Not rs.EOF
                ' The progress box opens on the first record. On each later record, a True result
                ' from pmsProcessStatus leaves the sub at once, with no grand total row.
                If rs.AbsolutePosition = 1 Then
                    MyProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
                ElseIf pmsProcessStatus(MyProcessId, "") Then
                    Exit Sub
                End If
                ' expl is the index of the row being added.
                expl = .Rows
                .Rows = expl + 1
                ' The prefix keeps equal numbers apart: mno 5 in both tables gives "JRL-5" and
                ' "MJRL-5", each with its own header cells.
                If rs.Fields("vno").Value <> prevVoucher Then
                    .set_TextMatrix(expl, 0, rs.Fields("vno").Value)
                    .set_TextMatrix(expl, 1, Format$(rs.Fields("mdate").Value, "dd/MM/yy"))
                    .set_TextMatrix(expl, 5, rs.Fields("narration").Value & "")
                    prevVoucher = rs.Fields("vno").Value
                End If
                .set_TextMatrix(expl, 2, rs.Fields("pname").Value & "")
                ' Appending "" turns a Null amount into text that Val reads as 0, and a zero
                ' amount leaves the cell blank rather than showing 0.00.
                If Val(rs.Fields("dramount").Value & "") <> 0 Then .set_TextMatrix(expl, 3, Format(rs.Fields("dramount").Value, "########0.00"))
                If Val(rs.Fields("cramount").Value & "") <> 0 Then .set_TextMatrix(expl, 4, Format(rs.Fields("cramount").Value, "########0.00"))
                ' Totals add every line, so they cover both voucher tables.
                DrTotal = DrTotal + Val(rs.Fields("dramount").Value & "")
                CrTotal = CrTotal + Val(rs.Fields("cramount").Value & "")
                rs.MoveNext()
            Loop
            expl = .Rows
            .Rows = expl + 1
            .set_TextMatrix(expl, 0, "G TOTAL : ")
            .set_TextMatrix(expl, 3, Format(DrTotal, "########0.00"))
            .set_TextMatrix(expl, 4, Format(CrTotal, "########0.00"))
            For Each c As Integer In New Integer() {0, 3, 4}
                ' Row and Col must select the cell before CellBackColor applies to it; the
                ' voucher, debit and credit cells of the total row turn yellow.
                .Row = expl
                .Col = c
                .CellBackColor = Color.Yellow
            Next
        End With
        pmsCloseProcess(MyProcessId)
        rs.Close()
        objConnection.Close()
    End Sub
End Class
