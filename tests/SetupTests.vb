Imports System.IO

''' <summary>Connection setup, report file check and the user log.</summary>
Public Class SetupTests

    Private Shared Function WorkArea(ByVal constring As String) As String
        Dim database As String = constring.Split(";"c).First(Function(p) p.StartsWith("Data Source=")).Substring(12).Replace("\"c, "/"c)
        Return Path.GetDirectoryName(database)
    End Function

    <Fact>
    Public Sub LoadMain_OpensTheWorkAreaDatabase_AndCrystalDetailsComeFromTheSqlServerString()
        Dim folder As String = WorkArea(TestDb.NewDatabase())
        Environment.SetEnvironmentVariable("PMS_WAREA", folder)
        Try
            Module1.LoadMain()
            Assert.Equal(ADODB.ObjectStateEnum.adStateOpen, Module1.G_con.State)
            Assert.NotEqual(ConnectionState.Open, Module1.G_con1.State)
            Dim rs As New ADODB.Recordset
            rs.Open("select yearfrom from company", Module1.G_con, ADODB.CursorTypeEnum.adOpenStatic)
            Assert.Equal(1, rs.RecordCount)
            Assert.Equal({"test", "test", "server\mssql8", "tsstest"}, Module1.asDatabaseDetailForCrystalReport().ToArray())
        Finally
            Environment.SetEnvironmentVariable("PMS_WAREA", Nothing)
            Module1.G_con.Close()
        End Try
    End Sub

    ' The example starts the program as its start does (Module1.LoadMain at the given database's folder), so a job
    ' that passes "" as its connection reads that database: the input tax account's balance recomputes each bill's
    ' tax through TaxCal(..., ""), the plan's 6% of the purchase side less the sale side.
    <Fact>
    Public Sub TheExampleStart_LetsAJobPassingNoConnectionReadTheGivenDatabase()
        Dim constring As String = TestDb.NewDatabase()
        Assert.Equal(constring, Module1.ADOStrcnn)
        Assert.Equal("4.20", New PmsRenrevia4().MR_ReturnTaxBalance(23, constring, #4/1/2024#, #5/31/2024#))
    End Sub

    <Fact>
    Public Sub ReportFileCheck_CopiesFromTheDevFolderWhenMissing_AndThePrintTellsOfAFileFoundNowhere()
        Dim folder As String = WorkArea(TestDb.NewDatabase())
        Directory.CreateDirectory(Path.Combine(folder, "Report_Rpt"))
        Directory.CreateDirectory(Path.Combine(folder, "Report_Rpt_Dev"))
        IO.File.WriteAllText(Path.Combine(folder, "Report_Rpt_Dev", "TrialGroup.rpt"), "rpt")
        Dim report As New PmsRenrevia4
        Assert.True(report.CheckRPTFile("TrialGroup.rpt"))
        Assert.True(IO.File.Exists(Path.Combine(folder, "Report_Rpt", "TrialGroup.rpt")))
        Assert.False(report.CheckRPTFile("Missing.rpt"))

        DialogAnswers.Reset()
        report.TrailBalanceAllWithGroupPrint("Missing.rpt")
        Assert.Contains(DialogAnswers.Messages, Function(m) m.StartsWith("Report File Not Found"))
        DialogAnswers.Reset()
        report.TrailBalanceAllWithGroupPrint("TrialGroup.rpt")
        Assert.Empty(DialogAnswers.Messages)
    End Sub

    <Fact>
    Public Sub AReportWritesItsRunIntoTheUserLogDatabase()
        ' In a folder named with capitals, which WriteUserlog lower-cases with the whole string.
        Dim folder As String = WorkArea(TestDb.NewDatabase())
        Directory.Move(folder, folder & "-Caps")
        Dim constring As String = Example.Program.ConnectionString(Path.Combine(folder & "-Caps", "pms17.accdb"))
        Dim form = TestDb.NewForm()
        Dim report As New PmsRenrevia4
        report.bankreport(form, constring, "04/01/2024", "05/31/2024", #4/1/2024#, #5/31/2024#, "0", "admin")
        Dim log As New ADODB.Connection
        log.Open(constring.Replace("pms17.accdb", "pmsur17.accdb"))
        Dim rs As New ADODB.Recordset
        rs.Open("select Username, Rtype, Recno, Udate from userlog", log, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal(1, rs.RecordCount)
        Assert.Equal("admin", rs.Fields("Username").Value)
        Assert.Equal(form.Text, rs.Fields("Rtype").Value)
        Assert.NotEqual("", form.Text)
        Assert.Equal(Date.Today, CDate(rs.Fields("Udate").Value))
        log.Close()
    End Sub

    ' The error log is cleared once it is more than 30 days old, and the error being written stays in it.
    <Fact>
    Public Sub TheErrorLog_IsClearedWhenOlderThan30Days()
        Dim log As String = Path.Combine(Application.StartupPath, "OPERATION", "ErrorLog", "PMSWNET_LOG.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(log))
        IO.File.WriteAllText(log, "old entry" & vbCrLf)
        IO.File.SetCreationTime(log, Now.AddDays(-40))
        IO.File.SetLastWriteTime(log, Now.AddDays(-40))
        Err.Number = 5 : Err.Description = "new entry"
        Call New clsPmsErrorLog().CheckError("", "Report")
        Dim text As String = IO.File.ReadAllText(log)
        Assert.DoesNotContain("old entry", text)
        Assert.Contains("5 new entry", text)
    End Sub
End Class
