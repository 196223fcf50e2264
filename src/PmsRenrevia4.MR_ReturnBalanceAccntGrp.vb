' Computes the balance of one account group up to the day before a given date, using its own ADO
' connection. It starts from the group's summed party opening balances. It then checks that the
' group has parties and that the company's year start falls before the cutoff date. Next it runs
' SUM queries over sales, transfers, purchases, credit and debit notes, and five ledger-detail
' tables. Which trading queries run depends on the group number (1 or 2, 12, or 13) and on two
' show flags, while the ledger queries run for every group. Each total is rounded to two decimals
' and combined into one figure: debit-side amounts minus credit-side amounts.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum

Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' acc selects the account group and cdtt is the cutoff date. The result is Nothing when the
    ''' group has no parties, and otherwise a Double. showsale and showtout are compared late-bound:
    ''' the group 1/2 branch includes sales or transfer-outs only when the flag equals 1, while the
    ''' group 13 branch includes them for any value except 0. When xMytablec11000 is supplied, it is
    ''' cloned and used in place of reading the company table.
    ''' </summary>
    Public Function MR_ReturnBalanceAccntGrp(ByVal constring As String, ByRef acc As Integer, ByRef cdtt As Date, Optional ByRef showsale As Object = 1, Optional ByRef showtout As Object = 1, Optional ByVal xMytablep333 As Recordset = Nothing, Optional ByVal xMytablec11000 As Recordset = Nothing) As Object

        ' A connection or query that cannot open raises to the caller. A missing company row is
        ' skipped.
        On Error GoTo 0
        Dim str56, astr56, astr57, str5, astr5 As Object

        Dim clspmserr As New clsPmsErrorLog
        Dim Cn4 As New ADODB.Connection
        Cn4.Open(constring)

        Dim Groupaccno As Integer
        Dim xmydate1, xmydate2 As Object
        Dim str8 As String
        Dim qrycompany As String
        Dim newstr3, newstr4 As String

        Dim tsale As Double
        Dim tpurc As Double
        Dim tpmt As Double
        Dim tbalance As Double
        Dim xtouttot, xdebittot As Double
        Dim xs11 As Double
        Dim xs15 As Double
        Dim xs1 As Double
        Dim xs2 As Double
        Dim xs4 As Double
        Dim st1 As Double
        Dim xcredittot As Double
        Dim xvamt, xpurotheradj As Double
        Dim opng As Double
        Dim xstotin As Double
        Dim cstotal As Double
        Dim xs3 As Double
        Dim R3 As Double

        Dim acdrs As New Recordset
        Dim Rs2 As New Recordset
        Dim Rs4 As New Recordset
        Dim Rs5 As New Recordset
        Dim Rs7 As New Recordset
        Dim Rs14 As New Recordset
        Dim Rs15 As New Recordset
        Dim Rs18 As New Recordset
        Dim Rs19 As New Recordset
        Dim Rs20 As New Recordset
        Dim Rs16 As New Recordset
        Dim Rs17 As New Recordset
        Dim Rs49 As New Recordset
        Dim Rs23 As New Recordset
        Dim Rs30 As New Recordset
        Dim Rs50 As New Recordset
        Dim Rs51 As New Recordset
        Dim Rs54 As New Recordset
        Dim Rs55 As New Recordset
        Dim tsrs1 As New Recordset
        Dim prs1 As New Recordset
        Dim tprs1 As New Recordset
        Dim rsc11000 As New Recordset
        Dim ssrs21 As New Recordset
        Dim tsrs111 As New Recordset

        tsale = 0
        tpurc = 0
        tpmt = 0
        tbalance = 0
        xstotin = 0
        opng = 0

        ' The opening balance is debit opening minus credit opening, summed over every party whose
        ' account type is this group.
        str8 = "select sum(party.dropening-party.cropening) as opng from party left join groupaccount on party.accounttype=groupaccount.groupaccno where groupaccount.groupaccno=" & acc

        tsrs111 = Nothing
        tsrs111 = New Recordset
        ' A static cursor is used so that RecordCount is reliable. An aggregate query returns a
        ' single row even when nothing matches, with a null sum in that case.
        tsrs111.Open(str8, Cn4, adOpenStatic, adLockUnspecified)
        opng = 0
        If tsrs111.State = 1 Then
            If tsrs111.RecordCount > 0 Then
                ' The sum is turned into text with invariant culture and read back through Val, so
                ' a null sum, where no party matched, leaves opng at 0.
                opng = Val(Convert.ToString(tsrs111.Fields("opng").Value, System.Globalization.CultureInfo.InvariantCulture))
            End If
        End If

        ' This second query fetches the group's party rows. The function uses them only to check
        ' that at least one party exists and to read accounttype from the first row.
        str8 = "select * from party left join groupaccount on party.accounttype=groupaccount.groupaccno where groupaccount.groupaccno=" & acc
        ' The opening-balance recordset is closed before the variable is reused, so the open
        ' cursor is not left behind.
        If tsrs111.State = 1 Then tsrs111.Close()


        tsrs111 = Nothing
        tsrs111 = New Recordset
        tsrs111.Open(str8, Cn4, adOpenStatic, adLockUnspecified)

        ' The company recordset is cloned instead of reopened. The clone has its own cursor, so
        ' closing it later leaves the caller's recordset open.
        If Not IsNothing(xMytablec11000) Then
            rsc11000 = Nothing
            rsc11000 = New Recordset
            rsc11000 = xMytablec11000.Clone(adLockUnspecified)
        Else
            qrycompany = "select * from company"
            rsc11000 = Nothing
            rsc11000 = New Recordset
            rsc11000.Open(qrycompany, Cn4, adOpenStatic, adLockUnspecified)
        End If

        ' When the group has no parties, the function exits without setting its return value, so
        ' callers receive Nothing rather than 0.
        If tsrs111.RecordCount <= 0 Then
            tsrs111.Close()
            rsc11000.Close()
            Cn4.Close()
            Exit Function
        End If

        Groupaccno = tsrs111.Fields("accounttype").Value
        ' The period ends the day before cdtt. The result is therefore the balance as it stands at
        ' the start of cdtt, not including that day's entries.
        xmydate2 = cdtt.AddDays(-1)


        ' Reading yearfrom is wrapped in Resume Next, so a company recordset with no current row
        ' leaves xmydate1 unchanged instead of raising an error.
        On Error Resume Next
        xmydate1 = rsc11000.Fields("yearfrom").Value
        On Error GoTo 0
        If acc = 4 Then
        End If

        ' When the year start is on or after the cutoff, there is no period to total, so the
        ' balance is just the summed opening balance.
        If xmydate1 < cdtt Then
        Else
            tbalance = opng
            MR_ReturnBalanceAccntGrp = tbalance
            tsrs111.Close()
            rsc11000.Close()
            Cn4.Close()
            Exit Function
        End If

        ' Both dates are written as dd/MM/yyyy with invariant culture, so the separator is always
        ' '/'. This places the day at characters 1-2, the month at 4-5 and the year at 7-10. Every
        ' query then uses Mid$ to reassemble them as month-day-year inside # delimiters.
        xmydate1 = CDate(xmydate1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        xmydate2 = CDate(xmydate2).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

        ' Groups 1 and 2 are the only groups whose trading totals are filtered by party group.
        ' Each query joins party and groupaccount and compares groupno with acc.
        If acc = 1 Or acc = 2 Then
            ' Sales are totalled only when showsale is 1. With any other value Rs2 stays unopened,
            ' and the State check further down turns xstotin into 0.
            If showsale = 1 Then
                If Rs2.State = 1 Then Rs2.Close()
                Rs2 = Nothing
                Rs2 = New Recordset
                str8 = "Select sum(sale.gross) As billtot from (sale left join party on sale.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where invdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# And groupaccount.groupaccno = " & LTrim$(Str(acc))
                Rs2.Open(str8, Cn4, adOpenStatic, adLockUnspecified)
            Else
            End If

            ' Transfer-outs follow the same rule with showtout. Only rows flagged postinginaccount
            ' are counted.
            If showtout = 1 Then
                If Rs4.State = 1 Then Rs4.Close()
                Rs4 = Nothing
                Rs4 = New Recordset
                str8 = "select sum(transferout.gross) as billtot from (transferout left join party on transferout.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where invdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and postinginaccount = true and groupaccount.groupaccno = " & LTrim$(Str(acc))
                Rs4.Open(str8, Cn4, adOpenStatic, adLockUnspecified)
            Else
            End If

            If Rs5.State = 1 Then Rs5.Close()
            Rs5 = Nothing
            Rs5 = New Recordset
            ' Purchases are filtered on sdate, not invdate. invamt is summed, and the result later
            ' goes on the credit side as xs1.
            str8 = "select sum(purchase.invamt) as purtot from (purchase left join party on purchase.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where sdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim$(Str(acc))
            Rs5.Open(str8, Cn4, adOpenStatic, adLockUnspecified)

            If Rs7.State = 1 Then Rs7.Close()
            Rs7 = Nothing
            Rs7 = New Recordset
            str8 = "select sum(transferin.invamt) as purtot from (transferin left join party on transferin.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where sdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and postinginaccount = true and groupaccount.groupaccno = " & LTrim$(Str(acc))
            Rs7.Open(str8, Cn4, adOpenStatic, adLockUnspecified)


            If Rs14.State = 1 Then Rs14.Close()
            Rs14 = Nothing
            Rs14 = New Recordset
            ' Credit-note gross is summed by creditdate and later subtracted as xcredittot. Debit
            ' notes, which use the same date column, are added as xdebittot.
            str8 = "select sum(credit.gross) as purtot from (credit left join party on credit.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where creditdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and groupaccount.groupaccno = " & LTrim$(Str(acc)) & " and postinginaccount = true"
            Rs14.Open(str8, Cn4, adOpenStatic, adLockUnspecified)

            If Rs15.State = 1 Then Rs15.Close()
            Rs15 = Nothing
            Rs15 = New Recordset
            str8 = "select sum(debit.gross) as purtot from (debit left join party on debit.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where creditdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and postinginaccount = true and groupaccount.groupaccno = " & LTrim$(Str(acc))
            Rs15.Open(str8, Cn4, adOpenStatic, adLockUnspecified)

            ' Rs2 and Rs4 may never have been opened, so their State is checked before their
            ' fields are read. Rs5, Rs7, Rs14 and Rs15 are always opened in this branch, so they
            ' skip that check.
            If Rs2.State = 1 Then
                If Not IsDBNull(Rs2.Fields("billtot").Value) Then
                    ' Format rounds to two decimals and returns text, which Option Strict Off
                    ' converts back to Double on assignment. For example, 1234.567 becomes
                    ' "1234.57" and then 1234.57.
                    xstotin = Format(Rs2.Fields("billtot").Value, "#########0.00")
                Else
                    xstotin = 0
                End If
            Else
                xstotin = 0
            End If

            If Rs4.State = 1 Then
                If Not IsDBNull(Rs4.Fields("billtot").Value) Then
                    xtouttot = Format(Rs4.Fields("billtot").Value, "#########0.00")
                Else
                    xtouttot = 0
                End If
            Else
                xtouttot = 0
            End If

            If Not IsDBNull(Rs15.Fields("purtot").Value) Then
                xdebittot = Format(Rs15.Fields("purtot").Value, "#########0.00")
            Else
                xdebittot = 0
            End If

            If Not IsDBNull(Rs14.Fields("purtot").Value) Then
                xcredittot = Format(Rs14.Fields("purtot").Value, "#########0.00")
            Else
                xcredittot = 0
            End If

            If Not IsDBNull(Rs5.Fields("purtot").Value) Then
                xs1 = Format(Rs5.Fields("purtot").Value, "#########0.00")
            Else
                xs1 = 0
            End If
            If Not IsDBNull(Rs7.Fields("purtot").Value) Then
                xs2 = Format(Rs7.Fields("purtot").Value, "#########0.00")
            Else
                xs2 = 0
            End If

        End If


        ' Only xs3 and st1 are reset explicitly. Every other total relies on its Double default of
        ' 0, which is what it contributes when its branch does not run.
        xs3 = 0
        st1 = 0
        ' For group 12, purchase, transfer-in and debit-note totals are taken from whole tables
        ' for the period. They are not joined to party or groupaccount, so every party
        ' contributes.
        If acc = 12 Then
            If Rs18.State = 1 Then Rs18.Close()
            Rs18 = Nothing
            Rs18 = New Recordset
            ' The purchase value is total plus excise plus kot minus product discount, per row,
            ' and it lands on the debit side as xs3.
            Rs18.Open("select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#", Cn4, adOpenStatic, adLockUnspecified)
            If Not IsDBNull(Rs18.Fields("puractot").Value) Then
                xs3 = Format(Rs18.Fields("puractot").Value, "#########0.00")
            Else
            End If

            If Rs19.State = 1 Then Rs19.Close()
            Rs19 = Nothing
            Rs19 = New Recordset
            ' Transfer-ins use the same expression but count only posted rows. The result lands on
            ' the debit side as xs11.
            Rs19.Open("select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and postinginaccount = true ", Cn4, adOpenStatic, adLockUnspecified)
            If Not IsDBNull(Rs19.Fields("puractot").Value) Then
                xs11 = Format(Rs19.Fields("puractot").Value, "#########0.00")
            Else
            End If

            xvamt = 0
            If Rs20.State = 1 Then Rs20.Close()
            Rs20 = Nothing
            Rs20 = New Recordset

            ' The net debit-note amount, amount minus lessdiscount, is converted with CDbl and
            ' later subtracted as xvamt.
            Rs20.Open("select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and postinginaccount = true ", Cn4, adOpenStatic, adLockUnspecified)
            If Not IsDBNull(Rs20.Fields("puractot").Value) Then
                xvamt = CDbl(Format(Rs20.Fields("puractot").Value, "#########0.00"))
            Else
            End If
            ' Rs20 is closed here so the same variable can be opened again for the
            ' other-adjustment query below.
            If Rs20.State = 1 Then Rs20.Close()
            ' The purchase other-adjustment total is used only when the net debit-note amount is
            ' exactly 0, and its sign is dropped, so -45.5 and 45.5 both subtract 45.50. If debit
            ' notes are nonzero, xpurotheradj stays 0.
            If xvamt = 0 Then
                Rs20 = Nothing
                Rs20 = New Recordset
                Rs20.Open("select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# ", Cn4, adOpenStatic, adLockUnspecified)
                If Not IsDBNull(Rs20.Fields("puractot").Value) Then
                    ' Both branches yield the absolute value of the summed otheradj. A sum of
                    ' exactly 0 takes the second branch and still gives 0.00.
                    If Rs20.Fields("puractot").Value > 0 Then
                        xpurotheradj = Format(Rs20.Fields("puractot").Value, "#########0.00")
                    Else
                        xpurotheradj = Format(Rs20.Fields("puractot").Value * -1, "#########0.00")
                    End If

                Else
                End If
            End If

        Else
            ' For group 13, credit notes, sales and transfer-outs are likewise totalled across all
            ' parties in the period, not only the group's.
            If acc = 13 Then
                If Rs16.State = 1 Then Rs16.Close()
                Rs16 = Nothing
                Rs16 = New Recordset
                ' Net credit notes, amount minus lessdiscount, count only posted rows. The result
                ' lands on the debit side as xs15.
                Rs16.Open("select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and postinginaccount = true", Cn4, adOpenStatic, adLockUnspecified)
                If Not IsDBNull(Rs16.Fields("saleactot").Value) Then
                    xs15 = Format(Rs16.Fields("saleactot").Value, "#########0.00")
                Else
                End If
                ' Here showsale equal to 0 skips the sales query, and any other value runs it.
                ' When the query is skipped, Rs17 stays closed and st1 keeps its reset value of 0.
                If showsale = 0 Then
                Else


                    If Rs17.State = 1 Then Rs17.Close()
                    Rs17 = Nothing
                    Rs17 = New Recordset
                    Rs17.Open("select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#", Cn4, adOpenStatic, adLockUnspecified)
                End If

                ' The State check covers the case where the sales query was not opened.
                If Rs17.State = 1 Then
                    If Not IsDBNull(Rs17.Fields("saleactot").Value) Then
                        st1 = Format(Rs17.Fields("saleactot").Value, "#########0.00")
                    Else
                    End If
                End If
                If showtout = 0 Then
                Else

                    If Rs49.State = 1 Then Rs49.Close()
                    Rs49 = Nothing
                    Rs49 = New Recordset
                    ' Transfer-outs net of product discount count only posted rows and are
                    ' subtracted as xs4. When showtout is 0 the query is skipped and xs4 stays 0.
                    Rs49.Open("select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "# and postinginaccount = true ", Cn4, adOpenStatic, adLockUnspecified)

                End If

                If Rs49.State = 1 Then
                    If Not IsDBNull(Rs49.Fields("saleactot").Value) Then
                        xs4 = Format(Rs49.Fields("saleactot").Value, "#########0.00")
                    Else
                    End If
                End If
            End If
        End If

        ' Rs23 and Rs30 are recreated so they are closed and ready for the two ledger totals that
        ' follow.
        If Rs23.State = 1 Then Rs23.Close()
        Rs23 = Nothing
        Rs23 = New Recordset
        If Rs30.State = 1 Then Rs30.Close()
        Rs30 = Nothing
        Rs30 = New Recordset

        '*************************************money


        str56 = "select sum(moneydetail.cramount) as mfromtot from ((moneydetail left join [money] on moneydetail.mno = [money].mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where ([money].mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))

        ' Voucher and journal detail rows get their date from the header table, joined on mno.
        ' Footerdetail is filtered on its own mdate column, and mjournaldetail takes its date from
        ' mjournal.
        astr56 = "select sum(voucherdetail.cramount) as mfromtot from ((voucherdetail left join voucher on voucherdetail.mno = voucher.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (voucher.mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))

        astr57 = "select sum(journaldetail.cramount) as mfromtot from ((journaldetail left join journal on journaldetail.mno = journal.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (journal.mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))

        str5 = "select sum(footerdetail.cramount) as mfromtot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))


        astr5 = "select sum(mjournaldetail.cramount) as mfromtot from ((mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (mjournal.mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))


        ' Each of the five inner queries returns one row with its own sum, and the outer SUM adds
        ' them together. UNION ALL keeps equal sums: two sources that both total 100 give 200,
        ' where UNION would merge them into one 100. A source with no rows gives a null, which SUM
        ' ignores.
        newstr3 = "select sum(mfromtot) as mfromtot2 from (" & str56 & " union all " & astr56 & " union all " & astr57 & " union all " & str5 & " union all " & astr5 & ")"

        ' Rs23 holds the credit-side ledger total, the sum of cramount across the five detail
        ' tables for this group and period.
        Rs23.Open(newstr3, Cn4, adOpenStatic, adLockUnspecified)

        ' These five queries mirror the credit-side set but sum dramount into mtotot, giving the
        ' debit-side ledger total.
        str56 = "select sum(moneydetail.dramount) as mtotot from ((moneydetail left join [money] on moneydetail.mno = [money].mno)left join party on moneydetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno  where ([money].mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))

        astr56 = "select sum(voucherdetail.dramount) as mtotot from ((voucherdetail left join voucher on voucherdetail.mno = voucher.mno)left join party on voucherdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (voucher.mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))

        astr57 = "select sum(journaldetail.dramount) as mtotot from ((journaldetail left join journal on journaldetail.mno = journal.mno)left join party on journaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (journal.mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))

        str5 = "select sum(footerdetail.dramount) as mtotot from (footerdetail left join party on footerdetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))


        astr5 = "select sum(mjournaldetail.dramount) as mtotot from ((mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno)left join party on mjournaldetail.pcode=party.pcode)left join groupaccount on party.accounttype=groupaccount.groupaccno where (mjournal.mdate between #" & Mid$(xmydate1, 4, 2) & "-" & Mid$(xmydate1, 1, 2) & "-" & Mid$(xmydate1, 7, 4) & "# and #" & Mid$(xmydate2, 4, 2) & "-" & Mid$(xmydate2, 1, 2) & "-" & Mid$(xmydate2, 7, 4) & "#) and groupaccount.groupaccno = " & LTrim$(Str(acc))


        newstr4 = "select sum(mtotot) as mtotot2 from (" & str56 & " union all " & astr56 & " union all " & astr57 & " union all " & str5 & " union all " & astr5 & ")"

        ' Rs30 holds the debit-side ledger total. It is read into cstotal.
        Rs30.Open(newstr4, Cn4, adOpenStatic, adLockUnspecified)

        ' A null outer sum means none of the five tables had matching rows, so the credit total is
        ' taken as 0.
        If IsDBNull(Rs23.Fields("mfromtot2").Value) Then
            R3 = 0
        Else
            R3 = Format(Rs23.Fields("mfromtot2").Value, "#########0.00")
        End If

        If IsDBNull(Rs30.Fields("mtotot2").Value) Then
            cstotal = 0
        Else
            cstotal = Format(Rs30.Fields("mtotot2").Value, "#########0.00")
        End If

        ' Debit-side amounts minus credit-side amounts. Example: opng 100, cstotal 50, xstotin
        ' 200, R3 80 and xs1 120, with everything else 0, gives 100 + 50 + 200 - (80 + 120) = 150.
        tbalance = cstotal + xstotin + xtouttot + opng + xdebittot + xs3 + xs11 + xs15 - (R3 + xs1 + xs2 + xs4 + st1 + xcredittot + xpurotheradj + xvamt)


        ' Each recordset is closed only when its State is 1 (open). Closing a recordset that was
        ' never opened would raise an error, and with On Error GoTo 0 that error would reach the
        ' caller.
        If Not IsNothing(Rs23) Then
            If Rs23.State = 1 Then
                Rs23.Close()
                Rs23 = Nothing
            End If
        End If

        If Not IsNothing(Rs30) Then
            If Rs30.State = 1 Then
                Rs30.Close()
                Rs30 = Nothing
            End If
        End If

        If Not IsNothing(Rs50) Then
            If Rs50.State = 1 Then
                Rs50.Close()
                Rs50 = Nothing
            End If
        End If

        If Not IsNothing(Rs51) Then
            If Rs51.State = 1 Then
                Rs51.Close()
                Rs51 = Nothing
            End If
        End If

        If Not IsNothing(Rs54) Then
            If Rs54.State = 1 Then
                Rs54.Close()
                Rs54 = Nothing
            End If
        End If

        If Not IsNothing(Rs55) Then
            If Rs55.State = 1 Then
                Rs55.Close()
                Rs55 = Nothing
            End If
        End If

        If Not IsNothing(tsrs1) Then
            If tsrs1.State = 1 Then
                tsrs1.Close()
                tsrs1 = Nothing
            End If
        End If

        If Not IsNothing(prs1) Then
            If prs1.State = 1 Then
                prs1.Close()
                prs1 = Nothing
            End If
        End If
        If Not IsNothing(tprs1) Then
            If tprs1.State = 1 Then
                tprs1.Close()
                tprs1 = Nothing
            End If
        End If
        If Not IsNothing(ssrs21) Then
            If ssrs21.State = 1 Then
                ssrs21.Close()
                ssrs21 = Nothing
            End If
        End If

        If Not IsNothing(Rs49) Then
            If Rs49.State = 1 Then
                Rs49.Close()
                Rs49 = Nothing
            End If
        End If
        If Not IsNothing(Rs17) Then
            If Rs17.State = 1 Then
                Rs17.Close()
                Rs17 = Nothing
            End If
        End If
        If Not IsNothing(Rs16) Then
            If Rs16.State = 1 Then
                Rs16.Close()
                Rs16 = Nothing
            End If
        End If
        If Not IsNothing(Rs20) Then
            If Rs20.State = 1 Then
                Rs20.Close()
                Rs20 = Nothing
            End If
        End If
        If Not IsNothing(Rs19) Then
            If Rs19.State = 1 Then
                Rs19.Close()
                Rs19 = Nothing
            End If
        End If
        If Not IsNothing(Rs18) Then
            If Rs18.State = 1 Then
                Rs18.Close()
                Rs18 = Nothing
            End If
        End If


        If Not IsNothing(Rs5) Then
            If Rs5.State = 1 Then
                Rs5.Close()
                Rs5 = Nothing
            End If
        End If
        If Not IsNothing(Rs7) Then
            If Rs7.State = 1 Then
                Rs7.Close()
                Rs7 = Nothing
            End If
        End If
        If Not IsNothing(Rs14) Then
            If Rs14.State = 1 Then
                Rs14.Close()
                Rs14 = Nothing
            End If
        End If

        If Not IsNothing(Rs15) Then
            If Rs15.State = 1 Then
                Rs15.Close()
                Rs15 = Nothing
            End If
        End If
        If Not IsNothing(Rs4) Then
            If Rs4.State = 1 Then
                Rs4.Close()
                Rs4 = Nothing
            End If
        End If
        If Not IsNothing(Rs2) Then
            If Rs2.State = 1 Then
                Rs2.Close()
                Rs2 = Nothing
            End If
        End If
        If Not IsNothing(acdrs) Then
            If acdrs.State = 1 Then
                acdrs.Close()
                acdrs = Nothing
            End If
        End If

        ' The company recordset is either this method's own clone or its own opened copy, so
        ' closing it here does not affect the caller's xMytablec11000.
        If Not IsNothing(rsc11000) Then
            If rsc11000.State = 1 Then
                rsc11000.Close()
                rsc11000 = Nothing
            End If
        End If
        If Not IsNothing(tsrs111) Then
            If tsrs111.State = 1 Then
                tsrs111.Close()
                tsrs111 = Nothing
            End If
        End If


        ' The connection is closed only after all its recordsets. Whether open or not, the
        ' reference is then cleared.
        If Not IsNothing(Cn4) Then
            If Cn4.State = 1 Then
                Cn4.Close()
                Cn4 = Nothing
            Else
                Cn4 = Nothing
            End If
        End If

        ' The return value is assigned only after cleanup, so the computed balance reaches the
        ' caller as a Double.
        MR_ReturnBalanceAccntGrp = tbalance

    End Function


End Class
