' Builds a comma-separated summary of one document's lines as product-quantity pairs, joining the
' detail table picked by P_Tbl to Product. The query runs on a connection opened from constring,
' or else on the caller's Con. A keyword matching none of the four branches, or a document with no
' lines, yields an empty string.
Option Strict Off
Option Explicit On

Imports ADODB


Partial Public Class PmsRenrevia4

    Function Sk_InvSummaryAsString_p(ByVal P_Inv As String, ByVal P_Tbl As String, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object

        ' A connection or query that cannot open raises to the caller; a failing read of a line
        ' (a NULL product name) is skipped.
        On Error GoTo 0

        Dim Oerr As PmsRenreviaNet.clsPmsErrorLog
        Oerr = New PmsRenreviaNet.clsPmsErrorLog

        Dim Ors As New ADODB.Recordset
        ' Pid holds RecordCount as text; with Option Strict Off the later Pid > 0 test converts it
        ' back to a number, and an unset Pid compares as 0.
        Dim P_RetVar, Pid, P_Prod, P_qty, prdqty As String
        Dim Ocn As New ADODB.Connection

        If constring <> "" Then
            Ocn.Open(constring)
        Else
            ' Con must already be open, since this path never opens it.
            Ocn = Con
        End If

        P_RetVar = ""

        If UCase(P_Tbl) = "SALE" Then
            Ors = Nothing
            Ors = New ADODB.Recordset

            ' A static cursor gives a real RecordCount; a forward-only cursor would report -1 and
            ' the lines would never be read.
            Ors.Open("Select Product.Pname As Product , Saledetail.Quantity As Qty From Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1 Where Saledetail.Invno = '" & Replace(P_Inv, "'", "''") & "'", Ocn, ADODB.CursorTypeEnum.adOpenStatic)
            Pid = Ors.RecordCount
        ElseIf UCase(P_Tbl) = "TRANSFEROUT" Then
            Ors = Nothing
            Ors = New ADODB.Recordset

            Ors.Open("Select Product.Pname As Product ,Transferoutdetail.Quantity As Qty From Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1 Where Transferoutdetail.Invno = '" & Replace(P_Inv, "'", "''") & "'", Ocn, ADODB.CursorTypeEnum.adOpenStatic)
            Pid = Ors.RecordCount
        ElseIf UCase(P_Tbl) = "PURCHASE" Then
            Ors = Nothing
            Ors = New ADODB.Recordset

            ' Purchase and transfer-in documents are matched on the header Sno and report
            ' qtybilled rather than Quantity.
            Ors.Open("Select Product.Pname As Product ,Purchasedetail.qtybilled As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Purchase.sno = '" & Replace(P_Inv, "'", "''") & "'", Ocn, ADODB.CursorTypeEnum.adOpenStatic)
            Pid = Ors.RecordCount
        ElseIf UCase(P_Tbl) = "TRANSFERIN" Then
            Ors = Nothing
            Ors = New ADODB.Recordset

            Ors.Open("Select Product.Pname As Product ,Transferindetail.qtybilled As Qty From Transferin INNER JOIN (Transferindetail INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) On Transferin.Sno = Transferindetail.Sno Where Transferin.sno = '" & Replace(P_Inv, "'", "''") & "'", Ocn, ADODB.CursorTypeEnum.adOpenStatic)
            Pid = Ors.RecordCount
        End If

        On Error Resume Next
        If Pid > 0 Then

            While Not Ors.EOF
                P_Prod = Ors.Fields("Product").Value
                ' Appending an empty string turns a NULL quantity into empty text, giving a pair
                ' such as "Soap-".
                prdqty = Ors.Fields("Qty").Value & ""
                P_qty = P_Prod & "-" & prdqty
                ' The first pair starts the result and later ones follow a comma, so rows Soap 2
                ' and Oil 1 give "Soap-2,Oil-1".
                If P_RetVar = "" Then
                    P_RetVar = P_qty
                Else
                    P_RetVar = P_RetVar & "," & P_qty
                End If
                Ors.MoveNext()
            End While
        End If

        If Not IsNothing(Ors) Then
            ' State 1 is the open state; a recordset left unopened by an unmatched keyword is not
            ' closed.
            If Ors.State = 1 Then
                Ors.Close()
            End If
            Ors = Nothing
        End If

        ' When Con was passed in, Ocn is that same object, so only a connection opened here is closed.
        If constring <> "" AndAlso Ocn.State = 1 Then
            Ocn.Close()
            Ocn = Nothing
        End If

        Return P_RetVar

    End Function


End Class
