Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills the group ledger grid on myform. Each party's opening is its master opening plus
    ''' every posting before p_Dt1 (RS7). Its period debits and credits come from postings
    ''' between p_Dt1 and p_Dt2 inclusive (RS3). P_TGno is a comma list of group account
    ''' numbers, P_TParty an optional ADO filter expression, and Val(P_TXS) &gt; 0 adds the tax
    ''' account rows. All SQL is in Jet syntax (#date# literals, iif, First).
    ''' </summary>
    Public Sub SK_GroupLedger_NOV2009(ByRef myform As Object, ByRef constring As Object, ByRef p_Dt1 As String, ByRef p_Dt2 As String, ByRef cdt1 As Date, ByRef cdt2 As Date, ByVal P_TGno As String, ByVal P_TParty As String, ByVal P_TXS As Object, ByVal P_Rt1 As Object, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "")
        ' Every runtime error is ignored and execution moves to the next statement. A query
        ' that fails to open leaves its recordset closed, and the grid is built from whatever
        ' did load.
        On Error Resume Next

        Dim conn As New Connection
        conn.Open(constring)
        ' RS1 first reads the company row and then the tax account list. RS3 first reads the
        ' Parameter row and is later reopened with the period postings. RS7 holds the opening
        ' postings. RS3 and RS7 stay open together through the party loop, because each party
        ' needs both its opening rows and its period rows.
        Dim RS1 As New ADODB.Recordset
        Dim RS3 As New ADODB.Recordset
        Dim RS7 As New ADODB.Recordset
        ' sNo1 and A to A10 receive the twelve tax-row queries. A, A4, A5, sNo1, A1 and A2 cover
        ' the opening window, and A3, A7, A6, A8, A9 and A10 cover the period. With one As clause
        ' at the end of the list, every name in it is a String.
        Dim sNo1, A, A1, A2, A3, A4, A5, A6, A7, A8, A9, A10 As String
        ' These four hold ready-made SQL string literals with their quotes, such as 'W-' or '', so
        ' they can be spliced straight into a select list in front of + and a document number.
        Dim PChk, TinChk, SChk, ToutChk As String
        ' These are per-party working values. Mrate ends as the opening balance, MDR and Mcr as
        ' the period debits and credits, and Mp as the closing balance. Mtot is a scratch running
        ' total reused for the opening pass and the period pass.
        Dim Mcr, MDR, Mp, Mrate, Mtot As Double
        ' G1, G2 and G3 collect one group's closing, debit and credit totals over its printed
        ' parties. They are zeroed after that group's total row is written.
        Dim G1, G2, G3 As Double
        ' These count the tax accounts with gsttype 2 and gsttype 0 that carry a positive percent.
        ' The two counts decide which type-0 accounts get a tax column.
        Dim Gst2Count, Gst0Count As Long
        ' MDRQRY becomes the comma-separated list of per-account SUM columns spliced into the
        ' inner select of every tax query. It stays empty when no tax account qualifies, and that
        ' later switches the tax rows off.
        Dim MDRQRY As String = ""
        ' MDRQRY1 becomes a '+' chain over the aliases defined in MDRQRY. It gives the Dramount or
        ' Cramount of every tax row.
        Dim MDRQRY1 As String = ""
        ' year1 takes the company's yearfrom and becomes the first day of the opening tax window.
        Dim year1 As Date
        ' FormMode picks between Show and Hide for myform a few lines below.
        Dim FormMode As Object
        ' Sql holds each query text in turn just before it is handed to a recordset's Open.
        Dim Sql As Object
        ' During the fill loop, Grp holds the current group name, R the index of the grid row
        ' being added, and PName the current party name.
        Dim Grp, R, PName As Object
        ' Sno2 to Sno8, with S1 to S6 below, are scratch slots reused by every document family.
        ' Each family assigns them afresh, and its union string (str, S2, SNO9 and the rest) must
        ' be built before the next family overwrites them. Moving a composition line below the
        ' next family's assignments would splice in another family's blocks.
        Dim sNo2, Sno3, Sno4, Sno5, Sno6, Sno7, Sno8, str As String
        ' str, S2, SNO9, TOUTDB, SNO00 and SNO01 each collect one family's opening blocks. ds
        ' joins them into one opening query and is then rebuilt for the period.
        Dim S1, S2, S3, S4, S5, S6, SNO9, TOUTDB, SNO00, SNO01, ds As String
        ' Tsss, Tssd, Tssdd, TOUTCR, Crdt and Tssdb each hold one family's period blocks:
        ' purchase, transfer in, sale, transfer out, credit note and debit note, in that order.
        Dim Tss, Tsss, Tssd, Tssdd, TOUTCR, Crdt, Tssdb As String

        ' p_Dt1 and p_Dt2 are placed between '#' delimiters in the Jet date literals below, so
        ' any '#' already in them is removed. They are ByRef, so the caller's strings change
        ' too. p_Dt1/p_Dt2 bound the non-tax rows, while cdt1/cdt2 bound the tax rows and the
        ' heading, so both pairs need to name the same range.
        p_Dt1 = Replace(p_Dt1, "#", "")
        ' Apart from losing any '#', p_Dt2 goes into the Jet literal as it is. The caller must
        ' therefore pass text that Jet reads as a date between # marks, and a numeric date there
        ' is read month first.
        p_Dt2 = Replace(p_Dt2, "#", "")
        ' P_TGno is spliced into an IN (...) list below, so it is first cut down to its
        ' numeric items.
        P_TGno = NumericList(P_TGno)

        ' When FormMode is 0, the form is shown while the report is built; any other value keeps
        ' it hidden.
        If FormMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' A .NET Font cannot be changed in place. A new Font is therefore built from the label's
        ' current name and size with the Bold style, and assigned back.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        ' The heading shows cdt1 and cdt2 as dd/MM/yy, not the p_Dt strings used in the
        ' non-tax queries.
        myform.Label3.Text = "Group Account Ledger From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The caption set here is also the first value passed to WriteUserlog at the end.
        myform.Text = "|| Group Account Ledger ||"

        ' The first row of the Parameter table holds the words used to prefix document
        ' numbers. Each word becomes a quoted SQL literal ending in '-', concatenated with '+'
        ' in front of Sno. A null word gives an empty literal, and the number shows bare. The
        ' word goes between quotes as it is, so it must not contain an apostrophe.
        RS3.Open("Select * From Parameter", conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Only the row the recordset opens on is read, because the recordset is never moved. PChk
        ' feeds the period purchase party rows, the period purchase line rows and the A8 tax rows.
        If Not IsDBNull(RS3.Fields("PurchaseReportWord").Value) Then
            PChk = "'" & RS3.Fields("PurchaseReportWord").Value & "-" & "'"
        Else
            PChk = "''"
        End If
        ' TinChk feeds the period transfer-in party rows, the period transfer-in line rows and the
        ' A9 tax rows.
        If Not IsDBNull(RS3.Fields("TinReportWord").Value) Then
            TinChk = "'" & RS3.Fields("TinReportWord").Value & "-" & "'"
        Else
            TinChk = "''"
        End If
        ' SChk feeds the period sale party rows, the period sale line rows and the A3 tax rows.
        If Not IsDBNull(RS3.Fields("SaleReportWord").Value) Then
            SChk = "'" & RS3.Fields("SaleReportWord").Value & "-" & "'"
        Else
            SChk = "''"
        End If
        ' ToutChk feeds the period transfer-out party rows, the period transfer-out line rows and
        ' the A7 tax rows.
        If Not IsDBNull(RS3.Fields("ToutReportWord").Value) Then
            ToutChk = "'" & RS3.Fields("ToutReportWord").Value & "-" & "'"
        Else
            ToutChk = "''"
        End If
        ' RS3 is closed here so that the same object can be reopened later with the period
        ' postings.
        RS3.Close()
        ' The progress display started here is closed by JK_CloseProgressbar, either on the early
        ' return inside the tax block or after the grid is filled.
        JK_ShowProgressbar("Group Account Ledger Report ", "Preparing...", myform, 0, 0, "")

        Sql = "select * from company"
        ' RS1 is replaced by a new Recordset instead of being reopened, so it starts closed with
        ' no Filter left over. The same pattern is repeated before the tax-account query.
        RS1 = Nothing
        RS1 = New ADODB.Recordset
        RS1.Open(Sql, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Only the first company row is read. Its yearfrom becomes the lower bound of the
        ' opening tax window.
        year1 = RS1.Fields("yearfrom").Value
        If RS1.State = 1 Then RS1.Close()
        ' X, lastdate1, lastdate2 and lastdate3 are set only inside the tax block. They are used
        ' only in the Format calls of the tax queries.
        Dim X As Date
        Dim lastdate1 As Date
        Dim lastdate2 As Date
        Dim lastdate3 As Date
        Dim validdt As New Boolean

        ' The tax query strings A to A10 are built only inside this block, and every later use
        ' of them is guarded by the same Val(P_TXS) > 0 test.
        If Val(P_TXS) > 0 Then
            ' X is the copy of yearfrom that becomes the first day of the opening tax window in A,
            ' A4, A5, sNo1, A1 and A2.
            X = year1
            ' Date windows for the tax rows. The opening window runs from the company's
            ' yearfrom (X) to lastdate1, and the period window runs from cdt1 to cdt2.
            ' Normally lastdate1 is the day before cdt1: with yearfrom 01/04 and cdt1 10/05,
            ' opening tax covers 01/04 to 09/05. When yearfrom falls after cdt1,
            ' lastdate1 stays at cdt1. The other opening rows take every date before p_Dt1
            ' with no lower bound, but tax opening rows start at the year start.
            If year1 > cdt1 Then
                validdt = True
                lastdate1 = cdt1
            Else
                ' AddDays returns a new Date, so the result is stored in lastdate1. cdt1 itself, a
                ' ByRef argument, is left unchanged.
                lastdate1 = cdt1.AddDays(-1)
            End If
            ' lastdate2 and lastdate3 are plain copies of cdt1 and cdt2. The period tax queries
            ' put them in Between, so both the first and the last day are included.
            lastdate2 = cdt1
            lastdate3 = cdt2
            ' Both counts start at zero, so they stay zero when the tax account query returns no
            ' rows.
            Gst2Count = 0
            Gst0Count = 0

            ' Lists the tax accounts (party accounttype 20) with their tax plan percent and
            ' structure gsttype. The left joins keep accounts with no taxplan or structure
            ' row, giving null percent and gsttype. The distinct also covers StructureName, so
            ' one account can appear on more than one row.
            Sql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pname"
            RS1 = Nothing
            RS1 = New ADODB.Recordset
            ' A static cursor is used so that RecordCount, both before and under the Filter below,
            ' gives a real count rather than -1.
            RS1.Open(Sql, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' With no tax account at all, none of A to A10 is built and MDRQRY stays empty. That
            ' later sets P_TXS to 0, so no union refers to the missing tax queries.
            If Val(RS1.RecordCount) > 0 Then
                ' With a static cursor, RecordCount honours the Filter. These lines count the
                ' gsttype-2 and gsttype-0 accounts that carry a nonzero percent; a null
                ' percent fails percent>0 and is not counted.
                RS1.Filter = "gsttype=2 and percent>0"
                ' For example, three accounts with gsttype 2 at 9%, gsttype 0 at 18% and gsttype 0
                ' with no plan give Gst2Count 1 and Gst0Count 1. The account with no plan has a
                ' null percent, so it fails percent>0.
                Gst2Count = RS1.RecordCount
                RS1.Filter = FilterGroupEnum.adFilterNone

                RS1.Filter = "gsttype=0 and percent>0"
                Gst0Count = RS1.RecordCount

                RS1.Filter = FilterGroupEnum.adFilterNone

                ' The filter is cleared before MoveFirst, so the loop below sees every account
                ' rather than the last filtered subset.
                RS1.MoveFirst()
                ' p_Party is the column-name form of the account name and Pp_code its numeric
                ' code. Together they name both the source column and the alias.
                Dim p_Party As String
                Dim Pp_code As Long
                ' The loop makes one pass per listed account, in pname order. That order becomes
                ' the order of the columns in MDRQRY and of the terms in MDRQRY1.
                While Not RS1.EOF
                    ' Through ToString, a null pname becomes an empty string, which leaves a
                    ' column name made of the code and '_' alone.
                    p_Party = RS1.Fields("pname").Value.ToString
                    ' The column name drops spaces and turns '.' into '@', because Jet field
                    ' names cannot contain a period. The result has to match the column name
                    ' in the tax posting tables character for character.
                    p_Party = p_Party.Replace(".", "@").Replace(" ", "")
                    ' Val reads the leading number of the code text. A code with no leading digits
                    ' gives 0, and its alias would read [PMS20].
                    Pp_code = Val(RS1.Fields("pcode").Value.ToString)
                    ' The closing bracket in the searched text keeps pcode 15 from matching an
                    ' existing [PMS2150]. The test looks only at MDRQRY, so an account left out on
                    ' one row is tested again on its next row, and a different gsttype there can
                    ' still add it.
                    If InStr(MDRQRY, "[PMS2" & Pp_code & "]") > 0 Then
                        ' MoveNext has to come before Continue While. Continue skips the MoveNext
                        ' at the bottom of the loop, so without this line the same row would be
                        ' read forever.
                        RS1.MoveNext()
                        Continue While
                    End If
                    ' A null gsttype means the left join found no taxplanstructure row for the
                    ' account. That case is handled in the Else part further down.
                    If Not IsDBNull(RS1.Fields("gsttype").Value) Then
                        ' An empty MDRQRY means this is the first column, so no leading comma is
                        ' written.
                        If MDRQRY = "" Then
                            ' Inclusion rule for a tax account that has a gsttype. Types 1 and
                            ' 2 always get a column. Any other type gets one when no type-2
                            ' account carries a percent and at least one type-0 account does,
                            ' or (next test) when it is type 0 with a zero percent. So once a
                            ' type-2 account with a nonzero percent exists, type-0 accounts
                            ' with a nonzero percent get no column.
                            If RS1.Fields("gsttype").Value = 2 Or RS1.Fields("gsttype").Value = 1 Or (Gst2Count = 0 And Gst0Count >= 1) Then
                                ' Each tax account becomes one summed column of the tax
                                ' posting rows, named pcode_name and exposed as PMS2 plus the
                                ' pcode. For example, pcode 15 named "S.G.S.T 9" reads
                                ' [15_S@G@S@T9] and becomes [PMS215]. The SUM is wrapped in
                                ' iif because SUM over no matching rows gives null. The same
                                ' list is spliced into all twelve tax queries below, so the
                                ' bracketed name has to exist as a column in each of them.
                                MDRQRY = "iif(SUM([" & Pp_code & "_" & p_Party & "]) is null,0,SUM([" & Pp_code & "_" & p_Party & "]))" & " as [PMS2" & Pp_code & "]"
                            Else
                                ' Val on the ToString copies turns a null percent (no taxplan
                                ' row through the left join) into 0. A type-0 account with no
                                ' tax plan therefore counts as zero percent and is included.
                                If Val(RS1.Fields("gsttype").Value.ToString) = 0 And Val(RS1.Fields("percent").Value.ToString) = 0 Then
                                    ' This is the same text as the first-column case above. It is
                                    ' taken only for a type-0 account whose percent is zero or
                                    ' missing, because Val of any other gsttype is not 0.
                                    MDRQRY = "iif(SUM([" & Pp_code & "_" & p_Party & "]) is null,0,SUM([" & Pp_code & "_" & p_Party & "]))" & " as [PMS2" & Pp_code & "]"
                                End If
                            End If
                        Else
                            ' Later columns go through the same tests and get a leading comma,
                            ' which keeps MDRQRY a valid select list.
                            If RS1.Fields("gsttype").Value = 2 Or RS1.Fields("gsttype").Value = 1 Or (Gst2Count = 0 And Gst0Count >= 1) Then
                                MDRQRY = MDRQRY & ",iif(SUM([" & Pp_code & "_" & p_Party & "]) is null,0,SUM([" & Pp_code & "_" & p_Party & "]))" & " as [PMS2" & Pp_code & "]"
                            Else
                                ' For example, with Gst2Count 1, a type-0 account at 18% fails
                                ' both tests here and gets no column. A type-0 account with no
                                ' plan passes, because Val of its empty percent text is 0.
                                If Val(RS1.Fields("gsttype").Value.ToString) = 0 And Val(RS1.Fields("percent").Value.ToString) = 0 Then
                                    MDRQRY = MDRQRY & ",iif(SUM([" & Pp_code & "_" & p_Party & "]) is null,0,SUM([" & Pp_code & "_" & p_Party & "]))" & " as [PMS2" & Pp_code & "]"
                                End If
                            End If
                        End If
                        ' MDRQRY1 is handled apart from MDRQRY but under the same tests, so its
                        ' terms stay in step with the aliases. An empty MDRQRY1 means no leading
                        ' '+' is written.
                        If MDRQRY1 = "" Then
                            If RS1.Fields("gsttype").Value = 2 Or RS1.Fields("gsttype").Value = 1 Or (Gst2Count = 0 And Gst0Count >= 1) Then
                                ' MDRQRY1 adds the aliases defined in MDRQRY with '+', giving
                                ' the tax total of one document line. Each term is
                                ' null-guarded because in Jet a single null term makes the
                                ' whole sum null, which would blank the line's tax amount.
                                ' This list is built under exactly the same tests as MDRQRY,
                                ' so every alias it names is defined there. Any new inclusion
                                ' rule has to go into both lists together.
                                MDRQRY1 = "iif(SUM([PMS2" & Pp_code & "]) is null,0,SUM([PMS2" & Pp_code & "]))"
                            Else
                                If Val(RS1.Fields("gsttype").Value.ToString) = 0 And Val(RS1.Fields("percent").Value.ToString) = 0 Then
                                    MDRQRY1 = "iif(SUM([PMS2" & Pp_code & "]) is null,0,SUM([PMS2" & Pp_code & "]))"
                                End If
                            End If
                        Else
                            ' Later terms are joined with '+'. For pcodes 15 and 16 the result
                            ' reads iif(SUM([PMS215]) is null,0,SUM([PMS215]))+iif(SUM([PMS216])
                            ' is null,0,SUM([PMS216])).
                            If RS1.Fields("gsttype").Value = 2 Or RS1.Fields("gsttype").Value = 1 Or (Gst2Count = 0 And Gst0Count >= 1) Then
                                MDRQRY1 = MDRQRY1 & "+" & "iif(SUM([PMS2" & Pp_code & "]) is null,0,SUM([PMS2" & Pp_code & "]))"
                            Else
                                If Val(RS1.Fields("gsttype").Value.ToString) = 0 And Val(RS1.Fields("percent").Value.ToString) = 0 Then
                                    MDRQRY1 = MDRQRY1 & "+" & "iif(SUM([PMS2" & Pp_code & "]) is null,0,SUM([PMS2" & Pp_code & "]))"
                                End If
                            End If
                        End If
                    Else
                        ' An account with no structure row (gsttype null through the left
                        ' join) always gets a column, whatever the counts.
                        If MDRQRY = "" Then
                            ' Unlike the typed branch, no count test applies here, so every
                            ' account without a structure row adds its column.
                            MDRQRY = "iif(SUM([" & Pp_code & "_" & p_Party & "]) is null,0,SUM([" & Pp_code & "_" & p_Party & "]))" & " as [PMS2" & Pp_code & "]"
                        Else
                            MDRQRY = MDRQRY & ",iif(SUM([" & Pp_code & "_" & p_Party & "]) is null,0,SUM([" & Pp_code & "_" & p_Party & "]))" & " as [PMS2" & Pp_code & "]"
                        End If
                        ' The matching MDRQRY1 term is added in the same pass, so the alias and
                        ' its sum stay paired.
                        If MDRQRY1 = "" Then
                            MDRQRY1 = "iif(SUM([PMS2" & Pp_code & "]) is null,0,SUM([PMS2" & Pp_code & "]))"
                        Else
                            MDRQRY1 = MDRQRY1 & "+" & "iif(SUM([PMS2" & Pp_code & "]) is null,0,SUM([PMS2" & Pp_code & "]))"
                        End If
                    End If

                    ' This is the loop's only advance for accounts that are not skipped as
                    ' duplicates.
                    RS1.MoveNext()
                End While
                ' The tax account list is not needed once both strings are built.
                If RS1.State = 1 Then RS1.Close()
                ' A True result from JK_ReSetProgressbar ends the report here, before the grid
                ' is filled.
                If JK_ReSetProgressbar("Group Account Ledger Report ", "Preparing...", 0, 0, "", -1) = True Then
                    ' On this early return the connection is closed and the progress display is
                    ' removed. The grid has not yet been cleared, so it keeps whatever it showed
                    ' before, while the form heading is already updated.
                    If conn.State = 1 Then conn.Close()
                    JK_CloseProgressbar()
                    Return
                End If
                ' All twelve tax queries share one shape. An inner query (mrsql3) lists document
                ' lines with their summed tax columns, and it is left-joined to mrsql4, the tax
                ' plans of one applicablefor value with their account name and group. Dates are
                ' written with "MM\/dd\/yyyy", where the backslash makes '/' a literal slash
                ' rather than the locale date separator, so Jet always receives month/day/year.
                A = ""

                ' Opening sales tax, used only when P_TXS > 0. The inner query gives one row
                ' per sale line, with its tax columns summed from Sale_TaxAc. The join to
                ' SALEDETAIL compares prodpos with nulls turned into 0, because null = null is
                ' not true in SQL and lines with no position would otherwise lose their tax
                ' rows. The outer query matches the line's tax plan name (TAXPER) to
                ' mrsql4.taxname and credits the summed tax to the tax account of that plan,
                ' one row per document and account. On the sale side the tax plans with
                ' applicablefor=1 are used; on the purchase side, applicablefor=2.
                A = "Select '0' As Type,'' As Description, Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , '0' As Dramount,(" & MDRQRY1 & ") As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype,sale.invno, sale.invdate,sale.invno as sno, sale.invdate as sdate,sale.seriesname,sale.csno , sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],SALE.Remarks as Narration,SALE.Paid, " & MDRQRY & " " & _
                    "from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" & _
                    "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where sale.invdate between #" & Format(X, "MM\/dd\/yyyy") & "# and #" & Format(lastdate1, "MM\/dd\/yyyy") & "#  " & _
                    "group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, " & _
                    "sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " & _
                    "product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, " & _
                    "saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate,SALE.Remarks,SALE.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A4 pairs TRANSFEROUT with TOUT_TaxAc on invno, and with TRANSFEROUTDETAIL by
                ' invoice, product, batch and null-safe position. This is the same pairing A makes
                ' between sale, Sale_TaxAc and SALEDETAIL. Its window also runs from X to
                ' lastdate1 on invdate.
                A4 = ""

                ' Opening transfer-out tax: built like sales, on the credit side, posted
                ' transfers only.
                A4 = "Select '0' As Type,'' As Description, Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , '0' As Dramount,(" & MDRQRY1 & ") As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype,TRANSFEROUT.invno, TRANSFEROUT.invdate,TRANSFEROUT.invno as sno, TRANSFEROUT.invdate as sdate,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],TRANSFEROUT.Remarks as Narration,TRANSFEROUT.Paid, " & MDRQRY & " " & _
                    "from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )" & _
                    "left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(X, "MM\/dd\/yyyy") & "# and #" & Format(lastdate1, "MM\/dd\/yyyy") & "#  " & _
                    "group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, " & _
                    "TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, " & _
                    "product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, " & _
                    "TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate,TRANSFEROUT.Remarks,TRANSFEROUT.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A5 reads the tax per line from Credit_TaxAc, keyed by Credit.Creditno, with
                ' CreditDETAIL matched on CreditNO. It uses the sale-side plans (applicablefor=1)
                ' even though the amount goes to the debit side.
                A5 = ""

                ' Opening credit-note tax, debited; the tax plan name comes from
                ' creditdetail.taxtype. The sale join accepts the return invoice number either
                ' whole or from its sixth character on, so "ABCDE123" also matches "123".
                A5 = "Select '0' As Type,'' As Description, Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , (" & MDRQRY1 & ") As Dramount,'0' As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype, Credit.creditno as invno,Credit.creditdate as invdate, Credit.creditno as sno,Credit.creditdate as sdate,'' as seriesname,credit.csno , Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt],Credit.Remarks as Narration,Credit.Paid, " & MDRQRY & " " & _
                    "from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
                    "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno " & _
                    "where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(X, "MM\/dd\/yyyy") & "# and #" & Format(lastdate1, "MM\/dd\/yyyy") & "#  " & _
                    "group by Credit.creditno,Credit.csno ,Credit.creditdate, " & _
                    "Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, " & _
                    "Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, " & _
                    "Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1,Credit.Remarks,Credit.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' sNo1 keys pur_TaxAc and purchaseDETAIL by purchase.sno, not by the supplier's
                ' invno. It also takes its Sno from purchase.sno, so opening purchase tax rows
                ' carry the same number as the opening purchase rows.
                sNo1 = ""
                ' Opening purchase tax: debited, dated by sdate, using tax plans with
                ' applicablefor=2.
                sNo1 = "Select '0' As Type,'' As Description, Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , (" & MDRQRY1 & ") As Dramount,'0' As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype,purchase.invno As Invno, purchase.invdate As Invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],Purchase.Remarks as Narration,Purchase.Paid, " & MDRQRY & " " & _
                    "from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )" & _
                    "left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where purchase.sdate between #" & Format(X, "MM\/dd\/yyyy") & "# and #" & Format(lastdate1, "MM\/dd\/yyyy") & "#  " & _
                    "group by purchase.invno, purchase.invdate ,purchase.sno,purchase.sdate,purchase.autoinc, " & _
                    "purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, " & _
                    "purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, " & _
                    "purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate,Purchase.Remarks,Purchase.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A1 follows sNo1 with TRANSFERIN, TIN_TaxAc and TRANSFERINDETAIL, all keyed by
                ' TRANSFERIN.sno, and with the purchase-side plans (applicablefor=2).
                A1 = ""

                ' Opening transfer-in tax: debited, posted transfers only, dated by sdate.
                A1 = "Select '0' As Type,'' As Description, Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , (" & MDRQRY1 & ") As Dramount,'0' As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype,TRANSFERIN.invno As Invno, TRANSFERIN.invdate As Invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],TRANSFERIN.Remarks as Narration,TRANSFERIN.Paid, " & MDRQRY & " " & _
                    "from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )" & _
                    "left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(X, "MM\/dd\/yyyy") & "# and #" & Format(lastdate1, "MM\/dd\/yyyy") & "#  " & _
                    "group by TRANSFERIN.invno, TRANSFERIN.invdate ,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, " & _
                    "TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, " & _
                    "TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, " & _
                    "TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate,TRANSFERIN.Remarks,TRANSFERIN.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A2 reads Debit_TaxAc keyed by Debit.Creditno and uses the purchase-side plans
                ' (applicablefor=2). Its amount goes to the credit side, the opposite of A5.
                A2 = ""

                ' Opening debit-note tax, credited. The purchase join compares invoice number
                ' and date joined into one string on both sides.
                A2 = "Select '0' As Type,'' As Description, Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , '0' As Dramount,(" & MDRQRY1 & ") As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt],Debit.Remarks as Narration,Debit.Paid, " & MDRQRY & " " & _
                    "from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )" & _
                    "left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno " & _
                    "where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(X, "MM\/dd\/yyyy") & "# and #" & Format(lastdate1, "MM\/dd\/yyyy") & "#  " & _
                    "group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, " & _
                    "Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , " & _
                    "Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1,Debit.Remarks,Debit.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A3's window runs from lastdate2 to lastdate3, that is from cdt1 to cdt2 with
                ' both days included. The opening sale tax in A stops at lastdate1.
                A3 = ""
                ' Period sales tax, Type '1'. Sno is SChk plus the invoice number (sno2),
                ' matching the prefix on the period sale party rows, and the outer grouping is
                ' by sno2.
                A3 = "Select '1' As Type,'BY SALES A/C' As Description,sno2 as Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , '0' As Dramount,(" & MDRQRY1 & ") As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate," & SChk & " + sale.invno as sno2, sale.invdate as sdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],SALE.Remarks as Narration,SALE.Paid, " & MDRQRY & " " & _
                    "from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" & _
                    "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where sale.invdate between #" & Format(lastdate2, "MM\/dd\/yyyy") & "# and #" & Format(lastdate3, "MM\/dd\/yyyy") & "#  " & _
                    "group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, " & _
                    "sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " & _
                    "product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, " & _
                    "saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate,SALE.Remarks,SALE.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno2,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A7 mirrors A3 for posted transfers out. It uses ToutChk in place of SChk and
                ' keeps the 'BY SALES A/C' description.
                A7 = ""
                ' Period transfer-out tax, prefixed with ToutChk and credited.
                A7 = "Select '1' As Type,'BY SALES A/C' As Description,sno2 as Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , '0' As Dramount,(" & MDRQRY1 & ") As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate," & ToutChk & " + TRANSFEROUT.invno as sno2, TRANSFEROUT.invdate as sdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],TRANSFEROUT.Remarks as Narration,TRANSFEROUT.Paid, " & MDRQRY & " " & _
                    "from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )" & _
                    "left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(lastdate2, "MM\/dd\/yyyy") & "# and #" & Format(lastdate3, "MM\/dd\/yyyy") & "#  " & _
                    "group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, " & _
                    "TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, " & _
                    "product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, " & _
                    "TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate,TRANSFEROUT.Remarks,TRANSFEROUT.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno2,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A6's Sno is 'CDT-' plus creditno, built inside the inner query as sno2. The
                ' period credit-note party rows and these tax rows therefore share one number
                ' form.
                A6 = ""
                ' Period credit-note tax, prefixed 'CDT-' and debited.
                A6 = "Select '1' As Type,'BY CREDIT A/C' As Description,sno2 as Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , (" & MDRQRY1 & ") As Dramount,'0' As Cramount, Narration,Paid  from(  " & "Select distinct 'P' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, 'CDT-' + Credit.creditno as sno2,Credit.creditdate as sdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt],Credit.Remarks as Narration,Credit.Paid, " & MDRQRY & " " & _
                    "from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
                    "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno " & _
                    "where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(lastdate2, "MM\/dd\/yyyy") & "# and #" & Format(lastdate3, "MM\/dd\/yyyy") & "#  " & _
                    "group by Credit.creditno,Credit.csno ,Credit.creditdate, " & _
                    "Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, " & _
                    "Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, " & _
                    "Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1,Credit.Remarks,Credit.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno2,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A8 builds sno2 as PChk plus purchase.sno over the sdate window from cdt1 to
                ' cdt2. This matches the numbering of the period purchase party rows and line
                ' rows.
                A8 = ""
                ' Period purchase tax, prefixed with PChk and debited.
                A8 = "Select '1' As Type,'BY PURCHASE A/C' As Description,sno2 as Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , (" & MDRQRY1 & ") As Dramount,'0' As Cramount, Narration,Paid  from(  " & "Select distinct 'P' as doctype,purchase.invno,purchase.invdate," & PChk & " + purchase.sno as sno2,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],purchase.Remarks as Narration,purchase.Paid, " & MDRQRY & " " & _
                    "from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )" & _
                    "left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where purchase.sdate between #" & Format(lastdate2, "MM\/dd\/yyyy") & "# and #" & Format(lastdate3, "MM\/dd\/yyyy") & "#  " & _
                    "group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, " & _
                    "purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, " & _
                    "purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, " & _
                    "purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate,Purchase.Remarks,Purchase.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno2,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A9 follows A8 for posted transfers in. It is prefixed with TinChk and described
                ' as 'BY PURCHASE A/C'.
                A9 = ""
                ' Period transfer-in tax, prefixed with TinChk and debited.
                A9 = "Select '1' As Type,'BY PURCHASE A/C' As Description,sno2 as Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , (" & MDRQRY1 & ") As Dramount,'0' As Cramount, Narration,Paid  from(  " & "Select distinct 'P' as doctype,TRANSFERIN.invno,TRANSFERIN.invdate," & TinChk & " + TRANSFERIN.sno as sno2,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt],TRANSFERIN.Remarks as Narration,TRANSFERIN.Paid, " & MDRQRY & " " & _
                    "from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )" & _
                    "left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno " & _
                    "where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(lastdate2, "MM\/dd\/yyyy") & "# and #" & Format(lastdate3, "MM\/dd\/yyyy") & "#  " & _
                    "group by TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, " & _
                    "TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, " & _
                    "TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, " & _
                    "TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate,TRANSFERIN.Remarks,TRANSFERIN.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno2,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "

                ' A10 applies the purchase-side plans (applicablefor=2) to posted debit notes
                ' numbered 'DBT-' plus creditno, and credits the tax.
                A10 = ""
                ' Period debit-note tax, prefixed 'DBT-' and credited.
                A10 = "Select '1' As Type,'BY DEBIT A/C' As Description,sno2 as Sno,Sdate, Invno, Invdate,mrsql4.txname As Party,'' as City,''As HQr,mrsql4.grp , '0' As Dramount,(" & MDRQRY1 & ") As Cramount, Narration,Paid  from(  " & "Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, 'DBT-' + Debit.creditno as sno2,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt],Debit.Remarks as Narration,Debit.Paid, " & MDRQRY & " " & _
                    "from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )" & _
                    "left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno " & _
                    "where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(lastdate2, "MM\/dd\/yyyy") & "# and #" & Format(lastdate3, "MM\/dd\/yyyy") & "#  " & _
                    "group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, " & _
                    "Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, " & _
                    "Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , " & _
                    "Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1,Debit.Remarks,Debit.Paid" & _
                    " ) As mrsql3 left join " & _
                    "(Select tx as txname,taxname,Grp,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE,groupaccount.groupname As Grp from ((  taxplan inner join party On taxplan.account=party.pcode)LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by tx,Grp,taxname,account) As mrsql4 " & _
                    "On mrsql3.taxper=mrsql4.taxname" & _
                    " group by Sno2,Sdate, Invno, Invdate,mrsql4.txname,mrsql4.grp,Narration,Paid "
            End If
            ' With no tax column at all, P_TXS is set to 0, so no later union splices in a tax
            ' query whose sum expression would be empty. P_TXS is ByVal, so the caller's value is
            ' untouched.
            If MDRQRY = "" Then P_TXS = 0
        End If
        ' RS3 is made sure to be closed before the grid is built. It is reopened later with the
        ' period set.
        If RS3.State = 1 Then RS3.Close()

        With myform
            ' Clear empties the cells, and the next line resets the row count.
            .MSHFlexGrid1.Clear()
            ' The grid restarts with a header row and one blank row. Rows are appended at
            ' .Rows, so the first group heading lands on row 2.
            .MSHFlexGrid1.Rows = 2
            ' There are seven columns, indexed 0 to 6: description, city, head quarter, opening,
            ' debit, credit and closing.
            .MSHFlexGrid1.set_Cols(7)
            ' Row 0 carries the header texts. It stays fixed because FixedRows is set to 1 at the
            ' end.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "DESCRIPTION")
            ' The description column is 4000 twips wide against 2000 for the others, so that group
            ' names and party names fit.
            .MSHFlexGrid1.set_ColWidth(0, 4000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            ' ColAlignmentFixed sets the header cell's alignment apart from that of the body
            ' cells.
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ' CITY shows the party master's City for each printed party. Group heading rows and
            ' total rows leave it blank.
            .MSHFlexGrid1.set_TextMatrix(0, 1, "CITY")
            .MSHFlexGrid1.set_ColWidth(1, 2000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            ' HEAD QTR shows the district name reached through Party.Partydistrict.
            .MSHFlexGrid1.set_TextMatrix(0, 2, "HEAD QTR")
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            ' OPENING holds Mrate with a DR or CR suffix. The group total row leaves it blank.
            .MSHFlexGrid1.set_TextMatrix(0, 3, "OPENING")
            .MSHFlexGrid1.set_ColWidth(3, 2000)
            ' Alignment 7 right-aligns the amount columns and 1 left-aligns text; widths are
            ' in twips.
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            ' The amount headers stay left-aligned while the values under them are right-aligned.
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            ' DEBIT shows the sum of the party's period Dramount values.
            .MSHFlexGrid1.set_TextMatrix(0, 4, "DEBIT")
            .MSHFlexGrid1.set_ColWidth(4, 2000)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

            ' CREDIT shows the sum of the party's period Cramount values.
            .MSHFlexGrid1.set_TextMatrix(0, 5, "CREDIT")
            .MSHFlexGrid1.set_ColWidth(5, 2000)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

            ' CLOSING shows opening plus debits less credits, with DR or CR.
            .MSHFlexGrid1.set_TextMatrix(0, 6, "CLOSING")
            .MSHFlexGrid1.set_ColWidth(6, 2000)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            ' Every block in both unions returns these fourteen columns in this order: Type,
            ' Description, Sno, Sdate, Invno, Invdate, Party, City, HQr, Grp, Dramount,
            ' Cramount, Narration, Paid. A UNION needs equal column counts and matches columns
            ' by position. This block gives each party's master opening (dropening as debit,
            ' cropening as credit) with no date limit, so it is always part of the opening
            ' set.
            sNo2 = "SELECT '0' As Type,'' As Description, '0' As Sno, Party.Cdate As Sdate, '' As Invno, '' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, Party.dropening As Dramount,Party.cropening As Cramount,'' As Narration,'0' As Paid FROM (party LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno"

            ' Opening purchases are dated by the entry date sdate (before p_Dt1), and the
            ' supplier is credited the gross. Purchase and sale blocks have no
            ' postinginaccount test; transfers and notes do.
            Sno3 = "SELECT '0' As Type,'' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,purchase.gross As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate < #" & p_Dt1 & "#"

            ' Freight on a purchase: a positive amount is debited to FREIGHT A/C, and a
            ' negative one is credited with the sign flipped (−40 gives Cr 40). Rows with zero
            ' freight are left out.
            Sno4 = "SELECT '0' As Type,'' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(purchase.Frieght>0,purchase.Frieght,0) As Dramount,iif(purchase.Frieght<0,(0-purchase.Frieght),0) As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate < #" & p_Dt1 & "# And purchase.Frieght <> (0)"

            ' Rounded off on a purchase: positive is debited, negative is credited as a
            ' positive amount.
            Sno5 = "SELECT '0' As Type,'' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(purchase.Roundedoff>0,purchase.Roundedoff,0) As Dramount,iif(purchase.Roundedoff<0,(0-purchase.Roundedoff),0) As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate < #" & p_Dt1 & "# And purchase.Roundedoff <> (0)"

            ' Cash discount on a purchase runs the other way: positive is credited to DISCOUNT
            ' A/C, negative is debited.
            Sno6 = "SELECT '0' As Type,'' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(purchase.cashdiscountamount<0,(0-purchase.cashdiscountamount),0) As Dramount,iif(purchase.cashdiscountamount>0,purchase.cashdiscountamount,0) As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate < #" & p_Dt1 & "# And purchase.cashdiscountamount <> (0)"

            ' Line values (total − discountamount) are debited to the account named by the
            ' line's tax plan (taxplan.taxplanaccount), not to the supplier. productpos is in
            ' the distinct, so two identical lines at different positions are both kept while
            ' repeated join rows collapse. The outer query then sums them per document and
            ' account. A line whose tax plan matches no taxplan row gets a null Party and is
            ' never picked up by the party-name filter.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '0' As Type,'' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, (purchasedetail.total - purchasedetail.discountamount) As Dramount2,'0' As Cramount2,Purchase.Remarks As Narration,Purchase.Paid As Paid,purchasedetail.productpos FROM ((((purchase LEFT JOIN Purchasedetail On Purchase.Sno = Purchasedetail.Sno) LEFT JOIN Taxplan On Purchasedetail.Taxper = Taxplan.Taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate < #" & p_Dt1 & "#) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "

            ' With P_TXS, the opening purchase tax rows (sNo1) join this block; their fourteen
            ' columns line up with the others.
            If Val(P_TXS) > 0 Then
                ' Sno8 is the slot for the family's tax query. It is set only on this branch, and
                ' the Else branch leaves it out of the union.
                Sno8 = sNo1
                ' Within a family the blocks are joined with UNION ALL. De-duplication happens
                ' only where the families meet in ds.
                str = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                str = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If

            ' Transfers in mirror purchases (party credited the gross, lines debited) but
            ' count only rows with postinginaccount true.
            Sno3 = "SELECT '0' As Type,'' As Description,Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,Transferin.gross As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.postinginaccount = true"

            ' Transfer-in freight takes the purchase signs: a positive amount is debited to
            ' FREIGHT A/C and a negative one is credited.
            Sno4 = "SELECT '0' As Type,'' As Description,Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(Transferin.Frieght>0,Transferin.Frieght,0) As Dramount,iif(Transferin.Frieght<0,(0-Transferin.Frieght),0) As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.Frieght <> (0) And Transferin.postinginaccount = true"

            ' Transfer-in rounded off also follows the purchase signs: positive is debited and
            ' negative is credited.
            Sno5 = "SELECT '0' As Type,'' As Description,Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(Transferin.Roundedoff>0,Transferin.Roundedoff,0) As Dramount,iif(Transferin.Roundedoff<0,(0-Transferin.Roundedoff),0) As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.Roundedoff <> (0) And Transferin.postinginaccount = true"

            ' Transfer-in cash discount follows the purchase side: positive is credited to
            ' DISCOUNT A/C and negative is debited.
            Sno6 = "SELECT '0' As Type,'' As Description,Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(Transferin.cashdiscountamount<0,(0-Transferin.cashdiscountamount),0) As Dramount,iif(Transferin.cashdiscountamount>0,Transferin.cashdiscountamount,0) As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.cashdiscountamount <> (0) And Transferin.postinginaccount = true"

            ' Transfer-in lines are debited to their tax plan's account and summed per document
            ' and account, as for purchases.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '0' As Type,'' As Description, Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, (Transferindetail.total - Transferindetail.discountamount) As Dramount2,'0' As Cramount2,Transferin.Remarks As Narration,Transferin.Paid As Paid,Transferindetail.productpos FROM ((((Transferin LEFT JOIN Transferindetail On Transferin.Sno = Transferindetail.Sno) LEFT JOIN Taxplan On Transferindetail.Taxper = Taxplan.Taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "

            If Val(P_TXS) > 0 Then
                ' A1 supplies the opening transfer-in tax rows.
                Sno8 = A1
                S2 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                S2 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If

            ' Opening sales are dated by invdate, and the customer is debited the gross. Sno
            ' holds the invoice number; Invno and Invdate are left blank.
            Sno3 = "SELECT '0' As Type,'' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, sale.gross As Dramount,'0' As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate < #" & p_Dt1 & "#"

            ' Sale freight is the mirror of purchase freight: positive is credited, negative
            ' is debited.
            Sno4 = "SELECT '0' As Type,'' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(sale.frieght<0,(0-sale.frieght),0) As Dramount,iif(sale.frieght>0,sale.frieght,0) As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate < #" & p_Dt1 & "# And sale.frieght <> (0)"

            ' Sale rounded off: positive is credited, negative is debited.
            Sno5 = "SELECT '0' As Type,'' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(sale.Roundedoff<0,(0-sale.Roundedoff),0) As Dramount,iif(sale.Roundedoff>0,sale.Roundedoff,0) As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate < #" & p_Dt1 & "# And sale.Roundedoff <> (0)"

            ' Sale cash discount: positive is debited to DISCOUNT A/C, negative is credited.
            Sno6 = "SELECT '0' As Type,'' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(sale.cashdiscount>0,sale.cashdiscount,0) As Dramount,iif(sale.cashdiscount<0,(0-sale.cashdiscount),0) As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate < #" & p_Dt1 & "# And sale.cashdiscount <> (0)"

            ' Sale line values (amount − discount) are credited to the tax plan's account,
            ' using the same distinct-then-sum pattern as purchases.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '0' As Type,'' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount2,(Saledetail.amount - Saledetail.discount) As Cramount2, sale.remarks As Narration,Sale.Paid As Paid,Saledetail.productpos FROM ((((sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.invno) LEFT JOIN Taxplan On Saledetail.taxper = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate < #" & p_Dt1 & "#) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "

            ' A, the opening sales tax query, is added as the sixth block of the sale family.
            If Val(P_TXS) > 0 Then
                Sno8 = A
                SNO9 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                SNO9 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If

            ' Transfers out mirror sales (party debited the gross, lines credited) and count
            ' only posted rows.
            S3 = "SELECT '0' As Type,'' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, TransferOut.gross As Dramount,'0' As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate < #" & p_Dt1 & "# And Transferout.postinginaccount = true"

            ' Transfer-out freight follows the sale signs: positive is credited and negative is
            ' debited.
            S4 = "SELECT '0' As Type,'' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(TransferOut.frieght<0,(0-TransferOut.frieght),0) As Dramount,iif(TransferOut.frieght>0,TransferOut.frieght,0) As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate < #" & p_Dt1 & "# And TransferOut.frieght <> (0) And Transferout.postinginaccount = true"

            ' Transfer-out rounded off follows the sale signs.
            S5 = "SELECT '0' As Type,'' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(TransferOut.Roundedoff<0,(0-TransferOut.Roundedoff),0) As Dramount,iif(TransferOut.Roundedoff>0,TransferOut.Roundedoff,0) As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate < #" & p_Dt1 & "# And TransferOut.Roundedoff <> (0) And Transferout.postinginaccount = true"

            ' Transfer-out cash discount follows the sale signs: positive is debited to DISCOUNT
            ' A/C and negative is credited.
            S6 = "SELECT '0' As Type,'' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(TransferOut.cashdiscount>0,TransferOut.cashdiscount,0) As Dramount,iif(TransferOut.cashdiscount<0,(0-TransferOut.cashdiscount),0) As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate < #" & p_Dt1 & "# And TransferOut.cashdiscount <> (0) And Transferout.postinginaccount = true"

            ' S1 holds the transfer-out line block, credited per tax plan account. It is placed
            ' after S3 to S6 in TOUTDB.
            S1 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '0' As Type,'' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount2,(TransferOutdetail.amount - Transferoutdetail.discount) As Cramount2, TransferOut.remarks As Narration,TransferOut.Paid As Paid,TransferOutdetail.productpos FROM ((((TransferOut LEFT JOIN TransferOutdetail On TransferOut.Invno = TransferOutdetail.invno) LEFT JOIN Taxplan On TransferOutdetail.taxper = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate < #" & p_Dt1 & "# And Transferout.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "

            If Val(P_TXS) > 0 Then
                ' A4 supplies the opening transfer-out tax rows.
                Sno8 = A4
                TOUTDB = "" & S3 & " UNION ALL " & S4 & " UNION ALL " & S5 & " UNION ALL " & S6 & " UNION ALL " & S1 & " UNION ALL " & Sno8 & ""
            Else
                TOUTDB = "" & S3 & " UNION ALL " & S4 & " UNION ALL " & S5 & " UNION ALL " & S6 & " UNION ALL " & S1 & ""
            End If

            ' Credit notes: the party is credited the gross. Freight, rounded off and discount
            ' take the purchase-side signs. Lines are debited to the tax plan's account found
            ' through taxtype. Only posted notes count.
            Sno3 = "SELECT '0' As Type,'' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,credit.gross As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate < #" & p_Dt1 & "# And Credit.postinginaccount = true"

            ' Credit-note freight is read from credit.freight, spelled differently from Frieght on
            ' purchases. Positive is debited and negative is credited.
            Sno4 = "SELECT '0' As Type,'' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(credit.freight>0,credit.freight,0) As Dramount,iif(credit.freight<0,(0-credit.freight),0) As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate < #" & p_Dt1 & "# And credit.freight <> (0) And Credit.postinginaccount = true"

            ' Credit-note rounded off: positive is debited and negative is credited.
            Sno5 = "SELECT '0' As Type,'' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(credit.roundedoff>0,credit.roundedoff,0) As Dramount,iif(credit.roundedoff<0,(0-credit.roundedoff),0) As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate < #" & p_Dt1 & "# And credit.roundedoff <> (0) And Credit.postinginaccount = true"

            ' Credit-note discount is read from cashdiscountamt. Positive is credited and negative
            ' is debited.
            Sno6 = "SELECT '0' As Type,'' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(credit.cashdiscountamt<0,(0-credit.cashdiscountamt),0) As Dramount,iif(credit.cashdiscountamt>0,credit.cashdiscountamt,0) As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate < #" & p_Dt1 & "# And credit.cashdiscountamt <> (0) And Credit.postinginaccount = true"

            ' Credit-note lines find their tax plan through creditdetail.taxtype, and amount less
            ' discount is debited to that plan's account.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '0' As Type,'' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, (creditdetail.amount - creditdetail.discount) As Dramount2,'0' As Cramount2, credit.remarks As Narration,Credit.Paid As Paid,Creditdetail.productpos FROM ((((credit LEFT JOIN creditdetail On credit.creditno = creditdetail.creditno) LEFT JOIN Taxplan On creditdetail.taxtype = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate < #" & p_Dt1 & "# And Credit.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "

            If Val(P_TXS) > 0 Then
                ' A5 supplies the opening credit-note tax rows.
                Sno8 = A5
                SNO00 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                SNO00 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If

            ' Debit notes: the party is also credited the gross. OtherAdj feeds FREIGHT A/C
            ' with sale-side signs, and rounded off follows the sale side too. Lines are
            ' credited to the tax plan's account.
            Sno3 = "SELECT '0' As Type,'' As Description,Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,Debit.gross As Cramount, Debit.remarks As Narration,Debit.Paid As Paid FROM ((Debit INNER JOIN party ON Debit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Debit.Creditdate < #" & p_Dt1 & "# And Debit.postinginaccount = true"

            ' Debit-note OtherAdj goes to FREIGHT A/C: positive is credited and negative is
            ' debited.
            Sno4 = "SELECT '0' As Type,'' As Description,Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(Debit.OtherAdj<0,(0-Debit.OtherAdj),0) As Dramount,iif(Debit.OtherAdj>0,Debit.OtherAdj,0) As Cramount, Debit.remarks As Narration,Debit.Paid As Paid FROM ((Debit INNER JOIN party ON Debit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Debit.Creditdate < #" & p_Dt1 & "# And Debit.OtherAdj <> (0) And Debit.postinginaccount = true"

            ' Debit-note rounded off: positive is credited and negative is debited.
            Sno5 = "SELECT '0' As Type,'' As Description,Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(Debit.roundedoff<0,(0-Debit.roundedoff),0) As Dramount,iif(Debit.roundedoff>0,Debit.roundedoff,0) As Cramount, Debit.remarks As Narration,Debit.Paid As Paid FROM ((Debit INNER JOIN party ON Debit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Debit.Creditdate < #" & p_Dt1 & "# And Debit.roundedoff <> (0) And Debit.postinginaccount = true"

            ' Debit-note lines reach their plan through Debitdetail.taxtype, and amount less
            ' discount is credited to that plan's account.
            Sno6 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '0' As Type,'' As Description,Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount2,(Debitdetail.amount - debitdetail.discount) As Cramount2, Debit.remarks As Narration,Debit.Paid As Paid,Debitdetail.productpos FROM ((((Debit LEFT JOIN Debitdetail On Debit.creditno = Debitdetail.creditno) LEFT JOIN Taxplan On Debitdetail.taxtype = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Debit.Creditdate < #" & p_Dt1 & "# And Debit.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "

            ' This list is one part shorter because debit notes have no discount block; Sno6
            ' here is the line block.
            If Val(P_TXS) > 0 Then
                ' A2 supplies the opening debit-note tax rows.
                Sno8 = A2
                SNO01 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno8 & ""
            Else
                SNO01 = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & ""
            End If

            ' Money, voucher, journal, MJournal and footer postings before p_Dt1 carry their
            ' own debit and credit per party, with Paid fixed at '0'.
            Sno3 = "SELECT '0' As Type,'' As Description, [money].mno As Sno, [money].mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, moneydetail.dramount As Dramount, moneydetail.cramount As Cramount, [money].narration As Narration,'0' As Paid FROM ((([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where [Money].Mdate < #" & p_Dt1 & "#"

            ' Voucher lines dated before p_Dt1 are included, each carrying its own debit and
            ' credit for its party.
            Sno4 = "SELECT '0' As Type,'' As Description,Voucher.mno As Sno, Voucher.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, Voucherdetail.dramount As Dramount, Voucherdetail.cramount As Cramount, Voucher.narration As Narration,'0' As Paid FROM (((Voucher INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN party ON Voucherdetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Voucher.Mdate < #" & p_Dt1 & "#"

            ' Journal lines dated before p_Dt1 are included in the same form.
            Sno5 = "SELECT '0' As Type,'' As Description,Journal.mno As Sno, Journal.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, Journaldetail.dramount As Dramount, Journaldetail.cramount As Cramount, Journal.narration As Narration,'0' As Paid FROM (((Journal INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN party ON Journaldetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Journal.Mdate < #" & p_Dt1 & "#"

            ' MJournal lines dated before p_Dt1 are included in the same form.
            Sno6 = "SELECT '0' As Type,'' As Description,MJournal.mno As Sno, MJournal.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, MJournaldetail.dramount As Dramount, MJournaldetail.cramount As Cramount, MJournal.narration As Narration,'0' As Paid FROM (((MJournal INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno) INNER JOIN party ON MJournaldetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where MJournal.Mdate < #" & p_Dt1 & "#"

            ' Footer detail rows carry their own date and party, with no header table to join.
            Sno7 = "SELECT '0' As Type,'' As Description,Footerdetail.mno As Sno, Footerdetail.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, Footerdetail.dramount As Dramount, Footerdetail.cramount As Cramount, Footerdetail.Remarks As Narration,'0' As Paid FROM ((Footerdetail INNER JOIN party ON Footerdetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Footerdetail.Mdate < #" & p_Dt1 & "#"

            ' The last operator in this chain is UNION, and Jet evaluates the chain left to
            ' right, so the whole opening set is de-duplicated. Two rows equal in all fourteen
            ' columns (same Sno, date, party, amounts, narration and paid flag) count once.
            ' The Sno values and their prefixes are what keep separate postings apart.
            ' Dropping Sno from a block, or turning these UNIONs into UNION ALL, changes the
            ' opening balances.
            ds = "" & sNo2 & " UNION " & str & " UNION " & S2 & " UNION " & SNO9 & " UNION " & TOUTDB & " UNION " & SNO00 & " UNION " & SNO01 & " UNION " & Sno3 & " UNION " & Sno4 & " UNION " & Sno5 & " UNION " & Sno6 & " UNION " & Sno7 & ""
            ' RS7 is closed first if still open, because ADO refuses to open a recordset that is
            ' already open.
            If RS7.State = 1 Then RS7.Close()
            ' The sort by group, party, date and number only affects reading order; the
            ' balances below are plain sums.
            RS7.Open("" & ds & " Order By Grp,Party,Sdate,Sno", conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' P_TParty is an ADO filter expression applied as given, such as Party='ABC'. An empty
            ' string applies no filter.
            If Not P_TParty = "" Then RS7.Filter = P_TParty

            ' Period purchases (sdate between p_Dt1 and p_Dt2, both ends included). PChk is
            ' put in front of Sno on the party row and the line rows, so with a word W, number
            ' 123 reads 'W-123'. The freight, rounded off and discount rows keep the plain
            ' number.
            Tss = "SELECT '1' As Type,'BY PURCHASE A/C' As Description, " & PChk & " + purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,purchase.gross As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' Period purchase freight uses the same signs as the opening block, now with Type '1'
            ' and 'BY PURCHASE A/C'.
            Sno4 = "SELECT '1' As Type,'BY PURCHASE A/C' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(purchase.Frieght>0,purchase.Frieght,0) As Dramount,iif(purchase.Frieght<0,(0-purchase.Frieght),0) As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And purchase.Frieght <> (0)"

            ' Period purchase rounded off: positive is debited and negative is credited.
            Sno5 = "SELECT '1' As Type,'BY PURCHASE A/C' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(purchase.Roundedoff>0,purchase.Roundedoff,0) As Dramount,iif(purchase.Roundedoff<0,(0-purchase.Roundedoff),0) As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And purchase.Roundedoff <> (0)"

            ' Period purchase cash discount: positive is credited to DISCOUNT A/C and negative is
            ' debited.
            Sno6 = "SELECT '1' As Type,'BY PURCHASE A/C' As Description, purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(purchase.cashdiscountamount<0,(0-purchase.cashdiscountamount),0) As Dramount,iif(purchase.cashdiscountamount>0,purchase.cashdiscountamount,0) As Cramount,Purchase.Remarks As Narration,Purchase.Paid As Paid FROM ((purchase INNER JOIN party ON purchase.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And purchase.cashdiscountamount <> (0)"

            ' Period purchase lines are debited per tax plan account under the PChk-prefixed
            ' number and summed per document and account.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '1' As Type,'BY PURCHASE A/C' As Description, " & PChk & " + purchase.sno As Sno, purchase.sdate As Sdate, purchase.invno As Invno, purchase.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, (purchasedetail.total - purchasedetail.discountamount) As Dramount2,'0' As Cramount2,Purchase.Remarks As Narration,Purchase.Paid As Paid,Purchasedetail.productpos FROM (((((purchase LEFT JOIN Purchasedetail On Purchase.Sno = Purchasedetail.Sno) LEFT JOIN Taxplan On Purchasedetail.Taxper = Taxplan.Taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Party As Party_1 On Purchase.Pcode = Party_1.Pcode Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "
            If Val(P_TXS) > 0 Then
                ' A8 supplies the period purchase tax rows.
                Sno8 = A8
                Tsss = "" & Tss & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                Tsss = "" & Tss & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If
            ' Tssd first holds only the transfer-in party row. It is extended in place below, so
            ' this assignment has to come first.
            Tssd = "SELECT '1' As Type,'BY PURCHASE A/C' As Description," & TinChk & " + Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,Transferin.gross As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.postinginaccount = true"

            ' Period transfer-in freight takes the purchase signs and keeps the plain sno.
            Sno4 = "SELECT '1' As Type,'BY PURCHASE A/C' As Description,Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(Transferin.Frieght>0,Transferin.Frieght,0) As Dramount,iif(Transferin.Frieght<0,(0-Transferin.Frieght),0) As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.Frieght <> (0) And Transferin.postinginaccount = true"

            ' Period transfer-in rounded off: positive is debited and negative is credited.
            Sno5 = "SELECT '1' As Type,'BY PURCHASE A/C' As Description,Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(Transferin.Roundedoff>0,Transferin.Roundedoff,0) As Dramount,iif(Transferin.Roundedoff<0,(0-Transferin.Roundedoff),0) As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.Roundedoff <> (0) And Transferin.postinginaccount = true"

            ' Period transfer-in cash discount: positive is credited to DISCOUNT A/C.
            Sno6 = "SELECT '1' As Type,'BY PURCHASE A/C' As Description,Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(Transferin.cashdiscountamount<0,(0-Transferin.cashdiscountamount),0) As Dramount,iif(Transferin.cashdiscountamount>0,Transferin.cashdiscountamount,0) As Cramount,Transferin.Remarks As Narration,Transferin.Paid As Paid FROM ((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.cashdiscountamount <> (0) And Transferin.postinginaccount = true"

            ' Period transfer-in lines are debited per tax plan account under the TinChk-prefixed
            ' number.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '1' As Type,'BY PURCHASE A/C' As Description, " & TinChk & " + Transferin.sno As Sno, Transferin.sdate As Sdate, Transferin.invno As Invno, Transferin.invdate As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, (Transferindetail.total - Transferindetail.discountamount) As Dramount2,'0' As Cramount2,Transferin.Remarks As Narration,Transferin.Paid As Paid,Transferindetail.productpos FROM (((((Transferin LEFT JOIN Transferindetail On Transferin.Sno = Transferindetail.Sno) LEFT JOIN Taxplan On Transferindetail.Taxper = Taxplan.Taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Party As Party_1 On Transferin.Pcode = Party_1.Pcode Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "
            If Val(P_TXS) > 0 Then
                ' A9 supplies the period transfer-in tax rows.
                Sno8 = A9
                ' Tssd appears on both sides, so the party row set above stays at the front of the
                ' chain.
                Tssd = "" & Tssd & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                Tssd = "" & Tssd & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If

            ' Period sales carry the SChk prefix on the party row and, below, on the line
            ' rows.
            Sno4 = "SELECT '1' As Type,'BY SALES A/C' As Description," & SChk & " + sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, sale.gross As Dramount,'0' As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' The period sale pieces sit in Sno4 to Sno8, one slot later than in the other
            ' families. The party row is Sno4, and Sno3 is not part of Tssdd.
            Sno5 = "SELECT '1' As Type,'BY SALES A/C' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(sale.frieght<0,(0-sale.frieght),0) As Dramount,iif(sale.frieght>0,sale.frieght,0) As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And sale.frieght <> (0)"

            ' Period sale rounded off: positive is credited and negative is debited.
            Sno6 = "SELECT '1' As Type,'BY SALES A/C' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(sale.Roundedoff<0,(0-sale.Roundedoff),0) As Dramount,iif(sale.Roundedoff>0,sale.Roundedoff,0) As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And sale.Roundedoff <> (0)"

            ' Period sale cash discount: positive is debited to DISCOUNT A/C and negative is
            ' credited.
            Sno7 = "SELECT '1' As Type,'BY SALES A/C' As Description,sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(sale.cashdiscount>0,sale.cashdiscount,0) As Dramount,iif(sale.cashdiscount<0,(0-sale.cashdiscount),0) As Cramount, sale.remarks As Narration,Sale.Paid As Paid FROM ((sale INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And sale.cashdiscount <> (0)"

            ' The period sale tax rows (A3) use the same SChk prefix on Sno.
            Sno8 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '1' As Type,'BY SALES A/C' As Description," & SChk & " + sale.invno As Sno, sale.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount2,(Saledetail.amount - Saledetail.discount) As Cramount2, sale.remarks As Narration,Sale.Paid As Paid,Saledetail.productpos FROM (((((sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.invno) LEFT JOIN Taxplan On Saledetail.taxper = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "
            If Val(P_TXS) > 0 Then
                ' The opening ds has already been built and opened, so SNO9 no longer needs its
                ' opening sale blocks and is reused to hold A3.
                SNO9 = A3
                Tssdd = "" & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & " UNION ALL " & SNO9 & ""
            Else
                Tssdd = "" & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            End If

            ' The transfer-out period party row debits the gross under the ToutChk-prefixed
            ' number.
            Sno3 = "SELECT '1' As Type,'BY SALES A/C' As Description," & ToutChk & " + TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, TransferOut.gross As Dramount,'0' As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.postinginaccount = true"

            ' Period transfer-out freight follows the sale signs and keeps the plain invno.
            Sno4 = "SELECT '1' As Type,'BY SALES A/C' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(TransferOut.frieght<0,(0-TransferOut.frieght),0) As Dramount,iif(TransferOut.frieght>0,TransferOut.frieght,0) As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And TransferOut.frieght <> (0) And Transferout.postinginaccount = true"

            ' Period transfer-out rounded off follows the sale signs.
            Sno5 = "SELECT '1' As Type,'BY SALES A/C' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(TransferOut.Roundedoff<0,(0-TransferOut.Roundedoff),0) As Dramount,iif(TransferOut.Roundedoff>0,TransferOut.Roundedoff,0) As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And TransferOut.Roundedoff <> (0) And Transferout.postinginaccount = true"

            ' Period transfer-out cash discount: positive is debited to DISCOUNT A/C.
            Sno6 = "SELECT '1' As Type,'BY SALES A/C' As Description,TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(TransferOut.cashdiscount>0,TransferOut.cashdiscount,0) As Dramount,iif(TransferOut.cashdiscount<0,(0-TransferOut.cashdiscount),0) As Cramount, TransferOut.remarks As Narration,Transferout.Paid As Paid FROM ((TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And TransferOut.cashdiscount <> (0) And Transferout.postinginaccount = true"

            ' Period transfer-out lines are credited per tax plan account under the
            ' ToutChk-prefixed number.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '1' As Type,'BY SALES A/C' As Description," & ToutChk & " + TransferOut.invno As Sno, TransferOut.invdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount2,(TransferOutdetail.amount - Transferoutdetail.discount) As Cramount2, TransferOut.remarks As Narration,TransferOut.Paid As Paid,TransferOutdetail.productpos FROM (((((TransferOut LEFT JOIN TransferOutdetail On TransferOut.Invno = TransferOutdetail.invno) LEFT JOIN Taxplan On TransferOutdetail.taxper = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "
            If Val(P_TXS) > 0 Then
                ' A7 supplies the period transfer-out tax rows.
                Sno8 = A7
                TOUTCR = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                TOUTCR = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If

            ' Period credit notes are numbered 'CDT-' plus creditno on the party and line
            ' rows, the same prefix A6 uses.
            Sno3 = "SELECT '1' As Type,'BY CREDIT A/C' As Description,'CDT-' + credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,credit.gross As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Credit.postinginaccount = true"

            ' Period credit-note freight: positive is debited and negative is credited, with the
            ' plain creditno.
            Sno4 = "SELECT '1' As Type,'BY CREDIT A/C' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(credit.freight>0,credit.freight,0) As Dramount,iif(credit.freight<0,(0-credit.freight),0) As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And credit.freight <> (0) And Credit.postinginaccount = true"

            ' Period credit-note rounded off: positive is debited and negative is credited.
            Sno5 = "SELECT '1' As Type,'BY CREDIT A/C' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(credit.roundedoff>0,credit.roundedoff,0) As Dramount,iif(credit.roundedoff<0,(0-credit.roundedoff),0) As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And credit.roundedoff <> (0) And Credit.postinginaccount = true"

            ' Period credit-note discount: positive is credited and negative is debited.
            Sno6 = "SELECT '1' As Type,'BY CREDIT A/C' As Description,credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, 'DISCOUNT A/C' As Party,'' As City,'' As HQR,'EXPENSES(INDIRECT)' As Grp, iif(credit.cashdiscountamt<0,(0-credit.cashdiscountamt),0) As Dramount,iif(credit.cashdiscountamt>0,credit.cashdiscountamt,0) As Cramount, credit.remarks As Narration,Credit.Paid As Paid FROM ((credit INNER JOIN party ON credit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And credit.cashdiscountamt <> (0) And Credit.postinginaccount = true"

            ' Period credit-note lines are debited per tax plan account under 'CDT-' plus
            ' creditno.
            Sno7 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '1' As Type,'BY CREDIT A/C' As Description,'CDT-' + credit.creditno As Sno, credit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, (creditdetail.amount - creditdetail.discount) As Dramount2,'0' As Cramount2, credit.remarks As Narration,Credit.Paid As Paid,Creditdetail.productpos FROM (((((credit LEFT JOIN creditdetail On credit.creditno = creditdetail.creditno) LEFT JOIN Taxplan On creditdetail.taxtype = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Party As Party_1 On Credit.Pcode = Party_1.Pcode Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Credit.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "
            If Val(P_TXS) > 0 Then
                ' A6 supplies the period credit-note tax rows.
                Sno8 = A6
                Crdt = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & " UNION ALL " & Sno8 & ""
            Else
                Crdt = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno7 & ""
            End If

            ' Period debit notes use 'DBT-', as A10 does.
            Sno3 = "SELECT '1' As Type,'BY DEBIT A/C' As Description,'DBT-' + Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount,Debit.gross As Cramount, Debit.remarks As Narration,Debit.Paid As Paid FROM ((Debit INNER JOIN party ON Debit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Debit.postinginaccount = true"

            ' Period debit-note OtherAdj goes to FREIGHT A/C: positive is credited and negative is
            ' debited.
            Sno4 = "SELECT '1' As Type,'BY DEBIT A/C' As Description,Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, 'FREIGHT A/C' As Party,'' As City,'' As HQR,'EXPENSES(DIRECT)' As Grp, iif(Debit.OtherAdj<0,(0-Debit.OtherAdj),0) As Dramount,iif(Debit.OtherAdj>0,Debit.OtherAdj,0) As Cramount, Debit.remarks As Narration,Debit.Paid As Paid FROM ((Debit INNER JOIN party ON Debit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Debit.OtherAdj <> (0) And Debit.postinginaccount = true"

            ' Period debit-note rounded off: positive is credited and negative is debited.
            Sno5 = "SELECT '1' As Type,'BY DEBIT A/C' As Description,Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, 'ROUNDED OFF' As Party,'' As City,'' As HQR,'INCOME' As Grp, iif(Debit.roundedoff<0,(0-Debit.roundedoff),0) As Dramount,iif(Debit.roundedoff>0,Debit.roundedoff,0) As Cramount, Debit.remarks As Narration,Debit.Paid As Paid FROM ((Debit INNER JOIN party ON Debit.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Debit.roundedoff <> (0) And Debit.postinginaccount = true"

            ' Period debit-note lines are credited per tax plan account under 'DBT-' plus
            ' creditno.
            Sno6 = "SELECT Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp, sum(Dramount2) as Dramount,sum(Cramount2) as Cramount,Narration, Paid from(SELECT distinct '1' As Type,'BY DEBIT A/C' As Description,'DBT-' + Debit.creditno As Sno, Debit.creditdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, '0' As Dramount2,(Debitdetail.amount - Debitdetail.discount) As Cramount2, Debit.remarks As Narration,Debit.Paid As Paid,Debitdetail.productpos FROM (((((Debit LEFT JOIN Debitdetail On Debit.creditno = Debitdetail.creditno) LEFT JOIN Taxplan On Debitdetail.taxtype = Taxplan.taxname) LEFT JOIN party ON Taxplan.taxplanaccount = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Party As Party_1 On Debit.Pcode = Party_1.Pcode Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Debit.postinginaccount = True) group by Type,Description,Sno, Sdate,  Invno, Invdate, Party,City,HQr,Grp,Narration, Paid "

            If Val(P_TXS) > 0 Then
                ' A10 supplies the period debit-note tax rows. Debit notes have no discount piece,
                ' so this chain holds four blocks plus the tax block.
                Sno8 = A10
                Tssdb = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & " UNION ALL " & Sno8 & ""
            Else
                Tssdb = "" & Sno3 & " UNION ALL " & Sno4 & " UNION ALL " & Sno5 & " UNION ALL " & Sno6 & ""
            End If

            ' For a receipt or payment, Description is the first party on the opposite side of
            ' the same entry: a CR detail line looks for a DR line, and any other line looks
            ' for a CR line. First() takes whichever matching row Jet returns first. Sno
            ' carries 'MRT-', so money entries stay apart from other documents with the same
            ' number under the UNION.
            Sno3 = "SELECT '1' As Type,(Select First(Party_1.Pname) FROM moneydetail As Moneydetail_1 INNER JOIN Party As Party_1 On Moneydetail_1.Pcode = Party_1.Pcode Where Moneydetail_1.mno = [Money].Mno And Moneydetail_1.Acctype = iif(Moneydetail.Acctype<>'CR','CR','DR')) As Description, 'MRT-' + [money].mno As Sno, [money].mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, moneydetail.dramount As Dramount, moneydetail.cramount As Cramount, [money].narration As Narration,'0' As Paid FROM ((([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' Voucher lines are numbered 'VHR-' plus mno. A null Acctype makes the <> test null,
            ' which iif treats as false, so such a line looks for DR lines.
            Sno4 = "SELECT '1' As Type,(Select First(Party_1.Pname) From Voucherdetail As Voucherdetail_1 INNER JOIN Party As Party_1 On Voucherdetail_1.Pcode = Party_1.Pcode Where Voucherdetail_1.mno = [Voucher].Mno And Voucherdetail_1.Acctype = iif(Voucherdetail.Acctype<>'CR','CR','DR')) As Description,'VHR-' + Voucher.mno As Sno, Voucher.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, Voucherdetail.dramount As Dramount, Voucherdetail.cramount As Cramount, Voucher.narration As Narration,'0' As Paid FROM (((Voucher INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN party ON Voucherdetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Voucher.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' Journal lines are numbered 'JRL-' plus mno, and their Description is found in the
            ' same way.
            Sno5 = "SELECT '1' As Type,(Select First(Party_1.Pname) From Journaldetail As Journaldetail_1 INNER JOIN Party As Party_1 On Journaldetail_1.Pcode = Party_1.Pcode Where Journaldetail_1.mno = [Journal].Mno And Journaldetail_1.Acctype = iif(Journaldetail.Acctype<>'CR','CR','DR')) As Description,'JRL-' + Journal.mno As Sno, Journal.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, Journaldetail.dramount As Dramount, Journaldetail.cramount As Cramount, Journal.narration As Narration,'0' As Paid FROM (((Journal INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN party ON Journaldetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Journal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' MJournal numbers take the entry's own vouchertype as prefix. Jet's + gives a null
            ' Sno when vouchertype is null.
            Sno6 = "SELECT '1' As Type,(Select First(Party_1.Pname) From MJournaldetail As MJournaldetail_1 INNER JOIN Party As Party_1 On MJournaldetail_1.Pcode = Party_1.Pcode Where MJournaldetail_1.mno = [MJournal].Mno And MJournaldetail_1.Acctype = iif(MJournaldetail.Acctype<>'CR','CR','DR')) As Description,MJournal.vouchertype + '-' + MJournal.mno As Sno, MJournal.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, MJournaldetail.dramount As Dramount, MJournaldetail.cramount As Cramount, MJournal.narration As Narration,'0' As Paid FROM (((MJournal INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno) INNER JOIN party ON MJournaldetail.pcode = party.pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where MJournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' Footer rows take Description from the linked partycode and the Sno prefix from
            ' the row's own type.
            Sno7 = "SELECT '1' As Type,Party_1.Pname As Description,Footerdetail.type + '-' + Footerdetail.mno As Sno, Footerdetail.mdate As Sdate,'' As Invno,'' As Invdate, party.pname As Party,Party.City As City,District.districtname As HQr,groupaccount.groupname As Grp, Footerdetail.dramount As Dramount, Footerdetail.cramount As Cramount, Footerdetail.Remarks As Narration,'0' As Paid FROM (((Footerdetail INNER JOIN party ON Footerdetail.pcode = party.pcode) INNER JOIN Party As Party_1 On Footerdetail.partycode = Party_1.Pcode) LEFT JOIN Groupaccount On Party.accounttype = groupaccount.groupaccno) LEFT JOIN district On Party.Partydistrict = district.districtno Where Footerdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' The period set follows the same rule: the chain ends in UNION, so fully
            ' identical rows collapse to one before debits and credits are summed. Every block
            ' keeps the same fourteen columns in the same order as the opening set, because
            ' the loop below reads both recordsets by the names Grp, Party, Dramount and
            ' Cramount.
            ds = "" & Tsss & " UNION " & Tssd & " UNION " & Tssdd & " UNION " & TOUTCR & " UNION " & Crdt & " UNION " & Tssdb & " UNION " & Sno3 & " UNION " & Sno4 & " UNION " & Sno5 & " UNION " & Sno6 & " UNION " & Sno7 & ""
            ' RS3 is closed before reopening, because an ADO recordset cannot be opened twice.
            If RS3.State = 1 Then RS3.Close()
            ' RS3 is sorted the same way as RS7; order matters only for reading.
            RS3.Open("" & ds & " Order By Grp,Party,Sdate,Sno", conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The same P_TParty expression is applied to the period rows.
            If Not P_TParty = "" Then RS3.Filter = P_TParty

            ' RS7 receives the P_TParty filter again, so both recordsets enter the group loop
            ' under the same filter.
            If Not P_TParty = "" Then RS7.Filter = P_TParty
            ' Rs8 lists the chosen groups, and rs9 lists the parties of the current group. rs9 is
            ' closed and reopened for each group.
            Dim Rs8 As New ADODB.Recordset
            Dim rs9 As New ADODB.Recordset

            ' Only the groups listed in P_TGno are shown, in name order.
            Sql = "Select groupname,groupaccno From groupaccount where groupaccno in (" & P_TGno & ") order By groupname"
            If Rs8.State = 1 Then Rs8.Close()
            ' P_TGno must hold at least one number here, because Jet rejects an empty IN ().
            Rs8.Open(Sql, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' When no group matches, the grid keeps only its header and its blank row.
            If Rs8.RecordCount > 0 Then
                If Rs8.RecordCount > 0 Then Rs8.MoveFirst()
                ' Each group adds one heading row, a run of party rows and one total row.
                While Not Rs8.EOF
                    ' Grp keeps the group name for the filter. The heading reads GROUPNAME again
                    ' from Rs8.
                    Grp = Rs8.Fields("groupname").Value
                    ' RS3 holds the period rows and RS7 the opening rows; both are narrowed in
                    ' the same way.
                    RS3.Filter = "GRP='" & Replace("" & Grp, "'", "''") & "'"
                    RS7.Filter = "GRP='" & Replace("" & Grp, "'", "''") & "'"
                    ' Group heading row, highlighted yellow in column 0.
                    R = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = R + 1
                    .MSHFlexGrid1.set_TextMatrix(R, 0, Rs8.Fields("GROUPNAME").Value)
                    ' Row and Col select the cell that CellBackColor paints, so only column 0 of
                    ' the heading turns yellow.
                    .MSHFlexGrid1.Row = R
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' Parties come from the master for this group, in name order; their
                    ' postings are then picked out by matching this name. Rows with a fixed
                    ' Party, such as 'FREIGHT A/C', 'ROUNDED OFF' or 'DISCOUNT A/C', count
                    ' only under a party of that exact name in a chosen group. Their Grp text
                    ' is not what places them.
                    Sql = "SELECT PARTY.PNAME,PARTY.CITY, district.districtname FROM PARTY LEFT JOIN district ON district.districtno=party.partydistrict WHERE party.accounttype =" & Rs8.Fields("GROUPACCNO").Value & " ORDER BY PARTY.PNAME"
                    ' rs9 is closed if an earlier group left it open, so it can be reopened for
                    ' this group's accounttype.
                    If rs9.State = 1 Then rs9.Close()
                    rs9.Open(Sql, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If rs9.RecordCount > 0 Then rs9.MoveFirst()
                    ' Every party of the group is tested, including parties with no postings.
                    ' Parties that are not printed add nothing to the totals.
                    While Not rs9.EOF
                        ' PName is the party master's name. Only postings whose Party text equals
                        ' this name exactly are counted for it.
                        PName = rs9.Fields("PNAME").Value

                        ' Each Filter assignment replaces the previous one, so this party
                        ' filter also replaces the group filter set above. From here, rows are
                        ' matched by the text of the party name alone. The apostrophe is
                        ' doubled because the ADO filter value is a quoted literal.
                        RS3.Filter = "Party='" & Replace("" & PName, "'", "''") & "'"
                        RS7.Filter = "Party='" & Replace("" & PName, "'", "''") & "'"
                        If RS3.RecordCount > 0 Then RS3.MoveFirst()
                        If RS7.RecordCount > 0 Then RS7.MoveFirst()

                        ' The per-party figures start from zero for every party, whether or not it
                        ' is printed.
                        MDR = 0
                        Mcr = 0
                        Mtot = 0
                        ' Opening balance = debits less credits over every row dated before
                        ' the period. Val turns text amounts such as '0' and '0.00' into
                        ' numbers.
                        While Not RS7.EOF
                            Mtot = Mtot + Val(RS7.Fields("DRAMOUNT").Value)
                            Mtot = Mtot - Val(RS7.Fields("CRAMOUNT").Value)
                            RS7.MoveNext()
                        End While
                        ' Mrate takes the opening just computed. For example, a master debit of
                        ' 1000 and an earlier purchase credited 400 give Mrate 600, shown as
                        ' 600.00 DR.
                        Mrate = Mtot
                        ' Mtot is cleared for reuse as the period net. Only MDR and Mcr reach the
                        ' grid.
                        Mtot = 0
                        If RS3.RecordCount > 0 Then RS3.MoveFirst()
                        ' Each period row adds to the running net and, separately, to the
                        ' debit and credit columns. Null amounts are skipped on both counts.
                        While Not RS3.EOF
                            ' For example, period rows of Dr 200 and Cr 1000 give MDR 200, Mcr
                            ' 1000 and a period net of −800.
                            If Not IsDBNull(RS3.Fields("DRAMOUNT").Value) Then
                                Mtot = Mtot + Val(RS3.Fields("DRAMOUNT").Value)
                            End If
                            If Not IsDBNull(RS3.Fields("CRAMOUNT").Value) Then Mtot = Mtot - Val(RS3.Fields("CRAMOUNT").Value)
                            If Not IsDBNull(RS3.Fields("DRAMOUNT").Value) Then MDR = MDR + Val(RS3.Fields("DRAMOUNT").Value)
                            If Not IsDBNull(RS3.Fields("CRAMOUNT").Value) Then Mcr = Mcr + Val(RS3.Fields("CRAMOUNT").Value)
                            RS3.MoveNext()
                        End While

                        ' A party is printed only if its opening, period debit or period
                        ' credit is nonzero. A party whose debits and credits cancel still
                        ' shows; one with no rows at all is left out.
                        If Not (Mrate = 0) Or Not (MDR = 0) Or Not (Mcr = 0) Then
                            ' R is the current row count, which is also the index of the row being
                            ' added.
                            R = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = R + 1
                            ' The party name, city and district come from the master row, not from
                            ' the posting rows. ToString turns a null city or district into an
                            ' empty cell.
                            .MSHFlexGrid1.set_TextMatrix(R, 0, rs9.Fields("PNAME").Value.ToString)
                            .MSHFlexGrid1.set_TextMatrix(R, 1, rs9.Fields("CITY").Value.ToString)
                            .MSHFlexGrid1.set_TextMatrix(R, 2, rs9.Fields("DISTRICTNAME").Value.ToString)
                            ' A positive opening reads DR and anything else reads CR, so a
                            ' zero opening prints "0.00 CR". The format gives at least one
                            ' integer digit and two decimals; larger numbers keep all their
                            ' digits.
                            If Mrate > 0 Then
                                ' For example, 600 prints as "600.00 DR", and 0.5 prints as "0.50
                                ' DR" because of the '0' before the decimal point.
                                .MSHFlexGrid1.set_TextMatrix(R, 3, Format(Mrate, "#########0.00") & " DR")
                            Else
                                ' A negative opening is turned positive before formatting, so −300
                                ' prints as "300.00 CR".
                                .MSHFlexGrid1.set_TextMatrix(R, 3, Format(Mrate * -1, "########0.00") & " CR")
                            End If
                            ' Debits and credits print without DR or CR, as plain amounts such as
                            ' 200.00.
                            .MSHFlexGrid1.set_TextMatrix(R, 4, Format(MDR, "#######0.00"))
                            .MSHFlexGrid1.set_TextMatrix(R, 5, Format(Mcr, "#######0.00"))
                            ' Closing = opening + debits − credits. For example, opening 500
                            ' DR, debits 200 and credits 1000 give 500 + 200 − 1000 = −300,
                            ' printed as "300.00 CR".
                            Mp = Mrate + (MDR - Mcr)
                            ' Only a closing above zero reads DR, so an exact zero prints "0.00
                            ' CR".
                            If Mp > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(R, 6, Format(Mp, "#######0.00") & " DR")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(R, 6, Format(Mp * -1, "#######0.00") & " CR")
                            End If
                            ' G1 keeps the signed closing and G2/G3 the period debits and
                            ' credits. Only printed parties contribute.
                            G1 = G1 + Mp
                            G2 = G2 + MDR
                            G3 = G3 + Mcr
                            MDR = 0
                            Mcr = 0
                            Mp = 0
                            Mrate = 0
                        End If
                        ' Move to the next party of the group; both posting recordsets are
                        ' filtered again for it at the top of the loop.
                        rs9.MoveNext()
                    End While
                    ' rs9 is closed so that the next group can reopen it.
                    If rs9.State = 1 Then rs9.Close()
                    ' A total row is added for every chosen group, even one with no printed
                    ' parties, and it has no opening figure. G1 to G3 are reset after it, so
                    ' each group starts from zero.
                    R = .MSHFlexGrid1.Rows
                    ' R again marks the new last row, which becomes the group total.
                    .MSHFlexGrid1.Rows = R + 1
                    .MSHFlexGrid1.set_TextMatrix(R, 0, "GROUP TOTAL ")
                    ' The total's debit and credit are the sums of MDR and Mcr over the printed
                    ' parties.
                    .MSHFlexGrid1.set_TextMatrix(R, 4, Format(G2, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(R, 5, Format(G3, "########0.00"))
                    ' Same sign rule as for parties: a zero total shows "0.00 CR".
                    If G1 > 0 Then
                        ' G1 is the sum of the signed closings, so debit and credit parties net
                        ' off. For example, closings of 500 DR and 300 CR give "200.00 DR".
                        .MSHFlexGrid1.set_TextMatrix(R, 6, Format(G1, "########0.00") & " DR")
                    Else
                        .MSHFlexGrid1.set_TextMatrix(R, 6, Format(G1 * -1, "########0.00") & " CR")
                    End If
                    G2 = 0
                    G3 = 0
                    G1 = 0
                    ' Move to the next chosen group, in groupname order.
                    Rs8.MoveNext()
                End While
                ' Rs8 is closed after the last group.
                If Rs8.State = 1 Then Rs8.Close()
            End If
            If RS3.State = 1 Then RS3.Close()
            ' The connection is closed before the grid's final layout. Nothing after this reads
            ' the database, and WriteUserlog receives constring rather than this connection.
            If conn.State = 1 Then conn.Close()
            ' One blank row is left after the last total. FixedRows = 1 keeps only the header
            ' fixed, and the cursor moves to row 1.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' The progress display opened near the start is closed before the log write.
            JK_CloseProgressbar()
            ' Logs the form title and the first 200 characters of the heading for
            ' LoginOperator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
    End Sub

    ''' <summary>
    ''' Keeps only the numeric items of a comma-separated list, each rewritten through Val, so
    ''' the result holds numbers and commas only. For example, " 4, x,12 " gives "4,12" and
    ''' "3.0" gives "3". An empty list, or one with no numeric item, gives "".
    ''' </summary>
    Private Function NumericList(ByVal list As String) As String
        ' parts collects the kept items in their input order. Duplicates are kept, so "4,4" stays
        ' "4,4".
        Dim parts As New System.Collections.Generic.List(Of String)
        ' "" & list turns a Nothing argument into an empty string before Split. Split on an empty
        ' string yields one empty item, which the test below drops.
        For Each item As String In ("" & list).Split(","c)
            Dim t As String = item.Trim()
            ' IsNumeric accepts forms such as "1e2" or "-3", which Val then turns into 100 and -3.
            If t <> "" AndAlso IsNumeric(t) Then
                ' Formatting with the invariant culture keeps '.' as the decimal mark whatever
                ' the machine locale, so a decimal value never turns into a comma that would
                ' split the list.
                parts.Add(Val(t).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        ' When no item is kept, Join returns an empty string.
        Return String.Join(",", parts.ToArray())
    End Function

End Class
