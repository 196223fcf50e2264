Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Purchase register A/C, tax wise: one row per purchase (UserGroup 1), transfer-in (2) or both
    ''' (3), dated on AdSql ("Invdate" or "sdate"), and per debit note (negative, on creditdate);
    ''' purchases only of the purchase types (invoicetype) in Filter1. For each selected tax account
    ''' (zz1) the amount on SelectDate 1 PUR VAL / 2 NET PUR / 3 ON AMT, its quantity when bRejected
    ''' = 1 ("Show Tax Wise Qty") and the tax posted to it; then DISC, FREIGHT/OTHER ADJ, ROUND OFF
    ''' and GROSS. Opt1Status keeps only accounts that carry tax in the period, Opt2status leaves
    ''' zero-rated plan lines out, bDayWise adds a total per day, bDocInfo the document details.
    ''' IsHidden hides the form (as letterformat does).
    ''' </summary>
    Public Sub PurchaseRegisterR(ByVal myform As Object, ByVal constring As String, ByVal CdateFirst As String, ByVal CdateLast As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal UserGroup As Integer, ByVal AdSql As String, ByVal SelectDate As Integer, ByVal Filter1 As String, ByVal bDayWise As Boolean, ByVal FirstDayOfFirstMonth As Date, ByVal zz1 As String, ByVal bRejected As Integer, ByVal Opt1Status As Boolean, ByVal Opt2status As Boolean, ByVal zz2 As String, ByVal VPreturnval As Object, ByVal LoginOperator As String, ByVal IsHidden As Boolean, Optional ByVal bDocInfo As Boolean = False)
        Dim da As OleDb.OleDbDataAdapter
        Dim docs As New DataTable("DOCS")
        Dim plan As New DataTable("PLAN")
        Dim accs As New DataTable("ACCS")
        Dim lines As DataTable
        Dim dis, info As DataTable
        Dim sql, part, snoList, tinList, lineSql As String
        Dim nAcc, a, d, c, r, k, accCols, ProRate As Integer
        Dim sign, amt, onamt, tax As Double
        Dim used As Boolean
        Dim q(6) As Double
        ' A connection or register query that cannot open raises to the caller instead of an empty
        ' register; after them a failing step while the register is built is skipped.
        On Error GoTo 0

        If IsHidden Then
            myform.Hide()
        Else
            myform.Show()
        End If
        myform.Text = "|| Purchase Register A/C ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Purchase Register A/C From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   AS ON " & Format(Date.Today, "dd/MM/yy")

        ' The documents of the period: purchases, transfers-in and debit notes.
        da = New OleDb.OleDbDataAdapter("", constring)
        ' Template shared by purchases and transfers-in: {0} is the type tag and {1} the table.
        ' AdSql is spliced into the text as the date column, so only the two dates are parameters.
        ' Frieght is the sum of freight and other adjustment, and Docdate is the column that later
        ' orders rows and splits days.
        part = "select '{0}' as Type,{1}.sno as Sno,{1}.sdate as Sdate,{1}.invno as Invno,{1}.invdate as Invdate,party.pname as Party,party.city as City,{1}.frieght+{1}.otheradj as Frieght,{1}.roundedoff as Roff,{1}.gross as Gross,{1}." & AdSql & " as Docdate from {1} left join party on party.pcode={1}.pcode where {1}." & AdSql & " between ? and ?"
        sql = ""
        ' UserGroup 1 and 3 include purchases. OleDb binds "?" by position, so the two dates are
        ' added before the invoice-type list parameters, because the between placeholders come
        ' first in the text.
        If UserGroup <> 2 Then
            da.SelectCommand.Parameters.AddWithValue("?", cdt1)
            da.SelectCommand.Parameters.AddWithValue("?", cdt2)
            sql = String.Format(part, "PUR", "purchase") & " and purchase.invoicetype in (" & Sk_ListParams(da.SelectCommand, Filter1) & ") union all "
        End If
        If UserGroup <> 1 Then
            da.SelectCommand.Parameters.AddWithValue("?", cdt1)
            da.SelectCommand.Parameters.AddWithValue("?", cdt2)
            sql = sql & String.Format(part, "TIN", "transferin") & " union all "
        End If
        ' Debit notes are added for every UserGroup.
        da.SelectCommand.Parameters.AddWithValue("?", cdt1)
        da.SelectCommand.Parameters.AddWithValue("?", cdt2)
        sql = sql & "select 'DBT' as Type,debit.creditno as Sno,debit.creditdate as Sdate,debit.creditno as Invno,debit.creditdate as Invdate,party.pname as Party,party.city as City,debit.otheradj as Frieght,debit.roundedoff as Roff,debit.gross as Gross,debit.creditdate as Docdate from debit left join party on party.pcode=debit.pcode where debit.creditdate between ? and ?"
        ' Ordering by Docdate keeps each day's documents next to each other, which the day-total
        ' check near the end relies on.
        da.SelectCommand.CommandText = sql & " order by Docdate,Invno"
        da.Fill(docs)

        ' The selected tax accounts and the tax plan lines that post to them.
        da = New OleDb.OleDbDataAdapter("", constring)
        ' A fresh adapter keeps these account-list parameters apart from the document query's
        ' parameters.
        da.SelectCommand.CommandText = "select pcode,pname from party where pcode in (" & Sk_ListParams(da.SelectCommand, zz1) & ") order by pname"
        da.Fill(accs)
        nAcc = accs.Rows.Count
        da = New OleDb.OleDbDataAdapter("select taxname,account,[percent],taxonrate from taxplan order by taxname,orderby", constring)
        da.Fill(plan)
        On Error Resume Next

        ' Per document: per account (value, qty, tax), then disc, freight, round off, gross.
        Dim vals(docs.Rows.Count, nAcc * 3 + 4) As Double
        ' Absolute tax per account is summed so that debit notes cannot cancel purchases;
        ' Opt1Status uses this sum to decide whether to show the account.
        Dim accTax(nAcc) As Double
        Dim TaxCode(nAcc) As Integer

        For a = 0 To nAcc - 1
            TaxCode(a) = accs.Rows(a)("pcode")
        Next
        snoList = "" : tinList = ""
        For d = 0 To docs.Rows.Count - 1
            ' The progress window opens only when there is a document; the close at the end is
            ' guarded the same way.
            If d = 0 Then ProRate = pmsSetProcess("Please Wait !!! Preparing Report.....", Mid(myform.Label3.Text, 1, 200))
            Dim doc As DataRow = docs.Rows(d)
            ' Debit notes get sign -1, so every amount they carry subtracts from day and grand
            ' totals.
            sign = IIf(doc("Type") = "DBT", -1, 1)
            If doc("Type") = "PUR" Then
                ' Builds a quoted, comma-separated list of purchase numbers, with embedded quotes
                ' doubled, for the discount and document-info lookups.
                snoList = snoList & IIf(snoList = "", "", ",") & "'" & Replace(doc("Sno") & "", "'", "''") & "'"
                lineSql = "select total as Amt,discountamount as Disc,qtybilled as Qty,qtyfree as Free,purchaserate as Rate,mrp as Mrp,discountper as DisPer,taxper as TaxName,actualrate as ActRate from purchasedetail where sno=?"
            ElseIf doc("Type") = "TIN" Then
                tinList = tinList & IIf(tinList = "", "", ",") & "'" & Replace(doc("Sno") & "", "'", "''") & "'"
                lineSql = "select total as Amt,discountamount as Disc,qtybilled as Qty,qtyfree as Free,purchaserate as Rate,mrp as Mrp,discountper as DisPer,taxper as TaxName,actualrate as ActRate from transferindetail where sno=?"
            Else
                ' Debit lines are keyed by creditno, which the document query also returns as Sno;
                ' DisPer and ActRate are fixed at 0.
                lineSql = "select amount as Amt,discount as Disc,quantity as Qty,quantityfree as Free,rate1 as Rate,mrp as Mrp,0 as DisPer,taxtype as TaxName,0 as ActRate from debitdetail where creditno=?"
            End If
            da = New OleDb.OleDbDataAdapter(lineSql, constring)
            da.SelectCommand.Parameters.AddWithValue("?", doc("Sno"))
            lines = New DataTable("LINES")
            da.Fill(lines)
            For Each ln As DataRow In lines.Rows
                ' Amount, discount, qty, free, rate, mrp, discount % and actual rate of the line.
                For k = 0 To 6
                    ' Choose is 1-based, hence k+1. q(0) amount, q(1) discount, q(2) qty, q(3)
                    ' free, q(4) rate, q(5) MRP, q(6) discount %.
                    q(k) = Val(ln(Choose(k + 1, "Amt", "Disc", "Qty", "Free", "Rate", "Mrp", "DisPer")) & "")
                Next
                For a = 0 To nAcc - 1
                    used = False
                    ' Plan lines are matched on the line's tax name and the current account, with
                    ' quotes in the name doubled for the Select filter.
                    For Each pl As DataRow In plan.Select("taxname='" & Replace(ln("TaxName") & "", "'", "''") & "' and account=" & TaxCode(a))
                        ' A zero-percent plan line is skipped under Opt2status, but a later
                        ' non-zero line for the same account can still be used.
                        If Opt2status And Val(pl("percent") & "") = 0 Then Continue For
                        ' Only the first qualifying plan line per account and document line is
                        ' counted, so several plan lines posting to one account do not add the
                        ' line twice.
                        If Not used Then
                            ' ON AMT follows the plan's taxonrate: 2 MRP x qty, 3 MRP x qty less the tax in it.
                            If Val(pl("taxonrate") & "") = 2 Then
                                onamt = q(5) * q(2)
                            ElseIf Val(pl("taxonrate") & "") = 3 Then
                                ' Example: MRP 50, qty 10, percent 5 gives 500*100/105 = 476.19.
                                onamt = q(5) * q(2) * 100 / (100 + Val(pl("percent") & ""))
                            Else
                                onamt = q(0) - q(1)
                            End If
                            ' SelectDate picks gross line total (1), total less discount (2) or
                            ' the ON AMT computed above (3).
                            amt = Choose(SelectDate, q(0), q(0) - q(1), onamt)
                            ' Tax comes from PmsTaxCal with the line's rate, MRP, qty, free qty,
                            ' discount %, tax name, account, discount and actual rate; its result
                            ' is read with Val.
                            tax = Val(PmsTaxCal(q(4), q(5), q(2), q(3), q(6), ln("TaxName") & "", 0, TaxCode(a), q(1), 0, Val(ln("ActRate") & ""), 0, 0, constring) & "")
                            vals(d, a * 3) += sign * amt
                            vals(d, a * 3 + 1) += sign * q(2)
                            vals(d, a * 3 + 2) += sign * tax
                            accTax(a) += Math.Abs(tax)
                            used = True
                        End If
                    Next
                Next
            Next
            ' Freight, round off and gross come once from the document header, not from its lines,
            ' and are set with the document's sign.
            vals(d, nAcc * 3 + 1) = sign * Val(doc("Frieght") & "")
            vals(d, nAcc * 3 + 2) = sign * Val(doc("Roff") & "")
            vals(d, nAcc * 3 + 3) = sign * Val(doc("Gross") & "")
        Next

        ' Item discounts (four discount columns) per purchase / transfer-in, and the document details.
        If snoList = "" Then snoList = "''"
        If tinList = "" Then tinList = "''"
        dis = dmGetPurchaseDiscountForPurcahseRegister(UserGroup, snoList, tinList, constring)
        For d = 0 To docs.Rows.Count - 1
            ' The discount row is found by type and number. The assignment overwrites, so with
            ' several matching rows the last one's four-column sum is kept.
            For Each dr As DataRow In dis.Select("TP='" & docs.Rows(d)("Type") & "' and sno='" & Replace(docs.Rows(d)("Sno") & "", "'", "''") & "'")
                vals(d, nAcc * 3) = Val(dr("Dis1") & "") + Val(dr("Dis2") & "") + Val(dr("Dis3") & "") + Val(dr("Dis4") & "")
            Next
        Next
        ' An empty table here makes the detail-column loops below add nothing when bDocInfo is
        ' off.
        info = New DataTable("DIS")
        If bDocInfo Then info = dmGetPurchaseDocumentInfoForPurcahseRegister(UserGroup, snoList, tinList, constring)

        ' Columns: 6 document columns, the document details, then per shown account its value,
        ' quantity (bRejected) and tax, then the four closing columns.
        Dim heads As New List(Of String)(New String() {"INV NO", "INV DATE", "REC NO", "REC DATE", "PARTY NAME", "CITY"})
        For Each dc As DataColumn In info.Columns
            ' TP and SNO are the lookup keys and are not shown as columns.
            If dc.ColumnName.ToUpper <> "TP" And dc.ColumnName.ToUpper <> "SNO" Then heads.Add(dc.ColumnName.ToUpper)
        Next
        ' colOf maps each numeric grid column, in order, to its column in vals.
        Dim colOf As New List(Of Integer)
        For a = 0 To nAcc - 1
            ' Opt1Status drops accounts whose summed tax is 0 in the period.
            If Opt1Status And accTax(a) = 0 Then Continue For
            heads.Add(Choose(SelectDate, "PUR VAL", "NET PUR", "ON AMT")) : colOf.Add(a * 3)
            If bRejected = 1 Then heads.Add("QTY") : colOf.Add(a * 3 + 1)
            heads.Add(accs.Rows(a)("pname")) : colOf.Add(a * 3 + 2)
        Next
        For k = 0 To 3
            heads.Add(Choose(k + 1, "DISC", "FREIGHT/OTHER ADJ", "ROUND OFF", "GROSS")) : colOf.Add(nAcc * 3 + k)
        Next
        ' accCols counts the text columns and is the index of the first numeric column. For
        ' example, with no details, 2 accounts and bRejected = 1: 16 heads, 10 numeric, accCols =
        ' 6.
        accCols = heads.Count - colOf.Count

        With myform.MSHFlexGrid1
            .Clear()
            .WordWrap = True
            .Rows = 2
            .set_Cols(heads.Count)
            .FixedRows = 1
            For c = 0 To heads.Count - 1
                .set_TextMatrix(0, c, heads(c))
                ' Party name (column 4) is widest. Text columns get alignment 1 (left), numeric
                ' columns 7 (right).
                .set_ColWidth(c, IIf(c = 4, 2500, IIf(c < accCols, 1200, 1500)))
                .set_ColAlignment(c, IIf(c < accCols, 1, 7))
                .set_ColAlignmentFixed(c, IIf(c < accCols, 1, 7))
            Next
            ' Day and grand totals are indexed like colOf, i.e. by numeric grid column.
            Dim dayTot(colOf.Count), grand(colOf.Count) As Double
            Dim dayCount As Integer
            r = 1
            For d = 0 To docs.Rows.Count - 1
                Dim doc As DataRow = docs.Rows(d)
                ' The grid is grown one row ahead of the row being written.
                .Rows = r + 2
                .set_TextMatrix(r, 0, doc("Type") & "-" & LTrim(doc("Invno") & ""))
                .set_TextMatrix(r, 1, Format(doc("Invdate"), "dd/MM/yy"))
                .set_TextMatrix(r, 2, LTrim(doc("Sno") & ""))
                .set_TextMatrix(r, 3, Format(doc("Sdate"), "dd/MM/yy"))
                .set_TextMatrix(r, 4, doc("Party") & "")
                .set_TextMatrix(r, 5, doc("City") & "")
                c = 6
                ' Detail values are written in the same column order as their headers, skipping
                ' the same TP and SNO keys.
                For Each dr As DataRow In info.Select("sno='" & Replace(doc("Sno") & "", "'", "''") & "' and TP='" & doc("Type") & "'")
                    For Each dc As DataColumn In info.Columns
                        If dc.ColumnName.ToUpper <> "TP" And dc.ColumnName.ToUpper <> "SNO" Then .set_TextMatrix(r, c, dr(dc) & "") : c = c + 1
                    Next
                Next
                For k = 0 To colOf.Count - 1
                    .set_TextMatrix(r, accCols + k, Format(vals(d, colOf(k)), "########0.00"))
                    dayTot(k) += vals(d, colOf(k))
                    grand(k) += vals(d, colOf(k))
                Next
                dayCount = dayCount + 1
                r = r + 1
                ' A bold total closes each day when bDayWise is set.
                If bDayWise AndAlso (d = docs.Rows.Count - 1 OrElse Format(docs.Rows(d + 1)("Docdate"), "dd/MM/yyyy") <> Format(doc("Docdate"), "dd/MM/yyyy")) Then
                    .Rows = r + 2
                    .set_TextMatrix(r, 1, "DAY TOTAL : " & dayCount)
                    ' The day row shows the date in column 0 and the number of documents that day
                    ' in column 1, then resets the running day sums.
                    .set_TextMatrix(r, 0, Format(doc("Docdate"), "dd/MM/yy"))
                    For k = 0 To colOf.Count - 1
                        .set_TextMatrix(r, accCols + k, Format(dayTot(k), "########0.00"))
                        dayTot(k) = 0
                    Next
                    For c = 0 To heads.Count - 1
                        .Row = r : .Col = c : .CellFontBold = True
                    Next
                    dayCount = 0
                    r = r + 1
                End If
            Next
            ' Leaves one blank row before the grand total.
            r = r + 1
            .Rows = r + 1
            ' The count is every document, debit notes included.
            .set_TextMatrix(r, 1, "TOTAL : " & docs.Rows.Count)
            For k = 0 To colOf.Count - 1
                .set_TextMatrix(r, accCols + k, Format(grand(k), "########0.00"))
            Next
            For c = 0 To heads.Count - 1
                .Row = r : .Col = c : .CellBackColor = Color.Yellow
            Next
        End With
        If docs.Rows.Count > 0 Then Call pmsCloseProcess(ProRate)
        ' Logs the report title and its period heading for the operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
