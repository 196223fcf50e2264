' Shared helpers for the data-entry screens. They cover KeyPress filters that blank out disallowed
' characters, Enter and Up handlers that move focus by sending Tab keystrokes, and masked-box date
' and time checks built on Sk_IsNullMskDate. The date-range helpers read the Company table through
' the shared ADODB connection G_con and leave the chosen range in cdt1 and cdt2 for later callers.
' OleDb access runs through RunSql, which fills one DataTable per query, and RunSql_DataSet, which
' collects several; WriteUserlog inserts an audit row into a companion database. Errors from
' RunSql and RunSql_DataSet go to LogMessage, which first lets ClearLogFile empty the log when it
' is too big or too old.
Imports System.Data.OleDb
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum

Module SK_ModGlobal
    ''' <summary>
    ''' Both Sk_CallDateDialog methods replace this instance with a new form on every call and
    ''' dispose it before they return.
    ''' </summary>
    Public SK_FrmDateDialog As New SK_FrmDateDialog
    Public DataDate As Date
    ''' <summary>
    ''' VB array bounds are upper limits, so dclick holds 21 elements (0 to 20) and newclick holds
    ''' 41.
    ''' </summary>
    Public dclick(20) As Int16
    Public newclick(40) As Int16

    'Only Numbers & Decimal Point Allowed
    Public Function KeyValidate(ByVal Intkeyvalue As KeyPressEventArgs) As Integer

        'On Error Resume Next
        Dim G_ValidKeys As String
        ' Backspace and carriage return are in the allowed set so that editing and Enter still
        ' reach the control.
        G_ValidKeys = "0123456789." & vbBack & vbCr

        ' InStr returns 0 when the typed character is not in the set, and replacing the key with
        ' Chr(0) keeps it from being entered.
        If InStr(G_ValidKeys, Intkeyvalue.KeyChar) = 0 Then
            Intkeyvalue.KeyChar = Chr(0)
        End If

    End Function

    Public Function KeyValidateOtherAdj(ByVal Intkeyvalue As KeyPressEventArgs) As Integer

        'On Error Resume Next
            Dim otherAdjKeys As String
            ' Besides digits and the decimal point, this set admits plus and minus signs and the
            ' letter "q".
            otherAdjKeys = "0123456789.-+" & vbBack & vbCr & "q"

        If InStr(otherAdjKeys, Intkeyvalue.KeyChar) = 0 Then
            Intkeyvalue.KeyChar = Chr(0)
        End If

    End Function


    Public Function KeyValidateCreteria(ByVal Intkeyvalue As KeyPressEventArgs) As Integer

        'On Error Resume Next
        Dim G_ValidKeys As String
        ' Only uppercase letters are listed, along with the characters "." ":" and "/".
        G_ValidKeys = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789.:/" & vbBack & vbCr

        If InStr(G_ValidKeys, Intkeyvalue.KeyChar) = 0 Then
            Intkeyvalue.KeyChar = Chr(0)
        End If

    End Function


    Public Function KeyValidateSpecialChar(ByVal Intkeyvalue As KeyPressEventArgs) As Integer

        'On Error Resume Next
        Dim G_InvalidKeys As String
        G_InvalidKeys = "'"


        ' The logic is inverted here: only the apostrophe is blocked, and every other key passes.
        If InStr(G_InvalidKeys, Intkeyvalue.KeyChar) > 0 Then
            Intkeyvalue.KeyChar = Chr(0)
        End If

    End Function

    'Func for Enter 
    Public Function KeyF(ByVal K As KeyPressEventArgs) As Integer

        'On Error Resume Next
        If Asc(K.KeyChar) = System.Windows.Forms.Keys.Enter Then
            ' Enter is not suppressed; an extra Tab keystroke is queued, which moves focus to the
            ' next control in tab order.
            SendKeys.Send(vbTab)
        End If

    End Function

    Public Function Keyb(ByVal K As KeyEventArgs) As Integer

        'On Error Resume Next
        
        If K.KeyCode = System.Windows.Forms.Keys.Up Then
            ' In SendKeys, "+" stands for Shift, so Up arrow becomes Shift+Tab and moves focus
            ' back one control.
            SendKeys.Send("+" & vbTab)
        End If

        
    End Function

    ''' <summary>
    ''' Completes a partly typed dd/MM/yyyy entry in place, taking any zero day, month or year from
    ''' today, and rewrites the box in full format.
    ''' </summary>
    Public Function Sk_Fulldate(ByVal P_Dbox As MaskedTextBox) As Integer

        'On Error Resume Next
        Dim l_Day As Long
        Dim l_Month As Long
        Dim l_Year As Long
        Dim l_Date As Date
        Dim g_Now As Date


        'Only Checking for matching.
        If Sk_IsNullMskDate(P_Dbox) = True Then
            ' A box that still shows only its empty mask is left untouched.
            Exit Function
        End If

        ' Positions 1-2, 4-5 and 7-10 are the day, month and year slots of the ##/##/#### mask.
        l_Day = LTrim(RTrim(Mid(P_Dbox.Text, 1, 2)))
        l_Month = LTrim(RTrim(Mid(P_Dbox.Text, 4, 2)))
        l_Year = LTrim(RTrim(Mid(P_Dbox.Text, 7, 4)))

        g_Now = Format(Date.Now, "dd/MM/yyyy")

        ' Val gives 0 for a part typed as zeros, and that is the case that falls back to today's
        ' value.
        If Val(l_Day) = 0 Then
            l_Day = Mid(g_Now, 1, 2)
        End If

        If Val(l_Month) = 0 Then
            l_Month = Mid(g_Now, 4, 2)
        End If

        If Val(l_Year) = 0 Then
            l_Year = Mid(g_Now, 7, 4)
        End If

        ' DateSerial rolls overflowing parts forward, so day 31 with month 04 becomes day 01 of
        ' month 05 rather than an error.
        l_Date = DateSerial(CInt(l_Year), CInt(l_Month), CInt(l_Day))
        P_Dbox.Text = Format(l_Date, "dd/MM/yyyy")

    End Function

    ''' <summary>
    ''' Positions P_Frm from the sizes of P_MFrm, shows it modally, and afterwards copies the shared
    ''' P_MasterStr into P_Ctrl when it is not blank.
    ''' </summary>
    Public Function SK_MasterForm(ByVal P_Ctrl As Control, ByVal P_Frm As Form, ByVal P_MFrm As Form) As Integer

        'On Error Resume Next

        P_MasterStr = P_Ctrl.Text

        ' The offset is half the height difference and is not added to the master's own Top: a
        ' 600-high master and a 400-high dialog give Top = 100.
        If P_MFrm.Height > P_Frm.Height Then
            P_Frm.Top = (P_MFrm.Height - P_Frm.Height) / 2
        Else
            P_Frm.Top = P_MFrm.Top
        End If

        If P_MFrm.Width > P_Frm.Width Then
            P_Frm.Left = (P_MFrm.Width - P_Frm.Width) / 2
        Else
            P_Frm.Left = P_MFrm.Left
        End If

        ' ShowDialog blocks, so P_MasterStr is read only after the dialog closes. It was seeded
        ' above with the control's current text.
        P_Frm.ShowDialog()

        If LTrim(RTrim(P_MasterStr)) <> "" Then
            P_Ctrl.Text = LTrim(RTrim(P_MasterStr))
        End If

        ' P_MasterStr is cleared so that the next call starts from the next control's text rather
        ' than this one.
        P_MasterStr = ""
        P_Ctrl.Focus()

    End Function

    ''' <summary>
    ''' Returns the text after the last space, scanning from the end. For "ABC 12" the space is
    ''' found at I = 4, and Right(text, 6 - 4) gives "12". Text with no space returns "".
    ''' </summary>
    Public Function RCutting(ByVal P_Tx As String) As String

        'On Error Resume Next

        Dim I As Integer
        Dim l_str As String
        Dim l_Tx4 As String
        Dim l_Len As Integer

        RCutting = ""
        l_Tx4 = P_Tx
        l_Len = Len(l_Tx4)

        For I = l_Len To 1 Step -1
            l_str = Mid(l_Tx4, I, 1)
            If l_str = " " Then
                RCutting = Microsoft.VisualBasic.Right(l_Tx4, l_Len - I)
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns the text before the last space, so "ABC 12" gives "ABC". Text with no space returns
    ''' "", the same as RCutting.
    ''' </summary>
    Public Function LCutting(ByVal P_Tx As String) As String

        'On Error Resume Next

        Dim I As Integer
        Dim l_str As String
        Dim l_Tx4 As String
        Dim l_Len As Integer

        LCutting = ""
        l_Tx4 = P_Tx
        l_Len = Len(l_Tx4)

        For I = l_Len To 1 Step -1
            l_str = Mid(l_Tx4, I, 1)
            If l_str = " " Then
                LCutting = Microsoft.VisualBasic.Left(l_Tx4, I - 1)
                Exit For
            End If
        Next

    End Function


    ''' <summary>
    ''' Tells whether the box shows only its blank mask. It clears the box, applies the mask, reads
    ''' the blank rendering, restores the text and compares the two. P_Type 1 uses the time mask and
    ''' any other value uses the date mask. Either way the box's Mask ends up set to that pattern.
    ''' </summary>
    Public Function Sk_IsNullMskDate(ByVal P_Msk As MaskedTextBox, Optional ByVal P_Type As Long = 0) As Boolean

        'On Error Resume Next

        Sk_IsNullMskDate = False
        Dim l_str As Object
        Dim l_r As Object
        If P_Type = 1 Then
            l_str = P_Msk.Text
            ' The mask is emptied before the text so that the blank assignment is not reshaped by
            ' the old mask.
            P_Msk.Mask = ""
            P_Msk.Text = ""

            P_Msk.Mask = "##:## >??"
            l_r = P_Msk.Text
            P_Msk.Text = l_str

            If l_str = l_r Then
                Sk_IsNullMskDate = True
            End If
        Else
            l_str = P_Msk.Text
            P_Msk.Mask = ""
            P_Msk.Text = ""

            P_Msk.Mask = "##/##/####"
            l_r = P_Msk.Text
            P_Msk.Text = l_str

            If l_str = l_r Then
                Sk_IsNullMskDate = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True for a blank box, and False with a message for text that is not a date. With
    ''' P_Type 1 it also requires the date to lie within the Company table's YearFrom..Yearto range,
    ''' which it stores in cdt1 and cdt2.
    ''' </summary>
    Public Function Sk_MskDateValidate(ByVal P_Msk As MaskedTextBox, _
                                       Optional ByVal P_Type As Long = 0) As Boolean

        'On Error Resume Next

        Sk_MskDateValidate = True
        If Sk_IsNullMskDate(P_Msk) = True Then
            Exit Function
        End If

        If IsDate(P_Msk.Text) = False Then
            MsgBox("Not A Valid Date ???", MsgBoxStyle.Information)
            Sk_MskDateValidate = False
            Exit Function
        End If

        If P_Type = 1 Then
            Dim rs1 As New ADODB.Recordset
            ' A static cursor is used so that RecordCount gives a real count for the check below.
            rs1.Open("Select * From Company", G_con, adOpenStatic, adLockUnspecified)

            ' With no Company row, the range test is skipped and any valid date is accepted.
            If rs1.RecordCount > 0 Then

                cdt1 = Format(rs1.Fields("YearFrom").Value, "dd/MM/yyyy")
                cdt2 = Format(rs1.Fields("Yearto").Value, "dd/MM/yyyy")

                ' Both bounds are inclusive, so the first and last days of the year pass.
                If CDate(P_Msk.Text) < cdt1 Or CDate(P_Msk.Text) > cdt2 Then
                    MsgBox("                  PLEASE !!!" & Chr(13) & "Date In Range of Financial Year.")
                    Sk_MskDateValidate = False
                End If
            End If

            rs1.Close()
        End If


    End Function

    Public Function Sk_MskTimeValidate(ByVal P_Msk As MaskedTextBox) As Boolean

        'On Error Resume Next

        'Time Validate
        Sk_MskTimeValidate = True
        ' P_Type 1 makes the blank check use the ##:## >?? time mask instead of the date mask.
        If Sk_IsNullMskDate(P_Msk, 1) = True Then
            Exit Function
        End If

        If IsDate(P_Msk.Text) = False Then
            MsgBox("Not A Valid Time ???", MsgBoxStyle.Information)
            Sk_MskTimeValidate = False
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Appends a USERLOG row to a companion database whose path is derived from constr. The value
    ''' returned is the affected-row count, or 0 when any step throws.
    ''' </summary>
    Public Function WriteUserlog(ByVal StrRectype As Object, ByVal StrRecno As Object, Optional ByVal constr As String = "", Optional ByVal LoginOperator As String = "") As Object
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Try
            Dim computerName, StrSql As String

            computerName = My.Computer.Name
            ' The whole string is lowercased so that the ".accdb" split and the password keyword
            ' search match whatever case constr uses.
            Dim constrworking = constr.ToLower
            Dim parts = Split(constrworking, ".accdb")
            Dim dbname = parts(0).Substring(parts(0).LastIndexOf("\") + 1)
            ' Only the database file name is rewritten: "pms" is removed and "pmsur" is prefixed,
            ' so "...\pmsabc.accdb" becomes "...\pmsurabc.accdb".
            Dim newpart = "pmsur" + dbname.Replace("pms", "") + ".accdb"
            constrworking = constrworking.Replace("\" + dbname + ".accdb", "\" + newpart)

            Dim targetTxt As String = "jet oledb:database password="
            Dim i As Integer = constrworking.IndexOf(targetTxt)

            ' The password setting is removed up to and including its semicolon; when no semicolon
            ' follows, everything from the keyword to the end is removed.
            If i >= 0 Then
                Dim j As Integer = constrworking.IndexOf(";", i)
                If j >= 0 Then
                    constrworking = constrworking.Remove(i, j - i + 1)
                Else
                    constrworking = constrworking.Remove(i)
                End If
            End If

            con.ConnectionString = constrworking
            con.Open()


            Dim value As String = String.Empty


            ' A missing or blank operator is stored as "NA" so that Username is never empty.
            If LoginOperator Is Nothing OrElse LoginOperator.Trim = "" Then
                LoginOperator = "NA"
            End If

            ' The date and time are inlined as Access #...# literals in MM/dd/yyyy and 12-hour
            ' form. The other values are positional "?" markers, so the AddWithValue calls below
            ' must keep the column order.
            StrSql = "INSERT INTO USERLOG(Username , Udate , Utime , Rtype , Recno, Cname,ValueText)VALUES(?,#" & Format(Date.Now, "MM/dd/yyyy") & "#,#" & Format(Date.Now, "hh:mm:ss tt") & "#,?,?,?,?)"
            Dim i1 As Integer = 0
            cmd = New OleDb.OleDbCommand(StrSql, con)
            cmd.Parameters.AddWithValue("@Username", LoginOperator)
            cmd.Parameters.AddWithValue("@Rtype", Convert.ToString(StrRectype))
            cmd.Parameters.AddWithValue("@Recno", Convert.ToString(StrRecno))
            cmd.Parameters.AddWithValue("@Cname", computerName)
            ' ValueText is always written as an empty string.
            cmd.Parameters.AddWithValue("@ValueText", value)
            i1 = cmd.ExecuteNonQuery()
            cmd.Dispose()
            con.Close()
            Return i1
        Catch ex As Exception
            cmd.Dispose()
            If con.State = ConnectionState.Open Then
                con.Close()
            End If

            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Adds a Userlog row through G_con, filling the five selected columns by position, so the
    ''' select list must stay in the order of these assignments.
    ''' </summary>
    Public Function WriteUserlog_g16092019(ByVal StrRectype, ByVal StrRecno) As Object

        'On Error Resume Next
        Dim rs_User As New ADODB.Recordset
        rs_User.Open("Select Username , Udate , Utime , Rtype , Recno From Userlog", G_con, adOpenStatic, adLockPessimistic)

        rs_User.AddNew()
        rs_User.Fields(0).Value = LoginOperator
        rs_User.Fields(1).Value = Format(Now, "dd/MM/yyyy")
        rs_User.Fields(2).Value = Format(Now, "hh:mm:ss tt")
        rs_User.Fields(3).Value = StrRectype
        rs_User.Fields(4).Value = StrRecno
        rs_User.Update()

        rs_User.Close()

    End Function

    ''' <summary>
    ''' Shows the date dialog and sets cdt1 and cdt2 from its two boxes. For any box that does not
    ''' hold a date, it falls back to the Company table's YearFrom or YearTo. G_con must already be
    ''' open.
    ''' </summary>
    Public Sub Sk_CallDateDialog_28042018()

        'On Error Resume Next
        SK_FrmDateDialog = New SK_FrmDateDialog
        SK_FrmDateDialog.ShowDialog()
        Dim rs As New ADODB.Recordset
        rs.Open("Select * From Company", G_con, adOpenDynamic, adLockUnspecified)

        If IsDate(SK_FrmDateDialog.MaskedTextBox1.Text) = True Then
            If SK_FrmDateDialog.MaskedTextBox1.Text.Trim = "/  /" Then
                cdt1 = Format(rs.Fields("YearFrom").Value, "dd/MM/yyyy")
            Else
                ' .Date drops any time part, so cdt1 holds midnight of the chosen day.
                cdt1 = CDate(SK_FrmDateDialog.MaskedTextBox1.Text).Date
            End If
        Else
            cdt1 = Format(rs.Fields("YearFrom").Value, "dd/MM/yyyy")
        End If

        If IsDate(SK_FrmDateDialog.MaskedTextBox2.Text) = True Then
            If SK_FrmDateDialog.MaskedTextBox2.Text.Trim = "/  /" Then
                cdt2 = Format(rs.Fields("YearTo").Value, "dd/MM/yyyy")
            Else
                cdt2 = CDate(SK_FrmDateDialog.MaskedTextBox2.Text).Date
            End If
        Else
            cdt2 = Format(rs.Fields("YearTo").Value, "dd/MM/yyyy")
        End If

        rs.Close()
        SK_FrmDateDialog.Dispose()

    End Sub
    ''' <summary>
    ''' Reopens G_con on constr, runs the date dialog with CheckFinYear passed through, and fills
    ''' cdt1 and cdt2 the same way as the method above. It returns 5 when the dialog set its
    ''' AccessibleDescription to "1", and Nothing otherwise.
    ''' </summary>
    Public Function Sk_CallDateDialog(ByVal constr As String, Optional ByVal CheckFinYear As Integer = 0)

        ' State 1 is ADO's open state. Closing an open connection first lets the object be
        ' replaced cleanly.
        If G_con IsNot Nothing AndAlso G_con.State = 1 Then G_con.Close()

        G_con = New ADODB.Connection

        G_con.ConnectionString = constr

        G_con.Open()

        SK_FrmDateDialog = New SK_FrmDateDialog
        SK_FrmDateDialog.CheckFinYearjk = CheckFinYear
        SK_FrmDateDialog.ShowDialog()
        Dim rs As New ADODB.Recordset
        rs.Open("Select yearfrom, yearto From Company", G_con, adOpenStatic, adLockUnspecified)

        If IsDate(SK_FrmDateDialog.MaskedTextBox1.Text) = True Then
            If SK_FrmDateDialog.MaskedTextBox1.Text.Trim = "/  /" Then
                cdt1 = Format(rs.Fields("YearFrom").Value, "dd/MM/yyyy")
            Else
                cdt1 = CDate(SK_FrmDateDialog.MaskedTextBox1.Text)
            End If
        Else
            cdt1 = Format(rs.Fields("YearFrom").Value, "dd/MM/yyyy")
        End If

        If IsDate(SK_FrmDateDialog.MaskedTextBox2.Text) = True Then
            If SK_FrmDateDialog.MaskedTextBox2.Text.Trim = "/  /" Then
                cdt2 = Format(rs.Fields("YearTo").Value, "dd/MM/yyyy")
            Else
                cdt2 = CDate(SK_FrmDateDialog.MaskedTextBox2.Text)
            End If
        Else
            cdt2 = Format(rs.Fields("YearTo").Value, "dd/MM/yyyy")
        End If

        rs.Close()

        ' G_con is left closed, so later users of G_con, such as Sk_MskDateValidate with P_Type 1,
        ' need it opened again.
        G_con.Close()

        ' The flag is read after ShowDialog but before Dispose, while the form can still be
        ' queried.
        If Not SK_FrmDateDialog.AccessibleDescription Is Nothing Then
            If SK_FrmDateDialog.AccessibleDescription = "1" Then
                SK_FrmDateDialog.Dispose()
                Return 5
            End If
        End If


        SK_FrmDateDialog.Dispose()

    End Function

    ''' <summary>
    ''' Makes the current culture write a decimal point, for a report whose amounts go into SQL
    ''' and through Val as text, and returns the culture to set back at the report's end.
    ''' </summary>
    Public Function SK_SetDecimalPoint() As System.Globalization.CultureInfo
        Dim savedCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        ' The clone is writable, so the separator can be changed without altering the saved
        ' culture object.
        Dim dotCulture As System.Globalization.CultureInfo = CType(savedCulture.Clone(), System.Globalization.CultureInfo)
        dotCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture = dotCulture
        Return savedCulture
    End Function
    Public Function pmsSetProcess(ByVal Title As String, ByVal Details As String) As Integer
        ' Starts pmsProgressBar.exe hidden from the program folder, passing ">>Title|PMS|Details"
        ' as its argument. Shell returns the process ID, which pmsCloseProcess and
        ' pmsProcessStatus later use.
        pmsSetProcess = Shell(Application.StartupPath & "\pmsProgressBar.exe >>" & Title & "|PMS|" & Details, AppWinStyle.Hide)
    End Function
    Public Sub pmsCloseProcess(ByVal procId As Integer)
        Dim myprocess As Process = New Process()
        ' IDs of 0 or below are ignored. GetProcessById throws ArgumentException for a process
        ' that no longer runs, and that case is swallowed.
        If procId > 0 Then
            Try
                myprocess = Process.GetProcessById(procId)
                If Not myprocess.HasExited Then
                    myprocess.Kill()
                End If
            Catch ex As ArgumentException
            End Try
        End If
    End Sub
    Public Function pmsProcessStatus(ByVal procId As Integer, Optional ByVal Details As String = "") As Boolean
        Dim myprocess As Process = New Process()
        myprocess = Process.GetProcessById(procId)
        ' A main window title of "X" makes this kill the helper process and report True; any other
        ' title gives False.
        If myprocess.MainWindowTitle = "X" Then
            myprocess.Kill()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads batchprintname from the first row of the parameter table on a connection of its own,
    ''' returning "BATCH" when the field is null.
    ''' </summary>
    Public Function BatchName(ByVal constring As String)
        'On Error Resume Next
        Dim cnbmodule As New ADODB.Connection
        cnbmodule.Open(constring)
        Dim sqlr As New ADODB.Recordset
        sqlr.Open("select * from parameter", cnbmodule, adOpenStatic, adLockUnspecified)
        If IsDBNull(sqlr.Fields("batchprintname").Value) Then
            BatchName = "BATCH"
        Else
            BatchName = sqlr.Fields("batchprintname").Value
        End If
        sqlr.Close()
        cnbmodule.Close()
    End Function

    ''' <summary>
    ''' Each dictionary entry runs as one query: the value is the SQL and the key becomes the table
    ''' name. RunSql opens its own connection from the string, so conn here only checks that the
    ''' string opens. Any failure is logged and the DataSet is returned with whatever tables were
    ''' added.
    ''' </summary>
    Function RunSql_DataSet(ByVal keyValuePairs As System.Collections.Generic.Dictionary(Of String, String), Optional ByVal Connstr As String = "") As DataSet
        Dim ds As DataSet = New DataSet

        Try
            Dim conn As System.Data.OleDb.OleDbConnection
            conn = New System.Data.OleDb.OleDbConnection
            conn = New System.Data.OleDb.OleDbConnection

            'Establishing the connection to DB. 
            conn.ConnectionString = Connstr

            'Opens connection
            If conn.State = Data.ConnectionState.Closed Then
                conn.Open()
            End If

            If (keyValuePairs.Count > 0) Then
                For Each kvp In keyValuePairs
                    ' RunSql returns an empty table instead of throwing when its query fails, so a
                    ' failed query still adds an empty table under its key.
                    ds.Tables.Add(RunSql(kvp.Value, conn.ConnectionString, kvp.Key))
                Next
            End If

            'Closes connection
            If conn.State = Data.ConnectionState.Open Then
                conn.Close()
            End If

        Catch ex As Exception
            LogMessage(ex.Message, "RunSql_DataSet", "SK_ModGlobal", "PmsRenrevia")
        Finally

        End Try
        Return ds
    End Function

    Sub LogMessage(ByVal exceptionMessage As String, ByVal functionName As String, ByVal FormName As String, ByVal projectName As String)
        ' The log lives under the program folder; the folder is created before the Try so that
        ' both writers below can open the file.
        Dim logFolder As String = Application.StartupPath & "\OPERATION\ErrorLog"
        Dim logFilePath As String = logFolder & "\PMSWNET_LOG.txt"
        ' Check and create directory if it doesn't exist
        If Not System.IO.Directory.Exists(logFolder) Then
            System.IO.Directory.CreateDirectory(logFolder)
        End If

        Try
            ' Call ClearLogFile before appending the exception message, while the file's times still tell its age
            If System.IO.File.Exists(logFilePath) Then ClearLogFile(logFilePath)

            ' Write the error message to the log file
            Using fs As New IO.FileStream(logFilePath, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)
                Using writer As New IO.StreamWriter(fs)
                    ' Each entry is a single line: timestamp, project, form, function, then the
                    ' message, separated by colons.
                    Dim logEntry As String = $"{DateTime.Now}:{projectName}: {FormName} : {functionName} : {exceptionMessage}"
                    writer.WriteLine(logEntry)
                End Using
            End Using
        Catch ex As Exception
            ' If writing fails, append the error together with the original message
            Using writer As New System.IO.StreamWriter(logFilePath, True)
                writer.WriteLine($"An error occurred while writing to the log file: {ex.Message} : {functionName} : {FormName} :{projectName} : {exceptionMessage}")
            End Using
        End Try
    End Sub
    ''' <summary>
    ''' Returns OrgRate when it is positive and at least one row has schemewisetaxplan above 0;
    ''' otherwise it returns SaleRate. OrgRate 120 and SaleRate 100 with one flagged row give 120;
    ''' OrgRate 0 gives 100.
    ''' </summary>
    Public Function RG_GetSaleRateDataTable(ByVal OrgRate As Double, ByVal SaleRate As Double, ByVal rs As DataRow()) As Double
        'On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim SaleRateWithSchm As Double = 0
        If OrgRate > 0 Then

            Dim IsExist As Boolean = False
            For Each d In rs
                If d("schemewisetaxplan") > 0 Then
                    IsExist = True
                    Exit For
                End If
            Next

            If IsExist Then
                SaleRateWithSchm = OrgRate
            End If
        End If

        If SaleRateWithSchm > 0 Then
            Return SaleRateWithSchm
        Else
            Return SaleRate
        End If
    End Function

    ''' <summary>
    ''' Always returns a DataTable, which is empty on failure. Fill errors are logged with "1:" and
    ''' errors opening the connection with "2:". TableName is applied only when non-empty.
    ''' </summary>
    Public Function RunSql(ByVal query As String, Optional ByVal Connstr As String = "", Optional ByVal TableName As String = "") As DataTable
        Dim dt As DataTable = New DataTable
        Dim cmnd As OleDb.OleDbCommand
        Dim dAdpt As OleDb.OleDbDataAdapter
        Try
            Dim conn As System.Data.OleDb.OleDbConnection
            conn = New System.Data.OleDb.OleDbConnection
            conn = New System.Data.OleDb.OleDbConnection

            'Establishing the connection to DB. 
            conn.ConnectionString = Connstr

            'Opens connection
            If conn.State = Data.ConnectionState.Closed Then
                conn.Open()
            End If

            cmnd = New OleDb.OleDbCommand(query, conn)
            dAdpt = New OleDb.OleDbDataAdapter(cmnd)

            ' The inner Try keeps a failed Fill from skipping the Close below.
            Try
                dAdpt.Fill(dt)
                If TableName.Length > 0 Then
                    dt.TableName = TableName
                End If
            Catch ex As Exception
                LogMessage("1:" & ex.Message, "RunSql", "SK_ModGlobal", "PmsRenrevia")
            End Try

            'Closes connection
            If conn.State = Data.ConnectionState.Open Then
                conn.Close()
            End If

        Catch ex As Exception
            LogMessage("2:" & ex.Message, "RunSql", "SK_ModGlobal", "PmsRenrevia")
        Finally

        End Try
        Return dt
    End Function

    Public Sub ClearLogFile(ByVal logFilePath As String)
        ' The limit is 30 * 1024 * 1024 = 31,457,280 bytes. The age test uses TimeSpan.Days, so
        ' only complete days count, and a file must be at least 31 days old to be cleared.
        Dim fileSizeLimit As Long = 30 * 1024 * 1024 ' 30 MB in bytes
        Dim timeLimit As Integer = 30 ' Days

        ' Check if the log file exists
        If System.IO.File.Exists(logFilePath) Then
            Dim logFileInfo As New System.IO.FileInfo(logFilePath)

            ' Check file size
            If logFileInfo.Length > fileSizeLimit OrElse (DateTime.Now - logFileInfo.CreationTime).Days > timeLimit Then
                ' Log file exceeds 30 MB or is older than 30 days
                ' Clear the file by overwriting it with an empty string
                System.IO.File.WriteAllText(logFilePath, String.Empty)
                ' Rewriting an existing file keeps its creation time, so the time is reset here to
                ' make the age check start counting again from the clear.
                System.IO.File.SetCreationTime(logFilePath, DateTime.Now)
                ' This call re-enters LogMessage, which calls ClearLogFile again. That second pass
                ' finds the file just emptied and its creation time reset, so the recursion stops
                ' after one round.
                LogMessage($"Logfile cleared: {logFilePath}", "RunSql", "SK_ModGlobal", "PmsRenrevia")
            End If
        Else
            ' Log file does not exist
            LogMessage($"Logfile does not exist: {logFilePath}", "RunSql", "SK_ModGlobal", "PmsRenrevia")
        End If
    End Sub
End Module
