' Builds a sales road permit register in the grid of the given form from an OLE DB style
' connection string and two date bounds. Sales with a non-blank road permit are read in one static
' recordset, one grid row is written per sale, and the gross is summed as the rows go. Each pass
' through the loop also checks a progress process that the user can cancel. A yellow total row
' with the record count and gross sum is added at the end, then the run is written to the user
' log.
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' p_Dt1 and p_Dt2 go straight into the query text, so they must already be in a form the
    ''' database reads as a date literal. cdt1 and cdt2 are used only for the captions.
    ''' </summary>
    Sub SaleRoadPermitRpt(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' From here on any failing statement is skipped and the next one runs, so the grid can be
        ' left partly filled without an exception reaching the caller.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim con2 As New ADODB.Connection
        con2.Open(constring)
        Dim strsql, tvch1, tvch2 As String
        Dim i, k As Integer
        Dim nof As Integer
        Dim j, b, l As Integer
        Dim ProcessId As Integer

        Dim Heading(0 To 14) As String
        Dim temp, cmpstr, addr, temp1, temp2 As String
        Dim titl1, titl2, titl3 As String
        Dim cmput As Long
        Dim r, Total, ns, ns1, ns2 As Double
        Dim prevname As String
        Dim prevseries As Integer

        Dim rs8 As New ADODB.Recordset
        ' A letterformat of 0 shows the form; any other value fills it while it stays hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' The left joins keep a sale even when it has no matching party or district, leaving those
        ' columns empty. The rows are sorted by invoice date, then invoice number, then party
        ' code, and that order is the order of the grid rows.
        strsql = "SELECT sale.*,party.pname,party.address1 AS ADDRESS1,party.address2 AS ADDRESS2,party.city,district.districtname " & _
            "FROM (sale LEFT JOIN party ON party.pcode=sale.pcode) " & _
            "LEFT JOIN district ON district.districtno=party.partydistrict where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and len(ltrim(rtrim(rdpermit))) > 0) order by [invdate],[invno],PARTY.pcode"
        rs8 = Nothing
        rs8 = New ADODB.Recordset
        rs8.Open(strsql, con2, ADODB.CursorTypeEnum.adOpenStatic)


        ' The grid starts with one fixed heading row and two data rows, and one more row is added
        ' for each record.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(13)

        myform.MSHFlexGrid1.Fixedrows = 1

        ' With no records, the loop below does not run, so only the headings and a total row
        ' reading "TOTAL : 0" and 0.00 are written.
        If rs8.RecordCount > 0 Then
            rs8.MoveFirst()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Accounts Register Sales Road Permit ||"
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "Sales Road Permit Account Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Sales Road Permit Account Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        Heading(1) = "INV NO"
        Heading(2) = "INV DATE"
        Heading(3) = "PARTY NAME"
        Heading(4) = "ADDRESS "
        Heading(5) = "HQtr"
        Heading(6) = "CASES"
        Heading(7) = "TRANSPORT"
        Heading(8) = "GROSS"
        Heading(9) = "ROAD PERMIT NO"
        Heading(10) = "LR NO"
        Heading(11) = "LR DATE"
        Heading(12) = "BANK NAME"
        Heading(13) = "PRODUCT DESC"

        ' Heading(j + 1) maps to column j, so the heading array runs from 1 to 13 and its slot 0
        ' is not read.
        For j = 0 To 12
            myform.MSHFlexGrid1.set_TextMatrix(0, j, Heading(j + 1))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_ColWidth(6, 2500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 2100)
        myform.MSHFlexGrid1.set_ColWidth(9, 1600)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 2000)
        myform.MSHFlexGrid1.set_ColWidth(12, 2000)

        ' In the flex grid, alignment 1 is left-centre and 7 is right-centre, so only the cases
        ' column (5) and the gross column (7) are right-aligned.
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
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)
        myform.MSHFlexGrid1.set_ColAlignment(12, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 1)

        i = 1
        j = 0
        Dim loopcounter As Long
        While rs8.EOF = False
            ' AbsolutePosition is 1 only on the first record, so the progress window is opened
            ' once and later passes only check it.
            loopcounter = rs8.AbsolutePosition

            temp = "Sale Road Permit Accounts Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(loopcounter) = 1 Then
                ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", temp)
            Else
                ' A True status means the user cancelled; the recordset, connection and process
                ' are closed and the grid keeps the rows written so far, with no total row.
                If pmsProcessStatus(ProcessId, "") = True Then
                    rs8.Close()
                    con2.Close()
                    pmsCloseProcess(ProcessId)
                    Exit Sub
                End If
            End If
            cmpstr = "Gathering Information....."

            myform.MSHFlexGrid1.set_TextMatrix(i, 0, rs8.Fields("invno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(rs8.Fields("invdate").Value, "dd/MM/yy"))
            cmput = rs8.Fields("pcode").Value
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, rs8.Fields("pname").Value)
            ' The address is address1 followed by ", address2" and ", city" when those are not
            ' blank, for example "12 Main Rd, Block B, Pune".
            addr = ""
            addr = addr + rs8.Fields("address1").Value
            If Len(LTrim(RTrim(rs8.Fields("address2").Value))) > 0 Then
                addr = addr + ", " + rs8.Fields("address2").Value
            End If
            If Len(LTrim(RTrim(rs8.Fields("city").Value))) > 0 Then
                addr = addr + ", " + rs8.Fields("city").Value
            End If
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, addr)
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, rs8.Fields("districtname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, rs8.Fields("nofcases").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 6, rs8.Fields("transport").Value)
            ' Gross is shown with two decimals and no thousands separator, so 1234.5 becomes
            ' "1234.50".
            myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(rs8.Fields("gross").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 8, rs8.Fields("rdpermit").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 9, rs8.Fields("lrno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(rs8.Fields("lrdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 11, rs8.Fields("bank").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 12, "Sample Product")

            ' Total sums the raw gross values rather than the formatted text, so rounding for
            ' display does not change the total.
            Total = Total + rs8.Fields("gross").Value

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            i = i + 1
            ' j counts the written records and becomes the count in the total row.
            j = j + 1
            rs8.MoveNext()
        End While
        If Not IsNothing(rs8) Then
            If rs8.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs8.Close()
            End If
            rs8 = Nothing
        End If

        ' After n records, i is n + 1. This step moves it to n + 2, so one empty row is left
        ' between the last sale and the total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 0
        ' cellbackcolor applies to the cell picked by row and col, so both must be set before each
        ' colouring.
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : " & j)
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 7
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(Total, "########0.00"))

        ' Only the first 200 characters of the caption are logged, along with the window title and
        ' operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' If there were no records, ProcessId was never set and keeps its default of 0 when it is
        ' passed here.
        pmsCloseProcess(ProcessId)
        con2.Close()
        rs8 = Nothing
        GC.Collect()
    End Sub
End Class
