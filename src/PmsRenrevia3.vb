''' <summary>
''' Base class of PmsRenrevia4: the few names its report bodies use without declaring them.
''' </summary>
Public Class PmsRenrevia3
    ''' <summary>The report legend's module part: a title reads "TITLE" &amp; moduleone &amp; PMSMODULE5.</summary>
    Public Const moduleone As String = "|PMS|"
    Public Const PMSMODULE5 As Integer = 5
    ''' <summary>Running amount of PurchaseRegisterSingleCompany.</summary>
    Public stotal As Double

    Public Enum RptType
        Report = 5
    End Enum

    ''' <summary>
    ''' Quantity as "cases-loose" for noofcase units a case, e.g. 29 with 12 a case gives "2-5";
    ''' with no case size everything is loose ("0-29").
    ''' </summary>
    Public Function CaseConv(ByVal noofcase As Double, ByVal qty As Double, ByVal x As Object) As String
        If noofcase <= 0 Then Return "0-" & qty
        Dim cases As Double = Int(qty / noofcase)
        Return cases & "-" & (qty - cases * noofcase)
    End Function
End Class
