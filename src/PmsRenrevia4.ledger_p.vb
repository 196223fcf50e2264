' Builds a running ledger for one party code (PC) in the grid of the supplied form: first an
' opening balance row, then one row per transaction in the period, then a TOTAL row. Twelve
' sub-queries over sales, wholesale, credit and debit notes, transfers, money receipts, vouchers,
' journals, footer entries and purchases are joined with UNION into one date-ordered recordset.
' Each sub-query tags its rows with a 'type' code from '1' to '12', and that code decides the
' document prefix, the counter-party lookup and which adjustvalue rows are listed. The balance
' starts from ReturnBalance_p and is moved by every Dr or Cr row in turn. The function returns the
' grid's row count after the report is written.
Option Strict Off
Option Explicit On

Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum

Partial Public Class PmsRenrevia4

#Region "Ledger Reports"
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are bound as the range limits of every sub-query, while p_dt11 only sets the
    ''' date for the opening balance. invdt chooses which date column purchase and transfer-in rows
    ''' report. The form must expose Label3, Text and an MSHFlexGrid1 with at least ten columns,
    ''' because the code writes to columns 0 to 9.
    ''' </summary>
    Function ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal invdt As Integer, ByVal Constring As String, Optional ByVal CRow As Long = 0) As Object

        ' Under this setting a statement that raises an error is passed over and the next one
        ' runs. A failed lookup therefore leaves its grid cell unwritten rather than stopping the
        ' report.
        On Error Resume Next
        Dim objerr As New clsPmsErrorLog
        Dim cny As New ADODB.Connection
        ' This one connection serves every query in the function. It is closed at the end, or
        ' inside the loop when the progress check asks the function to stop.
        cny.Open(Constring)

        Dim p_dta, p_dts, p_row, p_tbal, p_desc As String
        Dim p_buil As String
        Dim p_sqls, p_sqlp, p_sqlt, p_sqlm, p_sqlv, p_sqlj, p_sqlf, p_sqlmj, p_sqlpi, p_sqlti, p_sql, p_str As String
        Dim tmp_sqls, tmp_sqlt, tmp_sqlf, tmp_sqlmj As String
        Dim Sql As String
        Dim r1, r2, r3, r4, r5, r6, r7, r8, r9, r10, r11, r12, r13, r15 As New ADODB.Recordset
        Dim r14 As New ADODB.Recordset
        Dim tmp_rsun, tmp_rsund As New ADODB.Recordset
        Dim dat1, dat2 As Date
        Dim crtot, drtot As Double
        Dim rpos As Long
        Dim ret As Integer
        Dim brnm As String, p_var As Object
        Dim mop As String
        Dim p_sec As String
        Dim r8c1, r8c2 As ADODB.Recordset
        Dim rstcount, tcount, mc As Integer

        Dim findrow, findtype, decpt As String
        Dim mstrrw, unreldt, mtype, rw2, autoinc As String
        Dim rsun11, rsun12, rsun5 As New ADODB.Recordset
        Dim relkind As String
        Dim rsund As Object
        Dim rsun, rsuns, rsund1, rsund2 As ADODB.Recordset
        Dim pyredt As ADODB.Recordset
        Dim nm2, pcode As String
        Dim newdt As Date
        Dim ob_calculation As Boolean
        Dim acctype1, acctype2 As String

        ' The heading dates come from cdt1 and cdt2, not from p_Dt1 and p_Dt2. The heading can
        ' therefore show a different period from the one the queries filter on.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        myform.Label3.Text = "Ledger With Product Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim dtef As String
        Dim dtcf As String
        ' invdt = 1 reports purchase and transfer-in rows under their invdate. Any other value
        ' uses sdate. The WHERE clauses of those two sub-queries filter on sdate either way, so
        ' this choice changes the shown date and the sort position, not which rows are selected.
        If invdt = 1 Then
            dtef = "purchase.invdate "
            dtcf = "transferin.invdate "
        Else
            dtef = "purchase.sdate "
            dtcf = "transferin.sdate "
        End If

        r7 = New ADODB.Recordset
        ' Only the first row of Parameter is read from this recordset. Its toutreportword and
        ' tinreportword supply the labels in the adjustment text of column 7.
        r7.Open("SELECT * FROM Parameter", cny, adOpenStatic, adLockUnspecified)
        p_sec = " "
        Sql = "select party.accounttype as accounttype from party where party.pcode in(" & PC & ")"
        r6 = New ADODB.Recordset
        r6.Open(Sql, cny, adOpenStatic, adLockUnspecified)
        rstcount = r6.RecordCount

        ' p_brk holds the running balance, signed so that a positive value is a debit balance and
        ' a negative value is a credit balance.
        Dim p_brk As Double
        ' ::: Initialise the Opening Value :::
        p_brk = ReturnBalance_p(PC, p_dt11, Nothing, Constring)

        ' The grid is made visible before any rows are added to it.
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If
        tcount = 0

        ' All twelve sub-queries return the same fourteen columns in the same order, because UNION
        ' matches columns by position. The amount on the side a row does not use is a single
        ' space. The literal 'type' column tags each row with where it came from.
        Sql = "SELECT 'Dr' as acctype, '1'as type, sale.invno AS sno, sale.invdate AS mdate, " _
        & "sale.gross AS dramt, ' ' AS cramt, sale.remarks as remarks ,' ' as dddetail , ' ' as details , sale.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank FROM (sale LEFT JOIN party ON party.pcode=" _
        & " sale.pcode) where sale.invdate between ? and ? and sale.pcode = " _
        & LTrim(Val(PC))

        ' The wholesale rows are tagged '2'. Their WHERE clause names invdate without a table
        ' prefix.
        p_sqls = "SELECT 'Dr' as acctype,'2'as type, wholesale.invno AS sno, wholesale.invdate AS mdate, " _
        & "wholesale.gross AS dramt, ' ' AS cramt, wholesale.remarks as remarks ,' ' as dddetail , ' ' as details , wholesale.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank FROM wholesale LEFT JOIN party ON party.pcode=" _
        & " wholesale.pcode where invdate between ? and ? and wholesale.pcode = " & LTrim(Val(PC)) & " "

        ' Only credit notes flagged postinginaccount take part. The same flag limits debit notes,
        ' transfers out and transfers in below.
        p_sqlm = "select 'Cr' as acctype, '3'as type, credit.creditno as sno, credit.creditdate as mdate," _
        & "' ' as dramt, credit.gross as cramt, credit.remarks as remarks ,' ' as dddetail , ' ' as details , credit.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank " _
        & "from  credit where creditdate between ? and ? and pcode = " & LTrim(Val(PC)) & " and postinginaccount = true "

        p_sqlmj = "SELECT 'Dr' as acctype, '4'as type, debit.creditno AS sno, debit.creditdate AS mdate, " _
        & "debit.gross AS dramt, ' ' AS cramt, debit.remarks AS remarks ,' ' as dddetail , ' ' as details ,debit.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank  from  debit where " _
        & "creditdate between ? and ? and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "

        p_sqlt = "SELECT 'Dr' as acctype,'5'as type, transferout.invno AS sno, transferout.invdate AS mdate, " _
        & "transferout.gross AS dramt, ' ' AS cramt, transferout.remarks ,' ' as dddetail , ' ' as details , transferout.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank from  transferout where invdate between " _
        & "? and ? and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "


        ' Money receipts take Dr or Cr from moneydetail.acctype rather than a fixed literal. The
        ' left join to money supplies the narration and the payment fields. A detail row with no
        ' header row still appears, with those fields null.
        p_sqlv = "select moneydetail.acctype as acctype,'6' as type,moneydetail.mno as sno ,moneydetail.mdate as mdate ," _
        & "moneydetail.dramount as dramt ,moneydetail.cramount as cramt ,money.narration as remarks," _
        & " ' ' as dddetail , ' ' as details,moneydetail.pcode as pcode ,money.mopno as mopno,money.mopdate as mopdate," _
        & " money.moppay as moppay, money.mopbank as mopbank  from  (moneydetail left join [money] on money.mno=moneydetail.mno)" _
        & "where moneydetail.mdate between ? and ? and moneydetail.pcode = " & LTrim(Val(PC)) & " "


        ' Voucher rows are built like the money rows. Here the pcode test comes before the date
        ' range, but each sub-query still holds exactly one pair of placeholders in the order
        ' start, end.
        p_sqlf = "select voucherdetail.acctype as acctype,'7' as type, voucherdetail.mno as sno, voucherdetail.mdate as mdate," _
        & "voucherdetail.dramount as dramt, voucherdetail.cramount as cramt , voucher.narration as remarks, ' ' as dddetail , ' ' as details ," _
        & " voucherdetail.pcode as pcode,voucher.mopno as mopno, voucher.mopdate as mopdate, voucher.moppay as moppay ," _
        & "voucher.mopbank as mopbank from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno) where " _
        & "voucherdetail.pcode in( " & LTrim(Val(PC)) & ")  and voucherdetail.mdate between ? and ?  "

        p_sqlj = "select journaldetail.acctype as acctype ,'8' as type, journaldetail.mno as sno," _
        & "journaldetail.mdate as mdate, journaldetail.dramount as dramt ," _
        & " journaldetail.cramount as cramt,journal.narration as remarks,' ' as dddetail , ' ' as details,journaldetail.pcode,journal.mopno as mopno," _
        & " journal.mopdate as mopdate, journal.moppay as moppay," _
        & "journal.mopbank as mopbank  from  (journaldetail left join journal on journaldetail.mno=journal.mno)" _
        & " where   journaldetail.pcode in ( " & LTrim(Val(PC)) & ") and " _
        & " journaldetail.mdate between ? and ? "

        ' Footer rows carry their own remarks and put empty strings in the four payment columns.
        tmp_sqlf = "select footerdetail.acctype as acctype,'9'as type,footerdetail.mno as sno,footerdetail.mdate as mdate," _
            & " footerdetail.dramount as dramt, footerdetail.cramount as cramt, footerdetail.remarks as remarks,' ' as dddetail , ' ' as details," _
            & " footerdetail.pcode as pcode , '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank from  footerdetail " _
           & " where pcode = " & LTrim(Val(PC)) & " and " _
           & " mdate between ? and ? "

        tmp_sqlmj = "select mjournaldetail.acctype as acctype,'10' as type," _
        & " mjournaldetail.mno as sno, mjournaldetail.mdate as mdate," _
        & "mjournaldetail.dramount as dramt,mjournaldetail.cramount as cramt," _
        & " mjournal.narration as remarks ,' ' as dddetail , ' ' as details,mjournaldetail.pcode as pcode,mjournal.mopno as mopno,mjournal.mopdate as mopdate," _
        & " mjournal.moppay as moppay, mjournal.mopbank as mopbank   from  (mjournaldetail left join mjournal on" _
        & " mjournal.mno=mjournaldetail.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and " _
        & " mjournaldetail.mdate between ? and ? "


        p_sqlpi = "select 'Cr' as acctype, '11'as type ,purchase.sno as sno," & dtef & " as mdate,' ' as dramt," _
        & " purchase.gross as cramt, purchase.remarks as remarks,' ' as dddetail , ' ' as details,purchase.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank from  purchase where sdate between " _
        & "? and ? and pcode = " & LTrim(Val(PC)) & " "


        p_sqlti = "select 'Cr' as acctype,'12' as type , transferin.sno as sno," & dtcf & " as mdate,' ' as dramt," _
        & " transferin.gross as cramt, transferin.remarks as remarks,' ' as dddetail , ' ' as details,transferin.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank  from  transferin " _
        & "where sdate between ? and ? and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "

        ' Plain UNION also drops rows that match in all fourteen columns. type is a text column,
        ' so the ORDER BY sorts it as text. On one date, rows of type '1', '10', '11' and '12'
        ' come before '2'.
        p_sql = Sql & " UNION " & p_sqls & " UNION " & p_sqlm & " UNION " & p_sqlmj & " UNION " & p_sqlt & " UNION " _
        & p_sqlv & " UNION " & p_sqlf & " UNION " & p_sqlj & " UNION " & tmp_sqlf & " UNION " & tmp_sqlmj & " UNION " _
        & p_sqlpi & " UNION " & p_sqlti _
        & "order by mdate,type, sno"


        ' The date limits are passed as command parameters, not written into the SQL text. The
        ' placeholders are filled by position.
        Dim cmd8 As New ADODB.Command
        cmd8.ActiveConnection = cny
        cmd8.CommandText = p_sql
        cmd8.CommandType = CommandTypeEnum.adCmdText
        ' The twelve sub-queries hold 24 placeholders, each pair in the order start, end.
        ' Appending d1 then d2 on each of the twelve passes lines them up. The declared size is
        ' never below one.
        For prm As Integer = 1 To 12
            cmd8.Parameters.Append(cmd8.CreateParameter("d1_" & prm, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p_Dt1)), p_Dt1))
            cmd8.Parameters.Append(cmd8.CreateParameter("d2_" & prm, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p_Dt2)), p_Dt2))
        Next

        r8 = New ADODB.Recordset

        ' A static cursor is used so that RecordCount returns the real number of rows, which the
        ' progress and MoveFirst checks depend on.
        r8.Open(cmd8, , adOpenStatic, adLockUnspecified)
        tcount = r8.RecordCount
        If r8.RecordCount > 0 Then
            r8.MoveFirst()
        End If

        ' p_sqlti is reused for a plain query once the union text has been built. rsun5 then
        ' supplies the saleReportWord, toutreportword, purchasereportword and tinReportWord
        ' prefixes for column 2.
        p_sqlti = "select * from parameter"
        rsun5 = New ADODB.Recordset
        rsun5.Open(p_sqlti, cny, adOpenStatic, adLockUnspecified)

        ' This overwrites the window title set near the top of the function.
        myform.Text = "LEDGER"
        dat1 = cdt1
        Dim ttol As Double
        ttol = 0
        ' The opening balance goes on a new row added after any rows already in the grid. Existing
        ' grid content is therefore kept and the report is appended to it.
        mc = CInt(myform.MSHFlexGrid1.Rows)
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.row = mc
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True

        myform.MSHFlexGrid1.TextMatrix(mc, 1) = "OP BALANCE : "

        myform.MSHFlexGrid1.row = mc
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellfontbold = True
        ' A zero opening balance is shown as "0.00 Dr." here, whereas zero balances inside the
        ' loop show as Cr. A value of -250.5 gives "250.50 Cr.".
        If p_brk >= 0 Then
            myform.MSHFlexGrid1.TextMatrix(mc, 5) = Format(Val(p_brk), "########0.00") & " Dr."
        ElseIf p_brk < 0 Then
            myform.MSHFlexGrid1.TextMatrix(mc, 5) = Format(Val(p_brk * -1), "########0.00") & " Cr."
        End If
        mc = mc + 1
        ' mc is reset to the row count, which is the index that the next added row will take. Each
        ' loop pass adds a row and writes at mc before increasing it.
        mc = CInt(myform.MSHFlexGrid1.Rows)

        p_dta = " "
        brnm = " "
        If r8.RecordCount > 0 Then
            r8.MoveFirst()
        End If
        ' Each pass writes one grid row for the current transaction, updates the totals and the
        ' running balance, and then builds the adjustment text for column 7.
        Do While r8.EOF = False

            ' AbsolutePosition starts at 1, so the progress window is opened only on the first
            ' record.
            rpos = r8.AbsolutePosition
            p_str = " Ledger With Product Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            ' The progress window is opened on the first record only. On every later record,
            ' pmsProcessStatus returning True makes the function return at once. The grid then
            ' keeps the rows written so far, with no total row. The main recordset and the
            ' connection are closed before returning.
            If Val(rpos) = 1 Then
                ret = pmsSetProcess("Please Wait !!! Preparing Report.....", p_str)
            Else
                If pmsProcessStatus(ret, "") Then
                    If r8.State = 1 Then r8.Close()
                    If cny.State = 1 Then cny.Close()
                    Exit Function
                End If
            End If


            p_row = "Gathering Information....."

            ' These are reset on every pass. Types that set no summary, namely 5, 6, 7, 8, 9, 10
            ' and 12, leave column 9 empty, and types that do not start p_buil with "(" begin it
            ' empty.
            p_desc = ""
            p_buil = ""
            p_var = 3
            ' For types 1, 2, 3, 4, 5, 11 and 12, p_var is set to a fixed number that is later
            ' used as a party pcode. For types 6 to 10 it takes the voucher number (sno) and p_dta
            ' names the detail table, so that the other side of the same entry can be found.
            If r8.Fields("type").Value = "1" Then

                p_dta = "party"
                p_dts = "[Money]"
                brnm = rsun5.Fields("saleReportWord").Value & "-"

                p_var = 3
                ' The summary string for sales, credit, debit and purchase rows comes from
                ' Sk_InvSummaryAsString_p and fills column 9.
                p_desc = Sk_InvSummaryAsString_p(r8.Fields("sno").Value, "sale", Nothing, Constring)
            ElseIf r8.Fields("type").Value = "2" Then
                r11 = tmp_rsund
                p_dta = "party"
                p_dts = "Journal"
                p_var = 3
                p_desc = Sk_InvSummaryAsString_p(r8.Fields("sno").Value, "sale", Nothing, "")
                brnm = rsun5.Fields("saleReportWord").Value & "-"
            ElseIf r8.Fields("type").Value = "3" Then
                p_dta = "party"
                brnm = "CDT-"
                p_var = 7
                p_desc = Sk_InvSummaryAsString_p(r8.Fields("sno").Value, "credit", Nothing, Constring)
            ElseIf r8.Fields("type").Value = "4" Then
                p_dta = "party"
                p_dts = ""
                brnm = "DBT-"
                p_var = 6
                p_desc = Sk_InvSummaryAsString_p(r8.Fields("sno").Value, "debit", Nothing, Constring)
            ElseIf r8.Fields("type").Value = "5" Then
                brnm = rsun5.Fields("toutreportword").Value & "-"
                p_dta = "Party"
                p_var = 3
            ElseIf r8.Fields("type").Value = "6" Then
                p_dta = "moneydetail"
                brnm = "MRT-"
                ' Money receipt rows keep their receipt number in p_var for the opposite-side
                ' lookup on moneydetail.
                p_var = r8.Fields("sno").Value
            ElseIf r8.Fields("type").Value = "7" Then
                p_dta = "voucherdetail"
                brnm = "VHR-"
                p_var = r8.Fields("sno").Value
            ElseIf r8.Fields("type").Value = "8" Then
                p_dta = "journaldetail"
                brnm = "JRL-"
                p_var = r8.Fields("sno").Value
            ElseIf r8.Fields("type").Value = "9" Then
                p_dta = "footerdetail"
                brnm = ""
                p_var = r8.Fields("sno").Value
            ElseIf r8.Fields("type").Value = "10" Then
                p_dta = "mjournaldetail"
                brnm = " "
                p_var = r8.Fields("sno").Value
            ElseIf r8.Fields("type").Value = "11" Then
                p_dta = "party"
                brnm = rsun5.Fields("purchasereportword").Value & "-"
                p_var = 2
                p_desc = Sk_InvSummaryAsString_p(r8.Fields("sno").Value, "purchase", Nothing, Constring)
            ElseIf r8.Fields("type").Value = "12" Then
                p_dta = "party"
                brnm = rsun5.Fields("tinReportWord").Value & "-"
                p_var = 2

            End If
            ' One new grid row is added per record, and its index is mc.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.TextMatrix(mc, 0) = Format(r8.Fields("mdate").Value, "dd/MM/yy")


            ' Any type value differs from at least one of the listed codes, so this test holds on
            ' every row. Column 2 therefore always gets brnm followed by the trimmed sno, for
            ' example "MRT-105".
            If r8.Fields("type").Value <> "1" Or r8.Fields("type").Value <> "2" Or r8.Fields("type").Value <> "3" Or r8.Fields("type").Value <> "4" Or r8.Fields("type").Value <> "11" Or r8.Fields("type").Value <> "12" Or r8.Fields("type").Value <> "5" Then

                myform.MSHFlexGrid1.TextMatrix(mc, 2) = brnm & LTrim(r8.Fields("sno").Value)
            Else
                myform.MSHFlexGrid1.TextMatrix(mc, 2) = r8.Fields("type").Value & "-" & LTrim(r8.Fields("sno").Value)
            End If
            ' Only rows whose acctype is DR or CR in any letter case move the amounts and totals.
            ' Any other value leaves columns 3 and 4 empty but still writes the unchanged balance.
            If UCase(r8.Fields("acctype").Value) = "DR" Then


                If r8.Fields("type").Value = "1" Or r8.Fields("type").Value = "2" Or r8.Fields("type").Value = "3" Or r8.Fields("type").Value = "4" Or r8.Fields("type").Value = "11" Or r8.Fields("type").Value = "12" Or r8.Fields("type").Value = "5" Then
                    ' For document types the name comes from the party row whose pcode equals the
                    ' fixed p_var chosen earlier, not from PC.
                    p_sql = "select party.pname as p2str, party.pcode as pcode from party where party.pcode = " & LTrim(p_var) & " "
                Else
                    ' For entry types the counter-party is taken from the Cr side of the same mno,
                    ' ordered by autoinc. Only the first row's name is shown. If no row matches,
                    ' reading the field raises an error and the column 1 text is skipped.
                    p_sql = "select " & p_dta & ".pcode,party.pname as p2str from  " & p_dta & " inner join party on " & p_dta & ".pcode = party.pcode where mno ='" & LTrim(p_var) & "' and ucase(acctype) = 'CR' order by autoinc "
                End If
                r13 = New ADODB.Recordset
                r13.Open(p_sql, cny, adOpenStatic, adLockUnspecified)
                ' The description reads "To <name>(<amount>)" for debits. Credits below use "By"
                ' instead.
                myform.MSHFlexGrid1.TextMatrix(mc, 1) = "To " + r13.Fields("p2str").Value & "(" & r8.Fields("dramt").Value & ")"
                myform.MSHFlexGrid1.TextMatrix(mc, 4) = ""

                ' drtot accumulates debits and crtot accumulates credits. Both go only to the
                ' TOTAL row. The running balance is carried separately in p_brk.
                drtot = drtot + r8.Fields("dramt").Value
                ' A debit goes in column 3 and raises the balance. An opening balance of 1000 plus
                ' a sale of 200 gives 1200 Dr.
                myform.MSHFlexGrid1.TextMatrix(mc, 3) = r8.Fields("dramt").Value
                p_brk = p_brk + r8.Fields("dramt").Value
                If Not IsNothing(r13) Then
                    If r13.State = 1 Then r13.Close()
                    r13 = Nothing
                End If
            ElseIf UCase(r8.Fields("acctype").Value) = "CR" Then
                If r8.Fields("type").Value = "1" Or r8.Fields("type").Value = "2" Or r8.Fields("type").Value = "3" Or r8.Fields("type").Value = "4" Or r8.Fields("type").Value = "11" Or r8.Fields("type").Value = "12" Or r8.Fields("type").Value = "5" Then
                    p_sql = "select party.pcode as pcode,party.pname as p2str from  party where party.pcode =" & LTrim(p_var) & " "
                Else
                    ' This mirrors the debit lookup: a Cr row shows the first Dr-side party of the
                    ' same entry.
                    p_sql = "select " & p_dta & ".pcode,party.pname as p2str from  " & p_dta & " inner join party on " & p_dta & ".pcode = party.pcode where mno ='" & LTrim(p_var) & "' and ucase(acctype) = 'DR' order by autoinc "
                End If
                r13 = New ADODB.Recordset
                r13.Open(p_sql, cny, adOpenStatic, adLockUnspecified)
                myform.MSHFlexGrid1.TextMatrix(mc, 1) = "By " + r13.Fields("p2str").Value & "(" & r8.Fields("cramt").Value & ")"
                myform.MSHFlexGrid1.TextMatrix(mc, 4) = r8.Fields("cramt").Value

                ' crtot is added up only for the TOTAL row, as drtot is.
                crtot = crtot + r8.Fields("cramt").Value
                myform.MSHFlexGrid1.TextMatrix(mc, 3) = ""
                ' A credit lowers the balance. From 1200 Dr, a receipt of 1500 gives -300, shown
                ' as "300.00 Cr.".
                p_brk = p_brk - r8.Fields("cramt").Value
                If Not IsNothing(r13) Then
                    If r13.State = 1 Then r13.Close()
                    r13 = Nothing
                End If
            End If


            ' Inside the loop a balance of exactly zero falls to the Else branch and shows as
            ' "0.00 Cr.".
            If p_brk > 0 Then
                myform.MSHFlexGrid1.TextMatrix(mc, 5) = Format(Val(p_brk), "########0.00") & " Dr."
            Else
                myform.MSHFlexGrid1.TextMatrix(mc, 5) = Format(Val(p_brk * -1), "########0.00") & " Cr."
            End If

            ' The test is made on the string form, which is never DBNull, so column 6 is always
            ' written. A DBNull remark becomes an empty string.
            If Not IsDBNull(r8.Fields("remarks").Value.ToString) Then
                myform.MSHFlexGrid1.TextMatrix(mc, 6) = r8.Fields("remarks").Value.ToString()
            End If
            ' Payment details are written only when both mopno and mopdate are non-null. A voucher
            ' row whose header is missing from the left join leaves column 8 blank.
            If Not IsDBNull(r8.Fields("mopno").Value) Then
                If Not IsDBNull(r8.Fields("mopdate").Value) Then
                    myform.MSHFlexGrid1.TextMatrix(mc, 8) = "No. " & LTrim(RTrim(r8.Fields("mopno").Value.ToString)) & " Dt." & r8.Fields("mopdate").Value & ", " & LTrim(RTrim(r8.Fields("moppay").Value.ToString)) & ", " & LTrim(RTrim(r8.Fields("mopbank").Value.ToString))
                End If
            End If
            ' Column 9 receives the document summary, or the empty string for types that do not
            ' compute one.
            myform.MSHFlexGrid1.TextMatrix(mc, 9) = p_desc
            ' rstcount counts how many of the adjustment queries below returned rows for this
            ' transaction. Column 7 is filled only when it ends above zero.
            rstcount = 0
            ' For a money receipt, each query lists adjustvalue rows of type 15 whose fromno is
            ' this receipt, split by target totype. A further query lists type 11 rows pointing at
            ' it by tono. p_buil starts with "(" for this type.
            If r8.Fields("type").Value = "6" Then
                p_buil = "("
                ' sno is quoted into the SQL as text, so fromno and tono are matched as strings.
                Sql = "select adjustvalue.* from  adjustvalue where (" & "type = 15 ) and " _
                    & "totype = 'Distribution' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        ' The WHERE clause already restricts rows to type 15, so the label is
                        ' written in front of every row. One Distribution row with tono 45 and
                        ' amount 1000 gives "(SALE/45, Amt.1000,".
                        If r9.Fields("type").Value = 15 Then
                            p_buil = p_buil & "SALE/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 15 ) and " _
                    & "totype = 'Opening' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 15 Then
                            p_buil = p_buil & "OPS/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If


                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 15 ) and " _
                    & "totype = 'TransferOut' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 15 Then
                            ' The TransferOut label is read from r7, the first Parameter row,
                            ' rather than from rsun5.
                            p_buil = p_buil + r7.Fields("toutreportword").Value + "/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                ' This query looks in the reverse direction: type 11 rows whose tono is this
                ' receipt, listed by their fromno.
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 11) " _
                    & " and tono in('" & LTrim(r8.Fields("sno").Value) & "')"

                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 11 Then
                            p_buil = p_buil + "SALE/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

            ElseIf r8.Fields("type").Value = "7" Then
                ' A voucher lists its type 4 adjustments against purchases, transfers in, journals
                ' and opening entries in that order. p_buil is not given an opening "(" for this
                ' type, so column 7 has a closing bracket only.
                Sql = "select adjustvalue.* from  adjustvalue where (" & "type = 4 ) and " _
                    & "totype = 'Purchase' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 4 Then
                            p_buil = p_buil & "PUR/"

                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

                p_sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 4 ) and " _
                    & "totype = 'TransferIn' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(p_sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 4 Then
                            p_buil = p_buil + r7.Fields("tinreportword").Value + "/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 4 ) and " _
                    & "totype = 'Journal' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 4 Then
                            p_buil = p_buil + "JRL/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop

                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 4 ) and " _
                    & "totype = 'Opening' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 4 Then
                            p_buil = p_buil + "OPUR/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop

                End If

                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

            ElseIf r8.Fields("type").Value = "8" Then
                ' A journal lists type 21 adjustments by target kind, then type 20 adjustments,
                ' then type 4 rows whose tono is this journal. Each kind gets its own prefix such
                ' as PUR, OCR, CDT or JRL.
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 21 ) and " _
                    & "totype = 'Purchase' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 21 Then
                            p_buil = p_buil & "PUR/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If

                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 21 ) and " _
                    & "totype = 'TransferIn' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 21 Then
                            p_buil = p_buil + r7.Fields("tinreportword").Value + "/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 21 ) and " _
                    & "totype = 'OpeningCR' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 21 Then
                            p_buil = p_buil & "OCR/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                Sql = "select adjustvalue.* from  adjustvalue where " _
                & "(type = 21 ) and " _
                & "totype = 'CreditNote' and fromno in ('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 21 Then
                            p_buil = p_buil & "CDT/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 21 ) and " _
                    & "totype = 'Journal' and fromno in ('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 21 Then
                            p_buil = p_buil & "JRL/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 20 ) and " _
                    & "totype = 'Distribution' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 20 Then
                            p_buil = p_buil & "SALE/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                ' The type 20 Opening rows are labelled O-Dist, to tell them apart from the type
                ' 20 Distribution rows labelled SALE above.
                Sql = "select adjustvalue.* from  adjustvalue where type = 20 " _
                & " and totype = 'Opening' and fromno in ('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 20 Then
                            p_buil = p_buil & "O-Dist/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 20 ) and " _
                    & "totype = 'TransferOut' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 20 Then
                            p_buil = p_buil + r7.Fields("toutreportword").Value + "/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
                ' Only tono, amount, type and totype are selected here, and the match is on tono.
                ' Each row is shown by its tono, so the value printed is this journal's own
                ' number.
                Sql = "select tono,amount,type,totype from  adjustvalue" _
                & " where (type = 4)  and totype = 'Journal' and tono in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 4 Then
                            p_buil = p_buil & "VHR/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If


            ElseIf r8.Fields("type").Value = "12" Then 'Transfer in
                ' For transfers in, the label is written once before the rows rather than once per
                ' row. Two type 4 rows from fromno 7 and 9 give "VHR/7, Amt.x,9, Amt.y,".
                Sql = "select adjustvalue.* from  adjustvalue where type = 4" _
              & " and totype = 'Purchase' and tono in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    p_buil = p_buil & "VHR/"
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

                Sql = "select adjustvalue.* from  adjustvalue where type = 21" _
                    & " and totype = 'Purchase' and tono in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    p_buil = p_buil & "JRL/"
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If


            ElseIf r8.Fields("type").Value = "1" Then
                ' For a sale, rows where this sale is the fromno are listed first. Type 1 rows
                ' show OCR when totype is Credit and CDT otherwise, and type 11 rows show MRT. The
                ' tono passes through Val, so "007" is shown as 7.
                Sql = "select adjustvalue.* from  adjustvalue where (" & "type = 1 or type = 11) and " _
                    & "fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                p_buil = "("
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 1 Then
                            If r9.Fields("totype").Value = "Credit" Then
                                p_buil = p_buil & "OCR/"
                            Else
                                p_buil = p_buil & "CDT/"
                            End If
                        ElseIf r9.Fields("type").Value = 11 Then
                            p_buil = p_buil & "MRT/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(Val(r9.Fields("tono").Value))) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

                ' The sale's incoming adjustments are then listed by fromno: credit notes (3),
                ' receipts (15) and journals (20) that target it as Distribution.
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 3 or type = 20 or type = 15) and " _
                    & "totype = 'Distribution' and tono in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 3 Then
                            p_buil = p_buil & "CDT/"
                        ElseIf r9.Fields("type").Value = 15 Then
                            p_buil = p_buil & "MRT/"
                        ElseIf r9.Fields("type").Value = 20 Then
                            p_buil = p_buil & "JRL/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If

                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

            ElseIf r8.Fields("type").Value = "2" Then 'Sales
                ' For wholesale rows, every type 1 adjustment whose tono is this invoice is listed
                ' under SALE.
                p_buil = "("
                Sql = "select adjustvalue.* from  adjustvalue where type = 1" _
                    & " and tono in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 1 Then
                            p_buil = p_buil & "SALE/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If


            ElseIf r8.Fields("type").Value = "3" Then
                ' A credit note lists the journal adjustments aimed at it. Its Opening adjustments
                ' are added by the second If block further down.
                Sql = "select adjustvalue.* from  adjustvalue where type = 21" _
                    & " and totype = 'CreditNote' and tono in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 21 Then
                            p_buil = p_buil & "JRL/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

            ElseIf r8.Fields("type").Value = "4" Then
                ' A debit note lists its type 3 Distribution adjustments here, and its TransferOut
                ' adjustments in the following block.
                Sql = "select adjustvalue.* from  adjustvalue where " _
                    & "(type = 3) and " _
                    & "totype = 'Distribution' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 3 Then
                            p_buil = p_buil & "SALE/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop

                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

            End If
            ' This is a separate If that runs after the chain above. For types 4 and 3 it appends
            ' one more query's results to the same p_buil and rstcount.
            If r8.Fields("type").Value = "4" Then
                Sql = "select adjustvalue.* from  adjustvalue where " _
              & "(type = 3) and " _
                   & "totype = 'TransferOut' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 3 Then
                            p_buil = p_buil + r7.Fields("toutreportword").Value + "/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If

            ElseIf r8.Fields("type").Value = "3" Then
                Sql = "select adjustvalue.* from  adjustvalue where " _
                   & "(type = 3) and " _
                   & "totype = 'Opening' and fromno in('" & LTrim(r8.Fields("sno").Value) & "')"
                r9 = New ADODB.Recordset
                r9.Open(Sql, cny, adOpenStatic, adLockUnspecified)
                If r9.RecordCount > 0 Then
                    r9.MoveFirst()
                    rstcount = rstcount + 1
                    Do While r9.EOF = False
                        If r9.Fields("type").Value = 3 Then
                            p_buil = p_buil & "O-Dist/"
                        End If
                        p_buil = p_buil & LTrim(RTrim(r9.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(r9.Fields("amount").Value))) & ","
                        r9.MoveNext()
                    Loop
                End If
                If Not IsNothing(r9) Then
                    If r9.State = 1 Then r9.Close()
                    r9 = Nothing
                End If
            End If
            ' The closing bracket is added and column 7 written only when at least one query
            ' returned rows. Otherwise the cell stays blank.
            If rstcount > 0 Then
                p_buil = p_buil & ")"
                myform.MSHFlexGrid1.TextMatrix(mc, 7) = p_buil
            End If
            ' The row index moves forward in step with the record, so the next record writes on
            ' the row added at the start of its pass.
            mc = mc + 1
            r8.MoveNext()
        Loop
        If Not IsNothing(r8) Then
            If r8.State = 1 Then r8.Close()
            r8 = Nothing
        End If
        ' mc is recomputed from Rows after one extra row is added, so the TOTAL row is always the
        ' last row in the grid.
        mc = mc + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        mc = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.row = mc - 1
        myform.MSHFlexGrid1.col = 0
        ' The first cell of the row just before TOTAL is coloured blue.
        myform.MSHFlexGrid1.Cellbackcolor = Drawing.Color.Blue

        myform.MSHFlexGrid1.row = mc
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.Cellfontbold = True

        myform.MSHFlexGrid1.TextMatrix(mc, 1) = "TOTAL : "

        myform.MSHFlexGrid1.row = mc
        myform.MSHFlexGrid1.col = 3
        myform.MSHFlexGrid1.Cellfontbold = True

        ' Credits total into column 4 and debits into column 3, matching the columns the rows use.
        ' The bold flags set just before apply to those same two cells.
        myform.MSHFlexGrid1.TextMatrix(mc, 4) = crtot

        myform.MSHFlexGrid1.row = mc
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.Cellfontbold = True

        myform.MSHFlexGrid1.TextMatrix(mc, 3) = drtot

        myform.MSHFlexGrid1.row = mc
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.Cellfontbold = True

        ' The closing balance uses the same zero rule as the rows, so a balance of exactly zero is
        ' labelled Cr.
        If p_brk > 0 Then
            myform.MSHFlexGrid1.TextMatrix(mc, 5) = Format(Val(p_brk), "########0.00") & " Dr."
        Else
            myform.MSHFlexGrid1.TextMatrix(mc, 5) = Format(Val(p_brk * -1), "########0.00") & " Cr."
        End If
        ' r7 is closed only here. rsun5 and r6 are not closed in this function.
        If Not IsNothing(r7) Then
            If r7.State = 1 Then r7.Close()
            r7 = Nothing
        End If

        ' The progress window opened on the first record is closed with the handle that
        ' pmsSetProcess returned. When r8 had no rows, ret still holds its default value.
        Call pmsCloseProcess(ret)


        mc = mc + 1

        ' A blank row is left after TOTAL, and mc becomes the new row count.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        mc = myform.MSHFlexGrid1.Rows

        ' The connection is closed only if it is still open. An early return from the progress
        ' check closes it there instead.
        If cny.State = 1 Then
            cny.Close()
            cny = Nothing
        End If
        ' The caller receives the grid's final row count, returned as an Object.
        Return mc

    End Function
#End Region
End Class
