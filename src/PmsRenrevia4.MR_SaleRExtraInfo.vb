' Looks up product names for a document's detail lines and checks whether a table exists in a
' database. Each function opens its own connection from the connection string it is passed. Errors
' jump through On Error to a closing label, so callers get Nothing or False back instead of an
' exception. Table names are matched case-insensitively.
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    Public Function MR_SaleRExtraInfo(ByVal ptype As Integer, ByVal invno As String, ByVal constring As String, ByVal QueryType As Integer) As Object

   
        On Error GoTo 1
        Dim clsErr As New clsPmsErrorLog(General1.MyServerPath, General1.constringCloud)
       
        Dim rsx As New ADODB.Recordset
        Dim rt As String = ""
        Dim rt1 As String = ""
        ' QueryType selects the detail table: 1 is sales, 2 is transfers out and 3 is credits,
        ' which are keyed by creditno. Any other value leaves the query empty, so the fill fails
        ' and Nothing is returned.
        If QueryType = 1 Then rt1 = "select product.pname from saledetail left join product on saledetail.pno1=product.pno1 where saledetail.invno=?"
        If QueryType = 2 Then rt1 = "select product.pname from transferoutdetail   left join product on transferoutdetail.pno1=product.pno1 where transferoutdetail.invno=?"
        If QueryType = 3 Then rt1 = "select product.pname from creditdetail   left join product on creditdetail.pno1=product.pno1 where creditdetail.creditno=?"
        rt = ""
        Dim dt1 As New DataTable()
        Using da = New OleDbDataAdapter(rt1, New OleDb.OleDbConnection(constring.ToString))
            ' OleDb binds parameters by position to the single ?, not by name, and a Nothing invno
            ' is sent as an empty string.
            da.SelectCommand.Parameters.AddWithValue("@invno", If(invno, ""))
            da.Fill(dt1)
            ' Names are joined in row order. Rows "Tea" and "Milk" give "Tea,Milk", no rows give
            ' "", and a line without a matching product adds an empty item.
            MR_SaleRExtraInfo = String.Join(",", dt1.Rows.Cast(Of Object).Select(Function(row) row("pname")).ToArray())
        End Using
        rt = MR_SaleRExtraInfo.ToString
        dt1.Dispose()


        Exit Function
1:
    End Function

    Private Function MR_CheckTable(ByRef tblName As String, ByRef constring As String, Optional ByRef ClearIfTableFound As Boolean = True) As Boolean
    
        On Error GoTo 1
        Dim clsErr As New clsPmsErrorLog(General1.MyServerPath, General1.constringCloud)
      
        Dim cat, conn, tbl As Object
        Dim rt As Boolean = False
        cat = CreateObject("ADOX.Catalog")
        conn = CreateObject("ADODB.Connection")
        conn.Open(constring)
        cat.activeconnection = conn
        ' Returns True on the first name match; otherwise the function's default False stands.
        For Each tbl In cat.tables
            If VB.LCase(tbl.Name) = VB.LCase(tblName) Then
                MR_CheckTable = True
                Exit For
            End If
        Next
        conn.Close()
        cat = Nothing
        conn = Nothing
        Exit Function
1:
    End Function

    Public Function MR_CheckTableExistance(ByVal tblName As String, ByVal constring As String) As Boolean
   
        On Error GoTo 1
        Dim clsErr As New clsPmsErrorLog(General1.MyServerPath, General1.constringCloud)
       
        Dim myCon As ADODB.Connection = New ADODB.Connection
        Dim rtable As New ADODB.Recordset
        myCon.ConnectionString = constring
        myCon.Open()
        ' An empty name counts as found without reading the schema.
        If tblName = "" Then
            myCon.Close()
            Return True
        End If
        ' Every TABLE_NAME in this rowset is compared, whatever its TABLE_TYPE.
        rtable = myCon.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
        While rtable.EOF = False
            If VB.LCase(rtable.Fields("TABLE_NAME").Value) = VB.LCase(tblName) Then
                rtable.Close()
                myCon.Close()
                Return True
            End If
            rtable.MoveNext()
        End While
        rtable.Close()
        myCon.Close()
        ' Reaching here means no match, so the default False is returned.
        Exit Function
1:
        MR_CheckTableExistance = False
        ' Closes only what is still open, since the failure may have come before or after either
        ' object opened.
        If rtable IsNot Nothing AndAlso rtable.State <> ADODB.ObjectStateEnum.adStateClosed Then rtable.Close()
        If myCon IsNot Nothing AndAlso myCon.State <> ADODB.ObjectStateEnum.adStateClosed Then myCon.Close()
    End Function

End Class
