Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Adds one parameter per item of a comma list (items may be quoted, as the dialogs build them)
    ''' and returns the matching "?,?" placeholders for an IN clause.
    ''' </summary>
    Private Function Sk_ListParams(ByVal cmd As OleDb.OleDbCommand, ByVal list As String) As String
        Dim marks As String = ""
        Dim item As String
        For Each item In Split(list, ",")
            item = Trim(item)
            If Len(item) >= 2 And Left(item, 1) = "'" And Right(item, 1) = "'" Then item = Mid(item, 2, Len(item) - 2)
            cmd.Parameters.AddWithValue("?", item)
            marks = marks & IIf(marks = "", "?", ",?")
        Next
        Return marks
    End Function

    ''' <summary>
    ''' Reads the notes of a credit (sale side) or debit (purchase side) note register, one row per
    ''' note, and with InclRet / InclTRet one row per returned sale or purchase (transfer) invoice.
    ''' Columns: DocType, NoteNo, NoteDate, Party, City, Bstno, Amt, Disc, Tax, OnAmt, Gross.
    ''' PartyField names the party column the list holds (party.pcode or party.pname); Posted and
    ''' Adjusted 1 = only posted / adjusted notes, 2 = only unposted / unadjusted, else all;
    ''' Registered 1 = parties with a bstno, 2 = without, else all; TaxedOnly keeps notes with tax.
    ''' OnAmt follows the tax plan's taxonrate: 2 MRP x qty, 3 MRP x qty less the tax in it, else
    ''' the amount net of discount. RetFrom, when set, starts the returned invoices' period instead of cdt1.
    ''' </summary>
    Private Function Sk_NoteRegisterTable(ByVal IsCredit As Boolean, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal PartyField As String, ByVal PartyList As String, ByVal InclRet As Boolean, ByVal InclTRet As Boolean, ByVal Posted As Integer, ByVal Adjusted As Integer, ByVal Registered As Integer, ByVal TaxedOnly As Boolean, Optional ByVal SeriesList As String = "", Optional ByVal RetFrom As Date = Nothing) As DataTable
        Dim da As New OleDb.OleDbDataAdapter("", constring)
        Dim cmd As OleDb.OleDbCommand = da.SelectCommand
        Dim hd As String = IIf(IsCredit, "credit", "debit")
        Dim dt As String = hd & "detail"
        Dim sql As String
        Dim tor As String = "(select max(taxonrate) from taxplan where taxplan.taxname=" & dt & ".taxtype)"
        Dim onamt As String = "iif(" & tor & "=2," & dt & ".mrp*" & dt & ".quantity,iif(" & tor & "=3," & dt & ".mrp*" & dt & ".quantity*100/(100+(select sum([percent]) from taxplan where taxplan.taxname=" & dt & ".taxtype))," & dt & ".amount-" & dt & ".discount))"
        Dim partyWhere As String = ""

        If Registered = 1 Then partyWhere = " and party.bstno<>''"
        If Registered = 2 Then partyWhere = " and (party.bstno is null or party.bstno='')"

        sql = "select '" & IIf(IsCredit, "CDT", "DBT") & "' as DocType," & hd & ".creditno as NoteNo," & hd & ".creditdate as NoteDate,party.pname as Party,party.city as City,party.bstno as Bstno," & _
              "sum(" & dt & ".amount) as Amt,sum(" & dt & ".discount) as Disc,sum(" & dt & ".taxamount) as Tax,sum(" & onamt & ") as OnAmt," & hd & ".gross as Gross" & _
              " from (" & hd & " inner join " & dt & " on " & hd & ".creditno=" & dt & ".creditno) inner join party on " & hd & ".pcode=party.pcode" & _
              " where " & hd & ".creditdate between ? and ?" & partyWhere
        cmd.Parameters.AddWithValue("?", cdt1)
        cmd.Parameters.AddWithValue("?", cdt2)
        If PartyList <> "" Then sql = sql & " and " & PartyField & " in (" & Sk_ListParams(cmd, PartyList) & ")"
        If Posted = 1 Then sql = sql & " and " & hd & ".postinginaccount=true"
        If Posted = 2 Then sql = sql & " and " & hd & ".postinginaccount=false"
        If Adjusted = 1 Then sql = sql & " and iif(" & hd & ".paid is null,0," & hd & ".paid)<>0"
        If Adjusted = 2 Then sql = sql & " and iif(" & hd & ".paid is null,0," & hd & ".paid)=0"
        If SeriesList <> "" Then sql = sql & " and exists (select seriesname from billseries where billtype='CDT' and seriesname in (" & Sk_ListParams(cmd, SeriesList) & ") and left(" & hd & ".creditno,len(seriesname))=seriesname)"
        sql = sql & " group by " & hd & ".creditno," & hd & ".creditdate,party.pname,party.city,party.bstno," & hd & ".gross"
        If TaxedOnly Then sql = sql & " having sum(" & dt & ".taxamount)<>0"

        ' Returns carry no tax, so "transacted tax only" leaves them out.
        If RetFrom <> Nothing Then cdt1 = RetFrom
        If Not TaxedOnly Then
            If InclRet Then sql = sql & Sk_NoteReturnSql(cmd, IIf(IsCredit, "SRT", "PRT"), IIf(IsCredit, "salesreturndetail", "purreturndetail"), IIf(IsCredit, "sale", "purchase"), IIf(IsCredit, "invno", "sno"), IIf(IsCredit, "invdate", "sdate"), cdt1, cdt2, PartyField, PartyList, partyWhere)
            If InclTRet Then sql = sql & Sk_NoteReturnSql(cmd, "TRT", IIf(IsCredit, "toutreturndetail", "tinreturndetail"), IIf(IsCredit, "transferout", "transferin"), IIf(IsCredit, "invno", "sno"), IIf(IsCredit, "invdate", "sdate"), cdt1, cdt2, PartyField, PartyList, partyWhere)
        End If
        cmd.CommandText = sql
        Dim tb As New DataTable("NOTES")
        da.Fill(tb)
        Return tb
    End Function

    ''' <summary>The " union all select ..." part for one kind of returned invoice (sale, transfer-out, purchase, transfer-in).</summary>
    Private Function Sk_NoteReturnSql(ByVal cmd As OleDb.OleDbCommand, ByVal DocType As String, ByVal rt As String, ByVal bill As String, ByVal keyCol As String, ByVal dateCol As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal PartyField As String, ByVal PartyList As String, ByVal partyWhere As String) As String
        Dim s As String
        s = " union all select '" & DocType & "' as DocType," & bill & "." & keyCol & " as NoteNo," & bill & "." & dateCol & " as NoteDate,party.pname as Party,party.city as City,party.bstno as Bstno," & _
            "sum(" & rt & ".amount) as Amt,sum(" & rt & ".discount) as Disc,0 as Tax,sum(" & rt & ".amount-" & rt & ".discount) as OnAmt,sum(" & rt & ".amount-" & rt & ".discount) as Gross" & _
            " from (" & rt & " inner join " & bill & " on " & bill & "." & keyCol & "=" & rt & ".creditno) inner join party on party.pcode=" & bill & ".pcode" & _
            " where " & bill & "." & dateCol & " between ? and ?" & partyWhere
        cmd.Parameters.AddWithValue("?", cdt1)
        cmd.Parameters.AddWithValue("?", cdt2)
        If PartyList <> "" Then s = s & " and " & PartyField & " in (" & Sk_ListParams(cmd, PartyList) & ")"
        Return s & " group by " & bill & "." & keyCol & "," & bill & "." & dateCol & ",party.pname,party.city,party.bstno"
    End Function

    ''' <summary>
    ''' Fills the report grid from Sk_NoteRegisterTable's rows. RptKind 1 = one row per day or month
    ''' (Period 1 daily, 3 monthly), 2 = one row per note with a total per day or month, 3 = party
    ''' wise: Detail 1 one row per party, 2 a yellow party heading, its notes (or, with ByPeriod,
    ''' its days or months) and a bold party total. Basis 1 = ON AMT, 2 = NET AMT, 3 = SALE/PUR AMT
    ''' (the NOV2009 coding); parties whose basis total is not above MinValue are left out.
    ''' Columns: three key columns, the basis amount, TAX, basis + TAX and GROSS; a yellow grand total.
    ''' </summary>
    Private Sub Sk_NoteRegisterGrid(ByVal myform As Object, ByVal tb As DataTable, ByVal RptKind As Integer, ByVal Period As Integer, ByVal Detail As Integer, ByVal ByPeriod As Boolean, ByVal Basis As Integer, ByVal BasisText As String, Optional ByVal MinValue As Double = 0)
        Dim g As Object = myform.MSHFlexGrid1
        Dim heads() As String
        Dim r, c, n As Integer
        Dim key, prevKey, party, prevParty, rowKey As String
        Dim v(3), sv(3), pv(3), gv(3) As Double
        Dim pcount, scount As Integer
        Dim partyTot As New Dictionary(Of String, Double)
        Dim dv As DataView = tb.DefaultView

        If RptKind = 3 Then
            dv.Sort = "Party,NoteDate,NoteNo"
        Else
            dv.Sort = "NoteDate,NoteNo"
        End If
        For Each row As DataRowView In dv
            party = row("Party")
            If Not partyTot.ContainsKey(party) Then partyTot.Add(party, 0)
            partyTot(party) = partyTot(party) + Sk_NoteBasis(row, Basis)
        Next

        If RptKind = 1 Then
            heads = New String() {IIf(Period = 3, "MONTH", "DATE"), "NOTES", ""}
        ElseIf RptKind = 2 Then
            heads = New String() {"NOTE NO", "DATE", "PARTY NAME"}
        ElseIf Detail = 1 Then
            heads = New String() {"PARTY NAME", "CITY", "TIN NO"}
        Else
            heads = New String() {"PARTY NAME / " & IIf(ByPeriod, IIf(Period = 3, "MONTH", "DATE"), "NOTE NO"), IIf(ByPeriod, "NOTES", "DATE"), ""}
        End If
        g.Clear()
        g.Rows = 2
        g.set_Cols(7)
        g.FixedRows = 1
        For c = 0 To 6
            g.set_TextMatrix(0, c, Choose(c + 1, heads(0), heads(1), heads(2), BasisText, "TAX", BasisText & " + TAX", "GROSS"))
            g.set_ColWidth(c, IIf(c = 0, 3000, 1500))
            g.set_ColAlignment(c, IIf(c < 3, 1, 7))
            g.set_ColAlignmentFixed(c, IIf(c < 3, 1, 7))
        Next
        r = 1
        prevKey = Nothing : prevParty = Nothing
        For Each row As DataRowView In dv
            party = row("Party")
            If RptKind = 3 And MinValue > 0 And partyTot(party) <= MinValue Then Continue For
            rowKey = IIf(Period = 3, Format(row("NoteDate"), "MMM yyyy"), Format(row("NoteDate"), "dd/MM/yyyy"))
            v(0) = Sk_NoteBasis(row, Basis) : v(1) = Val(row("Tax") & "") : v(2) = v(0) + v(1) : v(3) = Val(row("Gross") & "")

            If RptKind = 1 Or (RptKind = 3 And Detail = 1) Or (RptKind = 3 And ByPeriod) Then
                ' One grid row per day / month (or per party, or per party and day / month).
                key = IIf(RptKind = 1, rowKey, IIf(Detail = 1, party, party & "|" & rowKey))
                If key <> prevKey Then
                    If prevKey IsNot Nothing Then r = r + 1
                    If RptKind = 3 And Detail = 2 And party <> prevParty Then
                        If prevParty IsNot Nothing Then r = Sk_NoteTotalRow(g, r, "PARTY TOTAL : ", pv, False)
                        r = Sk_NoteHeadRow(g, r, party, row("City") & "")
                        ReDim pv(3)
                        prevParty = party
                    End If
                    g.Rows = r + 2
                    n = 0
                    ReDim sv(3)
                    If RptKind = 3 And Detail = 1 Then
                        g.set_TextMatrix(r, 0, party) : g.set_TextMatrix(r, 1, row("City") & "") : g.set_TextMatrix(r, 2, row("Bstno") & "")
                    Else
                        g.set_TextMatrix(r, 0, rowKey)
                    End If
                    prevKey = key
                End If
                n = n + 1
                If Not (RptKind = 3 And Detail = 1) Then g.set_TextMatrix(r, 1, n)
                For c = 0 To 3
                    sv(c) = sv(c) + v(c)
                    pv(c) = pv(c) + v(c)
                    g.set_TextMatrix(r, c + 3, Format(sv(c), "########0.00"))
                Next
            Else
                ' One grid row per note, with a total per day / month (bill wise) or per party.
                key = IIf(RptKind = 2, rowKey, party)
                If key <> prevKey Then
                    If prevKey IsNot Nothing And (scount > 1 Or RptKind = 3) Then r = Sk_NoteTotalRow(g, r, IIf(RptKind = 2, prevKey & " TOTAL : ", "PARTY TOTAL : "), sv, False)
                    If RptKind = 3 Then r = Sk_NoteHeadRow(g, r, party, row("City") & "")
                    ReDim sv(3)
                    scount = 0
                    prevKey = key
                End If
                g.Rows = r + 2
                g.set_TextMatrix(r, 0, Sk_NoteLabel(row("DocType"), row("NoteNo")))
                g.set_TextMatrix(r, 1, Format(row("NoteDate"), "dd/MM/yyyy"))
                If RptKind = 2 Then g.set_TextMatrix(r, 2, party)
                For c = 0 To 3
                    sv(c) = sv(c) + v(c)
                    g.set_TextMatrix(r, c + 3, Format(v(c), "########0.00"))
                Next
                scount = scount + 1
                r = r + 1
            End If
            For c = 0 To 3
                gv(c) = gv(c) + v(c)
            Next
            pcount = pcount + 1
        Next
        If RptKind = 1 Or (RptKind = 3 And Detail = 1) Or (RptKind = 3 And ByPeriod) Then
            If prevKey IsNot Nothing Then r = r + 1
            If RptKind = 3 And Detail = 2 And prevParty IsNot Nothing Then r = Sk_NoteTotalRow(g, r, "PARTY TOTAL : ", pv, False)
        ElseIf prevKey IsNot Nothing And (scount > 1 Or RptKind = 3) Then
            r = Sk_NoteTotalRow(g, r, IIf(RptKind = 2, prevKey & " TOTAL : ", "PARTY TOTAL : "), sv, False)
        End If
        Sk_NoteTotalRow(g, r + 1, "GRAND TOTAL : " & pcount, gv, True)
    End Sub

    ''' <summary>The amount of one note row on the chosen basis: 1 ON AMT, 2 NET AMT (less discount), 3 SALE/PUR AMT.</summary>
    Private Function Sk_NoteBasis(ByVal row As DataRowView, ByVal Basis As Integer) As Double
        If Basis = 1 Then Return Val(row("OnAmt") & "")
        If Basis = 2 Then Return Val(row("Amt") & "") - Val(row("Disc") & "")
        Return Val(row("Amt") & "")
    End Function

    ''' <summary>The note's grid label: CDT-/DBT- for notes, SRT-/PRT-/TRT- for returned invoices.</summary>
    Private Function Sk_NoteLabel(ByVal DocType As Object, ByVal NoteNo As Object) As String
        Return DocType & "-" & LTrim(NoteNo & "")
    End Function

    ''' <summary>Writes a yellow party heading row and returns the next free row.</summary>
    Private Function Sk_NoteHeadRow(ByVal g As Object, ByVal r As Integer, ByVal party As String, ByVal city As String) As Integer
        g.Rows = r + 2
        g.Row = r : g.Col = 0
        g.CellBackColor = Color.Yellow
        g.set_TextMatrix(r, 0, party)
        g.set_TextMatrix(r, 1, city)
        Return r + 1
    End Function

    ''' <summary>Writes a total row (bold, or yellow for the grand total) and returns the next free row.</summary>
    Private Function Sk_NoteTotalRow(ByVal g As Object, ByVal r As Integer, ByVal caption As String, ByVal tot() As Double, ByVal grand As Boolean) As Integer
        Dim c As Integer
        g.Rows = r + 2
        g.set_TextMatrix(r, 0, caption)
        For c = 0 To 3
            g.set_TextMatrix(r, c + 3, Format(tot(c), "########0.00"))
        Next
        For c = 0 To 6
            g.Row = r : g.Col = c
            If grand Then g.CellBackColor = Color.Yellow Else g.CellFontBold = True
        Next
        Return r + 1
    End Function

    ''' <summary>
    ''' The common frame of the note registers: shows (or, for letterformat, hides) the form, sets its
    ''' caption and Label3, fills the grid with Sk_NoteRegisterGrid under the progress window and
    ''' writes the user log.
    ''' </summary>
    Private Sub Sk_NoteRegisterShow(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal FormText As String, ByVal Caption As String, ByVal tb As DataTable, ByVal RptKind As Integer, ByVal Period As Integer, ByVal Detail As Integer, ByVal ByPeriod As Boolean, ByVal Basis As Integer, ByVal BasisText As String, ByVal MinValue As Double, ByVal LoginOperator As String, ByVal letterformat As Integer)
        On Error Resume Next
        Dim PrtCurrent As Integer
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = FormText
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = Caption & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON " & Format(Date.Today, "dd/MM/yy")
        PrtCurrent = pmsSetProcess("Please Wait !!! Preparing Report.....", Caption & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy"))
        Sk_NoteRegisterGrid(myform, tb, RptKind, Period, Detail, ByPeriod, Basis, BasisText, MinValue)
        Call pmsCloseProcess(PrtCurrent)
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
