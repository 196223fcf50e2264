' Stand-in for the Jet/ACE SQL engine that the ADODB and System.Data.OleDb stand-ins (stubs/) reach:
' it opens the SQLite file that an ACE connection string names, translates the Jet SQL the library
' writes into SQLite's dialect, registers with Mono.Data.Sqlite the Jet functions that SQLite lacks, and
' makes the tax accounts' crosstab views (*_taxac), one column per tax account, as Access's crosstab did.
' Dates are stored as text 'yyyy-MM-dd HH:mm:ss' and Yes/No values as -1/0, as the schema expects.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend NotInheritable Class JetSql
    Private Shared registered As Boolean
    Private Shared ReadOnly Pool As New Dictionary(Of String, SqliteConnection)
    Private Shared ReadOnly IsoDate As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")
    Private Shared ReadOnly SelectNext As New Regex("\G\s*select\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly TaxAc As New Regex("\b(sale|tout|credit|pur|tin|debit)_taxac\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly DateText As New Regex("^\s*\d{1,4}[-/.]\d{1,2}[-/.]\d{1,4}(\s+\d{1,2}:\d\d(:\d\d)?(\s*[AP]M)?)?\s*$", RegexOptions.IgnoreCase)

    ' Opens the database file named by "Data Source=" (the ACE provider fails when it is missing).
    ' One SQLite connection serves every open of a file, as OLE DB pools its sessions: the library
    ' opens thousands of connections and leaves many unclosed, and each SQLite open binds the Jet
    ' functions anew (under Mono that many bindings crashed the runtime). They close as the
    ' program ends.
    Friend Shared Function OpenDb(connectionString As String) As SqliteConnection
        If Not registered Then
            For Each t In GetType(JetSql).Assembly.GetTypes()
                If t.IsSubclassOf(GetType(SqliteFunction)) Then SqliteFunction.RegisterFunction(t)
            Next
            registered = True
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Pool.Values.ToList().ForEach(Sub(c) c.Close())
        End If
        Dim m = Regex.Match(If(connectionString, ""), "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
        Dim file = m.Groups(1).Value.Trim()
        If file <> "" Then file = OnDisk(IO.Path.GetFullPath(file))
        If Not m.Success OrElse Not IO.File.Exists(file) Then Throw New InvalidOperationException("Could not find file '" & file & "'.")
        If Not Pool.ContainsKey(file) Then
            Pool(file) = New SqliteConnection("Data Source=" & file & ";Version=3")
            Pool(file).Open()
        End If
        Return Pool(file)
    End Function

    ' The file's path with each part spelt as on the disk, as Windows finds a file whatever the
    ' case of its path (SQLite's own open, which MONO_IOMAP does not reach, would miss it).
    Private Shared Function OnDisk(file As String) As String
        Dim path = IO.Path.GetPathRoot(file)
        For Each part In file.Substring(path.Length).Split({"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim entries = If(IO.Directory.Exists(path), IO.Directory.GetFileSystemEntries(path).Select(Function(e) IO.Path.GetFileName(e)).ToList(), New List(Of String))
            path = IO.Path.Combine(path, If(If(entries.FirstOrDefault(Function(e) e = part), entries.FirstOrDefault(Function(e) String.Equals(e, part, StringComparison.OrdinalIgnoreCase))), part))
        Next
        Return path
    End Function

    ' Access's crosstab queries sale_taxac ... debit_taxac, made anew as views when the tax
    ' accounts have changed: the line keys of taxac_line (src/schema.sql) and one column per tax
    ' account, named as the code reads it, with the line's tax on that account's tax plan rows.
    Private Shared Sub TaxAcViews(db As SqliteConnection)
        Dim cols As New StringBuilder()
        Using r = New SqliteCommand("select pcode, pname from party where accounttype = 20 order by pcode", db).ExecuteReader()
            While r.Read()
                Dim pcode = CLng(Val(r.GetValue(0).ToString())), name = pcode & "_" & r.GetValue(1).ToString().Replace(".", "@").Replace(" ", "")
                cols.Append(", SUM(CASE WHEN t.account = " & pcode & " THEN l.net * t.[percent] / 100 END) AS """ & name.Replace("""", """""") & """")
            End While
        End Using
        For Each src In {"sale", "tout", "credit", "pur", "tin", "debit"}
            Dim view = "CREATE VIEW " & src & "_taxac AS SELECT l.invno, l.pno1, l.batchno, l.prodpos" & cols.ToString() & " FROM taxac_line l LEFT JOIN taxplan t ON t.taxname = l.plan AND t.applicablefor = l.side WHERE l.src = '" & src & "' GROUP BY l.invno, l.pno1, l.batchno, l.prodpos"
            Dim have = New SqliteCommand("select sql from sqlite_master where name = ?", db)
            have.Parameters.Add(New SqliteParameter With {.Value = src & "_taxac"})
            If CStr(have.ExecuteScalar()) <> view Then Call New SqliteCommand("DROP VIEW IF EXISTS " & src & "_taxac; " & view, db).ExecuteNonQuery()
        Next
    End Sub

    ' Makes a command for Jet SQL, binding the values to its '?' placeholders by position.
    Friend Shared Function NewCommand(db As SqliteConnection, sql As String, values As IEnumerable) As SqliteCommand
        If TaxAc.IsMatch(sql) Then TaxAcViews(db)
        Dim cmd = db.CreateCommand()
        cmd.CommandText = DateTexts(db, Translate(sql))
        If values IsNot Nothing Then
            For Each v In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = ToDb(v)})
            Next
        End If
        Return cmd
    End Function

    ' Jet turns text written to a date column (INSERT ... VALUES, UPDATE ... SET) into a date, read
    ' as the culture reads it; here it becomes the stored 'yyyy-MM-dd HH:mm:ss' text.
    Private Shared Function DateTexts(db As SqliteConnection, sql As String) As String
        Dim m = Regex.Match(sql, "^\s*(insert\s+into|update)\s+\[?(\w+)\]?\s*(\((.*?)\)\s*values\s*\((.*)\)\s*$|set\s)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return sql
        Dim dates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using r = New SqliteCommand("pragma table_info([" & m.Groups(2).Value & "])", db).ExecuteReader()
            While r.Read()
                If CStr(r("type")).ToUpper() = "DATETIME" Then dates.Add(CStr(r("name")))
            End While
        End Using
        If dates.Count = 0 Then Return sql
        Dim asDate = Function(v As String) If(Regex.IsMatch(v, "^\s*'[^']+'\s*$") AndAlso IsDate(v.Trim().Trim("'"c)), "'" & CStr(ToDb(CDate(v.Trim().Trim("'"c)))) & "'", v)
        If Not m.Groups(4).Success Then
            Return Regex.Replace(sql, "(\[?(\w+)\]?\s*=\s*)('[^']*')", Function(a) a.Groups(1).Value & If(dates.Contains(a.Groups(2).Value), asDate(a.Groups(3).Value), a.Groups(3).Value))
        End If
        Dim cols = m.Groups(4).Value.Split(","c).Select(Function(c) c.Trim().Trim("["c, "]"c)).ToList(), values As New List(Of String), depth = 0, start = 0, text = m.Groups(5).Value, quoted = False
        For i = 0 To text.Length
            If i = text.Length OrElse (text(i) = ","c AndAlso depth = 0 AndAlso Not quoted) Then
                values.Add(text.Substring(start, i - start)) : start = i + 1
            ElseIf text(i) = "'"c Then
                quoted = Not quoted
            ElseIf Not quoted Then
                depth += If(text(i) = "("c, 1, If(text(i) = ")"c, -1, 0))
            End If
        Next
        If values.Count <> cols.Count Then Return sql
        Return sql.Substring(0, m.Groups(5).Index) & String.Join(",", values.Select(Function(v, i) If(dates.Contains(cols(i)), asDate(v), v))) & sql.Substring(m.Groups(5).Index + m.Groups(5).Length)
    End Function

    ' A parameter's value: text shaped like a date is read as Jet reads a date literal.
    Friend Shared Function ParamValue(v As Object) As Object
        Return If(TypeOf v Is String AndAlso DateText.IsMatch(v), ParseDate(v), v)
    End Function

    ' A value as the database stores it: dates as text (VB's empty date as Access's zero date,
    ' 30/12/1899), True as -1, a whole Double as a whole number (so a text column gets "5" as in
    ' Access, not SQLite's "5.0").
    Friend Shared Function ToDb(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Date AndAlso CDate(v).Year = 1 Then v = New Date(1899, 12, 30).Add(CDate(v).TimeOfDay)
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), -1, 0)
        If (TypeOf v Is Double OrElse TypeOf v Is Single) AndAlso CDbl(v) = Math.Round(CDbl(v)) AndAlso Math.Abs(CDbl(v)) < 1.0E+15 Then Return CLng(v)
        Return v
    End Function

    ' A value as the recordset hands it out: date text as Date (text that is no date, which Access
    ' would not hold in a date column, as Null), Int64 as Integer where it fits.
    Friend Shared Function FromDb(r As SqliteDataReader, i As Integer) As Object
        Dim v As Object
        Try
            v = r.GetValue(i)
        Catch ex As FormatException
            Return If(IsDate(r.GetString(i)), CDate(r.GetString(i)), DBNull.Value)
        End Try
        If TypeOf v Is String AndAlso IsoDate.IsMatch(v) Then Return Date.ParseExact(v, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf v Is Long AndAlso Math.Abs(CLng(v)) <= Integer.MaxValue Then Return CInt(v)
        Return v
    End Function

    ' Reads a Jet date literal: month first unless the first number can't be a month, year first
    ' when it has four digits, two-digit years 30-99 in the 1900s; a time alone is on 30/12/1899.
    Friend Shared Function ParseDate(text As String) As Date
        Dim m = Regex.Match(text.Trim(), "^(?:(\d{1,4})[-/.](\d{1,2})[-/.](\d{1,4}))?\s*(?:(\d{1,2}):(\d\d)(?::(\d\d))?\s*([AP]M)?)?$", RegexOptions.IgnoreCase)
        If Not m.Success OrElse m.Length = 0 Then Throw New FormatException("Syntax error in date '" & text & "'.")
        Dim result As New Date(1899, 12, 30)
        If m.Groups(1).Success Then
            Dim a = CInt(m.Groups(1).Value), b = CInt(m.Groups(2).Value), c = CInt(m.Groups(3).Value)
            If m.Groups(1).Value.Length = 4 Then
                result = New Date(a, b, c)
            Else
                If c < 100 Then c += If(c < 30, 2000, 1900)
                If a > 12 OrElse b > Date.DaysInMonth(c, a) Then result = New Date(c, b, a) Else result = New Date(c, a, b)
            End If
        End If
        If m.Groups(4).Success Then
            Dim h = CInt(m.Groups(4).Value)
            If m.Groups(7).Success Then h = (h Mod 12) + If(m.Groups(7).Value.ToUpper() = "PM", 12, 0)
            result = result.AddHours(h).AddMinutes(CInt(m.Groups(5).Value)).AddSeconds(Val(m.Groups(6).Value))
        End If
        Return result
    End Function

    ' Jet SQL to SQLite: #dates#, & and string +, / (in Jet never a whole-number division),
    ' true/false, DELETE *, isnull( and left(, [table.column], Val(x) compared with a quoted
    ' number, a UNION's SELECTs in parentheses and its ORDER BY.
    Friend Shared Function Translate(sql As String) As String
        Dim sb As New StringBuilder(), i = 0, n = sql.Length
        Dim opened As New Stack(Of String)(), prev = "", prev2 = "", word = ""
        Dim levels As New Stack(Of Integer())({New Integer() {0, -1, -1, 0}}) ' per parenthesis: start, UNION, ORDER BY, start of the SELECT
        While i < n
            Dim c = sql(i), tok = c.ToString(), outText = tok
            If c = "'"c Then
                Dim j = i + 1
                While j < n AndAlso (sql(j) <> "'"c OrElse (j + 1 < n AndAlso sql(j + 1) = "'"c))
                    j += If(sql(j) = "'"c, 2, 1)
                End While
                outText = sql.Substring(i, Math.Min(j + 1, n) - i)
                Dim inner = outText.Trim("'"c)
                If prev = "=" AndAlso prev2 = ")val" AndAlso IsNumeric(inner) AndAlso CStr(Val(inner)) = inner Then outText = inner
                tok = "'" : i = j + 1
            ElseIf c = "#"c Then
                Dim j = sql.IndexOf("#"c, i + 1)
                outText = "'" & CStr(ToDb(ParseDate(sql.Substring(i + 1, j - i - 1)))) & "'"
                tok = "'" : i = j + 1
            ElseIf c = "["c Then
                Dim j = sql.IndexOf("]"c, i)
                outText = "[" & sql.Substring(i + 1, j - i - 1).Replace(".", "].[") & "]"
                tok = "name" : i = j + 1
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                Dim j = i
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c)
                    j += 1
                End While
                word = sql.Substring(i, j - i).ToLowerInvariant()
                outText = sql.Substring(i, j - i)
                If word = "true" Then outText = "-1"
                If word = "false" Then outText = "0"
                If (word = "isnull" OrElse word = "left") AndAlso NextChar(sql, j) = "("c Then outText = "jet_" & word
                If word = "delete" AndAlso NextChar(sql, j) = "*"c Then j = sql.IndexOf("*"c, j) + 1
                Dim level = levels.Peek()
                If word = "union" AndAlso level(2) > level(3) Then SortPart(sb, level)
                If word = "union" AndAlso level(1) < 0 Then level(1) = sb.Length
                If word = "order" Then level(2) = sb.Length
                If word = "union" OrElse (word = "all" AndAlso prev = "union") Then level(3) = sb.Length + outText.Length
                tok = word : i = j
            ElseIf c = "<"c OrElse c = ">"c OrElse c = "="c Then
                Dim j = i + 1
                If j < n AndAlso (sql(j) = "="c OrElse sql(j) = ">"c) AndAlso c <> "="c Then j += 1
                outText = sql.Substring(i, j - i) : tok = "=" : i = j
            Else
                If c = "&"c Then outText = "||"
                If c = "/"c Then outText = "*1.0/"
                If c = "+"c AndAlso (prev = "'" OrElse NextChar(sql, i + 1) = "'"c) Then outText = "||"
                ' Jet takes a SELECT of a UNION in parentheses; SQLite only takes it bare.
                Dim bare = c = "("c AndAlso (prev = "" OrElse prev = "union" OrElse prev = "all") AndAlso SelectNext.IsMatch(sql, i + 1)
                If c = "("c Then opened.Push(If(bare, "(", If(prev = word, word, "")))
                If c = ")"c Then tok = ")" & If(opened.Count > 0, opened.Pop(), "")
                If bare OrElse tok = ")(" Then outText = ""
                If c = "("c Then levels.Push({sb.Length + outText.Length, -1, -1, sb.Length + outText.Length})
                If c = ")"c AndAlso levels.Count > 1 Then SortUnion(sb, levels.Pop())
                i += 1
            End If
            sb.Append(outText)
            If Not Char.IsWhiteSpace(c) Then prev2 = prev : prev = tok
        End While
        SortUnion(sb, levels.Pop())
        Return sb.ToString()
    End Function

    ' A SELECT sorted before the UNION that follows it becomes a sorted subquery, which SQLite takes.
    Private Shared Sub SortPart(sb As StringBuilder, level As Integer())
        Dim part = sb.ToString(level(3), sb.Length - level(3))
        sb.Length = level(3)
        sb.Append(" select * from (" & part & ") ")
        level(2) = -1
    End Sub

    ' The first character at or after j that is not a space.
    Private Shared Function NextChar(sql As String, j As Integer) As Char
        While j < sql.Length AndAlso Char.IsWhiteSpace(sql(j))
            j += 1
        End While
        Return If(j < sql.Length, sql(j), " "c)
    End Function

    ' Jet sorts a UNION by the names of its first SELECT's columns, also where no alias is given
    ' (money.mdate) or the table is named (order by sale.invno); SQLite matches only aliases and
    ' the same expression, so such a name becomes the position of its column (with a *, the bare
    ' name).
    Private Shared Sub SortUnion(sb As StringBuilder, level As Integer())
        If level(1) < 0 OrElse level(2) < level(1) Then Return
        Dim body = sb.ToString(level(0), level(1) - level(0)), order = sb.ToString(level(2), sb.Length - level(2)), m = Masked(body)
        Dim s = Regex.Match(m, "^\s*select\s+(distinct\s+)?", RegexOptions.IgnoreCase), f = Regex.Match(m, "\bfrom\b", RegexOptions.IgnoreCase)
        Dim o = Regex.Match(order, "^order\s+by\s", RegexOptions.IgnoreCase)
        If Not (s.Success AndAlso f.Success AndAlso o.Success) Then Return
        Dim names = Parts(body, m, s.Length, f.Index).Select(Function(c) If(c.Trim().EndsWith("*"), "*", Regex.Match(c, "(?:\bas\s+|^\s*(?:\[?\w+\]?\.)*)\[?(\w+)\]?\s*$", RegexOptions.IgnoreCase).Groups(1).Value.ToLowerInvariant())).ToList()
        Dim terms = Parts(order, Masked(order), o.Length, order.Length).Select(
            Function(t)
                If names.Contains("*") Then Return Regex.Replace(t, "\[?\w+\]?\.(?=\[?\w)", "")
                Dim a = Regex.Match(t, "^\s*(?:\[?\w+\]?\.)*\[?(\w+)\]?(\s+(asc|desc))?\s*$", RegexOptions.IgnoreCase)
                Dim k = If(a.Success, names.IndexOf(a.Groups(1).Value.ToLowerInvariant()), -1)
                Return If(k < 0, t, " " & (k + 1) & a.Groups(2).Value)
            End Function)
        sb.Length = level(2)
        sb.Append(o.Value & String.Join(",", terms))
    End Sub

    ' sql with quoted text, [names] and what stands inside brackets blanked out (the outermost
    ' brackets stay), so that the keywords and commas left are those of the statement itself.
    Private Shared Function Masked(sql As String) As String
        Dim sb As New StringBuilder(sql), depth = 0, quote = False, name = False
        For i = 0 To sql.Length - 1
            Dim c = sql(i), was = depth
            If name Then
                name = c <> "]"c
            ElseIf c = "'"c Then
                quote = Not quote
            ElseIf c = "["c AndAlso Not quote Then
                name = True
            ElseIf Not quote Then
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If was = 0 OrElse depth = 0 Then Continue For
            End If
            sb(i) = "_"c
        Next
        Return sb.ToString()
    End Function

    ' The parts of sql from start to upto, split at the commas that masked keeps.
    Private Shared Function Parts(sql As String, masked As String, start As Integer, upto As Integer) As List(Of String)
        Dim list As New List(Of String)
        For i = start To upto
            If i = upto OrElse masked(i) = ","c Then list.Add(sql.Substring(start, i - start)) : start = i + 1
        Next
        Return list
    End Function

    ' A function argument as Jet sees it: date text becomes a Date.
    Friend Shared Function Arg(v As Object) As Object
        If TypeOf v Is String AndAlso IsoDate.IsMatch(v) Then Return Date.ParseExact(v, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Return v
    End Function

    Friend Shared Function AsDate(v As Object) As Date
        v = Arg(v)
        If TypeOf v Is Date Then Return v
        If TypeOf v Is String Then Return CDate(v)
        Return Date.FromOADate(CDbl(v))
    End Function

    Friend Shared Function Calc(name As String, a As Object()) As Object
        If name = "jet_isnull" Then Return If(IsDBNull(a(0)), -1, 0)
        If name = "iif" Then Return If(Not IsDBNull(a(0)) AndAlso Val(a(0)) <> 0, a(1), DBNull.Value)
        If IsDBNull(a(0)) Then Return DBNull.Value
        Dim x = Arg(a(0))
        Select Case name
            Case "val" : Return Val(CStr(x))
            Case "ucase" : Return UCase(CStr(x))
            Case "str" : Return Str(Val(CStr(x)))
            Case "cstr" : Return CStr(x)
            Case "len" : Return Len(CStr(x))
            Case "int" : Return Math.Floor(CDbl(x))
            Case "mid" : Return If(a.Length = 2, Mid(CStr(x), CInt(a(1))), Mid(CStr(x), CInt(a(1)), CInt(a(2))))
            Case "jet_left" : Return Left(CStr(x), CInt(Val(a(1))))
            Case "cdate" : Return ToDb(AsDate(x))
            Case "month" : Return AsDate(x).Month
            Case "year" : Return AsDate(x).Year
            Case "format"
                If TypeOf x Is Date Then Return CDate(x).ToString(CStr(a(1)).Replace("m", "M").Replace("Y", "y").Replace("D", "d"), CultureInfo.InvariantCulture)
                If TypeOf x Is String Then Return x
                Return CDbl(x).ToString(CStr(a(1)), CultureInfo.InvariantCulture)
        End Select
        Throw New NotSupportedException(name)
    End Function
End Class

' The Jet functions, one class a name and number of arguments as Mono.Data.Sqlite registers them.
Friend Class JetFunction
    Inherits SqliteFunction
    Private ReadOnly name As String = CType(Attribute.GetCustomAttribute(Me.GetType(), GetType(SqliteFunctionAttribute)), SqliteFunctionAttribute).Name

    Public Overrides Function Invoke(args() As Object) As Object
        Return JetSql.Calc(name, args)
    End Function

    ' First and Last: the value of the first or last row of the group.
    Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
        If contextData Is Nothing OrElse name = "last" Then contextData = New Object() {args(0)}
    End Sub

    Public Overrides Function Final(contextData As Object) As Object
        Return If(contextData Is Nothing, DBNull.Value, CType(contextData, Object())(0))
    End Function
End Class

<SqliteFunction(Name:="val", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetVal : Inherits JetFunction : End Class
<SqliteFunction(Name:="ucase", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetUCase : Inherits JetFunction : End Class
<SqliteFunction(Name:="str", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetStr : Inherits JetFunction : End Class
<SqliteFunction(Name:="cstr", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetCStr : Inherits JetFunction : End Class
<SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetLen : Inherits JetFunction : End Class
<SqliteFunction(Name:="int", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetInt : Inherits JetFunction : End Class
<SqliteFunction(Name:="mid", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class JetMid2 : Inherits JetFunction : End Class
<SqliteFunction(Name:="mid", Arguments:=3, FuncType:=FunctionType.Scalar)> Friend Class JetMid3 : Inherits JetFunction : End Class
<SqliteFunction(Name:="jet_left", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class JetLeft : Inherits JetFunction : End Class
<SqliteFunction(Name:="jet_isnull", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetIsNull : Inherits JetFunction : End Class
<SqliteFunction(Name:="iif", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class JetIIf2 : Inherits JetFunction : End Class
<SqliteFunction(Name:="cdate", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetCDate : Inherits JetFunction : End Class
<SqliteFunction(Name:="month", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetMonth : Inherits JetFunction : End Class
<SqliteFunction(Name:="year", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetYear : Inherits JetFunction : End Class
<SqliteFunction(Name:="format", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class JetFormat : Inherits JetFunction : End Class
<SqliteFunction(Name:="first", Arguments:=1, FuncType:=FunctionType.Aggregate)> Friend Class JetFirst : Inherits JetFunction : End Class
<SqliteFunction(Name:="last", Arguments:=1, FuncType:=FunctionType.Aggregate)> Friend Class JetLast : Inherits JetFunction : End Class
