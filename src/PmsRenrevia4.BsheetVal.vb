' Returns the total closing balance of every group nested under a group number, adding each
' subgroup's own balance to the total of its nested subgroups.
Partial Public Class PmsRenrevia4

    Function BsheetVal(ByRef GroupAcNo As Object, ByVal constring As String) As Double
        On Error GoTo ErrHandler
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        If rs.State = 1 Then rs.Close()
        rs = Nothing
        rs = New ADODB.Recordset
        ' Only group rows (gtype 'G') directly under the given number are read; LTrim drops the
        ' leading space Str puts before positive numbers.
        rs.Open("select balancesheet.* from  balancesheet where gtype = 'G' and groupunder = " & LTrim(Str(GroupAcNo)), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            Do While Not rs.EOF
                ' Recursion walks the whole subtree: if group 5 holds 7 (100) and 8 (50), and 7
                ' holds 9 (20), the result is 100+20+50 = 170.
                BsheetVal = BsheetVal + BsheetVal(rs.Fields("groupaccno").Value, constring)
                BsheetVal = BsheetVal + Val(rs.Fields("clbalance").Value)
                rs.MoveNext()
            Loop
        End If
        If rs.State = 1 Then rs.Close()
        If cn.State = 1 Then
            cn.Close()
            cn = Nothing
        End If
        Exit Function
ErrHandler:
        Dim ex As Exception = Err.GetException()
        ' On error only the connection is closed before rethrowing.
        If cn.State = 1 Then cn.Close()
        Throw ex
    End Function


End Class
