Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Shows the balance sheet as on cdt2 on myform's grid, liabilities in columns 0-1 and assets
    ''' in columns 3-4. The stock values are worked out as ProfitLossAc_MAIN does, and
    ''' MR_ReturnProfitLossAc gives the profit or loss, which stands on the liabilities side
    ''' (a loss on the assets side). Every balance-sheet group ('B') is added to the balancesheet
    ''' work table with its accounts' closing balances, the stock account at the closing stock; the
    ''' top groups named in SingleRecord (the picked ones, or all) are shown with their totals and,
    ''' through BsheetRecord, their sub-groups.
    ''' </summary>
    Public Sub BalanceSheetSub(ByVal myform As Object, ByVal constring As String, ByVal FromDate As String, ByVal Todate As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal CompanyWisenew As String, ByVal SingleRecord() As String, ByVal Flag() As Integer, ByVal SK_FrmCusparty1 As SK_FrmCusparty, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rsparty As New ADODB.Recordset
        Dim rscompany As New ADODB.Recordset
        Dim rsparam As New ADODB.Recordset
        Dim rsgroup As New ADODB.Recordset
        Dim rsbs As New ADODB.Recordset
        ' Only the first company row and the first parameter row are read; the parties are
        ' filtered per group further down.
        rsparty.Open("select * from party order by pname", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        rscompany.Open("select * from company", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        rsparam.Open("select * from parameter", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Stock, tax, round, discount and freight figures are all taken from this year start.
        Dim yearfrom As Date = rscompany.Fields("yearfrom").Value
        Dim grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = myform.MSHFlexGrid1

        myform.Show()
        myform.Text = "Balance Sheet"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Balance Sheet As On : " & Format(cdt2, "dd/MM/yy")
        JK_ShowProgressbar("Balance Sheet ", "Preparing...", myform, 0, 0, "")

        Dim OpeningStockValue, ClosingStockValue As Double
        ' The opening stock covers yearfrom to the day before cdt1; a non-zero opstockvalue in the
        ' parameter table replaces it.
        OpeningStockValue = MR_ReturnOpeningStockValueTotal_17122019(constring, yearfrom, cdt1.AddDays(-1), 1)
        If rsparam.Fields("opstockvalue").Value <> 0 Then OpeningStockValue = rsparam.Fields("opstockvalue").Value
        ' The closing stock is the opening stock plus the figures for modes 2 and 3 over cdt1 to
        ' cdt2; e.g. 1000 + 500 + (-200) gives 1300, unless clstockvalue is non-zero.
        ClosingStockValue = OpeningStockValue + MR_ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 2) + MR_ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 3)
        If rsparam.Fields("clstockvalue").Value <> 0 Then ClosingStockValue = rsparam.Fields("clstockvalue").Value
        Dim rsnone As New ADODB.Recordset
        ' An unopened recordset is passed in all three recordset slots; Val of the result & ""
        ' gives 0 when Nothing comes back, and a positive value is treated as profit further down.
        Dim profit As Double = Val(MR_ReturnProfitLossAc(myform, constring, yearfrom, cdt1, cdt2, OpeningStockValue, ClosingStockValue, rsnone, rsnone, rsnone) & "")

        ' Balance-sheet groups and their accounts join the profit and loss rows in the work table.
        rsbs.Open("select * from balancesheet", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
        rsgroup.Open("select * from groupaccount where accountbook = 'B' order by groupname", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim pcode As Integer
        Dim balance, grouptotal As Double
        Do While Not rsgroup.EOF
            ' The Stop check runs once per group, so a Stop ends the sheet between groups.
            If JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
            grouptotal = 0
            ' Setting the filter also moves rsparty to its first matching record, so each group's
            ' inner loop starts at the top.
            rsparty.Filter = "accounttype = " & rsgroup.Fields("groupaccno").Value
            Do While Not rsparty.EOF
                pcode = rsparty.Fields("pcode").Value
                ' Account 4 takes the closing stock, accounts of group 20 their tax balance, and
                ' 8, 9 and 10 their own balances; every other account gets MR_ReturnBalance for
                ' the day after cdt2.
                If pcode = 4 Then
                    balance = ClosingStockValue
                ElseIf rsparty.Fields("accounttype").Value = 20 Then
                    balance = Val(MR_ReturnTaxBalance(pcode, constring, yearfrom, cdt2) & "")
                ElseIf pcode = 8 Then
                    balance = Val(MR_ReturnRoundBalance(constring, pcode, yearfrom, cdt2) & "")
                ElseIf pcode = 9 Then
                    balance = Val(MR_ReturnDiscountBalance(constring, pcode, yearfrom, cdt2) & "")
                ElseIf pcode = 10 Then
                    balance = Val(MR_ReturnFreightBalance(constring, pcode, yearfrom, cdt2) & "")
                Else
                    balance = Val(MR_ReturnBalance(constring, pcode, cdt2.AddDays(1)) & "")
                End If
                grouptotal = grouptotal + balance
                rsbs.AddNew()
                ' An account row stores the party code in groupaccno and its group's number in
                ' groupunder, with gtype "L" marking it as an account.
                rsbs.Fields("groupaccno").Value = pcode
                rsbs.Fields("groupname").Value = rsparty.Fields("pname").Value
                rsbs.Fields("clbalance").Value = Format(balance, "#########0.00")
                rsbs.Fields("groupunder").Value = rsgroup.Fields("groupaccno").Value
                rsbs.Fields("gtype").Value = "L"
                rsbs.Update()
                rsparty.MoveNext()
            Loop
            ' The group row copies five fields from groupaccount and stores the sum of its
            ' accounts, with gtype "G".
            rsbs.AddNew()
            For Each field As String In New String() {"groupname", "groupaccno", "grouptype", "groupunder", "accountbook"}
                rsbs.Fields(field).Value = rsgroup.Fields(field).Value
            Next
            rsbs.Fields("clbalance").Value = Format(grouptotal, "#########0.00")
            rsbs.Fields("gtype").Value = "G"
            rsbs.Fields("showrec").Value = True
            rsbs.Update()
            rsgroup.MoveNext()
        Loop
        ' The filter is removed so that rsparty shows all parties again.
        rsparty.Filter = ADODB.FilterGroupEnum.adFilterNone
        If rsbs.State = 1 Then rsbs.Close()

        AccountSidesGrid(grid, "Liabilities", "Assets")
        ' Each side keeps its own row counter, so the liabilities and assets columns fill
        ' independently.
        Dim lrow As Integer = 1, arow As Integer = 1
        Dim liabilities, assets As Double
        rsbs = New ADODB.Recordset
        ' Only top-level group rows are read back.
        rsbs.Open("select * from balancesheet where accountbook = 'B' and gtype = 'G' and groupunder = 0 order by groupname", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Do While Not rsbs.EOF
            ' A group is shown only when its name is at index 1 or later of SingleRecord and its
            ' total is non-zero; a name at index 0 counts as not picked.
            Dim k As Integer = Array.IndexOf(SingleRecord, rsbs.Fields("groupname").Value & "")
            Dim groupno As Object = rsbs.Fields("groupaccno").Value
            ' The total adds BsheetVal to the stored balance and is rounded to two decimals
            ' through Format and Val.
            Dim total As Double = Val(Format(BsheetVal(groupno, constring) + Val(rsbs.Fields("clbalance").Value & ""), "#########0.00"))
            If k > 0 And total <> 0 Then
                ' Liabilities show credit balances as plain figures; assets show debit balances so.
                If rsbs.Fields("grouptype").Value = "L" Then
                    ' A liability total of -5000 prints as 5000 and adds 5000 to liabilities.
                    AccountSideRow(grid, lrow, 0, rsbs.Fields("groupname").Value, -total)
                    liabilities = liabilities - total
                Else
                    AccountSideRow(grid, arow, 3, rsbs.Fields("groupname").Value, total)
                    assets = assets + total
                End If
                ' BsheetRecord gets both row counters so the sub-group rows continue on both
                ' sides.
                BsheetRecord(constring, groupno, grid, arow, lrow)
            End If
            rsbs.MoveNext()
        Loop
        ' A profit goes on the liabilities side; a loss goes on the assets side as a positive
        ' figure.
        If profit >= 0 Then
            AccountSideRow(grid, lrow, 0, "Profit & Loss A/c", profit)
            liabilities = liabilities + profit
        Else
            AccountSideRow(grid, arow, 3, "Profit & Loss A/c", -profit)
            assets = assets - profit
        End If
        ' The sides are compared as two-decimal text, so a difference below a cent is not shown;
        ' otherwise it goes on the smaller side, e.g. liabilities 1000 and assets 1200 put 200 on
        ' liabilities.
        If Format(liabilities, "#########0.00") <> Format(assets, "#########0.00") Then
            If liabilities < assets Then
                AccountSideRow(grid, lrow, 0, "Diff. In Balance Sheet", assets - liabilities)
            Else
                AccountSideRow(grid, arow, 3, "Diff. In Balance Sheet", liabilities - assets)
            End If
        End If
        ' Both totals go on the lower side's row and show the larger side, which equals the
        ' smaller side plus the difference.
        lrow = Math.Max(lrow, arow)
        arow = lrow
        AccountSideRow(grid, lrow, 0, "Total", Math.Max(liabilities, assets))
        AccountSideRow(grid, arow, 3, "Total", Math.Max(liabilities, assets))
        ' The grid is cut after the total row, and that row is coloured yellow in both caption
        ' columns.
        grid.Rows = lrow
        grid.Row = lrow - 1
        grid.Col = 0
        grid.CellBackColor = Color.Yellow
        grid.Col = 3
        grid.CellBackColor = Color.Yellow

        JK_CloseProgressbar()
        If rsbs.State = 1 Then rsbs.Close()
        If cn.State = 1 Then cn.Close()
        ' The log gets the title and at most 200 characters of the heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
