Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Account ledger summary of every account group: each party's opening, period debits and
    ''' credits and closing, with a total per group, as the group account ledger shows them in its
    ''' summary form. The tax accounts' rows are added when a group 20 exists.
    ''' </summary>
    Public Sub AccountLedgerGroupSumm(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim conn As New Connection
        conn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim groups As String = ""
        Dim taxes As Integer = 0
        rs.Open("select groupaccno from groupaccount order by groupname", conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Do While Not rs.EOF
            groups = groups & IIf(groups = "", "", ",") & rs.Fields("groupaccno").Value
            If rs.Fields("groupaccno").Value = 20 Then taxes = 5
            rs.MoveNext()
        Loop
        If rs.State = 1 Then rs.Close()
        If conn.State = 1 Then conn.Close()
        SK_GroupLedger_NOV2009(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, groups, "", taxes, 1, LoginOperator, RptMenuPath, RptLegend)
    End Sub

End Class
