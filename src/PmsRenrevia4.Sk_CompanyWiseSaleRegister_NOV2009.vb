Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The company-wise sale register: the products of each company of CompanyName2 (product
    ''' company names) with their quantity, free quantity, sale, net and on amounts, tax and the
    ''' NewTag amount (1 on amount, 2 net, 3 sale value) plus tax, a total per company and a grand
    ''' total. cr 1 takes sales, 2 transfers out, 3 both; vChk3 / vChk4 take sales returns / credit
    ''' notes off. Sales of the bill series BSnameNEW (prefix length i1) only, when given.
    ''' </summary>
    Public Sub Sk_CompanyWiseSaleRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date,
                                                  ByVal cr As Integer, ByVal vChk3 As Integer, ByVal vChk4 As Integer, ByVal CompanyName2 As String, ByVal i1 As Integer,
                                                  ByVal BSnameNEW As String, ByVal NewTag As Integer, ByVal ReportTitleCaption As String, ByVal yearfrom As Date,
                                                  ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "",
                                                  Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As ADODB.Recordset
        Dim sql, cSeries, cComp, cLastComp, cProd, cLastProd, cLine, cLastLine As String
        Dim dates As New List(Of String)
        Dim I, k, cPrg As Integer
        Dim sign, tax, ontax, lineTax, amt, freeA, netA, svalA As Double
        Dim vProd(11), vComp(11), vAll(11) As Double
        Dim Head() As String = {"COMPANY / PRODUCT", "QTY", "FREE", "SALE AMT", "NET AMT", "ON AMT", "TAX", ReportTitleCaption & " + TAX", "CGST", "SGST", "IGST", "CESS"}

        If letterformat = 0 Then myform.Show() Else myform.Hide()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Company Wise Sale Register Accounts ||"
        myform.Label3.Text = "Company Wise Sale Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = 12
        myform.MSHFlexGrid1.FixedRows = 1
        For k = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, k, Head(k))
            myform.MSHFlexGrid1.ColWidth(k) = IIf(k = 0, 3500, 1500)
            myform.MSHFlexGrid1.ColAlignment(k) = IIf(k = 0, 1, 7)
        Next

        ' Each document type's lines with their product's company; the bill series applies to sales
        ' and their returns.
        cSeries = IIf(LTrim(RTrim(BSnameNEW)) = "", "", " and Left(q.DocNo, " & i1 & ") in (" & BSnameNEW & ")")
        sql = ""
        For Each dctype As String In New String() {"SALE", "TOUT", "SRET", "CDT"}
            If dctype = "SALE" And cr = 2 Then Continue For
            If dctype = "TOUT" And cr = 1 Then Continue For
            If dctype = "SRET" And (vChk3 <> 1 Or cr = 2) Then Continue For
            If dctype = "CDT" And vChk4 <> 1 Then Continue For
            sql = sql & IIf(sql = "", "", " union all ") & "select q.*, company.pname as Company, product.pname as Product from (" & SalesRegisterRSql(dctype) &
                ") as q inner join (product inner join party as company on product.company = company.pcode) on q.Pno1 = product.pno1 where company.pname in (" & CompanyName2 & ")" &
                IIf(dctype = "SALE" Or dctype = "SRET", cSeries, "")
            dates.Add(CStr(cdt1)) : dates.Add(CStr(cdt2))
        Next
        rs = MR_OpenWithDates(cn, sql & " order by Company, Product, DocType, DocNo, RecPos, Slno", dates.ToArray())
        cPrg = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
        I = 1
        cLastComp = Nothing : cLastProd = Nothing
        Do While Not rs.EOF
            ' A status call that fails (no progress window) leaves bStop False.
            Dim bStop As Boolean = pmsProcessStatus(cPrg, "")
            If bStop Then Exit Sub
            cComp = rs.Fields("Company").Value & ""
            cProd = rs.Fields("Product").Value & ""
            If cComp <> cLastComp Or cProd <> cLastProd Then
                If cLastProd IsNot Nothing Then I = Sk_CompanyWiseSaleRow(myform, I, "  " & cLastProd, vProd, vComp, False)
                If cComp <> cLastComp Then
                    If cLastComp IsNot Nothing Then I = Sk_CompanyWiseSaleRow(myform, I, "TOTAL : ", vComp, vAll, True)
                    If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, cComp)
                    myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = 0 : myform.MSHFlexGrid1.CellFontBold = True
                    I = I + 1
                    cLastComp = cComp
                End If
                cLastProd = cProd
            End If
            sign = IIf(rs.Fields("DocType").Value = "SRET" Or rs.Fields("DocType").Value = "CDT", -1, 1)
            ' A line comes once per row of its tax plan: its quantities count once, each row adds tax.
            cLine = rs.Fields("DocType").Value & rs.Fields("DocNo").Value & "|" & rs.Fields("RecPos").Value & "|" & rs.Fields("Pno1").Value & "|" & rs.Fields("Batchno").Value
            If cLine <> cLastLine Then lineTax = 0
            ontax = lineTax
            amt = 0
            tax = Sk_CalculatedTax(rs, ontax, amt, freeA, netA, svalA)
            lineTax = lineTax + tax
            If cLine <> cLastLine Then
                vProd(1) = vProd(1) + sign * Val(rs.Fields("Qty").Value & "")
                vProd(2) = vProd(2) + sign * Val(rs.Fields("Free").Value & "")
                vProd(3) = vProd(3) + sign * svalA
                vProd(4) = vProd(4) + sign * netA
                vProd(5) = vProd(5) + sign * amt
            End If
            cLastLine = cLine
            vProd(6) = vProd(6) + sign * tax
            vProd(7) = Choose(NewTag, vProd(5), vProd(4), vProd(3)) + vProd(6)
            ' GST type 2 is CGST, 0 SGST, 1 IGST and 4 CESS (taxplanstructure).
            If Not IsDBNull(rs.Fields("GSTTYPE").Value) Then
                k = Choose(Val(rs.Fields("GSTTYPE").Value) + 1, 9, 10, 8, 0, 11)
                If k > 0 Then vProd(k) = vProd(k) + sign * tax
            End If
            rs.MoveNext()
        Loop
        If cLastProd IsNot Nothing Then
            I = Sk_CompanyWiseSaleRow(myform, I, "  " & cLastProd, vProd, vComp, False)
            I = Sk_CompanyWiseSaleRow(myform, I, "TOTAL : ", vComp, vAll, True)
        End If
        I = Sk_CompanyWiseSaleRow(myform, I + 1, "GRAND TOTAL : ", vAll, Nothing, True)
        If rs.State = 1 Then rs.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(cPrg)
        cn.Close()
        GC.Collect()
    End Sub

    ''' <summary>Writes caption and vals (columns 1 to the last; 1 and 2 are quantities) into row I (yellow when bTotal), adds them into nextLevel, clears them, returns the next row.</summary>
    Private Function Sk_CompanyWiseSaleRow(ByVal myform As Object, ByVal I As Integer, ByVal caption As String, ByVal vals() As Double, ByVal nextLevel() As Double, ByVal bTotal As Boolean) As Integer
        On Error Resume Next
        Dim k As Integer
        If myform.MSHFlexGrid1.Rows < I + 1 Then myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, 0, caption)
        For k = 1 To UBound(vals)
            myform.MSHFlexGrid1.set_TextMatrix(I, k, Format(vals(k), IIf(k < 3, "0.##", "########0.00")))
            If bTotal Then myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = k : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            If nextLevel IsNot Nothing Then nextLevel(k) = nextLevel(k) + vals(k)
            vals(k) = 0
        Next
        Return I + 1
    End Function
End Class
