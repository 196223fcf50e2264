' Builds a date-wise stock register in a grid on the passed form: one row per transaction date
' and, for every product that moved in the period, six column groups for opening balance,
' purchase, sale, transfer out, credit note and closing balance. RG_DateWisePrdStock first queries
' the products to size and label the grid, then queries the distinct dates. For each date and
' product it fills the cells with one aggregate query per movement type and keeps a running
' closing figure in MyPnoQty. RG_OpenDateWiseRs runs both period queries with their date
' placeholders bound as parameters. Option Strict Off allows the late-bound calls on Form11.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Form11 must expose Label3 and MSHFlexGrid1. p_Dt1 and p_Dt2 must be invariant-culture date
    ''' strings for RG_OpenDateWiseRs, while cdt1 and cdt2 are only shown in the captions.
    ''' </summary>
    Public Sub RG_DateWisePrdStock(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal frDt As String, ByVal LoginOperator As String)
        'Code added for showing 0 balance(qty) if stock not exists at perticular date 
        Dim n As Integer
        ' No runtime error reaches the caller. A failing statement is skipped and execution
        ' continues with whatever state it left behind.
        On Error Resume Next
        Dim o As New clsPmsErrorLog
        Dim Dbclass
        Dim rs1 As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim rsTmp As ADODB.Recordset
        Dim lconn As New ADODB.Connection
        Dim i, myPrBal, cnt7, myInd As Integer, strSql As String
        Dim pName As String
        Dim myProc As Integer, saveMsg As String, savenValue As Double, SavePnoBal As Double
        Dim Mypno() As Object
        Dim MyPnoQty() As Object
        lconn.Open(constring)

        rs1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        rsTmp = New ADODB.Recordset

        ' Rebuilds Label3's font with the same name and size but bold.
        Form11.Label3.Font = New System.Drawing.Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, System.Drawing.FontStyle.Bold)
        Form11.text = "|| Date Wise Product Stock Summary Account Register ||"
        Form11.Label3.text = "Date Wise Product Stock Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        strSql = "SELECT distinct product.pname, product.pno1 FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1 " & "WHERE sale.invdate Between ? And ?" & " Union " & "SELECT distinct product.pname, product.pno1 FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1  " & "WHERE purchase.sdate Between ? And ?" & " union " & "SELECT distinct product.pname, product.pno1 FROM (transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1 " & "WHERE transferout.invdate Between ? And ? and postinginaccount=true" & " Union " & "SELECT distinct product.pname, product.pno1 FROM (credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1 " & "WHERE postinginaccount=true and credit.creditdate Between ? And ? ORDER by product.pname"
        rsTmp = Nothing
        rsTmp = New ADODB.Recordset
        ' Eight values because each of the four unioned selects has its own Between pair, and the
        ' placeholders bind left to right in this order.
        RG_OpenDateWiseRs(rsTmp, lconn, strSql, p_Dt1, p_Dt2, p_Dt1, p_Dt2, p_Dt1, p_Dt2, p_Dt1, p_Dt2)
        ' RecordCount is usable here because RG_OpenDateWiseRs opens a static cursor. Its value is
        ' the product count N that sizes the grid and the arrays.
        cnt7 = rsTmp.RecordCount

        ' Nothing moved in the period, so the method returns with the grid unsized and the form
        ' not shown.
        If cnt7 = 0 Then
            rsTmp.Close()
            lconn.Close()
            Exit Sub
        End If
        '-----------------
        Form11.MSHFlexGrid1.set_Cols((cnt7 * 6) + 1)

        Form11.MSHFlexGrid1.rows = 2
        ' myInd is the next header column to label. Column 0 holds the date, so product columns
        ' start at 1.
        myInd = 1
        ' ReDim with N gives N+1 slots. Every loop below runs 0 to UBound-1, so the last slot
        ' stays unused.
        ReDim Mypno(cnt7)
        ReDim MyPnoQty(cnt7)
        Form11.MSHFlexGrid1.Fixedrows = 1
        Form11.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
        Form11.MSHFlexGrid1.set_ColWidth(0, 1100)
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myProc = 0
        Form11.MSHFlexGrid1.WordWrap = True
        ' This first pass also records each pno1 in Mypno, in the recordset's pname order.
        Do While Not rsTmp.EOF
            Form11.MSHFlexGrid1.set_ColWidth(myInd, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(myInd, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(myInd, 7)
            Form11.MSHFlexGrid1.col = myInd
            Form11.MSHFlexGrid1.Row = 0
            ' Setting col and Row selects the header cell, so the yellow background marks only the
            ' opening and closing balance headers.
            Form11.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(0, myInd, rsTmp.Fields("pname").Value & Chr(13) & "OP BALANCE")
            Mypno(myProc) = rsTmp.Fields("pno1").Value
            myProc = myProc + 1
            myInd = myInd + 1
            rsTmp.MoveNext()
        Loop
        ' Each later group rewinds and walks the products in the same order, so product i sits in
        ' column 1+g*N+i. With N=3, OP BALANCE is columns 1-3, PURCHASE 4-6, SALE 7-9, TRANSFEROUT
        ' 10-12, CREDIT NOTE 13-15 and CL BALANCE 16-18, which is 19 = 3*6+1 columns.
        rsTmp.MoveFirst()
        Do While Not rsTmp.EOF
            Form11.MSHFlexGrid1.set_TextMatrix(0, myInd, rsTmp.Fields("pname").Value & Chr(13) & "PURCHASE")
            Form11.MSHFlexGrid1.set_ColWidth(myInd, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(myInd, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(myInd, 7)
            myInd = myInd + 1
            rsTmp.MoveNext()
        Loop
        rsTmp.MoveFirst()
        Do While Not rsTmp.EOF
            Form11.MSHFlexGrid1.set_TextMatrix(0, myInd, rsTmp.Fields("pname").Value & Chr(13) & "SALE")
            Form11.MSHFlexGrid1.set_ColWidth(myInd, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(myInd, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(myInd, 7)
            myInd = myInd + 1
            rsTmp.MoveNext()
        Loop

        rsTmp.MoveFirst()
        Do While Not rsTmp.EOF
            Form11.MSHFlexGrid1.set_TextMatrix(0, myInd, rsTmp.Fields("pname").Value & Chr(13) & "TRANSFEROUT")
            Form11.MSHFlexGrid1.set_ColWidth(myInd, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(myInd, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(myInd, 7)
            myInd = myInd + 1
            rsTmp.MoveNext()
        Loop
        rsTmp.MoveFirst()

        Do While Not rsTmp.EOF
            Form11.MSHFlexGrid1.set_TextMatrix(0, myInd, rsTmp.Fields("pname").Value & Chr(13) & "CREDIT NOTE")
            Form11.MSHFlexGrid1.set_ColWidth(myInd, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(myInd, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(myInd, 7)
            myInd = myInd + 1
            rsTmp.MoveNext()
        Loop
        rsTmp.MoveFirst()

        Do While Not rsTmp.EOF
            Form11.MSHFlexGrid1.set_TextMatrix(0, myInd, rsTmp.Fields("pname").Value & Chr(13) & "CL BALANCE")
            Form11.MSHFlexGrid1.set_ColWidth(myInd, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(myInd, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(myInd, 7)
            Form11.MSHFlexGrid1.col = myInd
            Form11.MSHFlexGrid1.Row = 0
            Form11.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myInd = myInd + 1
            rsTmp.MoveNext()
        Loop

        ' The taller header row, together with WordWrap, shows the Chr(13)-split header as two
        ' lines.
        Form11.MSHFlexGrid1.set_RowHeight(0, 800)
        ' The form is shown before the rows are filled, so rows appear while the date loop runs.
        Form11.Show()

        'MAIN CODING FOR GET POSITION QTY
        '-----------------
        strSql = "SELECT distinct invdate  " & _
               "FROM  sale " & _
        "WHERE sale.invdate Between ? And ?" & _
        " Union " & _
               "SELECT distinct invdate FROM transferout WHERE transferout.invdate Between ? And ? and postinginaccount=true" & _
         " Union " & _
               "SELECT distinct creditdate " & _
               " as invdate FROM credit WHERE postinginaccount=true and credit.creditdate Between ? And ?" & _
        " union " & _
              "SELECT distinct sdate as invdate  " & _
              "FROM  purchase " & _
        "WHERE sdate Between ? And ? "
        '-----------------
        rsTmp = Nothing
        rsTmp = New ADODB.Recordset

        ' The dates come from the union of sale, transfer-out, credit and purchase dates in the
        ' period, with each date listed once.
        RG_OpenDateWiseRs(rsTmp, lconn, strSql, p_Dt1, p_Dt2, p_Dt1, p_Dt2, p_Dt1, p_Dt2, p_Dt1, p_Dt2)
        ' myInd now points at the data row, starting at 1 under the fixed header. cnt7 is reused
        ' as the column cursor within each row.
        myInd = 1 : myProc = 0 : cnt7 = 0 : savenValue = 10
        myPrBal = 0
        Do While Not rsTmp.EOF
            ' AbsolutePosition is 1 on the first record, which selects the branch that opens the
            ' progress display.
            i = rsTmp.AbsolutePosition
            '--
            myProc = i
            saveMsg = "Date Wise Product Stock Summary Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If myProc = 1 Then

                n = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", saveMsg)
            Else
                ' On later rows, a True result from pmsProcessStatus ends the report early and
                ' releases the recordsets and the connection.
                If SK_ModGlobal.pmsProcessStatus(n, "") Then
                    SK_ModGlobal.pmsCloseProcess(n)
                    If Not IsNothing(rs2) AndAlso rs2.State = 1 Then rs2.Close()
                    rsTmp.Close()
                    lconn.Close()
                    Exit Sub
                End If
            End If
            cnt7 = 0
            ' The date occupies column 0, and each group loop below advances cnt7 across its N
            ' columns.
            Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, Format(rsTmp.Fields("invdate").Value, "dd/MM/yy"))
            cnt7 = cnt7 + 1
            ' The running closing figure restarts at zero for every date row.
            For i = 0 To UBound(Mypno) - 1
                MyPnoQty(i) = 0
            Next i
            For i = 0 To UBound(Mypno) - 1

                SavePnoBal = 0
                ' The opening balance comes from RG_ReturnPnoBal, passing frDt and the day before
                ' the row date in MM/dd/yy form.
                SavePnoBal = RG_ReturnPnoBal(constring, Mypno(i), frDt, Format(CDate(rsTmp.Fields("invdate").Value).AddDays(-1), "MM\/dd\/yy"))
                Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, SavePnoBal)
                ' The running total is read back from the cell text through Val, so whatever was
                ' written to the grid is what gets summed.
                MyPnoQty(i) = Val(MyPnoQty(i)) + Val(Form11.MSHFlexGrid1.get_TextMatrix(myInd, cnt7))
                cnt7 = cnt7 + 1
            Next i
            '------------------------
            For i = 0 To UBound(Mypno) - 1
                ' A recordset must be closed before it is replaced and reopened for the next
                ' product.
                If Not IsNothing(rs2) AndAlso rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                ' The date is embedded as a #MM/dd/yy# literal, and "\/" forces a literal slash
                ' whatever the culture's date separator is. The iif turns a null sum (no matching
                ' detail rows) into 0.
                rs2.Open("select iif(isnull(sum(qtybilled)),0,sum(qtybilled)) as qty from purchase left join purchasedetail on purchase.sno=purchasedetail.sno " & "where sdate=#" & Format(rsTmp.Fields("invdate").Value, "MM\/dd\/yy") & "# and pno1=" & Mypno(i), lconn, ADODB.CursorTypeEnum.adOpenStatic)
                ' The Else branch writes 0 when the query returns no row at all.
                If rs2.RecordCount > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, rs2.Fields("qty").Value)
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, 0)
                End If
                MyPnoQty(i) = Val(MyPnoQty(i)) + Val(Form11.MSHFlexGrid1.get_TextMatrix(myInd, cnt7))
                cnt7 = cnt7 + 1
            Next i
            '-----------------------
            For i = 0 To UBound(Mypno) - 1
                If Not IsNothing(rs2) AndAlso rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                rs2.Open("select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from sale left join saledetail on sale.invno=saledetail.invno " & "where invdate=#" & Format(rsTmp.Fields("invdate").Value, "MM\/dd\/yy") & "# and pno1=" & Mypno(i), lconn, ADODB.CursorTypeEnum.adOpenStatic)
                If rs2.RecordCount > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, rs2.Fields("qty").Value)
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, 0)
                End If
                ' Sales reduce the running figure.
                MyPnoQty(i) = Val(MyPnoQty(i)) - Val(Form11.MSHFlexGrid1.get_TextMatrix(myInd, cnt7))
                cnt7 = cnt7 + 1
            Next i
            '------------------------------
            For i = 0 To UBound(Mypno) - 1
                If Not IsNothing(rs2) AndAlso rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                ' Transfers out reduce the running figure and count only rows whose
                ' postinginreport flag is true.
                rs2.Open("select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno " & "where postinginreport=true and invdate=#" & Format(rsTmp.Fields("invdate").Value, "MM\/dd\/yy") & "# and pno1=" & Mypno(i), lconn, ADODB.CursorTypeEnum.adOpenStatic)
                If rs2.RecordCount > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, rs2.Fields("qty").Value)
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, 0)
                End If
                MyPnoQty(i) = Val(MyPnoQty(i)) - Val(Form11.MSHFlexGrid1.get_TextMatrix(myInd, cnt7))
                cnt7 = cnt7 + 1
            Next i
            '---------------------------------
            For i = 0 To UBound(Mypno) - 1
                If Not IsNothing(rs2) AndAlso rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                ' Credit notes add back to stock and count only rows posted in account with status
                ' 'F'.
                rs2.Open("select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from credit left join creditdetail on credit.creditno=creditdetail.creditno " & "where postinginaccount=true AND status='F' and creditdate=#" & Format(rsTmp.Fields("invdate").Value, "MM\/dd\/yy") & "# and pno1=" & Mypno(i), lconn, ADODB.CursorTypeEnum.adOpenStatic)
                If rs2.RecordCount > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, rs2.Fields("qty").Value)
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, 0)
                End If
                MyPnoQty(i) = Val(MyPnoQty(i)) + Val(Form11.MSHFlexGrid1.get_TextMatrix(myInd, cnt7))
                cnt7 = cnt7 + 1
            Next i
            '-----------------------------
            '------
            For i = 0 To UBound(Mypno) - 1
                ' The closing balance is opening + purchase - sale - transfer out + credit. For
                ' example, 10 + 5 - 3 - 2 + 1 gives 11.
                Form11.MSHFlexGrid1.set_TextMatrix(myInd, cnt7, MyPnoQty(i))
                cnt7 = cnt7 + 1
            Next i
            myInd = myInd + 1
            ' The grid grows one row after each date is filled, so one empty row remains below the
            ' last date.
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
            rsTmp.MoveNext()
            '------
            If Not IsNothing(rs2) Then
                If rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
            End If
            '------
        Loop
        ' Releases the date recordset once every date has been processed.
        If Not IsNothing(rsTmp) Then
            If rsTmp.State = 1 Then rsTmp.Close()
            rsTmp = Nothing
        End If

        '--------------
        SK_ModGlobal.WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        'ENDS HERE
        '--------------
        SK_ModGlobal.pmsCloseProcess(n)

        ' The connection is closed only after the user log is written and the progress display is
        ' closed.
        lconn.Close()

        rsTmp = Nothing
        rs2 = Nothing
        System.GC.Collect()
        Exit Sub

    End Sub

    ''' <summary>
    ''' rs is passed ByVal but is an object reference, so opening it here opens the caller's
    ''' recordset.
    ''' </summary>
    Private Sub RG_OpenDateWiseRs(ByVal rs As ADODB.Recordset, ByVal conn As ADODB.Connection, ByVal sql As String, ByVal ParamArray dates() As String)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = conn
        cmd.CommandText = sql
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        For Each d As String In dates
            ' The parameters are unnamed and appended in call order, so each value binds to the
            ' next "?" in sql. Date.Parse uses the invariant culture, so the strings must be in a
            ' format that culture accepts.
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, Date.Parse(d, System.Globalization.CultureInfo.InvariantCulture)))
        Next
        ' A static cursor is opened so the caller can use RecordCount and MoveFirst to walk the
        ' rows again.
        rs.Open(cmd, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)
    End Sub
    
End Class
