' Fills a form's flex grid with a receipt register for a date range, read through ADO from the
' money, moneydetail and party tables, then titles the form and shows or hides it. P_Rt1 picks the
' layout: 1 gives one row per group with debit and credit totals, and 2 lists every receipt and
' detail line under a highlighted group header, with group totals. P_Rt2 picks the grouping key:
' the receipt date (1) or its upper-cased month text (2). A single pass over the date-ordered
' recordset drives everything: a change of key closes the previous group and opens a new one,
' while group and overall totals are kept in local variables. Option Strict Off is needed because
' the form, the option values and the recordset fields are all used late-bound.
Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Label3, Text, Show and Hide, because each of them is
    ''' reached late-bound. p_Dt1 and p_Dt2 go straight into the SQL between # delimiters, so they
    ''' must already be in a date form the database accepts. cdt1 and cdt2 are used only for the
    ''' label text.
    ''' </summary>
    Public Sub Sk_MoneyReceiptRegister_NOV2009_g311218(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_BL As Object, ByVal P_Rt1 As Object, ByVal P_Rt2 As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With errors handled this way, a failing statement is skipped and the next one runs, so
        ' an unexpected null or a failed call leaves the grid partly filled instead of raising an
        ' error.
        On Error Resume Next
        Dim cnc As New ADODB.Connection
        cnc.Open(constring)

        Dim Totalcolumns, noofrecords, m, n As Integer
        Dim Fld(), fld_Renamed(), FldIndex(), MSHFlexGrid1Total() As Object
        Dim cSubject, rno, c_paycode As String
        Dim party_n, bank_date, temp_partycode, c_param, temp_bankname, temp_partybank As String
        Dim cramount, dramount As Double
        Dim m_Row1, rs1pk As Long
        Dim rt6, ccode, cno, q As String
        Dim LCount, counter2, counter3 As Integer
        Dim temp_dramount, temp_cramount, p_totin, p_totop As Double

        With myform
            P_BL = 1
            Dim rs1 As New ADODB.Recordset
            Dim rs2 As New ADODB.Recordset
            rs1pk = 200
            m_Row1 = 1

            cSubject = "Money Receipt Register From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            rno = "Gathering Information"

            If Val(P_Rt1) = 1 Then
                ' Ordering by Len(mno) before mno sorts the receipt numbers of one day by length
                ' first, so 9 comes before 10, where plain text order would put 10 first. The LEFT
                ' JOIN keeps detail lines whose pcode matches no party, and these come back with a
                ' null Party.
                q = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks,[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode Where [money].mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By [money].mdate,Len([money].mno),[money].mno"

                .MSHFlexGrid1.Clear()
                ' Only the header row remains, so in this summary layout each group's row is added
                ' directly below it.
                .MSHFlexGrid1.Rows = 1
                .MSHFlexGrid1.set_Cols(3)

                If Val(P_Rt2) = 1 Then
                    ' Column 0 holds the group key, which is either the date itself or the month
                    ' text.
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
                    .MSHFlexGrid1.set_ColWidth(0, 1700)
                    .MSHFlexGrid1.set_ColAlignment(0, 1)
                    .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                End If
                If Val(P_Rt2) = 2 Then
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
                    .MSHFlexGrid1.set_ColWidth(0, 1700)
                    .MSHFlexGrid1.set_ColAlignment(0, 1)
                    .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                End If

                m = 1
                .MSHFlexGrid1.set_TextMatrix(0, 1, "DR AMOUNT")
                .MSHFlexGrid1.set_ColWidth(1, 1500)
                ' Alignment 7 right-centres the amounts, and 1 left-centres the text.
                .MSHFlexGrid1.set_ColAlignment(1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                n = 2
                .MSHFlexGrid1.set_TextMatrix(0, 2, "CR AMOUNT")
                .MSHFlexGrid1.set_ColWidth(2, 1500)
                .MSHFlexGrid1.set_ColAlignment(2, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            Else
                If Val(P_Rt1) = 2 Then
                    ' This is the same query as the summary layout; only the grid shape and how it
                    ' is filled differ.
                    q = "SELECT 'MRT-' + [money].mno As Mno, [money].mdate As Mdate, Format([money].mdate,'MMM YY') As MMonth, party.pname As Party, moneydetail.dramount AS dramount, moneydetail.cramount AS cramount, moneydetail.acctype As Acctype, money.narration As Remarks,[Money].mop As mop,[Money].mopno As mopno,[Money].mopdate As mopdate,[Money].mopbank As mopbank,[Money].moppay As moppay FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode Where [money].mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By [money].mdate,Len([money].mno),[money].mno"

                    .MSHFlexGrid1.Clear()
                    ' Rows = 2 leaves a blank row 1 under the header, so the first group's header
                    ' lands on row 2.
                    .MSHFlexGrid1.Rows = 2
                    .MSHFlexGrid1.set_Cols(7)

                    If Val(P_Rt2) = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE/RCP NO")
                        .MSHFlexGrid1.set_ColWidth(0, 2000)
                        .MSHFlexGrid1.set_ColAlignment(0, 1)
                        .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                    End If
                    If Val(P_Rt2) = 2 Then
                        .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH/RCP NO")
                        .MSHFlexGrid1.set_ColWidth(0, 2000)
                        .MSHFlexGrid1.set_ColAlignment(0, 1)
                        .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                    End If

                    .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
                    .MSHFlexGrid1.set_ColWidth(1, 1200)
                    .MSHFlexGrid1.set_ColAlignment(1, 1)
                    .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                    .MSHFlexGrid1.set_TextMatrix(0, 2, "DESCRIPTION")
                    .MSHFlexGrid1.set_ColWidth(2, 3500)
                    .MSHFlexGrid1.set_ColAlignment(2, 1)
                    .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

                    .MSHFlexGrid1.set_TextMatrix(0, 3, "DR AMOUNT")
                    .MSHFlexGrid1.set_ColWidth(3, 1500)
                    .MSHFlexGrid1.set_ColAlignment(3, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

                    .MSHFlexGrid1.set_TextMatrix(0, 4, "CR AMOUNT")
                    .MSHFlexGrid1.set_ColWidth(4, 1500)
                    .MSHFlexGrid1.set_ColAlignment(4, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

                    .MSHFlexGrid1.set_TextMatrix(0, 5, "NARRATION")
                    .MSHFlexGrid1.set_ColWidth(5, 4000)
                    .MSHFlexGrid1.set_ColAlignment(5, 1)
                    .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

                    ' This column is filled only for receipts whose mop is not C.
                    .MSHFlexGrid1.set_TextMatrix(0, 6, "CH/DD DETAIL")
                    .MSHFlexGrid1.set_ColWidth(6, 4000)
                    .MSHFlexGrid1.set_ColAlignment(6, 1)
                    .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
                End If
            End If

            Totalcolumns = .MSHFlexGrid1.get_Cols()
            ReDim Fld(Totalcolumns)
            ReDim fld_Renamed(Totalcolumns)
            ReDim FldIndex(Totalcolumns)
            ReDim MSHFlexGrid1Total(Totalcolumns)

            ' A static cursor makes RecordCount return the real count instead of -1, and the empty
            ' check below relies on that count.
            rs1.Open(q, cnc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            noofrecords = rs1.RecordCount
            rs1pk = noofrecords + 5
            m_Row1 = 1
            ' With no records, the grid keeps only its header rows and no totals are written.
            If noofrecords > 0 Then
                Do While rs1.EOF = False
                    ' rt6 is the grouping key of this record, and ccode holds the key of the
                    ' previous record.
                    If P_Rt2 = 1 Then
                        rt6 = rs1.Fields("Mdate").Value
                    End If
                    If P_Rt2 = 2 Then
                        rt6 = UCase(rs1.Fields("MMonth").Value)
                    End If

                    ' A key change starts a new group. ccode starts unset, so the first record
                    ' always starts one.
                    If rt6 <> ccode Then
                        ' This closes the previous group in the detail layout. It adds a TOTAL row
                        ' only when the group held two or more receipts, because a single receipt
                        ' already shows its own amounts, and then adds a blank spacer row whenever
                        ' the group held any receipt.
                        If P_Rt1 = 2 And counter3 > 1 Then
                            LCount = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = LCount + 1
                            .MSHFlexGrid1.set_TextMatrix(LCount, 0, "TOTAL")
                            .MSHFlexGrid1.set_TextMatrix(LCount, 3, Format(Val(temp_dramount), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(LCount, 4, Format(Val(temp_cramount), "########0.00"))
                        End If
                        If P_Rt1 = 2 And counter3 > 0 Then
                            LCount = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = LCount + 1
                        End If

                        ' This is the group header row. In the summary layout the same row also
                        ' carries the group's DR and CR totals, which are rewritten after every
                        ' record because LCount keeps pointing at it.
                        LCount = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = LCount + 1

                        .MSHFlexGrid1.set_TextMatrix(LCount, 0, rt6)
                        ' The group totals restart here, and counter2 counts groups for the
                        ' grand-total test.
                        counter3 = 0
                        temp_dramount = 0
                        temp_cramount = 0
                        counter2 = counter2 + 1

                        ' Clearing cno makes the first record of every group open a new receipt
                        ' row.
                        c_paycode = ""
                        cno = ""

                        If P_Rt1 = 2 Then
                            .MSHFlexGrid1.Row = LCount
                            .MSHFlexGrid1.Col = 0
                            ' Yellow marks the group key cell, and only in the detail layout.
                            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        End If
                    End If

                    If P_Rt2 = 1 Then
                        ccode = rs1.Fields("Mdate").Value
                    End If
                    If P_Rt2 = 2 Then
                        ccode = UCase(rs1.Fields("MMonth").Value)
                    End If
                    If P_Rt1 = 2 Then
                        ' Mno already carries the MRT- prefix added by the query.
                        c_paycode = rs1.Fields("Mno").Value
                        party_n = rs1.Fields("Party").Value

                        ' A new Mno opens a receipt row with its number, date, party and
                        ' narration. Further detail lines of the same receipt get a row that holds
                        ' only the party name. In both cases LCount ends on that row, and the
                        ' line's own amounts are written there further down.
                        If c_paycode <> cno Then
                            LCount = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = LCount + 1
                            .MSHFlexGrid1.set_TextMatrix(LCount, 0, rs1.Fields("Mno").Value)
                            counter3 = counter3 + 1

                            .MSHFlexGrid1.set_TextMatrix(LCount, 1, Format(rs1.Fields("Mdate").Value, "dd/MM/yy"))

                            .MSHFlexGrid1.set_TextMatrix(LCount, 2, rs1.Fields("Party").Value)
                            If rs1.Fields("Remarks").Value <> "" Then
                                .MSHFlexGrid1.set_TextMatrix(LCount, 5, rs1.Fields("Remarks").Value)
                            End If

                            ' Cheque or draft detail is built for any mop other than C, and each
                            ' part falls back to blank when it is null or empty. For example,
                            ' Mopno 123, a null Mopdate, Mopbank X and an empty Moppay give
                            ' NO-123,DT-,X,.
                            If rs1.Fields("Mop").Value <> "C" Then

                                If Not IsDBNull(rs1.Fields("Mopno").Value) AndAlso rs1.Fields("Mopno").Value <> "" Then
                                    temp_partybank = rs1.Fields("Mopno").Value
                                Else
                                    temp_partybank = ""
                                End If

                                If Not IsDBNull(rs1.Fields("Mopdate").Value) AndAlso rs1.Fields("Mopdate").Value <> "" Then
                                    bank_date = Format(rs1.Fields("Mopdate").Value, "dd/MM/yy")
                                Else
                                    bank_date = ""
                                End If

                                If Not IsDBNull(rs1.Fields("Mopbank").Value) AndAlso rs1.Fields("Mopbank").Value <> "" Then
                                    temp_bankname = rs1.Fields("Mopbank").Value
                                Else
                                    temp_bankname = ""
                                End If

                                If Not IsDBNull(rs1.Fields("Moppay").Value) AndAlso rs1.Fields("Moppay").Value <> "" Then
                                    c_param = rs1.Fields("Moppay").Value
                                Else
                                    c_param = ""
                                End If
                                .MSHFlexGrid1.set_TextMatrix(LCount, 6, "NO-" & temp_partybank & ",DT-" & bank_date & "," & temp_bankname & "," & c_param)

                            End If

                        Else
                            LCount = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = LCount + 1
                            .MSHFlexGrid1.set_TextMatrix(LCount, 2, rs1.Fields("Party").Value)
                        End If
                        ' cno remembers this receipt so that its next detail line is treated as a
                        ' continuation.
                        cno = rs1.Fields("Mno").Value
                        temp_partycode = rs1.Fields("Party").Value

                    End If

                    ' Null or empty amounts count as zero.
                    If Not IsDBNull(rs1.Fields("Cramount").Value) AndAlso rs1.Fields("Cramount").Value <> "" Then
                        cramount = rs1.Fields("Cramount").Value
                    Else
                        cramount = 0
                    End If
                    If Not IsDBNull(rs1.Fields("dramount").Value) AndAlso rs1.Fields("dramount").Value <> "" Then
                        dramount = rs1.Fields("Dramount").Value
                    Else
                        dramount = 0
                    End If

                    ' Each total is pushed through Format and back into the Double, which rounds
                    ' it to two decimals at every step: adding 0.1 and then 0.2 stores 0.3, not
                    ' 0.30000000000000004. The temp_ values are the group totals, and p_totop and
                    ' p_totin are the overall debit and credit totals.
                    temp_dramount = Val(temp_dramount) + Val(dramount)
                    temp_dramount = Format(Val(temp_dramount), "########0.00")
                    temp_cramount = Val(temp_cramount) + Val(cramount)
                    temp_cramount = Format(Val(temp_cramount), "########0.00")

                    p_totop = Val(p_totop) + Val(dramount)
                    p_totop = Format(Val(p_totop), "########0.00")

                    p_totin = Val(p_totin) + Val(cramount)
                    p_totin = Format(Val(p_totin), "########0.00")

                    ' The summary layout overwrites the group row with the running totals, so
                    ' debits of 100 and then 50 show 100 and then 150. The detail layout writes
                    ' this line's own amounts on its row.
                    If P_Rt1 = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(LCount, 1, Format(Val(temp_dramount), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(LCount, 2, Format(Val(temp_cramount), "########0.00"))
                    Else
                        If P_Rt1 = 2 Then
                            .MSHFlexGrid1.set_TextMatrix(LCount, 3, Format(Val(dramount), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(LCount, 4, Format(Val(cramount), "########0.00"))
                        End If
                    End If

                    rno = rs1.Fields("Mno").Value

                    rs1.MoveNext()

                Loop

                ' The loop closes a group only when the next key appears, so the last group's
                ' TOTAL row is written here under the same two-receipt rule, and no spacer row
                ' follows it.
                If P_Rt1 = 2 And counter3 > 1 Then
                    LCount = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = LCount + 1
                    .MSHFlexGrid1.set_TextMatrix(LCount, 0, "TOTAL")
                    .MSHFlexGrid1.set_TextMatrix(LCount, 3, Format(Val(temp_dramount), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(LCount, 4, Format(Val(temp_cramount), "########0.00"))
                End If

                ' GRAND TOTAL follows a blank row and is written only when there were two or more
                ' groups, since with one group it would equal that group's total. The detail
                ' layout puts it in columns 3 and 4, and the summary layout in columns 1 and 2.
                If P_Rt1 = 2 And counter2 > 1 Then
                    LCount = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = LCount + 1

                    LCount = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = LCount + 1

                    .MSHFlexGrid1.set_TextMatrix(LCount, 0, "GRAND TOTAL")
                    .MSHFlexGrid1.set_TextMatrix(LCount, 3, Format(Val(p_totop), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(LCount, 4, Format(Val(p_totin), "########0.00"))

                Else
                    If P_Rt1 = 1 And counter2 > 1 Then
                        LCount = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = LCount + 1

                        LCount = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = LCount + 1

                        .MSHFlexGrid1.set_TextMatrix(LCount, 0, "GRAND TOTAL")
                        .MSHFlexGrid1.set_TextMatrix(LCount, 1, Format(Val(p_totop), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(LCount, 2, Format(Val(p_totin), "########0.00"))
                    End If
                End If

            End If

            rs1.Close()

            ' When the detail layout is grouped by date, the per-receipt DATE column repeats the
            ' header. Column 1 is therefore moved to the end and dropped, leaving six columns:
            ' DATE/RCP NO, DESCRIPTION, DR AMOUNT, CR AMOUNT, NARRATION and CH/DD DETAIL.
            If P_Rt1 = 2 And P_Rt2 = 1 Then
                .MSHFlexGrid1.set_ColPosition(1, .MSHFlexGrid1.get_Cols() - 1)
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
            End If

            ' The extra row also makes sure row 1 exists when the summary layout found no records
            ' (Rows was 1), so FixedRows = 1 and Row = 1 point at a real row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            ' When cdt1 equals h_cdt1, the title shows the start date one day after cdt1;
            ' otherwise it shows cdt1 as given.
            If cdt1 = h_cdt1 Then
                .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "Money Receipt Register From " & Format(cdt1.AddDays(1), "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
            Else
                .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "Money Receipt Register From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
            End If

            .Text = "Money Receipt Register"

            ' Any nonzero letterformat still fills the grid, but hides the form instead of showing
            ' it.
            If letterformat = 0 Then myform.Show() Else myform.Hide()

            ' State 1 is adStateOpen, so the connection is closed only if it was opened.
            If cnc.State = 1 Then cnc.Close()
        End With

    End Sub

End Class
