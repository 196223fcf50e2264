Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The sale credit register: SalesRegister (P_RTYPE 1 sales, 2 transfers out, 3 both) over the
    ''' invoices whose numbers match the series filter INVNOLIKE.
    ''' </summary>
    Public Sub SalesCreditRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date,
                                   ByVal P_RTYPE As Integer, ByVal INVNOLIKE As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                   Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        SalesRegister(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, P_RTYPE, LoginOperator, RptMenuPath, RptLegend, INVNOLIKE)
    End Sub
End Class
