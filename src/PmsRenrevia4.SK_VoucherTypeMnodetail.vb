Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Fills the form's grid with a register of journal entries for each voucher type that is both
    ''' in P_TSalesman and found in Mjournal between p_Dt1 and p_Dt2. Each type gets a yellow
    ''' heading row, one row per entry, and a TOTAL row when it has more than one entry; a G TOTAL
    ''' row closes the list. p_Dt1 and p_Dt2 go between # signs in the SQL, and P_TSalesman and acnt
    ''' are pasted into IN lists as given, so they must already be valid SQL list text.
    ''' </summary>
    Public Sub SK_VoucherTypeMnodetail(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, p_Dt1 As String, p_Dt2 As String, P_TSalesman As String, ByVal acnt As String, LoginOperator As String)

        ' When a statement fails, execution moves on to the next one, so a failed query or field
        ' read leaves values unset instead of stopping the report.
        On Error Resume Next

        Dim ErrObj As New clsPmsErrorLog
        Dim GridFillRecordset As ADODB.Recordset
        Dim GridFillRecordset1 As ADODB.Recordset
        Dim objConnection As ADODB.Connection

        Dim Rcount As Integer
        Dim Angrid As Integer
        Dim VchCount As Integer
        Dim expl As Integer
        Dim ShowMode As Object

        Dim MyProcessId As Integer
        Dim Entype As Integer

        Dim headf As String
        Dim query1 As String
        Dim query2 As String
        Dim query5 As String
        Dim query6 As String
        Dim VchType As String
        Dim FooterParty As String

        Dim OTotal As Double
        Dim DrTotal As Double
        Dim CrTotal As Double
        Dim GDrTotal As Double
        Dim GCrTotal As Double

        objConnection = New ADODB.Connection
        objConnection.Open(constring)
        GridFillRecordset = New ADODB.Recordset
        GridFillRecordset1 = New ADODB.Recordset


        If ShowMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The caption and label show both dates as day/month/two-digit year, whatever text form
        ' the SQL uses.
        myform.Text = "|| Multi Type Voucher (Other Report) ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Multi Type Voucher Report From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")

        Dim rno As Long
        With myform
            ' Rows = 2 gives the header row plus one blank row, so the first type heading is
            ' appended at row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(6)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "VOUCHER TYPE / NO")
            .MSHFlexGrid1.set_ColWidth(0, 2200)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(2, 2700)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "CR AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "DR AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(5, 3000)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)

            ' Lists each distinct voucher type once, for the chosen types within the period.
            ' BETWEEN keeps both end dates.
            query6 = "Select Distinct Type As vchtype From Mjournal Where Type in (" & P_TSalesman & ") and  mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            GridFillRecordset1 = Nothing
            GridFillRecordset1 = New ADODB.Recordset
            GridFillRecordset1.Open(query6, objConnection, ADODB.CursorTypeEnum.adOpenStatic)

            While GridFillRecordset1.EOF = False

                ' AbsolutePosition is 1 on the first type, which starts the progress display. Each
                ' later type first asks pmsProcessStatus, and a true result closes the recordset
                ' and connection, ends the progress and leaves the grid partly filled.
                rno = GridFillRecordset1.AbsolutePosition
                headf = "Multi Type Voucher Report From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
                If Val(rno) = 1 Then
                    MyProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", headf)
                Else
                    If pmsProcessStatus(MyProcessId, "") Then
                        GridFillRecordset1.Close()
                        objConnection.Close()
                        Call pmsCloseProcess(MyProcessId)
                        Exit Sub
                    End If
                End If


                GridFillRecordset = Nothing
                GridFillRecordset = New ADODB.Recordset
                ' Looks up the Vchtype row whose VchName equals the current type. Single quotes
                ' are doubled so that a name such as O'B stays inside the SQL string literal.
                GridFillRecordset.Open("Select * From Vchtype Where VchName = '" & Replace(GridFillRecordset1.Fields("vchtype").Value & "", "'", "''") & "'", objConnection, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(GridFillRecordset.Fields("type").Value) Then
                    VchType = GridFillRecordset.Fields("type").Value
                Else
                    VchType = ""
                End If
                ' Reset for each type so that a null entype gives 0 instead of the previous type's
                ' value.
                Entype = 0
                If Not IsDBNull(GridFillRecordset.Fields("entype").value) Then
                    Entype = GridFillRecordset.Fields("Entype").Value
                End If

                ' The lookup recordset is closed and released here because the same variable is
                ' opened again below for the detail query.
                If Not IsNothing(GridFillRecordset) Then
                    If GridFillRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then
                        GridFillRecordset.Close()
                    End If
                    GridFillRecordset = Nothing
                End If

                ' Entype picks the rows. 1 takes detail lines whose debit is zero and 2 takes
                ' lines whose credit is zero. 3 joins both with UNION and sorts the result by date
                ' and then number. Any other value leaves the query empty, so that type adds no
                ' rows.
                If Entype = 1 Then
                    query5 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Dramount As DrAmount , Mjournaldetail.Cramount As CrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.Dramount) = '0' And Mjournaldetail.Type = '" & Replace(GridFillRecordset1.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And  Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"
                ElseIf Entype = 2 Then
                    query5 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(GridFillRecordset1.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"
                ElseIf Entype = 3 Then
                    query1 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount ,Mjournaldetail.Dramount As DrAmount , mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.Dramount) = '0' And  Mjournaldetail.Type = '" & Replace(GridFillRecordset1.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    query2 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate , Party.Pname As Party,Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(GridFillRecordset1.Fields("vchtype").Value & "", "'", "''") & "' and party.accounttype in (" & acnt & ") And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    query5 = query1 & " Union " & query2 & " Order By mdate,Mno"
                Else
                    query5 = ""
                    Rcount = 0
                End If

                GridFillRecordset = Nothing
                GridFillRecordset = New ADODB.Recordset
                GridFillRecordset.Open(query5, objConnection, ADODB.CursorTypeEnum.adOpenStatic)

                ' With the static cursor RecordCount is the real row count, so a type with no
                ' matching entries adds no heading and no rows.
                Rcount = GridFillRecordset.RecordCount
                If Rcount > 0 Then
                    expl = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = expl + 1

                    ' The heading row holds only the type name, with column 0 shaded yellow.
                    .MSHFlexGrid1.set_TextMatrix(expl, 0, GridFillRecordset1.Fields("vchtype").Value)

                    .MSHFlexGrid1.Row = expl
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' VchCount counts only the types that produced rows. It is used after the loop
                    ' to decide on the grand total.
                    VchCount = VchCount + 1
                    ' Per-type counters restart here. GDrTotal and GCrTotal are not reset, so they
                    ' carry the sum across all types.
                    Angrid = 0
                    DrTotal = 0.0
                    CrTotal = 0.0
                    OTotal = 0.0

                    FooterParty = ""
                    While Not GridFillRecordset.EOF

                        expl = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = expl + 1

                        ' A null field leaves its cell empty. Val then reads that empty cell as 0
                        ' in the totals below.
                        If Not IsDBNull(GridFillRecordset.Fields("Mno").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(expl, 0, GridFillRecordset.Fields("Mno").Value)
                        End If

                        If Not IsDBNull(GridFillRecordset.Fields("Mdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(expl, 1, Format$(GridFillRecordset.Fields("Mdate").Value, "dd/MM/yy"))
                        End If

                        If Not IsDBNull(GridFillRecordset.Fields("Party").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(expl, 2, GridFillRecordset.Fields("Party").Value)
                        End If

                        If Not IsDBNull(GridFillRecordset.Fields("CrAmount").Value) Then
                            ' The format always gives two decimals with no thousands separator.
                            ' For example, 1234.567 becomes 1234.57 and 5 becomes 5.00.
                            .MSHFlexGrid1.set_TextMatrix(expl, 3, Format$(GridFillRecordset.Fields("CrAmount").Value, "########0.00"))
                        End If

                        If Not IsDBNull(GridFillRecordset.Fields("DrAmount").value) Then
                            .MSHFlexGrid1.set_TextMatrix(expl, 4, Format$(GridFillRecordset.Fields("DrAmount").value, "########0.00"))
                        End If

                        If Not IsDBNull(GridFillRecordset.Fields("remarks").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(expl, 5, GridFillRecordset.Fields("remarks").Value)
                        End If

                        ' Totals are added back from the grid text, not from the fields, so they
                        ' sum the rounded two-decimal values. DrTotal and GDrTotal take column 3
                        ' (CR AMT), while CrTotal and GCrTotal take column 4 (DR AMT).
                        DrTotal = Val(DrTotal) + Val(.MSHFlexGrid1.get_TextMatrix(expl, 3))
                        GDrTotal = Val(GDrTotal) + Val(.MSHFlexGrid1.get_TextMatrix(expl, 3))
                        CrTotal = Val(CrTotal) + Val(.MSHFlexGrid1.get_TextMatrix(expl, 4))
                        GCrTotal = Val(GCrTotal) + Val(.MSHFlexGrid1.get_TextMatrix(expl, 4))

                        Angrid = Angrid + 1
                        GridFillRecordset.MoveNext()

                    End While

                    ' A type with a single entry gets no TOTAL row, since that row would repeat
                    ' its amounts.
                    If Angrid > 1 Then

                        expl = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = expl + 1

                        ' Row and Col select the cell before CellFontBold is set, because the bold
                        ' style applies to the current cell only.
                        .MSHFlexGrid1.Row = expl
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(expl, 0, "TOTAL : ")

                        .MSHFlexGrid1.Row = expl
                        .MSHFlexGrid1.Col = 3
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(expl, 3, Format(Val(DrTotal), "########0.00"))

                        .MSHFlexGrid1.Row = expl
                        .MSHFlexGrid1.Col = 4
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(expl, 4, Format(Val(CrTotal), "########0.00"))
                    End If
                End If

                ' The detail recordset is closed before the next type so that the variable can be
                ' reopened.
                If Not IsNothing(GridFillRecordset) Then
                    If GridFillRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then
                        GridFillRecordset.Close()
                    End If
                    GridFillRecordset = Nothing
                End If
                GridFillRecordset1.MoveNext()
            End While

            ' Angrid still holds the count from the last type that had rows. For example, with one
            ' type and 3 entries, VchCount is 1 and Angrid is 3, so a grand total is still
            ' written. One type with one entry gives no G TOTAL.
            If VchCount > 1 Or Angrid > 1 Then

                ' Two rows are added. The first stays blank as a spacer, and G TOTAL goes in the
                ' second.
                expl = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = expl + 1
                expl = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = expl + 1

                .MSHFlexGrid1.set_TextMatrix(expl, 0, "G TOTAL : ")

                .MSHFlexGrid1.Row = expl
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow

                ' Column 3 gets the running sum of column 3 and column 4 the sum of column 4,
                ' matching the per-type TOTAL rows.
                .MSHFlexGrid1.set_TextMatrix(expl, 3, Format(Val(GDrTotal), "########0.00"))

                .MSHFlexGrid1.Row = expl
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellBackColor = Color.Yellow

                .MSHFlexGrid1.set_TextMatrix(expl, 4, Format(Val(GCrTotal), "########0.00"))

                .MSHFlexGrid1.Row = expl
                .MSHFlexGrid1.Col = 4
                .MSHFlexGrid1.CellBackColor = Color.Yellow

            End If

            If Not IsNothing(GridFillRecordset1) Then
                If GridFillRecordset1.State = ADODB.ObjectStateEnum.adStateOpen Then
                    GridFillRecordset1.Close()
                End If
                GridFillRecordset1 = Nothing
            End If

            ' One more blank row is added at the end. Rows is therefore at least 2 at this point,
            ' so the test below always fixes only the header row.
            expl = .MSHFlexGrid1.Rows

            .MSHFlexGrid1.Rows = expl + 1

            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If

            ' Logs the form caption and up to the first 200 characters of the label text under the
            ' login operator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            Call pmsCloseProcess(MyProcessId)
        End With
        ' The connection is closed only after every recordset that used it has been read.
        objConnection.Close()

        GridFillRecordset1 = Nothing
        GridFillRecordset = Nothing

        GC.Collect()

    End Sub

End Class
