' Checks whether a named table exists through ADOX, builds a comma-separated product and quantity
' summary for one invoice of four transaction kinds, and drives a group trial balance report.
' TrailBalance_Main opens a connection and settles the date range from its arguments, the company
' year or a date dialog. It then shows a selection form, reads the user's ticks back from that
' form's grids, pushes them onto a display stack and passes them to TrailBalance. All three
' functions run under On Error Resume Next, so a failing call falls through to the next statement
' instead of raising. The values cdt1, cdt2 and retval11 are not locals, so they keep their values
' between calls.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Walks the catalog's tables and returns True on the first match, closing the connection
    ''' before leaving; when nothing matches, the result stays at the Boolean default of False.
    ''' </summary>
    Public Function MR_PMSCheckTable(ByRef tblName As String, ByRef constring As String, Optional ByRef ClearIfTableFound As Boolean = True) As Boolean
        On Error Resume Next

        Dim cat As Object
        Dim cn As Object
        Dim tbl As Object

        cat = CreateObject("ADOX.Catalog")
        cn = CreateObject("ADODB.Connection")

        cn.open(constring)
        cat.activeconnection = cn

        For Each tbl In cat.tables
            ' Both names are lower-cased, so "Sale" and "SALE" count as the same table.
            If LCase(tbl.Name) = LCase(tblName) Then
                MR_PMSCheckTable = True
                cn.close()
                Exit Function
            End If
        Next

        cat = Nothing

        cn.close()
        cn = Nothing

    End Function


    ''' <summary>
    ''' Chooses one of four queries from P_Tbl after upper-casing it, and joins each row's product
    ''' name and quantity with "-". The pairs are then joined with commas, so two rows Soap/3 and
    ''' Oil/2 give "Soap-3,Oil-2". An unrecognised P_Tbl opens no query, cnt stays 0 and the
    ''' function returns without a value.
    ''' </summary>
    Public Function Sk_InvSummaryAsString(ByVal Constring As String, ByRef P_Inv As Object, ByRef P_Tbl As Object) As Object
        On Error Resume Next
        Dim val, val1, val2 As String
        Dim cnt As Integer
        Dim Con As New ADODB.Connection
        Dim Rs As New ADODB.Recordset

        Con.Open(Constring)
        Select Case UCase(P_Tbl)
            Case "SALE"
                ' Doubling single quotes keeps an invoice number that contains a quote inside the
                ' SQL literal, and P_Inv & "" turns Nothing into an empty string.
                Rs.Open("Select Product.Pname As Product , Saledetail.Quantity As Qty From Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1 Where Saledetail.Invno = '" & Replace(P_Inv & "", "'", "''") & "'", Con, ADODB.CursorTypeEnum.adOpenStatic)
                ' A static cursor is used so RecordCount gives the actual row count that gates the
                ' loop below.
                cnt = Rs.RecordCount
            Case "TRANSFEROUT"
                If Not IsNothing(Rs) Then
                    Rs.Close()
                    Rs = New ADODB.Recordset
                End If
                Rs.Open("Select Product.Pname As Product ,Transferoutdetail.Quantity As Qty From Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1 Where Transferoutdetail.Invno = '" & Replace(P_Inv & "", "'", "''") & "'", Con, ADODB.CursorTypeEnum.adOpenStatic)
                cnt = Rs.RecordCount
            Case "PURCHASE"
                If Not IsNothing(Rs) Then
                    Rs.Close()
                    Rs = New ADODB.Recordset
                End If
                ' Purchase and transfer-in rows are found through the header's sno rather than
                ' Invno, and take qtybilled as the quantity.
                Rs.Open("Select Product.Pname As Product ,Purchasedetail.qtybilled As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Purchase.sno = '" & Replace(P_Inv & "", "'", "''") & "'", Con, ADODB.CursorTypeEnum.adOpenStatic)
                cnt = Rs.RecordCount
            Case "TRANSFERIN"
                If Not IsNothing(Rs) Then
                    Rs.Close()
                    Rs = New ADODB.Recordset
                End If
                Rs.Open("Select Product.Pname As Product ,Transferindetail.qtybilled As Qty From Transferin INNER JOIN (Transferindetail INNER JOIN Product On Transferindetail.Pno1 = Product.Pno1) On Transferin.Sno = Transferindetail.Sno Where Transferin.sno = '" & Replace(P_Inv & "", "'", "''") & "'", Con, ADODB.CursorTypeEnum.adOpenStatic)
                cnt = Rs.RecordCount
        End Select
        If cnt > 0 Then
            Do While Rs.EOF = False
                val1 = Rs.Fields("Product").Value
                val2 = Rs.Fields("Qty").Value
                val = val1 & "-" & val2
                ' The first pair starts the string and later pairs get a leading comma, so the
                ' result has no separator at either end.
                If Sk_InvSummaryAsString = "" Then
                    Sk_InvSummaryAsString = val
                Else
                    Sk_InvSummaryAsString = Sk_InvSummaryAsString & "," & val
                End If
                Rs.MoveNext()
            Loop
        End If
        Rs.Close()
        Con.Close()
    End Function

        ''' <summary>
        ''' Returns retval11 holding the updated stack depth and record array, or nothing when the
        ''' connection fails, the date dialog is cancelled or the selection form is rejected or
        ''' empty.
        ''' </summary>
        Public Function TrailBalance_Main(myform As Object, constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, DispStack As Object, DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional letterformat As Integer = 0)
        On Error Resume Next

        Dim val As String
        Dim strSQL As String

        Dim Cnt, bsys As Integer
        Dim GrpOrder, strCol, strWd, strFormat As String
        Dim selsr As Date
        Dim val1, val2 As String
        Dim format1 As Integer
        Dim I As Integer
        Const myrptname = "Group Trial"

        Dim PmsErrLog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' A failed Open raises no error here, so the state check is what stops the report.
        If cn.State <> ADODB.ObjectStateEnum.adStateOpen Then Exit Function

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""

        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        ' When the passed dates are missing or equal to the default midnight value, the company's
        ' yearfrom and yearto are used instead, and selsr is set to yearfrom. Either way the date
        ' dialog follows, and a return of 5 ends the report.
        If UseReportDateUniv = False Then
            Dim cm_dt As New ADODB.Recordset
            strSQL = "SELECT yearfrom, yearto,prefix From company"
            cm_dt.Open(strSQL, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = cm_dt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cm_dt.Fields("yearto").Value
                cdt1.AddDays(1)
                selsr = (cm_dt.Fields("yearfrom").Value)
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cm_dt.Close()
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With UseReportDateUniv set, the dialog only appears when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        ' val2 holds the start date and val1 the end date, both as MM/dd/yyyy strings.
        val2 = Format$(cdt1, "MM/dd/yyyy")
        val1 = Format$(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        strSQL = "Select groupaccount.groupname, groupaccount.groupaccno from groupaccount order by groupaccount.groupname"

        ' Column titles, formats and widths for the group list; strCol supplies the two tickable
        ' options shown with it.
        GrpOrder = "Group Name, Group No"
        strFormat = "1, 1"
        strWd = "3000, 1000"
        strCol = "|SL|SALE,|SL|TOUT"
        val = "Select Invoice Type Group Wise Report "

        ' Passes the option lists and the group query to Sk_LoadCusparty; the choices made there
        ' are read back from the grids of SK_FrmCusparty below.
        Call Sk_LoadCusparty("Only Dr, Only Cr, |SL| All", 1, "Select Type", "3000", "1", 2, cn, 0, "", "", strSQL, 0, GrpOrder, strWd, strFormat, 1, cn, strCol, 1, "", "3000", "1", 1, cn, "Avoid Discontinue Party", 1, "", "3000", "1", 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, val, "", "", False)

        ' Rejecting the form, or a first grid holding only its header row, ends the report with
        ' the connection closed.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        Dim ctag, fcol As Integer
        Dim F3Val As String
        ctag = 0
        ' ctag records the ticks in rows 1 and 2: 1 for the first only, 2 for the second only, 3
        ' for both and 0 for neither.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then ctag = 1
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then ctag = 2
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then ctag = 3
        fcol = 0
        ' fcol is 1 when the first row is ticked, otherwise 2 when the second is, otherwise 0, so
        ' the first row wins if both are ticked.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            fcol = 1
        Else
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                fcol = 2
            Else
                fcol = 0
            End If
        End If
        Cnt = 0
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        ' Builds a ", "-separated list from column 3 of every ticked group row, so ticked groups
        ' 12 and 15 give "12, 15"; Cnt counts the ticks.
        For I = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                If F3Val = "" Then
                    F3Val = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                Else
                    F3Val = F3Val & ", " & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                End If
                bsys = bsys + 1
                Cnt = Cnt + 1
            End If
        Next I

        ' With no group ticked, every group row is taken, so an empty selection means all groups.
        If Cnt = 0 Then
            For I = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If F3Val = "" Then
                    F3Val = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                Else
                    F3Val = F3Val & ", " & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                End If
                bsys = bsys + 1
            Next I
        End If

        Dim tot_val As Object

        tot_val = F3Val
        format1 = 1
        ' format1 defaults to 1 and drops to 0 when the first row of the fourth grid is ticked.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            format1 = 0
        End If
        Sk_ModCusparty.SK_FrmCusparty.Close()
        cn.Close()
        ' Pushes a new frame whose slot 0 holds the report name tagged "|PMS|5" and whose slots 1
        ' to 11 hold the same form, connection string and values passed to TrailBalance on the
        ' next line.
        DispStack += 1
        DispRecord(DispStack, 0) = myrptname & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = val2
        DispRecord(DispStack, 4) = val1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(fcol)
        DispRecord(DispStack, 8) = CStr(tot_val)
        DispRecord(DispStack, 9) = CStr(selsr)
        DispRecord(DispStack, 10) = CStr(ctag)
        DispRecord(DispStack, 11) = CStr(format1)
        TrailBalance(myform, constring, val2, val1, cdt1, cdt2, fcol, tot_val, selsr, ctag, format1, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is cleared, filled with the stack depth and the record array, and returned to
        ' the caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11


    End Function

End Class
