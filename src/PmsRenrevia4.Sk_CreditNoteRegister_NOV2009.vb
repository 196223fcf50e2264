Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Credit note register date / bill / party wise (rptkind 1 / 2 / 3), daily or monthly
    ''' (rptcreditval 1 / 3), on rptgroup 1 / 2 / 3 = ON / NET / SALE AMT (caption seleca);
    ''' rptposted = 1 / rptoutval = 2 add sales / transfer-out returns; cntcus registered filter;
    ''' rptorddate 1 / 2 summary / detail; rptinvoicedate posted, rptreceiptdate adjusted
    ''' (1 only, 2 not, 3 both); rptkindca = quoted party names.
    ''' </summary>
    Public Sub Sk_CreditNoteRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal finallvl As Integer, ByVal rptkind As Integer, ByVal rptcreditval As Integer, ByVal rptgroup As Integer, ByVal seleca As String, ByVal rptposted As Integer, ByVal rptoutval As Integer, ByVal cntcus As Integer, ByVal rptorddate As Integer, ByVal rptinvoicedate As Integer, ByVal rptreceiptdate As Integer, ByVal rptkindca As String, ByVal rptinnoval As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim tb As DataTable
        tb = Sk_NoteRegisterTable(True, constring, cdt1, cdt2, "party.pname", rptkindca, rptposted = 1, rptoutval = 2, rptinvoicedate, rptreceiptdate, cntcus, False)
        Sk_NoteRegisterShow(myform, constring, cdt1, cdt2, "|| Credit Note Register ||", "Credit Note Register " & Choose(rptkind, "Date", "Bill", "Party") & " Wise", tb, rptkind, rptcreditval, rptorddate, False, rptgroup, seleca, 0, LoginOperator, letterformat)
    End Sub

End Class
