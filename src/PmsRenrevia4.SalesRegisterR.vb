Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills MSHFlexGrid1 with the tax-account-wise sales register, one row per document, in the
    ''' layout of NK_SALE_R_HEADING. Sales, transfers out, credit notes and sales returns, reverse
    ''' charge purchases and debit notes come in that order, each (flag 1) with its own total row
    ''' (MR_SaleRegsiterTotal; credit notes and returns count negative) and a series total row where
    ''' a type spans several series (nk_SaleRegsiterSeriesTotal). Only lines of the tax accounts in
    ''' P_Tax are taken; calon picks the amount (1 sale amount, 2 net sale, 3 on amount) that the
    ''' amount-plus-tax columns add to the tax.
    ''' </summary>
    Public Sub SalesRegisterR(ByVal myform As Object, ByVal constring As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object,
                              ByVal P_Sale As Object, ByVal P_Tout As Object, ByVal P_Cdt As Object, ByVal P_Rcm As Object, ByVal P_Rev As Object, ByVal P_Debit As Object,
                              ByVal P_Series As Object, ByVal calon As Object, ByVal P_DayTotal As Boolean, ByVal W_MULTID As Object, ByVal h_cdt1 As Object,
                              ByVal P_Tax As Object, ByVal sw_nocase As Boolean, ByVal sw_product As Boolean, ByVal sw_FreeGoods As Boolean, ByVal trtax As Boolean,
                              ByVal P_PtyFilter As Object, ByVal regp As Object, ByVal unregp As Object, ByVal sw_withoutzero As Boolean, ByVal P_AllTax As Object,
                              ByVal P_TaxCount As Object, ByVal P_SeriesName As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                              Optional ByVal RptLegend As String = "", Optional ByVal P_HideWord As Boolean = False)
        ' A failing statement is skipped and the next one runs, so a failed query or grid call
        ' shows up only as missing or zero figures further on.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim mytemp2 As New ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim P_AcName As Object = Nothing, pm1 As Object = Nothing, pm2 As Object = Nothing, pm3 As Object = Nothing, pm4 As Object = Nothing
        Dim mrec, nAcc, gw, nFoot, I, k, a, cR, nCols, cnt, sCnt, nSeries, allCnt As Integer
        Dim cCash, cAdj, cRound, cGross, cNarr, cT, cTaxT, cTT, cQty, cLr, cFreeCD, cCashBill, cCreditBill, cNoCase, cProd, cState As Integer
        Dim sql, cWhere, cParty, cLine, cLastLine, cInv, cLastInv, cDay, cLastDay, cSer, cLastSer, cTitle, dctype, invList, toutList As String
        Dim sign, tax, ontax, lineTax, amt, freeA, netA, svalA, basis, freeOn As Double
        Dim accIdx As New Dictionary(Of String, Integer)
        Dim disTb As DataTable = Nothing

        ' The form is shown before any rows are added, so the grid fills in front of the user
        ' while the progress window runs.
        myform.Show()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Sales Register ||"
        cTitle = "Sales Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Registered parties hold a TIN (bstno); both or neither ticked means no party filter.
        cParty = ""
        ' The party filter and its title tag apply only when P_PtyFilter is 1 and exactly one of
        ' regp and unregp is 1.
        If Val(P_PtyFilter) = 1 And Val(regp) = 1 And Val(unregp) = 0 Then
            cParty = " and (len(party.bstno) > 0 and party.bstno is not null)"
            cTitle = cTitle & " [Register Party]"
        ElseIf Val(P_PtyFilter) = 1 And Val(unregp) = 1 And Val(regp) = 0 Then
            cParty = " and (len(party.bstno) = 0 or party.bstno is null)"
            cTitle = cTitle & " [Unregister Party]"
        End If
        myform.Label3.Text = cTitle

        ' The tax accounts give the column groups: those chosen, or every tax account when
        ' TRANSACTED TAX ONLY is off.
        If trtax And CStr(P_Tax) <> "" Then
            ' P_Tax is put straight into the IN list, so it must be a comma-separated list of tax
            ' account codes.
            mytemp2.Open("select party.pcode, party.pname from party where party.accounttype=20 and party.pcode in (" & P_Tax & ") order by party.pname", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            mytemp2.Open("select party.pcode, party.pname from party where party.accounttype=20 order by party.pname", cn, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        ' accIdx maps each tax account code to its 1-based place in name order, and that place
        ' picks its column group; accounts named A (code 7) and B (code 3) give 7→1 and 3→2. Keys
        ' are strings, so the lookup further down must use the same text form of Accno.
        Do While Not mytemp2.EOF
            nAcc = nAcc + 1
            accIdx(CStr(mytemp2.Fields("pcode").Value)) = nAcc
            mytemp2.MoveNext()
        Loop
        ' Accounts posted through the bill footers get a column each after Adj/Frt.
        mrec = Sk_AccountInFooterdetail(constring, "'SALE','TOUT'", p_Dt1, p_Dt2)
        ' P_AcName is filled with the footer account names and later reused, one row per account,
        ' to carry each document's footer values in its second column.
        If mrec > 0 Then Sk_AcNameInFooterdetail(constring, "'SALE','TOUT'", p_Dt1, p_Dt2, P_AcName, pm1, pm2, pm3, pm4)
        ' UBound is zero-based, so one footer account gives nFoot 1.
        If mrec > 0 Then nFoot = UBound(P_AcName) + 1
        ' Eight slots per account cover the wider free-goods group, so Head fits either layout.
        Dim Head(60 + 8 * nAcc + nFoot) As Object
        NK_SALE_R_HEADING(constring, myform, Head, W_MULTID, W_MULTID, mytemp2, calon, mrec, P_AcName, sw_nocase, sw_product, sw_FreeGoods, True)
        ' Every column position below is worked out from the heading just built, so the heading
        ' and these offsets must agree.
        nCols = myform.MSHFlexGrid1.Cols
        ' A tax account group has five columns (sale value, net sale, on amount, tax, amount plus
        ' tax) or eight with free goods.
        gw = IIf(sw_FreeGoods, 8, 5)
        ' Groups start at column 20. With 3 accounts, gw 5 and 2 footer accounts: groups at 20, 25
        ' and 30, cCash 35, cAdj 36, footers 37 and 38, cRound 39, cGross 40, cNarr 41, cT 42,
        ' cTaxT 43, cTT 44, cQty 45, cLr 47, cFreeCD 48, cCashBill 49, cCreditBill 50.
        cCash = 20 + nAcc * gw : cAdj = cCash + 1 : cRound = cAdj + 1 + nFoot : cGross = cRound + 1 : cNarr = cGross + 1
        cT = cNarr + 1 : cTaxT = cT + 1 : cTT = cT + 2 : cQty = cT + 3 : cLr = cT + 5 : cFreeCD = cT + 6 : cCashBill = cT + 7 : cCreditBill = cT + 8
        ' -1 marks an optional column that is not shown; when both are shown the product column
        ' comes after the case column.
        cNoCase = IIf(sw_nocase, cCreditBill + 1, -1)
        cProd = IIf(sw_product, cCreditBill + IIf(sw_nocase, 2, 1), -1)
        ' The last column holds the party's state, and the four columns before it hold the GST
        ' type totals.
        cState = nCols - 1
        ' These are indexed by grid column: vInv for the current document, vDay, vSer and vType
        ' for the day, series and type totals, and vAll for the grand total.
        Dim vInv(nCols), vDay(nCols), vSer(nCols), vType(nCols), vAll(nCols) As Double

        ' Multi discount: discount 1 and 2 of each bill, summed from its lines.
        If Val(W_MULTID) = 1 Then
            invList = SalesRegisterRInvList(cn, "sale", "invdate", cdt1, cdt2)
            toutList = SalesRegisterRInvList(cn, "transferout", "invdate", cdt1, cdt2)
            ' When one list is empty it is sent as '' so the IN list it goes into is never empty.
            If invList <> "" Or toutList <> "" Then disTb = dmGetSaleDiscountForSaleRegister(3, IIf(invList = "", "''", invList), IIf(toutList = "", "''", toutList), constring)
        End If

        cR = pmsSetProcess("Please Wait !!! Preparing Report.....", cTitle)
        myform.MSHFlexGrid1.Rows = 1
        I = 1
        ' The fixed order of types sets the order of the report's sections; each type is skipped
        ' unless its flag is 1, and P_Cdt controls both credit notes and sales returns.
        For Each dctype In New String() {"SALE", "TOUT", "CDT", "SRET", "RCM", "DEBIT"}
            If dctype = "SALE" And Val(P_Sale) <> 1 Then Continue For
            If dctype = "TOUT" And Val(P_Tout) <> 1 Then Continue For
            If (dctype = "CDT" Or dctype = "SRET") And Val(P_Cdt) <> 1 Then Continue For
            If dctype = "RCM" And Val(P_Rcm) <> 1 Then Continue For
            If dctype = "DEBIT" And Val(P_Debit) <> 1 Then Continue For
            sign = IIf(dctype = "CDT" Or dctype = "SRET", -1, 1)
            ' The filter is rebuilt for each type from the party filter, so series conditions
            ' added for sales do not carry over to other types.
            cWhere = cParty
            If CStr(P_Tax) <> "" Then cWhere = cWhere & " and taxplan.account in (" & P_Tax & ")"
            If sw_withoutzero Then cWhere = cWhere & " and taxplan.[percent] <> 0"
            ' The series fragments are written against sale columns and apply only to sales and
            ' transfers out.
            If (dctype = "SALE" Or dctype = "TOUT") And (CStr(P_Series) <> "" Or CStr(P_SeriesName) <> "") Then
                If CStr(P_Series) <> "" And CStr(P_SeriesName) <> "" Then
                    cWhere = cWhere & " and (" & P_Series & " OR " & P_SeriesName & ")"
                Else
                    ' Only one of the two is non-empty here, so joining them leaves just that one.
                    cWhere = cWhere & " and (" & P_Series & P_SeriesName & ")"
                End If
                ' Replace compares case-sensitively by default, so only these exact spellings are
                ' switched to the transferout table.
                If dctype = "TOUT" Then cWhere = Replace(Replace(cWhere, "sale.INVNO", "transferout.invno"), "sale.seriesname", "transferout.seriesname")
            End If
            ' Sorting by Len(DocNo) before DocNo puts A9 before A10. RecPos and Slno keep each
            ' line's tax-plan rows together, in tax-plan order.
            rs = MR_OpenWithDates(cn, SalesRegisterRSql(dctype) & cWhere & " order by Series, DocDate, Len(DocNo), DocNo, RecPos, Slno", CStr(cdt1), CStr(cdt2))
            ' Nothing means no document has been read yet, so the first record does not flush an
            ' empty row.
            cLastInv = Nothing : cLastLine = Nothing : cLastDay = Nothing : cLastSer = Nothing
            cnt = 0 : sCnt = 0 : nSeries = 0
            Do While Not rs.EOF
                ' A status call that fails (no progress window) leaves bStop False.
                Dim bStop As Boolean = pmsProcessStatus(cR, "")
                If bStop Then Exit Sub
                cInv = rs.Fields("DocNo").Value & ""
                cDay = Format(rs.Fields("DocDate").Value, "dd/MM/yy")
                cSer = rs.Fields("Series").Value & ""
                ' A change of document number closes the last document: its row is written, then a
                ' day total if the date changed, then a series total if the series changed.
                If cInv <> cLastInv Then
                    If cLastInv IsNot Nothing Then
                        I = SalesRegisterRRow(myform, I, vInv, vDay, vSer, vType, vAll, sign, nCols)
                        If P_DayTotal And cDay <> cLastDay Then I = SalesRegisterRDayRow(myform, I, "DAY TOTAL : " & cLastDay, vDay, nCols)
                        If cSer <> cLastSer Then
                            I = SalesRegisterRTotal(myform, I, True, mrec, P_AcName, sCnt, vSer, mytemp2, gw, cCash, nAcc, nFoot, sw_FreeGoods, sw_nocase, sw_product, regp, unregp, dctype)
                            ' nSeries counts closed series, so the final series total is written
                            ' only when the type spans more than one series.
                            nSeries = nSeries + 1
                            sCnt = 0
                        End If
                    End If
                    ' One row per document: number, date, party and the document's own amounts.
                    If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
                    ' The number is prefixed with its type, as SALE-, unless P_HideWord is set.
                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, IIf(P_HideWord, "", dctype & "-") & cInv)
                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, cDay)
                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs.Fields("pname").Value & "")
                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, rs.Fields("address1").Value & "")
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs.Fields("city").Value & "")
                    ' Invoice type 0 shows blank, 1 Cash and 2 Credit; other values give no text.
                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Choose(Val(rs.Fields("InvType").Value & "") + 1, "", "Cash", "Credit"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs.Fields("bstno").Value & "")
                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, rs.Fields("cstno").Value & "")
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, rs.Fields("dlno").Value & "")
                    myform.MSHFlexGrid1.set_TextMatrix(I, cNarr, rs.Fields("Remarks").Value & "")
                    myform.MSHFlexGrid1.set_TextMatrix(I, cLr, rs.Fields("Lrno").Value & "")
                    myform.MSHFlexGrid1.set_TextMatrix(I, cState, rs.Fields("state").Value & "")
                    ' The document total goes in column 9 for transfers out and 10 otherwise.
                    ' Column 14 is the total less product discount, so 1000 with 50 off gives 950.
                    vInv(IIf(dctype = "TOUT", 9, 10)) = Val(rs.Fields("InvTotal").Value & "")
                    vInv(11) = Val(rs.Fields("InvDis").Value & "")
                    vInv(14) = vInv(9) + vInv(10) - vInv(11)
                    vInv(cCash) = Val(rs.Fields("InvCDis").Value & "")
                    ' The free column starts from the cash discount and adds each line's free
                    ' amount below.
                    vInv(cFreeCD) = vInv(cCash)
                    ' Freight and other adjustments share one column.
                    vInv(cAdj) = Val(rs.Fields("Frieght").Value & "") + Val(rs.Fields("OtherAdj").Value & "")
                    vInv(cRound) = Val(rs.Fields("Rndoff").Value & "")
                    vInv(cGross) = Val(rs.Fields("Gross").Value & "")
                    ' Invoice type 1 is a cash bill and 2 a credit bill.
                    If Val(rs.Fields("InvType").Value & "") = 1 Then vInv(cCashBill) = vInv(cGross)
                    If Val(rs.Fields("InvType").Value & "") = 2 Then vInv(cCreditBill) = vInv(cGross)
                    If disTb IsNot Nothing And (dctype = "SALE" Or dctype = "TOUT") Then
                        ' Each matching row overwrites columns 12 and 13, so the last row found
                        ' stands.
                        For Each dr As DataRow In disTb.Select("TP = '" & dctype & "' and invno = '" & Replace(cInv, "'", "''") & "'")
                            vInv(12) = Val(dr("Dis1") & "") : vInv(13) = Val(dr("Dis2") & "")
                        Next
                    End If
                    If nFoot > 0 Then
                        ' The call leaves this document's footer amounts in P_AcName(k, 1), one
                        ' per footer account, and they go in the columns after Adj.
                        Sk_AcValueInFooterdetail_SR(constring, cInv, dctype, 1, P_AcName)
                        For k = 0 To nFoot - 1
                            vInv(cAdj + 1 + k) = Val(P_AcName(k, 1) & "")
                        Next
                    End If
                    ' Transfers out pass 2 and other types 1; the product call below also passes 3
                    ' for credit notes.
                    If cNoCase <> -1 Then myform.MSHFlexGrid1.set_TextMatrix(I, cNoCase, RG_SaleRExtraInfo(1, cInv, constring, IIf(dctype = "TOUT", 2, 1)))
                    If cProd <> -1 Then myform.MSHFlexGrid1.set_TextMatrix(I, cProd, MR_SaleRExtraInfo(1, cInv, constring, IIf(dctype = "TOUT", 2, IIf(dctype = "CDT", 3, 1))))
                    ' cnt counts the type's documents, allCnt all documents and sCnt those of the
                    ' current series.
                    cnt = cnt + 1
                    allCnt = allCnt + 1
                    sCnt = sCnt + 1
                    cLastInv = cInv : cLastDay = cDay : cLastSer = cSer
                End If
                ' One detail line comes once per row of its tax plan. Its amounts count once and
                ' each row adds its tax, on top of the tax of the rows before it.
                cLine = cInv & "|" & rs.Fields("RecPos").Value & "|" & rs.Fields("Pno1").Value & "|" & rs.Fields("Batchno").Value
                ' A new line starts its tax from zero. On a line's later tax rows, ontax carries
                ' the tax of earlier rows: a first row of 10 then a second of 2 gives lineTax 12.
                If cLine <> cLastLine Then lineTax = 0
                ontax = lineTax
                ' amt is cleared before the call, which fills amt, freeA, netA and svalA for this
                ' tax row.
                amt = 0
                tax = Sk_CalculatedTax(rs, ontax, amt, freeA, netA, svalA)
                lineTax = lineTax + tax
                ' Free goods count toward tax only when the tax plan taxes free goods.
                freeOn = IIf(rs.Fields("TaxonFree").Value = True, freeA, 0)
                If Val(calon) = 1 Then
                    basis = svalA
                ElseIf Val(calon) = 2 Then
                    basis = netA
                Else
                    ' Any calon other than 1 or 2 uses the on amount.
                    basis = amt
                End If
                If cLine <> cLastLine Then
                    ' These are added once per line, not once per tax row, so a line with two tax
                    ' rows counts its quantity once.
                    vInv(15) = vInv(15) + freeA
                    ' Columns 18 and 19 hold the MRP value of the billed and the free quantity.
                    vInv(18) = vInv(18) + Val(rs.Fields("Qty").Value & "") * Val(rs.Fields("Mrp").Value & "")
                    vInv(19) = vInv(19) + Val(rs.Fields("Free").Value & "") * Val(rs.Fields("Mrp").Value & "")
                    vInv(cT) = vInv(cT) + basis
                    vInv(cQty) = vInv(cQty) + Val(rs.Fields("Qty").Value & "")
                    vInv(cFreeCD) = vInv(cFreeCD) + freeA
                End If
                cLastLine = cLine
                vInv(16) = vInv(16) + freeOn
                ' The tax on free goods is the free amount times the rate: 200 at 5 percent adds
                ' 10.
                vInv(17) = vInv(17) + freeOn * Val(rs.Fields("percent").Value & "") / 100
                vInv(cTaxT) = vInv(cTaxT) + tax
                ' The total is worked out again on each row, so it always equals basis plus tax so
                ' far.
                vInv(cTT) = vInv(cT) + vInv(cTaxT)
                If accIdx.ContainsKey(rs.Fields("Accno").Value & "") Then
                    ' The group for the account's place: the second account with gw 5 starts at
                    ' 25. Lines of an account not in accIdx still count in the totals but in no
                    ' group.
                    a = 20 + (accIdx(rs.Fields("Accno").Value & "") - 1) * gw
                    vInv(a) = vInv(a) + svalA
                    vInv(a + 1) = vInv(a + 1) + netA
                    vInv(a + 2) = vInv(a + 2) + amt
                    If sw_FreeGoods Then
                        vInv(a + 3) = vInv(a + 3) + freeOn
                        vInv(a + 4) = vInv(a + 4) + tax
                        vInv(a + 5) = vInv(a + 5) + freeOn * Val(rs.Fields("percent").Value & "") / 100
                        vInv(a + 6) = vInv(a + 6) + basis + tax
                        ' This is set from the running group totals, not added to, so it always
                        ' equals free tax plus free amount.
                        vInv(a + 7) = vInv(a + 5) + vInv(a + 3)
                    Else
                        vInv(a + 3) = vInv(a + 3) + tax
                        vInv(a + 4) = vInv(a + 4) + basis + tax
                    End If
                End If
                ' GST type 2 is CGST, 0 SGST, 1 IGST and 4 CESS (taxplanstructure).
                If Not IsDBNull(rs.Fields("GSTTYPE").Value) Then
                    ' GST type 0 gives 4, 1 gives 3, 2 gives 5 and 4 gives 2, so types 2, 0, 1 and
                    ' 4 land in columns nCols-5, -4, -3 and -2. Type 3 gives 0 and is left out.
                    k = Choose(Val(rs.Fields("GSTTYPE").Value) + 1, 4, 3, 5, 0, 2)
                    If k > 0 Then vInv(nCols - k) = vInv(nCols - k) + tax
                End If
                rs.MoveNext()
            Loop
            ' After the last record, the last document is flushed the same way, then the type's
            ' totals are written.
            If cLastInv IsNot Nothing Then
                I = SalesRegisterRRow(myform, I, vInv, vDay, vSer, vType, vAll, sign, nCols)
                If P_DayTotal Then I = SalesRegisterRDayRow(myform, I, "DAY TOTAL : " & cLastDay, vDay, nCols)
                If nSeries > 0 Then I = SalesRegisterRTotal(myform, I, True, mrec, P_AcName, sCnt, vSer, mytemp2, gw, cCash, nAcc, nFoot, sw_FreeGoods, sw_nocase, sw_product, regp, unregp, dctype)
                ' vSer is cleared here because, with a single series, no series total has cleared
                ' it.
                For k = 0 To nCols : vSer(k) = 0 : Next
                ' The type total uses unsigned sums, so credit notes and returns show positive
                ' here.
                I = SalesRegisterRTotal(myform, I, False, mrec, P_AcName, cnt, vType, mytemp2, gw, cCash, nAcc, nFoot, sw_FreeGoods, sw_nocase, sw_product, regp, unregp, dctype)
            End If
            If rs.State = 1 Then rs.Close()
        Next
        ' The grand total nets credit notes and returns off the other documents.
        I = SalesRegisterRTotal(myform, I, False, mrec, P_AcName, allCnt, vAll, mytemp2, gw, cCash, nAcc, nFoot, sw_FreeGoods, sw_nocase, sw_product, regp, unregp, "GRAND")
        ' The header row is frozen only after filling, once rows exist below it.
        myform.MSHFlexGrid1.FixedRows = 1
        ' The title is cut to 200 characters for the user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(cR)
        If mytemp2.State = 1 Then mytemp2.Close()
        cn.Close()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The lines of one document type joined with their tax-plan rows, party and GST type, under
    ''' the field names Sk_CalculatedTax reads; the two ? are the from and to dates.
    ''' </summary>
    Private Function SalesRegisterRSql(ByVal dctype As String) As String
        Dim h, d, dd, tp As String
        Select Case dctype
            Case "SALE", "TOUT"
                ' Sales read saledetail and transfers out read transferoutdetail, under the same
                ' field names.
                h = IIf(dctype = "SALE", "sale", "transferout") : d = h & "detail"
                ' The original MRP is used where it is set. Lines whose tax name matches no tax
                ' plan are dropped by the inner join. Documents without a party stay, with blank
                ' party fields. Transfers out count only when posted in accounts.
                Return "select '" & dctype & "' as DocType, " & h & ".invno as DocNo, " & h & ".invdate as DocDate, " & h & ".seriesname as Series, " & h & ".invoicetype as InvType, " & h & ".total as InvTotal, " &
                    h & ".prodwisediscount as InvDis, " & h & ".cashdiscount as InvCDis, " & h & ".frieght as Frieght, " & h & ".otheradj as OtherAdj, " & h & ".roundedoff as Rndoff, " & h & ".gross as Gross, " &
                    h & ".remarks as Remarks, " & h & ".lrno as Lrno, " & d & ".pno1 as Pno1, " & d & ".batchno as Batchno, " & d & ".recpos as RecPos, " & d & ".quantity as Qty, " & d & ".freequantity as Free, " &
                    d & ".rate as Rate, iif(" & d & ".orgmrp<>0," & d & ".orgmrp," & d & ".mrp) as Mrp, " & d & ".discount as Discount, " & d & ".discountper as DisPer, " & d & ".amount as NAmt, 'A' as Type2, " &
                    SalesRegisterRTaxFields() & " from (((" & h & " inner join " & d & " on " & h & ".invno = " & d & ".invno) left join party on " & h & ".pcode = party.pcode) inner join taxplan on " & d & ".taxper = taxplan.taxname) " &
                    "left join taxplanstructure on taxplan.account = taxplanstructure.AccountNo where " & h & ".invdate between ? and ?" & IIf(dctype = "TOUT", " and transferout.postinginaccount = true", "")
            Case "CDT", "DEBIT"
                ' Credit and debit notes share one shape. Only credit notes bring cash discount
                ' and freight, and only debit notes bring other adjustments. With no series, each
                ' type forms one series.
                h = IIf(dctype = "CDT", "credit", "debit") : d = h & "detail"
                Return "select '" & dctype & "' as DocType, " & h & ".creditno as DocNo, " & h & ".creditdate as DocDate, '' as Series, '' as InvType, " & h & ".amount as InvTotal, " &
                    h & ".lessdiscount as InvDis, " & IIf(dctype = "CDT", "credit.cashdiscountamt as InvCDis, credit.freight as Frieght, 0 as OtherAdj, ", "0 as InvCDis, 0 as Frieght, debit.otheradj as OtherAdj, ") &
                    h & ".roundedoff as Rndoff, " & h & ".gross as Gross, " & h & ".remarks as Remarks, '' as Lrno, " & d & ".pno1 as Pno1, " & d & ".batchno as Batchno, " & d & ".autoinc as RecPos, " & d & ".quantity as Qty, " & d & ".quantityfree as Free, " &
                    d & ".rate1 as Rate, " & d & ".mrp as Mrp, " & d & ".discount as Discount, " & d & ".discountper as DisPer, " & d & ".amount as NAmt, 'CREDIT NOTE' as Type2, " &
                    SalesRegisterRTaxFields() & " from (((" & h & " inner join " & d & " on " & h & ".creditno = " & d & ".creditno) left join party on " & h & ".pcode = party.pcode) inner join taxplan on " & d & ".taxtype = taxplan.taxname) " &
                    "left join taxplanstructure on taxplan.account = taxplanstructure.AccountNo where " & h & ".creditdate between ? and ?"
            Case "SRET"
                ' Goods returned against a sale sit with that sale, under its date.
                Return "select 'SRET' as DocType, sale.invno as DocNo, sale.invdate as DocDate, sale.seriesname as Series, sale.invoicetype as InvType, sale.camount as InvTotal, " &
                    "sale.cproddiscount as InvDis, 0 as InvCDis, 0 as Frieght, 0 as OtherAdj, sale.croundedoff as Rndoff, sale.cgross as Gross, sale.remarks as Remarks, sale.lrno as Lrno, " &
                    "salesreturndetail.pno1 as Pno1, salesreturndetail.batchno as Batchno, salesreturndetail.pno1 as RecPos, salesreturndetail.quantity as Qty, salesreturndetail.quantityfree as Free, " &
                    "salesreturndetail.rate1 as Rate, salesreturndetail.mrp as Mrp, salesreturndetail.discount as Discount, salesreturndetail.discountper as DisPer, salesreturndetail.amount as NAmt, 'SALES RETURN' as Type2, " &
                    SalesRegisterRTaxFields() & " from (((sale inner join salesreturndetail on sale.invno = salesreturndetail.creditno) left join party on sale.pcode = party.pcode) inner join taxplan on salesreturndetail.taxtype = taxplan.taxname) " &
                    "left join taxplanstructure on taxplan.account = taxplanstructure.AccountNo where sale.invdate between ? and ?"
            Case Else
                ' Reverse charge: tax the buyer owes on purchases from unregistered suppliers.
                dd = "purrevchargedetail" : tp = "purchase"
                ' Any type not handled above comes here. Header amounts are zero, so these
                ' documents carry only line-based figures. Only reverse charge lines of type PUR
                ' are read.
                Return "select 'RCM' as DocType, purchase.sno as DocNo, purchase.sdate as DocDate, '' as Series, '' as InvType, 0 as InvTotal, 0 as InvDis, 0 as InvCDis, 0 as Frieght, 0 as OtherAdj, 0 as Rndoff, 0 as Gross, " &
                    "'' as Remarks, '' as Lrno, " & dd & ".pno1 as Pno1, '' as Batchno, " & dd & ".pno1 as RecPos, " & dd & ".quantity as Qty, " & dd & ".freequantity as Free, " & dd & ".purchaserate as Rate, " &
                    dd & ".mrp as Mrp, " & dd & ".discountamount as Discount, " & dd & ".discountper as DisPer, " & dd & ".total as NAmt, 'A' as Type2, " &
                    SalesRegisterRTaxFields() & " from (((" & tp & " inner join " & dd & " on purchase.sno = " & dd & ".sno) left join party on purchase.pcode = party.pcode) inner join taxplan on " & dd & ".taxplan = taxplan.taxname) " &
                    "left join taxplanstructure on taxplan.account = taxplanstructure.AccountNo where " & dd & ".invtype = 'PUR' and purchase.sdate between ? and ?"
        End Select
    End Function

    Private Function SalesRegisterRTaxFields() As String
        ' Each document query ends with these same fields. Slno, from the tax plan's order, sets
        ' the order of a line's tax rows. GSTTYPE is null when the account has no structure row.
        Return "party.pname, party.address1, party.city, party.bstno, party.cstno, party.dlno, party.state, taxplan.account as Accno, taxplan.[percent] as [percent], taxplan.taxonrate as TaxOnRate, " &
            "taxplan.taxonfree as TaxonFree, taxplan.afterbefore as afterbefore, taxplan.lessperonamt as LessPerOnAmt, taxplan.calculateon as CalculateOn, taxplan.taxsur as TaxSur, taxplan.orderby as Slno, taxplanstructure.GSTTYPE as GSTTYPE"
    End Function

    ''' <summary>Quoted invoice numbers of a table in the period, for the multi-discount lookup.</summary>
    Private Function SalesRegisterRInvList(ByVal cn As ADODB.Connection, ByVal tbl As String, ByVal datecol As String, ByVal cdt1 As Date, ByVal cdt2 As Date) As String
        On Error Resume Next
        Dim rs As ADODB.Recordset, lst As String = ""
        ' The two ? take the period bounds.
        rs = MR_OpenWithDates(cn, "select invno from " & tbl & " where " & datecol & " between ? and ?", CStr(cdt1), CStr(cdt2))
        Do While Not rs.EOF
            ' Quotes are doubled inside each number, so O'1 becomes 'O''1'. An empty string means
            ' no invoices, or a failed query.
            lst = lst & IIf(lst = "", "", ",") & "'" & Replace(rs.Fields("invno").Value & "", "'", "''") & "'"
            rs.MoveNext()
        Loop
        rs.Close()
        Return lst
    End Function

    ''' <summary>
    ''' Writes the amounts of one document into row I (negative for credit notes and returns), adds
    ''' them to the day, series and type totals as they stand and to the grand total signed, clears
    ''' them and returns the next row.
    ''' </summary>
    Private Function SalesRegisterRRow(ByVal myform As Object, ByVal I As Integer, ByVal vInv() As Double, ByVal vDay() As Double, ByVal vSer() As Double, ByVal vType() As Double, ByVal vAll() As Double, ByVal sign As Double, ByVal nCols As Integer) As Integer
        On Error Resume Next
        Dim k As Integer
        ' Columns from 9 up to the one before state are handled, and text columns are found by
        ' their header caption and left unwritten. A credit note of 500 shows -500.00, adds -500
        ' to the day and grand totals and +500 to the series and type totals.
        For k = 9 To nCols - 2
            If InStr(",Narration,Lr no,Product Code,NoOfCase,Product Details,", "," & myform.MSHFlexGrid1.get_TextMatrix(0, k) & ",") = 0 Then myform.MSHFlexGrid1.set_TextMatrix(I, k, Format(vInv(k) * sign, "########0.00"))
            vDay(k) = vDay(k) + vInv(k) * sign
            vSer(k) = vSer(k) + vInv(k)
            vType(k) = vType(k) + vInv(k)
            vAll(k) = vAll(k) + vInv(k) * sign
            ' Clearing here starts the next document from zero.
            vInv(k) = 0
        Next
        Return I + 1
    End Function

    ''' <summary>A yellow row with the day's totals under caption; the day totals are cleared.</summary>
    Private Function SalesRegisterRDayRow(ByVal myform As Object, ByVal I As Integer, ByVal caption As String, ByVal vDay() As Double, ByVal nCols As Integer) As Integer
        On Error Resume Next
        Dim k As Integer
        If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, 0, caption)
        For k = 9 To nCols - 2
            If InStr(",Narration,Lr no,Product Code,NoOfCase,Product Details,", "," & myform.MSHFlexGrid1.get_TextMatrix(0, k) & ",") = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(I, k, Format(vDay(k), "########0.00"))
            End If
            ' Each totalled cell is selected in turn to colour it.
            myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = k : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            vDay(k) = 0
        Next
        Return I + 1
    End Function

    ''' <summary>
    ''' Hands the column totals v to nk_SaleRegsiterSeriesTotal (bSeries) or MR_SaleRegsiterTotal:
    ''' the fixed columns, and per tax account (in mytemp2 order, from index 1) the sale, net and on
    ''' amounts, the tax and amount-plus-tax, and the free-goods columns. Returns the next free row.
    ''' </summary>
    Private Function SalesRegisterRTotal(ByVal myform As Object, ByVal I As Integer, ByVal bSeries As Boolean, ByVal mrec As Object, ByVal P_AcName As Object, ByVal cnt As Integer, ByVal v() As Double, ByVal mytemp2 As ADODB.Recordset,
                                         ByVal gw As Integer, ByVal cCash As Integer, ByVal nAcc As Integer, ByVal nFoot As Integer, ByVal sw_fr As Boolean, ByVal sw_nocase As Boolean, ByVal sw_product As Boolean,
                                         ByVal regp As Object, ByVal unregp As Object, ByVal dctype As String) As Integer
        On Error Resume Next
        Dim a, g, t, c As Integer
        ' Index 0 is unused, because accounts are numbered from 1.
        Dim sb(nAcc), sbt(nAcc), sv(nAcc), svt(nAcc), oa(nAcc), tt(nAcc), ot(nAcc), fo(nAcc), ft(nAcc), oft(nAcc) As Object
        For a = 1 To nAcc
            ' With gw 5 the first account has g 20, tax at 23 and amount plus tax at 24; with free
            ' goods tax is at g+4 and amount plus tax at g+6.
            g = 20 + (a - 1) * gw
            t = g + IIf(sw_fr, 4, 3)
            ' The sale-value and net-sale totals each get a plus-tax figure by adding the
            ' account's tax.
            sb(a) = v(g) : sbt(a) = v(g) + v(t) : sv(a) = v(g + 1) : svt(a) = v(g + 1) + v(t) : oa(a) = v(g + 2) : tt(a) = v(t) : ot(a) = v(t + IIf(sw_fr, 2, 1))
            If sw_fr Then fo(a) = v(g + 3) : ft(a) = v(g + 5) : oft(a) = v(g + 7)
        Next
        ' c is the round-off column, so c+1 is gross, c+3 the basis total, c+4 tax, c+5 basis plus
        ' tax, c+6 quantity, and c+9 to c+11 the free, cash bill and credit bill columns.
        c = cCash + 2 + nFoot
        If bSeries Then
            ' I - 1 is the last row written. The last four column values are the GST type totals,
            ' filled from the GST type on each tax row.
            I = nk_SaleRegsiterSeriesTotal(myform, I - 1, mrec, P_AcName, cnt, v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(cCash), v(cCash + 1), v(c), v(c + 1), v(c + 3), v(c + 4), v(c + 5),
                                           sb, sbt, sv, svt, oa, tt, ot, mytemp2, v(c + 6), v(c + 9), v(c + 10), v(c + 11), sw_fr, oft, ft, fo, v(16), sw_nocase, sw_product,
                                           v(myform.MSHFlexGrid1.Cols - 5), v(myform.MSHFlexGrid1.Cols - 4), v(myform.MSHFlexGrid1.Cols - 3), v(myform.MSHFlexGrid1.Cols - 2), 0, Val(regp), Val(unregp), 0, dctype)
        Else
            I = MR_SaleRegsiterTotal(myform, I - 1, mrec, P_AcName, cnt, v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(cCash), v(cCash + 1), v(c), v(c + 1), v(c + 3), v(c + 4), v(c + 5),
                                     sb, sbt, sv, svt, oa, tt, ot, mytemp2, v(c + 6), v(c + 9), v(c + 10), v(c + 11), sw_fr, oft, ft, fo, v(16), sw_nocase, sw_product,
                                     v(myform.MSHFlexGrid1.Cols - 5), v(myform.MSHFlexGrid1.Cols - 4), v(myform.MSHFlexGrid1.Cols - 3), v(myform.MSHFlexGrid1.Cols - 2), 0, Val(regp), Val(unregp), 0, dctype)
        End If
        ' Clearing the totals handed over starts the next series or type from zero.
        For a = 0 To UBound(v) : v(a) = 0 : Next
        Return I
    End Function
End Class
