Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The journal register over every account group.
    ''' </summary>
    Public Sub JournalRegister_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal ryear As Date, ByVal letterformat As Integer)
        JournalRegister(myform, constring, p_Dt1, p_Dt2, ryear, "", letterformat)
    End Sub
End Class
