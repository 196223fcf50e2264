' Builds one comma-separated string from the detail lines of a single document, each line joined
' to the Product table to get its name. P_Tbl picks the document type: sale, transfer out,
' purchase, transfer in, credit or debit. ttype picks the column listed: 1 gives product names, 2
' quantities, 3 rates and 4 product numbers. The query runs either on the caller's connection Con
' or on one opened from constring, and only a connection opened here is closed. Errors raised
' inside do not stop the function, because it runs under On Error Resume Next.
Partial Public Class PmsRenrevia4

    Function Nk_InvSummaryAsString(ByVal P_Inv As String, ByVal ttype As Integer, ByVal P_Tbl As String, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        On Error Resume Next
        Dim err As New clsPmsErrorLog
        Dim Rs As New ADODB.Recordset
        Dim Rc As New ADODB.Connection
        Dim Ss As String, J1 As String, J2 As Double, T_string As String
        Dim X1 As String
        J2 = 0
        T_string = ""
        ' An empty constring means the caller's Con is used as it stands, so Con must already be
        ' open in that case.
        If constring = "" Then
            Rc = Con
        Else
            Rc.Open(constring)
        End If
        ' UCase makes the table name case-insensitive, so "sale" and "Sale" both match. No query
        ' is run for any other name.
        If UCase(P_Tbl) = "SALE" Then
            Rs = Nothing
            Rs = New ADODB.Recordset
            ' Doubling each apostrophe keeps P_Inv inside the SQL literal. The static cursor makes
            ' RecordCount return the real row count. Sale and transfer-out lines are filtered on
            ' the detail table's Invno. The other four types join their header table and filter on
            ' its key.
            Rs.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product,Saledetail.Quantity As Qty , saledetail.rate AS RATE From Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1 Where Saledetail.Invno = '" & Replace(P_Inv, "'", "''") & "'", Rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Ss is a String, so the row count is stored as text and converted back to a number
            ' when it is compared with 0 below.
            Ss = Rs.RecordCount
        ElseIf UCase(P_Tbl) = "TRANSFEROUT" Then
            Rs = Nothing
            Rs = New ADODB.Recordset
            Rs.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product,Transferoutdetail.Quantity As Qty ,TRANSFEROUTDETAIL.RATE As RATE From Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1 Where Transferoutdetail.Invno = '" & Replace(P_Inv, "'", "''") & "'", Rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Ss = Rs.RecordCount
        ElseIf UCase(P_Tbl) = "PURCHASE" Then
            Rs = Nothing
            Rs = New ADODB.Recordset
            Rs.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product,Purchasedetail.qtybilled As Qty ,Purchasedetail.PURCHASERATE As RATE From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Purchase.sno = '" & Replace(P_Inv, "'", "''") & "'", Rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Ss = Rs.RecordCount
        ElseIf UCase(P_Tbl) = "TRANSFERIN" Then
            Rs = Nothing
            Rs = New ADODB.Recordset
            Rs.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product ,Transferindetail.qtybilled as qty,Transferindetail.PURCHASERATE As RATE From Transferin INNER JOIN (Transferindetail INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) On Transferin.Sno = Transferindetail.Sno Where Transferin.sno = '" & Replace(P_Inv, "'", "''") & "'", Rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Ss = Rs.RecordCount
        ElseIf UCase(P_Tbl) = "CREDIT" Then
            Rs = Nothing
            Rs = New ADODB.Recordset
            Rs.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product ,CREDITdetail.QUANTITY as qty,CREDITDETAIL.RATE1 As RATE From CREDIT INNER JOIN (CREDITdetail INNER JOIN Product On CREDITdetail.Pno1 = Product.Pno1) On CREDIT.CREDITNO = CREDITdetail.CREDITNO Where CREDIT.CREDITNO = '" & Replace(P_Inv, "'", "''") & "'", Rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Ss = Rs.RecordCount
        ElseIf UCase(P_Tbl) = "DEBIT" Then
            Rs = Nothing
            Rs = New ADODB.Recordset
            ' Debit lines are keyed on CREDITNO columns, in the same way as credit lines.
            Rs.Open("Select PRODUCT.PNO1 AS PNO1,Product.Pname As Product ,DEBITdetail.QUANTITY as qty,DEBITDETAIL.RATE1 As RATE From DEBIT INNER JOIN (DEBITdetail INNER JOIN Product On DEBITdetail.Pno1 = Product.Pno1) On DEBIT.CREDITNO = DEBITdetail.CREDITNO Where DEBIT.CREDITNO = '" & Replace(P_Inv, "'", "''") & "'", Rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Ss = Rs.RecordCount
        End If
        If Ss > 0 Then
            If ttype = 1 Then
                Do While Rs.EOF = False
                    J1 = Rs.Fields("Product").Value : J2 = Rs.Fields("RATE").Value
                    X1 = J1
                    ' A comma is added only before the second and later items, so three products
                    ' come out as "A,B,C" with no leading or trailing comma.
                    If T_string = "" Then
                        T_string = X1
                    Else
                        T_string = T_string & "," & X1
                    End If
                    Rs.MoveNext()
                Loop
            ElseIf ttype = 2 Then
                Do While Rs.EOF = False
                    ' Format rounds to one decimal, so 2.46 becomes "2.5". That text is then
                    ' stored in the Double J2, so a whole quantity such as 5 ends up in the list
                    ' as 5, not 5.0.
                    J2 = Format(Rs.Fields("qty").Value, "####0.0")
                    X1 = J2
                    If T_string = "" Then
                        T_string = X1
                    Else
                        T_string = T_string & "," & X1
                    End If
                    Rs.MoveNext()
                Loop
            ElseIf ttype = 3 Then
                Do While Rs.EOF = False
                    ' Rates are rounded to two decimals, but they also pass through J2. A rate of
                    ' 7.5 is formatted as "7.50" and is listed as 7.5.
                    J2 = Format(Rs.Fields("rate").Value, "####0.00")
                    X1 = J2
                    If T_string = "" Then
                        T_string = X1
                    Else
                        T_string = T_string & "," & X1
                    End If
                    Rs.MoveNext()
                Loop
            ElseIf ttype = 4 Then
                Do While Rs.EOF = False
                    ' PNO1 is read into the Double J2, so the product number is converted to a
                    ' number before it is turned back into text.
                    J2 = Rs.Fields("PNO1").Value
                    X1 = J2
                    If T_string = "" Then
                        T_string = X1
                    Else
                        T_string = T_string & "," & X1
                    End If
                    Rs.MoveNext()
                Loop
            End If
        End If
        ' Only a connection opened here is closed; the caller's Con is left open.
        If constring <> "" AndAlso Rc.State = 1 Then
            Rc.Close()
            Rc = Nothing
        End If
        ' T_string stays empty unless a branch above appended at least one row.
        Nk_InvSummaryAsString = T_string
    End Function

End Class
