' Builds a party-wise reconciliation into the form's MSHFlexGrid1 by merging opening figures and
' cleared-date transactions from the money, voucher, journal and mjournal tables into one Access
' UNION query. Rows come back sorted by party, then Type, then effective clear date, so each
' party's Type 0 opening rows are read before its Type 1 transaction rows. The single loop keeps
' running debit and credit sums that are reset whenever the party changes. From them it writes a
' heading and opening balance per party, one line per document with a running DR/CR balance, a
' TOTAL line per party and a final G TOTAL line. The connection opened at the start is closed at
' the end, after the grid is finalised and the run is written to the user log.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' p_Dt1 and p_Dt2 bound the clear-date window inside the SQL, while cdt1 and cdt2 only label
    ''' the report and stamp the opening rows. P_TName is applied as an ADO Filter on the merged
    ''' rows. When letterformat is 0 the form and a progress display are shown; any other value
    ''' fills the grid on a hidden form.
    ''' </summary>
    Public Sub SK_Reconcile(myform As Object, constring As String, p_Dt1 As String, p_Dt2 As String, cdt1 As Date, cdt2 As Date, P_TName As String, LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional letterformat As Integer = 0)
        ' Every failing statement is skipped and the next one runs. For example, a query that
        ' cannot open leaves RecordCount unreadable, so p_count stays 0 and the grid ends up with
        ' only its header and blank rows.
        On Error Resume Next
        Dim ptyped As Object, iiType As Object
        Dim atype As Object, iccid As Object, icc As Object
        Dim P_ccost As Object, P_Mno As String, p_AcType As Object
        Dim p_dramt As Double, p_cramt As Double, p_Openingdr As String, p_openingcr As String
        Dim p_narration As String
        Dim p_mopno As Object
        Dim p_msg As String
        Dim errlog As New clsPmsErrorLog
        Dim blnexp As Boolean
        Dim dbSearch As ADODB.Connection
        ' This one connection serves the whole report and is closed just before the method
        ' returns.
        dbSearch = New ADODB.Connection
        dbSearch.Open(constring)

        Dim P_Cls As String, P_Opening As String, p_Constring As String
        Dim P_Rate(,) As Double, p_FinYr As String, p_Unit As String, p_Flg As String
        Dim p_Open As String, p_Ref As String, p_Narr As String, p_Vch As String
        Dim p_Bylot As Boolean, p_Company As Boolean, p_Paid As Boolean

        Dim p_Closing As String, p_ClosingAmt As Double, l_Rate As Double

        Dim P_Pcode As String, P_PrePcode As String, P_prePName As String
        Dim P_PreMno As String, p_PrePCredit As Double, P_PreDebit As Double, P_PreType As String, p_PrePBalance As Double
        Dim P_Pname As String
        Dim P_Warning As String
        Dim p_Txt As String, P_MDate As String
        Dim P_DStr As String
        Dim P_Dt As Date
        Dim P_opDt As Date, p_DocDate As String, p_Udate As String
        Dim p_Flgall As Boolean
        Dim p_fields As String

        Dim dbSales As ADODB.Recordset, dbRptSales As New ADODB.Recordset, p_Vclass As String
        Dim p_Pos As Integer, p_TCount As Double, p_Ocount As Integer
        Dim p_Tqty As Double, p_Rqty As Double, p_Qty As Double, p_Bag As Integer, p_Grade As String
        Dim p_Sno As Integer, p_Wt As Double, p_Pack As Double, p_Amt As Double, p_Noofbag As Integer, p_shPrint As Boolean
        Dim p_PrevCompany As String, p_PrevPName As String, p_PrevPCode As String, p_dash As String
        Dim p_GTotal As Double, p_PGtotal As Double, p_PrevVClass As String
        Dim p_Tcramount As Double, p_Tdramount As Double

        Dim PPcode As String, PreMno As String, P_PreCramt As Double, P_PreDramt As Double, P_Premdate As Date
        Dim p_ClearDate As Date, p_PreCleardate As Date, p_linecount As Integer, top_pos As Integer
        Dim p_Prebalance As Double, p_Gtramount As Double
        Dim p_headerline As Double, p_headergtline As Double, p_gtp_Bal As Double
        Dim dbPmsVoucher As New ADODB.Recordset, p_bkcontype As String, p_bankcontype As String, p_bankname As String
        Dim rstData As ADODB.Recordset
        ' Visibility is set before the grid is filled, so a shown form is visible while the rows
        ' are added.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' The caption shows only cdt1 and cdt2; the rows themselves are selected by the p_Dt1 and
        ' p_Dt2 strings.
        myform.Label3.Text = "Party Wise Reconcile From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Party Wise Reconcile ||"
        With myform
            ' Clearing and setting Rows to 2 and nine columns discards any previous report before
            ' the header row is rebuilt.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(9)
            p_linecount = 0
            ' Each column gets a header text, a width in twips and an alignment. Alignment 1
            ' left-aligns the text columns, and alignment 7 right-aligns the three amount columns
            ' (3 to 5).
            .MSHFlexGrid1.set_TextMatrix(0, 0, "CLEAR DATE")
            .MSHFlexGrid1.set_ColWidth(0, 1300)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "PARTY / PARTICULARS")
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "REF NO")
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "DEBIT AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "CREDIT AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "BALANCE")
            .MSHFlexGrid1.set_ColWidth(5, 1600)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "NARRATION")
            .MSHFlexGrid1.set_ColWidth(6, 4300)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "ENTRY DATE")
            .MSHFlexGrid1.set_ColWidth(7, 1400)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "DD/CH DETAILS")
            .MSHFlexGrid1.set_ColWidth(8, 2500)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            ' With Rows at 2, top_pos becomes 1 and the grid shrinks to the header row only. The
            ' first party heading starts from this top_pos, because no earlier code changes it.
            top_pos = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.Rows = top_pos
            Dim p_Qryfld1 As String, p_Qryfld2 As String, p_Qryfld3 As String, p_Qryfld4 As String, p_Qryfld5 As String
            Dim p_Qryfld6 As String, p_Qryfld7 As String, p_Qryfld8 As String, p_Qryfld9 As String
            Dim p_Qryop1 As String, p_Qryop2 As String, p_Qryop3 As String, p_Qryop4 As String
            Dim p_Qrycr1 As String, p_Qrycr2 As String, p_Qrycr3 As String, p_Qrycr4 As String
            Dim p_Qrydr1 As String, p_Qrydr2 As String, p_Qrydr3 As String, p_Qrydr4 As String
            Dim p_Total As Double, p_qry As String, pp As String, pp_Qry As String, p_gtp_Name As String
            ' Any '#' is stripped so that each date string can be wrapped in exactly one pair of
            ' '#' Access date delimiters in the SQL below. Callers may pass dates with or without
            ' them.
            p_Dt1 = Replace(p_Dt1, "#", "")
            p_Dt2 = Replace(p_Dt2, "#", "")
            ' This Type 0 row carries each party's stored opening debit and credit from the party
            ' table. Like every opening row, it is stamped with cdt1 as both trade and clear date.
            p_Qryfld1 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(Party.Dropening) AS dramount, Sum(Party.Cropening) AS Cramount, '' " & _
                        "As mopno, '' As mopdate,'' As mopbank,'' As Remarks FROM party GROUP BY Party.Pname"
            ' This correlated subquery returns the first party name on the DR side of the same
            ' money document. It fills Particulars for that document's CR rows, so each credit
            ' line names its counter-party.
            p_Qryfld2 = "Select First(B.Pname) From Moneydetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = [Money].Mno And A.acctype = 'DR'"
            p_Qryfld3 = "Select First(B.Pname) From Voucherdetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Voucher.Mno And A.acctype = 'DR'"

            ' Opening movement from money documents: detail amounts whose effective clear date
            ' falls before p_Dt1, summed per party name. The effective clear date is cleardate, or
            ' mdate when cleardate is null.
            p_Qryop1 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(moneydetail.dramount) AS dramount, Sum(moneydetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode Where iif(IsNull([money].cleardate),[money].mdate,[money].cleardate) < #" & p_Dt1 & "#  GROUP BY Party.Pname"

            p_Qryfld2 = "Select First(B.Pname) From Moneydetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = [Money].Mno And A.acctype = 'DR'"
            p_Qryfld3 = "Select First(B.Pname) From Voucherdetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Voucher.Mno And A.acctype = 'DR'"
            ' This is the same opening sum as the money one, taken from voucher documents.
            p_Qryop2 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(Voucherdetail.dramount) " & _
                          "AS dramount, Sum(Voucherdetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks FROM (Voucher INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN party ON Voucherdetail.pcode = party.pcode Where iif(IsNull(Voucher.cleardate),Voucher.mdate,Voucher.cleardate) < #" & p_Dt1 & "#  GROUP BY Party.Pname"

            p_Qryfld4 = "Select First(B.Pname) From Journaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Journal.Mno And A.acctype = 'DR'"
            p_Qryfld5 = "Select First(B.Pname) From MJournaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = MJournal.Mno And A.acctype = 'DR'"
            ' This is the same opening sum, taken from journal documents.
            p_Qryop3 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(Journaldetail.dramount) " & _
                   "AS dramount, Sum(Journaldetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks FROM (Journal INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN party ON Journaldetail.pcode = party.pcode Where iif(IsNull(Journal.cleardate),Journal.mdate,Journal.cleardate) < #" & p_Dt1 & "#  GROUP BY Party.Pname"

            ' CR-side counterparts of the DR lookups above. They fill Particulars on DR rows with
            ' the first credited party of the same document.
            p_Qryfld6 = "Select First(B.Pname) From Moneydetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = [Money].Mno And A.acctype = 'CR'"
            p_Qryfld7 = "Select First(B.Pname) From Voucherdetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Voucher.Mno And A.acctype = 'CR'"
            ' This is the same opening sum, taken from mjournal documents.
            p_Qryop4 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(MJournaldetail.dramount) " & _
                        "AS dramount, Sum(MJournaldetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks FROM (Mjournal INNER JOIN MJournaldetail ON Mjournal.mno = MJournaldetail.mno) INNER JOIN party ON MJournaldetail.pcode = party.pcode Where iif(IsNull(Mjournal.cleardate),Mjournal.mdate,Mjournal.cleardate) < #" & p_Dt1 & "# GROUP BY Party.Pname"

            p_Qryfld8 = "Select First(B.Pname) From Journaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Journal.Mno And A.acctype = 'CR'"
            p_Qryfld9 = "Select First(B.Pname) From MJournaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = MJournal.Mno And A.acctype = 'CR'"

            ' Type 1 credit rows: one per party per money document whose effective clear date lies
            ' between p_Dt1 and p_Dt2 inclusive. REF NO becomes the document Type, a hyphen and
            ' mno. The GROUP BY sums each document's detail lines for the party into one row.
            p_Qrycr1 = "SELECT '1' As Type,party.pname AS Party,[money].mdate As Trdate, iif(IsNull([money].cleardate),[money].mdate,[money].cleardate) As Cleardate,'CR' AS Acctype,(" + p_Qryfld2 + ") AS Particulars,[Money].Type + '-' + [money].mno As Mno,Sum(moneydetail.dramount) AS dramount, Sum(moneydetail.cramount) AS Cramount, [money].mopno As mopno,[money].mopdate As mopdate,[money].mopbank As mopbank,[Money].Narration As Remarks FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode Where iif(IsNull([money].cleardate),[money].mdate,[money].cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And Moneydetail.acctype = 'CR' GROUP BY Party.Pname,[money].mno,[money].mdate,[money].mopno,[money].cleardate,[money].Narration,[Money].Type,[money].mopdate,[money].mopbank"

            p_Qrycr2 = "SELECT '1' As Type,party.pname AS Party,Voucher.mdate As Trdate, iif(IsNull(Voucher.cleardate),Voucher.mdate,Voucher.cleardate) As Cleardate,'CR' AS Acctype,(" + p_Qryfld3 + ") AS Particulars,Voucher.Type + '-' + Voucher.mno As Mno,Sum(Voucherdetail.dramount) AS dramount, Sum(Voucherdetail.cramount) AS Cramount, Voucher.mopno As mopno,Voucher.mopdate As mopdate,Voucher.mopbank As mopbank,Voucher.Narration As Remarks FROM (Voucher INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN party ON Voucherdetail.pcode = party.pcode Where iif(IsNull(Voucher.cleardate),Voucher.mdate,Voucher.cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And Voucherdetail.acctype = 'CR' GROUP BY Party.Pname,Voucher.mno,Voucher.mdate,Voucher.mopno,Voucher.cleardate,Voucher.Narration,Voucher.Type,Voucher.mopdate,Voucher.mopbank"

            p_Qrycr3 = "SELECT '1' As Type,party.pname AS Party,Journal.mdate As Trdate, iif(IsNull(Journal.cleardate),Journal.mdate,Journal.cleardate) As Cleardate,'CR' AS Acctype,(" + p_Qryfld4 + ") AS Particulars,Journal.Type + '-' + Journal.mno As Mno,Sum(Journaldetail.dramount) AS dramount, Sum(Journaldetail.cramount) AS Cramount, Journal.mopno As mopno,Journal.mopdate As mopdate,Journal.mopbank As mopbank,Journal.Narration As Remarks FROM (Journal INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN party ON Journaldetail.pcode = party.pcode Where iif(IsNull(Journal.cleardate),Journal.mdate,Journal.cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And Journaldetail.acctype = 'CR' GROUP BY Party.Pname,Journal.mno,Journal.mdate,Journal.mopno,Journal.cleardate,Journal.Narration,Journal.Type,Journal.mopdate,Journal.mopbank"

            ' Mjournal rows put the bare mno in REF NO, while the other three sources prefix it
            ' with their Type and a hyphen.
            p_Qrycr4 = "SELECT '1' As Type,party.pname AS Party,Mjournal.mdate As Trdate, iif(IsNull(Mjournal.cleardate),Mjournal.mdate,Mjournal.cleardate) As Cleardate,'CR' AS Acctype,(" + p_Qryfld5 + ") AS Particulars,Mjournal.mno As Mno,Sum(MJournaldetail.dramount) AS dramount, Sum(MJournaldetail.cramount) AS Cramount, Mjournal.mopno As mopno,MJournal.mopdate As mopdate,MJournal.mopbank As mopbank,Mjournal.Narration As Remarks FROM (Mjournal INNER JOIN MJournaldetail ON Mjournal.mno = MJournaldetail.mno) INNER JOIN party ON MJournaldetail.pcode = party.pcode Where iif(IsNull(Mjournal.cleardate),Mjournal.mdate,Mjournal.cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And MJournaldetail.acctype = 'CR' GROUP BY Party.Pname,Mjournal.mno,Mjournal.mdate,Mjournal.mopno,Mjournal.cleardate,Mjournal.Narration,MJournal.mopdate,MJournal.mopbank"

            ' Debit rows mirror the credit rows, with acctype 'DR' and the CR-side lookup for
            ' Particulars.
            p_Qrydr1 = "SELECT '1' As Type,party.pname AS Party,[money].mdate As Trdate, iif(IsNull([money].cleardate),[money].mdate,[money].cleardate) As Cleardate,'DR' AS Acctype,(" + p_Qryfld6 + ") AS Particulars,[Money].Type + '-' + [money].mno As Mno,Sum(moneydetail.dramount) AS dramount, Sum(moneydetail.cramount) AS Cramount, [money].mopno As mopno,[money].mopdate As mopdate,[money].mopbank As mopbank,[Money].Narration As Remarks FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode Where iif(IsNull([money].cleardate),[money].mdate,[money].cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And Moneydetail.acctype = 'DR' GROUP BY Party.Pname,[money].mno,[money].mdate,[money].mopno,[money].cleardate,[money].Narration,[Money].Type,[money].mopdate,[money].mopbank"

            p_Qrydr2 = "SELECT '1' As Type,party.pname AS Party,Voucher.mdate As Trdate, iif(IsNull(Voucher.cleardate),Voucher.mdate,Voucher.cleardate) As Cleardate,'DR' AS Acctype,(" + p_Qryfld7 + ") AS Particulars,Voucher.Type + '-' + Voucher.mno As Mno,Sum(Voucherdetail.dramount) AS dramount, Sum(Voucherdetail.cramount) AS Cramount, Voucher.mopno As mopno,Voucher.mopdate As mopdate,Voucher.mopbank As mopbank,Voucher.Narration As Remarks FROM (Voucher INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN party ON Voucherdetail.pcode = party.pcode Where iif(IsNull(Voucher.cleardate),Voucher.mdate,Voucher.cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And Voucherdetail.acctype = 'DR' GROUP BY Party.Pname,Voucher.mno,Voucher.mdate,Voucher.mopno,Voucher.cleardate,Voucher.Narration,Voucher.Type,Voucher.mopdate,Voucher.mopbank"

            p_Qrydr3 = "SELECT '1' As Type,party.pname AS Party,Journal.mdate As Trdate, iif(IsNull(Journal.cleardate),Journal.mdate,Journal.cleardate) As Cleardate,'DR' AS Acctype,(" + p_Qryfld8 + ") AS Particulars,Journal.Type + '-' + Journal.mno As Mno,Sum(Journaldetail.dramount) AS dramount, Sum(Journaldetail.cramount) AS Cramount, Journal.mopno As mopno,Journal.mopdate As mopdate,Journal.mopbank As mopbank,Journal.Narration As Remarks FROM (Journal INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN party ON Journaldetail.pcode = party.pcode Where iif(IsNull(Journal.cleardate),Journal.mdate,Journal.cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And Journaldetail.acctype = 'DR' GROUP BY Party.Pname,Journal.mno,Journal.mdate,Journal.mopno,Journal.cleardate,Journal.Narration,Journal.Type,Journal.mopdate,Journal.mopbank"

            p_Qrydr4 = "SELECT '1' As Type,party.pname AS Party,Mjournal.mdate As Trdate, iif(IsNull(Mjournal.cleardate),Mjournal.mdate,Mjournal.cleardate) As Cleardate,'DR' AS Acctype,(" + p_Qryfld9 + ") AS Particulars,Mjournal.mno As Mno,Sum(MJournaldetail.dramount) AS dramount, Sum(MJournaldetail.cramount) AS Cramount, Mjournal.mopno As mopno,MJournal.mopdate As mopdate,MJournal.mopbank As mopbank,Mjournal.Narration As Remarks FROM (Mjournal INNER JOIN MJournaldetail ON Mjournal.mno = MJournaldetail.mno) INNER JOIN party ON MJournaldetail.pcode = party.pcode Where iif(IsNull(Mjournal.cleardate),Mjournal.mdate,Mjournal.cleardate) Between #" + p_Dt1 + "# And #" + p_Dt2 + "# And MJournaldetail.acctype = 'DR' GROUP BY Party.Pname,Mjournal.mno,Mjournal.mdate,Mjournal.mopno,Mjournal.cleardate,Mjournal.Narration,MJournal.mopdate,MJournal.mopbank"

            ' All thirteen SELECTs share the same column list, which UNION needs to merge them.
            ' Ordering by Party then Type puts every '0' opening row before the '1' rows of the
            ' same party. The loop depends on this, because the opening sums must be complete
            ' before that party's heading is written.
            Dim ST As String = p_Qryfld1 + " UNION " + p_Qryop1 + " UNION " + p_Qryop2 + " UNION " + p_Qryop3 + " UNION " + p_Qryop4 + " UNION " + p_Qrycr1 + " UNION " + p_Qrycr2 + " UNION " + p_Qrycr3 + " UNION " + p_Qrycr4 + " UNION " + p_Qrydr1 + " UNION " + p_Qrydr2 + " UNION " + p_Qrydr3 + " UNION " + p_Qrydr4 + " Order By Party,Type,Cleardate"

            dbRptSales = Nothing
            dbRptSales = New ADODB.Recordset
            ' A static cursor is used so that RecordCount returns the real row count after the
            ' filter is set.
            dbRptSales.Open(ST, dbSearch, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' The Filter restricts the rows that RecordCount, EOF and MoveNext see, so parties
            ' excluded here add nothing to any total.
            dbRptSales.Filter = P_TName
            Dim p_count As Integer, p_alltotal As Integer, p_toprow As Integer
            p_count = dbRptSales.RecordCount
            p_alltotal = p_count + 2
            p_toprow = 1
            p_msg = "Party Wise Reconcile From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
            ' The value returned here is later passed to pmsCloseProcess. When letterformat is not
            ' 0 no progress is shown and p_Pos stays 0.
            If letterformat = 0 Then p_Pos = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", p_msg)
            Dim m_Total As Double
            Dim p_Balance As Double
            Dim p_GTCount As Integer, pp_count As Integer
            ' With no rows nothing but the header and the closing blank row is written.
            If p_count > 0 Then
                Dim prename As String
                Dim pp_vch As String
                Dim p_openbalance As Double
                Dim p_openbalancecr As Double
                Dim p_closingbalanceCr As Double
                Dim p_closingbalanceDr As Double
                Dim ppp_dr As Double, ppp_cr As Double
                Dim ppp_pos As Integer
                ' ppp_pos and p_openbalance act as each party's running credit and debit sums,
                ' including opening figures. p_PGtotal and m_Total collect opening credits and
                ' debits across all parties for the G TOTAL line.
                Do Until dbRptSales.EOF
                    p_Vch = dbRptSales.Fields("Party").Value
                    ' Amounts pass through Format and back to Double, which rounds each one to two
                    ' decimals before it is summed.
                    p_cramt = Format(dbRptSales.Fields("Cramount").Value, "########0.00")
                    p_dramt = Format(dbRptSales.Fields("Dramount").Value, "########0.00")
                    ' PPcode holds the party of the previous row of either Type, so ppp_pos and
                    ' p_openbalance are reset when any row starts a new party. pp_vch, used for the
                    ' heading, changes only on Type 1 rows.
                    If p_Vch <> PPcode Then
                        ppp_pos = 0
                        p_openbalance = 0
                    End If
                    ' Opening rows only accumulate. No grid line is written until the party's
                    ' first Type 1 row, so a party with opening rows but no transactions in the
                    ' window gets no heading, yet its openings still reach the G TOTAL.
                    If dbRptSales.Fields("Type").Value = 0 Then
                        ppp_pos = Val(ppp_pos) + Val(p_cramt)
                        p_openbalance = Val(p_openbalance) + Val(p_dramt)
                        p_PGtotal = Val(p_PGtotal) + Val(p_cramt)
                        m_Total = Val(m_Total) + Val(p_dramt)
                    Else
                        ' pp_vch is the party of the last Type 1 row, so this branch runs once per
                        ' party, on its first transaction row. It closes off the previous party
                        ' and starts the new one.
                        If p_Vch <> pp_vch Then
                            ' A TOTAL line is written only when the previous party had at least
                            ' two transaction rows. With a single row, that row's running balance
                            ' already shows the total.
                            If p_GTCount > 1 Then
                                top_pos = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = top_pos + 1
                                .MSHFlexGrid1.row = top_pos
                                .MSHFlexGrid1.col = 1
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(top_pos, 1, "TOTAL : ")
                                .MSHFlexGrid1.row = top_pos
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(top_pos, 3, Format(Val(p_headerline), "########0.00"))
                                ' At the heading, ppp_cr was loaded with opening debits and ppp_dr
                                ' with opening credits. Adding the period debits (p_headerline)
                                ' and credits (p_headergtline) gives the party's full debit and
                                ' credit sums. These hold despite the crossed names.
                                ppp_cr = Val(ppp_cr) + Val(p_headerline)
                                .MSHFlexGrid1.row = top_pos
                                .MSHFlexGrid1.col = 4
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(top_pos, 4, Format(Val(p_headergtline), "########0.00"))
                                ppp_dr = Val(ppp_dr) + Val(p_headergtline)
                                ' Whichever side is larger is shown, suffixed "CR" when credits
                                ' exceed debits and "DR" otherwise. A tie shows 0.00 DR.
                                If Val(ppp_dr) > Val(ppp_cr) Then
                                    p_gtp_Bal = Val(ppp_dr) - Val(ppp_cr)
                                    .MSHFlexGrid1.row = top_pos
                                    .MSHFlexGrid1.col = 5
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " CR")
                                ElseIf Val(ppp_cr) >= Val(ppp_dr) Then
                                    p_gtp_Bal = Val(ppp_cr) - Val(ppp_dr)
                                    .MSHFlexGrid1.row = top_pos
                                    .MSHFlexGrid1.col = 5
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " DR")
                                End If
                            End If
                            ' p_GTCount is 0 only at the first heading, since each heading is
                            ' followed in the same pass by a counted detail row. From then on
                            ' top_pos is moved past the last written row, so the next step always
                            ' leaves one blank spacer row before the party name.
                            If p_GTCount > 0 Then
                                top_pos = .MSHFlexGrid1.Rows
                            End If
                            .MSHFlexGrid1.Rows = top_pos + 1
                            top_pos = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = top_pos + 1
                            ' The party name row is marked with a yellow background in the PARTY
                            ' column.
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 1, dbRptSales.Fields("Party").Value)
                            .MSHFlexGrid1.Row = top_pos
                            .MSHFlexGrid1.Col = 1
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            p_Prebalance = 0
                            P_PreCramt = p_PrePCredit
                            P_PreDramt = P_PreDebit
                            top_pos = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = top_pos + 1
                            .MSHFlexGrid1.row = top_pos
                            .MSHFlexGrid1.col = 1
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 1, "OPENING BALANCE")
                            ' The opening balance nets the party's opening credits against its
                            ' opening debits. For example, 1000 stored opening debit plus 300
                            ' money credited before p_Dt1 gives 700.00 DR.
                            If Val(ppp_pos) > Val(p_openbalance) Then
                                p_gtp_Bal = Val(ppp_pos) - Val(p_openbalance)
                                .MSHFlexGrid1.row = top_pos
                                .MSHFlexGrid1.col = 5
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " CR")
                            ElseIf Val(p_openbalance) >= Val(ppp_pos) Then
                                p_gtp_Bal = Val(p_openbalance) - Val(ppp_pos)
                                .MSHFlexGrid1.row = top_pos
                                .MSHFlexGrid1.col = 5
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " DR")
                            End If
                            ' The per-party counters are reset here. ppp_cr and ppp_dr take the
                            ' opening debit and credit so the later TOTAL line starts from the
                            ' opening position. pp_count counts the headings written, which
                            ' decides whether a G TOTAL appears.
                            p_GTCount = 0
                            pp_count = pp_count + 1
                            p_Prebalance = 5
                            p_headerline = 0
                            p_headergtline = 0
                            ppp_cr = p_openbalance
                            ppp_dr = ppp_pos
                        End If
                        ' Each transaction row is appended below the last grid row. Cleardate goes
                        ' first because it decided whether the row falls in the window.
                        pp_vch = dbRptSales.Fields("Party").Value
                        top_pos = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = top_pos + 1
                        .MSHFlexGrid1.set_TextMatrix(top_pos, 0, Format(dbRptSales.Fields("Cleardate").Value, "dd/MM/yy"))
                        ' A null Particulars or mno gives an empty string from ToString, so that
                        ' cell is left blank.
                        If dbRptSales.Fields("Particulars").Value.ToString <> "" Then
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 1, dbRptSales.Fields("Particulars").Value)
                        End If
                        If dbRptSales.Fields("mno").Value.ToString <> "" Then
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 2, dbRptSales.Fields("mno").Value)
                        End If
                        ' Each document row adds to three sums: the running party sum
                        ' (p_openbalance or ppp_pos), the period sum for the TOTAL line, and the
                        ' all-party period sum for G TOTAL.
                        If dbRptSales.Fields("acctype").Value = "DR" Then
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 3, Format(Val(p_dramt), "########0.00"))
                            p_openbalance = Val(p_openbalance) + Val(p_dramt)
                            p_headerline = Val(p_headerline) + Val(p_dramt)
                            p_Tdramount = Val(p_Tdramount) + Val(p_dramt)
                        ElseIf dbRptSales.Fields("acctype").Value = "CR" Then
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 4, Format(Val(p_cramt), "########0.00"))
                            ppp_pos = Val(ppp_pos) + Val(p_cramt)
                            p_headergtline = Val(p_headergtline) + Val(p_cramt)
                            p_Gtramount = Val(p_Gtramount) + Val(p_cramt)
                        End If
                        ' Running balance after this row. Continuing from 700.00 DR, a 200 debit
                        ' makes debits 1200 against credits 300, giving 900.00 DR. A following
                        ' 1500 credit makes credits 1800, giving 600.00 CR.
                        If Val(ppp_pos) > Val(p_openbalance) Then
                            p_gtp_Bal = Val(ppp_pos) - Val(p_openbalance)
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " CR")
                        ElseIf Val(p_openbalance) >= Val(ppp_pos) Then
                            p_gtp_Bal = Val(p_openbalance) - Val(ppp_pos)
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " DR")
                        End If
                        If Not (IsDBNull(dbRptSales.Fields("Remarks").Value)) Then
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 6, dbRptSales.Fields("Remarks").Value)
                        End If
                        ' ENTRY DATE shows the document's own mdate, which can differ from the
                        ' clear date in the first column.
                        If Not (IsDBNull(dbRptSales.Fields("Trdate").Value)) Then
                            .MSHFlexGrid1.set_TextMatrix(top_pos, 7, Format(dbRptSales.Fields("Trdate").Value, "dd/MM/yy"))
                        End If
                        ' The DD/CH DETAILS cell joins instrument number, "-DT:" with the
                        ' instrument date, and " -" with the bank. Each part is left empty when
                        ' its field is null.
                        If Not (IsDBNull(dbRptSales.Fields("mopno").Value)) Then
                            p_bkcontype = dbRptSales.Fields("mopno").Value
                        Else
                            p_bkcontype = ""
                        End If

                        If Not (IsDBNull(dbRptSales.Fields("mopdate").Value)) Then
                            p_bankcontype = "-DT:" + Format(CDate(dbRptSales.Fields("mopdate").Value), "dd/MM/yy")
                        Else
                            p_bankcontype = ""
                        End If
                        If Not (IsDBNull(dbRptSales.Fields("mopbank").Value)) Then
                            p_bankname = " -" & dbRptSales.Fields("mopbank").Value
                        Else
                            p_bankname = ""
                        End If
                        .MSHFlexGrid1.set_TextMatrix(top_pos, 8, p_bkcontype + p_bankcontype + p_bankname)
                        ' The row is counted toward the TOTAL-line rule for this party.
                        p_GTCount = p_GTCount + 1
                    End If
                    ' Recorded for every row of either Type, so the next row can tell whether a
                    ' new party has begun.
                    PPcode = dbRptSales.Fields("Party").Value
                    prename = dbRptSales.Fields("Party").Value
                    dbRptSales.MoveNext()
                Loop
                ' The loop writes a party's TOTAL only when the next party starts, so the last
                ' party's TOTAL is written here, with the same two-row condition.
                If p_GTCount > 1 Then
                    top_pos = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = top_pos + 1
                    .MSHFlexGrid1.row = top_pos
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(top_pos, 1, "TOTAL : ")
                    .MSHFlexGrid1.row = top_pos
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(top_pos, 3, Format(Val(p_headerline), "########0.00"))
                    ppp_cr = Val(ppp_cr) + Val(p_headerline)
                    .MSHFlexGrid1.row = top_pos
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(top_pos, 4, Format(Val(p_headergtline), "########0.00"))
                    ppp_dr = Val(ppp_dr) + Val(p_headergtline)
                    If Val(ppp_dr) > Val(ppp_cr) Then
                        p_gtp_Bal = Val(ppp_dr) - Val(ppp_cr)
                        .MSHFlexGrid1.row = top_pos
                        .MSHFlexGrid1.col = 5
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " CR")
                    ElseIf Val(ppp_cr) >= Val(ppp_dr) Then
                        p_gtp_Bal = Val(ppp_cr) - Val(ppp_dr)
                        .MSHFlexGrid1.row = top_pos
                        .MSHFlexGrid1.col = 5
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " DR")
                    End If
                End If
                ' A grand total is shown only when more than one party heading was written. A
                ' blank row precedes the yellow G TOTAL row.
                If pp_count > 1 Then
                    top_pos = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = top_pos + 1
                    top_pos = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = top_pos + 1
                    .MSHFlexGrid1.Row = top_pos
                    .MSHFlexGrid1.Col = 1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(top_pos, 1, "G TOTAL : ")
                    .MSHFlexGrid1.Row = top_pos
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(top_pos, 3, Format(Val(p_Tdramount), "########0.00"))
                    ' m_Total already holds all opening debits, so adding the period debits gives
                    ' every debit in the report. The DEBIT cell still shows only the period
                    ' figure.
                    m_Total = Val(m_Total) + Val(p_Tdramount)
                    .MSHFlexGrid1.Row = top_pos
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(top_pos, 4, Format(Val(p_Gtramount), "########0.00"))
                    ' Likewise, p_PGtotal becomes all opening plus period credits, and the balance
                    ' beside it is netted the same CR/DR way as the party lines.
                    p_PGtotal = Val(p_PGtotal) + Val(p_Gtramount)
                    If Val(p_PGtotal) > Val(m_Total) Then
                        p_gtp_Bal = Val(p_PGtotal) - Val(m_Total)
                        .MSHFlexGrid1.Row = top_pos
                        .MSHFlexGrid1.Col = 5
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " CR")
                    ElseIf Val(m_Total) >= Val(p_PGtotal) Then
                        p_gtp_Bal = Val(m_Total) - Val(p_PGtotal)
                        .MSHFlexGrid1.Row = top_pos
                        .MSHFlexGrid1.Col = 5
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(top_pos, 5, Format(Val(p_gtp_Bal), "########0.00") + " DR")
                    End If
                End If
            End If
            ' The recordset is closed only if it actually opened, then released.
            If Not IsNothing(dbRptSales) Then
                If dbRptSales.State = ADODB.ObjectStateEnum.adStateOpen Then
                    dbRptSales.Close()
                End If
                dbRptSales = Nothing
            End If
            ' A trailing blank row is added and the first row is fixed as the header. The current
            ' cell is placed at row 1, column 1.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' This is called even when no progress was started, passing the 0 left in p_Pos.
            SK_ModGlobal.pmsCloseProcess(p_Pos)
            ' The form caption and at most the first 200 characters of the label text are passed
            ' to the user log.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), "", "")
        End With
        ' The connection opened at the start is closed only after the recordset has been closed.
        dbSearch.Close()
        dbRptSales = Nothing

        dbPmsVoucher = Nothing
        ' A garbage collection is forced to release the COM recordset and connection wrappers that
        ' were set to Nothing.
        GC.Collect()
    End Sub
End Class
