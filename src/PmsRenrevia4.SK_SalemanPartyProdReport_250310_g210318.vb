Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Sales by party (cn3cmbvar 1), by product (2) or by head quarter and product (3), under each
    ''' salesman when ichqoptn is 1: quantity, free quantity, amount, discount and net amount of the
    ''' sales (cn2cmbvar 1), transfers out (2) or both (3) of the parties and products in
    ''' ccpartyselect, for the salesmen iregionstr and head quarters ciprodselect when given.
    ''' </summary>
    Public Sub SK_SalemanPartyProdReport_250310_g210318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date,
                                                       ByVal cn2cmbvar As Integer, ByVal cn3cmbvar As Integer, ByVal iregionstr As String, ByVal ciprodselect As String,
                                                       ByVal cprodstr As String, ByVal cparties As String, ByVal ccpartyselect As String, ByVal ichqoptn As Integer,
                                                       ByVal LoginOperator As String)
        ' Any failing statement, including a failed open or query, is skipped and the next one
        ' runs.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As ADODB.Recordset
        Dim sql, cWhere, cSel, cMan, cLastMan, cHq, cLastHq As String
        Dim dates As New List(Of String)
        Dim I, k, cR As Integer
        ' Running totals for the current head quarter, salesman and whole report. Indexes 1 to 5
        ' match the grid columns QTY to NET AMOUNT, and index 0 stays unused because column 0
        ' holds the name.
        Dim vMan(5), vHq(5), vAll(5) As Double

        myform.Show()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Salesman Party Product Accounts Register ||"
        ' Choose is one-based, so cn3cmbvar 1 to 3 picks the matching wording. The same code also
        ' picks the column 0 header and the source of RowName below.
        myform.Label3.Text = "Salesman " & Choose(cn3cmbvar, "Party", "Product", "Head Qtr / Product") & " Wise Sale From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = 6
        myform.MSHFlexGrid1.FixedRows = 1
        For k = 0 To 5
            myform.MSHFlexGrid1.set_TextMatrix(0, k, Choose(k + 1, IIf(cn3cmbvar = 1, "PARTY NAME", "PRODUCT NAME"), "QTY", "FREE", "AMOUNT", "DISCOUNT", "NET AMOUNT"))
            myform.MSHFlexGrid1.ColWidth(k) = IIf(k = 0, 3500, 1500)
            myform.MSHFlexGrid1.ColAlignment(k) = IIf(k = 0, 1, 7)
        Next

        ' Each filter is appended with " and " after the date range in every union branch. So
        ' ccpartyselect must be a bare condition such as "Party.Pcode In (12,15)", and iregionstr
        ' and ciprodselect must be lists of quoted names.
        cWhere = IIf(ccpartyselect = "", "", " and " & ccpartyselect)
        If iregionstr <> "" Then cWhere = cWhere & " and salesman.pname in (" & iregionstr & ")"
        If ciprodselect <> "" Then cWhere = cWhere & " and district.districtname in (" & ciprodselect & ")"
        ' A fixed '' replaces any level that is not wanted, so all rows share it and no break
        ' happens there. For example, ichqoptn 0 and cn3cmbvar 2 give "'' as Salesman, '' as HQ,
        ' product.pname as RowName, ".
        cSel = IIf(ichqoptn = 1, "salesman.pname", "''") & " as Salesman, " & IIf(cn3cmbvar = 3, "district.districtname", "''") & " as HQ, " &
               IIf(cn3cmbvar = 1, "party.pname", "product.pname") & " as RowName, "
        sql = ""
        ' cn2cmbvar 1 keeps only the sale branch, 2 keeps only transferout, and 3 keeps both,
        ' joined by union all.
        For Each h As String In New String() {"sale", "transferout"}
            If h = "sale" And cn2cmbvar = 2 Then Continue For
            If h = "transferout" And cn2cmbvar = 1 Then Continue For
            ' Both tables follow the same layout, so the table name h builds every column and
            ' join. The salesman is the party row reached through salespersonno under the alias
            ' salesman.
            sql = sql & IIf(sql = "", "", " union all ") & "select " & cSel & h & "detail.quantity as Qty, " & h & "detail.freequantity as Free, " & h & "detail.amount as Amt, " & h & "detail.discount as Disc" &
                " from ((((" & h & " inner join " & h & "detail on " & h & ".invno = " & h & "detail.invno) left join party on " & h & ".pcode = party.pcode)" &
                " left join district on party.partydistrict = district.districtno) left join product on " & h & "detail.pno1 = product.pno1)" &
                " left join party as salesman on " & h & ".salespersonno = salesman.pcode where " & h & ".invdate between ? and ?" & cWhere
            ' One pair of dates is added per branch, in branch order, matching the two ?
            ' placeholders that each branch carries.
            dates.Add(CStr(cdt1)) : dates.Add(CStr(cdt2))
        Next
        ' The outer grouping merges sale and transfer rows with the same names into one line. The
        ' ordering keeps each salesman and head quarter contiguous, which the break test in the
        ' loop relies on.
        rs = MR_OpenWithDates(cn, "select Salesman, HQ, RowName, sum(Qty) as SQty, sum(Free) as SFree, sum(Amt) as SAmt, sum(Disc) as SDisc from (" & sql & ") as q" &
                              " group by Salesman, HQ, RowName order by Salesman, HQ, RowName", dates.ToArray())
        cR = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
        ' Next grid row to fill, since row 0 is the header.
        I = 1
        cLastMan = Nothing : cLastHq = Nothing
        Do While Not rs.EOF
            ' A status call that fails (no progress window) leaves bStop False.
            Dim bStop As Boolean = pmsProcessStatus(cR, "")
            ' Stopping leaves the report as drawn so far, with no totals and no user log.
            If bStop Then Exit Sub
            cMan = rs.Fields("Salesman").Value & ""
            cHq = rs.Fields("HQ").Value & ""
            ' VB compares Nothing as equal to "", so the first row is found by cLastHq itself.
            If cLastHq Is Nothing Or cMan <> cLastMan Or cHq <> cLastHq Then
                If cLastHq IsNot Nothing And cn3cmbvar = 3 Then I = Sk_CompanyWiseSaleRow(myform, I, "TOTAL : ", vHq, vMan, True)
                If cLastHq IsNot Nothing And cn3cmbvar <> 3 Then SalesRegisterPartyRow(myform, -1, vHq, vMan, 1, False)
                ' A new salesman also counts as a group change above, so the head-quarter step
                ' always runs before the salesman step.
                If cLastMan Is Nothing Or cMan <> cLastMan Then
                    If cLastMan IsNot Nothing And ichqoptn = 1 Then I = Sk_CompanyWiseSaleRow(myform, I, "SALESMAN TOTAL : ", vMan, vAll, True)
                    If cLastMan IsNot Nothing And ichqoptn <> 1 Then SalesRegisterPartyRow(myform, -1, vMan, vAll, 1, False)
                    If ichqoptn = 1 Then I = Sk_SalemanReportHead(myform, I, "SALESMAN : " & cMan, True)
                    cLastMan = cMan
                End If
                If cn3cmbvar = 3 Then I = Sk_SalemanReportHead(myform, I, "HEAD QTR : " & cHq, False)
                cLastHq = cHq
            End If
            ' Appending "" turns a null sum into "", and Val then gives 0. For example, amount
            ' 1200 and discount 150 give a net of 1050 in vRow(5).
            Dim vRow() As Double = {0, Val(rs.Fields("SQty").Value & ""), Val(rs.Fields("SFree").Value & ""), Val(rs.Fields("SAmt").Value & ""), Val(rs.Fields("SDisc").Value & ""), 0}
            vRow(5) = vRow(3) - vRow(4)
            I = Sk_CompanyWiseSaleRow(myform, I, rs.Fields("RowName").Value & "", vRow, vHq, False)
            rs.MoveNext()
        Loop
        ' The last open group is closed here. With no rows at all, only the grand total is
        ' written.
        If cLastHq IsNot Nothing Then
            If cn3cmbvar = 3 Then I = Sk_CompanyWiseSaleRow(myform, I, "TOTAL : ", vHq, vMan, True) Else SalesRegisterPartyRow(myform, -1, vHq, vMan, 1, False)
            If ichqoptn = 1 Then I = Sk_CompanyWiseSaleRow(myform, I, "SALESMAN TOTAL : ", vMan, vAll, True) Else SalesRegisterPartyRow(myform, -1, vMan, vAll, 1, False)
        End If
        ' I + 1 leaves one empty row before the grand total.
        I = Sk_CompanyWiseSaleRow(myform, I + 1, "GRAND TOTAL : ", vAll, Nothing, True)
        If rs.State = 1 Then rs.Close()
        ' Mid caps the logged label at 200 characters.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(cR)
        cn.Close()
        GC.Collect()
    End Sub

    ''' <summary>Writes a heading row (yellow when bYellow, else bold) into row I and returns the next row.</summary>
    Private Function Sk_SalemanReportHead(ByVal myform As Object, ByVal I As Integer, ByVal caption As String, ByVal bYellow As Boolean) As Integer
        On Error Resume Next
        ' The grid is only grown here, never shrunk, so earlier rows are kept.
        If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, 0, caption)
        ' The cell must be selected first because CellBackColor and CellFontBold act on the
        ' current Row and Col.
        myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = 0
        If bYellow Then myform.MSHFlexGrid1.CellBackColor = Color.Yellow Else myform.MSHFlexGrid1.CellFontBold = True
        Return I + 1
    End Function

End Class
