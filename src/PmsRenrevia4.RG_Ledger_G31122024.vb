Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Builds the ledger for each account code in the comma-separated pcode list and writes the
    ''' rows to temp3. It returns the heading text for the report.
    ''' </summary>
    Public Function RG_Ledger_G31122024(ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal pname As String)
        ' Any runtime error skips the failing statement and execution carries on. A missing row or
        ' a null column leaves the affected field unset instead of stopping the report.
        On Error Resume Next
        ' Several of these variants first hold a SQL text and are later reused in the row loop
        ' with other meanings. In that loop nstr becomes the document number, nstr2 the document
        ' key, fstr the detail table name, jstr the header table name, p2str the prefix for the No
        ' column and trcase the row's Type1.
        Dim mq, bdat, edat, mhead, nstr1, Moname, cn, i, k, p2str, tstr, p1str, pstr, trcase, nstr, estr, nstr2, [cstr], fstr, jstr, mopstr, mopbank, toutstr, purstr, tinstr
        Dim ERR1 As New clsPmsErrorLog

        Dim constr As String
        constr = constring
        ' All lookups and the final insert into temp3 go through this one OleDb connection. It
        ' stays open for every account and is closed only after the loop.
        Dim cn1 As OleDbConnection = New OleDbConnection()
        cn1.ConnectionString = constring
        cn1.Open()
        Dim rst As Object

        Dim rdisp As New DataTable
        Dim rrows As DataRow

        ' rs receives the contra-party lookup for each ledger row, and rdisp later points at the
        ' same rows as ds.
        Dim rs As New DataTable
        Dim nstr3 As String
        ' oldpcode holds the document key of the previous row. It starts as Nothing, so the first
        ' row seen in the call always counts as a new document.
        Dim oldpcode As Object
        Dim adjstr As String
        Dim adjcnt As Integer
        ' Rs1 is the same variable as rs1 because Visual Basic names ignore case. It receives the
        ' adjustvalue rows of one adjustment query at a time.
        Dim Rs1 As New DataTable
        Dim RS2 As New DataTable
        ' RS3 is the rs3 used below. It is the in-memory ledger of one account, rebuilt for each
        ' account before being copied into temp3.
        Dim RS3 As New DataTable
        Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter
        Dim ds As New DataTable
        Dim dx As New DataTable
        Dim rs4 As New DataTable
        ' openbal starts as the account's opening balance and then becomes the running balance,
        ' rising by debit amounts and falling by credit amounts.
        Dim openbal As Double
        Dim rs5, RS7 As DataTable
        Dim tqty As Double = 0
        Dim tamt As Double = 0
        Dim prodcode As Long
        Dim j As Integer
        ' hdr is 2 when the name row and the opening-balance row were added at the top of rs3, and
        ' 0 otherwise.
        Dim hdr As Integer
        Dim Param As New DataTable
        ' Row 0 of PARAMETER supplies the toutreportword and tinreportword labels used in
        ' adjustment text.
        mq = "SELECT * FROM PARAMETER"
        da = New OleDb.OleDbDataAdapter(mq, cn1)
        da.Fill(Param)
        da.Dispose()

        Dim con As New ADODB.Connection
        con.Open(constr)
        ' Access date literals between # signs are read month first. For example, 5 March becomes
        ' #03/05/yyyy#, and a day-first string would swap day and month for days up to 12.
        bdat = Format(cdt1, "MM\/dd\/yyyy")
        edat = Format(cdt2, "MM\/dd\/yyyy")

        ' temp3 is cleared once, before any account, through the ADO connection. All later reads
        ' and writes use cn1.
        con.Execute("delete * from temp3")

        ' Visual Basic's default Date conversion turns cdt1 and cdt2 into text here. Their format
        ' therefore follows the current culture, unlike the fixed dd/MM/yy of the row dates.
        mhead = "Ledger - " & pname & " From : " & cdt1 & " To " & cdt2

        ' DataTable column lookup ignores case. Names such as "date", "no" and "netamount" used
        ' below therefore reach these columns. Index 1 is Particulars.
        rs3.Columns.Add("Date")
        rs3.Columns.Add("Particulars")
        rs3.Columns.Add("No")
        rs3.Columns.Add("product")
        rs3.Columns.Add("Rate")
        rs3.Columns.Add("mrp")
        rs3.Columns.Add("Qty")
        rs3.Columns.Add("Amount")
        rs3.Columns.Add("NetAmount")
        rs3.Columns.Add("DebitAmt")
        rs3.Columns.Add("CreditAmt")
        rs3.Columns.Add("Balance")
        rs3.Columns.Add("Naration")
        rs3.Columns.Add("Adjustment")
        rs3.Columns.Add("DD/CHDetails")
        rs3.Columns.Add("MOP")
        ' rs6 receives the party row of the current account. Its ACCOUNTTYPE decides below whether
        ' the header rows are written.
        Dim rs6 As New DataTable
        ' pcode and pname are parallel lists. Moname(i) heads the rows of the account nstr1(i).
        nstr1 = Split(pcode, ",")
        Moname = Split(pname, ",")

        Dim param3 As New DataTable

        ' cn is the highest index, so the loop runs once per entry in the pcode list, in list
        ' order.
        cn = UBound(nstr1)
        j = 0
        For i = 0 To cn
            ' Val reads only a leading number, so " 12" gives 12 and text without a leading number
            ' gives 0.
            prodcode = Val(nstr1(i))
            tstr = "SELECT party.* FROM party WHERE party.pcode =" & prodcode & "" & ""
            ' rs6 and rs3 are cleared and the totals are reset so nothing from the previous
            ' account carries into this one. openbal is set afresh just below.
            rs6.Clear()
            rs3.Clear()
            tqty = 0
            tamt = 0
            da = New OleDb.OleDbDataAdapter(tstr, cn1)
            da.Fill(rs6)
            da.Dispose()
            ' The opening balance at cdt1 is shown as Dr when not negative and as Cr otherwise.
            openbal = ReturnBalance(prodcode, cdt1, constring)
            ' The ADO connection is needed only for the temp3 delete.
            con.Close()
            ' Every stock-document branch joins header to detail and to product with LEFT JOINs.
            ' Each line item therefore gives one row, and a document without detail lines still
            ' gives one row with empty product fields. LTrim(Str(prodcode)) drops the leading
            ' space Str puts before a positive number before the code is pasted into the SQL.
            p1str = 0

            ' Sales carry gross in both amount columns, and the 'Dr' acctype decides which one is
            ' used.
            tstr = "select '1' as Type1, 'SALE-' AS type, sale.invno as mno," _
           & " sale.gross as dramount, sale.gross as cramount," _
           & "'Dr' as acctype,sale.invdate as mdate,'' as mop, sale.remarks as narration,invdate as mopdate,'' as mopno,'' as mopbank,'' as moppay," _
           & " invdate as cleardate,party.pname,sale.pcode, product.pname AS product, saledetail.rate as rate, saledetail.mrp as mrp, saledetail.amount as amount, saledetail.NetAmount as NetAmount,saledetail.quantity as quantity" _
           & " FROM ((sale LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN saledetail" _
           & " ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1" _
           & " where sale.invdate between #" & bdat & "#" & " and " & "#" & edat & "# and sale.pcode = " _
           & LTrim(Str(prodcode)) & " "
            p2str = 0

            ' Credit notes are Type1 '3' on the Cr side. Their NetAmount is worked out as amount
            ' plus taxamount minus discount, so 1000 + 50 - 20 gives 1030.
            p1str = 0
            ' Only credit notes marked postinginaccount appear. The same filter applies to debit
            ' notes and to transfers in and out.
            [cstr] = "select '3' as Type1, 'CDT-' AS type, credit.creditno as mno," _
       & " credit.gross as dramount, credit.gross as cramount," _
       & "'Cr' as acctype,credit.creditdate as mdate,'' as mop, credit.remarks as narration,creditdate as mopdate,'' as mopno,'' as mopbank,'' as moppay," _
       & " creditdate as cleardate,party.pname,credit.pcode,product.pname as product, creditdetail.rate1 as rate, creditdetail.mrp as mrp, creditdetail.amount as amount,(creditdetail.amount+creditdetail.taxamount-creditdetail.discount) as NetAmount,creditdetail.quantity as quantity" _
       & " FROM ((credit LEFT JOIN party ON credit.pcode = party.pcode) LEFT JOIN creditdetail" _
       & " ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1" _
       & " where credit.creditdate between #" & bdat & "#" & " and " & "#" & edat & "# and credit.pcode = " & LTrim(Str(prodcode)) & " and postinginaccount=true"

            p2str = 0
            ' Debit notes are Type1 '6' on the Dr side, and they use the same NetAmount formula as
            ' credit notes.
            fstr = "select '6' as Type1, 'DBT-' AS type, debit.creditno as mno," _
           & " debit.gross as dramount, debit.gross as cramount," _
           & "'Dr' as acctype,debit.creditdate as mdate,' ' as mop, debit.remarks as narration,creditdate as mopdate,'' as mopno,'' as mopbank,'' as moppay," _
           & "creditdate as cleardate,party.pname,debit.pcode,product.pname as product, debitdetail.rate1 as rate, debitdetail.mrp as mrp, debitdetail.amount as amount,(debitdetail.amount+debitdetail.taxamount-debitdetail.discount) as NetAmount,debitdetail.quantity as quantity " _
           & " FROM ((debit LEFT JOIN party ON debit.pcode = party.pcode) LEFT JOIN debitdetail" _
           & " ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1" _
           & " where debit.creditdate between #" & bdat & "#" & " and " & "#" & edat & "# and debit.pcode = " _
           & LTrim(Str(prodcode)) & " and postinginaccount=true "

            p2str = 0
            ' Transfers out are Type1 '2' on the Dr side and are built like sales.
            toutstr = "select '2' as Type1, 'TOUT-' AS type, transferout.invno as mno," _
           & " transferout.gross as dramount, transferout.gross as cramount," _
           & "'Dr' as acctype,transferout.invdate as mdate,'' as mop, transferout.remarks as narration,invdate as mopdate,'' as mopno,'' as mopbank,'' as moppay," _
           & " invdate as cleardate,party.pname,transferout.pcode,product.pname AS product, transferoutdetail.rate as rate, transferoutdetail.mrp as mrp, transferoutdetail.amount as amount, transferoutdetail.NetAmount as NetAmount,transferoutdetail.quantity as quantity" _
           & " FROM ((transferout LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN transferoutdetail" _
           & " ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1" _
           & " where transferout.invdate between #" & bdat & "#" & " and " & "#" & edat & "# and transferout.pcode = " _
           & LTrim(Str(prodcode)) & " and postinginaccount=true "
            ' Money receipts are Type1 '7'. The inner join to [money] drops detail lines that have
            ' no header, and the party name comes from the detail line's own pcode. Product
            ' columns are filled with '' and 0, so this branch has the same 22 columns as the
            ' stock branches.
            p2str = 0
            ' Money, voucher, journal and ADL rows take acctype from the detail line, so they can
            ' fall on either side.
            jstr = "select '7' as type1, 'MRT-' as type, moneydetail.mno," _
           & "moneydetail.dramount,moneydetail.cramount,moneydetail.acctype,moneydetail.mdate," _
           & "[money].mop,[money].narration, [money].mopdate,[money].mopno,[money].mopbank,[money].moppay," _
           & " [money].cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity" _
           & " from (moneydetail inner join [money] on moneydetail.mno =[money].mno)" _
           & " left join party on moneydetail.pcode = party.pcode" _
           & " where moneydetail.mdate between #" & bdat & "# and  #" & edat & "# and moneydetail.pcode = " _
           & LTrim(Str(prodcode)) & ""

            p2str = 0
            ' Vouchers are Type1 '9', journals '8' and ADL lines '10'. Each follows the same
            ' pattern as money receipts, with its own header table.
            nstr2 = "select '9' as type1, 'VHR-' as type, voucherdetail.mno,voucherdetail.dramount,voucherdetail.cramount,voucherdetail.acctype,voucherdetail.mdate," _
           & "voucher.mop,voucher.narration, voucher.mopdate,voucher.mopno,voucher.mopbank,voucher.moppay,voucher.cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity" _
           & " from (voucherdetail inner join voucher on voucherdetail.mno =voucher.mno)" _
           & " left join party on voucherdetail.pcode = party.pcode" _
           & " where voucherdetail.mdate between #" & bdat & "# and #" & edat & "# and voucherdetail.pcode = " _
           & LTrim(Str(prodcode)) & ""

            p2str = 0
            nstr3 = "select '8' as type1, 'JRL-' as type, journaldetail.mno,journaldetail.dramount,journaldetail.cramount,journaldetail.acctype,journaldetail.mdate," _
           & "journal.mop,journal.narration, journal.mopdate,journal.mopno,journal.mopbank,journal.moppay, journal.cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity" _
           & " from (journaldetail inner join journal on journaldetail.mno =journal.mno)" _
           & " left join party on journaldetail.pcode = party.pcode" _
           & " where journaldetail.mdate between #" & bdat & "# and #" & edat & "# and journaldetail.pcode = " _
           & LTrim(Str(prodcode)) & ""

            estr = "select '10' as type1, 'ADL-' as type, mjournaldetail.mno,mjournaldetail.dramount,mjournaldetail.cramount,mjournaldetail.acctype,mjournaldetail.mdate," _
           & "mjournal.mop,mjournal.narration, mjournal.mopdate,mjournal.mopno,mjournal.mopbank,mjournal.moppay, mjournal.cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity" _
           & " from (mjournaldetail inner join mjournal on mjournaldetail.mno =mjournal.mno)" _
           & " left join party on mjournaldetail.pcode = party.pcode" _
           & " where mjournaldetail.mdate between #" & bdat & "# and #" & edat & "# and mjournaldetail.pcode = " _
           & LTrim(Str(prodcode)) & ""

            ' Purchases are Type1 '4' and take their number from sno. The detail quantity comes
            ' from qtybilled and the amount from total.
            p2str = 0

            ' For purchases dramount is gross and cramount is invamt. With acctype 'Cr', the
            ' balance moves by invamt.
            purstr = "select '4' as Type1, 'PUR-' AS type, purchase.sno as mno," _
        & " purchase.gross as dramount, purchase.invamt as cramount," _
        & "'Cr' as acctype,purchase.sdate as mdate,'' as mop, purchase.remarks as narration,sdate as mopdate,'' as mopno,'' as mopbank,'' as moppay," _
        & " sdate as cleardate,party.pname,purchase.pcode,product.pname AS product, purchasedetail.purchaserate as rate, purchasedetail.mrp as mrp, purchasedetail.total as amount, purchasedetail.netamount as netamount,purchasedetail.qtybilled as quantity" _
        & " FROM ((purchase LEFT JOIN party ON purchase.pcode = party.pcode) LEFT JOIN purchasedetail" _
        & " ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1" _
        & " where sdate between #" & bdat & "#" & " and " & "#" & edat & "# and purchase.pcode = " _
        & LTrim(Str(prodcode)) & "  "

            p2str = 0

            ' Transfers in are Type1 '5'. They are built like purchases but limited to
            ' postinginaccount rows. Footer rows ('11') follow and have no header table, so every
            ' payment and narration field, mopdate included, is an empty string.
            tinstr = "select '5' as Type1, 'TIN-' AS type, transferin.sno as mno," _
           & " transferin.gross as dramount, transferin.invamt as cramount," _
           & "'Cr' as acctype,transferin.sdate as mdate,'' as mop, transferin.remarks as narration,sdate as mopdate,'' as mopno,'' as mopbank,'' as moppay," _
           & " sdate as cleardate,party.pname,transferin.pcode,product.pname AS product, transferindetail.purchaserate as rate, transferindetail.mrp as mrp, transferindetail.total as amount, transferindetail.netamount as netamount,transferindetail.qtybilled as quantity " _
           & " FROM ((transferin LEFT JOIN party ON transferin.pcode = party.pcode) LEFT JOIN transferindetail" _
           & " ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1" _
           & " where sdate between #" & bdat & "#" & " and " & "#" & edat & "# and transferin.pcode = " _
           & LTrim(Str(prodcode)) & " and postinginaccount=true "
            ' The footer branch uses an inner join on party, so footer lines without a matching
            ' party row are left out.
            nstr = "select '11' as type1, 'foot-' as type, footerdetail.mno,footerdetail.dramount,footerdetail.cramount,footerdetail.acctype,footerdetail.mdate," _
           & "'' as mop,'' as narration, '' as mopdate,'' as mopno,'' as mopbank,'' as moppay, '' as cleardate,party.pname,party.pcode,'' as product,0 as rate,0 as mrp,0 as amount,0 as NetAmount,0 as quantity" _
           & " from footerdetail inner join party " _
           & " on footerdetail.pcode =party.pcode" _
           & " where footerdetail.mdate between #" & bdat & "# and #" & edat & "# and footerdetail.pcode = " _
           & LTrim(Str(prodcode)) & ""

            ' UNION matches columns by position, so every branch must list the same 22 columns in
            ' the same order. Plain UNION also drops rows that are identical in all 22 columns, so
            ' two identical line items of one document show as one row. Type1 is text, so rows on
            ' the same date sort as '1','10','11','2',...,'9'. That puts sales first, then ADL
            ' rows, then footer rows, then transfers out.
            mq = "" & tstr & " Union " _
            & [cstr] & " Union " _
            & fstr & " Union " _
            & toutstr & "Union " _
            & jstr & " union " _
            & nstr2 & " Union " _
            & nstr3 & " Union " _
            & estr & " Union " _
            & purstr & " Union " & tinstr & " union " _
            & nstr & " order by mdate, type1,type "

            ' Clearing keeps the columns and drops the previous account's rows before the next
            ' fill.
            ds.Clear()
            da = New OleDb.OleDbDataAdapter(mq, cn1)

            ' Fill keeps the union's row order. The loop below relies on that order for the
            ' running balance and for recognising consecutive rows of one document.
            da.Fill(ds)
            da.Dispose()

            rst = 10
            ' hdr stays 0 unless the header rows are added below.
            hdr = 0
            ' Accounts of type 12, 13 or 20, and codes 4, 8, 9 and 10, get no name row and no
            ' opening-balance row.
            If (rs6.Rows(0)("ACCOUNTTYPE") = 12) Or (rs6.Rows(0)("ACCOUNTTYPE") = 13) Or (rs6.Rows(0)("ACCOUNTTYPE") = 20) Or (prodcode = 8) Or (prodcode = 9) Or (prodcode = 10) Or (prodcode = 4) Then
                ' The jump skips both header rows, so hdr stays 0 and the copy into temp3 starts
                ' at rs3 row 0.
                GoTo 65
            End If
            ' The first header row carries only the account name, taken from the pname list at the
            ' same position.
            rrows = rs3.NewRow
            rrows(1) = Moname(i)
            rs3.Rows.Add(rrows)
            rrows = rs3.NewRow
            ' The second header row shows the opening balance. The copy into temp3 later reads it
            ' back from rs3 row 1 for curbal.
            rrows("Particulars") = "Op. Bal. :"

            If openbal >= 0 Then
                ' Two decimals with at least one integer digit. For example, -2500.5 shows as
                ' "2500.50 Cr." and 0 shows as "0.00 Dr.".
                rrows("Balance") = Format(Val(openbal), "#########0.00") & " Dr."
            ElseIf openbal < 0 Then
                rrows("Balance") = Format(Val(openbal * -1), "########0.00") & " Cr."
            End If
            rs3.Rows.Add(rrows)
            hdr = 2
