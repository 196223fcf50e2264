Imports System.Data.OleDb

Imports AxMSHierarchicalFlexGridLib


Partial Public Class PmsRenrevia4


    Public Function FillTable(ByVal query As String, ByVal constr As String) As DataTable
        ' A query that cannot run raises its error to the caller instead of returning an empty
        ' table.
        On Error GoTo 0
        FillTable = New DataTable
        Using adp As Object = New OleDbDataAdapter(query, constr)
            adp.Fill(FillTable)
        End Using
    End Function

End Class
