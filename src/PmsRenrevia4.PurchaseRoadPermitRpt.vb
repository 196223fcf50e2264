' Builds a purchase road-permit register in a grid on a caller-supplied form. It queries purchases
' in a date range that have a non-blank road permit number, joined to their party details, and
' writes one grid row per purchase. It then appends a yellow total row holding the record count
' and the summed gross. A progress dialog is opened on the first record and polled on each later
' one, so cancelling stops the report early. With Option Strict Off, myform is late bound, so
' members such as MSHFlexGrid1 and Label3 are resolved only at run time.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Globalization
Partial Public Class PmsRenrevia4
	
    Public Sub PurchaseRoadPermitRpt(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that raises is skipped and execution continues. Err keeps the last error,
        ' so the single check after the recordset opens also catches earlier failures, such as the
        ' connection open or a date parse.
        On Error Resume Next
        Dim g As clsPmsErrorLog = New clsPmsErrorLog
        Dim Dbcon As ADODB.Connection = New ADODB.Connection
        Dbcon.Open(constring)
        Dim sqlstr As String
        Dim i As Integer, RowCounter As Integer
        Dim p As Long
        Dim addr As String, olddate As Date
        Dim w5 As Double, w6 As String
        Dim PMSGRPfr, PMSGRPto As String
        Dim pbarvalue As Integer, invcount As Integer
        Dim p1 As Long
        Dim curRecNo As Integer, ltcase As String
        Dim rssum As New ADODB.Recordset
        Dim pdate As String = ""
        Dim pdate1 As String = ""
        Dim pdate2 As String = ""
        Dim pdate3 As String = ""
        Dim pdate4 As String = ""
        Dim grosstot As Double = 0
        Dim Colname(14) As String
        Dim clm As Integer = 0

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        sqlstr = "select count(*) as pq from purchase LEFT JOIN PARTY ON PARTY.PCODE =PURCHASE.PCODE where (sdate between ? and ?  and len(ltrim(rtrim(rdpermitno))) > 0)"
        ' The LEFT JOIN keeps purchases with no matching party, leaving the party columns null.
        ' The ltrim/rtrim length test drops permit numbers that are empty or all spaces. BETWEEN
        ' includes both bounds, and rows come out ordered by date, then party code.
        sqlstr = "select purchase.*,PARTY.PNAME,PARTY.ADDRESS1,PARTY.ADDRESS2,PARTY.CITY,party.bstno from purchase LEFT JOIN PARTY ON PARTY.PCODE =PURCHASE.PCODE where (sdate between ? and ?  and len(ltrim(rtrim(rdpermitno))) > 0) order by [sdate],PARTY.pcode"
        Dim cmd As ADODB.Command = New ADODB.Command
        cmd.ActiveConnection = Dbcon
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmd.CommandText = sqlstr
        ' p_Dt1 and p_Dt2 are parsed with the invariant culture rather than the user's locale, so
        ' they must be in a form that culture accepts, such as ISO year-month-day.
        cmd.Parameters.Append(cmd.CreateParameter("pdt1", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , DateTime.Parse(Trim(p_Dt1), CultureInfo.InvariantCulture)))
        cmd.Parameters.Append(cmd.CreateParameter("pdt2", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , DateTime.Parse(Trim(p_Dt2), CultureInfo.InvariantCulture)))
        rssum = Nothing
        rssum = New ADODB.Recordset
        ' A static cursor is opened so that RecordCount and AbsolutePosition return real values;
        ' the progress logic below depends on AbsolutePosition.
        rssum.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If Dbcon.State = 1 Then Dbcon.Close()
            Exit Sub
        End If
        ' The grid starts with a header row and two blank rows. Each record adds one more row, so
        ' there is always a spare row after the last one written.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(14)
        myform.MSHFlexGrid1.FixedRows = 1
        If rssum.RecordCount > 0 Then rssum.MoveFirst()
        myform.Text = "||Accounts Register Purchase Road Permit ||"
        If h_cdt1 = cdt1 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Purchase Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Purchase Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        Colname(1) = "SNO"
        Colname(2) = "S Date"
        Colname(3) = "INV NO"
        Colname(4) = "INV DATE"
        Colname(5) = "COMPANY NAME"
        Colname(6) = "ADDRESS & PLACE"
        Colname(7) = "CASES"
        Colname(8) = "TRANSPORT"
        Colname(9) = "GROSS"
        Colname(10) = "ROAD PERMIT NO"
        Colname(11) = "LR NO"
        Colname(12) = "LR DATE"
        Colname(13) = "PRODUCT DESC"
        Colname(14) = "VAT NO"
        ' Colname is filled from index 1 while grid columns start at 0, hence the clm + 1 offset.
        For clm = 0 To 13
            myform.MSHFlexGrid1.set_TextMatrix(0, clm, Colname(clm + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 3000)
        myform.MSHFlexGrid1.set_ColWidth(5, 3000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 3000)
        myform.MSHFlexGrid1.set_ColWidth(8, 2500)
        myform.MSHFlexGrid1.set_ColWidth(9, 2500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1200)
        myform.MSHFlexGrid1.set_ColWidth(11, 1100)
        myform.MSHFlexGrid1.set_ColWidth(12, 2200)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
        ' The gross column gets a different alignment from every other column, both in data cells
        ' and in the fixed header.
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)
        myform.MSHFlexGrid1.set_ColAlignment(12, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 1)
        myform.MSHFlexGrid1.set_ColAlignment(13, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 1)
        RowCounter = 1
        invcount = 0
        Do While rssum.EOF <> True
            curRecNo = rssum.AbsolutePosition
            p1 = curRecNo

            pdate2 = "Purchase Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            pdate1 = pdate2
            ' The first record, at AbsolutePosition 1, opens the progress dialog and keeps its
            ' handle in pbarvalue. Every later record polls that handle to see whether the user
            ' cancelled.
            If Val(p1) = 1 Then
                pbarvalue = pmsSetProcess("Please Wait !!! Preparing Report.....", pdate1)
            Else
                If pmsProcessStatus(pbarvalue, "") = True Then
                    ' Leaving here skips the total row and the log entry.
                    If rssum.State = 1 Then rssum.Close()
                    Dbcon.Close()
                    Exit Sub
                End If
            End If
            w6 = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 0, rssum.Fields("sno").value)
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 1, Format(rssum.Fields("sdate").value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 2, rssum.Fields("invno").value)
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 3, Format(rssum.Fields("invdate").value, "dd/MM/yy"))
            p = rssum.Fields("pcode").value
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 4, rssum.Fields("pname").value)
            addr = ""
            ' The address is joined with comma separators, and address2 and city are added only
            ' when non-blank. For example, address1 "12 Main St" with a blank address2 and city
            ' "Pune" gives "12 Main St, Pune".
            addr = addr + rssum.Fields("address1").value
            If Len(LTrim(RTrim(rssum.Fields("address2").value))) > 0 Then addr = addr + ", " + rssum.Fields("address2").value
            If Len(LTrim(RTrim(rssum.Fields("city").value))) > 0 Then addr = addr + ", " + rssum.Fields("city").value
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 5, addr)
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 6, rssum.Fields("nofcases").value)
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 7, rssum.Fields("transport").value)
            ' Gross is shown with exactly two decimals and no thousands separators, so 1234.5
            ' becomes "1234.50".
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 8, Format(rssum.Fields("gross").value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 9, rssum.Fields("rdpermitno").value)
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 10, rssum.Fields("lrno").value)
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 11, Format(rssum.Fields("lrdate").value, "dd/MM/yy"))
            ' The product description is fixed text, the same on every row, and is not read from
            ' the record.
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 12, "H. L. Medicine")
            ' The unformatted gross is accumulated here; the total is formatted only when the
            ' total row is written.
            grosstot = grosstot + rssum.Fields("gross").value
            myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 13, rssum.Fields("BSTNO").value)
            ' The grid grows by one row before RowCounter advances, which keeps one empty row
            ' beyond the row just written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            RowCounter = RowCounter + 1
            invcount = invcount + 1

            rssum.MoveNext()

        Loop
        If IsNothing(rssum) = False Then
            If rssum.State = 1 Then rssum.Close()
            rssum = Nothing
        End If
        ' RowCounter is advanced past the spare row, leaving a blank line between the data and the
        ' total. With two records, the loop ends with RowCounter at 3 and 5 grid rows; the total
        ' then goes in row 4 of 6. With no records, the total lands in row 2.
        RowCounter = RowCounter + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The cell background colour applies to the current Row and col, so both are set before
        ' each cell is coloured.
        myform.MSHFlexGrid1.Row = RowCounter
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        ' invcount counts the records written, which is the same as the number of data rows.
        myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 4, "TOTAL : " & Val(invcount))

        myform.MSHFlexGrid1.Row = RowCounter
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(RowCounter, 8, Format(grosstot, "########0.00"))

        ' The dialog is closed only on this normal path; the cancel path leaves the method
        ' earlier.
        Call pmsCloseProcess(pbarvalue)

        ' The log entry takes the form caption and at most the first 200 characters of the heading
        ' label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Dbcon.Close()
        rssum = Nothing
        ' A garbage collection is forced after the recordset and connection references have been
        ' dropped.
        GC.Collect()
    End Sub
End Class
