' Stand-in for System.Data.OleDb with the ACE (Access) provider, which Mono lacks: the connection,
' command, data adapter and command builder as the library calls them, handing the SQL on to SQLite
' through Mono.Data.Sqlite (stubs/JetSql.vb translates the Jet dialect). A connection string that
' names no database file, such as the SQL Server one, fails on Open as it would without that server.
Imports Mono.Data.Sqlite
Imports PmsRenreviaNet

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Public Property ConnectionString As String
        Friend Db As SqliteConnection

        Public Sub New(Optional connectionString As String = "")
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Db Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            If Db IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Db = JetSql.OpenDb(ConnectionString)
        End Sub

        Public Sub Close()
            Db = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        Public Function AddWithValue(parameterName As String, value As Object) As Object
            Add(value)
            Return value
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(Optional cmdText As String = "", Optional connection As OleDbConnection = Nothing)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        ' Runs the statement on the open connection; returns the number of rows it changed.
        Public Function ExecuteNonQuery() As Integer
            If Connection.Db Is Nothing Then Throw New InvalidOperationException("ExecuteNonQuery requires an open and available Connection.")
            Return JetSql.NewCommand(Connection.Db, CommandText, Parameters.Select(Function(v) JetSql.ParamValue(v))).ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Public Property SelectCommand As OleDbCommand
        Friend Builder As OleDbCommandBuilder

        Public Sub New(Optional selectCommand As OleDbCommand = Nothing)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(selectCommandText As String, selectConnectionString As String)
            Me.New(selectCommandText, New OleDbConnection(selectConnectionString))
        End Sub

        ' Opens the connection for the call when it is closed, as a data adapter does.
        Private Function WithConnection(Of T)(work As Func(Of SqliteConnection, T)) As T
            Dim conn = SelectCommand.Connection, wasClosed = conn.Db Is Nothing
            If wasClosed Then conn.Open()
            Try
                Return work(conn.Db)
            Finally
                If wasClosed Then conn.Close()
            End Try
        End Function

        ' Adds the rows of the select to the table, adding its columns typed as the database
        ' declares them (or as the first value found for a computed column).
        Public Function Fill(dataTable As DataTable) As Integer
            Return WithConnection(
                Function(db)
                    Using r = JetSql.NewCommand(db, SelectCommand.CommandText, SelectCommand.Parameters.Select(Function(v) JetSql.ParamValue(v))).ExecuteReader()
                        Dim rows As New List(Of Object())
                        While r.Read()
                            rows.Add(Enumerable.Range(0, r.FieldCount).Select(Function(i) JetSql.FromDb(r, i)).ToArray())
                        End While
                        For i = 0 To r.FieldCount - 1
                            If dataTable.Columns.Contains(r.GetName(i)) Then Continue For
                            Dim col = i, found = rows.Select(Function(x) x(col)).FirstOrDefault(Function(v) Not IsDBNull(v))
                            Dim type = r.GetFieldType(i)
                            If r.GetDataTypeName(i) = "" Then type = If(found Is Nothing, GetType(String), found.GetType())
                            If type Is GetType(Long) Then type = GetType(Integer)
                            If type Is GetType(Integer) AndAlso rows.Any(Function(x) TypeOf x(col) Is Double) Then type = GetType(Double)
                            dataTable.Columns.Add(r.GetName(i), type)
                        Next
                        For Each row In rows
                            Dim added = dataTable.NewRow()
                            For i = 0 To r.FieldCount - 1
                                added(r.GetName(i)) = row(i)
                            Next
                            dataTable.Rows.Add(added)
                        Next
                        dataTable.AcceptChanges()
                        Return rows.Count
                    End Using
                End Function)
        End Function

        ' Inserts the rows added to the table into the table of the select (through the command
        ' builder); other changes are not made by the library.
        Public Function Update(dataTable As DataTable) As Integer
            If Builder Is Nothing Then Throw New InvalidOperationException("Update requires a valid InsertCommand when passed DataRow collection with new rows.")
            Dim table = Text.RegularExpressions.Regex.Match(SelectCommand.CommandText, "\bfrom\s+\[?(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            Dim added = dataTable.Rows.Cast(Of DataRow)().Where(Function(x) x.RowState = DataRowState.Added).ToList()
            Dim cols = dataTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToList()
            Dim sql = "insert into " & table & " ([" & String.Join("],[", cols) & "]) values (" & String.Join(",", cols.Select(Function(c) "?")) & ")"
            Return WithConnection(
                Function(db)
                    For Each row In added
                        JetSql.NewCommand(db, sql, row.ItemArray).ExecuteNonQuery()
                        row.AcceptChanges()
                    Next
                    Return added.Count
                End Function)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Public Sub New(adapter As OleDbDataAdapter)
            adapter.Builder = Me
        End Sub
    End Class
End Namespace
