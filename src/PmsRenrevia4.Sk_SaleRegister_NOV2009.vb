Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Fills MSHFlexGrid1 with the sale register built by Sk_PrepareSaleRegisterSql: P_Rt1 1 gives
    ''' one row per day or month (P_Rt2 1/3), 2 gives the bills under each day or month, and 3 the
    ''' parties (P_Rt4 1 summary, 2 bills under each party). Sales returns and credit notes count
    ''' negative. Each tax account gets the columns the amount flags ask for, its tax and the chosen
    ''' amount (P_AmtOpt 1 on amount, 2 net, 3 sale value) plus tax.
    ''' </summary>
    Public Sub Sk_SaleRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String,
                                       ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_SRET As Integer, ByVal P_CDT As Integer,
                                       ByVal P_ClRt1 As Integer, ByVal P_ClRt2 As Integer, ByVal P_ClRt3 As Integer, ByVal P_Rt1 As Integer, ByVal P_Rt2 As Integer,
                                       ByVal P_AmtOpt As Integer, ByVal P_OPTNAME As String, ByVal P_CrossTab As Integer, ByVal P_BL As Integer, ByVal P_TBSr As String,
                                       ByVal P_Rt5 As Integer, ByVal P_Party As Integer, ByVal P_RegiUnRegi As Integer, ByVal P_Rt4 As Integer, ByVal P_TParty As String,
                                       ByVal P_GPBS As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                       Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cls As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim cTC, cDC, cFC, cLC1, cLC2, cLC2A, cLC3, cLC4, cLC5, cLC6, cLC7, cAcr, cAcr1 As Int32
        Dim cSql, cT As String
        Dim cR, k As Integer
        Dim taxCol As New Dictionary(Of String, Integer)
        Dim cV As New ADODB.Recordset

        If letterformat = 0 Then myform.Show() Else myform.Hide()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Sale Register Accounts ||"
        cT = "Sale Register " & IIf(P_Rt2 = 3, "Monthly", "Daily") & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Label3.Text = cT

        cSql = Sk_PrepareSaleRegisterSql(myform.MSHFlexGrid1, P_Rt1, P_Rt2, P_AmtOpt, P_Rt4, P_Rt5, P_GPBS, P_SRET, P_CDT, P_RTYPE, constring, cTC, cDC, cFC,
                                         cLC1, cLC2, cLC2A, cLC3, cLC4, cLC5, cLC6, cLC7, p_Dt1, p_Dt2, P_TParty, P_BL, cAcr, cAcr1, P_OPTNAME,
                                         P_ClRt1, P_ClRt2, P_ClRt3, 0, 0, P_TBSr)
        ' The tax column of an account carries its name as heading; the amount columns asked for
        ' stand just before it and the amount-plus-tax column just after it.
        For k = cAcr To cAcr1
            If Not taxCol.ContainsKey(myform.MSHFlexGrid1.TextMatrix(0, k)) Then taxCol.Add(myform.MSHFlexGrid1.TextMatrix(0, k), k)
        Next
        cV.Open(cSql, cn, ADODB.CursorTypeEnum.adOpenStatic)
        cR = pmsSetProcess("Please Wait !!! Preparing Report.....", cT)
        Sk_RegisterNOV2009Rows(myform, cV, cR, P_Rt1, P_Rt2, P_AmtOpt, (P_Rt1 = 2) Or (P_Rt1 = 3 And P_Rt4 = 2), P_GPBS, P_Rt5, LTrim(RTrim(P_TBSr)) <> "",
                               P_ClRt1, P_ClRt2, P_ClRt3, taxCol, cTC, cDC, cFC, cLC1, cLC7)
        If cV.State = 1 Then cV.Close()
        myform.MSHFlexGrid1.FixedRows = 1
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(cR)
        cn.Close()
        cV = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The row loop of the NOV2009 sale and purchase registers over cV (the register recordset:
    ''' one record per line and tax-plan row) into the grid laid out with the amount columns from
    ''' cTC (TOTAL, DISC at cDC, FREE at cFC), the account columns, and from cLC1 CASH DISC, FRIEGHT,
    ''' OTHER ADJ, R OFF, GROSS, amount(T), TAX(T), amount + TAX (cLC7), CGST, SGST, IGST, CESS.
    ''' iGroup 1 date, 2 bill, 3 party; iPeriod 1 day, 3 month; iAmtOpt 1 on amount, 2 net, 3 sale
    ''' value; P_GPBS / P_Rt5 / bSeries group by bill series, P_GPBS 2 the parties by day or month.
    ''' Ends with the grand total row.
    ''' </summary>
    Private Sub Sk_RegisterNOV2009Rows(ByVal myform As Object, ByVal cV As ADODB.Recordset, ByVal cR As Integer, ByVal iGroup As Integer, ByVal iPeriod As Integer, ByVal iAmtOpt As Integer,
                                       ByVal bDetail As Boolean, ByVal P_GPBS As Integer, ByVal P_Rt5 As Integer, ByVal bSeries As Boolean, ByVal P_ClRt1 As Integer, ByVal P_ClRt2 As Integer,
                                       ByVal P_ClRt3 As Integer, ByVal taxCol As Dictionary(Of String, Integer), ByVal cTC As Integer, ByVal cDC As Integer, ByVal cFC As Integer,
                                       ByVal cLC1 As Integer, ByVal cLC7 As Integer)
        On Error Resume Next
        Dim cKey, cLastKey, cInv, cLastInv, cLine, cLastLine, cCity, cTin As String
        Dim cB, k, invRow As Integer
        Dim sign, tax, ontax, lineTax, amt, freeA, netA, svalA, basis As Double
        Dim vInv(myform.MSHFlexGrid1.Cols), vGrp(myform.MSHFlexGrid1.Cols), vAll(myform.MSHFlexGrid1.Cols) As Double
        cLastKey = Nothing : cLastInv = Nothing : cLastLine = Nothing
        invRow = -1
        Do While Not cV.EOF
            ' A status call that fails (no progress window) leaves bStop False.
            Dim bStop As Boolean = pmsProcessStatus(cR, "")
            If bStop Then Exit Sub
            If iGroup = 3 Then
                cKey = cV.Fields("Party").Value
                If P_GPBS = 1 Then cKey = cKey & " / " & cV.Fields("BSr").Value
                If P_GPBS = 2 Then cKey = cKey & " / " & IIf(iPeriod = 3, UCase(cV.Fields("SMonth").Value), Format(cV.Fields("Invdate").Value, "dd/MM/yy"))
            ElseIf iPeriod = 3 Then
                cKey = UCase(cV.Fields("SMonth").Value)
                If iGroup = 2 And bSeries Then
                    If P_Rt5 = 1 Then cKey = cV.Fields("BSr").Value & " / " & cKey Else cKey = cKey & " / " & cV.Fields("BSr").Value
                End If
            Else
                cKey = Format(cV.Fields("Invdate").Value, "dd/MM/yy")
            End If
            ' Returns and credit notes come after the bills, under their own headings.
            If bDetail And cV.Fields("Type2").Value <> "A" Then cKey = cV.Fields("Type2").Value & " " & cKey
            cInv = cV.Fields("Type1").Value & cV.Fields("Invno").Value
            If cKey <> cLastKey Then
                If cLastKey IsNot Nothing Then Sk_SaleRegisterGroupEnd(myform, bDetail, invRow, cLastKey, cCity, cTin, vInv, vGrp, vAll, cTC, cLC7)
                If bDetail Then
                    cB = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = cB + 1
                    myform.MSHFlexGrid1.TextMatrix(cB, 0) = cKey
                    myform.MSHFlexGrid1.Row = cB : myform.MSHFlexGrid1.Col = 0 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
                cCity = cV.Fields("City").Value & ""
                cTin = cV.Fields("bstno").Value & ""
                cLastKey = cKey
                cLastInv = Nothing
                invRow = -1
            End If
            If cInv <> cLastInv Then
                If bDetail Then
                    If invRow <> -1 Then Sk_SaleRegisterFlush(myform, vInv, vGrp, cTC, cLC7, invRow, False)
                    invRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = invRow + 1
                    myform.MSHFlexGrid1.TextMatrix(invRow, 0) = cV.Fields("Invno").Value
                    myform.MSHFlexGrid1.TextMatrix(invRow, 1) = Format(cV.Fields("Invdate").Value, "dd/MM/yy")
                End If
                sign = IIf(cV.Fields("Type2").Value = "A", 1, -1)
                vInv(cTC) = vInv(cTC) + sign * Val(cV.Fields("InvTotal").Value & "")
                vInv(cDC) = vInv(cDC) + sign * Val(cV.Fields("InvDis").Value & "")
                For k = 0 To 4
                    vInv(cLC1 + k) = vInv(cLC1 + k) + sign * Val(cV.Fields(Choose(k + 1, "InvCDis", "Frieght", "OtherAdj", "Rndoff", "Gross")).Value & "")
                Next
                cLastInv = cInv
            End If
            ' One detail line gives one row per tax-plan row; the amounts of the line count once and
            ' each row adds its own tax, on top of the tax of the rows before it.
            cLine = cInv & "|" & cV.Fields("RecPos").Value & "|" & cV.Fields("Pno1").Value & "|" & cV.Fields("Batchno").Value
            If cLine <> cLastLine Then lineTax = 0
            ontax = lineTax
            amt = 0
            tax = Sk_CalculatedTax(cV, ontax, amt, freeA, netA, svalA)
            lineTax = lineTax + tax
            If iAmtOpt = 1 Then
                basis = amt
            ElseIf iAmtOpt = 2 Then
                basis = netA
            Else
                basis = svalA
            End If
            If cLine <> cLastLine Then
                vInv(cFC) = vInv(cFC) + sign * freeA
                vInv(cLC1 + 5) = vInv(cLC1 + 5) + sign * basis
            End If
            cLastLine = cLine
            vInv(cLC1 + 6) = vInv(cLC1 + 6) + sign * tax
            If taxCol.ContainsKey(cV.Fields("Accname").Value & "") Then
                k = taxCol(cV.Fields("Accname").Value & "")
                vInv(k) = vInv(k) + sign * tax
                vInv(k + 1) = vInv(k + 1) + sign * (basis + tax)
                If P_ClRt3 = 1 Then k = k - 1 : vInv(k) = vInv(k) + sign * svalA
                If P_ClRt2 = 1 Then k = k - 1 : vInv(k) = vInv(k) + sign * netA
                If P_ClRt1 = 1 Then k = k - 1 : vInv(k) = vInv(k) + sign * amt
            End If
            ' GST type 2 is CGST, 0 SGST, 1 IGST and 4 CESS; their columns follow basis+tax.
            If Not IsDBNull(cV.Fields("GSTTYPE").Value) Then
                Select Case Val(cV.Fields("GSTTYPE").Value)
                    Case 2 : vInv(cLC7 + 1) = vInv(cLC7 + 1) + sign * tax
                    Case 0 : vInv(cLC7 + 2) = vInv(cLC7 + 2) + sign * tax
                    Case 1 : vInv(cLC7 + 3) = vInv(cLC7 + 3) + sign * tax
                    Case 4 : vInv(cLC7 + 4) = vInv(cLC7 + 4) + sign * tax
                End Select
            End If
            cV.MoveNext()
        Loop
        If cLastKey IsNot Nothing Then
            Sk_SaleRegisterGroupEnd(myform, bDetail, invRow, cLastKey, cCity, cTin, vInv, vGrp, vAll, cTC, cLC7)
            cB = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = cB + 2
            myform.MSHFlexGrid1.TextMatrix(cB + 1, 0) = "GRAND TOTAL : "
            Sk_SaleRegisterFlush(myform, vAll, Nothing, cTC, cLC7, cB + 1, True)
        End If
    End Sub

    ''' <summary>
    ''' Closes a group of the sale register: in detail the last bill row is written and a TOTAL row
    ''' follows; in summary one row carries the group's caption (with city and TIN for a party).
    ''' </summary>
    Private Sub Sk_SaleRegisterGroupEnd(ByVal myform As Object, ByVal bDetail As Boolean, ByVal invRow As Integer, ByVal cCaption As String, ByVal cCity As String, ByVal cTin As String, ByVal vInv() As Double, ByVal vGrp() As Double, ByVal vAll() As Double, ByVal cFrom As Integer, ByVal cTo As Integer)
        On Error Resume Next
        Dim cB As Integer
        Sk_SaleRegisterFlush(myform, vInv, vGrp, cFrom, cTo, IIf(bDetail, invRow, -1), False)
        cB = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = cB + 1
        If bDetail Then
            myform.MSHFlexGrid1.TextMatrix(cB, 0) = "TOTAL : "
        Else
            myform.MSHFlexGrid1.TextMatrix(cB, 0) = cCaption
            ' Only the party summary has CITY and TIN NO before its first amount column (3).
            If cFrom = 3 Then
                myform.MSHFlexGrid1.TextMatrix(cB, 1) = cCity
                myform.MSHFlexGrid1.TextMatrix(cB, 2) = cTin
            End If
        End If
        Sk_SaleRegisterFlush(myform, vGrp, vAll, cFrom, cTo, cB, bDetail)
    End Sub

    ''' <summary>
    ''' Writes vals into row cRow (nothing when cRow is -1): columns cFrom to cTo, where cTo is the
    ''' amount-plus-tax total worked out from the two columns before it, and the four GST columns
    ''' after, in yellow when bTotal. The values are then added into nextLevel and cleared.
    ''' </summary>
    Private Sub Sk_SaleRegisterFlush(ByVal myform As Object, ByVal vals() As Double, ByVal nextLevel() As Double, ByVal cFrom As Integer, ByVal cTo As Integer, ByVal cRow As Integer, ByVal bTotal As Boolean)
        On Error Resume Next
        Dim k As Integer
        vals(cTo) = vals(cTo - 2) + vals(cTo - 1)
        If cRow <> -1 Then
            For k = cFrom To cTo + 4
                myform.MSHFlexGrid1.TextMatrix(cRow, k) = Format(vals(k), "########0.00")
                If bTotal Then
                    myform.MSHFlexGrid1.Row = cRow : myform.MSHFlexGrid1.Col = k : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
            Next
        End If
        For k = 0 To UBound(vals)
            If nextLevel IsNot Nothing Then nextLevel(k) = nextLevel(k) + vals(k)
            vals(k) = 0
        Next
    End Sub
End Class
