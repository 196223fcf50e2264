' Collects the inputs for an account ledger report and passes them to SK_AccountLedger. The date
' range comes from the caller, from the company table's year bounds, or from Sk_CallDateDialog. A
' party picker is then loaded through Sk_LoadCusparty, and the ticked rows in SK_FrmCusparty's
' grids are read back into a comma list of codes and an OR filter on party names. The choices are
' pushed as a new row onto the caller's DispRecord stack, and retval11 carries back the new depth
' and the array.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns retval11 with key "1" holding the incremented DispStack and key "2" holding
    ''' DispRecord; if the dialog returns 5 or the picker has no data rows, it exits early without
    ''' returning a value.
    ''' </summary>
    Function SK_AccountLedger_Main(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cnx As New ADODB.Connection
        Dim RSx As ADODB.Recordset
        Dim SQLString As Object
        Dim fc1 As Object
        Dim fc2 As Object
        Dim iCounter As Object
        Dim CollString1 As String
        Dim CollString2 As String
        Dim PartySql As Object
        Dim PartyHeads As Object
        Dim PartyWidths As Object
        Dim PartyFlags As Object
        Dim PartyOptions As Object
        Dim PartyButton As Object
        Dim PartyWidth As Object
        Dim PartyMode As Object
        Dim PartyFilter As Object
        Dim once As Object
        Dim seconed As Object
        Dim ThingString As Object
        cnx.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            RSx = New ADODB.Recordset
            SQLString = "SELECT yearfrom, yearto,prefix From company"
            RSx.Open(SQLString, cnx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date equals the time-only value 12:00:00 AM, so this test catches a range
            ' the caller left empty.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = RSx.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RSx.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = RSx.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RSx.Close()
            ' The date dialog is shown whether or not the company year was used, and a result of 5
            ' cancels the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnx.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnx.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the culture's date separator, so day 5
        ' of month 3 becomes "03/05/" followed by the four-digit year.
        fc1 = Format(cdt1, "MM\/dd\/yyyy")
        fc2 = Format(cdt2, "MM\/dd\/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2
        PartySql = "Select Party.Pname,Party.Pcode,Party.accounttype From Party Order By Party.Pname"
        PartyHeads = "PARTY NAME,PCODE,ACCTYPE"
        PartyWidths = "3500,1,1"
        PartyFlags = "1,1,1"
        PartyOptions = "DAILY,|SL|MONTHLY"
        PartyButton = "SELECT"
        PartyWidth = "3500"
        PartyMode = "1"
        Sk_LoadCusparty(PartySql, 0, PartyHeads, PartyWidths, PartyFlags, 1, cnx, 1, "", "", PartyOptions, 1, PartyButton, PartyFilter, PartyMode, 2, cnx, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A grid with one row has only its header, so there are no parties to choose.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cnx.Close()
            Exit Function
        End If
        ' once becomes 5 when any row is ticked in column 1; if none are ticked, every listed
        ' party is included.
        once = 0
        For iCounter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCounter, 1) = 1 Then
                once = 5
                Exit For
            End If
        Next iCounter
        For iCounter = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If once = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCounter, 1) = 1 Then
                If CollString1 = "" Then
                    CollString1 = Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCounter, 3))
                Else
                    CollString1 = CollString1 & "," & Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCounter, 3))
                End If
                If CollString2 = "" Then
                    ' Quotes are doubled for the SQL literal, so parties A and O'Neil give "Party
                    ' = 'A' Or Party = 'O''Neil'".
                    CollString2 = "Party = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCounter, 2), "'", "''") & "'"
                Else
                    CollString2 = CollString2 & " Or Party = '" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCounter, 2), "'", "''") & "'"
                End If
                ' Any included row whose column 4 reads 20 sets seconed to 5; otherwise it stays
                ' Nothing, and CStr turns that into "".
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCounter, 4)) = 20 Then
                    seconed = 5
                End If
            End If
        Next iCounter
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            ThingString = 1
        End If
        ' Row 2 is checked after row 1, so if both options are ticked, ThingString ends as 2.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            ThingString = 2
        End If
        SK_FrmCusparty.Close()
        cnx.Close()
        ' DispStack is ByVal, so the caller sees the new depth only through retval11, while writes
        ' into the DispRecord array reach the caller's array.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Account Ledger |PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(fc1)
        DispRecord(DispStack, 4) = CStr(fc2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CollString1
        DispRecord(DispStack, 8) = CollString2
        DispRecord(DispStack, 9) = CStr(seconed)
        SK_AccountLedger(myform, constring, fc1, fc2, cdt1, cdt2, CollString1, CollString2, seconed, ThingString, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is shared state and is cleared so that no earlier call's entries remain.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
