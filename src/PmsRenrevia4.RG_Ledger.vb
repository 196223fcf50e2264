' Builds a party ledger and writes it into the temp3 table, one pass per comma-separated party
' code. Each pass starts from the balance ReturnBalance gives for the start date. It then unions
' eleven queries over sales, credit and debit notes, transfers out and in, purchases, money,
' vouchers, journals, mjournals and footer lines in the period, and walks the sorted result while
' keeping a running Dr/Cr balance. Each row is built first in the in-memory table ds, with the
' contra account name, payment details and the adjustvalue links of its document. The rows from
' index hdr on are then appended to temp3, which is emptied only before the first party, so the
' whole run accumulates there before the title string is returned.
Imports System.Data.OleDb

Partial Public Class PmsRenrevia4
#Region "Reports"

    ''' <summary>
    ''' Returns the title "Ledger - &lt;names&gt; From : &lt;start&gt; To &lt;end&gt;" after every
    ''' party has been processed, or Nothing when pcode is empty or when an error reaches the outer
    ''' Catch. pcode and pname are comma-separated lists read by position, so the Nth name labels
    ''' the Nth code. cdt1 and cdt2 bound the period, and both ends are included because every query
    ''' filters with BETWEEN.
    ''' </summary>
    Function RG_Ledger(ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal pname As String)

        Try
            ' DoEvents lets the form repaint and handle queued messages, because the whole report
            ' runs synchronously on the calling thread and can take a while for many parties.
            Application.DoEvents()

            Dim pnm As clsPmsErrorLog
            pnm = New clsPmsErrorLog

            Dim CS As String
            Dim oleconnection As OleDb.OleDbConnection

            ' CS keeps the same connection string for the ADODB connection opened below. Both
            ' connections are closed together only after the party loop finishes.
            CS = constring
            oleconnection = New OleDb.OleDbConnection()
            oleconnection.ConnectionString = constring
            ' This single OleDb connection serves the union query, every contra-account and
            ' adjustvalue lookup, and the temp3 writes, so it must stay open through the whole
            ' party loop.
            oleconnection.Open()
            Application.DoEvents()

            Dim adb As OleDb.OleDbDataAdapter

            Dim sql1, sql2, sql20, sql3, sql5, sql4, sql6, sql7, sql8, sql9, sql10, sql11, sql12 As String

            Dim rg1, strdtd As String
            Dim ds As DataTable
            Dim ds1 As DataTable
            Dim dsA As DataTable
            Dim dsA1 As DataTable
            Dim ds10 As DataTable
            Dim rds As DataTable
            Dim dsdis As DataTable
            Dim dsR As Object
            Dim rds13 As Object

            Dim lstk As Double
            Dim narr As String
            Dim sman As String
            Dim tmstr As String
            ' j walks the rows of the union result ds10, and m walks each adjustvalue result in
            ' ds12. Both are reset before every loop that uses them.
            Dim j, m As Integer
            Dim amt As Double

            Dim dtr1 As DataRow

            Dim ds11, ds12 As DataTable
            Dim adm As System.Data.OleDb.OleDbDataAdapter

            ' ds is the ledger for one party, ds01 holds that party's record, ds10 the union rows,
            ' ds11 the contra-account lookup and ds12 each adjustvalue lookup. Each is cleared
            ' before it is refilled rather than recreated, because Fill appends to whatever rows a
            ' table already holds.
            ds = New DataTable
            ds12 = New DataTable
            ds1 = New DataTable
            ds11 = New DataTable
            dsA = New DataTable
            adb = New OleDb.OleDbDataAdapter
            ds10 = New DataTable
            dsA1 = New DataTable
            rds = New DataTable
            dsdis = New DataTable
            ' DiffAmt sums debits and DiffAmt1 credits, but only on the first row of each document
            ' key (see tmstr and sman). A sale with three detail lines therefore counts once, not
            ' three times.
            Dim DiffAmt1 As Double = 0
            Dim DiffAmt As Double = 0
            ' p2 holds the numeric party code of the current pass. It is spliced into every union
            ' branch and later written to temp3's pcode column.
            Dim p2 As Long
            Dim ds5 As DataTable

            ds5 = New DataTable
            ' Only the first PARAMETER row is used, for its toutreportword and tinreportword
            ' labels in the adjustment text. An empty PARAMETER table makes those label reads
            ' raise an error once a matching link is found.
            sql1 = "SELECT * FROM PARAMETER"
            adm = New OleDb.OleDbDataAdapter(sql1, oleconnection)
            adm.Fill(ds5)
            adm.Dispose()

            Dim adocon As New ADODB.Connection

            ' Opened on the same string as the OleDb connection and closed with it after the party
            ' loop, on the success path.
            adocon.Open(CS)
            Dim tdate As String
            Dim sdate As String

            ' The dates are written month first because the queries embed them between # signs,
            ' the Jet/ACE SQL date literal form, which reads the first number as the month.
            tdate = Format(cdt2, "MM/dd/yyyy")
            sdate = Format(cdt1, "MM/dd/yyyy")

            ' An empty code list stops the report with a message before any ledger query runs. The
            ' function then returns Nothing, and the caller receives no title.
            If pcode = "" Then
                MsgBox("No Selection !!!", MsgBoxStyle.Information)
                Exit Function
            End If
            rg1 = "Ledger - " & pname & " From : " & cdt1 & " To " & cdt2
            ' Columns.Add with only a name creates text columns, so every amount is stored already
            ' formatted, for example 1180.00, and Balance is stored with its side, for example
            ' 1680.00 Dr.
            ds.Columns.Add("Date")
            ds.Columns.Add("Particulars")
            ds.Columns.Add("No")
            ds.Columns.Add("product")
            ds.Columns.Add("Rate")
            ds.Columns.Add("mrp")
            ds.Columns.Add("Qty")
            ds.Columns.Add("Amount")
            ds.Columns.Add("NetAmount")

            ds.Columns.Add("DebitAmt")
            ds.Columns.Add("CreditAmt")
            ds.Columns.Add("Balance")
            ds.Columns.Add("Naration")
            ds.Columns.Add("Adjustment")
            ds.Columns.Add("DD/CHDetails")
            ds.Columns.Add("MOP")

            ' Holds the single party record for the current code. It is cleared at the top of
            ' every pass so that Rows(0) always refers to the current party.
            Dim ds01 As New DataTable

            Dim ss As Object
            Dim ss1 As Object

            Dim s As Integer
            Dim p As Integer
            ' Split gives zero-based arrays, and ss and ss1 are read with the same index p. pname
            ' must therefore list at least as many names as pcode, in the same order. Otherwise
            ' reading ss1(p) raises an error that the outer Catch reports.
            ss = Split(pcode, ",")
            ss1 = Split(pname, ",")
            Dim hdr As Integer

            Dim ltype As String
            Dim ptype, type1, da, strdnames As String

            Dim ad1 As DataTable

            ad1 = New DataTable
            ' s is the last index, so the loop runs once per comma-separated code. For example,
            ' "12,15" gives s = 1 and two passes, with p = 0 and p = 1.
            s = UBound(ss)
            j = 0
            For p = 0 To s
                ' Val reads the leading number of the piece and skips blanks, so " 15" gives 15
                ' and a non-numeric piece gives 0. p2 is then used in every query of this pass.
                p2 = Val(ss(p))
                ' Loads the party record. Its ACCOUNTTYPE decides further down whether a heading
                ' row and an opening-balance row are written for this party.
                sql2 = "SELECT party.* FROM party WHERE party.pcode =" & p2 & ""
                ' Per-party state restarts here. ds drops the previous party's rows, which were
                ' already copied to temp3 at the end of the last pass, and both totals return to
                ' zero.
                ds01.Clear()
                ds.Clear()
                DiffAmt = 0
                DiffAmt1 = 0
                adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                adb.Fill(ds01)
                adb.Dispose()
                ' amt starts from whatever ReturnBalance gives for this party at cdt1. Each new
                ' document then moves it: Dr rows add and Cr rows subtract, so a positive amt is
                ' shown as Dr and a negative one as Cr.
                amt = ReturnBalance(p2, cdt1, constring)
                j = 0
                ' Every union branch returns the same 22 columns in the same order, because UNION
                ' matches columns by position. type1 is a text sort key, and type is the prefix
                ' that later picks the handling branch for each row. Document branches like this
                ' one left-join their detail table, so a sale with three lines yields three rows
                ' that repeat the header's gross in both dramount and cramount, with acctype fixed
                ' to Dr.
                sql2 = "select '1' as Type1, 'SALE-' AS type, sale.invno as mno, sale.gross as dramount, sale.gross as cramount,'Dr' as acctype,sale.invdate as mdate,'' as mop, sale.remarks as narration,invdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, invdate as cleardate,party.pname,sale.pcode, product.pname AS product, " _
                & "saledetail.rate as rate, saledetail.mrp as mrp, saledetail.amount as amount, saledetail.NetAmount as NetAmount,saledetail.quantity as quantity " _
                & "FROM ((sale LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1 " _
                & "where sale.invdate between #" & sdate & "#" & " and " & "#" & tdate & "# and sale.pcode = " & LTrim(Str(p2)) & " "
                j = 0
                m = 0
                ' Credit notes post as Cr, and only when postinginaccount is true. Their NetAmount
                ' is computed per line as amount plus taxamount minus discount; for example, 100 +
                ' 12 - 5 gives 107.
                sql3 = "select '3' as Type1, 'CDT-' AS type, credit.creditno as mno, credit.gross as dramount, credit.gross as cramount,'Cr' as acctype,credit.creditdate as mdate,'' as mop, credit.remarks as narration,creditdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, creditdate as cleardate," _
                    & "party.pname,credit.pcode,product.pname as product, " _
                     & "creditdetail.rate1 as rate, creditdetail.mrp as mrp, creditdetail.amount as amount,(creditdetail.amount+creditdetail.taxamount-creditdetail.discount) as NetAmount,creditdetail.quantity as quantity " _
                      & "FROM ((credit LEFT JOIN party ON credit.pcode = party.pcode) LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) " _
                      & "LEFT JOIN product ON creditdetail.pno1 = product.pno1 " _
                      & "where credit.creditdate between #" & sdate & "#" & " and " & "#" & tdate & "# and credit.pcode = " & LTrim(Str(p2)) & " and postinginaccount=true"

                m = 0
                ' Debit notes have the same shape as credit notes but post as Dr. Their mop is a
                ' single space, which matches none of the payment codes tested later, so no
                ' payment label is shown for them.
                sql4 = "select '6' as Type1, 'DBT-' AS type, debit.creditno as mno, debit.gross as dramount, debit.gross as cramount,'Dr' as acctype,debit.creditdate as mdate,' ' as mop, debit.remarks as narration,creditdate as mopdate,'' as mopno,'' as mopbank,'' as moppay,creditdate as cleardate," _
                & "party.pname,debit.pcode,product.pname as product, " _
                & "debitdetail.rate1 as rate, debitdetail.mrp as mrp, debitdetail.amount as amount,(debitdetail.amount+debitdetail.taxamount-debitdetail.discount) as NetAmount,debitdetail.quantity as quantity " _
                 & " FROM ((debit LEFT JOIN party ON debit.pcode = party.pcode) LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) " _
                 & "LEFT JOIN product ON debitdetail.pno1 = product.pno1 " _
                 & "where debit.creditdate between #" & sdate & "#" & " and " & "#" & tdate & "# and debit.pcode = " & LTrim(Str(p2)) & " and postinginaccount=true "

                m = 0
                ' Transfers out post as Dr, like sales. Unlike sales, they are included only when
                ' postinginaccount is true.
                sql5 = "select '2' as Type1, 'TOUT-' AS type, transferout.invno as mno, transferout.gross as dramount, transferout.gross as cramount,'Dr' as acctype,transferout.invdate as mdate,'' as mop, transferout.remarks as narration,invdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, invdate as cleardate,party.pname,transferout.pcode,product.pname AS product, " _
                & "transferoutdetail.rate as rate, transferoutdetail.mrp as mrp, transferoutdetail.amount as amount, transferoutdetail.NetAmount as NetAmount,transferoutdetail.quantity as quantity " _
                & "FROM ((transferout LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1 " _
                & "where transferout.invdate between #" & sdate & "#" & " and " & "#" & tdate & "# and transferout.pcode = " & LTrim(Str(p2)) & " and postinginaccount=true "
                m = 0

                ' The money, voucher, journal and mjournal branches take acctype and both amounts
                ' from the detail line, so one entry can yield both Dr and Cr rows. They
                ' inner-join their header, which leaves out detail lines without a header. They
                ' select 0 for every product column, so those cells stay blank in the ledger.
                sql6 = "select '7' as type1, 'MRT-' as type, moneydetail.mno,moneydetail.dramount,moneydetail.cramount,moneydetail.acctype,moneydetail.mdate,[money].mop,[money].narration, " _
                    & "[money].mopdate,[money].mopno,[money].mopbank,[money].moppay, [money].cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity " _
                    & "from (moneydetail inner join [money] on moneydetail.mno =[money].mno) left join party on moneydetail.pcode = party.pcode " _
                    & "where moneydetail.mdate between #" & sdate & "# and  #" & tdate & "# and moneydetail.pcode = " & LTrim(Str(p2)) & ""

                m = 0

                ' Vouchers use type1 '9'. Compared as text, this sorts after journals ('8') on the
                ' same date.
                sql7 = "select '9' as type1, 'VHR-' as type, voucherdetail.mno,voucherdetail.dramount,voucherdetail.cramount,voucherdetail.acctype,voucherdetail.mdate,voucher.mop,voucher.narration, " _
                    & "voucher.mopdate,voucher.mopno,voucher.mopbank,voucher.moppay,voucher.cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity " _
                    & "from (voucherdetail inner join voucher on voucherdetail.mno =voucher.mno) left join party on voucherdetail.pcode = party.pcode " _
                    & "where voucherdetail.mdate between #" & sdate & "# and #" & tdate & "# and voucherdetail.pcode = " & LTrim(Str(p2)) & ""

                m = 0
                sql8 = "select '8' as type1, 'JRL-' as type, journaldetail.mno,journaldetail.dramount,journaldetail.cramount,journaldetail.acctype,journaldetail.mdate,journal.mop,journal.narration, " _
              & "journal.mopdate,journal.mopno,journal.mopbank,journal.moppay, journal.cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity " _
              & "from (journaldetail inner join journal on journaldetail.mno =journal.mno) left join party on journaldetail.pcode = party.pcode " _
              & "where journaldetail.mdate between #" & sdate & "# and #" & tdate & "# and journaldetail.pcode = " & LTrim(Str(p2)) & ""

                sql9 = "select '10' as type1, 'ADL-' as type, mjournaldetail.mno,mjournaldetail.dramount,mjournaldetail.cramount,mjournaldetail.acctype,mjournaldetail.mdate,mjournal.mop,mjournal.narration, " _
                    & "mjournal.mopdate,mjournal.mopno,mjournal.mopbank,mjournal.moppay, mjournal.cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity " _
                    & "from (mjournaldetail inner join mjournal on mjournaldetail.mno =mjournal.mno) left join party on mjournaldetail.pcode = party.pcode " _
                    & "where mjournaldetail.mdate between #" & sdate & "# and #" & tdate & "# and mjournaldetail.pcode = " & LTrim(Str(p2)) & ""

                m = 0
                ' Purchases post as Cr, with cramount taken from invamt while dramount holds
                ' gross, so the credited amount is the invoice total. The WHERE names the sdate
                ' column unqualified; only the #...# literal comes from the Visual Basic variable
                ' sdate.
                sql10 = "select '4' as Type1, 'PUR-' AS type, purchase.sno as mno, purchase.gross as dramount, purchase.invamt as cramount,'Cr' as acctype,purchase.sdate as mdate,'' as mop, purchase.remarks as narration,sdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, sdate as cleardate,party.pname,purchase.pcode,product.pname AS product, " _
            & "purchasedetail.purchaserate as rate, purchasedetail.mrp as mrp, purchasedetail.total as amount, purchasedetail.netamount as netamount,purchasedetail.qtybilled as quantity " _
            & "FROM ((purchase LEFT JOIN party ON purchase.pcode = party.pcode) LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1 " _
            & "where sdate between #" & sdate & "#" & " and " & "#" & tdate & "# and purchase.pcode = " & LTrim(Str(p2)) & "  "
                m = 0
                ' Transfers in follow the purchase shape: invamt is credited, purchaserate is the
                ' rate and qtybilled the quantity. They also require postinginaccount to be true.
                sql11 = "select '5' as Type1, 'TIN-' AS type, transferin.sno as mno, transferin.gross as dramount, transferin.invamt as cramount,'Cr' as acctype,transferin.sdate as mdate,'' as mop, transferin.remarks as narration,sdate as mopdate,'' as mopno,'' as mopbank,'' as moppay, sdate as cleardate,party.pname,transferin.pcode,product.pname AS product, " _
                     & "transferindetail.purchaserate as rate, transferindetail.mrp as mrp, transferindetail.total as amount, transferindetail.netamount as netamount,transferindetail.qtybilled as quantity  " _
                     & "FROM ((transferin LEFT JOIN party ON transferin.pcode = party.pcode) LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1 " _
                     & "where sdate between #" & sdate & "#" & " and " & "#" & tdate & "# and transferin.pcode = " & LTrim(Str(p2)) & " and postinginaccount=true "
                ''******** Footer details Ledger *******

                sql12 = "select '11' as type1, 'foot-' as type, footerdetail.mno,footerdetail.dramount,footerdetail.cramount,footerdetail.acctype,footerdetail.mdate,'' as mop,'' as narration, " _
                & "'' as mopdate,'' as mopno,'' as mopbank,'' as moppay, '' as cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity " _
                & "from footerdetail inner join party  on footerdetail.pcode =party.pcode " _
                & "where footerdetail.mdate between #" & sdate & "# and #" & tdate & "# and footerdetail.pcode = " & LTrim(Str(p2)) & ""

                ' UNION, unlike UNION ALL, drops rows that are equal in every column, so two
                ' identical detail lines of one document appear once. ORDER BY compares type1 as
                ' text, so within a day the order is 1 SALE, 10 ADL, 11 foot, 2 TOUT, 3 CDT, 4
                ' PUR, 5 TIN, 6 DBT, 7 MRT, 8 JRL, 9 VHR. The footer branch inner-joins party and
                ' selects an empty mopno, so footer rows never print payment details.
                sql20 = "" & sql2 _
                & " Union " & sql3 _
                & " Union " & sql4 _
                & " Union " & sql5 _
                & "Union " & sql6 _
                & " union " & sql7 _
                & " Union " & sql8 _
                & " Union " & sql9 _
                & " Union " & sql10 _
                & " Union " & sql11 _
                & " union " & sql12 _
                & " order by mdate, type1,type "

                ' Cleared before the Fill because DataAdapter.Fill appends to existing rows.
                ' Without this, the previous party's union rows would be walked again.
                ds10.Clear()
                adb = New OleDb.OleDbDataAdapter(sql20, oleconnection)
                adb.Fill(ds10)
                adb.Dispose()

                lstk = 10
                ' hdr is the index of the first detail row in ds. It is 0 when no heading is
                ' written and 2 after the name and Op. Bal. rows, and the copy to temp3 starts
                ' from it.
                hdr = 0
                ' Parties with ACCOUNTTYPE 12, 13 or 20, and the party codes 8, 9, 10 and 4, get
                ' neither a heading nor an opening-balance row. Rows(0) assumes the party code
                ' exists; a code with no party record raises an error that the outer Catch
                ' reports.
                If ds01.Rows(0).Item("ACCOUNTTYPE") = 12 Or ds01.Rows(0).Item("ACCOUNTTYPE") = 13 _
                Or ds01.Rows(0).Item("ACCOUNTTYPE") = 20 Or p2 = 8 Or p2 = 9 Or p2 = 10 Or p2 = 4 Then
                Else
                    ' The heading row carries only the party name, in column index 1, which is
                    ' Particulars.
                    dtr1 = ds.NewRow()
                    dtr1.Item(1) = ss1(p)
                    ds.Rows.Add(dtr1)
                    dtr1 = ds.NewRow()
                    dtr1.Item("Particulars") = "Op. Bal. :"
                    ' The opening row shows a zero balance as 0.00 Dr. A negative amt is flipped
                    ' and marked Cr., so -250.5 becomes 250.50 Cr.
                    If amt >= 0 Then
                        dtr1.Item("Balance") = Format(Val(amt), "#########0.00") & " Dr."
                    ElseIf amt < 0 Then
                        dtr1.Item("Balance") = Format(Val(amt * -1), "########0.00") & " Cr."
                    End If
                    ds.Rows.Add(dtr1)
                    hdr = 2
                End If
                ltype = cdt1
                j = 0
                Dim dr As DataTable = Nothing
                strdtd = " "
                da = " "
                strdnames = " "
                j = 0

                ' Walks the union rows in their sorted order, and each pass adds one row to ds.
                ' That order, by date and then by the text key type1, is the order the running
                ' balance follows.
                While j < ds10.Rows.Count
                    dr = ds10
                    ds11.Clear()
                    ' The type prefix selects strdtd, the detail table searched for the contra
                    ' party of journal-like entries, and da, the prefix printed in the No column.
                    ' ptype keeps the text type1 and is compared with numbers below, which Visual
                    ' Basic converts implicitly.
                    If ds10.Rows(j).Item("type") = "MRT-" Then
                        dsdis = dsR
                        strdtd = "moneydetail"
                        strdnames = "[Money]"
                        da = "MRT-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "JRL-" Then
                        strdtd = "journaldetail"
                        strdnames = "Journal"
                        da = "JRL-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "VHR-" Then
                        dsdis = rds13
                        strdtd = "voucherdetail"
                        strdnames = "Voucher"
                        da = "VHR-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "foot-" Then
                        dsdis = Nothing
                        strdtd = "footerdetail"
                        strdnames = ""
                        da = ""
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "ADL-" Then
                        dsdis = Nothing
                        strdtd = "mjournaldetail"
                        strdnames = "Mjournal"
                        da = ""
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "SALE-" Then
                        dsdis = Nothing
                        strdtd = "saledetail"
                        strdnames = "sale"
                        da = "SALE-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "TOUT-" Then
                        dsdis = Nothing
                        strdtd = "transferoutdetail"
                        strdnames = "transferout"
                        da = "TOUT-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "CDT-" Then
                        dsdis = Nothing
                        strdtd = "creditdetail"
                        strdnames = "credit"
                        da = "CDT-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "DBT-" Then
                        dsdis = Nothing
                        strdtd = "debitdetail"
                        strdnames = "debit"
                        da = "DBT-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "PUR-" Then
                        dsdis = Nothing
                        strdtd = "purchasedetail"
                        strdnames = "purchase"
                        da = "PUR-"
                        ptype = ds10.Rows(j).Item("type1")
                    ElseIf ds10.Rows(j).Item("type") = "TIN-" Then
                        dsdis = Nothing
                        strdtd = "transferindetail"
                        strdnames = "transferin"
                        da = "TIN-"
                        ptype = ds10.Rows(j).Item("type1")
                    End If
                    ' Every union branch already filters on p2, so rows normally pass this test.
                    ' The row built in this branch is added to ds at the end of the pass.
                    If ds10.Rows(j).Item("pcode") = p2 Then
                        dtr1 = ds.NewRow()
                        ' tmstr is the document key: type plus the trimmed number, such as
                        ' SALE-12. sman holds the previous row's key, so the repeated detail lines
                        ' of one document can be told from its first line.
                        tmstr = ds10.Rows(j).Item("type") & LTrim(RTrim(ds10.Rows(j).Item("mno")))
                        ' The date is shown day first with a two-digit year, unlike the
                        ' month-first literals used in the queries.
                        dtr1.Item("date") = Format(ds10.Rows(j).Item("mdate"), "dd/MM/yy")
                        dtr1.Item("product") = LTrim(ds10.Rows(j).Item("product"))
                        ' Rate, MRP, amount, net amount and quantity are copied only when
                        ' non-zero. Money, voucher, journal, mjournal and footer rows select 0 for
                        ' all five, so those cells stay empty for them.
                        If ds10.Rows(j).Item("rate") <> 0 Then
                            dtr1.Item("rate") = LTrim(ds10.Rows(j).Item("rate"))
                        End If
                        If ds10.Rows(j).Item("mrp") <> 0 Then
                            dtr1.Item("mrp") = LTrim(ds10.Rows(j).Item("mrp"))
                        End If
                        If ds10.Rows(j).Item("amount") <> 0 Then
                            dtr1.Item("amount") = LTrim(ds10.Rows(j).Item("amount"))
                        End If
                        If ds10.Rows(j).Item("netamount") <> 0 Then
                            dtr1.Item("netamount") = LTrim(ds10.Rows(j).Item("netamount"))
                        End If

                        If ds10.Rows(j).Item("quantity") <> 0 Then
                            dtr1.Item("Qty") = LTrim(ds10.Rows(j).Item("quantity"))
                        End If
                        ' Only footer rows (type1 11) take their prefix from the type column,
                        ' giving foot-15. All other rows use da, so an ADL row numbered 15 prints
                        ' as 15 and sale 12 prints as SALE-12.
                        If ptype <> 11 Then
                            dtr1.Item("no") = da & LTrim(ds10.Rows(j).Item("mno"))
                        Else
                            dtr1.Item("no") = ds10.Rows(j).Item("type") & "" & LTrim(ds10.Rows(j).Item("mno"))
                        End If
                        ' type1 is reused here to hold the trimmed document number, which becomes
                        ' the parameter of the contra-account lookups.
                        type1 = LTrim(ds10.Rows(j).Item("mno"))

                        ' Dr rows add to the balance and Cr rows subtract from it. A row whose
                        ' acctype is neither leaves amt, both totals and both amount columns
                        ' unchanged.
                        If (UCase(ds10.Rows(j).Item("acctype"))) = "DR" Then
                            ' For money, voucher, journal and mjournal rows (ptype 7 to 10), the
                            ' contra party is found on the opposite side of the same entry: lines
                            ' of strdtd with the same mno and acctype Cr. OleDb placeholders are
                            ' positional, so the name @mno only labels the value.
                            If ptype <> 11 And ptype <> 1 And ptype <> 2 And ptype <> 3 And ptype <> 4 And ptype <> 5 And ptype <> 6 Then
                                sql2 = "select " & strdtd & ".pcode,party.pname as p2str from " & strdtd & " inner join party on " & strdtd & ".pcode = party.pcode where mno =? and acctype = 'Cr'"
                                ds11.Clear()
                                adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(type1))
                                adb.Fill(ds11)
                                adb.Dispose()
                            ElseIf ptype = 11 Then
                                ' Footer lines name their other party in partycode and are matched
                                ' on the same side, Dr, rather than the opposite one.
                                sql2 = "select " & strdtd & ".partycode,party.pname as p2str from " & strdtd & "  inner join party on " & strdtd & ".partycode = party.pcode where mno =? and acctype = 'Dr' "
                                ds11.Clear()
                                adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(type1))
                                adb.Fill(ds11)
                                adb.Dispose()

                            ElseIf ptype = 1 Or ptype = 2 Then
                                ' Document rows look up a fixed party record by code: 3 for types
                                ' 1 and 2, 6 for types 5 and 6, 2 for type 4 and 7 for type 3. The
                                ' credit side below uses the same mapping.
                                sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 3"
                                ds11.Clear()
                                adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                adb.Fill(ds11)
                                adb.Dispose()
                            ElseIf ptype = 5 Or ptype = 6 Then
                                sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 6"
                                ds11.Clear()
                                adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                adb.Fill(ds11)
                                adb.Dispose()
                            ElseIf ptype = 4 Then
                                sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 2"
                                adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                ds11.Clear()
                                adb.Fill(ds11)
                                adb.Dispose()
                            ElseIf ptype = 3 Then
                                sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 7"
                                adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                ds11.Clear()
                                adb.Fill(ds11)
                                adb.Dispose()

                            End If
                            ' Types 1, 2 and 6 show the document total in brackets after the name,
                            ' for example To- <name> (1180.00). Rows(0) is read without a count
                            ' check, so the lookup must return a row.
                            If ptype = 1 Or ptype = 2 Or ptype = 6 Then
                                dtr1.Item("Particulars") = "To- " & ds11.Rows(0).Item("p2str") & " (" & Format((Val(ds10.Rows(j).Item("dramount"))), "########0.00") & ")"
                            Else
                                dtr1.Item("Particulars") = "By " & ds11.Rows(0).Item("p2str")
                            End If
                            ' DebitAmt is filled on every detail line, but the balance and DiffAmt
                            ' grow only on a document's first line. A three-line sale of 1180
                            ' starting from 500 Dr shows 1180.00 on each line and 1680.00 Dr as
                            ' the balance on all three.
                            dtr1.Item("DebitAmt") = Format(Val(ds10.Rows(j).Item("dramount")), "#########0.00")
                            If tmstr <> sman Then
                                amt = amt + Val(ds10.Rows(j).Item("dramount"))
                                DiffAmt = DiffAmt + Val(ds10.Rows(j).Item("dramount"))
                            End If
                        Else
                            If UCase(ds10.Rows(j).Item("acctype")) = "CR" Then

                                ' The credit side mirrors the debit lookups, except that entries
                                ' now look for the Dr side and footer lines for the Cr side.
                                If ptype <> 11 And ptype <> 1 And ptype <> 2 And ptype <> 3 And ptype <> 4 And ptype <> 5 And ptype <> 6 Then
                                    sql2 = "select " & strdtd & ".pcode,party.pname as p2str from " & strdtd & " inner join party on " & strdtd & ".pcode = party.pcode where mno =? and acctype = 'Dr' "
                                    ds11.Clear()
                                    adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                    adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(type1))
                                    adb.Fill(ds11)
                                    adb.Dispose()
                                ElseIf ptype = 11 Then
                                    sql2 = "select " & strdtd & ".partycode,party.pname as p2str from " & strdtd & " inner join party on " & strdtd & ".partycode = party.pcode where mno =? and acctype = 'Cr' "
                                    ds11.Clear()
                                    adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                    adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(type1))
                                    adb.Fill(ds11)
                                    adb.Dispose()

                                ElseIf ptype = 1 Or ptype = 2 Then
                                    sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 3"
                                    ds11.Clear()
                                    adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                    adb.Fill(ds11)
                                    adb.Dispose()
                                ElseIf ptype = 5 Or ptype = 6 Then
                                    sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 6"
                                    ds11.Clear()
                                    adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                    adb.Fill(ds11)
                                    adb.Dispose()
                                ElseIf ptype = 4 Then
                                    sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 2"
                                    ds11.Clear()
                                    adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                    adb.Fill(ds11)
                                    adb.Dispose()
                                ElseIf ptype = 3 Then
                                    sql2 = "select party.pcode,party.pname as p2str from  party where pcode = 7"
                                    adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                                    ds11.Clear()
                                    adb.Fill(ds11)
                                    adb.Dispose()

                                End If
                                ' Here an empty lookup only leaves Particulars blank instead of
                                ' raising an error. Types 3, 4 and 5 append the credited amount
                                ' without formatting, for example By- <name>(1062), so it appears
                                ' exactly as stored.
                                If ds11.Rows.Count > 0 Then
                                    If ptype = 4 Or ptype = 5 Or ptype = 3 Then
                                        dtr1.Item("Particulars") = "By- " & ds11.Rows(0).Item("p2str") & "(" & ds10.Rows(j).Item("cramount") & ")"
                                    Else
                                        dtr1.Item("Particulars") = "By- " & ds11.Rows(0).Item("p2str")
                                    End If
                                End If
                                If ds10.Rows.Count > 0 Then
                                    dtr1.Item("CreditAmt") = Format(Val(ds10.Rows(j).Item("cramount")), "########0.00")
                                End If
                                ' As on the debit side, only a document's first line moves amt and
                                ' DiffAmt1. For purchases and transfers in, the amount subtracted
                                ' is invamt, not gross.
                                If tmstr <> sman Then
                                    DiffAmt1 = DiffAmt1 + Val(ds10.Rows(j).Item("cramount"))
                                    amt = amt - Val(ds10.Rows(j).Item("cramount"))
                                End If
                            End If
                        End If
                        ' A zero running balance prints as 0.00 Cr. here, while the opening row
                        ' prints zero as Dr. The balance is repeated on every detail line of a
                        ' document.
                        If amt > 0 Then
                            dtr1.Item("Balance") = Format(Val(amt), "########0.00") & " Dr."
                        Else
                            dtr1.Item("Balance") = Format(Val(amt * -1), "########0.00") & " Cr."
                        End If
                        ' Footer rows (ptype 11) get no narration, even though their branch
                        ' selects an empty one.
                        If ptype <> 11 Then
                            dtr1.Item("Naration") = ds10.Rows(j).Item("narration")
                        End If
                    Else
                        dtr1.Item("Naration") = ds10.Rows(j).Item("narration")
                    End If
                    ' Payment details are written only on a document's first row. Later lines of
                    ' the same document keep MOP and DD/CHDetails empty.
                    If tmstr <> sman Then
                        Dim mop As String = ""
                        Dim mopname As String = ""
                        ' Single-letter mop codes map to a label: C cash, H cheque, D draft, E ECS
                        ' and R card. Any other value, including the empty or single-space text of
                        ' document rows, leaves both cells blank.
                        If ds10.Rows(j).Item("mop").ToString = "C" Then
                            mop = "MOP : CASH, "
                            mopname = "CASH"
                        ElseIf ds10.Rows(j).Item("mop").ToString = "H" Then
                            mop = "MOP : CHEQUE, "
                            mopname = "CHEQUE"
                        ElseIf ds10.Rows(j).Item("mop").ToString = "D" Then
                            mop = "MOP : D.DRAFT, "
                            mopname = "DRAFT"
                        ElseIf ds10.Rows(j).Item("mop").ToString = "E" Then
                            mop = "MOP : ECS, "
                            mopname = "ECS"
                        ElseIf ds10.Rows(j).Item("mop").ToString = "R" Then
                            mop = "MOP : CARD, "
                            mopname = "CARD"
                        End If
                        dtr1.Item("MOP") = mopname
                        ' Instrument details are appended only when mopno is not empty and mopdate
                        ' is not null. For example, H with number 4521 gives MOP : CHEQUE, No.
                        ' 4521 Dt.<mopdate>, <payee>, <bank>. Document rows select an empty mopno,
                        ' so they stop at the label.
                        If ds10.Rows(j).Item("mopno").ToString <> "" And IsDBNull(ds10.Rows(j).Item("mopDATE")) = False Then
                            mop = mop & "No. " & ds10.Rows(j).Item("mopno") & " Dt." & ds10.Rows(j).Item("mopdate") & ", " & LTrim(RTrim(ds10.Rows(j).Item("moppay"))) & ", " & LTrim(RTrim(ds10.Rows(j).Item("mopbank"))) & ""
                        End If
                        dtr1.Item("DD/CHDetails") = mop
                    End If
                    'Adjustment

                    If tmstr <> sman Then
                        ' si counts the adjustvalue queries that returned rows. The Adjustment
                        ' cell is filled only when si is positive, so a document with no links
                        ' gets no bracket text.
                        Dim si As Integer
                        si = 0
                        ' Each link is appended as the other document's number, then Amt. and the
                        ' amount, then a comma. Str puts a leading space before non-negative
                        ' numbers, which is why the amounts are trimmed before being appended.
                        narr = "("
                        ' Purchases list the vouchers (type 4) and journals (type 21) adjusted
                        ' against them, found as rows whose tono is this purchase number and
                        ' printed by fromno. The label is written once per group, ahead of all its
                        ' numbers.
                        If ds10.Rows(j).Item("type") = "PUR-" Then
                            sql2 = "select adjustvalue.* from adjustvalue where type = 4 and totype = 'Purchase' and tono =?"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                narr = narr & "VHR/"
                                si = si + 1
                                m = 0
                                While m <= ds12.Rows.Count - 1
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            sql2 = "select adjustvalue.* from adjustvalue where type = 21 and totype = 'Purchase' and tono =?"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                narr = narr & "JRL/"
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                        End If

                        ' For money rows narr restarts, and four groups are read. Distributions,
                        ' openings and transfers out linked from this receipt (type 15) are
                        ' matched on fromno and printed by tono. Sale links of type 11 run the
                        ' other way: they are matched on tono and printed by fromno.
                        If ds10.Rows(j).Item("type") = "MRT-" Then
                            narr = "("

                            ' in(?) with a single parameter matches one value, so each of these
                            ' queries behaves as an equality test on the document number.
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Distribution' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 15 Then
                                        narr = narr & "SALE/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Opening' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 15 Then
                                        narr = narr & "OPS/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'TransferOut' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 15 Then
                                        ' The transfer-out label is taken from toutreportword in
                                        ' the first PARAMETER row instead of being fixed text.
                                        narr = narr + ds5.Rows(0).Item("toutreportword") + "/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            ' This group runs in the opposite direction: type 11 links whose tono
                            ' is this receipt, listed by the fromno of the other side.
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 11)  and tono in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 11 Then
                                        narr = narr & "SALE/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                        ElseIf ds10.Rows(j).Item("type") = "VHR-" Then
                            ' Vouchers list the purchases, transfers in, journals and openings
                            ' they were adjusted against, all type 4, each group with its own
                            ' label. narr still holds the ( set before the type tests.
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Purchase' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 4 Then
                                        narr = narr & "PUR/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'TransferIn' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 4 Then
                                        ' tinreportword from the first PARAMETER row labels
                                        ' transfer-in numbers, in the same way that toutreportword
                                        ' labels transfers out.
                                        narr = narr + ds5.Rows(0).Item("tinreportword") + "/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Journal' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 4 Then
                                        narr = narr & "JRL/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Opening' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 4 Then
                                        narr = narr & "OPUR/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                        ElseIf ds10.Rows(j).Item("type") = "JRL-" Then

                            ' Journals check nine groups. Five type 21 groups (purchases,
                            ' transfers in, opening credits, credit notes, journals) and three
                            ' type 20 groups (distributions, openings, transfers out) are matched
                            ' on fromno and printed by tono. A final type 4 journal group is
                            ' matched on tono.
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'Purchase' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 21 Then
                                        narr = narr & "PUR/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'TransferIn' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 21 Then
                                        narr = narr + ds5.Rows(0).Item("tinreportword") + "/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'OpeningCR' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 21 Then
                                        narr = narr & "OCR/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'CreditNote' and fromno in (?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 21 Then
                                        narr = narr & "CDT/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'Journal' and fromno in (?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 21 Then
                                        narr = narr & "JRL/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()

                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 20 ) and totype = 'Distribution' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 20 Then
                                        narr = narr & "SALE/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where type = 20  and totype = 'Opening' and fromno in (?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 20 Then
                                        narr = narr & "O-Dist/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 20 ) and totype = 'TransferOut' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 20 Then
                                        narr = narr + ds5.Rows(0).Item("toutreportword") + "/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                            ' This last journal group names its columns instead of selecting *,
                            ' and matches the journal number against tono rather than fromno. Its
                            ' entries are labelled VHR/.
                            sql2 = "select tono,amount,type,totype from  adjustvalue where (type = 4)  and totype = 'Journal' and tono in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 4 Then narr = narr & "VHR/"
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                        ElseIf ds10.Rows(j).Item("type") = "TIN-" Then
                            ' Transfers in are handled like purchases: vouchers (type 4) and
                            ' journals (type 21) whose tono is this number, printed by fromno,
                            ' with totype still Purchase.
                            sql2 = "select adjustvalue.* from  adjustvalue where type = 4 and totype = 'Purchase' and tono in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                narr = narr & "VHR/"
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            sql2 = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'Purchase' and tono in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                narr = narr & "JRL/"
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                        ElseIf ds10.Rows(j).Item("type") = "SALE-" Then
                            ' Sales first list links that start from this sale. Type 1 links are
                            ' labelled OCR/ when totype is Credit and CDT/ otherwise; type 11
                            ' links are labelled MRT/. All are printed by tono, so a sale settled
                            ' by receipt 40 for 500 gives (MRT/40, Amt.500,).
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 1 or type = 11) and fromno in(?)"
                            narr = "("
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 1 Then
                                        If ds12.Rows(m).Item("totype") = "Credit" Then
                                            narr = narr & "OCR/"
                                        Else
                                            narr = narr & "CDT/"
                                        End If
                                    ElseIf ds12.Rows(m).Item("type") = 11 Then
                                        narr = narr & "MRT/"
                                    End If
                                    narr = narr & LTrim(RTrim(Str(ds12.Rows(m).Item("tono")))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ' Next come links that end at this sale from the distribution side:
                            ' type 3 as CDT/, 15 as MRT/ and 20 as JRL/, each printed by its
                            ' fromno.
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 3 or type = 20 or type = 15) and totype = 'Distribution' and tono in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 3 Then
                                        narr = narr & "CDT/"
                                    ElseIf ds12.Rows(m).Item("type") = 15 Then
                                        narr = narr & "MRT/"
                                    ElseIf ds12.Rows(m).Item("type") = 20 Then
                                        narr = narr & "JRL/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                        ElseIf ds10.Rows(j).Item("type") = "TOUT-" Then
                            ' Transfers out list type 1 links whose tono is this number, labelled
                            ' SALE/ and printed by fromno.
                            narr = "("
                            sql2 = "select adjustvalue.* from  adjustvalue where type = 1 and tono in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 1 Then
                                        narr = narr & "SALE/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                        ElseIf ds10.Rows(j).Item("type") = "CDT-" Then
                            ' Credit notes list the journals (type 21, totype CreditNote) adjusted
                            ' against them, printed by the journal's fromno.
                            sql2 = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'CreditNote' and tono in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 21 Then
                                        narr = narr & "JRL/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("fromno"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                        ElseIf ds10.Rows(j).Item("type") = "DBT-" Then
                            ' Debit notes read three groups, spread over this ElseIf and the two
                            ' If blocks after it. All are type 3 links matched on fromno and
                            ' printed by tono: distributions (SALE/), transfers out
                            ' (toutreportword) and openings (O-Dist/).
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'Distribution' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 3 Then
                                        narr = narr & "SALE/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                            ds12.Clear()
                        End If
                        If ds10.Rows(j).Item("type") = "DBT-" Then
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'TransferOut' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 3 Then
                                        narr = narr + ds5.Rows(0).Item("toutreportword") + "/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                        End If
                        If ds10.Rows(j).Item("type") = "DBT-" Then
                            ds12.Clear()
                            sql2 = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'Opening' and fromno in(?)"
                            ds12.Clear()
                            adb = New OleDb.OleDbDataAdapter(sql2, oleconnection)
                            adb.SelectCommand.Parameters.AddWithValue("@mno", LTrim(ds10.Rows(j).Item("Mno")))
                            adb.Fill(ds12)
                            adb.Dispose()
                            If ds12.Rows.Count > 0 Then
                                m = 0
                                si = si + 1
                                While m <= ds12.Rows.Count - 1
                                    If ds12.Rows(m).Item("type") = 3 Then
                                        narr = narr & "O-Dist/"
                                    End If
                                    narr = narr & LTrim(RTrim(ds12.Rows(m).Item("tono"))) & ", " & "Amt." & LTrim(RTrim(Str(ds12.Rows(m).Item("amount")))) & ","
                                    m = m + 1
                                End While
                            End If
                        End If
                        ' The closing bracket is added only here, so the text is written only when
                        ' some group matched. Otherwise Adjustment stays empty, even though narr
                        ' already holds (.
                        If si > 0 Then
                            narr = narr & ")"
                            dtr1.Item("Adjustment") = narr
                        End If
                    End If
                    ' sman is updated on every row, after all the tmstr tests, so the next row can
                    ' tell whether it continues the same document.
                    sman = ds10.Rows(j).Item("type") & LTrim(RTrim(ds10.Rows(j).Item("mno")))
                    ' The row is added only after its balance, payment and adjustment text are
                    ' set. Because the ds columns are text, every value is already in display
                    ' form.
                    ds.Rows.Add(dtr1)
                    ds11.Dispose()
                    j = j + 1

                End While

                ' ds100 is a new table on each pass and is filled with whatever temp3 already
                ' holds, including earlier parties' rows. Fill marks those rows unchanged, so
                ' Update below inserts only the rows added in this pass.
                Dim ds100 As DataTable
                ds100 = New DataTable
                Dim cmd1 As OleDb.OleDbCommand

                ' The connection is reopened only if it is no longer open at this point.
                If oleconnection.State <> ConnectionState.Open Then
                    oleconnection.Open()
                End If
                ' temp3 is emptied on the first pass only, and ds is cleared for each party, so
                ' each pass adds that party's rows. When the loop ends, temp3 holds the rows of
                ' all selected parties, each row with its own party's code.
                cmd1 = New OleDb.OleDbCommand("DELETE FROM temp3", oleconnection)
                If p = 0 Then cmd1.ExecuteNonQuery()

                Dim dr1 As DataRow
                Dim c1 As System.Data.OleDb.OleDbCommandBuilder
                Dim ram As Integer

                Try
                    adm = New OleDbDataAdapter("select * from temp3", oleconnection)
                    ' OleDbCommandBuilder derives the INSERT that adm.Update uses from the columns
                    ' of select * from temp3. That is why dr1 can be filled by column name.
                    c1 = New OleDb.OleDbCommandBuilder(adm)
                    adm.Fill(ds100)
                    ' Copying starts at hdr so the party heading (row 0) and the Op. Bal. row
                    ' (row 1), when added, stay out of the detail. Their values go instead into
                    ' pname and curbal on every row.
                    For ram = hdr To ds.Rows.Count - 1
                        ' Values from ds are mapped by name: no to AdjBillno, DebitAmt to
                        ' AdjBillGross, CreditAmt to AdjAmt, Qty to double1 and so on. A renamed
                        ' ds column must be renamed here as well.
                        dr1 = ds100.NewRow
                        dr1.Item("AdjBillno") = ds.Rows(ram).Item("no").ToString
                        dr1.Item("string1") = ds.Rows(ram).Item("Particulars").ToString
                        dr1.Item("string2") = ds.Rows(ram).Item("product").ToString
                        dr1.Item("string3") = ds.Rows(ram).Item("Naration").ToString
                        dr1.Item("string4") = ds.Rows(ram).Item("Adjustment").ToString
                        dr1.Item("string5") = ds.Rows(ram).Item("DD/CHDetails").ToString
                        ' AdjBillDate receives the dd/MM/yy text built in the main loop, not a
                        ' date value from the database.
                        dr1.Item("AdjBillDate") = ds.Rows(ram).Item("date")
                        dr1.Item("AdjBillGross") = ds.Rows(ram).Item("DebitAmt")
                        dr1.Item("AdjAmt") = ds.Rows(ram).Item("CreditAmt")
                        dr1.Item("AdjBalance") = ds.Rows(ram).Item("Balance").ToString
                        dr1.Item("double1") = ds.Rows(ram).Item("qty")
                        dr1.Item("double2") = ds.Rows(ram).Item("rate")
                        dr1.Item("double3") = ds.Rows(ram).Item("mrp")
                        dr1.Item("double4") = ds.Rows(ram).Item("amount")
                        dr1.Item("double5") = ds.Rows(ram).Item("netamount")
                        ' Every row carries its party's name and, when added, the opening balance
                        ' from ds row 1.
                        dr1.Item("pname") = ss1(p)
                        If hdr = 2 Then dr1.Item("curbal") = ds.Rows(1).Item("Balance")
                        ' temp3's rate column receives ram, the row's position in ds. The position
                        ' restarts at hdr for each party.
                        dr1.Item("rate") = ram
                        ' DiffAmt1 is the sum of credits and DiffAmt the sum of debits. The same
                        ' totals are repeated on every row, in the qty and amount columns. Both are
                        ' reset for each party, so each party's rows carry that party's totals.
                        dr1.Item("qty") = DiffAmt1
                        dr1.Item("amount") = DiffAmt
                        ' pcode keeps the rows of different parties apart in temp3, because rows
                        ' accumulate there over the whole run.
                        dr1.Item("pcode") = p2
                        ' AccName receives the payment label (CASH, CHEQUE and so on). It is empty
                        ' for document rows and for the repeated lines of a document.
                        dr1.Item("AccName") = ds.Rows(ram).Item("MOP")
                        ds100.Rows.Add(dr1)
                    Next ram
                    ' Update sends one INSERT per added row over the same open connection.
                    adm.Update(ds100)
                Catch ex As Exception
                    ' A failure while writing one party's rows is shown, and the loop goes on to
                    ' the next party, so temp3 can end up holding only some of the parties.
                    MessageBox.Show(ex.Message)
                End Try
                Application.DoEvents()
            Next
            ' The SK_FrmCusparty form is closed once every party has been processed. This runs
            ' only on the success path.
            SK_FrmCusparty.Close()
            oleconnection.Close()
            adocon.Close()
            ' The title is rebuilt from the inputs, with dates in their default text form. It is
            ' returned only if no error reached the outer Catch.
            RG_Ledger = "Ledger - " & pname & " From : " & cdt1 & " To " & cdt2
        Catch ex As Exception
            ' Any error not caught by the inner handler, such as an empty lookup read at Rows(0)
            ' or a name list shorter than the code list, is shown in a message box. The function
            ' then returns Nothing, and rows already written to temp3 stay there.
            MessageBox.Show(ex.Message)
        End Try
        Application.DoEvents()
        Application.DoEvents()
    End Function
#End Region
End Class
