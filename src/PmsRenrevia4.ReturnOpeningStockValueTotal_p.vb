Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The stock value of ReturnOpeningStockValueTotal with the Con/constring pair of the other
    ''' *_p functions: a connection string opens its own connection, otherwise Con's is used.
    ''' </summary>
    Function ReturnOpeningStockValueTotal_p(ByVal cdtt1 As Date, ByVal cdtt2 As Date, ByVal Opy As Object, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        If constring = "" And Not IsNothing(Con) Then constring = Con.ConnectionString
        Return ReturnOpeningStockValueTotal(cdtt1, cdtt2, Opy, constring)
    End Function
End Class
