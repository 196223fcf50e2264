' Works out a signed two-decimal balance for one account group between two dates by summing ledger
' postings and invoice round-off amounts from an Access-style database through ADO. MR_INCOMEACNT
' first checks that the group has party rows and that the start date is not before the company's
' yearfrom. Then, depending on DC, it sums either credit (DC = 2) or debit (DC = 1) postings
' across five posting tables, plus the matching positive or negative round-off values from
' sale-side and purchase-side invoice tables. Callers may pass already loaded party and company
' recordsets to skip those two lookups. The connection is opened here and closed before every
' return.
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ADODB
Imports PmsRenreviaNet.PmsRenrevia
Imports System.Data.SqlClient

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The return type depends on the path: Nothing when the group has no party rows, a Double 0
    ''' when cdtt falls before the company's yearfrom, and otherwise the balance as a two-decimal
    ''' string. acc selects both the party accounttype and the groupaccno. DC must be 1 or 2,
    ''' because any other value leaves Rs17 and Rs21 unopened, and reading their fields later raises
    ''' an error to the caller.
    ''' </summary>
    Public Function MR_INCOMEACNT(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing) As Object
        ' A failed open or query raises its error to the caller, so no balance built from zero or
        ' partial totals is returned in its place. A missing company row is skipped.
        On Error GoTo 0

        Dim errlog As New clsPmsErrorLog
        Dim i As Integer
        Dim tno As Integer
        Dim INCOMEACNTn As Integer
        Dim roundcol As String
        Dim Ossale As String
        Dim Ostransferout As String
        Dim Oswholesale As String
        Dim Osdebit As String
        Dim Ospurchase As String
        Dim Ostransferin As String
        Dim Oscredit As String
        Dim Us As String
        Dim xdc As String
        Dim Cn As New ADODB.Connection
        ' The connection is opened before the recordsets are chosen, so it is open even when both
        ' recordsets are passed in, and only the totalling queries need it.
        Cn.Open(constring)
        Dim Rs1 As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset
        Dim Rs5 As New ADODB.Recordset
        Dim Rs6 As New ADODB.Recordset
        Dim Rs7 As New ADODB.Recordset
        Dim Rs8 As New ADODB.Recordset
        Dim Rs9 As New ADODB.Recordset
        Dim Rs10 As New ADODB.Recordset
        Dim Rs11 As New ADODB.Recordset
        Dim Rs12 As New ADODB.Recordset
        Dim Rs13 As New ADODB.Recordset
        Dim Rs14 As New ADODB.Recordset
        Dim Rs15 As New ADODB.Recordset
        Dim Rs16 As New ADODB.Recordset
        Dim Rs17 As New ADODB.Recordset
        Dim Rs18 As New ADODB.Recordset
        Dim Rs19 As New ADODB.Recordset
        Dim Rs20 As New ADODB.Recordset
        Dim Rs21 As New ADODB.Recordset
        Dim Rs22 As New ADODB.Recordset
        Dim Rs299 As New ADODB.Recordset


        Dim BILLTOT As Object
        Dim INCOMEACNT As Double
        Dim SALETOT As Object
        Dim Iroundedoff As Object
        Dim Droundedoff As Object
        Dim PURTOT As Object
        Dim [cdate] As Object
        Dim cdate2 As Object
        Dim salreturn As Double
        Dim wholesalereturn As Double
        Dim debitb As Double
        Dim contraetc As Double
        Dim t As Double

        salreturn = 0
        wholesalereturn = 0
        debitb = 0
        contraetc = 0
        t = 0
        ' SALETOT is never changed after this. It adds 0 to the final sum, and it is also the
        ' value handed back by the early yearfrom exit.
        BILLTOT = 0
        SALETOT = 0

        If Rs8.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs8.Close()
        End If
        If Rs9.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs9.Close()
        End If
        ' When the caller supplies a party recordset, a clone of it is filtered instead of running
        ' a query. The Filter is set on the clone, so the caller's own recordset keeps its view.
        ' The filter text matches the WHERE clause of the query branch, so RecordCount below
        ' counts the same rows on either path.
        If Not IsNothing(xMytablep333) Then
            Rs9 = Nothing
            Rs9 = New ADODB.Recordset
            Rs9 = xMytablep333.Clone(ADODB.LockTypeEnum.adLockUnspecified)
            Rs9.Filter = "accounttype =" & acc
        Else
            Us = "select * from party where accounttype=" & acc & " order by pname"
            Rs9 = Nothing
            Rs9 = New ADODB.Recordset
            Rs9.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If


        ' The company recordset is read only for yearfrom on its current row. For a fresh query or
        ' a new clone, that row is the first one.
        If Not IsNothing(xMytablec11000) Then
            Rs8 = Nothing
            Rs8 = New ADODB.Recordset
            Rs8 = xMytablec11000.Clone(ADODB.LockTypeEnum.adLockUnspecified)
        Else
            Us = "select * from company"
            Rs8 = Nothing
            Rs8 = New ADODB.Recordset
            Rs8.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If

        ' With no party rows in the group there is nothing to total. The function exits without
        ' assigning a result, so the caller receives Nothing rather than 0.
        If Not Rs9.RecordCount > 0 Then
            If Rs9.State = ADODB.ObjectStateEnum.adStateOpen Then Rs9.Close()
            If Rs8.State = ADODB.ObjectStateEnum.adStateOpen Then Rs8.Close()
            If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then Cn.Close()
            Cn = Nothing
            Exit Function
        End If

        cdate2 = cdtt2
        ' Only this one field read is guarded. The comparison and all queries after it run with
        ' error handling back to raising.
        On Error Resume Next
        [cdate] = Rs8.Fields("yearfrom").Value
        On Error GoTo 0
        ' A start date before the company's yearfrom returns a plain Double 0 taken from SALETOT,
        ' without running any totals. This differs from the formatted string that the normal path
        ' returns.
        If [cdate] > cdtt Then
            INCOMEACNT = CDbl(SALETOT)
            If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then
                Cn.Close()
                Cn = Nothing
            End If
            MR_INCOMEACNT = INCOMEACNT
            Exit Function
        End If
        ' From here on, [cdate] and cdate2 hold strings rather than dates. The invariant culture
        ' keeps the slash separator in the dd/MM/yyyy output, and the Mid positions below depend
        ' on it.
        [cdate] = cdtt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        cdate2 = CDate(cdate2).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

        ' roundcol holds the round-off column name spliced into the queries below, and it is set only
        ' for acc 15.
        If acc = 15 Then
            roundcol = "roundedoff"
        End If

        ' Each date literal is cut out of the Date's string form by position: characters 4-5, then
        ' 1-2, then 7-10. A dd/mm/yyyy string therefore becomes #mm-dd-yyyy#, the order Access
        ' date literals read. Both dates were turned into dd/MM/yyyy text above, whatever the
        ' culture.
        If DC = 2 Then
            'credit
            Ossale = "select sum(moneydetail.cramount) as mfromtot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Ostransferout = "select sum(voucherdetail.cramount) as mfromtot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Oswholesale = "select sum(journaldetail.cramount) as mfromtot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Osdebit = "select sum(footerdetail.cramount) as mfromtot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Ostransferin = "select sum(mjournaldetail.cramount) as mfromtot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            ' Each inner SELECT sums one posting table's cramount for parties in group acc, with
            ' dates inclusive at both ends. SUM over no rows yields Null, and the outer SUM skips
            ' those Nulls. So mfromtot2 is Null only when all five sources are empty, and that
            ' case becomes 0 below. Str puts a leading space before a non-negative acc, and LTrim
            ' strips it.
            Us = "select sum(mfromtot) as mfromtot2 from (" & Ossale & " union all " & Ostransferout & " union all " & Oswholesale & " union all " & Osdebit & " union all " & Ostransferin & ")"
            If Rs18.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rs18.Close()
            End If
            Rs18 = Nothing
            Rs18 = New ADODB.Recordset
            Rs18.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            ' On the credit side, the sale-type tables add only non-negative round-offs, and the
            ' debit table adds only strictly positive ones. Rows in transferout and debit count
            ' only when postinginaccount is true.
            Ossale = "select sum(sale." & roundcol & ") as billtot from  sale where invdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " >=0 "
            Ostransferout = "select sum(transferout." & roundcol & ") as billtot from  transferout where invdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " >=0 and postinginaccount = true"
            Oswholesale = "select sum(wholesale." & roundcol & ") as billtot from  wholesale where invdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " >= 0"
            Osdebit = "select sum(debit." & roundcol & ") as billtot from  debit where creditdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & "> 0 and postinginaccount = true"
            Us = "select sum(billtot) as billtot2 from (" & Ossale & " union all " & Ostransferout & " union all " & Oswholesale & " union all " & Osdebit & ")"
            If Rs17.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rs17.Close()
            End If
            Rs17 = Nothing
            Rs17 = New ADODB.Recordset
            Rs17.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            ' The purchase-type tables here add only zero or negative round-offs. The credit query
            ' always sums its roundedoff column, while its filter uses roundcol.
            Ossale = "select sum(purchase." & roundcol & ") as billtot from  purchase where sdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " <=0 "
            Ostransferout = "select sum(transferin." & roundcol & ") as billtot from  transferin where sdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " <=0 and postinginaccount = true"
            Oswholesale = "select sum(credit.roundedoff) as billtot from  credit where creditdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & "<= 0 and postinginaccount = true"
            Us = "select sum(billtot) as billtot2 from (" & Ossale & " union all " & Ostransferout & " union all " & Oswholesale & ")"
            If Rs21.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rs21.Close()
            End If
            Rs21 = Nothing
            Rs21 = New ADODB.Recordset
            Rs21.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Iroundedoff is set only in the credit branch. On the debit path it stays Nothing,
            ' which CDbl turns into 0 in the final sum.
            If IsDBNull(Rs18.Fields("mfromtot2").Value) Then
                Iroundedoff = 0
            Else
                ' Totals are carried as fixed-point strings in the culture's decimal form and
                ' turned back into numbers with CDbl in the same culture.
                Iroundedoff = Format(Rs18.Fields("mfromtot2").Value, "##########0.00")
            End If

            'debit
        ElseIf DC = 1 Then

            Ossale = "select sum(moneydetail.dramount) as mtotot from (([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where [money].mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Ostransferout = "select sum(voucherdetail.dramount) as mtotot from ((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where voucher.mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Oswholesale = "select sum(journaldetail.dramount) as mtotot from ((journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where journal.mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Osdebit = "select sum(footerdetail.dramount) as mtotot from  (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            Ostransferin = "select sum(mjournaldetail.dramount) as mtotot from ((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where mjournal.mdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim(Str(acc))
            ' The debit branch mirrors the credit one using dramount. Rs13 gathers the five
            ' posting-table sums into mtotot2, which is Null only when every source is empty.
            Us = "select sum(mtotot) as mtotot2 from (" & Ossale & " union all " & Ostransferout & " union all " & Oswholesale & " union all " & Osdebit & " union all " & Ostransferin & ")"
            If Rs13.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rs13.Close()
            End If
            Rs13 = Nothing
            Rs13 = New ADODB.Recordset
            Rs13.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            ' For debit the round-off signs flip. Sale-type tables now add only strictly negative
            ' values, and the purchase-type tables below add only strictly positive ones, with the
            ' same postinginaccount conditions as the credit queries.
            Ossale = "select sum(sale." & roundcol & ") as billtot from  sale where invdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " <0 "
            Ostransferout = "select sum(transferout." & roundcol & ") as billtot from  transferout where invdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " <0 and postinginaccount = true"
            Oswholesale = "select sum(wholesale." & roundcol & ") as billtot from  wholesale where invdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " < 0"
            Osdebit = "select sum(debit." & roundcol & ") as billtot from  debit where creditdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & "< 0 and postinginaccount = true"
            Us = "select sum(billtot) as billtot2 from (" & Ossale & " union all " & Ostransferout & " union all " & Oswholesale & " union all " & Osdebit & ")"
            Rs17 = Nothing
            Rs17 = New ADODB.Recordset
            Rs17.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            Ossale = "select sum(purchase." & roundcol & ") as billtot from  purchase where sdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " >0 "
            Ostransferout = "select sum(transferin." & roundcol & ") as billtot from  transferin where sdate between " & "#" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "#" & " and " & "#" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & " >0 and postinginaccount = true"
            Oswholesale = "select sum(credit.roundedoff) as billtot from  credit where creditdate between #" & Mid([cdate], 4, 2) & "-" & Mid([cdate], 1, 2) & "-" & Mid([cdate], 7, 4) & "# and #" & Mid(cdate2, 4, 2) & "-" & Mid(cdate2, 1, 2) & "-" & Mid(cdate2, 7, 4) & "# and " & roundcol & "> 0 and postinginaccount = true"
            Us = "select sum(billtot) as billtot2 from (" & Ossale & " union all " & Ostransferout & " union all " & Oswholesale & ")"
            If Rs21.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rs21.Close()
            End If
            Rs21 = Nothing
            Rs21 = New ADODB.Recordset
            Rs21.Open(Us, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Droundedoff is set only in this branch and stays Nothing on the credit path, which
            ' CDbl later reads as 0.
            If IsDBNull(Rs13.Fields("mtotot2").Value) Then
                Droundedoff = 0
            Else
                Droundedoff = Format(Rs13.Fields("mtotot2").Value, "##########0.00")
            End If
        End If


        ' Rs21 holds whichever purchase-side round-off total the chosen branch built, and Rs17 the
        ' sale-side one. A Null, meaning no matching rows in any source, becomes 0.
        If IsDBNull(Rs21.Fields("billtot2").Value) Then
            PURTOT = 0
        Else
            PURTOT = Format(Rs21.Fields("billtot2").Value, "###########0.00")
        End If

        If IsDBNull(Rs17.Fields("billtot2").Value) Then
            BILLTOT = 0
        Else
            BILLTOT = Format(Rs17.Fields("billtot2").Value, "##########0.00")
        End If

        ' Credit example: Rs18 gives 1250.5, Rs17 gives 3.4 and Rs21 gives -2.1. That yields
        ' Iroundedoff "1250.50", BILLTOT "3.40", PURTOT "-2.10", and Droundedoff Nothing. The sum
        ' is 0 + 0 + (-2.10) - (1250.50 + 3.40) = -1256.00. Debit example: Rs13 gives 800, Rs17
        ' gives -1.25 and Rs21 gives 0.75. That yields 800 + 0 + 0.75 - (0 + (-1.25)) = 802.00.
        INCOMEACNT = CDbl(Droundedoff) + CDbl(SALETOT) + CDbl(PURTOT) - (CDbl(Iroundedoff) + CDbl(BILLTOT))

        ' Recordsets are closed before the connection. Whichever of Rs13 or Rs18 the chosen branch
        ' did not open is passed over by its state check.
        If Rs18.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs18.Close()
        End If
        If Rs13.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs13.Close()
        End If
        If Rs17.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs17.Close()
        End If
        If Rs21.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs21.Close()
        End If
        If Rs9.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs9.Close()
        End If
        If Rs8.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs8.Close()
        End If
        If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            Cn.Close()
            Cn = Nothing
        End If

        ' The result goes back as a string with at least one integer digit and exactly two
        ' decimals, in the current culture's decimal form. For example, 0.5 becomes 0.50 and -1256
        ' becomes -1256.00.
        MR_INCOMEACNT = Format(INCOMEACNT, "##########0.00")

    End Function


End Class
