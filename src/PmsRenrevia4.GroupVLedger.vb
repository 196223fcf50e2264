Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4

    Public Function GroupVLedger(ByRef myform As Object, ByRef constring As String, ByRef UseReportDateUniv As Object, ByRef p_Dt1 As Object, ByRef p_Dt2 As Object, ByRef cdt1 As Date, ByRef cdt2 As Date, ByRef acc As Object, ByRef I As Object, ByRef qtype As Object, ByRef P_TCOM1 As Object, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "") As Object
        ' With this in force, any statement that raises an error is skipped and the next one runs.
        ' A failed connection open, a failed query or a bad field conversion therefore does not
        ' stop the report; later lines work on whatever state is left. The function still reaches
        ' its return unless a cancel check exits first.
        On Error Resume Next
        ' This single connection serves every query in the function. It is closed on each cancel
        ' exit and again at the end if it is still open.
        Dim ConnectionAlias As New ADODB.Connection
        ConnectionAlias.Open(constring)
        ' xbal adds up every interest amount computed below, across all parties, since nothing in
        ' the party loop resets it. irate holds the current party's interestrate field each time
        ' interest is worked out.
        Dim xbal, irate As Double
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim m_rs As New ADODB.Recordset
        ' ainvno takes the left-trimmed voucher number of each rsbal row as that row is written.
        Dim ainvno As String
        ' intersum holds the interest for the row above the current one and is zeroed after every
        ' written row, so it never carries over between rows. netdebit is the posted debit-note
        ' total that decides which rows rsdebit receives.
        Dim intersum, netdebit As Double
        Dim snewtrancounter As Integer
        Dim rsinterestdetail As New ADODB.Recordset
        Dim rsvoucher As New ADODB.Recordset
        Dim rsfreight2 As New ADODB.Recordset
        Dim rsdebit As New ADODB.Recordset
        Dim rscredit As New ADODB.Recordset
        Dim rsjournal As New ADODB.Recordset
        Dim rsmoneycr As New ADODB.Recordset
        Dim rsmoneydr As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rsmjournal As New ADODB.Recordset
        Dim rsfooter As New ADODB.Recordset
        Dim rspartylist As New ADODB.Recordset
        Dim rscompany As New ADODB.Recordset
        ' lastkeyvalue holds the pcode of the party being printed. It filters the per-party
        ' voucher queries and also chooses which document recordset, if any, is listed for that
        ' party.
        Dim lastkeyvalue As Long
        Dim rspartyinfo_drline As New ADODB.Recordset
        Dim rspartyinfo_crline As New ADODB.Recordset
        Dim rsfcr As New ADODB.Recordset
        Dim rsfdr As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        ' grossbal is the running balance of the current party: positive means debit and negative
        ' means credit. It is always shown as an absolute value followed by Dr. or Cr.
        Dim grossbal As Double
        Dim act As Object
        Dim trancounter As Object
        Dim pname As String
        Dim strSelect, strQuery1, strQuery2, strQuery4, strQuery5, strQuery6, docstr, strQuery8 As String
        ' The party list, ordered by name, and the company table are loaded once. They are then
        ' handed to MR_ReturnBalance for every party in the loop below.
        strSelect = "select * from party order by pname"
        ' The close, release and recreate steps make sure Open is called on a closed recordset,
        ' because ADO raises an error when Open is called on one that is already open.
        If rspartylist.State = 1 Then
            rspartylist.Close()
        End If
        rspartylist = Nothing
        rspartylist = New ADODB.Recordset
        ' adOpenStatic gives a static cursor, whose RecordCount is a real row count. The
        ' RecordCount tests further down depend on that.
        rspartylist.Open(strSelect, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
        strSelect = "select * from company"
        If rscompany.State = 1 Then
            rscompany.Close()
        End If
        rscompany = Nothing
        rscompany = New ADODB.Recordset
        ' The company recordset is opened statically like the party list and is only passed on, to
        ' MR_ReturnBalance.
        rscompany.Open(strSelect, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
        Dim strQuery11, strQuery12, strQuery13 As String
        Dim moppay, mopbank, mopno As String
        ' cdate is bracketed because CDate is a Visual Basic keyword. It is set to cdt1 at the
        ' start of every party block.
        Dim [cdate], ndate, dcreditdate2 As Date
        ' cbal and dbal are the per-party totals of the credit and debit columns that the Total
        ' row prints. They are reset for every party.
        Dim cbal, dbal As Double
        Dim cleardate, mopdate As Date
        Dim rs29, rs28 As ADODB.Recordset
        rs29 = New ADODB.Recordset
        rs28 = New ADODB.Recordset
        cbal = 0
        dbal = 0
        Dim rsbal As New ADODB.Recordset
        Dim rsfreight1 As New ADODB.Recordset
        Dim rspur As New ADODB.Recordset
        Dim mrqcr As String
        Dim vrqcr As String
        Dim jrlqcr As String
        Dim mjrlqcr As String
        Dim footerqcr As String
        Dim mrqdr As String
        Dim vrqdr As String
        Dim jrlqdr As String
        Dim mjrlqdr As String
        Dim footerqdr As String
        ' The names say which document table each query reads and which side it takes (cr or dr).
        ' The unsuffixed ones are grouped per document for the current party. The ones ending in 2
        ' list every detail line of every party for the counterparty lookup.
        Dim mrqcr2, mrqdr2, vrqcr2, vrqdr2, jrlqcr2, jrlqdr2, footerqcr2, footerqdr2, mjrlqcr2, mjrlqdr2 As String
        ' P_TCOM1 is pasted straight into the IN list, so it must already be a comma-separated
        ' list of numeric party codes, for example "2,3,7". Str puts a blank before positive
        ' numbers, and LTrim removes it, so acc = 4 becomes "4".
        strSelect = "Select party.* from  party where  PARTY.pcode In (" & P_TCOM1 & ")" & " And accounttype = " & LTrim(Str(acc))
        ' The query that actually runs is written inline with the same text as strSelect. It is
        ' opened statically, and each row it returns becomes one ledger block.
        rspartyinfo_drline.Open("select party.* from  party where  PARTY.pcode IN (" & P_TCOM1 & ")" & "And accounttype = " & LTrim(Str(acc)), ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
        If rspartyinfo_drline.RecordCount > 0 Then
            rspartyinfo_drline.MoveFirst()
        End If
        Do While Not rspartyinfo_drline.EOF
            ' The progress routine is polled before each party. When it returns True, the
            ' connection is closed and the function exits at once. That run then writes no Total
            ' row, makes no user log entry and leaves the Object result at Nothing.
            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then
                ConnectionAlias.Close()
                Exit Function
            End If
            ' The totals restart here, so each Total row covers only its own party's block.
            grossbal = 0
            cbal = 0
            dbal = 0
            lastkeyvalue = rspartyinfo_drline.Fields("pcode").Value
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            I = (I + 2)
            ' CellBackColor acts on the current cell, so row and col must be set before the
            ' colour. The Total row repeats this select-then-colour pattern for each cell it
            ' paints.
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 1) = rspartyinfo_drline.Fields("pname").Value
            I = I + 1
            [cdate] = cdt1
            snewtrancounter = 0
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.TextMatrix(I, 1) = "Op. Bal. "
            ' act remembers the opening-balance row. The interest steps below compare I - 1 with
            ' it, so interest is never written onto that row.
            act = I
            ' MR_ReturnBalance is called with its own connection string, the party code and cdt1.
            ' Its result seeds grossbal, so every running balance later in the block starts from
            ' it.
            grossbal = MR_ReturnBalance(constring, lastkeyvalue, cdt1, 1, 1, rspartylist, rscompany)
            ' A zero balance counts as debit here and prints "0.00 Dr.". The document and voucher
            ' rows below test for greater than zero instead, so there a zero balance prints "0.00
            ' Cr.".
            If grossbal >= 0 Then
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal, "########0.00") & " " & "Dr."
            ElseIf grossbal < 0 Then
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal * -1, "########0.00") & " " & "Cr."
            End If
            I = I + 1
            ' Purchases and posted transfers in are not filtered by party, and this set is read
            ' only when the party's pcode is 2. The dates go between # delimiters as text, so
            ' p_Dt1 and p_Dt2 must turn into a form the database engine accepts as a date literal.
            strQuery1 = "select 'A' as doctype,party.pcode,party.pname,'PUR-' & purchase.sno AS billno,purchase.sno,purchase.sdate as billdate,purchase.gross,purchase.proddis,purchase.total,purchase.remarks,'' as acctype from purchase left join party on purchase.pcode=party.pcode where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            strQuery2 = "select 'B' as doctype,party.pcode,party.pname,'TIN-' & transferin.sno AS billno,transferin.sno,transferin.sdate as billdate,transferin.gross,transferin.proddis,transferin.total,transferin.remarks,'' as acctype from transferin left join party on transferin.pcode=party.pcode where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and transferin.postinginaccount = true "
            ' Rows are ordered by billdate, then doctype, then sno. This puts purchases ('A')
            ' ahead of transfers in ('B') on the same day, and that order is the order in which
            ' the running balance moves.
            docstr = "select doctype,pcode,pname,billno,sno,billdate,gross,proddis,total,remarks,acctype from (" & strQuery1 & " union all " & strQuery2 & ") order by billdate,doctype,sno"
            rspur = Nothing
            rspur = New ADODB.Recordset
            rspur.Open(docstr, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
            ' Sales, wholesale invoices and posted transfers out are fetched for all parties, and
            ' this set is read only when pcode is 3. Each branch supplies its own discount column
            ' under the name prodwisediscount, so the three parts of the union share one shape.
            strQuery4 = "select 'A' as doctype,party.pcode,party.pname,'SALE-' & Sale.invno as billno,Sale.csno AS sno,Sale.invdate as billdate,Sale.gross,Sale.prodwisediscount,sale.total,Sale.remarks,'' as acctype from sale left join party on Sale.pcode=Party.pcode where Sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            strQuery5 = "select 'B' as doctype,party.pcode,party.pname,'WHL-' & WholeSale.invno as billno,WholeSale.invno AS sno,WholeSale.invdate as billdate,WholeSale.gross,WholeSale.prodwisediscount,wholesale.total,WholeSale.remarks,'' as acctype from WholeSale left join party on WholeSale.pcode=Party.pcode where WholeSale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            strQuery6 = "select 'C' as doctype,party.pcode,party.pname,'TOUT-' & Transferout.invno as billno,Transferout.csno AS sno,Transferout.invdate as billdate,Transferout.gross,Transferout.prodwisediscount,Transferout.total,Transferout.remarks,'' as acctype from transferout left join party on transferout.pcode=Party.pcode where transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and transferout.postinginaccount = true "
            ' sno is renamed csno here. The sale listing below reads billdate, pname, gross,
            ' billno, total, prodwisediscount and remarks.
            docstr = "select doctype,pcode,pname,billno,sno as csno,billdate,gross,prodwisediscount,total,remarks,acctype from (" & strQuery4 & " union all " & strQuery5 & " union all " & strQuery6 & ") order by billdate,doctype,sno"
            rssale = Nothing
            rssale = New ADODB.Recordset
            rssale.Open(docstr, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
            netdebit = 0
            If rsparty.State = 1 Then
                rsparty.Close()
            End If
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' This sums amount minus lessdiscount over posted debit notes in the range. When no
            ' rows match, the sum is Null and netdebit stays 0.
            rsparty.Open("select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and postinginaccount = true ", ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(rsparty.Fields("puractot").Value) Then
                ' Format rounds to two decimals before CDbl converts back, so a sum of 480.004
                ' becomes 480.
                netdebit = CDbl(Format(rsparty.Fields("puractot").Value, "#########0.00"))
            End If
            If rsparty.State = 1 Then
                rsparty.Close()
            End If
            strQuery11 = "select 'A' as doctype,Party.pcode,Party.pname,'DBT-' & debit.creditno as billno,debit.creditno AS sno,debit.creditdate AS billdate,debit.gross,debit.lessdiscount,debit.amount,debit.remarks,'' as acctype from debit left join party on debit.pcode=party.pcode where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debit.postinginaccount = true "
            strQuery12 = "select 'B' as doctype,party.pcode,party.pname,'PUR-' & purchase.sno AS billno,purchase.sno,purchase.sdate as billdate,purchase.gross,purchase.otheradj as lessdiscount,0 as amount,purchase.remarks,'' as acctype from purchase left join party on purchase.pcode=party.pcode where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            strQuery13 = "select 'C' as doctype,party.pcode,party.pname,'TIN-' & transferin.sno AS billno,transferin.sno,transferin.sdate as billdate,transferin.gross,transferin.otheradj as lessdiscount,0 as amount,transferin.remarks,'' as acctype from transferin left join party on transferin.pcode=party.pcode where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and transferin.postinginaccount = true "
            ' This chooses what rsdebit contains. When netdebit is nonzero, only debit notes ('A')
            ' are listed. When it is 0, the purchase ('B') and transfer-in ('C') rows are added as
            ' well, with otheradj as lessdiscount and a zero amount. A zero can mean no posted
            ' notes, or notes whose net cancels out.
            docstr = "select doctype,pcode,pname,billno,sno,billdate,gross,lessdiscount,amount,remarks,acctype from (" & strQuery11 & ") order by billdate,doctype,sno"
            If netdebit = 0 Then
                docstr = "select doctype,pcode,pname,billno,sno,billdate,gross,lessdiscount,amount,remarks,acctype from (" & strQuery11 & " union all " & strQuery12 & " union all " & strQuery13 & ") order by billdate,doctype,sno"
            End If
            rsdebit = Nothing
            rsdebit = New ADODB.Recordset
            rsdebit.Open(docstr, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
            ' strQuery13 is reused here for the credit-note query. val(creditno) sorts note
            ' numbers numerically within a day, so note 9 comes before note 10 rather than after
            ' it.
            strQuery13 = "select 'E' as doctype,Party.pcode,Party.pname,'CDT-' & credit.creditno as billno,credit.creditno AS sno,credit.creditdate AS billdate,credit.gross,credit.lessdiscount,credit.amount,credit.remarks,'' as acctype from credit left join party on credit.pcode=party.pcode where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and credit.postinginaccount = true order by [creditdate],val(creditno)"
            rscredit = Nothing
            rscredit = New ADODB.Recordset
            rscredit.Open(strQuery13, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
            ' Each receipt that has CR detail lines for this party becomes one row: its cramount
            ' lines are summed into mfromtot3, and mtotot3 is 0. The next four queries repeat the
            ' pattern for voucher ('J'), journal ('H'), footer ('K') and mjournal ('L') documents.
            ' That doctype letter later drives both the sort order and the counterparty lookup.
            mrqcr = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate,sum(moneydetail.cramount) as mfromtot3,0 as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And moneydetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate "
            vrqcr = "select 'J' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate,sum(voucherdetail.cramount) as mfromtot3,0 as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And voucherdetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate "
            jrlqcr = "select 'H' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate,sum(journaldetail.cramount) as mfromtot3,0 as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And journaldetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate "
            ' footerdetail has no payment-mode columns, so this query selects literal empty
            ' strings and Nulls in those positions. This keeps its column count and order equal to
            ' the other nine queries in the union.
            footerqcr = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3,'' as mop,'' as mopno,null as mopdate,'' as moppay,'' as mopbank,null as cleardate,sum(footerdetail.cramount) as mfromtot3,0 as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And footerdetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
            mjrlqcr = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate,sum(mjournaldetail.cramount) as mfromtot3,0 as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And mjournaldetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate "
            '' Dr Logic Start
            mrqdr = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate,0 as mfromtot3,sum(moneydetail.dramount) as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And moneydetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate "
            ' These are the DR mirrors of the queries above: dramount sums go into mtotot3 and
            ' mfromtot3 is 0. They use the same doctype letters, so both sides of a document sort
            ' together.
            vrqdr = "select 'J' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate,0 as mfromtot3,sum(voucherdetail.dramount) as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And voucherdetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate "
            jrlqdr = "select 'H' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate,0 as mfromtot3,sum(journaldetail.dramount) as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And journaldetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate "
            footerqdr = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3,'' as mop,'' as mopno,null as mopdate,'' as moppay,'' as mopbank,null as cleardate,0 as mfromtot3,sum(footerdetail.dramount) as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And footerdetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
            mjrlqdr = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate,0 as mfromtot3,sum(mjournaldetail.dramount) as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And mjournaldetail.pcode = " & LTrim(Str(lastkeyvalue)) & " group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate "
            ' The ten queries are merged and grouped again. Because acctype3 is a grouping column,
            ' a document holding both CR and DR lines for this party yields two rows, one per
            ' side, each with only its own sum. Sorting by invdate, doctype and csno fixes the
            ' order the running balance follows.
            docstr = "select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,acctype3 as acctype,mop,mopno,mopdate,sum(mfromtot3) as cramount,sum(mtotot3) as dramount from (" & mrqcr & " union all " & vrqcr & " union all " & jrlqcr & " union all " & footerqcr & " union all " & mjrlqcr & " union all " & mrqdr & " union all " & vrqdr & " union all " & jrlqdr & " union all " & footerqdr & " union all " & mjrlqdr & ") group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,acctype3,mop,mopno,mopdate order by invdate,doctype,csno"
            rsbal = Nothing
            rsbal = New ADODB.Recordset
            ' rsbal is listed for every party, whatever its pcode, after any document listing.
            rsbal.Open(docstr, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
            '' Dr Logic End
            mrqcr2 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.cramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            mrqdr2 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.dramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' Vouchers carry the prefix 'VHR-' here and 'VCH-' in rsbal. The lookup below matches
            ' only on doctype and sno, so the bill numbers never have to agree.
            vrqcr2 = "select 'J' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.cramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            vrqdr2 = "select 'J' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.dramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            jrlqcr2 = "select 'H' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.cramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            jrlqdr2 = "select 'H' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.dramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            footerqcr2 = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.cramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            footerqdr2 = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.dramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            mjrlqcr2 = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.cramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            mjrlqdr2 = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.dramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' Lines with a zero amount are dropped. acctype is upper-cased into acctype2 so the
            ' filters below can compare it exactly with 'CR' and 'DR'.
            strQuery8 = "Select doctype,pcode,pname,billno as invno,sno,billdate as invdate,gross,roundedoff,remarks,ucase(acctype) as acctype2 from (" & mrqcr2 & " union all " & mrqdr2 & " union all " & vrqcr2 & " union all " & vrqdr2 & " union all " & jrlqcr2 & " union all " & jrlqdr2 & " union all " & footerqcr2 & " union all " & footerqdr2 & " union all " & mjrlqcr2 & " union all " & mjrlqdr2 & ") where roundedoff<>0 Order by billdate,doctype,iif(isnull(sno)=false,VAL(sno)) "
            rsfreight2 = Nothing
            rsfreight2 = New ADODB.Recordset
            rsfreight2.Open(strQuery8, ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
            ' This second cancel check comes after all queries for the party are open. Cancelling
            ' here also skips this party's Total row and the user log.
            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then
                ConnectionAlias.Close()
                Exit Function
            End If
            ' The party's own code chooses the listing: pcode 2 lists rspur, 3 lists rssale, 6
            ' lists rsdebit and 7 lists rscredit. Any other party gets only its opening balance,
            ' its voucher rows and its total.
            If lastkeyvalue = 2 Then
                If rspur.State = 1 Then
                    If rspur.RecordCount > 0 Then
                        ' Both dates are cleared so that a date left over from another party
                        ' cannot match the first row. trancounter counts the rows already written,
                        ' so the date-change test never fires on the first row.
                        ndate = Nothing
                        dcreditdate2 = Nothing
                        trancounter = 0
                        Do While Not rspur.EOF
                            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then
                                ConnectionAlias.Close()
                                Exit Function
                            End If
                            ' ndate is the current row's date. It is compared with dcreditdate2,
                            ' the previous row's date, which is stored after the test.
                            ndate = rspur.Fields("billdate").Value
                            ' Interest is written onto the row above (I - 1), and only once a row
                            ' with a new date arrives. All same-day rows are in by then, so the
                            ' figure uses that day's closing balance. The I - 1 <> act test keeps
                            ' interest off the opening-balance row, which is what the first row of
                            ' the listing would otherwise hit.
                            If I - 1 <> act Then
                                If rspur.RecordCount > 1 Then
                                    If ndate <> dcreditdate2 And trancounter <> 0 Then
                                        ' The rate is read fresh from the party row for each
                                        ' interest line, and column 7 shows it as stored.
                                        irate = rspartyinfo_drline.Fields("interestrate").Value
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                        ' This is one day's interest at an annual percentage:
                                        ' balance times rate, divided by 100 and by 365. With
                                        ' grossbal 10000 and interestrate 18 it gives 10000 × 18 /
                                        ' 36500 = 4.93. The number of days between the two dates
                                        ' does not enter the formula.
                                        intersum = intersum + (grossbal * irate / 36500)
                                        xbal = xbal + intersum
                                        ' A negative result keeps its minus sign and still gets
                                        ' "Cr" appended, so -4.93 prints as "-4.93Cr".
                                        If intersum > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                        End If
                                        ' Column 9 shows the balance plus the interest, but the
                                        ' suffix follows the balance alone. A 10000 debit balance
                                        ' with 4.93 interest prints as "10004.93Dr".
                                        If grossbal > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                        End If
                                    End If
                                Else
                                    ' With a single record this branch applies the same interest
                                    ' step as the one above, without the date-change condition.
                                    irate = rspartyinfo_drline.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                    intersum = intersum + (grossbal * irate / 36500)
                                    xbal = xbal + intersum
                                    If intersum > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                    End If
                                    If grossbal > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                    End If
                                End If
                            End If
                            ' The date is remembered here, after the test, so the next row
                            ' compares against it.
                            dcreditdate2 = rspur.Fields("billdate").Value
                            trancounter = trancounter + 1
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rspur.Fields("billdate").Value, "dd/MM/yyyy")
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rspur.Fields("pname").Value.ToString)) & " " & Format(rspur.Fields("gross").Value, "#########0.00")
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = LTrim(RTrim(rspur.Fields("billno").Value))
                            ' Purchase rows post to the debit column as total minus proddis, and
                            ' the same figure is added to dbal and grossbal. For example, total
                            ' 1200 with proddis 50 writes 1150.00 and raises the balance by 1150.
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(rspur.Fields("total").Value - rspur.Fields("proddis").Value, "########0.00")
                            dbal = dbal + (rspur.Fields("total").Value - rspur.Fields("proddis").Value)
                            myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                            grossbal = grossbal + (rspur.Fields("total").Value - rspur.Fields("proddis").Value)
                            If grossbal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal, "########0.00") & " " & "Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal * -1, "########0.00") & " " & "Cr."
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rspur.Fields("remarks").Value.ToString
                            I = I + 1
                            ' intersum is zeroed after every row, so each interest figure covers
                            ' only its own day and is not added into the next one.
                            intersum = 0
                            rspur.MoveNext()
                        Loop
                        ' After the loop, the last row gets its interest here, because no later
                        ' row with a new date will trigger it.
                        irate = rspartyinfo_drline.Fields("interestrate").Value
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                        intersum = intersum + (grossbal * irate / 36500)
                        xbal = xbal + intersum
                        If intersum > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                        End If
                        If grossbal > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                        End If
                    End If
                End If
            ElseIf lastkeyvalue = 3 Then
                If rssale.State = 1 Then
                    If rssale.RecordCount > 0 Then
                        ndate = Nothing
                        dcreditdate2 = Nothing
                        trancounter = 0
                        ' The sale listing uses the same date-change interest pattern as the
                        ' purchase listing, with the rate taken from the party row.
                        Do While Not rssale.EOF
                            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then
                                ConnectionAlias.Close()
                                Exit Function
                            End If
                            ndate = rssale.Fields("billdate").Value
                            If I - 1 <> act Then
                                If rssale.RecordCount > 1 Then
                                    If ndate <> dcreditdate2 And trancounter <> 0 Then
                                        irate = rspartyinfo_drline.Fields("interestrate").Value
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                        intersum = intersum + (grossbal * irate / 36500)
                                        xbal = xbal + intersum
                                        If intersum > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                        End If
                                        If grossbal > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                        End If
                                    End If
                                Else
                                    irate = rspartyinfo_drline.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                    intersum = intersum + (grossbal * irate / 36500)
                                    xbal = xbal + intersum
                                    If intersum > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                    End If
                                    If grossbal > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                    End If
                                End If
                            End If
                            dcreditdate2 = rssale.Fields("billdate").Value
                            trancounter = trancounter + 1
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rssale.Fields("billdate").Value, "dd/MM/yyyy")
                            ' Sales are credits. The particulars show gross in parentheses, while
                            ' the credit column holds total minus prodwisediscount, which raises
                            ' cbal and lowers grossbal. With total 800 and discount 30, the
                            ' balance drops by 770.
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(rssale.Fields("pname").Value.ToString) & "  (" & Format(rssale.Fields("gross").Value, "########0.00") & ")"
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = rssale.Fields("billno").Value
                            myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(rssale.Fields("total").Value - rssale.Fields("prodwisediscount").Value, "########0.00")
                            cbal = cbal + (rssale.Fields("total").Value - rssale.Fields("prodwisediscount").Value)
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                            grossbal = grossbal - (rssale.Fields("total").Value - rssale.Fields("prodwisediscount").Value)
                            If grossbal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal, "########0.00") & " " & "Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal * -1, "########0.00") & " " & "Cr."
                            End If
                            ' Remarks are written only when they are not Null, and the cell stays
                            ' empty otherwise.
                            If Not IsDBNull(rssale.Fields("remarks").Value) Then
                                myform.MSHFlexGrid1.TextMatrix(I, 6) = rssale.Fields("remarks").Value.ToString
                            End If
                            I = I + 1
                            intersum = 0
                            rssale.MoveNext()
                        Loop
                        ' The last sale row gets its closing interest here, as no later date
                        ' change will reach it.
                        irate = rspartyinfo_drline.Fields("interestrate").Value
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                        intersum = intersum + (grossbal * irate / 36500)
                        xbal = xbal + intersum
                        If intersum > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                        End If
                        If grossbal > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                        End If
                    End If
                End If
            ElseIf lastkeyvalue = 6 Then
                If rsdebit.State = 1 Then
                    If rsdebit.RecordCount > 0 Then
                        ndate = Nothing
                        dcreditdate2 = Nothing
                        trancounter = 0
                        ' The debit listing follows the same interest pattern. Its rows differ by
                        ' doctype below.
                        Do While Not rsdebit.EOF
                            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then
                                ConnectionAlias.Close()
                                Exit Function
                            End If
                            ndate = rsdebit.Fields("billdate").Value
                            If I - 1 <> act Then
                                If rsdebit.RecordCount > 1 Then
                                    If ndate <> dcreditdate2 And trancounter <> 0 Then
                                        irate = rspartyinfo_drline.Fields("interestrate").Value
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                        intersum = intersum + (grossbal * irate / 36500)
                                        xbal = xbal + intersum
                                        If intersum > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                        End If
                                        If grossbal > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                        End If
                                    End If
                                Else
                                    irate = rspartyinfo_drline.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                    intersum = intersum + (grossbal * irate / 36500)
                                    xbal = xbal + intersum
                                    If intersum > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                    End If
                                    If grossbal > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                    End If
                                End If
                            End If
                            dcreditdate2 = rsdebit.Fields("billdate").Value
                            trancounter = trancounter + 1
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rsdebit.Fields("billdate").Value, "dd/MM/yyyy")
                            ' Debit notes ('A') post to the credit column as amount minus
                            ' lessdiscount, which lowers grossbal and raises cbal. Amount 500 with
                            ' lessdiscount 20 writes 480.00 in credit.
                            If rsdebit.Fields("doctype").Value = "A" Then
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rsdebit.Fields("pname").Value.ToString)) & " " & Format(rsdebit.Fields("gross").Value, "#########0.00")
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = "DBT - " & LTrim(RTrim(rsdebit.Fields("billno").Value))
                                myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(rsdebit.Fields("amount").Value - rsdebit.Fields("lessdiscount").Value, "########0.00")
                                cbal = cbal + (rsdebit.Fields("amount").Value - rsdebit.Fields("lessdiscount").Value)
                                myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                                grossbal = grossbal - (rsdebit.Fields("amount").Value - rsdebit.Fields("lessdiscount").Value)
                            ElseIf rsdebit.Fields("doctype").Value = "B" Or rsdebit.Fields("doctype").Value = "C" Then
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rsdebit.Fields("pname").Value)) & " " & Format(rsdebit.Fields("gross").Value, "#########0.00")
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = LTrim(RTrim(rsdebit.Fields("billno").Value))
                                ' A positive otheradj is a debit that raises dbal and grossbal.
                                ' Zero or a negative value goes to the credit column as its
                                ' absolute value, so -15 prints 15.00 and lowers grossbal by 15.
                                If rsdebit.Fields("lessdiscount").Value > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(rsdebit.Fields("lessdiscount").Value, "########0.00")
                                    dbal = dbal + rsdebit.Fields("lessdiscount").Value
                                    grossbal = grossbal + rsdebit.Fields("lessdiscount").Value
                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                                Else
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(rsdebit.Fields("lessdiscount").Value * -1, "########0.00")
                                    grossbal = grossbal - (rsdebit.Fields("lessdiscount").Value * -1)
                                End If
                            End If
                            If grossbal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal, "########0.00") & " " & "Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal * -1, "########0.00") & " " & "Cr."
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rsdebit.Fields("remarks").Value.ToString
                            I = I + 1
                            intersum = 0
                            rsdebit.MoveNext()
                        Loop
                        ' The last debit-listing row gets its closing interest here.
                        irate = rspartyinfo_drline.Fields("interestrate").Value
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                        intersum = intersum + (grossbal * irate / 36500)
                        xbal = xbal + intersum
                        If intersum > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                        End If
                        If grossbal > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                        End If
                    End If
                End If
            ElseIf lastkeyvalue = 7 Then
                If rscredit.State = 1 Then
                    If rscredit.RecordCount > 0 Then
                        ndate = Nothing
                        dcreditdate2 = Nothing
                        trancounter = 0
                        ' The credit-note listing repeats the same date-change interest pattern.
                        Do While Not rscredit.EOF
                            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then
                                ConnectionAlias.Close()
                                Exit Function
                            End If
                            ndate = rscredit.Fields("billdate").Value
                            If I - 1 <> act Then
                                If rscredit.RecordCount > 1 Then
                                    If ndate <> dcreditdate2 And trancounter <> 0 Then
                                        irate = rspartyinfo_drline.Fields("interestrate").Value
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                        intersum = intersum + (grossbal * irate / 36500)
                                        xbal = xbal + intersum
                                        If intersum > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                        End If
                                        If grossbal > 0 Then
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                        End If
                                    End If
                                Else
                                    irate = rspartyinfo_drline.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                                    intersum = intersum + (grossbal * irate / 36500)
                                    xbal = xbal + intersum
                                    If intersum > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                                    End If
                                    If grossbal > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                                    End If
                                End If
                            End If
                            dcreditdate2 = rscredit.Fields("billdate").Value
                            trancounter = trancounter + 1
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rscredit.Fields("billdate").Value, "dd/MM/yyyy")
                            ' Credit notes post to the debit column as amount minus lessdiscount,
                            ' raising dbal and grossbal. This is the opposite direction to debit
                            ' notes.
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rscredit.Fields("pname").Value)) & " " & Format(rscredit.Fields("gross").Value, "#########0.00")
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = "CDT - " & LTrim(RTrim(rscredit.Fields("billno").Value))
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(rscredit.Fields("amount").Value - rscredit.Fields("lessdiscount").Value, "########0.00")
                            dbal = dbal + (rscredit.Fields("amount").Value - rscredit.Fields("lessdiscount").Value)
                            myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                            grossbal = grossbal + (rscredit.Fields("amount").Value - rscredit.Fields("lessdiscount").Value)
                            If grossbal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal, "########0.00") & " " & "Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal * -1, "########0.00") & " " & "Cr."
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rscredit.Fields("remarks").Value
                            I = I + 1
                            intersum = 0
                            rscredit.MoveNext()
                        Loop
                        ' The last credit-note row gets its closing interest here.
                        irate = rspartyinfo_drline.Fields("interestrate").Value
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rspartyinfo_drline.Fields("interestrate").Value
                        intersum = intersum + (grossbal * irate / 36500)
                        xbal = xbal + intersum
                        If intersum > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(intersum, "######0.00") & "Cr"
                        End If
                        If grossbal > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(grossbal + intersum, "######0.00") & "Dr"
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((grossbal + intersum) * -1, "######0.00") & "Cr"
                        End If
                    End If
                End If
            End If
            ' Voucher rows come after any document listing rather than merged with it by date.
            ' They get no interest columns, and their running balance continues from wherever the
            ' listing left grossbal.
            If rsbal.State = 1 Then
                If rsbal.RecordCount > 0 Then
                    Do While Not rsbal.EOF
                        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rsbal.Fields("invdate").Value, "dd/MM/yyyy")
                        myform.MSHFlexGrid1.TextMatrix(I, 2) = LTrim(rsbal.Fields("invno").Value)
                        ' ainvno records the voucher number of each row as it is written.
                        ainvno = LTrim(rsbal.Fields("invno").Value)
                        pname = ""
                        If UCase(rsbal.Fields("acctype").Value) = "DR" Then
                            ' For receipt, voucher, journal and mjournal rows, the name comes from
                            ' a line of the same document on the opposite side, so a DR row looks
                            ' for a CR line. Footer rows ('K') look on the same side instead. When
                            ' nothing matches, pname stays empty and the cell reads just "To ".
                            If rsbal.Fields("doctype").Value <> "K" Then
                                ' The filter matches doctype and sno as text. After filtering, the
                                ' current record is the first match in rsfreight2's date, doctype
                                ' and sno order, so when several lines match only the first name
                                ' is shown.
                                rsfreight2.Filter = "doctype='" & rsbal.Fields("doctype").Value & _
                                                "' and sno='" & rsbal.Fields("csno").Value & _
                                                "' and acctype2='CR'"
                                If rsfreight2.RecordCount > 0 Then
                                    pname = rsfreight2.Fields("pname").Value.ToString
                                End If
                                ' The filter is cleared after each use so the next lookup, and the
                                ' close at the end of the block, see the whole set.
                                rsfreight2.Filter = ADODB.FilterGroupEnum.adFilterNone
                            Else
                                rsfreight2.Filter = "doctype='" & rsbal.Fields("doctype").Value & _
                                                 "' and sno='" & rsbal.Fields("csno").Value & _
                                                 "' and acctype2='DR'"
                                If rsfreight2.RecordCount > 0 Then
                                    pname = rsfreight2.Fields("pname").Value.ToString
                                End If
                                rsfreight2.Filter = ADODB.FilterGroupEnum.adFilterNone
                            End If
                            ' DR rows read "To" plus the name and put dramount in the debit
                            ' column, adding it to dbal and grossbal.
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "To " & pname
                            myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                            dbal = dbal + rsbal.Fields("dramount").Value
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(rsbal.Fields("dramount").Value, "########0.00")
                            grossbal = grossbal + rsbal.Fields("dramount").Value
                        ElseIf UCase(rsbal.Fields("acctype").Value) = "CR" Then
                            If rsbal.Fields("doctype").Value <> "K" Then
                                rsfreight2.Filter = "doctype='" & rsbal.Fields("doctype").Value & _
                                                "' and sno='" & rsbal.Fields("csno").Value & _
                                                "' and acctype2='DR'"
                                If rsfreight2.RecordCount > 0 Then
                                    pname = rsfreight2.Fields("pname").Value.ToString
                                End If
                                rsfreight2.Filter = ADODB.FilterGroupEnum.adFilterNone
                            Else
                                rsfreight2.Filter = "doctype='" & rsbal.Fields("doctype").Value & _
                                                 "' and sno='" & rsbal.Fields("csno").Value & _
                                                 "' and acctype2='CR'"
                                If rsfreight2.RecordCount > 0 Then
                                    pname = rsfreight2.Fields("pname").Value.ToString
                                End If
                                rsfreight2.Filter = ADODB.FilterGroupEnum.adFilterNone
                            End If
                            ' CR rows mirror this with "By", the credit column and cbal, and they
                            ' lower grossbal by cramount.
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By " & pname
                            myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(rsbal.Fields("cramount").Value, "########0.00")
                            cbal = cbal + rsbal.Fields("cramount").Value
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                            grossbal = grossbal - rsbal.Fields("cramount").Value
                        End If
                        If grossbal > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal, "########0.00") & " " & "Dr."
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal * -1, "########0.00") & " " & "Cr."
                        End If
                        ' Footer rows carry only their remarks. Other documents also show
                        ' payment-instrument details in column 8 unless mop is "C".
                        If rsbal.Fields("doctype").Value <> "K" Then
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rsbal.Fields("remarks").Value
                            If rsbal.Fields("mop").Value <> "C" Then
                                ' Each Null field falls back to an empty string, or for dates to
                                ' Nothing, which is the minimum Date value. The IIf tests below
                                ' treat that value as "no date" and print nothing.
                                If Not IsDBNull(rsbal.Fields("mopno").Value) Then
                                    mopno = rsbal.Fields("mopno").Value
                                Else
                                    mopno = ""
                                End If
                                If Not IsDBNull(rsbal.Fields("mopdate").Value) Then
                                    mopdate = rsbal.Fields("mopdate").Value
                                Else
                                    mopdate = Nothing
                                End If
                                If Not IsDBNull(rsbal.Fields("moppay").Value) Then
                                    moppay = rsbal.Fields("moppay").Value
                                Else
                                    moppay = ""
                                End If
                                If Not IsDBNull(rsbal.Fields("mopbank").Value) Then
                                    mopbank = rsbal.Fields("mopbank").Value
                                Else
                                    mopbank = ""
                                End If
                                If Not IsDBNull(rsbal.Fields("cleardate").Value) Then
                                    cleardate = rsbal.Fields("cleardate").Value
                                Else
                                    cleardate = Nothing
                                End If
                                ' With mopno "123", no mopdate, moppay "ABC", no bank and no clear
                                ' date, the text is "No. 123 Dt., ABC,  C. Dt.". mopdate prints as
                                ' dd/MM/yy, while cleardate goes through CStr and follows the
                                ' current culture's date format.
                                myform.MSHFlexGrid1.TextMatrix(I, 8) = "No. " & LTrim(RTrim(mopno)) & " Dt." & IIf(mopdate = Nothing, "", Format(mopdate, "dd/MM/yy")) & ", " & LTrim(RTrim(moppay)) & ", " & LTrim(RTrim(mopbank)) & " C. Dt." & IIf(cleardate = Nothing, "", CStr(cleardate))
                            End If
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rsbal.Fields("remarks").Value
                        End If
                        I = I + 1
                        ' intersum is zeroed as in the listings above, even though voucher rows
                        ' never compute interest.
                        intersum = 0
                        rsbal.MoveNext()
                    Loop
                End If
            End If
            ' The Total row takes one more row. Cells 1, 4, 3 and 5 are each selected and painted
            ' yellow. Column 3 holds dbal, column 4 holds cbal, and column 5 holds the closing
            ' grossbal, with zero printed as Cr. as on the other rows.
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.TextMatrix(I, 1) = "Total : "
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(cbal, "########0.00")
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(dbal, "########0.00")
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            If grossbal > 0 Then
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal, "########0.00") & " " & "Dr."
            Else
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(grossbal * -1, "########0.00") & " " & "Cr."
            End If
            I = (I + 1)
            ' The per-party recordsets are closed so the next iteration starts from closed objects
            ' before reopening them. rsparty was already closed right after its sum was read.
            If rssale.State = 1 Then
                rssale.Close()
            End If
            If rsbal.State = 1 Then
                rsbal.Close()
            End If
            If rspur.State = 1 Then
                rspur.Close()
            End If
            If rscredit.State = 1 Then
                rscredit.Close()
            End If
            If rsdebit.State = 1 Then
                rsdebit.Close()
            End If
            If rsfreight2.State = 1 Then
                rsfreight2.Close()
            End If
            rspartyinfo_drline.MoveNext()
        Loop
        ' Final cleanup closes and releases each recordset only if it is still open. Ones already
        ' closed in the loop, or never opened, are left untouched.
        If Not IsNothing(rssale) Then
            If rssale.State = 1 Then
                rssale.Close()
                rssale = Nothing
            End If
        End If
        If Not IsNothing(rsmoneydr) Then
            If rsmoneydr.State = 1 Then
                rsmoneydr.Close()
                rsmoneydr = Nothing
            End If
        End If
        If Not IsNothing(rsmoneycr) Then
            If rsmoneycr.State = 1 Then
                rsmoneycr.Close()
                rsmoneycr = Nothing
            End If
        End If
        If Not IsNothing(rspur) Then
            If rspur.State = 1 Then
                rspur.Close()
                rspur = Nothing
            End If
        End If
        If Not IsNothing(rsjournal) Then
            If rsjournal.State = 1 Then
                rsjournal.Close()
                rsjournal = Nothing
            End If
        End If
        If Not IsNothing(rscredit) Then
            If rscredit.State = 1 Then
                rscredit.Close()
                rscredit = Nothing
            End If
        End If
        If Not IsNothing(rsdebit) Then
            If rsdebit.State = 1 Then
                rsdebit.Close()
                rsdebit = Nothing
            End If
        End If
        If Not IsNothing(rsbal) Then
            If rsbal.State = 1 Then
                rsbal.Close()
                rsbal = Nothing
            End If
        End If
        If Not IsNothing(rsfreight1) Then
            If rsfreight1.State = 1 Then
                rsfreight1.Close()
                rsfreight1 = Nothing
            End If
        End If
        If Not IsNothing(rsfreight2) Then
            If rsfreight2.State = 1 Then
                rsfreight2.Close()
                rsfreight2 = Nothing
            End If
        End If
        If Not IsNothing(rsvoucher) Then
            If rsvoucher.State = 1 Then
                rsvoucher.Close()
                rsvoucher = Nothing
            End If
        End If
        If Not IsNothing(rsinterestdetail) Then
            If rsinterestdetail.State = 1 Then
                rsinterestdetail.Close()
                rsinterestdetail = Nothing
            End If
        End If
        If Not IsNothing(rs29) Then
            If rs29.State = 1 Then
                rs29.Close()
                rs29 = Nothing
            End If
        End If
        If Not IsNothing(rspartyinfo_crline) Then
            If rspartyinfo_crline.State = 1 Then
                rspartyinfo_crline.Close()
                rspartyinfo_crline = Nothing
            End If
        End If
        If Not IsNothing(m_rs) Then
            If m_rs.State = 1 Then
                m_rs.Close()
                m_rs = Nothing
            End If
        End If
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then
                rs1.Close()
                rs1 = Nothing
            End If
        End If
        If Not IsNothing(rspartylist) Then
            If rspartylist.State = 1 Then
                rspartylist.Close()
                rspartylist = Nothing
            End If
        End If
        If Not IsNothing(rscompany) Then
            If rscompany.State = 1 Then
                rscompany.Close()
                rscompany = Nothing
            End If
        End If
        ' A State of 1 means the connection is open. It is closed and released only in that case.
        If ConnectionAlias.State = 1 Then 'connection is open
            ConnectionAlias.Close()
            ConnectionAlias = Nothing
        End If
        GroupVLedger = I
        ' The log entry is written only after a run that was not cancelled. Mid trims the Label3
        ' text to its first 200 characters.
        WriteUserlog((myform.Text), Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
    End Function
End Class
