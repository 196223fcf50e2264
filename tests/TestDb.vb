Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' fixture: a fresh database made from src/schema.sql and tests/seed/*.sql (and the user-log
''' database beside it), and the report form the caller hands to the library.
''' </summary>
Public Module TestDb
    Private template As String

    ''' <summary>Makes a fresh seeded database file, starts the program on it as the example does, and returns the caller's ACE connection string for it.</summary>
    Public Function NewDatabase() As String
        Dim culture As New CultureInfo("en-GB")
        CultureInfo.DefaultThreadCurrentCulture = culture
        Thread.CurrentThread.CurrentCulture = culture
        Dim here As String = Path.GetDirectoryName(GetType(TestDb).Assembly.Location)
        If template Is Nothing Then
            Dim folder As String = Path.Combine(Path.GetTempPath(), "pmsrtest-template-" & Process.GetCurrentProcess().Id)
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
            Dim schema As String = IO.File.ReadAllText(Path.Combine(here, "schema.sql"))
            Run(Path.Combine(folder, "pmsur17.accdb"), schema)
            Run(Path.Combine(folder, "pms17.accdb"), schema & String.Concat(Directory.GetFiles(Path.Combine(here, "seed"), "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) IO.File.ReadAllText(f) & vbLf)))
            template = Path.Combine(folder, "pms17.accdb")
        End If
        Dim target As String = Path.Combine(Path.GetTempPath(), "pmsrtest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(target)
        IO.File.Copy(template, Path.Combine(target, "pms17.accdb"))
        IO.File.Copy(Path.Combine(Path.GetDirectoryName(template), "pmsur17.accdb"), Path.Combine(target, "pmsur17.accdb"))
        Example.Program.LoadMain(Path.Combine(target, "pms17.accdb"))
        Return Example.Program.ConnectionString(Path.Combine(target, "pms17.accdb"))
    End Function

    ''' <summary>The report form the caller makes (MSHFlexGrid1 and Label3).</summary>
    Public Function NewForm() As Example.ReportForm
        Return New Example.ReportForm
    End Function

    Private Sub Run(ByVal file As String, ByVal sql As String)
        Using con As New SqliteConnection("Data Source=" & file & ";Version=3")
            con.Open()
            Using cmd As New SqliteCommand(sql, con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
