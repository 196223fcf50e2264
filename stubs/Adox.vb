' Stand-in for the ADOX COM library (ADO Extensions for DDL): a Catalog made by
' CreateObject("ADOX.Catalog") whose Tables lists the tables and views (Access saved queries) of
' the SQLite database behind its ADODB stand-in connection (stubs/Adodb.vb).
Imports System.Runtime.InteropServices

Namespace Global.ADOX
    <ComVisible(True), ProgId("ADOX.Catalog")>
    Public Class Catalog
        Public ActiveConnection As ADODB.Connection

        Public ReadOnly Property Tables As List(Of Table)
            Get
                Dim list As New List(Of Table), rs = ActiveConnection.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
                While Not rs.EOF
                    list.Add(New Table With {.Name = rs.Fields("TABLE_NAME").Value})
                    rs.MoveNext()
                End While
                Return list
            End Get
        End Property
    End Class

    Public Class Table
        Public Name As String
    End Class
End Namespace
