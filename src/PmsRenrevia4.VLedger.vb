' Fills a form's grid with a dated ledger for one party account: an opening balance row, one row
' per posting from cdt1 to cdt2 with a running Dr./Cr. balance, and a totals row. VLedger looks up
' the party and takes its opening balance from MR_ReturnBalance. It then uses the party's account
' type to pre-load either purchase-side (12) or sale-side (13) documents for the period, and for
' every type it also loads money, journal, voucher, footer and mjournal detail lines. A day-by-day
' loop rescans those recordsets, writes matching rows in a fixed order for each day, and keeps
' running debit, credit and balance figures that the last row prints. All queries run on one
' connection that is opened at the start and closed at the end.
Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is reached late-bound and must expose Show, Text, Label3 and an MSHFlexGrid1 grid.
    ''' Constring opens the ADO connection. cdt1 and cdt2 bound the period, both inclusive. PC is
    ''' the party code whose ledger is built. The two recordsets are passed to MR_ReturnBalance and
    ''' not read here. The grid is rebuilt from nothing on each call.
    ''' </summary>
    Sub VLedger(ByVal myform As Object, ByVal Constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByRef PC As Integer, ByVal xMytablep3 As ADODB.Recordset, ByVal xMytable11000 As ADODB.Recordset)
        ' Under On Error Resume Next a failing statement is skipped and the next one runs. So a
        ' missing lookup row, such as a counterparty with no party record, leaves its grid cell
        ' unwritten instead of stopping the report.
        On Error Resume Next
        ' This one connection serves every query below and is closed both on the party-not-found
        ' exit and at the end of the routine.
        Dim Mycon As New ADODB.Connection

        Mycon.Open(Constring)
        Dim rsparameter1 As New ADODB.Recordset
        Dim rs597 As New ADODB.Recordset
        Dim mno, prv2 As String
        Dim rs599, rs596 As New ADODB.Recordset
        Dim prvindex As Integer
        Dim prv, prv1 As String
        Dim jf, AA As Integer
        Dim table58, table56, trs111 As New ADODB.Recordset
        Dim jt, tprs As Integer
        Dim rs507 As New ADODB.Recordset
        Dim prss As Integer
        Dim prs1 As New ADODB.Recordset
        Dim myarr As Object
        Dim prs As New ADODB.Recordset
        Dim wholesalers, msrs As New ADODB.Recordset
        Dim xmno As Object
        Dim opparty, op As String
        ' Every recordset here is opened later with a static cursor, which gives a usable
        ' RecordCount and allows MoveFirst and Clone on the snapshot.
        Dim tpartyrs, vrs, table171, table52, salers, transferoutrs, rsparameter, pprs, pmrs As New ADODB.Recordset

        ' Each block below closes the recordset if it is open (State 1 is open), replaces the
        ' object and reopens it as a snapshot of the whole table.
        If tpartyrs.State = 1 Then
            tpartyrs.Close()
        End If
        tpartyrs = Nothing
        tpartyrs = New ADODB.Recordset
        op = "select * from party"
        tpartyrs.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        If vrs.State = 1 Then
            vrs.Close()
        End If
        vrs = Nothing
        vrs = New ADODB.Recordset
        op = "select * from [money]"
        vrs.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        If table171.State = 1 Then
            table171.Close()
        End If
        table171 = Nothing
        table171 = New ADODB.Recordset
        op = "select * from voucher"
        table171.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        If table52.State = 1 Then
            table52.Close()
        End If
        table52 = Nothing
        table52 = New ADODB.Recordset
        op = "select * from journal"
        table52.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        ' The parameter table supplies the report words used as number prefixes for transfer-in
        ' and transfer-out rows. The day loop reads its first record.
        If rsparameter.State = 1 Then
            rsparameter.Close()
        End If
        rsparameter = Nothing
        rsparameter = New ADODB.Recordset
        op = "select * from parameter"
        rsparameter.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        If salers.State = 1 Then
            salers.Close()
        End If
        salers = Nothing
        salers = New ADODB.Recordset
        op = "select * from sale"
        salers.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        If transferoutrs.State = 1 Then
            transferoutrs.Close()
        End If
        transferoutrs = Nothing
        transferoutrs = New ADODB.Recordset
        op = "select * from Transferout"
        transferoutrs.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        Dim pl As Date
        ' xopbal starts at the opening balance and becomes the running balance: it goes up with
        ' debits and down with credits. Positive is shown as Dr., otherwise Cr.
        Dim xopbal As Double
        ' xtdrbal and xtocrbal sum only the debits and credits shown within the period. As
        ' unassigned Doubles they start at zero.
        Dim xtocrbal, xtdrbal As Double
        ' table59 is one cursor variable reused for each source in turn inside the day loop. vrs2
        ' holds the header row used for a document's remarks.
        Dim trs19, trs18, purchasers, trs, table59, vrs2 As New ADODB.Recordset
        ' ARR is filled from index 1 as the seven column headings; index 0 stays unused.
        Dim ARR(7) As String

        ' The form is shown before any data is read. Clearing the structure and setting zero rows
        ' removes the layout and content of any earlier run.
        myform.Show()
        myform.MSHFlexGrid1.ClearStructure()

        myform.MSHFlexGrid1.Rows = 0

        '***************individual opbal

        If tpartyrs.State = 1 Then
            tpartyrs.Close()
        End If
        tpartyrs = Nothing
        tpartyrs = New ADODB.Recordset
        ' The party snapshot is reopened filtered to PC only, replacing the full-table copy taken
        ' above.
        op = "select * from party where pcode=" & PC

        tpartyrs.Open(op, Mycon, ADODB.CursorTypeEnum.adOpenStatic)
        ' A static cursor reports a real count, so zero here means the code PC has no party row.
        If tpartyrs.RecordCount > 0 Then

            opparty = tpartyrs.Fields("pname").Value
            xmno = tpartyrs.Fields("accounttype").Value
        Else
            ' With no party row the routine stops here, leaving the already shown form with an
            ' empty grid.
            MsgBox("party Not Found")
            Mycon.Close()
            Exit Sub
        End If
        ' The opening balance as of cdt1 comes from MR_ReturnBalance. Its sign convention,
        ' positive debit and negative credit, is used by the opening row and by every running
        ' balance below.
        xopbal = MR_ReturnBalance(Constring, PC, cdt1, 1, 1, xMytablep3, xMytable11000)

        prss = 0
        ' sdt1 and sdt2 are cdt1 and cdt2 as dd/MM/yyyy text whatever the system short date.
        Dim sdt1 As String = cdt1.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        Dim sdt2 As String = cdt2.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        ' accounttype selects the document set. 12 adds purchases, transfers in and debit notes;
        ' 13 adds sales, wholesales, transfers out and credit notes. Any other value shows only
        ' the money, journal, voucher, footer and mjournal postings loaded after this If.
        If xmno = 13 Then
            If msrs.State = 1 Then msrs.Close()
            msrs = Nothing
            msrs = New ADODB.Recordset
            ' Jet date literals between # are read month first. So the dd/MM/yyyy text in sdt1 and
            ' sdt2 is cut by position and rearranged: a date shown as DD/MM/YYYY becomes
            ' #MM-DD-YYYY#.
            msrs.Open("select sale.* from  sale " & _
                    "where invdate between #" & Mid$(sdt1, 4, 2) & "-" & _
                    Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
                    "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & "# order by [invdate],autoinc", Mycon _
                    , ADODB.CursorTypeEnum.adOpenStatic)
            ' Walking to EOF leaves the cursor past the last row, so the cursor is moved back to
            ' the first row right after the walk.
            If msrs.RecordCount > 0 Then
                msrs.MoveFirst()
                Do While Not msrs.EOF
                    prss = prss + 1
                    msrs.MoveNext()
                Loop
            End If
            If msrs.RecordCount > 0 Then msrs.MoveFirst()
            prss = 0
            If wholesalers.State = 1 Then
                wholesalers.Close()
            End If
            wholesalers = Nothing
            wholesalers = New ADODB.Recordset
            ' Wholesale invoices are loaded for the same range, ordered by date and then invoice
            ' number.
            wholesalers.Open("select wholesale.* from  wholesale " & _
                  "where invdate between #" & Mid$(sdt1, 4, 2) & "-" & _
                  Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
                  "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & "# order by [invdate],[invno]", Mycon _
                  , ADODB.CursorTypeEnum.adOpenStatic)
            If wholesalers.RecordCount > 0 Then
                wholesalers.MoveFirst()
                Do While Not wholesalers.EOF
                    prss = prss + 1
                    wholesalers.MoveNext()
                Loop
            End If
            If wholesalers.RecordCount > 0 Then wholesalers.MoveFirst()

            tprs = 0
            If prs.State = 1 Then
                prs.Close()
            End If
            prs = Nothing
            prs = New ADODB.Recordset
            ' Only transfers out flagged postinginaccount are included. val(invno) sorts numeric
            ' invoice numbers by value, not as text, within each date.
            prs.Open("select transferout.* from  transferout " & _
           "where invdate between #" & Mid$(sdt1, 4, 2) & "-" & _
           Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
           "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & "# and postinginaccount = true Order by [invdate],val(invno)", Mycon _
           , ADODB.CursorTypeEnum.adOpenStatic)
            If prs.RecordCount > 0 Then
                prs.MoveFirst()
                Do While Not prs.EOF
                    prss = prss + 1
                    prs.MoveNext()
                Loop
            End If
            If prs.RecordCount > 0 Then prs.MoveFirst()

            myarr = 0
            If trs.State = 1 Then
                trs.Close()
            End If
            trs = Nothing
            trs = New ADODB.Recordset
            ' Credit notes for the period are loaded, again only those flagged for posting,
            ' ordered by date and numeric credit number.
            op = "select credit.* from  credit" & _
                  " where creditdate between #" & Mid$(sdt1, 4, 2) & "-" & _
                  Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
                  "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & _
                  "# and postinginaccount = true order by [creditdate],val(creditno)"
            trs.Open(op, Mycon _
                , ADODB.CursorTypeEnum.adOpenStatic)

            If trs.RecordCount > 0 Then
                trs.MoveFirst()
                Do While Not trs.EOF
                    myarr = myarr + 1

                    trs.MoveNext()
                Loop
            End If
            If trs.RecordCount > 0 Then trs.MoveFirst()

            '==================sale purchase for trading a/c
        ElseIf xmno = 12 Then
            ' The purchase side uses sdate and sno where the sale side uses invdate and invno.
            prss = 0
            If purchasers.State = 1 Then
                purchasers.Close()
            End If
            purchasers = Nothing
            purchasers = New ADODB.Recordset
            ' Purchases are filtered only by date, whereas transfers in and debit notes below also
            ' require postinginaccount = true.
            purchasers.Open("select purchase.* from  purchase " & _
                      "where sdate between #" & Mid$(sdt1, 4, 2) & "-" & _
                      Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
                      "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & "# order by [sdate]", Mycon, ADODB.CursorTypeEnum.adOpenStatic)
            If purchasers.RecordCount > 0 Then
                purchasers.MoveFirst()
                Do While Not purchasers.EOF
                    prss = prss + 1
                    purchasers.MoveNext()
                Loop
            End If
            If purchasers.RecordCount > 0 Then purchasers.MoveFirst()
            tprs = 0
            If prs1.State = 1 Then
                prs1.Close()
            End If
            prs1 = Nothing
            prs1 = New ADODB.Recordset
            prs1.Open("select transferin.* from  transferin " & _
         "where sdate between #" & Mid$(sdt1, 4, 2) & "-" & _
         Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
         "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & "# and postinginaccount = true order by [sdate],val(sno)", Mycon _
         , ADODB.CursorTypeEnum.adOpenStatic)
            If prs1.RecordCount > 0 Then
                prs1.MoveFirst()
                Do While Not prs1.EOF
                    prss = prss + 1
                    prs1.MoveNext()
                Loop
            End If
            If prs1.RecordCount > 0 Then prs1.MoveFirst()
            prss = 0
            If rs507.State = 1 Then
                rs507.Close()
            End If
            rs507 = Nothing
            rs507 = New ADODB.Recordset
            ' Debit notes use the column names creditdate and creditno, the same names as the
            ' credit table.
            rs507.Open("select debit.* from  debit " & _
            "where creditdate between #" & Mid$(sdt1, 4, 2) & "-" & _
            Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
            "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", Mycon _
            , ADODB.CursorTypeEnum.adOpenStatic)
            If rs507.RecordCount > 0 Then
                rs507.MoveFirst()
                Do While Not rs507.EOF
                    prss = prss + 1
                    rs507.MoveNext()
                Loop
            End If
            If rs507.RecordCount > 0 Then rs507.MoveFirst()
        End If

        tprs = 0
        If trs19.State = 1 Then
            trs19.Close()
        End If
        trs19 = Nothing
        trs19 = New ADODB.Recordset
        ' moneydetail lines are filtered directly by party, so each row here already has pcode =
        ' PC.
        trs19.Open("select moneydetail.* from  moneydetail " & _
              "where mdate between #" & Mid$(sdt1, 4, 2) & "-" & _
              Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
              "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & _
              "# and pcode = " & LTrim$(Str$(PC)) & " order by [mdate],val(mno)", Mycon _
              , ADODB.CursorTypeEnum.adOpenStatic)
        If trs19.RecordCount > 0 Then
            trs19.MoveFirst()
            Do While Not trs19.EOF
                tprs = tprs + 1
                trs19.MoveNext()
            Loop
        End If

        jt = 0
        If trs18.State = 1 Then
            trs18.Close()
        End If
        trs18 = Nothing
        trs18 = New ADODB.Recordset
        ' This returns every line of each voucher that is dated in the period and has at least one
        ' line for PC, so the contra lines come along too. The day loop later keeps only the PC
        ' lines and finds the contra party with a separate query.
        trs18.Open("select voucherdetail.* from  voucherdetail " & _
              "where mno in (select voucher.mno from  voucher " & _
                   "where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & _
                    LTrim$(Str$(PC)) & ") and  mdate between #" & Mid$(sdt1, 4, 2) & "-" & _
              Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
              "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & _
              "#) order by [mdate],val(mno)", Mycon _
              , ADODB.CursorTypeEnum.adOpenStatic)
        If trs18.RecordCount > 0 Then
            trs18.MoveFirst()
            Do While Not trs18.EOF
                jt = jt + 1
                trs18.MoveNext()
            Loop
        End If

        jf = 0
        If trs111.State = 1 Then
            trs111.Close()
        End If
        trs111 = Nothing
        trs111 = New ADODB.Recordset
        ' The same shape as the voucher query, applied to journals. Their lines go into trs111 and
        ' are counted into the same jt counter as voucher lines.
        trs111.Open("select journaldetail.* from  journaldetail " & _
              "where mno in (select journal.mno from  journal " & _
                   "where mno in (select journaldetail.mno from  journaldetail where pcode = " & _
                   LTrim$(Str$(PC)) & ") and  mdate between #" & Mid$(sdt1, 4, 2) & "-" & Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
              "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & _
              "#) order by [mdate],val(mno)", Mycon _
              , ADODB.CursorTypeEnum.adOpenStatic)

        If trs111.RecordCount > 0 Then
            trs111.MoveFirst()
            Do While Not trs111.EOF
                jt = jt + 1
                trs111.MoveNext()
            Loop
        End If

        If table56.State = 1 Then
            table56.Close()
        End If
        table56 = Nothing
        table56 = New ADODB.Recordset
        ' For footer detail, the party and date test is on footerdetail itself. The outer select
        ' then returns all lines sharing those mno values, and each row's own mdate decides which
        ' day of the loop picks it up.
        op = "select footerdetail.* from  footerdetail " & _
              "where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim$(Str$(PC)) & " and  mdate between #" & Mid$(sdt1, 4, 2) & "-" & _
              Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
              "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & _
              "#) order by [mdate],val(mno)"

        table56.Open(op, Mycon _
                  , ADODB.CursorTypeEnum.adOpenStatic)
        If table56.RecordCount > 0 Then
            table56.MoveFirst()
        End If

        If table58.State = 1 Then
            table58.Close()
        End If
        table58 = Nothing
        table58 = New ADODB.Recordset

        ' The same shape as the journal query, applied to mjournal headers and mjournaldetail
        ' lines.
        table58.Open("select mjournaldetail.* from  mjournaldetail " & _
                     "where mno in (select mjournal.mno from  mjournal " & _
                           "where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & _
                  LTrim$(Str$(PC)) & ") and  mdate between #" & Mid$(sdt1, 4, 2) & "-" & _
                  Mid$(sdt1, 1, 2) & "-" & Mid$(sdt1, 7, 4) & _
                  "# and #" & Mid$(sdt2, 4, 2) & "-" & Mid$(sdt2, 1, 2) & "-" & Mid$(sdt2, 7, 4) & "#) order by [mdate],val(mno)", Mycon _
                           , ADODB.CursorTypeEnum.adOpenStatic)
        If table58.RecordCount > 0 Then
            table58.MoveFirst()
        End If

        ' There are seven columns and one fixed header row. Three rows give the header, the
        ' opening balance in row 1 and an empty row 2 that receives the first posting.
        AA = 7
        myform.MSHFlexGrid1.Rows = 3

        myform.MSHFlexGrid1.set_Cols(AA)

        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1

        myform.Text = "LEDGER"

        ' The heading names the party and both dates in long date form. It is later logged, cut to
        ' 200 characters.
        myform.Label3.Text = "LEDGER -  " & LTrim$(RTrim$(opparty)) & " From: " & _
                      Format(cdt1, "long date") & Space(5) & " To: " & Format(cdt2, "long date")

        ARR(1) = "Date"
        ARR(2) = "Particulars"
        ARR(3) = "No."
        ARR(4) = "Debit Amt."
        ARR(5) = "Credit Amt."
        ARR(6) = "Balance"
        ARR(7) = "Narration"

        ' Column AA takes heading ARR(AA + 1) because ARR is filled from index 1; every column
        ' starts 1500 wide.
        For AA = 0 To 6
            myform.MSHFlexGrid1.set_ColWidth(AA, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, AA, ARR(AA + 1))
        Next AA

        ' Alignment 7 right-aligns the Debit, Credit and Balance columns (3, 4 and 5).
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)

        ' These widths override the uniform 1500 for particulars, balance and narration. Columns 3
        ' and 4 keep 1500.
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 3000)
        ' pl is the day being processed; it starts at cdt1 and moves forward one day per pass of
        ' the loop below.
        pl = cdt1

        AA = 0


        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal. :")
        ' A zero opening balance prints as 0.00 Dr. here, while running rows test > 0 and print
        ' zero as 0.00 Cr. For example, an opening balance of -150 prints 150.00 Cr.
        If xopbal >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(xopbal, "########0.00") & " Dr.")
        ElseIf xopbal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(xopbal * -1, "########0.00") & " Cr.")
        End If

        ' jf is the grid row the next posting is written to. It always points at the empty last
        ' row, because each posting adds one grid row and then moves jf down by one.
        jf = 2

        ' Runs once per day from cdt1 to cdt2 inclusive and rescans every prepared recordset each
        ' day, so cost grows with days times rows. Within a day, rows come by source in a fixed
        ' order: purchases, transfers in and debit notes, or sales, wholesales, transfers out and
        ' credit notes; then money, journal, voucher, footer and mjournal lines.
        While pl <= cdt2
            If tpartyrs.RecordCount > 0 Then tpartyrs.MoveFirst()
            ' rsparameter is rewound every day so the report-word lookups below always read its
            ' first record.
            If rsparameter.RecordCount > 0 Then rsparameter.MoveFirst()

            If xmno = 12 Then
                ' table59 is closed before being replaced by a clone of the first source of this
                ' section.
                If table59.State = 1 Then table59.Close()
                prv1 = " "
                prv = " "

                ' Two passes share one body: pass 1 walks purchases with the PUR- prefix and
                ' purchasedetail, and pass 2 walks transfers in with the tinreportword prefix and
                ' transferindetail.
                For prvindex = 1 To 2

                    If prvindex = 1 Then
                        ' Clone gives table59 its own cursor over the purchases snapshot, so
                        ' walking it does not move purchasers.
                        table59 = purchasers.Clone(ADODB.LockTypeEnum.adLockUnspecified)

                        prv = "PUR-"
                        prv1 = "purchasedetail"
                    ElseIf prvindex = 2 Then
                        table59 = prs1.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                        ' The transfer-in prefix is the tinreportword of the first parameter
                        ' record followed by a hyphen.
                        prv = rsparameter.Fields("tinreportword").Value + "-"

                        prv1 = "transferindetail"

                    End If

                    If table59.State = 1 Then
                        If table59.RecordCount > 0 Then table59.MoveFirst()

                        Do While Not table59.EOF
                            ' Matching uses exact Date equality with pl, which steps from cdt1 in
                            ' whole days. So a stored date matches only if it equals cdt1 plus a
                            ' whole number of days, including any time of day.
                            If CDate(table59.Fields("sdate").Value) = pl Then
                                mno = table59.Fields("sno").Value

                                ' The amount is the sum of total + excisecstamt + kotamount -
                                ' discountamount over this document's detail lines whose taxper
                                ' names a tax plan with taxplanaccount = PC. The sno is trimmed on
                                ' the left and quotes are doubled for the SQL literal.
                                op = "select sum(total+excisecstamt+kotamount-discountamount) as TSale " & _
                                      "from  " & prv1 & "  " & _
                                  "where sno ='" & Replace(LTrim$(mno), "'", "''") & "' and taxper in (select taxplan.taxname from  taxplan " & _
                                  "where taxplanaccount = " & LTrim$(Str$(PC)) & ") "



                                If rs596.State = 1 Then rs596.Close()
                                rs596 = Nothing
                                rs596 = New ADODB.Recordset
                                rs596.Open(op, Mycon _
                                 , ADODB.CursorTypeEnum.adOpenStatic)
                                ' A Null sum means no detail line of this document falls under
                                ' PC's tax plans, so the document gets no row at all.
                                If IsDBNull(rs596.Fields("tsale").Value) Then
                                Else
                                    ' Purchases and transfers in fill the Debit column; the Credit
                                    ' column is blanked just below.
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 3, Format(rs596.Fields("tsale").Value, "########0.00"))
                                    ' Format rounds to two decimals, and under Option Strict Off
                                    ' the text is converted back to a number. So the debit total
                                    ' and the balance add the rounded amount.
                                    xtdrbal = xtdrbal + Format(rs596.Fields("tsale").Value, "#########0.00")
                                    ' Row jf already exists as the empty last row; one more row is
                                    ' added so the next posting also finds an empty row.
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 0, Format(pl, "dd/MM/yyyy"))

                                    If tpartyrs.State = 1 Then tpartyrs.Close()
                                    tpartyrs = Nothing
                                    tpartyrs = New ADODB.Recordset
                                    ' The counterparty name comes from a fresh lookup by the
                                    ' document's own pcode and is shown with the document's gross
                                    ' amount in brackets.
                                    op = "select * from party where pcode=" & table59.Fields("pcode").Value
                                    tpartyrs.Open(op, Mycon _
                                        , ADODB.CursorTypeEnum.adOpenStatic)

                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 1, "By - " & LTrim$(RTrim$(tpartyrs.Fields("pname").Value)) & " (" & Format(table59.Fields("gross").Value, "#########0.00") & " )")
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 2, prv & LTrim$(RTrim$(table59.Fields("sno").Value)))
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 4, "")
                                    ' Purchase-side amounts raise the balance toward debit. For
                                    ' example, a balance of -150 plus 200 gives 50, printed 50.00
                                    ' Dr.
                                    xopbal = xopbal + Format(rs596.Fields("tsale").Value, "#########0.00")
                                    If xopbal > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal, "########0.00") & " Dr.")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal * -1, "########0.00") & " Cr.")
                                    End If

                                    ' The narration column takes the remarks of the header row
                                    ' found again by sno, in purchase for pass 1 and in transferin
                                    ' for pass 2.
                                    If prvindex = 1 Then
                                        If vrs2.State = 1 Then vrs2.Close()
                                        vrs2 = Nothing
                                        vrs2 = New ADODB.Recordset
                                        op = "select * from purchase where sno='" & Replace(table59.Fields("sno").Value & "", "'", "''") & "'"
                                        vrs2.Open(op, Mycon _
                                          , ADODB.CursorTypeEnum.adOpenStatic)

                                    ElseIf prvindex = 2 Then
                                        If vrs2.State = 1 Then vrs2.Close()
                                        vrs2 = Nothing
                                        vrs2 = New ADODB.Recordset
                                        op = "select * from transferin where sno='" & Replace(table59.Fields("sno").Value & "", "'", "''") & "'"
                                        vrs2.Open(op, Mycon _
                                          , ADODB.CursorTypeEnum.adOpenStatic)

                                    End If

                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 6, vrs2.Fields("remarks").Value)
                                    ' jf moves only when a row was written, so skipped documents
                                    ' leave no gap.
                                    jf = jf + 1

                                End If
                            End If
                            table59.MoveNext()
                        Loop


                    End If


                Next prvindex


                ' Debit notes in the period are rescanned for day pl. Their tax-plan filter uses
                ' taxtype on debitdetail and sums amount - discount.
                If rs507.State = 1 Then
                    If rs507.RecordCount > 0 Then rs507.MoveFirst()


                    Do While Not rs507.EOF
                        If CDate(rs507.Fields("creditdate").Value) = pl Then
                            mno = rs507.Fields("creditno").Value

                            If rs596.State = 1 Then rs596.Close()
                            rs596 = Nothing
                            rs596 = New ADODB.Recordset
                            op = "Select sum(amount-discount) As TSale " & _
                                      "from  debitdetail  " & _
                                      "where creditno ='" & Replace(LTrim$(RTrim$(mno)), "'", "''") & "' and taxtype in (select taxplan.taxname from  taxplan " & _
                                      "where taxplanaccount = " & LTrim$(Str$(PC)) & ") "

                            rs596.Open(op, Mycon _
                              , ADODB.CursorTypeEnum.adOpenStatic)
                            If rs596.State = 1 Then
                                If Not IsDBNull(rs596.Fields("tsale").Value) Then
                                    ' Debit notes fill the Credit column and add to the credit
                                    ' total.
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 4, Format(rs596.Fields("tsale").Value, "########0.00"))

                                    xtocrbal = xtocrbal + Format(rs596.Fields("tsale").Value, "#########0.00")
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 0, Format(pl, "dd/MM/yyyy"))
                                    If tpartyrs.State = 1 Then tpartyrs.Close()
                                    tpartyrs = Nothing
                                    tpartyrs = New ADODB.Recordset
                                    op = "select * from party where pcode=" & rs507.Fields("pcode").Value
                                    tpartyrs.Open(op, Mycon _
                                      , ADODB.CursorTypeEnum.adOpenStatic)
                                    ' Here the gross follows the name without brackets, and the
                                    ' number below gets the DBT - prefix.
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 1, "By - " & LTrim$(RTrim$(tpartyrs.Fields("pname").Value)) & " " & Format(rs507.Fields("gross").Value, "#########0.00"))
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 2, "DBT - " & LTrim$(RTrim$(rs507.Fields("creditno").Value)))

                                    ' Debit notes lower the balance. For example, a balance of 50
                                    ' less 80 gives -30, printed 30.00 Cr.
                                    xopbal = xopbal - Format(rs596.Fields("tsale").Value, "#########0.00")
                                    If xopbal > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal, "########0.00") & " Dr.")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal * -1, "########0.00") & " Cr.")
                                    End If

                                    ' The narration here is the debit note's own remarks field,
                                    ' read from rs507 without a second lookup.
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 6, rs507.Fields("remarks").Value)
                                    jf = jf + 1

                                End If
                            End If
                        End If
                        rs507.MoveNext()
                    Loop
                End If
                '***************SALE PURCHASE FOR TRADING A/C OVER

            ElseIf xmno = 13 Then

                ' Three passes share one body: sales with SALE-, wholesales with WHL-, and
                ' transfers out with the toutreportword prefix, each summed from its own detail
                ' table.
                If table59.State = 1 Then table59.Close()
                prv1 = " "
                prv = " "
                For prvindex = 1 To 3
                    If prvindex = 1 Then
                        table59 = msrs.Clone(ADODB.LockTypeEnum.adLockUnspecified)

                        prv = "SALE-"
                        prv1 = "saledetail"
                    ElseIf prvindex = 2 Then
                        table59 = wholesalers.Clone(ADODB.LockTypeEnum.adLockUnspecified)

                        prv = "WHL-"
                        prv1 = "wholesaledetail"
                    ElseIf prvindex = 3 Then
                        table59 = prs.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                        ' The transfer-out prefix is the toutreportword of the first parameter
                        ' record followed by a hyphen.
                        prv = rsparameter.Fields("toutreportword").Value + "-"
                        prv1 = "transferoutdetail"
                    End If

                    If table59.State = 1 Then

                        If table59.RecordCount > 0 Then table59.MoveFirst()

                        Do While Not table59.EOF

                            ' Sale-side rows match the day by invdate, with the same exact Date
                            ' equality as the purchase side.
                            If CDate(table59.Fields("invdate").Value) = pl Then
                                mno = table59.Fields("invno").Value

                                If rs599.State = 1 Then rs599.Close()
                                rs599 = Nothing
                                rs599 = New ADODB.Recordset

                                rs599.Open("Select sum(iif(taxplan.afterbefore=1, ((saledetail.amount - saledetail.discount) * taxplan.percent / 100), saledetail.amount * taxplan.percent / 100))  As taxv from  saledetail " & _
                                            "inner join  taxplan On saledetail.taxper = taxplan.taxname where (saledetail.taxper In (Select taxplan.taxname from taxplan where taxplanaccount = " & _
                                            LTrim$(Str$(PC)) & ")) And saledetail.invno ='" & Replace(LTrim$(RTrim$(mno)), "'", "''") & "'", Mycon _
                                        , ADODB.CursorTypeEnum.adOpenStatic)

                                If rs596.State = 1 Then rs596.Close()
                                rs596 = Nothing
                                rs596 = New ADODB.Recordset
                                ' The amount is the sum of amount - discount over the document's
                                ' lines in the pass's detail table whose taxper belongs to PC's
                                ' tax plans. A Null result skips the document.
                                rs596.Open("select sum(" & prv1 & ".amount - " & prv1 & ".discount) as TSale " & _
                                            "from  " & prv1 & "  " & _
                                        "where invno ='" & Replace(LTrim$(RTrim$(mno)), "'", "''") & "' and taxper in (select taxplan.taxname from  taxplan " & _
                                        "where taxplanaccount =" & LTrim$(Str$(PC)) & ")", Mycon _
                                         , ADODB.CursorTypeEnum.adOpenStatic)
                                If IsDBNull(rs596.Fields("tsale").Value) Then
                                Else
                                    ' Sales, wholesales and transfers out fill the Credit column,
                                    ' and the Debit cell is blanked below.
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 4, Format(rs596.Fields("tsale").Value, "########0.00"))

                                    xtocrbal = xtocrbal + Format(rs596.Fields("tsale").Value, "#########0.00")
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 0, Format(pl, "dd/MM/yyyy"))

                                    If tpartyrs.State = 1 Then tpartyrs.Close()
                                    tpartyrs = Nothing
                                    tpartyrs = New ADODB.Recordset
                                    op = "select * from party where pcode=" & table59.Fields("pcode").Value
                                    tpartyrs.Open(op, Mycon _
                                        , ADODB.CursorTypeEnum.adOpenStatic)
                                    ' Only the particulars cell depends on finding the
                                    ' counterparty; the date, number, amount, balance and
                                    ' narration are written regardless.
                                    If tpartyrs.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 1, "To - " & LTrim$(tpartyrs.Fields("pname").Value) & " (" & Format(table59.Fields("gross").Value, "########0.00") & ")")
                                    End If
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 2, prv & LTrim$(table59.Fields("invno").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 3, "")

                                    ' Sale-side amounts lower the balance. For example, a balance
                                    ' of 50 less a sale of 80 gives -30, printed 30.00 Cr.
                                    xopbal = xopbal - Format(rs596.Fields("tsale").Value, "#########0.00")
                                    If xopbal > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal, "########0.00") & " Dr.")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal * -1, "########0.00") & " Cr.")
                                    End If

                                    ' The narration is the remarks of the header row found again
                                    ' by invno in sale, wholesale or transferout, matching the
                                    ' pass.
                                    If prvindex = 1 Then
                                        If vrs2.State = 1 Then vrs2.Close()
                                        vrs2 = Nothing
                                        vrs2 = New ADODB.Recordset
                                        op = "select * from sale where invno='" & Replace(table59.Fields("invno").Value & "", "'", "''") & "'"
                                        vrs2.Open(op, Mycon _
                                          , ADODB.CursorTypeEnum.adOpenStatic)

                                    ElseIf prvindex = 2 Then
                                        If vrs2.State = 1 Then vrs2.Close()
                                        vrs2 = Nothing
                                        vrs2 = New ADODB.Recordset
                                        op = "select * from wholesale where invno='" & Replace(table59.Fields("invno").Value & "", "'", "''") & "'"
                                        vrs2.Open(op, Mycon _
                                          , ADODB.CursorTypeEnum.adOpenStatic)

                                    ElseIf prvindex = 3 Then
                                        If vrs2.State = 1 Then vrs2.Close()
                                        vrs2 = Nothing
                                        vrs2 = New ADODB.Recordset
                                        op = "select * from transferout where invno='" & Replace(table59.Fields("invno").Value & "", "'", "''") & "'"
                                        vrs2.Open(op, Mycon _
                                          , ADODB.CursorTypeEnum.adOpenStatic)

                                    End If


                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 6, vrs2.Fields("remarks").Value)
                                    jf = jf + 1
                                End If
                            End If
                            table59.MoveNext()
                        Loop
                    End If

                Next prvindex

                ' Credit notes mirror debit notes. They sum amount - discount from creditdetail by
                ' taxtype under PC's tax plans, fill the Debit column, raise the balance and use
                ' the CDT - prefix.
                If trs.State = 1 Then
                    If trs.RecordCount > 0 Then trs.MoveFirst()

                    Do While Not trs.EOF
                        If CDate(trs.Fields("creditdate").Value) = pl Then
                            mno = trs.Fields("creditno").Value

                            If rs596.State = 1 Then rs596.Close()
                            rs596 = Nothing
                            rs596 = New ADODB.Recordset
                            op = "Select sum(amount-discount) As TSale " & _
                                      "from  creditdetail  " & _
                                      "where creditno ='" & Replace(LTrim$(RTrim$(mno)), "'", "''") & "' and taxtype in (select taxplan.taxname from  taxplan " & _
                                      "where taxplanaccount = " & LTrim$(Str$(PC)) & ") "
                            rs596.Open(op, Mycon _
                              , ADODB.CursorTypeEnum.adOpenStatic)
                            If IsDBNull(rs596.Fields("tsale").Value) Then
                            Else

                                myform.MSHFlexGrid1.set_TextMatrix(jf, 3, Format(rs596.Fields("tsale").Value, "########0.00"))
                                xtdrbal = xtdrbal + Format(rs596.Fields("tsale").Value, "#########0.00")
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(jf, 0, Format(pl, "dd/MM/yyyy"))
                                If tpartyrs.State = 1 Then tpartyrs.Close()
                                tpartyrs = Nothing
                                tpartyrs = New ADODB.Recordset
                                op = "select * from party where pcode=" & trs.Fields("pcode").Value
                                tpartyrs.Open(op, Mycon _
                                  , ADODB.CursorTypeEnum.adOpenStatic)
                                ' Particulars show By - and the party name followed by the credit
                                ' note's gross amount without brackets.
                                myform.MSHFlexGrid1.set_TextMatrix(jf, 1, "By - " & LTrim$(RTrim$(tpartyrs.Fields("pname").Value)) & " " & Format(trs.Fields("gross").Value, "#########0.00"))
                                myform.MSHFlexGrid1.set_TextMatrix(jf, 2, "CDT - " & LTrim$(RTrim$(trs.Fields("creditno").Value)))

                                xopbal = xopbal + Format(rs596.Fields("tsale").Value, "#########0.00")
                                If xopbal > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal * -1, "########0.00") & " Cr.")
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(jf, 6, trs.Fields("remarks").Value)
                                jf = jf + 1
                            End If
                        End If
                        trs.MoveNext()
                    Loop
                End If

            End If

            '***************** through bill


            If table59.State = 1 Then table59.Close()
            prv1 = " "
            prv = " "
            prv2 = " "
            ' Five passes: 1 money (MRT-), 2 journals (JRL-), 3 vouchers (VHR-), 4 footers, whose
            ' prefix comes from each row's type field, and 5 mjournals with no prefix. prv1 names
            ' the detail table used to find the contra party, and prv2 names the header table used
            ' for the narration.
            For prvindex = 1 To 5
                If prvindex = 1 Then
                    table59 = trs19.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    vrs2 = vrs.Clone(ADODB.LockTypeEnum.adLockUnspecified)

                    prv1 = "moneydetail"
                    prv2 = "[Money]"
                    prv = "MRT-"
                ElseIf prvindex = 2 Then
                    table59 = trs111.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    vrs2 = table52.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    prv1 = "journaldetail"
                    prv2 = "Journal"
                    prv = "JRL-"
                ElseIf prvindex = 3 Then
                    table59 = trs18.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    vrs2 = table171.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    prv1 = "voucherdetail"
                    prv2 = "Voucher"
                    prv = "VHR-"
                ElseIf prvindex = 4 Then
                    table59 = table56.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    If vrs2.State = 1 Then vrs2.Close()
                    prv1 = "footerdetail"
                    prv2 = ""
                    prv = ""
                ElseIf prvindex = 5 Then
                    table59 = table58.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    If vrs2.State = 1 Then vrs2.Close()
                    prv1 = "mjournaldetail"
                    prv2 = "Mjournal"
                    prv = ""
                End If

                If table59.State = 1 Then
                    If table59.RecordCount > 0 Then table59.MoveFirst()

                    Do While Not table59.EOF
                        ' The day test uses the detail line's own mdate with the same exact
                        ' equality as the document sections.
                        If CDate(table59.Fields("mdate").Value) = pl Then
                            ' Only lines posted to this party make rows; the other lines of the
                            ' same document were loaded only because they share its mno.
                            If table59.Fields("pcode").Value = PC Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(jf, 0, Format(pl, "dd/MM/yyyy"))

                                ' Footer rows show type-mno from the line itself; the other
                                ' sources show their fixed prefix followed by the mno.
                                If prvindex <> 4 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 2, prv & _
                                                   LTrim$(table59.Fields("mno").Value))
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 2, table59.Fields("type").Value & "-" & LTrim$(table59.Fields("mno").Value))


                                End If
                                mno = LTrim$(table59.Fields("mno").Value)

                                ' A DR line takes its contra party from the document's first CR
                                ' line by autoinc and is shown as To name. A CR line takes the
                                ' first DR line and is shown as By name. Footers instead join on
                                ' partycode and pick the first line on the same side.
                                If UCase(table59.Fields("acctype").Value) = "DR" Then
                                    If prvindex <> 4 Then
                                        If rs597.State = 1 Then rs597.Close()
                                        rs597 = Nothing
                                        rs597 = New ADODB.Recordset
                                        rs597.Open("Select " & prv1 & ".pcode, party.pname as p2str from  " & prv1 & _
                                                 " inner join party on " & prv1 & ".pcode = party.pcode" & _
                                                 " where mno ='" & Replace(LTrim$(mno), "'", "''") & "' and ucase(acctype) = 'CR'" & _
                                                 " order by autoinc ", Mycon _
                                                 , ADODB.CursorTypeEnum.adOpenStatic)
                                    Else
                                        If rs597.State = 1 Then rs597.Close()
                                        rs597 = Nothing
                                        rs597 = New ADODB.Recordset
                                        rs597.Open("select " & prv1 & ".partycode,party.pname as p2str from  " & prv1 & _
                                                 " inner join party on " & prv1 & ".partycode = party.pcode" & _
                                                 " where mno ='" & Replace(LTrim$(mno), "'", "''") & "' and ucase(acctype) = 'DR'" & _
                                                 " order by autoinc ", Mycon _
                                                 , ADODB.CursorTypeEnum.adOpenStatic)

                                    End If

                                    ' If the contra lookup returns no row, reading p2str fails,
                                    ' and under On Error Resume Next this particulars cell stays
                                    ' empty while the rest of the row is still written.
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 1, "To " & rs597.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 4, "")

                                    ' dramount is added as stored, without the two-decimal
                                    ' rounding through Format used in the document sections above.
                                    xtdrbal = xtdrbal + table59.Fields("dramount").Value

                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 3, Format(table59.Fields("dramount").Value, "########0.00"))

                                    xopbal = xopbal + table59.Fields("dramount").Value

                                Else
                                    ' A line whose acctype is neither DR nor CR still gets a row
                                    ' with its date, number, unchanged balance and narration, but
                                    ' no amount and no particulars.
                                    If UCase(table59.Fields("acctype").Value) = "CR" Then
                                        If prvindex <> 4 Then
                                            If rs597.State = 1 Then rs597.Close()
                                            rs597 = Nothing
                                            rs597 = New ADODB.Recordset
                                            rs597.Open("Select " & prv1 & ".pcode, party.pname as p2str from  " & prv1 & _
                                                     " inner join party on " & prv1 & ".pcode = party.pcode" & _
                                                     " where mno ='" & Replace(LTrim$(mno), "'", "''") & "' and ucase(acctype) = 'DR'" & _
                                                     " order by autoinc ", Mycon _
                                                     , ADODB.CursorTypeEnum.adOpenStatic)
                                        Else
                                            If rs597.State = 1 Then rs597.Close()
                                            rs597 = Nothing
                                            rs597 = New ADODB.Recordset
                                            rs597.Open("select " & prv1 & ".partycode,party.pname as p2str from  " & prv1 & _
                                                     " inner join party on " & prv1 & ".partycode = party.pcode" & _
                                                     " where mno ='" & Replace(LTrim$(mno), "'", "''") & "' and ucase(acctype) = 'CR'" & _
                                                     " order by autoinc ", Mycon _
                                                     , ADODB.CursorTypeEnum.adOpenStatic)

                                        End If
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 1, "By " & rs597.Fields("p2str").Value)

                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 4, Format(table59.Fields("cramount").Value, "########0.00"))
                                        xtocrbal = xtocrbal + table59.Fields("cramount").Value
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 3, "")

                                        xopbal = xopbal - table59.Fields("cramount").Value
                                    End If


                                End If
                                ' The balance after this line is printed as Dr. when positive and
                                ' Cr. otherwise, so a zero balance reads 0.00 Cr.
                                If xopbal > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal * -1, "########0.00") & " Cr.")
                                End If


                                ' The narration comes from the header row in prv2 with the same
                                ' mno. When its mop is not C, the code appends the mopno, the
                                ' mopdate as dd/MM/yy, moppay, mopbank and the cleardate after C.
                                ' Dt.
                                If prvindex <> 4 Then
                                    If rsparameter1.State = 1 Then rsparameter1.Close()
                                    rsparameter1 = Nothing
                                    rsparameter1 = New ADODB.Recordset
                                    rsparameter1.Open("select " & prv2 & ".* from  " & prv2 & _
                                        " where mno='" & Replace(LTrim$(table59.Fields("mno").Value), "'", "''") & "'", Mycon _
                                        , ADODB.CursorTypeEnum.adOpenStatic)
                                    If rsparameter1.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(jf, 6, rsparameter1.Fields("narration").Value)
                                        If rsparameter1.Fields("mop").Value <> "C" Then
                                            myform.MSHFlexGrid1.set_TextMatrix(jf, 6, myform.MSHFlexGrid1.get_TextMatrix(jf, 6) & " No. " & LTrim$(RTrim$(rsparameter1.Fields("mopno").Value)) & " Dt." & Format(rsparameter1.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim$(RTrim$(rsparameter1.Fields("moppay").Value)) & ", " & LTrim$(RTrim$(rsparameter1.Fields("mopbank").Value)) & " C. Dt." & Format(rsparameter1.Fields("cleardate").Value, "dd/MM/yy"))

                                        End If
                                    End If
                                Else
                                    ' Footers have no header lookup and take the narration from
                                    ' the line's own remarks.
                                    myform.MSHFlexGrid1.set_TextMatrix(jf, 6, table59.Fields("remarks").Value)
                                End If

                                jf = jf + 1
                            End If
                        End If
                        table59.MoveNext()
                    Loop
                End If
            Next prvindex
            ' AddDays keeps any time of day that cdt1 had; the loop ends once pl passes cdt2.
            pl = pl.AddDays(1)
        End While


        jf = jf + 2

        ' The totals row is added after the empty posting row, so one blank row separates totals
        ' from postings. With no postings, the totals go to row 3, below the empty row 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        jf = myform.MSHFlexGrid1.Rows - 1
        ' The last grid row becomes the totals row, and jf is set to its index.
        myform.MSHFlexGrid1.set_TextMatrix(jf, 1, "Total : ")
        ' The Debit and Credit totals cover only the period. The closing balance also includes the
        ' opening balance. For example, opening -150 with debits 200 and credits 80 closes at -30,
        ' printed 30.00 Cr.
        myform.MSHFlexGrid1.set_TextMatrix(jf, 4, Format(xtocrbal, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(jf, 3, Format(xtdrbal, "########0.00"))

        If xopbal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal, "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(jf, 5, Format(xopbal * -1, "########0.00") & " Cr.")
        End If

        ' The caption and at most the first 200 characters of the heading are passed to
        ' WriteUserlog with the connection string and LoginOperator, after the grid is complete.
        WriteUserlog(myform.Text, Mid$(myform.Label3.Text, 1, 200), Constring, LoginOperator)
        Mycon.Close()
    End Sub


End Class
