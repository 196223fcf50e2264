Imports VB = Microsoft.VisualBasic

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Lists customer-scheme points per party and product for sales in the range, restricted to the
    ''' party codes in P_TPROD1 and the companies in P_Comp. With partyPnt = 0, each party heading
    ''' is followed by product rows and a subtotal. Any other value shows one row per party with its
    ''' points. With rndVal = 1, each line's points are rounded and shown unformatted; otherwise
    ''' they are shown with two decimals.
    ''' </summary>
    Public Sub RG_PartyProductPointReport(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RT As Object, ByVal partyPnt As Integer, ByVal P_TPROD1 As String, ByVal P_Comp As Object, ByVal rndVal As Integer, ByVal LoginOperator As String)
        ' Errors are skipped silently. A failed Open leaves rsShow closed, and the loop test below
        ' then ends the report at once.
        On Error Resume Next
        Dim g As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim rsShow As New ADODB.Recordset
        Dim cb As Long
        Dim s, ss As String
        Dim cc As String
        Dim cr As Integer
        Dim cd, ce, cf, cg As Long
        Dim ct1, ct2 As Double
        Dim cpt As Double
        Dim pName As String
        Dim x As Integer
        Dim x5, x6 As Integer


        Dim dy1, dy2 As Date
        dy1 = cdt1
        dy2 = cdt2
        ' cr starts at 1 and is incremented before the first write, so row 1 stays blank and the
        ' first party lands on row 2.
        Form11.MSHFlexGrid1.Rows = 3
        Form11.MSHFlexGrid1.Cols = 2
        Form11.MSHFlexGrid1.TextMatrix(0, 0) = "PARTY NAME / PRODUCT"
        Form11.MSHFlexGrid1.TextMatrix(0, 1) = "POINTS"
        Form11.MSHFlexGrid1.ColWidth(0) = 3000
        Form11.MSHFlexGrid1.ColAlignment(0) = 1
        Form11.MSHFlexGrid1.ColAlignmentfixed(0) = 1
        Form11.MSHFlexGrid1.ColWidth(1) = 1500
        Form11.MSHFlexGrid1.ColAlignment(1) = 7
        Form11.MSHFlexGrid1.ColAlignmentFixed(1) = 7
        Form11.Label3.Font = New System.Drawing.Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, FontStyle.Bold)

        Form11.Text = "|| Party Wise CS Point Accounts Register ||"

        Form11.Label3.Text = "Party Wise CS Point From : " & VB.Format(dy1, "dd/MM/yy") & " To " & VB.Format(dy2, "dd/MM/yy")

        Form11.MSHFlexGrid1.Fixedrows = 1
        Form11.Show()

        x5 = 0
        cd = 0
        cg = 0
        ce = 0
        cf = 0
        pName = ""

        ' Returns one row per party, product and invoice. Only lines whose own quantity exceeds
        ' noofcase are summed, and only products with Cspoint > 0 and noofcase > 0 are included.
        ' Ordering by party name and then product name lets the loop detect changes by comparing
        ' each row with the previous one.
        cc = "SELECT product.pno1, party.pname, product.pname AS product, product.Cspoint, " & _
            "Sum(saledetail.quantity) AS qty, product.noofcase, party.pcode, sale.invno " & _
            "FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) " & _
            "LEFT JOIN product ON saledetail.pno1 = product.pno1 WHERE (((product.Cspoint)>0) AND" & _
            " ((sale.invdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "#)) AND product.company in (" & P_Comp & ") AND party.pcode in (" & P_TPROD1 & ") " & _
            "and  saledetail.quantity> product.noofcase and product.noofcase>0 " & _
            "GROUP BY product.pno1,party.pname, product.pname, product.Cspoint, product.noofcase, party.pcode, sale.invno ORDER BY party.pname, product.pname"

        rsShow = Nothing
        rsShow = New ADODB.Recordset
        rsShow.Open(cc, cn, ADODB.CursorTypeEnum.adOpenStatic)

        cr = 1
        ct1 = 0
        x = 0
        cpt = 0
        x6 = 0

        Dim bg As Integer


        Do While rsShow.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rsShow.EOF = False

            cb = rsShow.AbsolutePosition
            s = "Party Wise CS Point Account Register From : " & Format(dy1, "dd/MM/yy") & " To " & Format(dy2, "dd/MM/yy")
            If Val(cb) = 1 Then
                bg = pmsSetProcess("Please Wait !!! Preparing Report.....", s)
            Else
                If pmsProcessStatus(bg, "") = True Then
                    rsShow.Close()
                    cn.Close()
                    Call pmsCloseProcess(bg)
                    Exit Sub
                End If
            End If

            ss = "Gathering Information....."
            ' cd and ce hold the current party and product, and cg and cf the previous ones.
            ' Because cg starts at 0, the first record always starts a party unless its pcode is
            ' 0.
            cd = rsShow.Fields("pcode").Value
            ce = rsShow.Fields("pno1").Value

            If cd <> cg Then

                ' The previous party's subtotal is written only when it had more than one product
                ' row. With a single product, that row already shows the total.
                If x > 1 Then
                    Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                    cr = cr + 1
                    Form11.MSHFlexGrid1.row = cr
                    Form11.MSHFlexGrid1.Col = 0
                    Form11.MSHFlexGrid1.CellFontBold = True
                    Form11.MSHFlexGrid1.TextMatrix(cr, 0) = "TOTAL : " & x
                    Form11.MSHFlexGrid1.row = cr
                    Form11.MSHFlexGrid1.Col = 1
                    Form11.MSHFlexGrid1.CellFontBold = True
                    If rndVal = 1 Then
                        Form11.MSHFlexGrid1.TextMatrix(cr, 1) = ct1
                    Else
                        Form11.MSHFlexGrid1.TextMatrix(cr, 1) = Format(Val(ct1), "#####0.00")
                    End If

                End If

                Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                cr = cr + 1
                Form11.MSHFlexGrid1.Col = 0
                Form11.MSHFlexGrid1.Row = cr
                ' x5 counts parties and x6 counts product rows across all parties; one of them is
                ' shown in the grand-total label.
                x5 = x5 + 1

                If partyPnt = 0 Then
                    Form11.MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
                Form11.MSHFlexGrid1.TextMatrix(cr, 0) = rsShow.Fields("pname").Value
                x = 0
                ct1 = 0
                ct2 = 0
            End If


            ' A new product row starts when the product or the party changes. Consecutive invoices
            ' of the same product add into the same row through ct2.
            If ce <> cf Or cd <> cg Then
                If partyPnt = 0 Then
                    ct2 = 0
                    Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                    cr = cr + 1
                    pName = rsShow.Fields("product").Value
                    Form11.MSHFlexGrid1.TextMatrix(cr, 0) = pName
                    x = x + 1
                    x6 = x6 + 1
                End If
            End If

            Dim y As Double
            y = 0
            ' Points use whole cases only: qty 25 with noofcase 12 gives y = 2, and Cspoint 1.5
            ' then gives 3.0. Math.Round rounds half to even, so 2.5 becomes 2.
            y = Int(rsShow.Fields("qty").Value / rsShow.Fields("noofcase").Value)

            If rndVal = 1 Then
                ct2 = ct2 + Math.Round(rsShow.Fields("Cspoint").Value * y)
            Else
                ct2 = ct2 + rsShow.Fields("Cspoint").Value * y
            End If

            If rndVal = 1 Then
                ' Column 1 of the current row is overwritten on every record, so its last write
                ' holds the running sum for that product, or for that party when partyPnt is not
                ' 0.
                Form11.MSHFlexGrid1.TextMatrix(cr, 1) = ct2
            Else
                Form11.MSHFlexGrid1.TextMatrix(cr, 1) = Format(ct2, "#####0.00")
            End If


            ' ct1 accumulates the party subtotal, and cpt accumulates the grand total.
            If rndVal = 1 Then
                ct1 = ct1 + Math.Round(rsShow.Fields("Cspoint").Value * y)
                cpt = cpt + Math.Round(rsShow.Fields("Cspoint").Value * y)
            Else
                ct1 = ct1 + rsShow.Fields("Cspoint").Value * y
                cpt = cpt + rsShow.Fields("Cspoint").Value * y
            End If

            ' These keys are stored after processing so that the next row can detect a change of
            ' party or product.
            cg = rsShow.Fields("pcode").Value
            cf = rsShow.Fields("pno1").Value
            rsShow.MoveNext()
        Loop

        ' Closes the last party. With more than one product, a fresh row receives the last product
        ' and is then overwritten by the subtotal. With one product, the existing row is simply
        ' rewritten.
        If partyPnt = 0 Then
            If x > 1 Then
                Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                cr = cr + 1
            End If
            Form11.MSHFlexGrid1.TextMatrix(cr, 0) = pName
            If rndVal = 1 Then
                Form11.MSHFlexGrid1.TextMatrix(cr, 1) = ct2
            Else
                Form11.MSHFlexGrid1.TextMatrix(cr, 1) = Format(ct2, "#####0.00")
            End If

            If x > 1 Then
                Form11.MSHFlexGrid1.row = cr
                Form11.MSHFlexGrid1.Col = 0
                Form11.MSHFlexGrid1.CellFontBold = True
                Form11.MSHFlexGrid1.TextMatrix(cr, 0) = "TOTAL : " & x
                Form11.MSHFlexGrid1.row = cr
                Form11.MSHFlexGrid1.Col = 1
                Form11.MSHFlexGrid1.CellFontBold = True
                If rndVal = 1 Then
                    Form11.MSHFlexGrid1.TextMatrix(cr, 1) = ct1
                Else
                    Form11.MSHFlexGrid1.TextMatrix(cr, 1) = Format(Val(ct1), "#####0.00")
                End If

            End If
        Else
            ' In party-only mode, the last party row is bolded and given ct1, which equals its
            ' ct2.
            Form11.MSHFlexGrid1.row = cr
            Form11.MSHFlexGrid1.Col = 1
            Form11.MSHFlexGrid1.CellFontBold = True
            If rndVal = 1 Then
                Form11.MSHFlexGrid1.TextMatrix(cr, 1) = ct1
            Else
                Form11.MSHFlexGrid1.TextMatrix(cr, 1) = Format(Val(ct1), "#####0.00")
            End If
        End If

        If Not IsNothing(rsShow) Then
            If rsShow.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsShow.Close()
            End If
            rsShow = Nothing
        End If
        ' Two rows are added so that one blank row separates the grand total.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 2
        cr = cr + 2

        Form11.MSHFlexGrid1.Col = 0
        Form11.MSHFlexGrid1.Row = cr
        Form11.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The count shows product rows in detail mode, so a product sold to two parties counts
        ' twice, and parties otherwise.
        If partyPnt = 0 Then
            Form11.MSHFlexGrid1.TextMatrix(cr, 0) = "GRAND TOTAL : " & x6
        Else
            Form11.MSHFlexGrid1.TextMatrix(cr, 0) = "GRAND TOTAL : " & x5
        End If

        Form11.MSHFlexGrid1.Col = 1
        Form11.MSHFlexGrid1.Row = cr
        Form11.MSHFlexGrid1.CellBackColor = Color.Yellow

        If rndVal = 1 Then
            Form11.MSHFlexGrid1.TextMatrix(cr, 1) = cpt
        Else
            Form11.MSHFlexGrid1.TextMatrix(cr, 1) = Format(Val(cpt), "#####0.00")
        End If


        ' The progress dialog is closed, and the caption plus at most the first 200 characters of
        ' the heading are written to the user log.
        Call pmsCloseProcess(bg)
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)

        cn.Close()

        rsShow = Nothing
        GC.Collect()


    End Sub

End Class
