Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Does the caller's part: opens the database named on the command line, makes the report form, and calls the
''' public function named on the command line, filling each parameter from its name and type as the caller does.
''' Usage: PmsRenreviaNet.Example.exe folder/pms17.accdb FunctionName [argument ...]   ("-" leaves an argument unset)
''' </summary>
Public Module Program

    ''' <summary>The caller's ACE connection string; the path is written with backslashes, as the library splits it on "\".</summary>
    Public Function ConnectionString(ByVal database As String) As String
        ' Forward slashes in the path become backslashes before it is joined into the connection
        ' string, so "data/pms17.accdb" is written as "data\pms17.accdb"; the provider and the
        ' other settings are fixed text.
        Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & database.Replace("/"c, "\"c) & ";Persist Security Info=False;Jet OLEDB:Database Password=test"
    End Function

    ''' <summary>The program's start: Module1.LoadMain with the work area (PMS_WAREA) at the database's folder; it opens pms17.accdb there.</summary>
    Public Sub LoadMain(ByVal database As String)
        ' The full folder of the database, with backslashes, is put into PMS_WAREA before
        ' Module1.LoadMain runs, so it is already in place when that call starts.
        Environment.SetEnvironmentVariable("PMS_WAREA", IO.Path.GetDirectoryName(IO.Path.GetFullPath(database)).Replace("/"c, "\"c))
        Module1.LoadMain()
    End Sub

    Public Sub Main(ByVal args() As String)
        ' The same culture is set as the default for new threads and for the current thread, so
        ' Convert.ChangeType in ParameterValue reads argument dates day-first and numbers with a
        ' decimal point.
        Dim culture As New CultureInfo("en-GB")
        CultureInfo.DefaultThreadCurrentCulture = culture
        Thread.CurrentThread.CurrentCulture = culture
        Application.EnableVisualStyles()
        ' At least a database path and a function name are needed; with fewer, only the usage line
        ' is printed.
        If args.Length < 2 Then
            Console.WriteLine("Usage: PmsRenreviaNet.Example.exe folder/pms17.accdb FunctionName [argument ...]")
            Return
        End If

        Dim constring As String = ConnectionString(IO.Path.GetFullPath(args(0)))
        LoadMain(args(0))
        Dim report As New PmsRenrevia4
        ' The shared dictionaries are made before any call because the _Main functions call Add
        ' and Clear on retval11 at once.
        report.retval11 = New ListDictionary
        report.crptdic = New ListDictionary
        Dim form As New ReportForm
        Dim method As MethodInfo = Nothing
        Dim target As Object = report
        ' PmsRenrevia4 is searched before Module1, so a name found in both runs the report's
        ' method; the match ignores case and the first method listed wins.
        For Each t As Type In {GetType(PmsRenrevia4), GetType(Module1)}
            method = t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).FirstOrDefault(Function(m) String.Equals(m.Name, args(1), StringComparison.OrdinalIgnoreCase))
            If method IsNot Nothing Then
                ' Shared members are invoked with no target; instance members run on the report
                ' object made above.
                If method.IsStatic Then target = Nothing
                Exit For
            End If
        Next
        If method Is Nothing Then
            Console.WriteLine("No public function " & args(1))
            Return
        End If

        ' The remaining arguments form a queue that ParameterValue consumes in parameter order;
        ' any left over are ignored.
        Dim given As New Queue(Of String)(args.Skip(2))
        Dim values As New List(Of Object)
        For Each p As ParameterInfo In method.GetParameters()
            values.Add(ParameterValue(p, form, constring, given))
        Next
        Dim result As Object = method.Invoke(target, values.ToArray())
        Print(result)
        ' Application.Run keeps the program open only if the called report showed the form.
        If form.Visible Then Application.Run(form)
    End Sub

    ' What the caller passes for one parameter: its own objects by name and type, else the next argument given.
    Private Function ParameterValue(ByVal p As ParameterInfo, ByVal form As ReportForm, ByVal constring As String, ByVal given As Queue(Of String)) As Object
        Dim name As String = p.Name.ToLowerInvariant()
        ' A ByRef parameter's type is the reference form "T&", so its element type is used for
        ' every check and conversion below.
        Dim type As Type = If(p.ParameterType.IsByRef, p.ParameterType.GetElementType(), p.ParameterType)
        ' Every parameter whose name contains "form" or "frm" and can hold a ReportForm gets the
        ' same form, e.g. myform; SK_FrmCusparty1 also contains "frm", but its type cannot hold a
        ' ReportForm, so it falls through.
        If (name.Contains("form") OrElse name.Contains("frm")) AndAlso type.IsAssignableFrom(GetType(ReportForm)) Then Return form
        If name = "constring" OrElse name = "constr" OrElse name = "connstr" Then Return constring
        If name = "dispstack" Then Return 0
        ' A 101 by 31 array holds the row DispStack + 1 with the slots 0 to 7 the _Main functions
        ' fill.
        If name = "disprecord" Then Return New Object(100, 30) {}
        If name = "loginoperator" Then Return "admin"
        If name = "usereportdateuniv" Then Return False
        ' Each Connection parameter gets its own newly opened connection, which this code does not
        ' close.
        If type Is GetType(ADODB.Connection) Then
            Dim con As New ADODB.Connection
            con.Open(constring)
            Return con
        End If
        If type Is GetType(ADODB.Recordset) Then
            Dim con As New ADODB.Connection
            con.Open(constring)
            Dim rs As New ADODB.Recordset
            ' Names containing "c1" read the company table and others the party table; a next
            ' argument that starts with "select" replaces that query and is taken from the queue.
            Dim sql As String = If(name.Contains("c1"), "select * from company", "select * from party")
            If given.Count > 0 AndAlso given.Peek().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then sql = given.Dequeue()
            rs.Open(sql, con, ADODB.CursorTypeEnum.adOpenStatic)
            Return rs
        End If
        If given.Count > 0 Then
            Dim text As String = given.Dequeue()
            ' "-" uses up its argument but falls through to the default; Object parameters get the
            ' raw text, and other types are converted with the en-GB culture.
            If text <> "-" Then Return If(type Is GetType(Object), text, Convert.ChangeType(text, type, CultureInfo.CurrentCulture))
        End If
        If p.IsOptional Then Return p.DefaultValue
        ' When no argument is left, an optional parameter takes its declared default, a value type
        ' its zero value, and anything else Nothing.
        Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
    End Function

    Private Sub Print(ByVal result As Object)
        ' A dictionary prints one "key = value" line per entry, so retval11 prints the stack depth
        ' under "1" and the stack array under "2".
        If TypeOf result Is IDictionary Then
            For Each entry As DictionaryEntry In CType(result, IDictionary)
                Console.WriteLine(CStr(entry.Key) & " = " & Describe(entry.Value))
            Next
        Else
            Console.WriteLine(Describe(result))
        End If
    End Sub

    Private Function Describe(ByVal value As Object) As String
        If value Is Nothing Then Return "Nothing"
        If TypeOf value Is Array AndAlso Not TypeOf value Is String Then
            Dim items As New List(Of String)
            ' A two-dimensional array is enumerated row by row and empty cells are left out, so
            ' only the filled DispRecord slots are printed.
            For Each item As Object In CType(value, Array)
                If item IsNot Nothing Then items.Add(item.ToString())
            Next
            Return "{" & String.Join(", ", items) & "}"
        End If
        Return value.ToString()
    End Function
End Module
