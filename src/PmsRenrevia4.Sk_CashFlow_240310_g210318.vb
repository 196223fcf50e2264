' Builds a monthly cash flow summary in a form's grid from four ledger detail tables. A single
' UNION query returns per-date credit and debit totals for parties of account type 16 within the
' given range, ordered by date. The loop folds consecutive records that share a month label into
' one grid row, adding debits to IN FLOW and credits to OUT FLOW and recomputing NET FLOW each
' time. Running totals kept across the loop feed a highlighted grand total row when more than one
' record was read, and the form is then captioned with the range and shown.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing

Partial Public Class PmsRenrevia4
	
    Sub Sk_CashFlow_240310_g210318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)
        ' Any runtime error skips the failing statement and carries on, so a failed connection or
        ' query still reaches the captioning and Show steps with whatever the grid holds.
        On Error Resume Next

        Dim v_Test As Object
        Dim sql1 As Object
        Dim sql2 As Object
        Dim sql3 As Object
        Dim sql4 As Object
        Dim Vzz As Object
        Dim vT As Object
        Dim mc As Object

        Dim mdate As Object
        Dim miRow As Object
        Dim Cramt As Object
        Dim dramt As Object
        Dim oldMonth As Object
        Dim u As Object
        Dim dramount As Object
        Dim inflow As Object
        Dim outflow As Object
        Dim netflow As Object
        Dim totalrows As Object
        Dim vT1, vT2, vt3 As Object

        Dim d, i As Object
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset

        cn.Open(constring)

        ' Dropping to zero rows and columns before Clear discards cells and formatting from a
        ' previous run; the header row is then rebuilt with four columns.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        With myform

            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(4)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "IN FLOW")
            .MSHFlexGrid1.set_ColWidth(1, 2000)
            ' Data cells in the amount columns use alignment 7 (right-centre), while their headers
            ' stay at 1 (left-centre).
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "OUT FLOW")
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "NET FLOW")
            .MSHFlexGrid1.set_ColWidth(3, 2000)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            ' Each of the four queries groups by the exact date, not the month, so one month can
            ' arrive as several records. The Type literal differs per query, so UNION keeps
            ' same-date rows from different tables apart. p_Dt1 and p_Dt2 go straight between #
            ' delimiters, so they must already be in a form the database reads as dates; cdt1 and
            ' cdt2 are used only for the label.
            sql1 = "Select '1' As Type,Format(Moneydetail.Mdate,'MMM YY') As Smonth,Moneydetail.Mdate As Mdate," & _
                "Sum(Moneydetail.Cramount) As Cramount,Sum(Moneydetail.Dramount) As Dramount From Moneydetail " & _
                "INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                " And Party.accounttype = (16) Group By Moneydetail.Mdate"

            sql2 = "Select '2' As Type,Format(Voucherdetail.Mdate,'MMM YY') As Smonth,Voucherdetail.Mdate As Mdate," & _
                "Sum(Voucherdetail.Cramount) As Cramount,Sum(Voucherdetail.Dramount) As Dramount From Voucherdetail " & _
                "INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode Where Voucherdetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                " And Party.accounttype = (16) Group By Voucherdetail.Mdate"

            sql3 = "Select '3' As Type,Format(Journaldetail.Mdate,'MMM YY') As Smonth,Journaldetail.Mdate As Mdate," & _
                "Sum(Journaldetail.Cramount) As Cramount,Sum(Journaldetail.Dramount) As Dramount From Journaldetail " & _
                "INNER JOIN Party On Journaldetail.Pcode = Party.Pcode Where Journaldetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                " And Party.accounttype = (16) Group By Journaldetail.Mdate"

            sql4 = "Select '4' As Type,Format(Mjournaldetail.Mdate,'MMM YY') As Smonth,Mjournaldetail.Mdate As Mdate," & _
                "Sum(Mjournaldetail.Cramount) As Cramount,Sum(Mjournaldetail.Dramount) As Dramount From Mjournaldetail " & _
                "INNER JOIN Party On Mjournaldetail.Pcode = Party.Pcode Where Mjournaldetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                " And Party.accounttype = (16) Group By Mjournaldetail.Mdate"

            ' Ordering by Mdate keeps records of one month label next to each other, which the row
            ' grouping below relies on. The static cursor gives a usable RecordCount.
            rs.Open("" & sql1 & " UNION " & sql2 & " UNION " & sql3 & " UNION " & sql4 & " Order By Mdate", cn, _
                          ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            vT1 = rs.RecordCount

            If vT1 > 0 Then
                Do While rs.EOF = False

                    vT2 = rs.Fields("Smonth").Value

                    ' A new grid row is appended only when the month label changes. Otherwise
                    ' miRow still points at the current month's row, and setting Rows to miRow + 1
                    ' leaves the count unchanged.
                    If vT2 <> oldMonth Then
                        miRow = .MSHFlexGrid1.Rows()
                    End If

                    .MSHFlexGrid1.Rows() = miRow + 1
                    .MSHFlexGrid1.set_TextMatrix(miRow, 0, vT2)

                    u = u + 1

                    oldMonth = rs.Fields("Smonth").Value
                    dramt = rs.Fields("Dramount").Value
                    Cramt = rs.Fields("Cramount").Value
                    dramount = Val(dramount) + Val(dramt)
                    ' inflow sums debits, while outflow and netflow both sum credits; the grand
                    ' total below takes its OUT FLOW from netflow.
                    inflow = Val(inflow) + Val(dramt)
                    outflow = Val(outflow) + Val(Cramt)
                    netflow = Val(netflow) + Val(Cramt)

                    ' Each record adds to the cell's current value, which is read back through Val
                    ' and reformatted to two decimals. Example: JAN 24 records of Dr 100, Cr 40
                    ' then Dr 50, Cr 10 give IN FLOW 150.00, OUT FLOW 50.00 and NET FLOW 100.00.
                    .MSHFlexGrid1.set_TextMatrix(miRow, 1, Val(.MSHFlexGrid1.get_TextMatrix(miRow, 1)) + Val(dramt))
                    .MSHFlexGrid1.set_TextMatrix(miRow, 1, Format(Val(.MSHFlexGrid1.get_TextMatrix(miRow, 1)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(miRow, 2, Val(.MSHFlexGrid1.get_TextMatrix(miRow, 2)) + Val(Cramt))
                    .MSHFlexGrid1.set_TextMatrix(miRow, 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(miRow, 2)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(miRow, 3, Val(.MSHFlexGrid1.get_TextMatrix(miRow, 1)) - Val(.MSHFlexGrid1.get_TextMatrix(miRow, 2)))
                    .MSHFlexGrid1.set_TextMatrix(miRow, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(miRow, 3)), "########0.00"))

                    mdate = vT2
                    rs.MoveNext()
                Loop

                ' u counts records, not months, so a single-record result gets no total, while two
                ' records in one month still do. A blank row is added first to separate the data
                ' from the total row.
                If u > 1 Then

                    miRow = .MSHFlexGrid1.Rows()

                    .MSHFlexGrid1.Rows() = miRow + 1


                    miRow = .MSHFlexGrid1.Rows()

                    .MSHFlexGrid1.Rows() = miRow + 1

                    ' Each cell of the total row is selected in turn because CellBackColor applies
                    ' only to the current cell.
                    For i = 0 To 3 Step 1
                        .MSHFlexGrid1.Row = miRow
                        .MSHFlexGrid1.Col = i
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                    Next

                    .MSHFlexGrid1.set_TextMatrix(miRow, 0, "GRAND TOTAL")
                    .MSHFlexGrid1.set_TextMatrix(miRow, 1, Format(Val(inflow), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(miRow, 2, Format(Val(netflow), "########0.00"))
                    ' Grand NET FLOW is computed from the two formatted total cells, the same way
                    ' as in the monthly rows.
                    .MSHFlexGrid1.set_TextMatrix(miRow, 3, Val(.MSHFlexGrid1.get_TextMatrix(miRow, 1)) - Val(.MSHFlexGrid1.get_TextMatrix(miRow, 2)))
                    .MSHFlexGrid1.set_TextMatrix(miRow, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(miRow, 3)), "########0.00"))

                End If
            End If

            rs.Close()
            cn.Close()


            ' The extra trailing row means row 1 exists even when no data was added, so fixing one
            ' header row and selecting row 1 always has a target.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            .Label3.Text = "Monthly Cash Flow Summary From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            .Text = "Monthly Cash Flow Summary"

            .Show()

            ' State 1 means open. The connection was already closed above, so this matters only if
            ' that earlier Close did not take effect.
            If cn.State = 1 Then cn.Close()
        End With


    End Sub

End Class
