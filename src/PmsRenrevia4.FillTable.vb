Imports System.Data.OleDb

Imports AxMSHierarchicalFlexGridLib


Partial Public Class PmsRenrevia4


    Public Function FillTable(ByVal query As String, ByVal constr As String) As DataTable
        ' Failures are skipped silently, so the table may come back empty or partly filled.
        On Error Resume Next
        FillTable = New DataTable
        Using adp As Object = New OleDbDataAdapter(query, constr)
            adp.Fill(FillTable)
        End Using
    End Function

End Class
