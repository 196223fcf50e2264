' Computes one account's movement between two dates as a signed, two-decimal figure, from either
' its credit side (DC = 2) or its debit side (DC = 1). The function opens its own ADODB connection
' and finds the party row for the account and the company row, either in clones of recordsets the
' caller passes or by querying. It stops early when no party row exists or when the company's
' yearfrom falls after the start date. Otherwise it runs one SUM query per ledger table for the
' chosen side, turns each Null total into 0, combines them into one balance, closes the connection
' and returns the balance as text.
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' On the full path the result is a String such as "-100.70"; it is Nothing when the account
    ''' has no party row, and a Double 0 when the company year starts after cdtt. cdtt and cdtt2
    ''' bound every date filter, both ends included. DC must be 1 or 2, because any other value
    ''' leaves unopened the recordsets that are read after the branch.
    ''' </summary>
    Function MR_ReturnRound_ORG(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing)
        ' A failed open or query raises its error to the caller, so no balance missing its totals
        ' is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        Dim errlog As New clsPmsErrorLog
        ' Totals left unassigned on the branch not taken stay Nothing, and CDbl turns Nothing into
        ' 0 in the final sum.
        Dim moneycr As Object
        Dim vouchercr As Object
        Dim lcontyper As New ADODB.Connection
        lcontyper.Open(constring)
        Dim lrstmysqlp As New ADODB.Recordset, lrstmysqlpt As New ADODB.Recordset
        Dim lrstmysqlb As New ADODB.Recordset
        Dim lrstmysqlv As New ADODB.Recordset
        Dim lrstmysqlj As New ADODB.Recordset
        Dim lrstmysqlb2 As New ADODB.Recordset
        Dim lrstmysqls As New ADODB.Recordset
        Dim lrstmysqlv2 As New ADODB.Recordset
        Dim lrstmysqlj2 As New ADODB.Recordset
        Dim lrstmysqlm2 As New ADODB.Recordset
        Dim lrstmysqlmj2 As New ADODB.Recordset
        Dim lrstmysqlm1 As New ADODB.Recordset
        Dim lrstmysqlp2 As New ADODB.Recordset
        Dim lrstmysqlw As New ADODB.Recordset
        Dim lrstmysqlwo As New ADODB.Recordset
        Dim lrstmysqlwi As New ADODB.Recordset
        Dim lrstmysqlwf As New ADODB.Recordset
        Dim lrstmysqlt As New ADODB.Recordset
        Dim lrstmysqlct As New ADODB.Recordset
        Dim lrstmysqlm As New ADODB.Recordset, lrstmysqlmj As New ADODB.Recordset, lrstmysqlp1 As New ADODB.Recordset
        Dim lopeningopening As Double = 0.0
        Dim ltobeadded As Double = 0.0
        Dim saletot As Object = 0
        Dim purchasetot As Object
        Dim transferintot As Object
        Dim wholesaletot As Object
        ' lopening is never changed from 0, so both the early return and the final sum take zero
        ' from it.
        Dim moneydr As Object, lopening As Object = 0, voucherdr As Object
        Dim journaldr As Object, journalcr As Object, footercr As Object
        Dim mjournalcr As Object, transferouttot As Object, lw401 As Object, footerdr As Object, mjournaldr As Object
        Dim mybillroundedoff As Object
        Dim credittot As Object, debittot As Object, ls350001 As Object
        Dim tobptransferin As Object, lw400001 As Object, tobpwholesale As Object
        Dim strSQL As Object, lrstmysqlmys As New ADODB.Recordset, xcdtt As Date, xcdtt2 As Date

        ' When the caller passes the party recordset, a clone is filtered to the account, so the
        ' caller's own recordset keeps its filter and position and no query runs; otherwise the
        ' party rows are fetched by pcode.
        If Not IsNothing(xMytablep333) Then
            lrstmysqlmys = Nothing
            lrstmysqlmys = New ADODB.Recordset
            lrstmysqlmys = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)
            lrstmysqlmys.Filter = "pcode =" & acc
        Else
            strSQL = "select * from party where pcode=" & acc & " order by pname"
            lrstmysqlmys = Nothing
            lrstmysqlmys = New ADODB.Recordset
            lrstmysqlmys.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
        End If
        ' The company clone is not filtered, so yearfrom below is read from its first row, as it
        ' is from the first row of the query result.
        If Not IsNothing(xMytablec11000) Then
            lrstmysqlct = Nothing
            lrstmysqlct = New ADODB.Recordset
            lrstmysqlct = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            strSQL = "select * from company"
            lrstmysqlct = Nothing
            lrstmysqlct = New ADODB.Recordset
            lrstmysqlct.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
        End If

        With lrstmysqlmys
            ' A static cursor reports the true count, so zero means there is no party row for acc;
            ' the function then leaves without assigning its value, so the caller gets Nothing.
            If .RecordCount <= 0 Then
                If lcontyper.State = 1 Then lcontyper.Close() : lcontyper = Nothing
                Exit Function
            End If
            xcdtt2 = cdtt2
            On Error Resume Next
            xcdtt = lrstmysqlct.Fields("yearfrom").Value
            On Error GoTo 0
            ' With no company row the read above fails silently and xcdtt keeps the earliest Date
            ' value, so this test cannot pass. When it does pass, lopening is still 0, so the
            ' caller gets 0.
            If xcdtt > cdtt Then
                ltobeadded = lopening
                If lcontyper.State = 1 Then lcontyper.Close() : lcontyper = Nothing
                MR_ReturnRound_ORG = ltobeadded
                Exit Function
            End If
            ' From here xcdtt is the start of the range; BETWEEN includes both ends, so a document
            ' dated on cdtt or cdtt2 counts, while a start after the end matches nothing and every
            ' total becomes 0.
            xcdtt = cdtt
            ' Only acc 8 sets the column name that the sale, purchase, transfer, wholesale, credit
            ' and debit queries splice into their SQL.
            If acc = 8 Then
                mybillroundedoff = "roundedoff"
            End If
            ' Both branches fill the same seven shared recordsets (lrstmysqlp, p2, t, m1, w, s,
            ' p1) but with opposite sign tests, so a nonzero rounding amount lands on exactly one
            ' side: for example, a sale row with roundedoff 0.4 counts here, while -0.2 counts
            ' under DC = 1.
            If DC = 2 Then
                ' Each date is written month first for the # literal, whatever the culture. For
                ' example, 5 April 2024 becomes #04-05-2024#. SUM over no matching rows gives Null,
                ' which the IsDBNull checks below turn into 0.
                strSQL = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                ' Each detail query keeps only lines for this account whose mno belongs to a
                ' header dated in range; the five credit sums feed the subtracted part of the
                ' balance.
                lrstmysqlm2 = Nothing
                lrstmysqlm2 = New ADODB.Recordset
                lrstmysqlm2.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                strSQL = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                lrstmysqlv2 = Nothing
                lrstmysqlv2 = New ADODB.Recordset
                lrstmysqlv2.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                strSQL = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                lrstmysqlj2 = Nothing
                lrstmysqlj2 = New ADODB.Recordset
                lrstmysqlj2.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                ' Unlike the other four, this mno subquery reads mdate from footerdetail itself
                ' rather than from a header table.
                strSQL = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                lrstmysqlb2 = Nothing
                lrstmysqlb2 = New ADODB.Recordset
                lrstmysqlb2.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                strSQL = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                lrstmysqlmj2 = Nothing
                lrstmysqlmj2 = New ADODB.Recordset
                lrstmysqlmj2.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                ' On this side sale, transferout and wholesale take their nonnegative rounding,
                ' and those totals are subtracted in the balance.
                strSQL = "select sum(sale." + mybillroundedoff + ") as billtot from  sale where invdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " >=0 "
                lrstmysqlp = Nothing
                lrstmysqlp = New ADODB.Recordset
                lrstmysqlp.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                ' Purchase and transferin take their nonpositive rounding here, and those totals
                ' are added in the balance, so a purchase rounding of -0.3 lowers the balance by
                ' 0.30.
                strSQL = "select sum(purchase." + mybillroundedoff + ") as billtot from  purchase where sdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " <=0 "
                lrstmysqlp2 = Nothing
                lrstmysqlp2 = New ADODB.Recordset
                lrstmysqlp2.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                ' Only transferout, transferin, credit and debit rows with postinginaccount true
                ' are summed; sale, purchase and wholesale rows count without that test.
                strSQL = "select sum(transferout." + mybillroundedoff + ") as billtot from  transferout where invdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " >=0 and postinginaccount = true"
                lrstmysqlt = Nothing
                lrstmysqlt = New ADODB.Recordset
                lrstmysqlt.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                strSQL = "select sum(transferin." + mybillroundedoff + ") as billtot from  transferin where sdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " <=0 and postinginaccount = true"
                lrstmysqlm1 = Nothing
                lrstmysqlm1 = New ADODB.Recordset
                lrstmysqlm1.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                strSQL = "select sum(wholesale." + mybillroundedoff + ") as billtot from  wholesale where invdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " >= 0"
                lrstmysqlw = Nothing
                lrstmysqlw = New ADODB.Recordset
                lrstmysqlw.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                ' The credit sum reads the roundedoff column by name, while its sign test uses the
                ' spliced column name; the credit total is added in the balance.
                strSQL = "select sum(credit.roundedoff) as purtot from  credit where creditdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + "<= 0 and postinginaccount = true"
                lrstmysqls = Nothing
                lrstmysqls = New ADODB.Recordset
                lrstmysqls.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                ' Debit rows above zero count here and are subtracted; a debit rounding of exactly
                ' 0 meets neither side's test, but it would add nothing anyway.
                strSQL = "select sum(debit." + mybillroundedoff + ") as purtot from  debit where creditdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + "> 0 and postinginaccount = true"
                lrstmysqlp1 = Nothing
                lrstmysqlp1 = New ADODB.Recordset
                lrstmysqlp1.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                If IsDBNull(lrstmysqlm2.Fields("mfromtot").Value) Then
                    moneycr = 0
                Else
                    ' Format rounds to two decimals and returns text in the culture's decimal form,
                    ' and CDbl turns it back into a number for the total in the same culture. For
                    ' example, 1234.567 becomes "1234.57" and 0.5 becomes "0.50".
                    moneycr = Format(lrstmysqlm2.Fields("mfromtot").Value, "##########0.00")
                End If
                If IsDBNull(lrstmysqlv2.Fields("vfromtot").Value) Then
                    vouchercr = 0
                Else
                    ' The number of leading # marks only lists optional digits, so each of these
                    ' patterns gives the same two-decimal text as the one above.
                    vouchercr = Format(lrstmysqlv2.Fields("vfromtot").Value, "##########0.00")
                End If

                If IsDBNull(lrstmysqlj2.Fields("vfromtot").Value) Then
                    journalcr = 0
                Else
                    journalcr = Format(lrstmysqlj2.Fields("vfromtot").Value, "###########0.00")
                End If
                If IsDBNull(lrstmysqlb2.Fields("vfromtot").Value) Then
                    footercr = 0
                Else
                    footercr = Format(lrstmysqlb2.Fields("vfromtot").Value, "#########0.00")
                End If
                If IsDBNull(lrstmysqlmj2.Fields("vfromtot").Value) Then
                    mjournalcr = 0
                Else
                    mjournalcr = Format(lrstmysqlmj2.Fields("vfromtot").Value, "#########0.00")
                End If

            Else
                ' DC = 1 sums the dramount columns of the same five detail tables, with the same
                ' date and account filters; these totals are added in the balance.
                If DC = 1 Then
                    strSQL = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    lrstmysqlm = Nothing
                    lrstmysqlm = New ADODB.Recordset
                    lrstmysqlm.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    lrstmysqlv = Nothing
                    lrstmysqlv = New ADODB.Recordset
                    lrstmysqlv.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    lrstmysqlj = Nothing
                    lrstmysqlj = New ADODB.Recordset
                    lrstmysqlj.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    lrstmysqlb = Nothing
                    lrstmysqlb = New ADODB.Recordset
                    lrstmysqlb.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(xcdtt, "MM-dd-yyyy") & "# and #" & Format(xcdtt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    lrstmysqlmj = Nothing
                    lrstmysqlmj = New ADODB.Recordset
                    lrstmysqlmj.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    ' Here the sale, transferout and wholesale totals are negative or Null, and
                    ' subtracting them raises the balance: a sale rounding of -0.2 adds 0.20.
                    strSQL = "select sum(sale." + mybillroundedoff + ") as billtot from  sale where invdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " <0 "
                    lrstmysqlp = Nothing
                    lrstmysqlp = New ADODB.Recordset
                    lrstmysqlp.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(transferout." + mybillroundedoff + ") as billtot from  transferout where invdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " <0 and postinginaccount = true"
                    lrstmysqlt = Nothing
                    lrstmysqlt = New ADODB.Recordset
                    lrstmysqlt.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(wholesale." + mybillroundedoff + ") as billtot from  wholesale where invdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " < 0"
                    lrstmysqlw = Nothing
                    lrstmysqlw = New ADODB.Recordset
                    lrstmysqlw.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    ' Credit, purchase and transferin rows above 0 are added in the balance; debit
                    ' rows below 0 are subtracted, which also raises it.
                    strSQL = "select sum(credit.roundedoff) as purtot from  credit where creditdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + "> 0 and postinginaccount = true"
                    lrstmysqls = Nothing
                    lrstmysqls = New ADODB.Recordset
                    lrstmysqls.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(purchase." + mybillroundedoff + ") as billtot from  purchase where sdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " >0 "
                    lrstmysqlp2 = Nothing
                    lrstmysqlp2 = New ADODB.Recordset
                    lrstmysqlp2.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(transferin." + mybillroundedoff + ") as billtot from  transferin where sdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + " >0 and postinginaccount = true"
                    lrstmysqlm1 = Nothing
                    lrstmysqlm1 = New ADODB.Recordset
                    lrstmysqlm1.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    strSQL = "select sum(debit." + mybillroundedoff + ") as purtot from  debit where creditdate between " & "#" & Format(xcdtt, "MM-dd-yyyy") & "#" & " and " & "#" & Format(xcdtt2, "MM-dd-yyyy") & "# and " + mybillroundedoff + "< 0 and postinginaccount = true"
                    lrstmysqlp1 = Nothing
                    lrstmysqlp1 = New ADODB.Recordset
                    lrstmysqlp1.Open(strSQL, lcontyper, adOpenStatic, adLockUnspecified)
                    ' Only this side's dramount totals are read here; the cramount totals stay
                    ' Nothing and count as 0.
                    If IsDBNull(lrstmysqlm.Fields("mtotot").Value) Then
                        moneydr = 0
                    Else
                        moneydr = Format(lrstmysqlm.Fields("mtotot").Value, "##########0.00")
                    End If
                    If IsDBNull(lrstmysqlv.Fields("vtotot").Value) Then
                        voucherdr = 0
                    Else
                        voucherdr = Format(lrstmysqlv.Fields("vtotot").Value, "#########0.00")
                    End If
                    If IsDBNull(lrstmysqlj.Fields("vtotot").Value) Then
                        journaldr = 0
                    Else
                        journaldr = Format(lrstmysqlj.Fields("vtotot").Value, "########0.00")
                    End If
                    If IsDBNull(lrstmysqlb.Fields("vtotot").Value) Then
                        footerdr = 0
                    Else
                        footerdr = Format(lrstmysqlb.Fields("vtotot").Value, "##########0.00")
                    End If
                    If IsDBNull(lrstmysqlmj.Fields("vtotot").Value) Then
                        mjournaldr = 0
                    Else
                        mjournaldr = Format(lrstmysqlmj.Fields("vtotot").Value, "#########0.00")
                    End If
                End If
            End If
            ' These reads run for both sides and rely on one of the two branches having opened
            ' each shared recordset; each Null total becomes 0.
            If IsDBNull(lrstmysqlp.Fields("billtot").Value) Then
                saletot = 0
            Else
                saletot = Format(lrstmysqlp.Fields("billtot").Value, "##########0.00")
            End If
            If IsDBNull(lrstmysqlp2.Fields("billtot").Value) Then
                purchasetot = 0
            Else
                purchasetot = Format(lrstmysqlp2.Fields("billtot").Value, "###########0.00")
            End If
            If IsDBNull(lrstmysqlm1.Fields("billtot").Value) Then
                transferintot = 0
            Else
                transferintot = Format(lrstmysqlm1.Fields("billtot").Value, "#########0.00")
            End If
            wholesaletot = 0
            If IsDBNull(lrstmysqlw.Fields("billtot").Value) Then
                wholesaletot = 0
            Else
                wholesaletot = Format(lrstmysqlw.Fields("billtot").Value, "#########0.00")
            End If
            credittot = 0
            If IsDBNull(lrstmysqls.Fields("purtot").Value) Then
                credittot = 0
            Else
                credittot = Format(lrstmysqls.Fields("purtot").Value, "##########0.00")
            End If
            If IsDBNull(lrstmysqlp1.Fields("purtot").Value) Then
                debittot = 0
            Else
                debittot = Format(lrstmysqlp1.Fields("purtot").Value, "##########0.00")
            End If
            ' ls350001 here, and tobptransferin and lw400001 below, are each 0 when the balance is
            ' summed, so their terms change nothing.
            ls350001 = 0
            ls350001 = 0
            If IsDBNull(lrstmysqlt.Fields("billtot").Value) Then
                transferouttot = 0
            Else
                transferouttot = Format(lrstmysqlt.Fields("billtot").Value, "#########0.00")
            End If
            tobptransferin = 0
            lw400001 = 0
            tobpwholesale = 0
            lw401 = 0
            ' The balance is the debit-side terms plus the credit, purchase and transferin totals,
            ' minus the credit-side terms plus the sale, wholesale, transferout and debit totals.
            ' For DC = 2 with moneycr 100.00, sale rounding 0.40 and purchase rounding -0.30, it
            ' is -0.30 - (100.00 + 0.40) = -100.70. For DC = 1 with moneydr 50.00, sale rounding
            ' -0.20 and purchase rounding 0.30, it is 50.00 + 0.30 - (-0.20) = 50.50.
            ltobeadded = CDbl(moneydr) + CDbl(voucherdr) + CDbl(journaldr) + CDbl(footerdr) + CDbl(mjournaldr) _
            + CDbl(tobptransferin) + CDbl(lw400001) + CDbl(lopening) + CDbl(credittot) _
      + CDbl(purchasetot) + CDbl(transferintot) - (CDbl(moneycr) + CDbl(vouchercr) + CDbl(journalcr) + CDbl(footercr) + CDbl(mjournalcr) + CDbl(saletot) + CDbl(wholesaletot) + CDbl(transferouttot) + CDbl(ls350001) + CDbl(debittot))
            ' State 1 is an open connection. Only this line and the early returns close it.
            If lcontyper.State = 1 Then lcontyper.Close() : lcontyper = Nothing
            ' The returned value is text in the two-decimal pattern, so 50.5 becomes "50.50";
            ' callers get a String here but Nothing or a Double 0 from the early exits.
            MR_ReturnRound_ORG = Format(ltobeadded, "##########0.00")
        End With
    End Function


End Class
