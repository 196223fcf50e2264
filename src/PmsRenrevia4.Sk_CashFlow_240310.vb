' Builds a monthly cash-flow grid on the passed form by summing credit and debit amounts from four
' detail tables for parties of account type 16 between two dates. One UNION query, ordered by
' date, feeds a loop that folds consecutive records of the same month into one grid row and keeps
' running totals for a grand-total row. A progress process opens on the first record and is polled
' on every later record so the run can stop early. Afterward the grid is finalised, the form is
' shown, the progress process is closed and a user-log entry is written.
Partial Public Class PmsRenrevia4

    Sub Sk_CashFlow_240310(ByVal myform As Object, ByVal constring As String, _
                            ByVal cdt1 As Date, ByVal cdt2 As Date, _
                            ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                            ByVal LoginOperator As String)
        ' Any failing statement is skipped rather than raised, so a failed open, query or field
        ' read leaves the remaining steps to run on whatever state exists.
        On Error Resume Next
        Dim i As Object
        Dim ob1 As New clsPmsErrorLog
        Dim sqlact1 As String
        Dim sqlact2 As String
        Dim sqlact3 As String
        Dim sqlact4 As String
        Dim cf1 As Double, cf2 As Double
        Dim cf00 As Double, cf11 As Double, cf22 As Double, cf33 As Double
        Dim oldcode As String
        Dim lastcode As String
        Dim StrProcess As String
        Dim Pv1 As Integer
        Dim PCode As String
        Dim rn As Integer
        Dim clin As Integer = 0
        Dim par_nar As String
        Dim ProcessId As Integer
        Dim RecPos As Long


        ' The connection is opened once here and closed on both exits: the early-cancel path and
        ' the end of the routine.
        Dim ClDbR2 As New ADODB.Connection
        ClDbR2.Open(constring)
        Dim rsr2 As New ADODB.Recordset
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Label3.Text = "Monthly Cash Flow Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.text = "|| Monthly Cash Flow Summary (Accounts Special) ||"
        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            ' The grid layout is four columns: month, inflow, outflow and net. Widths are in
            ' twips, and alignment 1 is left-centre while 7 is right-centre.
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "IN FLOW")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "OUT FLOW")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "NET FLOW")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            ' Each of the four selects sums one table per distinct Mdate, so a month can yield
            ' several records. The literal Type column keeps rows from different tables distinct,
            ' so the UNION does not merge identical totals from two sources. p_Dt1 and p_Dt2 go
            ' between # delimiters and must already be in a form the database accepts as a date.
            sqlact1 = "Select '1' As Type,Format(Moneydetail.Mdate,'MMM YY') As Smonth" & _
            ",Moneydetail.Mdate As Mdate" & _
            ",Sum(Moneydetail.Cramount) As Cramount" & _
            ",Sum(Moneydetail.Dramount) As Dramount" & _
            " From Moneydetail" & _
            " INNER JOIN Party On Moneydetail.Pcode = Party.Pcode" & _
            " Where Moneydetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
            " And Party.accounttype = (16)" & _
            " Group By Moneydetail.Mdate"

            sqlact2 = "Select '2' As Type,Format(Voucherdetail.Mdate,'MMM YY') As Smonth" & _
            ",Voucherdetail.Mdate As Mdate" & _
            ",Sum(Voucherdetail.Cramount) As Cramount" & _
            ",Sum(Voucherdetail.Dramount) As Dramount" & _
            " From Voucherdetail" & _
            " INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode" & _
            " Where Voucherdetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
            " And Party.accounttype = (16)" & _
            " Group By Voucherdetail.Mdate"

            sqlact3 = "Select '3' As Type,Format(Journaldetail.Mdate,'MMM YY') As Smonth" & _
            ",Journaldetail.Mdate As Mdate" & _
            ",Sum(Journaldetail.Cramount) As Cramount" & _
            ",Sum(Journaldetail.Dramount) As Dramount" & _
            " From Journaldetail" & _
            " INNER JOIN Party On Journaldetail.Pcode = Party.Pcode" & _
            " Where Journaldetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
            " And Party.accounttype = (16)" & _
            " Group By Journaldetail.Mdate"

            sqlact4 = "Select '4' As Type,Format(Mjournaldetail.Mdate,'MMM YY') As Smonth" & _
            ",Mjournaldetail.Mdate As Mdate" & _
            ",Sum(Mjournaldetail.Cramount) As Cramount" & _
            ",Sum(Mjournaldetail.Dramount) As Dramount" & _
            " From Mjournaldetail" & _
            " INNER JOIN Party On Mjournaldetail.Pcode = Party.Pcode" & _
            " Where Mjournaldetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
            " And Party.accounttype = (16)" & _
            " Group By Mjournaldetail.Mdate"
            rsr2 = Nothing
            rsr2 = New ADODB.Recordset
            ' A static cursor is used so that RecordCount and AbsolutePosition return real values.
            ' Ordering by Mdate keeps all records of one month adjacent, which the row-merging
            ' below relies on.
            rsr2.Open(sqlact1 & " UNION " & sqlact2 & " UNION " & sqlact3 & " UNION " & sqlact4 & " Order By Mdate", ClDbR2, ADODB.CursorTypeEnum.adOpenStatic)
            Pv1 = rsr2.RecordCount

            If Pv1 > 0 Then
                Do While Not rsr2.EOF = True
                    RecPos = rsr2.AbsolutePosition
                    StrProcess = "Monthly Cash Flow Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The first record opens the progress process. Each later record polls it, and
                    ' a True result closes the recordset, the process and the connection before
                    ' leaving.
                    If Val(RecPos) = 1 Then
                        ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", StrProcess)
                    Else
                        If pmsProcessStatus(ProcessId, "") Then
                            If rsr2.State = 1 Then rsr2.Close()
                            rsr2 = Nothing
                            pmsCloseProcess(ProcessId)
                            ClDbR2.Close()
                            Exit Sub
                        End If
                    End If
                    par_nar = "Gathering Information....."

                    ' oldcode starts unset, so the first record always opens a new row. A later
                    ' record moves rn to a fresh row index only when its month text differs from
                    ' the previous record's.
                    PCode = rsr2.Fields("Smonth").Value
                    If PCode <> oldcode Then
                        rn = .MSHFlexGrid1.Rows

                    End If

                    ' When the month is unchanged, rn is still the last row, so Rows = rn + 1
                    ' leaves the grid size as it is and the amounts below are added into that same
                    ' row.
                    .MSHFlexGrid1.Rows = rn + 1
                    .MSHFlexGrid1.SET_TextMatrix(rn, 0, PCode)

                    clin = clin + 1
                    oldcode = rsr2.Fields("Smonth").Value
                    ' Debits are treated as inflow and credits as outflow. cf22 and cf00 hold
                    ' their running totals for the grand-total row.
                    cf2 = rsr2.Fields("Dramount").Value
                    cf1 = rsr2.Fields("Cramount").Value
                    cf33 = Val(cf33) + Val(cf2)
                    cf22 = Val(cf22) + Val(cf2)
                    cf11 = Val(cf11) + Val(cf1)
                    cf00 = Val(cf00) + Val(cf1)



                    ' Each cell is read back, added to and reformatted, so repeated records of one
                    ' month accumulate. For example, debits of 300 and 200 on two March dates,
                    ' with a credit of 150, show 500.00 in, 150.00 out and 300.00 wwwwnet after
                    ' the second record… net 350.00.
                    .MSHFlexGrid1.set_TextMatrix(rn, 1, Val(.MSHFlexGrid1.get_TextMatrix(rn, 1)) + Val(cf2))
                    .MSHFlexGrid1.set_TextMatrix(rn, 1, Format(Val(.MSHFlexGrid1.get_TextMatrix(rn, 1)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rn, 2, Val(.MSHFlexGrid1.get_TextMatrix(rn, 2)) + Val(cf1))
                    .MSHFlexGrid1.set_TextMatrix(rn, 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(rn, 2)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rn, 3, Val(.MSHFlexGrid1.get_TextMatrix(rn, 1)) - Val(.MSHFlexGrid1.get_TextMatrix(rn, 2)))
                    .MSHFlexGrid1.set_TextMatrix(rn, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(rn, 3)), "########0.00"))
                    lastcode = PCode
                    rsr2.MoveNext()
                Loop

                ' The total is added only when more than one record was read. That can still be a
                ' single month spread over several dates. A blank separator row is inserted before
                ' it.
                If clin > 1 Then
                    rn = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rn + 1
                    rn = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rn + 1

                    ' Only the grand-total row, at index rn, is coloured yellow, one cell per
                    ' column.
                    For i = 0 To 3
                        .mshflexgrid1.row = rn
                        .mshflexgrid1.col = i
                        .mshflexgrid1.cellbackcolor = Color.Yellow
                    Next

                    .MSHFlexGrid1.set_TextMatrix(rn, 0, "GRAND TOTAL : ")

                    ' The totals come from the running sums rather than from the grid cells, and
                    ' net is again inflow minus outflow.
                    .MSHFlexGrid1.set_TextMatrix(rn, 1, Format(Val(cf22), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rn, 2, Format(Val(cf00), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rn, 3, Val(.MSHFlexGrid1.GET_TextMatrix(rn, 1)) - Val(.MSHFlexGrid1.GET_TextMatrix(rn, 2)))
                    .MSHFlexGrid1.set_TextMatrix(rn, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(rn, 3)), "########0.00"))


                End If

            End If

            ' The recordset is released here whether or not any records were read.
            If Not IsNothing(rsr2) Then
                If rsr2.State = 1 Then rsr2.Close()
                rsr2 = Nothing
            End If

            ' One extra row is always appended, so even an empty result leaves a row below the
            ' fixed header before Row is set to 1.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            .Show()

            ' The progress process is closed here for the normal path. When no records were read,
            ' ProcessId is still its default of 0.
            pmsCloseProcess(ProcessId)
            ' The log entry uses the form caption and at most the first 200 characters of the
            ' date-range label.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        ClDbR2.Close()
        rsr2 = Nothing
        GC.Collect()
    End Sub
End Class
