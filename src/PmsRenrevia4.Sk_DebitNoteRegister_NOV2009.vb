Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Debit note register date / bill / party wise (statename1 1 / 2 / 3), daily or monthly (Rep 1 / 3),
    ''' on ACype 1 / 2 / 3 = ON / NET / PUR AMT (caption Classification); Stype = 1 / Clstype = 2 add
    ''' purchase / transfer-in returns; Ctype registered filter; detsum 1 / 2 summary / detail;
    ''' LM_Closing posted, LM_Expiry adjusted (1 only, 2 not, 3 both); acname = quoted party names.
    ''' </summary>
    Public Sub Sk_DebitNoteRegister_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal revname As Integer, ByVal statename1 As Integer, ByVal Rep As Integer, ByVal ACype As Integer, ByVal Classification As String, ByVal Stype As Integer, ByVal Clstype As Integer, ByVal [Ctype] As Integer, ByVal detsum As Integer, ByVal LM_Closing As Integer, ByVal LM_Expiry As Integer, ByVal acname As String, ByVal dt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim tb As DataTable
        tb = Sk_NoteRegisterTable(False, constring, cdt1, cdt2, "party.pname", acname, Stype = 1, Clstype = 2, LM_Closing, LM_Expiry, [Ctype], False)
        Sk_NoteRegisterShow(myform, constring, cdt1, cdt2, "|| Debit Note Register ||", "Debit Note Register " & Choose(statename1, "Date", "Bill", "Party") & " Wise", tb, statename1, Rep, detsum, False, ACype, Classification, 0, LoginOperator, letterformat)
    End Sub

End Class
