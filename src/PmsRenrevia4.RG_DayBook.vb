' Builds day-book report data for a date range and writes it into two report tables, temp3 and
' temp1. Invoice-style documents (sale, transfer out, credit note, purchase, transfer in, debit
' note) are read with their totals for each tax rate and staged in dt3. Money, voucher, journal
' and mjournal entries are read line by line, folded into one row per entry and staged in dt2.
' Each staged table is then written through a command-builder adapter: the entries to temp1 and
' the documents to temp3. One OleDb connection carries every query and write, while an ADODB
' connection is used only to empty the two tables first.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4
	
	''' <summary>
	''' cdt1 and cdt2 are inclusive bounds, because every query filters with BETWEEN. constring is
	''' opened by both an OleDb and an ADODB connection, so both must accept it.
	''' </summary>
	Public Sub RG_DayBook(ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date)
		' A connection, the emptying of the report tables or a report query that cannot run is
		' raised to the caller; a failing step while the rows are built (a NULL field, a later line
		' of the same entry) is skipped.
		On Error GoTo 0
		Dim ds As DataSet
		Dim da As OleDbDataAdapter
		Dim dt As DataTable
		Dim dr As DataRow
		Dim dt2 As DataTable
		Dim dr2 As DataRow
		Dim dt3 As DataTable
		Dim dr3 As DataRow
		Dim dt5 As DataTable
		Dim i1, p1 As Object
		Dim p As Object
		Dim cb As OleDbCommandBuilder
		Dim ii1, ii2, j1 As Object
		' type4 and narr4 hold the type1 and mno of the previous entry line. They start as
		' Nothing, and CStr turns that into "". The first entry line always has a type1 from 7 to
		' 10, so it always starts a new row.
		Dim pcode4, narr4, type4 As Object
		Dim qstr1 As Object
		Dim startdt, endd As Object
		Dim cmd, cmd2 As Object
		Dim taxname, taxamt As Object
		Dim k As Object
		Dim invtype As Object
		Dim str1, str2, str3, str4, MainSale, MainTout, MainPur, MainTin As String
        Dim mnod As String
        Dim pcoded As String

        Dim mstring As String
		Dim objerr As clsPmsErrorLog
		Dim cn As OleDbConnection
		Dim cnn As ADODB.Connection
        objerr = New clsPmsErrorLog
		cn = New OleDbConnection
		cn.ConnectionString = constring
		cn.Open()
		cnn = New ADODB.Connection
		cnn.Open(constring)
		' The month-first order matches how the #...# date literals in the queries below are read.
		startdt = Format(cdt1, "MM/dd/yyyy")
		endd = Format(cdt2, "MM/dd/yyyy")
		
		' Both report tables are emptied here because the code below only inserts rows.
		cnn.Execute("delete * from temp3")
		
		cnn.Execute("delete * from temp1")
		
		cnn.Close()
		
		' Rows are filled by position, dr3(0) to dr3(10), so the order of these Columns.Add calls
		' must match those indexes. For example, credit is index 6 and invtype is index 5.
		dt3 = New DataTable
		dt3.Columns.Add("Date")
        dt3.Columns.Add("Particulars")
        dt3.Columns.Add("type")
        dt3.Columns.Add("No")
        dt3.Columns.Add("debit")
        dt3.Columns.Add("invtype")
        dt3.Columns.Add("credit")
        dt3.Columns.Add("taxnm")
        dt3.Columns.Add("taxval")
        dt3.Columns.Add("pcode")
        dt3.Columns.Add("roff")
		
		da = New OleDbDataAdapter
		' Only the first parameter row is used. A blank word falls back to the default label. If
		' the table has no rows, all four labels stay "" and the type column of those documents is
		' empty.
		da = New OleDbDataAdapter("select * from parameter", cn)
		dt = New DataTable
		da.Fill(dt)
		
		MainSale = ""
		MainTout = ""
		MainPur = ""
		MainTin = ""
		If dt.Rows.Count > 0 Then
            If dt.Rows(0).Item("SaleReportWord").ToString <> "" Then
                MainSale = dt.Rows(0).Item("SaleReportWord").ToString
            Else
                MainSale = "SALE"
            End If
            If dt.Rows(0).Item("ToutReportWord").ToString <> "" Then
                MainTout = dt.Rows(0).Item("ToutReportWord").ToString
            Else
                MainTout = "TOUT"
            End If
            If dt.Rows(0).Item("PurchaseReportWord").ToString <> "" Then
                MainPur = dt.Rows(0).Item("PurchaseReportWord").ToString
            Else
                MainPur = "PUR"
            End If
            If dt.Rows(0).Item("TinReportWord").ToString <> "" Then
                MainTin = dt.Rows(0).Item("TinReportWord").ToString
            Else
                MainTin = "TIN"
            End If
		End If
		
        ' Each label is placed in the SQL as a literal with its quotes doubled, so O'K becomes
        ' 'O''K'. type1 from 1 to 6 marks the source, which the detail lookup and the ordering
        ' both use. Sale and purchase take every row in range; the other four take only rows with
        ' postinginaccount=true.
        str1 = "select sale.roundedoff, sale.pcode, 1 as type1, '" & Replace(MainSale, "'", "''") & "' as type,sale.invoicetype as invoicetype,sale.invno as invno,sale.invdate as invdate,sale.gross as debitamt,party.pname as pname from sale inner join party on sale.pcode=party.pcode where invdate between #" & startdt & "# and #" & endd & "#"
        str2 = "select transferout.roundedoff, transferout.pcode, 2 as type1, '" & Replace(MainTout, "'", "''") & "' as type,transferout.invoicetype as invoicetype,transferout.invno as invno,transferout.invdate as invdate,transferout.gross as debitamt,party.pname as pname from transferout inner join party on transferout.pcode=party.pcode where invdate between #" & startdt & "# and #" & endd & "# AND postinginaccount=true"
		str3 = "select credit.roundedoff, credit.pcode, 3 as type1, 'CDT' as type,'0' as invoicetype,credit.creditno as invno,credit.creditdate as invdate,credit.gross as debitamt,party.pname as pname from credit inner join party on credit.pcode=party.pcode where creditdate between #" & startdt & "# and #" & endd & "# AND postinginaccount=true"
        cmd = "select purchase.roundedoff, purchase.pcode, 4 as type1, '" & Replace(MainPur, "'", "''") & "' as type,purchase.InvoiceType as invoicetype,purchase.sno as invno,purchase.sdate as invdate,purchase.gross as debitamt,party.pname as pname from purchase inner join party on purchase.pcode=party.pcode where sdate between #" & startdt & "# and #" & endd & "#"
        cmd2 = "select transferin.roundedoff, transferin.pcode, 5 as type1, '" & Replace(MainTin, "'", "''") & "' as type,transferin.InvoiceType as invoicetype,transferin.sno as invno,transferin.sdate as invdate,transferin.gross as debitamt,party.pname as pname from transferin inner join party on transferin.pcode=party.pcode where sdate between #" & startdt & "# and #" & endd & "# AND postinginaccount=true"
        str4 = "select debit.roundedoff,debit.pcode, 6 as type1, 'DBT' as type,'0' as invoicetype,debit.creditno AS invno ,debit.creditdate as invdate,debit.gross as debitamt,party.pname as pname from debit inner join party on debit.pcode=party.pcode where creditdate between #" & startdt & "# and #" & endd & "# AND postinginaccount=true"

        ' UNION drops rows that are identical in every column. Ordering by type1 and then invdate
        ' keeps each source together and in date order.
        str1 = str1 & " UNION " & str2 & " UNION " & str3 & " UNION " & cmd & " UNION " & cmd2 & " UNION " & str4 & " ORDER BY type1,invdate"
        da = New OleDbDataAdapter(str1, cn)
        dt = New DataTable

        da.Fill(dt)
        On Error Resume Next
        For k = 0 To dt.Rows.Count - 1
            dr3 = dt3.NewRow
            ' The stored date is re-shown day-first for the report.
            dr3(0) = Format(dt.Rows(k).Item("invdate"), "dd/MM/yyyy")
            dr3(1) = dt.Rows(k).Item("pname").ToString
            dr3(2) = dt.Rows(k).Item("type").ToString
            dr3(3) = dt.Rows(k).Item("invno").ToString
            ' The pattern gives at least one integer digit and exactly two decimals, so 1234.5
            ' becomes "1234.50" and 0 becomes "0.00".
            dr3(4) = Format(dt.Rows(k).Item("debitamt"), "########0.00")
            ' Credit and debit notes return '0' as invoicetype, so invtype stays empty for them.
            If dt.Rows(k).Item("invoicetype") = 1 Then
                dr3(5) = "Cash"
            ElseIf dt.Rows(k).Item("invoicetype") = 2 Then
                dr3(5) = "Credit"
            End If

            ' type1 chooses which detail table to total. Credit and debit notes match on creditno
            ' and group by taxtype, which is aliased as taxper. Purchase and transfer-in sum total
            ' instead of amount.
            If dt.Rows(k).Item("type1").ToString = "1" Then
                qstr1 = "SELECT sum(saledetail.amount) as amt, sum(saledetail.tax) as taxamt, saledetail.taxper FROM saledetail where invno=?" & " group by saledetail.taxper"
            ElseIf dt.Rows(k).Item("type1").ToString = "2" Then
                qstr1 = "SELECT sum(transferoutdetail.amount) as amt, sum(transferoutdetail.tax) as taxamt, transferoutdetail.taxper FROM transferoutdetail where invno=?" & " group by transferoutdetail.taxper"
            ElseIf dt.Rows(k).Item("type1").ToString = "3" Then
                qstr1 = "SELECT sum(creditdetail.amount) as amt, sum(creditdetail.taxamount) as taxamt, creditdetail.taxtype as taxper FROM creditdetail where creditno=?" & " group by creditdetail.taxtype"
            ElseIf dt.Rows(k).Item("type1").ToString = "4" Then
                qstr1 = "SELECT sum(purchasedetail.total) as amt, sum(purchasedetail.tax) as taxamt, purchasedetail.taxper FROM purchasedetail where sno=?" & " group by purchasedetail.taxper"
            ElseIf dt.Rows(k).Item("type1").ToString = "5" Then
                qstr1 = "SELECT sum(transferindetail.total) as amt, sum(transferindetail.tax) as taxamt, transferindetail.taxper FROM transferindetail where sno=?" & " group by transferindetail.taxper"
            ElseIf dt.Rows(k).Item("type1").ToString = "6" Then
                qstr1 = "SELECT sum(debitdetail.amount) as amt, sum(debitdetail.taxamount) as taxamt, debitdetail.taxtype as taxper FROM debitdetail where creditno=?" & " group by debitdetail.taxtype"
            End If

            da = New OleDbDataAdapter(qstr1, cn)
            ' OleDb binds the ? placeholder by position, so the parameter name has no effect.
            ' invno is passed as text.
            da.SelectCommand.Parameters.AddWithValue("?", dt.Rows(k).Item("invno").ToString)
            dt2 = New DataTable
            da.Fill(dt2)
            taxname = ""
            taxamt = ""

            ' The credit column takes amt only from the first tax group. The rate names and tax
            ' amounts of every group are joined with Chr(13), one per line. For example, rates 5
            ' and 12 with tax 10 and 24 give "5"+CR+"12" and "10.00"+CR+"24.00". With no detail
            ' rows, credit stays empty and both tax cells are "".
            For i1 = 0 To dt2.Rows.Count - 1
                If i1 = "0" Then
                    dr3(6) = Format(dt2.Rows(i1).Item("amt"), "########0.00")
                End If
                If taxname = "" Then
                    taxname = dt2.Rows(i1).Item("taxper").ToString
                Else
                    taxname = taxname & Chr(13) & dt2.Rows(i1).Item("taxper").ToString
                End If
                If taxamt = "" Then
                    taxamt = Format(dt2.Rows(i1).Item("taxamt"), "########0.00")
                Else
                    taxamt = taxamt & Chr(13) & Format(dt2.Rows(i1).Item("taxamt"), "########0.00")
                End If
            Next i1
            dr3(7) = taxname
            dr3(8) = taxamt
            ' The party code and rounded-off value pass through unchanged into temp3 (pcode and
            ' AdjBalance).
            dr3(9) = dt.Rows(k).Item("pcode")
            dr3(10) = dt.Rows(k).Item("roundedoff")
            dt3.Rows.Add(dr3)
        Next k
        '*********************************************************************************************
        'Main Query

        str1 = "SELECT 7 as type1, money.mno, money.mdate, money.narration, moneydetail.pcode, moneydetail.dramount, moneydetail.cramount, party.pname, moneydetail.acctype, money.type FROM ([money] LEFT JOIN moneydetail ON money.mno = moneydetail.mno) LEFT JOIN party ON moneydetail.pcode = party.pcode where [money].mdate between #" & startdt & "# and #" & endd & "# "
        str2 = "SELECT 8 as type1, voucher.mno, voucher.mdate, voucher.narration, voucherdetail.pcode, voucherdetail.dramount, voucherdetail.cramount, party.pname, voucherdetail.acctype, voucher.type FROM ([voucher] LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT JOIN party ON voucherdetail.pcode = party.pcode where voucher.mdate between #" & startdt & "# and #" & endd & "# "
        str3 = "SELECT 9 as type1, journal.mno, journal.mdate, journal.narration, journaldetail.pcode, journaldetail.dramount, journaldetail.cramount, party.pname, journaldetail.acctype, journal.type FROM ([journal] LEFT JOIN journaldetail ON journal.mno = journaldetail.mno) LEFT JOIN party ON journaldetail.pcode = party.pcode where journal.mdate between #" & startdt & "# and #" & endd & "# "
        cmd = "SELECT 10 as type1,mjournal.mno, mjournal.mdate, mjournal.narration, mjournaldetail.pcode, mjournaldetail.dramount, mjournaldetail.cramount, party.pname, mjournaldetail.acctype, mjournal.type FROM ([mjournal] LEFT JOIN mjournaldetail ON mjournal.mno = mjournaldetail.mno) LEFT JOIN party ON mjournaldetail.pcode = party.pcode where mjournal.mdate between #" & startdt & "# and #" & endd & "# "

        ' Descending acctype puts "DR" lines before "CR" lines within each entry. The type1, mdate
        ' and mno ordering keeps all lines of one entry next to each other, which the grouping
        ' loop below depends on.
        str1 = str1 & " UNION " & str2 & " UNION " & str3 & " UNION " & cmd & " order by type1,mdate,mno asc,acctype desc"

        On Error GoTo 0
        da = New OleDbDataAdapter(str1, cn)
        dt = New DataTable
        da.Fill(dt)
        On Error Resume Next

        ' dt2 is reused as the staging table for entries, and its columns are also filled by
        ' position.
        dt2 = New DataTable
        dt2.Columns.Add("date")
        dt2.Columns.Add("pname")
        dt2.Columns.Add("vtype")
        dt2.Columns.Add("no")
        dt2.Columns.Add("debit")
        dt2.Columns.Add("credit")
        dt2.Columns.Add("narration")
        dt2.Columns.Add("pcode")

        For j1 = 0 To dt.Rows.Count - 1
            pcoded = dt.Rows(j1).Item("type1").ToString
            mnod = dt.Rows(j1).Item("mno").ToString

            ' A new row starts only when type1 or mno changes. Otherwise dr still refers to the
            ' row already added, and Rows.Add on it again fails and is skipped. The result is one
            ' row per entry.
            If (LTrim$(RTrim(pcoded)) <> LTrim$(RTrim(CStr(type4)))) Or _
                (LTrim$(RTrim(mnod)) <> LTrim$(RTrim(CStr(narr4)))) Then
                dr = dt2.NewRow
                dr(0) = Format(dt.Rows(j1).Item("mdate"), "dd/MM/yyyy")
                dr(2) = dt.Rows(j1).Item("type").ToString
                dr(3) = dt.Rows(j1).Item("mno").ToString
                dr(6) = dt.Rows(j1).Item("narration").ToString
            End If
            ' Each DR line overwrites the debit and pname cells of the entry's row. Each CR line
            ' overwrites the credit cell and puts its party name in column 7 (pcode). For example,
            ' a voucher with a DR line (party A, 500) and a CR line (party B, 500) yields debit
            ' 500.00, credit 500.00, pname A and pcode B.
            If UCase(dt.Rows(j1).Item("acctype").ToString) = "DR" Then
                dr(4) = Format(dt.Rows(j1).Item("dramount"), "########0.00")
                dr(1) = dt.Rows(j1).Item("pname").ToString
            End If
            If UCase(dt.Rows(j1).Item("acctype").ToString) = "CR" Then
                dr(5) = Format(dt.Rows(j1).Item("cramount"), "########0.00")
                dr(7) = dt.Rows(j1).Item("pname").ToString
            End If
            ' The keys are recorded after the row is handled, so the next line compares against
            ' this one.
            type4 = dt.Rows(j1).Item("type1").ToString
            narr4 = dt.Rows(j1).Item("mno").ToString
            dt2.Rows.Add(dr)
        Next j1
        ' temp1 is filled only to get its schema, since it was emptied at the start. The command
        ' builder then produces the INSERT that Update uses for the added rows.
        da = New OleDbDataAdapter("select * from temp1", cn)
        cb = New OleDbCommandBuilder(da)
        dt5 = New DataTable
        da.Fill(dt5)

        For ii1 = 0 To dt2.Rows.Count - 1
            dr2 = dt5.NewRow
            ' Val turns the formatted amount text back into a number. An empty cell, meaning no DR
            ' or CR line, becomes 0.
            dr2("dlong") = Val(dt2.Rows(ii1).Item("debit"))
            dr2("dlong1") = Val(dt2.Rows(ii1).Item("credit"))
            dr2("ddate1") = dt2.Rows(ii1).Item("date")
            dr2("dstring1") = dt2.Rows(ii1).Item("pname")
            dr2("dstring2") = dt2.Rows(ii1).Item("vtype")
            dr2("dstring3") = dt2.Rows(ii1).Item("no")
            dr2("dstring4") = dt2.Rows(ii1).Item("narration")
            dr2("dstring5") = dt2.Rows(ii1).Item("pcode")

            dt5.Rows.Add(dr2)
        Next ii1
        da.Update(dt5)

        ' temp3 is loaded and written in the same way as temp1.
        da = New OleDbDataAdapter("select * from temp3", cn)
        cb = New OleDbCommandBuilder(da)
        dt = New DataTable
        da.Fill(dt)
        For ii2 = 0 To dt3.Rows.Count - 1
            dr = dt.NewRow


            dr("AdjBillDate") = dt3.Rows(ii2).Item("date")
            dr("string1") = dt3.Rows(ii2).Item("Particulars").ToString
            dr("string2") = dt3.Rows(ii2).Item("type").ToString
            dr("AdjBillno") = dt3.Rows(ii2).Item("no").ToString
            dr("AdjBillGross") = dt3.Rows(ii2).Item("debit").ToString
            dr("AdjAmt") = dt3.Rows(ii2).Item("credit").ToString
            dr("string3") = dt3.Rows(ii2).Item("invtype").ToString
            dr("string4") = dt3.Rows(ii2).Item("taxnm").ToString
            dr("string5") = dt3.Rows(ii2).Item("taxval").ToString

            dr("pcode") = dt3.Rows(ii2).Item("pcode")

            dr("AdjBalance") = dt3.Rows(ii2).Item("roff")
            ' rate stores each row's position in dt3, counting from 0, which records the
            ' type1-then-date order from the union.
            dr("rate") = ii2
            dt.Rows.Add(dr)
        Next ii2
        da.Update(dt)
        ' cnn was already closed after the deletes, so its state check below normally skips the
        ' Close. A value of 1 is the ADODB open state.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If

        If cnn.State = 1 Then
            cnn.Close()
        End If
    End Sub
End Class
