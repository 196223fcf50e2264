' Builds a party ledger in a form's grid for one account over a span of days, reading every source
' through one ADODB connection opened from Constring. The account type picks the trade documents
' to scan. Type 12 scans purchases, transfers in and debit notes, and type 13 scans sales,
' wholesale, transfers out and credit notes; either way a document counts only its detail lines
' whose tax plan names belong to this account. Money, journal, voucher, footer and mjournal lines
' naming the account are scanned for every type. All sets are loaded once and then walked day by
' day from cdt1 to cdt2, each entry moving a running balance that starts from ReturnBalance_p,
' with debit and credit totals written on a last row.
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4

    Public Function VLedger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' A connection or ledger query that cannot open raises to the caller. A Null field of the
        ' party is skipped, and so is a failing step while the grid is filled.
        On Error GoTo 0
        Dim obj_clog As New clsPmsErrorLog
        Dim p_CntPmS2 As New ADODB.Connection
        p_CntPmS2.Open(Constring)
        Dim Query As String, PartyType As String, PCName As String
        Dim MCnt, JCnt, SCnt, p, DebitCnt, PCnt, TPRn, CreditCnt, VCnt As Integer
        Dim [cdate] As Date
        Dim TCr, TDr, TotalSale As Double
        Dim PrintFormName, Part, PartAcType, RefNo, PrintRefNo As String
        Dim TSRn As Double
        Dim RecordSet6 As New ADODB.Recordset
        Dim RecordSet76 As New ADODB.Recordset
        Dim PCRS As New ADODB.Recordset
        Dim MCR As New ADODB.Recordset
        Dim VCR As New ADODB.Recordset
        Dim PCR As New ADODB.Recordset
        Dim rsshare As New ADODB.Recordset
        Dim PRnR As New ADODB.Recordset
        Dim SPartyR As New ADODB.Recordset
        Dim PrintMonRs As New ADODB.Recordset
        Dim CreditR As New ADODB.Recordset
        Dim PrintRecordSet As New ADODB.Recordset
        Dim SCRS As New ADODB.Recordset
        Dim SCR As New ADODB.Recordset
        Dim Wholesale As New ADODB.Recordset
        Dim SRnR As New ADODB.Recordset
        Dim rSCR As New ADODB.Recordset
        Dim DebitR As New ADODB.Recordset
        Dim JCR As New ADODB.Recordset
        Dim FCR As New ADODB.Recordset
        Dim MJCR As New ADODB.Recordset
        Dim PartyR As New ADODB.Recordset
        Dim FSnoA(7) As String
        Dim VTotal As Double
        Dim rs2 As New ADODB.Recordset
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        myform.Label3.Text = "Ledger With Product Detail" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Query = "SELECT * FROM PARAMETER"
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        ' The first row of PARAMETER supplies the tinreportword and toutreportword prefixes used
        ' for the transfer reference numbers.
        rs2.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)

        ' PC is an Integer concatenated straight into the SQL. Only the party's name and account
        ' type are read from this lookup.
        Query = "Select * from Party Where party.pcode= " & PC
        PartyR = Nothing
        PartyR = New ADODB.Recordset
        PartyR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
        If PartyR.RecordCount > 0 Then
            On Error Resume Next
            PCName = PartyR.Fields.Item("pname").Value
            PartyType = PartyR.Fields.Item("accounttype").Value
            On Error GoTo 0
        Else
            ' When the code is unknown, the message is shown, whatever is open is closed, and
            ' nothing is written to the grid.
            MsgBox("party Not Found")
            PartyR.Close()
            rs2.Close()
            p_CntPmS2.Close()
            Return Nothing
        End If
        ' Reopened over every party, so that later Filter calls can name the party of each trade
        ' document. That party can differ from PC, because those documents are matched through tax
        ' plans and not by pcode.
        Query = "Select * from Party"
        PartyR = Nothing
        PartyR = New ADODB.Recordset
        PartyR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)

        ' The value returned for PC and p_dt11 seeds VTotal. Every later entry adds to it or
        ' subtracts from it, positive meaning Dr.
        VTotal = ReturnBalance_p(PC, p_dt11, Nothing, Constring)

        SCnt = 0
        ' PartyType is a String compared with numbers through Visual Basic's conversion. Any other
        ' type skips both blocks and lists only money, journal, voucher, footer and mjournal
        ' entries.
        If PartyType = 13 Then
            ' Sales of all parties in the range are loaded. Each one is tied to this account later
            ' by summing only the detail lines whose taxper is one of the account's tax plans.
            Query = "select sale.*,party.pname from  (sale left join party on party.pcode=sale.pcode)" & " where invdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# order by [invdate],autoinc"
            SCR = Nothing
            SCR = New ADODB.Recordset
            SCR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
            If SCR.RecordCount > 0 Then
                SCR.MoveFirst()
                While SCR.EOF = False
                    SCnt = SCnt + 1
                    SCR.MoveNext()
                End While
            End If
            If SCR.RecordCount > 0 Then
                SCR.MoveFirst()
            End If
            SCnt = 0
            Query = "select wholesale.* from  wholesale" & " where invdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# order by [invdate],[invno]"  'SCNT = WHOLESALER
            Wholesale = Nothing
            Wholesale = New ADODB.Recordset
            Wholesale.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
            If Wholesale.RecordCount > 0 Then
                Wholesale.MoveFirst()
                While Wholesale.EOF = False
                    SCnt = SCnt + 1
                    Wholesale.MoveNext()
                End While
            End If
            If Wholesale.RecordCount > 0 Then
                Wholesale.MoveFirst()
            End If
            TSRn = 0
            ' Only transfers flagged postinginaccount are loaded, and val(invno) sorts the numbers
            ' numerically rather than as text.
            Query = "select transferout.*,party.pname from  (transferout left join party on party.pcode=transferout.pcode)" & " where invdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
            SRnR = Nothing
            SRnR = New ADODB.Recordset
            SRnR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
            If SRnR.RecordCount > 0 Then
                SRnR.MoveFirst()
                While SRnR.EOF = False
                    SCnt = SCnt + 1
                    SRnR.MoveNext()
                End While
            End If
            If SRnR.RecordCount > 0 Then
                SRnR.MoveFirst()
            End If
            CreditCnt = 0
            ' Credit notes are loaded only when posted to accounts. Their amounts come later from
            ' creditdetail, filtered by taxtype.
            Query = "select credit.*,party.pname from  (credit left join party on party.pcode=credit.pcode)" & " where creditdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
            CreditR = Nothing
            CreditR = New ADODB.Recordset
            CreditR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
            If CreditR.RecordCount > 0 Then
                CreditR.MoveFirst()
                While CreditR.EOF = False
                    CreditCnt = CreditCnt + 1
                    CreditR.MoveNext()
                End While
            End If
            If CreditR.RecordCount > 0 Then
                CreditR.MoveFirst()
            End If
        ElseIf PartyType = 12 Then
            PCnt = 0
            ' Unlike the transfers and debit notes below, purchases are loaded without a
            ' postinginaccount condition.
            Query = "select purchase.*, party.pname from  (purchase left join party on party.pcode=purchase.pcode)" & " where sdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# order by [sdate]"
            PCR = Nothing
            PCR = New ADODB.Recordset
            PCR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
            If PCR.RecordCount > 0 Then
                PCR.MoveFirst()
                While PCR.EOF = False
                    PCnt = PCnt + 1
                    PCR.MoveNext()
                End While
            End If
            If PCR.RecordCount > 0 Then
                PCR.MoveFirst()
            End If
            TPRn = 0
            Query = "select transferin.*,party.pname from  (transferin left join party on party.pcode=transferin.pcode)" & " where sdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# and postinginaccount = true order by [sdate],val(sno)"
            PRnR = Nothing
            PRnR = New ADODB.Recordset
            PRnR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
            If PRnR.RecordCount > 0 Then
                PRnR.MoveFirst()
                While PRnR.EOF = False
                    PCnt = PCnt + 1
                    PRnR.MoveNext()
                End While
            End If
            If PRnR.RecordCount > 0 Then
                PRnR.MoveFirst()
            End If
            DebitCnt = 0
            Query = "select debit.*,party.pname from  (debit left join party on party.pcode=debit.pcode)" & " where creditdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
            DebitR = Nothing
            DebitR = New ADODB.Recordset
            DebitR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
            If DebitR.RecordCount > 0 Then
                DebitR.MoveFirst()
                While DebitR.EOF = False
                    DebitCnt = DebitCnt + 1
                    DebitR.MoveNext()
                End While
            End If
            If DebitR.RecordCount > 0 Then
                DebitR.MoveFirst()
            End If
        End If

        MCnt = 0
        ' Money entries are the only source filtered by pcode directly in SQL. LTrim turns Val(PC)
        ' into text with no leading space.
        Query = "select moneydetail.* from  moneydetail where mdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        MCR = Nothing
        MCR = New ADODB.Recordset
        MCR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
        If MCR.RecordCount > 0 Then
            MCR.MoveFirst()
            While MCR.EOF = False
                MCnt = MCnt + 1
                MCR.MoveNext()
            End While
        End If

        VCnt = 0
        ' Returns every line of each voucher that has a line for PC and whose header mdate falls
        ' in the range, so the other parties' contra lines come too. The day loop keeps only PC's
        ' own lines and uses the rest to name the contra party.
        Query = "select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in " & "(select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Val(PC)) & ") and " & " mdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "#)" & " order by [mdate],val(mno)"
        VCR = Nothing
        VCR = New ADODB.Recordset
        VCR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
        If VCR.RecordCount > 0 Then
            VCR.MoveFirst()
            While VCR.EOF = False
                VCnt = VCnt + 1
                VCR.MoveNext()
            End While
        End If

        JCnt = 0
        ' Loaded the same way as vouchers: every line of each journal that touches PC within the
        ' range.
        Query = "select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where " & "mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Val(PC)) & ") and " & " mdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "#)" & " order by [mdate],val(mno)"
        JCR = Nothing
        JCR = New ADODB.Recordset
        JCR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
        If JCR.RecordCount > 0 Then
            JCR.MoveFirst()
            While JCR.EOF = False
                VCnt = VCnt + 1
                JCR.MoveNext()
            End While
        End If

        ' Here both the pcode and the mdate conditions apply to footerdetail itself, because no
        ' header table is consulted.
        Query = "select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Val(PC)) & " and " & " mdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "#)" & " order by [mdate],val(mno)"
        FCR = Nothing
        FCR = New ADODB.Recordset
        FCR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
        If FCR.RecordCount > 0 Then
            FCR.MoveFirst()
        End If

        ' Loaded like journals, through the mjournal header's mdate.
        Query = "select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where " & "mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Val(PC)) & ") and " & " mdate between #" & p_Dt1 & "# and " & "#" & p_Dt2 & "#)" & " order by [mdate],val(mno)"
        MJCR = Nothing
        MJCR = New ADODB.Recordset
        MJCR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
        ' From here to the end, an error in any statement skips only that statement, closing the
        ' connection included. For example, a failed field read leaves one cell empty while the
        ' row is still written.
        On Error Resume Next
        If MJCR.RecordCount > 0 Then
            MJCR.MoveFirst()
        End If

        ' The day cursor walks from cdt1 through cdt2 inclusive. If cdt1 is after cdt2, only the
        ' opening and total rows appear.
        [cdate] = cdt1
        TotalSale = 0
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.TextMatrix(I, 1) = "OP BALANCE : "
        ' Zero counts as Dr here, whereas later rows test > 0 and show zero as "0.00 Cr.". For
        ' example, VTotal = -250.5 is written as "250.50 Cr.".
        If VTotal >= 0 Then
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal), "########0.00") & " Dr."
        ElseIf VTotal < 0 Then
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal * -1), "########0.00") & " Cr."
        End If
        I = I + 1
        myform.MSHFlexGrid1.Rows = I + 1

        ' Each day every set is rewound and scanned in full, so the work grows with the number of
        ' days times the number of rows. Within a day, rows are grouped by source in a fixed order
        ' rather than by entry time.
        While [cdate] <= cdt2
            If PartyType = 12 Then
                PrintRecordSet = Nothing
                PartAcType = " "
                Part = " "
                p = 1
                ' p selects the source: 1 is purchases and 2 is transfers in. Both are read
                ' through the same sdate and sno fields.
                Do
                    If p = 1 Then
                        PrintRecordSet = PCR
                        Part = "PUR-"
                        PartAcType = "purchasedetail"
                    ElseIf p = 2 Then
                        PrintRecordSet = PRnR
                        ' The prefix comes from PARAMETER, so "-" is appended to whatever word is
                        ' configured there.
                        Part = rs2.Fields.Item("tinreportword").Value + "-"
                        PartAcType = "transferindetail"
                    End If
                    If PrintRecordSet.RecordCount > 0 Then
                        PrintRecordSet.MoveFirst()
                    End If
                    While PrintRecordSet.EOF = False
                        ' This is an exact Date comparison with the day at midnight, so a stored
                        ' value carrying a time of day never matches.
                        If PrintRecordSet.Fields.Item("sdate").Value = [cdate] Then
                            RefNo = PrintRecordSet.Fields.Item("sno").Value
                            ' SUM over no matching lines yields NULL, so a purchase with no line
                            ' under this account's tax plans produces no row. Example: a matching
                            ' line with total 100, excisecstamt 5, kotamount 0 and discountamount
                            ' 10 gives 95. Quotes in the number are doubled to stay inside the
                            ' literal.
                            Query = "select sum(total+excisecstamt+kotamount-discountamount) as TSale" & " from  " & PartAcType & "  where sno ='" & Replace(LTrim(RefNo), "'", "''") & "' and taxper in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                            rsshare = Nothing
                            rsshare = New ADODB.Recordset
                            rsshare.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
                            If Not IsDBNull(rsshare.Fields.Item("TSALE").Value) Then
                                myform.MSHFlexGrid1.TextMatrix(I, 3) = rsshare.Fields.Item("TSALE").Value
                                TDr = TDr + rsshare.Fields.Item("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.TextMatrix(I, 0) = Format([cdate], "dd/MM/yy")
                                ' Filter narrows the all-party set to the document's own party. If
                                ' none matches, column 1 stays empty. Gross is shown in
                                ' parentheses through Val.
                                PartyR.Filter = "pcode=" & PrintRecordSet.Fields.Item("pcode").Value
                                If PartyR.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(PartyR.Fields.Item("pname").Value)) & " (" & Val(PrintRecordSet.Fields.Item("gross").Value) & " )"
                                End If
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = Part & LTrim(RTrim(PrintRecordSet.Fields.Item("sno").Value))
                                myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                                ' Purchases and transfers in go to the debit column and raise the
                                ' balance. Example: 1000 + 95 = 1095, shown as "1095.00 Dr.".
                                VTotal = VTotal + rsshare.Fields.Item("TSALE").Value
                                If VTotal > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal), "########0.00") & " Dr."
                                Else
                                    myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal * -1), "########0.00") & " Cr."
                                End If
                                myform.MSHFlexGrid1.TextMatrix(I, 6) = PrintRecordSet.Fields.Item("remarks").Value.ToString
                                I = I + 1
                            End If
                            ' Each per-document sum set is closed and released before the next
                            ' document, so no more than one is open at a time.
                            If Not IsNothing(rsshare) Then
                                If rsshare.State = 1 Then
                                    rsshare.Close()
                                End If
                                rsshare = Nothing
                            End If
                        End If
                        PrintRecordSet.MoveNext()
                    End While
                    p = p + 1
                Loop While p <= 2
                ' A day's debit notes follow its purchases and transfers. They are rewound because
                ' an earlier day left the set at EOF.
                If DebitR.RecordCount > 0 Then
                    DebitR.MoveFirst()
                End If
                While DebitR.EOF = False
                    If DebitR.Fields.Item("creditdate").Value = [cdate] Then
                        RefNo = DebitR.Fields.Item("creditno").Value
                        ' Debit note lines are summed as amount minus discount. The filter uses
                        ' taxtype rather than taxper, and the number is trimmed on both sides.
                        Query = "select sum(amount-discount) as TSale" & " from  debitdetail  where creditno ='" & Replace(LTrim(RTrim(RefNo)), "'", "''") & "' and taxtype in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Val(PC)) & ") "
                        rsshare = Nothing
                        rsshare = New ADODB.Recordset
                        rsshare.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rsshare.Fields.Item("TSALE").Value) Then
                            myform.MSHFlexGrid1.TextMatrix(I, 4) = rsshare.Fields.Item("TSALE").Value
                            TCr = TCr + rsshare.Fields.Item("TSALE").Value
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format([cdate], "dd/MM/yy")
                            PartyR.Filter = "pcode=" & DebitR.Fields.Item("pcode").Value
                            If PartyR.RecordCount > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(PartyR.Fields.Item("pname").Value)) & " " & Val(DebitR.Fields.Item("gross").Value)
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = "DBT - " & LTrim(RTrim(DebitR.Fields.Item("creditno").Value))
                            ' Debit notes go to the credit column and lower the balance. Example:
                            ' 1095 - 1200 = -105, shown as "105.00 Cr.".
                            VTotal = VTotal - rsshare.Fields.Item("TSALE").Value
                            If VTotal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal), "########0.00") & " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal * -1), "########0.00") & " Cr."
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = DebitR.Fields.Item("remarks").Value.ToString
                            I = I + 1
                        End If
                        If Not IsNothing(rsshare) Then
                            If rsshare.State = 1 Then
                                rsshare.Close()
                            End If
                            rsshare = Nothing
                        End If
                    End If
                    DebitR.MoveNext()
                End While
            ElseIf PartyType = 13 Then
                PrintRecordSet = Nothing
                PartAcType = " "
                Part = " "
                p = 1
                Do
                    If p = 1 Then
                        ' p selects sales (1), wholesale (2) or transfers out (3). All three are
                        ' read through invdate and invno.
                        PrintRecordSet = SCR
                        Part = "SALE-"
                        PartAcType = "saledetail"
                        SCRS = RecordSet6
                    ElseIf p = 2 Then
                        PrintRecordSet = Wholesale
                        Part = "WHL-"
                        PartAcType = "wholesaledetail"
                        SCRS = RecordSet6
                    ElseIf p = 3 Then
                        PrintRecordSet = SRnR
                        Part = rs2.Fields.Item("toutreportword").Value + "-"
                        PartAcType = "transferoutdetail"
                        SCRS = RecordSet76
                    End If
                    If PrintRecordSet.RecordCount > 0 Then
                        PrintRecordSet.MoveFirst()
                    End If
                    While PrintRecordSet.EOF = False
                        If PrintRecordSet.Fields.Item("invdate").Value = [cdate] Then
                            RefNo = PrintRecordSet.Fields.Item("invno").Value
                            ' The columns are qualified with the detail table name, because
                            ' PartAcType switches among saledetail, wholesaledetail and
                            ' transferoutdetail.
                            Query = "select sum(" & PartAcType & ".amount - " & PartAcType & ".discount) as TSale" & " from  " & PartAcType & "  where invno ='" & Replace(LTrim(RTrim(RefNo)), "'", "''") & "' and taxper in (select taxplan.taxname from  taxplan where  taxplanaccount =" & LTrim(Str(PC)) & ")"
                            rsshare = Nothing
                            rsshare = New ADODB.Recordset
                            rsshare.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
                            If Not IsDBNull(rsshare.Fields.Item("TSALE").Value) Then
                                ' Sales, wholesale and transfers out go to the credit column with
                                ' a "To -" label, and they lower the balance.
                                myform.MSHFlexGrid1.TextMatrix(I, 4) = rsshare.Fields.Item("TSALE").Value
                                TCr = TCr + rsshare.Fields.Item("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.TextMatrix(I, 0) = Format([cdate], "dd/MM/yy")
                                PartyR.Filter = "pcode=" & PrintRecordSet.Fields.Item("pcode").Value
                                If PartyR.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(PartyR.Fields.Item("pname").Value) & " (" & Val(PrintRecordSet.Fields.Item("gross").Value) & ")"
                                End If
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = Part & LTrim(PrintRecordSet.Fields.Item("invno").Value)
                                myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                                VTotal = VTotal - rsshare.Fields.Item("TSALE").Value
                                If VTotal > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal), "########0.00") & " Dr."
                                Else
                                    myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal * -1), "########0.00") & " Cr."
                                End If
                                myform.MSHFlexGrid1.TextMatrix(I, 6) = PrintRecordSet.Fields.Item("remarks").Value.ToString
                                I = I + 1
                            End If
                            If Not IsNothing(rsshare) Then
                                If rsshare.State = 1 Then
                                    rsshare.Close()
                                End If
                                rsshare = Nothing
                            End If
                        End If
                        PrintRecordSet.MoveNext()
                    End While
                    p = p + 1
                Loop While p <= 3
                ' A day's credit notes follow its sales, wholesale and transfers out.
                If CreditR.RecordCount > 0 Then
                    CreditR.MoveFirst()
                End If
                While CreditR.EOF = False
                    If CreditR.Fields.Item("creditdate").Value = [cdate] Then
                        RefNo = CreditR.Fields.Item("creditno").Value
                        Query = "select sum(amount-discount) as TSale" & " from  creditdetail  where creditno ='" & Replace(LTrim(RTrim(RefNo)), "'", "''") & "' and taxtype in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Val(PC)) & ") "
                        rsshare = Nothing
                        rsshare = New ADODB.Recordset
                        rsshare.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rsshare.Fields.Item("TSALE").Value) Then
                            ' Credit notes go to the debit column and raise the balance, mirroring
                            ' debit notes under type 12.
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = rsshare.Fields.Item("TSALE").Value
                            TDr = TDr + rsshare.Fields.Item("TSALE").Value
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format([cdate], "dd/MM/yy")
                            PartyR.Filter = "pcode=" & CreditR.Fields.Item("pcode").Value
                            If PartyR.RecordCount > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(PartyR.Fields.Item("pname").Value)) & " " & Val(CreditR.Fields.Item("gross").Value)
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = "CDT - " & LTrim(RTrim(CreditR.Fields.Item("creditno").Value))
                            VTotal = VTotal + rsshare.Fields.Item("TSALE").Value
                            If VTotal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal), "########0.00") & " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal * -1), "########0.00") & " Cr."
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = CreditR.Fields.Item("remarks").Value.ToString
                            I = I + 1
                        End If
                        If Not IsNothing(rsshare) Then
                            If rsshare.State = 1 Then
                                rsshare.Close()
                            End If
                            rsshare = Nothing
                        End If
                    End If
                    CreditR.MoveNext()
                End While
            End If

            ' These five sources are scanned for every account type, after the trade documents of
            ' the same day.
            PrintRecordSet = Nothing
            PartAcType = " "
            Part = " "
            PrintFormName = " "
            p = 1
            Do
                If p = 1 Then
                    PrintRecordSet = MCR
                    PartAcType = "moneydetail"
                    PrintFormName = "[Money]"
                    Part = "MRT-"
                ElseIf p = 2 Then
                    PrintRecordSet = JCR
                    PartAcType = "journaldetail"
                    PrintFormName = "Journal"
                    Part = "JRL-"
                ElseIf p = 3 Then
                    PrintRecordSet = VCR
                    PartAcType = "voucherdetail"
                    PrintFormName = "Voucher"
                    Part = "VHR-"
                ElseIf p = 4 Then
                    ' Footer lines (p = 4) differ throughout: the reference is built from the type
                    ' field, the contra party is joined through partycode, and the narration comes
                    ' from remarks.
                    PrintRecordSet = FCR
                    SCRS = Nothing
                    PartAcType = "footerdetail"
                    PrintFormName = ""
                    Part = ""
                ElseIf p = 5 Then
                    PrintRecordSet = MJCR
                    SCRS = Nothing
                    PartAcType = "mjournaldetail"
                    PrintFormName = "Mjournal"
                    Part = ""
                End If

                If PrintRecordSet.RecordCount > 0 Then
                    PrintRecordSet.MoveFirst()
                End If
                While PrintRecordSet.EOF = False
                    If PrintRecordSet.Fields.Item("mdate").Value = [cdate] Then
                        ' Voucher, journal, footer and mjournal sets hold other parties' lines as
                        ' well, so only PC's own lines become ledger rows.
                        If PrintRecordSet.Fields.Item("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format([cdate], "dd/MM/yy")
                            If p <> 4 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = Part & LTrim(PrintRecordSet.Fields.Item("mno").Value)
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = PrintRecordSet.Fields.Item("type").Value & "-" & LTrim(PrintRecordSet.Fields.Item("mno").Value)
                            End If
                            PrintRefNo = LTrim(PrintRecordSet.Fields.Item("mno").Value)
                            ' For a DR line the contra name is the first CR line of the same mno
                            ' by autoinc; a footer takes the first DR line on partycode instead.
                            ' If there is no such line, the read at EOF fails and column 1 stays
                            ' empty.
                            If UCase(PrintRecordSet.Fields.Item("acctype").Value) = "DR" Then
                                If p <> 4 Then
                                    Query = "select " & PartAcType & ".pcode,party.pname as p2str from  " & PartAcType & " inner join party on " & PartAcType & ".pcode = party.pcode where mno ='" & Replace(LTrim(PrintRefNo), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    Query = "select " & PartAcType & ".partycode,party.pname as p2str from  " & PartAcType & " inner join party on " & PartAcType & ".partycode = party.pcode where mno ='" & Replace(LTrim(PrintRefNo), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                End If
                                SPartyR = Nothing
                                SPartyR = New ADODB.Recordset
                                SPartyR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "To " + SPartyR.Fields.Item("P2STR").Value
                                myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                                ' dramount goes to the debit column, to TDr and to the running
                                ' balance.
                                TDr = TDr + PrintRecordSet.Fields.Item("dramount").Value
                                myform.MSHFlexGrid1.TextMatrix(I, 3) = PrintRecordSet.Fields.Item("dramount").Value
                                VTotal = VTotal + PrintRecordSet.Fields.Item("dramount").Value
                                If Not IsNothing(SPartyR) Then
                                    If SPartyR.State = 1 Then
                                        SPartyR.Close()
                                    End If
                                    SPartyR = Nothing
                                End If
                            Else
                                ' The CR case mirrors DR. A line whose acctype is neither still
                                ' gets a date, a reference, a balance and a narration, but no
                                ' amount.
                                If UCase(PrintRecordSet.Fields.Item("acctype").Value) = "CR" Then
                                    If p <> 4 Then
                                        Query = "select " & PartAcType & ".pcode,party.pname as p2str from  " & PartAcType & " inner join party on " & PartAcType & ".pcode = party.pcode where mno ='" & Replace(LTrim(PrintRefNo), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else
                                        Query = "select " & PartAcType & ".partycode,party.pname as p2str from  " & PartAcType & " inner join party on " & PartAcType & ".partycode = party.pcode where mno ='" & Replace(LTrim(PrintRefNo), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                    End If
                                    SPartyR = Nothing
                                    SPartyR = New ADODB.Recordset
                                    SPartyR.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "By " + SPartyR.Fields.Item("P2STR").Value
                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = PrintRecordSet.Fields.Item("cramount").Value
                                    TCr = TCr + PrintRecordSet.Fields.Item("cramount").Value
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                                    VTotal = VTotal - PrintRecordSet.Fields.Item("cramount").Value
                                    If Not IsNothing(SPartyR) Then
                                        If SPartyR.State = 1 Then
                                            SPartyR.Close()
                                        End If
                                        SPartyR = Nothing
                                    End If
                                End If
                            End If
                            ' The balance written is the total after this entry, Dr when positive
                            ' and Cr otherwise.
                            If VTotal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal), "########0.00") & " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal * -1), "########0.00") & " Cr."
                            End If
                            If p <> 4 Then
                                ' The header table is named by PrintFormName: [Money], Journal,
                                ' Voucher or Mjournal. It is read by mno for the narration in
                                ' column 6.
                                Query = "select " & PrintFormName & ".* from  " & PrintFormName & " where mno='" & Replace(LTrim(PrintRecordSet.Fields.Item("mno").Value), "'", "''") & "'"
                                PrintMonRs = Nothing
                                PrintMonRs = New ADODB.Recordset
                                PrintMonRs.Open(Query, p_CntPmS2, ADODB.CursorTypeEnum.adOpenStatic)
                                If PrintMonRs.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 6) = PrintMonRs.Fields.Item("narration").Value
                                    ' When mop is anything but "C", column 8 gets "No. <mopno>
                                    ' Dt.<mopdate>, <moppay>, <mopbank> C. Dt.<cleardate>".
                                    If PrintMonRs.Fields.Item("mop").Value.ToString <> "C" Then
                                        myform.MSHFlexGrid1.TextMatrix(I, 8) = "No. " & LTrim(RTrim(PrintMonRs.Fields.Item("mopno").Value)) & " Dt." & Format(PrintMonRs.Fields.Item("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(PrintMonRs.Fields.Item("moppay").Value)) & ", " & LTrim(RTrim(PrintMonRs.Fields.Item("mopbank").Value)) & " C. Dt." & Format(PrintMonRs.Fields.Item("cleardate").Value, "dd/MM/yy")
                                    End If
                                End If
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 6) = PrintRecordSet.Fields.Item("remarks").Value.ToString
                            End If
                            I = I + 1
                        End If
                    End If
                    PrintRecordSet.MoveNext()
                End While
                p = p + 1
            Loop While p <= 5
            ' Moves to the next day. Every set is rescanned from its first row on the next pass.
            [cdate] = [cdate].AddDays(1)
        End While
        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.TextMatrix(I, 1) = "TOTAL : "
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellfontbold = True
        ' TCr and TDr cover only the amounts listed in the range. The opening balance is not
        ' included in them, but it is in the closing balance below.
        myform.MSHFlexGrid1.TextMatrix(I, 4) = TCr
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 3
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.TextMatrix(I, 3) = TDr

        ' Closing balance: as in the running rows, zero is shown as Cr.
        If VTotal > 0 Then
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal), "########0.00") & " Dr."
        Else
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(VTotal * -1), "########0.00") & " Cr."
        End If
        ' State 1 is ADO's open state. Only the connection is closed here.
        If p_CntPmS2.State = 1 Then
            p_CntPmS2.Close()
            p_CntPmS2 = Nothing
        End If
        ' One past the TOTAL row, so the caller can use it as the next free row index.
        I = myform.MSHFlexGrid1.Rows
        Return I
    End Function
End Class
