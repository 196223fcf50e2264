' Stand-in for Microsoft.VisualBasic.Compatibility (VB6.Format), which cannot be had here. The
' namespaces that files import exist and hold nothing named Format, so that their unqualified Format
' calls keep meaning Visual Basic's own Format (PmsRenrevia4.MR_ReturnTaxSumm.vb imports both).
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6
End Namespace

' VB6.Format (PmsRenrevia4.nk_SaleRegsiterSeriesTotal.vb): a name in the library's own namespace is found
' before the imported ones. It hands on to Visual Basic's Format.
Friend NotInheritable Class VB6
    Public Shared Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
        Return Strings.Format(Expression, Style)
    End Function
End Class
