Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Shows the trading and profit and loss account for cdt1 to cdt2 on myform's grid, debit side
    ''' in columns 0-1 and credit side in columns 3-4. The trading part sets the opening stock,
    ''' the purchase and sales groups (12, 13) and the direct expenses (group 10) against the
    ''' closing stock; its gross profit or loss is carried to the profit and loss part, which adds
    ''' the indirect expenses (group 11) and the income (group 15) and ends in the net profit or
    ''' loss. A group's debit balance goes on the debit side and a credit balance on the credit side.
    ''' </summary>
    Public Sub ProfitLossAc(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal OpeningStockValue As Double, ByVal ClosingStockValue As Double, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rsparty As New ADODB.Recordset
        Dim rscompany As New ADODB.Recordset
        Dim rsgroup As New ADODB.Recordset
        rsparty.Open("select * from party order by pname", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        rscompany.Open("select * from company", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim yearfrom As Date = rscompany.Fields("yearfrom").Value
        Dim grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = myform.MSHFlexGrid1

        myform.Show()
        myform.Text = "Trading & Profit-Loss A/c"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Trading & Profit-Loss A/c From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        AccountSidesGrid(grid, "Particulars", "Particulars")

        ' The purchase and sales figures are the group rows of the balancesheet work table, which
        ' MR_ReturnProfitLossAc rebuilds for the profit and loss groups.
        Dim rsnone As New ADODB.Recordset
        MR_ReturnProfitLossAc(myform, constring, yearfrom, cdt1, cdt2, OpeningStockValue, ClosingStockValue, rsnone, rsnone, rsnone)

        Dim drrow As Integer = 1, crrow As Integer = 1
        Dim drtotal, crtotal, amount, result As Double
        For part = 1 To 2
            If part = 1 Then
                AccountSideRow(grid, drrow, 0, "To Opening Stock", OpeningStockValue)
                drtotal = OpeningStockValue
                crtotal = ClosingStockValue
            Else
                ' The gross result is brought down on the side opposite to where it was carried.
                drrow = Math.Max(drrow, crrow) + 1
                crrow = drrow
                drtotal = 0
                crtotal = 0
                If result >= 0 Then
                    AccountSideRow(grid, crrow, 3, "By Gross Profit b/d", result)
                    crtotal = result
                Else
                    AccountSideRow(grid, drrow, 0, "To Gross Loss b/d", -result)
                    drtotal = -result
                End If
            End If
            For Each groupno As Integer In If(part = 1, New Integer() {12, 13, 10}, New Integer() {11, 15})
                rsgroup = New ADODB.Recordset
                If groupno = 12 Or groupno = 13 Then
                    rsgroup.Open("select groupname,clbalance from balancesheet where gtype = 'G' and groupaccno = " & groupno, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    amount = Val(rsgroup.Fields("clbalance").Value & "") + BsheetVal(groupno, constring)
                Else
                    rsgroup.Open("select groupname from groupaccount where groupaccno = " & groupno, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If groupno = 10 Then amount = Val(MR_ExpenseDirectOpng(constring, groupno, cdt1, cdt2, rsparty, rscompany) & "")
                    If groupno = 11 Then amount = Val(MR_ExpenseInDirectOpng(constring, groupno, cdt1, cdt2, rsparty, rscompany) & "")
                    If groupno = 15 Then amount = Val(MR_INCOMEACNTOpng(constring, groupno, cdt1, cdt2, rsparty, rscompany) & "")
                End If
                If rsgroup.RecordCount > 0 And amount > 0 Then
                    AccountSideRow(grid, drrow, 0, "To " & rsgroup.Fields("groupname").Value, amount)
                    drtotal = drtotal + amount
                ElseIf rsgroup.RecordCount > 0 And amount < 0 Then
                    AccountSideRow(grid, crrow, 3, "By " & rsgroup.Fields("groupname").Value, -amount)
                    crtotal = crtotal - amount
                End If
                If rsgroup.State = 1 Then rsgroup.Close()
            Next
            If part = 1 Then AccountSideRow(grid, crrow, 3, "By Closing Stock", ClosingStockValue)
            result = crtotal - drtotal
            If result >= 0 Then
                AccountSideRow(grid, drrow, 0, If(part = 1, "To Gross Profit c/d", "To Net Profit"), result)
            Else
                AccountSideRow(grid, crrow, 3, If(part = 1, "By Gross Loss c/d", "By Net Loss"), -result)
            End If
            ' Both sides close on one total row.
            drrow = Math.Max(drrow, crrow)
            crrow = drrow
            AccountSideRow(grid, drrow, 0, "Total", Math.Max(drtotal, crtotal))
            AccountSideRow(grid, crrow, 3, "Total", Math.Max(drtotal, crtotal))
            grid.Row = drrow - 1
            grid.Col = 0
            grid.CellBackColor = Color.Yellow
            grid.Col = 3
            grid.CellBackColor = Color.Yellow
        Next
        grid.Rows = drrow

        If rsparty.State = 1 Then rsparty.Close()
        If rscompany.State = 1 Then rscompany.Close()
        If cn.State = 1 Then cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

    ''' <summary>Clears the grid into the two-sided account layout: a name and an amount column on each side.</summary>
    Private Sub AccountSidesGrid(ByVal grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal leftHeading As String, ByVal rightHeading As String)
        grid.Clear()
        grid.Rows = 3
        grid.Cols = 5
        grid.FixedRows = 1
        Dim heading() As String = {leftHeading, "Amount", "", rightHeading, "Amount"}
        For col = 0 To 4
            grid.TextMatrix(0, col) = heading(col)
            grid.ColWidth(col) = If(col = 2, 300, If(col Mod 3 = 0, 3500, 1500))
            grid.ColAlignment(col) = If(col Mod 3 = 0, 1, 7)
        Next
    End Sub

    ''' <summary>
    ''' Writes a name and an amount on one side of a two-sided account grid (column 0 or 3) at
    ''' that side's next row, which it then moves on. A negative amount shows as (-) and its size.
    ''' The grid keeps a spare row below either side, as BsheetRecord expects.
    ''' </summary>
    Private Sub AccountSideRow(ByVal grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByRef row As Integer, ByVal col As Integer, ByVal name As String, ByVal amount As Double)
        If grid.Rows < row + 3 Then grid.Rows = row + 3
        grid.TextMatrix(row, col) = name
        grid.TextMatrix(row, col + 1) = If(amount < 0, "(-)", "") & Format(Math.Abs(amount), "########0.00")
        row = row + 1
    End Sub

End Class
