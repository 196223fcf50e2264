' Computes a net tax balance for one party over a date range from an Access-style accounting
' database through ADO. MR_ReturnTaxSumm first checks that the party exists and that the range
' does not start before the company's financial year start, then gathers the codes of every party
' with account type 20. DC picks the side: 1 sums debits posted to those parties plus input tax on
' credit, purchase and transfer-in documents; 2 sums credits plus output tax on sale, transfer-out
' and debit documents. The result is debits and input tax minus credits and output tax, as
' two-decimal text. Preloaded party and company recordsets can be passed in so they are not
' queried again.
Imports System
Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' cdtt is the start of the range and cdtt2 its end. The result is Nothing when the party code
    ''' is not found, the number 0 when the range starts before the company year start, and
    ''' two-decimal text otherwise. A DC other than 1 or 2 runs no sums and yields "0.00".
    ''' </summary>
    Function MR_ReturnTaxSumm(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object, Optional ByVal xMytablep333 As Recordset = Nothing, Optional ByVal xMytablec11000 As Recordset = Nothing) As Object
        ' A connection or query that cannot open raises to the caller, so no total built from
        ' skipped sums is returned in its place. A missing company row is skipped.
        On Error GoTo 0
        Dim CLSPMSERROR1 As New clsPmsErrorLog
        Dim cnT As New Connection

        cnT.Open(constring)
        ' xyear1 holds the end date as dd/MM/yyyy text. xyear2 first holds the company year start
        ' as a Date, and is then reused for the start date as text.
        Dim xyear1 As Object
        Dim xyear2 As Object

        Dim Mcrtotal As Double
        Dim Mdrtotal As Double
        Dim Mbalance As Double
        Dim Mnetamount As Double
        Dim Mtotal As Double

        ' MS, MV and MJ hold the three sub-queries that ST wraps in a UNION ALL with an outer SUM.
        Dim ST, MS, MV, MJ As Object
        Dim Moutputtax, Mcreditamount2, Mmoneyamount2 As Object
        Dim Mledgerdr, Msaleamount, Mpurchaseamount, Mtransferinamount, Mtransferoutamount As Object
        Dim Mcreditnoteamount, Mdebitnoteamount, Mtaxtobeceditedtotal, Mvoucheramount, Mjournalamount As Object
        Dim Mopeningamount, Mclosingamount, Mdebitamount2, Mtaxtobedebitedtotal, Mbalanceamount, Minputtax As Object
        Dim Mcreditamount3, Mdebitamount3, pplist As Object

        Dim rsday As Recordset = New Recordset
        Dim rs As Recordset = New Recordset
        Dim rssim As Recordset = New Recordset
        Dim rscs As Recordset = New Recordset
        Dim rstd As Recordset = New Recordset
        Dim rstc As Recordset = New Recordset
        Dim rstaxsumm As Recordset = New Recordset
        Dim rsmasterdata As Recordset = New Recordset
        Dim rsmtot As Recordset = New Recordset
        Dim rsmfromtot As Recordset = New Recordset
        Dim rspr As Recordset = New Recordset
        Dim rsvoucher As Recordset = New Recordset
        Dim rsJournal As Recordset = New Recordset
        Dim rsSale As Recordset = New Recordset
        Dim RSSALE2 As Recordset = New Recordset
        Dim RSTRANSFERIN As Recordset = New Recordset
        Dim RSTRANSFEROUT As Recordset = New Recordset
        Dim RS2 As Recordset = New Recordset
        Dim rscompany As Recordset = New Recordset
        Dim rsparty As Recordset = New Recordset
        Dim rsleft As Recordset = New Recordset
        Dim rsright As Recordset = New Recordset
        Dim rsbilltax As Recordset = New Recordset
        Dim rsmdebit As Recordset = New Recordset

        Mcrtotal = 0
        Mdrtotal = 0
        Mbalance = 0
        Mnetamount = 0
        Mtotal = 0
        Moutputtax = 0
        Mcreditamount2 = 0
        If Not IsNothing(xMytablep333) Then
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' Filtering the clone leaves the caller's recordset with its own filter and current
            ' row, so a shared party table can be reused across calls.
            rsparty = xMytablep333.Clone
            rsparty.Filter = "pcode =" & acc
        Else
            ST = "select * from party where pcode=" & acc & " order by pname"
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' A static cursor is used so RecordCount is exact for the emptiness test below.
            rsparty.Open(ST, cnT, CursorTypeEnum.adOpenStatic)
        End If

        If Not IsNothing(xMytablec11000) Then
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            ' The clone starts on its first row, so yearfrom is read from the first company row in
            ' both branches.
            rscompany = xMytablec11000.Clone

        Else

            ST = "select * from company"
            rscompany = Nothing
            rscompany = New ADODB.Recordset
            rscompany.Open(ST, cnT, CursorTypeEnum.adOpenStatic)

        End If

        ' With no matching party, nothing is assigned to the function name, so the caller receives
        ' Nothing.
        If rsparty.RecordCount <= 0 Then
            cnT.Close()
        Else
            xyear1 = cdtt2.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            On Error Resume Next
            xyear2 = CDate(rscompany.Fields("yearfrom").Value)
            On Error GoTo 0
            ' A range that begins before the financial year start returns 0 without running any
            ' sum. Mcreditamount2 is still zero at this point.
            If xyear2 > cdtt Then
                Mtotal = CDbl(Mcreditamount2)
                If cnT.State = ConnectionState.Open Then
                    cnT.Close()
                    cnT = Nothing
                End If
                MR_ReturnTaxSumm = Mtotal
                Exit Function
            End If

            xyear2 = cdtt.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            Mledgerdr = 0
            Msaleamount = 0
            Mpurchaseamount = 0
            Mtransferinamount = 0
            Mtransferoutamount = 0
            Mcreditnoteamount = 0
            Mdebitnoteamount = 0
            Mtaxtobeceditedtotal = 0
            Mvoucheramount = 0
            Mjournalamount = 0
            Moutputtax = 0
            Mopeningamount = 0
            Mclosingamount = 0
            Mdebitamount2 = 0
            Mtaxtobedebitedtotal = 0
            Mbalanceamount = 0
            Minputtax = 0
            Dim pp As String
            Dim dra As System.Data.DataTable = New System.Data.DataTable
            ST = "select party.pcode from  party where accounttype=20"
            dra = New System.Data.DataTable

            ' The party codes are read through a separate OleDb connection built from the same
            ' connection string; the adapter opens and closes it during Fill.
            Using ADP As Object = New OleDb.OleDbDataAdapter(ST, New OleDb.OleDbConnection(constring.ToString))
                ADP.Fill(dra)

            End Using

            ' Each pcode becomes text joined by commas, for example codes 101 and 205 give
            ' "101,205", which fills the IN lists below.
            pplist = String.Join(",", dra.Rows.Cast(Of Object).Select(Function(row) row.item("pcode")).ToArray)
            pp = pplist.ToString
            pplist = ""
            dra.Dispose()


            If DC = 2 Then

                ' Mid reads the dates held as dd/MM/yyyy text. Day (1-2) and month (4-5)
                ' are swapped to build #MM-dd-yyyy#, which is the order Access expects inside #
                ' literals.
                MS = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and moneydetail.pcode in (" & pp & ")"
                MV = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and voucherdetail.pcode in (" & pp & ")"
                MJ = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and journaldetail.pcode in (" & pp & ")"
                ' Each inner SUM yields NULL when its table has no matching rows, and the outer
                ' SUM ignores those NULLs. It is NULL only when all three are empty, which is
                ' handled further down.
                ST = "select sum(mfromtot) as mfromtot2 from (" & MS & " union all " & MV & " union all " & MJ & ")"
                If rsmfromtot.State = ConnectionState.Open Then
                    rsmfromtot.Close()
                End If
                rsmfromtot = Nothing
                rsmfromtot = New ADODB.Recordset
                ' The recordset is closed if open and replaced, so each query starts from a fresh
                ' object on the shared connection.
                rsmfromtot.Open(ST, cnT, CursorTypeEnum.adOpenStatic)

                Mcreditamount3 = 0
                Mdebitamount3 = 0
                Mmoneyamount2 = 0

                ' Sales are taken whatever their posting flag, while transfer-outs and debit notes
                ' count only when postinginaccount is true.
                MS = "select sum(prodwisetax) as ss from sale where sale.invdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# "
                MV = "select sum(prodwisetax)as ss from  transferout where transferout.invdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and postinginaccount=true "
                MJ = "select sum(prodtax)as ss from  debit where debit.creditdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and postinginaccount = true "

                ST = "select sum(ss) as ss2 from (" & MS & " union all " & MV & " union all " & MJ & ")"
                If rsbilltax.State = ConnectionState.Open Then
                    rsbilltax.Close()
                End If
                rsbilltax = Nothing
                rsbilltax = New ADODB.Recordset
                rsbilltax.Open(ST, cnT, CursorTypeEnum.adOpenStatic)

                ' A NULL total means no output tax in the range, so Moutputtax stays 0.
                If IsDBNull(rsbilltax.Fields("ss2").Value) = True Then
                Else
                    ' Format rounds the tax to two decimals before it is added to the running
                    ' total.
                    Moutputtax = Moutputtax + Format(rsbilltax.Fields("ss2").Value, "##########0.00")
                End If

                If IsDBNull(rsmfromtot.Fields("mfromtot2").Value) Then
                    Mtaxtobeceditedtotal = 0
                Else
                    ' The credited total is also rounded to two decimals. NULL, meaning no credit
                    ' lines for these parties, gives 0.
                    Mtaxtobeceditedtotal = Format(rsmfromtot.Fields("mfromtot2").Value, "#########0.00")
                End If

            Else

                If DC = 1 Then
                    ' This mirrors the credit branch but sums dramount into the alias mtotot.
                    MS = "select sum(moneydetail.dramount) as mtotot from  [money] left join moneydetail on [money].mno=moneydetail.mno where[money].mdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and moneydetail.pcode in (" & pp & ")"
                    MV = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and voucherdetail.pcode in (" & pp & ")"
                    MJ = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and journaldetail.pcode in (" & pp & ")"
                    ST = "select sum(mtotot) as mtotot2 from (" & MS & " union all " & MV & " union all " & MJ & ")"

                    If rsmtot.State = ConnectionState.Open Then
                        rsmtot.Close()
                    End If
                    rsmtot = Nothing
                    rsmtot = New ADODB.Recordset
                    rsmtot.Open(ST, cnT, CursorTypeEnum.adOpenStatic)
                    MS = "select sum(prodtax)as ss from credit where credit.creditdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and postinginaccount = true"
                    ' Purchases are counted whatever their posting flag, while credit notes and
                    ' transfer-ins need postinginaccount to be true.
                    MV = "select sum(prodtax) as ss from purchase where purchase.sdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# "
                    MJ = "select sum(prodtax)as ss from transferin where transferin.sdate between #" & Mid(xyear2, 4, 2) & "-" & Mid(xyear2, 1, 2) & "-" & Mid(xyear2, 7, 4) & "# and #" & Mid(xyear1, 4, 2) & "-" & Mid(xyear1, 1, 2) & "-" & Mid(xyear1, 7, 4) & "# and postinginaccount = true"
                    ST = "select sum(ss) as ss2 from (" & MS & " union all " & MV & " union all " & MJ & ")"

                    If rsbilltax.State = ConnectionState.Open Then
                        rsbilltax.Close()
                    End If
                    rsbilltax = Nothing
                    rsbilltax = New ADODB.Recordset
                    rsbilltax.Open(ST, cnT, CursorTypeEnum.adOpenStatic)
                    If IsDBNull(rsbilltax.Fields("ss2").Value) = True Then

                    Else
                        ' The input tax is rounded to two decimals before it is added. A NULL
                        ' total leaves it at 0.
                        Minputtax = Minputtax + Format(rsbilltax.Fields("ss2").Value, "###########0.00")
                    End If
                    Mmoneyamount2 = 0

                    If IsDBNull(rsmtot.Fields("mtotot2").Value) Then
                        Mledgerdr = 0
                    Else
                        ' Mledgerdr holds the debit total rounded to two decimals, or 0 when no
                        ' debit lines fall in the range.
                        Mledgerdr = Format(rsmtot.Fields("mtotot2").Value, "#########0.00")
                    End If

                Else

                End If
            End If

            Mtaxtobedebitedtotal = 0
            Mdebitamount2 = 0
            Mcreditnoteamount = 0
            ' Only one branch has run, so one side is zero. For example, DC 1 with debits 500 and
            ' input tax 120 gives 620, and DC 2 with credits 300 and output tax 80 gives -380.
            Mtotal = CDbl(Mledgerdr) + CDbl(Mcreditamount2) + CDbl(Minputtax) - (CDbl(Mtaxtobeceditedtotal) + CDbl(Moutputtax))

            ' Each recordset is closed only if it is open, since the ones for the branch that did
            ' not run were never opened.
            If rsmfromtot.State = ConnectionState.Open Then
                rsmfromtot.Close()
            End If
            If rsmtot.State = ConnectionState.Open Then
                rsmtot.Close()
            End If
            If rsbilltax.State = ConnectionState.Open Then
                rsbilltax.Close()
            End If
            If rsparty.State = ConnectionState.Open Then
                rsparty.Close()
            End If

            If rscompany.State = ConnectionState.Open Then
                rscompany.Close()
            End If

            ' The connection is released last, after every recordset that used it has been closed.
            If cnT.State = ConnectionState.Open Then
                cnT.Close()
                cnT = Nothing
            End If

            ' The total is returned as text, for example -380 becomes "-380.00" and 1234.5 becomes
            ' "1234.50".
            MR_ReturnTaxSumm = Format(Mtotal, "##########0.00")
        End If
    End Function


End Class
