Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Lists the unpaid part (gross - paid) of the credit sale bills (invoicetype 2, not
    ''' cancelled) dated p_Dt1 to p_Dt2 of the parties in P_TCOM (comma list of pcodes), party by
    ''' party, in the age column the bill has reached on cdt2 (0-30, 31-60, 61-90, 91-180 and
    ''' above 180 days), with party totals and a grand total. ShowMode 0 shows the form.
    ''' </summary>
    Public Sub AgeOutStandingIndividual(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal ShowMode As Integer = 0)
        On Error Resume Next
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        Dim rs As New ADODB.Recordset
        ' gtot counts the current party's bills, t_gtot counts all bills, and ProcessNo holds the
        ' handle from pmsSetProcess.
        Dim r, c, M, ProcessNo, gtot, t_gtot, days As Integer
        ' Index 0 to 4 holds the five age columns and index 5 the total; p_prev_due sums one party
        ' and p_due sums the whole report.
        Dim p_prev_due(5), p_due(5), due As Double
        Dim pname As String = ""
        Dim headings() As String = {"BILL NO", "PARTY / BILL DATE", "DAYS", "0-30", "31-60", "61-90", "91-180", "ABOVE 180", "TOTAL"}
        ' The last limit catches every age, so M always ends between 0 and 4.
        Dim limits() As Integer = {30, 60, 90, 180, Integer.MaxValue}

        myform.Text = "|| Age Wise OutStanding ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Age Wise OutStanding As On " & Format$(cdt2, "dd/MM/yy") & " Of Bills From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
        If ShowMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Row 0 holds the headings and r starts at 2; each written row adds one grid row, so there
        ' is always a blank row at the end.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(headings.Length)
        myform.MSHFlexGrid1.FixedRows = 1
        For c = 0 To headings.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, headings(c))
            myform.MSHFlexGrid1.set_ColWidth(c, IIf(c = 1, 3500, 1300))
            ' Alignment 1 keeps the bill number and party column left-aligned; 7 right-aligns the
            ' figures.
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c < 2, 1, 7))
        Next

        ' Only bills whose whole-number due is above 0 are kept, so a bill owing 0.40 is left out;
        ' ordering by party name keeps each party's bills together for the break below.
        rs.Open(LedgerCommand(cnn, "select party.pname,party.city,sale.invno,sale.invdate,sale.gross-sale.paid as due from sale left join party on sale.pcode=party.pcode where sale.pcode in ({list}) and int(sale.gross-sale.paid)> 0 and sale.invoicetype=2 and sale.invdate between ? and ? And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') order by party.pname,sale.invdate", P_TCOM, cdt1, cdt2), , ADODB.CursorTypeEnum.adOpenStatic)
        r = 2
        Do While Not rs.EOF
            ' The progress window starts on the first record; from then on a Stop ends the report
            ' at once, with the grid as far as it got.
            If rs.AbsolutePosition = 1 Then
                ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
            ElseIf pmsProcessStatus(ProcessNo, "") Then
                Exit Sub
            End If
            ' Names are compared without regard to case; the previous party's total row is written
            ' only when it had more than one bill.
            If UCase(rs.Fields("pname").Value) <> UCase(pname) Then
                If gtot > 1 Then r = AgeOutStandingTotalRow(myform, r, "TOTAL : " & gtot, p_prev_due, False)
                t_gtot = t_gtot + gtot
                gtot = 0
                Array.Clear(p_prev_due, 0, p_prev_due.Length)
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                ' The party heading row is yellow in column 1 and shows ", city" only when the
                ' city is not empty.
                myform.MSHFlexGrid1.set_TextMatrix(r, 1, rs.Fields("pname").Value & IIf(rs.Fields("city").Value & "" = "", "", ", " & rs.Fields("city").Value))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r = r + 1
                pname = rs.Fields("pname").Value
            End If
            ' The age counts days from the bill date to cdt2; for a bill 45 days old, 45 > 30 and
            ' 45 <= 60, so M = 1 and the due goes to column 4, "31-60".
            days = DateDiff(DateInterval.Day, rs.Fields("invdate").Value, cdt2)
            ' Rounding the due to two decimals through Format makes the sums match the printed
            ' figures.
            due = CDbl(Format(rs.Fields("due").Value, "########0.00"))
            For M = 0 To 4
                If days <= limits(M) Then Exit For
            Next
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, "SALE-" & Trim(rs.Fields("invno").Value))
            myform.MSHFlexGrid1.set_TextMatrix(r, 1, Format$(rs.Fields("invdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(r, 2, days)
            myform.MSHFlexGrid1.set_TextMatrix(r, 3 + M, Format$(due, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(r, 8, Format$(due, "########0.00"))
            p_prev_due(M) = p_prev_due(M) + due
            p_prev_due(5) = p_prev_due(5) + due
            p_due(M) = p_due(M) + due
            p_due(5) = p_due(5) + due
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1
            gtot = gtot + 1
            rs.MoveNext()
        Loop
        ' The last party gets its total after the loop, under the same more-than-one-bill rule.
        If gtot > 1 Then r = AgeOutStandingTotalRow(myform, r, "TOTAL : " & gtot, p_prev_due, False)
        t_gtot = t_gtot + gtot
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' r + 1 leaves a blank row before the grand total, which is written even when no bill was
        ' found.
        r = AgeOutStandingTotalRow(myform, r + 1, "G TOTAL : " & t_gtot, p_due, True)

        rs.Close()
        pmsCloseProcess(ProcessNo)
        ' The log gets the window title and at most 200 characters of the heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cnn.Close()
    End Sub

    ''' <summary>
    ''' Writes a total row at r: caption in column 1 and the five age columns and the total
    ''' (columns 3 to 8) from sums, bold, or yellow when grand. Returns the next row.
    ''' </summary>
    Private Function AgeOutStandingTotalRow(ByVal myform As Object, ByVal r As Integer, ByVal caption As String, ByVal sums() As Double, ByVal grand As Boolean) As Integer
        ' Column 2, the days, stays empty; column c takes sums(c - 3), so column 3 takes sums(0)
        ' and column 8 takes the total sums(5).
        For c As Integer = 1 To 8
            If c = 2 Then Continue For
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = c
            If grand Then
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            Else
                myform.MSHFlexGrid1.CellFontBold = True
            End If
            myform.MSHFlexGrid1.set_TextMatrix(r, c, If(c = 1, caption, Format$(sums(c - 3), "########0.00")))
        Next
        ' A grid row is added so the blank row at the end stays in place.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        Return r + 1
    End Function
End Class
