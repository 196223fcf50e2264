Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds a voucher-type report in the form's flex grid for a date range and a caller-supplied
    ''' list of voucher types. The distinct types found in Mjournal drive an outer loop. For each
    ''' type, the Vchtype row's entype picks which journal detail lines to fetch: credit lines,
    ''' debit lines, or both. Each type with lines gets a yellow heading row, one row per line and a
    ''' bold total row, and every line also feeds a grand total written at the end. A progress
    ''' window is opened and polled while rows are added, and cancelling it closes everything and
    ''' leaves the routine early.
    ''' </summary>
    Public Sub SK_VoucherTypeMnodetail_g31072019(ByVal myform As Object, ByVal constring As String,
                                            ByVal cdt1 As Date, ByVal cdt2 As Date,
                                            ByVal p_Dt1 As String, ByVal p_Dt2 As String,
                                            ByVal P_TSalesman As Object, ByVal LoginOperator As String)

        ' Any failing statement is skipped and the next one runs, so a missing field or failed
        ' query leaves values at their last state instead of stopping the report.
        On Error Resume Next
        Dim pmsCon As ADODB.Connection
        pmsCon = New ADODB.Connection
        pmsCon.Open(constring)

        Dim cSQL As String
        Dim rs As ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        rs = New ADODB.Recordset
        rs1 = New ADODB.Recordset

        Dim Ent_Type As Integer

        Dim CTR As Integer, [cstr] As String, ProcessId As Integer
        Dim TypeCtr As Integer
        Dim msg1 As String, msg2 As String, msg3 As String, msg4 As String
        Dim Party_Name As String, Pname As String, vchtype As String, IsChecked As Integer
        Dim DrAmount As Double, CrAmount As Double, ctrno As Long

        Dim GRDR As Double, GRCR As Double, SGDR As Double, SGCR As Double, FORDR As Double, FORCR As Double

        With myform
            ' Row 0 holds the headings and row 1 stays blank, because every data row is appended
            ' at the index equal to the current Rows count, starting at 2.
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
            ' The two amount columns use alignment 7, which right-aligns them; the text columns
            ' use 1, which left-aligns them.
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

            ' P_TSalesman is spliced straight into IN ( ), so it must already be a comma-separated
            ' list of quoted type names. The date strings sit inside # # literals, so they must be
            ' in a form the database reads as dates.
            cSQL = "Select Distinct Type As vchtype From Mjournal Where Type in (" & P_TSalesman & ")" &
                   " and mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"


            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' A static cursor is needed so the detail recordsets report a usable RecordCount and
            ' AbsolutePosition.
            rs1.Open(cSQL, pmsCon, CursorTypeEnum.adOpenStatic)


            Dim TypeName As String
            Dim i As Integer, J As Integer

            Do While rs1.EOF = False

                rs = Nothing
                rs = New ADODB.Recordset
                ' Single quotes in the type name are doubled so the name stays one SQL string
                ' literal.
                rs.Open("Select * From Vchtype Where VchName = '" & Replace(rs1.Fields("vchtype").Value & "", "'", "''") & "'", pmsCon, CursorTypeEnum.adOpenStatic)

                If Not IsDBNull(rs.Fields("type").Value) Then
                    TypeName = rs.Fields("type").Value
                Else
                    TypeName = ""
                End If

                ' Ent_Type is reset for every type, so a type whose entype is null matches no
                ' branch below and produces no rows.
                Ent_Type = 0
                If Not IsDBNull(rs.Fields("entype").Value) Then
                    Ent_Type = rs.Fields("Entype").Value
                End If

                ' The lookup recordset is closed here because rs is reused for the detail query.
                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                    rs = Nothing
                End If

                [cstr] = ""
                ' Entype 1 keeps detail lines with a zero debit (the credit side), and entype 2
                ' keeps those with a zero credit. The column order differs between branches, but
                ' the aliases match, so the fields are read by name.
                If Ent_Type = 1 Then

                    [cstr] = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Dramount As DrAmount , Mjournaldetail.Cramount As CrAmount, mjournal.narration as remarks" &
                                  " From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode" &
                                  " And Val(Mjournaldetail.Dramount) = '0' And Mjournaldetail.Type = '" & Replace(rs1.Fields("vchtype").Value & "", "'", "''") & "'" &
                                  " And  Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"

                ElseIf Ent_Type = 2 Then

                    [cstr] = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks" &
                           " From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode" &
                           " And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(rs1.Fields("vchtype").Value & "", "'", "''") & "'" &
                           " And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"

                ElseIf Ent_Type = 3 Then

                    ' Entype 3 combines both sides. UNION removes duplicate rows, so a line with
                    ' both amounts zero, which matches both halves, is listed once.
                    msg1 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount ,Mjournaldetail.Dramount As DrAmount , mjournal.narration as remarks" &
                           " From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode" &
                           " And Val(Mjournaldetail.Dramount) = '0' And  Mjournaldetail.Type = '" & Replace(rs1.Fields("vchtype").Value & "", "'", "''") & "'" &
                           " And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                    msg2 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate , Party.Pname As Party,Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks" &
                           " From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode" &
                           " And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(rs1.Fields("vchtype").Value & "", "'", "''") & "'" &
                           " And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                    ' The ORDER BY of a UNION applies to the combined result and uses the aliases
                    ' mdate and Mno.
                    [cstr] = msg1 & " Union " & msg2 & " Order By mdate,Mno"

                End If

                rs = Nothing
                rs = New ADODB.Recordset
                ' J stays 0 when no query was built or the open failed, so that type adds nothing
                ' to the grid.
                J = 0
                If [cstr] <> "" Then
                    rs.Open([cstr], pmsCon, CursorTypeEnum.adOpenStatic)
                    J = rs.RecordCount
                End If
                If J > 0 Then

                    ' CellBackColor colours only the current cell, so Row and Col are set to the
                    ' new heading cell first.
                    CTR = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = CTR + 1
                    .MSHFlexGrid1.set_TextMatrix(CTR, 0, rs1.Fields("vchtype").Value)
                    .MSHFlexGrid1.Row = CTR
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' TypeCtr counts only the types that produced rows and is later used to decide
                    ' whether a grand total is written.
                    TypeCtr = TypeCtr + 1

                    ' The per-type sums restart for each type, while GRCR and GRDR keep
                    ' accumulating across all types.
                    i = 0
                    FORCR = 0
                    FORDR = 0
                    SGCR = 0
                    Party_Name = ""


                    While rs.EOF = False

                        ' AbsolutePosition restarts at 1 for each type's recordset, so the first
                        ' line of every type opens a progress window and stores its id, and later
                        ' lines poll that window.
                        ctrno = rs.AbsolutePosition
                        Dim strProcess As String
                        Dim strProcess1 As String

                        strProcess = "Multi Type Voucher Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                        If Val(ctrno) = 1 Then
                            ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", strProcess)
                        Else
                            ' A true status closes the recordsets and the connection and exits, so
                            ' no totals are written and the form is not shown.
                            If pmsProcessStatus(ProcessId, "") = True Then
                                rs.Close()
                                rs1.Close()
                                pmsCon.Close()
                                pmsCloseProcess(ProcessId)
                                Exit Sub
                            End If
                        End If

                        strProcess1 = "Gathering Information....."

                        CTR = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CTR + 1

                        If Not IsDBNull(rs.Fields("Mno").Value) Then .MSHFlexGrid1.set_TextMatrix(CTR, 0, rs.Fields("Mno").Value)
                        If Not IsDBNull(rs.Fields("Mdate").Value) Then .MSHFlexGrid1.set_TextMatrix(CTR, 1, Format(rs.Fields("Mdate").Value, "dd/MM/yy"))
                        If Not IsDBNull(rs.Fields("Party").Value) Then .MSHFlexGrid1.set_TextMatrix(CTR, 2, rs.Fields("Party").Value)
                        If Not IsDBNull(rs.Fields("CrAmount").Value) Then .MSHFlexGrid1.set_TextMatrix(CTR, 3, Format(rs.Fields("CrAmount").Value, "########0.00"))
                        If Not IsDBNull(rs.Fields("DrAmount").Value) Then .MSHFlexGrid1.set_TextMatrix(CTR, 4, Format(rs.Fields("DrAmount").Value, "########0.00"))
                        If Not IsDBNull(rs.Fields("remarks").Value) Then .MSHFlexGrid1.set_TextMatrix(CTR, 5, rs.Fields("remarks").Value)

                        ' Totals are read back from the formatted cell text, so they add
                        ' two-decimal rounded values; 10.256 is added as 10.26. A null amount
                        ' leaves the cell blank, and Val of a blank cell gives 0.
                        FORCR = Val(FORCR) + Val(.MSHFlexGrid1.get_TextMatrix(CTR, 3))
                        GRCR = Val(GRCR) + Val(.MSHFlexGrid1.get_TextMatrix(CTR, 3))

                        FORDR = Val(FORDR) + Val(.MSHFlexGrid1.get_TextMatrix(CTR, 4))
                        GRDR = Val(GRDR) + Val(.MSHFlexGrid1.get_TextMatrix(CTR, 4))


                        i = i + 1

                        rs.MoveNext()
                    End While

                    ' A type with a single line gets no total row, since its total would equal
                    ' that line.
                    If i > 1 Then

                        CTR = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CTR + 1

                        .MSHFlexGrid1.Row = CTR
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True

                        .MSHFlexGrid1.set_TextMatrix(CTR, 0, "TOTAL : ")

                        .MSHFlexGrid1.Row = CTR
                        .MSHFlexGrid1.Col = 3
                        .MSHFlexGrid1.CellFontBold = True

                        .MSHFlexGrid1.set_TextMatrix(CTR, 3, Format(Val(FORCR), "########0.00"))

                        .MSHFlexGrid1.Row = CTR
                        .MSHFlexGrid1.Col = 4
                        .MSHFlexGrid1.CellFontBold = True

                        .MSHFlexGrid1.set_TextMatrix(CTR, 4, Format(Val(FORDR), "########0.00"))

                    End If

                End If

                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                    rs = Nothing
                End If

                rs1.MoveNext()
            Loop

            ' i still holds the line count of the last type that had rows. One type with 3 lines
            ' gives TypeCtr = 1 and i = 3, so a grand total is written; one type with 1 line gives
            ' neither condition, so none is written.
            If TypeCtr > 1 Or i > 1 Then

                ' Two rows are added so that one blank row separates the grand total from the last
                ' type's rows.
                CTR = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = CTR + 1

                CTR = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = CTR + 1

                .MSHFlexGrid1.set_TextMatrix(CTR, 0, "GRAND TOTAL : ")

                .MSHFlexGrid1.Row = CTR
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow

                .MSHFlexGrid1.set_TextMatrix(CTR, 3, Format(Val(GRCR), "########0.00"))

                .MSHFlexGrid1.Row = CTR
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellBackColor = Color.Yellow


                .MSHFlexGrid1.set_TextMatrix(CTR, 4, Format(Val(GRDR), "########0.00"))

                .MSHFlexGrid1.Row = CTR
                .MSHFlexGrid1.Col = 4
                .MSHFlexGrid1.CellBackColor = Color.Yellow

            End If



            If Not IsNothing(rs1) Then
                If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
                rs1 = Nothing
            End If

            ' A trailing blank row is added. Rows is at least 2 at this point, so the header row
            ' is made fixed.
            CTR = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = CTR + 1
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If

            .Text = "|| Multi Type Voucher (Other Report) ||"
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Multi Type Voucher Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Show()
            ' Only the id from the most recent progress window is closed here.
            pmsCloseProcess(ProcessId)
        End With

        pmsCon.Close()
        rs1 = Nothing
        rs = Nothing
        GC.Collect()

    End Sub

End Class
