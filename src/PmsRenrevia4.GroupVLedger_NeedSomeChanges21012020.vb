Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Windows.Forms
Partial Public Class PmsRenrevia4

	Function GroupVLedger_NeedSomeChanges21012020(ByRef myform As Object, ByRef constring As Object, ByRef UseReportDateUniv As Object, ByRef p_Dt1 As Object, ByRef p_Dt2 As Object, ByRef cdt1 As Date, ByRef cdt2 As Date, ByRef acc As Object, ByRef I As Object, ByRef qtype As Object, ByRef P_TCOM1 As Object, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "") As Object
        ' Any runtime error, such as a failed query, a missing field or arithmetic on a DBNull
        ' value, is passed over and execution resumes at the next statement. A failure therefore
        ' shows up as blank or partial grid cells rather than as an exception reaching the caller.
        On Error Resume Next
        Dim c As Object
        Dim qrystr5 As Object
        Dim qrystr6 As Object
        Dim qrystr7 As Object
        Dim qrystr8 As Object
        Dim qrystr9 As Object
        Dim tincr As Object
        ' Running balance of the current party. Amounts written to column 3 add to it and amounts
        ' written to column 4 subtract from it; a positive value prints as "Dr." and any other
        ' value as "Cr.". It is reset to zero at the start of each party.
        Dim PrintTot As Double
        ' Collects every interest amount computed in the document branches; it is never reset
        ' inside the party loop, so it runs on across all parties.
        Dim PrintInt As Double
        ' pcode of the current party. It chooses which document recordset is listed and filters
        ' every money-side query that feeds s21.
        Dim lastkeyvalue As Long
        Dim nr As Integer
        Dim pname1 As Object
        Dim qrystr10 As Object
        Dim qrystr11 As Object
        Dim qrystr12 As Object
        Dim qrystr13 As Object
        Dim qrystr14 As Object
        Dim qrystr15 As Object
        Dim qrystr16 As Object
        Dim qrystr17 As Object
        Dim qrystr18 As Object
        Dim qrystr19 As Object
        Dim qrystr20 As Object
        Dim vno As String
        Dim qrystring As String
		Dim cn As New ADODB.Connection
        ' The connection is opened from constring and owned by this function. It is closed at the
        ' normal end and on every cancel path, and all recordsets below read through it.
        cn.Open(constring)
		Dim xx As New ADODB.Recordset
		Dim rr As New ADODB.Recordset
		Dim s2 As New ADODB.Recordset
        Dim xm As String
		Dim kr2 As New ADODB.Recordset
		Dim s3 As New ADODB.Recordset
		Dim s33 As New ADODB.Recordset
		Dim s44 As New ADODB.Recordset
		Dim s45 As New ADODB.Recordset
		Dim s21 As New ADODB.Recordset
		Dim s24 As New ADODB.Recordset
		' Tint1 holds the party's interestrate field. Tint2 holds the interest for one grid row
		' and is set back to zero after each row is written, so each interest figure starts from
		' zero.
		Dim Tint1, Tint2 As Double
        Dim mopno, moppay, mopbank As String
        Dim mopdate, cleardate As Date
        Dim cdate1 As Date
        Dim cdate2 As Date
        Dim cdtStart As Date
        ' Tot1 sums the amounts placed in column 4 and Tot2 sums those placed in column 3 for the
        ' current party; both are printed on the party's totals row.
        Dim Tot1, Tot2 As Double
        Tot1 = 0
        Tot2 = 0
		Dim s1 As New ADODB.Recordset
        Dim s4 As New ADODB.Recordset
        Dim s5 As New ADODB.Recordset
        ' Selects the parties whose pcode is in P_TCOM1 and whose accounttype equals acc. P_TCOM1
        ' is spliced as-is into IN (...), so it must already be a comma-separated list of codes.
        ' Str puts a leading space before non-negative numbers and LTrim removes it, e.g. Str(3)
        ' gives " 3" and the SQL gets 3.
        qrystring = "Select party.* from  party where  PARTY.pcode In (" & P_TCOM1 & ") And accounttype = " & VB.LTrim(Str(acc))
        ' A static cursor is used so that RecordCount is usable. Each party row it returns drives
        ' one block of grid rows below.
        rr.Open("select party.* from  party where  PARTY.pcode IN (" & P_TCOM1 & ")And accounttype = " & VB.LTrim(Str(acc)), cn, ADODB.CursorTypeEnum.adOpenStatic)

        If rr.RecordCount > 0 Then rr.MoveFirst()
        While Not rr.EOF
            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) = True Then
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If
            ' The per-party accumulators start from zero, so each party's balance and totals do
            ' not depend on the party before it.
            PrintTot = 0.0#
            Tot1 = 0.0#
            Tot2 = 0.0#
            ' The party code is read once here and used both to choose the document branch and
            ' inside the money-side SQL.
            lastkeyvalue = rr.Fields("pcode").Value

            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            I = I + 2
            ' CellBackColor applies to the grid's current cell, so row and col are set first to
            ' paint only the name cell yellow.
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(I, 1, rr.Fields("pname").Value)
            I = I + 1

            cdtStart = cdt1
            nr = 0
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. ")

            ' c records the opening balance row. The entry loops compare I - 1 with c so that no
            ' interest is written onto this row when the first entry is listed.
            c = I

            ' PrintTot was just reset to zero, so this row shows "0.00 Dr.". The >= here sends
            ' zero to "Dr.", while the later balance checks use > 0 and print a zero balance as
            ' "0.00 Cr.".
            If PrintTot >= 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot, "########0.00") & " Dr.")
            ElseIf PrintTot < 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot * -1, "########0.00") & " Cr.")
            End If

            I = I + 1

            ' Purchases (doctype A, bill numbers prefixed "PUR-") and posted transfer-ins (doctype
            ' B, "TIN-") dated between p_Dt1 and p_Dt2, both ends included. The SQL is Jet/Access
            ' syntax: & joins strings and # delimits dates, so p_Dt1 and p_Dt2 must be text the
            ' engine reads as dates.
            xm = "select 'A' as doctype,party.pcode,party.pname,'PUR-' & purchase.sno AS billno,purchase.sno,purchase.sdate as billdate,purchase.gross,purchase.proddis,purchase.total,purchase.remarks,'' as acctype from purchase left join party on purchase.pcode=party.pcode where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            xm = xm & " union all select 'B' as doctype,party.pcode,party.pname,'TIN-' & transferin.sno AS billno,transferin.sno,transferin.sdate as billdate,transferin.gross,transferin.proddis,transferin.total,transferin.remarks,'' as acctype from transferin left join party on transferin.pcode=party.pcode where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and transferin.postinginaccount = true "
            ' Wrapping the union lets it be sorted by date, then doctype, then sno, so on one date
            ' the purchases come before the transfer-ins. No party filter is applied: the whole
            ' date range is listed under the party code that chooses this set.
            qrystring = "select doctype,pcode,pname,billno,sno,billdate,gross,proddis,total,remarks,acctype from (" & xm & ") order by billdate,doctype,sno"
            ' A fresh Recordset object is created on every party pass rather than reusing the one
            ' closed at the end of the previous pass.
            s3 = Nothing
            s3 = New ADODB.Recordset
            s3.Open(qrystring, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Sales (A, "SALE-"), wholesales (B, "WHL-") and posted transfer-outs (C, "TOUT-") in
            ' the date range. The wholesale part returns invno as sno, while the other two return
            ' csno.
            xm = "select 'A' as doctype,party.pcode,party.pname,'SALE-' & Sale.invno as billno,Sale.csno AS sno,Sale.invdate as billdate,Sale.gross,Sale.prodwisediscount,sale.total,Sale.remarks,'' as acctype from sale left join party on Sale.pcode=Party.pcode where Sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            xm = xm & " union all select 'B' as doctype,party.pcode,party.pname,'WHL-' & WholeSale.invno as billno,WholeSale.invno AS sno,WholeSale.invdate as billdate,WholeSale.gross,WholeSale.prodwisediscount,wholesale.total,WholeSale.remarks,'' as acctype from WholeSale left join party on WholeSale.pcode=Party.pcode where WholeSale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            xm = xm & " union all select 'C' as doctype,party.pcode,party.pname,'TOUT-' & Transferout.invno as billno,Transferout.csno AS sno,Transferout.invdate as billdate,Transferout.gross,Transferout.prodwisediscount,Transferout.total,Transferout.remarks,'' as acctype from transferout left join party on transferout.pcode=Party.pcode where transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and transferout.postinginaccount = true "
            ' Same ordering rule as the purchase set: date, then doctype, then sno, with no party
            ' filter.
            qrystring = "select doctype,pcode,pname,billno,sno,billdate,gross,prodwisediscount,total,remarks,acctype from (" & xm & ") order by billdate,doctype,sno"
            s33 = Nothing
            s33 = New ADODB.Recordset
            s33.Open(qrystring, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Posted debit notes (A, "DBT-") carry amount and lessdiscount. The purchase (B) and
            ' posted transfer-in (C) parts return otheradj in the lessdiscount column and 0 as
            ' amount. The party-code 6 branch reads that column as the adjustment for the B and C
            ' rows.
            xm = "select 'A' as doctype,Party.pcode,Party.pname,'DBT-' & debit.creditno as billno,debit.creditno AS sno,debit.creditdate AS billdate,debit.gross,debit.lessdiscount,debit.amount,debit.remarks,'' as acctype from debit left join party on debit.pcode=party.pcode where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and debit.postinginaccount = true "
            xm = xm & " union all select 'B' as doctype,party.pcode,party.pname,'PUR-' & purchase.sno AS billno,purchase.sno,purchase.sdate as billdate,purchase.gross,purchase.otheradj as lessdiscount,0 as amount,purchase.remarks,'' as acctype from purchase left join party on purchase.pcode=party.pcode where purchase.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            xm = xm & " union all select 'C' as doctype,party.pcode,party.pname,'TIN-' & transferin.sno AS billno,transferin.sno,transferin.sdate as billdate,transferin.gross,transferin.otheradj as lessdiscount,0 as amount,transferin.remarks,'' as acctype from transferin left join party on transferin.pcode=party.pcode where transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and transferin.postinginaccount = true "
            qrystring = "select doctype,pcode,pname,billno,sno,billdate,gross,lessdiscount,amount,remarks,acctype from (" & xm & ") order by billdate,doctype,sno"
            s44 = Nothing
            s44 = New ADODB.Recordset
            s44.Open(qrystring, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Posted credit notes only, as doctype E, sorted by date and then by the numeric value
            ' of creditno through Val.
            qrystring = "select 'E' as doctype,Party.pcode,Party.pname,'CDT-' & credit.creditno as billno,credit.creditno AS sno,credit.creditdate AS billdate,credit.gross,credit.lessdiscount,credit.amount,credit.remarks,'' as acctype from credit left join party on credit.pcode=party.pcode where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and credit.postinginaccount = true order by [creditdate],val(creditno)"
            s45 = Nothing
            s45 = New ADODB.Recordset
            s45.Open(qrystring, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' The next ten queries each read one voucher kind (money, voucher, journal,
            ' footerdetail, mjournal), restricted to detail lines of the current party. Each
            ' groups on the header fields so that one row comes out per header and side. CR sums
            ' go to mfromtot3 with mtotot3 zero, and DR sums go the other way round, so the outer
            ' union can add both columns without mixing sides. ucase makes the CR/DR test ignore
            ' letter case.
            qrystr7 = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate,sum(moneydetail.cramount) as mfromtot3,0 as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And moneydetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate "
            qrystr8 = "select 'J' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate,sum(voucherdetail.cramount) as mfromtot3,0 as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And voucherdetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate "
            qrystr9 = "select 'H' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate,sum(journaldetail.cramount) as mfromtot3,0 as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And journaldetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate "
            ' footerdetail is read without a header table. AutoInc is returned as csno, and the
            ' payment columns are empty strings or null, so its rows have the same column list as
            ' the other parts of the union.
            qrystr10 = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3,'' as mop,'' as mopno,null as mopdate,'' as moppay,'' as mopbank,null as cleardate,sum(footerdetail.cramount) as mfromtot3,0 as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And footerdetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
            qrystr11 = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate,sum(mjournaldetail.cramount) as mfromtot3,0 as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And mjournaldetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate "
            ' DR counterpart of the money query above: the same grouping, but with the dramount
            ' sum in mtotot3 and zero in mfromtot3.
            qrystr16 = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate,0 as mfromtot3,sum(moneydetail.dramount) as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And moneydetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype,[money].mop,[money].mopno,[money].mopdate,[money].moppay,[money].mopbank,[money].cleardate "
            qrystr17 = "select 'J' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate,0 as mfromtot3,sum(voucherdetail.dramount) as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And voucherdetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype,voucher.mop,voucher.mopno,voucher.mopdate,voucher.moppay,voucher.mopbank,voucher.cleardate "
            qrystr18 = "select 'H' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate,0 as mfromtot3,sum(journaldetail.dramount) as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And journaldetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype,journal.mop,journal.mopno,journal.mopdate,journal.moppay,journal.mopbank,journal.cleardate "
            qrystr19 = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3,'' as mop,'' as mopno,null as mopdate,'' as moppay,'' as mopbank,null as cleardate,0 as mfromtot3,sum(footerdetail.dramount) as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And footerdetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
            qrystr20 = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate,0 as mfromtot3,sum(mjournaldetail.dramount) as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# And mjournaldetail.pcode = " & VB.LTrim(Str(lastkeyvalue)) & " group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype,mjournal.mop,mjournal.mopno,mjournal.mopdate,mjournal.moppay,mjournal.mopbank,mjournal.cleardate "

            ' Unites all ten sums. The outer grouping keeps a voucher's CR and DR rows apart
            ' because acctype3 is in the key, and it adds rows that share every key column.
            ' Example: two CR lines of 300 and 200 on one receipt for this party give a single row
            ' with mfromtot 500. Rows are ordered by date, doctype and csno.
            qrystring = "select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,acctype3,mop,mopno,mopdate,sum(mfromtot3) as mfromtot,sum(mtotot3) as mtotot from (" & qrystr7 & " union all " & qrystr8 & " union all " & qrystr9 & " union all " & qrystr10 & " union all " & qrystr11 & " union all " & qrystr16 & " union all " & qrystr17 & " union all " & qrystr18 & " union all " & qrystr19 & " union all " & qrystr20 & ") group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,acctype3,mop,mopno,mopdate order by invdate,doctype,csno"

            s21 = Nothing
            s21 = New ADODB.Recordset
            s21.Open(qrystring, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' The next queries collect every detail line of the same voucher kinds for all
            ' parties, with its amount in roundedoff. s24 is filtered later to find the party on
            ' the other side of a voucher. The earlier strings held in qrystr10, 11, 16 and 17
            ' were already built into the s21 query text, so reusing those names here does not
            ' change it.
            qrystr5 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.cramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            qrystr6 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.dramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' Vouchers are prefixed "VHR-" here but "VCH-" in s21. The later lookup matches on
            ' doctype and sno only, never on the bill number, so the prefix does not affect it.
            qrystr12 = "select 'J' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.cramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            qrystr13 = "select 'J' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.dramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            qrystr14 = "select 'H' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.cramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            qrystr15 = "select 'H' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.dramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            qrystr16 = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.cramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            qrystr17 = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.dramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            'mjournal 'N,O
            qrystr10 = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.cramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            qrystr11 = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.dramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' Only nonzero amounts are kept. acctype is upper-cased into acctype2 so that the
            ' filters can compare it with 'CR' and 'DR'. Rows are ordered by date, doctype and
            ' numeric sno.
            qrystring = "Select doctype,pcode,pname,billno as invno,sno,billdate as invdate,gross,roundedoff,remarks,ucase(acctype) as acctype2 from (" & qrystr5 & " union all " & qrystr6 & " union all " & qrystr12 & " union all " & qrystr13 & " union all " & qrystr14 & " union all " & qrystr15 & " union all " & qrystr16 & " union all " & qrystr17 & " union all " & qrystr10 & " union all " & qrystr11 & ") where roundedoff<>0 Order by billdate,doctype,VAL(sno) "

            s24 = Nothing
            s24 = New ADODB.Recordset
            s24.Open(qrystring, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' The progress check runs again after all seven queries are opened and before any
            ' entry rows are written.
            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) = True Then
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If


            ' The party code selects the document set to list: 2 lists s3, 3 lists s33, 6 lists
            ' s44 and 7 lists s45. Any other party gets no document entries, only the money-side
            ' entries further down.
            If lastkeyvalue = 2 Then
                ' State 1 is adStateOpen. A query that failed under On Error Resume Next leaves
                ' its recordset closed, and then this branch writes nothing.
                If s3.State = 1 Then
                    If s3.RecordCount > 0 Then
                        ' cdate1 is the current record's date and cdate2 the previous record's
                        ' date. tincr counts the records already written. All three are reset
                        ' before each listing.
                        cdate1 = Date.MinValue
                        cdate2 = Date.MinValue
                        tincr = 0
                        While Not s3.EOF
                            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) = True Then
                                If cn.State = 1 Then cn.Close()
                                Exit Function
                            End If

                            cdate1 = s3.Fields("billdate").Value
                            ' Interest is written onto the previous row (I - 1), never the current
                            ' one. On the first record I - 1 equals the opening balance row c, so
                            ' nothing is written there.
                            If I - 1 <> c Then
                                If s3.RecordCount > 1 Then
                                    ' Interest is written only when the date changes from the
                                    ' previous record. Of several bills on one date, only the last
                                    ' row of that date gets columns 7 to 9, using the balance
                                    ' reached after that date. Example: balance 3800 and rate 12
                                    ' give 3800 × 12 / 36500 = 1.2493, so column 8 shows "1.25Dr".
                                    If cdate1 <> cdate2 And tincr <> 0 Then

                                        Tint1 = rr.Fields("interestrate").Value
                                        ' Column 7 shows the party's rate as stored in its
                                        ' interestrate field.
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                        PrintInt = PrintInt + Tint2
                                        If Tint2 > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                        End If
                                        If PrintTot > 0 Then
                                            ' Column 9 shows the balance plus interest. Example:
                                            ' 3800 + 1.2493 prints as "3801.25Dr". When PrintTot
                                            ' is not positive, the sum is negated and marked "Cr".
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                        End If
                                    End If
                                Else
                                    Tint1 = rr.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                    Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                    PrintInt = PrintInt + Tint2
                                    If Tint2 > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                    End If
                                    If PrintTot > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                    End If
                                End If
                            End If
                            ' Keeps this record's date for the comparison made on the next record.
                            cdate2 = s3.Fields("billdate").Value
                            tincr = tincr + 1

                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            ' Column 0 shows the bill date as dd/MM/yyyy.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(s3.Fields("billdate").Value, "dd/MM/yyyy"))

                            ' Column 1 shows "By - " followed by the trimmed party name and the
                            ' gross amount, and column 2 shows the prefixed bill number.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(s3.Fields("pname").Value.ToString())) & " " & Format(s3.Fields("gross").Value, "#########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, LTrim(RTrim(s3.Fields("billno").Value)))
                            ' The entry amount is Total minus proddis. It goes to column 3 and
                            ' raises Tot2 and the balance. Example: Total 5000 with proddis 200
                            ' shows 4800.00, and the balance moves from 0 to "4800.00 Dr.".
                            myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(s3.Fields("Total").Value - s3.Fields("proddis").Value, "########0.00"))
                            Tot2 = Tot2 + (s3.Fields("Total").Value - s3.Fields("proddis").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                            PrintTot = PrintTot + (s3.Fields("Total").Value - s3.Fields("proddis").Value)
                            If PrintTot > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot * -1, "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, s3.Fields("remarks").Value.ToString)
                            I = I + 1
                            ' Clearing Tint2 means the next interest step starts from zero rather
                            ' than from this row's figure.
                            Tint2 = 0
                            s3.MoveNext()
                        End While
                        ' After the loop, the last row always receives interest on the final
                        ' balance, because no later date change would trigger it.
                        Tint1 = rr.Fields("interestrate").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                        PrintInt = PrintInt + Tint2
                        If Tint2 > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                        End If
                        If PrintTot > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                        End If
                    End If
                End If
            ElseIf lastkeyvalue = 3 Then
                ' Party code 3 lists s33 with the same date-change interest pattern as the code 2
                ' branch, but each entry goes to the credit side.
                If s33.State = 1 Then
                    If s33.RecordCount > 0 Then
                        cdate1 = Date.MinValue
                        cdate2 = Date.MinValue
                        tincr = 0
                        ' Each pass checks for cancel, may write interest onto the previous row,
                        ' then writes one entry row and moves on.
                        While Not s33.EOF

                            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) = True Then
                                If cn.State = 1 Then cn.Close()
                                Exit Function
                            End If

                            cdate1 = s33.Fields("billdate").Value
                            ' Same guard as the code 2 branch: no interest is written onto the
                            ' opening balance row.
                            If I - 1 <> c Then
                                If s33.RecordCount > 1 Then
                                    If cdate1 <> cdate2 And tincr <> 0 Then

                                        Tint1 = rr.Fields("interestrate").Value
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                        PrintInt = PrintInt + Tint2
                                        If Tint2 > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                        End If
                                        If PrintTot > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                        End If
                                    End If
                                Else
                                    Tint1 = rr.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                    Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                    PrintInt = PrintInt + Tint2
                                    If Tint2 > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                    End If
                                    If PrintTot > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                    End If
                                End If
                            End If
                            cdate2 = s33.Fields("billdate").Value
                            tincr = tincr + 1

                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(s33.Fields("billdate").Value, "dd/MM/yyyy"))

                            ' Column 1 shows "To - " followed by the party name and the gross in
                            ' brackets, e.g. "To - name  (1180.00)".
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(s33.Fields("pname").Value.ToString()) & "  (" & Format(s33.Fields("gross").Value, "########0.00") & ")")

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, s33.Fields("billno").Value)
                            ' The amount is Total minus prodwisediscount, placed in column 4 and
                            ' added to Tot1. Example: a balance of 4800 with a sale total of 1000
                            ' and no discount drops to "3800.00 Dr.".
                            myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(s33.Fields("Total").Value - s33.Fields("prodwisediscount").Value, "########0.00"))
                            Tot1 = Tot1 + (s33.Fields("Total").Value - s33.Fields("prodwisediscount").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")

                            PrintTot = PrintTot - (s33.Fields("Total").Value - s33.Fields("prodwisediscount").Value)
                            If PrintTot > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot * -1, "########0.00") & " Cr.")
                            End If

                            ' Remarks are written only when not DBNull; otherwise column 6 keeps
                            ' whatever text it already holds.
                            If Not IsDBNull(s33.Fields("remarks").Value) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, s33.Fields("remarks").Value.ToString)
                            End If

                            I = I + 1
                            ' Tint2 is cleared here just as in the code 2 branch.
                            Tint2 = 0
                            s33.MoveNext()
                        End While
                        ' The final row of the sales listing gets interest on the closing balance,
                        ' as in the code 2 branch.
                        Tint1 = rr.Fields("interestrate").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                        PrintInt = PrintInt + Tint2
                        If Tint2 > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                        End If
                        If PrintTot > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                        End If
                    End If
                End If
            ElseIf lastkeyvalue = 6 Then
                ' Party code 6 lists s44, where debit notes and purchase or transfer-in
                ' adjustments are handled by doctype.
                If s44.State = 1 Then
                    If s44.RecordCount > 0 Then
                        cdate1 = Date.MinValue
                        cdate2 = Date.MinValue
                        tincr = 0
                        While Not s44.EOF
                            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) = True Then
                                If cn.State = 1 Then cn.Close()
                                Exit Function
                            End If

                            cdate1 = s44.Fields("billdate").Value
                            ' Interest placement follows the same rules as the code 2 branch.
                            If I - 1 <> c Then
                                If s44.RecordCount > 1 Then
                                    If cdate1 <> cdate2 And tincr <> 0 Then

                                        Tint1 = rr.Fields("interestrate").Value
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                        PrintInt = PrintInt + Tint2
                                        If Tint2 > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                        End If
                                        If PrintTot > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                        End If
                                    End If
                                Else
                                    Tint1 = rr.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                    Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                    PrintInt = PrintInt + Tint2
                                    If Tint2 > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                    End If
                                    If PrintTot > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                    End If
                                End If
                            End If
                            cdate2 = s44.Fields("billdate").Value
                            tincr = tincr + 1

                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(s44.Fields("billdate").Value, "dd/MM/yyyy"))
                            ' Debit notes (A) go to the credit side: amount minus lessdiscount in
                            ' column 4, added to Tot1 and subtracted from the balance. Column 2
                            ' adds "DBT - " in front of a bill number that already starts with
                            ' "DBT-".
                            If s44.Fields("doctype").Value = "A" Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(s44.Fields("pname").Value.ToString())) & " " & Format(s44.Fields("gross").Value, "#########0.00"))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT - " & LTrim(RTrim(s44.Fields("billno").Value)))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(s44.Fields("amount").Value - s44.Fields("lessdiscount").Value, "########0.00"))
                                Tot1 = Tot1 + (s44.Fields("amount").Value - s44.Fields("lessdiscount").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                PrintTot = PrintTot - (s44.Fields("amount").Value - s44.Fields("lessdiscount").Value)
                            ElseIf s44.Fields("doctype").Value = "B" Or s44.Fields("doctype").Value = "C" Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(s44.Fields("pname").Value)) & " " & Format(s44.Fields("gross").Value, "#########0.00"))

                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, LTrim(RTrim(s44.Fields("billno").Value)))
                                If s44.Fields("lessdiscount").Value > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(s44.Fields("lessdiscount").Value, "########0.00"))
                                    Tot2 = Tot2 + s44.Fields("lessdiscount").Value
                                    PrintTot = PrintTot + s44.Fields("lessdiscount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(s44.Fields("lessdiscount").Value * -1, "########0.00"))
                                    PrintTot = PrintTot - (s44.Fields("lessdiscount").Value * -1)

                                End If
                            End If

                            ' The balance cell is written for every s44 row, including rows whose
                            ' doctype matched neither case and so left the balance unchanged.
                            If PrintTot > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot * -1, "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, s44.Fields("remarks").Value.ToString)
                            I = I + 1
                            Tint2 = 0
                            s44.MoveNext()
                        End While
                        ' The last s44 row gets interest on the closing balance, as in the other
                        ' branches.
                        Tint1 = rr.Fields("interestrate").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                        PrintInt = PrintInt + Tint2
                        If Tint2 > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                        End If
                        If PrintTot > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                        End If
                    End If
                End If
            ElseIf lastkeyvalue = 7 Then
                ' Party code 7 lists the credit notes in s45 on the debit side.
                If s45.State = 1 Then
                    If s45.RecordCount > 0 Then
                        cdate1 = Date.MinValue
                        cdate2 = Date.MinValue
                        tincr = 0
                        While Not s45.EOF
                            If JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) = True Then
                                If cn.State = 1 Then cn.Close()
                                Exit Function
                            End If

                            cdate1 = s45.Fields("billdate").Value
                            ' Interest placement follows the same rules as the code 2 branch.
                            If I - 1 <> c Then
                                If s45.RecordCount > 1 Then
                                    If cdate1 <> cdate2 And tincr <> 0 Then

                                        Tint1 = rr.Fields("interestrate").Value
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                        PrintInt = PrintInt + Tint2
                                        If Tint2 > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                        End If
                                        If PrintTot > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                        Else
                                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                        End If
                                    End If
                                Else
                                    Tint1 = rr.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                                    Tint2 = Tint2 + PrintTot * Tint1 / 36500
                                    PrintInt = PrintInt + Tint2
                                    If Tint2 > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                                    End If
                                    If PrintTot > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                                    End If
                                End If
                            End If
                            cdate2 = s45.Fields("billdate").Value
                            tincr = tincr + 1

                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(s45.Fields("billdate").Value, "dd/MM/yyyy"))

                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(s45.Fields("pname").Value)) & " " & Format(s45.Fields("gross").Value, "#########0.00"))
                            ' Column 2 adds "CDT - " in front of a bill number that already starts
                            ' with "CDT-".
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(s45.Fields("billno").Value)))

                            ' Amount minus lessdiscount goes to column 3 and is added to Tot2 and
                            ' the balance. Example: amount 600 with lessdiscount 100 adds 500.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(s45.Fields("amount").Value - s45.Fields("lessdiscount").Value, "########0.00"))
                            Tot2 = Tot2 + (s45.Fields("amount").Value - s45.Fields("lessdiscount").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                            PrintTot = PrintTot + (s45.Fields("amount").Value - s45.Fields("lessdiscount").Value)
                            If PrintTot > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot * -1, "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, s45.Fields("remarks").Value)
                            I = I + 1
                            Tint2 = 0

                            s45.MoveNext()
                        End While
                        ' The last credit-note row gets interest on the closing balance.
                        Tint1 = rr.Fields("interestrate").Value
                        myform.MSHFlexGrid1.set_TextMatrix(I - 1, 7, rr.Fields("interestrate").Value)
                        Tint2 = Tint2 + PrintTot * Tint1 / 36500
                        PrintInt = PrintInt + Tint2
                        If Tint2 > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 8, Format(Tint2, "######0.00") & "Cr")
                        End If

                        If PrintTot > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format(PrintTot + Tint2, "######0.00") & "Dr")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I - 1, 9, Format((PrintTot + Tint2) * -1, "######0.00") & "Cr")
                        End If
                    End If
                End If

            End If

            ' Money-side entries for the party are listed after all document entries. They carry
            ' on the same PrintTot but are not merged by date with the document rows, and no
            ' interest is computed for them.
            If s21.State = 1 Then
                If s21.RecordCount > 0 Then
                    While Not s21.EOF

                        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(s21.Fields("invdate").Value, "dd/MM/yyyy"))
                        ' Column 2 shows the prefixed number, e.g. "MRT-" followed by the receipt
                        ' number.
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, LTrim(s21.Fields("invno").Value))

                        vno = LTrim(s21.Fields("invno").Value)

                        ' For a DR line of this party, the counterpart name comes from the CR line
                        ' of the same voucher in s24, matched on doctype and serial. Footer rows
                        ' (K) are matched on the same DR side. sno is compared as text.
                        If UCase(s21.Fields("acctype3").Value) = "DR" Then
                            If s21.Fields("doctype").Value <> "K" Then
                                s24.Filter = "doctype='" & s21.Fields("doctype").Value & "' and sno='" & s21.Fields("csno").Value & "' and acctype2='CR'"
                                ' When the filter matches, the first matching row's pname is used.
                                ' When nothing matches, pname1 keeps the value from an earlier
                                ' row, or stays empty if none was set. Resetting to adFilterNone
                                ' lets the next lookup see every row again.
                                If s24.RecordCount > 0 Then pname1 = s24.Fields("pname").Value.ToString
                                s24.Filter = ADODB.FilterGroupEnum.adFilterNone
                            Else
                                s24.Filter = "doctype='" & s21.Fields("doctype").Value & "' and sno='" & s21.Fields("csno").Value & "' and acctype2='DR'"
                                If s24.RecordCount > 0 Then pname1 = s24.Fields("pname").Value.ToString
                                s24.Filter = ADODB.FilterGroupEnum.adFilterNone
                            End If

                            ' A DR row shows "To " plus the counterpart name, puts mtotot in
                            ' column 3 and adds it to Tot2 and the balance.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & pname1)
                            myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                            Tot2 = Tot2 + s21.Fields("mtotot").Value
                            myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(s21.Fields("mtotot").Value, "########0.00"))
                            PrintTot = PrintTot + s21.Fields("mtotot").Value

                        Else

                            ' A CR row shows "By " plus the counterpart name, found through the
                            ' opposite side of the voucher, or the same side for footer rows. It
                            ' puts mfromtot in column 4, adds it to Tot1 and subtracts it from the
                            ' balance. Example: a balance of 4800 and a receipt of 1000 give
                            ' "3800.00 Dr.". Rows that are neither DR nor CR write no amount.
                            If UCase(s21.Fields("acctype3").Value) = "CR" Then

                                If s21.Fields("doctype").Value <> "K" Then
                                    s24.Filter = "doctype='" & s21.Fields("doctype").Value & "' and sno='" & s21.Fields("csno").Value & "' and acctype2='DR'"
                                    If s24.RecordCount > 0 Then pname1 = s24.Fields("pname").Value.ToString
                                    s24.Filter = ADODB.FilterGroupEnum.adFilterNone
                                Else
                                    s24.Filter = "doctype='" & s21.Fields("doctype").Value & "' and sno='" & s21.Fields("csno").Value & "' and acctype2='CR'"
                                    If s24.RecordCount > 0 Then pname1 = s24.Fields("pname").Value.ToString
                                    s24.Filter = ADODB.FilterGroupEnum.adFilterNone
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & pname1)

                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(s21.Fields("mfromtot").Value, "########0.00"))
                                Tot1 = Tot1 + s21.Fields("mfromtot").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                PrintTot = PrintTot - s21.Fields("mfromtot").Value
                            End If
                        End If

                        If PrintTot > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot, "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot * -1, "########0.00") & " Cr.")
                        End If

                        ' Non-footer rows also write remarks, and when mop is not "C" they write
                        ' payment details into column 8. Footer rows write only remarks.
                        If s21.Fields("doctype").Value <> "K" Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, s21.Fields("remarks").Value)
                            If s21.Fields("mop").Value <> "C" Then

                                ' Each payment field that is DBNull is replaced with an empty
                                ' string or DateTime.MinValue before the details text is built.
                                If s21.Fields("mopno").Value IsNot DBNull.Value Then mopno = s21.Fields("mopno").Value Else mopno = ""
                                If s21.Fields("mopdate").Value IsNot DBNull.Value Then mopdate = s21.Fields("mopdate").Value Else mopdate = DateTime.MinValue
                                If s21.Fields("moppay").Value IsNot DBNull.Value Then moppay = s21.Fields("moppay").Value Else moppay = ""
                                If s21.Fields("mopbank").Value IsNot DBNull.Value Then mopbank = s21.Fields("mopbank").Value Else mopbank = ""
                                If s21.Fields("cleardate").Value IsNot DBNull.Value Then cleardate = s21.Fields("cleardate").Value Else cleardate = DateTime.MinValue

                                ' For a Date, Nothing equals DateTime.MinValue, so a missing date
                                ' prints as empty. Example: mopno "123" with all other fields
                                ' missing gives "No. 123 Dt., ,  C. Dt.".
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(mopno)) & " Dt." & IIf(mopdate = Nothing, "", Format(mopdate, "dd/MM/yy")) & ", " & LTrim(RTrim(moppay)) & ", " & LTrim(RTrim(mopbank)) & " C. Dt." & IIf(cleardate = Nothing, "", CStr(cleardate)))
                            End If
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, s21.Fields("remarks").Value)
                        End If

                        I = I + 1
                        Tint2 = 0

                        s21.MoveNext()
                    End While
                End If
            End If

            ' The totals row shows "Total : " in column 1, Tot2 in column 3, Tot1 in column 4 and
            ' the closing balance in column 5. Cells 1, 3, 4 and 5 are each made current in turn
            ' so they can be painted yellow.
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Total : ")

            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(Tot1, "########0.00"))

            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(I, 3, Format(Tot2, "########0.00"))

            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            ' The closing balance uses the same sign rule as the entry rows: positive prints "Dr."
            ' and zero or negative prints "Cr.".
            If PrintTot > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(PrintTot * -1, "########0.00") & " Cr.")
            End If

            I = I + 1

            ' Each pass closes the recordsets it opened, so the next party opens fresh ones.
            If s33.State = 1 Then s33.Close()
            If s21.State = 1 Then s21.Close()
            If s3.State = 1 Then s3.Close()
            If s45.State = 1 Then s45.Close()
            If s44.State = 1 Then s44.Close()
            If s24.State = 1 Then s24.Close()
            ' Moves to the next selected party; the loop ends once rr reaches EOF.
            rr.MoveNext()

        End While

        ' Each recordset is closed and set to Nothing only while its State is 1 (adStateOpen). The
        ' per-party closes above usually leave them closed already, so these blocks act only when
        ' such a close did not happen.
        If Not IsNothing(s33) Then
            If s33.State = 1 Then
                s33.Close()
                s33 = Nothing
            End If
        End If
        If Not IsNothing(xx) Then
            If xx.State = 1 Then
                xx.Close()
                xx = Nothing
            End If
        End If
        If Not IsNothing(s2) Then
            If s2.State = 1 Then
                s2.Close()
                s2 = Nothing
            End If
        End If
        If Not IsNothing(s3) Then
            If s3.State = 1 Then
                s3.Close()
                s3 = Nothing
            End If
        End If
        If Not IsNothing(kr2) Then
            If kr2.State = 1 Then
                kr2.Close()
                kr2 = Nothing
            End If
        End If
        If Not IsNothing(s45) Then
            If s45.State = 1 Then
                s45.Close()
                s45 = Nothing
            End If
        End If
        If Not IsNothing(s44) Then
            If s44.State = 1 Then
                s44.Close()
                s44 = Nothing
            End If
        End If
        If Not IsNothing(s21) Then
            If s21.State = 1 Then
                s21.Close()
                s21 = Nothing
            End If
        End If
        If Not IsNothing(s1) Then
            If s1.State = 1 Then
                s1.Close()
                s1 = Nothing
            End If
        End If
        If Not IsNothing(s24) Then
            If s24.State = 1 Then
                s24.Close()
                s24 = Nothing
            End If
        End If
        If Not IsNothing(s4) Then
            If s4.State = 1 Then
                s4.Close()
                s4 = Nothing
            End If
        End If
        If Not IsNothing(s5) Then
            If s5.State = 1 Then
                s5.Close()
                s5 = Nothing
            End If
        End If
        ' The connection is closed and released only while it is open.
        If cn.State = 1 Then
            cn.Close()
            cn = Nothing
        End If

        GroupVLedger_NeedSomeChanges21012020 = I

        If True Then
            ' Writes a user log entry with the form caption, the first 200 characters of Label3's
            ' text, the connection string and LoginOperator. It is reached only on normal
            ' completion, never after a cancel.
            Call WriteUserlog(myform.Text, Mid$(myform.Label3.Text, 1, 200), constring, LoginOperator)

        End If
    End Function

End Class
