Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Credit note register, party wise: each customer's credit notes of the chosen CDT series (and,
    ''' when asked, its sales and transfer-out returns) with a party total. ff_AdjustedSales 1 / 2 / 3
    ''' = SALE AMT / NET SALE / ON AMT; ff_AdjustCreditNote_Netsalebyamt 2 / 3 keeps adjusted /
    ''' unadjusted notes; ff_UnadjustedCreditNote ("Sale With In Six Month") takes the returns of the
    ''' six months up to cdt2; ParameterFirm keeps notes that carry tax.
    ''' </summary>
    Public Sub CreditNoteRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal CrNotenamestr As String, ByVal ff_CreditNote As Integer, ByVal ff_Adjust_CreditNote As Integer, ByVal ff_AdjustedSales As Integer, ByVal ff_AdjustCreditNote_Netsalebyamt As Integer, ByVal ff_UnadjustedCreditNote As Integer, ByVal TaxstrArr As String, ByVal byFirm As Date, ByVal ParameterFirm As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim tb As DataTable
        Dim RetFrom As Date
        If ff_UnadjustedCreditNote = 1 Then RetFrom = DateAdd(DateInterval.Month, -6, cdt2)
        tb = Sk_NoteRegisterTable(True, constring, cdt1, cdt2, "party.pcode", CrNotenamestr, ff_CreditNote = 1, ff_Adjust_CreditNote = 1, 0, IIf(ff_AdjustCreditNote_Netsalebyamt > 1, ff_AdjustCreditNote_Netsalebyamt - 1, 0), 0, ParameterFirm, TaxstrArr, RetFrom)
        Sk_NoteRegisterShow(myform, constring, cdt1, cdt2, "|| Credit Note Register ||", "Credit Note Register", tb, 3, 0, 2, False, 4 - ff_AdjustedSales, Choose(ff_AdjustedSales, "SALE AMT", "NET SALE", "ON AMT"), 0, LoginOperator, letterformat)
    End Sub

End Class