65:
            nstr = cdt1
            nstr3 = 0
            j = 0

            rst = 2
            rdisp = Nothing

            p2str = " "
            fstr = " "
            jstr = " "
            j = 0

            ' Rows are handled in union order, by date and then by Type1 and type, so the running
            ' balance follows that order.
            While j < ds.Rows.Count

                ' rdisp points at ds itself, so each row is read straight from the union result.
                rdisp = ds
                rs.Clear()

                ' The branch on type sets the table names and the No prefix for this row, and
                ' trcase takes the row's Type1 text. ADL and footer rows get an empty prefix.
                If rdisp.Rows(j).Item("type") = "MRT-" Then
                    rs4 = rs5
                    fstr = "moneydetail"
                    jstr = "[Money]"
                    p2str = "MRT-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "JRL-" Then
                    fstr = "journaldetail"
                    jstr = "Journal"
                    p2str = "JRL-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "VHR-" Then
                    rs4 = rs7
                    fstr = "voucherdetail"
                    jstr = "Voucher"
                    p2str = "VHR-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "foot-" Then
                    rs4 = Nothing
                    fstr = "footerdetail"
                    jstr = ""
                    p2str = ""
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "ADL-" Then
                    rs4 = Nothing
                    fstr = "mjournaldetail"
                    jstr = "Mjournal"
                    p2str = ""
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "SALE-" Then
                    rs4 = Nothing
                    fstr = "saledetail"
                    jstr = "sale"
                    p2str = "SALE-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "TOUT-" Then
                    rs4 = Nothing
                    fstr = "transferoutdetail"
                    jstr = "transferout"
                    p2str = "TOUT-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "CDT-" Then
                    rs4 = Nothing
                    fstr = "creditdetail"
                    jstr = "credit"
                    p2str = "CDT-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "DBT-" Then
                    rs4 = Nothing
                    fstr = "debitdetail"
                    jstr = "debit"
                    p2str = "DBT-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "PUR-" Then
                    rs4 = Nothing
                    fstr = "purchasedetail"
                    jstr = "purchase"
                    p2str = "PUR-"
                    trcase = rdisp.Rows(j).Item("type1")
                ElseIf rdisp.Rows(j).Item("type") = "TIN-" Then
                    rs4 = Nothing
                    fstr = "transferindetail"
                    jstr = "transferin"
                    p2str = "TIN-"
                    trcase = rdisp.Rows(j).Item("type1")
                End If

                ' Only a row whose pcode equals the current account gets amounts, a contra party
                ' and a balance. Any other row gets just its narration in the Else branch, yet it
                ' is still added to rs3 below.
                If rdisp.Rows(j).Item("pcode") = prodcode Then
                    rrows = rs3.NewRow

                    ' The query returns one row per line item and repeats the document's gross on
                    ' each one. This key joins the type prefix to the trimmed number, so "SALE-"
                    ' and " 105 " give "SALE-105". Balance, totals, payment mode and adjustments
                    ' are applied only when the key differs from the previous row's key. A
                    ' three-line sale of 1500 therefore moves the balance by 1500, not 4500.
                    nstr2 = rdisp.Rows(j).Item("type") & LTrim(RTrim(rdisp.Rows(j).Item("mno")))
                    ' Row dates are written day first, so 5 March 2024 shows as 05/03/24.
                    rrows("date") = Format(rdisp.Rows(j).Item("mdate"), "dd/MM/yy")
                    rrows("product") = LTrim(rdisp.Rows(j).Item("product"))
                    ' Zero values stay blank. Money, voucher, journal and footer branches supply 0
                    ' here, so their rows show no product figures.
                    If rdisp.Rows(j).Item("rate") <> 0 Then
                        rrows("rate") = LTrim(rdisp.Rows(j).Item("rate"))
                    End If
                    If rdisp.Rows(j).Item("mrp") <> 0 Then
                        rrows("mrp") = LTrim(rdisp.Rows(j).Item("mrp"))
                    End If
                    If rdisp.Rows(j).Item("amount") <> 0 Then
                        rrows("amount") = LTrim(rdisp.Rows(j).Item("amount"))
                    End If
                    If rdisp.Rows(j).Item("netamount") <> 0 Then
                        rrows("netamount") = LTrim(rdisp.Rows(j).Item("netamount"))
                    End If
                    If rdisp.Rows(j).Item("quantity") <> 0 Then
                        rrows("Qty") = LTrim(rdisp.Rows(j).Item("quantity"))
                    End If

                    ' trcase holds Type1 as text. Under Option Strict Off a comparison such as
                    ' trcase <> 11 converts it to a number, so '11' equals 11. For an ADL row the
                    ' prefix is empty, and No shows only the number.
                    If trcase <> 11 Then
                        ' The No column is the type prefix plus the document number, e.g.
                        ' "SALE-105".
                        rrows("no") = p2str & LTrim(rdisp.Rows(j).Item("mno"))
                    Else
                        ' Footer rows use their own type text, so document 7 shows as "foot-7".
                        rrows("no") = rdisp.Rows(j).Item("type") & "" & LTrim(rdisp.Rows(j).Item("mno"))
                    End If
                    ' nstr, the trimmed document number, is the parameter for the contra-party
                    ' lookups below.
                    nstr = LTrim(rdisp.Rows(j).Item("mno"))

                    If UCase(rdisp.Rows(j).Item("acctype")) = "DR" Then
                        ' Money, voucher, journal and ADL rows (type1 7 to 10) find the other
                        ' party by reading the opposite side of the same document number in its
                        ' detail table. A Dr row looks up the Cr side. Stock documents instead
                        ' take a fixed party row from the branches below.
                        If (trcase <> 11) And (trcase <> 1) And (trcase <> 2) And (trcase <> 3) And (trcase <> 4) And (trcase <> 5) And (trcase <> 6) Then

                            ' OLE DB parameters are positional. The name "@mno" is ignored, and
                            ' the value fills the single "?" in the text.
                            pstr = "select " & fstr & ".pcode,party.pname as p2str from " & fstr & " inner join party on " & fstr & ".pcode = party.pcode where mno =? and acctype = 'Cr'"
                            ' rs receives every Cr line with the same document number in that
                            ' detail table, and only the first one supplies the name.
                            rs.Clear()
                            da = New OleDb.OleDbDataAdapter(pstr, cn1)
                            da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(nstr))
                            da.Fill(rs)
                            da.Dispose()

                        ElseIf (trcase = 11) Then
                            ' Footer documents link parties through partycode. The side looked up
                            ' is the same as the row's own side, not the opposite one.
                            pstr = "select " & fstr & "." & "partycode" & ",party.pname as p2str from " & fstr & "  " _
                                & "inner join party on " & fstr & ".partycode = party.pcode where mno =? and acctype = 'Dr' "

                            rs.Clear()
                            da = New OleDb.OleDbDataAdapter(pstr, cn1)
                            da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(nstr))
                            da.Fill(rs)
                            da.Dispose()

                        ElseIf trcase = 1 Or trcase = 2 Then
                            ' Fixed contra rows: type1 1 and 2 use party 3, type1 5 and 6 use
                            ' party 6, type1 4 uses party 2, and type1 3 uses party 7. The same
                            ' mapping is repeated on the credit side.
                            tstr = "select party.pcode,party.pname as p2str from  party where pcode = 3"
                            rs.Clear()
                            da = New OleDb.OleDbDataAdapter(tstr, cn1)
                            da.Fill(rs)
                            da.Dispose()


                        ElseIf trcase = 5 Or trcase = 6 Then
                            tstr = "select party.pcode,party.pname as p2str from  party where pcode = 6"
                            rs.Clear()
                            da = New OleDb.OleDbDataAdapter(tstr, cn1)
                            da.Fill(rs)
                            da.Dispose()

                        ElseIf trcase = 4 Then
                            tstr = "select party.pcode,party.pname as p2str from  party where pcode = 2"
                            da = New OleDb.OleDbDataAdapter(tstr, cn1)
                            rs.Clear()
                            da.Fill(rs)
                            da.Dispose()
                        ElseIf trcase = 3 Then
                            tstr = "select party.pcode,party.pname as p2str from  party where pcode = 7"
                            da = New OleDb.OleDbDataAdapter(tstr, cn1)
                            rs.Clear()
                            da.Fill(rs)
                            da.Dispose()

                        End If
                        ' When no opposite-side row exists, reading Rows(0) raises an error that
                        ' is skipped, and Particulars stays empty. For sales, transfers out and
                        ' debit notes the amount is added in brackets, e.g. dramount 1500 gives
                        ' "To- <party> (1500.00)".
                        If (trcase = 1) Or (trcase = 2) Or (trcase = 6) Then
                            rrows("Particulars") = "To- " & rs.Rows(0).Item("p2str") & " (" & Format(Val(rdisp.Rows(j).Item("dramount")), "########0.00") & ")"
                        Else
                            ' All other Dr rows read "By <party>" with no amount. The Cr side
                            ' below uses "By- " instead.
                            rrows("Particulars") = "By " & rs.Rows(0).Item("p2str")
                        End If

                        ' DebitAmt is written on every line-item row of a document, but the
                        ' balance moves only on the first row of that document.
                        rrows("DebitAmt") = Format(Val(rdisp.Rows(j).Item("dramount")), "#########0.00")
                        If nstr2 <> oldpcode Then
                            openbal = openbal + Val(rdisp.Rows(j).Item("dramount"))
                            ' tamt sums debit amounts of distinct documents.
                            tamt = tamt + Val(rdisp.Rows(j).Item("dramount"))

                        End If

                    Else

                        ' A row whose acctype is neither DR nor CR, in any case, gets no amount
                        ' and leaves the balance unchanged, but it still gets a Balance text
                        ' below.
                        If UCase(rdisp.Rows(j).Item("acctype")) = "CR" Then

                            If (trcase <> 11) And (trcase <> 1) And (trcase <> 2) And (trcase <> 3) And (trcase <> 4) And (trcase <> 5) And (trcase <> 6) Then
                                ' For a Cr row of a money, voucher, journal or ADL document, the
                                ' contra party is the first Dr line with the same document number.
                                tstr = "select " & fstr & ".pcode,party.pname as p2str from " & fstr & " inner join party on " & fstr & ".pcode = party.pcode where mno =? and acctype = 'Dr' "


                                rs.Clear()
                                da = New OleDb.OleDbDataAdapter(tstr, cn1)
                                da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(nstr))
                                da.Fill(rs)
                                da.Dispose()

                            ElseIf (trcase = 11) Then
                                tstr = "select " & fstr & "." & "partycode" & ",party.pname as p2str from " & fstr _
                                    & " inner join party on " & fstr & ".partycode = party.pcode where mno =? and acctype = 'Cr' "

                                rs.Clear()
                                da = New OleDb.OleDbDataAdapter(tstr, cn1)
                                da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(nstr))
                                da.Fill(rs)
                                da.Dispose()
                            ElseIf trcase = 1 Or trcase = 2 Then
                                tstr = "select party.pcode,party.pname as p2str from  party where pcode = 3"
                                rs.Clear()
                                da = New OleDb.OleDbDataAdapter(tstr, cn1)
                                da.Fill(rs)
                                da.Dispose()

                            ElseIf trcase = 5 Or trcase = 6 Then
                                tstr = "select party.pcode,party.pname as p2str from  party where pcode = 6"
                                rs.Clear()
                                da = New OleDb.OleDbDataAdapter(tstr, cn1)
                                da.Fill(rs)
                                da.Dispose()
                            ElseIf trcase = 4 Then
                                tstr = "select party.pcode,party.pname as p2str from  party where pcode = 2"
                                rs.Clear()
                                da = New OleDb.OleDbDataAdapter(tstr, cn1)
                                da.Fill(rs)
                                da.Dispose()
                            ElseIf trcase = 3 Then
                                tstr = "select party.pcode,party.pname as p2str from  party where pcode = 7"
                                da = New OleDb.OleDbDataAdapter(tstr, cn1)
                                rs.Clear()
                                da.Fill(rs)
                                da.Dispose()

                            End If
                            ' Purchases, transfers in and credit notes add the raw credit amount
                            ' in brackets after the party name.
                            If rs.Rows.Count > 0 Then
                                If (trcase = 4) Or (trcase = 5) Or (trcase = 3) Then
                                    ' Here the amount is appended as stored, unformatted and with
                                    ' no space before the bracket, as in "By- <party>(1180)".
                                    rrows("Particulars") = "By- " & rs.Rows(0).Item("p2str") & "(" & rdisp.Rows(j).Item("cramount") & ")"
                                Else
                                    rrows("Particulars") = "By- " & rs.Rows(0).Item("p2str")
                                End If
                            End If

                            If rdisp.Rows.Count > 0 Then
                                ' CreditAmt is repeated on every line-item row of the document, in
                                ' the same way as DebitAmt on the Dr side.
                                rrows("CreditAmt") = Format(Val(rdisp.Rows(j).Item("cramount")), "########0.00")
                            End If

                            If nstr2 <> oldpcode Then
                                ' tqty sums credit amounts, not quantities. It is written to
                                ' temp3's qty column.
                                tqty = tqty + Val(rdisp.Rows(j).Item("cramount"))
                                ' For example, an opening balance of 1000 Dr followed by a
                                ' purchase with invamt 1180 leaves openbal at -180, which shows as
                                ' "180.00 Cr.".
                                openbal = openbal - Val(rdisp.Rows(j).Item("cramount"))

                            End If

                        End If

                    End If
                    ' In the running balance a zero shows as "0.00 Cr.", while the opening row
                    ' shows zero as Dr.
                    If openbal > 0 Then
                        rrows("Balance") = Format(Val(openbal), "########0.00") & " Dr."
                    Else
                        rrows("Balance") = Format(Val(openbal * -1), "########0.00") & " Cr."
                    End If
                    ' Footer rows get no narration.
                    If trcase <> 11 Then
                        rrows("Naration") = rdisp.Rows(j).Item("narration")
                    End If
                Else
                    ' A row that does not belong to the current account still becomes an rs3 row,
                    ' carrying only its narration.
                    rrows("Naration") = rdisp.Rows(j).Item("narration")
                End If

                ' The payment mode and its details are set only on the first row of a document.
                ' Later line-item rows leave MOP and DD/CHDetails empty.
                If nstr2 <> oldpcode Then
                    mopstr = ""
                    mopbank = ""
                    ' The mode codes are C, H, D, E and R. An empty or other code leaves MOP blank
                    ' and the detail text empty.
                    If rdisp.Rows(j).Item("mop").ToString = "C" Then
                        mopstr = "MOP : CASH" & ", "
                        mopbank = "CASH"

                    ElseIf rdisp.Rows(j).Item("mop").ToString = "H" Then
                        mopstr = "MOP : CHEQUE" & ", "
                        mopbank = "CHEQUE"

                    ElseIf rdisp.Rows(j).Item("mop").ToString = "D" Then
                        mopstr = "MOP : D.DRAFT" & ", "
                        mopbank = "DRAFT"
                    ElseIf rdisp.Rows(j).Item("mop").ToString = "E" Then
                        mopstr = "MOP : ECS" & ", "
                        mopbank = "ECS"

                    ElseIf rdisp.Rows(j).Item("mop").ToString = "R" Then
                        mopstr = "MOP : CARD" & ", "
                        mopbank = "CARD"
                    End If

                    ' MOP takes the short label, which is later copied into temp3's AccName.
                    rrows("MOP") = mopbank

                    ' The detail text is added only when there is a number and a date. For
                    ' example: "MOP : CHEQUE, No. 123 Dt.<mopdate>, <payee>, <bank>".
                    If rdisp.Rows(j).Item("mopno").ToString <> "" And (Not IsDBNull(rdisp.Rows(j).Item("mopDATE"))) Then
                        mopstr = mopstr & "No. " & rdisp.Rows(j).Item("mopno") & " Dt." & rdisp.Rows(j).Item("mopdate") & ", " & LTrim(RTrim(rdisp.Rows(j).Item("moppay"))) & ", " & LTrim(RTrim(rdisp.Rows(j).Item("mopbank")))

                    End If
                    rrows("DD/CHDetails") = mopstr
                End If

                ' Adjustments are listed once per document. Each matching query adds to adjcnt.
                ' For example, a purchase settled by vouchers 12 (500) and 13 (200) gives
                ' "(VHR/12, Amt.500,13, Amt.200,)". Str puts a leading space before positive
                ' numbers, which LTrim removes.
                If nstr2 <> oldpcode Then
                    ' adjcnt and adjstr start afresh for each new document. The queries below look
                    ' up adjustvalue by the document number, matching it as fromno when the
                    ' document is the source and as tono when it is the target.
                    adjcnt = 0
                    adjstr = "("
                    ' Here the purchase is the target (tono), so the sources (fromno) are listed.
                    ' Only one "VHR/" or "JRL/" prefix is written before each group.
                    If rdisp.Rows(j).Item("type") = "PUR-" Then
                        tstr = "select adjustvalue.* from adjustvalue where type = 4 and totype = 'Purchase' and tono =?"

                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            adjstr = adjstr & "VHR/"

                            adjcnt = adjcnt + 1
                            k = 0

                            While k <= rs1.Rows.Count - 1
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        ' Type 21 rows are journal settlements of the purchase and are grouped
                        ' after a single JRL/ prefix.
                        tstr = "select adjustvalue.* from adjustvalue where type = 21 and totype = 'Purchase' and tono =?"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            adjstr = adjstr & "JRL/"

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                    End If

                    ' A receipt is the source (fromno), so the documents it settles (tono) are
                    ' listed, each with its own kind prefix. The single-value "in(?)" works as an
                    ' equality match.
                    If rdisp.Rows(j).Item("type") = "MRT-" Then
                        adjstr = "("
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 15 ) " _
                        & "and totype = 'Distribution' and fromno in(?)"

                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()

                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                ' Within the receipt's groups the prefix is written before every
                                ' entry, unlike the purchase groups. For example, two
                                ' distributions give "(SALE/31, Amt.400,SALE/32, Amt.100,)".
                                If rs1.Rows(k).Item("type") = 15 Then
                                    adjstr = adjstr & "SALE/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While

                        End If

                        rs1.Clear()
                        ' Opening balances settled by the receipt are prefixed OPS/, and transfers
                        ' out take the toutreportword label.
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 15 ) " _
                      & "and totype = 'Opening' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()

                        If rs1.Rows.Count > 0 Then
                            k = 0

                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 15 Then
                                    adjstr = adjstr & "OPS/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 15 ) " _
                   & "and totype = 'TransferOut' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 15 Then
                                    ' The prefix for transfer-out targets comes from the PARAMETER
                                    ' table's toutreportword, not from a fixed text.
                                    adjstr = adjstr + Param.Rows(0)("toutreportword") + "/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                        ' This group reverses the roles. Type 11 rows whose tono is the receipt
                        ' are listed by their fromno with the SALE/ prefix.
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 11)  " _
                           & "and tono in(?)"

                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 11 Then
                                    adjstr = adjstr & "SALE/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                    ElseIf rdisp.Rows(j).Item("type") = "VHR-" Then
                        ' A voucher is the source of type 4 rows, and the targets are listed by
                        ' kind. Purchases show PUR/, transfers in the tinreportword label,
                        ' journals JRL/ and opening purchase balances OPUR/.
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 4 ) " _
                        & "and totype = 'Purchase' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 4 Then
                                    adjstr = adjstr & "PUR/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 4 ) " _
                       & "and totype = 'TransferIn' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 4 Then
                                    adjstr = adjstr + Param.Rows(0)("tinreportword") + "/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 4 ) " _
                    & "and totype = 'Journal' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 4 Then
                                    adjstr = adjstr & "JRL/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 4 ) " _
                    & "and totype = 'Opening' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 4 Then
                                    adjstr = adjstr & "OPUR/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                    ElseIf rdisp.Rows(j).Item("type") = "JRL-" Then
                        ' A journal is the source of type 21 rows: purchases show PUR/, transfers
                        ' in tinreportword, OpeningCR OCR/, credit notes CDT/ and journals JRL/.
                        ' It is also the source of type 20 rows: distributions show SALE/,
                        ' openings O-Dist/ and transfers out toutreportword. The groups are
                        ' appended in that order.
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 21 ) " _
                    & "and totype = 'Purchase' and fromno in(?)"

                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 21 Then
                                    adjstr = adjstr & "PUR/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 21 ) " _
                    & "and totype = 'TransferIn' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 21 Then
                                    adjstr = adjstr + Param.Rows(0)("tinreportword") + "/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 21 ) " _
                    & "and totype = 'OpeningCR' and fromno in(?)"
                        rs1.Clear()

                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 21 Then
                                    adjstr = adjstr & "OCR/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 21 ) " _
                   & "and totype = 'CreditNote' and fromno in (?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 21 Then
                                    adjstr = adjstr & "CDT/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 21 ) " _
                    & "and totype = 'Journal' and fromno in (?)"
                        rs1.Clear()

                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 21 Then
                                    adjstr = adjstr & "JRL/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 20 ) " _
                         & "and totype = 'Distribution' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 20 Then
                                    adjstr = adjstr & "SALE/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where type = 20  " _
                        & "and totype = 'Opening' and fromno in (?)"
                        rs1.Clear()

                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 20 Then
                                    adjstr = adjstr & "O-Dist/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 20 ) " _
                       & "and totype = 'TransferOut' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then

                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 20 Then
                                    adjstr = adjstr + Param.Rows(0)("toutreportword") + "/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()

                        ' The last journal group runs the other way and looks for type 4 rows with
                        ' totype Journal whose tono is this journal, each prefixed VHR/. Only
                        ' tono, amount, type and totype are selected.
                        tstr = "select tono,amount,type,totype from  adjustvalue where (type = 4)  and totype = 'Journal' and tono in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 4 Then
                                    adjstr = adjstr & "VHR/"
                                End If

                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                    ElseIf rdisp.Rows(j).Item("type") = "TIN-" Then
                        ' A transfer in is listed as the target of type 4 and type 21 rows whose
                        ' totype is 'Purchase'. As for purchases, one VHR/ or JRL/ prefix is
                        ' written per group.
                        tstr = "select adjustvalue.* from  adjustvalue where type = 4 and totype = 'Purchase' and tono in(?)"

                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjstr = adjstr & "VHR/"
                            adjcnt = adjcnt + 1

                            While k <= rs1.Rows.Count - 1
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        tstr = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'Purchase' and tono in(?)"

                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjstr = adjstr & "JRL/"
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                    ElseIf rdisp.Rows(j).Item("type") = "SALE-" Then
                        ' For a sale as source, type 1 rows show OCR/ when totype is 'Credit' and
                        ' CDT/ otherwise, and type 11 rows show MRT/. No totype filter applies to
                        ' this query.
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 1 or type = 11) and fromno in(?)"
                        adjstr = "("
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 1 Then
                                    If rs1.Rows(k).Item("totype") = "Credit" Then
                                        adjstr = adjstr & "OCR/"
                                    Else
                                        adjstr = adjstr & "CDT/"
                                    End If
                                ElseIf rs1.Rows(k).Item("type") = 11 Then
                                    adjstr = adjstr & "MRT/"
                                End If
                                ' tono is passed through Str here, so it is read as a number.
                                adjstr = adjstr & LTrim(RTrim(Str(rs1.Rows(k).Item("tono")))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        ' For a sale as the target of a distribution, type 3 rows show CDT/, type
                        ' 15 rows MRT/ and type 20 rows JRL/. Each is listed by its fromno.
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 3 or type = 20 or type = 15) " _
                        & "and totype = 'Distribution' and tono in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 3 Then
                                    adjstr = adjstr + "CDT/"
                                ElseIf rs1.Rows(k).Item("type") = 15 Then
                                    adjstr = adjstr + "MRT/"
                                ElseIf rs1.Rows(k).Item("type") = 20 Then
                                    adjstr = adjstr + "JRL/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                    ElseIf rdisp.Rows(j).Item("type") = "TOUT-" Then
                        adjstr = "("
                        ' A transfer out lists the type 1 rows whose tono is its number, each with
                        ' SALE/ and the fromno.
                        tstr = "select adjustvalue.* from  adjustvalue where type = 1 and tono in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 1 Then
                                    adjstr = adjstr & "SALE/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                    ElseIf rdisp.Rows(j).Item("type") = "CDT-" Then
                        ' A credit note lists the type 21 CreditNote rows aimed at it, each with
                        ' JRL/ and the fromno.
                        tstr = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'CreditNote' and tono in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 21 Then
                                    adjstr = adjstr & "JRL/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("fromno"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If
                        rs1.Clear()
                    ElseIf rdisp.Rows(j).Item("type") = "DBT-" Then
                        ' A debit note is the source of type 3 rows, and distributions show SALE/.
                        ' The two blocks after this chain add transfers out with the
                        ' toutreportword label and openings with O-Dist/.
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 3) " _
                        & "and totype = 'Distribution' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 3 Then
                                    adjstr = adjstr & "SALE/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                        rs1.Clear()
                    End If
                    If rdisp.Rows(j).Item("type") = "DBT-" Then
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 3) " _
                        & "and totype = 'TransferOut' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 3 Then
                                    adjstr = adjstr + Param.Rows(0)("toutreportword") + "/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","
                                k = k + 1
                            End While
                        End If

                    End If
                    If rdisp.Rows(j).Item("type") = "DBT-" Then
                        rs1.Clear()
                        tstr = "select adjustvalue.* from  adjustvalue where (type = 3) " _
                        & "and totype = 'Opening' and fromno in(?)"
                        rs1.Clear()
                        da = New OleDb.OleDbDataAdapter(tstr, cn1)
                        da.SelectCommand.Parameters.AddWithValue("@mno", LTrim(rdisp.Rows(j).Item("Mno")))
                        da.Fill(rs1)
                        da.Dispose()
                        If rs1.Rows.Count > 0 Then
                            k = 0
                            adjcnt = adjcnt + 1
                            While k <= rs1.Rows.Count - 1
                                If rs1.Rows(k).Item("type") = 3 Then
                                    adjstr = adjstr & "O-Dist/"
                                End If
                                adjstr = adjstr & LTrim(RTrim(rs1.Rows(k).Item("tono"))) & ", Amt." & LTrim(RTrim(Str(rs1.Rows(k).Item("amount")))) & ","

                                k = k + 1
                            End While
                        End If
                    End If

                    ' With no match, the opening "(" is discarded and Adjustment stays empty.
                    If adjcnt > 0 Then
                        adjstr = adjstr & ")"
                        rrows("Adjustment") = adjstr
                    End If
                End If

                ' The key is stored after each row so the next row can tell whether it continues
                ' the same document.
                oldpcode = rdisp.Rows(j).Item("type") & LTrim(RTrim(rdisp.Rows(j).Item("mno")))


                ' Every union row, whether it matches the account or not, adds one row to rs3 in
                ' order.
                rs3.Rows.Add(rrows)

                rs.Dispose()
                ' Here rst only counts rows, and it is reused as the loop variable of the copy
                ' below.
                rst = rst + 1
                j = j + 1

            End While

            ' The command builder derives its INSERT from "select * from temp3", so every column
            ' name assigned below must exist in temp3.
            Dim rs159 As New DataTable
            Dim da11 As OleDb.OleDbDataAdapter
            ' Filling loads the rows that earlier accounts of this call already put in temp3. They
            ' are marked unchanged, so the Update after the copy inserts only the rows added for
            ' this account.
            da11 = New OleDb.OleDbDataAdapter("select * from temp3", cn1)
            Dim cb As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(da11)
            da11.Fill(rs159)
            Dim newrrows As DataRow
            ' Starting at hdr skips the name and opening-balance rows when they were added. Those
            ' values are instead copied onto every row through pname and curbal.
            For rst = hdr To rs3.Rows.Count - 1
                newrrows = rs159.NewRow
                ' Ledger columns map to temp3's generic columns. No goes to AdjBillno, and
                ' Particulars, product, narration, adjustment and payment details go to string1 to
                ' string5. The date, amounts, balance and line-item figures go to the AdjBill,
                ' AdjAmt, AdjBalance and double1 to double5 columns.
                newrrows("AdjBillno") = rs3.Rows(rst)("no").ToString
                newrrows("string1") = rs3.Rows(rst)("Particulars").ToString
                newrrows("string2") = rs3.Rows(rst)("product").ToString
                newrrows("string3") = rs3.Rows(rst)("Naration").ToString
                newrrows("string4") = rs3.Rows(rst)("Adjustment").ToString
                newrrows("string5") = rs3.Rows(rst)("DD/CHDetails").ToString
                newrrows("AdjBillDate") = rs3.Rows(rst)("date")
                ' DebitAmt and CreditAmt carry the formatted text, or DBNull on rows where no
                ' amount was set. Product figures left blank above arrive as DBNull in the same
                ' way.
                newrrows("AdjBillGross") = rs3.Rows(rst)("DebitAmt")
                newrrows("AdjAmt") = rs3.Rows(rst)("CreditAmt")
                ' AdjBalance keeps the Dr./Cr. text, not a signed number.
                newrrows("AdjBalance") = rs3.Rows(rst)("Balance").ToString
                newrrows("double1") = rs3.Rows(rst)("qty")
                newrrows("double2") = rs3.Rows(rst)("rate")
                newrrows("double3") = rs3.Rows(rst)("mrp")
                newrrows("double4") = rs3.Rows(rst)("amount")
                newrrows("double5") = rs3.Rows(rst)("netamount")
                ' Every row repeats the account name and, when added, the opening balance from rs3
                ' row 1.
                newrrows("pname") = Moname(i)
                If hdr = 2 Then newrrows("curbal") = rs3.Rows(1)("Balance")
                ' The rate column holds the row's position in rs3, not a price.
                newrrows("rate") = rst
                ' tqty and tamt are reset for each account, so each account's rows carry that
                ' account's totals.
                newrrows("qty") = tqty
                newrrows("amount") = tamt
                ' pcode is the numeric account code from Val, so the rows of one account can be
                ' picked out in temp3.
                newrrows("pcode") = prodcode
                ' AccName receives the payment-mode label, such as CHEQUE. That label was set only
                ' on the first row of each document.
                newrrows("AccName") = rs3.Rows(rst)("MOP")

                rs159.Rows.Add(newrrows)
            Next


            ' Inserts the rows added for this account. temp3 was emptied once before the loop, so
            ' rows from every account in this call accumulate there.
            da11.Update(rs159)

        Next

        ' Closes the party-selection form through Sk_ModCusparty once every account has been
        ' written.
        Sk_ModCusparty.SK_FrmCusparty.Close()
        ' cn1 is closed only here, after the loop over all accounts.
        cn1.Close()
        ' The return value is the same heading text as mhead.
        Return "Ledger - " & pname & " From : " & cdt1 & " To " & cdt2
    End Function


End Class
