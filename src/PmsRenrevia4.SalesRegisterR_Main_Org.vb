' Produces a sales register by asking for a reporting period and then walking the user through two
' dialogs. The first dialog picks transaction types, invoice series and an amount basis. From
' those choices, one union query collects the distinct tax accounts used in the period. That
' account list fills the second dialog, which picks accounts and report options. The choices then
' go either to RG_GetSaleRTaxValue, whose query from RG_SaleRQuery is returned, or onto the
' DispRecord stack and to SalesRegisterR_Org, with retval11 returned. The dialog form, the period
' fields and retval11 are shared with other members, so calls must follow this order.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Builds the sales register in two dialog steps. The first picks transaction types, invoice
    ''' series and the amount basis. The second lists the tax accounts used in the period with the
    ''' report options. The result either goes to RG_GetSaleRTaxValue or is pushed onto DispRecord
    ''' and shown through SalesRegisterR_Org. After RG_GetSaleRTaxValue it returns the print query
    ''' of RG_SaleRQuery, else retval11 holding DispStack under "1" and DispRecord under "2".
    ''' </summary>
    Public Function SalesRegisterR_Main_Org(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Runtime errors are skipped and execution goes on at the next statement. A failed query
        ' of the tax accounts is checked where it runs and ends the routine.
        On Error Resume Next
        ' The connection is opened from constring and stays open through both dialogs. Every exit
        ' path after the first dialog closes it, or the check at the end does.
        Dim cncus As ADODB.Connection
        Dim RecsetCompany As ADODB.Recordset
        Dim rssale As ADODB.Recordset
        ' Many locals are typed Object and are compared to both numbers and strings. They depend
        ' on Option Strict Off late binding for the conversions.
        Dim Sqlstr As Object
        Dim fromdt As Object
        Dim todt As Object
        Dim Sale As Object
        Dim transferout As Object
        Dim Credit As Object
        Dim Debit As Object
        Dim Purchase As Object
        Dim Revcharge As Object
        Dim Mjrl As Object
        Dim Ch As Object
        Dim Ci As Object
        Dim Cj As Object
        Dim Ck As Object
        Dim Cl As Object
        Dim Cm As Object
        Dim Cn As Object
        Dim Co As Object
        Dim Cp As Object
        Dim Cq As Object
        Dim Cr1 As Object
        Dim Sqlstr1 As Object
        Dim Sqlstr2 As String
        Dim Sqlc As Object
        Dim Sale1 As Object
        Dim Tout1 As Object
        Dim Cre1 As Object
        Dim Pur1 As Object
        Dim Rev1 As Object
        Dim Deb1 As Object
        ' rowpp counts ticked grid rows. A count of zero means nothing was ticked, and the loop
        ' after it then takes every row.
        Dim rowpp As Object
        Dim mm As Object
        Dim cr As Object
        Dim RG_WorkOrCheck As Object
        Dim DispCasting As Boolean
        Dim OnAmount As Boolean
        Dim RG_Multiparty As Boolean
        Dim RG_PartyInvwisesa As Boolean
        Dim RG_PartyInvoiceTotal As Boolean
        Dim rg_vatwisefp As Boolean
        Dim cons As Integer
        Dim consp As Integer
        Dim rg_productdetail As Integer
        Dim RecCodeDetailTemp As Object
        Dim RecCode As Object
        Dim RecCodeDetail As Object
        Dim PartyList As Object
        Dim bpp As Object
        Dim temp As Object

        'DATABASE CONNECTION
        cncus = New ADODB.Connection
        cncus.Open(constring)
        ' The caller's grid is emptied before any dialog is shown, so a cancelled run leaves it
        ' blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        ' cdt1, cdt2 and h_cdt1 are not locals, so the period chosen here stays visible to the
        ' other members of the class.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            RecsetCompany = New ADODB.Recordset
            Sqlstr = "SELECT yearfrom, yearto,prefix From company"
            RecsetCompany.Open(Sqlstr, cncus, ADODB.CursorTypeEnum.adOpenStatic)
            ' If either bound is not a date, or reads as the bare midnight time text, no period
            ' counts as given. The company's financial year bounds are then loaded instead.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = RecsetCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RecsetCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                ' h_cdt1 keeps the year start and is later stored in column 17 of the stack
                ' record.
                h_cdt1 = RecsetCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RecsetCompany.Close()
            ' The date dialog works on the shared period fields. A result of 5 ends the routine at
            ' once after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cncus.Close()
                Exit Function
            End If
        Else
            ' When the universal report date is in use, the dialog opens only if the passed dates
            ' are unusable. Otherwise they are taken as given.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cncus.Close()
                    Exit Function
                End If
            End If
        End If
        ' The backslash keeps a literal slash whatever the date separator is. Between the #
        ' delimiters this gives month-first date literals for the queries below.
        fromdt = Format(cdt1, "MM\/dd\/yyyy")
        todt = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' Each flag is 0 or 1 and marks one transaction type for inclusion. Rev1 stays 0 but is
        ' still passed on and stored.
        Sale1 = 0
        Tout1 = 0
        Cre1 = 0
        Pur1 = 0
        Rev1 = 0
        Deb1 = 0

        ' The first grid's row order sets the meaning of rows 1 to 5 read below: sale, transfer
        ' out, credit or return, RCM, then debit.
        Sqlstr = "|SL|Sale, Transferout,Sales/Credit Return,RCM,Debit"

        Ch = "SELECT TYPE"
        Ci = "2000"
        Cj = "1"
        ' The series grid lists sale and transfer-out bill series. Column 2 holds the series name
        ' that becomes an invoice-number prefix.
        Ck = "SELECT BILLSERIES.SERIESNAME, BILLSERIES.SERIALNO FROM BILLSERIES where BillType='SALE' OR BillType='TOUT' "
        Cl = "SERIES NAME, SERIES NO"
        Cm = "3000,2000"
        Cn = "1,1"

        Co = "|SL|SALE AMT, NET AMT, ON AMT"
        Cp = "SELECT TYPE"
        Cq = "2000"
        Cr1 = "1"

        ' The first dialog has four grids: type, series, amount basis and a single multi-discount
        ' row. Results are read from SK_FrmCusparty after the call returns.
        Call Sk_LoadCusparty(Sqlstr, 1, "Select Type", "3000", "1", 1, cncus, 0, "", "SHOW DAY TOTAL", Ck, 0, Cl, Cm, Cn, 1, cncus, Co, 1, Ch, Ci, Cj, 2, cncus, "With Multi Discount", 1, "SELECT MULTI DISCOUNT", "3000", "1", 1, cncus, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Exit Function
            End If
            ' A type grid with only its header row has nothing to read. The dialog is closed and
            ' the routine falls through to the final connection check.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
            Else
                ' Row 4 of the type grid (RCM) sets Pur1, so the RCM choice drives the purchase
                ' and journal reverse-charge queries.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    Sale1 = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    Tout1 = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                    Cre1 = 1
                End If
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                    Pur1 = 1
                End If

                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                    Deb1 = 1
                End If

                ' Ticking no type means all types. For example, an empty selection turns all five
                ' flags on.
                If Sale1 = 0 And Tout1 = 0 And Cre1 = 0 And Pur1 = 0 And Deb1 = 0 Then
                    Sale1 = 1
                    Tout1 = 1
                    Cre1 = 1
                    Pur1 = 1
                    Deb1 = 1
                End If
                rowpp = 0

                ' Each ticked series with a name adds an OR'd LIKE test on sale.INVNO. Two ticked
                ' series, A and B, give " sale.INVNO LIKE 'A%' OR sale.INVNO LIKE 'B%' ".
                For mm = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(mm, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(mm, 2) <> "" Then
                            If Sqlstr2 = "" Then
                                Sqlstr2 = " sale.INVNO LIKE " + SeriesPrefixPattern(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(mm, 2))
                            Else
                                Sqlstr2 = Sqlstr2 + " OR sale.INVNO LIKE " + SeriesPrefixPattern(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(mm, 2)) + " "
                            End If

                        End If
                        rowpp = rowpp + 1
                    End If
                Next

                ' If no series is ticked, every named series is OR'd in instead. Sqlstr2 therefore
                ' stays empty only when no series has a name.
                If rowpp = 0 Then
                    For mm = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(mm, 2) <> "" Then
                            If Sqlstr2 = "" Then
                                Sqlstr2 = " sale.INVNO LIKE " + SeriesPrefixPattern(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(mm, 2))
                            Else
                                Sqlstr2 = Sqlstr2 + " OR sale.INVNO LIKE " + SeriesPrefixPattern(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(mm, 2)) + " "
                            End If
                        End If

                    Next

                End If
                ' The amount basis is the first ticked row, in order: 1 for sale amount, 2 for net
                ' amount, otherwise 3 for on amount.
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                    cr = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    cr = 2
                Else
                    cr = 3
                End If
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                    RG_WorkOrCheck = 1
                Else
                    RG_WorkOrCheck = 0
                End If
                If SK_FrmCusparty.Check1.Checked = True Then
                    DispCasting = True
                Else
                    DispCasting = False
                End If
                ' Every dialog value needed later has been copied into locals by this point, so
                ' the form can be closed before the queries are built.
                SK_FrmCusparty.Close()
                Sale = ""
                transferout = ""
                Revcharge = ""
                Debit = ""
                Purchase = ""
                Mjrl = ""
                Sqlc = ""
                rssale = New ADODB.Recordset
                ' Each enabled type gets a query for the distinct taxplan accounts joined through
                ' its detail lines' tax name, limited to the period. Disabled types keep an empty
                ' string.
                If Sale1 = 1 Then
                    Sale = "select distinct taxplan.account as acc_cd " +
                "from (sale inner join saledetail on sale.invno=saledetail.invno) " +
                "inner join taxplan " +
                "on saledetail.taxper=taxplan.taxname " +
                "where " +
                "sale.invdate between #" & fromdt & "# and #" & todt & "# "
                End If
                If Tout1 = 1 Then
                    transferout = "select distinct taxplan.account as acc_cd " +
                "from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) " +
                "inner join taxplan " +
                "on transferoutdetail.taxper=taxplan.taxname " +
                "where " +
                "transferout.invdate between #" & fromdt & "# and #" & todt & "# "
                End If
                If Cre1 = 1 Then
                    Credit = "select distinct taxplan.account as acc_cd " +
                "from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) " +
                "inner join taxplan " +
                "on creditdetail.taxtype=taxplan.taxname " +
                "where " +
                "credit.creditdate between #" & fromdt & "# and #" & todt & "# "

                    ' Sales returns are matched by salesreturndetail.creditno against sale.invno
                    ' and filtered on the sale's date. They are unioned with credit notes into one
                    ' derived table.
                    Sqlstr1 = "select distinct taxplan.account as acc_cd " +
                "from (sale inner join salesreturndetail on sale.invno=salesreturndetail.creditno) " +
                "inner join taxplan " +
                "on salesreturndetail.taxtype=taxplan.taxname " +
                "where sale.invdate between #" & fromdt & "# and #" & todt & "# "
                    '' ADD WITH THE SELECT STRING FOR SALES RETURN

                    Revcharge = "select distinct acc_cd from (" & Credit & " union all " & Sqlstr1 & ")"
                End If


                If Deb1 = 1 Then
                    Debit = "select distinct taxplan.account as acc_cd " +
                "from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) " +
                "inner join taxplan " +
                "on debitdetail.taxtype=taxplan.taxname " +
                "where " +
                "debit.creditdate between #" & fromdt & "# and #" & todt & "# "
                End If

                If Pur1 = 1 Then
                    Purchase = " select distinct taxplan.account as acc_cd" +
                " from (purchase inner join purrevchargedetail on purchase.sno=purrevchargedetail.sno)" +
                " inner join taxplan on purrevchargedetail.taxplan=taxplan.taxname" +
                " where purrevchargedetail.invtype='PUR' and sdate between #" & fromdt & "# and #" & todt & "# "
                    Mjrl = ""
                    ' Journal and voucher reverse-charge accounts are added only when both detail
                    ' tables exist. If either is missing, Mjrl stays empty and only purchases
                    ' count.
                    If MR_CheckTableExistance("voucherrevchargedetail", constring) And MR_CheckTableExistance("mjournalrevchargedetail", constring) Then
                        Mjrl = "select distinct taxplan.account as acc_cd" +
                        " from (mjournal inner join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)" +
                        " inner join taxplan on mjournalrevchargedetail.taxplan=taxplan.taxname" +
                        " where mjournalrevchargedetail.invtype='MJRL' and mdate between #" & fromdt & "# and #" & todt & "# " &
                        " Union " &
                        "select distinct taxplan.account as acc_cd" +
                        " from (voucher inner join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)" +
                        " inner join taxplan" +
                        " on voucherrevchargedetail.taxplan=taxplan.taxname " +
                        "where voucherrevchargedetail.invtype='VHR' and mdate between #" & fromdt & "# and #" & todt & "# "
                    End If
                    If Mjrl <> "" Then
                        Purchase = Purchase & " union " & Mjrl
                    End If
                End If
                RecCodeDetailTemp = 0
                RecCode = 0
                RecCodeDetail = ""
                ' The first non-empty type query starts the union, and RecCodeDetailTemp records
                ' which one it was. The checks after this append every other non-empty query once.
                ' For example, transfer out plus debit gives "transferout union Debit", with
                ' RecCode 1.
                If Sale <> "" Then
                    RecCodeDetail = Sale
                    RecCodeDetailTemp = 1
                    RecCode = RecCode + 1
                ElseIf transferout <> "" Then
                    RecCodeDetail = transferout
                    RecCodeDetailTemp = 2
                    RecCode = RecCode + 1
                ElseIf Revcharge <> "" Then
                    RecCodeDetail = Revcharge
                    RecCodeDetailTemp = 3
                    RecCode = RecCode + 1
                ElseIf Debit <> "" Then
                    RecCodeDetail = Debit
                    RecCodeDetailTemp = 4
                    RecCode = RecCode + 1
                ElseIf Purchase <> "" Then
                    RecCodeDetail = Purchase
                    RecCodeDetailTemp = 5
                    RecCode = RecCode + 1
                Else
                    ' This branch joins all five strings and sets RecCode to 2, which stops the
                    ' appends below from adding anything.
                    RecCodeDetail = Sale & " union " & transferout & " union " & Revcharge & " union " & Debit & " union " & Purchase
                    RecCode = 2
                End If
                If RecCodeDetailTemp <> 1 And RecCode = 1 And Sale <> "" Then
                    RecCodeDetail = RecCodeDetail & " union " & Sale
                End If
                If RecCodeDetailTemp <> 2 And RecCode = 1 And transferout <> "" Then
                    RecCodeDetail = RecCodeDetail & " union " & transferout
                End If
                If RecCodeDetailTemp <> 3 And RecCode = 1 And Revcharge <> "" Then
                    RecCodeDetail = RecCodeDetail & " union " & Revcharge
                End If
                If RecCodeDetailTemp <> 4 And RecCode = 1 And Debit <> "" Then
                    RecCodeDetail = RecCodeDetail & " union " & Debit
                End If
                If RecCodeDetailTemp <> 5 And RecCode = 1 And Purchase <> "" Then
                    RecCodeDetail = RecCodeDetail & " union " & Purchase
                End If
                ' Wrapping the union in a derived table removes duplicate accounts across types.
                Sqlc = "select distinct acc_cd from (" & RecCodeDetail & ")"
                ' The error state is cleared first, so the check below reflects only this query. A
                ' failure shows the message, closes the connection and ends the routine.
                Err.Clear()
                rssale.Open(Sqlc, cncus, ADODB.CursorTypeEnum.adOpenStatic)
                If Err.Number <> 0 Then
                    MsgBox(Err.Description)
                    cncus.Close()
                    Exit Function
                End If

                ' The account codes are joined with commas into PartyList. They are used later
                ' without quotes inside IN (...), so they must be numeric.
                PartyList = ""
                While rssale.EOF = False
                    If PartyList = "" Then
                        PartyList = CStr(rssale.Fields("acc_cd").Value)
                    Else
                        PartyList = PartyList & "," & CStr(rssale.Fields("acc_cd").Value)
                    End If

                    rssale.MoveNext()
                End While
                rssale.Close()
                ' If no tax account was used in the period, a message is shown and the routine
                ' ends through the final connection check.
                If PartyList = "" Then
                    MsgBox("No Transaction Exist")
                Else
                    ' The second dialog lists only parties with accounttype 20 whose code is in
                    ' PartyList, sorted by name.
                    Sqlstr = "SELECT distinct party.pname,party.pcode FROM party  WHERE party.accounttype=20 AND PCODE IN (" & PartyList & ") ORDER BY party.pname"
                    Ck = "SHOW NO OF CASE,SHOW PRODUCT DETAIL,SHOW VAT WISE FREE PRODUCTS,|SL|TRANSACTED TAX ONLY,REGISTER PARTY,UNREGISTER PARTY,WITHOUT ZERO RATED TAX"

                    Call Sk_LoadCusparty(Sqlstr, 0, "SELECT TAX,CODE", "3000,1000", "1,1", 1, cncus, 1, "", "Window Preview", Ck, 1, "", "4000", "1", 1, cncus, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
                    ' Rejecting the second dialog, or an empty account grid, ends the routine with
                    ' the connection closed.
                    If SK_FrmCusparty.cbCheckReject.Checked = True Then
                        cncus.Close()
                        Exit Function
                    End If

                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        cncus.Close()
                        Exit Function
                    End If

                    ' Option defaults are reset so that only rows ticked in this dialog turn them
                    ' on. The three RG_ booleans start out False as locals.
                    OnAmount = False
                    cons = 0
                    consp = 0
                    rg_productdetail = 0
                    rg_vatwisefp = False
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                        RG_Multiparty = True
                    End If


                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                        RG_PartyInvwisesa = True
                    End If

                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
                        RG_PartyInvoiceTotal = True
                    End If
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(4, 1) = 1 Then
                        OnAmount = True
                    End If
                    ' Rows 5 and 6 both set cons. Row 5 also sets consp, and row 6 sets
                    ' rg_productdetail.
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(5, 1) = 1 Then
                        cons = 1
                        consp = 1
                    End If
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(6, 1) = 1 Then
                        cons = 1
                        rg_productdetail = 1
                    End If
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(7, 1) = 1 Then
                        rg_vatwisefp = True
                    End If

                    rowpp = 0
                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                        cncus.Close()
                        Exit Function
                    End If
                    ' bpp gathers the codes in column 3 of the ticked accounts, separated by
                    ' commas. It starts as Nothing, which late binding treats as equal to "".
                    For mm = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(mm, 1) = 1 Then
                            If bpp = "" Then
                                bpp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(mm, 3)
                            Else
                                bpp = bpp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(mm, 3)
                            End If
                            rowpp = rowpp + 1
                        End If
                    Next
                    ' If no account is ticked, every listed account is taken, and rowpp ends up
                    ' equal to the number of data rows.
                    If rowpp = 0 Then
                        For mm = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                            If bpp = "" Then
                                bpp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(mm, 3)
                            Else
                                bpp = bpp & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(mm, 3)
                            End If
                            rowpp = rowpp + 1
                        Next
                    End If

                    ' The connection is closed before either report path runs, because both are
                    ' given constring rather than this connection.
                    cncus.Close()
                    ' With Check1 ticked, only the period, amount basis, series filter and the
                    ' sale and transfer-out flags go to RG_GetSaleRTaxValue. The other options are
                    ' ignored on that path.
                    If SK_FrmCusparty.Check1.Checked = True Then
                        RG_GetSaleRTaxValue(constring, fromdt, todt, cr, Sqlstr2, Sale1, Tout1)
                    Else

                        ' DispStack is passed ByVal, so this push is local. The new depth reaches
                        ' the caller only through retval11 item "1".
                        DispStack += 1
                        ' Column 0 holds the report label. Columns 1 to 28 match
                        ' SalesRegisterR_Org's arguments in the same order, so the report can be
                        ' rebuilt from the stack entry. Any change to that signature must be
                        ' mirrored here.
                        DispRecord(DispStack, 0) = "SALES REGISTER" & "|" & "PMS" & "|" & 3
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = constring
                        DispRecord(DispStack, 3) = CStr(cdt1)
                        DispRecord(DispStack, 4) = CStr(cdt2)
                        DispRecord(DispStack, 5) = CStr(fromdt)
                        DispRecord(DispStack, 6) = CStr(todt)
                        DispRecord(DispStack, 7) = CStr(Sale1)
                        DispRecord(DispStack, 8) = CStr(Tout1)
                        DispRecord(DispStack, 9) = CStr(Cre1)
                        DispRecord(DispStack, 10) = CStr(Pur1)
                        DispRecord(DispStack, 11) = CStr(Rev1)
                        DispRecord(DispStack, 12) = CStr(Deb1)
                        DispRecord(DispStack, 13) = Sqlstr2
                        DispRecord(DispStack, 14) = CStr(cr)
                        DispRecord(DispStack, 15) = CStr(DispCasting)
                        DispRecord(DispStack, 16) = CStr(RG_WorkOrCheck)
                        DispRecord(DispStack, 17) = CStr(h_cdt1)
                        DispRecord(DispStack, 18) = CStr(bpp)
                        DispRecord(DispStack, 19) = CStr(RG_Multiparty)
                        DispRecord(DispStack, 20) = CStr(RG_PartyInvwisesa)
                        DispRecord(DispStack, 21) = CStr(RG_PartyInvoiceTotal)
                        DispRecord(DispStack, 22) = CStr(OnAmount)
                        DispRecord(DispStack, 23) = CStr(cons)
                        DispRecord(DispStack, 24) = CStr(consp)
                        DispRecord(DispStack, 25) = CStr(rg_productdetail)
                        DispRecord(DispStack, 26) = CStr(rg_vatwisefp)
                        DispRecord(DispStack, 27) = CStr(PartyList)
                        DispRecord(DispStack, 28) = rowpp

                        ' The register is built on myform from the stored values plus the
                        ' operator, menu path and legend. Those three are not kept in the stack
                        ' entry.
                        SalesRegisterR_Org(myform, constring, cdt1, cdt2, fromdt, todt, Sale1, Tout1, Cre1, Pur1, Rev1, Deb1, Sqlstr2, cr, DispCasting, RG_WorkOrCheck, h_cdt1, bpp, RG_Multiparty, RG_PartyInvwisesa, RG_PartyInvoiceTotal, OnAmount, cons, consp, rg_productdetail, rg_vatwisefp, PartyList, rowpp, LoginOperator, RptMenuPath, RptLegend)
                    End If
                    SK_FrmCusparty.Close()

                    ' For the tax-value path, temp encodes the types: 3 for sale and transfer out,
                    ' 1 for sale only, 2 for transfer out only, 0 for neither.
                    If SK_FrmCusparty.Check1.Checked = True Then
                        temp = 0
                        If Sale1 = 1 And Tout1 = 1 Then
                            temp = 3
                        ElseIf Sale1 = 1 Then
                            temp = 1
                        ElseIf Tout1 = 1 Then
                            temp = 2
                        End If

                        SalesRegisterR_Main_Org = RG_SaleRQuery(constring, fromdt, todt, temp, Sqlstr2)
                        Exit Function
                    End If
                    ' The caller receives the updated depth under "1" and the stack array under
                    ' "2". That array is the caller's own array, so the new row is already visible
                    ' there.
                    retval11.Add("1", DispStack)
                    retval11.Add("2", DispRecord)
                    SalesRegisterR_Main_Org = retval11

                End If
            End If
        End If
        ' This catches paths that fall through with the connection still open, such as an empty
        ' type grid or no transactions.
        If cncus.State = ADODB.ObjectStateEnum.adStateOpen Then
            cncus.Close()
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Turns a series name into a quoted SQL LIKE prefix and doubles any single quote. For example,
    ''' O'B gives 'O''B%' and A/25 gives 'A/25%'.
    ''' </summary>
    Private Shared Function SeriesPrefixPattern(ByVal value As Object) As String
        Return "'" & CStr(value).Replace("'", "''") & "%'"
    End Function

End Class
