Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Purchase register daily / monthly, the purchase side of Sk_SaleRegister_NOV2009 and in its
    ''' layout: swtch1 1 / 2 / 3 = purchases / transfers-in / both, dated on inv1 ("Invdate" or
    ''' "SDate"); prdc1 adds purchase returns and prdc11 debit notes (both negative); swtch2 1 / 2 / 3
    ''' = date / bill / party wise, swtch3 1 / 3 = daily / monthly, prdc22 1 / 2 = party summary /
    ''' detail; prdc12 1 / 2 / 3 = ON / NET / PUR AMT (caption swtch11); PartyList = quoted party
    ''' names (party wise only); prdc23 groups the party register by party and day (days first) or
    ''' month.
    ''' </summary>
    Public Sub Sk_PurchaseRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String,
                                           ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal swtch1 As Integer, ByVal prdc1 As Integer, ByVal prdc11 As Integer,
                                           ByVal swtch2 As Integer, ByVal swtch3 As Integer, ByVal prdc12 As Integer, ByVal swtch11 As String, ByVal inv1 As String,
                                           ByVal prdc21 As Integer, ByVal prdc22 As Integer, ByVal PartyList As String, ByVal prdc23 As Integer, ByVal cdt11 As Date,
                                           ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' An error in any step, such as the query or a grid call, is passed over and the next step
        ' still runs, so the grid may be partly filled and cn may stay open.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim g As Object = myform.MSHFlexGrid1
        Dim cmd As New ADODB.Command
        Dim cV As ADODB.Recordset
        Dim cSql, cPart, cWhere, cKey, cT As String
        Dim cR, cTC, cDC, cFC, cLC1 As Integer
        ' Maps each tax account name to the grid index of its tax column. The chosen-amount column
        ' sits one to its left and the amount-plus-tax column one to its right.
        Dim taxCol As New Dictionary(Of String, Integer)
        ' Holds one SELECT text per document kind. They are later joined with UNION ALL, so each
        ' kind keeps all of its rows.
        Dim docs As New List(Of String)

        ' With letterformat 0 the form is shown. Any other value keeps it hidden while the grid is
        ' still filled.
        If letterformat = 0 Then myform.Show() Else myform.Hide()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Purchase Register Accounts ||"
        cT = "Purchase Register " & IIf(swtch3 = 3, "Monthly", "Daily") & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Label3.Text = cT

        ' One row per bill line and tax-plan row, with the columns Sk_CalculatedTax reads. Type2 "A"
        ' is a bill; returns and debit notes count negative.
        cPart = "SELECT '{0}' As Type2,'{1}' As Type1,{2}.sno As Invno,'BLANK' As BSr,Format({2}.{5},'MMM YY') As SMonth,{2}.{5} As Invdate,Party.Pname As Party,{3}.Pno1 As Pno1,{3}.Batchno As Batchno," & _
                "{3}.{6} As Taxper,Taxplan.Account As Accno,party_1.pname As Accname,Taxplan.orderby As Slno,Taxplan.TaxOnRate As TaxOnRate,Taxplan.TaxOnFree As TaxonFree,{7}," & _
                "Taxplan.[percent] As [percent],Taxplan.afterbefore As afterbefore,Taxplan.LessPerOnAmt As LessPerOnAmt,Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur," & _
                "party.bstno As bstno,Party.City As City,{3}.{9} As RecPos,{8},taxplanstructure.GSTTYPE" & _
                " FROM ((((({2} INNER JOIN party ON {2}.pcode = party.pcode) INNER JOIN {3} ON {2}.sno = {3}.{4}) INNER JOIN Taxplan ON {3}.{6} = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)" & _
                " LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo) WHERE {2}.{5} BETWEEN ? AND ?"
        ' Bill line columns. Mrp takes orgmrp when it is non-zero and falls back to mrp otherwise.
        Dim billCols As String = "{0}.qtybilled AS Qty,{0}.qtyfree AS Free,{0}.purchaserate As Rate,iif({0}.orgmrp<>0,{0}.orgmrp,{0}.mrp) As Mrp,{0}.discountamount AS Discount"
        Dim billHead As String = "{0}.total As InvTotal,{0}.proddis As InvDis,{0}.cashdiscountamount As InvCDis,{0}.frieght As Frieght,{0}.otheradj As OtherAdj,{0}.roundedoff As Rndoff,{0}.gross As Gross,{1}.discountper As Disper,{1}.total As NAmt"
        Dim retCols As String = "{0}.quantity AS Qty,{0}.quantityfree AS Free,{0}.rate1 As Rate,{0}.mrp As Mrp,{0}.discount AS Discount"
        ' Return rows carry no header amounts: every bill-level field is 0 and only the line
        ' amount fills NAmt.
        Dim retHead As String = "0 As InvTotal,0 As InvDis,0 As InvCDis,0 As Frieght,0 As OtherAdj,0 As Rndoff,0 As Gross,0 As Disper,{0}.amount As NAmt"
        If swtch1 <> 2 Then
            ' Placeholders of cPart: {0} Type2, {1} Type1, {2} header table, {3} detail table, {4}
            ' detail column joined to the header sno, {5} date column (inv1), {6} detail tax
            ' column, {7} line columns, {8} header columns, {9} position column.
            docs.Add(String.Format(cPart, "A", "1", "purchase", "purchasedetail", "sno", inv1, "taxper", String.Format(billCols, "purchasedetail"), String.Format(billHead, "purchase", "purchasedetail"), "productpos"))
            ' Purchase returns join purreturndetail.creditno to purchase.sno and read their tax
            ' from taxtype rather than taxper.
            If prdc1 = 1 Then docs.Add(String.Format(cPart, "PURCHASE RETURN", "3", "purchase", "purreturndetail", "creditno", inv1, "taxtype", String.Format(retCols, "purreturndetail"), String.Format(retHead, "purreturndetail"), "pno1"))
        End If
        If swtch1 <> 1 Then
            docs.Add(String.Format(cPart, "A", "2", "transferin", "transferindetail", "sno", inv1, "taxper", String.Format(billCols, "transferindetail"), String.Format(billHead, "transferin", "transferindetail"), "productpos"))
            If prdc1 = 1 Then docs.Add(String.Format(cPart, "PURCHASE RETURN", "4", "transferin", "tinreturndetail", "creditno", inv1, "taxtype", String.Format(retCols, "tinreturndetail"), String.Format(retHead, "tinreturndetail"), "pno1"))
        End If
        ' Debit notes always filter on creditdate, whatever inv1 is. Replace turns every debit.sno
        ' into debit.creditno, so both Invno and the join use the note number.
        If prdc11 = 1 Then docs.Add(Replace(String.Format(cPart, "DEBIT NOTE", "5", "debit", "debitdetail", "creditno", "creditdate", "taxtype", String.Format(retCols, "debitdetail"), "debit.amount As InvTotal,debit.lessdiscount As InvDis,0 As InvCDis,0 As Frieght,debit.otheradj As OtherAdj,debit.roundedoff As Rndoff,debit.gross As Gross,debitdetail.discountper As Disper,debitdetail.amount As NAmt", "productpos"), "debit.sno", "debit.creditno"))
        cmd.ActiveConnection = cn
        cSql = ""
        ' The ? markers are positional, so each part appends its own date pair and party names in
        ' text order. For example, two documents with two parties each bind 2 × (2 + 2) = 8
        ' parameters.
        For Each cPart In docs
            cWhere = ""
            cmd.Parameters.Append(cmd.CreateParameter("d1", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , cdt1))
            cmd.Parameters.Append(cmd.CreateParameter("d2", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , cdt2))
            ' The party filter applies only to party-wise grouping with a non-empty list.
            ' Otherwise the parts are limited by date alone.
            If swtch2 = 3 And PartyList <> "" Then
                For Each cKey In Split(PartyList, ",")
                    cKey = Trim(cKey)
                    ' Strips the single quotes the list items are wrapped in, so 'A1' is bound as
                    ' A1. An item without both quotes is bound as it stands.
                    If Left(cKey, 1) = "'" And Right(cKey, 1) = "'" Then cKey = Mid(cKey, 2, Len(cKey) - 2)
                    cmd.Parameters.Append(cmd.CreateParameter("p", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, cKey))
                    cWhere = cWhere & IIf(cWhere = "", "", ",") & "?"
                Next
                ' Two names give " AND Party.Pname IN (?,?)". The same clause is added to each
                ' part.
                cWhere = " AND Party.Pname IN (" & cWhere & ")"
            End If
            cSql = cSql & IIf(cSql = "", "", " UNION ALL ") & cPart & cWhere
        Next

        ' Headings in the sale register's layout: the group columns, TOTAL, DISC, FREE, per tax
        ' account the chosen amount, its tax and amount + tax, then the closing columns.
        g.Clear()
        If swtch2 = 1 Then
            g.Rows = 1 : g.Cols = 1
            g.TextMatrix(0, 0) = IIf(swtch3 = 3, "MONTH", "DATE")
            ' This ORDER BY follows the last part, so it sorts the whole union.
            cSql = cSql & " Order By Invdate,Invno,Taxper,Slno"
        ElseIf swtch2 = 2 Then
            g.Rows = 2 : g.Cols = 2
            g.TextMatrix(0, 0) = IIf(swtch3 = 3, "MONTH/INV NO", "INV NO") : g.TextMatrix(0, 1) = "INV DATE"
            cSql = cSql & " Order By Type2,Invdate,Invno,Taxper,Slno"
        ElseIf prdc22 = 2 Then
            g.Rows = 2 : g.Cols = 2
            g.TextMatrix(0, 0) = "PARTY NAME / INVNO" : g.TextMatrix(0, 1) = "INV DATE"
            ' With grouping on (prdc23 > 0) and a daily report, rows are ordered by date before
            ' party. A monthly report stays party first.
            cSql = cSql & IIf(prdc23 > 0 And swtch3 <> 3, " Order By Type2,Invdate,Party,Invno,Taxper,Slno", " Order By Type2,Party,Invdate,Invno,Taxper,Slno")
        Else
            g.Rows = 2 : g.Cols = 3
            g.TextMatrix(0, 0) = "PARTY NAME" : g.TextMatrix(0, 1) = "CITY" : g.TextMatrix(0, 2) = "TIN NO"
            cSql = cSql & IIf(prdc23 > 0 And swtch3 <> 3, " Order By Invdate,Party,Invno,Taxper,Slno", " Order By Party,Invdate,Invno,Taxper,Slno")
        End If
        cmd.CommandText = cSql
        cV = New ADODB.Recordset
        ' A static cursor allows the two passes below: headings first, then rows after MoveFirst.
        ' It also gives a usable RecordCount.
        cV.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        ' These are the indexes TOTAL, DISC and FREE will take. With date-wise grouping g.Cols is
        ' 1, so they are 1, 2 and 3.
        cTC = g.Cols : cDC = cTC + 1 : cFC = cTC + 2
        For Each cKey In New String() {"TOTAL", "DISC", "FREE"}
            Sk_PurchaseRegisterHead(g, cKey)
        Next
        ' First pass. Each new account name, in sorted order of first appearance, adds three
        ' columns. Date-wise, the first account gets 4, 5 and 6 with taxCol = 5, and the next gets
        ' 7, 8 and 9.
        Do While Not cV.EOF
            ' & "" turns a Null name into an empty string, so all such rows share one key.
            If Not taxCol.ContainsKey(cV.Fields("Accname").Value & "") Then
                Sk_PurchaseRegisterHead(g, swtch11)
                ' g.Cols at this point is the index the account's own tax column is about to take.
                taxCol.Add(cV.Fields("Accname").Value & "", g.Cols)
                Sk_PurchaseRegisterHead(g, cV.Fields("Accname").Value & "")
                Sk_PurchaseRegisterHead(g, swtch11 & "+" & cV.Fields("Accname").Value)
            End If
            cV.MoveNext()
        Loop
        ' cLC1 is the CASH DISC column. cLC1 + 7 is the amount + TAX column, the eighth of the
        ' closing headings.
        cLC1 = g.Cols
        For Each cKey In New String() {"CASH DISC", "FRIEGHT", "OTHER ADJ", "R OFF", "GROSS", swtch11 & "(T)", "TAX(T)", swtch11 & " + TAX", "CGST", "SGST", "IGST", "CESS"}
            Sk_PurchaseRegisterHead(g, cKey)
        Next
        ' Rewinds for the row pass. On an empty result the rewind is skipped and the grid keeps
        ' only its headings.
        If cV.RecordCount > 0 Then cV.MoveFirst()
        ' cR identifies the progress window, which stays open until pmsCloseProcess(cR) after
        ' logging.
        cR = pmsSetProcess("Please Wait !!! Preparing Report.....", cT)
        ' The chosen amount is the one amount column before each account's tax column.
        Sk_RegisterNOV2009Rows(myform, cV, cR, swtch2, swtch3, prdc12, (swtch2 = 2) Or (swtch2 = 3 And prdc22 = 2), IIf(prdc23 > 0, 2, 0), 0, False,
                               IIf(prdc12 = 1, 1, 0), IIf(prdc12 = 2, 1, 0), IIf(prdc12 = 3, 1, 0), taxCol, cTC, cDC, cFC, cLC1, cLC1 + 7)
        ' A State of 1 means the recordset is open.
        If cV.State = 1 Then cV.Close()
        g.FixedRows = 1
        ' Logs the form caption and the report title, cut to its first 200 characters.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(cR)
        cn.Close()
    End Sub

    ''' <summary>Adds one right-aligned amount column with the given heading to the register grid.</summary>
    Private Sub Sk_PurchaseRegisterHead(ByVal g As Object, ByVal heading As String)
        ' The new column's index equals g.Cols before the call, which is why the caller can read
        ' g.Cols to learn where the next heading will land.
        Dim k As Integer = g.Cols
        g.Cols = k + 1
        g.TextMatrix(0, k) = heading
        g.ColWidth(k) = 1500
        ' 7 sets right alignment for both the data cells and the fixed heading cell.
        g.ColAlignment(k) = 7
        g.ColAlignmentFixed(k) = 7
    End Sub
End Class
