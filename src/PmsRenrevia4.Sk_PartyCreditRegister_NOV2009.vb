Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Credit note register party wise: DateWiseBill 1 / 2 / 3 = registered / unregistered / all
    ''' parties; Valoption 1 / 2 / 3 adds sales returns / transfer-out returns / both; Periodwise 1 / 3
    ''' = daily / monthly rows in the detail; BillAmtTypeOpt 1 / 2 / 3 = ON / NET / SALE AMT;
    ''' letterformat1 shows only parties whose credit exceeds it; GrAmDecDig = party codes;
    ''' OptionOrderWise 1 / 2 = summary / detail.
    ''' </summary>
    Public Sub Sk_PartyCreditRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal DateWiseBill As Integer, ByVal Valoption As Integer, ByVal Periodwise As Integer, ByVal BillAmtTypeOpt As Integer, ByVal BillAmtTypeOptText As String, ByVal letterformat1 As Double, ByVal GrAmDecDig As String, ByVal OptionOrderWise As Integer, ByVal DailymonthlyWise As Integer, ByVal stdate As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim tb As DataTable
        tb = Sk_NoteRegisterTable(True, constring, cdt1, cdt2, "party.pcode", GrAmDecDig, Valoption <> 2, Valoption <> 1, 0, 0, DateWiseBill, False)
        Sk_NoteRegisterShow(myform, constring, cdt1, cdt2, "|| Credit Note Register Party Wise ||", "Credit Note Register Party Wise", tb, 3, Periodwise, IIf(OptionOrderWise = 2, 2, 1), True, BillAmtTypeOpt, BillAmtTypeOptText, letterformat1, LoginOperator, letterformat)
    End Sub

End Class
