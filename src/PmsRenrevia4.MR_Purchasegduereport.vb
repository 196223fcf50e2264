Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with one row for each outstanding invoice of the suppliers in
    ''' p_tprod, putting each gross amount in the column of its due date. MR_Purchaseoutstanding
    ''' calls it with p_Dt1 and p_Dt2 already as MM/dd/yyyy text and p_tprod as a comma list such as
    ''' "0,12,15". Each supplier block has name, city and address rows and may have a subtotal, and
    ''' the grid ends with a grand total row.
    ''' </summary>
    Public Sub MR_Purchasegduereport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String _
                                   , ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String _
                                   , ByVal LoginOperator As String)
        ' A failing statement is skipped and the report carries on, rather than ending the run.
        On Error Resume Next
        Dim mysql, partyname, celltext, prevparty As String
        Dim Jcount, JCounter, J1Counter, Kcounter, gcol, gcol1, Kcounter1, Kcounter2, NextRowCol As Integer
        ' Counts invoices, not money; it feeds the "G TOTAL" caption.
        Dim GrandTotal As Integer = 0
        Dim g As New clsPmsErrorLog
        Dim mycon As New Connection

        mycon.Open(constring)

        Dim myrs As New Recordset

        With myform
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Accounts Register Supplier Wise Purchase OutStanding ||"
            .Label3.Text = "Supplier Wise Purchase OutStanding Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Show()
        End With


        ' Uses the same filter as the detail query below, so each invoice's due date should have
        ' its own header column.
        mysql = "select distinct duedate from purchase where purchase.pcode in (" & p_tprod & ") and int(purchase.gross-purchase.paid)> 0 and purchase.invoicetype=2 and purchase.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # order by duedate"

        myrs = Nothing
        myrs = New Recordset
        myrs.Open(mysql, mycon, 3)

        ' The static cursor (type 3) gives a real RecordCount; each distinct due date becomes one
        ' grid column after the two text columns.
        Jcount = myrs.RecordCount
        ' Each array has Jcount+1 slots, index 0 to Jcount, and due-date column c maps to slot
        ' c-2, so grid column 4, the third date, sums into slot 2. arrgtotal holds the current
        ' supplier and arrgtotal1 the whole report.
        Dim arrgtotal(Jcount), arrgtotal1(Jcount) As Double
        J1Counter = 0
        Kcounter = 0
        ' First due-date column; every loop over the date columns starts here.
        NextRowCol = 2
        Kcounter2 = 0
        ' Header row that the detail loop searches for a matching due date.
        gcol1 = 0
        With myform
            ' Row 0 is the header and row 2 is the first one written; each later write adds a row,
            ' so a spare row is kept below.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(2 + Jcount)
            .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter, "BILL NO")
            .MSHFlexGrid1.set_ColWidth(Kcounter, 1000)
            ' Alignment 1 left-aligns the text columns, while the date columns below use 7 to
            ' right-align amounts.
            .MSHFlexGrid1.set_ColAlignment(Kcounter, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(Kcounter, 1)
            Kcounter = Kcounter + 1

            .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter, "SUPPLIER / BILL DATE")
            .MSHFlexGrid1.set_ColWidth(Kcounter, 2500)
            .MSHFlexGrid1.set_ColAlignment(Kcounter, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(Kcounter, 1)
            Kcounter = Kcounter + 1

            While Not myrs.EOF
                .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter, Format(myrs.Fields("duedate").Value, "dd/MM/yy"))
                .MSHFlexGrid1.set_ColWidth(Kcounter, 1500)
                .MSHFlexGrid1.set_ColAlignment(Kcounter, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(Kcounter, 7)
                Kcounter = Kcounter + 1
                myrs.MoveNext()
            End While
        End With


        If Not IsNothing(myrs) Then
            If myrs.State = 1 Then myrs.Close()
            myrs = Nothing
        End If


        JK_ShowProgressbar("Purchase OutStanding DueDate Wise Report ", "Preparing...", myform, 0, 0, "")

        ' Ordering by party name keeps each supplier's invoices together, which the name-change
        ' test below relies on.
        mysql = "select party.pname,party.pcode,party.city,party.address1,party.address2,party.address3,purchase.invno," _
                & "purchase.invdate,purchase.duedate,purchase.gross from purchase left join party on purchase.pcode=party.pcode " _
                & " where purchase.pcode in (" & p_tprod & ") and int(purchase.gross-purchase.paid)> 0 and purchase.invoicetype=2 and purchase.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # order by party.pname,purchase.invdate"

        myrs = Nothing
        myrs = New Recordset
        myrs.Open(mysql, mycon, 3)
        J1Counter = 2
        prevparty = ""
        partyname = ""
        While Not myrs.EOF
            ' A True result ends the sub at once, leaving the grid partly filled, with no grand
            ' total and no user log entry.
            If JK_ReSetProgressbar("Purchase OutStanding DueDate Wise Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            Kcounter = 0
            partyname = myrs.Fields("pname").Value
            ' Names compare without case, so "ABC" and "abc" share one block.
            If UCase(partyname) <> UCase(prevparty) Then
                ' A subtotal is written only for a supplier with two or more invoices; the first
                ' supplier skips it because JCounter starts at 0.
                If JCounter > 1 Then
                    With myform
                        .MSHFlexGrid1.Row = J1Counter
                        .MSHFlexGrid1.Col = Kcounter1
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter1, "TOTAL : " & Val(JCounter))
                        For Kcounter2 = NextRowCol To .MSHFlexGrid1.get_Cols - 1
                            .MSHFlexGrid1.Row = J1Counter
                            .MSHFlexGrid1.Col = Kcounter2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter2, Format(arrgtotal(Kcounter2 - 2), "########0.00"))
                        Next
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        J1Counter = J1Counter + 1
                    End With
                End If
                GrandTotal = GrandTotal + JCounter
                JCounter = 0

                ' Clears only the per-supplier totals; arrgtotal1 keeps summing across suppliers.
                For Kcounter2 = 0 To Jcount
                    arrgtotal(Kcounter2) = 0
                Next
                gcol = J1Counter
                ' Column 1 holds all label text: party name, city, address and total captions.
                Kcounter1 = 1
                With myform
                    .MSHFlexGrid1.Row = J1Counter
                    .MSHFlexGrid1.Col = Kcounter1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow : .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter1, myrs.Fields("pname").Value)
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    J1Counter = J1Counter + 1
                    .MSHFlexGrid1.Row = J1Counter
                    .MSHFlexGrid1.Col = Kcounter1
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter1, "CITY : " & myrs.Fields("city").Value)
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    J1Counter = J1Counter + 1
                    .MSHFlexGrid1.Row = J1Counter
                    .MSHFlexGrid1.Col = Kcounter1
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter1, "ADDRESS : " & myrs.Fields("address1").Value)
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    J1Counter = J1Counter + 1
                End With
            End If
            prevparty = myrs.Fields("pname").Value

            ' Writes "0.00" in each date column before the invoice's due date and stops at the
            ' match, leaving Kcounter2 on that column. With dates in columns 2, 3 and 4 and a due
            ' date matching column 3, column 2 gets "0.00", column 3 the gross and column 4 stays
            ' empty.
            For Kcounter2 = NextRowCol To myform.MSHFlexGrid1.get_Cols - 1
                celltext = myform.MSHFlexGrid1.get_TextMatrix(gcol1, Kcounter2)
                ' Matching compares against the dd/MM/yy header text written above.
                If celltext = Format(myrs.Fields("duedate").Value, "dd/MM/yy") Then Exit For
                myform.MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter2, "0.00")
            Next
            myform.MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter, myrs.Fields("invno").Value)
            Kcounter = Kcounter + 1
            myform.MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter, Format(myrs.Fields("invdate").Value, "dd/MM/yy"))

            ' When no header matches, the loop leaves Kcounter2 equal to Cols, so no amount is
            ' written.
            If Kcounter2 <= CInt(myform.MSHFlexGrid1.get_Cols - 1) Then
                myform.MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter2, Format(myrs.Fields("gross").Value, "########0.00"))
            End If
            ' The same gross goes into both the supplier total and the report total.
            arrgtotal(Kcounter2 - 2) = arrgtotal(Kcounter2 - 2) + Val(myrs.Fields("gross").Value)
            arrgtotal1(Kcounter2 - 2) = arrgtotal1(Kcounter2 - 2) + Val(myrs.Fields("gross").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            J1Counter = J1Counter + 1
            JCounter = JCounter + 1
            myrs.MoveNext()
        End While

        If JK_ReSetProgressbar("Purchase OutStanding DueDate Wise Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        ' Adds the last supplier's count, since no later name change does it.
        GrandTotal = GrandTotal + JCounter
        If JCounter > 1 Then
            With myform
                .MSHFlexGrid1.Row = J1Counter
                .MSHFlexGrid1.Col = Kcounter1
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter1, "TOTAL : " & Val(JCounter))
                For Kcounter2 = NextRowCol To .MSHFlexGrid1.get_Cols - 1
                    .MSHFlexGrid1.Row = J1Counter
                    .MSHFlexGrid1.Col = Kcounter2
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter2, Format(arrgtotal(Kcounter2 - 2), "########0.00"))
                Next
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                J1Counter = J1Counter + 1
            End With
        End If

        If Not IsNothing(myrs) Then
            If myrs.State = 1 Then myrs.Close()
            myrs = Nothing
        End If
        ' Leaves one empty row between the last block and the grand total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' One fixed row keeps the header in place while the grid scrolls.
        myform.MSHFlexGrid1.FixedRows = 1
        J1Counter = J1Counter + 1
        myform.MSHFlexGrid1.Row = J1Counter
        myform.MSHFlexGrid1.Col = Kcounter1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter1, "G TOTAL : " & Val(GrandTotal))
        For Kcounter2 = NextRowCol To myform.MSHFlexGrid1.get_Cols - 1
            myform.MSHFlexGrid1.Row = J1Counter
            myform.MSHFlexGrid1.Col = Kcounter2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(J1Counter, Kcounter2, Format(arrgtotal1(Kcounter2 - 2), "########0.00"))
        Next


        ' Rewrites each header date from dd/MM/yy to dd MMM yy; this has to come after all rows
        ' are placed, because the per-invoice matching needs the dd/MM/yy text.
        For Kcounter2 = NextRowCol To myform.MSHFlexGrid1.get_Cols - 1
            myform.MSHFlexGrid1.set_TextMatrix(gcol1, Kcounter2, Format(CDate(myform.MSHFlexGrid1.get_TextMatrix(gcol1, Kcounter2)), "dd MMM yy"))
        Next

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        J1Counter = J1Counter + 1

        JK_CloseProgressbar()

        ' Logs the window title and at most the first 200 characters of the register caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        mycon.Close()
        myrs = Nothing
        GC.Collect()
    End Sub

End Class
