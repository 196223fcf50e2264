Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsRenrevia4

    '---------------- Sales Register Date Wise With BillSeries
    Public Sub SalesRegisterDateWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                  ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal p_tprod As String, _
                                  ByVal calon As Integer, ByVal ti As Object, ByVal h_cdt1 As Date, ByVal trtax As Boolean, _
                                  ByVal LoginOperator As String, Optional ByVal RegisterType As String = "ALL", Optional ByVal RptMenuPath As String = "", _
                                  Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' ndate and idate hold the next and current row's invoice date as strings. Comparing them
        ' after each MoveNext is how the main loop decides that a day has ended and its grid row
        ' must be written.
        Dim ndate As String
        Dim salebilltype As String
        Dim toutbilltype As String
        Dim lastinvno As String
        Dim tcurrbill As String
        ' The pt-prefixed and t-prefixed totals (ptctot, ptrstot, ptadtot, boptotot, tptgross,
        ' tptadj, tptround, tcashdisc) collect one day's invoice-level figures. They are written
        ' to the day's row and then zeroed. The matching g-prefixed variables further down keep
        ' running to the end and feed the yellow TOTAL row.
        Dim ptadtot As Double
        Dim dutydisc As Double
        Dim surtaxamt As Double
        Dim dchk As Double
        Dim rsdif As Double
        Dim surtaxbase As Double
        Dim das As Double
        Dim tptgross As Double
        Dim tptround As Double
        Dim tptadj As Double
        Dim freeval As Double
        Dim ptrstot As Double
        Dim ptctot As Double
        Dim boptotot As Double
        ' From here on, any runtime error is skipped and execution continues with the next
        ' statement. A query that fails to open, or a field conversion that throws, does not stop
        ' the report. The affected variable simply keeps its earlier value, and later reads of a
        ' closed recordset are skipped the same way.
        On Error Resume Next
        Dim taxinqty As Object
        Dim errclass As New clsPmsErrorLog
        Dim PmsCon As New ADODB.Connection
        ' One ADO connection serves every query in the routine. Each early exit made after the
        ' progress bar appears closes it with PmsCon.Close() before Exit Sub, and the normal path
        ' closes it after the user log is written.
        PmsCon.Open(constring)
        Dim partyidx As Integer
        Dim taxonrate As Integer
        Dim ncat As Integer
        Dim pcnt As Integer
        Dim ctr As Integer
        Dim seriessize As Integer
        Dim hcol As Integer
        Dim irow As Integer
        Dim ccol As Integer
        Dim colofs As Integer
        Dim calcon As Integer
        Dim seriesflag As Integer
        Dim avgcol As Integer
        Dim reccount As Long
        Dim fromdt As String
        Dim todt As String
        Dim ttype As String
        Dim idate As String
        Dim ctax As String
        Dim curinvno As String
        Dim toutsql As String
        Dim plancon As String
        Dim colcount As String
        Dim strsql As String
        Dim seriescaption As String
        Dim taxaccsql As String
        Dim taxaccounts As String
        Dim tcgst As Double
        Dim tsgst As Double
        Dim tigst As Double
        Dim tcess As Double
        Dim cgstamt As Double
        Dim sgstamt As Double
        Dim igstamt As Double
        Dim cessamt As Double
        Dim gcgst As Double
        Dim gsgst As Double
        Dim gigst As Double
        Dim gtrstot As Double
        Dim gcess As Double
        Dim ptax As Double
        Dim lvalue As Double
        Dim stax As Double
        Dim ppval As Double
        Dim sai As Double
        Dim taxonfree As Double
        Dim lperamt As Double
        Dim gadj As Double
        Dim gnettot As Double
        Dim gcashdisc As Double
        Dim gfreeval As Double
        Dim lamount As Double
        Dim othamt As Double
        Dim taxamt As Double
        Dim bamt As Double
        Dim nmrp As Double
        Dim totdisc As Double
        Dim s_taxamount As Double
        Dim totamtbd As Double
        Dim tcashdisc As Double
        Dim pr As Double
        Dim worktaxc As Double
        Dim roundofftot As Double
        Dim taxableamt As Double
        Dim ggross As Double
        Dim gproddisc As Double
        Dim tcr As Double
        Dim tdb As Double
        Dim rbrn As Double
        Dim gsaletot As Double
        Dim freeqty As Double
        Dim qty As Double
        Dim s_rate As Double
        Dim s_mrp As Double
        Dim avgdisc As Double

        ' Roles of the recordsets: rs reads the parameter row. rspt holds the count of GST
        ' structure rows. rstx lists tax accounts used in the period. rstaxacc lists the
        ' tax-account parties, one five-column block each. rsPAR holds the invoice detail lines
        ' being reported. rsps holds the tax plan rows for one detail line. rst holds the selected
        ' bill series.
        Dim rs As New Recordset
        Dim rsPAR As New Recordset
        Dim rstaxacc As New Recordset
        Dim rsps As New Recordset
        Dim rst As New Recordset
        Dim rstx As New Recordset
        Dim rspt As New Recordset

        ' A letterformat of 0 shows the form while it fills. Any other value keeps it hidden, but
        ' the grid is still filled the same way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        Dim discper As Single
        Dim RsRegisterType As String = String.Empty

        myform.Text = "|| Accounts Sale Register Date Wise ||"
        ' The comparisons lower-case RegisterType, so "ALL", "Register" or "UNREGISTER" all match.
        ' Any other value leaves the caption prefix empty and, further down, adds no party filter
        ' to the queries.
        If RegisterType.ToLower = "All".ToLower Then
            RsRegisterType = ""
        ElseIf RegisterType.ToLower = "register" Then
            RsRegisterType = "Register "
        ElseIf RegisterType.ToLower = "unregister" Then
            RsRegisterType = "Unregister "
        End If
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Sales Register Date Wise " & RsRegisterType & "Accounts From : " + VB.Format(cdt1, "dd/MM/yy") + " To " + VB.Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Sales Register Date Wise " & RsRegisterType & "Accounts From : " + VB.Format(cdt1, "dd/MM/yy") + " To " + VB.Format(cdt2, "dd/MM/yy")
        End If

        ' The two-character groups at positions 4 and 1 are swapped and the characters at
        ' positions 9 and 10 are appended. An input shaped AA/BB/CCDD therefore becomes BB/AA/DD.
        fromdt = VB.Mid(p_Dt1, 4, 2) & "/" & VB.Mid(p_Dt1, 1, 2) & "/" & VB.Mid(p_Dt1, 9, 2)
        todt = VB.Mid(p_Dt2, 4, 2) & "/" & VB.Mid(p_Dt2, 1, 2) & "/" & VB.Mid(p_Dt2, 9, 2)

        ' The progress bar is shown before any query runs. Every later JK_ReSetProgressbar call is
        ' checked; when it returns True, the connection is closed and the routine stops, leaving
        ' the grid with whatever has been written so far.
        JK_Modprogress.JK_ShowProgressbar("Sales Register Date Wise Report ", "Preparing...", myform, 0, 0, "")

        hcol = 0
        seriessize = 1
        ' The count of taxplanstructure rows is kept open in rspt. It is only read later, at the
        ' point where a tax amount is also split into CGST, SGST, IGST or CESS; that split happens
        ' only when this count is above zero.
        strsql = "select count(structurename) as mr from taxplanstructure"
        rspt = Nothing
        rspt = New Recordset
        rspt.Open(strsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' The parameter table is read only for billseriessize. That value minus one is the number
        ' of leading invoice-number characters compared with the selected series in the filtered
        ' queries. For example, a size of 3 compares mid(invno,1,2) against the p_tprod list.
        strsql = "select * from parameter"
        rs = Nothing
        rs = New Recordset
        rs.Open(strsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        seriessize = rs.Fields("billseriessize").Value

        ' The parameter recordset is released right after its one field is read, because nothing
        ' else from it is needed.
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        Dim strasc As String = ""

        Dim x As Object

        x = myform

        seriescaption = "Series-:"
        seriesflag = 0

        ' The query gathers every distinct tax account referenced by a sale or transfer-out detail
        ' line dated in the period. It links each line's taxper to taxplan.taxname. The dates are
        ' placed between # delimiters as date literals, so p_Dt1 and p_Dt2 must already be in a
        ' form the database parses as dates.
        taxaccsql = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname " & _
             "where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  Union select distinct taxplan.account as acc_cd from " & _
             "(transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname " & _
             "where transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "

        rstx = Nothing
        rstx = New Recordset
        rstx.Open(taxaccsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        taxaccounts = ""
        strasc = " "
        ' The account codes are joined into a comma-separated list with no quoting, suited to an
        ' IN (...) clause on a numeric pcode. For example, accounts 501 and 502 give "501,502".
        Do While rstx.EOF = False
            If taxaccounts = "" Then
                taxaccounts = rstx.Fields("acc_cd").Value
            Else
                taxaccounts = taxaccounts & "," & rstx.Fields("acc_cd").Value
            End If
            rstx.MoveNext()
        Loop
        ' When no detail line in the period carries a tax plan account, the routine reports that
        ' nothing exists. It then closes the progress bar and connection and returns before any
        ' grid column is built.
        If taxaccounts = "" Then
            MsgBox("No Transaction Exist")
            JK_Modprogress.JK_CloseProgressbar()
            PmsCon.Close()
            Exit Sub
        End If

        ' With trtax set, only tax-account parties that actually occur in the period get columns.
        ' Otherwise every party of account type 20 gets a column block, even one with no tax in
        ' the range.
        If trtax = True Then
            strasc = " and pcode in (" & taxaccounts & ") "
        End If

        ' The number of type-20 parties, after the optional filter, fixes the column layout.
        ' colcount is a String here and is turned back into a number by the multiplication below.
        strsql = "select count(*) as qq from " & _
             " party where accounttype=20 " & strasc & " "
        rstaxacc = Nothing
        rstaxacc = New Recordset
        rstaxacc.Open(strsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' If the count query failed under the error handler, this assignment is skipped and
        ' colcount keeps its default value. In that case no account columns are laid out.
        colcount = rstaxacc.Fields("qq").Value

        If Not IsNothing(rstaxacc) Then
            If rstaxacc.State = 1 Then rstaxacc.Close()
            rstaxacc = Nothing
        End If

        strsql = "select count(*) as tt from " & _
                 " sale " & _
                 "where (invdate between # " & p_Dt1 & " # and  # " & p_Dt2 & "#)"

        If RegisterType.ToLower = "register" Then
            strsql = strsql + " and pcode in (Select pcode from party WHERE (len(bstno) > 0 and bstno is not null))"
        ElseIf RegisterType.ToLower = "unregister" Then
            strsql = strsql + " and pcode in (Select pcode from party WHERE (len(bstno) = 0 or bstno is null))"
        End If

        rsPAR = Nothing
        rsPAR = New Recordset
        rsPAR.Open(strsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Each tax account takes five grid columns: SALE AMT, NET SALE, ON AMT, the account name,
        ' and a combined amount. colcount becomes five times the account count. For example, 3
        ' accounts give 15.
        colcount = colcount * 5
        ' The header array is indexed from 1. It holds 6 leading headers, 5 per account and 10
        ' trailing headers, which is 16 + colcount in all; the upper bound of colcount + 20 leaves
        ' a few unused slots. Column(0) is never filled.
        Dim Column(CInt(CDbl(colcount) + 16 + 4)) As String

        ' This recordset supplies the account order used everywhere else. The position of a party
        ' in it (1, 2, 3…) is the index into every per-account array and picks its column block.
        strsql = "select party.* from " & _
                       " party where accounttype=20 " & strasc

        rstaxacc = Nothing
        rstaxacc = New Recordset
        rstaxacc.Open(strsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Fixed leading headers take grid columns 0 to 5. Header Column(k) lands in grid column
        ' k-1 when the headers are written below.
        irow = 1
        Column(irow) = "DATE"
        irow = irow + 1
        Column(irow) = "STOCK TRS"
        irow = irow + 1
        Column(irow) = "SALES"
        irow = irow + 1
        Column(irow) = "DISC"
        irow = irow + 1
        Column(irow) = "TOTAL"
        irow = irow + 1
        Column(irow) = "FREE VAL"

        ' Each account adds five headers in the same order that the day rows fill them, so the
        ' n-th account's block occupies grid columns 5n+1 through 5n+5. For example, the first
        ' account uses columns 6 to 10 and the second uses 11 to 15.
        If rstaxacc.RecordCount > 0 Then
            rstaxacc.MoveFirst()
            Do While rstaxacc.EOF = False
                irow = irow + 1
                Column(irow) = "SALE AMT"
                irow = irow + 1
                Column(irow) = "NET SALE"
                irow = irow + 1
                Column(irow) = "ON AMT"
                irow = irow + 1
                Column(irow) = rstaxacc.Fields("pname").Value
                irow = irow + 1
                ' Only the caption of the fifth column in each block changes with calon. The value
                ' written into that column on each day row is ON AMT plus the account's tax.
                If calon = 1 Then
                    Column(irow) = "SALE AMT+" & rstaxacc.Fields("pname").Value
                ElseIf calon = 2 Then
                    Column(irow) = "NET SALE+" & rstaxacc.Fields("pname").Value
                Else
                    Column(irow) = "ON AMT +" & rstaxacc.Fields("pname").Value
                End If
                rstaxacc.MoveNext()
            Loop
        End If

        ' Ten trailing headers follow the account blocks. After them, irow equals the total column
        ' count, which is 16 + 5n. For example, with 2 accounts irow is 26 and the grid has
        ' columns 0 to 25.
        irow = irow + 1
        Column(irow) = "CASH DISC"
        irow = irow + 1
        Column(irow) = "ADJ/FRT"
        irow = irow + 1
        Column(irow) = "ROUND OFF"
        irow = irow + 1
        Column(irow) = "GROSS"
        irow = irow + 1
        Column(irow) = "BILLS INCLUDED"
        irow = irow + 1
        Column(irow) = "CGST"
        irow = irow + 1
        Column(irow) = "SGST"
        irow = irow + 1
        Column(irow) = "IGST"
        irow = irow + 1
        Column(irow) = "CESS"
        irow = irow + 1
        Column(irow) = "AVG DISC%"
        ' avgcol is the zero-based grid index of the last header, AVG DISC%. The BILLS INCLUDED
        ' and GST columns are addressed relative to it, at avgcol-5 through avgcol-1.
        avgcol = irow - 1
        ' Every per-account array is indexed by account position starting at 1, and index 0 is
        ' unused. Sizing them to 5n+1 elements also covers index n+1, which the folding and
        ' writing loops reach because pcnt ends one past the last account. The g-arrays hold
        ' period totals; the day-arrays hold one day; the arraysale group holds one detail line.
        Dim strc(CInt(colcount)) As String
        Dim arraysale(CInt(colcount)) As Double
        Dim arraysalead(CInt(colcount)) As Double
        Dim arraysaleamt(CInt(colcount)) As Double
        Dim arraysalen(CInt(colcount)) As Double
        Dim tsaleppurc(CInt(colcount)) As Double
        Dim daytaxamt(CInt(colcount)) As Double
        Dim dayonamt(CInt(colcount)) As Double
        Dim daysaleamt(CInt(colcount)) As Double
        Dim daynetamt(CInt(colcount)) As Double
        Dim tsalepvpurc(CInt(colcount)) As Double
        Dim gtaxamt(CInt(colcount)) As Double
        Dim gonamt(CInt(colcount)) As Double
        Dim gsaleamt(CInt(colcount)) As Double
        Dim gnetamt(CInt(colcount)) As Double
        Dim gcalon(CInt(colcount)) As Double
        Dim rcold(CInt(colcount)) As Double
        Dim rcolo(CInt(colcount)) As Double

        ' The grid starts with four rows: the fixed header row and spare rows. The data loop adds
        ' one row per day and writes into irow, which starts at 1.
        x.MSHFlexGrid1.Rows = 4
        ' The column count equals the number of headers built above, so header k+1 fits grid
        ' column k.
        x.MSHFlexGrid1.set_Cols(irow)

        x.MSHFlexGrid1.Fixedrows = 1
        x.MSHFlexGrid1.set_ColWidth(0, 1100)
        x.MSHFlexGrid1.set_ColWidth(1, 1500)
        x.MSHFlexGrid1.set_ColWidth(2, 1500)
        x.MSHFlexGrid1.set_ColWidth(3, 1500)
        x.MSHFlexGrid1.set_ColWidth(4, 1500)
        x.MSHFlexGrid1.set_ColWidth(5, 1500)

        ' In the grid's alignment settings, 1 is left-centre and 7 is right-centre. The date
        ' column is left-aligned and the amount columns are right-aligned.
        x.MSHFlexGrid1.set_ColAlignment(0, 1)
        x.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        x.MSHFlexGrid1.set_ColAlignment(1, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        x.MSHFlexGrid1.set_ColAlignment(2, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        x.MSHFlexGrid1.set_ColAlignment(3, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        x.MSHFlexGrid1.set_ColAlignment(4, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        x.MSHFlexGrid1.set_ColAlignment(5, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        ' Columns from 6 up to the last one get the standard amount width and right alignment. The
        ' BILLS INCLUDED column is adjusted again just below.
        For ccol = 6 To irow - 1
            x.MSHFlexGrid1.set_ColWidth(ccol, 1500)
            x.MSHFlexGrid1.set_ColAlignment(ccol, 7)
            x.MSHFlexGrid1.set_ColAlignmentFixed(ccol, 7)
        Next

        ' Row 0 is the fixed header row, and grid column hcol shows Column(hcol + 1).
        For hcol = 0 To irow - 1
            x.MSHFlexGrid1.set_TextMatrix(0, hcol, Column(hcol + 1))
        Next

        ' avgcol-5 is the BILLS INCLUDED column. It holds a growing comma list of invoice numbers
        ' rather than a number, so it is wider and left-aligned.
        x.MSHFlexGrid1.set_ColWidth(avgcol - 5, 1800)
        x.MSHFlexGrid1.set_ColAlignment(avgcol - 5, 1)
        x.MSHFlexGrid1.set_ColAlignmentFixed(avgcol - 5, 1)

        x.MSHFlexGrid1.set_ColAlignment(avgcol - 3, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(avgcol - 3, 7)
        x.MSHFlexGrid1.set_ColAlignment(avgcol - 2, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(avgcol - 2, 7)
        x.MSHFlexGrid1.set_ColAlignment(avgcol - 1, 7)
        x.MSHFlexGrid1.set_ColAlignmentFixed(avgcol - 1, 7)

        ' All GST accumulators and grand totals start from zero. The day-level GST totals are
        ' zeroed again after each day row is written.
        tcgst = 0
        tsgst = 0
        tigst = 0
        tcess = 0
        cgstamt = 0
        sgstamt = 0
        igstamt = 0
        cessamt = 0
        gcgst = 0
        gsgst = 0
        gigst = 0
        gcess = 0
        ' Data rows start at grid row 1, directly under the fixed header row.
        irow = 1
        hcol = 0
        ttype = ""
        ggross = 0
        gsaletot = 0
        gtrstot = 0
        rbrn = 0
        tdb = 0
        tcr = 0
        gnettot = 0
        gcashdisc = 0
        tcashdisc = 0
        gadj = 0
        roundofftot = 0
        gproddisc = 0
        ncat = 0
        gfreeval = 0

        If dchk = 1 Then
            x.MSHFlexGrid1.set_TextMatrix(1, 0, "Series-:" & p_tprod)
            x.MSHFlexGrid1.Rows = x.MSHFlexGrid1.Rows + 1
            irow = irow + 1
        End If
        ' This progress check runs before the bill-series lookup. Its True result ends the routine
        ' with the connection closed, the same as every later check.
        If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

        ' When ti is not 1, the selected bill series are looked up. p_tprod is concatenated
        ' straight into IN (...), so it must already be a quoted, comma-separated SQL list of
        ' series names.
        If ti <> 1 Then
            plancon = "select billseries.SeriesName,billseries.SerialNo,billseries.billtype from billseries where " & _
                                "SeriesName in (" & p_tprod & ") order by billseries.SeriesName"
            rst = Nothing
            rst = New Recordset
            rst.Open(plancon, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                Do While rst.EOF = False
                    ' The loop only records whether any selected series has bill type SALE or
                    ' TOUT. A variable that is never set stays Nothing, which VB treats as equal
                    ' to "". The qtype 2 and 3 queries then drop the series filter for a document
                    ' type that no selected series belongs to.
                    If Not IsDBNull(rst.Fields("billtype").Value) Then
                        If rst.Fields("billtype").Value = "SALE" Then
                            salebilltype = rst.Fields("billtype").Value
                        ElseIf rst.Fields("billtype").Value = "TOUT" Then
                            toutbilltype = rst.Fields("billtype").Value
                        End If
                    End If

                    rst.MoveNext()
                Loop

            End If

            If Not IsNothing(rst) Then
                If rst.State = 1 Then rst.Close()
                rst = Nothing
            End If
        End If

        If Not IsNothing(rsPAR) Then
            If rsPAR.State = 1 Then rsPAR.Close()
            rsPAR = Nothing
        End If

        ' ti = 1 builds queries with no series prefix filter. qtype picks the source: 1 is sales
        ' and transfer-outs together, 2 is sales only, 3 is transfer-outs only. Any other qtype
        ' shows a message and leaves the routine.
        If ti = 1 Then
            If qtype = 1 Then
                ' The left join keeps an invoice even if it has no detail lines; its detail fields
                ' then come back null. Every row repeats the invoice header values, which is why
                ' the loop adds invoice-level figures only on an invoice's first row.
                strsql = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross," & _
                    "sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type," & _
                    "sale.cashdiscount as cashdiscount,sale.otheradj as otheradj," & _
                    "saledetail.amount as amt, saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity," & _
                    "saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper," & _
                    "saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp, saledetail.orgrate as orgrate from " & _
                    "(sale left join saledetail on sale.invno=saledetail.invno) where " & _
                    "((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #))"
                ' Transfer-outs are reported only when postinginaccount is true. Their columns are
                ' aliased to the same names as the sale query so both halves of the UNION share
                ' one field list.
                toutsql = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross," & _
                 "transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type," & _
                 "transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj," & _
                 "transferoutdetail.amount as amt, transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity," & _
                 "transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper," & _
                 "transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp, transferoutdetail.orgrate as orgrate from " & _
                 "(transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where " & _
                 "(transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true )"

                ' The combined rows are sorted by date and then invoice number. The day grouping
                ' and the first-row-of-invoice test both depend on rows of one date, and of one
                ' invoice, arriving together.
                strsql = strsql & " UNION " & toutsql & " order by invdate,sale.invno"

            ElseIf qtype = 2 Then
                strsql = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross," & _
                    "sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type," & _
                    "sale.cashdiscount as cashdiscount,sale.otheradj as otheradj," & _
                    "saledetail.amount as amt, saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity," & _
                    "saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper," & _
                    "saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp,saledetail.orgrate as orgrate from " & _
                    "(sale left join saledetail on sale.invno=saledetail.invno) where " & _
                    "((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) )order by sale.invdate,sale.invno"

            ElseIf qtype = 3 Then
                strsql = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross," & _
                 "transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type," & _
                 "transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj," & _
                 "transferoutdetail.amount as amt, transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity," & _
                 "transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper," & _
                 "transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp ,transferoutdetail.orgrate as orgrate from " & _
                 "(transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where " & _
                 "(transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true )order by transferout.invdate, transferout.invno"

            Else
                ' For an unrecognised qtype, the routine returns while the progress bar and
                ' connection are still open.
                MsgBox("No Selection... !!!")
                Exit Sub
            End If
        Else
            If qtype = 1 Then
                ' With series selected, an invoice is kept only if its first seriessize-1
                ' characters match one of the p_tprod entries.
                strsql = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross," & _
                    "sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type," & _
                    "sale.cashdiscount as cashdiscount,sale.otheradj as otheradj," & _
                    "saledetail.amount as amt, saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity," & _
                    "saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper," & _
                    "saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp , saledetail.orgrate as orgrate from " & _
                    "(sale left join saledetail on sale.invno=saledetail.invno) where " & _
                    "((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and (mid(sale.invno,1," & LTrim(RTrim(Str(seriessize - 1))) & ") in (" & p_tprod & ")))"
                toutsql = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross," & _
                 "transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type," & _
                 "transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj," & _
                 "transferoutdetail.amount as amt, transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity," & _
                 "transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper," & _
                 "transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp , transferoutdetail.orgrate as orgrate from " & _
                 "(transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where " & _
                 "(transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true and (mid(transferout.invno,1," & LTrim(RTrim(Str(seriessize - 1))) & ") in (" & p_tprod & ")))"

                strsql = strsql & " UNION " & toutsql & " order by invdate,sale.invno"

            ElseIf qtype = 2 Then
                ' An empty salebilltype means no selected series is of type SALE, so every sale in
                ' the range is listed rather than none.
                If salebilltype = "" Then
                    strsql = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross," & _
                        "sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type," & _
                        "sale.cashdiscount as cashdiscount,sale.otheradj as otheradj," & _
                        "saledetail.amount as amt, saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity," & _
                        "saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper," & _
                        "saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp , saledetail.orgrate as orgrate from " & _
                        "(sale left join saledetail on sale.invno=saledetail.invno) where " & _
                        "((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) )order by sale.invdate,sale.invno"
                Else
                    strsql = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross," & _
                        "sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type," & _
                        "sale.cashdiscount as cashdiscount,sale.otheradj as otheradj," & _
                        "saledetail.amount as amt, saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity," & _
                        "saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper," & _
                        "saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp , saledetail.orgrate as orgrate from " & _
                        "(sale left join saledetail on sale.invno=saledetail.invno) where " & _
                        "((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and (mid(sale.invno,1," & LTrim(RTrim(Str(seriessize - 1))) & ") in (" & p_tprod & ")))" & _
                        "order by sale.invdate,sale.invno"
                End If

            ElseIf qtype = 3 Then
                ' An empty toutbilltype means no selected series is of type TOUT, so every posted
                ' transfer-out in the range is listed unfiltered.
                If toutbilltype = "" Then
                    strsql = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross," & _
                        "transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type," & _
                        "transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj," & _
                        "transferoutdetail.amount as amt, transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity," & _
                        "transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper," & _
                        "transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp , transferoutdetail.orgrate as orgrate from " & _
                        "(transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where " & _
                        "(transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true )order by transferout.invdate, transferout.invno"
                Else
                    strsql = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross," & _
                        "transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type," & _
                        "transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj," & _
                        "transferoutdetail.amount as amt, transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity," & _
                        "transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper," & _
                        "transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp , transferoutdetail.orgrate as orgrate from " & _
                        "(transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where " & _
                        "(transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true and (mid(transferout.invno,1," & LTrim(RTrim(Str(seriessize - 1))) & ") in (" & p_tprod & ")))order by transferout.invdate, transferout.invno"
                End If

            Else
                MsgBox("No Selection !!!!")
                Exit Sub
            End If
        End If

        ' The register filter is spliced into the finished SQL by text replacement. A party counts
        ' as registered when bstno is non-null and non-empty, and as unregistered when it is empty
        ' or null. Replace is case-sensitive, so the inserted "WHERE" is not matched again.
        If qtype = 1 Then
            If RegisterType.ToLower = "register" Then
                ' In the combined query, the sale condition goes in front of the only "UNION" and
                ' the transfer-out condition in front of the only "order", so each half gets a
                ' filter on its own table.
                strsql = strsql.Replace("UNION", " and Sale.pcode in (Select pcode from party WHERE (len(bstno) > 0 and bstno is not null)) UNION ")
                strsql = strsql.Replace("order", " And transferout.pcode In (Select pcode from party WHERE (len(bstno) > 0 And bstno Is Not null)) order")
            ElseIf RegisterType.ToLower = "Unregister".ToLower Then
                strsql = strsql.Replace("UNION", " and Sale.pcode in (Select pcode from party WHERE (len(bstno) = 0 Or bstno Is null)) UNION ")
                strsql = strsql.Replace("order", " And transferout.pcode In (Select pcode from party WHERE (len(bstno) = 0 Or bstno Is null)) order ")
            End If

        ElseIf qtype = 2 Then
            If RegisterType.ToLower = "register" Then
                ' For the single-source queries, the condition is placed right after the lone
                ' lowercase "where" and joined to the date condition with "and".
                strsql = strsql.Replace("where", "where Sale.pcode in (Select pcode from party WHERE (len(bstno) > 0 and bstno is not null)) and ")
            ElseIf RegisterType.ToLower = "Unregister".ToLower Then
                strsql = strsql.Replace("where", "where Sale.pcode in (Select pcode from party WHERE (len(bstno) = 0 Or bstno Is null)) and ")
            End If
        ElseIf qtype = 3 Then
            If RegisterType.ToLower = "register" Then
                strsql = strsql.Replace("where", "where transferout.pcode in (Select pcode from party WHERE (len(bstno) > 0 and bstno is not null)) and ")
            ElseIf RegisterType.ToLower = "Unregister".ToLower Then
                strsql = strsql.Replace("where", "where transferout.pcode in (Select pcode from party WHERE (len(bstno) = 0 Or bstno Is null)) and ")
            End If
        End If

        rsPAR = Nothing
        rsPAR = New Recordset
        ' rsPAR now holds the detail rows to report. It is opened with a static cursor so that
        ' RecordCount and the look-ahead MoveNext both work.
        rsPAR.Open(strsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

        ' After this loop, pcnt is one past the last account, n+1. Later loops run "while partyidx
        ' <= pcnt", so they also touch index n+1.
        pcnt = 1

        If rstaxacc.RecordCount > 0 Then
            rstaxacc.MoveFirst()
            Do While rstaxacc.EOF = False
                strc(pcnt) = rstaxacc.Fields("pname").Value
                arraysale(pcnt) = 0
                arraysalead(pcnt) = 0
                arraysaleamt(pcnt) = 0
                arraysalen(pcnt) = 0
                tsaleppurc(pcnt) = 0
                pcnt = pcnt + 1
                rstaxacc.MoveNext()
            Loop
        End If

        reccount = rsPAR.RecordCount

        If rsPAR.RecordCount > 0 Then

            rsPAR.MoveFirst()
            ' Each pass handles one detail line. It adds invoice-level figures when the line
            ' starts a new invoice, taxes the line through its tax plan rows, and folds the
            ' results into the day totals. When the next row has a different date, it writes the
            ' day row.
            Do While rsPAR.EOF = False

                If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                ' The line-level per-account arrays are cleared for every detail line, but the day
                ' arrays are not. This lets each line's tax land only once in the day totals when
                ' it is folded below.
                pcnt = 1
                If rstaxacc.RecordCount > 0 Then
                    rstaxacc.MoveFirst()
                    Do While rstaxacc.EOF = False
                        strc(pcnt) = rstaxacc.Fields("pname").Value
                        arraysale(pcnt) = 0
                        arraysalead(pcnt) = 0
                        arraysalen(pcnt) = 0
                        arraysaleamt(pcnt) = 0
                        pcnt = pcnt + 1
                        rstaxacc.MoveNext()
                    Loop
                End If
                ' lastinvno still holds the previous row's invoice number. A difference marks the
                ' first row of a new invoice, including the very first row, where lastinvno is
                ' still Nothing.
                curinvno = rsPAR.Fields("invno").Value

                If curinvno <> lastinvno Then
                    tcurrbill = tcurrbill & curinvno & ", "
                    ' The invoice total goes to the SALES column for type SALE and to the STOCK
                    ' TRS column for type TOUT. Rows of any other type add nothing to either
                    ' column.
                    If rsPAR.Fields("type").Value = "SALE" Then
                        ptctot = ptctot + Format(rsPAR.Fields("total").Value, "########0.00")
                        gsaletot = gsaletot + Format(rsPAR.Fields("total").Value, "########0.00")
                    ElseIf rsPAR.Fields("type").Value = "TOUT" Then
                        ptrstot = ptrstot + Format(rsPAR.Fields("total").Value, "########0.00")
                        gtrstot = gtrstot + Format(rsPAR.Fields("total").Value, "########0.00")
                    End If

                    ptadtot = ptadtot + Format(rsPAR.Fields("prodwisediscount").Value, "########0.00")

                    ' Each figure is rounded to two decimals through Format before it is added.
                    ' For example, a total of 1000.456 with a product discount of 50 adds 1000.46
                    ' to SALES and 950.46 to TOTAL.
                    boptotot = boptotot + Format(rsPAR.Fields("total").Value - rsPAR.Fields("prodwisediscount").Value, "########0.00")

                    gnettot = gnettot + Format(rsPAR.Fields("total").Value - rsPAR.Fields("prodwisediscount").Value, "########0.00")
                    gproddisc = gproddisc + Format(rsPAR.Fields("prodwisediscount").Value, "########0.00")

                End If
                ccol = 5

                ' A row from the left join with no detail line has null fields here. Under the
                ' error handler, a failed conversion leaves the previous line's value in the
                ' variable.
                totamtbd = CDbl(rsPAR.Fields("amt").Value)
                totdisc = CDbl(rsPAR.Fields("discount").Value)
                s_taxamount = 0

                ctax = rsPAR.Fields("taxper").Value
                qty = rsPAR.Fields("quantity").Value
                freeqty = rsPAR.Fields("freequantity").Value
                s_rate = rsPAR.Fields("rate").Value
                discper = rsPAR.Fields("discountper").Value

                ' The original MRP is used when it is nonzero; otherwise the line's current MRP is
                ' used.
                nmrp = 0
                nmrp = rsPAR.Fields("orgmrp").Value

                If nmrp <> 0 Then
                    s_mrp = rsPAR.Fields("orgmrp").Value
                Else
                    s_mrp = rsPAR.Fields("mrp").Value
                End If

                ' The query loads the tax plan components for this line's tax name in their
                ' orderby sequence. Each component carries its account's party name and, through
                ' the structure table, its GST type. Single quotes in the tax name are doubled so
                ' the literal stays intact.
                strsql = "Select distinct taxplan.*,party.pname , taxplanstructure.GSTTYPE from (taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(ctax)), "'", "''") & "' order by orderby"
                rsps = Nothing
                rsps = New Recordset
                rsps.Open(strsql, PmsCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                ' The rate used for all tax bases and for the free value comes from
                ' RG_GetSaleRate. It is given the stored original rate, the line rate and the tax
                ' plan rows.
                s_rate = RG_GetSaleRate(rsPAR.Fields("orgrate").Value, rsPAR.Fields("rate").Value, rsps)
                ' The free value accumulates for the whole day. For example, 2 free units at a
                ' rate of 45.50 add 91.00 to the FREE VAL column.
                freeval = freeval + freeqty * s_rate

                '----------------- Tax Applying
                If rsps.RecordCount > 0 Then rsps.MoveFirst()

                If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                ' These working amounts are reset per detail line, so the chain of tax components
                ' for one line never carries over into the next line.
                taxableamt = 0
                bamt = 0
                taxamt = 0
                worktaxc = 0
                othamt = 0
                s_taxamount = 0
                lamount = 0
                ppval = 0
                ptax = 0
                surtaxbase = 0

                ' Each tax plan row is one component applied in order. othamt carries the previous
                ' component's tax into the next base, and s_taxamount keeps the line's running
                ' tax.
                Do While rsps.EOF = False
                    If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                    ' ppval adds up the tax of earlier components for this line before othamt is
                    ' cleared for the current one.
                    ppval = ppval + othamt
                    stax = rsps.Fields("taxsur").Value
                    sai = rsps.Fields("afterbefore").Value
                    taxonrate = rsps.Fields("taxonrate").Value
                    taxonfree = rsps.Fields("taxonfree").Value
                    calcon = rsps.Fields("calculateon").Value
                    lperamt = rsps.Fields("lessperonamt").Value
                    ' The code in taxonrate picks the base. Code 1 uses rate times quantity, with
                    ' a percentage discount; code 2 uses MRP times quantity with no discount; code
                    ' 3 uses MRP with the component's own percentage taken out. A nonzero
                    ' taxonfree adds the free quantity. For example, rate 45 with 10 sold, 2 free,
                    ' taxonfree set and 10% off gives 540 with a 54.00 discount.
                    If taxonrate = 1 Then
                        If taxonfree = 0 Then
                            lamount = s_rate * qty
                            pr = s_rate * qty
                        Else
                            lamount = s_rate * (qty + freeqty)
                            pr = s_rate * (qty + freeqty)
                        End If

                        If dutydisc > 0 Then
                            totdisc = dutydisc
                        Else
                            totdisc = Format(pr * discper / 100, "#########0.00")
                        End If

                    ElseIf taxonrate = 2 Then
                        ' The MRP base ignores the line discount, so totdisc is zeroed for this
                        ' component.
                        If taxonfree = 0 Then
                            lamount = s_mrp * qty
                        Else
                            lamount = s_mrp * (qty + freeqty)
                        End If

                        totdisc = 0

                    ElseIf taxonrate = 3 Then
                        ' The MRP is treated as inclusive of this component's percentage and
                        ' divided back out. For example, MRP 118 at 18% for 2 units gives 100/118
                        ' × 118 × 2 = 200.
                        If taxonfree = 0 Then
                            lamount = 100 / (100 + Val(rsps.Fields("percent").Value)) * s_mrp * qty
                        Else
                            lamount = 100 / (100 + Val(rsps.Fields("percent").Value)) * s_mrp * (qty + freeqty)
                        End If
                        totdisc = 0
                    End If

                    ' With calculateon 2, the base stays at the goods value. Otherwise, the
                    ' previous component's tax is added, compounding the components. For example,
                    ' a base of 200 after a 5% first component becomes 210 for the next one.
                    If calcon = 2 Then
                        lamount = lamount
                    Else
                        lamount = lamount + othamt
                    End If
                    ' A nonzero lessperonamt reduces the base by that percentage first. For
                    ' example, 210 with 10 gives 189.
                    If lperamt <> 0 Then
                        lamount = lamount - lamount * lperamt / 100
                    End If

                    If rsdif <> 0 Then
                        lamount = lamount + rsdif * qty
                    End If
                    If das > 0 Then
                        totdisc = totdisc - totdisc * das / 100
                    End If

                    ' othamt is cleared so that, after this block, it holds only the current
                    ' component's tax. That value is what the account column and GST split
                    ' receive.
                    othamt = 0
                    lvalue = lamount
                    worktaxc = lvalue
                    ' Components with a negative percent are skipped entirely. They add nothing to
                    ' the line's tax, the account arrays or the GST totals.
                    If Val(rsps.Fields("percent").Value) >= 0 Then

                        ' For taxsur 2, the base is tax already computed instead of the goods
                        ' value. With calculateon 2 it is the first component's amount, ptax;
                        ' otherwise it is the line's running tax, s_taxamount.
                        If rsps.Fields("taxsur").Value = 2 Then
                            If calcon = 2 Then
                                worktaxc = ptax
                            Else
                                worktaxc = s_taxamount
                            End If
                        End If
                        ' An afterbefore of 1 takes the line discount off the base before the
                        ' percentage is applied; otherwise, the full base is taxed. For example, a
                        ' base of 1000, a discount of 100 and 5% give 45 instead of 50.
                        If rsps.Fields("afterbefore").Value = 1 Then
                            If rsps.Fields("taxsur").Value = 3 Then
                                ' Components with taxsur 3 go to surtaxamt and are subtracted from
                                ' lvalue. othamt stays zero, so the account column gets no amount
                                ' from them unless a per-quantity tax is set.
                                surtaxbase = s_taxamount - surtaxbase + (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                                surtaxamt = surtaxamt + (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                                lvalue = lvalue - (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                            Else
                                ' The running line tax grows by this component after surtaxbase is
                                ' taken out. taxableamt records the discounted base, which becomes
                                ' the account's ON AMT.
                                s_taxamount = s_taxamount - surtaxbase + (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                                othamt = othamt + (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                                lvalue = lvalue + (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                                taxableamt = worktaxc - totdisc
                            End If
                        ElseIf rsps.Fields("taxsur").Value = 3 Then
                            ' Without a before-discount flag, a taxsur 3 component is computed on
                            ' the undiscounted base and, as above, only reduces lvalue.
                            surtaxbase = s_taxamount - surtaxbase + (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                            surtaxamt = surtaxamt + (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                            lvalue = lvalue - (worktaxc - totdisc) * rsps.Fields("percent").Value / 100
                        Else
                            ' On this path, the full base is both taxed and reported as the
                            ' taxable amount.
                            s_taxamount = s_taxamount - surtaxbase + worktaxc * rsps.Fields("percent").Value / 100
                            othamt = othamt + worktaxc * rsps.Fields("percent").Value / 100
                            lvalue = lvalue + worktaxc * rsps.Fields("percent").Value / 100
                            taxableamt = worktaxc
                        End If
                        ' ptax keeps the first nonzero component tax of the line. It is the base
                        ' for later taxsur 2 components when calculateon is 2.
                        If ptax = 0 Then
                            ptax = othamt
                        End If

                        If rsps.Fields("taxsur").Value = 1 Then
                            worktaxc = lvalue
                        ElseIf rsps.Fields("taxsur").Value = 3 Then
                            worktaxc = lvalue
                        End If
                        ' A per-quantity tax, when set, replaces the percentage result with a
                        ' fixed amount per unit sold. Free units are not counted. For example, 10
                        ' units at 1.5 give 15. A null value counts as zero.
                        taxinqty = 0
                        taxinqty = IIf(IsDBNull(rsps.Fields("TAXINQTY").Value), 0, rsps.Fields("TAXINQTY").Value)
                        If taxinqty > 0 Then
                            othamt = 0
                            othamt = qty * rsps.Fields("TAXINQTY").Value
                        End If

                        ' The loop finds this component's account column by matching its party
                        ' name against the ordered tax accounts. pcnt counts positions, so a match
                        ' at the second account updates index 2.
                        ctr = 0
                        pcnt = 1
                        If rstaxacc.RecordCount > 0 Then rstaxacc.MoveFirst()
                        Do While rstaxacc.EOF = False
                            If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub
                            ' Names are compared, not account codes, so two type-20 parties with
                            ' the same name would both receive the amount.
                            If rsps.Fields("pname").Value = rstaxacc.Fields("pname").Value Then
                                ' The GST split runs only if the structure table has rows and the
                                ' component has a GST type. Type 0 goes to SGST, 1 to IGST, 2 to
                                ' CGST and 4 to CESS; any other value goes to none of them. The
                                ' day totals (t-prefixed) feed the grid.
                                If rspt.Fields("mr").Value > 0 Then

                                    If Not IsDBNull(rsps.Fields("GSTTYPE").Value) Then
                                        If Val(rsps.Fields("GSTTYPE").Value) = 0 Then
                                            tsgst = Val(tsgst) + CDbl(Format(Val(othamt), "########0.00"))
                                            sgstamt = Val(sgstamt) + CDbl(Format(Val(othamt), "########0.00"))
                                        ElseIf Val(rsps.Fields("GSTTYPE").Value) = 1 Then
                                            tigst = Val(tigst) + CDbl(Format(Val(othamt), "########0.00"))
                                            igstamt = Val(igstamt) + CDbl(Format(Val(othamt), "########0.00"))
                                        ElseIf Val(rsps.Fields("GSTTYPE").Value) = 2 Then
                                            tcgst = Val(tcgst) + CDbl(Format(Val(othamt), "########0.00"))
                                            cgstamt = Val(cgstamt) + CDbl(Format(Val(othamt), "########0.00"))
                                        ElseIf Val(rsps.Fields("GSTTYPE").Value) = 4 Then
                                            tcess = Val(tcess) + CDbl(Format(Val(othamt), "########0.00"))
                                            cessamt = Val(cessamt) + CDbl(Format(Val(othamt), "########0.00"))
                                        End If
                                    End If
                                End If

                                ' Each matching component adds its rounded tax, the line's net
                                ' amount (amt minus discount), its gross amount and its taxable
                                ' base to the account. amt and net are added once for each
                                ' component row that maps to that account.
                                arraysale(pcnt) = arraysale(pcnt) + Format(othamt, "########0.00")
                                ' The net amount uses the stored line discount, not the
                                ' recalculated totdisc, so NET SALE reflects the saved line
                                ' figures.
                                arraysalen(pcnt) = arraysalen(pcnt) + Format(rsPAR.Fields("amt").Value - rsPAR.Fields("discount").Value, "##########0.00")
                                arraysaleamt(pcnt) = arraysaleamt(pcnt) + Format(rsPAR.Fields("amt").Value, "########0.00")
                                arraysalead(pcnt) = arraysalead(pcnt) + Format(taxableamt, "########0.00")
                            End If
                            If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub
                            pcnt = pcnt + 1
                            rstaxacc.MoveNext()
                        Loop
                    End If
                    If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                    rsps.MoveNext()
                Loop

                ' The tax plan rows are specific to one detail line, so they are closed here and
                ' reopened for the next line.
                If Not IsNothing(rsps) Then
                    If rsps.State = 1 Then rsps.Close()
                    rsps = Nothing
                End If

                If rstaxacc.RecordCount > 0 Then rstaxacc.MoveFirst()

                ' The line's per-account figures are folded into the day arrays for indexes 1
                ' through pcnt, where pcnt is n+1 after the account scan. Each value is rounded to
                ' two decimals at every step.
                ccol = 5
                colofs = 1
                partyidx = colofs
                Do Until partyidx > pcnt
                    If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                    ' rcold and rcolo only collect lines that produced a positive tax or taxable
                    ' amount for the account.
                    If arraysale(partyidx) > 0 Or arraysalead(partyidx) > 0 Then
                        rcold(partyidx) = rcold(partyidx) + Format(arraysale(partyidx), "########0.00")
                        rcolo(partyidx) = rcolo(partyidx) + Format(arraysalead(partyidx), "########0.00")
                    End If

                    daytaxamt(partyidx) = CDbl(Format(daytaxamt(partyidx), "###########0.00")) + CDbl(Format(arraysale(partyidx), "########0.00"))
                    dayonamt(partyidx) = CDbl(Format(dayonamt(partyidx), "###########0.00")) + CDbl(Format(arraysalead(partyidx), "########0.00"))
                    daysaleamt(partyidx) = CDbl(Format(daysaleamt(partyidx), "############0.00")) + Format(arraysaleamt(partyidx), "########0.00")
                    daynetamt(partyidx) = CDbl(Format(daynetamt(partyidx), "###########0.00")) + Format(arraysalen(partyidx), "########0.00")
                    ' tsalepvpurc combines a base chosen by calon with the account's tax. calon 1
                    ' uses the sale amount, calon 2 the net sale, and anything else the taxable
                    ' amount. It feeds gcalon when the day is written.
                    If calon = 1 Then
                        tsaleppurc(partyidx) = tsaleppurc(partyidx) + CDbl(Format(arraysaleamt(partyidx), "########0.00")) + CDbl(Format(arraysale(partyidx), "########0.00"))
                        tsalepvpurc(partyidx) = tsalepvpurc(partyidx) + CDbl(Format(arraysaleamt(partyidx), "########0.00")) + CDbl(Format(arraysale(partyidx), "########0.00"))
                    ElseIf calon = 2 Then
                        tsaleppurc(partyidx) = tsaleppurc(partyidx) + CDbl(Format(arraysalen(partyidx), "########0.00")) + CDbl(Format(arraysale(partyidx), "########0.00"))
                        tsalepvpurc(partyidx) = tsalepvpurc(partyidx) + CDbl(Format(arraysalen(partyidx), "########0.00")) + CDbl(Format(arraysale(partyidx), "########0.00"))
                    Else
                        tsaleppurc(partyidx) = tsaleppurc(pcnt) + CDbl(Format(arraysalead(partyidx), "########0.00")) + CDbl(Format(arraysale(partyidx), "########0.00"))
                        tsalepvpurc(partyidx) = tsalepvpurc(pcnt) + CDbl(Format(arraysalead(partyidx), "########0.00")) + CDbl(Format(arraysale(partyidx), "########0.00"))
                    End If
                    partyidx = partyidx + 1
                    colofs = colofs + 5
                Loop

                colofs = colofs - 5
                ' Cash discount, freight plus other adjustments, gross and round-off are
                ' invoice-level values. They are added once, on the invoice's first row, to both
                ' the day and the grand totals.
                If curinvno <> lastinvno Then
                    tcashdisc = tcashdisc + Format(rsPAR.Fields("cashdiscount").Value, "########0.00")
                    colofs = colofs + 1
                    gcashdisc = gcashdisc + Format(rsPAR.Fields("cashdiscount").Value, "########0.00")
                    tptadj = tptadj + Format(rsPAR.Fields("frieght").Value + rsPAR.Fields("otheradj").Value, "########0.00")
                    colofs = colofs + 1
                    gadj = gadj + Format(rsPAR.Fields("frieght").Value + rsPAR.Fields("otheradj").Value, "########0.00")
                    tptgross = tptgross + Format(rsPAR.Fields("gross").Value, "########0.00")
                    colofs = colofs + 1
                    roundofftot = roundofftot + Format(rsPAR.Fields("roundedoff").Value, "########0.00")
                    tptround = tptround + Format(rsPAR.Fields("roundedoff").Value, "########0.00")
                    colofs = colofs + 1
                    ggross = ggross + Format(rsPAR.Fields("gross").Value, "########0.00")
                Else
                    colofs = colofs + 4
                End If

                ' Recording the invoice number after the line is processed is what lets the next
                ' row tell whether it starts a new invoice.
                lastinvno = rsPAR.Fields("invno").Value
                idate = rsPAR.Fields("invdate").Value

                ' The date cell of the current grid row is rewritten for every line of the day. It
                ' ends up holding that day's date.
                x.MSHFlexGrid1.set_TextMatrix(irow, 0, VB.Format(rsPAR.Fields("invdate").Value, "dd/MM/yy"))

                ' Looking ahead one row gives the next date. At end of file ndate is not updated
                ' and still equals the last row's date, so the final day is not written inside the
                ' loop but by the code after it.
                rsPAR.MoveNext()

                If rsPAR.EOF = False Then
                    ndate = rsPAR.Fields("invdate").Value
                End If

                ' A change of date, compared as strings, closes the day. Its row is filled, the
                ' day totals move into the grand totals, and a new row is added.
                If idate <> ndate Then

                    If ptrstot <> 0 Then
                        x.MSHFlexGrid1.set_TextMatrix(irow, 1, VB.Format(ptrstot, "########0.00"))
                    End If

                    If ptctot <> 0 Then
                        x.MSHFlexGrid1.set_TextMatrix(irow, 2, VB.Format(ptctot, "########0.00"))
                    End If

                    If ptadtot <> 0 Then
                        x.MSHFlexGrid1.set_TextMatrix(irow, 3, VB.Format(ptadtot, "########0.00"))
                    End If

                    ' The average discount percent is product discount × 100 / SALES total for the
                    ' day. For example, 50 on 1000 gives 5.00. Zero, and days with no SALE total,
                    ' leave the cell blank.
                    avgdisc = 0
                    If ptctot <> 0 Then
                        avgdisc = ptadtot * 100 / ptctot
                    End If
                    If avgdisc <> 0 Then
                        x.MSHFlexGrid1.set_TextMatrix(irow, avgcol, VB.Format(avgdisc, "########0.00"))
                    End If

                    If boptotot <> 0 Then
                        x.MSHFlexGrid1.set_TextMatrix(irow, 4, VB.Format(boptotot, "########0.00"))
                    End If

                    If freeval <> 0 Then
                        x.MSHFlexGrid1.set_TextMatrix(irow, 5, VB.Format(freeval, "########0.00"))
                    End If

                    gfreeval = gfreeval + freeval
                    freeval = 0

                    ' Account blocks start at column 5 + colofs with colofs = 1, 6, 11, …; account
                    ' k therefore fills columns 5k+1 to 5k+5. The extra pass at index n+1 writes
                    ' zeros into the first five trailing columns, and the cash discount writes
                    ' below overwrite them.
                    ccol = 5
                    colofs = 1
                    partyidx = colofs
                    ' Each block shows sale amount, net sale, taxable amount, tax, and taxable
                    ' amount plus tax.
                    Do While partyidx <= pcnt
                        If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                        x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(daysaleamt(partyidx), "########0.00"))
                        x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 1, VB.Format(daynetamt(partyidx), "########0.00"))
                        x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 2, VB.Format(dayonamt(partyidx), "########0.00"))
                        x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 3, VB.Format(daytaxamt(partyidx), "########0.00"))
                        x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 4, VB.Format(Val(dayonamt(partyidx)) + Val(daytaxamt(partyidx)), "########0.00"))

                        gsaleamt(partyidx) = gsaleamt(partyidx) + CDbl(Format(daysaleamt(partyidx), "########0.00"))
                        gnetamt(partyidx) = gnetamt(partyidx) + CDbl(Format(daynetamt(partyidx), "########0.00"))
                        gonamt(partyidx) = gonamt(partyidx) + CDbl(Format(dayonamt(partyidx), "########0.00"))
                        gtaxamt(partyidx) = gtaxamt(partyidx) + CDbl(Format(daytaxamt(partyidx), "########0.00"))
                        ' The grand per-account totals gain the day's rounded figures here, before
                        ' the day arrays are cleared.
                        gcalon(partyidx) = gcalon(partyidx) + CDbl(Format(tsalepvpurc(partyidx), "########0.00"))

                        partyidx = partyidx + 1
                        colofs = colofs + 5
                    Loop

                    ' rstaxacc is still on its first row from the MoveFirst above the fold, so
                    ' this loop clears indexes 1 through n. pcnt ends at n+1 again.
                    pcnt = 1
                    Do While rstaxacc.EOF = False
                        If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                        strc(pcnt) = rstaxacc.Fields("pname").Value
                        arraysale(pcnt) = 0
                        arraysalead(pcnt) = 0
                        arraysaleamt(pcnt) = 0
                        arraysalen(pcnt) = 0
                        tsaleppurc(pcnt) = 0
                        daysaleamt(pcnt) = 0
                        daynetamt(pcnt) = 0
                        dayonamt(pcnt) = 0
                        daytaxamt(pcnt) = 0
                        tsalepvpurc(pcnt) = 0
                        pcnt = pcnt + 1
                        rstaxacc.MoveNext()
                    Loop

                    ' After the account loop, colofs is 5n+6. Stepping back 5 places the cash
                    ' discount at column 5n+6, the first trailing column, followed by ADJ/FRT,
                    ' ROUND OFF, GROSS and BILLS INCLUDED.
                    colofs = colofs - 5
                    x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tcashdisc, "########0.00"))
                    colofs = colofs + 1
                    x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tptadj, "########0.00"))
                    colofs = colofs + 1
                    x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tptround, "########0.00"))
                    colofs = colofs + 1
                    x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tptgross, "########0.00"))
                    colofs = colofs + 1
                    ' The bill list holds every invoice number first seen that day, each followed
                    ' by ", ".
                    x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, tcurrbill)
                    colofs = colofs + 1
                    x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tcgst), "########0.00"))
                    ' Each day GST total is shown, added to its grand total and then zeroed, so
                    ' the next day starts from nothing.
                    gcgst = gcgst + tcgst
                    colofs = colofs + 1
                    x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tsgst), "########0.00"))
                    gsgst = gsgst + tsgst
                    colofs = colofs + 1
                    x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tigst), "########0.00"))
                    gigst = gigst + tigst
                    colofs = colofs + 1
                    x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tcess), "########0.00"))
                    gcess = gcess + tcess
                    tcgst = 0
                    tsgst = 0
                    tigst = 0
                    tcess = 0

                    ' A fresh grid row is added for the next day, and all day-level invoice totals
                    ' are reset.
                    x.MSHFlexGrid1.Rows = x.MSHFlexGrid1.Rows + 1
                    irow = irow + 1
                    ptrstot = 0
                    ptctot = 0
                    ptadtot = 0
                    boptotot = 0
                    freeval = 0
                    tcashdisc = 0
                    tptadj = 0
                    tptround = 0
                    tptgross = 0
                    ' curinvno and lastinvno both hold the current row's invoice number at this
                    ' point, so the bill list is emptied for the next day.
                    If curinvno = lastinvno Then
                        tcurrbill = ""
                    End If
                End If

                If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub
            Loop
        End If

        ' After the loop, the final day's totals are still in the day variables and are written to
        ' the current row in the same way as inside the loop.
        If ptrstot <> 0 Then
            x.MSHFlexGrid1.set_TextMatrix(irow, 1, VB.Format(ptrstot, "########0.00"))
        End If
        If ptctot <> 0 Then
            x.MSHFlexGrid1.set_TextMatrix(irow, 2, VB.Format(ptctot, "########0.00"))
        End If
        If ptadtot <> 0 Then
            x.MSHFlexGrid1.set_TextMatrix(irow, 3, VB.Format(ptadtot, "########0.00"))
        End If

        avgdisc = 0
        If ptctot <> 0 Then
            avgdisc = ptadtot * 100 / ptctot
        End If
        If avgdisc <> 0 Then
            x.MSHFlexGrid1.set_TextMatrix(irow, avgcol, VB.Format(avgdisc, "########0.00"))
        End If

        If boptotot <> 0 Then
            x.MSHFlexGrid1.set_TextMatrix(irow, 4, VB.Format(boptotot, "########0.00"))
        End If

        If freeval <> 0 Then
            x.MSHFlexGrid1.set_TextMatrix(irow, 5, VB.Format(freeval, "########0.00"))
        End If

        gfreeval = gfreeval + freeval
        freeval = 0

        ' As in the loop, account k's block starts at grid column 5k+1.
        ccol = 5
        colofs = 1
        partyidx = colofs

        ' With no type-20 tax accounts, colcount is 0 and every per-account array has one element.
        ' The routine then only closes the progress bar and connection; no account block, trailing
        ' column or TOTAL row is written.
        If daysaleamt.Length <= partyidx Then

            JK_Modprogress.JK_CloseProgressbar()
            PmsCon.Close()

        Else
            ' pcnt still holds n+1 from the last account scan, so this pass also writes the spare
            ' block that the trailing columns then overwrite.
            Do While partyidx <= pcnt

                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(daysaleamt(partyidx), "########0.00"))
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 1, VB.Format(daynetamt(partyidx), "########0.00"))
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 2, VB.Format(dayonamt(partyidx), "########0.00"))
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 3, VB.Format(daytaxamt(partyidx), "########0.00"))
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 4, VB.Format(dayonamt(partyidx) + daytaxamt(partyidx), "########0.00"))

                gsaleamt(partyidx) = gsaleamt(partyidx) + CDbl(Format(daysaleamt(partyidx), "########0.00"))
                gnetamt(partyidx) = gnetamt(partyidx) + CDbl(Format(daynetamt(partyidx), "########0.00"))
                gonamt(partyidx) = gonamt(partyidx) + CDbl(Format(dayonamt(partyidx), "########0.00"))
                gtaxamt(partyidx) = gtaxamt(partyidx) + CDbl(Format(daytaxamt(partyidx), "########0.00"))
                gcalon(partyidx) = gcalon(partyidx) + CDbl(Format(tsalepvpurc(partyidx), "########0.00"))

                partyidx = partyidx + 1
                colofs = colofs + 5
            Loop

            ' rstaxacc was left on its first row by the last fold, so the day arrays for indexes 1
            ' through n are cleared here, as they are after every day.
            pcnt = 1
            Do While rstaxacc.EOF = False
                strc(pcnt) = rstaxacc.Fields("pname").Value
                arraysale(pcnt) = 0
                arraysalead(pcnt) = 0
                arraysaleamt(pcnt) = 0
                arraysalen(pcnt) = 0
                tsaleppurc(pcnt) = 0
                daysaleamt(pcnt) = 0
                daynetamt(pcnt) = 0
                dayonamt(pcnt) = 0
                daytaxamt(pcnt) = 0
                tsalepvpurc(pcnt) = 0
                pcnt = pcnt + 1
                rstaxacc.MoveNext()
            Loop

            ' The trailing columns start at 5n+6, the same positions as every day row.
            colofs = colofs - 5
            x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tcashdisc, "########0.00"))
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tptadj, "########0.00"))
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tptround, "########0.00"))
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(tptgross, "########0.00"))
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, tcurrbill)
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tcgst), "########0.00"))
            gcgst = gcgst + tcgst
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tsgst), "########0.00"))
            gsgst = gsgst + tsgst
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tigst), "########0.00"))
            gigst = gigst + tigst
            colofs = colofs + 1
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(tcess), "########0.00"))
            gcess = gcess + tcess
            tcgst = 0
            tsgst = 0
            tigst = 0
            tcess = 0

            ' Two rows are added, so one empty row separates the last day from the grand total row
            ' at irow.
            x.MSHFlexGrid1.Rows = x.MSHFlexGrid1.Rows + 2
            irow = irow + 2

            ' The grid colours only the selected cell, so Row and Col are set to each cell before
            ' CellBackColor is applied.
            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = 0
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, 0, "TOTAL : ")

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = 1
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            ' The first six total cells show the stock transfer total, the sales total, the
            ' product discount, the net total and the free value, under the date-column label.
            x.MSHFlexGrid1.set_TextMatrix(irow, 1, VB.Format(gtrstot, "########0.00"))

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = 2
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, 2, VB.Format(gsaletot, "########0.00"))

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = 3
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, 3, VB.Format(gproddisc, "########0.00"))

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = 4
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, 4, VB.Format(gnettot, "########0.00"))

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = 5
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, 5, VB.Format(gfreeval, "########0.00"))

            ' The per-account totals are written in the same account order, with blocks at columns
            ' 5k+1 to 5k+5.
            If rstaxacc.RecordCount > 0 Then
                rstaxacc.MoveFirst()
            End If
            colofs = 1
            partyidx = 1
            ' The g-arrays hold the sum of every day's rounded figures. The fifth cell shows total
            ' taxable amount plus total tax for the account.
            Do While rstaxacc.EOF = False
                If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

                x.MSHFlexGrid1.Row = irow
                x.MSHFlexGrid1.Col = ccol + colofs
                x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs, VB.Format(gsaleamt(partyidx), "########0.00"))

                x.MSHFlexGrid1.Row = irow
                x.MSHFlexGrid1.Col = ccol + colofs + 1
                x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 1, VB.Format(gnetamt(partyidx), "########0.00"))

                x.MSHFlexGrid1.Row = irow
                x.MSHFlexGrid1.Col = ccol + colofs + 2
                x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 2, VB.Format(gonamt(partyidx), "########0.00"))

                x.MSHFlexGrid1.Row = irow
                x.MSHFlexGrid1.Col = ccol + colofs + 3
                x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 3, VB.Format(gtaxamt(partyidx), "########0.00"))

                x.MSHFlexGrid1.Row = irow
                x.MSHFlexGrid1.Col = ccol + colofs + 3
                x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                x.MSHFlexGrid1.set_TextMatrix(irow, ccol + colofs + 4, VB.Format(gonamt(partyidx) + gtaxamt(partyidx), "########0.00"))

                x.MSHFlexGrid1.Row = irow
                x.MSHFlexGrid1.Col = ccol + colofs + 4
                x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                rstaxacc.MoveNext()

                colofs = colofs + 5
                partyidx = partyidx + 1

                If JK_Modprogress.JK_ReSetProgressbar("Sales Register Date Wise Report ", "Preparing...", 0, 0, "", -1) Then PmsCon.Close() : Exit Sub

            Loop

            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If

            If Not IsNothing(rstaxacc) Then
                If rstaxacc.State = 1 Then rstaxacc.Close()
                rstaxacc = Nothing
            End If
            If Not IsNothing(rspt) Then
                If rspt.State = 1 Then rspt.Close()
                rspt = Nothing
            End If

            ' After the account loop, colofs is 5n+1, so colofs + ccol is 5n+6, the CASH DISC
            ' column, for the trailing grand totals.
            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(gcashdisc, "########0.00"))
            colofs = colofs + 1

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(gadj, "########0.00"))
            colofs = colofs + 1

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(roundofftot, "########0.00"))
            colofs = colofs + 1

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(ggross, "########0.00"))
            ' The jump of two skips the BILLS INCLUDED column, which has no grand total, and lands
            ' on CGST.
            colofs = colofs + 2

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(gcgst), "########0.00"))
            colofs = colofs + 1

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(gsgst), "########0.00"))
            colofs = colofs + 1

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(gigst), "########0.00"))
            colofs = colofs + 1

            x.MSHFlexGrid1.Row = irow
            x.MSHFlexGrid1.Col = colofs + ccol
            x.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            x.MSHFlexGrid1.set_TextMatrix(irow, colofs + ccol, VB.Format(Val(gcess), "########0.00"))

            ' AVG DISC% is moved next to DISC only at the end, because all earlier writes address
            ' the columns by their original positions.
            x.MSHFlexGrid1.set_ColPosition(avgcol, 3)

            ' The grid was started with spare rows beyond the data, and one of the remaining empty
            ' rows is removed here.
            x.MSHFlexGrid1.Rows = x.MSHFlexGrid1.Rows - 1
            irow = irow - 1
            JK_Modprogress.JK_CloseProgressbar()

            x = Nothing
            ' The user log receives the form title and at most the first 200 characters of the
            ' report caption.
            WriteUserlog(myform.Text, VB.Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
            PmsCon.Close()

            rsPAR = Nothing
            rstaxacc = Nothing
            rsps = Nothing
            rst = Nothing
            rs = Nothing
            rspt = Nothing

            ' All recordset and form references have been released above, and a garbage collection
            ' is forced before the routine ends.
            Call System.GC.Collect()
        End If

    End Sub

End Class
