Imports ADODB
Imports System.Data.OleDb
Imports System.Reflection

Public Module Module1

#Region "Class Level Variables & Top Level Functions"
    Public WArea As String
    Public ADOStrcnn As String = String.Empty
    Public FILE As String
    Public PWD As String = "test"
    Public LoginOperator As String
    Public cdt1 As Date
    Public cdt2 As Date
    Public h_cdt1 As Date
    Public G_con As ADODB.Connection
    Public G_con1 As OleDbConnection
    Public P_MasterStr As String
    Public DispRecord(100, 20)
    Public DispStack As Integer
#End Region

    Public Sub LoadMain()
        ' Failures while setting up the paths below move on to the next statement; a failure to
        ' open the database is raised to the caller. The SQL Server connection, whose string only
        ' the Crystal report details read, may fail to open and is left as it is.
        On Error Resume Next
        ' 1.  DATABASE FILE PATHS AND NAMES and CONNECTION STRING
        WArea = My.Application.Info.DirectoryPath
        WArea = "\\fileserver.example\common\Demo\Pmsw"
        ' The PMS_WAREA setting (an environment variable) points the work area at a local folder; the share stays the default.
        If Environ("PMS_WAREA") <> "" Then WArea = Environ("PMS_WAREA")
        ' FILE has no extension; ".accdb" is added in the connection string.
        FILE = WArea & "\pms17"
        ADOStrcnn = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
        "Data Source=" & FILE & ".accdb;" & _
        "Persist Security Info=False;" & _
        "Jet OLEDB:Database Password=" & PWD
        On Error GoTo 0
        G_con = New ADODB.Connection
        G_con.ConnectionString = ADOStrcnn
        G_con.Open()
        ' sql server
        On Error Resume Next

        Dim strcnn = "provider=sqloledb;Server=server\mssql8; Database=tsstest; User Id=test; password=test"

        G_con1 = New OleDbConnection(strcnn)
        G_con1.Open()

    End Sub

    Public Function asDatabaseDetailForCrystalReport() As ArrayList
        Dim lstDetail As New ArrayList
        'asDatabaseDetail(0) is user id.
        'asDatabaseDetail(1) is password
        'asDatabaseDetail(2) is server
        'asDatabaseDetail(3) is database name

        lstDetail.Add("")
        lstDetail.Add("")
        lstDetail.Add("")
        lstDetail.Add("")

        ' G_con1 is set only in LoadMain, so that must run first.
        Dim strings As String() = Split(G_con1.ConnectionString, ";", , CompareMethod.Binary)
        For z = 0 To strings.Length - 1
            ' A part matches if its text contains the key anywhere, and the first match wins. The
            ' value is the text after the first "=". A key that is not found keeps its "" entry.
            If strings(z).Trim.ToUpper.Contains("USER ID") Then
                Dim s_user() As String = Split(strings(z).Trim, "=", , CompareMethod.Binary)
                lstDetail(0) = s_user(1)
                Exit For
            End If
        Next

        ' The password is PWD and is not read from the SQL Server connection string.
        lstDetail(1) = PWD


        For z = 0 To strings.Length - 1
            If strings(z).Trim.ToUpper.Contains("SERVER") Then
                Dim s_server() As String = Split(strings(z).Trim, "=", , CompareMethod.Binary)
                lstDetail(2) = s_server(1)
                Exit For
            End If
        Next

        For z = 0 To strings.Length - 1
            ' Trim removes the space after ";", so " Database=tsstest" yields "tsstest".
            If strings(z).Trim.ToUpper.Contains("DATABASE") Then
                Dim s_database() As String = Split(strings(z).Trim, "=", , CompareMethod.Binary)
                lstDetail(3) = s_database(1)
                Exit For
            End If
        Next

        Return lstDetail
    End Function

End Module
