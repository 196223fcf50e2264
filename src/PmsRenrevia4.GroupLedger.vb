Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Writes the ledger of each party listed in P_TCOM1 whose accounttype equals acc into
    ''' myform.MSHFlexGrid1 from row I, as GroupVLedger does for the purchase and sale groups:
    ''' a yellow name row, the opening balance (MR_ReturnBalance), one row an entry with the
    ''' running balance, and a yellow total row. Entries are the money, voucher, journal,
    ''' multi-journal and footer lines of the party and, for debtors and creditors (accounttype
    ''' 1 and 2), their bills and notes. qtype 2 keeps only the debit entries, 3 only the credit
    ''' entries. Returns the next row index, which is also left in I.
    ''' </summary>
    Public Function GroupLedger(ByRef myform As Object, ByRef constring As String, ByRef UseReportDateUniv As Object, ByRef p_Dt1 As Object, ByRef p_Dt2 As Object, ByRef cdt1 As Date, ByRef cdt2 As Date, ByRef acc As Object, ByRef I As Object, ByRef qtype As Object, ByRef P_TCOM1 As Object, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "") As Object
        ' From here on any statement that raises an error is skipped and the next one runs, so a
        ' failed query or a missing field leaves its grid cells empty instead of stopping the
        ' report.
        On Error Resume Next
        Dim ConnectionAlias As New ADODB.Connection
        ConnectionAlias.Open(constring)
        Dim rspartylist As New ADODB.Recordset
        Dim rscompany As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim rsbal As ADODB.Recordset
        Dim grossbal, dbal, cbal As Double
        Dim lastkeyvalue As Integer
        Dim docstr As String
        Dim values As New List(Of Object)
        ' Both recordsets are opened once and handed to MR_ReturnBalance for every party in the
        ' loop below, so they are not reopened per party.
        rspartylist.Open("select * from party order by pname", ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
        rscompany.Open("select * from company", ConnectionAlias, ADODB.CursorTypeEnum.adOpenStatic)
        ' Each part: doctype, docno, docdate, particulars, dramount, cramount, remarks for one
        ' party (?) between two dates (? and ?). The contra party of a voucher line is the first
        ' other party of the same voucher.
        Dim parts As New List(Of String)
        ' Each array holds the doctype letter, the docno prefix, the header table and the detail
        ' table of one source. For example, the "J" entry turns voucher.mno 45 into docno
        ' "VCH-45".
        For Each vch As String() In New String()() {New String() {"G", "MRT-", "[money]", "moneydetail"}, New String() {"J", "VCH-", "voucher", "voucherdetail"}, New String() {"H", "JRL-", "journal", "journaldetail"}, New String() {"L", "MJRL-", "mjournal", "mjournaldetail"}}
            parts.Add("select '" & vch(0) & "' as doctype,'" & vch(1) & "' & " & vch(2) & ".mno as docno," & vch(2) & ".mdate as docdate,(select min(cp.pname) from " & vch(3) & " as cd inner join party as cp on cd.pcode = cp.pcode where cd.mno = " & vch(3) & ".mno and cd.pcode <> " & vch(3) & ".pcode) as particulars," & vch(3) & ".dramount," & vch(3) & ".cramount," & vch(2) & ".narration as remarks from " & vch(2) & " inner join " & vch(3) & " on " & vch(2) & ".mno = " & vch(3) & ".mno where " & vch(3) & ".pcode = ? and " & vch(2) & ".mdate between ? and ?")
        Next
        parts.Add("select 'K','FOOTR-' & mno,mdate,'Footer',dramount,cramount,remarks from footerdetail where pcode = ? and mdate between ? and ?")
        ' For debtors and creditors, sales, transfers out and debit notes land on the debit side
        ' and purchases, transfers in and credit notes on the credit side. Only the transfer and
        ' note sources require postinginaccount = true.
        If acc = 1 Or acc = 2 Then
            parts.Add("select 'A','SALE-' & invno,invdate,'Sale',gross,0,remarks from sale where pcode = ? and invdate between ? and ?")
            parts.Add("select 'B','TOUT-' & invno,invdate,'Transfer Out',gross,0,remarks from transferout where pcode = ? and invdate between ? and ? and postinginaccount = true")
            parts.Add("select 'C','DBT-' & creditno,creditdate,'Debit Note',gross,0,remarks from debit where pcode = ? and creditdate between ? and ? and postinginaccount = true")
            parts.Add("select 'D','PUR-' & sno,sdate,'Purchase',0,invamt,remarks from purchase where pcode = ? and sdate between ? and ?")
            parts.Add("select 'E','TIN-' & sno,sdate,'Transfer In',0,invamt,remarks from transferin where pcode = ? and sdate between ? and ? and postinginaccount = true")
            parts.Add("select 'F','CDT-' & creditno,creditdate,'Credit Note',0,gross,remarks from credit where pcode = ? and creditdate between ? and ? and postinginaccount = true")
        End If
        ' In a union all, the column names come from the first part, so the outer filters can use
        ' dramount and cramount for every source. The "where 1 = 1" lets each filter below start
        ' with " and".
        docstr = "select * from (" & String.Join(" union all ", parts.ToArray()) & ") where 1 = 1"
        If qtype = 2 Then docstr = docstr & " and dramount <> 0"
        If qtype = 3 Then docstr = docstr & " and cramount <> 0"
        ' The running balance follows this order. On the same date, entries sort by doctype
        ' letter, so a sale "A" comes before a money entry "G".
        docstr = docstr & " order by docdate,doctype,docno"

        ' P_TCOM1 and Val(acc) are passed to LedgerCommand together with the {list} text. The
        ' parties come back ordered by pname.
        rsparty.Open(LedgerCommand(ConnectionAlias, "select pcode,pname from party where pcode in ({list}) and accounttype = ? order by pname", CStr(P_TCOM1), Val(acc)), , ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rsparty.EOF
            ' A True result ends the function here, before the remaining parties are written.
            If JK_Modprogress.JK_ReSetProgressbar("Group Ledger Detail Report ", "Preparing...", 0, 0, "", -1) Then
                Exit Function
            End If
            lastkeyvalue = rsparty.Fields("pcode").Value
            dbal = 0
            cbal = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
            I = (I + 2)
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 1) = rsparty.Fields("pname").Value
            I = I + 1
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.TextMatrix(I, 1) = "Op. Bal. "
            grossbal = MR_ReturnBalance(constring, lastkeyvalue, cdt1, 1, 1, rspartylist, rscompany)
            ' A zero opening balance shows as "0.00 Dr." here, while a zero running or closing
            ' balance below shows "Cr.", because those lines test > 0.
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Math.Abs(grossbal), "########0.00") & IIf(grossbal >= 0, " Dr.", " Cr.")
            I = I + 1

            ' Each part has three ? markers, taken in order as pcode, start date and end date, so
            ' one triple is added per part. That gives 15 values for 5 parts, or 33 when acc is 1
            ' or 2 and there are 11 parts.
            values.Clear()
            For Each part As String In parts
                values.AddRange(New Object() {CDbl(lastkeyvalue), cdt1, cdt2})
            Next
            rsbal = New ADODB.Recordset
            rsbal.Open(LedgerCommand(ConnectionAlias, docstr, values.ToArray()), , ADODB.CursorTypeEnum.adOpenStatic)
            Do While Not rsbal.EOF
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(rsbal.Fields("docdate").Value, "dd/MM/yyyy")
                myform.MSHFlexGrid1.TextMatrix(I, 2) = rsbal.Fields("docno").Value
                If Val(rsbal.Fields("dramount").Value & "") <> 0 Then
                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "To " & rsbal.Fields("particulars").Value
                    myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(rsbal.Fields("dramount").Value, "########0.00")
                    dbal = dbal + rsbal.Fields("dramount").Value
                    grossbal = grossbal + rsbal.Fields("dramount").Value
                End If
                ' When a row has both amounts, both columns are filled and the "By" text replaces
                ' the "To" text. The balance adds the debit and subtracts the credit. For example,
                ' 100 Dr plus a debit of 50 gives 150 Dr, and a credit of 200 then gives 50 Cr.
                If Val(rsbal.Fields("cramount").Value & "") <> 0 Then
                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "By " & rsbal.Fields("particulars").Value
                    myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(rsbal.Fields("cramount").Value, "########0.00")
                    cbal = cbal + rsbal.Fields("cramount").Value
                    grossbal = grossbal - rsbal.Fields("cramount").Value
                End If
                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Math.Abs(grossbal), "########0.00") & IIf(grossbal > 0, " Dr.", " Cr.")
                myform.MSHFlexGrid1.TextMatrix(I, 6) = rsbal.Fields("remarks").Value & ""
                I = I + 1
                rsbal.MoveNext()
            Loop
            rsbal.Close()

            ' dbal and cbal add up only the entries shown, not the opening balance. The balance
            ' column here repeats the closing grossbal.
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.TextMatrix(I, 1) = "Total : "
            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(dbal, "########0.00")
            myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(cbal, "########0.00")
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Math.Abs(grossbal), "########0.00") & IIf(grossbal > 0, " Dr.", " Cr.")
            ' CellBackColor acts on the current cell, so row and col are set again for each of the
            ' four cells.
            For Each c As Integer In New Integer() {1, 3, 4, 5}
                myform.MSHFlexGrid1.row = I
                myform.MSHFlexGrid1.col = c
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            Next
            I = (I + 1)
            rsparty.MoveNext()
        Loop
        rsparty.Close()
        rspartylist.Close()
        rscompany.Close()
        ConnectionAlias.Close()
        ' Writes one user-log line for each call, with the form title and the first 200 characters
        ' of the heading label.
        GroupLedger = I
        WriteUserlog((myform.Text), Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
    End Function
End Class
