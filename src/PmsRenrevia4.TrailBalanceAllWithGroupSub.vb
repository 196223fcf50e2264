Imports System.Math
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Drawing


Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myForm.MSHFlexGrid1 with a group-wise trial balance. It has nine columns (code, name,
    ''' HQtr, opening Dr and Cr, period debit and credit, closing Dr and Cr), a yellow heading and a
    ''' "Group Total:" line for each group, a "Diff. In Trial" line when the sides differ, and a
    ''' final totals line. In TrailBalanceAllWithGroup, P_Dt1 and P_Dt2 are month-first text of cdt1
    ''' and cdt2, and yearfrom is the company's year start. A gtype other than 0 hides lines whose
    ''' figures are all zero. The first ai entries of groupstyle pick the groups whose account lines
    ''' are shown. stype 1 brings in account 4.
    ''' </summary>
    Public Sub TrailBalanceAllWithGroupSub(ByVal myForm As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal yearfrom As Date, ByVal gtype As Object, ByVal groupstyle() As String, ByVal ai As Object, ByVal ptype As Integer, ByVal stype As Integer, ByVal SK_FrmCusparty1 As SK_FrmCusparty, Optional ByVal WindowRpt As Boolean = False, Optional ByVal myfrm As Object = Nothing, Optional ByVal letterflag As Integer = 0, Optional ByVal RptSelection As String = "")
        ' A failing statement is skipped. A failed query leaves its recordset closed, and a failed
        ' assignment leaves the target unchanged. That is why every read of a shared recordset
        ' below first checks State = 1.
        On Error Resume Next
        Dim colno, m, bal, balDr, balCr As Object
        Dim tottaxval, tottaxval2 As Double
        ' Report-wide totals: opDr and opCr feed the opening columns, totDebit and totCredit the
        ' period columns, and grandDr and grandCr the closing columns of the final line. opPos and
        ' opNeg keep the positive and negative signed opening balances apart.
        Dim sql, grpcount, lngrows, grandCr, grandDr, totDebit, totCredit, opPos, opNeg, opDr, opCr, dtdynamic1 As Object
        Dim salesql, toutsql, creditsql, pursql, tinsql, debitsql As Object
        Dim strsql1, strsql2, strsql3, dynsql4, strsql5, crsql, drsql As Object
        ' Group-level counterparts of the report totals, reset for each group. lngCount is 1 until
        ' the group's yellow heading has been written and then 2. k is 1 when the group is in the
        ' picked list. postyn is 1 when the group is handled as a single summary figure.
        Dim groupcode, groupname, lngCount, grpCredit, grpDebit, grpClDr, grpClCr, grpBal, grpOpDr, grpOpCr, k, postyn As Object
        Dim grodownname, dtTmp5, dtTmp6, j, postflag, strpname, pname, curbal, diff As Object
        Dim clsPmsErrorLog1 As New clsPmsErrorLog
        ' One connection serves every query in this method and is closed only at the very end,
        ' after the optional temp-table export.
        Dim dbconn As New ADODB.Connection
        dbconn.Open(constring)
        Dim rsttrsdb1 As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim rspurw As New ADODB.Recordset
        Dim rsttrscr1 As New ADODB.Recordset
        Dim rsgroupclo1 As New ADODB.Recordset
        Dim rssalew As New ADODB.Recordset
        Dim rspur As New ADODB.Recordset
        Dim rstrfinac As New ADODB.Recordset
        Dim rscreditac As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rssalewholedr As New ADODB.Recordset
        Dim rsstroutdr As New ADODB.Recordset
        Dim rsdebitac As New ADODB.Recordset
        Dim rsparcl As New ADODB.Recordset
        Dim rsparty1 As New ADODB.Recordset
        Dim rsdistrict1 As New ADODB.Recordset
        Dim rsdiscountac As New ADODB.Recordset
        Dim rspurac As New ADODB.Recordset
        Dim rssaleac As New ADODB.Recordset
        Dim rsparcl1 As New ADODB.Recordset
        Dim rspartyall As New ADODB.Recordset
        Dim rsdistrict As New ADODB.Recordset
        Dim rsparameter As New ADODB.Recordset
        Dim rsdate As Date
        ' accbal is the running signed balance of the account being processed, with debit
        ' positive. It starts from the opening balance, rises with debit movements and falls with
        ' credit movements, so its final sign picks the closing column.
        Dim accbal As Double
        ' cpcode receives the same movement additions and subtractions as accbal, but is never
        ' reset, so it ends as the net movement across every account processed.
        Dim cpcode As Double
        Dim pcode As Long = 0
        Dim accountype As Long = 0
        Dim lcompcode2 As Long = 0
        Dim dtTmp1, dttmp2 As Date
        ' carray is filled from index 1, so heading n lands in grid column n − 1.
        Dim carray(10) As String
        Dim lpcode As Long

        ' rspurac (every party) and rssaleac (the company row) are opened once and passed to each
        ' MR_ helper call. rspurac is also filtered by pcode to read stored opening figures when
        ' the period starts at the year start.
        sql = "select * from party order by pname"
        rspurac = Nothing
        rspurac = New ADODB.Recordset
        rspurac.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
        sql = "select * from company"
        rssaleac = Nothing
        rssaleac = New ADODB.Recordset
        rssaleac.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim lngRecs As Integer = 0
        Dim itemp As Integer = 0
        cpcode = 0
        grpcount = 0

        ' The form is shown before the grid is filled. The grid starts with three rows and nine
        ' columns, and row 0 is the fixed heading row.
        myForm.Show()
        myForm.MSHFlexGrid1.Clear()
        myForm.MSHFlexGrid1.Rows = 3
        myForm.MSHFlexGrid1.set_Cols(9)
        myForm.MSHFlexGrid1.Fixedrows = 1
        ' System.Drawing.Font is immutable, so a new Font with the same face and size but bold
        ' style is built and assigned to make the caption bold.
        myForm.Label3.Font = New Font(myForm.Label3.Font.name.ToString(), CSng(myForm.Label3.Font.size), FontStyle.Bold)
        myForm.Text = "Trial Balance Group Wise"
        ' The caption uses day-first two-digit-year dates for display. The SQL below always uses
        ' month-first text.
        myForm.Label3.Text = "Trial Balance Group Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' lngrows is borrowed here as the heading index. It is reset to the first data row once
        ' the headings are placed.
        lngrows = 1
        carray(lngrows) = "Pcode"
        lngrows = lngrows + 1
        carray(lngrows) = "Name"
        lngrows = lngrows + 1
        carray(lngrows) = "HQtr"
        lngrows = lngrows + 1
        carray(lngrows) = "Op. Dr"
        lngrows = lngrows + 1
        carray(lngrows) = "Op. Cr"
        lngrows = lngrows + 1
        carray(lngrows) = "Debit"
        lngrows = lngrows + 1
        carray(lngrows) = "Credit"
        lngrows = lngrows + 1
        carray(lngrows) = "Cl.Bl. Dr"
        lngrows = lngrows + 1
        carray(lngrows) = "Cl.Bl. Cr"
        ' Column colno takes carray(colno + 1). For example, column 0 gets "Pcode", column 2 gets
        ' "HQtr" and column 8 gets "Cl.Bl. Cr".
        For colno = 0 To 8
            myForm.MSHFlexGrid1.set_TextMatrix(0, colno, carray(colno + 1))
        Next
        ' The name column is widest, HQtr is next, and the six amount columns share one width so
        ' that debit and credit figures line up.
        myForm.MSHFlexGrid1.set_ColWidth(0, 900)
        myForm.MSHFlexGrid1.set_ColWidth(1, 3000)
        myForm.MSHFlexGrid1.set_ColWidth(2, 2000)
        myForm.MSHFlexGrid1.set_ColWidth(3, 1500)
        myForm.MSHFlexGrid1.set_ColWidth(4, 1500)
        myForm.MSHFlexGrid1.set_ColWidth(5, 1500)
        myForm.MSHFlexGrid1.set_ColWidth(6, 1500)
        myForm.MSHFlexGrid1.set_ColWidth(7, 1500)
        myForm.MSHFlexGrid1.set_ColWidth(8, 1500)
        ' Alignment 1 (left) is used for the code, name and HQtr columns, and 7 (right) for the
        ' six amount columns, so decimal points line up.
        myForm.MSHFlexGrid1.set_ColAlignment(0, 1)
        myForm.MSHFlexGrid1.set_ColAlignment(1, 1)
        myForm.MSHFlexGrid1.set_ColAlignment(2, 1)
        myForm.MSHFlexGrid1.set_ColAlignment(3, 7)
        myForm.MSHFlexGrid1.set_ColAlignment(4, 7)
        myForm.MSHFlexGrid1.set_ColAlignment(5, 7)
        myForm.MSHFlexGrid1.set_ColAlignment(6, 7)
        myForm.MSHFlexGrid1.set_ColAlignment(7, 7)
        myForm.MSHFlexGrid1.set_ColAlignment(8, 7)
        ' The fixed heading row gets the same alignments as the body, so each heading sits over
        ' its figures.
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myForm.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        ' Data starts at row 2, leaving row 1 blank under the headings. From here on, lngrows is
        ' always the next row to write.
        lngrows = 2
        grandCr = 0
        grandDr = 0
        totDebit = 0
        totCredit = 0
        opPos = 0
        opNeg = 0
        opDr = 0
        opCr = 0
        ' partytot holds a cleaned account name. acc3field, acc31, acc32 and acc33 are SQL column
        ' lists that gain one item per type 20 account. They let each union query below return one
        ' column per such account.
        Dim partytot As String = ""
        Dim acc33 As String = ""
        Dim acc31 As String = ""
        Dim acc32 As String = ""
        Dim acc3field As String = ""
        ' fromyearstart is True when the period starts on or before the company year start. The
        ' opening of type 20 accounts then comes from stored party figures instead of the
        ' opening-window queries.
        Dim fromyearstart As Boolean = False

        ' rsstockinhandclo2 holds opening tax movements per account, and rssalecl2 holds period
        ' tax movements split by document type. rsopcr and rsopdr hold opening ledger credits and
        ' debits, and rsstrincl2 and rspurcl2 hold period ledger credits and debits.
        Dim rsstockinhandclo2 As New ADODB.Recordset
        Dim rssalecl2 As New ADODB.Recordset
        Dim rsopcr As New ADODB.Recordset
        Dim rsopdr As New ADODB.Recordset
        Dim rsstrincl2 As New ADODB.Recordset
        Dim rspurcl2 As New ADODB.Recordset

        ' The opening window runs from openfrom to olddate. For example, with yearfrom 1 April and
        ' cdt1 1 May, olddate is 30 April, so opening figures cover 1–30 April.
        Dim openfrom As Date = yearfrom
        Dim olddate As Date

        ' When the period starts at or before the year start, olddate is cdt1 itself and
        ' fromyearstart is set. The opening tax query is then not run, and stored opening figures
        ' are used instead.
        If yearfrom >= cdt1 Then
            fromyearstart = True
            olddate = cdt1
        Else
            olddate = cdt1.AddDays(-1)
        End If

        ' olddate1 and olddate2 bound the period tax queries and are equal to cdt1 and cdt2.
        Dim olddate1 As Date = cdt1
        Dim olddate2 As Date = cdt2

        ' The progress window is opened here and closed at the end of the method. The
        ' JK_ReSetProgressbar checks below can end the method early.
        Call JK_ShowProgressbar("Trial Balance Group Wise Report ", "Preparing...", myForm, 0, 0, "")

        ' Lists every party whose accounttype is 20, one row per distinct name, code, tax percent,
        ' structure name and GST type, ordered by name. Each row adds one column to each of the
        ' four lists built below.
        sql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pname"
        rsttrscr1.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
        dtdynamic1 = 0

        ' With no type 20 accounts, none of the tax or ledger preparation below runs and its six
        ' recordsets stay closed. The State = 1 checks in the account loop then add nothing from
        ' them.
        If Val(rsttrscr1.RecordCount) > 0 Then
            ' A True result ends the method at once, before any figures are written.
            If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                Exit Sub
            End If
            Do While Not rsttrscr1.EOF
                ' Dots become "@" and spaces are dropped to match the column naming. For example,
                ' pcode 45 with pname "Tax 5.0" refers to column [45_Tax5@0].
                partytot = rsttrscr1.Fields("pname").Value.ToString
                partytot = partytot.Replace(".", "@").Replace(" ", "")
                ' Val turns a non-numeric code into 0.
                lpcode = Val(rsttrscr1.Fields("pcode").Value.ToString)
                ' acc3field sums each account's own column [pcode_name] from the joined tables,
                ' turns a null sum into 0 and names it [PMS2pcode]. Items are joined with commas,
                ' and the first item has no leading comma.
                If acc3field = "" Then
                    acc3field = "iif(SUM([" & lpcode & "_" & partytot & "]) is null,0,SUM([" & lpcode & "_" & partytot & "])) as [PMS2" & lpcode & "]"
                Else
                    acc3field = acc3field & "," & "iif(SUM([" & lpcode & "_" & partytot & "]) is null,0,SUM([" & lpcode & "_" & partytot & "])) as [PMS2" & lpcode & "]"
                End If
                ' acc31 re-sums [PMS2pcode] into [PMSpcode] and keeps the sign. It is used where a
                ' document should raise the account's balance.
                If acc31 = "" Then
                    acc31 = "iif(SUM([PMS2" & lpcode & "]) is null,0,SUM([PMS2" & lpcode & "])) as [PMS" & lpcode & "]"
                Else
                    acc31 = acc31 & "," & "iif(SUM([PMS2" & lpcode & "]) is null,0,SUM([PMS2" & lpcode & "])) as [PMS" & lpcode & "]"
                End If

                ' acc32 is the same sum multiplied by −1. In the opening query it makes sales,
                ' transfers out and debit notes lower the balance; for example, 180 becomes −180.
                If acc32 = "" Then
                    acc32 = "iif(SUM([PMS2" & lpcode & "]) is null,0,SUM([PMS2" & lpcode & "]))*(-1) as [PMS" & lpcode & "]"
                Else
                    acc32 = acc32 & "," & "iif(SUM([PMS2" & lpcode & "]) is null,0,SUM([PMS2" & lpcode & "]))*(-1) as [PMS" & lpcode & "]"
                End If

                ' acc33 is the outermost sum. It names each column by the bare account number, for
                ' example [45], which is why the account loop reads these recordsets with
                ' Fields(pcode.ToString).
                If acc33 = "" Then
                    acc33 = "iif(SUM([PMS" & lpcode & "]) is null,0,SUM([PMS" & lpcode & "])) as [" & lpcode & "]"
                Else
                    acc33 = acc33 & "," & "iif(SUM([PMS" & lpcode & "]) is null,0,SUM([PMS" & lpcode & "])) as [" & lpcode & "]"
                End If
                rsttrscr1.MoveNext()
            Loop
            ' Closed after the lists are built. The same variable is reopened later for each
            ' account's period ledger credits.
            If rsttrscr1.State = ADODB.ObjectStateEnum.adStateOpen Then rsttrscr1.Close()

            If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                Exit Sub
            End If

            'opening stock in hand up to the day before the period
            salesql = ""
            ' The opening sales part: mrsql3 gives one row per sale line in the opening window,
            ' with every account's tax column. mrsql4 maps each tax name of taxplan rows with
            ' applicablefor 1 to its account, summing only GST type 0, 1 and 2 percentages.
            ' Joining taxper to taxname and grouping by account gives signed totals per account,
            ' negated through acc32.
            salesql = "Select mrsql4.account as [acct3]," & acc32 & " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            toutsql = ""
            ' Same shape for transfers out, restricted to postinginaccount = True and negated
            ' through acc32.
            toutsql = "Select mrsql4.account as [acct3]," & acc32 & " from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            creditsql = ""
            ' Same shape for credit notes, posted only. The sign is kept through acc31, and the
            ' tax name comes from CreditDETAIL.taxtype. The sale join matches retinvno either
            ' whole or from its sixth character on.
            creditsql = "Select mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & acc3field & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            pursql = ""
            ' Same shape for purchases, dated by sdate and linked to pur_TaxAc through
            ' purchase.sno. It uses taxplan rows with applicablefor 2 and keeps the sign.
            pursql = "Select mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'S' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "#  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            tinsql = ""
            ' Same shape for transfers in, posted only, dated by sdate, applicablefor 2, with the
            ' sign kept.
            tinsql = "Select mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'S' as doctype,TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "#  group by TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            debitsql = ""
            ' Same shape for debit notes, posted only, applicablefor 2, negated through acc32.
            ' Returns are linked to purchase by joining invoice number and date as one text.
            debitsql = "Select mrsql4.account as [acct3]," & acc32 & " from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & acc3field & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by mrsql4.account "
            ' Unions the six parts and sums per account into columns named by account number. For
            ' example, for account 45, purchase tax 300 and sales tax 180 give 300 + (−180) = 120
            ' in column [45] of the row whose accnt is 45.
            If fromyearstart = False Then
                sql = "Select [acct3] as [accnt]," & acc33 & " from( " & pursql & " union all " & tinsql & " union all " & creditsql & " union all " & salesql & " union all " & toutsql & " union all " & debitsql & ") group by [acct3]"
                rsstockinhandclo2.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
            End If

            'stock movement within the period
            salesql = ""
            ' The period versions use cdt1 to cdt2 and keep every sign through acc31. They also
            ' tag each part with a doctype; sales are 'S'.
            salesql = "Select doctype,mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(olddate1, "MM/dd/yyyy") & "# and #" & Format(olddate2, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            toutsql = ""
            ' Transfers out are tagged 'S', posted only.
            toutsql = "Select doctype,mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(olddate1, "MM/dd/yyyy") & "# and #" & Format(olddate2, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            creditsql = ""
            ' Credit notes are tagged 'P', although their tax names are still mapped through
            ' applicablefor 1.
            creditsql = "Select doctype,mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'P' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & acc3field & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(olddate1, "MM/dd/yyyy") & "# and #" & Format(olddate2, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            pursql = ""
            ' Purchases are tagged 'P'.
            pursql = "Select doctype,mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'P' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(olddate1, "MM/dd/yyyy") & "# and #" & Format(olddate2, "MM/dd/yyyy") & "#  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            tinsql = ""
            ' Transfers in are tagged 'P', posted only.
            tinsql = "Select doctype,mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'P' as doctype,TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & acc3field & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(olddate1, "MM/dd/yyyy") & "# and #" & Format(olddate2, "MM/dd/yyyy") & "#  group by TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            debitsql = ""
            ' Debit notes are tagged 'S', although their tax names are mapped through
            ' applicablefor 2.
            debitsql = "Select doctype,mrsql4.account as [acct3]," & acc31 & " from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & acc3field & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(olddate1, "MM/dd/yyyy") & "# and #" & Format(olddate2, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by doctype,mrsql4.account "
            ' Grouping by doctype and account gives each account up to two rows. 'P' rows later go
            ' to the Debit column and 'S' rows to the Credit column. For example, purchase tax 300
            ' plus credit-note tax 20 gives a 'P' row of 320.
            sql = "Select doctype,[acct3] as [accnt]," & acc33 & " from( " & pursql & " union all " & tinsql & " union all " & creditsql & " union all " & salesql & " union all " & toutsql & " union all " & debitsql & ") group by doctype,[acct3]"
            rssalecl2.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

            'opening ledger postings
            strsql1 = "select moneydetail.pcode,sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by moneydetail.pcode"
            strsql2 = "select voucherdetail.pcode,sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
            strsql3 = "select journaldetail.pcode,sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by journaldetail.pcode"
            dynsql4 = "select footerdetail.pcode,sum(footerdetail.cramount) as mfromtot from footerdetail where footerdetail.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by footerdetail.pcode"
            strsql5 = "select mjournaldetail.pcode,sum(mjournaldetail.cramount) as mfromtot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"
            ' Sums the five per-source credit totals by account into mfromtot2. An account with no
            ' postings has no row, which the RecordCount test in the loop handles.
            crsql = "select pcode,sum(mfromtot) as mfromtot2 from (" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ") group by pcode"
            ' Any earlier instance is closed and replaced with a fresh recordset before opening.
            If rsopcr.State = 1 Then rsopcr.Close()
            rsopcr = Nothing
            rsopcr = New ADODB.Recordset
            rsopcr.Open(crsql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
            ' The matching per-account debit totals for the opening window, summed into mtotot2.
            strsql1 = "select moneydetail.pcode,sum(moneydetail.dramount) as mtotot from  [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by moneydetail.pcode"
            strsql2 = "select voucherdetail.pcode,sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
            strsql3 = "select journaldetail.pcode,sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by journaldetail.pcode"
            dynsql4 = "select footerdetail.pcode,sum(footerdetail.dramount) as mtotot from footerdetail where footerdetail.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by footerdetail.pcode"
            strsql5 = "select mjournaldetail.pcode,sum(mjournaldetail.dramount) as mtotot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(openfrom, "MM/dd/yyyy") & "# and #" & Format(olddate, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"
            drsql = "select pcode,sum(mtotot) as mtotot2 from (" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ") group by pcode"
            If rsopdr.State = 1 Then rsopdr.Close()
            rsopdr = Nothing
            rsopdr = New ADODB.Recordset
            rsopdr.Open(drsql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

            'ledger postings within the period
            strsql1 = "select moneydetail.pcode,sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by moneydetail.pcode"
            strsql2 = "select voucherdetail.pcode,sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
            strsql3 = "select journaldetail.pcode,sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by journaldetail.pcode"
            dynsql4 = "select footerdetail.pcode,sum(footerdetail.cramount) as mfromtot from footerdetail where footerdetail.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by footerdetail.pcode"
            strsql5 = "select mjournaldetail.pcode,sum(mjournaldetail.cramount) as mfromtot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"
            crsql = "select pcode,sum(mfromtot) as mfromtot2 from (" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ") group by pcode"
            If rsstrincl2.State = 1 Then rsstrincl2.Close()
            rsstrincl2 = Nothing
            rsstrincl2 = New ADODB.Recordset
            rsstrincl2.Open(crsql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
            ' The period ledger debits for type 20 accounts, summed into mtotot2.
            strsql1 = "select moneydetail.pcode,sum(moneydetail.dramount) as mtotot from  [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by moneydetail.pcode"
            strsql2 = "select voucherdetail.pcode,sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
            strsql3 = "select journaldetail.pcode,sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by journaldetail.pcode"
            dynsql4 = "select footerdetail.pcode,sum(footerdetail.dramount) as mtotot from footerdetail where footerdetail.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by footerdetail.pcode"
            strsql5 = "select mjournaldetail.pcode,sum(mjournaldetail.dramount) as mtotot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"
            drsql = "select pcode,sum(mtotot) as mtotot2 from (" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ") group by pcode"
            If rspurcl2.State = 1 Then rspurcl2.Close()
            rspurcl2 = Nothing
            rspurcl2 = New ADODB.Recordset
            rspurcl2.Open(drsql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

        End If
        ' Checked again before the lookup recordsets and the main loop.
        If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
            Exit Sub
        End If

        ' Reads the DEFAULTINDIRECTEXPENSE setting. The field name is compared after trimming and
        ' upper-casing.
        sql = "Select FieldValue1 from parameter2 where ucase(ltrim(rtrim(FieldName1)))='DEFAULTINDIRECTEXPENSE'"
        rsdiscountac.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' lcompcode2 ends as the stored code when a party with that code exists. In every other
        ' case, including a closed or empty result, it is 9.
        If rsdiscountac.State = 1 Then
            If rsdiscountac.RecordCount > 0 Then
                sql = "select pcode from party where pcode=" & rsdiscountac.Fields("FieldValue1").Value
                rspartyall = Nothing
                rspartyall = New ADODB.Recordset
                rspartyall.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                lcompcode2 = 9
                If rspartyall.RecordCount > 0 Then
                    lcompcode2 = rsdiscountac.Fields("FieldValue1").Value
                Else
                    lcompcode2 = 9
                End If
            Else
                lcompcode2 = 9
            End If
        Else
            lcompcode2 = 9
        End If
        rsdiscountac = Nothing

        ' rsgroupclo1 drives the main loop, one pass per group in name order.
        sql = "select groupaccount.* from groupaccount order by groupname "
        rsgroupclo1 = Nothing
        rsgroupclo1 = New ADODB.Recordset
        rsgroupclo1.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

        ' rsparcl1 provides group-name lookups by Filter while the picker grid is scanned.
        sql = "select groupaccount.groupname,groupaccount.groupaccno from groupaccount order by groupaccount.groupname"
        rsparcl1 = Nothing
        rsparcl1 = New ADODB.Recordset
        rsparcl1.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

        ' rspartyall is filtered by pcode for each account instead of querying per account.
        sql = "select * from party order by pname"
        rspartyall = Nothing
        rspartyall = New ADODB.Recordset
        rspartyall.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

        ' rsdistrict supplies the district name shown in the HQtr column.
        sql = "select * from district order by districtname"
        rsdistrict = Nothing
        rsdistrict = New ADODB.Recordset
        rsdistrict.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

        ' rsparameter supplies the saved opening stock value used for account 4.
        sql = "select * from parameter"
        rsparameter = Nothing
        rsparameter = New ADODB.Recordset
        rsparameter.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Two more rows are added, giving five rows while the next row to write is 2. Each later
        ' write adds one row, so three spare rows always trail the last written line, which the
        ' footer placement relies on.
        myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
        myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1

        grpcount = 0
        itemp = 0

        ' With no groups, the method returns with only the headings in the grid.
        If rsgroupclo1.RecordCount > 0 Then
            Do While Not rsgroupclo1.EOF
                grpcount = grpcount + 1
                rsgroupclo1.MoveNext()
            Loop
        Else
            Exit Sub
        End If

        If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
            Exit Sub
        End If

        ' The count loop left the cursor at EOF, so it is rewound before the main loop.
        If rsgroupclo1.RecordCount > 0 Then
            rsgroupclo1.MoveFirst()
        End If

        ' For each group, the accounts are processed, their figures are accumulated, and a heading
        ' and group total are written when the rules below allow.
        Do While Not rsgroupclo1.EOF

            groupcode = rsgroupclo1.Fields("groupaccno").Value
            groupname = rsgroupclo1.Fields("groupname").Value

            ' A party belongs to a group when its accounttype equals the group number. Str puts a
            ' leading space before positive numbers, and LTrim removes it.
            sql = "select party.* from  party where accounttype = " & LTrim(Str(groupcode)) & " order by pname"
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            rsparty.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Group totals and flags start fresh for every group. lngCount 1 means the heading has
            ' not been written yet.
            lngCount = 1
            grpCredit = 0
            grpDebit = 0
            grpClDr = 0
            grpClCr = 0
            grpBal = 0
            grpOpDr = 0
            grpOpCr = 0
            k = 0
            postyn = 0
            ' Scans the picker form's second grid through Sk_ModCusparty.SK_FrmCusparty. postyn
            ' becomes 1 only when a row's column-1 text both equals this group's name and compares
            ' equal to 0, and the group named in column 2 has number 20. The first such row ends
            ' the scan.
            For m = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If groupname = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 1) Then
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 1) = 0 Then
                        grodownname = ""
                        grodownname = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 2)
                        rsparcl = Nothing
                        rsparcl = New ADODB.Recordset
                        ' rsparcl names the same recordset as rsparcl1, so the Filter narrows
                        ' rsparcl1 itself. It is not cleared afterwards; the next Filter replaces
                        ' it.
                        rsparcl = rsparcl1
                        rsparcl.Filter = "groupname ='" & grodownname & "'"
                        If rsparcl.RecordCount > 0 Then
                            ' Group number 20 is the accounttype used for the tax accounts
                            ' collected above.
                            If rsparcl.Fields("groupaccno").Value = 20 Then
                                postyn = 1
                                rsparcl = Nothing
                                Exit For
                            End If
                            rsparcl = Nothing
                        End If
                    End If
                End If
            Next
            ' A summary group gets no account lines. Its opening comes from
            ' MR_ReturnBalanceTaxSumm, and its movements from MR_ReturnTaxSumm types 1 and 2. Only
            ' the group and report totals are updated.
            If postyn = 1 Then

                ' The opening balance is taken as of cdt1 with debit positive, then split by sign
                ' below.
                accbal = MR_ReturnBalanceTaxSumm(constring, pcode, cdt1, rspurac, rssaleac)
                bal = accbal
                ' A balance of 0 or more is a debit. A negative balance becomes a positive credit;
                ' for example, −75 gives balCr 75.
                If accbal >= 0 Then
                    balDr = accbal
                Else
                    balCr = accbal * -1
                End If
                grpBal = grpBal + bal
                ' opPos and opNeg keep signed opening balances apart, so a negative balance lowers
                ' opNeg.
                If bal >= 0 Then
                    opPos = opPos + bal
                Else
                    opNeg = opNeg + bal
                End If

                dtTmp1 = cdt1
                dttmp2 = cdt2

                dtTmp5 = 0
                ' The type 1 total is added to the Debit column and to the balance.
                dtTmp6 = MR_ReturnTaxSumm(constring, pcode, dtTmp1, dttmp2, 1, rspurac, rssaleac)
                dtTmp5 = dtTmp5 + dtTmp6
                tottaxval2 = tottaxval2 + dtTmp5
                accbal = accbal + dtTmp5
                cpcode = cpcode + dtTmp5

                dtTmp5 = 0
                ' The type 2 total is negated into the Credit column. For example, −300 adds 300
                ' to the credit and lowers the balance by 300.
                dtTmp6 = MR_ReturnTaxSumm(constring, pcode, dtTmp1, dttmp2, 2, rspurac, rssaleac)
                dtTmp5 = dtTmp5 + dtTmp6
                tottaxval = tottaxval + (dtTmp5 * -1)
                accbal = accbal - (dtTmp5 * -1)
                cpcode = cpcode - (dtTmp5 * -1)

                ' Only totals are updated here; no grid line is written for a summary group.
                opDr = opDr + balDr
                opCr = opCr + balCr

                grpOpDr = grpOpDr + balDr
                grpOpCr = grpOpCr + balCr

                totDebit = totDebit + tottaxval2
                totCredit = totCredit + tottaxval

                grpCredit = grpCredit + tottaxval
                grpDebit = grpDebit + tottaxval2

                ' A positive closing balance goes to Cl Dr. A zero or negative balance goes to Cl
                ' Cr as a positive amount.
                If accbal > 0 Then
                    grandDr = grandDr + accbal
                    grpClDr = grpClDr + accbal
                Else
                    grandCr = grandCr + (accbal * -1)
                    grpClCr = grpClCr + (accbal * -1)
                End If
            Else
                ' The normal path processes every account of the group in name order.
                lngRecs = 0
                j = 0
                Do While Not rsparty.EOF

                    j = j + 1
                    ' Per-account figures are reset so nothing carries over from the previous
                    ' account. postflag 0 lets the general ledger totals apply later.
                    balDr = 0
                    balCr = 0
                    tottaxval = 0
                    tottaxval2 = 0
                    accbal = 0
                    postflag = 0
                    pcode = rsparty.Fields("pcode").Value
                    rsparty1 = Nothing
                    rsparty1 = New ADODB.Recordset
                    ' rsparty1 and rspartyall are the same recordset, so the pcode Filter narrows
                    ' rspartyall. A RecordCount above 0 means the account was found.
                    rsparty1 = rspartyall
                    rsparty1.Filter = "pcode =" & pcode
                    strpname = " "

                    If rsparty1.RecordCount > 0 Then
                        rsdistrict1 = Nothing
                        rsdistrict1 = New ADODB.Recordset
                        rsdistrict1 = rsdistrict
                        ' The district is matched as text on partydistrict. When there is no
                        ' match, HQtr shows a single space.
                        rsdistrict1.Filter = "districtno ='" & rsparty1.Fields("partydistrict").Value & "'"
                        If rsdistrict1.RecordCount > 0 Then
                            strpname = rsdistrict1.Fields("districtname").Value
                            rsdistrict1 = Nothing
                        Else
                            rsdistrict1 = Nothing
                            strpname = " "
                        End If

                        ' The account type is tested first, so a type 20 account takes the tax
                        ' path even if its code is 8, 9, 10 or 4.
                        accountype = rsparty1.Fields("accounttype").Value
                        If accountype = 20 Then
                            accbal = 0
                            ' After the year start, the opening is the opening-window tax total
                            ' for this account, read from column [pcode] of the row whose accnt
                            ' equals pcode.
                            If fromyearstart = False Then
                                rsstockinhandclo2.Filter = "accnt=" & pcode
                                If rsstockinhandclo2.State = 1 Then
                                    If rsstockinhandclo2.RecordCount > 0 Then
                                        ' The column name is the account number built by acc33.
                                        accbal = rsstockinhandclo2.Fields(pcode.ToString).Value
                                    End If
                                End If
                                rsstockinhandclo2.Filter = ADODB.FilterGroupEnum.adFilterNone
                            ElseIf fromyearstart = True Then
                                ' At the year start, the opening is the stored dropening minus
                                ' cropening; for example, 500 − 120 = 380 Dr.
                                rspurac.Filter = "pcode=" & pcode
                                accbal = Val(rspurac.Fields("dropening").Value.ToString) - Val(rspurac.Fields("cropening").Value.ToString)
                                rspurac.Filter = ADODB.FilterGroupEnum.adFilterNone
                            End If
                            ' Opening-window ledger credits are subtracted and debits added. For
                            ' example, a tax total of 500, credits of 200 and debits of 50 give
                            ' 500 − 200 + 50 = 350 Dr.
                            If fromyearstart = False Then
                                rsopcr.Filter = "pcode=" & LTrim(Str(pcode))
                                If rsopcr.State = 1 Then
                                    If rsopcr.RecordCount > 0 Then
                                        accbal = accbal - Val(rsopcr.Fields("mfromtot2").Value.ToString)
                                    End If
                                End If
                                rsopcr.Filter = ADODB.FilterGroupEnum.adFilterNone

                                rsopdr.Filter = "pcode=" & LTrim(Str(pcode))
                                If rsopdr.State = 1 Then
                                    If rsopdr.RecordCount > 0 Then
                                        accbal = accbal + Val(rsopdr.Fields("mtotot2").Value.ToString)
                                    End If
                                End If
                                rsopdr.Filter = ADODB.FilterGroupEnum.adFilterNone
                            End If

                        ElseIf pcode = 8 Then
                            ' Codes 8, 9 and 10 get their opening from dedicated helpers covering
                            ' the year start to the day before cdt1.
                            accbal = MR_ReturnRoundBalance(constring, pcode, yearfrom, cdt1.AddDays(-1), rspurac, rssaleac)
                        ElseIf pcode = 9 Then
                            accbal = MR_ReturnDiscountBalance(constring, pcode, yearfrom, cdt1.AddDays(-1), rspurac, rssaleac)
                        ElseIf pcode = 10 Then
                            accbal = MR_ReturnFreightBalance(constring, pcode, yearfrom, cdt1.AddDays(-1), rspurac, rssaleac)
                        ElseIf pcode = 4 Then
                            ' Account 4 has an opening only when stype is 1. The computed stock
                            ' total up to the day before cdt1 is proposed, and a saved nonzero
                            ' opstockvalue replaces it.
                            If stype = 1 Then
                                accbal = MR_ReturnOpeningStockValueTotal(constring, yearfrom, cdt1.AddDays(-1), 1)
                                If rsparameter.Fields("opstockvalue").Value <> 0 Then
                                    accbal = rsparameter.Fields("opstockvalue").Value
                                End If
                                ' InputBox returns text. Cancel returns an empty string, which
                                ' cannot convert to Double, so the assignment is skipped and the
                                ' proposed value stays.
                                accbal = InputBox("Enter Opening Stock Value", "", Format(accbal, "#########0.00"))
                                ' The value is written only when nothing was stored before.
                                ' rsparameter was read before the prompt, so an edit to an already
                                ' stored value is not saved here, while ProfitLossAc_MAIN writes
                                ' any change.
                                If rsparameter.Fields("opstockvalue").Value = 0 Then
                                    sql = "update parameter set opstockvalue=" & accbal
                                    dbconn.Execute(sql)
                                End If
                            Else
                                ' With stype other than 1, account 4 opens at zero.
                                accbal = 0
                            End If
                        Else
                            ' Every other account gets its opening from MR_ReturnBalance as of
                            ' cdt1.
                            accbal = MR_ReturnBalance(constring, pcode, cdt1, 1, 1, rspurac, rssaleac)
                        End If
                        ' bal keeps the signed opening. balDr and balCr hold its split for the
                        ' opening columns.
                        bal = accbal
                        If accbal >= 0 Then
                            balDr = accbal
                        Else
                            balCr = accbal * (-1)
                        End If
                        pname = rsparty1.Fields("pname").Value
                        rsparty1 = Nothing
                    Else
                        rsparty1 = Nothing
                        ' A missing account shows a message each time and keeps zero opening
                        ' figures. The period movements below still apply to its code.
                        MsgBox("party Not Found")
                    End If
                    ' Fixed account codes take summary movements over P_Dt1 to P_Dt2: 2 from
                    ' purchases and transfers in, 7 from credit notes, 3 from sales, 6 from debit
                    ' notes, and 8, 9 and 10 from helpers.
                    If pcode = 2 Then
                        If ptype = 1 Then
                            ' With ptype 1 the purchase total is invamt. Otherwise it is total +
                            ' exciseamt + kotamt − proddis; for example, 1000 + 50 + 20 − 30 =
                            ' 1040. Purchases are not filtered by postinginaccount.
                            sql = "select sum(purchase.invamt) as puractot from  purchase where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                            rspur = Nothing
                            rspur = New ADODB.Recordset
                            rspur.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        Else
                            sql = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from  purchase where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                            rspur = Nothing
                            rspur = New ADODB.Recordset
                            rspur.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        End If
                        ' SUM over no rows gives Null, so each total is added only when present.
                        If Not IsDBNull(rspur.Fields("puractot").Value) Then
                            tottaxval2 = tottaxval2 + rspur.Fields("puractot").Value
                            accbal = accbal + rspur.Fields("puractot").Value
                            cpcode = cpcode + rspur.Fields("puractot").Value
                        End If

                        If ptype = 1 Then
                            ' Transfers in count only when posted. Their non-invamt form is total
                            ' + kotamt − proddis, without excise.
                            sql = "select sum(transferin.invamt) as puractot from  transferin where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true "
                            rstrfinac = Nothing
                            rstrfinac = New ADODB.Recordset
                            rstrfinac.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        Else
                            sql = "select sum(transferin.total+transferin.kotamt-transferin.proddis) as puractot from  transferin where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true "
                            rstrfinac = Nothing
                            rstrfinac = New ADODB.Recordset
                            rstrfinac.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        End If
                        If Not IsDBNull(rstrfinac.Fields("puractot").Value) Then
                            tottaxval2 = tottaxval2 + rstrfinac.Fields("puractot").Value
                            accbal = accbal + rstrfinac.Fields("puractot").Value
                            cpcode = cpcode + rstrfinac.Fields("puractot").Value
                        End If
                        ' Both recordsets are closed so the next account can reopen them.
                        If rspur.State = 1 Then rspur.Close()
                        If rstrfinac.State = 1 Then rstrfinac.Close()

                    ElseIf pcode = 7 Then
                        ' Credit notes (amount − lessdiscount) go to the Debit column and raise
                        ' the balance.
                        sql = "select sum(credit.amount - credit.lessdiscount) as puractot from  credit where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true"
                        rscreditac = Nothing
                        rscreditac = New ADODB.Recordset
                        rscreditac.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rscreditac.Fields("puractot").Value) Then
                            tottaxval2 = tottaxval2 + rscreditac.Fields("puractot").Value
                            accbal = accbal + rscreditac.Fields("puractot").Value
                            cpcode = cpcode + rscreditac.Fields("puractot").Value
                        End If
                        If rscreditac.State = 1 Then rscreditac.Close()

                    ElseIf pcode = 3 Then
                        ' Retail sales, wholesale and posted transfers out, each total −
                        ' prodwisediscount, go to the Credit column. For example, 5000 + 2000 +
                        ' 300 gives a credit of 7300 and lowers the balance by 7300.
                        sql = "select sum(sale.total - sale.prodwisediscount) as saleactot from  sale where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                        rssale = Nothing
                        rssale = New ADODB.Recordset
                        rssale.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rssale.Fields("saleactot").Value) Then
                            tottaxval = tottaxval + rssale.Fields("saleactot").Value
                            accbal = accbal - rssale.Fields("saleactot").Value
                            cpcode = cpcode - rssale.Fields("saleactot").Value
                        End If
                        sql = "select sum(wholesale.total - wholesale.prodwisediscount) as saleactot from  wholesale where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " #"
                        rssalewholedr = Nothing
                        rssalewholedr = New ADODB.Recordset
                        rssalewholedr.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rssalewholedr.Fields("saleactot").Value) Then
                            tottaxval = tottaxval + rssalewholedr.Fields("saleactot").Value
                            accbal = accbal - rssalewholedr.Fields("saleactot").Value
                            cpcode = cpcode - rssalewholedr.Fields("saleactot").Value
                        End If
                        sql = "select sum(transferout.total - transferout.prodwisediscount) as saleactot from  transferout where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true "
                        rsstroutdr = Nothing
                        rsstroutdr = New ADODB.Recordset
                        rsstroutdr.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rsstroutdr.Fields("saleactot").Value) Then
                            tottaxval = tottaxval + rsstroutdr.Fields("saleactot").Value
                            accbal = accbal - rsstroutdr.Fields("saleactot").Value
                            cpcode = cpcode - rsstroutdr.Fields("saleactot").Value
                        End If

                        If rssale.State = 1 Then rssale.Close()
                        If rssalewholedr.State = 1 Then rssalewholedr.Close()
                        If rsstroutdr.State = 1 Then rsstroutdr.Close()

                    ElseIf pcode = 6 Then
                        ' Posted debit notes (amount − lessdiscount) go to the Credit column and
                        ' lower the balance.
                        sql = "select sum(debit.amount-debit.lessdiscount) as saleactot from  debit where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true"
                        rsdebitac = Nothing
                        rsdebitac = New ADODB.Recordset
                        rsdebitac.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rsdebitac.Fields("saleactot").Value) Then
                            tottaxval = tottaxval + rsdebitac.Fields("saleactot").Value
                            accbal = accbal - rsdebitac.Fields("saleactot").Value
                            cpcode = cpcode - rsdebitac.Fields("saleactot").Value
                        End If
                        If rsdebitac.State = 1 Then rsdebitac.Close()

                    ElseIf pcode = 4 Then

                    ElseIf pcode = 8 Then
                        ' postflag 1 keeps the general ledger totals below from being added for
                        ' code 8. Its movements come only from MR_ReturnRound: type 1 to debit,
                        ' and type 2 negated to credit.
                        postflag = 1
                        dtTmp1 = cdt1
                        dttmp2 = cdt2
                        dtTmp5 = 0
                        dtTmp6 = MR_ReturnRound(constring, pcode, dtTmp1, dttmp2, 1, rspurac, rssaleac)
                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval2 = tottaxval2 + dtTmp5
                        accbal = accbal + dtTmp5
                        cpcode = cpcode + dtTmp5

                        dtTmp5 = 0
                        dtTmp6 = MR_ReturnRound(constring, pcode, dtTmp1, dttmp2, 2, rspurac, rssaleac)
                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval = tottaxval + (dtTmp5 * -1)
                        accbal = accbal - (dtTmp5 * -1)
                        cpcode = cpcode - (dtTmp5 * -1)

                    ElseIf pcode = 9 Then
                        ' Code 9 follows the same pattern with MR_ReturnDiscount.
                        postflag = 1
                        dtTmp1 = cdt1
                        dttmp2 = cdt2
                        dtTmp5 = 0
                        dtTmp6 = MR_ReturnDiscount(constring, pcode, dtTmp1, dttmp2, 1, rspurac, rssaleac)
                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval2 = tottaxval2 + dtTmp5
                        accbal = accbal + dtTmp5
                        cpcode = cpcode + dtTmp5

                        dtTmp5 = 0
                        dtTmp6 = MR_ReturnDiscount(constring, pcode, dtTmp1, dttmp2, 2, rspurac, rssaleac)
                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval = tottaxval + (dtTmp5 * -1)
                        accbal = accbal - (dtTmp5 * -1)
                        cpcode = cpcode - (dtTmp5 * -1)

                    ElseIf pcode = 10 Then
                        ' Code 10 follows the same pattern with MR_ReturnFreight.
                        postflag = 1
                        dtTmp1 = cdt1
                        dttmp2 = cdt2
                        dtTmp5 = 0
                        dtTmp6 = MR_ReturnFreight(constring, pcode, dtTmp1, dttmp2, 1, rspurac, rssaleac)
                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval2 = tottaxval2 + dtTmp5
                        accbal = accbal + dtTmp5
                        cpcode = cpcode + dtTmp5

                        dtTmp5 = 0
                        dtTmp6 = MR_ReturnFreight(constring, pcode, dtTmp1, dttmp2, 2, rspurac, rssaleac)
                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval = tottaxval + (dtTmp5 * -1)
                        accbal = accbal - (dtTmp5 * -1)
                        cpcode = cpcode - (dtTmp5 * -1)
                    End If


                    ' Type 20 accounts take their period movements from the recordsets prepared
                    ' before the loop.
                    If Val(accountype) = 20 Then
                        If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                            Exit Sub
                        End If
                        ' postflag 1 is needed because this block already adds the period ledger
                        ' totals from the same five sources. The general ledger step below would
                        ' otherwise count them a second time.
                        postflag = 1
                        dtTmp1 = cdt1
                        dttmp2 = cdt2
                        dtTmp5 = 0
                        dtTmp6 = 0
                        ' Debit = the 'P' tax row for this account plus the period ledger debits.
                        ' For example, 1000 + 200 = 1200.
                        rssalecl2.Filter = "accnt=" & pcode & " and doctype='P'"
                        If rssalecl2.State = 1 Then
                            If rssalecl2.RecordCount > 0 Then
                                dtTmp6 = rssalecl2.Fields(pcode.ToString).Value
                            End If
                        End If
                        rssalecl2.Filter = ADODB.FilterGroupEnum.adFilterNone

                        rspurcl2.Filter = "pcode=" & LTrim(Str(pcode))
                        If rspurcl2.State = 1 Then
                            If rspurcl2.RecordCount > 0 Then
                                dtTmp6 = dtTmp6 + Val(rspurcl2.Fields("mtotot2").Value.ToString)
                            End If
                        End If
                        rspurcl2.Filter = ADODB.FilterGroupEnum.adFilterNone

                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval2 = tottaxval2 + dtTmp5
                        accbal = accbal + dtTmp5
                        cpcode = cpcode + dtTmp5

                        dtTmp5 = 0
                        dtTmp6 = 0
                        ' Credit = the 'S' tax row plus the period ledger credits. For example,
                        ' 1500 + 100 = 1600.
                        rssalecl2.Filter = "accnt=" & pcode & " and doctype='S'"
                        If rssalecl2.State = 1 Then
                            If rssalecl2.RecordCount > 0 Then
                                dtTmp6 = rssalecl2.Fields(pcode.ToString).Value
                            End If
                        End If
                        rssalecl2.Filter = ADODB.FilterGroupEnum.adFilterNone

                        rsstrincl2.Filter = "pcode=" & LTrim(Str(pcode))
                        If rsstrincl2.State = 1 Then
                            If rsstrincl2.RecordCount > 0 Then
                                dtTmp6 = dtTmp6 + Val(rsstrincl2.Fields("mfromtot2").Value.ToString)
                            End If
                        End If
                        rsstrincl2.Filter = ADODB.FilterGroupEnum.adFilterNone

                        ' With the earlier opening of 350, the closing is 350 + 1200 − 1600 = −50,
                        ' shown as Cl Cr 50.
                        dtTmp5 = dtTmp5 + dtTmp6
                        tottaxval = tottaxval + dtTmp5
                        accbal = accbal - dtTmp5
                        cpcode = cpcode - dtTmp5

                    End If


                    ' Account 4 gets general ledger totals only when stype is 1; every other
                    ' account always gets them. Here the five detail tables are read by their own
                    ' mdate and pcode, and their sums are summed again.
                    If pcode = 4 Then
                        If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                            Exit Sub
                        End If
                        If stype = 1 Then
                            strsql1 = "select sum(moneydetail.cramount) as mtotfrom from  moneydetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            strsql2 = "select sum(voucherdetail.cramount) as mtotfrom from  voucherdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            strsql3 = "select sum(journaldetail.cramount) as mtotfrom from  journaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            dynsql4 = "select sum(mjournaldetail.cramount) as mtotfrom from  mjournaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            strsql5 = "select sum(footerdetail.cramount) as mtotfrom from  footerdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            sql = "select sum(mtotfrom) as mtotfrom2 from(" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ")"
                            ' rsttrscr1 is reused for this account's ledger credits (mtotfrom2)
                            ' and rsttrsdb1 for its debits (mtotto2). Both are closed after each
                            ' account.
                            If rsttrscr1.State = 1 Then rsttrscr1.Close()
                            rsttrscr1 = Nothing
                            rsttrscr1 = New ADODB.Recordset
                            rsttrscr1.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

                            strsql1 = "select sum(moneydetail.dramount) as mtotto from  moneydetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            strsql2 = "select sum(voucherdetail.dramount) as mtotto from  voucherdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            strsql3 = "select sum(journaldetail.dramount) as mtotto from  journaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            dynsql4 = "select sum(mjournaldetail.dramount) as mtotto from  mjournaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            strsql5 = "select sum(footerdetail.dramount) as mtotto from  footerdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                            sql = "select sum(mtotto) as mtotto2 from(" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ")"
                            If rsttrsdb1.State = 1 Then rsttrsdb1.Close()
                            rsttrsdb1 = Nothing
                            rsttrsdb1 = New ADODB.Recordset
                            rsttrsdb1.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                        End If
                    Else
                        If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                            Exit Sub
                        End If
                        ' This is the same ledger query pair for every account other than 4. The
                        ' result is Null when the account has no postings.
                        strsql1 = "select sum(moneydetail.cramount) as mtotfrom from  moneydetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        strsql2 = "select sum(voucherdetail.cramount) as mtotfrom from  voucherdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        strsql3 = "select sum(journaldetail.cramount) as mtotfrom from  journaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        dynsql4 = "select sum(mjournaldetail.cramount) as mtotfrom from  mjournaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        strsql5 = "select sum(footerdetail.cramount) as mtotfrom from  footerdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        sql = "select sum(mtotfrom) as mtotfrom2 from(" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ")"
                        If rsttrscr1.State = 1 Then rsttrscr1.Close()
                        rsttrscr1 = Nothing
                        rsttrscr1 = New ADODB.Recordset
                        rsttrscr1.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

                        strsql1 = "select sum(moneydetail.dramount) as mtotto from  moneydetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        strsql2 = "select sum(voucherdetail.dramount) as mtotto from  voucherdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        strsql3 = "select sum(journaldetail.dramount) as mtotto from  journaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        dynsql4 = "select sum(mjournaldetail.dramount) as mtotto from  mjournaldetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        strsql5 = "select sum(footerdetail.dramount) as mtotto from  footerdetail where mdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                        sql = "select sum(mtotto) as mtotto2 from(" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & " union all " & strsql5 & ")"
                        If rsttrsdb1.State = 1 Then rsttrsdb1.Close()
                        rsttrsdb1 = Nothing
                        rsttrsdb1 = New ADODB.Recordset
                        rsttrsdb1.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)
                    End If

                    ' Documents where the party itself is the pcode count as debits: sales,
                    ' wholesale, posted transfers out and posted debit notes, each by gross.
                    strsql1 = "select sum(sale.gross) as saletot from  sale where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                    strsql2 = "select sum(wholesale.gross) as saletot from  wholesale where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                    strsql3 = "select sum(transferout.gross) as saletot from  transferout where invdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true and pcode = " & LTrim(Str(pcode))
                    dynsql4 = "select sum(debit.gross) as saletot from  debit where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true and pcode = " & LTrim(Str(pcode))
                    sql = "select sum(saletot) as saletot2 from(" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & dynsql4 & ")"
                    If rssalew.State = 1 Then rssalew.Close()
                    rssalew = Nothing
                    rssalew = New ADODB.Recordset
                    rssalew.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

                    ' Purchases and posted transfers in (invamt) and posted credit notes (gross)
                    ' count as credits for the party.
                    strsql1 = "select sum(purchase.invamt) as purtot from  purchase where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode))
                    strsql2 = "select sum(transferin.invamt) as purtot from  transferin where sdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and postinginaccount = true and pcode = " & LTrim(Str(pcode))
                    strsql3 = "select sum(credit.gross) as purtot from  credit where creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & " # and pcode = " & LTrim(Str(pcode)) & " and postinginaccount = true"
                    sql = "select sum(purtot) as purtot2 from(" & strsql1 & " union all " & strsql2 & " union all " & strsql3 & ")"
                    If rspurw.State = 1 Then rspurw.Close()
                    rspurw = Nothing
                    rspurw = New ADODB.Recordset
                    rspurw.Open(sql, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

                    ' Ledger totals apply only when postflag is 0: debits add and credits
                    ' subtract. For example, an opening of 1000 Dr with ledger debits 200, credits
                    ' 700 and sales of 500 closes at 1000 Dr.
                    If postflag = 0 Then
                        If rsttrsdb1.State = 1 Then
                            If Not IsDBNull(rsttrsdb1.Fields("mtotto2").Value) Then
                                tottaxval2 = tottaxval2 + rsttrsdb1.Fields("mtotto2").Value
                                accbal = accbal + rsttrsdb1.Fields("mtotto2").Value
                                cpcode = cpcode + rsttrsdb1.Fields("mtotto2").Value
                            End If
                        End If
                        If rsttrscr1.State = 1 Then
                            If Not IsDBNull(rsttrscr1.Fields("mtotfrom2").Value) Then
                                tottaxval = tottaxval + rsttrscr1.Fields("mtotfrom2").Value
                                accbal = accbal - rsttrscr1.Fields("mtotfrom2").Value
                                cpcode = cpcode - rsttrscr1.Fields("mtotfrom2").Value
                            End If
                        End If
                    End If


                    ' Document totals apply whatever postflag is.
                    If rssalew.State = 1 Then
                        If Not IsDBNull(rssalew.Fields("saletot2").Value) Then
                            tottaxval2 = tottaxval2 + rssalew.Fields("saletot2").Value
                            accbal = accbal + rssalew.Fields("saletot2").Value
                            cpcode = cpcode + rssalew.Fields("saletot2").Value
                        End If
                    End If

                    If rspurw.State = 1 Then
                        If Not IsDBNull(rspurw.Fields("purtot2").Value) Then
                            tottaxval = tottaxval + rspurw.Fields("purtot2").Value
                            accbal = accbal - rspurw.Fields("purtot2").Value
                            cpcode = cpcode - rspurw.Fields("purtot2").Value
                        End If
                    End If

                    ' All four per-account recordsets are closed so the next account reopens them
                    ' cleanly.
                    If rsttrscr1.State = 1 Then rsttrscr1.Close()
                    If rsttrsdb1.State = 1 Then rsttrsdb1.Close()
                    If rssalew.State = 1 Then rssalew.Close()
                    If rspurw.State = 1 Then rspurw.Close()
                    ' Account 4 is shown only when stype is 1. Its line is written without a zero
                    ' test or a group-list test. The group heading comes first when any figure is
                    ' nonzero or gtype is 0.
                    If pcode = 4 Then
                        If JK_ReSetProgressbar("Trial Balance Group Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                            Exit Sub
                        End If
                        If stype = 1 Then
                            ' lngCount 1 means this is the first line for the group, so the yellow
                            ' heading row is written first and lngCount becomes 2.
                            If (balDr <> 0 Or balCr <> 0 Or tottaxval <> 0 Or tottaxval2 <> 0 Or accbal <> 0 Or gtype = 0) And lngCount = 1 Then
                                myForm.MSHFlexGrid1.row = lngrows
                                myForm.MSHFlexGrid1.col = 1
                                myForm.MSHFlexGrid1.CellBackColor = Color.Yellow
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, LTrim(RTrim(rsgroupclo1.Fields("groupname").Value)))
                                myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
                                lngrows = lngrows + 1
                                lngCount = 2
                            End If
                            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 0, LTrim(RTrim(Str(rsparty.Fields("pcode").Value))))
                            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, LTrim(RTrim(rsparty.Fields("pname").Value)))
                            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 2, strpname)

                            ' This line uses > 0, so a zero balance goes to opNeg and adds
                            ' nothing.
                            If bal > 0 Then
                                opPos = opPos + bal
                            Else
                                opNeg = opNeg + bal
                            End If
                            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 3, Format(balDr, "########0.00"))

                            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 4, Format(balCr, "########0.00"))

                            grpBal = grpBal + bal

                            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 5, Format(tottaxval2, "########0.00"))
                            totDebit = totDebit + tottaxval2
                            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 6, Format(tottaxval, "########0.00"))

                            opDr = opDr + balDr
                            opCr = opCr + balCr

                            grpOpDr = grpOpDr + balDr
                            grpOpCr = grpOpCr + balCr
                            totCredit = totCredit + tottaxval
                            grpCredit = grpCredit + tottaxval
                            grpDebit = grpDebit + tottaxval2

                            If accbal > 0 Then
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 7, Format(Val(accbal), "########0.00"))
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 8, Format(0, "########0.00"))
                                ' Adding Format's text converts it back to a number rounded to two
                                ' decimals. For example, 123.456 adds 123.46 to the grand total,
                                ' while the group total takes the unrounded value.
                                grandDr = grandDr + Format(accbal, "##########0.00")
                                grpClDr = grpClDr + accbal
                            Else
                                ' A zero or negative closing is shown in Cl Cr as a positive
                                ' amount, with 0.00 in Cl Dr.
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 8, Format((Val(accbal) * -1), "########0.00"))
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 7, Format(0, "########0.00"))
                                grandCr = grandCr + Format((accbal * -1), "###########0.00")
                                grpClCr = grpClCr + (accbal * -1)
                            End If
                            ' Adding a row and advancing lngrows keeps the trailing spare rows
                            ' constant.
                            myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
                            lngrows = lngrows + 1
                        End If

                    Else
                        ' k is 1 when the group name equals one of the first ai entries of
                        ' groupstyle. With ai 0 the loop does not run and k stays 0.
                        k = 0
                        For m = 0 To ai - 1
                            If groupname = groupstyle(m) Then
                                k = 1
                                Exit For
                            End If
                        Next
                        ' Totals grow for every account whether its line is shown or not, so group
                        ' and report totals always cover the whole group.
                        grpBal = grpBal + bal
                        If bal >= 0 Then
                            opPos = opPos + bal
                        Else
                            opNeg = opNeg + bal
                        End If

                        opDr = opDr + balDr
                        opCr = opCr + balCr
                        grpOpDr = grpOpDr + balDr
                        grpOpCr = grpOpCr + balCr
                        totDebit = totDebit + tottaxval2
                        totCredit = totCredit + tottaxval
                        grpCredit = grpCredit + tottaxval
                        grpDebit = grpDebit + tottaxval2

                        ' The closing split into the group and grand totals, unrounded on this
                        ' path.
                        If accbal > 0 Then
                            grandDr = grandDr + accbal
                            grpClDr = grpClDr + accbal
                        Else
                            grandCr = grandCr + (accbal * -1)
                            grpClCr = grpClCr + (accbal * -1)
                        End If

                        ' Account lines and headings are written only for groups in the picked
                        ' list.
                        If k = 1 Then
                            ' The heading is written once per group, before its first shown line.
                            If (balDr <> 0 Or balCr <> 0 Or tottaxval <> 0 Or tottaxval2 <> 0 Or accbal <> 0 Or gtype = 0) And lngCount = 1 Then
                                myForm.MSHFlexGrid1.row = lngrows
                                myForm.MSHFlexGrid1.col = 1
                                myForm.MSHFlexGrid1.CellBackColor = Color.Yellow
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, LTrim(RTrim(rsgroupclo1.Fields("groupname").Value)))
                                myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
                                lngrows = lngrows + 1
                                lngCount = 2
                            End If
                            ' A line is shown when any figure is nonzero or when gtype is 0.
                            If balDr <> 0 Or balCr <> 0 Or tottaxval <> 0 Or tottaxval2 <> 0 Or accbal <> 0 Or gtype = 0 Then
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 0, LTrim(RTrim(Str(rsparty.Fields("pcode").Value))))
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, LTrim(RTrim(rsparty.Fields("pname").Value)))
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 2, strpname)

                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 3, Format(balDr, "########0.00"))

                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 4, Format(balCr, "#########0.00"))
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 5, Format(tottaxval2, "########0.00"))
                                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 6, Format(tottaxval, "########0.00"))
                                ' The closing is shown on one side only. The other side gets 0.00,
                                ' and a zero balance appears as 0.00 in both.
                                If accbal > 0 Then
                                    myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 7, Format(Val(accbal), "########0.00"))
                                    myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 8, Format(0, "########0.00"))
                                Else
                                    myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 8, Format((Val(accbal) * -1), "########0.00"))
                                    myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 7, Format(0, "########0.00"))
                                End If
                                myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
                                lngrows = lngrows + 1
                            End If
                        End If
                    End If
                    rsdate = cdt1
                    curbal = 0
                    rsparty.MoveNext()

                Loop
            End If
            ' A group total line is written when any group figure is nonzero or gtype is 0. An
            ' empty group is therefore listed only when gtype is 0.
            If grpOpDr <> 0 Or grpOpCr <> 0 Or grpDebit <> 0 Or grpCredit <> 0 Or grpClDr <> 0 Or grpClCr <> 0 Or gtype = 0 Then
                ' With k 0, no account line has written the heading, so the heading is added here
                ' above the total.
                If k = 0 Then
                    myForm.MSHFlexGrid1.row = lngrows
                    myForm.MSHFlexGrid1.col = 1
                    myForm.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, LTrim(RTrim(rsgroupclo1.Fields("groupname").Value)))
                    myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
                    lngrows = lngrows + 1
                    lngCount = 2
                End If
                ' The row is added before writing so the trailing spare rows stay three.
                myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, "Group Total:")
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 3, Format(grpOpDr, "########0.00"))

                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 4, Format(grpOpCr, "########0.00"))
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 5, Format(grpDebit, "########0.00"))
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 6, Format(grpCredit, "########0.00"))
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 7, Format(grpClDr, "########0.00"))
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 8, Format(grpClCr, "########0.00"))
                lngrows = lngrows + 1
            End If
            ' Moves on to the next group. The rows in rsgroupclo1 were counted before the loop,
            ' and the loop ends at EOF.
            rsgroupclo1.MoveNext()
        Loop

        ' Rows − 2 skips one blank row below the last line. For example, with the next free row 40
        ' and 43 rows, the difference line goes to row 41.
        lngrows = myForm.MSHFlexGrid1.Rows - 2
        myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
        ' The sides are compared as two-decimal text, so differences below half a paisa-level unit
        ' do not count.
        If Format(grandDr, "##########0.00") <> Format(grandCr, "##########0.00") Then
            myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, "Diff. In Trial")
            ' The gap is shown under the smaller side and added to it, so both grand totals match.
            ' For example, Dr 10500 and Cr 10450 put 50 in Cl Cr and make Cr 10500.
            If grandDr > grandCr Then
                diff = grandDr - grandCr
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 8, Format(diff, "########0.00"))
                grandCr = grandCr + diff
            ElseIf grandDr < grandCr Then
                diff = grandCr - grandDr
                myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 7, Format(diff, "########0.00"))
                grandDr = grandDr + diff
            End If
            lngrows = myForm.MSHFlexGrid1.Rows
            myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
        End If

        ' The totals line is placed two rows above the new grid end, leaving a blank row above it.
        ' In the example it is row 43 after a difference line, and row 42 without one.
        lngrows = myForm.MSHFlexGrid1.Rows - 2
        myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows + 1
        myForm.MSHFlexGrid1.row = lngrows
        myForm.MSHFlexGrid1.col = 1
        myForm.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' cdt2 is shown in the default date text form, unlike the fixed formats used elsewhere.
        myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 1, "As on " & cdt2)
        myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 3, Format(opDr, "########0.00"))
        myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 4, Format(opCr, "########0.00"))
        myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 5, Format(totDebit, "########0.00"))
        myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 6, Format(totCredit, "########0.00"))
        myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 7, Format(grandDr, "########0.00"))
        myForm.MSHFlexGrid1.set_TextMatrix(lngrows, 8, Format(grandCr, "########0.00"))

        ' The last trailing spare row is removed.
        myForm.MSHFlexGrid1.Rows = myForm.MSHFlexGrid1.Rows - 1

        If WindowRpt = True Then
            ' Window mode hands the rows shown to the print format picked in
            ' TrailBalanceAllRptSelection: every account and total line goes to temp3 under its
            ' group (opening Dr, opening Cr, debit, credit, closing with debit positive), and with
            ' the drill-down format (distributionparameter 9007) the group totals go to temp1 too.
            Dim drill As Integer = 0
            Dim rsrpt As New ADODB.Recordset
            ' drill becomes 1 when the chosen format text equals the headline10 of any layout row
            ' with remarksstyle 9007.
            rsrpt.Open("select headline10 from distributionparameter where remarksstyle=9007", dbconn, ADODB.CursorTypeEnum.adOpenStatic)
            Do While Not rsrpt.EOF
                If rsrpt.Fields("headline10").Value = RptSelection Then drill = 1
                rsrpt.MoveNext()
            Loop
            ' Both temp tables are emptied before each export, so they hold only this run's rows.
            dbconn.Execute("delete from temp3")
            dbconn.Execute("delete from temp1")
            Dim rstemp3 As New ADODB.Recordset
            Dim rstemp1 As New ADODB.Recordset
            ' Both are opened with optimistic locking so that AddNew and Update can add rows.
            rstemp3.Open("select * from temp3", dbconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            rstemp1.Open("select * from temp1", dbconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            ' A typed reference to the grid, so TextMatrix can be read directly.
            Dim grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = myForm.MSHFlexGrid1
            ' Lines before the first heading are stored with an empty group name.
            groupname = ""
            ' Scanning starts at row 1, which is blank and carries no name, so it sets nothing.
            For m = 1 To grid.Rows - 1
                ' A line with a name and no figures is a group heading.
                If grid.TextMatrix(m, 3) & grid.TextMatrix(m, 7) & grid.TextMatrix(m, 8) = "" Then
                    ' Blank rows keep the current group name. A "Diff. In Trial" line has figures
                    ' in column 7 or 8, so it is stored like an account line under the last group.
                    If grid.TextMatrix(m, 1) <> "" Then groupname = grid.TextMatrix(m, 1)
                Else
                    rstemp3.AddNew()
                    ' Val gives 0 for total lines, whose code column is empty.
                    rstemp3.Fields("pcode").Value = Val(grid.TextMatrix(m, 0))
                    rstemp3.Fields("AccName").Value = grid.TextMatrix(m, 1)
                    rstemp3.Fields("string1").Value = groupname
                    rstemp3.Fields("string2").Value = grid.TextMatrix(m, 2)
                    ' Grid columns 3 to 6 go to double1 to double4; for example, the Debit column
                    ' 5 goes to double3.
                    For k = 3 To 6
                        rstemp3.Fields("double" & (k - 2)).Value = Val(grid.TextMatrix(m, k))
                    Next
                    ' double5 is the signed closing with debit positive. For example, Cl Dr 0.00
                    ' and Cl Cr 250.00 give −250.
                    rstemp3.Fields("double5").Value = Val(grid.TextMatrix(m, 7)) - Val(grid.TextMatrix(m, 8))
                    rstemp3.Update()
                    ' With the drill-down layout, every "Group Total:" line is copied to temp1
                    ' under its group name.
                    If drill = 1 And grid.TextMatrix(m, 1) = "Group Total:" Then
                        rstemp1.AddNew()
                        rstemp1.Fields("dstring").Value = groupname
                        For k = 3 To 6
                            rstemp1.Fields("Pdouble" & (k - 2)).Value = Val(grid.TextMatrix(m, k))
                        Next
                        rstemp1.Fields("Pdouble5").Value = Val(grid.TextMatrix(m, 7)) - Val(grid.TextMatrix(m, 8))
                        rstemp1.Update()
                    End If
                End If
            Next
            ' The chosen format and drill flag are passed on. TrailBalanceAllWithGroupPrint checks
            ' the report file and adds the temp1 query only when drill is 1.
            TrailBalanceAllWithGroupPrint(RptSelection, drill)
        End If

        ' The progress window is closed only on this normal path. The early exits above return
        ' before reaching it.
        Call JK_CloseProgressbar()
        ' The shared connection is closed and released here. The early exits above return before
        ' reaching it.
        If dbconn.State = 1 Then
            dbconn.Close()
            dbconn = Nothing
        End If

    End Sub
End Class
