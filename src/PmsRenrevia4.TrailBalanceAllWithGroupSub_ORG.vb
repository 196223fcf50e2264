' Builds a group-wise trial balance in MSHFlexGrid1 of the form passed in. For each group account
' that has something to show, it writes a yellow group-name row, optional party rows and a "Group
' Total:" row, then a balancing difference row if needed and a grand-total row. Setup opens one
' ADODB connection, several static recordsets, a party DataTable and a clsReturnBalanceTable for
' the period. The group loop then takes each party's opening balance (positive is debit, negative
' is credit) and adds the period movements chosen by party code or account type. Every party's
' figures go into the group and grand totals whether or not its row is shown. Option Strict Off is
' what lets the Object-typed form and the Object counters be used through late binding.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4
    Public Sub TrailBalanceAllWithGroupSub_ORG(ByVal Form11 As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal yearfrom As Date, ByVal gtype As Object, ByVal groupstyle() As String, ByVal ai As Object, ByVal ptype As Integer, ByVal stype As Integer, ByVal SK_FrmCusparty1 As SK_FrmCusparty)
        ' A connection, report query or balance table that cannot open raises its error to the
        ' caller. Any other runtime error is skipped and the next statement runs: a missing field
        ' or a bad conversion leaves the amounts it would have changed as they were, and the
        ' report carries on.
        On Error GoTo 0
        ' These counters and totals are Object, so their arithmetic is resolved at run time. One
        ' that is never assigned stays Nothing, and under late binding Nothing compares equal to
        ' 0.
        Dim strSql As Object
        Dim groupCount As Object
        Dim rowNo As Object
        Dim colNo As Object
        Dim totalClCr As Object
        Dim totalClDr As Object
        Dim totalDebit As Object
        Dim totalCredit As Object
        Dim openPositive As Object
        Dim openNegative As Object
        Dim totalOpDr As Object
        Dim totalOpCr As Object
        Dim progressStep As Object
        Dim positionValue As Object
        Dim processTitle As Object
        Dim processId As Object
        Dim statusText As Object
        Dim groupNo As Object
        Dim groupName As Object
        Dim headerFlag As Object
        Dim groupCredit As Object
        Dim groupDebit As Object
        Dim groupClDr As Object
        Dim groupClCr As Object
        Dim openingTotal As Object
        Dim groupOpDr As Object
        Dim groupOpCr As Object
        Dim subGroupFlag As Object
        Dim taxGroupFlag As Object
        Dim gridRow As Object
        Dim gridGroupName As Object
        Dim openBal As Object
        Dim openDr As Object
        Dim openCr As Object
        Dim amountSum As Object
        Dim amount As Object
        Dim skipTransactions As Object
        Dim districtName As Object
        Dim partyName As Object
        Dim difference As Object
        Dim errLog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        Dim rsJournalDr As New ADODB.Recordset
        Dim rsVoucherDr As New ADODB.Recordset
        Dim rsMoneyDr As New ADODB.Recordset
        Dim rsParty As New ADODB.Recordset
        Dim rsJournalCr As New ADODB.Recordset
        Dim rsMoneyCr As New ADODB.Recordset
        Dim rsGroup As New ADODB.Recordset
        Dim rsFooterCr As New ADODB.Recordset
        Dim rsFooterDr As New ADODB.Recordset
        Dim rsTaxPlan As New ADODB.Recordset
        Dim rsTemp1 As New ADODB.Recordset
        Dim rsTransferIn As New ADODB.Recordset
        Dim rsCredit As New ADODB.Recordset
        Dim rsSale As New ADODB.Recordset
        Dim rsWholesale As New ADODB.Recordset
        Dim rsTransferOut As New ADODB.Recordset
        Dim rsDebit As New ADODB.Recordset
        Dim rsFilter As New ADODB.Recordset
        Dim rsParameter2 As New ADODB.Recordset
        Dim rsPartyOpen As New ADODB.Recordset
        Dim rsCompany As New ADODB.Recordset
        Dim rsGroupList As New ADODB.Recordset
        Dim rsPartyList As New ADODB.Recordset
        Dim rsDistrict As New ADODB.Recordset
        Dim rsParameter As New ADODB.Recordset
        Dim rsMJournalCr As New ADODB.Recordset
        Dim rsMJournalDr As New ADODB.Recordset
        Dim creditAmt As Double
        Dim debitAmt As Double
        Dim balance As Double
        Dim runningBal As Double
        Dim partyCode As Long = 0
        Dim accountType As Long = 0
        Dim indirectExpense As Long = 0
        Dim dateFrom As Date
        Dim dateTo As Date
        ' optionname is filled from index 1 upward, so optionname(colNo + 1) gives the header for
        ' grid columns 0 to 8.
        Dim optionname(10) As String
        ' rsPartyOpen and rsCompany are opened while errors still propagate. Each MR_ helper below
        ' takes them as arguments.
        strSql = "select * from party order by pname"
        rsPartyOpen = Nothing
        rsPartyOpen = New ADODB.Recordset
        rsPartyOpen.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        strSql = "select * from company"
        rsCompany = Nothing
        rsCompany = New ADODB.Recordset
        rsCompany.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next

        Dim i As Integer = 0
        Dim l As Integer = 0
        runningBal = 0
        groupCount = 0
        Call Form11.Show()

        ' The grid is reset to three rows and nine columns with no fixed columns. Row 0 takes the
        ' column titles, row 1 stays blank and data starts at rowNo 2.
        Call Form11.MSHFlexGrid1.Clear()
        Form11.MSHFlexGrid1.Rows = 3
        Call Form11.MSHFlexGrid1.set_Cols(9)
        Form11.MSHFlexGrid1.FixedCols = 0
        Form11.Text = "Trial Balance Group Wise"
        Form11.Label3.Text = "Trial Balance Group Wise -  From :" & cdt1 & " To :" & cdt2
        ' rowNo is used here only as an index into optionname, from 1 to 9. It is set to the first
        ' data row again before any data is written.
        rowNo = 1
        optionname(rowNo) = "Pcode"
        rowNo = rowNo + 1
        optionname(rowNo) = "Name"
        rowNo = rowNo + 1
        optionname(rowNo) = "Head Qtr."
        rowNo = rowNo + 1
        optionname(rowNo) = "Op. Dr"
        rowNo = rowNo + 1
        optionname(rowNo) = "Op. Cr"
        rowNo = rowNo + 1
        optionname(rowNo) = "Debit"
        rowNo = rowNo + 1
        optionname(rowNo) = "Credit"
        rowNo = rowNo + 1
        optionname(rowNo) = "Cl.Bl. Dr"
        rowNo = rowNo + 1
        optionname(rowNo) = "Cl.Bl. Cr"

        Dim dtbTrailBalancetable As DataTable
        Dim balanceTable As PmsRenrevia4.clsReturnBalanceTable
        Dim pym As Double
        ' Column colNo gets title colNo + 1, so column 0 reads "Pcode" and column 3 reads "Op.
        ' Dr".
        For colNo = 0 To 8
            Form11.MSHFlexGrid1.set_TextMatrix(0, colNo, optionname(colNo + 1))
        Next
        Form11.MSHFlexGrid1.set_ColWidth(0, 900)
        Form11.MSHFlexGrid1.set_ColWidth(1, 3000)
        Form11.MSHFlexGrid1.set_ColWidth(2, 2000)
        Form11.MSHFlexGrid1.set_ColWidth(3, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(4, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(5, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(6, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(7, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(8, 1500)

        ' These are the flex grid alignment constants: 1 left-aligns the code, name and
        ' head-quarter columns, and 7 right-aligns the six amount columns.
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(2, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(3, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(4, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(5, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(6, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(7, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(8, 7)
        ' The grand totals start at zero here and keep growing across every group. They are reset
        ' nowhere else.
        rowNo = 2
        totalClCr = 0
        totalClDr = 0
        totalDebit = 0
        totalCredit = 0
        openPositive = 0
        openNegative = 0
        totalOpDr = 0
        totalOpCr = 0

        ' FieldName1 is trimmed and upper-cased before the comparison, so stored spacing and case
        ' do not matter.
        strSql = "Select FieldValue1 from parameter2 where ucase(ltrim(rtrim(FieldName1)))='DEFAULTINDIRECTEXPENSE'"
        rsParameter2.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsParameter2.State = 1 Then
            If rsParameter2.RecordCount > 0 Then
                ' Val turns the stored FieldValue1 into a number for the lookup. A party must
                ' exist with that code before the value is accepted.
                strSql = "select pcode from party where pcode=" & Val(rsParameter2.Fields("FieldValue1").Value)
                rsPartyList = Nothing
                rsPartyList = New ADODB.Recordset
                rsPartyList.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                ' indirectExpense ends as FieldValue1 only when parameter2 returned a row and the
                ' party lookup found it. A failed open, an empty result, a missing party or a
                ' skipped conversion error all leave 9. For example, FieldValue1 of 15 with party
                ' 15 present gives 15; without party 15 it gives 9.
                indirectExpense = 9
                If rsPartyList.RecordCount > 0 Then
                    indirectExpense = CLng(rsParameter2.Fields("FieldValue1").Value)
                Else
                    indirectExpense = 9
                End If
            Else
                indirectExpense = 9
            End If
        Else
            indirectExpense = 9
        End If
        rsParameter2 = Nothing

        On Error GoTo 0
        ' rsGroup drives the main loop in groupname order. rsGroupList holds only name and number
        ' and is filtered by name in the tax-group check.
        strSql = "select groupaccount.* from groupaccount  order by groupname"
        rsGroup = Nothing
        rsGroup = New ADODB.Recordset
        rsGroup.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)

        strSql = "select groupaccount.groupname,groupaccount.groupaccno from groupaccount  order by groupaccount.groupname"
        rsGroupList = Nothing
        rsGroupList = New ADODB.Recordset
        rsGroupList.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)

        ' rsPartyList is reopened with all parties, replacing the single-row lookup used for the
        ' indirect-expense check.
        strSql = "select * from party order by pname"
        rsPartyList = Nothing
        rsPartyList = New ADODB.Recordset
        rsPartyList.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        strSql = "select * from district order by districtname"
        rsDistrict = Nothing
        rsDistrict = New ADODB.Recordset
        rsDistrict.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        strSql = "select * from parameter"
        rsParameter = Nothing
        rsParameter = New ADODB.Recordset
        ' Optimistic locking is what allows the opening-stock prompt to write opstockvalue back
        ' with Update. The tax helpers also receive this recordset.
        rsParameter.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

        ' rsParty only has a per-group filter set and later cleared. The party rows the loop
        ' actually visits come from the DataTable built next.
        strSql = "select party.* from  party order by pname"
        rsParty = Nothing
        rsParty = New ADODB.Recordset
        rsParty.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The left join keeps parties without a matching district; their districtname comes back
        ' DBNull. FillTable receives the connection string, not conn.
        strSql = "select party.*,district.districtname from  party left join district on district.districtno = party.partydistrict order by pname"
        dtbTrailBalancetable = FillTable(strSql, constring)

        ' The taxplan rows, ordered by orderby, are passed to the tax balance and tax movement
        ' helpers.
        rsTaxPlan = Nothing
        rsTaxPlan = New ADODB.Recordset
        rsTaxPlan.Open("select taxplan.* from taxplan  order by orderby", conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' These two rows bring Rows to 5 with rowNo at 2. From here on Rows stays three ahead of
        ' rowNo, because each header, party or group-total row adds one grid row and advances
        ' rowNo by one.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1


        groupCount = 0
        l = 0

        ' State 1 is adStateOpen, and the static cursor gives a real RecordCount. If rsGroup is
        ' empty or not open, the method closes the connection and returns. The form is already
        ' shown with only its header row, and no progress process or user log entry is created.
        ' Counting the groups walks the cursor to EOF.
        If rsGroup.State = 1 AndAlso rsGroup.RecordCount > 0 Then
            While Not rsGroup.EOF
                groupCount = groupCount + 1
                rsGroup.MoveNext()
            End While
        Else
            If conn.State = 1 Then conn.Close()
            Exit Sub
        End If


        ' The balance table is built for cdt1 and the P_Dt1 to P_Dt2 period. Its
        ' MR_ReturnBalance_ORG and getAmt supply the opening balances and per-party amounts used
        ' below. It is created before Resume Next is restored, so a failure here still reaches the
        ' caller.
        balanceTable = New PmsRenrevia4.clsReturnBalanceTable(constring, cdt1, P_Dt1, P_Dt2)
        On Error Resume Next
        pym = 0
        ' MoveFirst rewinds the cursor that the counting loop left at EOF. Without it the main
        ' loop would not run at all.
        If rsGroup.RecordCount > 0 Then rsGroup.MoveFirst()

        ' One pass runs per group, in groupname order. The group totals reset on each pass; the
        ' grand totals carry over.
        While Not rsGroup.EOF

            ' progressStep is never assigned here, so it is Nothing and equals 0, and this block
            ' runs for every group.
            If progressStep = 0 Then
                positionValue = rsGroup.AbsolutePosition
                processTitle = "Trial Balance Group Wise From " & cdt1 & " To " & cdt2
                ' The first record creates the progress process. Later records poll
                ' pmsProcessStatus; a True result closes the connection and exits. The rows
                ' already written stay, and no totals, log entry or pmsCloseProcess follow.
                If Val(positionValue) = 1 Then
                    processId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", processTitle)
                ElseIf SK_ModGlobal.pmsProcessStatus(processId, "") Then
                    If conn.State = 1 Then conn.Close()
                    Exit Sub
                End If
                statusText = "Gathering Information....."
            End If
            ' The group number filters both rsParty and the DataTable on accounttype. The group
            ' name is matched against the SK_FrmCusparty1 grid and against groupstyle.
            groupNo = rsGroup.Fields("groupaccno").Value
            groupName = rsGroup.Fields("groupname").Value

            rsParty.Filter = "accounttype =" & LTrim(Str(groupNo))
            ' headerFlag 1 means the yellow group-name row has not been written yet. Writing it
            ' sets the flag to 2, so the name appears once per group at most.
            headerFlag = 1
            groupCredit = 0
            groupDebit = 0
            groupClDr = 0
            groupClCr = 0
            openingTotal = 0
            groupOpDr = 0
            groupOpCr = 0
            ' Both flags restart at 0 for each group. subGroupFlag is set again for every party
            ' except party 4.
            subGroupFlag = 0
            taxGroupFlag = 0
            ' The scan starts at row 1 of the SK_FrmCusparty1 grid. taxGroupFlag becomes 1 only
            ' when all of these hold: a row's column-2 text equals the group name and also reads
            ' as 20 through Val, its column-1 value reads as 0, and the rsGroupList entry of that
            ' name has groupaccno 20. The first such row ends the scan.
            For gridRow = 1 To SK_FrmCusparty1.MSHFlexGrid2.Rows - 1
                If groupName = SK_FrmCusparty1.MSHFlexGrid2.get_TextMatrix(gridRow, 2) And Val(SK_FrmCusparty1.MSHFlexGrid2.get_TextMatrix(gridRow, 2)) = 20 Then
                    If Val(SK_FrmCusparty1.MSHFlexGrid2.get_TextMatrix(gridRow, 1)) = 0 Then
                        gridGroupName = ""
                        gridGroupName = SK_FrmCusparty1.MSHFlexGrid2.get_TextMatrix(gridRow, 2)
                        rsFilter = Nothing
                        rsFilter = New ADODB.Recordset
                        ' rsFilter becomes the same recordset object as rsGroupList, not a copy.
                        ' The name Filter set next therefore stays on rsGroupList until the next
                        ' match replaces it, and setting rsFilter to Nothing only drops this
                        ' reference.
                        rsFilter = rsGroupList
                        rsFilter.Filter = "groupname ='" & gridGroupName & "'"
                        If rsFilter.RecordCount > 0 Then
                            If rsFilter.Fields("groupaccno").Value = 20 Then
                                taxGroupFlag = 1
                                rsFilter = Nothing
                                Exit For
                            End If
                            rsFilter = Nothing
                        End If
                    End If
                End If
            Next
            ' For a flagged group, the tax summary adds one opening balance and one period debit
            ' and credit to the group and grand totals. No party row is written for it, so it
            ' shows only in the group total.
            If taxGroupFlag = 1 Then
                openDr = 0
                openCr = 0
                debitAmt = 0
                creditAmt = 0
                ' The opening figure's sign picks its side. For example, -120 gives openDr 0 and
                ' openCr 120.
                balance = MR_ReturnBalanceTaxSumm_ORG(constring, partyCode, cdt1, rsPartyOpen, rsCompany)
                openBal = balance
                If balance >= 0 Then
                    openDr = balance
                Else
                    openCr = balance * -1
                End If
                ' openingTotal, openPositive and openNegative keep signed opening sums, separate
                ' from the Dr and Cr columns.
                openingTotal = openingTotal + openBal
                If openBal >= 0 Then
                    openPositive = openPositive + openBal
                Else
                    openNegative = openNegative + openBal
                End If
                dateFrom = cdt1
                dateTo = cdt2
                amountSum = 0
                ' The mode-1 result counts as debit movement and raises balance.
                amount = MR_ReturnTaxSumm_ORG(constring, partyCode, dateFrom, dateTo, 1, rsPartyOpen, rsCompany)
                amountSum = amountSum + amount
                debitAmt = debitAmt + amountSum
                balance = balance + amountSum
                runningBal = runningBal + amountSum
                amountSum = 0
                ' The mode-2 result is negated into credit. A return of -40 adds 40 to creditAmt
                ' and lowers balance by 40, because balance - (-40 * -1) is balance - 40. A
                ' positive return would reduce creditAmt instead.
                amount = MR_ReturnTaxSumm_ORG(constring, partyCode, dateFrom, dateTo, 2, rsPartyOpen, rsCompany)
                amountSum = amountSum + amount
                creditAmt = creditAmt + (amountSum * -1)
                balance = balance - (amountSum * -1)
                runningBal = runningBal - (amountSum * -1)

                totalOpDr = totalOpDr + openDr
                totalOpCr = totalOpCr + openCr
                groupOpDr = groupOpDr + openDr
                groupOpCr = groupOpCr + openCr
                totalDebit = totalDebit + debitAmt
                totalCredit = totalCredit + creditAmt
                groupCredit = groupCredit + creditAmt
                groupDebit = groupDebit + debitAmt
                ' Only a balance above zero goes to the Dr side. A zero balance falls to the Cr
                ' side, where it adds nothing.
                If balance > 0 Then
                    totalClDr = totalClDr + balance
                    groupClDr = groupClDr + balance
                Else
                    totalClCr = totalClCr + (balance * -1)
                    groupClCr = groupClCr + (balance * -1)
                End If
            End If

            i = 0
            ' The loop visits the parties whose accounttype equals this group's number. A party
            ' with a null accounttype matches no group and is never shown or totalled.
            For Each partyRow As DataRow In dtbTrailBalancetable.Select("accounttype =" & LTrim(Str(groupNo)))

                ' The per-party figures reset here. balance starts as the opening balance and then
                ' moves with each amount: plus for debits, minus for credits.
                openDr = 0
                openCr = 0
                creditAmt = 0
                debitAmt = 0
                balance = 0
                ' skipTransactions 1 marks parties whose movements come from dedicated helpers.
                ' For them the money, voucher, journal and footer detail sums are not added.
                skipTransactions = 0
                partyCode = partyRow("pcode")
                districtName = " "
                ' A DBNull district shows as a single space, and a DBNull accounttype counts as 0.
                districtName = If(Not IsDBNull(partyRow("districtname")), partyRow("districtname"), " ")
                accountType = If(Not IsDBNull(partyRow("accounttype")), partyRow("accounttype"), 0)
                ' The opening-balance source is chosen in this order: account type 20 first, then
                ' party codes 8, 9, 10 and 4, and otherwise the balance table. The special helpers
                ' run from yearfrom to cdt1 minus one day, so entries from the report period
                ' itself stay out of the opening balance.
                If accountType = 20 Then
                    balance = MR_ReturnTaxBalance_ORG(constring, partyCode, yearfrom, cdt1.AddDays(-1), rsParameter, rsTaxPlan, rsPartyOpen, rsCompany)
                ElseIf partyCode = 8 Then
                    balance = MR_ReturnRoundBalance_ORG(constring, partyCode, yearfrom, cdt1.AddDays(-1), rsPartyOpen, rsCompany)
                ElseIf partyCode = 9 Then
                    balance = MR_ReturnDiscountBalance_ORG(constring, partyCode, yearfrom, cdt1.AddDays(-1), rsPartyOpen, rsCompany)
                ElseIf partyCode = 10 Then
                    balance = MR_ReturnFreightBalance_ORG(constring, partyCode, yearfrom, cdt1.AddDays(-1), rsPartyOpen, rsCompany)
                ElseIf partyCode = 4 Then
                    ' Party 4 gets an opening value only when stype is 1. Otherwise its balance is
                    ' 0, and further down it is neither shown nor totalled.
                    If stype = 1 Then
                        balance = MR_ReturnOpeningStockValueTotal_ORG(constring, yearfrom, cdt1.AddDays(-1), 1)
                        ' A nonzero stored opstockvalue replaces the computed opening stock value,
                        ' and the result is offered as the default in the prompt. What the user
                        ' enters becomes the opening balance. A reply that cannot be converted to
                        ' a number raises an error that is skipped, so balance keeps the offered
                        ' value.
                        If rsParameter.Fields("opstockvalue").Value <> 0 Then balance = rsParameter.Fields("opstockvalue").Value
                        balance = InputBox("Enter Opening Stock Value", "", VB.Format(balance, "#########0.00"))
                        ' The entered value is saved only while opstockvalue is still 0. After
                        ' that the stored value wins, and later runs offer it as the default
                        ' without overwriting it.
                        If rsParameter.Fields("opstockvalue").Value = 0 Then
                            rsParameter.Fields("opstockvalue").Value = balance
                            rsParameter.Update()
                        End If
                    Else
                        balance = 0
                    End If
                Else
                    ' Every other party takes its opening balance from the balance table at cdt1.
                    balance = balanceTable.MR_ReturnBalance_ORG(partyCode, cdt1)
                End If

                ' For example, 500 gives openDr 500 and openCr 0, while -75 gives openDr 0 and
                ' openCr 75. A zero balance leaves both at 0.
                openBal = balance
                If balance >= 0 Then
                    openDr = balance
                Else
                    openCr = balance * -1
                End If

                partyName = partyRow("pname")
                ' Parties 2, 7, 3 and 6 add period totals read straight from the document tables.
                ' These queries place P_Dt1 and P_Dt2 verbatim inside # delimiters, so they must
                ' be date text the database accepts. The helpers use the Date parameters cdt1 and
                ' cdt2 instead.
                If partyCode = 2 Then
                    If ptype = 1 Then
                        ' With ptype 1 the purchase total is the sum of invoice amounts. Otherwise
                        ' it is total plus excise plus kot minus product discount. Either way it
                        ' goes to the Dr side of party 2.
                        strSql = "select sum(purchase.invamt) as puractot from  purchase where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                        rsTemp1 = Nothing
                        rsTemp1 = New ADODB.Recordset
                        rsTemp1.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    Else
                        strSql = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from  purchase where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                        rsTemp1 = Nothing
                        rsTemp1 = New ADODB.Recordset
                        rsTemp1.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    End If

                    ' SUM over no rows returns Null, so this check leaves the figures unchanged
                    ' when the period has no purchases. The same test guards every SUM read below.
                    If Not IsDBNull(rsTemp1.Fields("puractot").Value) Then
                        debitAmt = debitAmt + rsTemp1.Fields("puractot").Value
                        balance = balance + rsTemp1.Fields("puractot").Value
                        runningBal = runningBal + rsTemp1.Fields("puractot").Value
                    End If
                    ' Transfer-ins count only when postinginaccount is true. They use the same
                    ' ptype choice between invoice amount and the itemised total.
                    If ptype = 1 Then
                        strSql = "select sum(transferin.invamt) as puractot from  transferin where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true "
                        rsTransferIn = Nothing
                        rsTransferIn = New ADODB.Recordset
                        rsTransferIn.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    Else
                        strSql = "select sum(transferin.total+transferin.kotamt-transferin.proddis) as puractot from  transferin where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true "
                        rsTransferIn = Nothing
                        rsTransferIn = New ADODB.Recordset
                        rsTransferIn.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    End If

                    If Not IsDBNull(rsTransferIn.Fields("puractot").Value) Then
                        debitAmt = debitAmt + rsTransferIn.Fields("puractot").Value
                        balance = balance + rsTransferIn.Fields("puractot").Value
                        runningBal = runningBal + rsTransferIn.Fields("puractot").Value
                    End If
                ElseIf partyCode = 7 Then
                    ' Credit documents posted in accounts, each amount less its discount, go to
                    ' the Dr side of party 7.
                    strSql = "select sum(credit.amount - credit.lessdiscount) as puractot from  credit where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true"
                    rsCredit = Nothing
                    rsCredit = New ADODB.Recordset
                    rsCredit.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsCredit.Fields("puractot").Value) Then
                        debitAmt = debitAmt + rsCredit.Fields("puractot").Value
                        balance = balance + rsCredit.Fields("puractot").Value
                        runningBal = runningBal + rsCredit.Fields("puractot").Value
                    End If
                ElseIf partyCode = 3 Then
                    ' Sales, wholesales and posted transfer-outs, each less its product-wise
                    ' discount, go to the Cr side of party 3, in that order.
                    strSql = "select sum(sale.total - sale.prodwisediscount) as saleactot from  sale where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                    rsSale = Nothing
                    rsSale = New ADODB.Recordset
                    rsSale.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)

                    If Not IsDBNull(rsSale.Fields("saleactot").Value) Then
                        creditAmt = creditAmt + rsSale.Fields("saleactot").Value
                        balance = balance - rsSale.Fields("saleactot").Value
                        runningBal = runningBal - rsSale.Fields("saleactot").Value
                    End If
                    strSql = "select sum(wholesale.total - wholesale.prodwisediscount) as saleactot from  wholesale where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                    rsWholesale = Nothing
                    rsWholesale = New ADODB.Recordset
                    rsWholesale.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)

                    If Not IsDBNull(rsWholesale.Fields("saleactot").Value) Then
                        creditAmt = creditAmt + rsWholesale.Fields("saleactot").Value
                        balance = balance - rsWholesale.Fields("saleactot").Value
                        runningBal = runningBal - rsWholesale.Fields("saleactot").Value
                    End If
                    strSql = "select sum(transferout.total - transferout.prodwisediscount) as saleactot from  transferout where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true "
                    rsTransferOut = Nothing
                    rsTransferOut = New ADODB.Recordset
                    rsTransferOut.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)

                    If Not IsDBNull(rsTransferOut.Fields("saleactot").Value) Then
                        creditAmt = creditAmt + rsTransferOut.Fields("saleactot").Value
                        balance = balance - rsTransferOut.Fields("saleactot").Value
                        runningBal = runningBal - rsTransferOut.Fields("saleactot").Value
                    End If
                ElseIf partyCode = 6 Then
                    ' Debit documents posted in accounts, amount less discount, go to the Cr side
                    ' of party 6.
                    strSql = "select sum(debit.amount-debit.lessdiscount) as saleactot from  debit where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true"
                    rsDebit = Nothing
                    rsDebit = New ADODB.Recordset
                    rsDebit.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsDebit.Fields("saleactot").Value) Then
                        creditAmt = creditAmt + rsDebit.Fields("saleactot").Value
                        balance = balance - rsDebit.Fields("saleactot").Value
                        runningBal = runningBal - rsDebit.Fields("saleactot").Value
                    End If
                ElseIf partyCode = 8 Then
                    ' Round-off (8), discount (9) and freight (10) each take mode 1 as debit and
                    ' mode 2 negated as credit, with the same sign rule as the tax summary.
                    ' Setting skipTransactions keeps the detail sums from being added as well.
                    skipTransactions = 1
                    dateFrom = cdt1
                    dateTo = cdt2
                    amountSum = 0
                    amount = MR_ReturnRound_ORG(constring, partyCode, dateFrom, dateTo, 1, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    debitAmt = debitAmt + amountSum
                    balance = balance + amountSum
                    runningBal = runningBal + amountSum
                    amountSum = 0
                    amount = MR_ReturnRound_ORG(constring, partyCode, dateFrom, dateTo, 2, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    creditAmt = creditAmt + (amountSum * -1)
                    balance = balance - (amountSum * -1)
                    runningBal = runningBal - (amountSum * -1)
                ElseIf partyCode = 9 Then
                    skipTransactions = 1
                    dateFrom = cdt1
                    dateTo = cdt2
                    amountSum = 0
                    amount = MR_ReturnDiscount(constring, partyCode, dateFrom, dateTo, 1, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    debitAmt = debitAmt + amountSum
                    balance = balance + amountSum
                    runningBal = runningBal + amountSum
                    amountSum = 0
                    amount = MR_ReturnDiscount(constring, partyCode, dateFrom, dateTo, 2, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    creditAmt = creditAmt + (amountSum * -1)
                    balance = balance - (amountSum * -1)
                    runningBal = runningBal - (amountSum * -1)
                ElseIf partyCode = 10 Then
                    skipTransactions = 1
                    dateFrom = cdt1
                    dateTo = cdt2
                    amountSum = 0
                    amount = MR_ReturnFreight_ORG(constring, partyCode, dateFrom, dateTo, 1, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    debitAmt = debitAmt + amountSum
                    balance = balance + amountSum
                    runningBal = runningBal + amountSum
                    amountSum = 0
                    amount = MR_ReturnFreight_ORG(constring, partyCode, dateFrom, dateTo, 2, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    creditAmt = creditAmt + (amountSum * -1)
                    balance = balance - (amountSum * -1)
                    runningBal = runningBal - (amountSum * -1)
                End If
                ' Tax-type parties use the same two-mode pattern with MR_ReturnTax_ORG. This test
                ' is separate from the party-code chain, so a tax-type party with code 8, 9 or 10
                ' receives both sets of movements.
                If Val(accountType) = 20 Then
                    skipTransactions = 1
                    dateFrom = cdt1
                    dateTo = cdt2
                    amountSum = 0
                    amount = MR_ReturnTax_ORG(constring, partyCode, dateFrom, dateTo, 1, rsParameter, rsTaxPlan, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    debitAmt = debitAmt + amountSum
                    balance = balance + amountSum
                    runningBal = runningBal + amountSum
                    amountSum = 0
                    amount = MR_ReturnTax_ORG(constring, partyCode, dateFrom, dateTo, 2, rsParameter, rsTaxPlan, rsPartyOpen, rsCompany)
                    amountSum = amountSum + amount
                    creditAmt = creditAmt + (amountSum * -1)
                    balance = balance - (amountSum * -1)
                    runningBal = runningBal - (amountSum * -1)
                End If
                ' For party 4 with stype 1, the detail sums are queried directly on pcode for the
                ' period, one recordset per table and side; voucher credit reuses rsTemp1. They
                ' are read only inside the skipTransactions test that follows.
                If partyCode = 4 Then
                    If stype = 1 Then
                        ' Each query returns one row whose aliased SUM is Null when nothing
                        ' matched. The read-back checks that with IsDBNull.
                        strSql = "select sum(moneydetail.cramount) as mtotfrom from  moneydetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsMoneyCr = Nothing
                        rsMoneyCr = New ADODB.Recordset
                        rsMoneyCr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(moneydetail.dramount) as mtotto from  moneydetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsMoneyDr = Nothing
                        rsMoneyDr = New ADODB.Recordset
                        rsMoneyDr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(voucherdetail.cramount) as mtotfrom from  voucherdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsTemp1 = Nothing
                        rsTemp1 = New ADODB.Recordset
                        rsTemp1.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(voucherdetail.dramount) as mtotto from  voucherdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsVoucherDr = Nothing
                        rsVoucherDr = New ADODB.Recordset
                        rsVoucherDr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(journaldetail.cramount) as mtotfrom from  journaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsJournalCr = Nothing
                        rsJournalCr = New ADODB.Recordset
                        rsJournalCr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(journaldetail.dramount) as mtotto from  journaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsJournalDr = Nothing
                        rsJournalDr = New ADODB.Recordset
                        rsJournalDr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(mjournaldetail.cramount) as mtotfrom from  mjournaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsMJournalCr = Nothing
                        rsMJournalCr = New ADODB.Recordset
                        rsMJournalCr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(mjournaldetail.dramount) as mtotto from  mjournaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsMJournalDr = Nothing
                        rsMJournalDr = New ADODB.Recordset
                        rsMJournalDr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(footerdetail.cramount) as mtotfrom from  footerdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsFooterCr = Nothing
                        rsFooterCr = New ADODB.Recordset
                        rsFooterCr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        strSql = "select sum(footerdetail.dramount) as mtotto from  footerdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(partyCode))
                        rsFooterDr = Nothing
                        rsFooterDr = New ADODB.Recordset
                        rsFooterDr.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    End If
                End If
                ' Detail movements come from money, voucher, journal, mjournal and footer entries.
                ' Debits raise balance and credits lower it.
                If skipTransactions = 0 Then
                    ' Party 4 reads the query results opened for it above. Every other party takes
                    ' the same figures from balanceTable.getAmt.
                    If partyCode = 4 Then
                        If Not IsDBNull(rsMoneyDr.Fields("mtotto").Value) Then
                            debitAmt = debitAmt + rsMoneyDr.Fields("mtotto").Value
                            balance = balance + rsMoneyDr.Fields("mtotto").Value
                            runningBal = runningBal + rsMoneyDr.Fields("mtotto").Value
                        End If
                        If Not IsDBNull(rsMoneyCr.Fields("mtotfrom").Value) Then
                            creditAmt = creditAmt + rsMoneyCr.Fields("mtotfrom").Value
                            balance = balance - rsMoneyCr.Fields("mtotfrom").Value
                            runningBal = runningBal - rsMoneyCr.Fields("mtotfrom").Value
                        End If
                        If Not IsDBNull(rsVoucherDr.Fields("mtotto").Value) Then
                            debitAmt = debitAmt + rsVoucherDr.Fields("mtotto").Value
                            balance = balance + rsVoucherDr.Fields("mtotto").Value
                            runningBal = runningBal + rsVoucherDr.Fields("mtotto").Value
                        End If
                        If Not IsDBNull(rsTemp1.Fields("mtotfrom").Value) Then
                            creditAmt = creditAmt + rsTemp1.Fields("mtotfrom").Value
                            balance = balance - rsTemp1.Fields("mtotfrom").Value
                            runningBal = runningBal - rsTemp1.Fields("mtotfrom").Value
                        End If
                        If Not IsDBNull(rsJournalDr.Fields("mtotto").Value) Then
                            debitAmt = debitAmt + rsJournalDr.Fields("mtotto").Value
                            balance = balance + rsJournalDr.Fields("mtotto").Value
                            runningBal = runningBal + rsJournalDr.Fields("mtotto").Value
                        End If
                        If Not IsDBNull(rsMJournalDr.Fields("mtotto").Value) Then
                            debitAmt = debitAmt + rsMJournalDr.Fields("mtotto").Value
                            balance = balance + rsMJournalDr.Fields("mtotto").Value
                            runningBal = runningBal + rsMJournalDr.Fields("mtotto").Value
                        End If
                        If Not IsDBNull(rsFooterDr.Fields("mtotto").Value) Then
                            debitAmt = debitAmt + rsFooterDr.Fields("mtotto").Value
                            balance = balance + rsFooterDr.Fields("mtotto").Value
                            runningBal = runningBal + rsFooterDr.Fields("mtotto").Value
                        End If
                        If Not IsDBNull(rsJournalCr.Fields("mtotfrom").Value) Then
                            creditAmt = creditAmt + rsJournalCr.Fields("mtotfrom").Value
                            balance = balance - rsJournalCr.Fields("mtotfrom").Value
                            runningBal = runningBal - rsJournalCr.Fields("mtotfrom").Value
                        End If
                        If Not IsDBNull(rsMJournalCr.Fields("mtotfrom").Value) Then
                            creditAmt = creditAmt + rsMJournalCr.Fields("mtotfrom").Value
                            balance = balance - rsMJournalCr.Fields("mtotfrom").Value
                            runningBal = runningBal - rsMJournalCr.Fields("mtotfrom").Value
                        End If
                        If Not IsDBNull(rsFooterCr.Fields("mtotfrom").Value) Then
                            creditAmt = creditAmt + rsFooterCr.Fields("mtotfrom").Value
                            balance = balance - rsFooterCr.Fields("mtotfrom").Value
                            runningBal = runningBal - rsFooterCr.Fields("mtotfrom").Value
                        End If
                    Else
                        ' getAmt receives a table.column key and the party code. Each dramount key
                        ' adds to debitAmt and balance; each cramount key adds to creditAmt and is
                        ' subtracted from balance.
                        pym = balanceTable.getAmt("moneydetail.dramount", partyCode)
                        debitAmt = debitAmt + pym
                        balance = balance + pym
                        runningBal = runningBal + pym
                        pym = balanceTable.getAmt("moneydetail.cramount", partyCode)
                        creditAmt = creditAmt + pym
                        balance = balance - pym
                        runningBal = runningBal - pym

                        pym = balanceTable.getAmt("voucherdetail.dramount", partyCode)
                        debitAmt = debitAmt + pym
                        balance = balance + pym
                        runningBal = runningBal + pym
                        pym = balanceTable.getAmt("voucherdetail.cramount", partyCode)
                        creditAmt = creditAmt + pym
                        balance = balance - pym
                        runningBal = runningBal - pym

                        pym = balanceTable.getAmt("journaldetail.dramount", partyCode)
                        debitAmt = debitAmt + pym
                        balance = balance + pym
                        runningBal = runningBal + pym
                        pym = balanceTable.getAmt("mjournaldetail.dramount", partyCode)
                        debitAmt = debitAmt + pym
                        balance = balance + pym
                        runningBal = runningBal + pym
                        pym = balanceTable.getAmt("footerdetail.dramount", partyCode)
                        debitAmt = debitAmt + pym
                        balance = balance + pym
                        runningBal = runningBal + pym
                        pym = balanceTable.getAmt("journaldetail.cramount", partyCode)
                        creditAmt = creditAmt + pym
                        balance = balance - pym
                        runningBal = runningBal - pym
                        pym = balanceTable.getAmt("mjournaldetail.cramount", partyCode)
                        creditAmt = creditAmt + pym
                        balance = balance - pym
                        runningBal = runningBal - pym
                        pym = balanceTable.getAmt("footerdetail.cramount", partyCode)
                        creditAmt = creditAmt + pym
                        balance = balance - pym
                        runningBal = runningBal - pym

                    End If
                End If
                ' These document amounts are added for every party, special ones included. Sale,
                ' wholesale and transfer-out gross count as debits; purchase and transfer-in
                ' invoice amounts and credit gross count as credits.
                pym = balanceTable.getAmt("sale.gross", partyCode)
                debitAmt = debitAmt + pym
                balance = balance + pym
                runningBal = runningBal + pym
                pym = balanceTable.getAmt("wholesale.gross", partyCode)
                debitAmt = debitAmt + pym
                balance = balance + pym
                runningBal = runningBal + pym
                pym = balanceTable.getAmt("transferout.gross", partyCode)
                debitAmt = debitAmt + pym
                balance = balance + pym
                runningBal = runningBal + pym

                pym = balanceTable.getAmt("purchase.invamt", partyCode)
                creditAmt = creditAmt + pym
                balance = balance - pym
                runningBal = runningBal - pym
                pym = balanceTable.getAmt("transferin.invamt", partyCode)
                creditAmt = creditAmt + pym
                balance = balance - pym
                runningBal = runningBal - pym

                pym = balanceTable.getAmt("credit.gross", partyCode)
                creditAmt = creditAmt + pym
                balance = balance - pym
                runningBal = runningBal - pym

                ' Debit gross is a debit. For example, an opening of 0 with sale gross 1000 and
                ' purchase invamt 400 ends with debit 1000, credit 400 and balance 600.
                pym = balanceTable.getAmt("debit.gross", partyCode)
                debitAmt = debitAmt + pym
                balance = balance + pym
                runningBal = runningBal + pym

                ' Party 4 is printed and totalled only when stype is 1. Its own row is written
                ' even when every figure is zero. The group header before it still needs a nonzero
                ' figure or gtype 0.
                If partyCode = 4 Then
                    If stype = 1 Then
                        ' Writing the group name here uses up one row and sets headerFlag to 2. A
                        ' later party or the group total then skips the header.
                        If (openDr <> 0 Or openCr <> 0 Or creditAmt <> 0 Or debitAmt <> 0 Or balance <> 0 Or gtype = 0) And headerFlag = 1 Then
                            Form11.MSHFlexGrid1.row = rowNo
                            Form11.MSHFlexGrid1.col = 1
                            Form11.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rsGroup.Fields("groupname").Value)))
                            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                            rowNo = rowNo + 1
                            headerFlag = 2
                        End If
                        ' The row holds code, name, district, opening Dr and Cr, period debit and
                        ' credit, and the closing balance split by sign.
                        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 0, Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Str(partyRow("pcode")))))
                        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(partyRow("pname"))))
                        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 2, districtName)
                        ' This test uses > 0 where the other paths use >= 0. The sums come out the
                        ' same, since zero adds nothing either way.
                        If openBal > 0 Then
                            openPositive = openPositive + openBal
                        Else
                            openNegative = openNegative + openBal
                        End If
                        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 3, VB.Format(openDr, "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 4, VB.Format(openCr, "########0.00"))
                        openingTotal = openingTotal + openBal
                        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 5, VB.Format(debitAmt, "########0.00"))
                        totalDebit = totalDebit + debitAmt
                        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 6, VB.Format(creditAmt, "########0.00"))
                        totalOpDr = totalOpDr + openDr
                        totalOpCr = totalOpCr + openCr
                        groupOpDr = groupOpDr + openDr
                        groupOpCr = groupOpCr + openCr
                        totalCredit = totalCredit + creditAmt
                        groupCredit = groupCredit + creditAmt
                        groupDebit = groupDebit + debitAmt
                        If balance > 0 Then
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 7, VB.Format(Val(balance), "########0.00"))
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 8, VB.Format(0, "########0.00"))
                            ' totalClDr and totalClCr add the balance as Format rounded it to two
                            ' decimals, which late binding turns back into a number. groupClDr and
                            ' groupClCr add the unrounded value.
                            totalClDr = totalClDr + VB.Format(balance, "##########0.00")
                            groupClDr = groupClDr + balance
                        Else
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 8, VB.Format(Val(balance) * -1, "########0.00"))
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 7, VB.Format(0, "########0.00"))
                            totalClCr = totalClCr + VB.Format(balance * -1, "###########0.00")
                            groupClCr = groupClCr + (balance * -1)
                        End If
                        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                        rowNo = rowNo + 1
                    End If
                Else

                    ' groupstyle lists the group names whose parties get their own rows. For other
                    ' groups only the header and the group total appear.
                    subGroupFlag = 0
                    If Array.IndexOf(groupstyle, groupName) > -1 Then
                        subGroupFlag = 1
                    End If

                    ' The totals are added before the display test and regardless of it, so hidden
                    ' parties still count in the group and grand totals.
                    openingTotal = openingTotal + openBal
                    If openBal >= 0 Then
                        openPositive = openPositive + openBal
                    Else
                        openNegative = openNegative + openBal
                    End If
                    totalOpDr = totalOpDr + openDr
                    totalOpCr = totalOpCr + openCr
                    groupOpDr = groupOpDr + openDr
                    groupOpCr = groupOpCr + openCr
                    totalDebit = totalDebit + debitAmt
                    totalCredit = totalCredit + creditAmt
                    groupCredit = groupCredit + creditAmt
                    groupDebit = groupDebit + debitAmt
                    If balance > 0 Then
                        totalClDr = totalClDr + balance
                        groupClDr = groupClDr + balance
                    Else
                        totalClCr = totalClCr + (balance * -1)
                        groupClCr = groupClCr + (balance * -1)
                    End If

                    ' The header row is written just before the first party row that qualifies to
                    ' be shown.
                    If subGroupFlag = 1 Then
                        If (openDr <> 0 Or openCr <> 0 Or creditAmt <> 0 Or debitAmt <> 0 Or balance <> 0 Or gtype = 0) And headerFlag = 1 Then
                            Form11.MSHFlexGrid1.row = rowNo
                            Form11.MSHFlexGrid1.col = 1
                            Form11.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rsGroup.Fields("groupname").Value)))
                            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

                            rowNo = rowNo + 1
                            headerFlag = 2
                        End If

                        ' A party row appears only when some figure is nonzero, unless gtype is 0,
                        ' which prints zero rows as well.
                        If openDr <> 0 Or openCr <> 0 Or creditAmt <> 0 Or debitAmt <> 0 Or balance <> 0 Or gtype = 0 Then

                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 0, Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Str(partyRow("pcode")))))
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(partyRow("pname"))))
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 2, districtName)
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 3, VB.Format(openDr, "########0.00"))
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 4, VB.Format(openCr, "#########0.00"))
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 5, VB.Format(debitAmt, "########0.00"))
                            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 6, VB.Format(creditAmt, "########0.00"))
                            If balance > 0 Then
                                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 7, VB.Format(Val(balance), "########0.00"))
                                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 8, VB.Format(0, "########0.00"))
                            Else
                                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 8, VB.Format(Val(balance) * -1, "########0.00"))
                                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 7, VB.Format(0, "########0.00"))
                            End If
                            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                            rowNo = rowNo + 1

                        End If
                    End If

                End If

            Next
            ' Clears this group's filter on rsParty.
            rsParty.Filter = ADODB.FilterGroupEnum.adFilterNone
            ' The group block appears when any group figure is nonzero or gtype is 0. A group
            ' whose figures are all zero is left out entirely when gtype is not 0.
            If groupOpDr <> 0 Or groupOpCr <> 0 Or groupDebit <> 0 Or groupCredit <> 0 Or groupClDr <> 0 Or groupClCr <> 0 Or gtype = 0 Then
                ' In a group not listed in groupstyle, no party row has written the header, so it
                ' is written here. subGroupFlag holds the value set for the group's last party
                ' other than party 4, or 0 when there was none.
                If subGroupFlag = 0 And headerFlag = 1 Then
                    Form11.MSHFlexGrid1.row = rowNo
                    Form11.MSHFlexGrid1.col = 1
                    Form11.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rsGroup.Fields("groupname").Value)))
                    Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                    rowNo = rowNo + 1
                    headerFlag = 2
                End If
                ' Rows grows before the total is written at rowNo, which keeps Rows three ahead of
                ' rowNo.
                Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, "Group Total:")
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 3, VB.Format(groupOpDr, "########0.00"))
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 4, VB.Format(groupOpCr, "########0.00"))
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 5, VB.Format(groupDebit, "########0.00"))
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 6, VB.Format(groupCredit, "########0.00"))
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 7, VB.Format(groupClDr, "########0.00"))
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 8, VB.Format(groupClCr, "########0.00"))
                rowNo = rowNo + 1
            End If

            rsGroup.MoveNext()
        End While
        ' This leaves one blank row after the last group row. With the last written row at w, the
        ' difference row lands at w+2 and the totals at w+4; without a difference row, the totals
        ' land at w+3.
        rowNo = Form11.MSHFlexGrid1.Rows - 2
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        ' The closing totals are compared as two-decimal text, so a gap that vanishes at two
        ' decimals is ignored.
        If VB.Format(totalClDr, "##########0.00") <> VB.Format(totalClCr, "##########0.00") Then
            Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, "Diff. In Trial")
            ' The difference goes in the column of the smaller side and is added to that total, so
            ' the final row balances. For example, Dr 1000 against Cr 950 puts 50 under Cl.Bl. Cr
            ' and raises totalClCr to 1000.
            If totalClDr > totalClCr Then
                difference = totalClDr - totalClCr
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 8, VB.Format(difference, "########0.00"))
                totalClCr = totalClCr + difference
            ElseIf totalClDr < totalClCr Then
                difference = totalClCr - totalClDr
                Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 7, VB.Format(difference, "########0.00"))
                totalClDr = totalClDr + difference
            End If
            rowNo = Form11.MSHFlexGrid1.Rows
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        End If
        ' The totals row position is recomputed from Rows, so it is right whether or not a
        ' difference row was written.
        rowNo = Form11.MSHFlexGrid1.Rows - 2
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        Form11.MSHFlexGrid1.row = rowNo
        Form11.MSHFlexGrid1.col = 1
        Form11.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The grand-total row shows opening, period and closing totals across all groups, the tax
        ' summaries included.
        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 1, "As on " & cdt2)
        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 3, VB.Format(totalOpDr, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 4, VB.Format(totalOpCr, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 5, VB.Format(totalDebit, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 6, VB.Format(totalCredit, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 7, VB.Format(totalClDr, "########0.00"))
        Form11.MSHFlexGrid1.set_TextMatrix(rowNo, 8, VB.Format(totalClCr, "########0.00"))

        ' Removes one of the two spare rows, leaving one blank row below the totals.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows - 1

        ' Logs the report title, the first 200 characters of the label and the login operator.
        ' Then it closes the progress process opened on the first group.
        Call SK_ModGlobal.WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, Module1.LoginOperator)
        Call SK_ModGlobal.pmsCloseProcess(processId)
        ' Only this normal path closes conn here and releases it. The two early exits close the
        ' connection themselves.
        If conn.State = 1 Then
            conn.Close()
            conn = Nothing
        End If
        GC.Collect()
    End Sub

End Class
