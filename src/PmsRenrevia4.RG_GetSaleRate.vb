' Picks the rate for a sale: if the original rate is positive and any row from the recordset's
' current position onward has a scheme-wise tax plan above zero, the original rate is returned,
' otherwise the sale rate. The recordset is left on the matching row or at end of file.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4

    Public Function RG_GetSaleRate(ByVal OrgRate As Double, ByVal SaleRate As Double, ByVal rs As ADODB.Recordset) As Double
        On Error Resume Next
        Dim ClsERRHAND As New clsPmsErrorLog
        Dim BaseRateLocal As Double = 0
        Dim bFlag As Boolean = False
        Dim RetVal As Double = 0
        Dim iTaxType As Integer = 0
        Dim iSchemePlan As Integer = 0
        Dim iTaxTypeDis As Integer = 0
        Dim FIXED_RATE As Integer = 2
        Dim sSchemeWiseTax As String = ""
        Dim nLength As Integer = 0
        '**********************************************************************************************************
        'ON DATE 10-10-2012
        'REASON-ACCCORDIGN TO NEW COnfig run time
        '**********************************************************************************************************
        If OrgRate > 0 Then
            bFlag = False
            ' The scan starts at the current row, so rows before it are never checked.
            While rs.EOF = False
                If Not IsDBNull(rs.Fields("schemewisetaxplan").Value) AndAlso rs.Fields("schemewisetaxplan").Value > 0 Then
                    bFlag = True
                    Exit While
                End If
                rs.MoveNext()
            End While

            If bFlag = True Then
                BaseRateLocal = OrgRate
            End If
        End If
        ' For example, OrgRate 120 and SaleRate 100 with one plan-1 row gives 120, with none gives
        ' 100.
        If BaseRateLocal > 0 Then
            Return BaseRateLocal
        End If
        Return SaleRate
    End Function

End Class
