Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Computes a product's stock balance as at the start of cdtt. It takes the quantity in
    ''' prodstockopening, adds every inward movement and subtracts every outward movement dated from
    ''' the financial-year start (yearfrom in company) through the day before cdtt. Gname narrows
    ''' every query to one godown and BATCH_NO to the listed batches; leaving both empty covers all
    ''' godowns and batches. The result is a Double returned as Object. A new connection is opened
    ''' from constring on each call and closed on both return paths.
    ''' </summary>
    Function ReturnOpeningStock(ByVal pco As Long, ByVal cdtt As Date, ByVal constring As String, Optional ByVal Gname As String = "", Optional ByVal BATCH_NO As String = "") As Object
        ' A connection or stock query that cannot open, or a missing company row, raises to the
        ' caller, so no partial or zero stock is returned in its place.
        On Error GoTo 0
        '***************************************************************************

        Dim ClsErr As New clsPmsErrorLog
        '****************************************** TO SET THE DB CONNECTION *******************************
        Dim GDBConn As New ADODB.Connection
        ' Every query below, including the schema lookup, runs on this one connection, so it must
        ' stay open until the final recordset has been read.
        GDBConn.Open(constring)
        '***************************************************************************************************

        Dim rp As Double
        Dim rs As New ADODB.Recordset
        Dim fyr As Date
        Dim qry As String
        Dim frs As New ADODB.Recordset
        Dim tdt As Date
        Dim pur As String
        Dim PROCESSINGOUT As String
        Dim purrtn As String
        Dim sr As String
        Dim Dr As String
        Dim hold As String
        Dim surp As String
        Dim samp As String
        Dim tin As String
        Dim tout As String
        Dim sal As String
        Dim tinrtn As String
        Dim toutrtn As String
        Dim breakd As String
        Dim [Short] As String
        Dim repin As String
        Dim repout As String
        Dim releas As String
        Dim pack As String
        Dim challan As String
        Dim sqlstr As String
        Dim salret As String
        Dim packret As String
        Dim PROCESSINGIN As String
        Dim WhereClause As String
        Dim WhereClause2 As String
        Dim WhereClause3 As String
        ' proc stays False unless the schema scan below finds a PROCESSING table, and it decides
        ' whether the two processing queries join the union.
        Dim proc As Boolean = False

        ' BATCH_NO is pasted inside IN ( ... ) unchanged, so the caller passes the comma-separated
        ' list already written as the BATCHNO column needs it, with quotes where the column is
        ' text. WhereClause serves the single-table detail queries. WhereClause2 and WhereClause3
        ' name processingindetail and processingoutdetail, so in each processing query the batch
        ' filter is tied to its detail table rather than the joined processing table.
        If BATCH_NO <> "" Then
            WhereClause = " AND BATCHNO IN (" & BATCH_NO & ") "
            WhereClause2 = " AND processingindetail.BATCHNO IN (" & BATCH_NO & ") "
            WhereClause3 = " AND processingoutdetail.BATCHNO IN (" & BATCH_NO & ") "
        Else
            ' Empty strings let the same concatenations below run unchanged when no batch filter
            ' applies.
            WhereClause = ""
            WhereClause2 = ""
            WhereClause3 = ""
        End If

        ' Doubling each single quote keeps a godown name that contains an apostrophe inside the
        ' '...' literal of every godown condition below. It is done once here, before any query is
        ' built.
        Gname = Replace(Gname, "'", "''")

        Dim i As New ADODB.Recordset
        ' adSchemaTables returns one row per table or view in the database. The loop compares
        ' TABLE_NAME case-insensitively through ToUpper and stops at the first match.
        i = GDBConn.OpenSchema(ADODB.SchemaEnum.adSchemaTables)

        While Not i.EOF
            If i.Fields("TABLE_NAME").Value.ToString.ToUpper = "PROCESSING" Then
                proc = True
                Exit While
            End If
            i.MoveNext()
        End While

        i.Close()
        ' Movements are summed only up to the day before cdtt, so anything dated cdtt itself is
        ' left out of the opening figure. For cdtt on the tenth day of the financial year, the
        ' window is days one to nine.
        tdt = cdtt.AddDays(-1)
        qry = "SELECT yearfrom, yearto,prefix From company"
        frs = Nothing
        frs = New ADODB.Recordset
        ' A static cursor is used here. Only the first company row is read and only yearfrom is
        ' used, although yearto and prefix are fetched as well.
        frs.Open(qry, GDBConn, ADODB.CursorTypeEnum.adOpenStatic)
        ' CDate needs a real date in yearfrom; a Null there raises to the caller before any stock
        ' is summed.
        fyr = CDate(frs.Fields("yearfrom").Value)
        '**************************
        If Gname = "" Then
            ' Str on a positive Long adds a leading space for the sign, so Str(42) is " 42", and
            ' LTrim strips it to give pno1 = 42. SUM over no matching rows yields Null, which is
            ' handled below.
            qry = "select sum(quantity+quantityfree) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & "" & WhereClause
        Else
            qry = "select sum(quantity+quantityfree) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & " And Godownname ='" & Gname & "'" & WhereClause

        End If
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(qry, GDBConn, ADODB.CursorTypeEnum.adOpenStatic)
        ' rp starts at zero, so a Null sum (no opening row for this product, godown and batch)
        ' leaves the opening at 0.
        rp = 0
        If IsDBNull(rs.Fields("Temp").Value) Then
        Else
            rp = rp + rs.Fields("Temp").Value
        End If
        If Not IsNothing(rs) Then
            ' State 1 is adStateOpen; the recordset is closed only if it actually opened, before
            ' the reference is dropped.
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        '******************************************
        If tdt < fyr Then
            ' When cdtt is the first day of the financial year, tdt falls one day before yearfrom
            ' and no movement can lie in the window. The opening-table figure alone is then
            ' returned without building the union.
            ReturnOpeningStock = rp
            GDBConn.Close()
            Exit Function
        End If
        '*****************************
        If Gname = "" Then
            ' Each string below is one SELECT that returns a single row: a Type1 tag and a summed
            ' quantity. Tag '1' marks stock coming in and '2' stock going out, and the loop after
            ' the union adds or subtracts by that tag. The #MM-dd-yyyy# literals are month-first
            ' date constants, and BETWEEN includes both yearfrom and tdt.
            Pur = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno where purchase.sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause


            ' Credit notes count only rows with status='F', and the same condition applies below
            ' to debit notes, purchase, transfer, sales, transfer-out and pack returns, and
            ' replacements in.
            purrtn = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno where credit.creditdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ")" & WhereClause

            tin = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno where (sdate between #" _
                    & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# ) " _
                    & "and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & WhereClause

            ' Hold, breakage, shortage and replacement out subtract quantity plus freequantity.
            ' Sales, samples and transfers out also subtract repqty.
            hold = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on holddetail.invno = hold.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            ' Surplus, replacements in and releases add stock, alongside purchases, credit notes,
            ' transfers in, challans and the return queries tagged '1'.
            surp = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            sal = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            samp = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno where (invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# ) and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & WhereClause

            tout = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "#  and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & WhereClause

            Dr = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno where creditdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & WhereClause

            ' Purchase returns, like tinrtn, salret, toutrtn and packret below, are dated by the
            ' originating document. A return row counts when its creditno matches a purchase whose
            ' sdate is in the window, whatever date the return itself carries.
            sr = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & WhereClause

            tinrtn = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & WhereClause

            breakd = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            [Short] = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  where ((invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ")" & WhereClause

            repin = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno where creditdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & WhereClause

            repout = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            releas = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            ' Pack and challan quantities subtract convqty first, so the converted part is not
            ' counted. For example, a challan with 10 billed, 2 free and 3 converted adds (10 + 2)
            ' − 3 = 9.
            pack = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join pack on packdetail.invno = pack.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            challan = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause

            salret = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & WhereClause

            toutrtn = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & WhereClause

            ' packret counts only returns whose pack has convert=false, on top of the date and
            ' status conditions.
            packret = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & WhereClause

            ' Processing output adds stock for outpno1 and processing input subtracts it for
            ' INpno1. Both are dated by Processing.dateofprocessing through the join on
            ' processingname. These two strings are built even when no PROCESSING table exists,
            ' but they are used only when proc is True.
            PROCESSINGOUT = "select '1' as Type1, sum(processingoutdetail.outpno1qty) as temp from processingoutdetail inner join processing on processingoutdetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and processingoutdetail.outpno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause3

            PROCESSINGIN = "select '2' as Type1, sum(processingindetail.inpno1qty) as temp from processingindetail inner join processing on processingindetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and processingindetail.INpno1 = " & RTrim(LTrim(Str(pco))) & "" & WhereClause2
        Else
            ' These are the same queries as in the branch above, each with godownname='Gname'
            ' appended so only that godown's movements are summed. Any change to a movement query
            ' must be made in both branches to keep godown and all-godown totals consistent.
            Pur = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno where purchase.sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause


            purrtn = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno where credit.creditdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & WhereClause

            tin = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno where (sdate between #" _
                    & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# ) " _
                    & "and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & WhereClause

            hold = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on holddetail.invno = hold.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            surp = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            sal = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            samp = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno where (invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# ) and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & WhereClause

            tout = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "#  and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & WhereClause

            Dr = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno where creditdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & WhereClause

            sr = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & WhereClause

            tinrtn = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & WhereClause

            breakd = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            [Short] = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  where ((invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & WhereClause

            repin = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno where creditdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & WhereClause

            repout = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            releas = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            pack = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join pack on packdetail.invno = pack.invno where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            challan = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause

            salret = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & WhereClause

            toutrtn = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
                    & Format(tdt, "MM-dd-yyyy") & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & WhereClause

            packret = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & WhereClause

            PROCESSINGOUT = "select '1' as Type1, sum(processingoutdetail.outpno1qty) as temp from processingoutdetail inner join processing on processingoutdetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and processingoutdetail.outpno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause3

            PROCESSINGIN = "select '2' as Type1, sum(processingindetail.inpno1qty) as temp from processingindetail inner join processing on processingindetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Format(fyr, "MM-dd-yyyy") & "# and #" _
            & Format(tdt, "MM-dd-yyyy") & "# and processingindetail.INpno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & WhereClause2
        End If

        If proc = True Then
            ' UNION ALL keeps rows with equal values. Purchases of 10 and transfers in of 10 both
            ' give ('1', 10), and plain UNION would merge them into one row and lose 10 units.
            ' Every member SELECT has the same two columns, which the union requires.
            sqlstr = Pur & " Union ALL " & purrtn & " Union ALL " & tin & " Union ALL " & hold & " Union ALL " & surp & " Union ALL " & sal & " Union ALL " & samp & " Union ALL " & tout & " Union ALL " & Dr & _
                                 " Union ALL " & sr & " Union ALL " & tinrtn & " Union ALL " & breakd & " Union ALL " & [Short] & " Union ALL " & repin & " Union ALL " & repout & " Union ALL " & releas & " Union ALL " & pack & " Union ALL " & challan & _
                                 " Union ALL " & salret & " Union ALL " & toutrtn & " Union ALL " & packret & " Union ALL " & PROCESSINGOUT & " Union ALL " & PROCESSINGIN
        Else
            ' Without a PROCESSING table the two processing queries would refer to a missing table
            ' and the whole union would fail, so they are left out.
            sqlstr = Pur & " Union ALL " & purrtn & " Union ALL " & tin & " Union ALL " & hold & " Union ALL " & surp & " Union ALL " & sal & " Union ALL " & samp & " Union ALL " & tout & " Union ALL " & Dr & _
                                 " Union ALL " & sr & " Union ALL " & tinrtn & " Union ALL " & breakd & " Union ALL " & [Short] & " Union ALL " & repin & " Union ALL " & repout & " Union ALL " & releas & " Union ALL " & pack & " Union ALL " & challan & _
                                 " Union ALL " & salret & " Union ALL " & toutrtn & " Union ALL " & packret

        End If

        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor makes RecordCount hold the real row count rather than -1.
        rs.Open(sqlstr, GDBConn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The union gives one row per member query: 23 with processing and 21 without. A row whose
        ' sum is Null had no matching movements and is skipped.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            While Not rs.EOF

                If Not IsDBNull(rs.Fields("temp").Value) Then
                    ' Type1 is compared as text because each query selects it as a quoted literal.
                    ' For example, an opening of 100, a purchase row ('1', 40), a sale row ('2',
                    ' 25) and a Null hold row give 100 + 40 − 25 = 115.
                    If rs.Fields("type1").Value = "1" Then
                        rp = rp + rs.Fields("temp").Value
                    Else
                        ' Any tag other than '1' or '2' is ignored, so a query added to the union
                        ' must use one of these two to affect the balance.
                        If rs.Fields("type1").Value = "2" Then
                            rp = rp - rs.Fields("temp").Value
                        End If
                    End If
                End If
                rs.MoveNext()
            End While
        End If
        '**************************************
        ReturnOpeningStock = rp
        '*****************************************
        GDBConn.Close()
        ' Dropping the references and forcing a collection lets the runtime release the COM
        ' recordset objects before the function returns.
        frs = Nothing

        rs = Nothing
        System.GC.Collect()
        Exit Function


    End Function

End Class
