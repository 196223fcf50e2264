Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Appends a ledger for party PC to myform.MSHFlexGrid1 after any rows already there: an
    ''' opening-balance row, one row per entry, then a totals row. It returns the grid's final row
    ''' count, so the caller can keep appending below it.
    ''' </summary>
    Function LedgerWithP(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal invdt As Integer, ByVal constring As String, Optional ByVal CRow As Long = 0) As Object

        ' Any runtime error is swallowed and execution resumes at the next statement. A failed
        ' query leaves its recordset closed, and the reads after it fail silently, so the report
        ' still completes with blank or stale cells instead of stopping.
        On Error Resume Next
        Dim ps As New clsPmsErrorLog
        Dim tmpconn As New ADODB.Connection
        ' A separate connection is opened from constring for this call and closed at the end only
        ' if it is still open. The helper calls below (ReturnBalance_p and the two summary
        ' functions) are handed constring rather than this connection, so they connect on their
        ' own.
        tmpconn.Open(constring)

        Dim opsql As String
        Dim sno As String
        Dim sql2 As String
        Dim sql3 As String
        Dim sql4 As String
        Dim sql5 As String
        Dim sql6 As String
        Dim sql7 As String
        Dim sql8 As String
        Dim sql9 As String
        Dim sql10 As String
        Dim sql11 As String
        Dim sql12 As String
        Dim sql13 As String
        Dim Opno As String
        Dim rowss As Integer
        ' r1 is local and starts at zero, so when the caller appends several parties to the same
        ' grid, each party's entries are numbered again from 1.
        Dim r1 As Integer
        ' oprow is the grid row index being written. It is set from the grid's Rows count before
        ' each write, so it always addresses a row that already exists.
        Dim oprow As Integer
        Dim dramt As String
        Dim cramt As String
        Dim month As String
        Dim amt As Object
        ' totdr and totcr are locals that start at zero, so each call totals only its own party's
        ' rows even when several parties share one grid.
        Dim totdr As Double
        Dim totcr As Double
        Dim opdr As Double
        Dim opcr As Double
        Dim tmprow1 As String
        Dim tmprow2 As String
        Dim tmprow3 As String
        Dim tmprow4 As String
        Dim tmpcode As String
        Dim tmptype As Object
        Dim opbal As Double
        Dim rs As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim pstr(10) As String
        Dim rs3 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rspara As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rs14 As New ADODB.Recordset
        Dim rs15 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim rsvoucher As New ADODB.Recordset
        Dim rsjournal As New ADODB.Recordset
        Dim rsplatform As New ADODB.Recordset
        Dim ostr As String
        Dim strsql As String
        ' openbalance is the running balance. It is seeded from ReturnBalance_p, moved by each Dr
        ' or Cr row in union order, and its final value becomes the closing balance on the totals
        ' row.
        Dim openbalance As Double
        Dim tmpsinv As String
        Dim tmpbccode As String
        Dim tmpsino As Object
        Dim opbalamt As Double
        Dim bccode As String
        Dim rowindex As Integer
        Dim invdate As Object
        ' All five names on this line are Double, because As applies to the whole list. Only
        ' closebal and amt1stg are used as accumulators further down.
        Dim amt1stg, amt2stg, closebal, curbal, cutcomamt As Double
        Dim res1, res2, res3, res4, res5 As String
        Dim rowselected As Integer
        Dim detrow As Object
        Dim dtdet As String
        Dim invdetail As String
        Dim addstr As String
        Dim srno As Integer
        Dim adjsql As String
        Dim pnostr As String

        ' invdt only changes which date is shown as mdate for purchases and transfer-ins. The
        ' WHERE clauses of sql11 and sql12 still filter on sdate. Because the result is ordered by
        ' mdate, this choice also moves these rows within the ledger.
        If invdt = 1 Then
            ' The column names end in a space because they are spliced directly before " as mdate"
            ' in sql11 and sql12. For example, "purchase.invdate " & " as mdate" gives
            ' "purchase.invdate  as mdate".
            tmptype = "purchase.invdate "
            invdate = "transferin.invdate "
        Else
            tmptype = "purchase.sdate "
            invdate = "transferin.sdate "
        End If

        ' rsvoucher must stay open for the whole loop, because the adjustment text reads
        ' toutreportword and tinreportword from it. It is closed only after the totals row is
        ' written.
        strsql = "SELECT * FROM Parameter"
        rsvoucher = Nothing
        rsvoucher = New ADODB.Recordset
        ' A static cursor gives a usable RecordCount, and every recordset in this method is opened
        ' the same way. The RecordCount > 0 tests before MoveFirst depend on that.
        rsvoucher.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        strsql = "SELECT * FROM Party"
        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ostr = " "

        ' PC is spliced into the IN list with no quotes, so pcode is compared as a number. A code
        ' of 42 gives "in(42)".
        strsql = "select party.accounttype as accounttype from party where party.pcode in(" & PC & ")"
        rspara = Nothing
        rspara = New ADODB.Recordset
        rspara.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        rowselected = rspara.RecordCount

        ' This value seeds the running balance carried through every row. A positive value means
        ' Dr and a negative value means Cr.
        openbalance = ReturnBalance_p(PC, p_dt11, Nothing, constring)
        rowindex = 0

        ' The grid is made visible before filling, so the rows are added to a shown control.
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        ' The queries add their own # delimiters around the dates, so any # already in the
        ' incoming strings is removed first to avoid doubling it.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' All twelve SELECTs must return the same fourteen columns in the same order, or the UNION
        ' fails. The literal in the type column identifies the source table and drives every
        ' branch in the loop below. Document tables fix acctype as 'Dr' or 'Cr'; the detail tables
        ' (types 6 to 10) supply their own.
        strsql = "SELECT 'Dr' as acctype, '1'as type, sale.invno AS sno, " & _
        "sale.invdate AS mdate, " & _
        "sale.gross AS dramt, " & _
            "' ' AS cramt, sale.remarks as remarks ,' ' as dddetail , ' ' as details , sale.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
        " FROM (sale LEFT JOIN party ON party.pcode= sale.pcode) where sale.invdate between # " & _
        p_Dt1 & " # and # " & p_Dt2 & "# and sale.pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & ""

        ' Each branch turns PC into text with Val and then LTrim. A code of 42 is spliced as 42
        ' with no quotes, so every pcode column here is compared numerically.
        sql2 = "SELECT 'Dr' as acctype,'2'as type, wholesale.invno AS sno, " & _
            "wholesale.invdate AS mdate, " & _
            "wholesale.gross AS dramt, " & _
            "' ' AS cramt, wholesale.remarks as remarks ,' ' as dddetail , ' ' as details , wholesale.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
            " FROM wholesale LEFT JOIN party ON party.pcode= wholesale.pcode" & _
            " where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "" & _
            "# and wholesale.pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " "

        ' Credit notes are listed only when postinginaccount is true. Sales, wholesale entries,
        ' purchases and the detail tables of types 6 to 10 have no such filter, while debit notes,
        ' transfer-outs and transfer-ins do.
        sql3 = "select 'Cr' as acctype, '3'as type, credit.creditno as sno, credit.creditdate as mdate," & _
        "' ' as dramt, credit.gross as cramt," & _
        " credit.remarks as remarks ,' ' as dddetail , ' ' as details , credit.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
        " from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "" & _
        "# and pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " and postinginaccount = true "

        ' A debit note is placed on the Dr side, the same as a sale. Its number and date come from
        ' columns named creditno and creditdate in the debit table.
        sql4 = "SELECT 'Dr' as acctype, '4'as type, debit.creditno AS sno, " & _
            "debit.creditdate AS mdate, " & _
            "debit.gross AS dramt, " & _
            "' ' AS cramt, debit.remarks AS remarks ," & _
            "' ' as dddetail , ' ' as details ,debit.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
        "  from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "" & _
        "# and postinginaccount = true and pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " "

        ' Transfer-outs are Dr entries. Because their type is text "5", they sort after types 1,
        ' 10, 11, 12, 2, 3 and 4 on the same date.
        sql5 = "SELECT 'Dr' as acctype,'5'as type, transferout.invno AS sno, " & _
            "transferout.invdate AS mdate, " & _
            "transferout.gross AS dramt, " & _
            "' ' AS cramt, transferout.remarks ,' ' as dddetail , ' ' as details , transferout.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
        " from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "" & _
        "# and postinginaccount = true and pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " "

        ' The detail line supplies its own acctype, amounts and date. The LEFT JOIN pulls
        ' narration and the payment fields from the header with the same mno. A detail line with
        ' no matching header is still listed, with those header columns null.
        sql6 = "select moneydetail.acctype as acctype,'6' as type,moneydetail.mno as sno ,moneydetail.mdate as mdate ,moneydetail.dramount as dramt ,moneydetail.cramount as cramt ,money.narration as remarks, ' ' as dddetail , ' ' as details,moneydetail.pcode as pcode ,money.mopno as mopno,money.mopdate as mopdate," & _
        " money.moppay as moppay, money.mopbank as mopbank " & _
        " from  (moneydetail left join [money] on money.mno=moneydetail.mno)where moneydetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "" & _
        "# and moneydetail.pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " "

        ' The IN list holds one code, so it acts the same as an equality test on pcode.
        sql7 = "select voucherdetail.acctype as acctype,'7' as type, voucherdetail.mno as sno, voucherdetail.mdate as mdate," & _
        "voucherdetail.dramount as dramt, voucherdetail.cramount as cramt ," & _
        " voucher.narration as remarks, ' ' as dddetail , ' ' as details , voucherdetail.pcode as pcode,voucher.mopno as mopno, voucher.mopdate as mopdate, voucher.moppay as moppay ,voucher.mopbank as mopbank" & _
        " from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno)" & _
        " where voucherdetail.pcode in( " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & ") " & _
        " and voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#  "

        ' journaldetail.pcode has no alias here, but a UNION takes its column names from the first
        ' SELECT, so this value still lands in the pcode column.
        sql8 = "select journaldetail.acctype as acctype ,'8' as type, journaldetail.mno as sno,journaldetail.mdate as mdate," & _
        " journaldetail.dramount as dramt , journaldetail.cramount as cramt," & _
        "journal.narration as remarks,' ' as dddetail , ' ' as details,journaldetail.pcode,journal.mopno as mopno, journal.mopdate as mopdate, journal.moppay as moppay,journal.mopbank as mopbank " & _
        " from  (journaldetail left join journal on journaldetail.mno=journal.mno)" & _
        " where   journaldetail.pcode in ( " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & ")" & _
        " and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "

        ' Footer rows have no header table. Their remarks come from the detail line itself, and
        ' all four payment columns are literal blanks.
        sql9 = "select footerdetail.acctype as acctype,'9'as type,footerdetail.mno as sno,footerdetail.mdate as mdate," & _
        " footerdetail.dramount as dramt, footerdetail.cramount as cramt," & _
        " footerdetail.remarks as remarks,' ' as dddetail , ' ' as details, footerdetail.pcode as pcode , '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
        " from  footerdetail  where pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " and " & _
        " mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "

        ' Like the journal branch, the detail supplies the amounts and side, and the header with
        ' the same mno supplies narration and payment fields through a LEFT JOIN.
        sql10 = "select mjournaldetail.acctype as acctype,'10' as type, mjournaldetail.mno as sno," & _
        " mjournaldetail.mdate as mdate,mjournaldetail.dramount as dramt,mjournaldetail.cramount as cramt," & _
        " mjournal.narration as remarks ,' ' as dddetail , ' ' as details,mjournaldetail.pcode as pcode,mjournal.mopno as mopno,mjournal.mopdate as mopdate, mjournal.moppay as moppay, mjournal.mopbank as mopbank  " & _
        " from  (mjournaldetail left join mjournal on mjournal.mno=mjournaldetail.mno)" & _
        " where mjournaldetail.pcode in ( " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & ")" & _
        " and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "

        ' Purchases have no postinginaccount filter, while transfer-ins below do. The date shown
        ' comes from tmptype, but the period test always uses sdate.
        sql11 = "select 'Cr' as acctype, '11'as type ,purchase.sno as sno," & _
           "" & tmptype & " as mdate," & _
           "' ' as dramt, purchase.gross as cramt," & _
           " purchase.remarks as remarks,' ' as dddetail , ' ' as details,purchase.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
           " from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "" & _
        "# and pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " "

        ' As with purchases, the displayed date depends on invdt while the period filter stays on
        ' sdate. A transfer-in whose invdate lies outside the period can still appear, and it
        ' shows that outside date.
        sql12 = "select 'Cr' as acctype,'12' as type , transferin.sno as sno," & _
            "" & invdate & " as mdate," & _
            "' ' as dramt, transferin.gross as cramt," & _
            " transferin.remarks as remarks,' ' as dddetail , ' ' as details,transferin.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank " & _
            " from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "" & _
        "# and postinginaccount = true and pcode = " & Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.Val(PC)) & " "

        ' The type column is text, so the order on one date is '1', '10', '11', '12', '2', '3' and
        ' so on. Journals and purchases therefore come before wholesale rows on the same day. The
        ' running balance follows this order, so the intermediate balances depend on it.
        strsql = strsql & " UNION " & sql2 & " UNION " & sql3 _
        & " UNION " & sql4 _
        & " UNION " & sql5 & " UNION " & sql6 & _
        " UNION " & sql7 & " UNION " & sql8 & _
        " UNION " & sql9 & " UNION " & sql10 & _
        " UNION " & sql11 & " UNION " & sql12 & "order by mdate,type, sno"

        rs = Nothing
        rs = New ADODB.Recordset
        ' rs holds the merged ledger in display order, and every grid row in the loop comes from
        ' one record of it. If the query fails, RecordCount is not usable, the loop reads fail
        ' silently, and only the opening and totals rows are left.
        rs.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        rowss = rs.RecordCount
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        ' sql12 is reused here only after the union string has been built from it, so overwriting
        ' it does not affect the ledger query.
        sql12 = "select * from parameter"
        rsplatform = Nothing
        rsplatform = New ADODB.Recordset
        ' The report words used as column 3 prefixes (sale, transfer-out, purchase and
        ' transfer-in) are read from the current row of this Parameter recordset, that is, its
        ' first row.
        rsplatform.Open(sql12, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' The form caption is set on every call, so appending several parties leaves the caption
        ' "LEDGER".
        myform.Text = "LEDGER"

        Dim openingdate As Date = cdt1
        opdr = 0
        ' The opening row is added after whatever the grid already holds. Column 2 carries the
        ' label and column 8 the amount with its Dr/Cr suffix. Example: -1250.5 is shown as
        ' "1250.50 Cr.".
        oprow = myform.MSHFlexGrid1.Rows
        ' Rows is raised by one, so the new opening row's index is the old count. A grid holding
        ' rows 0 to 4 gets oprow 5 and Rows becomes 6.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.row = oprow
        ' Row and Col are set first because CellFontBold acts on the current cell. TextMatrix
        ' writes by index and does not need the current cell.
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.TextMatrix(oprow, 2) = "OP BALANCE :"
        myform.MSHFlexGrid1.row = oprow
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellfontbold = True
        If openbalance >= 0 Then
            ' Val of a Double returns the same number, so the format string alone gives two
            ' decimals with no thousands separators. For example, 1000 becomes "1000.00 Dr.".
            myform.MSHFlexGrid1.TextMatrix(oprow, 8) = Format(Microsoft.VisualBasic.Val(openbalance), "########0.00") + " Dr."
        ElseIf openbalance < 0 Then
            myform.MSHFlexGrid1.TextMatrix(oprow, 8) = Format(Microsoft.VisualBasic.Val(openbalance * -1), "########0.00") + " Cr."
        End If


        ' The second assignment is the one that counts. oprow becomes the current row count, which
        ' is the index the first entry row will occupy once the loop adds a row.
        oprow = oprow + 1
        oprow = myform.MSHFlexGrid1.Rows


        tmprow1 = " "
        tmprow4 = " "
        If rs.RecordCount > 0 Then
            ' Rewinding again makes sure the loop begins at the first ledger record.
            rs.MoveFirst()
        End If
        Dim remselected As String
        ' Grid columns per entry: 0 serial, 1 date, 2 To/By party, 3 reference, 4 to 6 invoice
        ' summary text, 7 debit, 8 credit, 9 running balance, 10 remarks, 11 adjustment
        ' references, 12 payment details.
        Do While Not rs.EOF
            ' opno is cleared for every entry. remselected, invdetail and dtdet are cleared after
            ' they are written. Types that make no summary call (6 to 10 and 12) therefore leave
            ' columns 4 to 6 empty.
            opno = ""
            ' addstr is cleared for every entry. Types 6, 1 and 2 start it with "(" before adding
            ' references.
            addstr = ""
            ' For document types, detrow is a fixed party code, and that party's name becomes the
            ' To/By text. For types 6 to 10 it holds the voucher number (sno), which is used to
            ' find the opposite-side detail line of the same voucher.
            detrow = 3

            ' The type is compared as text, so "1" and "10" are separate cases and a type 10 row
            ' never enters the sale branch.
            If rs.Fields("type").Value = "1" Then
                tmprow1 = "party"
                tmprow2 = "[Money]"
                ' The prefix is the Parameter word followed by a hyphen. If saleReportWord held
                ' INV, a sale numbered 12 would show as INV-12 in column 3.
                tmprow4 = rsplatform.Fields("saleReportWord").Value & "-"
                detrow = 3
                ' The same sno and table name are passed with selectors 1 to 4. The four results
                ' fill columns 4, 5 and 6 and dtdet, in that order.
                opno = Nk_InvSummaryAsString(rs.Fields("sno").Value, 1, "sale", Nothing, constring)
                remselected = Nk_InvSummaryAsString(rs.Fields("sno").Value, 2, "sale", Nothing, constring)
                invdetail = Nk_InvSummaryAsString(rs.Fields("sno").Value, 3, "sale", Nothing, constring)
                dtdet = Nk_InvSummaryAsString(rs.Fields("sno").Value, 4, "sale", Nothing, constring)
            ElseIf rs.Fields("type").Value = "2" Then
                tmprow1 = "party"
                detrow = 3
                ' Wholesale rows make a single summary call that fills only opno. remselected,
                ' invdetail and dtdet keep the empty values set after the previous row, so columns
                ' 5 and 6 stay blank for them.
                opno = Sk_InvSummaryAsString_p(rs.Fields("sno").Value, "sale", Nothing, constring)
                tmprow4 = rsplatform.Fields("saleReportWord").Value & "-"
            ElseIf rs.Fields("type").Value = "3" Then
                tmprow1 = "party"
                tmprow4 = "CDT-"
                ' The fixed codes used for the counterpart name are 3 for sales, wholesale and
                ' transfer-outs, 7 for credit notes, 6 for debit notes, and 2 for purchases and
                ' transfer-ins. The To/By text for these rows is that party's pname, not the party
                ' being reported.
                detrow = 7
                opno = Nk_InvSummaryAsString(rs.Fields("sno").Value, 1, "credit", Nothing, constring)
                remselected = Nk_InvSummaryAsString(rs.Fields("sno").Value, 2, "credit", Nothing, constring)
                invdetail = Nk_InvSummaryAsString(rs.Fields("sno").Value, 3, "credit", Nothing, constring)
                dtdet = Nk_InvSummaryAsString(rs.Fields("sno").Value, 4, "credit", Nothing, constring)
            ElseIf rs.Fields("type").Value = "4" Then
                tmprow1 = "party"
                tmprow2 = ""
                tmprow4 = "DBT-"
                detrow = 6
                opno = Nk_InvSummaryAsString(rs.Fields("sno").Value, 1, "debit", Nothing, constring)
                remselected = Nk_InvSummaryAsString(rs.Fields("sno").Value, 2, "debit", Nothing, constring)
                invdetail = Nk_InvSummaryAsString(rs.Fields("sno").Value, 3, "debit", Nothing, constring)
                dtdet = Nk_InvSummaryAsString(rs.Fields("sno").Value, 4, "debit", Nothing, constring)
            ElseIf rs.Fields("type").Value = "5" Then
                tmprow4 = rsplatform.Fields("toutreportword").Value & "-"
                tmprow1 = "party"
                detrow = 3
                opno = Nk_InvSummaryAsString(rs.Fields("sno").Value, 1, "transferout", Nothing, constring)
                remselected = Nk_InvSummaryAsString(rs.Fields("sno").Value, 2, "transferout", Nothing, constring)
                invdetail = Nk_InvSummaryAsString(rs.Fields("sno").Value, 3, "transferout", Nothing, constring)
                dtdet = Nk_InvSummaryAsString(rs.Fields("sno").Value, 4, "transferout", Nothing, constring)
            ElseIf rs.Fields("type").Value = "6" Then
                tmprow1 = "moneydetail"
                tmprow4 = "MRT-"
                ' For detail types the voucher number itself is kept. Later it is trimmed, has its
                ' single quotes doubled, and is compared as a quoted mno literal to find the
                ' opposite-side line.
                detrow = rs.Fields("sno").Value
            ElseIf rs.Fields("type").Value = "7" Then
                tmprow1 = "voucherdetail"
                tmprow4 = "VHR-"
                detrow = rs.Fields("sno").Value
            ElseIf rs.Fields("type").Value = "8" Then
                tmprow1 = "journaldetail"
                tmprow4 = "JRL-"
                detrow = rs.Fields("sno").Value
            ElseIf rs.Fields("type").Value = "9" Then
                tmprow1 = "footerdetail"
                ' Footer rows get no prefix and mjournal rows get one space, so number 15 shows as
                ' "15" for type 9 and " 15" for type 10 in column 3.
                tmprow4 = ""
                detrow = rs.Fields("sno").Value
            ElseIf rs.Fields("type").Value = "10" Then
                tmprow1 = "mjournaldetail"
                tmprow4 = " "
                detrow = rs.Fields("sno").Value
            ElseIf rs.Fields("type").Value = "11" Then
                tmprow1 = "party"
                tmprow4 = rsplatform.Fields("purchasereportword").Value & "-"
                ' Purchase rows take the counterpart name from party code 2. Like sales, they make
                ' four summary calls with selectors 1 to 4 against the purchase table.
                detrow = 2
                opno = Nk_InvSummaryAsString(rs.Fields("sno").Value, 1, "purchase", Nothing, constring)
                remselected = Nk_InvSummaryAsString(rs.Fields("sno").Value, 2, "purchase", Nothing, constring)
                invdetail = Nk_InvSummaryAsString(rs.Fields("sno").Value, 3, "purchase", Nothing, constring)
                dtdet = Nk_InvSummaryAsString(rs.Fields("sno").Value, 4, "purchase", Nothing, constring)
            ElseIf rs.Fields("type").Value = "12" Then
                tmprow1 = "party"
                tmprow4 = rsplatform.Fields("tinReportWord").Value & "-"
                detrow = 2

            End If

            ' A row is added before writing, so oprow always points at the newly created last row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' r1 starts at zero, so the first entry gets serial number 1. The opening row is not
            ' numbered.
            r1 = r1 + 1
            ' The serial number is written in column 0 of the row added just above, so the opening
            ' row and the totals row carry no serial.
            myform.MSHFlexGrid1.TextMatrix(oprow, 0) = r1
            ' The date is shown as two-digit day, three-letter month and two-digit year, separated
            ' by slashes. The text form of the month follows the current culture.
            myform.MSHFlexGrid1.TextMatrix(oprow, 1) = Format(rs.Fields("mdate").Value, "dd/MMM/yy")

            If rs.Fields("type").Value <> "1" Or rs.Fields("type").Value <> "2" Or rs.Fields("type").Value <> "3" Or rs.Fields("type").Value <> "4" Or rs.Fields("type").Value <> "11" Or rs.Fields("type").Value <> "12" Then
                ' Column 3 is the prefix followed by the trimmed number. A voucher (type 7) with
                ' sno " 45" gives "VHR-45", and a credit note 8 gives "CDT-8".
                myform.MSHFlexGrid1.TextMatrix(oprow, 3) = tmprow4 & LTrim(rs.Fields("sno").Value)
            Else
                myform.MSHFlexGrid1.TextMatrix(oprow, 3) = rs.Fields("type").Value & "-" & LTrim(rs.Fields("sno").Value)
            End If


            ' Both acctype checks upper-case the value, so 'dr', 'Dr' and 'DR' all match. A row
            ' whose acctype is neither still gets a grid row and a balance cell, but no amount,
            ' and the totals are unchanged.
            If UCase(rs.Fields("acctype").Value) = "DR" Then
                ' The Dr document types include 5, so transfer-outs use the fixed-code lookup
                ' here. Detail types 6 to 10 use the voucher lookup instead.
                If rs.Fields("type").Value = "1" Or rs.Fields("type").Value = "2" Or rs.Fields("type").Value = "3" Or rs.Fields("type").Value = "4" Or rs.Fields("type").Value = "5" Or rs.Fields("type").Value = "11" Or rs.Fields("type").Value = "12" Then
                    ' detrow is a number here, so LTrim gives its text form and it is compared
                    ' with pcode without quotes.
                    strsql = "select party.pname as p2str, party.pcode as pcode from party" & _
                    " where party.pcode = " & Microsoft.VisualBasic.LTrim(detrow) & " "
                Else
                    ' The counterpart is the opposite-side line of the same mno, ordered by
                    ' autoinc. Only the first returned row's pname is read. Single quotes in mno
                    ' are doubled so the quoted literal stays intact.
                    strsql = "select " & tmprow1 & ".pcode,party.pname as p2str from  " & tmprow1 & _
                    " inner join party on " & tmprow1 & ".pcode = party.pcode where mno ='" & _
                    Replace(Microsoft.VisualBasic.LTrim(detrow), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                End If

                rs12 = Nothing
                rs12 = New ADODB.Recordset
                ' A fresh recordset is opened for each row and closed just after, so no row sees
                ' the previous row's counterpart.
                rs12.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' Only the first row of the lookup is read. If the lookup returns no row, reading
                ' p2str raises an error that On Error Resume Next skips, so column 2 stays as it
                ' was and the amount columns are still filled.
                myform.MSHFlexGrid1.TextMatrix(oprow, 2) = "To " + rs12.Fields("p2str").Value
                ' The credit cell is cleared so that a Dr row shows its amount only in the debit
                ' column.
                myform.MSHFlexGrid1.TextMatrix(oprow, 8) = ""
                ' Each Dr row adds to the running balance and each Cr row subtracts from it.
                ' Example: opening 1000, a sale of 500 gives 1500 (shown "1500.00 Dr."), then a
                ' receipt of 2000 gives -500 (shown "500.00 Cr.").
                totdr = totdr + rs.Fields("dramt").Value
                ' The raw dramt value is written without formatting, so 500 shows as "500" while
                ' the balance column shows "1500.00 Dr.".
                myform.MSHFlexGrid1.TextMatrix(oprow, 7) = rs.Fields("dramt").Value
                openbalance = openbalance + rs.Fields("dramt").Value

                If Not IsNothing(rs12) Then
                    If rs12.State = 1 Then
                        ' State 1 is adOpenStateOpen. Closing only an open recordset avoids an
                        ' error on a query that never opened.
                        rs12.Close()
                    End If
                    rs12 = Nothing
                End If

            ElseIf UCase(rs.Fields("acctype").Value) = "CR" Then

                ' The same seven document types as the Dr branch use the fixed-code lookup, so a
                ' Cr-side row from these tables also names the fixed party.
                If rs.Fields("type").Value = "1" Or rs.Fields("type").Value = "2" Or rs.Fields("type").Value = "3" Or rs.Fields("type").Value = "4" Or rs.Fields("type").Value = "11" Or rs.Fields("type").Value = "12" Or rs.Fields("type").Value = "5" Then
                    strsql = "select party.pcode as pcode,party.pname as p2str from  party" & _
                   " where party.pcode =" & Microsoft.VisualBasic.LTrim(detrow) & " "
                Else
                    ' For a Cr line the counterpart is the first Dr line of the same mno, ordered
                    ' by autoinc, which mirrors the Dr branch.
                    strsql = "select " & tmprow1 & ".pcode,party.pname as p2str from  " & tmprow1 & _
                    " inner join party on " & tmprow1 & ".pcode = party.pcode where mno ='" & _
                    Replace(Microsoft.VisualBasic.LTrim(detrow), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                End If

                rs12 = Nothing
                rs12 = New ADODB.Recordset
                rs12.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' Cr rows read "By" and Dr rows read "To", so column 2 also shows which side the
                ' entry fell on.
                myform.MSHFlexGrid1.TextMatrix(oprow, 2) = "By " + rs12.Fields("p2str").Value
                myform.MSHFlexGrid1.TextMatrix(oprow, 8) = rs.Fields("cramt").Value
                ' The credit is added to totcr and taken off the running balance. Starting from
                ' 1500 Dr, a credit of 2000 leaves -500, which is shown as "500.00 Cr.".
                totcr = totcr + rs.Fields("cramt").Value
                myform.MSHFlexGrid1.TextMatrix(oprow, 7) = ""
                openbalance = openbalance - rs.Fields("cramt").Value

                If Not IsNothing(rs12) Then
                    If rs12.State = 1 Then
                        rs12.Close()
                    End If
                    rs12 = Nothing
                End If

            End If
            ' A zero balance is shown here as "0.00 Cr.", because only a value above zero counts
            ' as Dr. The opening row uses >= 0, so zero shows there as "0.00 Dr.".
            If openbalance > 0 Then
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = Format(Microsoft.VisualBasic.Val(openbalance), "########0.00") + " Dr."
            Else
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = Format(Microsoft.VisualBasic.Val(openbalance * -1), "########0.00") + " Cr."
            End If

            ' A null remarks value is DBNull, whose ToString gives an empty string, so a missing
            ' narration leaves column 10 blank instead of raising an error.
            myform.MSHFlexGrid1.TextMatrix(oprow, 10) = rs.Fields("remarks").Value.ToString.ToString
            ' Column 12 is written only when mopdate is not DBNull. The text has the form "No.
            ' <mopno> Dt.<dd/MM/yy>, <moppay>, <mopbank>", with each part trimmed.
            If IsDBNull(rs.Fields("mopdate").Value) = False Then
                ' Each part is trimmed on both sides. A trailing space in the payment or bank text
                ' therefore does not widen the column 12 text.
                myform.MSHFlexGrid1.TextMatrix(oprow, 12) = "No. " + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs.Fields("mopno").Value.ToString())) + " Dt." + Format(rs.Fields("mopdate").Value, "dd/MM/yy") + ", " + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs.Fields("moppay").Value.ToString())) + ", " + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs.Fields("mopbank").Value.ToString()))
            End If

            ' The three summary strings go into columns 4, 5 and 6. For types without summary
            ' calls they hold the empty values left from clearing, so these cells stay blank.
            myform.MSHFlexGrid1.TextMatrix(oprow, 4) = opno
            myform.MSHFlexGrid1.TextMatrix(oprow, 5) = remselected
            myform.MSHFlexGrid1.TextMatrix(oprow, 6) = invdetail
            pnostr = ""
            If opno <> "" Then
                If pnostr = "" Then
                    pnostr = dtdet
                Else
                    pnostr = pnostr & "," & dtdet
                End If
            End If
            invdetail = ""
            remselected = ""
            dtdet = ""

            ' srno counts the adjustment queries that returned at least one row. Column 11 is
            ' written, with a closing ")", only when that count is above zero. Rows without
            ' adjustments keep that cell empty.
            srno = 0

            ' Adjustment references are gathered only for types 6, 7, 8, 12, 1, 2, 3 and 4. Types
            ' 5, 9, 10 and 11 have no branch, so their column 11 stays empty.
            If rs.Fields("type").Value = "6" Then

                ' The opening bracket is set before any query runs, but it reaches the grid only
                ' if some pass finds a row, because column 11 is written only when srno is above
                ' zero.
                addstr = "("

                ' For a receipt (type 6), type 15 adjustments made from this receipt are collected
                ' in three passes, one each for totype Distribution, Opening and TransferOut. Each
                ' pass has its own prefix.
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Distribution' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' rs11 is set to Nothing and created anew for every pass, so a failed query cannot
                ' leave the previous pass's rows to be read again.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    ' srno rises once per pass that finds rows, not once per reference. A receipt
                    ' with two Distribution references and one Opening reference ends with srno 2.
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 15 Then
                            ' The query already limits rows to type 15, so this test holds for
                            ' every row returned and the prefix goes before each reference. Two
                            ' sales give "(SALE/12, Amt.500,SALE/14, Amt.300,".
                            addstr = addstr + "SALE" & "/"
                        End If
                        ' Every reference is appended as prefix/number, ", Amt.", the amount and a
                        ' trailing comma. Example: sale 12 adjusted for 500 gives "(SALE/12,
                        ' Amt.500,)". Val drops trailing zeros, so 500.50 shows as 500.5.
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If

                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        ' Closing rs11 before the next pass makes sure the object reused for the
                        ' next query starts closed.
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If


                ' The Opening pass works the same way as the Distribution pass but uses the prefix
                ' OPS. Its references follow the Distribution ones in the same cell.
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Opening' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 15 Then
                            addstr = addstr + "OPS" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If


                adjsql = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'TransferOut' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' The TransferOut pass uses the same query form as the previous two, so a receipt
                ' can show references of all three kinds one after another.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 15 Then
                            ' The prefix comes from Parameter through rsvoucher, not from a fixed
                            ' literal, so changing that setting changes the adjustment text.
                            addstr = addstr + rsvoucher.Fields("toutreportword").Value + "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                ' This pass looks the other way: type 11 adjustments where the receipt is the
                ' target (tono). The source number (fromno) is shown.
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 11)  and tono in('" & _
               Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' This pass finds type 11 rows where the receipt is the target, so the number
                ' shown is fromno. Such a sale is listed as "SALE/<fromno>".
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 11 Then
                            addstr = addstr + "SALE" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("fromno").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

            ElseIf rs.Fields("type").Value = "7" Then
                ' For a voucher (type 7), type 4 adjustments made from it are collected per
                ' target: Purchase, TransferIn, Journal and Opening. Each appends under its own
                ' prefix.
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Purchase' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                ' The voucher passes run in the fixed order Purchase, TransferIn, Journal and
                ' Opening, so references appear grouped in that order within column 11.
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 4 Then
                            ' Each purchase reference is written as "PUR/" followed by the target
                            ' number and amount. For example, purchase 7 for 250 gives "PUR/7,
                            ' Amt.250,".
                            addstr = addstr + "PUR" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'TransferIn' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 4 Then
                            ' The transfer-in prefix comes from the tinreportword setting in the
                            ' Parameter table, so the text changes if that setting is changed.
                            addstr = addstr + rsvoucher.Fields("tinreportword").Value + "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Journal' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 4 Then
                            ' Journal targets are prefixed JRL, the same prefix the journal branch
                            ' uses for its own Journal pass.
                            addstr = addstr + "JRL" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Opening' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 4 Then
                            ' Opening targets of a voucher use the prefix OPUR, which is different
                            ' from the OPS prefix used by receipts.
                            addstr = addstr + "OPUR" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If

                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

            ElseIf rs.Fields("type").Value = "8" Then

                ' For a journal (type 8), type 21 adjustments are collected per target (Purchase,
                ' TransferIn, OpeningCR, CreditNote, Journal), then type 20 adjustments
                ' (Distribution, Opening, TransferOut). All are matched on this journal as fromno.
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'Purchase' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                ' The type 21 passes cover Purchase, TransferIn, OpeningCR, CreditNote and
                ' Journal, in that order, followed by the type 20 passes. References in the cell
                ' follow the same order.
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 21 Then
                            addstr = addstr + "PUR" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'TransferIn' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 21 Then
                            ' The Parameter word is used here as well, so a journal's transfer-in
                            ' references carry the same prefix as a voucher's.
                            addstr = addstr + rsvoucher.Fields("tinreportword").Value + "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'OpeningCR' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 21 Then
                            ' OpeningCR targets use the prefix OCR. The sale branch also uses OCR,
                            ' for type 1 rows with totype 'Credit'.
                            addstr = addstr + "OCR" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'CreditNote' and fromno in ('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 21 Then
                            ' Credit note targets of a journal are prefixed CDT, and each shows
                            ' the note number from tono.
                            addstr = addstr + "CDT" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'Journal' and fromno in ('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 21 Then
                            addstr = addstr + "JRL" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 20 ) and totype = 'Distribution' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' The type 20 passes match on fromno like the type 21 passes, so they also list
                ' what this journal was applied to.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 20 Then
                            addstr = addstr + "SALE" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If

                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where type = 20  and totype = 'Opening' and fromno in ('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 20 Then
                            ' Opening targets reached through type 20 are prefixed O-Dist. Credit
                            ' notes use the same prefix in their Opening pass further down.
                            addstr = addstr + "O-Dist" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 20 ) and totype = 'TransferOut' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 20 Then
                            ' Transfer-out targets use the toutreportword setting read through
                            ' rsvoucher. This is the reason rsvoucher must still be open at this
                            ' point.
                            addstr = addstr + rsvoucher.Fields("toutreportword").Value + "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                ' The last journal pass matches this journal as tono, among type 4 adjustments
                ' with totype 'Journal'.
                adjsql = "select tono,fromno,amount,type,totype from  adjustvalue where (type = 4)  and totype = 'Journal' and tono in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' Only the listed columns are selected here, and these are exactly the fields the
                ' loop reads: type, fromno and amount.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 4 Then
                            ' The source is a voucher, so each entry shows as "VHR/" followed by
                            ' that voucher's number.
                            addstr = addstr + "VHR" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("fromno").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

            ElseIf rs.Fields("type").Value = "12" Then

                ' For a transfer-in (type 12), adjustments are matched on this number as tono, and
                ' the source numbers (fromno) are listed.
                adjsql = "select adjustvalue.* from  adjustvalue where type = 4 and totype = 'Purchase' and tono in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    ' The prefix is written once before the loop, not once per reference. Vouchers
                    ' 5 and 9 for 100 and 50 give "VHR/5, Amt.100,9, Amt.50,".
                    addstr = addstr + "VHR" & "/"
                    srno = srno + 1
                    Do While Not rs11.EOF
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("fromno").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If

                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If


                adjsql = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'Purchase' and tono in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    ' Type 21 sources are journals, so they are written as one JRL prefix followed
                    ' by every journal number that adjusted this transfer-in.
                    addstr = addstr + "JRL" & "/"
                    srno = srno + 1
                    Do While Not rs11.EOF
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("fromno").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If


            ElseIf rs.Fields("type").Value = "1" Then

                ' For a sale (type 1), type 1 and type 11 adjustments from this sale are listed.
                ' Type 1 with totype 'Credit' is prefixed OCR, other type 1 rows CDT, and type 11
                ' rows MRT.
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 1 or type = 11) and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                ' The bracket is set again here, so the sale's cell starts with "(" just as a
                ' receipt's does.
                addstr = "("
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' The query matches on fromno, so this pass lists what this sale was adjusted
                ' against.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 1 Then
                            ' Among type 1 adjustments, only a totype of exactly Credit gives OCR.
                            ' Any other totype gives CDT.
                            If rs11.Fields("totype").Value = "Credit" Then
                                addstr = addstr + "OCR" & "/"
                            Else
                                addstr = addstr + "CDT" & "/"
                            End If
                        Else
                            If rs11.Fields("type").Value = 11 Then
                                addstr = addstr + "MRT" & "/"
                            End If
                        End If
                        ' Here tono goes through Val, so only its leading numeric part is shown.
                        ' For example "12A" shows as 12, and a value starting with a letter shows
                        ' as 0.
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("tono").Value))) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                ' This second sale pass lists type 3, 15 and 20 adjustments aimed at this sale
                ' (totype 'Distribution', tono). Each is prefixed by its source kind and shown
                ' with its source number.
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 3 or type = 20 or type = 15) and totype = 'Distribution' and tono in('" & _
          Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' This pass matches on tono, so the references shown are the credit notes,
                ' receipts or journals that were applied to this sale.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        ' The prefix comes from the source kind: type 3 gives CDT, 15 gives MRT
                        ' and 20 gives JRL.
                        If rs11.Fields("type").Value = 3 Then
                            addstr = addstr + "CDT" & "/"
                        Else
                            If rs11.Fields("type").Value = 15 Then
                                addstr = addstr + "MRT" & "/"
                            Else
                                If rs11.Fields("type").Value = 20 Then
                                    addstr = addstr + "JRL" & "/"
                                End If
                            End If
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("fromno").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If

                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If


            ElseIf rs.Fields("type").Value = "2" Then
                ' Wholesale rows also start the cell with "(", like sales and receipts.
                addstr = "("

                ' For a wholesale entry (type 2), only type 1 adjustments that target it by tono
                ' are listed, prefixed SALE.
                adjsql = "select adjustvalue.* from  adjustvalue where type = 1 and tono in('" & _
          Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 1 Then
                            addstr = addstr + "SALE" & "/"
                        End If
                        ' The number shown is fromno, meaning the sale that was adjusted against
                        ' this wholesale entry.
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("fromno").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

            ElseIf rs.Fields("type").Value = "3" Then


                ' For a credit note (type 3), type 21 adjustments with totype 'CreditNote' that
                ' target it are listed, prefixed JRL.
                adjsql = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'CreditNote' and tono in('" & _
           Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' For a credit note the JRL references come from journals that targeted it, so
                ' each shows the journal number from fromno.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 21 Then
                            addstr = addstr + "JRL" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("fromno").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If


            ElseIf rs.Fields("type").Value = "4" Then


                ' For a debit note (type 4), type 3 adjustments from it are listed per target:
                ' Distribution (prefix SALE) and TransferOut (the Parameter word).
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'Distribution' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' Debit notes list their Distribution targets as SALE and their TransferOut
                ' targets under the Parameter word. Both are matched on this note as fromno.
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 3 Then
                            addstr = addstr + "SALE" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

                adjsql = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'TransferOut' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 3 Then
                            addstr = addstr + rsvoucher.Fields("toutreportword").Value + "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If
            End If
            ' This test stands outside the branch chain above, so a credit note gets a second pass
            ' after its JRL pass. It matches type 3 rows on fromno rather than tono.
            If rs.Fields("type").Value = "3" Then
                adjsql = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'Opening' and fromno in('" & _
                Replace(Microsoft.VisualBasic.LTrim(rs.Fields("sno").Value), "'", "''") & "')"

                rs11 = Nothing
                rs11 = New ADODB.Recordset
                rs11.Open(adjsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs11.RecordCount > 0 Then
                    rs11.MoveFirst()
                    srno = srno + 1
                    Do While Not rs11.EOF
                        If rs11.Fields("type").Value = 3 Then
                            ' These references are prefixed O-Dist and follow any JRL references
                            ' already in addstr.
                            addstr = addstr + "O-Dist" & "/"
                        End If
                        addstr = addstr + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(rs11.Fields("tono").Value)) + ", Amt." + Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Val(rs11.Fields("amount").Value))) + ","
                        rs11.MoveNext()
                    Loop
                End If
                If Not IsNothing(rs11) Then
                    If rs11.State = 1 Then
                        rs11.Close()
                    End If
                    rs11 = Nothing
                End If

            End If
            If srno > 0 Then
                addstr = addstr + ")"
                myform.MSHFlexGrid1.TextMatrix(oprow, 11) = addstr
            End If


            ' oprow advances in step with the row added at the top of the loop, so it stays equal
            ' to the index of the next entry row.
            oprow = oprow + 1
            ' Advancing at the end of the body keeps every write in this iteration on the same
            ' ledger record.
            rs.MoveNext()

        Loop
        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                ' The ledger recordset is closed once the loop ends. Everything after this uses
                ' only the accumulated totals and the running balance.
                rs.Close()
            End If
            rs = Nothing
        End If


        oprow = oprow + 2

        ' One more row is added for the totals, directly after the last entry row and with no
        ' blank row between them.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The totals row is the newly added last row. Row oprow - 1 is the last entry row, or the
        ' opening row when there are no entries, and its column 0 is coloured blue.
        oprow = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = oprow - 1
        myform.MSHFlexGrid1.Col = 0
        ' Color.Blue is a System.Drawing colour. The back colour is set on the current cell, which
        ' is column 0 of the row above the totals.
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.Row = oprow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Cellfontbold = True
        ' The label goes in column 2 in bold, the same column the opening row uses for its "OP
        ' BALANCE :" label.
        myform.MSHFlexGrid1.TextMatrix(oprow, 2) = "TOTAL : "

        myform.MSHFlexGrid1.Row = oprow
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.Cellfontbold = True
        ' The totals hold only this period's movement: credit in column 8 and debit in column 7.
        myform.MSHFlexGrid1.TextMatrix(oprow, 8) = Format(totcr, "########0.00")

        myform.MSHFlexGrid1.Row = oprow
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.Cellfontbold = True
        ' Both totals are formatted to two decimals, unlike the raw amounts in the entry rows. A
        ' debit total of 500 shows as "500.00".
        myform.MSHFlexGrid1.TextMatrix(oprow, 7) = Format(totdr, "########0.00")

        myform.MSHFlexGrid1.Row = oprow
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.Cellfontbold = True

        ' The closing balance uses the same sign rule as the entry rows, so zero is shown as "0.00
        ' Cr.".
        If openbalance > 0 Then
            myform.MSHFlexGrid1.TextMatrix(oprow, 9) = Format(Microsoft.VisualBasic.Val(openbalance), "########0.00") + " Dr."
        Else
            myform.MSHFlexGrid1.TextMatrix(oprow, 9) = Format(Microsoft.VisualBasic.Val(openbalance * -1), "########0.00") + " Cr."
        End If


        If Not IsNothing(rsvoucher) Then
            If rsvoucher.State = 1 Then
                ' rsvoucher is closed only here, after the loop and totals are done, so every
                ' adjustment pass could read its report words.
                rsvoucher.Close()
            End If
            rsvoucher = Nothing
        End If

        pnostr = ""
        rs3 = New ADODB.Recordset

        If pnostr <> "" Then
            'PRODUCT WISE SALE
            strsql = "SELECT PRODUCT.PNAME AS PNAME,SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate) AS AMT" & _
            " FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)LEFT JOIN product ON saledetail.pno1=product.pno1)" & _
            " WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALE.PCODE =" & PC & "" & _
            " AND PRODUCT.PNO1 IN (" & pnostr & ") GROUP BY PNAME UNION ALL" & _
            " SELECT PRODUCT.PNAME AS PNAME,SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate) AS AMT" & _
            " FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)LEFT JOIN product ON TRANSFEROUTdetail.pno1=product.pno1)" & _
            "WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFEROUT.PCODE =" & PC & "" & _
            " AND PRODUCT.PNO1 IN (" & pnostr & ")AND postinginaccount = true GROUP BY PNAME ORDER BY PNAME"

            rs3 = Nothing
            rs3 = New ADODB.Recordset
            rs3.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rs3.RecordCount > 0 Then

                ' Each product section adds a bold header row (name, QTY, AMT), one row per
                ' product, and a bold TOTAL row, all below the ledger totals.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "PRODUCT WISE SALE  "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = "QTY "
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = "AMT "

                rs3.MoveFirst()
                Do While Not rs3.EOF
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    oprow = oprow + 1
                    myform.MSHFlexGrid1.TextMatrix(oprow, 4) = rs3.Fields("PNAME").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 5) = rs3.Fields("QTY").Value
                    ' In these product sections, closebal sums quantities and amt1stg sums
                    ' amounts. Both are reset between sections so each TOTAL covers only its own
                    ' section.
                    closebal = closebal + rs3.Fields("QTY").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 9) = rs3.Fields("AMT").Value
                    amt1stg = amt1stg + rs3.Fields("AMT").Value
                    rs3.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "TOTAL : "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = closebal

                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = amt1stg

            End If
            closebal = 0
            amt1stg = 0
            If Not IsNothing(rs3) Then
                If rs3.State = 1 Then
                    rs3.Close()
                End If
                rs3 = Nothing
            End If

            strsql = "SELECT product.pname AS PNAME,SUM(purchasedetail.qtybilled) AS QTY," & _
                "SUM(purchasedetail.qtybilled*purchasedetail.purchaserate) AS AMT" & _
                " FROM ((PURCHASEDETAIL LEFT JOIN purchase ON purchase.sno=purchasedetail.sno)LEFT JOIN product ON product.pno1=purchasedetail.pno1)" & _
                "WHERE PURCHASE.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PURCHASE.PCODE =" & PC & "" & _
            " AND PRODUCT.PNO1 IN (" & pnostr & ") GROUP BY product.pname " & _
            "UNION ALL " & _
             "SELECT product.pname AS PNAME,SUM(TRANSFERINdetail.qtybilled) AS QTY," & _
              "SUM(TRANSFERINdetail.qtybilled*TRANSFERINdetail.purchaserate) AS AMT" & _
            " FROM ((TRANSFERINDETAIL LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno)LEFT JOIN product ON product.pno1=TRANSFERINdetail.pno1) " & _
         " WHERE transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFERIN.PCODE =" & PC & "" & _
         " AND PRODUCT.PNO1 IN (" & pnostr & ") GROUP BY product.pname" & _
            " ORDER BY pname"

            rs3 = Nothing
            rs3 = New ADODB.Recordset
            rs3.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rs3.RecordCount > 0 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "PRODUCT WISE PURCHASE  "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = "QTY "
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = "AMT "
                rs3.MoveFirst()
                Do While Not rs3.EOF
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    oprow = oprow + 1
                    myform.MSHFlexGrid1.TextMatrix(oprow, 4) = rs3.Fields("PNAME").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 5) = rs3.Fields("QTY").Value
                    closebal = closebal + rs3.Fields("QTY").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 9) = rs3.Fields("AMT").Value
                    amt1stg = amt1stg + rs3.Fields("AMT").Value
                    rs3.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "TOTAL : "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = closebal

                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = amt1stg
            End If
            If Not IsNothing(rs3) Then
                If rs3.State = 1 Then
                    rs3.Close()
                End If
                rs3 = Nothing
            End If

            closebal = 0
            amt1stg = 0
            strsql = "select product.pname as pname, sum(creditdetail.quantity) as qty ," & _
                "sum(creditdetail.amount) as amt" & _
                " from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)" & _
                "left join product on product.pno1=creditdetail.pno1)" & _
                "where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                " and credit.pcode=" & PC & " and product.pno1 in(" & pnostr & ")" & _
                " group by pname order by pname"
            rs3 = Nothing
            rs3 = New ADODB.Recordset
            rs3.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rs3.RecordCount > 0 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "PRODUCT WISE CREDIT  "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = "QTY "
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = "AMT "
                rs3.MoveFirst()
                Do While Not rs3.EOF
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    oprow = oprow + 1
                    myform.MSHFlexGrid1.TextMatrix(oprow, 4) = rs3.Fields("PNAME").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 5) = rs3.Fields("QTY").Value
                    closebal = closebal + rs3.Fields("QTY").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 9) = rs3.Fields("AMT").Value
                    amt1stg = amt1stg + rs3.Fields("AMT").Value
                    rs3.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "TOTAL : "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = closebal
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = amt1stg
            End If
            If Not IsNothing(rs3) Then
                If rs3.State = 1 Then
                    rs3.Close()
                End If
                rs3 = Nothing
            End If
            closebal = 0
            amt1stg = 0
            strsql = "select product.pname as pname, sum(debitdetail.quantity) as qty ," & _
                "sum(debitdetail.amount) as amt" & _
                " from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)" & _
                "left join product on product.pno1=debitdetail.pno1)" & _
                "where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                " and debit.pcode=" & PC & " and product.pno1 in(" & pnostr & ")" & _
                " group by pname order by pname"
            rs3 = Nothing
            rs3 = New ADODB.Recordset
            rs3.Open(strsql, tmpconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rs3.RecordCount > 0 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "PRODUCT WISE DEBIT  "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = "QTY "
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = "AMT "
                rs3.MoveFirst()
                Do While Not rs3.EOF
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    oprow = oprow + 1
                    myform.MSHFlexGrid1.TextMatrix(oprow, 4) = rs3.Fields("PNAME").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 5) = rs3.Fields("QTY").Value
                    closebal = closebal + rs3.Fields("QTY").Value
                    myform.MSHFlexGrid1.TextMatrix(oprow, 9) = rs3.Fields("AMT").Value
                    amt1stg = amt1stg + rs3.Fields("AMT").Value
                    rs3.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                oprow = oprow + 1
                myform.MSHFlexGrid1.Row = oprow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 4) = "TOTAL : "
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 5) = closebal
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(oprow, 9) = amt1stg
            End If
            If Not IsNothing(rs3) Then
                If rs3.State = 1 Then
                    rs3.Close()
                End If
                rs3 = Nothing
            End If
        End If

        ' The two section accumulators are reset before the method returns.
        closebal = 0
        amt1stg = 0
        ' The connection is closed only if it is open, so a connection that never opened does not
        ' raise an error here.
        If tmpconn.State = 1 Then
            tmpconn.Close()
            ' The connection is released here, so every query in this method must have finished
            ' before this point.
            tmpconn = Nothing
        End If
        ' The returned value is the grid's row count, which is the index of the next free row for
        ' the caller.
        oprow = myform.MSHFlexGrid1.Rows
        ' The return value is the grid's row count. A caller that appends the next party can use
        ' it directly as the index of the next free row.
        LedgerWithP = oprow


    End Function


End Class
