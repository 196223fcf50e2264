Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' The party-wise sales register in detail: under each party of chkn2 its bills (ATILL 1 sales
    ''' and transfers out, 2 sales, 3 transfers out) of the series chkn1, each with its amounts per
    ''' tax account of chkn4 (AREGL 1 sale value, 2 net sale, 3 on amount), then a party total and a
    ''' grand total.
    ''' </summary>
    Public Sub SalesRegisterPartyDetail(ByVal myform As Object, ByVal constring As String, ByVal sdt1 As String, ByVal sdt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date,
                                        ByVal chkn2 As String, ByVal ATILL As Integer, ByVal AREGL As Integer, ByVal billseriessize As String, ByVal chkn1 As String,
                                        ByVal YearFrom As Date, ByVal chkn4 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                        Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim cWhere As String = " and party.pcode in (" & chkn2 & ")"
        If chkn1 <> "" Then cWhere = cWhere & " and (" & Replace(chkn1, "invno like", "sale.invno like") & ")"
        SalesRegisterPartyWise(myform, constring, cdt1, cdt2, ATILL, cWhere, AREGL, chkn4, True, -1, False, "Sales Register Party Detail", LoginOperator, letterformat)
    End Sub
End Class
