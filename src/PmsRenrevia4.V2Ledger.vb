Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsRenrevia4
	''' <summary>
	''' Fills myform.MSHFlexGrid1 with the ledger of tax account PC from cdt1 to cdt2: an opening
	''' balance row, one row per document or cash-type entry, then totals. myform is late bound and
	''' must expose MSHFlexGrid1, Label3, Text and Show. xMytablep3 must hold pcode, dropening and
	''' cropening for each party. PC is not assigned here, although it is passed ByRef.
	''' </summary>
	Public Sub V2Ledger(ByVal myform As Object, ByVal Constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByRef PC As Integer, ByVal xMytablep3 As ADODB.Recordset, ByVal xMytable11000 As ADODB.Recordset)
		' part10 receives the party name of PC from xMytableparty further down. The title label
		' trims it on both sides before showing it, so stored padding never reaches the caption.
		Dim part10 As String = ""
		' A connection or ledger query that cannot open raises to the caller. A missing company
		' row is skipped, and so are a failing opening read (no entries before the period, or a
		' code that is not a tax account) and a failing step while the grid is filled.
		On Error GoTo 0
		' These Object variables carry either SQL text or formatted amounts. Because they are
		' declared as Object, they rely on late binding under Option Strict Off. String
		' concatenation, comparisons such as gross <> 0, and sums added into Double totals all
		' convert at run time.
		Dim openparty, salestr, transferoutstr, creditstr, purchasestr, transferinstr, debitstr As Object
		Dim moneycr, vouchercr, journalcr, footercr, mjournalcr As Object
		Dim moneydr, voucherdr, journaldr, footerdr, mjournaldr As Object
		Dim rounded1, rounded2, rounded3, rounded4, rounded6, rounded7, rounded8, rounded9, rounded10 As Object
		Dim cbstr, cbstr1, cbstr2, cbstr3, cbstr4, cbstrop, cbstr5 As Object
		Dim gross, gross2, gross3, remarks, lineflag As Object
		' Every recordset in this method is opened on cnmst with a static cursor. That cursor lets
		' RecordCount report the full row count and lets Filter be set and cleared many times on
		' the same result.
		Dim cnmst As New ADODB.Connection
		' Each call opens its own connection from Constring.
		cnmst.Open(Constring)
		' s holds the SQL text of whichever query is opened next and is overwritten before each
		' Open. cnt is the grid row being written, k4 is the header column index, and m1 is the
		' row count of the party lookup.
		Dim s As String
		Dim cnt As Integer
		Dim k As Integer
		Dim k4 As Integer
		Dim m1 As Integer
		Dim j7 As Integer
		' xMytablerounded becomes the lookup set of cash-type lines that names the other side of a
		' voucher. It is opened only when at least one tax account exists.
		Dim xMytablerounded As New ADODB.Recordset
		Dim xMytablep2 As New ADODB.Recordset
		Dim j3, j4 As Object
		Dim xMytablep1 As New ADODB.Recordset
		Dim xMytablep7 As New ADODB.Recordset
		' State 1 is adStateOpen. Each recordset is closed if it is open, released, and
		' constructed again before Open. The same pattern repeats for every recordset below.
		If xMytablep1.State = 1 Then xMytablep1.Close()
		xMytablep1 = Nothing
		xMytablep1 = New ADODB.Recordset
		s = "select * from party"
		' The party, company and parameter tables are opened while error handling is off, so a
		' table that cannot be read raises to the caller.
		Call xMytablep1.Open(s, cnmst, CursorTypeEnum.adOpenStatic)
		If xMytablep2.State = 1 Then xMytablep2.Close()
		xMytablep2 = Nothing
		xMytablep2 = New ADODB.Recordset
		s = "select * from company"
		' Only the first company row matters here. Its yearfrom field is read right after, before
		' any MoveNext.
		Call xMytablep2.Open(s, cnmst, CursorTypeEnum.adOpenStatic)
		If xMytablep7.State = 1 Then xMytablep7.Close()
		xMytablep7 = Nothing
		xMytablep7 = New ADODB.Recordset
		s = "select * from parameter"
		Call xMytablep7.Open(s, cnmst, CursorTypeEnum.adOpenStatic)
		Dim xMytableparty As New ADODB.Recordset
		Dim xMytableledger As New ADODB.Recordset
		Dim date1 As Date
		' CreditTotal and DebitTotal collect only the amounts written to the Credit Amt. and Debit
		' Amt. columns while the grid is filled. They feed the yellow totals row at the end.
		Dim CreditTotal As Double
		Dim DebitTotal As Double
		Dim eDate As Date
		CreditTotal = 0
		DebitTotal = 0
		' xMytablep5 lists the tax accounts. Their codes become the per-account columns of every
		' generated query.
		Dim xMytablep5 As New ADODB.Recordset
		Dim ab(7) As String
		' The yearfrom of the first company row is where the opening sums start.
		On Error Resume Next
		' With an empty company table this read raises and is skipped. eDate then keeps the Date
		' default of 1 January of year 1, so for any later cdt1 bt stays False and the opening
		' window starts from that default.
		eDate = xMytablep2.Fields.Item("yearfrom").Value
		' Error handling is switched off again, so later failures up to the opening read raise to
		' the caller.
		On Error GoTo 0
		' UpToAmt is the running balance. It starts as the opening, moves with each shown row, and
		' ends as the closing balance printed on the totals row.
		Dim UpToAmt As Double
		Dim partycode As Long, Startdate As Long, EndDate As Long
		Dim partname As String = ""
		' Each of the six fragments below grows by one comma-separated term per tax account in the
		' loop, always in the same account order. Together they make the nested levels of each
		' generated query: sumtax at the line level, sumgross on each line, sumpos, sumneg or
		' sumzero per branch, and sumfinal as the outer total.
		Dim sumfinal As String = ""
		Dim sumpos As String = ""
		Dim sumgross As String = ""
		Dim sumzero As String = ""
		Dim sumneg As String = ""
		Dim sumtax As String = ""
		' bt chooses where the opening balance comes from. False sums the postings before cdt1.
		' True takes the party master figures from xMytablep3.
		Dim bt As Boolean = False
		Dim xMytableopening As New ADODB.Recordset
		Dim xmytable14 As New ADODB.Recordset
		Dim xmytable15 As New ADODB.Recordset
		' Every later JK_ReSetProgressbar call passes the same title and caption. A True result is
		' treated as a request to stop.
		Call JK_Modprogress.JK_ShowProgressbar("Ledger ", "Preparing...", myform, 0, 0, "")
		' sdate and tdate bound the opening window. tdateb and tdatef below bound the ledger
		' period.
		Dim sdate As Date = eDate
		Dim tdate As Date
		' The opening balance has two sources. When the company year starts on or after cdt1, bt
		' is set and the opening comes from the party master in xMytablep3. Otherwise every
		' posting from yearfrom to the day before cdt1 is summed. Jet's BETWEEN includes both
		' ends, so tdate is cdt1 minus one day; ending at cdt1 would count that day's entries in
		' the opening and again in the period. Example: if cdt1 is ten days after yearfrom, the
		' opening covers yearfrom and the nine days after it.
		If eDate >= cdt1 Then
			bt = True
			' With bt True the postings window does not feed the opening. tdate still goes into
			' the cash-type opening queries, but their results are read only when bt is False.
			tdate = cdt1
		Else
			tdate = cdt1.AddDays(-1)
		End If
		' The period queries use cdt1 to cdt2 with both ends included. An entry dated cdt2 is in
		' the ledger, and an entry dated cdt1 is in the period, not in the opening.
		Dim tdateb As Date = cdt1
		Dim tdatef As Date = cdt2
		Startdate = 0
		EndDate = 0
		' Tax accounts ordered by name. This order sets the column order of every generated list.
		s = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pname"
		xMytablep5 = Nothing
		xMytablep5 = New ADODB.Recordset
		' The static cursor gives a real RecordCount, which the check below relies on to decide
		' whether any query is built.
		Call xMytablep5.Open(s, cnmst, CursorTypeEnum.adOpenStatic)
		openparty = 0
		' With no tax accounts nothing below is built and the ledger stays empty. The opening is
		' then 0 unless bt is True.
		If Val(xMytablep5.RecordCount) > 0 Then
			' Each tax account adds one column to every generated list. All lists are built in the
			' same order, so the UNION ALL branches line up column by column. SQL matches union
			' columns by position, not by name.
			Do While xMytablep5.EOF = False
				' When this returns True the method stops at once. The grid is not filled and the
				' progress bar close at the end is not reached.
				If JK_Modprogress.JK_ReSetProgressbar("Ledger ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
				' A Null pname gives an empty string through DBNull.ToString. The column name then
				' holds just the code and an underscore.
				partname = xMytablep5.Fields.Item("pname").Value.ToString
				' Dots become @ and spaces are dropped, so the name fits inside the bracketed
				' column names built below.
				partname = partname.Replace(".", "@").Replace(" ", "")
				' Val stops at the first character that cannot be part of a number. A code such as
				' "105A" gives 105, and a code with no leading digits gives 0. CLng then turns the
				' Double into a Long for the string concatenation.
				partycode = CLng(Val(xMytablep5.Fields.Item("pcode").Value.ToString))
				If sumtax = "" Then
					' The source column is the party code, an underscore and the cleaned name. For
					' example, code 105 named "Out. Tax" gives [105_Out@Tax]. That column has to
					' exist in the joined tables. SUM over no rows or over nulls gives Null, so
					' the iif turns it into 0.
					sumtax = "iif(SUM([" & partycode & "_" & partname & "]) is null,0,SUM([" & partycode & "_" & partname & "])) as [PMS2" & partycode & "]"
				Else
					' Every later account is appended after a comma. The finished sumtax is a
					' select list with one PMS2 column per account, placed after the fixed columns
					' of the line query.
					sumtax = sumtax & ",iif(SUM([" & partycode & "_" & partname & "]) is null,0,SUM([" & partycode & "_" & partname & "])) as [PMS2" & partycode & "]"
				End If
				If sumgross = "" Then
					' PMS4 repeats the PMS2 value with Null mapped to 0 on each line, so the later
					' SUM of PMS4 never meets Null.
					sumgross = "iif(([PMS2" & partycode & "]) is null,0,([PMS2" & partycode & "])) as [PMS4" & partycode & "]"
				Else
					' Each PMS4 alias reads the PMS2 column with the same code, so both lists have
					' to come from this one loop in the same order.
					sumgross = sumgross & ",iif(([PMS2" & partycode & "]) is null,0,([PMS2" & partycode & "])) as [PMS4" & partycode & "]"
				End If
				' sumpos keeps the sign of the tax amount. sumneg below flips it. sumzero fills
				' the same PMS3 slots with 0 for rows that carry no tax amount, such as receipts
				' and journals.
				If sumpos = "" Then
					sumpos = "SUM([PMS4" & partycode & "]) as [PMS3" & partycode & "]"
				Else
					sumpos = sumpos & ",SUM([PMS4" & partycode & "]) as [PMS3" & partycode & "]"
				End If
				If sumneg = "" Then
					' Example: if the PMS4 values of account 105 on the matched lines add up to
					' 18, sumneg yields -18 in [PMS3105], while sumpos would yield 18.
					sumneg = "SUM([PMS4" & partycode & "])*(-1) as [PMS3" & partycode & "]"
				Else
					sumneg = sumneg & ",SUM([PMS4" & partycode & "])*(-1) as [PMS3" & partycode & "]"
				End If
				If sumzero = "" Then
					' Example with two tax accounts, 105 and 110: sumzero ends as "0 as
					' [PMS3105],0 as [PMS3110]". That gives the same column names and count as
					' sumpos and sumneg, so cash-type branches can sit in the same union.
					sumzero = "0 as [PMS3" & partycode & "]"
				Else
					sumzero = sumzero & ",0 as [PMS3" & partycode & "]"
				End If
				' sumfinal is the outermost sum and gives one column named only by the party code,
				' for example [105]. The opening and the ledger loop read the amount back through
				' Fields(PC.ToString), so PC has to be one of the accounttype 20 codes listed
				' here. For any other code the read fails and is skipped, and no tax rows are
				' shown.
				If sumfinal = "" Then
					sumfinal = "SUM([PMS3" & partycode & "]) as [" & partycode & "]"
				Else
					' Example: accounts 105 and 110 give "SUM([PMS3105]) as [105],SUM([PMS3110])
					' as [110]" before the two cash totals are appended after the loop.
					sumfinal = sumfinal & ",SUM([PMS3" & partycode & "]) as [" & partycode & "]"
				End If
				' MoveNext advances to the next account, and the loop ends at EOF after the last
				' one.
				xMytablep5.MoveNext()
			Loop
			' The two trailing zero columns give every tax-side branch the mfromtot3 and mtotot3
			' slots. The money, voucher and journal branches fill these slots, and sumfinal sums
			' them into mfromtot2 and mtotot2. Without them the union branches would differ in
			' column count.
			If sumpos <> "" Then
				sumpos = sumpos & ",0 as mfromtot3,0 as mtotot3"
			Else
				sumpos = "0 as mfromtot3,0 as mtotot3"
			End If
			If sumneg <> "" Then
				' The zero pair is also appended to sumneg, because opening branches built on
				' sumneg share one union with those built on sumpos, and every branch needs the
				' same column count.
				sumneg = sumneg & ",0 as mfromtot3,0 as mtotot3"
			Else
				sumneg = "0 as mfromtot3,0 as mtotot3"
			End If
			If sumfinal <> "" Then
				' The outer level reads the branch columns by name. A union takes its column names
				' from its first select, and every branch uses the same PMS3 and mtot names, so
				' any branch can stand first.
				sumfinal = sumfinal & ",sum(mfromtot3) as mfromtot2,sum(mtotot3) as mtotot2"
			Else
				sumfinal = "sum(mfromtot3) as mfromtot2,sum(mtotot3) as mtotot2"
			End If
			' Every fragment is complete at this point, so the account list is no longer needed.
			If xMytablep5.State = 1 Then xMytablep5.Close()
			' Opening, sales side. Sales, outgoing transfers and debit notes use sumneg;
			' purchases, incoming transfers and credit notes use sumpos. So the summed opening is
			' positive for Dr. A line counts only when its tax percentage matches, by taxname, a
			' taxplan group whose account is PC.
			salestr = "" : salestr = "Select " & sumneg & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " ) "
			' Outgoing transfers follow the sales shape with their own tables and the same
			' applicablefor 1 plan. They count only when postinginaccount is True, a flag the sale
			' branch does not test.
			transferoutstr = "" : transferoutstr = "Select " & sumneg & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " ) "
			' The sale join matches retinvno either as stored or with its first five characters
			' dropped, which is the length of the "SALE-" prefix built further below.
			creditstr = "" : creditstr = "Select " & sumpos & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & sumtax & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " ) "
			' Purchase-side branches take tax names from taxplan rows with applicablefor 2;
			' sales-side branches use applicablefor 1.
			purchasestr = "" : purchasestr = "Select " & sumpos & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'S' as doctype,purchase.sno as invno,purchase.sdate as invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " ) "
			' Incoming transfers mirror the purchase branch. They match the applicablefor 2 plan,
			' count only documents with postinginaccount True, and use sumpos, so their tax adds
			' to the Dr side of the opening.
			transferinstr = "" : transferinstr = "Select " & sumpos & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'S' as doctype,TRANSFERIN.sno as invno,TRANSFERIN.sdate as invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " ) "
			' Debit note lines find their purchase by invoice number and date joined into one
			' string.
			debitstr = "" : debitstr = "Select " & sumneg & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & sumtax & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " ) "
			' The opening recordset is opened only when bt is False. With bt True the opening
			' comes from xMytablep3 and this recordset stays closed.
			If bt = False Then
				' Each of the six branches already folds to a single row, so the union has six
				' rows and sumfinal adds them into one. mfromtot2 and mtotot2 come out as 0,
				' because no cash-type branch is part of this union.
				s = "Select " & sumfinal & " from( " & purchasestr & " union all " & transferinstr & " union all " & creditstr & " union all " & salestr & " union all " & transferoutstr & " union all " & debitstr & ") "
				' Error handling is still off here. A [code_name] column that the joined tables
				' lack, or any other SQL error, raises to the caller at this Open.
				Call xMytableopening.Open(s, cnmst, CursorTypeEnum.adOpenStatic)
			End If
			' This stop check runs after the opening query and before the period queries are
			' built.
			If JK_Modprogress.JK_ReSetProgressbar("Ledger ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
			'----------------
			salestr = "" : salestr = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & sumpos & " from(Select distinct doctype,inv1 as invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'C' as doctype,'SALE-' & sale.invno as inv1,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "#  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,sale.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "
			' Outgoing transfers get doctype D and the TOUT- prefix. Like sales, they go to the
			' Credit Amt. column in the grid.
			transferoutstr = "" : transferoutstr = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & sumpos & " from(Select distinct doctype,inv1 AS invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'D' as doctype,'TOUT-' & TRANSFEROUT.invno as inv1,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( TRANSFEROUT left join TOUT_TaxAc On TRANSFEROUT.invno=TOUT_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (TOUT_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And TOUT_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And TOUT_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(TOUT_taxac.prodpos Is null,0,TOUT_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFEROUT.postinginaccount=True AND TRANSFEROUT.invdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "#  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,TRANSFEROUT.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,TOUT_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "
			' Credit notes get doctype E and the CDT- prefix. Their tax names come from the detail
			' taxtype, matched against the sales plan with applicablefor 1.
			creditstr = "" : creditstr = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & sumpos & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'E' as doctype,'CDT-' & Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " & sumtax & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True AND Credit.Creditdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "#  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,Credit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "
			' Purchases get doctype A and the PUR- prefix. The letter A sorts purchases first
			' among the entries of one day.
			purchasestr = "" : purchasestr = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & sumpos & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'A' as doctype,'PUR-' & purchase.sno as invno,purchase.sdate as invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "#  group by purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,purchase.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "
			' Incoming transfers get doctype B and the TIN- prefix, and go to the debit side like
			' purchases.
			transferinstr = "" : transferinstr = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & sumpos & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'B' as doctype,'TIN-' & TRANSFERIN.sno as invno,TRANSFERIN.sdate as invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " & sumtax & " from ((((( TRANSFERIN left join TIN_TaxAc On TRANSFERIN.sno=TIN_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (TIN_TAXaC.INVNO=TRANSFERINDETAIL.sNO And TIN_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And TIN_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(TIN_taxac.prodpos Is null,0,TIN_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where TRANSFERIN.postinginaccount=True AND TRANSFERIN.sdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "#  group by TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,TRANSFERIN.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,TIN_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "
			' Debit notes get doctype F and the DBT- prefix. Their tax names are matched against
			' the purchase plan with applicablefor 2.
			debitstr = "" : debitstr = "Select doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,'' as acctype3," & sumpos & " from(Select distinct doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,ProductCode,prodpos," & sumgross & " from(  Select distinct 'F' as doctype,'DBT-' & Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " & sumtax & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where Debit.postinginaccount=True AND Debit.Creditdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "#  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,Debit.remarks,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname,account, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname,account) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.account=" & PC & " )group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno "
			' Cash-type entries carry no tax amount, so sumzero fills the tax slots with 0. Credit
			' lines of party PC go to mfromtot3 and debit lines to mtotot3, in separate CR and DR
			' branches. acctype is compared in upper case, so 'cr' and 'CR' both match.
			moneycr = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3," & sumzero & ",sum(moneydetail.cramount) as mfromtot3,0 as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and moneydetail.pcode in (" & PC & ") group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype "
			' Every cash-type branch keeps only lines posted to PC itself, so PartyCode and
			' PartyName on these rows are those of PC. That is what lets the name check in the
			' grid loop accept them.
			vouchercr = "select 'H' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3," & sumzero & ",sum(voucherdetail.cramount) as mfromtot3,0 as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and voucherdetail.pcode in (" & PC & ") group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype "
			' The sumzero columns come before mfromtot3 and mtotot3. This matches the document
			' branches, whose last two columns are the zero pair added to sumpos, so the union
			' lines up by position.
			journalcr = "select 'J' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3," & sumzero & ",sum(journaldetail.cramount) as mfromtot3,0 as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and journaldetail.pcode in (" & PC & ") group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype "
			' Footer rows take csno from AutoInc and the narration from remarks.
			footercr = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3," & sumzero & ",sum(footerdetail.cramount) as mfromtot3,0 as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and footerdetail.pcode in (" & PC & ") group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
			' Each cash-type branch groups by voucher number, date, party, narration, csno and
			' acctype. Several CR lines of one voucher posted to PC therefore add up to one row.
			mjournalcr = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3," & sumzero & ",sum(mjournaldetail.cramount) as mfromtot3,0 as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and mjournaldetail.pcode in (" & PC & ") group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype "
			' The DR branches repeat the five CR sources, summing dramount into mtotot3 with 0 in
			' mfromtot3. A voucher that posts both sides to PC yields one CR row and one DR row.
			moneydr = "select 'G' as doctype,'MRT-' & [money].mno as invno,[money].mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,[money].narration as remarks,[money].csno,moneydetail.acctype as acctype3," & sumzero & ",0 as mfromtot3,sum(moneydetail.dramount) as mtotot3 from ([money] left join moneydetail on [money].mno=moneydetail.mno)Left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and moneydetail.pcode in (" & PC & ") group by [money].mno,[money].mdate,party.pcode,party.pname ,[money].narration ,[money].csno,moneydetail.acctype "
			' Voucher debit lines follow the credit branch exactly: doctype H, prefix VCH-, and
			' the filter on PC.
			voucherdr = "select 'H' as doctype,'VCH-' & voucher.mno as invno,voucher.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,voucher.narration as remarks,voucher.csno,voucherdetail.acctype as acctype3," & sumzero & ",0 as mfromtot3,sum(voucherdetail.dramount) as mtotot3 from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)Left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and voucherdetail.pcode in (" & PC & ") group by voucher.mno ,voucher.mdate,party.pcode,party.pname ,voucher.narration ,voucher.csno,voucherdetail.acctype "
			journaldr = "select 'J' as doctype,'JRL-' & journal.mno as invno,journal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,journal.narration as remarks,journal.csno,journaldetail.acctype as acctype3," & sumzero & ",0 as mfromtot3,sum(journaldetail.dramount) as mtotot3 from (journal left join journaldetail on journal.mno=journaldetail.mno)Left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and journaldetail.pcode in (" & PC & ") group by journal.mno ,journal.mdate,party.pcode,party.pname ,journal.narration ,journal.csno,journaldetail.acctype "
			' Footer debit lines use the same AutoInc and remarks columns as the footer credit
			' branch. The K rows therefore carry the same csno values that the lookup set holds as
			' sno.
			footerdr = "select 'K' as doctype,'FOOTR-' & footerdetail.mno as invno,footerdetail.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,footerdetail.remarks,footerdetail.AutoInc as csno,footerdetail.acctype as acctype3," & sumzero & ",0 as mfromtot3,sum(footerdetail.dramount) as mtotot3 from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and footerdetail.pcode in (" & PC & ") group by footerdetail.mno ,footerdetail.mdate,party.pcode,party.pname ,footerdetail.remarks ,footerdetail.autoinc,footerdetail.acctype "
			mjournaldr = "select 'L' as doctype,'MJRL-' & mjournal.mno as invno,mjournal.mdate as invdate,0 as gross,party.pcode as PartyCode,party.pname as PartyName,mjournal.narration as remarks,mjournal.csno,mjournaldetail.acctype as acctype3," & sumzero & ",0 as mfromtot3,sum(mjournaldetail.dramount) as mtotot3 from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)Left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# and mjournaldetail.pcode in (" & PC & ") group by mjournal.mno ,mjournal.mdate,party.pcode,party.pname ,mjournal.narration ,mjournal.csno,mjournaldetail.acctype "
			' Grouping by acctype3 keeps the CR and DR lines of one voucher as separate rows. Rows
			' are ordered by date, then by doctype letter, then by csno as a number. So on one day
			' purchases (A) come before sales (C) and receipts (G), and csno 10 follows 9.
			s = "Select doctype,invno,invdate,gross,PartyCode,PartyName as pname,remarks,csno,acctype3 as acctype," & sumfinal & " from( " & purchasestr & " union all " & transferinstr & " union all " & creditstr & " union all " & salestr & " union all " & transferoutstr & " union all " & debitstr & " union all " & moneycr & " union all " & vouchercr & " union all " & journalcr & " union all " & footercr & " union all " & mjournalcr & " union all " & moneydr & " union all " & voucherdr & " union all " & journaldr & " union all " & footerdr & " union all " & mjournaldr & ") group by doctype,invno,invdate,gross,PartyCode,PartyName,remarks,csno,acctype3 Order by invdate,doctype,VAL(csno)"
			' The old recordset object is dropped and a new one is made before the period query is
			' opened.
			xMytableledger = Nothing
			xMytableledger = New ADODB.Recordset
			' With error handling off, a failing period query raises here. An empty result just
			' leaves the grid with the opening row and the totals row.
			Call xMytableledger.Open(s, cnmst, CursorTypeEnum.adOpenStatic)
			If JK_Modprogress.JK_ReSetProgressbar("Ledger ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
			'------------------
			rounded1 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.cramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='CR' and [money].mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			' A backslash before each slash in the format makes the slash literal, so these date
			' literals always use '/' as the separator.
			rounded2 = "select 'G' as doctype,Party.pcode,Party.pname,'MRT-' & [money].mno as billno,[money].csno AS sno,[money].mdate AS billdate,0 as gross,moneydetail.dramount as roundedoff,[money].narration as remarks,moneydetail.acctype from ([money] left join moneydetail on [money].mno=moneydetail.mno)left join party on moneydetail.pcode=party.pcode where ucase(moneydetail.acctype)='DR' and [money].mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			' Vouchers are labelled VHR- in billno here. The loop matches lookups only on doctype,
			' sno and acctype2, never on the number text.
			rounded3 = "select 'H' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.cramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='CR' and voucher.mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			rounded4 = "select 'H' as doctype,Party.pcode,Party.pname,'VHR-' & voucher.mno as billno,voucher.csno AS sno,voucher.mdate AS billdate,0 as gross,voucherdetail.dramount as roundedoff,voucher.narration as remarks,voucherdetail.acctype from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode where ucase(voucherdetail.acctype)='DR' and voucher.mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			' salestr is reused here and holds journal credit lines, not sales.
			salestr = "select 'J' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.cramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='CR' and journal.mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			rounded6 = "select 'J' as doctype,Party.pcode,Party.pname,'JRL-' & journal.mno as billno,journal.csno AS sno,journal.mdate AS billdate,0 as gross,journaldetail.dramount as roundedoff,journal.narration as remarks,journaldetail.acctype from (journal left join journaldetail on journal.mno=journaldetail.mno)left join party on journaldetail.pcode=party.pcode where ucase(journaldetail.acctype)='DR' and journal.mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			' Footer lines take AutoInc as sno, the same value the ledger rows carry as csno. They
			' have no header table to join.
			rounded7 = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.cramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='CR' and footerdetail.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# "
			rounded8 = "select 'K' as doctype,Party.pcode,Party.pname,'FOOTR-' & footerdetail.mno as billno,footerdetail.AutoInc as sno,footerdetail.mdate as billdate,0 as gross,footerdetail.dramount as roundedoff,footerdetail.remarks,footerdetail.acctype from footerdetail Left join party on footerdetail.pcode=party.pcode where ucase(footerdetail.acctype)='DR' and footerdetail.mdate between #" & Format(tdateb, "MM/dd/yyyy") & "# and #" & Format(tdatef, "MM/dd/yyyy") & "# "
			rounded9 = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.cramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='CR' and mjournal.mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			rounded10 = "select 'L' as doctype,Party.pcode,Party.pname,'MJRL-' & mjournal.mno as billno,mjournal.csno AS sno,mjournal.mdate AS billdate,0 as gross,mjournaldetail.dramount as roundedoff,mjournal.narration as remarks,mjournaldetail.acctype from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode where ucase(mjournaldetail.acctype)='DR' and mjournal.mdate between # " & Format(tdateb, "MM\/dd\/yyyy") & "# and # " & Format(tdatef, "MM\/dd\/yyyy") & "# "
			' sno carries csno, so the filter built in the loop can match it with sno='...'.
			s = "Select doctype,pcode,pname,billno as invno,sno,billdate as invdate,gross,roundedoff,remarks,ucase(acctype) as acctype2 from (" & rounded1 & " union all " & rounded2 & " union all " & rounded3 & " union all " & rounded4 & " union all " & salestr & " union all " & rounded6 & " union all " & rounded7 & " union all " & rounded8 & " union all " & rounded9 & " union all " & rounded10 & ") where roundedoff<>0 Order by billdate,doctype,VAL(sno) "
			xMytablerounded = Nothing
			xMytablerounded = New ADODB.Recordset
			' This recordset is read only through Filter in the grid loop. Its order by date,
			' doctype and csno decides which match comes first.
			Call xMytablerounded.Open(s, cnmst, CursorTypeEnum.adOpenStatic)
			'--
			cbstr = "select moneydetail.pcode,sum(moneydetail.cramount) as mfromtot from [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by moneydetail.pcode"
			' Each book sums its own detail lines, and the header table is joined only to supply
			' the date used by the window.
			cbstr1 = "select voucherdetail.pcode,sum(voucherdetail.cramount) as mfromtot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
			cbstr2 = "select journaldetail.pcode,sum(journaldetail.cramount) as mfromtot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by journaldetail.pcode"
			' Footer lines carry their own date, so no header table is joined.
			cbstr3 = "select footerdetail.pcode,sum(footerdetail.cramount) as mfromtot from footerdetail where footerdetail.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by footerdetail.pcode"
			cbstr4 = "select mjournaldetail.pcode,sum(mjournaldetail.cramount) as mfromtot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"
			' The union adds up the five sources per party code, so a party with entries in
			' several books gets one row.
			cbstrop = "select pcode,sum(mfromtot) as mfromtot2 from (" & cbstr & " union all " & cbstr1 & " union all " & cbstr2 & " union all " & cbstr3 & " union all " & cbstr4 & ") group by pcode"
			If xmytable14.State = 1 Then xmytable14.Close()
			xmytable14 = Nothing
			xmytable14 = New ADODB.Recordset
			' xmytable14 holds one credit total per party code and is filtered to PC after the
			' opening read.
			Call xmytable14.Open(cbstrop, cnmst, CursorTypeEnum.adOpenStatic)
			'--
			cbstr = "select moneydetail.pcode,sum(moneydetail.dramount) as mtotot from  [money] left join moneydetail on [money].mno=moneydetail.mno where [money].mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by moneydetail.pcode"
			cbstr1 = "select voucherdetail.pcode,sum(voucherdetail.dramount) as mtotot from voucher left join voucherdetail on voucher.mno=voucherdetail.mno where voucher.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by voucherdetail.pcode"
			cbstr2 = "select journaldetail.pcode,sum(journaldetail.dramount) as mtotot from journal left join journaldetail on journal.mno=journaldetail.mno where journal.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by journaldetail.pcode"
			cbstr3 = "select footerdetail.pcode,sum(footerdetail.dramount) as mtotot from footerdetail where footerdetail.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by footerdetail.pcode"
			cbstr4 = "select mjournaldetail.pcode,sum(mjournaldetail.dramount) as mtotot from  mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno where mjournal.mdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "# group by mjournaldetail.pcode"
			' cbstr5 mirrors cbstrop for debits, with one mtotot2 per party code.
			cbstr5 = "select pcode,sum(mtotot) as mtotot2 from (" & cbstr & " union all " & cbstr1 & " union all " & cbstr2 & " union all " & cbstr3 & " union all " & cbstr4 & ") group by pcode"
			If xmytable15.State = 1 Then xmytable15.Close()
			xmytable15 = Nothing
			xmytable15 = New ADODB.Recordset
			' Both cash-type opening sets are opened whatever bt is, but they change the balance
			' only when bt is False.
			Call xmytable15.Open(cbstr5, cnmst, CursorTypeEnum.adOpenStatic)
		End If
		' This is the last stop check before the form is shown and the grid is rebuilt.
		If JK_Modprogress.JK_ReSetProgressbar("Ledger ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
		' Sign rule for the balance throughout: positive is Dr, negative is Cr.
		UpToAmt = 0
		' This Resume Next stays in force to the end of the method, apart from the party query. A
		' failing Fields read leaves the previous value in place and execution carries on.
		On Error Resume Next
		If bt = False Then
			' With no tax accounts the opening recordset was never opened, so this check leaves
			' the balance at 0.
			If xMytableopening.State = 1 Then
				' The opening recordset has a single row with one column per tax account, named by
				' its code.
				If xMytableopening.RecordCount > 0 Then UpToAmt = CDbl(xMytableopening.Fields(PC.ToString).Value)
			End If
		Else
			If bt = True Then
				' Example: dropening 500 and cropening 200 give an opening of 300 Dr. xMytablep3
				' comes from the caller, so its filter is cleared again.
				xMytablep3.Filter = "pcode=" & PC
				' Converting with the invariant culture writes the decimal point as '.', the only
				' separator Val reads. A Null field becomes an empty string, and Val gives 0. If
				' no party row has code PC, the field read raises and is skipped, and UpToAmt
				' stays 0.
				UpToAmt = Val(Convert.ToString(xMytablep3.Fields("dropening").Value, System.Globalization.CultureInfo.InvariantCulture)) - Val(Convert.ToString(xMytablep3.Fields("cropening").Value, System.Globalization.CultureInfo.InvariantCulture))
				xMytablep3.Filter = ADODB.FilterGroupEnum.adFilterNone
			End If
		End If
		If bt = False Then
			' Str puts a leading space before a positive number, and LTrim removes it: Str(105) is
			' " 105".
			xmytable14.Filter = "pcode=" & LTrim(Str(PC))
			If xmytable14.State = 1 Then
				' Cash-type credits lower the opening and debits raise it. For example, 300 Dr
				' less 120 of credits plus 50 of debits gives 230 Dr.
				If xmytable14.RecordCount > 0 Then UpToAmt = UpToAmt - Val(Convert.ToString(xmytable14.Fields("mfromtot2").Value, System.Globalization.CultureInfo.InvariantCulture))
			End If
			' Clearing the filter leaves the set whole again, the same reset used for the other
			' lookups after each use.
			xmytable14.Filter = ADODB.FilterGroupEnum.adFilterNone
			xmytable15.Filter = "pcode=" & LTrim(Str(PC))
			If xmytable15.State = 1 Then
				' When PC has no cash-type debits in the window, the filtered set is empty and
				' nothing is added.
				If xmytable15.RecordCount > 0 Then UpToAmt = UpToAmt + Val(Convert.ToString(xmytable15.Fields("mtotot2").Value, System.Globalization.CultureInfo.InvariantCulture))
			End If
			xmytable15.Filter = ADODB.FilterGroupEnum.adFilterNone
		End If
		'--
		Call myform.Show()
		' The grid has seven columns. Row 0 is the fixed header, row 1 holds the opening balance
		' and entries start at row 2. Rows starts at 3 and grows by one for each shown entry, so
		' one empty row always follows the last entry.
		myform.MSHFlexGrid1.ClearStructure()
		' Setting Rows to 0 after ClearStructure drops every existing row before the fixed layout
		' is rebuilt with three rows.
		myform.MSHFlexGrid1.Rows = 0
		' j7 = 7 gives the seven columns that ab names.
		j4 = 0 : j3 = 1 : j7 = 7
		myform.MSHFlexGrid1.Rows = 3
		myform.MSHFlexGrid1.set_Cols(j7)
		myform.MSHFlexGrid1.FixedCols = 0
		' One fixed row holds the headers. No column is fixed, so all seven columns scroll.
		myform.MSHFlexGrid1.FixedRows = 1
		If xMytableparty.State = 1 Then xMytableparty.Close()
		xMytableparty = Nothing
		xMytableparty = New ADODB.Recordset
		' part10 stays empty when no party has code PC. xMytableparty is also read inside the loop
		' to compare party names.
		On Error GoTo 0
		Call xMytableparty.Open("select pname from party where pcode = " & LTrim(Str(Val(CStr(PC)))), cnmst, CursorTypeEnum.adOpenStatic)
		On Error Resume Next
		' m1 is reset before RecordCount is read, so a failing read leaves 0 and the name is not
		' taken.
		m1 = 0 : m1 = xMytableparty.RecordCount
		If m1 > 0 Then
			part10 = CStr(xMytableparty.Fields.Item("pname").Value)
		End If
		myform.Text = "LEDGER"
		' The "long date" named format follows the current culture's long date pattern. Space(5)
		' separates the two dates in the caption.
		myform.Label3.Text = "LEDGER -  " & LTrim(RTrim(part10)) & " From: " & Format(cdt1, "long date") & Space(5) & " To: " & Format(cdt2, "long date")
		' ab is filled from index 1, so header column k4 takes ab(k4 + 1).
		ab(1) = "Date" : ab(2) = "Particulars" : ab(3) = "No." : ab(4) = "Debit Amt." : ab(5) = "Credit Amt." : ab(6) = "Balance" : ab(7) = "Narration"
		For k4 = 0 To 6
			myform.MSHFlexGrid1.set_ColWidth(k4, 1500)
			myform.MSHFlexGrid1.set_TextMatrix(0, k4, ab(k4 + 1))
		Next
		' Alignment 1 is left-centre for the text columns; 7 is right-centre for the three amount
		' columns.
		myform.MSHFlexGrid1.set_ColAlignment(0, 1) : myform.MSHFlexGrid1.set_ColAlignment(1, 1) : myform.MSHFlexGrid1.set_ColAlignment(2, 1) : myform.MSHFlexGrid1.set_ColAlignment(3, 7) : myform.MSHFlexGrid1.set_ColAlignment(4, 7) : myform.MSHFlexGrid1.set_ColAlignment(5, 7) : myform.MSHFlexGrid1.set_ColAlignment(6, 1)
		' Widths are in twips and replace the 1500 set in the loop above.
		myform.MSHFlexGrid1.set_ColWidth(0, 1500) : myform.MSHFlexGrid1.set_ColWidth(1, 3500) : myform.MSHFlexGrid1.set_ColWidth(2, 1500) : myform.MSHFlexGrid1.set_ColWidth(3, 1500) : myform.MSHFlexGrid1.set_ColWidth(4, 1500) : myform.MSHFlexGrid1.set_ColWidth(5, 2000) : myform.MSHFlexGrid1.set_ColWidth(6, 3000)
		'--
		date1 = cdt1
		k = 0

		' Column 1 of row 1 labels the opening. Its amount goes only into the Balance column,
		' never into the Debit or Credit columns.
		myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal. :")
		' The opening shows a zero balance as Dr.
		If UpToAmt >= 0.0# Then
			myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(UpToAmt, "########0.00") & " Dr.")
		ElseIf UpToAmt < 0.0# Then
			myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(UpToAmt * (-1), "########0.00") & " Cr.")
		End If
		' cnt points at row 2, the first entry row. It moves only when a row is actually written.
		cnt = 2
		If JK_Modprogress.JK_ReSetProgressbar("Ledger ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
		' The period query is opened only when tax accounts exist. With none, this block is
		' skipped and only the opening and totals are shown.
		If xMytableledger.State = 1 Then
			If xMytableledger.RecordCount > 0 Then
				' MoveFirst puts the cursor on the earliest row, in the query's date, doctype and
				' csno order, before the loop starts.
				xMytableledger.MoveFirst()
				Do While xMytableledger.EOF = False
					If JK_Modprogress.JK_ReSetProgressbar("Ledger ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
					' gross is the tax amount of account PC on this document, formatted as text.
					' Under Option Strict Off the comparisons and sums below turn it back into a
					' number, for example "12.50" <> 0.
					gross = Format(Val(Convert.ToString(xMytableledger.Fields(PC.ToString).Value, System.Globalization.CultureInfo.InvariantCulture)), "########0.00")
					' gross2 and gross3 are the cash-type credit and debit amounts on this row.
					' Both are 0 on document rows, because the document branches carry the zero
					' pair.
					gross2 = Format(Val(Convert.ToString(xMytableledger.Fields.Item("mfromtot2").Value, System.Globalization.CultureInfo.InvariantCulture)), "########0.00")
					gross3 = Format(Val(Convert.ToString(xMytableledger.Fields.Item("mtotot2").Value, System.Globalization.CultureInfo.InvariantCulture)), "########0.00")
					' A row is shown when it carries a tax amount for PC. It is also shown when it
					' is a G, H, J, K or L entry whose party name equals PC's name, compared
					' trimmed and in upper case.
					If gross <> 0 Or ((xMytableledger.Fields.Item("doctype").Value = "G" Or xMytableledger.Fields.Item("doctype").Value = "H" Or xMytableledger.Fields.Item("doctype").Value = "J" Or xMytableledger.Fields.Item("doctype").Value = "K" Or xMytableledger.Fields.Item("doctype").Value = "L") And UCase(LTrim(RTrim(xMytableparty.Fields.Item("pname").Value.ToString))) = UCase(LTrim(RTrim(xMytableledger.Fields.Item("pname").Value.ToString)))) Then
						' Rows grows first, so row cnt exists before TextMatrix writes into it.
						' Rows stays two ahead of cnt, which keeps one empty row after the last
						' entry.
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						' Document rows A to F reach this part when their tax for PC is not zero.
						' A cash-type row of PC carries 0 in the PC column and goes to the cash
						' block below instead.
						If gross <> 0 Then
							' Document rows show their invoice date as day, month, year.
							myform.MSHFlexGrid1.set_TextMatrix(cnt, 0, Format(xMytableledger.Fields.Item("invdate").Value, "dd/MM/yyyy"))
							' Only A, B and E rows get "By - " and C and F rows get "To - "; a D
							' row gets no particulars text. The document gross follows in
							' brackets.
							If xMytableledger.Fields.Item("doctype").Value = "A" Or xMytableledger.Fields.Item("doctype").Value = "B" Or xMytableledger.Fields.Item("doctype").Value = "E" Then
								' The bracketed amount is the document's gross field, not the tax
								' amount written to the amount columns.
								myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "By - " & LTrim(xMytableledger.Fields.Item("pname").Value) & "  (" & Format(xMytableledger.Fields.Item("gross").Value, "########0.00") & ")")
							ElseIf xMytableledger.Fields.Item("doctype").Value = "C" Or xMytableledger.Fields.Item("doctype").Value = "F" Then
								myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "To - " & LTrim(xMytableledger.Fields.Item("pname").Value) & "  (" & Format(xMytableledger.Fields.Item("gross").Value, "########0.00") & ")")
							End If
							' invno already carries its prefix from the query, for example
							' PUR-105.
							myform.MSHFlexGrid1.set_TextMatrix(cnt, 2, LTrim(xMytableledger.Fields.Item("invno").Value))
							' Purchases and incoming transfers post to debit; sales and outgoing
							' transfers post to credit.
							If xMytableledger.Fields.Item("doctype").Value = "A" Or xMytableledger.Fields.Item("doctype").Value = "B" Then
								' The tax text goes into the column as formatted, with two
								' decimals.
								myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, gross)
								DebitTotal = DebitTotal + gross
								UpToAmt = UpToAmt + gross
							End If
							' Example: an opening of 300 Dr followed by a sale with tax 45 gives
							' 255 Dr after this row.
							If xMytableledger.Fields.Item("doctype").Value = "C" Or xMytableledger.Fields.Item("doctype").Value = "D" Then
								myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, gross)
								CreditTotal = CreditTotal + gross
								UpToAmt = UpToAmt - gross
							End If
							' A credit note shows its amount without sign in the debit column and
							' adds that to DebitTotal. The balance moves by the signed amount.
							If xMytableledger.Fields.Item("doctype").Value = "E" Then
								If gross > 0 Then
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, gross)
									DebitTotal = DebitTotal + gross
									UpToAmt = UpToAmt + gross
								Else
									' Example: a credit note with tax -5.00 writes 5.00 in the
									' debit column and adds 5 to DebitTotal, while the balance
									' drops by 5.
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, gross * (-1))
									DebitTotal = DebitTotal + gross * (-1)
									UpToAmt = UpToAmt + gross
								End If
							End If
							' A debit note is the mirror case: the credit column and CreditTotal
							' take the amount without sign, and the balance is lowered by the
							' signed amount.
							If xMytableledger.Fields.Item("doctype").Value = "F" Then
								If gross > 0 Then
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, gross)
									CreditTotal = CreditTotal + gross
									UpToAmt = UpToAmt - gross
								Else
									' Example: a debit note with tax -5.00 writes 5.00 in the
									' credit column and adds 5 to CreditTotal, while the balance
									' rises by 5.
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, gross * (-1))
									CreditTotal = CreditTotal + gross * (-1)
									UpToAmt = UpToAmt - gross
								End If
							End If
						End If
						' A cash-type row whose credit and debit sums are both 0 passed the name
						' check above but skips this block. Its grid row then holds only the
						' balance and the narration.
						If gross2 <> 0 Or gross3 <> 0 Then
							If (xMytableledger.Fields.Item("doctype").Value = "G" Or xMytableledger.Fields.Item("doctype").Value = "H" Or xMytableledger.Fields.Item("doctype").Value = "J" Or xMytableledger.Fields.Item("doctype").Value = "K" Or xMytableledger.Fields.Item("doctype").Value = "L") Then
								' remarks is cleared for every cash-type row, so a lookup that
								' finds nothing cannot carry over the previous row's party name.
								remarks = ""
								' For a DR line, the party named in the particulars comes from a
								' CR line with the same doctype and csno; for a CR line, from a DR
								' line. Footer rows (K) look on the same side instead. When
								' several lines match, the first one's party is used. With no
								' match the particulars read just "To " or "By ".
								If UCase(xMytableledger.Fields.Item("acctype").Value) = "DR" Then
									If xMytableledger.Fields.Item("doctype").Value <> "K" Then
										' Example: a receipt G with csno 12 on the DR side looks
										' for doctype='G' and sno='12' and acctype2='CR'. The
										' filter is cleared right after, so the next lookup starts
										' from the full set.
										xMytablerounded.Filter = "doctype='" & xMytableledger.Fields.Item("doctype").Value & "' and sno='" & xMytableledger.Fields.Item("csno").Value & "' and acctype2='CR'"
										' Setting Filter moves the cursor to the first matching
										' row. The name read is therefore that of the earliest
										' match in the lookup set's order.
										If xMytablerounded.RecordCount > 0 Then
											remarks = xMytablerounded.Fields.Item("pname").Value.ToString
										End If
										xMytablerounded.Filter = ADODB.FilterGroupEnum.adFilterNone
									Else
										xMytablerounded.Filter = "doctype='" & xMytableledger.Fields.Item("doctype").Value & "' and sno='" & xMytableledger.Fields.Item("csno").Value & "' and acctype2='DR'"
										If xMytablerounded.RecordCount > 0 Then
											remarks = xMytablerounded.Fields.Item("pname").Value.ToString
										End If
										xMytablerounded.Filter = ADODB.FilterGroupEnum.adFilterNone
									End If
									' A DR row fills the date, the "To" particulars and the
									' number. Its amount goes to the Debit Amt. column.
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 0, Format(xMytableledger.Fields.Item("invdate").Value, "dd/MM/yyyy"))
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "To " & remarks)
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 2, LTrim(xMytableledger.Fields.Item("invno").Value))
									' The raw mtotot2 field value is added to the totals and the
									' balance, not the formatted gross3.
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(xMytableledger.Fields.Item("mtotot2").Value, "########0.00"))
									DebitTotal = DebitTotal + xMytableledger.Fields.Item("mtotot2").Value
									' Example: a balance of 230 Dr and a DR journal line of 70
									' give 300 Dr.
									UpToAmt = UpToAmt + xMytableledger.Fields.Item("mtotot2").Value
								ElseIf UCase(xMytableledger.Fields.Item("acctype").Value) = "CR" Then
									If xMytableledger.Fields.Item("doctype").Value <> "K" Then
										' For a CR row, the other party is sought among the DR
										' lines of the same doctype and csno.
										xMytablerounded.Filter = "doctype='" & xMytableledger.Fields.Item("doctype").Value & "' and sno='" & xMytableledger.Fields.Item("csno").Value & "' and acctype2='DR'"
										If xMytablerounded.RecordCount > 0 Then
											remarks = xMytablerounded.Fields.Item("pname").Value.ToString
										End If
										xMytablerounded.Filter = ADODB.FilterGroupEnum.adFilterNone
									Else
										xMytablerounded.Filter = "doctype='" & xMytableledger.Fields.Item("doctype").Value & "' and sno='" & xMytableledger.Fields.Item("csno").Value & "' and acctype2='CR'"
										If xMytablerounded.RecordCount > 0 Then
											remarks = xMytablerounded.Fields.Item("pname").Value.ToString
										End If
										xMytablerounded.Filter = ADODB.FilterGroupEnum.adFilterNone
									End If
									' A CR row fills the same three text columns as a DR row, with
									' "By" instead of "To".
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 0, Format(xMytableledger.Fields.Item("invdate").Value, "dd/MM/yyyy"))
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "By " & remarks)
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 2, LTrim(xMytableledger.Fields.Item("invno").Value))
									' The CR amount goes to the Credit Amt. column and lowers the
									' balance. Example: 300 Dr less a CR receipt of 120 leaves 180
									' Dr.
									myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, Format(xMytableledger.Fields.Item("mfromtot2").Value, "########0.00"))
									CreditTotal = CreditTotal + xMytableledger.Fields.Item("mfromtot2").Value
									UpToAmt = UpToAmt - xMytableledger.Fields.Item("mfromtot2").Value
								End If
							End If
						End If
						' A zero balance shows as Cr on entry rows, while the opening and closing
						' rows show it as Dr.
						If UpToAmt > 0.0# Then
							myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(UpToAmt, "########0.00") & " Dr")
						Else
							' Example: a balance of -40 shows as 40.00 Cr. A balance of exactly 0
							' also lands here and shows 0.00 Cr.
							myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(UpToAmt * (-1), "########0.00") & " Cr")
						End If
						' The narration column takes the remarks of the document or entry.
						myform.MSHFlexGrid1.set_TextMatrix(cnt, 6, xMytableledger.Fields.Item("remarks").Value.ToString)
						cnt = cnt + 1
						lineflag = 0
					End If
					' The stop check runs once per ledger row, including rows that are not shown.
					If JK_Modprogress.JK_ReSetProgressbar("Ledger ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
					xMytableledger.MoveNext()
				Loop
			End If
		End If
		cnt = cnt + 2
		' One more row is added for the totals, and the empty row after the last entry is marked
		' blue in column 0. With no entries, Rows goes from 3 to 4, the totals land on row 3 and
		' row 2 is the marked row.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		' cnt is taken from Rows, so the totals land in the last grid row.
		cnt = myform.MSHFlexGrid1.Rows - 1
		' Row and Col pick the cell that CellBackColor paints. Setting them does not change any
		' text.
		myform.MSHFlexGrid1.Row = cnt - 1
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.CellBackColor = Color.Blue
		'---
		myform.MSHFlexGrid1.Row = cnt
		myform.MSHFlexGrid1.Col = 1
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		' The totals cover only the rows shown for the period; the opening balance is not in
		' DebitTotal or CreditTotal.
		myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "Total : ")
		myform.MSHFlexGrid1.Row = cnt
		myform.MSHFlexGrid1.Col = 4
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		' The totals use the same ########0.00 format as the entry rows, which always prints at
		' least one digit before the point and exactly two after it, for example 0.50.
		myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, Format(CreditTotal, "########0.00"))
		myform.MSHFlexGrid1.Row = cnt
		myform.MSHFlexGrid1.Col = 3
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(DebitTotal, "########0.00"))
		'--
		myform.MSHFlexGrid1.Row = cnt
		myform.MSHFlexGrid1.Col = 5
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		' The closing balance is the running balance after the last shown row, starting from the
		' opening.
		If UpToAmt >= 0.0# Then
			myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(UpToAmt, "########0.00") & " Dr.")
		Else
			myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(UpToAmt * (-1), "########0.00") & " Cr.")
		End If
		' The progress bar is closed after the totals row and the closing balance are written.
		Call JK_Modprogress.JK_CloseProgressbar()
	End Sub
End Class
