' Computes a signed freight-related balance for one account over a date range, on the debit or
' credit side chosen by DC. The function opens its own ADO connection from constring and checks
' that a party row exists. It then checks that the start date is not before the company's year
' start. After that it runs twelve SUM queries. Five of them go over voucher-style detail tables,
' filtered by the account's pcode. Seven go over bill tables, filtered only by date and by the
' sign of the summed column. Each sum is rounded to two decimals, and debit-type totals are added
' while credit-type totals are subtracted. The connection is closed and the net is returned
' formatted to two decimals.
Imports System.Drawing.Printing
Imports ADODB
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.data.SqlClient
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The result can take three forms, and callers get an Object that may hold any of them. It is
    ''' Nothing when no party row matches acc, a Double zero when the company year start falls after
    ''' cdtt, and otherwise a string such as "170.00". The two optional recordsets let a caller pass
    ''' preloaded party and company tables so those lookups are not queried again. constring is
    ''' still opened in that case, because every total below is queried through it. DC must be 1 or
    ''' 2 for the bill recordsets to be opened before they are read.
    ''' </summary>
    Public Function ReturnFreight(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As ADODB.Recordset = Nothing, Optional ByVal xMytablec11000 As ADODB.Recordset = Nothing, Optional ByVal constring As String = "") As Object

        ' A bad connection string or a failed query raises its error to the caller, so no net
        ' amount built from zero totals is returned in its place. A missing company row is skipped.
        On Error GoTo 0

        ' One connection serves every query in the call and is closed on each normal return path
        ' below; an invalid constring fails here before any recordset is touched.
        Dim cl333 As New ADODB.Connection
        cl333.Open(constring)

        ' Doubles that a branch never assigns stay at zero, so the debit-side totals add nothing
        ' when DC is 2, and the credit-side totals add nothing when DC is 1.
        Dim net1v As Double

        Dim total1 As Double
        Dim total2 As Double
        Dim total3 As Double

        Dim cr11v As Double
        Dim cr16v As Double
        Dim cr12v As Double

        Dim cr131v As Double

        Dim cr25v As Double
        Dim cr22v As Double
        Dim cr26v As Double

        Dim exp21 As Double
        Dim dr6 As Double
        Dim dr1 As Double
        Dim dr2 As Double


        Dim tm1 As Double
        Dim vm1 As Double
        Dim mvm1 As Double
        Dim cf1 As Double
        Dim frv1 As Double
        Dim frv2 As Double
        Dim frexp1 As Double

        Dim cjvat As Double
        Dim mjvat As Double
        Dim pjvat As Double
        Dim rd1 As Double
        Dim rd2 As Double
        Dim cd3 As Double = 0
        Dim cct As Double = 0
        Dim cr3221 As Double = 0


        ' Each of these recordsets holds the single row returned by one SUM query. g30, g31, g32,
        ' g35, g36, g300 and g311 are reopened by both DC branches with opposite sign filters.
        Dim g11 As New ADODB.Recordset
        Dim g12 As New ADODB.Recordset

        Dim g2 As New ADODB.Recordset
        Dim g22 As New ADODB.Recordset
        Dim g23 As New ADODB.Recordset
        Dim g24 As New ADODB.Recordset
        Dim g25 As New ADODB.Recordset
        Dim g26 As New ADODB.Recordset
        Dim g27 As New ADODB.Recordset
        Dim g28 As New ADODB.Recordset
        Dim g29 As New ADODB.Recordset
        Dim g291 As New ADODB.Recordset
        Dim g30 As New ADODB.Recordset
        Dim g300 As New ADODB.Recordset
        Dim g31 As New ADODB.Recordset
        Dim g311 As New ADODB.Recordset
        Dim g32 As New ADODB.Recordset
        Dim g33 As New ADODB.Recordset
        Dim g34 As New ADODB.Recordset
        Dim g35 As New ADODB.Recordset
        Dim g36 As New ADODB.Recordset

        Dim cdttkind As Boolean

        Dim tt1, tt2 As Date
        Dim fs1 As Double
        Dim c1 As Double = 0
        Dim c2 As Double = 0
        Dim c3 As Double = 0

        Dim c4 As Double = 0

        Dim cr14 As Double
        Dim cr15 As Double

        Dim cl1 As Double
        Dim cl2 As Double
        Dim cr11 As Double
        Dim cr12 As Double
        Dim cr13 As Double
        Dim cr17 As Double
        Dim cr18 As Double
        Dim sal1v As Double
        Dim whs1v As Double
        Dim tro1v As Double

        Dim qq As String
        Dim qqq As String

        Dim yearfd As Date

        If Not IsNothing(xMytablep333) Then
            g34 = Nothing
            g34 = New ADODB.Recordset
            ' The Filter on pcode is applied to the clone rather than to xMytablep333 itself, and
            ' RecordCount below counts only the rows that pass it.
            g34 = xMytablep333.Clone(LockTypeEnum.adLockUnspecified)

            g34.Filter = "pcode =" & acc
        Else
            ' acc is concatenated as a bare number, so pcode is matched exactly; the order by has
            ' no effect on the row count tested below.
            qqq = "select * from party where pcode=" & acc & " order by pname"
            If g34.State = 1 Then g34.Close()
            g34 = Nothing
            g34 = New ADODB.Recordset
            g34.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If
        ' The company table is used only for its yearfrom field, read from whichever row the
        ' recordset is positioned on.
        If Not IsNothing(xMytablec11000) Then
            g33 = Nothing
            g33 = New ADODB.Recordset
            g33 = xMytablec11000.Clone(LockTypeEnum.adLockUnspecified)
        Else
            qqq = "select * from company"
            If g33.State = 1 Then g33.Close()
            g33 = Nothing
            g33 = New ADODB.Recordset
            g33.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If


        ' A static cursor or a filtered clone reports a real RecordCount. Zero rows ends the call
        ' without assigning ReturnFreight, so the function returns Nothing.
        If g34.RecordCount <= 0 Then
            If cl333.State = 1 Then cl333.Close() : cl333 = Nothing
        Else

            ' tt1 and tt2 hold the bounds used in every BETWEEN below; tt1 is only set once cdtt
            ' has passed the year-start check.
            tt2 = cdtt2
            ' If the company recordset is empty or lacks yearfrom, the read fails silently. yearfd
            ' then keeps the default Date value, which is never later than cdtt, so the totals are
            ' still computed.
            On Error Resume Next
            yearfd = g33.Fields("yearfrom").Value
            ' Error trapping is restored right after the read, so any later query failure raises
            ' to the caller.
            On Error GoTo 0

            ' A period starting before the year start is not summed. rd1 is never set in this
            ' function, so rd2 is 0 and that Double is returned.
            If yearfd > cdtt Then
                'not calc
                rd2 = rd1
                If cl333.State = 1 Then cl333.Close() : cl333 = Nothing
                ReturnFreight = rd2
            Else
                ' Each query below writes its Access date literals as #month-day-year#, whatever
                ' the culture.
                ' BETWEEN includes both end dates.
                tt1 = cdtt

                Dim q1 As String
                ' q1 names the amount column summed in the sale, purchase, transferout, transferin
                ' and wholesale queries; it is assigned only when acc is 10.
                If acc = 10 Then
                    q1 = "frieght"
                End If
                ' On the credit side each detail query sums cramount for this pcode, over entries
                ' whose header mdate lies in the range. The bill queries use the opposite signs to
                ' the DC = 1 branch: sales, transfers out and wholesale with q1 >= 0, and
                ' purchases and transfers in with q1 < 0.
                If DC = 2 Then
                    'credit
                    qqq = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    ' Each recordset is closed if open (State 1 is adStateOpen), released and
                    ' recreated before Open, so a recordset reused in either branch never carries
                    ' a previous query's rows.
                    If g28.State = 1 Then g28.Close()
                    g28 = Nothing
                    g28 = New ADODB.Recordset
                    g28.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g26.State = 1 Then g26.Close()
                    g26 = Nothing
                    g26 = New ADODB.Recordset
                    g26.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g24.State = 1 Then g24.Close()
                    g24 = Nothing
                    g24 = New ADODB.Recordset
                    g24.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    ' Unlike the other detail queries, footerdetail's subquery reads mdate from
                    ' footerdetail itself rather than from a separate header table.
                    qqq = "select sum(footerdetail.cramount) as vfromtot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g22.State = 1 Then g22.Close()
                    g22 = Nothing
                    g22 = New ADODB.Recordset
                    g22.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(mjournaldetail.cramount) as vfromtot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g12.State = 1 Then g12.Close()
                    g12 = Nothing
                    g12 = New ADODB.Recordset
                    g12.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    ' The bill-table sums are not filtered by pcode, so they total the whole date
                    ' range across every party. Of these, transferout, transferin, credit and
                    ' debit also require postinginaccount = true, while sale, purchase and
                    ' wholesale do not.
                    qqq = "select sum(sale." & q1 & ") as billtot from  sale where invdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " >=0 "
                    If g32.State = 1 Then g32.Close()
                    g32 = Nothing
                    g32 = New ADODB.Recordset
                    g32.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(purchase." & q1 & ") as billtot from  purchase where sdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " < 0"
                    If g311.State = 1 Then g311.Close()
                    g311 = Nothing
                    g311 = New ADODB.Recordset
                    g311.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(transferout." & q1 & ") as billtot from  transferout where invdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " >=0 and postinginaccount = true"
                    If g31.State = 1 Then g31.Close()
                    g31 = Nothing
                    g31 = New ADODB.Recordset
                    g31.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(transferin." & q1 & ") as billtot from  transferin where sdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " <0 and postinginaccount = true"
                    If g300.State = 1 Then g300.Close()
                    g300 = Nothing
                    g300 = New ADODB.Recordset
                    g300.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(wholesale." & q1 & ") as billtot from  wholesale where invdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " >=0"
                    If g30.State = 1 Then g30.Close()
                    g30 = Nothing
                    g30 = New ADODB.Recordset
                    g30.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                    ' credit.freight and debit.otheradj are summed under fixed column names,
                    ' whatever q1 holds; on this side negative freight and positive otheradj are
                    ' kept.
                    qqq = "select sum(credit.freight) as purtot from  credit where creditdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and freight < 0 and postinginaccount = true "
                    If g35.State = 1 Then g35.Close()
                    g35 = Nothing
                    g35 = New ADODB.Recordset
                    g35.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                    qqq = "select sum(debit.otheradj) as purtot from  debit where creditdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and otheradj > 0 and postinginaccount = true"
                    If g36.State = 1 Then g36.Close()
                    g36 = Nothing
                    g36 = New ADODB.Recordset
                    g36.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    ' SUM over no matching rows yields Null, which is read as zero. A non-null
                    ' total passes through Format with two decimals and is converted back to
                    ' Double, so 12.3456 is stored as 12.35.
                    If IsDBNull(g28.Fields("mfromtot").Value) Then
                        cr17 = 0
                    Else
                        cr17 = Format(g28.Fields("mfromtot").Value, "#########0.00")
                    End If

                    If IsDBNull(g26.Fields("vfromtot").Value) Then
                        cr18 = 0
                    Else
                        cr18 = Format(g26.Fields("vfromtot").Value, "#########0.00")
                    End If


                    If IsDBNull(g24.Fields("vfromtot").Value) Then
                        c1 = 0
                    Else
                        c1 = Format(g24.Fields("vfromtot").Value, "#########0.00")
                    End If
                    If IsDBNull(g22.Fields("vfromtot").Value) Then
                        cr13 = 0
                    Else
                        cr13 = Format(g22.Fields("vfromtot").Value, "#########0.00")
                    End If

                    If IsDBNull(g12.Fields("vfromtot").Value) Then
                        exp21 = 0
                    Else
                        exp21 = Format(g12.Fields("vfromtot").Value, "#########0.00")
                    End If

                ElseIf DC = 1 Then
                    'debit
                    qqq = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select [money].mno from  [money] where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    ' The debit side mirrors the credit branch, using dramount and reversing every
                    ' sign filter. Sales, transfers out and wholesale are taken with q1 < 0,
                    ' purchases and transfers in with q1 > 0, credit freight with values > 0, and
                    ' debit otheradj with values <= 0.
                    If g27.State = 1 Then g27.Close()
                    g27 = Nothing
                    g27 = New ADODB.Recordset
                    g27.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g25.State = 1 Then g25.Close()
                    g25 = Nothing
                    g25 = New ADODB.Recordset
                    g25.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g23.State = 1 Then g23.Close()
                    g23 = Nothing
                    g23 = New ADODB.Recordset
                    g23.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(footerdetail.dramount) as vtotot from  footerdetail where mno in (select footerdetail.mno from  footerdetail where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g2.State = 1 Then g2.Close()
                    g2 = Nothing
                    g2 = New ADODB.Recordset
                    g2.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(mjournaldetail.dramount) as vtotot from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "#) and pcode = " & LTrim(Str(acc))
                    If g11.State = 1 Then g11.Close()
                    g11 = Nothing
                    g11 = New ADODB.Recordset
                    g11.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    ' The same g32, g311, g31, g300 and g30 recordsets as in the credit branch are
                    ' reopened here, so the shared reads after the branches pick up whichever side
                    ' ran.
                    qqq = "select sum(sale." & q1 & ") as billtot from  sale where invdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " < 0 "
                    If g32.State = 1 Then g32.Close()
                    g32 = Nothing
                    g32 = New ADODB.Recordset
                    g32.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(purchase." & q1 & ") as billtot from  purchase where sdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " > 0 "
                    If g311.State = 1 Then g311.Close()
                    g311 = Nothing
                    g311 = New ADODB.Recordset
                    g311.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(transferout." & q1 & ") as billtot from  transferout where invdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " < 0 and postinginaccount = true"
                    If g31.State = 1 Then g31.Close()
                    g31 = Nothing
                    g31 = New ADODB.Recordset
                    g31.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(transferin." & q1 & ") as billtot from  transferin where sdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " > 0 and postinginaccount = true"
                    If g300.State = 1 Then g300.Close()
                    g300 = Nothing
                    g300 = New ADODB.Recordset
                    g300.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(wholesale." & q1 & ") as billtot from  wholesale where invdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and " & q1 & " < 0"
                    If g30.State = 1 Then g30.Close()
                    g30 = Nothing
                    g30 = New ADODB.Recordset
                    g30.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    qqq = "select sum(credit.freight) as purtot from  credit where creditdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and freight > 0 and postinginaccount = true"
                    If g35.State = 1 Then g35.Close()
                    g35 = Nothing
                    g35 = New ADODB.Recordset
                    g35.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                    qqq = "select sum(debit.otheradj) as purtot from  debit where creditdate between #" & Format(tt1, "MM-dd-yyyy") & "# and #" & Format(tt2, "MM-dd-yyyy") & "# and otheradj <= 0 and postinginaccount = true"
                    If g36.State = 1 Then g36.Close()
                    g36 = Nothing
                    g36 = New ADODB.Recordset
                    g36.Open(qqq, cl333, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                    ' The debit totals land in cl1, cl2, dr2, cr15 and cr14, which the final
                    ' formula adds; the credit-branch variables cr17, cr18, c1, cr13 and exp21
                    ' stay zero here.
                    If IsDBNull(g27.Fields("mtotot").Value) Then
                        cl1 = 0
                    Else
                        cl1 = Format(g27.Fields("mtotot").Value, "##########0.00")
                    End If

                    If IsDBNull(g25.Fields("vtotot").Value) Then
                        cl2 = 0
                    Else
                        cl2 = Format(g25.Fields("vtotot").Value, "#########0.00")
                    End If

                    If IsDBNull(g23.Fields("vtotot").Value) Then
                        dr2 = 0
                    Else
                        dr2 = Format(g23.Fields("vtotot").Value, "#########0.00")
                    End If

                    If IsDBNull(g2.Fields("vtotot").Value) Then
                        cr15 = 0
                    Else
                        cr15 = Format(g2.Fields("vtotot").Value, "#########0.00")
                    End If

                    If IsDBNull(g11.Fields("vtotot").Value) Then
                        cr14 = 0
                    Else
                        cr14 = Format(g11.Fields("vtotot").Value, "#########0.00")
                    End If

                End If

                ' These reads serve both branches and rely on DC being 1 or 2, since only those
                ' branches open g30, g31, g32, g35, g36, g300 and g311.
                If IsDBNull(g32.Fields("billtot").Value) Then
                    sal1v = 0
                Else
                    sal1v = Format(g32.Fields("billtot").Value, "#########0.00")
                End If

                If IsDBNull(g311.Fields("billtot").Value) Then
                    cr12 = 0
                Else
                    cr12 = Format(g311.Fields("billtot").Value, "#########0.00")
                End If

                If IsDBNull(g30.Fields("billtot").Value) Then
                    whs1v = 0
                Else
                    whs1v = Format(g30.Fields("billtot").Value, "##########0.00")
                End If

                If IsDBNull(g31.Fields("billtot").Value) Then
                    tro1v = 0
                Else
                    tro1v = Format(g31.Fields("billtot").Value, "#########0.00")
                End If

                If IsDBNull(g300.Fields("billtot").Value) Then
                    tm1 = 0
                Else
                    tm1 = Format(g300.Fields("billtot").Value, "#########0.00")
                End If

                ' frv1 (credit freight) is added in the final sum and frexp1 (debit otheradj) is
                ' subtracted, whichever side was queried.
                If IsDBNull(g35.Fields("purtot").Value) Then
                    frv1 = 0
                Else
                    frv1 = Format(g35.Fields("purtot").Value, "#########0.00")
                End If

                If IsDBNull(g36.Fields("purtot").Value) Then
                    frexp1 = 0
                Else
                    frexp1 = Format(g36.Fields("purtot").Value, "##########0.00")
                End If


                cf1 = 0
                cr11 = 0

                ' Detail-table debits, purchases, transfers in and credit freight are added.
                ' Detail-table credits, sales, wholesale, transfers out and debit otheradj are
                ' subtracted, and rd1 and cr11v stay zero. With DC = 1, money debits 100,
                ' purchases 50 and sales -20 give 100 + 50 - (-20) = 170. With DC = 2, money
                ' credits 100, sales 30 and purchases -40 give -40 - (100 + 30) = -170, so the
                ' credit side comes out negative.
                rd2 = Val(cl1) + Val(cl2) + Val(dr2) + Val(cr15) + Val(cr14) + Val(rd1) + Val(cr11v) + Val(cr12) + Val(tm1) + Val(frv1) - (Val(cr17) + Val(cr18) + Val(c1) + Val(cr13) + Val(exp21) + Val(sal1v) + Val(whs1v) + Val(tro1v) + Val(frexp1))
                If cl333.State = 1 Then cl333.Close() : cl333 = Nothing

                ' Format turns rd2 into a string with two decimals and no digit grouping, so 170
                ' becomes "170.00", and that string is what the Object result carries.
                ReturnFreight = Format(rd2, "########0.00")
            End If

        End If
        ' Returns whichever value the branch above assigned to the function name, or Nothing if
        ' none did.
        Return ReturnFreight
    End Function


End Class
