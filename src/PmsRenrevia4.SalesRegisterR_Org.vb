Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The sales register as SalesRegisterR_Main_Org asks for it: the same first 28 arguments as
    ''' SalesRegisterR, with no series-name filter and the type words shown.
    ''' </summary>
    Public Sub SalesRegisterR_Org(ByVal myform As Object, ByVal constring As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object,
                                  ByVal P_Sale As Object, ByVal P_Tout As Object, ByVal P_Cdt As Object, ByVal P_Rcm As Object, ByVal P_Rev As Object, ByVal P_Debit As Object,
                                  ByVal P_Series As Object, ByVal calon As Object, ByVal P_DayTotal As Boolean, ByVal W_MULTID As Object, ByVal h_cdt1 As Object,
                                  ByVal P_Tax As Object, ByVal sw_nocase As Boolean, ByVal sw_product As Boolean, ByVal sw_FreeGoods As Boolean, ByVal trtax As Boolean,
                                  ByVal P_PtyFilter As Object, ByVal regp As Object, ByVal unregp As Object, ByVal sw_withoutzero As Boolean, ByVal P_AllTax As Object,
                                  ByVal P_TaxCount As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Every parameter passes through unchanged and in order, except that an empty string goes
        ' in just after P_TaxCount and a fixed False goes last. LoginOperator, RptMenuPath and
        ' RptLegend therefore sit one place later in SalesRegisterR's list than in this signature,
        ' so adding a parameter here means checking both positions. This wrapper does nothing
        ' before or after the call.
        SalesRegisterR(myform, constring, cdt1, cdt2, p_Dt1, p_Dt2, P_Sale, P_Tout, P_Cdt, P_Rcm, P_Rev, P_Debit, P_Series, calon, P_DayTotal, W_MULTID, h_cdt1,
                       P_Tax, sw_nocase, sw_product, sw_FreeGoods, trtax, P_PtyFilter, regp, unregp, sw_withoutzero, P_AllTax, P_TaxCount, "", LoginOperator,
                       RptMenuPath, RptLegend, False)
    End Sub
End Class
