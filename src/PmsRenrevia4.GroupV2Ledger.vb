' Fills a flex grid on the given form with a ledger for each party whose code is in P_TCOM1 and
' whose account type equals acc. Each party gets an opening balance row, one row per posting with
' debit, credit and running Dr/Cr balance columns, interest figures built from the party's
' interestrate, and a yellow closing row. When acc is 20, one set of SQL column expressions is
' generated per type-20 party. Unions of sale, transfer, credit, debit, purchase, money, voucher,
' journal, footerdetail and mjournal queries then produce a single opening-balance row (srs1), a
' date-ordered period recordset (rs11) and a contra-party lookup (rs9). Money totals from before
' the period (srs3 credits, srs4 debits) adjust each party's opening figure. The party loop
' rescans rs11 for every party, reads the column named by that party's code, and advances the row
' index I, which is returned.
Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4
    Public Function GroupV2Ledger(ByRef myform As Object, ByRef constring As Object, ByRef UseReportDateUniv As Object, ByRef p_Dt1 As Object, ByRef p_Dt2 As Object, ByRef cdt1 As Date, ByRef cdt2 As Date, ByRef acc As Object, ByRef I As Object, ByRef qtype As Object, ByRef P_TCOM1 As Object, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "") As Object
        ' With this in force, a statement that raises an error is skipped and the next one runs. A
        ' failed query therefore leaves its recordset closed, and an assignment whose right side
        ' fails keeps the target's previous value. The State = 1 and RecordCount tests further
        ' down guard the grid code against reading such recordsets.
        On Error Resume Next
        Dim sqlStr, xc, sqls, ssql, sqlar, sqlpur, ssqlB, ssqlC
        Dim sqlmcr, sqlvcr, sqljcr, sqlfcr, sqlmjcr, sqlmdr, sqlvdr, sqljdr, sqlfdr, sqlmjdr
        Dim ssql1111, ssqlu2, ssqlu3, ssqlu4, ssql5c, ssql6c, ssql6ca, ssql7c, ssql8c
        Dim ssql1, ssql2, ssql3, ssql4, ssql5, qrystr, qrystr2
        ' These carry no type and so are Object. With Option Strict Off, later tests such as
        ' strmfrom <> 0 convert the formatted strings back to numbers, so "0.00" compares equal to
        ' 0 and "12.50" compares as 12.5.
        Dim mpcode, ledi, rowdate, prevdate, mtotch, strmfrom, strmfrom2, strmto2, mdrdesc

        ' Built once and spliced into the IN clauses of the five money-side period queries and the
        ' rs15 party query. For "12, 7,abc" it yields "12,7"; with no valid code it yields NULL,
        ' and IN (NULL) selects no rows.
        Dim pcodeList As String = PcodeInList(P_TCOM1)

        ' Every recordset below opens on this one connection, which is closed only after the party
        ' loop completes.
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim mdrtaxamt As Double
        Dim irate As Double
        Dim rs1 As New ADODB.Recordset
        Dim df1 As Date
        Dim dt1 As Date
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim mexp2 As Double = 0
        Dim mexp1 As Double = 0
        Dim rs12 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim mtaxpaydesc(7) As String
        Dim mopening As Double
        Dim mexpdt As Double
        Dim ledcount As Integer
        Dim rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim rs18 As New ADODB.Recordset
        Dim rs19 As New ADODB.Recordset
        Dim rs20 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs7expadj As New ADODB.Recordset
        Dim rs21 As New ADODB.Recordset
        Dim rs14 As New ADODB.Recordset
        Dim rs15 As New ADODB.Recordset
        Dim rs7roc As New ADODB.Recordset
        Dim rs7mfrom As New ADODB.Recordset
        Dim rs7mto As New ADODB.Recordset
        Dim rs17 As New ADODB.Recordset

        ' Only the first company row is read; its yearfrom becomes dt1, the start of the
        ' opening-balance window.
        sqlStr = "select * from company"
        rs14 = Nothing
        rs14 = New ADODB.Recordset
        rs14.Open(sqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Read only in the nopbal case, where each party's opening comes from its stored dropening
        ' and cropening fields instead of from summed documents.
        sqlStr = "select * from party where accounttype=20"
        rs17 = Nothing
        rs17 = New ADODB.Recordset
        rs17.Open(sqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        dt1 = rs14.Fields("yearfrom").Value

        Dim kpcode As Long
        Dim yrpt As Long
        Dim pname As String = ""
        Dim arrtotfield As String = ""
        Dim arrfield As String = ""
        Dim kprodpos As String = ""
        Dim arrfield2a As String = ""
        Dim arrfield2 As String = ""
        Dim mfields As String = ""
        Dim nopbal As Boolean = False
        Dim srs1 As New ADODB.Recordset
        Dim srs2 As New ADODB.Recordset
        Dim srs3 As New ADODB.Recordset
        Dim srs4 As New ADODB.Recordset
        Dim srs5 As New ADODB.Recordset

        Dim ldt1, ldt2 As Date
        ' For account type 20 the opening window runs from the year start dt1 to the day before
        ' cdt1; if cdt1 is ten days after dt1, it covers dt1 and the nine days that follow. If the
        ' period starts on or before the year start, nopbal is set, the summed opening is replaced
        ' by the stored party fields, and ldt2 is cdt1 itself.
        If acc = 20 Then
            ldt1 = dt1
            If dt1 >= cdt1 Then
                nopbal = True
                ldt2 = cdt1
            Else
                ldt2 = cdt1.AddDays(-1)
            End If
            ' pdt1 and pdt2 copy the period bounds for the period-document queries and the rs9
            ' lookup. They are declared inside this branch, so rs9 is built inside it as well.
            Dim pdt1 As Date = cdt1
            Dim pdt2 As Date = cdt2

            yrpt = 0

            ' Returns one row per distinct combination of party name, code, tax percent, structure
            ' name and GST type among type-20 parties, ordered by name. Only pname and pcode are
            ' read, so a party joined to several taxplan or structure rows comes back several
            ' times, and each return appends its expressions again.
            sqlStr = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pname"

            rs12 = Nothing
            rs12 = New ADODB.Recordset
            rs12.Open(sqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            xc = 0

            ' Building srs1 and rs11 requires at least one type-20 party. With none, rs11 stays
            ' closed and each party later gets only its opening and closing rows.
            If Val(rs12.RecordCount) > 0 Then
                While rs12.EOF = False
                    pname = rs12.Fields("pname").Value.ToString
                    ' The party name becomes part of a column name: dots turn into @ and spaces
                    ' are removed. For pcode 17 named "A. B" this gives "A@B", and the detail
                    ' queries sum a column [17_A@B].
                    pname = pname.Replace(".", "@").Replace(" ", "")
                    kpcode = Val(rs12.Fields("pcode").Value.ToString)

                    ' mfields sums that per-party column at detail-line level, maps a null sum to
                    ' 0, and names the result PMS2 plus the code, e.g. [PMS217] for code 17.
                    If mfields = "" Then
                        mfields = "iif(SUM([" & kpcode & "_" & pname & "]) is null,0,SUM([" & kpcode & "_" & pname & "])) as [PMS2" & kpcode & "]"
                    Else
                        mfields = mfields & ",iif(SUM([" & kpcode & "_" & pname & "]) is null,0,SUM([" & kpcode & "_" & pname & "])) as [PMS2" & kpcode & "]"
                    End If

                    ' kprodpos is used one level up, in the DISTINCT middle select, where it again
                    ' maps null to 0 and renames PMS2 to PMS4.
                    If kprodpos = "" Then
                        kprodpos = "iif(([PMS2" & kpcode & "]) is null,0,([PMS2" & kpcode & "])) as [PMS4" & kpcode & "]"
                    Else
                        kprodpos = kprodpos & ",iif(([PMS2" & kpcode & "]) is null,0,([PMS2" & kpcode & "])) as [PMS4" & kpcode & "]"
                    End If

                    ' arrfield sums PMS4 into PMS3 at the outer level and keeps the amount's sign.
                    ' The opening union uses it for purchase, transfer-in and credit-note arms;
                    ' the period union uses it for every document arm.
                    If arrfield = "" Then
                        arrfield = "SUM([PMS4" & kpcode & "]) as [PMS3" & kpcode & "]"
                    Else
                        arrfield = arrfield & ",SUM([PMS4" & kpcode & "]) as [PMS3" & kpcode & "]"
                    End If

                    ' arrfield2 is the same sum multiplied by -1 and is used for the opening sale,
                    ' transfer-out and debit-note arms. A sale carrying 400 for code 17 therefore
                    ' contributes -400 to PMS317, while a purchase of 1000 contributes +1000.
                    If arrfield2 = "" Then
                        arrfield2 = "SUM([PMS4" & kpcode & "])*(-1) as [PMS3" & kpcode & "]"
                    Else
                        arrfield2 = arrfield2 & ",SUM([PMS4" & kpcode & "])*(-1) as [PMS3" & kpcode & "]"
                    End If

                    ' arrfield2a gives a constant 0 for every PMS3 column, so the money-side arms
                    ' line up column for column with the document arms in the union.
                    If arrfield2a = "" Then
                        arrfield2a = "0 as [PMS3" & kpcode & "]"
                    Else
                        arrfield2a = arrfield2a & ",0 as [PMS3" & kpcode & "]"
                    End If

                    ' arrtotfield is the outermost sum and names each party's total by its bare
                    ' code, e.g. [17]. The party loop reads srs1 and rs11 fields by
                    ' mpcode.ToString, so these aliases have to stay equal to the codes.
                    If arrtotfield = "" Then
                        arrtotfield = "SUM([PMS3" & kpcode & "]) as [" & kpcode & "]"
                    Else
                        arrtotfield = arrtotfield & ",SUM([PMS3" & kpcode & "]) as [" & kpcode & "]"
                    End If

                    rs12.MoveNext()
                End While

                ' Both document field lists end with zero mfromtot3 and mtotot3 columns, and the
                ' totals end with their sums. Document arms and money arms thus have the same
                ' column count and order, which union all requires. The Else branches cover a list
                ' that is still empty.
                If arrfield <> "" Then
                    arrfield &= ",0 as mfromtot3,0 as mtotot3"
                Else
                    arrfield = "0 as mfromtot3,0 as mtotot3"
                End If

                If arrfield2 <> "" Then
                    arrfield2 &= ",0 as mfromtot3,0 as mtotot3"
                Else
                    arrfield2 = "0 as mfromtot3,0 as mtotot3"
                End If

                If arrtotfield <> "" Then
                    arrtotfield &= ",sum(mfromtot3) as mfromtot2,sum(mtotot3) as mtotot2"
                Else
                    arrtotfield = "sum(mfromtot3) as mfromtot2,sum(mtotot3) as mtotot2"
                End If

                ' rs12 is needed only to build the strings, so it is closed before the big queries
                ' run.
                If rs12.State = 1 Then
                    rs12.Close()
                End If

                'opening balance: sale
                sqls = ""
                ' Each opening arm nests three selects. The innermost groups detail lines joined
                ' to their tax account rows and sums the per-party columns. The middle DISTINCT
                ' turns nulls into 0 per document, product and prodpos. The outer applies arrfield
                ' or arrfield2 with no GROUP BY, giving one row for the whole window. The mrsql4
                ' tax subquery is left joined, but the middle level selects none of its columns.
                sqls = "Select " & arrfield2 & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname ) "

                'opening balance: transfer out
                ssql = ""
                ' Transfers out, transfers in, credit notes and debit notes count only when
                ' postinginaccount is True; sales and purchases have no such filter.
                ssql = "Select " & arrfield2 & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname ) "

                'opening balance: credit note
                sqlar = ""
                ' Credit-note lines are matched to a sale either on the whole retinvno or on
                ' retinvno from its sixth character on. No sale column reaches the selected
                ' output.
                sqlar = "Select " & arrfield & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & mfields & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname ) "

                'opening balance: purchase
                sqlpur = ""
                ' Purchase-side arms (purchase, transfer in, debit note) take tax plans with
                ' applicablefor=2; sale-side arms take applicablefor=1. Purchase and transfer-in
                ' rows map sno, sdate and autoinc onto the invno, invdate and csno names the outer
                ' selects expect.
                sqlpur = "Select " & arrfield & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'S' as doctype,purchase.sno as invno,purchase.sdate as invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "#  group by purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname ) "

                'opening balance: transfer in
                ssqlB = ""
                ssqlB = "Select " & arrfield & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'S' as doctype,TRANSFERIN.sno as invno,TRANSFERIN.sdate as invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "#  group by TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname ) "

                'opening balance: debit note
                ssqlC = ""
                ' Debit-note lines are matched to a purchase by concatenating the return invoice
                ' number and date on both sides of the join.
                ssqlC = "Select " & arrfield2 & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & mfields & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname ) "

                ' Worked through for one party: purchases 1000, credit notes 50 and sales 400 give
                ' 1000 + 50 - 400 = 650 in column [code] of the single srs1 row. With nopbal set,
                ' this query is skipped and srs1 stays closed.
                If nopbal = False Then
                    sqlStr = "Select " & arrtotfield & " from( " & sqlpur & " union all " & ssqlB & " union all " & sqlar & " union all " & sqls & " union all " & ssql & " union all " & ssqlC & ") "
                    srs1.Open(sqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                End If

                ' When the progress call returns True, the function returns at once, before the
                ' grid work and the connection close below.
                If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then Exit Function

                'period: sale
                sqls = ""
                ' Every period arm uses arrfield (positive) and groups by document, giving one row
                ' per document with its header fields and per-party amounts. The sign is applied
                ' later in VB by doctype. The letters are A purchase, B transfer in, C sale, D
                ' transfer out, E credit note and F debit note. Document numbers get prefixes such
                ' as SALE- so numbers from different tables stay apart in the shared invno column.
                sqls = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & arrfield & " from(Select distinct doctype,inv1 as invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'C' as doctype,'SALE-' & sale.invno as inv1,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "

                'period: transfer out
                ssql = ""
                ' 'D' rows post into column 4 in the party loop and reduce the running balance, as
                ' sales do.
                ssql = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & arrfield & " from(Select distinct doctype,inv1 AS invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'D' as doctype,'TOUT-' & TRANSFEROUT.invno as inv1,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "

                'period: credit note
                sqlar = ""
                ' 'E' rows carry the CDT- prefix. Their amount can be negative; the party loop
                ' shows its absolute value but moves the balance by the signed amount.
                sqlar = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & arrfield & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'E' as doctype,'CDT-' & Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & mfields & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "

                'period: purchase
                sqlpur = ""
                ' 'A' rows post into column 3 and raise the running balance.
                sqlpur = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & arrfield & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'A' as doctype,'PUR-' & purchase.sno as invno,purchase.sdate as invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "#  group by purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "

                'period: transfer in
                ssqlB = ""
                ' 'B' rows are treated exactly like purchases by the party loop.
                ssqlB = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & arrfield & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'B' as doctype,'TIN-' & TRANSFERIN.sno as invno,TRANSFERIN.sdate as invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & mfields & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "#  group by TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "

                'period: debit note
                ssqlC = ""
                ' 'F' rows post into column 4; like credit notes, a negative amount is shown as
                ' its absolute value.
                ssqlC = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & arrfield & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & kprodpos & " from(  Select distinct 'F' as doctype,'DBT-' & Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & mfields & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "

                'period: money, voucher, journal, footer and memo journal entries
                sqlmcr = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3," & arrfield2a & ",sum(moneydetail.cramount) as mfromtot3,0 as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and moneydetail.pcode in (" & pcodeList & ") group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype "
                ' Together with the money arm just above, these credit arms (money G, voucher H,
                ' journal J, footerdetail K, mjournal L) keep detail rows with acctype CR for the
                ' listed parties. They sum cramount into mfromtot3 and put zeros in every PMS3
                ' column. acctype3 keeps the entry's side so the loop can tell debit rows from
                ' credit rows of the same entry.
                sqlvcr = "select 'H' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3," & arrfield2a & ",sum(voucherdetail.cramount) as mfromtot3,0 as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and voucherdetail.pcode in (" & pcodeList & ") group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype "
                sqljcr = "select 'J' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3," & arrfield2a & ",sum(journaldetail.cramount) as mfromtot3,0 as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and journaldetail.pcode in (" & pcodeList & ") group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype "
                sqlfcr = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3," & arrfield2a & ",sum(footerdetail.cramount) as mfromtot3,0 as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and footerdetail.pcode in (" & pcodeList & ") group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
                sqlmjcr = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3," & arrfield2a & ",sum(mjournaldetail.cramount) as mfromtot3,0 as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and mjournaldetail.pcode in (" & pcodeList & ") group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype "
                ' The debit arms mirror them with acctype DR, summing dramount into mtotot3. An
                ' entry with both sides among the listed parties therefore yields two rows, kept
                ' apart by the outer grouping on acctype3.
                sqlmdr = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3," & arrfield2a & ",0 as mfromtot3,sum(moneydetail.dramount) as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and moneydetail.pcode in (" & pcodeList & ") group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype "
                sqlvdr = "select 'H' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3," & arrfield2a & ",0 as mfromtot3,sum(voucherdetail.dramount) as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and voucherdetail.pcode in (" & pcodeList & ") group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype "
                sqljdr = "select 'J' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3," & arrfield2a & ",0 as mfromtot3,sum(journaldetail.dramount) as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and journaldetail.pcode in (" & pcodeList & ") group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype "
                sqlfdr = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3," & arrfield2a & ",0 as mfromtot3,sum(footerdetail.dramount) as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and footerdetail.pcode in (" & pcodeList & ") group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
                sqlmjdr = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3," & arrfield2a & ",0 as mfromtot3,sum(mjournaldetail.dramount) as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# and mjournaldetail.pcode in (" & pcodeList & ") group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype "

                ' The outer grouping merges rows that share document header and side, summing PMS3
                ' into the [code] columns and the money sums into mfromtot2 and mtotot2. Rows are
                ' ordered by invdate, then doctype letter, then numeric csno. Within one day,
                ' purchases (A) come before sales (C), and all document rows come before the G to
                ' L money rows. The party loop detects day changes from this date order.
                sqlStr = "Select doctype,invno,invdate,gross,PartyCode,PartyName as pname,remarks,csno,acctype3 as acctype," & arrtotfield & " from( " & sqlpur & " union all " & ssqlB & " union all " & sqlar & " union all " & sqls & " union all " & ssql & " union all " & ssqlC & " union all " & sqlmcr & " union all " & sqlvcr & " union all " & sqljcr & " union all " & sqlfcr & " union all " & sqlmjcr & " union all " & sqlmdr & " union all " & sqlvdr & " union all " & sqljdr & " union all " & sqlfdr & " union all " & sqlmjdr & ") group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,acctype3 Order by invdate,doctype,iif(isnull(csno)=false,VAL(csno))"
                rs11 = Nothing
                rs11 = New ADODB.Recordset
                ' If this query fails, rs11 stays closed and the party loop writes only opening
                ' and closing rows.
                rs11.Open(sqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If

            ' rs9 lists every side of every money, voucher, journal, footerdetail and mjournal
            ' entry in the period, for all parties and not just the listed ones, so the loop can
            ' name the party on the opposite side. Its sno column holds the entry's csno (AutoInc
            ' for footerdetail), which is the key the lookup filters on.
            ssql1111 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.cramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            ssqlu2 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.dramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            ssqlu3 = "select 'H' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.cramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            ssqlu4 = "select 'H' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.dramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            sqls = "select 'J' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.cramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            ssql5c = "select 'J' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.dramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            ssql6c = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.cramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# "

            ssql6ca = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.dramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between #" & Format(pdt1, "MM/dd/yyyy") & "# and #" & Format(pdt2, "MM/dd/yyyy") & "# "

            ssql7c = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.cramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            ssql8c = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.dramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between #" & Format(pdt1, "MM-dd-yyyy") & "# and #" & Format(pdt2, "MM-dd-yyyy") & "# "

            ' Rows with a zero amount are dropped, and acctype is upper-cased into acctype2, the
            ' column the contra lookup filters on.
            sqlStr = "Select doctype,pcode,pname,billno as invno,sno,billdate as invdate,gross,roundedoff,remarks,ucase(acctype) as acctype2 from (" & ssql1111 & " union all " & ssqlu2 & " union all " & ssqlu3 & " union all " & ssqlu4 & " union all " & sqls & " union all " & ssql5c & " union all " & ssql6c & " union all " & ssql6ca & " union all " & ssql7c & " union all " & ssql8c & ") where roundedoff<>0 Order by billdate,doctype,iif(isnull(sno)=false,VAL(sno)) "
            rs9 = Nothing
            rs9 = New ADODB.Recordset
            rs9.Open(sqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If

        ' These five totals cover all money-side entries in the opening window, grouped by party
        ' code with cramount summed. They are not limited to the listed codes or to one acctype.
        ssql1 = "select moneydetail.pcode,sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by moneydetail.pcode"
        ssql2 = "select voucherdetail.pcode,sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
        ssql3 = "select journaldetail.pcode,sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by journaldetail.pcode"
        ssql4 = "select footerdetail.pcode,sum(footerdetail.cramount) as mfromtot from footerdetail where footerdetail.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by footerdetail.pcode"
        ssql5 = "select mjournaldetail.pcode,sum(mjournaldetail.cramount) as mfromtot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"

        ' union all followed by regrouping on pcode gives one mfromtot2 per party; 120 in money
        ' and 80 in journal, for example, give 200.
        qrystr = "select pcode,sum(mfromtot) as mfromtot2 from (" & ssql1 & " union all " & ssql2 & " union all " & ssql3 & " union all " & ssql4 & " union all " & ssql5 & ") group by pcode"

        If srs3.State = 1 Then
            srs3.Close()
        End If
        srs3 = Nothing
        srs3 = New ADODB.Recordset
        ' srs3 is filtered per party in the loop, and a party with no row leaves the opening
        ' unchanged.
        srs3.Open(qrystr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ssql1 = "select moneydetail.pcode,sum(moneydetail.dramount) as mtotot from  [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by moneydetail.pcode"
        ssql2 = "select voucherdetail.pcode,sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
        ssql3 = "select journaldetail.pcode,sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by journaldetail.pcode"
        ssql4 = "select footerdetail.pcode,sum(footerdetail.dramount) as mtotot from footerdetail where footerdetail.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by footerdetail.pcode"
        ssql5 = "select mjournaldetail.pcode,sum(mjournaldetail.dramount) as mtotot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(ldt1, "MM/dd/yyyy") & "# and #" & Format(ldt2, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"

        ' The same five sources summed on dramount give each party's debit total mtotot2 in srs4.
        qrystr2 = "select pcode,sum(mtotot) as mtotot2 from (" & ssql1 & " union all " & ssql2 & " union all " & ssql3 & " union all " & ssql4 & " union all " & ssql5 & ") group by pcode"

        If srs4.State = 1 Then
            srs4.Close()
        End If
        srs4 = Nothing
        srs4 = New ADODB.Recordset
        srs4.Open(qrystr2, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then Exit Function

        If rs15.State = 1 Then rs15.Close()

        ' Str puts a leading space before a non-negative number, which LTrim removes: Str(20) is "
        ' 20". No ORDER BY is given, so parties come in whatever order the table returns.
        rs15.Open("select party.* from  party where PARTY.PCODE IN(" & pcodeList & ") AND accounttype = " & LTrim(Str(acc)), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If rs15.RecordCount > 0 Then rs15.MoveFirst()

        ' Each pass writes one account block: a name row, the opening row, the posting rows and a
        ' closing row, followed by one blank row.
        While rs15.EOF = False
            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then Exit Function

            ' The opening figure, the running balance (mopening), the debit total (mexp1) and the
            ' credit total (mexp2) all restart from 0 for each party.
            mopening = 0
            mexp2 = 0
            mexp1 = 0

            mpcode = rs15.Fields("pcode").Value

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            I = I + 1

            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 1) = rs15.Fields("pname").Value

            I = I + 1
            df1 = cdt1

            ledcount = 0

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            ' ledi remembers the opening-row index so the interest code can tell whether any
            ' posting row has been written below it.
            myform.MSHFlexGrid1.TextMatrix(I, 1) = "Op. Bal. :"
            ledi = I

            mopening = 0

            If nopbal = False Then
                ' srs1 has one row with a column per type-20 code, so the party's summed opening
                ' is read by name. If the code has no column there, the read raises an error, the
                ' statement is skipped, and mopening stays 0.
                If srs1.State = 1 Then mopening = Val(srs1.Fields(mpcode.ToString).Value.ToString)
            Else
                If nopbal Then
                    ' Under nopbal the stored opening is dropening minus cropening from the
                    ' matching rs17 row; 500 and 200 give 300 Dr. The filter is cleared afterwards
                    ' so later lookups see every row.
                    rs17.Filter = "pcode=" & mpcode
                    mopening = Val(rs17.Fields("dropening").Value.ToString) - Val(rs17.Fields("cropening").Value.ToString)
                    rs17.Filter = ADODB.FilterGroupEnum.adFilterNone
                End If
            End If

            If nopbal = False Then

                ' Credits before the period lower the opening and debits raise it. Starting from
                ' 650, money credits of 200 and debits of 100 give 650 - 200 + 100 = 550, shown as
                ' "550.00 Dr.".
                srs3.Filter = "pcode=" & LTrim(Str(mpcode))
                If srs3.State = 1 Then
                    If srs3.RecordCount > 0 Then
                        mopening = mopening - Val(srs3.Fields("mfromtot2").Value.ToString)
                    End If
                End If
                srs3.Filter = ADODB.FilterGroupEnum.adFilterNone

                srs4.Filter = "pcode=" & LTrim(Str(mpcode))
                If srs4.State = 1 Then
                    If srs4.RecordCount > 0 Then
                        mopening = mopening + Val(srs4.Fields("mtotot2").Value.ToString)
                    End If
                End If
                srs4.Filter = ADODB.FilterGroupEnum.adFilterNone

            End If
            ' A zero or positive figure is shown with Dr.; a negative one is shown as its absolute
            ' value with Cr., so -75 shows "75.00 Cr.".
            If mopening >= 0 Then
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(mopening, "########0.00") & " Dr."
            ElseIf mopening < 0 Then
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format((mopening * -1), "########0.00") & " Cr."
            End If

            I = I + 1
            ' mexpdt gathers the interest figure for the day being closed and is reset after every
            ' posting row written.
            mexpdt = 0

            If rs11.State = 1 Then
                If rs11.RecordCount > 0 Then

                    ' Comparing rowdate with prevdate detects the day changing between consecutive
                    ' rows of rs11. mtotch counts the rs11 rows seen in this account's pass and is 0
                    ' only on the first one.
                    rowdate = Nothing
                    prevdate = Nothing
                    mtotch = 0

                    ' rs11 is shared across parties, so each party starts again from its first
                    ' row.
                    rs11.MoveFirst()

                    While rs11.EOF = False
                        If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then Exit Function

                        rowdate = rs11.Fields("invdate").Value
                        ' Interest is written only once a posting row exists below the opening
                        ' row, and it always goes to row I - 1, the last row written. If the day
                        ' changes again before another row is written for this party, the same row
                        ' is rewritten, and mexpdt, not reset in between, grows by another day's
                        ' figure.
                        If ((I - 1) <> ledi) Then
                            If rs11.RecordCount > 1 Then
                                ' With more than one row in rs11, a figure is added when this
                                ' row's date differs from the previous row's and the row is not
                                ' the first of the pass. Rows sharing a date add nothing.
                                If ((rowdate <> prevdate) And (mtotch <> 0)) Then
                                    irate = rs15.Fields("interestrate").Value
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rs15.Fields("interestrate").Value
                                    ' The figure is the current balance times the party's interest
                                    ' rate divided by 36500. A balance of 36500 at rate 12 adds
                                    ' 12, so column 8 shows "12.00Dr" and column 9 "36512.00Dr".
                                    ' For a balance of -36500 the figure is -12, column 8 shows
                                    ' "-12.00Cr", and column 9 shows (-36500 - 12) * -1 as
                                    ' "36512.00Cr".
                                    mexpdt = mexpdt + mopening * irate / 36500
                                    mdrtaxamt = mdrtaxamt + mexpdt
                                    If mexpdt > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(mexpdt, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(mexpdt, "######0.00") & "Cr"
                                    End If

                                    If (mopening) > 0 Then
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(mopening + mexpdt, "######0.00") & "Dr"
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((mopening + mexpdt) * -1, "######0.00") & "Cr"
                                    End If
                                End If
                            Else

                                ' With a single row in rs11, the date-change test is not applied
                                ' and the same calculation runs directly.
                                irate = rs15.Fields("interestrate").Value
                                myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rs15.Fields("interestrate").Value
                                mexpdt = mexpdt + mopening * irate / 36500
                                mdrtaxamt = mdrtaxamt + mexpdt
                                If mexpdt > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(mexpdt, "######0.00") & "Dr"
                                Else
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(mexpdt, "######0.00") & "Cr"
                                End If

                                If (mopening) > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(mopening + mexpdt, "######0.00") & "Dr"
                                Else
                                    myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((mopening + mexpdt) * -1, "######0.00") & "Cr"
                                End If

                            End If

                        End If
                        ' prevdate and mtotch are updated for every rs11 row, written or not, so
                        ' day changes are judged across all documents and not only this party's.
                        prevdate = rs11.Fields("invdate").Value
                        mtotch = mtotch + 1
                        ' strmfrom is this party's amount on the row, read from the column named
                        ' by its code and formatted to two decimals. strmfrom2 and strmto2 are the
                        ' row's credit and debit money sums.
                        strmfrom = Format(Val(rs11.Fields(mpcode.ToString).Value.ToString), "########0.00")
                        strmfrom2 = Format(Val(rs11.Fields("mfromtot2").Value.ToString), "########0.00")
                        strmto2 = Format(Val(rs11.Fields("mtotot2").Value.ToString), "########0.00")

                        ' A row is written when it carries a non-zero amount for this party, or
                        ' when it is a money-side entry (G, H, J, K, L) whose party name equals
                        ' this party's, ignoring case and outer spaces. Money rows hold 0 in every
                        ' code column, so only the name test admits them.
                        If ((strmfrom <> 0) Or ((rs11.Fields("doctype").Value = "G" Or rs11.Fields("doctype").Value = "H" Or rs11.Fields("doctype").Value = "J" Or rs11.Fields("doctype").Value = "K" Or rs11.Fields("doctype").Value = "L") And (UCase(LTrim(RTrim(rs15.Fields("pname").Value.ToString))) = UCase(LTrim(RTrim(rs11.Fields("pname").Value.ToString)))))) Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            If strmfrom <> 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rs11.Fields("invdate").Value, "dd/MM/yyyy")
                                ' Purchases, transfers in and credit notes are labelled "By -
                                ' party (gross)", and sales and debit notes "To - party (gross)",
                                ' with gross shown to two decimals.
                                If ((rs11.Fields("doctype").Value = "A") Or (rs11.Fields("doctype").Value = "B") Or (rs11.Fields("doctype").Value = "E")) Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(rs11.Fields("pname").Value) & "  (" & Format(rs11.Fields("gross").Value, "########0.00") & ")"
                                ElseIf ((rs11.Fields("doctype").Value = "C") Or (rs11.Fields("doctype").Value = "F")) Then
                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(rs11.Fields("pname").Value) & "  (" & Format(rs11.Fields("gross").Value, "########0.00") & ")"
                                End If
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = LTrim(rs11.Fields("invno").Value)

                                ' A and B amounts go to column 3 and raise the balance; C and D
                                ' amounts go to column 4 and lower it. mexp1 and mexp2 collect the
                                ' column totals for the closing row. A balance of 550 followed by
                                ' a sale of 300 becomes 250.
                                If acc = 20 Then
                                    If (rs11.Fields("doctype").Value = "A") Or (rs11.Fields("doctype").Value = "B") Then
                                        myform.MSHFlexGrid1.TextMatrix(I, 3) = strmfrom
                                        mexp1 = mexp1 + strmfrom
                                        mopening = mopening + strmfrom
                                    End If

                                    If (rs11.Fields("doctype").Value = "C") Or (rs11.Fields("doctype").Value = "D") Then
                                        myform.MSHFlexGrid1.TextMatrix(I, 4) = strmfrom
                                        mexp2 = mexp2 + strmfrom
                                        mopening = mopening - strmfrom
                                    End If

                                    ' Credit notes always post in column 3 as an absolute amount
                                    ' but move the balance by the signed amount. A -50 note shows
                                    ' 50 in column 3 and adds 50 to mexp1, yet the balance falls
                                    ' by 50.
                                    If (rs11.Fields("doctype").Value = "E") Then
                                        If (strmfrom > 0) Then
                                            myform.MSHFlexGrid1.TextMatrix(I, 3) = strmfrom
                                            mexp1 = mexp1 + strmfrom
                                            mopening = mopening + strmfrom
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I, 3) = strmfrom * -1
                                            mexp1 = mexp1 + (strmfrom * -1)
                                            mopening = mopening + strmfrom
                                        End If
                                    End If

                                    ' Debit notes mirror this in column 4. A -30 note shows 30 and
                                    ' adds 30 to mexp2, while subtracting -30 raises the balance
                                    ' by 30.
                                    If (rs11.Fields("doctype").Value = "F") Then
                                        If (strmfrom > 0) Then
                                            myform.MSHFlexGrid1.TextMatrix(I, 4) = strmfrom
                                            mexp2 = mexp2 + strmfrom
                                            mopening = mopening - strmfrom
                                        Else
                                            myform.MSHFlexGrid1.TextMatrix(I, 4) = strmfrom * -1
                                            mexp2 = mexp2 + (strmfrom * -1)
                                            mopening = mopening - strmfrom
                                        End If
                                    End If
                                End If
                            End If

                            ' Money-side rows post when either of their sums is non-zero, and
                            ' acctype decides which column they use.
                            If ((strmfrom2 <> 0) Or (strmto2 <> 0)) Then
                                If ((rs11.Fields("doctype").Value = "G") Or (rs11.Fields("doctype").Value = "H") Or (rs11.Fields("doctype").Value = "J") Or (rs11.Fields("doctype").Value = "K") Or (rs11.Fields("doctype").Value = "L")) Then
                                    mdrdesc = ""
                                    If UCase(rs11.Fields("acctype").Value) = "DR" Then
                                        ' For a DR row the counter-party is the CR side of the
                                        ' same entry, found in rs9 by doctype and csno. The first
                                        ' matching row's name is used; with none, the label is
                                        ' just "To ". The filter is cleared afterwards for the
                                        ' next lookup.
                                        rs9.Filter = "doctype='" & rs11.Fields("doctype").Value & "' and sno='" & rs11.Fields("csno").Value & "' and acctype2='CR'"
                                        If rs9.RecordCount > 0 Then
                                            mdrdesc = rs9.Fields("pname").Value.ToString
                                        End If
                                        rs9.Filter = ADODB.FilterGroupEnum.adFilterNone

                                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rs11.Fields("invdate").Value, "dd/MM/yyyy")
                                        myform.MSHFlexGrid1.TextMatrix(I, 1) = "To " & mdrdesc
                                        myform.MSHFlexGrid1.TextMatrix(I, 2) = LTrim(rs11.Fields("invno").Value)
                                        myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(rs11.Fields("mtotot2").Value, "########0.00")
                                        mexp1 = mexp1 + rs11.Fields("mtotot2").Value
                                        mopening = mopening + rs11.Fields("mtotot2").Value
                                    Else
                                        If UCase(rs11.Fields("acctype").Value) = "CR" Then
                                            ' A CR row looks up the DR side the same way, posts
                                            ' mfromtot2 in column 4 and lowers the balance by it.
                                            rs9.Filter = "doctype='" & rs11.Fields("doctype").Value & "' and sno='" & rs11.Fields("csno").Value & "' and acctype2='DR'"
                                            If rs9.RecordCount > 0 Then
                                                mdrdesc = rs9.Fields("pname").Value.ToString
                                            End If
                                            rs9.Filter = ADODB.FilterGroupEnum.adFilterNone

                                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rs11.Fields("invdate").Value, "dd/MM/yyyy")
                                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By " & mdrdesc
                                            myform.MSHFlexGrid1.TextMatrix(I, 2) = LTrim(rs11.Fields("invno").Value)
                                            myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(rs11.Fields("mfromtot2").Value, "########0.00")
                                            mexp2 = mexp2 + rs11.Fields("mfromtot2").Value
                                            mopening = mopening - rs11.Fields("mfromtot2").Value
                                        End If
                                    End If
                                End If
                            End If

                            ' The running balance goes to column 5. Here zero shows as "0.00 Cr",
                            ' while the opening and closing rows show zero as Dr.
                            If mopening > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(mopening, "########0.00") & " Dr"
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(mopening * -1, "########0.00") & " Cr"
                            End If
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rs11.Fields("remarks").Value
                            I = I + 1
                            mexpdt = 0
                        End If
                        rs11.MoveNext()

                    End While

                    ' After the last rs11 row, the figure is written once more on row I - 1. That
                    ' is the opening row when no posting row was written for this party.
                    irate = rs15.Fields("interestrate").Value
                    myform.MSHFlexGrid1.TextMatrix(I - 1, 7) = rs15.Fields("interestrate").Value
                    mexpdt = mexpdt + mopening * irate / 36500
                    mdrtaxamt = mdrtaxamt + mexpdt
                    If mexpdt > 0 Then
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(mexpdt, "######0.00") & "Dr"
                    Else
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 8) = Format(mexpdt, "######0.00") & "Cr"
                    End If

                    If (mopening) > 0 Then
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format(mopening + mexpdt, "######0.00") & "Dr"
                    Else
                        myform.MSHFlexGrid1.TextMatrix(I - 1, 9) = Format((mopening + mexpdt) * -1, "######0.00") & "Cr"
                    End If

                End If

            End If

            ' The closing row shows the period end, the credit total mexp2 in column 4, the debit
            ' total mexp1 in column 3 and the final balance in column 5, each on a yellow cell.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            ' cdt2 is turned into text by string concatenation, so its layout follows the current
            ' culture's date settings.
            myform.MSHFlexGrid1.TextMatrix(I, 1) = "Cl. Bal. As on : " & cdt2

            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(mexp2, "########0.00")

            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(mexp1, "########0.00")

            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            ' Uses the same rule as the opening row: zero or positive is Dr., negative is shown as
            ' its absolute value with Cr.
            If mopening >= 0 Then
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(mopening, "########0.00") & " Dr."
            Else
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format((mopening * -1), "########0.00") & " Cr."
            End If

            rs15.MoveNext()
            I = I + 1
        End While

        ' The connection is closed once every party block is written.
        If cn.State = 1 Then
            cn.Close()
            cn = Nothing
        End If

        ' Each listed recordset is closed only if its State is 1, so recordsets that never opened
        ' are left alone.
        If rs11.State = 1 Then rs11.Close()
        If srs3.State = 1 Then srs3.Close()
        If srs4.State = 1 Then srs4.Close()
        If rs15.State = 1 Then rs15.Close()
        If rs14.State = 1 Then rs14.Close()
        If rs9.State = 1 Then rs9.Close()
        If rs7roc.State = 1 Then rs7roc.Close()
        If rs7mfrom.State = 1 Then rs7mfrom.Close()
        If rs7mto.State = 1 Then rs7mto.Close()
        If rs7expadj.State = 1 Then rs7expadj.Close()

        GroupV2Ledger = I
        ' The log entry records the form caption and the first 200 characters of Label3 against
        ' the operator.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

    End Function

    ''' <summary>
    ''' Turns a comma-separated code list into a comma-separated list of whole numbers for use
    ''' inside SQL IN clauses.
    ''' </summary>
    Private Function PcodeInList(ByVal codes As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim code As Long
        ' Each item is trimmed and must parse as a whole Long in invariant culture. Items such as
        ' "7a" or "1.5" are dropped, "+5" becomes "5", and "007" becomes "7", since the parsed
        ' value is written back rather than the original text.
        For Each item As String In Convert.ToString(codes).Split(","c)
            If Long.TryParse(item.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, code) Then
                parts.Add(code.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        ' With no valid item, the text NULL is returned, so the IN clause still has an operand and
        ' matches no party.
        If parts.Count = 0 Then Return "NULL"
        Return String.Join(",", parts)
    End Function
End Class
