Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' GST sale based tax report: the output tax of the sales per tax account and month, from the
    ''' temp4 rows RG_PrepareOutputTax writes, summed over this company file and, when bckapp holds
    ''' a connection string, the chosen sub-company file. The input tax is worked out from the sales
    ''' at the profit percent rt: purchase value = sale value * 100 / (100 + rt), so the input tax
    ''' is the output tax * 100 / (100 + rt) and the tax payable is the rest. With rc = 1 every
    ''' account is shown under its tax structure; otherwise only the totals rows.
    ''' </summary>
    Public Sub MR_GstInputOutput(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal rc As Integer, ByVal rt As Double, ByVal bckapp As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' A company file or its query that cannot open raises to the caller; any other failing
        ' statement is skipped and the next one runs.
        On Error Resume Next
        Dim o As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim g, m, e, i As Integer
        Dim ky, grp As String, db As Object, gt As Object
        Dim mFirst As Date = DateSerial(Year(cdt1), Month(cdt1), 1)
        ' One ON AMT and one TAX column per calendar month from cdt1's month to cdt2's.
        g = DateDiff("m", mFirst, cdt2) + 1
        Dim keys As New List(Of String)
        Dim inf As New Dictionary(Of String, Object())
        Dim amt As New Dictionary(Of String, Double())
        Dim tax As New Dictionary(Of String, Double())
        Dim tamt(g - 1), ttax(g - 1), gamt(g - 1), gtax(g - 1), typtax(4) As Double

        Call JK_ShowProgressbar("GST SALE BASED TAX REPORT", "Preparing...", myform, 0, 0, "")
        For Each db In New String() {constring, bckapp}
            If db <> "" Then
                On Error GoTo 0
                cn = New ADODB.Connection
                cn.Open(db)
                cn.Execute("delete from temp4")
                cn.Close()
                Call RG_PrepareOutputTax(db, p_Dt1, p_Dt2)
                cn.Open(db)
                rs = New ADODB.Recordset
                ' Accounts come in the order of the monthly GST report: GSTTYPE 0, 2, 1, 3, 4, then
                ' percent, then name.
                rs.Open("select string1, string3, double2, double3, double4, structurename, pc from (temp4 left join taxplanstructure on temp4.double1=taxplanstructure.accountno) left join (select account, max([percent]) as pc from taxplan group by account) as tp on temp4.double1=tp.account where string2='S' order by iif(double4=0,1,iif(double4=2,2,iif(double4=1,3,iif(double4=3,4,iif(double4=4,5))))), pc, string1", cn, ADODB.CursorTypeEnum.adOpenStatic)
                On Error Resume Next
                Do While Not rs.EOF
                    If JK_ReSetProgressbar("GST SALE BASED TAX REPORT", "Preparing...", 0, 0, "", -1) Then Exit Sub
                    m = DateDiff("m", mFirst, CDate(rs.Fields("string3").Value))
                    If m >= 0 And m < g Then
                        ky = rs.Fields("structurename").Value & "|" & rs.Fields("string1").Value
                        If Not inf.ContainsKey(ky) Then
                            keys.Add(ky)
                            inf(ky) = New Object() {rs.Fields("string1").Value & "", rs.Fields("pc").Value, rs.Fields("structurename").Value & ""}
                            amt(ky) = New Double(g - 1) {}
                            tax(ky) = New Double(g - 1) {}
                        End If
                        amt(ky)(m) = amt(ky)(m) + Val(rs.Fields("double2").Value & "")
                        tax(ky)(m) = tax(ky)(m) + Val(rs.Fields("double3").Value & "")
                        ttax(m) = ttax(m) + Val(rs.Fields("double3").Value & "")
                        ' GSTTYPE 0 SGST, 1 IGST, 2 CGST, 4 CESS; 3 and advances feed no type total.
                        ' The CGST (2), 3 and CESS (4) rows carry the base of an SGST or IGST row
                        ' again, so the total taxable value leaves them out.
                        gt = rs.Fields("double4").Value
                        If Not IsDBNull(gt) Then
                            If gt <> 2 And gt <> 3 And gt <> 4 Then tamt(m) = tamt(m) + Val(rs.Fields("double2").Value & "")
                            If gt = 0 Or gt = 1 Or gt = 2 Or gt = 4 Then typtax(gt) = typtax(gt) + Val(rs.Fields("double3").Value & "")
                        End If
                    End If
                    rs.MoveNext()
                Loop
                rs.Close()
                cn.Close()
            End If
        Next db

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(2 + 2 * g)
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "A/C NAME")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "TAX%")
        For m = 0 To g - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, 2 + 2 * m, "ON AMT-" & UCase(Format(DateAdd("m", m, mFirst), "MMM yy")))
            myform.MSHFlexGrid1.set_TextMatrix(0, 3 + 2 * m, "TAX-" & UCase(Format(DateAdd("m", m, mFirst), "MMM yy")))
            myform.MSHFlexGrid1.set_ColWidth(2 + 2 * m, 1700)
            myform.MSHFlexGrid1.set_ColWidth(3 + 2 * m, 1700)
        Next m
        myform.MSHFlexGrid1.set_ColWidth(0, 3400)
        myform.MSHFlexGrid1.set_ColWidth(1, 700)
        myform.Text = "GST SALE BASED TAX REPORT"
        myform.Label3.Text = "GST SALE BASED TAX REPORT FROM " & UCase(Format(cdt1, "MMMM yyyy")) & " TO " & UCase(Format(cdt2, "MMMM yyyy")) & " (PROFIT ON " & rt & "%)"
        myform.Show()

        e = 2
        MR_GstInputOutputRow(myform, e, "OUTPUT TAX", Nothing, Nothing, 2)
        e = e + 2
        If rc = 1 Then
            grp = Nothing
            For Each ky In keys
                ' A new tax structure closes the group above with its total and opens its own
                ' yellow heading row.
                If grp <> inf(ky)(2) Or grp Is Nothing Then
                    If grp IsNot Nothing Then
                        MR_GstInputOutputRow(myform, e, grp & " TOTAL : ", gamt, gtax, 1)
                        e = e + 1
                    End If
                    grp = inf(ky)(2)
                    ReDim gamt(g - 1) : ReDim gtax(g - 1)
                    MR_GstInputOutputRow(myform, e, grp, Nothing, Nothing, 2)
                    e = e + 1
                End If
                MR_GstInputOutputRow(myform, e, inf(ky)(0), amt(ky), tax(ky), 0)
                myform.MSHFlexGrid1.set_TextMatrix(e, 1, inf(ky)(1))
                For m = 0 To g - 1
                    gamt(m) = gamt(m) + amt(ky)(m)
                    gtax(m) = gtax(m) + tax(ky)(m)
                Next m
                e = e + 1
            Next ky
            If grp IsNot Nothing Then
                MR_GstInputOutputRow(myform, e, grp & " TOTAL : ", gamt, gtax, 1)
                e = e + 1
            End If
            e = e + 1
        End If

        MR_GstInputOutputRow(myform, e, "TOTAL OUTPUT TAX", tamt, ttax, 2)
        e = e + 1
        ' Purchase value and input tax at the profit percent, and what is left to pay.
        Dim iamt(g - 1), itax(g - 1), pamt(g - 1), ptax(g - 1) As Double
        For m = 0 To g - 1
            iamt(m) = tamt(m) * 100 / (100 + rt)
            itax(m) = ttax(m) * 100 / (100 + rt)
            pamt(m) = tamt(m) - iamt(m)
            ptax(m) = ttax(m) - itax(m)
        Next m
        MR_GstInputOutputRow(myform, e, "INPUT TAX (PROFIT ON " & rt & "%)", iamt, itax, 2)
        e = e + 1
        MR_GstInputOutputRow(myform, e, "TAX PAYABLE", pamt, ptax, 2)
        e = e + 1

        ' A type's total row appears only when its sum is above zero.
        Dim tname() As String = {"SGST", "IGST", "CGST", "", "CESS"}
        For Each i In New Integer() {0, 2, 1, 4}
            If typtax(i) > 0 Then
                e = e + 1
                MR_GstInputOutputRow(myform, e, tname(i) & " TOTAL : " & Format(typtax(i), "########0.00"), Nothing, Nothing, 0)
            End If
        Next i

        ' Only the first 200 characters of the caption are logged.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call JK_CloseProgressbar()
    End Sub

    ''' <summary>
    ''' Writes one row of the GST sale based report at row e: the caption in column 0 (style 1
    ''' bold, 2 bold on yellow) and, when given, the month amounts and taxes in the ON AMT / TAX
    ''' column pairs; keeps one spare row.
    ''' </summary>
    Private Sub MR_GstInputOutputRow(ByVal myform As Object, ByVal e As Integer, ByVal caption As String, ByVal a() As Double, ByVal t() As Double, ByVal style As Integer)
        Dim m As Integer
        If myform.MSHFlexGrid1.Rows < e + 2 Then myform.MSHFlexGrid1.Rows = e + 2
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = e
        If style > 0 Then myform.MSHFlexGrid1.CellFontBold = True
        If style = 2 Then myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(e, 0, caption)
        If a Is Nothing Then Exit Sub
        For m = 0 To UBound(a)
            myform.MSHFlexGrid1.set_TextMatrix(e, 2 + 2 * m, Format(a(m), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(e, 3 + 2 * m, Format(t(m), "########0.00"))
        Next m
    End Sub
End Class
