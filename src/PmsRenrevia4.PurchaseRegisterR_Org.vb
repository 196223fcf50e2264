Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

    ''' <summary>The earlier entry's name for the purchase register A/C: the same report without document details.</summary>
    Public Sub PurchaseRegisterR_Org(ByVal myform As Object, ByVal constring As String, ByVal CdateFirst As String, ByVal CdateLast As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal UserGroup As Integer, ByVal AdSql As String, ByVal SelectDate As Integer, ByVal Filter1 As String, ByVal bDayWise As Boolean, ByVal FirstDayOfFirstMonth As Date, ByVal zz1 As String, ByVal bRejected As Integer, ByVal Opt1Status As Boolean, ByVal Opt2status As Boolean, ByVal zz2 As String, ByVal VPreturnval As Object, ByVal LoginOperator As String, ByVal IsHidden As Boolean)
        ' Forwards every argument unchanged and in the same order to PurchaseRegisterR, adding
        ' False as its final argument. If PurchaseRegisterR's parameters are reordered or
        ' extended, this call must follow, because with Option Strict Off a shifted argument of a
        ' convertible type still compiles.
        PurchaseRegisterR(myform, constring, CdateFirst, CdateLast, cdt1, cdt2, UserGroup, AdSql, SelectDate, Filter1, bDayWise, FirstDayOfFirstMonth, zz1, bRejected, Opt1Status, Opt2status, zz2, VPreturnval, LoginOperator, IsHidden, False)
    End Sub

End Class
