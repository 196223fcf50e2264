Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Lists unpaid credit sales (invoicetype 2, whole-unit balance above zero, not cancelled) for
    ''' the party codes in p_tprod, due between p_Dt1 and p_Dt2. The grid has one column per
    ''' distinct due date. Each party gets header rows, then one row per bill, with the bill's gross
    ''' under its due-date column. Party subtotals and a grand total follow. p_tprod is inserted as
    ''' a ready-made IN list, and p_Dt1 and p_Dt2 go between # delimiters as text.
    ''' </summary>
    Public Sub MR_Salesduereport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal LoginOperator As String)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0

        Dim CErrMsg As New clsPmsErrorLog

        Dim cnn As New ADODB.Connection
        cnn.Open(constring)

        Dim str As String 'for query string();
        Dim [Cstr] As String

        Dim tmploc As String

        Dim billrec As Long
        ' gtot counts the current party's bills and t_gtot sums those counts over all parties. k1
        ' is the first due-date column and l is the header row.
        Dim i, r, c, rc, gtot, t_gtot, ProcessNo, k, k1, c1, l, M As Integer
        Dim rs As New ADODB.Recordset
        ' Both arrays are indexed by grid column minus 2. p_prev_gross holds the current party's
        ' per-date sums and p_gross holds the report-wide sums.
        Dim p_prev_gross(), p_gross() As Double

        myform.Text = "|| Supplier Wise Sales OutStanding Accounts Register || "

        '------------------Report Property --------------------------

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Supplier Wise Sales OutStanding From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
        myform.Show()

        '-----Create query string to 1st count total record
        str = "select distinct duedate" _
        & " from sale" _
        & " where sale.pcode in (" & p_tprod & ") and int(sale.gross-sale.paid)> 0 and sale.invoicetype=2" _
        & " and sale.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y')" _
        & " order by sale.duedate"

        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor is used so that RecordCount returns the real number of distinct due
        ' dates. That number sizes the arrays and the grid.
        rs.Open(str, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        rc = rs.RecordCount
        ' ReDim(rc) gives indexes 0 to rc, one more than the rc due-date columns need.
        ReDim p_prev_gross(rc)
        ReDim p_gross(rc)
        r = 0
        c = 0
        k1 = 2
        M = 0
        l = 0

        myform.MSHFlexGrid1.ClearStructure()
        myform.MSHFlexGrid1.Clear()

        myform.MSHFlexGrid1.Rows = 3
        ' Two text columns come first, then one column per due date. For example, three due dates
        ' give five columns, with the dates in columns 2, 3 and 4.
        myform.MSHFlexGrid1.set_Cols(2 + rc)
        myform.MSHFlexGrid1.fixedRows = 1

        myform.MSHFlexGrid1.set_TextMatrix(r, c, "BILL NO")
        myform.MSHFlexGrid1.set_ColWidth(c, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(c, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c, 1)

        c = c + 1
        myform.MSHFlexGrid1.set_TextMatrix(r, c, "SUPPLIER ADDRESS / BILL DATE")
        myform.MSHFlexGrid1.set_ColWidth(c, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(c, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c, 1)

        c = c + 1

        Do While Not rs.EOF
            ' This dd/MM/yy header text is what each bill's due date is matched against later. The
            ' two format strings must stay identical.
            myform.MSHFlexGrid1.set_TextMatrix(r, c, Format$(rs.Fields("duedate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_ColWidth(c, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(c, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(c, 7)
            c = c + 1
            rs.MoveNext()

        Loop

        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If


        str = "select party.pname,party.pcode,party.city,party.address1,party.address2,party.address3,sale.invno,sale.invdate,sale.duedate,sale.gross,'SALE' As type" _
        & " from sale left join party on sale.pcode=party.pcode " _
        & " where sale.pcode in (" & p_tprod & ") and int(sale.gross-sale.paid)> 0 and sale.invoicetype=2" _
        & " and sale.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y')" _
        & " order by party.pname,sale.invdate"

        rs = Nothing
        rs = New ADODB.Recordset
        ' Errors are raised only while the bill query opens. After that, failures are skipped
        ' again.
        On Error GoTo 0
        rs.Open(str, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next

        r = 2
        Dim p_prevName, pname As String
        pname = ""
        p_prevName = ""

        Do While Not rs.EOF '================Start Transacfion Do

            ' The first record opens the progress window. Every later record polls it, and when
            ' pmsProcessStatus returns True the method closes everything and exits. In that case
            ' no totals are written and no user log entry is made.
            i = rs.AbsolutePosition
            billrec = i
            [Cstr] = "Supplier Wise Sale Outstanding From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
            If Val(billrec) = 1 Then
                ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", [Cstr])
            Else
                If pmsProcessStatus(ProcessNo, "") Then
                    rs.Close()
                    rs = Nothing
                    pmsCloseProcess(ProcessNo)
                    cnn.Close()
                    Exit Sub
                End If
            End If
            tmploc = "Gathering Information....." 'variable display information
            c = 0

            '===============Start of foreach Record of Main table
            pname = rs.Fields("pname").Value

            ' Rows are ordered by party name, so a party's bills are consecutive. A
            ' case-insensitive match with the previous name skips the party header.
            If UCase(pname) = UCase(p_prevName) Then
                GoTo Sameinv
            End If

            '===========================Sub Total

            If gtot > 1 Then

                ' A subtotal row is written only when the previous party had more than one bill. A
                ' single-bill party gets no TOTAL row.
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.Col = c1
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(r, c1, "TOTAL : " & Val(gtot))
                For M = k1 To myform.MSHFlexGrid1.get_Cols() - 1
                    myform.MSHFlexGrid1.Row = r
                    myform.MSHFlexGrid1.Col = M
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(r, M, Format$(p_prev_gross(M - 2), "########0.00"))
                Next
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r = r + 1

            End If

            '===========================Sub Total Ends here

            t_gtot = t_gtot + gtot

            ' The previous party's bill count was added to t_gtot just above. For the first party
            ' it is still 0.
            gtot = 0

            For M = 0 To rc
                p_prev_gross(M) = 0
            Next

            k = r
            ' Column 1 holds party headers and TOTAL labels, while column c (0) holds bill
            ' numbers.
            c1 = 1

            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = c1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Three header rows (name in yellow, city, first address line) move r down by 3.
            myform.MSHFlexGrid1.set_TextMatrix(r, c1, rs.Fields("pname").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1

            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = c1
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(r, c1, "CITY : " & rs.Fields("city").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1

            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = c1
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(r, c1, "ADDRESS : " & rs.Fields("address1").Value)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1

Sameinv:
            p_prevName = rs.Fields("pname").Value

            ' Scans the header row for this bill's due date. Cells before the match get "0.00",
            ' and Exit For leaves M on the matching column. With dates D1, D2, D3 in columns 2 to
            ' 4, a bill due D2 puts "0.00" in column 2 and stops at M=3, leaving column 4 blank.
            For M = k1 To myform.MSHFlexGrid1.get_Cols() - 1

                If CStr(myform.MSHFlexGrid1.get_TextMatrix(l, M)) = Format$(rs.Fields("duedate").Value, "dd/MM/yy") Then Exit For
SkipMatching:
                myform.MSHFlexGrid1.set_TextMatrix(r, M, "0.00")

            Next

            If rs.Fields("type").Value = "SALE" Then
                myform.MSHFlexGrid1.set_TextMatrix(r, c, "SALE-" & Trim(rs.Fields("invno").Value))
            ElseIf rs.Fields("type").Value = "TOUT" Then
                myform.MSHFlexGrid1.set_TextMatrix(r, c, "TOUT-" & Trim(rs.Fields("invno").Value))
            End If

            ' c moves to column 1 for the invoice date.
            c = c + 1
            myform.MSHFlexGrid1.set_TextMatrix(r, c, Format$(rs.Fields("invdate").Value, "dd/MM/yy"))

            ' If no header matched, the loop left M equal to the column count, so the gross is not
            ' placed or summed.
            If M <= CInt(myform.MSHFlexGrid1.get_Cols() - 1) Then
                myform.MSHFlexGrid1.set_TextMatrix(r, M, Format$(rs.Fields("gross").Value, "########0.00"))
                ' M-2 maps the matched column to its array slot, so column 3 maps to index 1.
                p_prev_gross(M - 2) = p_prev_gross(M - 2) + Val(rs.Fields("gross").Value)
                p_gross(M - 2) = p_gross(M - 2) + Val(rs.Fields("gross").Value)
            End If

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1
            gtot = gtot + 1


            rs.MoveNext()

        Loop

        ' The last party has no following party to trigger its subtotal, so it is written here
        ' under the same more-than-one-bill rule.
        If gtot > 1 Then
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = c1
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(r, c1, "TOTAL : " & Val(gtot))

            For M = k1 To myform.MSHFlexGrid1.get_Cols() - 1
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.Col = M
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(r, M, Format$(p_prev_gross(M - 2), "########0.00"))
            Next
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1

        End If

SkipBill:
        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If

        ' The first two columns are frozen only when there are more than six due-date columns.
        If myform.MSHFlexGrid1.get_Cols() > 8 Then
            myform.MSHFlexGrid1.FixedCols = 2
        End If

        ' Adds the last party's count, so the G TOTAL label shows the number of bills listed.
        t_gtot = t_gtot + gtot

        ' Leaves one blank row before the grand total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        r = r + 1

        myform.MSHFlexGrid1.Row = r
        myform.MSHFlexGrid1.Col = c1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' With no bill records, c1 is still 0, so the label lands in column 0.
        myform.MSHFlexGrid1.set_TextMatrix(r, c1, "G TOTAL : " & Val(t_gtot))


        For M = k1 To myform.MSHFlexGrid1.get_Cols() - 1
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = M
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Column totals come from p_gross, which is never reset between parties.
            myform.MSHFlexGrid1.set_TextMatrix(r, M, (Format$(p_gross(M - 2), "########0.00")))
        Next

        For M = k1 To myform.MSHFlexGrid1.get_Cols() - 1
            ' Headers switch to "dd MMM yy" only after every bill has been matched, because the
            ' matching needs the dd/MM/yy text. CDate reads that text back as a date.
            myform.MSHFlexGrid1.set_TextMatrix(l, M, Format$(CDate(myform.MSHFlexGrid1.get_TextMatrix(l, M)), "dd MMM yy"))
        Next

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        r = r + 1

        pmsCloseProcess(ProcessNo)
        ' Logs the form title and at most the first 200 characters of the period label for
        ' LoginOperator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cnn.Close()

        rs = Nothing
        GC.Collect()
    End Sub
End Class
