Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform's grid with one row per invoice dated between cdt1 and cdt2 and then adds a
    ''' yellow totals row. The dates are filtered on the column named by choicedate. P_RTYPE picks
    ''' the source: 1 reads purchase, 2 reads transferin and 3 reads both. Columns run as follows:
    ''' invoice, the two dates, party and city; one goods-value column per party of account type 12;
    ''' a DISC heading; one tax column per party of account type 20; then freight, round off and
    ''' gross.
    ''' </summary>
    Public Sub PurchaseRegisterAccount(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal choicedate As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' Errors never stop this method: after any failing statement, execution carries on at the
        ' next one.
        On Error Resume Next
        Dim Keys As Object
        Dim ObjErrlog As New clsPmsErrorLog

        Dim xcon As New ADODB.Connection

        xcon.Open(constring)
        Dim SaleTax As Double
        Dim GrsAmou As Double
        Dim DisAmou As Double
        Dim TSTaxAm As Double
        Dim ItemTot As Double
        Dim RowCount As Integer
        Dim NewsNoP As Long
        Dim AccCode As Long
        Dim QryDate As String
        Dim SNoP As String
        Dim CFormt As String
        Dim I As Integer
        Dim FlexRow As Integer
        Dim ProRate As Integer
        Dim AccCount As Integer
        Dim AccIndex As Integer
        Dim TaxCol As Integer
        Dim K As Integer
        Dim J As Integer
        Dim PartyNam() As Object
        Dim TaxNames() As Object
        Dim DicValue() As Object
        Dim TaxTotal() As Object
        Dim DTotQty() As Object
        Dim TitLeng As Integer
        Dim qq2 As Integer

        Dim tcount As Integer
        Dim pcount As Integer

        Dim Rs1 As String
        Dim Rs2 As String

        Dim TAXName As String
        Dim mnbDate As String
        Dim shQry2 As String
        Dim mFrieght As Double
        Dim mRoundOff As Double
        Dim dblGross As Double
        Dim rstpurchasedetail As Recordset
        Dim tmpRstNoP1 As Recordset
        Dim tmpRs6 As Recordset
        Dim rsttransferin As Recordset
        Dim rstpurchase As Recordset
        Dim rstparty As Recordset
        Dim rsttaxplanlist As Recordset
        Dim rsttaxplan1 As Recordset
        Dim rstnoofparty As Recordset
        Dim rsttaxplan As Recordset

        rstpurchasedetail = New ADODB.Recordset
        tmpRstNoP1 = New ADODB.Recordset
        tmpRs6 = New ADODB.Recordset
        rsttransferin = New ADODB.Recordset
        rstpurchase = New ADODB.Recordset
        rstparty = New ADODB.Recordset
        rsttaxplanlist = New ADODB.Recordset
        rsttaxplan1 = New ADODB.Recordset
        rstnoofparty = New ADODB.Recordset
        rsttaxplan = New ADODB.Recordset

        If Keys = vbEmpty Then
            Call myform.Show()
        Else
            Call myform.Hide()
        End If

        myform.Text = "|| Purchase Register Account (Special Report) ||"

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The heading shows the report period and also today's date after AS ON.
        myform.Label3.Text = "Purchase Register Account From : " & VB.Format(cdt1, "dd/MM/yy") & _
        " To " & VB.Format(cdt2, "dd/MM/yy") & _
        "   AS ON " & VB.Format(VB.Today, "dd/MM/yy")

        With myform

            rstpurchase = Nothing
            rstpurchase = New ADODB.Recordset
            rstpurchase.Open("select * from purchase", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            rstparty = Nothing
            rstparty = New ADODB.Recordset
            rstparty.Open("select * from party", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            rsttaxplanlist = Nothing
            rsttaxplanlist = New ADODB.Recordset
            rsttaxplanlist.Open("select * from taxplan", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            rstnoofparty = Nothing
            rstnoofparty = New ADODB.Recordset
            ' The number of type-20 parties fixes how many tax columns there are and the size of
            ' the per-tax arrays. The type-12 parties counted next give the goods-value columns.
            rstnoofparty.Open("select count(*) as qq from party where accounttype=20", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            rstpurchasedetail = Nothing
            rstpurchasedetail = New ADODB.Recordset
            rstpurchasedetail.Open("select count(*) as tt from purchase where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#)", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            tmpRstNoP1 = Nothing
            tmpRstNoP1 = New ADODB.Recordset
            tmpRstNoP1.Open("select count(*) as ss from party where accounttype=12", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            ' Both counts come back as text. Rs1 is later used as an array bound and as a loop
            ' limit, converted implicitly because Option Strict is Off.
            Rs1 = rstnoofparty.Fields("qq").Value
            Rs2 = tmpRstNoP1.Fields("ss").Value

            ReDim PartyNam(CInt(CDbl(Rs1 & Rs2) + 11))

            rstnoofparty = Nothing
            rstnoofparty = New ADODB.Recordset
            ' This recordset is reopened as rows in pcode order. That order is the order of the
            ' tax columns and of the 1-based index qq2 used for DicValue and TaxTotal, so each
            ' walk over it starts from MoveFirst.
            rstnoofparty.Open("select party.* from party where accounttype=20 order by pcode", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            tmpRstNoP1 = Nothing
            tmpRstNoP1 = New ADODB.Recordset
            tmpRstNoP1.Open("select party.* from party where accounttype=12 order by pcode", xcon, ADODB.CursorTypeEnum.adOpenStatic)

            rstpurchasedetail = Nothing
            rstpurchasedetail = New ADODB.Recordset
            ' Each query keeps rows whose choicedate falls between two #-delimited month-day-year
            ' literals. These are cut by character position from the text of cdt1 and cdt2, so
            ' that text must read day/month/year. Option 3 adds only transfer-ins with
            ' postinginaccount true, and results are ordered by invoice date, then number. Any
            ' other value opens no invoice query and shows a message.
            If P_RTYPE = 3 Then
                rstpurchasedetail.Open("select roundedoff,sno,sdate,invno,invdate,pcode,total,gross,proddis,frieght,remarks,type,cashdiscount from purchase where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) union " & "(select roundedoff,sno,sdate,invno,invdate,pcode,total,gross,proddis,frieght,remarks,type,cashdiscount from transferin where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "# and postinginaccount=true)) order by invdate,invno", xcon, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 1 Then
                rstpurchasedetail.Open("select sno,sdate,invno,invdate,pcode,gross,total,proddis,frieght,remarks,roundedoff,type,cashdiscountamount from purchase where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) order by invdate,invno", xcon, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 2 Then
                rstpurchasedetail.Open("select sno,sdate,invno,invdate,pcode,gross,total,proddis,frieght,remarks,roundedoff,type,cashdiscountamount from transferin where (" + choicedate + " between " + "#" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "#" + " and " + "#" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) order by invdate,invno", xcon, ADODB.CursorTypeEnum.adOpenStatic)
            Else
                MsgBox("No Selection... !!!")
            End If

            If rstpurchasedetail.RecordCount > 0 Then
                rstpurchasedetail.MoveFirst()
            End If

            ' PartyNam holds the header texts 1-based, and header J + 1 goes to column J, so these
            ' six headers fill columns 0 to 5.
            I = 1
            PartyNam(I) = "INVNO"
            I = I + 1
            PartyNam(I) = "INVDATE"
            I = I + 1
            PartyNam(I) = "REC NO"
            I = I + 1
            PartyNam(I) = "REC DATE"
            I = I + 1
            PartyNam(I) = "PARTY NAME"
            I = I + 1
            PartyNam(I) = "CITY"

            AccCount = 0

            ' Each type-12 party adds a goods-value column from column 6 onward, in pcode order.
            ' AccCount counts these columns and sizes DTotQty, which holds their 0-based running
            ' totals.
            If tmpRstNoP1.RecordCount > 0 Then
                tmpRstNoP1.MoveFirst()
                Do While (tmpRstNoP1.EOF = False)
                    I = I + 1
                    PartyNam(I) = tmpRstNoP1.Fields("pname").Value
                    tmpRstNoP1.MoveNext()
                    AccCount = AccCount + 1
                Loop
            End If

            ' The slots of DTotQty start empty and count as zero the first time an amount is added
            ' to them.
            ReDim DTotQty(AccCount)

            ' DISC lands at column 6 + AccCount, the column later held in K, and the tax columns
            ' follow it from K + 1.
            I = I + 1
            PartyNam(I) = "DISC"

            If rstnoofparty.RecordCount > 0 Then
                rstnoofparty.MoveFirst()
                Do While (rstnoofparty.EOF = False)
                    I = I + 1
                    PartyNam(I) = rstnoofparty.Fields("pname").Value
                    rstnoofparty.MoveNext()
                Loop
            End If

            I = I + 1
            PartyNam(I) = "FREIGHT/OTHER ADJ"

            I = I + 1
            PartyNam(I) = "ROUND OFF"

            I = I + 1
            PartyNam(I) = "GROSS"

            ' These arrays are indexed 1 to Rs1 by tax column. DicValue is reset for each invoice,
            ' while TaxTotal runs across the whole report.
            ReDim TaxNames(Rs1)
            ReDim DicValue(Rs1)
            ReDim TaxTotal(Rs1)

            .MSHFlexGrid1.WordWrap = True
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(I)
            .MSHFlexGrid1.Fixedrows = 1
            .MSHFlexGrid1.set_ColWidth(0, 1200)
            .MSHFlexGrid1.set_ColWidth(1, 1300)
            .MSHFlexGrid1.set_ColWidth(2, 1100)
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColWidth(4, 2500)
            .MSHFlexGrid1.set_ColWidth(5, 1200)

            ' Alignment 1 is left-centre, used for the text columns 0 to 5. Alignment 7 is
            ' right-centre, used for the amount columns.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)

            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)

            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)

            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 1)

            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)

            ' Every column from 6 to the last is an amount column, so each gets the same width and
            ' right alignment.
            For K = 6 To I - 1
                .MSHFlexGrid1.set_ColWidth(K, 1500)
                .MSHFlexGrid1.set_ColAlignment(K, 7)
                .MSHFlexGrid1.set_ColAlignmentfixed(K, 7)
            Next K

            For J = 0 To I - 1
                .MSHFlexGrid1.set_TextMatrix(0, J, PartyNam(J + 1))
            Next J

            I = 1
            J = 0
            SaleTax = 0
            GrsAmou = 0
            ItemTot = 0
            DisAmou = 0
            TSTaxAm = 0
            mRoundOff = 0
            mFrieght = 0

            tcount = 0
            pcount = 0

            If rstpurchasedetail.RecordCount > 0 Then
                rstpurchasedetail.MoveFirst()
            End If

            Do While rstpurchasedetail.EOF = False
                ' AbsolutePosition is 1 for the first invoice, which opens the progress display.
                ' Each later invoice checks that display, and on a true return the method leaves
                ' at once, so no totals row is written.
                RowCount = rstpurchasedetail.AbsolutePosition
                NewsNoP = RowCount
                QryDate = "Purchase Register Account From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                If VB.Val(NewsNoP) = 1 Then
                    ProRate = pmsSetProcess("Please Wait !!! Preparing Report.....", QryDate)
                Else
                    If pmsProcessStatus(ProRate, "") Then Exit Sub
                End If

                CFormt = "Gathering Information....."
                qq2 = 1
                ' This loop zeroes DicValue for every tax column before the invoice's tax terms
                ' are added in.
                If rstnoofparty.RecordCount > 0 Then
                    rstnoofparty.MoveFirst()
                    Do While (rstnoofparty.EOF = False)
                        TaxNames(qq2) = rstnoofparty.Fields("pname").Value
                        DicValue(qq2) = 0
                        qq2 = qq2 + 1
                        rstnoofparty.MoveNext()
                    Loop
                End If

                ' Column 0 joins the record type and the left-trimmed invoice number, for example
                ' PUR-123.
                .MSHFlexGrid1.set_TextMatrix(I, 0, rstpurchasedetail.Fields("type").Value + "-" + LTrim(rstpurchasedetail.Fields("invno").Value))

                ' sno ties the invoice header to its detail lines in every detail query below.
                SNoP = rstpurchasedetail.Fields("sno").Value

                .MSHFlexGrid1.set_TextMatrix(I, 1, VB.Format(rstpurchasedetail.Fields("invdate").Value, "dd/MM/yy"))

                .MSHFlexGrid1.set_TextMatrix(I, 2, LTrim(rstpurchasedetail.Fields("sno").Value))
                .MSHFlexGrid1.set_TextMatrix(I, 3, VB.Format(rstpurchasedetail.Fields("sdate").Value, "dd/MM/yy"))

                K = rstpurchasedetail.Fields("pcode").Value

                rstparty = Nothing
                rstparty = New ADODB.Recordset
                ' A pcode with no party row leaves the name and city cells as spaces, and a null
                ' city shows empty.
                rstparty.Open("select * from party where party.pcode=" & K, xcon, ADODB.CursorTypeEnum.adOpenStatic)

                If rstparty.RecordCount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(I, 4, rstparty.Fields("pname").Value)
                    .MSHFlexGrid1.set_TextMatrix(I, 5, IIf(Not IsDBNull(rstparty.Fields("city").Value), rstparty.Fields("city").Value, ""))
                Else
                    .MSHFlexGrid1.set_TextMatrix(I, 4, "  ")
                    .MSHFlexGrid1.set_TextMatrix(I, 5, "  ")
                End If

                ' Type PUR reads purchasedetail and any other type reads transferindetail. Both
                ' branches fill the goods-value columns in the same way.
                If rstpurchasedetail.Fields("Type").Value = "PUR" Then
                    FlexRow = 6
                    If tmpRstNoP1.RecordCount > 0 Then
                        tmpRstNoP1.MoveFirst()
                        AccIndex = 0
                        Do While (tmpRstNoP1.EOF = False)
                            AccCode = tmpRstNoP1.Fields("pcode").Value
                            ' The goods value for one type-12 account is the sum of total minus
                            ' discountamount over this invoice's detail lines whose taxper names a
                            ' tax plan bound to that account through taxplanaccount. Quotes in sno
                            ' are doubled so it can sit inside the SQL literal.
                            mnbDate = "select sum(purchasedetail.total - purchasedetail.discountamount) as TSale"
                            mnbDate = mnbDate & " from purchasedetail "
                            mnbDate = mnbDate & " where sno =" & "'" & VB.Replace(LTrim(SNoP), "'", "''") & "'"
                            mnbDate = mnbDate & " and taxper in (select taxplan.taxname from taxplan"
                            mnbDate = mnbDate & " where taxplanaccount = " & LTrim(Str(AccCode)) & ")" & " "

                            tmpRs6 = Nothing
                            tmpRs6 = New ADODB.Recordset
                            tmpRs6.Open(mnbDate, xcon, ADODB.CursorTypeEnum.adOpenStatic)

                            ' A null sum, meaning no matching lines, leaves the cell blank and the
                            ' account total unchanged. AccIndex and FlexRow still advance, so the
                            ' columns stay aligned.
                            If Not IsDBNull(tmpRs6.Fields("tsale").Value) Then
                                .MSHFlexGrid1.set_TextMatrix(I, FlexRow, VB.Format(tmpRs6.Fields("tsale").Value, "########0.00"))
                                ' The purchase total adds each amount already rounded to two
                                ' places. For example, two lines of 10.004 add up as 20.00.
                                DTotQty(AccIndex) = DTotQty(AccIndex) + CDbl(VB.Format(tmpRs6.Fields("tsale").Value, "########0.00"))
                            End If
                            AccIndex = AccIndex + 1
                            FlexRow = FlexRow + 1
                            tmpRstNoP1.MoveNext()

                        Loop
                    End If
                Else
                    FlexRow = 6
                    If tmpRstNoP1.RecordCount > 0 Then
                        tmpRstNoP1.MoveFirst()
                        AccIndex = 0
                        Do While (tmpRstNoP1.EOF = False)
                            AccCode = tmpRstNoP1.Fields("pcode").Value
                            mnbDate = "select sum(transferindetail.total - transferindetail.discountamount) as TSale"
                            mnbDate = mnbDate & " from transferindetail "
                            mnbDate = mnbDate & " where sno =" & "'" & VB.Replace(LTrim(SNoP), "'", "''") & "'"
                            mnbDate = mnbDate & " and taxper in (select taxplan.taxname from taxplan"
                            mnbDate = mnbDate & " where taxplanaccount = " & LTrim(Str(AccCode)) & ")" & " "

                            tmpRs6 = Nothing
                            tmpRs6 = New ADODB.Recordset
                            tmpRs6.Open(mnbDate, xcon, ADODB.CursorTypeEnum.adOpenStatic)

                            If Not IsDBNull(tmpRs6.Fields("tsale").Value) Then
                                .MSHFlexGrid1.set_TextMatrix(I, FlexRow, VB.Format(tmpRs6.Fields("tsale").Value, "########0.00"))
                                ' Transfer-in amounts are added to the column total without that
                                ' rounding.
                                DTotQty(AccIndex) = DTotQty(AccIndex) + tmpRs6.Fields("tsale").Value
                            End If
                            AccIndex = AccIndex + 1
                            FlexRow = FlexRow + 1
                            tmpRstNoP1.MoveNext()

                        Loop
                    End If
                End If

                rsttaxplan1 = Nothing
                rsttaxplan1 = New ADODB.Recordset

                If rstpurchasedetail.Fields("type").Value = "PUR" Then
                    ' In this result, actualrate is redefined as actualrate times qtybilled, which
                    ' is the line's value at its actual rate.
                    rsttaxplan1.Open("select purchasedetail.*,(purchasedetail.actualrate*purchasedetail.qtybilled) as actualrate from purchasedetail where sno =" & "'" & VB.Replace(LTrim(RTrim(SNoP)), "'", "''") & "'", xcon, ADODB.CursorTypeEnum.adOpenStatic)
                Else
                    rsttaxplan1.Open("select transferindetail.*,(transferindetail.actualrate*transferindetail.qtybilled) as actualrate from transferindetail where sno =" & "'" & VB.Replace(LTrim(RTrim(SNoP)), "'", "''") & "'", xcon, ADODB.CursorTypeEnum.adOpenStatic)
                End If
                ' An invoice with no detail lines adds no tax, so its tax cells show 0.00.
                If rsttaxplan1.RecordCount > 0 Then
                    rsttaxplan1.MoveFirst()
                End If

                Do While (rsttaxplan1.EOF = False)
                    ' For each detail line, ItemTot starts as the line total and DisAmou as its
                    ' discount. SaleTax then collects the tax terms already worked out for that
                    ' line.
                    ItemTot = rsttaxplan1.Fields("total").Value
                    DisAmou = rsttaxplan1.Fields("discountamount").Value
                    SaleTax = 0
                    TAXName = rsttaxplan1.Fields("taxper").Value

                    ' detailbyadamount
                    rsttaxplan = Nothing
                    rsttaxplan = New ADODB.Recordset
                    shQry2 = "select taxplan.* from taxplan"
                    ' This query returns the terms of the line's tax plan in orderby order, which
                    ' is the order in which they build on each other.
                    shQry2 = shQry2 & " where taxname ='" & VB.Replace(LTrim(RTrim(TAXName)), "'", "''") & "' order by orderby"
                    rsttaxplan.Open(shQry2, xcon, ADODB.CursorTypeEnum.adOpenStatic)
                    ' When the line has a positive actual-rate value and any term of its plan has
                    ' schemewisetaxplan above zero, tax is worked on that value instead of the
                    ' line total.
                    If rsttaxplan1.Fields("actualrate").Value > 0 Then
                        Dim termfound As Boolean = False
                        Do While rsttaxplan.EOF = False
                            If rsttaxplan.Fields("schemewisetaxplan").Value > 0 Then
                                termfound = True
                                Exit Do
                            End If
                            rsttaxplan.MoveNext()
                        Loop

                        If termfound Then ItemTot = rsttaxplan1.Fields("actualrate").Value

                    End If
                    ' detailbyadamount
                    If rsttaxplan.RecordCount > 0 Then
                        ' The scan above may have moved the cursor, so it returns to the first
                        ' term before the tax loop.
                        rsttaxplan.MoveFirst()
                    End If
                    TSTaxAm = 0
                    Do While (rsttaxplan.EOF = False)
                        ' Before each term, the amount just computed for the previous term is
                        ' added, so a term can be charged on earlier terms.
                        SaleTax = SaleTax + TSTaxAm

                        If VB.Val(rsttaxplan.Fields("percent").Value) > 0 Then

                            ' Example: ItemTot is 1000 and DisAmou is 100. A first term of 5% with
                            ' taxsur 1 and afterbefore 1 gives (1000 + 0 − 100) × 5 / 100 = 45. A
                            ' second term of 10% with taxsur 0 and afterbefore 0 has base SaleTax
                            ' = 45, giving 4.5.
                            If rsttaxplan.Fields("taxsur").Value = 1 Then
                                dblGross = ItemTot + SaleTax
                            Else
                                dblGross = SaleTax
                            End If
                            If rsttaxplan.Fields("afterbefore").Value = 1 Then
                                TSTaxAm = ((dblGross - DisAmou) * rsttaxplan.Fields("percent").Value) / 100
                            Else
                                TSTaxAm = ((dblGross) * rsttaxplan.Fields("percent").Value) / 100
                            End If

                            rstparty = Nothing
                            rstparty = New ADODB.Recordset
                            ' The term's account is looked up and compared by trimmed name with
                            ' each type-20 party. The matching position qq2 is its tax column, and
                            ' every party with that name receives the amount.
                            rstparty.Open("select * from party where party.pcode=" & rsttaxplan.Fields("account").Value, xcon, ADODB.CursorTypeEnum.adOpenStatic)

                            TitLeng = 0
                            qq2 = 1
                            If rstnoofparty.RecordCount > 0 Then
                                rstnoofparty.MoveFirst()
                            End If
                            Do While (rstnoofparty.EOF = False)
                                If rstparty.EOF = False Then
                                    If (LTrim(RTrim(rstparty.Fields("pname").Value)) = LTrim(RTrim(rstnoofparty.Fields("pname").Value))) Then
                                        ' Val treats the slots that are still empty as zero.
                                        DicValue(qq2) = Val(DicValue(qq2)) + Val(TSTaxAm)
                                        TaxTotal(qq2) = Val(TaxTotal(qq2)) + Val(TSTaxAm)
                                    End If
                                End If
                                qq2 = qq2 + 1
                                rstnoofparty.MoveNext()
                            Loop
                        End If

                        rsttaxplan.MoveNext()

                    Loop
                    rsttaxplan1.MoveNext()
                Loop
                If IsNothing(rsttaxplan) = False Then
                    If rsttaxplan.State = 1 Then rsttaxplan.Close()
                    rsttaxplan = Nothing
                End If

                If IsNothing(rsttaxplan1) = False Then
                    If rsttaxplan1.State = 1 Then rsttaxplan1.Close()
                    rsttaxplan1 = Nothing
                End If

                If rstnoofparty.RecordCount > 0 Then
                    rstnoofparty.MoveFirst()
                End If
                ' K is the DISC column, 6 + AccCount, and tax column TaxCol is written at K +
                ' TaxCol. Cells without a positive amount show 0.00. The outer loop repeats the
                ' same writes once per type-20 party, and when there is at least one, it leaves
                ' TaxCol at Rs1 + 1.
                K = FlexRow
                Do While (rstnoofparty.EOF = False)
                    TaxCol = 1
                    Do While (TaxCol <= Rs1)
                        If DicValue(TaxCol) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(I, K + TaxCol, VB.Format(VB.Val(DicValue(TaxCol)), "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(I, K + TaxCol, "0.00")
                        End If
                        TaxCol = TaxCol + 1
                    Loop

                    rstnoofparty.MoveNext()
                Loop

                ' Freight, round off and gross come from the invoice header. They go into the
                ' three columns after the taxes and are summed for the totals row.
                .MSHFlexGrid1.set_TextMatrix(I, K + TaxCol, VB.Format(rstpurchasedetail.Fields("frieght").Value, "########0.00"))
                TaxCol = TaxCol + 1
                mFrieght = mFrieght + rstpurchasedetail.Fields("frieght").Value

                .MSHFlexGrid1.set_TextMatrix(I, K + TaxCol, VB.Format(rstpurchasedetail.Fields("roundedoff").Value, "########0.00"))
                TaxCol = TaxCol + 1
                mRoundOff = mRoundOff + rstpurchasedetail.Fields("roundedoff").Value

                .MSHFlexGrid1.set_TextMatrix(I, K + TaxCol, VB.Format(rstpurchasedetail.Fields("gross").Value, "########0.00"))
                GrsAmou = GrsAmou + rstpurchasedetail.Fields("gross").Value

                ' The grid grows by one row per invoice, so a spare row always stays below the
                ' current one.
                rstpurchasedetail.MoveNext()

                .MSHFlexGrid1.Rows += 1
                I = I + 1

            Loop

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            I = I + 2
            .MSHFlexGrid1.Row = I
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : " & LTrim(RTrim(Str(I - 3))))

            FlexRow = 6

            ' The goods-value column totals come from DTotQty and are written from column 6 in the
            ' same pcode order as the invoice rows.
            If tmpRstNoP1.RecordCount > 0 Then

                tmpRstNoP1.MoveFirst()
                AccIndex = 0
                .MSHFlexGrid1.Row = I
                .MSHFlexGrid1.Col = FlexRow
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                Do While (tmpRstNoP1.EOF = False)
                    AccCode = tmpRstNoP1.Fields("pcode").Value
                    .MSHFlexGrid1.Row = I
                    .MSHFlexGrid1.Col = FlexRow
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(I, FlexRow, VB.Format(VB.Val(DTotQty(AccIndex)), "########0.00"))
                    AccIndex = AccIndex + 1
                    FlexRow = FlexRow + 1
                    tmpRstNoP1.MoveNext()
                Loop
            End If

            If rstnoofparty.RecordCount > 0 Then
                rstnoofparty.MoveFirst()
            End If

            ' The tax column totals come from TaxTotal at K + TaxCol. This leaves TaxCol one past
            ' the last tax column, ready for the freight, round-off and gross totals.
            TaxCol = 1
            Do While (rstnoofparty.EOF = False)
                .MSHFlexGrid1.Row = I
                .MSHFlexGrid1.Col = K + TaxCol
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(I, K + TaxCol, VB.Format(TaxTotal(TaxCol), "########0.00"))
                rstnoofparty.MoveNext()
                TaxCol = TaxCol + 1
            Loop

            If IsNothing(rstpurchase) = False Then
                If rstpurchase.State = 1 Then rstpurchase.Close()
                rstpurchase = Nothing
            End If

            If IsNothing(rstparty) = False Then
                If rstparty.State = 1 Then rstparty.Close()
                rstparty = Nothing
            End If

            If IsNothing(rsttaxplanlist) = False Then
                If rsttaxplanlist.State = 1 Then rsttaxplanlist.Close()
                rsttaxplanlist = Nothing
            End If
            If IsNothing(rstnoofparty) = False Then
                If rstnoofparty.State = 1 Then rstnoofparty.Close()
                rstnoofparty = Nothing
            End If
            If IsNothing(rstpurchasedetail) = False Then
                If rstpurchasedetail.State = 1 Then rstpurchasedetail.Close()
                rstpurchasedetail = Nothing
            End If
            If IsNothing(tmpRstNoP1) = False Then
                If tmpRstNoP1.State = 1 Then tmpRstNoP1.Close()
                tmpRstNoP1 = Nothing
            End If

            ' These three totals use the same column positions as the invoice rows. They need only
            ' K, TaxCol and the running sums, so closing the recordsets first does not affect
            ' them.
            .MSHFlexGrid1.Row = I
            .MSHFlexGrid1.Col = K + TaxCol
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(I, TaxCol + K, VB.Format(mFrieght, "########0.00"))
            TaxCol = TaxCol + 1

            .MSHFlexGrid1.Row = I
            .MSHFlexGrid1.Col = TaxCol + K
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(I, TaxCol + K, VB.Format(mRoundOff, "########0.00"))
            TaxCol = TaxCol + 1

            .MSHFlexGrid1.Row = I
            .MSHFlexGrid1.Col = TaxCol + K
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(I, TaxCol + K, VB.Format(GrsAmou, "########0.00"))

            ' This closes the progress display opened at the first invoice and logs the window
            ' title with the first 200 characters of the heading.
            Call pmsCloseProcess(ProRate)
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        End With

        xcon.Close()

        rstpurchasedetail = Nothing
        tmpRstNoP1 = Nothing
        tmpRs6 = Nothing
        rsttransferin = Nothing
        rstpurchase = Nothing
        rstparty = Nothing
        rsttaxplanlist = Nothing
        rsttaxplan1 = Nothing
        rstnoofparty = Nothing
        rsttaxplan = Nothing
        System.GC.Collect()

    End Sub


End Class
