Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills the group trial balance grid on myform with a yellow header row for each selected
    ''' account group, one row per account of that group, then a total row. pn holds the
    ''' comma-separated group numbers. stype chooses which accounts are listed, and Cl_Tp chooses
    ''' the sales sources and the flags passed to MR_ReturnBalance. shw_Prty = 0 lists only accounts
    ''' whose status is 'Continue'. p_Dt1 and p_Dt2 are spliced between '#' in the period queries.
    ''' cdt1 and cdt2 drive the opening window, the tax and ledger queries and the captions.
    ''' </summary>
    Public Sub TrailBalance(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal stype As Object, ByVal pn As Object, ByVal h_cdt1 As Object, ByVal Cl_Tp As Integer, ByVal shw_Prty As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Every failing statement is skipped and the next one runs. A query that fails leaves its
        ' recordset closed instead of stopping the report, so most reads below first test State =
        ' 1 and RecordCount. Any value read without that test keeps its previous or zero value.
        On Error Resume Next

        Dim frmhide As Object
        ' opbal holds the current account's balance as it stood before any period amount was
        ' booked, signed so that a positive figure is Dr. It fills the OP BALANCE column and is
        ' added to the group's opentot only when the account's row is written.
        Dim opbal As Double
        ' accountgroup takes the account type read from rsparty for the current account. It is
        ' tested twice: first to choose how the opening is found, and again after the account-code
        ' cases to decide whether the period debits and credits come from rsTaxPeriod and the
        ' account's own ledger queries.
        Dim accountgroup As Integer
        ' qsale, qtout, qcredit, qpur, qtin and qdebit hold the six document-tax query texts. Each
        ' is built once for the opening window and then rebuilt for the report period. qmoney,
        ' qmjournal, qfrom and qto hold the per-account ledger sums built for tax accounts.
        Dim gtotal, qsale, qtout, qcredit, qpur, qtin, qdebit, qmoney, qmjournal, qfrom, qto As Object

        Dim er As PmsRenreviaNet.clsPmsErrorLog = New PmsRenreviaNet.clsPmsErrorLog

        ' Two connections are opened on the same connection string. DatGeneral serves the party,
        ' district and group lists, the account list rsTrial and all shared period totals.
        ' DatGeneral1 serves the company row, rsact, the tax-account queries and the per-account
        ' ledger sums in rsmoney1. If an Open fails, the error is skipped and every query on that
        ' connection leaves its recordset closed.
        Dim DatGeneral As ADODB.Connection
        DatGeneral = New ADODB.Connection
        DatGeneral.Open(constring)

        Dim DatGeneral1 As ADODB.Connection
        DatGeneral1 = New ADODB.Connection
        ' DatGeneral1 carries the tax unions and the per-account ledger queries, while the cursors
        ' opened on DatGeneral stay open for the whole run.
        DatGeneral1.Open(constring)

        Dim cK As Integer
        ' diffamt is recomputed for every written account as period debits minus period credits.
        ' Only its sign decides which of the two difference columns is filled.
        Dim diffamt As Double

        ' Each shared total recordset below is opened once, before the group loop, and then
        ' narrowed to one account at a time with Filter. The database is therefore asked for each
        ' total once per report rather than once per account.
        Dim rsdebittot As New ADODB.Recordset
        Dim rspurtot1 As New ADODB.Recordset
        Dim rssaletot2 As New ADODB.Recordset
        Dim rssaletot1 As New ADODB.Recordset
        Dim rssaletot As New ADODB.Recordset
        Dim rsmtot1 As New ADODB.Recordset
        Dim rsSale1 As New ADODB.Recordset
        Dim rsSale As New ADODB.Recordset
        Dim rsPurchase1 As New ADODB.Recordset
        Dim rsPurchase As New ADODB.Recordset
        Dim rsgroup As New ADODB.Recordset
        Dim rsmtot As New ADODB.Recordset
        Dim rspurtot As New ADODB.Recordset
        Dim rscredittot As New ADODB.Recordset
        Dim rsyear As New ADODB.Recordset
        Dim rsTrial As New ADODB.Recordset
        Dim rsloc As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim rsact As New ADODB.Recordset

        ' retamt receives one helper or query result at a time, and sumamt gathers it before it is
        ' booked. Both are cleared before each booking step, so a value from the other side or
        ' from the previous account never carries over.
        Dim sumamt, retamt As Double
        ' sqlstr1 to sqlstr3 are scratch query texts. They are reused as parts of the purchase,
        ' sales and ledger unions, and each union is assembled right after its parts are set. dstr
        ' holds the district name shown in the HQtr column.
        Dim sqlstr3, sqlstr2, sqlstr1, pname, dstr As String
        ' flagg starts at 0 for each account and becomes 1 for codes 8, 9 and 10 and for tax
        ' accounts. A flagged account skips the shared ledger totals but still takes the per-party
        ' document totals. Code 4 is not flagged, so its ledger postings are added on top of its
        ' stock figures.
        Dim flagg As Integer
        ' diffdrtot and diffcrtot sum the DIFF (Dr) and DIFF (Cr) figures of the rows written for
        ' the current group. They fill the same two columns of the group's total row.
        Dim diffcrtot, diffdrtot As Double
        Dim pgname As String
        Dim tsno As Integer
        Dim stxt As String
        Dim i, col As Integer
        ' The four group totals keep the account sign convention, positive meaning Dr. opentot and
        ' cltot can therefore be shown with a Dr or Cr suffix on the total row, while drtot and
        ' crtot stay plain sums.
        Dim cltot, opentot, drtot, crtot As Double
        Dim ldat As Date
        Dim cramt1, dramt1, bal As Double
        ' tbamt is cleared per group. It grows with the opening and with every amount booked for
        ' each account of the group, whether or not that account passes the stype test. The totals
        ' shown on the total row, by contrast, grow only for written rows.
        Dim tbamt As Double = 0
        ' lastdt is the company's year start. dt1 and dt2 are copies of cdt1 and cdt2 that go to
        ' the round, discount and freight helpers as the report period.
        Dim dt1, dt2, lastdt As Date
        ' With an upper bound of 20 the array has slots 0 to 20. Captions use slots 1 to 12, so
        ' eight more captions would fit without resizing.
        Dim myarray(20) As String

        ' pcode is the code of the account being processed. It is spliced as a number into every
        ' Filter and per-account query. Its text form, such as "41", is also the name of the tax
        ' column read from rsTaxOpen and rsTaxPeriod.
        Dim pcode As Integer
        ' taxpcode is the code of the tax account whose items are being added to the four column
        ' lists.
        Dim taxpcode, begintime, endtime As Long
        Dim totinvamt, scramt, totinvqty, fsebamt1, tbamt1 As Double
        ' The column lists start empty. That emptiness is what the build loop tests to decide
        ' whether the next item needs a leading comma.
        Dim tstr1, tstr2, taxname, tstr3, tstr4, sumcols, pmscols, pmsnegcols, taxcols As String
        Dim tstr5, tstr6, tstr7, tstr8, tstr9, tstr10, tstr11, tstr12, tstr13, tstr14, tstr15, tstr16, tstr17 As String
        Dim tstr18, tstr19, tstr20, tstr21, tstr22, tstr23, tstr24, tstr25, tstr26, tstr27, tstr28, tstr29 As String
        ' yearstart records whether the report begins on or before the company's year start. It
        ' decides whether a tax account's opening comes from document tax and ledger sums, or from
        ' the stored opening figures in rsact.
        Dim yearstart As Boolean
        Dim gtot As Double
        ' These recordsets are declared without New and created just before use. Their State can
        ' therefore be tested even when the queries that fill them are never run.
        Dim rsTaxOpen, rsTaxPeriod, rsmoney1, rsmoney2, rsmt As ADODB.Recordset
        ' opfrom and opto bound the opening window used by the tax-opening queries and by the tax
        ' accounts' opening ledger sums. fdate and tdate bound the period tax queries.
        Dim opfrom, opto, fdate, tdate As Date

        ' Both period bounds pass through DateLiteralText before any query text is built. They
        ' must already be in a form Jet reads between '#' marks, since nothing here reformats
        ' them.
        p_Dt1 = DateLiteralText(p_Dt1)
        p_Dt2 = DateLiteralText(p_Dt2)

        If frmhide = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' The title set here is also the first text written to the user log when the report
        ' finishes.
        myform.text = "|| Accounts Group Ledger ||"

        ' A Font object cannot be changed once it is made, so a new one is built from the label's
        ' current name and size with only the style switched to bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        If cdt1 = h_cdt1 Then
            ' The caption shows the report period in dd/MM/yy form. Its first 200 characters are
            ' what the user log records alongside the title.
            myform.Label3.text = "Group Trial Balance From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.text = "Group Trial Balance From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        End If

        ' Captions go into myarray(1) through myarray(12), and slot 0 stays unused. After the last
        ' caption col is 12, which becomes the grid's column count, so adding a caption also
        ' widens the grid.
        col = 1
        myarray(col) = "PCODE"
        col = col + 1
        myarray(col) = "ACCOUNTS INFO"
        col = col + 1
        myarray(col) = "HQtr"
        col = col + 1
        myarray(col) = "ADDRESS"
        col = col + 1
        myarray(col) = "CITY"
        col = col + 1
        ' OP BALANCE and CL BALANCE carry a Dr or Cr suffix on every row. DEBIT AMT, CREDIT AMT
        ' and the two DIFF columns are plain numbers with two decimals.
        myarray(col) = "OP BALANCE"
        col = col + 1
        myarray(col) = "DEBIT AMT"
        col = col + 1
        myarray(col) = "CREDIT AMT"
        col = col + 1
        myarray(col) = "CL BALANCE"
        col = col + 1
        myarray(col) = "DIFF (Dr)"
        col = col + 1
        myarray(col) = "DIFF (Cr)"
        col = col + 1
        myarray(col) = "PHONE"

        ' rsparty, rsact and rsloc stay open for the whole run. They are searched with Filter for
        ' each account instead of being queried again.
        rsparty = Nothing
        ' Each recordset is released and replaced by a new one before Open, so it starts closed
        ' and carries no filter from an earlier use.
        rsparty = New ADODB.Recordset
        stxt = "select party.* from party order by pcode"
        ' A static cursor is used throughout, so that RecordCount reports the real number of rows
        ' and Filter can be set and cleared many times on the same data.
        rsparty.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        stxt = "select * from party order by pname"
        rsact = Nothing
        rsact = New ADODB.Recordset
        ' rsact holds every party ordered by name, on the second connection. It is filtered here
        ' for a tax account's stored opening at the year start. Together with rsyear, it is also
        ' passed to the round, discount, freight and balance helpers called for each account.
        rsact.Open(stxt, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)

        rsloc = Nothing
        rsloc = New ADODB.Recordset
        stxt = "select district.* from district order by districtno"
        ' rsloc holds all districts. It is searched by districtno to turn a party's partydistrict
        ' into the name shown in the HQtr column.
        rsloc.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        stxt = "select * from company"
        rsyear = Nothing
        rsyear = New ADODB.Recordset
        ' rsyear holds the company table. Besides supplying lastdt, it is passed to the balance
        ' helpers together with rsact.
        rsyear.Open(stxt, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)

        ' Only the first company row is read. Its yearfrom is the start of every opening-balance
        ' window.
        lastdt = rsyear.Fields("yearfrom").Value
        ' The grid starts with three rows and one fixed header row. Row 0 holds the captions, row
        ' 1 stays empty, and the first group header goes to row 2.
        myform.MSHFlexGrid1.rows = 3
        ' col is 12 at this point, so the grid gets columns 0 to 11, one per caption.
        myform.MSHFlexGrid1.set_cols(col)
        ' One fixed row keeps the caption row in place while the data rows scroll beneath it.
        myform.MSHFlexGrid1.Fixedrows = 1
        ' Grid column i shows myarray(i + 1), because the captions start at index 1.
        For i = 0 To col - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, myarray(i + 1))
        Next

        ' Widths are in twips. The account name column is widest at 3000 and PCODE narrowest at
        ' 1000; the address, amount, difference and phone columns range from 1500 to 2000.
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1800)
        myform.MSHFlexGrid1.set_ColWidth(7, 1800)
        myform.MSHFlexGrid1.set_ColWidth(8, 2000)
        myform.MSHFlexGrid1.set_ColWidth(9, 1700)
        myform.MSHFlexGrid1.set_ColWidth(10, 1700)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)

        ' MSHFlexGrid alignment 1 is left-center and 7 is right-center. Text columns 0 to 4 are
        ' left-aligned, and amount and phone columns 5 to 11 right-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)

        ' The fixed alignments apply the same left and right split to the caption row, so each
        ' heading lines up with the figures beneath it.
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)

        ' These working values are cleared before use. Under On Error Resume Next, a value whose
        ' assignment fails keeps what it held before, so these starting values are what later code
        ' sees after a failed read.
        totinvamt = 0
        scramt = 0
        totinvqty = 0
        fsebamt1 = 0
        tbamt1 = 0
        tstr1 = ""
        tstr2 = ""
        taxname = ""
        tstr3 = ""
        tstr4 = ""
        sumcols = ""
        pmscols = ""
        pmsnegcols = ""
        taxcols = ""
        tstr5 = ""
        tstr6 = ""
        tstr7 = ""
        tstr8 = ""
        tstr9 = ""
        tstr10 = ""
        tstr11 = ""
        tstr12 = ""
        tstr13 = ""
        tstr14 = ""
        tstr15 = ""
        tstr16 = ""
        tstr17 = ""
        tstr18 = ""
        tstr19 = ""
        tstr20 = ""
        tstr21 = ""
        tstr22 = ""
        tstr23 = ""
        tstr24 = ""
        tstr25 = ""
        tstr26 = ""
        tstr27 = ""
        tstr28 = ""
        tstr29 = ""
        yearstart = False
        gtot = 0
        ' rsTaxOpen and rsTaxPeriod are created here even when no tax account exists. The later
        ' State tests then see a closed recordset rather than Nothing, and the tax amounts simply
        ' stay zero.
        rsTaxOpen = New ADODB.Recordset
        rsTaxPeriod = New ADODB.Recordset
        rsmoney1 = New ADODB.Recordset
        rsmoney2 = New ADODB.Recordset
        rsmt = New ADODB.Recordset

        ' The opening window runs from the year start to the day before cdt1. Example: a report
        ' starting on day 46 of the year gives an opening window of days 1 to 45. When the report
        ' starts on or before the year start, yearstart is set and opto is cdt1 itself. In that
        ' case the tax opening query is skipped, and tax accounts take their stored dropening
        ' minus cropening instead.
        opfrom = lastdt
        If lastdt >= cdt1 Then
            yearstart = True
            opto = cdt1
        Else
            opto = cdt1.AddDays(-1)
        End If
        ' The period tax queries take these bounds and write them with the MM/dd/yyyy pattern
        ' between '#' marks.
        fdate = cdt1
        tdate = cdt2
        begintime = 0
        endtime = 0

        ' The progress bar is shown on myform before the long queries run. JK_CloseProgressbar
        ' removes it once the grid is complete and the recordsets are released.
        JK_Modprogress.JK_ShowProgressbar("Group Trial Balance Report ", "Preparing...", myform, 0, 0, "")

        ' Every account of type 20 is listed here, and each one becomes a generated tax column.
        ' When there are none, the whole tax block is skipped. rsTaxOpen and rsTaxPeriod then stay
        ' closed and every tax amount below stays zero.
        stxt = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pname"
        ' rsmtot first holds this list of tax accounts, on the second connection. It is closed
        ' once the column lists are built, and the same variable is later reopened for the
        ' per-party ledger credits.
        rsmtot.Open(stxt, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)
        gtotal = 0
        If Val(rsmtot.RecordCount) > 0 Then
            ' When JK_ReSetProgressbar returns True the routine returns at once. Rows already
            ' written stay in the grid, and nothing after that point runs, including the user log
            ' entry.
            If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            ' Each row of the list adds one item to each of the four column lists. The number of
            ' tax columns in every later tax query therefore matches the number of rows returned
            ' here.
            Do While Not rsmtot.EOF
                ' The account name becomes part of a column name: '.' is replaced by '@' and
                ' spaces are removed. An account named "Out Tax 2.5" with code 41 is therefore
                ' read from column [41_OutTax2@5]. A column with exactly that name must exist in
                ' the tables joined by the document queries below, or those queries fail.
                taxname = rsmtot.Fields("pname").Value.ToString
                taxname = taxname.Replace(".", "@").Replace(" ", "")
                ' Val reads the leading number of the text. A Null pcode becomes empty text, and
                ' so becomes 0.
                taxpcode = CLng(Val(rsmtot.Fields("pcode").Value.ToString))
                ' Four column lists are built for each tax account, one per level of aggregation.
                ' taxcols sums the raw column per document line as [PMS2code]. pmscols sums those
                ' per tax account as [PMScode], and pmsnegcols does the same with the sign
                ' flipped. sumcols sums across the union into a column named by the bare code,
                ' which is why the results are later read with Fields(pcode.ToString). Each level
                ' maps a Null sum to 0, so an account with no postings still yields a number.
                If taxcols = "" Then
                    ' Example: for code 41 and the name OutTax2@5, this adds the alias [PMS241].
                    ' pmscols then sums that into [PMS41], and sumcols sums that into [41], the
                    ' column read for account 41.
                    taxcols = "iif(SUM([" & taxpcode & "_" & taxname & "]) is null,0,SUM([" & taxpcode & "_" & taxname & "])) as [PMS2" & taxpcode & "]"
                Else
                    taxcols = taxcols & ",iif(SUM([" & taxpcode & "_" & taxname & "]) is null,0,SUM([" & taxpcode & "_" & taxname & "])) as [PMS2" & taxpcode & "]"
                End If
                If pmscols = "" Then
                    ' Example: with codes 41 and 52, the list sums [PMS241] into [PMS41] and
                    ' [PMS252] into [PMS52], separated by a comma.
                    pmscols = "iif(SUM([PMS2" & taxpcode & "]) is null,0,SUM([PMS2" & taxpcode & "])) as [PMS" & taxpcode & "]"
                Else
                    pmscols = pmscols & ",iif(SUM([PMS2" & taxpcode & "]) is null,0,SUM([PMS2" & taxpcode & "])) as [PMS" & taxpcode & "]"
                End If
                If pmsnegcols = "" Then
                    ' Example: if the sales lines of the opening window carry 120 of tax for
                    ' account 41, this level reports −120 for that account. sumcols then nets it
                    ' against the inward tax.
                    pmsnegcols = "iif(SUM([PMS2" & taxpcode & "]) is null,0,SUM([PMS2" & taxpcode & "]))*(-1) as [PMS" & taxpcode & "]"
                Else
                    pmsnegcols = pmsnegcols & ",iif(SUM([PMS2" & taxpcode & "]) is null,0,SUM([PMS2" & taxpcode & "]))*(-1) as [PMS" & taxpcode & "]"
                End If
                If sumcols = "" Then
                    sumcols = "iif(SUM([PMS" & taxpcode & "]) is null,0,SUM([PMS" & taxpcode & "])) as [" & taxpcode & "]"
                Else
                    sumcols = sumcols & ",iif(SUM([PMS" & taxpcode & "]) is null,0,SUM([PMS" & taxpcode & "])) as [" & taxpcode & "]"
                End If
                rsmtot.MoveNext()
            Loop
            ' Closing the list frees rsmtot before the same variable is reused for the ledger
            ' credit totals.
            If rsmtot.State = 1 Then
                rsmtot.Close()
            End If
            If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

            qsale = ""
            ' The opening tax queries cover opfrom to opto. Sales, transfers out and debit notes
            ' use pmsnegcols, while purchases, transfers in and credit notes use pmscols. Each tax
            ' account's opening is therefore inward tax minus outward tax. Sales, transfers out
            ' and credit notes look up plans with applicablefor=1; purchases, transfers in and
            ' debit notes use applicablefor=2. Each document line reaches its tax account through
            ' mrsql4, which matches the line's tax field to taxplan.taxname.
            qsale = "Select mrsql4.account as [acct3]," & pmsnegcols & " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            qtout = ""
            ' Transfers, credit notes and debit notes count only when postinginaccount is True.
            ' Sales and purchases count regardless of that flag.
            qtout = "Select mrsql4.account as [acct3]," & pmsnegcols & " from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            qcredit = ""
            ' A credit note line joins to a sale whose invno equals either the whole retinvno or
            ' retinvno from its 6th character on. No sale column is selected from this join.
            qcredit = "Select mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & taxcols & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            qpur = ""
            ' Purchases are keyed by sno and dated by sdate rather than by invno and invdate.
            ' pur_TaxAc and purchasedetail both link through sno, and the opening window is
            ' applied to sdate.
            qpur = "Select mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'S' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "#  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            qtin = ""
            ' Transfers in follow the purchase layout: they link through sno, are dated by sdate,
            ' and count only when postinginaccount is True.
            qtin = "Select mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'S' as doctype,TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "#  group by TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            qdebit = ""
            ' A debit note line joins to a purchase by comparing retinvno concatenated with
            ' retinvdate against invno concatenated with invdate.
            qdebit = "Select mrsql4.account as [acct3]," & pmsnegcols & " from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & taxcols & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            ' This is skipped at the year start, which leaves rsTaxOpen closed; a tax account's
            ' opening then comes from rsact instead.
            If Not yearstart Then
                ' Rows whose plan matched no account carry a Null acct3 and form a group of their
                ' own. No Filter on accnt matches that group, so its tax never reaches any
                ' account.
                stxt = "Select [acct3] as [accnt], " & sumcols & " from( " & qpur & " union all " & qtin & " union all " & qcredit & " union all " & qsale & " union all " & qtout & " union all " & qdebit & ") group by [acct3]"
                ' The opening tax result lives on the second connection with the other tax
                ' queries. It is filtered by accnt for each tax account inside the loop.
                rsTaxOpen.Open(stxt, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)
            End If

            qsale = ""
            ' The period tax queries cover fdate to tdate (cdt1 to cdt2) and all use pmscols, so
            ' every amount is positive. The sign comes from doctype instead. 'P' rows (purchases,
            ' transfers in, credit notes) are added to the account's debits. 'S' rows (sales,
            ' transfers out, debit notes) are added to its credits.
            qsale = "Select doctype,mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from (((((sale left join saledetail on sale.invno = saledetail.INVNO) left join Sale_TaxAc On saledetail.invno=Sale_TaxAc.invno And Sale_TaxAc.PNO1=saledetail.PNO1 And Sale_TaxAc.BATCHNO=saledetail.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos) ) left join party On sale.pcode=party.pcode) left join StateMaster On party.STATECODE = StateMaster.StateCode)left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(fdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            qtout = ""
            ' Transfers out in the period keep the shape of the opening query. They are dated on
            ' invdate, count only when posted, and are tagged 'S'.
            qtout = "Select doctype,mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(fdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            qcredit = ""
            ' Credit notes are tagged 'P' here. The tag matters only in the period query, because
            ' the opening union does not select doctype.
            qcredit = "Select doctype,mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'P' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & taxcols & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(fdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            qpur = ""
            ' Purchases in the period are dated by sdate, as in the opening window, and tagged
            ' 'P', so their tax lands on the account's debit side.
            qpur = "Select doctype,mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'P' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(fdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            qtin = ""
            ' Transfers in are tagged 'P' and, like purchases, dated by sdate.
            qtin = "Select doctype,mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'P' as doctype,TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & taxcols & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(fdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            qdebit = ""
            ' Debit notes are tagged 'S', so their tax lands on the account's credit side together
            ' with sales and transfers out.
            qdebit = "Select doctype,mrsql4.account as [acct3]," & pmscols & " from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & taxcols & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(fdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            ' Grouping by doctype and account gives each tax account at most one 'P' row and one
            ' 'S' row. The filters at 694 and 726 rely on that and read only the current row.
            stxt = "Select doctype,[acct3] as [accnt], " & sumcols & " from( " & qpur & " union all " & qtin & " union all " & qcredit & " union all " & qsale & " union all " & qtout & " union all " & qdebit & ") group by doctype,[acct3]"
            ' When there are no tax accounts, this Open is never reached and rsTaxPeriod stays
            ' closed. The account loop tests its State before reading it.
            rsTaxPeriod.Open(stxt, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)
        End If

        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        ' From here on col is the grid row index of the next row to write, not a column. The grid
        ' always keeps one spare empty row at col (rows = col + 1), and each write adds a row
        ' before col moves on.
        col = 2
        ' Only the text passed to Open is run, and it repeats this text. The group numbers in pn
        ' pass through NumberListText first.
        stxt = "Select groupaccount.* from  groupaccount where groupaccount.groupaccno In (" & NumberListText(pn) & ")  order by groupname"
        rsgroup = Nothing
        rsgroup = New ADODB.Recordset
        ' Groups are read in group-name order, so the grid shows them alphabetically rather than
        ' by group number.
        rsgroup.Open("Select groupaccount.* from  groupaccount where groupaccount.groupaccno In (" & NumberListText(pn) & ")  order by groupname", DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)
        ' With no matching groups a message is shown but the routine carries on. The group loop
        ' then does nothing, and only the header row remains in the grid.
        If rsgroup.RecordCount > 0 Then
            rsgroup.MoveFirst()
        Else
            MsgBox("No A/C To Show the Ledger", MsgBoxStyle.OkOnly)
        End If

        ' Both branches order by pname then pcode. The per-group Filter below keeps that order, so
        ' accounts appear alphabetically within each group.
        If shw_Prty = 0 Then
            stxt = "Select party.*,groupaccount.groupname from  party left join groupaccount On party.accounttype=groupaccount.groupaccno where party.status='Continue' order by pname,pcode"
            rsTrial = Nothing
            rsTrial = New ADODB.Recordset
            ' rsTrial stays open for the whole group loop and is narrowed to one group at a time
            ' with a Filter on accounttype.
            rsTrial.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            stxt = "select party.*,groupaccount.groupname from  party left join groupaccount on party.accounttype=groupaccount.groupaccno order by pname,pcode"
            rsTrial = Nothing
            rsTrial = New ADODB.Recordset
            ' Without the status test, every account of the group is listed, including those not
            ' marked 'Continue'.
            rsTrial.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)
        End If

        ' These are account-level totals, not per party. rsPurchase feeds code 2, rsPurchase1 code
        ' 7, rsSale code 3 and rsSale1 code 6. The union gives one row per source, and each row is
        ' added separately. A source with no documents gives a Null sum and is skipped by the
        ' IsDBNull test.
        stxt = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from  purchase where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        ' Each purchase adds total plus exciseamt plus kotamt, less proddis. If any of these is
        ' Null, that document's term is Null and SUM leaves it out.
        sqlstr1 = "Select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis)  As puractot from  transferin where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True "
        ' Both parts return the alias puractot, so the code 2 loop reads every union row under one
        ' name.
        stxt = stxt & " union all  " & sqlstr1
        rsPurchase = Nothing
        rsPurchase = New ADODB.Recordset
        rsPurchase.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        rsPurchase1 = Nothing
        rsPurchase1 = New ADODB.Recordset
        ' Posted credit notes, net of lessdiscount, are booked to code 7 as a debit. This is the
        ' side opposite to the party credit that rscredittot books from the same credit table.
        stxt = "Select sum(credit.amount - credit.lessdiscount) As puractot from  credit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True"
        rsPurchase1.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        ' Cl_Tp picks the sales sources. 0 or 1 counts sales and wholesale. 2 counts wholesale and
        ' posted transfers out but not sales. 3 and above count all three. A source that is left
        ' out still takes part in the union as a query returning zeros or no rows, so the union
        ' keeps its three-part shape.
        If Cl_Tp = 2 Then
            ' This query returns a 0 for each sale in the period instead of one sum, so code 3
            ' gains nothing from sales however many rows come back.
            stxt = "Select 0 As saleactot from  sale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        Else
            ' Sales are counted net of prodwisediscount here, while the per-party sale totals
            ' below use gross.
            stxt = "Select sum(sale.total - sale.prodwisediscount) As saleactot from  sale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        End If
        ' Wholesale is counted in the account-level sales for every Cl_Tp value.
        sqlstr1 = "Select sum(wholesale.total - wholesale.prodwisediscount)  As saleactot from  wholesale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        If Cl_Tp > 1 Then
            ' Transfers out count only when posted, and only for Cl_Tp 2 and above.
            sqlstr2 = "Select sum(transferout.total - transferout.prodwisediscount)  As saleactot from  transferout where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True "
        Else
            sqlstr2 = "Select 0 As saleactot from  transferout where invno='0' and postinginaccount = true "
        End If
        ' All three parts keep the column name saleactot, so the code 3 loop reads every row by
        ' that one name.
        sqlstr3 = stxt & " union all " & sqlstr1 & " union all " & sqlstr2
        rsSale = Nothing
        rsSale = New ADODB.Recordset
        rsSale.Open(sqlstr3, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        ' Posted debit notes, net of lessdiscount, are booked to code 6 as a credit. This is
        ' opposite to the party debit that rsdebittot books from the debit table.
        stxt = "Select sum(debit.amount-debit.lessdiscount) As saleactot from  debit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And postinginaccount = True"
        rsSale1 = Nothing
        rsSale1 = New ADODB.Recordset
        rsSale1.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        ' These are per-party ledger totals over the period from five detail tables: credits go to
        ' rsmtot as mtotfrom and debits to rsmtot1 as mtotto. A party can have up to five rows in
        ' each, one per table, so they are summed in a loop after filtering on pcode.
        stxt = "Select PCODE,sum(moneydetail.cramount) As mtotfrom from  moneydetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND moneydetail.ACCTYPE='Cr' GROUP BY PCODE  union all Select PCODE,sum(voucherdetail.cramount) As mtotfrom from  voucherdetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND voucherdetail.ACCTYPE='Cr' GROUP BY PCODE  union all Select PCODE,sum(journaldetail.cramount) As mtotfrom from  journaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND journaldetail.ACCTYPE='Cr' GROUP BY PCODE  union all select PCODE,sum(footerdetail.cramount) as mtotfrom from footerdetail where footerdetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and footerdetail.ACCTYPE='Cr' GROUP BY PCODE  union all Select PCODE,sum(mjournaldetail.cramount) As mtotfrom from  mjournaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND mjournaldetail.ACCTYPE='Cr' GROUP BY PCODE "
        rsmtot = Nothing
        rsmtot = New ADODB.Recordset
        ' The credit-side ledger totals reuse rsmtot, which held the tax-account list earlier and
        ' was closed after the column lists were built.
        rsmtot.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        ' The debit side mirrors the credit query, using dramount and ACCTYPE='Dr'. It gives
        ' mtotto rows that are added to each party's debits.
        stxt = "Select PCODE,sum(moneydetail.dramount)  As mtotto from  moneydetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND moneydetail.ACCTYPE='Dr' GROUP BY PCODE  union all Select PCODE,sum(voucherdetail.dramount) As mtotto from  voucherdetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND voucherdetail.ACCTYPE='Dr' GROUP BY PCODE  union all Select PCODE,sum(journaldetail.dramount) As mtotto from  journaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND journaldetail.ACCTYPE='Dr' GROUP BY PCODE  union all select PCODE,sum(footerdetail.dramount) as mtotto from footerdetail where footerdetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and footerdetail.ACCTYPE='Dr' GROUP BY PCODE  union all Select PCODE,sum(mjournaldetail.dramount) As mtotto from  mjournaldetail where mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND mjournaldetail.ACCTYPE='Dr' GROUP BY PCODE "
        rsmtot1 = Nothing
        rsmtot1 = New ADODB.Recordset
        rsmtot1.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        ' These are per-party document totals, grouped by pcode. Sales, wholesale and posted
        ' transfers out go to the party's debits. Purchases, posted transfers in and posted credit
        ' notes go to its credits, and posted debit notes to its debits. The same Cl_Tp rules as
        ' the account-level sales totals decide which sales sources take part.
        If Cl_Tp = 2 Then
            rssaletot = Nothing
            rssaletot = New ADODB.Recordset
            ' With Cl_Tp 2, this query matches only a sale numbered '0' and reports 0 even then,
            ' so no sale reaches any party's debits.
            rssaletot.Open("Select pcode,0 As saletot from  sale where invno='0' group by pcode  ", DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            rssaletot = Nothing
            rssaletot = New ADODB.Recordset
            ' Parties are debited with sale gross, while code 3 is credited with total less
            ' prodwisediscount, so the two sides read different fields.
            rssaletot.Open("select pcode,sum(sale.gross) as saletot from  sale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# group by pcode  ", DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)
        End If

        ' Wholesale gross is debited to parties for every Cl_Tp value.
        stxt = "select pcode,sum(wholesale.gross) as saletot from  wholesale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# group by pcode  "
        rssaletot1 = Nothing
        rssaletot1 = New ADODB.Recordset
        rssaletot1.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        If Cl_Tp > 1 Then
            stxt = "select pcode,sum(transferout.gross) as saletot from  transferout where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginaccount = true group by pcode  "
            rssaletot2 = Nothing
            rssaletot2 = New ADODB.Recordset
            rssaletot2.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            ' This text matches only a posted transfer numbered '0' and yields a 0 total.
            ' Transfers out therefore add nothing to party debits when Cl_Tp is 0 or 1.
            stxt = "select pcode,0 as saletot from  transferout where invno='0' and postinginaccount = true group by pcode "
            rssaletot2 = Nothing
            rssaletot2 = New ADODB.Recordset
            rssaletot2.Open(stxt, DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)
        End If

        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        rspurtot = Nothing
        rspurtot = New ADODB.Recordset
        ' Purchase invamt per party goes to the party's credits, while code 2 takes total plus
        ' exciseamt and kotamt, less proddis.
        rspurtot.Open("select pcode,sum(purchase.invamt) as purtot from  purchase where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# group by pcode ", DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        rspurtot1 = Nothing
        rspurtot1 = New ADODB.Recordset
        ' Posted transfers in are credited to their party by invamt, the same field as purchases.
        rspurtot1.Open("select pcode,sum(transferin.invamt) as purtot from  transferin where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginaccount = true group by pcode  ", DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        rscredittot = Nothing
        rscredittot = New ADODB.Recordset
        ' Posted credit notes credit the party with gross, while code 7 is debited with amount
        ' less lessdiscount.
        rscredittot.Open("select pcode,sum(credit.gross) as credittot from  credit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#  and postinginaccount = true group by pcode  ", DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        rsdebittot = Nothing
        rsdebittot = New ADODB.Recordset
        ' Debit notes reuse the alias credittot, and the account loop adds this figure to the
        ' party's debits.
        rsdebittot.Open("select pcode,sum(debit.gross) as credittot from  debit where creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# and postinginaccount = true group by pcode  ", DatGeneral, ADODB.CursorTypeEnum.adOpenStatic)

        Do While Not rsgroup.EOF
            ' The cancel check runs at the start of each group and again before most steps inside
            ' the account loop, so a cancel is noticed between steps.
            If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

            ' pn is reused for the current group number, so the list passed in is no longer held
            ' once the loop starts.
            pn = rsgroup.Fields("groupaccno").Value
            ' Str puts a leading space before a non-negative number, hence the trimming before it
            ' goes into the Filter text.
            rsTrial.Filter = "accounttype=" & LTrim(RTrim(Str(pn)))
            tsno = 0
            ' The yellow header row is written only when the group has at least one account. A
            ' group with none gets neither a header nor a total row.
            If rsTrial.RecordCount > 0 Then
                ' CellBackColor paints only the current cell, so row and col are first moved to
                ' the header cell. Only column 1 of the header row turns yellow.
                myform.MSHFlexGrid1.row = col
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                ' The header shows the group name from rsgroup, while column 1 of the account rows
                ' shows each account's pname.
                myform.MSHFlexGrid1.set_TextMatrix(col, 1, rsgroup.Fields("groupname").Value)
                ' The header takes the spare row, so one row is added to keep a new spare row at
                ' the next col.
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                col = col + 1
                pgname = rsTrial.Fields("groupname").Value
                rsTrial.MoveFirst()
            End If
            If rsTrial.RecordCount > 0 Then
                rsTrial.MoveFirst()
            End If

            ' These group totals grow only when an account row is actually written. Under stype 1
            ' or 2 they therefore cover only the listed accounts.
            opentot = 0
            drtot = 0
            crtot = 0
            tbamt = 0
            cltot = 0
            diffdrtot = 0
            diffcrtot = 0

            Do While Not rsTrial.EOF
                If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                ' dramt1 and cramt1 collect the period debits and credits. bal starts as the
                ' opening balance and ends as the closing one, with positive meaning Dr. flagg = 1
                ' marks accounts whose ledger postings are computed by their own code, so they
                ' skip the shared ledger totals.
                cramt1 = 0
                dramt1 = 0
                bal = 0
                flagg = 0
                ' pcode is read from the filtered rsTrial row and then used to find the same
                ' account in rsparty. rsparty's fields supply the opening route and the district.
                pcode = rsTrial.Fields("pcode").Value
                ' The code is spliced in as a number, so the Filter compares pcode numerically.
                rsparty.Filter = "pcode =" & pcode
                ' dstr is reset to a single space for each account, so a party that is not found
                ' in rsparty also shows that space in HQtr.
                dstr = " "
                If rsparty.RecordCount > 0 Then
                    ' The district name fills the HQtr column. An account whose district is not
                    ' found shows a single space.
                    rsloc.Filter = "districtno =" & rsparty.Fields("partydistrict").Value & ""
                    If rsloc.RecordCount > 0 Then
                        dstr = rsloc.Fields("districtname").Value
                    Else
                        dstr = " "
                    End If
                    ' Clearing the district filter lets the next account search all districts
                    ' again.
                    rsloc.Filter = ADODB.FilterGroupEnum.adFilterNone

                    ' Type 20 accounts are tested before the account code, so a tax account takes
                    ' the tax route even if its code also has a case below. Codes 8, 9, 10 and 4
                    ' get their opening from their own functions, covering the year start to the
                    ' day before cdt1. Every other account goes to MR_ReturnBalance, where Cl_Tp
                    ' chooses the two flags: 1 gives (1,0), 2 gives (0,1), 3 gives (1,1) and
                    ' anything else gives (0,0).
                    accountgroup = rsparty.Fields("accounttype").Value
                    If accountgroup = 20 Then
                        ' A tax account's opening starts at 0. If neither route below yields a
                        ' figure, its OP BALANCE shows 0.00 Cr.
                        bal = 0
                        If Not yearstart Then
                            ' Outside the year start, the tax opening is the net document tax from
                            ' rsTaxOpen, read from the column named by the account's own code.
                            ' Ledger credits over the same window are then subtracted and ledger
                            ' debits added.
                            rsTaxOpen.Filter = "accnt=" & pcode
                            If rsTaxOpen.State = 1 Then
                                If rsTaxOpen.RecordCount > 0 Then
                                    ' sumcols mapped a Null sum to 0, so an account that has a row
                                    ' but no document tax still yields 0 here.
                                    bal = rsTaxOpen.Fields(pcode.ToString).Value
                                End If
                            End If
                            ' The filter is cleared so that the next tax account's Filter starts
                            ' from the whole opening result.
                            rsTaxOpen.Filter = ADODB.FilterGroupEnum.adFilterNone
                        ElseIf yearstart Then
                            ' At the year start the stored opening is used instead: dropening
                            ' minus cropening, so a positive figure is Dr.
                            rsact.Filter = "pcode=" & pcode
                            ' Value.ToString turns a Null into empty text, and Val of empty text
                            ' is 0, so a missing stored opening counts as 0.
                            bal = Val(rsact.Fields("dropening").Value.ToString) - Val(rsact.Fields("cropening").Value.ToString)
                            rsact.Filter = ADODB.FilterGroupEnum.adFilterNone
                        End If

                        If Not yearstart Then
                            ' The five ledger sums are combined with union all and summed again. A
                            ' table with no postings contributes Null, which the outer SUM
                            ' ignores.
                            qmoney = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and moneydetail.pcode = " & LTrim(Str(pcode))
                            sqlstr1 = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(pcode))
                            sqlstr2 = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and journaldetail.pcode = " & LTrim(Str(pcode))
                            sqlstr3 = "select sum(footerdetail.cramount) as mfromtot from footerdetail left join party on footerdetail.pcode=party.pcode where footerdetail.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and footerdetail.pcode = " & LTrim(Str(pcode))
                            qmjournal = "select sum(mjournaldetail.cramount) as mfromtot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(pcode))
                            qfrom = "select sum(mfromtot) as mfromtot2 from (" & qmoney & " union all " & sqlstr1 & " union all " & sqlstr2 & " union all " & sqlstr3 & " union all " & qmjournal & ")"
                            If rsmoney1.State = 1 Then
                                rsmoney1.Close()
                            End If
                            rsmoney1 = Nothing
                            rsmoney1 = New ADODB.Recordset
                            ' The opening ledger sums run on the second connection, like the tax
                            ' opening result they adjust.
                            rsmoney1.Open(qfrom, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)
                            If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                            If rsmoney1.State = 1 Then
                                If rsmoney1.RecordCount > 0 Then
                                    ' Credits reduce the balance. Example: a tax opening of 1000
                                    ' with ledger credits of 300 and ledger debits of 50 gives
                                    ' 1000 − 300 + 50 = 750 Dr.
                                    bal = bal - Val(rsmoney1.Fields("mfromtot2").Value.ToString)
                                End If
                            End If

                            qmoney = "select sum(moneydetail.dramount) as mtotot from  [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and moneydetail.pcode = " & LTrim(Str(pcode))
                            sqlstr1 = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(pcode))
                            sqlstr2 = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and journaldetail.pcode = " & LTrim(Str(pcode))
                            sqlstr3 = "select sum(footerdetail.dramount) as mtotot from footerdetail left join party on footerdetail.pcode=party.pcode where footerdetail.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and footerdetail.pcode = " & LTrim(Str(pcode))
                            qmjournal = "select sum(mjournaldetail.dramount) as mtotot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(opfrom, "MM/dd/yyyy") & "# and #" & Format(opto, "MM/dd/yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(pcode))
                            ' The debit side repeats the five-table union with dramount, and its
                            ' total is added to bal.
                            qto = "select sum(mtotot) as mtotot2 from (" & qmoney & " union all " & sqlstr1 & " union all " & sqlstr2 & " union all " & sqlstr3 & " union all " & qmjournal & ")"
                            If rsmoney1.State = 1 Then
                                rsmoney1.Close()
                            End If
                            rsmoney1 = Nothing
                            rsmoney1 = New ADODB.Recordset
                            rsmoney1.Open(qto, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)
                            If rsmoney1.State = 1 Then
                                If rsmoney1.RecordCount > 0 Then
                                    ' Debits raise the Dr balance, the opposite of the credit step
                                    ' above.
                                    bal = bal + Val(rsmoney1.Fields("mtotot2").Value.ToString)
                                End If
                            End If
                        End If
                        ' rsmoney1 is closed here, so the tax branch ends with no open cursor
                        ' whichever of its paths ran.
                        If rsmoney1.State = 1 Then
                            rsmoney1.Close()
                        End If
                    ElseIf pcode = 8 Then
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        bal = MR_ReturnRoundBalance(constring, pcode, lastdt, cdt1.AddDays(-1), rsact, rsyear)
                    ElseIf pcode = 9 Then
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        bal = MR_ReturnDiscountBalance(constring, pcode, lastdt, cdt1.AddDays(-1), rsact, rsyear)
                    ElseIf pcode = 10 Then
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        bal = MR_ReturnFreightBalance(constring, pcode, lastdt, cdt1.AddDays(-1), rsact, rsyear)
                    ElseIf pcode = 4 Then
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        ' Code 4 uses the same helper as its period figures further down: mode 1
                        ' here for the opening, modes 2 and 3 there for the period.
                        bal = MR_ReturnOpeningStockValueTotal(constring, lastdt, cdt1.AddDays(-1), 1)
                    ElseIf Cl_Tp = 1 Then
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        ' Only the report start cdt1 is passed here, not a window; rsact and
                        ' rsyear go along with the two Cl_Tp flags.
                        bal = MR_ReturnBalance(constring, pcode, cdt1, 1, 0, rsact, rsyear)
                    ElseIf Cl_Tp = 2 Then
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        bal = MR_ReturnBalance(constring, pcode, cdt1, 0, 1, rsact, rsyear)
                    ElseIf Cl_Tp = 3 Then
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        bal = MR_ReturnBalance(constring, pcode, cdt1, 1, 1, rsact, rsyear)
                    Else
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        bal = MR_ReturnBalance(constring, pcode, cdt1, 0, 0, rsact, rsyear)
                    End If
                    ' opbal keeps the balance before any period movement. bal goes on collecting
                    ' the period amounts below and becomes the closing balance.
                    tbamt = tbamt + bal
                    opbal = bal
                    pname = rsparty.Fields("pname").Value
                Else
                    MsgBox("party Not Found", MsgBoxStyle.OkOnly)
                End If
                ' Clearing the party filter lets the next account's Filter search every party.
                rsparty.Filter = ADODB.FilterGroupEnum.adFilterNone

                If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                ' The account-level totals for these codes come on top of the per-party ledger and
                ' document totals found for the same code further down.
                If pcode = 2 Then
                    If rsPurchase.State = 1 Then
                        If rsPurchase.RecordCount > 0 Then
                            ' Rewinding before the walk makes the read independent of where an
                            ' earlier pass left the cursor.
                            rsPurchase.MoveFirst()
                            ' Both union rows (purchases and transfers in) are added; a row with a
                            ' Null sum is skipped.
                            Do While Not rsPurchase.EOF
                                If Not IsDBNull(rsPurchase.Fields("puractot").Value) Then
                                    ' Purchases and transfers in raise code 2's debits and its Dr
                                    ' balance, and tbamt follows the same sign.
                                    dramt1 = dramt1 + Val(rsPurchase.Fields("puractot").Value)
                                    bal = bal + Val(rsPurchase.Fields("puractot").Value)
                                    tbamt = tbamt + Val(rsPurchase.Fields("puractot").Value)
                                End If
                                rsPurchase.MoveNext()
                            Loop
                        End If
                    End If
                ElseIf pcode = 7 Then
                    ' The credit-note total is a single row, so only the first row is read.
                    If rsPurchase1.State = 1 Then
                        If rsPurchase1.RecordCount > 0 Then
                            rsPurchase1.MoveFirst()
                            If Not IsDBNull(rsPurchase1.Fields("puractot").Value) Then
                                dramt1 = dramt1 + Val(rsPurchase1.Fields("puractot").Value)
                                bal = bal + Val(rsPurchase1.Fields("puractot").Value)
                                tbamt = tbamt + Val(rsPurchase1.Fields("puractot").Value)
                            End If
                        End If
                    End If
                ElseIf pcode = 3 Then
                    If rsSale.State = 1 Then
                        If rsSale.RecordCount > 0 Then
                            rsSale.MoveFirst()
                            Do While Not rsSale.EOF
                                If Not IsDBNull(rsSale.Fields("saleactot").Value) Then
                                    ' Sales raise code 3's credits and move its balance toward Cr.
                                    cramt1 = cramt1 + Val(rsSale.Fields("saleactot").Value)
                                    bal = bal - Val(rsSale.Fields("saleactot").Value)
                                    tbamt = tbamt - Val(rsSale.Fields("saleactot").Value)
                                End If
                                rsSale.MoveNext()
                            Loop
                        End If
                    End If
                ElseIf pcode = 6 Then
                    If rsSale1.State = 1 Then
                        If rsSale1.RecordCount > 0 Then
                            rsSale1.MoveFirst()
                            If Not IsDBNull(rsSale1.Fields("saleactot").Value) Then
                                cramt1 = cramt1 + Val(rsSale1.Fields("saleactot").Value)
                                bal = bal - Val(rsSale1.Fields("saleactot").Value)
                                tbamt = tbamt - Val(rsSale1.Fields("saleactot").Value)
                            End If
                        End If
                    End If
                ElseIf pcode = 4 Then
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    ' The mode 2 result is booked as a debit, and the mode 3 result has its sign
                    ' flipped into credits. Example: if mode 3 returns −500, credits grow by 500
                    ' and bal falls by 500.
                    retamt = 0
                    ' Mode 2 covers the report period cdt1 to cdt2, as does mode 3 below.
                    retamt = MR_ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 2)
                    dramt1 = dramt1 + retamt
                    ' The mode 2 result raises code 4's debits and its Dr balance by the full
                    ' amount returned.
                    bal = bal + retamt
                    tbamt = tbamt + retamt
                    retamt = 0
                    retamt = MR_ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 3)
                    cramt1 = cramt1 + retamt * -1
                    bal = bal - retamt * -1
                    tbamt = tbamt - retamt * -1
                ElseIf pcode = 8 Then
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    ' Setting flagg keeps code 8 out of the shared ledger totals, because its
                    ' period figures come entirely from MR_ReturnRound.
                    flagg = 1
                    dt1 = cdt1
                    dt2 = cdt2
                    sumamt = 0
                    ' Each result is rounded to two decimals through Format and CDbl before
                    ' booking. The mode 1 result is booked as a debit and the mode 2 result is
                    ' negated into credits. Example: a mode 2 result of −12.3456 adds 12.35 to
                    ' credits and takes 12.35 off bal.
                    retamt = MR_ReturnRound(constring, pcode, dt1, dt2, 1, rsact, rsyear)
                    sumamt = sumamt + CDbl(Format(retamt, "##########0.00"))
                    ' The number of '#' signs does not cap the integer digits, so the nine-digit
                    ' and ten-digit patterns round an amount the same way.
                    dramt1 = dramt1 + CDbl(Format(sumamt, "#########0.00"))
                    bal = bal + CDbl(Format(sumamt, "##########0.00"))
                    tbamt = tbamt + CDbl(Format(sumamt, "##########0.00"))
                    sumamt = 0
                    retamt = MR_ReturnRound(constring, pcode, dt1, dt2, 2, rsact, rsyear)
                    sumamt = sumamt + CDbl(Format(retamt, "##########0.00"))
                    cramt1 = cramt1 + CDbl(Format(sumamt * -1, "#########0.00"))
                    bal = bal - CDbl(Format(sumamt * -1, "##########0.00"))
                    tbamt = tbamt - CDbl(Format(sumamt * -1, "#########0.00"))
                ElseIf pcode = 9 Then
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    flagg = 1
                    dt1 = cdt1
                    dt2 = cdt2
                    sumamt = 0
                    ' Code 9 follows the code 8 pattern with MR_ReturnDiscount. Mode 1 is booked
                    ' as a debit and mode 2 is negated into credits, both rounded to two decimals.
                    retamt = MR_ReturnDiscount(constring, pcode, dt1, dt2, 1, rsact, rsyear)
                    sumamt = sumamt + CDbl(Format(retamt, "##########0.00"))
                    dramt1 = dramt1 + CDbl(Format(sumamt, "#########0.00"))
                    bal = bal + CDbl(Format(sumamt, "##########0.00"))
                    tbamt = tbamt + CDbl(Format(sumamt, "##########0.00"))
                    sumamt = 0
                    retamt = MR_ReturnDiscount(constring, pcode, dt1, dt2, 2, rsact, rsyear)
                    sumamt = sumamt + CDbl(Format(retamt, "##########0.00"))
                    cramt1 = cramt1 + CDbl(Format(sumamt * -1, "#########0.00"))
                    bal = bal - CDbl(Format(sumamt * -1, "##########0.00"))
                    tbamt = tbamt - CDbl(Format(sumamt * -1, "#########0.00"))
                ElseIf pcode = 10 Then
                    ' This code is booked the same way as codes 8 and 9 but without rounding, so
                    ' its amounts keep full precision.
                    flagg = 1
                    dt1 = cdt1
                    dt2 = cdt2
                    sumamt = 0
                    ' Example: a mode 1 result of 40.126 adds exactly 40.126 to debits here, where
                    ' codes 8 and 9 would have booked 40.13.
                    retamt = MR_ReturnFreight(constring, pcode, dt1, dt2, 1, rsact, rsyear)
                    sumamt = sumamt + retamt
                    dramt1 = dramt1 + sumamt
                    bal = bal + sumamt
                    tbamt = tbamt + sumamt
                    sumamt = 0
                    retamt = MR_ReturnFreight(constring, pcode, dt1, dt2, 2, rsact, rsyear)
                    sumamt = sumamt + retamt
                    ' Example: a mode 2 result of −75 adds 75 to credits and takes 75 off bal.
                    cramt1 = cramt1 + sumamt * -1
                    bal = bal - sumamt * -1
                    tbamt = tbamt - sumamt * -1
                End If

                ' The period figures for a tax account are built here. 'P' document tax plus
                ' ledger debits form the debits; 'S' document tax plus ledger credits form the
                ' credits. These ledger sums use cdt1 to cdt2 and the same five tables as the
                ' shared totals, which flagg = 1 then makes the account skip.
                If accountgroup = 20 Then
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    flagg = 1
                    dt1 = cdt1
                    dt2 = cdt2
                    sumamt = 0
                    retamt = 0
                    ' The filter is set before the State test. If rsTaxPeriod was never opened,
                    ' the amount stays 0.
                    rsTaxPeriod.Filter = "accnt=" & pcode & " and doctype='P'"
                    If rsTaxPeriod.State = 1 Then
                        If rsTaxPeriod.RecordCount > 0 Then
                            ' The column is named by the bare account code, as produced by
                            ' sumcols.
                            retamt = rsTaxPeriod.Fields(pcode.ToString).Value
                        End If
                    End If
                    rsTaxPeriod.Filter = ADODB.FilterGroupEnum.adFilterNone

                    ' The period ledger debits reuse the opening's five-table union, with cdt1 and
                    ' cdt2 in place of opfrom and opto.
                    qmoney = "select sum(moneydetail.dramount) as mtotot from  [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and moneydetail.pcode = " & LTrim(Str(pcode))
                    sqlstr1 = "select sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(pcode))
                    sqlstr2 = "select sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and journaldetail.pcode = " & LTrim(Str(pcode))
                    sqlstr3 = "select sum(footerdetail.dramount) as mtotot from footerdetail left join party on footerdetail.pcode=party.pcode where footerdetail.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and footerdetail.pcode = " & LTrim(Str(pcode))
                    qmjournal = "select sum(mjournaldetail.dramount) as mtotot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(pcode))
                    qto = "select sum(mtotot) as mtotot2 from (" & qmoney & " union all " & sqlstr1 & " union all " & sqlstr2 & " union all " & sqlstr3 & " union all " & qmjournal & ")"
                    If rsmoney1.State = 1 Then
                        rsmoney1.Close()
                    End If
                    rsmoney1 = Nothing
                    rsmoney1 = New ADODB.Recordset
                    rsmoney1.Open(qto, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsmoney1.State = 1 Then
                        If rsmoney1.RecordCount > 0 Then
                            ' Example: 'P' document tax of 180 and ledger debits of 20 give 200,
                            ' which raises both debits and bal by 200.
                            retamt = retamt + Val(rsmoney1.Fields("mtotot2").Value.ToString)
                        End If
                    End If
                    sumamt = sumamt + retamt
                    dramt1 = dramt1 + sumamt
                    bal = bal + sumamt
                    tbamt = tbamt + sumamt

                    sumamt = 0
                    retamt = 0
                    ' The 'S' row holds the outward tax: sales, posted transfers out and posted
                    ' debit notes.
                    rsTaxPeriod.Filter = "accnt=" & pcode & " and doctype='S'"
                    If rsTaxPeriod.State = 1 Then
                        If rsTaxPeriod.RecordCount > 0 Then
                            retamt = rsTaxPeriod.Fields(pcode.ToString).Value
                        End If
                    End If
                    rsTaxPeriod.Filter = ADODB.FilterGroupEnum.adFilterNone
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                    qmoney = "select sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and moneydetail.pcode = " & LTrim(Str(pcode))
                    sqlstr1 = "select sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and voucherdetail.pcode = " & LTrim(Str(pcode))
                    sqlstr2 = "select sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and journaldetail.pcode = " & LTrim(Str(pcode))
                    sqlstr3 = "select sum(footerdetail.cramount) as mfromtot from footerdetail left join party on footerdetail.pcode=party.pcode where footerdetail.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and footerdetail.pcode = " & LTrim(Str(pcode))
                    qmjournal = "select sum(mjournaldetail.cramount) as mfromtot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and mjournaldetail.pcode = " & LTrim(Str(pcode))
                    qfrom = "select sum(mfromtot) as mfromtot2 from (" & qmoney & " union all " & sqlstr1 & " union all " & sqlstr2 & " union all " & sqlstr3 & " union all " & qmjournal & ")"
                    If rsmoney1.State = 1 Then
                        rsmoney1.Close()
                    End If
                    rsmoney1 = Nothing
                    rsmoney1 = New ADODB.Recordset
                    rsmoney1.Open(qfrom, DatGeneral1, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsmoney1.State = 1 Then
                        If rsmoney1.RecordCount > 0 Then
                            ' Example: 'S' tax of 300 and ledger credits of 50 add 350 to credits
                            ' and take 350 off bal.
                            retamt = retamt + Val(rsmoney1.Fields("mfromtot2").Value.ToString)
                        End If
                    End If
                    sumamt = sumamt + retamt
                    ' Credits lower the balance, so a tax account with more outward than inward
                    ' tax in the period moves toward Cr.
                    cramt1 = cramt1 + sumamt
                    bal = bal - sumamt
                    tbamt = tbamt - sumamt
                End If
                ' rsmoney1 is closed after each use and recreated for the next query, so a cursor
                ' from a previous account is never read again.
                If rsmoney1.State = 1 Then
                    rsmoney1.Close()
                End If

                ' Each filter is applied only when the unfiltered set has rows. An empty set is
                ' left as it is, and its total below is skipped by the same RecordCount test.
                If rsmtot.State = 1 Then
                    If rsmtot.RecordCount > 0 Then
                        rsmtot.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rsmtot1.State = 1 Then
                    If rsmtot1.RecordCount > 0 Then
                        rsmtot1.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rssaletot.State = 1 Then
                    If rssaletot.RecordCount > 0 Then
                        rssaletot.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rssaletot1.State = 1 Then
                    If rssaletot1.RecordCount > 0 Then
                        rssaletot1.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rssaletot2.State = 1 Then
                    If rssaletot2.RecordCount > 0 Then
                        rssaletot2.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rspurtot.State = 1 Then
                    If rspurtot.RecordCount > 0 Then
                        rspurtot.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rspurtot1.State = 1 Then
                    If rspurtot1.RecordCount > 0 Then
                        rspurtot1.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rscredittot.State = 1 Then
                    If rscredittot.RecordCount > 0 Then
                        rscredittot.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If
                If rsdebittot.State = 1 Then
                    If rsdebittot.RecordCount > 0 Then
                        rsdebittot.Filter = "pcode=" & LTrim(Str(pcode))
                    End If
                End If

                If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                ' Shared ledger totals are added only for accounts not flagged above. All rows for
                ' the pcode are summed, because each of the five ledger tables can contribute one.
                If flagg = 0 Then
                    If rsmtot1.State = 1 Then
                        If rsmtot1.RecordCount > 0 Then
                            Do While Not rsmtot1.EOF
                                If Not IsDBNull(rsmtot1.Fields("mtotto").Value) Then
                                    ' Example: debit rows of 500 from money and 250 from journal
                                    ' for this code add 750 to debits and to bal.
                                    dramt1 = dramt1 + Val(rsmtot1.Fields("mtotto").Value)
                                    bal = bal + Val(rsmtot1.Fields("mtotto").Value)
                                    tbamt = tbamt + Val(rsmtot1.Fields("mtotto").Value)
                                End If
                                rsmtot1.MoveNext()
                            Loop
                        End If
                    End If
                    ' Filters are cleared after each account. Without this, an account with no
                    ' rows would leave a filter whose RecordCount is 0. The test at 767 would then
                    ' never filter again, and every later account would miss its totals.
                    rsmtot1.Filter = ADODB.FilterGroupEnum.adFilterNone

                    If rsmtot.State = 1 Then
                        If rsmtot.RecordCount > 0 Then
                            Do While Not rsmtot.EOF
                                If Not IsDBNull(rsmtot.Fields("mtotfrom").Value) Then
                                    ' Example: credit rows of 300 from voucher and 100 from
                                    ' footerdetail add 400 to credits and take 400 off bal.
                                    cramt1 = cramt1 + Val(rsmtot.Fields("mtotfrom").Value)
                                    bal = bal - Val(rsmtot.Fields("mtotfrom").Value)
                                    tbamt = tbamt - Val(rsmtot.Fields("mtotfrom").Value)
                                End If
                                rsmtot.MoveNext()
                            Loop
                        End If
                    End If
                    rsmtot.Filter = ADODB.FilterGroupEnum.adFilterNone
                Else
                    ' Flagged accounts still had these filters applied above, so the filters are
                    ' cleared on this path as well.
                    rsmtot1.Filter = ADODB.FilterGroupEnum.adFilterNone
                    rsmtot.Filter = ADODB.FilterGroupEnum.adFilterNone
                End If

                ' The per-party totals are grouped by pcode, so after the filter at most one row
                ' remains and only the current row is read.
                If rssaletot.State = 1 Then
                    If rssaletot.RecordCount > 0 Then
                        If Not IsDBNull(rssaletot.Fields("saletot").Value) Then
                            ' Sale gross raises the party's debits; wholesale and posted transfers
                            ' out below do the same.
                            dramt1 = dramt1 + Val(rssaletot.Fields("saletot").Value)
                            bal = bal + Val(rssaletot.Fields("saletot").Value)
                            tbamt = tbamt + Val(rssaletot.Fields("saletot").Value)
                        End If
                    End If
                End If
                ' Each per-party filter is cleared right after its amount is read, for the same
                ' reason as the ledger filters.
                rssaletot.Filter = ADODB.FilterGroupEnum.adFilterNone

                If rssaletot1.State = 1 Then
                    If rssaletot1.RecordCount > 0 Then
                        If Not IsDBNull(rssaletot1.Fields("saletot").Value) Then
                            dramt1 = dramt1 + Val(rssaletot1.Fields("saletot").Value)
                            bal = bal + Val(rssaletot1.Fields("saletot").Value)
                            tbamt = tbamt + Val(rssaletot1.Fields("saletot").Value)
                        End If
                    End If
                End If
                rssaletot1.Filter = ADODB.FilterGroupEnum.adFilterNone

                If rssaletot2.State = 1 Then
                    If rssaletot2.RecordCount > 0 Then
                        If Not IsDBNull(rssaletot2.Fields("saletot").Value) Then
                            dramt1 = dramt1 + Val(rssaletot2.Fields("saletot").Value)
                            bal = bal + Val(rssaletot2.Fields("saletot").Value)
                            tbamt = tbamt + Val(rssaletot2.Fields("saletot").Value)
                        End If
                    End If
                End If
                rssaletot2.Filter = ADODB.FilterGroupEnum.adFilterNone

                If rspurtot.State = 1 Then
                    If rspurtot.RecordCount > 0 Then
                        If Not IsDBNull(rspurtot.Fields("purtot").Value) Then
                            ' Purchases raise the party's credits and move its balance toward Cr;
                            ' transfers in and credit notes below do the same.
                            cramt1 = cramt1 + Val(rspurtot.Fields("purtot").Value)
                            bal = bal - Val(rspurtot.Fields("purtot").Value)
                            tbamt = tbamt - Val(rspurtot.Fields("purtot").Value)
                        End If
                    End If
                End If
                rspurtot.Filter = ADODB.FilterGroupEnum.adFilterNone

                If rspurtot1.State = 1 Then
                    If rspurtot1.RecordCount > 0 Then
                        If Not IsDBNull(rspurtot1.Fields("purtot").Value) Then
                            cramt1 = cramt1 + Val(rspurtot1.Fields("purtot").Value)
                            bal = bal - Val(rspurtot1.Fields("purtot").Value)
                            tbamt = tbamt - Val(rspurtot1.Fields("purtot").Value)
                        End If
                    End If
                End If
                rspurtot1.Filter = ADODB.FilterGroupEnum.adFilterNone

                If rscredittot.State = 1 Then
                    If rscredittot.RecordCount > 0 Then
                        If Not IsDBNull(rscredittot.Fields("credittot").Value) Then
                            cramt1 = cramt1 + Val(rscredittot.Fields("credittot").Value)
                            bal = bal - Val(rscredittot.Fields("credittot").Value)
                            tbamt = tbamt - Val(rscredittot.Fields("credittot").Value)
                        End If
                    End If
                End If
                rscredittot.Filter = ADODB.FilterGroupEnum.adFilterNone

                If rsdebittot.State = 1 Then
                    If rsdebittot.RecordCount > 0 Then
                        If Not IsDBNull(rsdebittot.Fields("credittot").Value) Then
                            ' Debit notes raise the party's debits, even though their total is
                            ' read under the name credittot.
                            dramt1 = dramt1 + Val(rsdebittot.Fields("credittot").Value)
                            bal = bal + Val(rsdebittot.Fields("credittot").Value)
                            tbamt = tbamt + Val(rsdebittot.Fields("credittot").Value)
                        End If
                    End If
                End If
                rsdebittot.Filter = ADODB.FilterGroupEnum.adFilterNone

                If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                ' stype 0 lists every account, 1 only those whose closing balance is above zero,
                ' and 2 only those below zero. An account closing at exactly zero appears only
                ' under 0, and any other stype value lists nothing.
                If stype = 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(col, 0, LTrim(RTrim(Str(rsTrial.Fields("pcode").Value))))
                    myform.MSHFlexGrid1.set_TextMatrix(col, 1, LTrim(RTrim(rsTrial.Fields("pname").Value)))
                    myform.MSHFlexGrid1.set_TextMatrix(col, 2, dstr)
                    ' ToString turns a Null address or city into empty text, so the cell is left
                    ' blank.
                    myform.MSHFlexGrid1.set_TextMatrix(col, 3, rsTrial.Fields("address1").Value.ToString)
                    myform.MSHFlexGrid1.set_TextMatrix(col, 4, rsTrial.Fields("city").Value.ToString)
                    ' Positive balances show as Dr. Zero and negative balances show as Cr with the
                    ' sign removed, so −1250.5 shows "1250.50 Cr." and 0 shows "0.00 Cr.".
                    If opbal > 0 Then
                        ' Example: an opening of 250.5 shows "250.50 Dr."
                        myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opbal), "########0.00") & " Dr.")
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opbal * -1), "########0.00") & " Cr.")
                    End If
                    opentot = opentot + opbal
                    ' Debits and credits always show two decimals, including 0.00 for an account
                    ' with no movement.
                    myform.MSHFlexGrid1.set_TextMatrix(col, 6, Format(dramt1, "########0.00"))
                    ' drtot and crtot add the same figures shown in the row, so the total row
                    ' matches the visible rows.
                    drtot = drtot + dramt1
                    myform.MSHFlexGrid1.set_TextMatrix(col, 7, Format(cramt1, "########0.00"))
                    crtot = crtot + cramt1
                    If bal > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(bal, "########0.00") & " Dr.")
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(bal * -1, "########0.00") & " Cr.")
                    End If
                    cltot = cltot + bal
                    diffamt = 0
                    ' The difference uses only the period debits and credits, not the opening.
                    ' Example: debits of 800 and credits of 1200 put 400.00 in DIFF (Cr). Equal
                    ' amounts leave both difference columns empty.
                    diffamt = dramt1 - cramt1
                    If diffamt > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(col, 9, Format(diffamt, "########0.00"))
                        diffdrtot = diffdrtot + diffamt
                    ElseIf diffamt < 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(col, 10, Format(diffamt * -1, "########0.00"))
                        diffcrtot = diffcrtot + diffamt * -1
                    End If
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    ' ToString turns a DBNull phone into empty text, so the empty-text test is
                    ' what drops missing numbers. A comma follows phone1 and phone2 only when they
                    ' are filled. Example: "111", empty and "333" give "111,333".
                    myform.MSHFlexGrid1.set_TextMatrix(col, 11, IIf(IsDBNull(rsTrial.Fields("phone1").Value.ToString) Or rsTrial.Fields("phone1").Value.ToString = "", "", rsTrial.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsTrial.Fields("phone2").Value.ToString) Or rsTrial.Fields("phone2").Value.ToString = "", "", rsTrial.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsTrial.Fields("phone3").Value.ToString) Or rsTrial.Fields("phone3").Value.ToString = "", "", rsTrial.Fields("phone3").Value.ToString))
                    ' One row is added per written account, which keeps the spare empty row at
                    ' col.
                    myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                    col = col + 1
                ElseIf stype = 1 Then
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    ' Only accounts closing with a Dr balance are written, with the same row
                    ' layout as under stype 0.
                    If bal > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(col, 0, LTrim(RTrim(Str(rsTrial.Fields("pcode").Value))))
                        myform.MSHFlexGrid1.set_TextMatrix(col, 1, LTrim(RTrim(rsTrial.Fields("pname").Value)))
                        myform.MSHFlexGrid1.set_TextMatrix(col, 2, dstr)
                        myform.MSHFlexGrid1.set_TextMatrix(col, 3, rsTrial.Fields("address1").Value.ToString)
                        myform.MSHFlexGrid1.set_TextMatrix(col, 4, rsTrial.Fields("city").Value.ToString)
                        If opbal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opbal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opbal * -1), "########0.00") & " Cr.")
                        End If
                        opentot = opentot + opbal
                        myform.MSHFlexGrid1.set_TextMatrix(col, 6, Format(dramt1, "########0.00"))
                        drtot = drtot + dramt1
                        myform.MSHFlexGrid1.set_TextMatrix(col, 7, Format(cramt1, "########0.00"))
                        crtot = crtot + cramt1
                        If bal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(bal, "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(bal * -1, "########0.00") & " Cr.")
                        End If
                        cltot = cltot + bal
                        diffamt = 0
                        diffamt = dramt1 - cramt1
                        If diffamt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 9, Format(diffamt, "########0.00"))
                            diffdrtot = diffdrtot + diffamt
                        ElseIf diffamt < 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 10, Format(diffamt * -1, "########0.00"))
                            diffcrtot = diffcrtot + diffamt * -1
                        End If
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        myform.MSHFlexGrid1.set_TextMatrix(col, 11, IIf(IsDBNull(rsTrial.Fields("phone1").Value.ToString) Or rsTrial.Fields("phone1").Value.ToString = "", "", rsTrial.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsTrial.Fields("phone2").Value.ToString) Or rsTrial.Fields("phone2").Value.ToString = "", "", rsTrial.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsTrial.Fields("phone3").Value.ToString) Or rsTrial.Fields("phone3").Value.ToString = "", "", rsTrial.Fields("phone3").Value.ToString))
                        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        col = col + 1
                    End If
                ElseIf stype = 2 Then
                    If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    ' Only accounts closing with a Cr balance are written. Unlike the other
                    ' listings, address and city are trimmed here.
                    If bal < 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(col, 0, LTrim(RTrim(Str(rsTrial.Fields("pcode").Value))))
                        myform.MSHFlexGrid1.set_TextMatrix(col, 1, LTrim(RTrim(rsTrial.Fields("pname").Value)))
                        myform.MSHFlexGrid1.set_TextMatrix(col, 2, dstr)
                        myform.MSHFlexGrid1.set_TextMatrix(col, 3, LTrim(RTrim(rsTrial.Fields("address1").Value.ToString)))
                        myform.MSHFlexGrid1.set_TextMatrix(col, 4, LTrim(RTrim(rsTrial.Fields("city").Value.ToString)))
                        If opbal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opbal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opbal * -1), "########0.00") & " Cr.")
                        End If
                        opentot = opentot + opbal
                        myform.MSHFlexGrid1.set_TextMatrix(col, 6, Format(dramt1, "########0.00"))
                        drtot = drtot + dramt1
                        myform.MSHFlexGrid1.set_TextMatrix(col, 7, Format(cramt1, "########0.00"))
                        crtot = crtot + cramt1
                        If bal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(bal, "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(bal * -1, "########0.00") & " Cr.")
                        End If
                        cltot = cltot + bal
                        diffamt = 0
                        diffamt = dramt1 - cramt1
                        If diffamt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 9, Format(diffamt, "########0.00"))
                            diffdrtot = diffdrtot + diffamt
                        ElseIf diffamt < 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(col, 10, Format(diffamt * -1, "########0.00"))
                            diffcrtot = diffcrtot + diffamt * -1
                        End If
                        If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                        myform.MSHFlexGrid1.set_TextMatrix(col, 11, IIf(IsDBNull(rsTrial.Fields("phone1").Value.ToString) Or rsTrial.Fields("phone1").Value.ToString = "", "", rsTrial.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsTrial.Fields("phone2").Value.ToString) Or rsTrial.Fields("phone2").Value.ToString = "", "", rsTrial.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsTrial.Fields("phone3").Value.ToString) Or rsTrial.Fields("phone3").Value.ToString = "", "", rsTrial.Fields("phone3").Value.ToString))
                        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        col = col + 1
                    End If
                End If

                ldat = cdt1
                cK = 0
                ' Moving on within the filtered rsTrial keeps the loop to the current group's
                ' accounts.
                rsTrial.MoveNext()
            Loop

            ' The spare row at the old col is skipped and kept as a separator with a blue cell in
            ' column 0; the totals go into the row after it. Example: the last account went to row
            ' 3, so rows is 5 and col is 4. rows becomes 6 and col becomes 5, row 4 gets the blue
            ' cell and row 5 the totals. rows then becomes 7, and the next group starts at row 6.
            If rsTrial.RecordCount > 0 Then
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                col = col + 1
                ' col is taken from the row count rather than from the increment alone, so it
                ' points at the last row of the grid.
                col = myform.MSHFlexGrid1.rows - 1
                ' The blue cell marks column 0 of the separator row just above the totals; row and
                ' col are moved there because CellBackColor acts on the current cell.
                myform.MSHFlexGrid1.row = col - 1
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
                myform.MSHFlexGrid1.row = col
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                ' The total row is labelled with the report end date, cdt2, in dd/MM/yy form.
                myform.MSHFlexGrid1.set_TextMatrix(col, 1, "As on " & Format(cdt2, "dd/MM/yy"))
                ' Totals follow the same Dr/Cr sign rule as the account rows. The debit and credit
                ' totals are plain sums of the listed rows.
                If opentot > 0 Then
                    ' Example: accounts listed at 500 Dr and 800 Cr give an opening total of −300,
                    ' shown as "300.00 Cr."
                    myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opentot), "########0.00") & " Dr.")
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(col, 5, Format(Val(opentot * -1), "########0.00") & " Cr.")
                End If
                ' The debit and credit totals carry no suffix, matching the account rows.
                myform.MSHFlexGrid1.set_TextMatrix(col, 6, Format(Val(drtot), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(col, 7, Format(Val(crtot), "########0.00"))
                If cltot > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(cltot, "########0.00") & " Dr.")
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(col, 8, Format(cltot * -1, "########0.00") & " Cr.")
                End If
                ' The difference totals are written even when they are zero. An account row, by
                ' contrast, leaves both difference cells empty when its debits equal its credits.
                myform.MSHFlexGrid1.set_TextMatrix(col, 9, Format(diffdrtot, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(col, 10, Format(diffcrtot, "########0.00"))
                ' A row is added after the totals, so the grid again has a spare row at the new
                ' col for the next group header.
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                col = col + 1
            End If

            If JK_Modprogress.JK_ReSetProgressbar("Group Trial Balance Report ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            ' cltot is cleared here as well as at the start of the next group.
            cltot = 0
            ' The group filter is cleared before moving on, so the next group's Filter starts from
            ' the whole account list.
            rsTrial.Filter = ADODB.FilterGroupEnum.adFilterNone
            rsgroup.MoveNext()
        Loop

        If rsmoney1.State = 1 Then
            rsmoney1.Close()
        End If

        ' Each recordset is closed only while open, then released. Testing State first avoids
        ' calling Close on one whose Open failed.
        If Not IsNothing(rsparty) Then
            If rsparty.State = 1 Then
                rsparty.Close()
            End If
            rsparty = Nothing
        End If
        If Not IsNothing(rsloc) Then
            If rsloc.State = 1 Then
                rsloc.Close()
            End If
            rsloc = Nothing
        End If
        If Not IsNothing(rscredittot) Then
            If rscredittot.State = 1 Then
                rscredittot.Close()
            End If
            rscredittot = Nothing
        End If
        If Not IsNothing(rspurtot) Then
            If rspurtot.State = 1 Then
                rspurtot.Close()
            End If
            rspurtot = Nothing
        End If
        If Not IsNothing(rsmtot) Then
            If rsmtot.State = 1 Then
                rsmtot.Close()
            End If
            rsmtot = Nothing
        End If
        If Not IsNothing(rsgroup) Then
            If rsgroup.State = 1 Then
                rsgroup.Close()
            End If
            rsgroup = Nothing
        End If
        If Not IsNothing(rsPurchase) Then
            If rsPurchase.State = 1 Then
                rsPurchase.Close()
            End If
            rsPurchase = Nothing
        End If
        If Not IsNothing(rsPurchase1) Then
            If rsPurchase1.State = 1 Then
                rsPurchase1.Close()
            End If
            rsPurchase1 = Nothing
        End If
        If Not IsNothing(rsdebittot) Then
            If rsdebittot.State = 1 Then
                rsdebittot.Close()
            End If
            rsdebittot = Nothing
        End If
        If Not IsNothing(rspurtot1) Then
            If rspurtot1.State = 1 Then
                rspurtot1.Close()
            End If
            rspurtot1 = Nothing
        End If
        If Not IsNothing(rssaletot2) Then
            If rssaletot2.State = 1 Then
                rssaletot2.Close()
            End If
            rssaletot2 = Nothing
        End If
        If Not IsNothing(rssaletot1) Then
            If rssaletot1.State = 1 Then
                rssaletot1.Close()
            End If
            rssaletot1 = Nothing
        End If
        If Not IsNothing(rssaletot) Then
            If rssaletot.State = 1 Then
                rssaletot.Close()
            End If
            rssaletot = Nothing
        End If
        If Not IsNothing(rsmtot1) Then
            If rsmtot1.State = 1 Then
                rsmtot1.Close()
            End If
            rsmtot1 = Nothing
        End If
        If Not IsNothing(rsSale1) Then
            If rsSale1.State = 1 Then
                rsSale1.Close()
            End If
            rsSale1 = Nothing
        End If
        If Not IsNothing(rsSale) Then
            If rsSale.State = 1 Then
                rsSale.Close()
            End If
            rsSale = Nothing
        End If
        If Not IsNothing(rsTrial) Then
            If rsTrial.State = 1 Then
                rsTrial.Close()
            End If
            rsTrial = Nothing
        End If

        JK_Modprogress.JK_CloseProgressbar()
        ' The log entry records the form title and at most the first 200 characters of the
        ' caption.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        If Not IsNothing(rsgroup) Then
            If rsgroup.State = 1 Then
                rsgroup.Close()
            End If
            rsgroup.Close()
        End If
        rsgroup = Nothing
        ' The first connection is closed only while it is open, and then released.
        If DatGeneral.State = 1 Then
            DatGeneral.Close()
        End If
        DatGeneral = Nothing
        rsSale1 = Nothing
        rsdebittot = Nothing
        rspurtot1 = Nothing
        rssaletot2 = Nothing
        rssaletot1 = Nothing
        rssaletot = Nothing
        rsmtot1 = Nothing
        rsSale = Nothing
        rsPurchase1 = Nothing
        rsPurchase = Nothing
        rsgroup = Nothing
        rsmtot = Nothing
        rspurtot = Nothing
        rscredittot = Nothing
        rsloc = Nothing
        rsparty = Nothing

    End Sub

    ''' <summary>
    ''' Jet date literals are delimited by '#', so a value containing that character is not passed
    ''' on: it returns an empty string, and so does Nothing. Any other value is returned unchanged,
    ''' without checking that it is a date.
    ''' </summary>
    Private Shared Function DateLiteralText(ByVal value As String) As String
        If value Is Nothing OrElse value.IndexOf("#"c) >= 0 Then Return ""
        Return value
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into plain whole numbers for an IN clause. Each item is trimmed
    ''' and must parse as a Long; otherwise the whole result is an empty string. Example: " 12, 5
    ''' ,7" gives "12,5,7", while "12,x" gives "". An empty or Nothing value also gives "", because
    ''' its single empty item does not parse.
    ''' </summary>
    Private Shared Function NumberListText(ByVal value As Object) As String
        ' parts collects each item in normalized form, so the result can be joined with plain
        ' commas.
        Dim parts As New System.Collections.Generic.List(Of String)
        ' Convert.ToString turns Nothing into empty text, and Split never returns an empty array,
        ' so the loop always runs at least once.
        For Each item As String In Convert.ToString(value).Split(","c)
            Dim n As Long
            ' Long.TryParse with its default style allows a leading sign and surrounding white
            ' space, so " -3 " becomes -3. A decimal point or a thousands separator makes the
            ' whole list fail.
            If Not Long.TryParse(item.Trim(), n) Then Return ""
            ' Numbers are written with the invariant culture, so the text Jet receives does not
            ' depend on the user's regional settings.
            parts.Add(n.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        ' Items are joined with a bare comma, so "12, 5" comes back as "12,5".
        Return String.Join(",", parts.ToArray())
    End Function

End Class
