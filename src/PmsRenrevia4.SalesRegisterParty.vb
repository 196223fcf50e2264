Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The party-wise sales register: one row per party (pcode list) with its sales and transfers
    ''' out, discount, free value, per tax account (code) the sale, net and on amounts, tax and the
    ''' reason1 amount (1 sale value, 2 net sale, 3 on amount) plus tax, then the bill totals and the
    ''' GST split. RR / RegUnReg keep registered / unregistered parties (both 1: all); only parties
    ''' whose sale value exceeds mrp are shown; taxvalue 1 adds the tax worked on MRP.
    ''' </summary>
    Public Sub SalesRegisterParty(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date,
                                  ByVal RR As Integer, ByVal RegUnReg As Integer, ByVal allocation As Integer, ByVal mrp As Double, ByVal pcode As String, ByVal fromdate As Date,
                                  ByVal reason1 As Integer, ByVal code As String, ByVal taxvalue As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                  Optional ByVal RptLegend As String = "")
        Dim cWhere As String = " and party.pcode in (" & pcode & ")"
        If RR = 1 And RegUnReg <> 1 Then cWhere = cWhere & " and (len(party.bstno) > 0 and party.bstno is not null)"
        If RegUnReg = 1 And RR <> 1 Then cWhere = cWhere & " and (len(party.bstno) = 0 or party.bstno is null)"
        SalesRegisterPartyWise(myform, constring, cdt1, cdt2, 1, cWhere, reason1, code, False, mrp, taxvalue = 1, "Sales Register (Party Wise)", LoginOperator, 0)
    End Sub

    ''' <summary>
    ''' Shared body of the two party-wise sales registers. P_Types 1 takes sales and transfers out,
    ''' 2 sales, 3 transfers out; cWhere narrows the lines (written for sale, turned to transferout
    ''' for the other). A party row is shown only when its sales exceed minValue.
    ''' </summary>
    Private Sub SalesRegisterPartyWise(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Types As Integer, ByVal cWhere As String,
                                       ByVal calon As Integer, ByVal P_Tax As String, ByVal bDetail As Boolean, ByVal minValue As Double, ByVal taxOnMrp As Boolean,
                                       ByVal cCaption As String, ByVal LoginOperator As String, ByVal letterformat As Integer)
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rsTax As New ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim Head As New List(Of String)
        Dim accIdx As New Dictionary(Of String, Integer)
        Dim sql, cParty, cLastParty, cInv, cLastInv, cLine, cLastLine, cCity, cTin As String
        Dim nAcc, a, k, I, cR, cPartyRow, cCash, cBills, cT, cMrpTax, nCols As Integer
        Dim tax, ontax, lineTax, amt, freeA, netA, svalA, basis As Double

        If calon < 1 Or calon > 3 Then calon = 3
        If letterformat = 0 Then myform.Show() Else myform.Hide()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| " & cCaption & " ||"
        myform.Label3.Text = cCaption & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Today, "dd/MM/yy")

        Head.AddRange(New String() {IIf(bDetail, "Party / Inv No", "Party Name"), IIf(bDetail, "Inv Date", "City"), "TIN No", "Sales", "Stock Trs", "Disc", "Free Val"})
        rsTax.Open("select party.pcode, party.pname from party where party.accounttype=20 and party.pcode in (" & P_Tax & ") order by party.pcode", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rsTax.EOF
            nAcc = nAcc + 1
            accIdx(CStr(rsTax.Fields("pcode").Value)) = Head.Count
            Head.AddRange(New String() {"Sale Val", "Net Sale", "On Amt", rsTax.Fields("pname").Value, Choose(calon, "Sale Val+", "Net Sale+", "On Amt+") & rsTax.Fields("pname").Value})
            rsTax.MoveNext()
        Loop
        rsTax.Close()
        cCash = Head.Count
        Head.AddRange(New String() {"Cash Disc", "Freight/Adj", "Round Off", "Gross Amt"})
        cT = Head.Count
        Head.AddRange(New String() {Choose(calon, "Sale Val(T)", "Net Sale(T)", "On Amt(T)"), "Tax(T)", Choose(calon, "Sale Val+Tax", "Net Sale+Tax", "On Amt+Tax"), "No of Bills"})
        cBills = cT + 3
        cMrpTax = -1
        If taxOnMrp Then cMrpTax = Head.Count : Head.Add("Tax On MRP")
        Head.AddRange(New String() {"CGST", "SGST", "IGST", "CESS"})
        nCols = Head.Count
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = nCols
        myform.MSHFlexGrid1.FixedRows = 1
        For k = 0 To nCols - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, k, Head(k))
            myform.MSHFlexGrid1.ColWidth(k) = IIf(k = 0, 3000, 1500)
            myform.MSHFlexGrid1.ColAlignment(k) = IIf(k < 3, 1, 7)
        Next
        Dim vInv(nCols), vParty(nCols), vAll(nCols) As Double

        ' Sales and transfers out of the period, line by line and per tax-plan row, party by party.
        sql = ""
        If P_Types <> 3 Then sql = SalesRegisterRSql("SALE") & cWhere & " and taxplan.account in (" & P_Tax & ")"
        If P_Types <> 2 Then sql = sql & IIf(sql = "", "", " union all ") & SalesRegisterRSql("TOUT") & Replace(cWhere, "sale.", "transferout.") & " and taxplan.account in (" & P_Tax & ")"
        If P_Types = 1 Then
            rs = MR_OpenWithDates(cn, sql & " order by pname, DocDate, DocNo, RecPos, Slno", CStr(cdt1), CStr(cdt2), CStr(cdt1), CStr(cdt2))
        Else
            rs = MR_OpenWithDates(cn, sql & " order by pname, DocDate, DocNo, RecPos, Slno", CStr(cdt1), CStr(cdt2))
        End If
        cR = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
        I = 1
        cLastParty = Nothing
        Do While Not rs.EOF
            ' A status call that fails (no progress window) leaves bStop False.
            Dim bStop As Boolean = pmsProcessStatus(cR, "")
            If bStop Then Exit Sub
            cParty = rs.Fields("pname").Value & ""
            cInv = rs.Fields("DocType").Value & "-" & rs.Fields("DocNo").Value
            If cParty <> cLastParty Or cInv <> cLastInv Then
                If cLastInv IsNot Nothing Then SalesRegisterPartyRow(myform, IIf(bDetail, I - 1, -1), vInv, vParty, 3, False)
                If cParty <> cLastParty Then
                    If cLastParty IsNot Nothing Then I = SalesRegisterPartyEnd(myform, I, bDetail, cLastParty, cCity, cTin, vParty, vAll, minValue)
                    If bDetail Then
                        If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, cParty)
                        myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = 0 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        I = I + 1
                    End If
                    cLastParty = cParty
                    cCity = rs.Fields("city").Value & ""
                    cTin = rs.Fields("bstno").Value & ""
                End If
                If bDetail Then
                    If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, cInv)
                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, Format(rs.Fields("DocDate").Value, "dd/MM/yy"))
                    I = I + 1
                End If
                vInv(IIf(rs.Fields("DocType").Value = "TOUT", 4, 3)) = Val(rs.Fields("InvTotal").Value & "")
                vInv(5) = Val(rs.Fields("InvDis").Value & "")
                vInv(cCash) = Val(rs.Fields("InvCDis").Value & "")
                vInv(cCash + 1) = Val(rs.Fields("Frieght").Value & "") + Val(rs.Fields("OtherAdj").Value & "")
                vInv(cCash + 2) = Val(rs.Fields("Rndoff").Value & "")
                vInv(cCash + 3) = Val(rs.Fields("Gross").Value & "")
                vInv(cBills) = 1
                cLastInv = cInv
            End If
            ' A line comes once per row of its tax plan: its amounts count once, each row adds tax.
            cLine = cInv & "|" & rs.Fields("RecPos").Value & "|" & rs.Fields("Pno1").Value & "|" & rs.Fields("Batchno").Value
            If cLine <> cLastLine Then lineTax = 0
            ontax = lineTax
            amt = 0
            tax = Sk_CalculatedTax(rs, ontax, amt, freeA, netA, svalA)
            lineTax = lineTax + tax
            basis = Choose(calon, svalA, netA, amt)
            If cLine <> cLastLine Then
                vInv(6) = vInv(6) + freeA
                vInv(cT) = vInv(cT) + basis
            End If
            cLastLine = cLine
            vInv(cT + 1) = vInv(cT + 1) + tax
            vInv(cT + 2) = vInv(cT) + vInv(cT + 1)
            If cMrpTax <> -1 Then vInv(cMrpTax) = vInv(cMrpTax) + Val(rs.Fields("Qty").Value & "") * Val(rs.Fields("Mrp").Value & "") * Val(rs.Fields("percent").Value & "") / 100
            If accIdx.ContainsKey(rs.Fields("Accno").Value & "") Then
                a = accIdx(rs.Fields("Accno").Value & "")
                vInv(a) = vInv(a) + svalA
                vInv(a + 1) = vInv(a + 1) + netA
                vInv(a + 2) = vInv(a + 2) + amt
                vInv(a + 3) = vInv(a + 3) + tax
                vInv(a + 4) = vInv(a + 4) + basis + tax
            End If
            ' GST type 2 is CGST, 0 SGST, 1 IGST and 4 CESS (taxplanstructure).
            If Not IsDBNull(rs.Fields("GSTTYPE").Value) Then
                k = Choose(Val(rs.Fields("GSTTYPE").Value) + 1, 3, 2, 4, 0, 1)
                If k > 0 Then vInv(nCols - k) = vInv(nCols - k) + tax
            End If
            rs.MoveNext()
        Loop
        If cLastParty IsNot Nothing Then
            SalesRegisterPartyRow(myform, IIf(bDetail, I - 1, -1), vInv, vParty, 3, False)
            I = SalesRegisterPartyEnd(myform, I, bDetail, cLastParty, cCity, cTin, vParty, vAll, minValue)
        End If
        myform.MSHFlexGrid1.Rows = I + 2
        myform.MSHFlexGrid1.set_TextMatrix(I + 1, 0, "GRAND TOTAL : ")
        SalesRegisterPartyRow(myform, I + 1, vAll, Nothing, 3, True)
        If rs.State = 1 Then rs.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(cR)
        cn.Close()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Ends a party: in detail a yellow TOTAL row, in summary one row with name, city and TIN; a
    ''' party whose sales do not exceed minValue is left out. Returns the next row.
    ''' </summary>
    Private Function SalesRegisterPartyEnd(ByVal myform As Object, ByVal I As Integer, ByVal bDetail As Boolean, ByVal cParty As String, ByVal cCity As String, ByVal cTin As String,
                                           ByVal vParty() As Double, ByVal vAll() As Double, ByVal minValue As Double) As Integer
        On Error Resume Next
        If vParty(3) + vParty(4) <= minValue Then
            SalesRegisterPartyRow(myform, -1, vParty, Nothing, 3, False)
            Return I
        End If
        If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
        If bDetail Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "TOTAL : ")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, cParty)
            myform.MSHFlexGrid1.set_TextMatrix(I, 1, cCity)
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, cTin)
        End If
        SalesRegisterPartyRow(myform, I, vParty, vAll, 3, bDetail)
        Return I + 1
    End Function

    ''' <summary>
    ''' Writes the amounts of vals from column cFrom into row cRow (none when -1; yellow when
    ''' bTotal), adds them into nextLevel and clears them.
    ''' </summary>
    Private Sub SalesRegisterPartyRow(ByVal myform As Object, ByVal cRow As Integer, ByVal vals() As Double, ByVal nextLevel() As Double, ByVal cFrom As Integer, ByVal bTotal As Boolean)
        On Error Resume Next
        Dim k As Integer
        For k = 0 To UBound(vals)
            If cRow <> -1 And k >= cFrom And k < myform.MSHFlexGrid1.Cols Then
                myform.MSHFlexGrid1.set_TextMatrix(cRow, k, Format(vals(k), IIf(myform.MSHFlexGrid1.get_TextMatrix(0, k) = "No of Bills", "0", "########0.00")))
                If bTotal Then myform.MSHFlexGrid1.Row = cRow : myform.MSHFlexGrid1.Col = k : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
            If nextLevel IsNot Nothing Then nextLevel(k) = nextLevel(k) + vals(k)
            vals(k) = 0
        Next
    End Sub
End Class
