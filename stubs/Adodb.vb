' Stand-in for the ADODB COM library (ActiveX Data Objects 2.x): Connection, Recordset, Command and
' the enum constants as the library calls them. It hands the SQL on to SQLite through
' Mono.Data.Sqlite (stubs/JetSql.vb translates the Jet dialect); a Recordset is a static copy of
' the rows in memory, and AddNew/Update write back to the one table its SELECT reads.
' The enums are classes of constants: an Enum imported with "Imports ADODB.CursorTypeEnum" would
' hide VB's Format behind [Enum].Format.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports PmsRenreviaNet

Namespace Global.ADODB
    Public Class CursorTypeEnum
        Public Const adOpenDynamic As Integer = 2, adOpenStatic As Integer = 3
    End Class
    Public Class LockTypeEnum
        Public Const adLockUnspecified As Integer = -1, adLockReadOnly As Integer = 1, adLockPessimistic As Integer = 2, adLockOptimistic As Integer = 3
    End Class
    Public Class ObjectStateEnum
        Public Const adStateClosed As Integer = 0, adStateOpen As Integer = 1
    End Class
    Public Class FilterGroupEnum
        Public Const adFilterNone As Integer = 0
    End Class
    Public Class DataTypeEnum
        Public Const adDouble As Integer = 5, adDate As Integer = 7, adVarChar As Integer = 200, adVarWChar As Integer = 202
    End Class
    Public Class ParameterDirectionEnum
        Public Const adParamInput As Integer = 1
    End Class
    Public Class CommandTypeEnum
        Public Const adCmdText As Integer = 1
    End Class
    Public Class AffectEnum
        Public Const adAffectCurrent As Integer = 1
    End Class
    Public Class SchemaEnum
        Public Const adSchemaTables As Integer = 20
    End Class
    ''' <summary>
    ''' This class and the three after LOCK_TYPE are empty here, while ADO defines constants in
    ''' CursorOptionEnum, EventReasonEnum, EventStatusEnum and ParameterAttributesEnum.
    ''' </summary>
    Public Class CursorOptionEnum
    End Class
    Public Class LOCK_TYPE
    End Class
    Public Class EventReasonEnum
    End Class
    Public Class EventStatusEnum
    End Class
    Public Class ParameterAttributesEnum
    End Class

    <ComVisible(True), ProgId("ADODB.Connection")>
    Public Class Connection
        Public ConnectionString As String = ""
        Friend Db As SqliteConnection

        Public ReadOnly Property State As Integer
            Get
                Return If(Db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
            If Db IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            ' UserID, Password and Options are ignored, and only the connection string reaches
            ' JetSql.OpenDb, whereas ADO hands the credentials to the provider.
            Db = JetSql.OpenDb(Me.ConnectionString)
        End Sub

        Public Sub Close()
            If Db Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Db = Nothing
        End Sub

        Public Sub Execute(CommandText As String)
            ' ADO's Execute returns a Recordset, but this one returns nothing, so rows can be read
            ' only through Recordset.Open.
            JetSql.NewCommand(Db, CommandText, Nothing).ExecuteNonQuery()
        End Sub

        Public Function OpenSchema(Schema As Integer) As Recordset
            Dim rs As New Recordset
            ' The Schema argument is ignored, and every call lists tables and views with only
            ' TABLE_NAME and TABLE_TYPE, where ADO's adSchemaTables rowset carries more columns.
            rs.Open("select name as TABLE_NAME, upper(type) as TABLE_TYPE from sqlite_master where type in ('table','view')", Me)
            Return rs
        End Function
    End Class

    Public Class Parameter
        Public Name As String, Type As Integer, Value As Object
    End Class

    Public Class Parameters
        Inherits List(Of Parameter)

        Public Sub Append(p As Parameter)
            Add(p)
        End Sub
    End Class

    Public Class Command
        Public ActiveConnection As Connection, CommandText As String, CommandType As Integer
        Public ReadOnly Parameters As New Parameters

        Public Function CreateParameter(Optional Name As String = "", Optional Type As Integer = 0, Optional Direction As Integer = ParameterDirectionEnum.adParamInput, Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Value = Value}
        End Function
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset, index As Integer

        Friend Sub New(rs As Recordset, index As Integer)
            Me.rs = rs : Me.index = index
        End Sub

        Public Property Value As Object
            Get
                Return rs.Row()(index)
            End Get
            Set(v As Object)
                rs.Edit(index, v)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function

        ' A field used with no .Value (rs!rate * rs!quantity, cdt1 = rs!yearfrom) stands for its value.
        Public Shared Widening Operator CType(f As Field) As Double
            Return f.Value
        End Operator
        Public Shared Widening Operator CType(f As Field) As Single
            Return f.Value
        End Operator
        Public Shared Widening Operator CType(f As Field) As String
            Return f.Value
        End Operator
        Public Shared Widening Operator CType(f As Field) As Date
            Return f.Value
        End Operator
        Public Shared Operator *(a As Field, b As Field) As Object
            Return CompilerServices.Operators.MultiplyObject(a.Value, b.Value)
        End Operator
        Public Shared Operator *(a As Object, b As Field) As Object
            Return CompilerServices.Operators.MultiplyObject(a, b.Value)
        End Operator
        Public Shared Operator /(a As Object, b As Field) As Object
            Return CompilerServices.Operators.DivideObject(a, b.Value)
        End Operator
        Public Shared Operator -(a As Field, b As Field) As Object
            Return CompilerServices.Operators.SubtractObject(a.Value, b.Value)
        End Operator
        Public Shared Operator +(a As Field, b As Field) As Object
            Return CompilerServices.Operators.AddObject(a.Value, b.Value)
        End Operator
        Public Shared Operator +(a As Field, b As Object) As Object
            Return CompilerServices.Operators.AddObject(a.Value, b)
        End Operator
    End Class

    Public Class Fields
        Private ReadOnly rs As Recordset

        Friend Sub New(rs As Recordset)
            Me.rs = rs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return rs.Names.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return New Field(rs, If(TypeOf Index Is String, rs.ColumnIndex(Index), CInt(Index)))
            End Get
        End Property
    End Class

    Public Class Recordset
        Friend Names As String(), DateColumn As Boolean(), Rows As List(Of Object()), Table As String, Conn As Connection
        Private view As New List(Of Object()), pos As Integer, edited As Object(), isNew As Boolean
        Public Index As String

        Public ReadOnly Property State As Integer
            Get
                Return If(Rows Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Friend Function ColumnIndex(name As String) As Integer
            Dim i = Array.FindIndex(Names, Function(x) String.Equals(x, name.Trim(), StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            Return i
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        ' Source is Jet SQL or a Command whose '?' take its Parameters by position. A statement
        ' that returns no rows (DELETE) runs and leaves the recordset closed. With a lock type that
        ' allows edits, the rowid of the one table read is kept for Update.
        Public Sub Open(Source As Object, Optional ActiveConnection As Object = Nothing, Optional CursorType As Integer = -1, Optional LockType As Integer = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
            If Rows IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            Dim sql As String = If(TypeOf Source Is Command, Source.CommandText, CStr(Source)), values As IEnumerable = Nothing
            If TypeOf Source Is Command Then
                ActiveConnection = Source.ActiveConnection
                ' Only each parameter's Value is bound, by position. Its Name and Type, its
                ' Direction and Size (dropped by CreateParameter) and the Command's CommandType
                ' play no part.
                values = CType(Source, Command).Parameters.Select(Function(p) JetSql.ParamValue(p.Value))
            End If
            Conn = ActiveConnection
            If Not Regex.IsMatch(sql, "^[\s(]*select\b", RegexOptions.IgnoreCase) Then
                JetSql.NewCommand(Conn.Db, sql, values).ExecuteNonQuery()
                Return
            End If
            Dim m = Regex.Match(sql, "^\s*select\s(.*?)\bfrom\s+\[?(\w+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Table = Nothing
            ' Edits are allowed only with adLockPessimistic or adLockOptimistic on a single-table
            ' SELECT without UNION or DISTINCT. Unlike ADO, pessimistic mode takes no lock.
            If LockType >= LockTypeEnum.adLockPessimistic AndAlso m.Success AndAlso Not Regex.IsMatch(sql, "\bunion\b|^\s*select\s+distinct\b", RegexOptions.IgnoreCase) AndAlso
                    CInt(JetSql.NewCommand(Conn.Db, "select count(*) from sqlite_master where type='table' and name=? collate nocase", {m.Groups(2).Value}).ExecuteScalar()) > 0 Then
                Table = m.Groups(2).Value
                sql = "select " & Table & ".rowid, " & sql.Substring(m.Groups(1).Index)
            End If
            Dim skip = If(Table Is Nothing, 0, 1), loaded As New List(Of Object())
            Using r = JetSql.NewCommand(Conn.Db, sql, values).ExecuteReader()
                Names = Enumerable.Range(skip, r.FieldCount - skip).Select(Function(i) r.GetName(i)).ToArray()
                DateColumn = Enumerable.Range(skip, r.FieldCount - skip).Select(Function(i) r.GetDataTypeName(i).ToUpper() = "DATETIME").ToArray()
                While r.Read()
                    Dim row(Names.Length) As Object
                    For i = skip To r.FieldCount - 1
                        row(i - skip) = JetSql.FromDb(r, i)
                    Next
                    If skip = 1 Then row(Names.Length) = r.GetInt64(0)
                    loaded.Add(row)
                End While
            End Using
            Rows = loaded
            view = New List(Of Object())(Rows)
            pos = 0
        End Sub

        Public Sub Close()
            If Rows Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Rows = Nothing
            view.Clear()
            edited = Nothing
        End Sub

        Public Function Clone(Optional LockType As Integer = LockTypeEnum.adLockUnspecified) As Recordset
            ' LockType is ignored, so adLockReadOnly does not make a read-only clone as it does in
            ' ADO. The clone starts with every row in view, whatever this recordset's Filter is.
            Return New Recordset With {.Names = Names, .DateColumn = DateColumn, .Rows = Rows, .Table = Table, .Conn = Conn, .view = New List(Of Object())(Rows)}
        End Function

        Public ReadOnly Property RecordCount As Integer
            Get
                Row(False)
                Return view.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Row(False)
                Return pos >= view.Count
            End Get
        End Property

        Public ReadOnly Property AbsolutePosition As Integer
            Get
                Return If(EOF, -3, pos + 1)
            End Get
        End Property

        ' The current row; it fails as ADO does when the recordset is closed or past its end.
        Friend Function Row(Optional current As Boolean = True) As Object()
            If Rows Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            If current AndAlso (pos < 0 OrElse pos >= view.Count) Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return If(current, view(pos), Nothing)
        End Function

        ' Moving to the first or last row of an empty recordset fails, as in ADO.
        Public Sub MoveFirst()
            Update()
            pos = 0
            Row()
        End Sub

        Public Sub MoveNext()
            Row()
            Update()
            pos += 1
        End Sub

        Public Sub MoveLast()
            Update()
            pos = Math.Max(0, view.Count - 1)
            Row()
        End Sub

        ' Criteria "column op value [and ...]" over the recordset's own columns: numbers, 'text'
        ' (case ignored) or #date#; adFilterNone (0) shows every row again.
        Public WriteOnly Property Filter As Object
            Set(criteria As Object)
                ' Unlike ADO's, this Filter can only be set, not read back.
                Update()
                view = New List(Of Object())(Rows)
                pos = 0
                If TypeOf criteria IsNot String OrElse CStr(criteria).Trim() = "" Then Return
                ' Parts are split only on AND. OR is not recognised and its text falls into the
                ' value, and a LIKE part with no comparison operator finds no column and throws.
                For Each part In Regex.Split(CStr(criteria), "\s+and\s+(?=(?:[^']*'[^']*')*[^']*$)", RegexOptions.IgnoreCase)
                    Dim m = Regex.Match(part, "^\s*\[?(.+?)\]?\s*(<>|<=|>=|=|<|>)\s*(.*?)\s*$")
                    Dim col = ColumnIndex(m.Groups(1).Value), op = m.Groups(2).Value, text = m.Groups(3).Value
                    Dim want As Object = If(text.StartsWith("'"), text.Substring(1, text.Length - 2).Replace("''", "'"), If(text.StartsWith("#"), JetSql.ParseDate(text.Trim("#"c)), CObj(Val(text))))
                    view = view.Where(Function(r) Compare(r(col), op, want)).ToList()
                Next
            End Set
        End Property

        Private Shared Function Compare(have As Object, op As String, want As Object) As Boolean
            If IsDBNull(have) OrElse have Is Nothing Then Return False
            Dim c As Integer
            If TypeOf want Is Date Then
                c = Date.Compare(CDate(have), want)
            ElseIf TypeOf want Is String OrElse Not IsNumeric(have) Then
                c = String.Compare(CStr(have), CStr(want), StringComparison.OrdinalIgnoreCase)
            Else
                c = CDbl(have).CompareTo(CDbl(want))
            End If
            Select Case op
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case Else : Return c >= 0
            End Select
        End Function

        Public Sub AddNew()
            Update()
            If Table Is Nothing Then Throw New InvalidOperationException("Current Recordset does not support updating.")
            Dim r(Names.Length) As Object
            For i = 0 To Names.Length - 1
                r(i) = DBNull.Value
            Next
            Rows.Add(r)
            view.Add(r)
            pos = view.Count - 1
            edited = r
            isNew = True
        End Sub

        Friend Sub Edit(i As Integer, v As Object)
            Dim r = Row()
            If Table Is Nothing Then Throw New InvalidOperationException("Current Recordset does not support updating.")
            r(i) = If(v Is Nothing, DBNull.Value, v)
            If edited Is Nothing Then edited = r : isNew = False
        End Sub

        ' Writes the pending new or changed row to the table: INSERT, or UPDATE by its rowid.
        Public Sub Update()
            If edited Is Nothing Then Return
            Dim r = edited, cols = Enumerable.Range(0, Names.Length).Where(Function(i) Not isNew OrElse Not IsDBNull(r(i))).ToList()
            Dim values = cols.Select(Function(i) If(DateColumn(i) AndAlso TypeOf r(i) Is String, CDate(r(i)), r(i))).ToList()
            edited = Nothing
            Dim sql As String
            If isNew Then
                sql = "insert into " & Table & " ([" & String.Join("],[", cols.Select(Function(i) Names(i))) & "]) values (" & String.Join(",", cols.Select(Function(i) "?")) & ")"
            Else
                sql = "update " & Table & " set " & String.Join(",", cols.Select(Function(i) "[" & Names(i) & "]=?")) & " where rowid=?"
                values.Add(r(Names.Length))
            End If
            JetSql.NewCommand(Conn.Db, sql, values).ExecuteNonQuery()
            If isNew Then r(Names.Length) = New SqliteCommand("select last_insert_rowid()", Conn.Db).ExecuteScalar()
        End Sub

        Public Sub UpdateBatch(Optional AffectRecords As Integer = 3)
            ' AffectRecords is ignored. Each move already writes the row, so only a pending edit
            ' of the current row is left to write.
            Update()
        End Sub
    End Class
End Namespace
