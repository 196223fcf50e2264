Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Debit note register, party wise: each supplier's debit notes (and, when asked, its purchase
    ''' and transfer-in returns) with a party total. Detailorsummary 2 / 3 keeps adjusted / unadjusted
    ''' notes; cdisptax 1 / 2 / 3 = PUR AMT / NET PUR / ON AMT; bloptn keeps notes that carry tax.
    ''' </summary>
    Public Sub DebitNoteRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cpcodestr As String, ByVal Detailorsummary As Integer, ByVal cdispiGTValue As Integer, ByVal cdisptotal As Integer, ByVal cdisptax As Integer, ByVal cmpyfromdate As Date, ByVal bloptn As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim tb As DataTable
        tb = Sk_NoteRegisterTable(False, constring, cdt1, cdt2, "party.pcode", cpcodestr, cdispiGTValue = 1, cdisptotal = 1, 0, IIf(Detailorsummary > 1, Detailorsummary - 1, 0), 0, bloptn)
        Sk_NoteRegisterShow(myform, constring, cdt1, cdt2, "|| Debit Note Register ||", "Debit Note Register", tb, 3, 0, 2, False, 4 - cdisptax, Choose(cdisptax, "PUR AMT", "NET PUR", "ON AMT"), 0, LoginOperator, letterformat)
    End Sub

End Class
