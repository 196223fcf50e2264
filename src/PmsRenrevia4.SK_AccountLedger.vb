Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Account ledger of the parties in CollString1 (comma list of pcodes), laid out as
    ''' GroupLedger_main lays out the group ledger: for each party the ledger body of its account
    ''' type (GroupVLedger for 12 and 13, GroupV2Ledger for the tax accounts, 20, GroupLedger for
    ''' the rest) writes its name, opening, one row an entry with the running balance and the
    ''' totals. ThingString 2 (MONTHLY) turns each party's entries into one row a month: that
    ''' month's debits and credits and the balance at its end. CollString2 and seconed are kept
    ''' on the report stack by the caller.
    ''' </summary>
    Public Sub SK_AccountLedger(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal CollString1 As String, ByVal CollString2 As String, ByVal seconed As Object, ByVal ThingString As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim g As Object = myform.MSHFlexGrid1
        Dim nxt, start, w, r, col As Integer
        Dim no As Object
        Dim mon, bal As String
        Dim dr, cr As Double
        myform.Show()
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "ACCOUNT LEDGER"
        myform.Label3.Text = "Account Ledger " & IIf(ThingString = 2, "Monthly", "Daily") & " From : " & Format(cdt1, "dd, MMM.yyyy") & Space(5) & " To: " & Format(cdt2, "dd,MMM.yyyy")
        g.Rows = 3
        g.Cols = 10
        g.FixedRows = 1
        For col = 0 To 9
            g.TextMatrix(0, col) = Choose(col + 1, "Date", "Particulars", "No.", "Debit Amt.", "Credit Amt.", "Balance ", "Narration", "INT RATE %", "INST AMT", "DUE AMT")
            g.ColAlignment(col) = IIf(col >= 3 And col <= 5, 7, 1)
            g.ColWidth(col) = Choose(col + 1, 1500, 3500, 1500, 2000, 2000, 2000, 3000, 1500, 2000, 2000)
        Next
        JK_ShowProgressbar("Account Ledger ", "Preparing...", myform, 0, 0, "")
        nxt = 0
        rs.Open(LedgerCommand(cn, "select pcode,accounttype from party where pcode in ({list}) order by accounttype,pname", CollString1), , ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rs.EOF
            no = rs.Fields("accounttype").Value
            start = nxt
            If no = 12 Or no = 13 Then
                nxt = GroupVLedger(myform, constring, False, p_Dt1, p_Dt2, cdt1, cdt2, no, nxt, 1, CStr(rs.Fields("pcode").Value), LoginOperator, RptMenuPath, RptLegend)
            ElseIf no = 20 Then
                nxt = GroupV2Ledger(myform, constring, False, p_Dt1, p_Dt2, cdt1, cdt2, no, nxt, 1, CStr(rs.Fields("pcode").Value), LoginOperator, RptMenuPath, RptLegend)
            Else
                nxt = GroupLedger(myform, constring, False, p_Dt1, p_Dt2, cdt1, cdt2, no, nxt, 1, CStr(rs.Fields("pcode").Value), LoginOperator, RptMenuPath, RptLegend)
            End If
            ' Monthly: the entries below the opening row fold into month rows, and the closing
            ' row (the last one written) moves up under them.
            If ThingString = 2 And nxt > start Then
                w = -1
                For r = start To nxt - 2
                    If w >= 0 Then
                        If g.TextMatrix(r, 0) <> "" Then mon = Format(CDate(g.TextMatrix(r, 0)), "MMM yyyy")
                        If g.TextMatrix(w, 0) <> mon Then w = w + 1 : dr = 0 : cr = 0
                        dr = dr + Val(g.TextMatrix(r, 3))
                        cr = cr + Val(g.TextMatrix(r, 4))
                        bal = g.TextMatrix(r, 5)
                        For col = 0 To 9
                            g.TextMatrix(w, col) = Choose(col + 1, mon, "", "", Format(dr, "########0.00"), Format(cr, "########0.00"), bal, "", "", "", "")
                        Next
                    ElseIf Left(g.TextMatrix(r, 1), 8) = "Op. Bal." Then
                        w = r
                    End If
                Next
                For col = 0 To 9
                    g.TextMatrix(w + 1, col) = g.TextMatrix(nxt - 1, col)
                    g.Row = w + 1 : g.Col = col
                    If col = 1 Or (col >= 3 And col <= 5) Then g.CellBackColor = Color.Yellow
                Next
                nxt = w + 2
                g.Rows = nxt
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        JK_CloseProgressbar()
    End Sub

    ''' <summary>
    ''' A text command on cn whose ? marks take values in order: a Date is bound as a date, a
    ''' number as a number, and a String as a comma list of numbers, which replaces the next
    ''' "{list}" in sql by one ? per item (an empty list matches nothing).
    ''' </summary>
    Private Function LedgerCommand(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal ParamArray values() As Object) As ADODB.Command
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        For Each v As Object In values
            If TypeOf v Is String Then
                Dim marks As String = ""
                Dim items As String = NumericList(v)
                If items = "" Then items = "-1"
                For Each item As String In Split(items, ",")
                    cmd.Parameters.Append(cmd.CreateParameter("p" & cmd.Parameters.Count, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , Val(item)))
                    marks = marks & IIf(marks = "", "", ",") & "?"
                Next
                Dim at As Integer = InStr(sql, "{list}")
                sql = Left(sql, at - 1) & marks & Mid(sql, at + 6)
            ElseIf TypeOf v Is Date Then
                cmd.Parameters.Append(cmd.CreateParameter("p" & cmd.Parameters.Count, ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , v))
            Else
                cmd.Parameters.Append(cmd.CreateParameter("p" & cmd.Parameters.Count, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , v))
            End If
        Next
        cmd.CommandText = sql
        Return cmd
    End Function
End Class
