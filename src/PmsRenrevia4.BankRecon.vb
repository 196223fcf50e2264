' Fills a form's MSHFlexGrid with a day-by-day bank reconciliation for one or more party codes
' over a date range, reading an ADO database through a single connection. For each code it writes
' a heading row and an opening row from ReturnBalance and ReturnBankBalance, then walks the period
' one day at a time. On each day, entries dated that day from the money, voucher and journal
' detail tables move a running book balance, and amounts cleared that day move a running bank
' balance. When check is 1, outstanding totals for the day are written too. A totals row closes
' each code; the grid, the row counter temp and the restored cdt1 and cdt2 carry the work from one
' code to the next.
Imports System.Drawing

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' myform is used late-bound and must expose MSHFlexGrid1, Label3, Text, Show and Hide. p_tprod
    ''' is a comma-separated list of party codes, and cdt1 to cdt2 is the inclusive period. check
    ''' set to 1 adds the outstanding columns. A letterformat other than 0 fills the grid with the
    ''' form hidden. No return value is assigned, so the function returns Nothing; its output is the
    ''' filled grid and a user-log entry.
    ''' </summary>
    Public Function BankRecon(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal check As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, a failing statement is skipped and the next one runs, so a
        ' query error or a missing field leaves that cell or total unchanged instead of stopping
        ' the report. For example, a party code with no Party row leaves its name cell empty.
        On Error Resume Next
        Dim cConn As New ADODB.Connection
        Dim i As Object
        Dim b As Object
        Dim p As Object
        Dim ObjErr As clsPmsErrorLog
        Dim ChqTotDr As Double
        Dim ChqTotCr As Double
        Dim ChqVouDr As Double
        Dim ChqJnlDr As Double
        ObjErr = New clsPmsErrorLog
        ' All queries in the method use this one connection, which stays open until the loop over
        ' codes has finished.
        cConn.Open(constring)
        Dim Dt1 As String
        Dim Dt2 As String
        Dt1 = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
        Dt2 = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)
        Dim Fdt1 As Date
        Dim Fdt2 As Date
        Dim V As DateTime
        Dim k As Object
        Dim j As Integer
        Dim BkBalance As Double
        Dim PrvBal As Double
        ' gridtext has indexes 0 to 30: 1 to 17 hold the column headers, and 24 and 25 are reused
        ' each day as text buffers for the cleared-item details.
        Dim gridtext(30) As String
        ' Fdt1 and Fdt2 keep the period bounds so the per-code loop can reset cdt1 and cdt2, which
        ' the day loop moves forward.
        Fdt1 = cdt1
        Fdt2 = cdt2
        Dim sqlstring As String
        Dim cstring As Object
        Dim z3 As Object
        Dim Cnt As Integer
        Dim pp As Integer
        Dim temp As Integer
        Dim mtot As Long
        Dim dramt As Double
        Dim cramt As Double
        Dim SubDr As Double
        Dim SubCr As Double
        Dim strdesc As String
        Dim strClDr As String
        Dim strClCr As String
        Dim FDRSTR As String
        Dim FCRSTR As String
        Dim pbal As Double
        Dim mr As String
        Dim vr As String
        Dim jrl As String
        Dim strno As String
        Dim tempstr As String
        Dim rs As New ADODB.Recordset
        Dim bankr1 As New ADODB.Recordset
        Dim bankr2 As New ADODB.Recordset
        Dim bankr3 As New ADODB.Recordset
        Dim bankr4 As New ADODB.Recordset
        Dim BKR5 As New ADODB.Recordset
        Dim bankr6 As New ADODB.Recordset
        Dim bankr7 As New ADODB.Recordset
        Dim bankr8 As New ADODB.Recordset
        Dim bankr16 As New ADODB.Recordset
        Dim bankr17 As New ADODB.Recordset
        Dim bankr18 As New ADODB.Recordset
        Dim bankr19 As New ADODB.Recordset
        Dim bankr20 As New ADODB.Recordset
        Dim bankr21 As New ADODB.Recordset
        Dim bankr22 As New ADODB.Recordset
        Dim bankr23 As New ADODB.Recordset
        Dim Rset As New ADODB.Recordset
        Dim bankr24 As New ADODB.Recordset
        Dim bankr25 As New ADODB.Recordset
        Dim bankr26 As New ADODB.Recordset
        Dim bankr27 As New ADODB.Recordset
        Dim bankr28 As New ADODB.Recordset
        Dim bankr29 As New ADODB.Recordset
        Dim bankr30 As New ADODB.Recordset

        Dim dummy As Double

        Dim extrarec As Integer
        Dim acmradd As Double
        Dim acmrless As Double
        Dim acvrless As Double
        Dim acvradd As Double
        Dim acjrless As Double
        Dim acjradd As Double
        ' letterformat 0 shows the form while it fills; other values keep it hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Two rows give the fixed header row 0 plus one blank row 1; later rows are added one at a
        ' time as temp advances.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(17)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.Text = "|| Bank Reconcilliation Accounts ||"
        If h_cdt1 = cdt1 Then
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Bank Reconcilliation Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Bank Reconcilliation Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        ' The progress bar opens here; each JK_ReSetProgressbar check below ends the function
        ' early when it returns True.
        JK_Modprogress.JK_ShowProgressbar("Bank Reconcilliation...Preparing.... ", "Plz Wait...", myform, 0, 0, "")
        ' Header text sits at gridtext(1) to gridtext(17) but is written to columns 0 to 16, so
        ' column n shows gridtext(n + 1); for instance column 4 is DEBIT AMT and column 11 is
        ' BAL(BANK).
        gridtext(1) = "DATE"
        gridtext(2) = "PARTICULLARS"
        gridtext(3) = "NO"
        gridtext(4) = "NARRATION"
        gridtext(5) = "DEBIT AMT "
        gridtext(6) = "CREDIT AMT"
        gridtext(7) = "BALANCE "
        gridtext(8) = "CLEAR DT"
        gridtext(9) = "CH NO"
        gridtext(10) = "CLEARED(DR)"
        gridtext(11) = "CLEARED(CR)"
        gridtext(12) = "BAL(BANK)"
        gridtext(13) = "UNCL(DR)"
        gridtext(14) = "UNCL(CR)"
        gridtext(15) = "CLEAR(DR) DETAIL"
        gridtext(16) = "CLEAR(CR) DETAIL"
        gridtext(17) = "CITY"
        j = 0
        ' Sets a default width of 1500 and the header text on columns 0 to 16; the specific widths
        ' below must come after this loop, or it would overwrite them.
        Do While j <= 16
            myform.MSHFlexGrid1.set_ColWidth(j, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, j, gridtext(j + 1))
            j = j + 1
        Loop
        myform.MSHFlexGrid1.set_ColWidth(0, 1100)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1700)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColWidth(11, 1700)
        myform.MSHFlexGrid1.set_ColWidth(14, 3000)
        myform.MSHFlexGrid1.set_ColWidth(15, 3000)
        myform.MSHFlexGrid1.set_ColWidth(16, 1300)
        ' In the flex grid's alignment constants, 1 is left-centre and 7 is right-centre. Columns
        ' 4 to 6 and 8 to 13 are right-aligned, columns 0 to 3, 7 and 16 left-aligned, and 14 and
        ' 15 keep the default. Each pair of calls sets the data cells and the fixed header cell of
        ' one column.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(13, 7)
        myform.MSHFlexGrid1.set_ColAlignment(16, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(16, 1)
        ' A trailing comma is added before splitting so that UBound equals the number of codes.
        ' "12,15" becomes "12,15,", which splits into "12", "15" and an empty item; UBound is 2,
        ' so the loop runs k = 0 and 1 and skips the empty item. An input that already ends in a
        ' comma gives an empty code that the loop does reach.
        p_tprod = p_tprod & ","
        p = Split(p_tprod, ",")
        mtot = UBound(p)
        temp = 1
        ' A True result stops the report here, before any account is read.
        If JK_Modprogress.JK_ReSetProgressbar("Bank Reconcilliation...Preparing.... ", "Plz Wait...", 0, 0, "") = True Then
            Exit Function
        End If
        For k = 0 To mtot - 1
            ' The day loop leaves cdt1 one day past cdt2, so both are restored from Fdt1 and Fdt2
            ' here, before this account's queries and balances. Without this, every account after
            ' the first would be read from the day after the period. cdt1 is ByVal, so the
            ' caller's date is untouched.
            cdt1 = Fdt1
            cdt2 = Fdt2
            If JK_Modprogress.JK_ReSetProgressbar("Bank Reconcilliation...Preparing.... ", "Plz Wait...", 0, 0, "") = True Then
                Exit Function
            End If
            Cnt = k
            ' The code text is converted to Integer on assignment, and the queries below insert it
            ' unquoted, so pcode is matched as a number.
            pp = p(k)
            ' Reads the party's name for this code's heading row.
            sqlstring = "select party.pname from Party " & "where party.pcode = " & pp & ""
            bankr16 = Nothing
            bankr16 = New ADODB.Recordset
            bankr16.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Rows is raised by one in step with temp, so row temp exists when it is written; the
            ' first code's heading lands on row 2.
            temp = temp + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = temp
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The name comes from the first Party row and goes in a yellow cell in column 1.
            myform.MSHFlexGrid1.set_TextMatrix(temp, 1, bankr16.Fields("pname").Value)
            If Not IsNothing(bankr16) Then
                If bankr16.State = 1 Then bankr16.Close()
                bankr16 = Nothing
            End If
            ' Selects this code's money entries dated within the period, joined to the clear date,
            ' narration and mopno (as mopnum) of their header. Dates are built by slicing the
            ' Date's text: for text in dd/MM/yyyy form, Mid(4,2), Mid(1,2) and Mid(7,4) give
            ' #MM-dd-yyyy#, the month-first literal Jet SQL reads. This depends on the current
            ' culture printing dates as dd/MM/yyyy, and the date queries below use the same
            ' slicing.
            sqlstring = "select moneydetail.*,money.cleardate,money.narration,money.mopno as mopnum from (moneydetail" & _
            " left join [money] on money.mno=moneydetail.mno) " & _
            " where moneydetail.pcode = " & LTrim(Str(pp)) & " and " & _
            "(moneydetail.mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and " & _
            "#" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & _
            " order by moneydetail.[mdate],moneydetail.[pcode],val(moneydetail.mno)"
            bankr24 = Nothing
            bankr24 = New ADODB.Recordset
            bankr24.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' State 1 is adStateOpen; the previous recordset is closed before the variable is
            ' replaced.
            If bankr25.State = 1 Then bankr25.Close()
            sqlstring = "select voucherdetail.*,voucher.narration,voucher.cleardate,voucher.mopno as mopnum from(voucherdetail" & _
            " left join voucher on voucher.mno=voucherdetail.mno)" & _
            " where voucherdetail.pcode = " & LTrim(Str(pp)) & " and " & _
            "(voucherdetail.mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and " & _
            "#" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & _
            " order by voucherdetail.[mdate],voucherdetail.[pcode],val(voucherdetail.mno)"
            bankr25 = Nothing
            bankr25 = New ADODB.Recordset
            bankr25.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If bankr26.State = 1 Then bankr26.Close()
            sqlstring = "select journaldetail.*,journal.narration,journal.cleardate,journal.mopno as mopnum from(journaldetail" & _
            " left join journal on journal.mno=journaldetail.mno)" & _
             " where journaldetail.pcode = " & LTrim(Str(pp)) & " and " & _
            "(journaldetail.mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and " & _
            "#" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & _
            " order by journaldetail.[mdate],journaldetail.[pcode],val(journaldetail.mno)"
            bankr26 = Nothing
            bankr26 = New ADODB.Recordset
            bankr26.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If bankr27.State = 1 Then bankr27.Close()
            ' footerdetail and mjournaldetail rows for the same code and period are opened and
            ' positioned along with the others.
            sqlstring = "select footerdetail.* from footerdetail " & "where pcode = " & LTrim(Str(pp)) & " and " & "(mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and " & "#" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " order by [mdate],[pcode],val(mno)"
            bankr27 = Nothing
            bankr27 = New ADODB.Recordset
            bankr27.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If bankr28.State = 1 Then bankr28.Close()
            sqlstring = "select mjournaldetail.* from mjournaldetail " & "where pcode = " & LTrim(Str(pp)) & " and " & "(mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and " & "#" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " order by [mdate],[pcode],val(mno)"
            bankr28 = Nothing
            bankr28 = New ADODB.Recordset
            bankr28.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' MoveFirst is guarded by RecordCount so that an empty static recordset is not moved.
            If bankr24.RecordCount > 0 Then bankr24.MoveFirst()
            If bankr25.RecordCount > 0 Then bankr25.MoveFirst()
            If bankr26.RecordCount > 0 Then bankr26.MoveFirst()
            If bankr27.RecordCount > 0 Then bankr27.MoveFirst()
            If bankr28.RecordCount > 0 Then bankr28.MoveFirst()
            If JK_Modprogress.JK_ReSetProgressbar("Bank Reconcilliation...Preparing.... ", "Plz Wait...", 0, 0, "") = True Then
                Exit Function
            End If
            ' The per-code accumulators start at zero; acmrless and acmradd become the debit and
            ' credit totals on the TOTAL row.
            j = 0
            acmrless = 0
            acmradd = 0
            acvrless = 0
            BkBalance = 0
            Dim lst As Object
            ' V stays at the period start for the whole day loop and is the lower bound of the
            ' outstanding-credit queries, while cdt1 moves forward.
            V = cdt1
            ' PrvBal starts at the value ReturnBalance gives for this code at V and becomes the
            ' running book balance in column 6. BkBalance starts at ReturnBankBalance's value and
            ' becomes the running bank balance in column 11.
            PrvBal = ReturnBalance(pp, V, constring)
            BkBalance = ReturnBankBalance(pp, V, constring)
            temp = temp + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(temp, 1, "OP BALANCE : ")
            ' A non-negative balance prints as Dr, and a negative one prints as its absolute value
            ' with Cr: -1250.5 prints as 1250.50 Cr, and 0 prints as 0.00 Dr.
            If PrvBal >= 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal, "########0.00") & " Dr")
            ElseIf PrvBal < 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal * (-1), "########0.00") & " Cr")
            End If
            If BkBalance >= 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(temp, 11, Format(BkBalance, "########0.00") & " Dr")
            ElseIf BkBalance < 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(temp, 11, Format(BkBalance * (-1), "########0.00") & " Cr")
            End If
            ' One blank row separates the opening row from the first day.
            temp = temp + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            acvradd = 0

            If JK_Modprogress.JK_ReSetProgressbar("Bank Reconcilliation...Preparing.... ", "Plz Wait...", 0, 0, "") = True Then
                Exit Function
            End If
            ' The day loop is inclusive: for a three-day period it runs three times and leaves
            ' cdt1 one day past cdt2.
            Do While cdt1 <= cdt2
                ' extrarec becomes 1 when any day total below is non-null, and it decides whether
                ' the day gets a dated summary row.
                extrarec = 0

                If bankr18.State = 1 Then bankr18.Close()
                ' A money entry counts as cleared on this day when its header's cleardate is this
                ' day, or when mop is 'C' and the entry is dated this day; the next seven queries
                ' share this rule. SUM over no matching rows returns Null, which is tested below.
                sqlstring = "select sum(dramount) as mdr from moneydetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select money.mno from [money] where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) )" & " "
                bankr18 = Nothing
                bankr18 = New ADODB.Recordset
                bankr18.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If bankr19.State = 1 Then bankr19.Close()
                ' Voucher credits cleared this day lower the bank balance.
                sqlstring = "select sum (cramount) as vdr from  voucherdetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select voucher.mno from  voucher where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) "
                bankr19 = Nothing
                bankr19 = New ADODB.Recordset
                bankr19.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If bankr20.State = 1 Then bankr20.Close()
                ' Journal debits and credits cleared this day are summed in separate queries; the
                ' debits raise the bank balance and the credits lower it.
                sqlstring = "select sum(dramount) as jdr from  journaldetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select journal.mno from  journal where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) ) "
                bankr20 = Nothing
                bankr20 = New ADODB.Recordset
                bankr20.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If bankr21.State = 1 Then bankr21.Close()
                sqlstring = "select sum (cramount) as jcr from  journaldetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select journal.mno from  journal where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) "
                bankr21 = Nothing
                bankr21 = New ADODB.Recordset
                bankr21.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' bankr1 to bankr4 list the individual cleared items behind the sums, for the
                ' detail text in columns 14 and 15; the journal lists are split by acctype.
                If bankr1.State = 1 Then bankr1.Close()
                sqlstring = "select moneydetail.mno,moneydetail.dramount from  moneydetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select money.mno from [money] where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) ) "
                bankr1 = Nothing
                bankr1 = New ADODB.Recordset
                bankr1.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If bankr2.State = 1 Then bankr2.Close()
                sqlstring = "select voucherdetail.mno,voucherdetail.cramount from  voucherdetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select voucher.mno from  voucher where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) "
                bankr2 = Nothing
                bankr2 = New ADODB.Recordset
                bankr2.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If bankr3.State = 1 Then bankr3.Close()
                sqlstring = "select journaldetail.mno,journaldetail.dramount from  journaldetail" & " where pcode=" & LTrim(Str(pp)) & " and (mno in (select journal.mno from  journal where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) ) and acctype ='Dr') "
                bankr3 = Nothing
                bankr3 = New ADODB.Recordset
                bankr3.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If bankr4.State = 1 Then bankr4.Close()
                sqlstring = "select journaldetail.mno,journaldetail.cramount from  journaldetail" & " where pcode=" + LTrim(Str(pp)) + " and (mno in (select journal.mno from  journal" & " where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) and acctype='Cr')"
                bankr4 = Nothing
                bankr4 = New ADODB.Recordset
                bankr4.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' gridtext(24) and gridtext(25) serve as scratch for the day's cleared detail.
                ' Each item is written as prefix, entry number and amount, followed by ", ".
                ' Example: "MRT-15(2500), JRL-7(300), ". Str always prints '.' as the decimal
                ' separator.
                gridtext(24) = ""
                If bankr1.RecordCount > 0 Then
                    bankr1.MoveFirst()
                    Do Until bankr1.EOF
                        gridtext(24) = gridtext(24) + "MRT-" + LTrim(RTrim(bankr1.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(bankr1.Fields("dramount").Value))) & "), "
                        bankr1.MoveNext()
                    Loop
                End If
                ' Journal debit items cleared that day are appended after the money items, with
                ' the prefix JRL-.
                If bankr3.RecordCount > 0 Then
                    bankr3.MoveFirst()
                    Do Until bankr3.EOF
                        gridtext(24) = gridtext(24) + "JRL-" + LTrim(RTrim(bankr3.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(bankr3.Fields("dramount").Value))) & "), "
                        bankr3.MoveNext()
                    Loop
                End If
                ' gridtext(25) collects voucher credit items (VHR-) and journal credit items
                ' (JRL-) in the same way, for column 15.
                gridtext(25) = ""
                If bankr2.RecordCount > 0 Then
                    bankr2.MoveFirst()
                    Do Until bankr2.EOF
                        gridtext(25) = gridtext(25) + "VHR-" + LTrim(RTrim(bankr2.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(bankr2.Fields("cramount").Value))) & "), "
                        bankr2.MoveNext()
                    Loop
                End If
                If bankr4.RecordCount > 0 Then
                    bankr4.MoveFirst()
                    Do Until bankr4.EOF
                        gridtext(25) = gridtext(25) + "JRL-" + LTrim(RTrim(bankr4.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(bankr4.Fields("cramount").Value))) & "), "
                        bankr4.MoveNext()
                    Loop
                End If
                ' A local declared inside a loop body keeps its value across iterations in VB, so
                ' the four day amounts are reset explicitly below. sumdrmr and jrlcr are reset
                ' only inside the check = 1 block.
                Dim mradd As Double
                Dim vrless As Double
                Dim jrless As Double
                Dim jradd As Double
                Dim sumdrmr As Double
                Dim jrlcr As Double
                mradd = 0
                vrless = 0
                jradd = 0
                jrless = 0
                ' A Null sum means there are no cleared rows of that kind; a non-null sum sets
                ' extrarec so the day gets a summary row.
                If Not IsDBNull(bankr18.Fields("mdr").Value) Then
                    mradd = bankr18.Fields("mdr").Value
                    extrarec = 1
                End If
                If Not IsDBNull(bankr19.Fields("vdr").Value) Then
                    vrless = bankr19.Fields("vdr").Value
                    extrarec = 1
                End If
                If Not IsDBNull(bankr20.Fields("jdr").Value) Then
                    jradd = bankr20.Fields("jdr").Value
                    extrarec = 1
                End If
                If Not IsDBNull(bankr21.Fields("jcr").Value) Then
                    jrless = bankr21.Fields("jcr").Value
                    extrarec = 1
                End If
                ' The bank balance moves by cleared debits minus cleared credits: with mradd 1000,
                ' jradd 200, vrless 500 and jrless 0 it rises by 700.
                BkBalance = BkBalance + (mradd + jradd) - (vrless + jrless)

                ' check = 1 adds the day's outstanding amounts: sumdrmr in column 12 and jrlcr in
                ' column 13. Any non-null total here also sets extrarec, so a row is written on a
                ' day that has outstanding items but nothing cleared.
                If check = 1 Then
                    bankr22 = Nothing
                    bankr22 = New ADODB.Recordset
                    ' Outstanding debits are entries whose mopdate is on or before this day, whose
                    ' clear date is after this day or missing, and whose mop is not 'C'.
                    sqlstring = "select sum(moneydetail.dramount)as mdrtot from moneydetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select money.mno from [money] where money.mopdate <=#" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (money.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# or money.cleardate is null) and mop <>'C')"
                    bankr22.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    bankr23 = Nothing
                    bankr23 = New ADODB.Recordset
                    sqlstring = "select sum(dramount)as vdrtot from voucherdetail where pcode=" & LTrim(Str(pp)) & " and mno in (select voucher.mno from voucher where voucher.mopdate <= #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (voucher.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# or voucher.cleardate is null) and mop <> 'C')"
                    bankr23.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    bankr6 = Nothing
                    bankr6 = New ADODB.Recordset
                    sqlstring = "select sum(journaldetail.dramount)as jdrtot from journaldetail where pcode=" & LTrim(Str(pp)) & " and mno in (select journal.mno from journal where journal.mopdate <= #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (journal.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# or journal.cleardate is null) and journal.mop <> 'C')"
                    bankr6.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' sumdrmr adds the money, voucher and journal totals, treating a Null total as
                    ' 0.
                    sumdrmr = 0
                    If Not IsDBNull(bankr22.Fields("mdrtot").Value) Then
                        sumdrmr = bankr22.Fields("mdrtot").Value
                        extrarec = 1
                    Else
                        sumdrmr = 0
                    End If
                    If Not IsDBNull(bankr23.Fields("vdrtot").Value) Then
                        sumdrmr = sumdrmr + bankr23.Fields("vdrtot").Value
                        extrarec = 1
                    End If
                    If Not IsDBNull(bankr6.Fields("jdrtot").Value) Then
                        sumdrmr = sumdrmr + bankr6.Fields("jdrtot").Value
                        extrarec = 1
                    End If

                    jrlcr = 0
                    bankr30 = Nothing
                    bankr30 = New ADODB.Recordset
                    ' Outstanding credits are entries dated from V through this day whose clear
                    ' date is after this day. A Null cleardate makes that comparison not true, so
                    ' entries with no clear date are left out here, while the debit queries above
                    ' include them.
                    sqlstring = "select sum(moneydetail.cramount)as mdrtot from moneydetail" & " where pcode=" & LTrim(Str(pp)) & " and mno in (select money.mno from [money] where money.mdate between  #" & Mid(V, 4, 2) & "-" & Mid(V, 1, 2) & "-" & Mid(V, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (money.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#))"
                    bankr30.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    bankr29 = Nothing
                    bankr29 = New ADODB.Recordset
                    sqlstring = "select sum(voucherdetail.cramount)as vdrtot from voucherdetail where pcode=" & LTrim(Str(pp)) & " and mno in (select voucher.mno from voucher where voucher.mdate between  #" & Mid(V, 4, 2) & "-" & Mid(V, 1, 2) & "-" & Mid(V, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (voucher.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#))"
                    bankr29.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    bankr7 = Nothing
                    bankr7 = New ADODB.Recordset
                    sqlstring = "select sum(journaldetail.cramount)as jdrtot from journaldetail where pcode=" & LTrim(Str(pp)) & " and mno in (select journal.mno from journal where journal.mdate between  #" & Mid(V, 4, 2) & "-" & Mid(V, 1, 2) & "-" & Mid(V, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (journal.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#))"
                    bankr7.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    If Not IsDBNull(bankr30.Fields("mdrtot").Value) Then
                        jrlcr = bankr30.Fields("mdrtot").Value
                        extrarec = 1
                    Else
                        jrlcr = 0
                    End If
                    If Not IsDBNull(bankr29.Fields("vdrtot").Value) Then
                        jrlcr = jrlcr + bankr29.Fields("vdrtot").Value
                        extrarec = 1
                    End If
                    If Not IsDBNull(bankr7.Fields("jdrtot").Value) Then
                        jrlcr = jrlcr + bankr7.Fields("jdrtot").Value
                        extrarec = 1
                    End If
                End If
                ' A day with cleared or outstanding amounts starts a new row, dated in column 0.
                If extrarec = 1 Then
                    temp = temp + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(temp, 0, Format(cdt1, "dd/MM/yy"))
                End If

                strno = " "
                strdesc = " "
                strClDr = " "
                ' The three period recordsets are scanned in turn, each with its entry prefix and
                ' its detail and header table names; strno is the detail table used in the
                ' counterparty lookup.
                For i = 1 To 3 Step 1
                    If i = 1 Then
                        rs = bankr24
                        strClDr = "MRT-"
                        strno = "moneydetail"
                        strdesc = "money"
                    ElseIf i = 2 Then
                        rs = bankr25
                        strClDr = "VHR-"
                        strno = "voucherdetail"
                        strdesc = "voucher"
                    ElseIf i = 3 Then
                        rs = bankr26
                        strClDr = "JRL-"
                        strno = "journaldetail"
                        strdesc = "journal"
                    End If
                    ' Each day rescans the whole recordset from its first row and keeps the rows
                    ' whose mdate equals this day, so the work grows with days times entries.
                    If rs.RecordCount > 0 Then
                        rs.MoveFirst()
                    End If
                    Do While Not rs.EOF
                        If rs.Fields("mdate").value = cdt1 Then
                            ' The day's summary is written in column 9 of row temp. If that row
                            ' already holds one, the entry moves to a fresh row instead of writing
                            ' over it; this happens when the previous day wrote a summary and this
                            ' day did not start a dated row.
                            If myform.MSHFlexGrid1.get_TextMatrix(temp, 9) <> "" Then
                                temp = temp + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                            lst = rs.Fields("MDATE").Value
                            ' The date in column 0 is written only when it differs from the last
                            ' entry date printed. b keeps that date across types, days and codes,
                            ' and it starts as Nothing.
                            If lst <> b Then
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 0, Format(rs.Fields("MDATE").Value, "dd/MM/yy"))
                            End If
                            b = rs.Fields("MDATE").Value
                            ' Column 2 gets the prefix and entry number (for example MRT-15),
                            ' column 3 the narration, column 7 the clear date when one is present,
                            ' and column 8 the mopnum.
                            myform.MSHFlexGrid1.set_TextMatrix(temp, 2, strClDr & LTrim(rs.Fields("mno").value))
                            myform.MSHFlexGrid1.set_TextMatrix(temp, 3, rs.Fields("narration").value.ToString)
                            If Not IsDBNull(rs.Fields("cleardate").value) Then
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 7, Format(rs.Fields("cleardate").value, "dd/MM/yy"))
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(temp, 8, LTrim(rs.Fields("mopnum").value.ToString))

                            ' A Cr row for this code is a credit: its amount goes to column 5,
                            ' lowers PrvBal and adds to acmradd.
                            If rs.Fields("acctype").value = "Cr" Then

                                bankr17 = Nothing
                                bankr17 = New ADODB.Recordset
                                ' The counterparty name in column 1 and the city in column 16 come
                                ' from the first Dr row (by autoinc) with the same entry number in
                                ' the same detail table. Single quotes in mno are doubled so the
                                ' value fits inside the quoted literal.
                                sqlstring = "select " & strno & ".pcode,party.pname,party.city from " & strno & " left join party on party.pcode=" & strno & ".pcode where mno ='" & Replace(Trim(CStr(rs.Fields("mno").value)), "'", "''") & "' and acctype = 'Dr' order by autoinc"
                                bankr17.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 1, bankr17.Fields("pname").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 4, " ")
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 5, Format(rs.Fields("cramount").value, "########0.00"))
                                acmradd = acmradd + rs.Fields("cramount").value
                                ' Running book balance example: PrvBal 1000 and a credit of 300
                                ' leave 700.00 Dr.
                                PrvBal = PrvBal - rs.Fields("cramount").value
                                If PrvBal >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal, "########0.00") & " Dr")
                                ElseIf PrvBal < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal * (-1), "########0.00") & " Cr")
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 16, bankr17.Fields("city").value.ToString)

                                ' Each printed entry advances to a fresh row, so the next entry or
                                ' the day summary lands below it.
                                temp = temp + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            ElseIf rs.Fields("acctype").value = "Dr" Then
                                sqlstring = "select " & strno & ".pcode,party.pname,party.city from " & strno & " left join party on party.pcode=" & strno & ".pcode where mno ='" & Replace(Trim(CStr(rs.Fields("mno").value)), "'", "''") & "' and acctype = 'Cr' order by autoinc"
                                bankr17 = Nothing
                                bankr17 = New ADODB.Recordset
                                bankr17.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 1, bankr17.Fields("pname").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 5, " ")

                                myform.MSHFlexGrid1.set_TextMatrix(temp, 4, Format(rs.Fields("dramount").value, "########0.00"))
                                acmrless = acmrless + rs.Fields("dramount").value
                                PrvBal = PrvBal + rs.Fields("dramount").value
                                myform.MSHFlexGrid1.set_TextMatrix(temp, 16, bankr17.Fields("city").value.ToString)
                                If PrvBal >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal, "########0.00") & " Dr")
                                ElseIf PrvBal < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal * (-1), "########0.00") & " Cr")
                                End If

                                temp = temp + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                        End If
                        rs.MoveNext()
                        If rs.EOF Then Exit Do
                    Loop
                Next i
                ' The summary goes on the current row, after the day's entries: cleared debits in
                ' column 9, cleared credits in column 10 and the bank balance in column 11.
                If extrarec = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(temp, 9, Format(mradd + jradd, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(temp, 10, Format(vrless + jrless, "########0.00"))
                    If BkBalance >= 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(temp, 11, Format(BkBalance, "########0.00") & " Dr")
                    ElseIf BkBalance < 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(temp, 11, Format(BkBalance * (-1), "########0.00") & " Cr")
                    End If
                    dummy = 0

                    Dim rsth As Object
                    Dim frate, avgcalc As Double

                    sqlstring = "select interestrate.rate from interestrate where #" & Mid(V, 4, 2) & "-" & Mid(V, 1, 2) & "-" & Mid(V, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# between fdate and tdate "
                    Rset = Nothing
                    Rset = New ADODB.Recordset
                    Rset.Open(sqlstring, cConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    myform.MSHFlexGrid1.set_TextMatrix(temp, 12, Format(sumdrmr, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(temp, 13, Format(jrlcr, "########0.00"))
                    ' avgcalc divides the absolute book balance, less net outstanding, by 36500:
                    ' PrvBal 73000 with sumdrmr 0 and jrlcr 0 gives 2. At PrvBal exactly 0 neither
                    ' branch runs, and avgcalc keeps its earlier value because it is declared in
                    ' the loop body without an initializer.
                    If PrvBal > 0 Then
                        avgcalc = (PrvBal - (sumdrmr - jrlcr) + dummy) * 1 / 36500
                    ElseIf PrvBal < 0 Then
                        avgcalc = (PrvBal * (-1) - (sumdrmr - jrlcr) + dummy) * 1 / 36500
                    End If
                    ' acvradd sums avgcalc over the code's summary days and was reset to 0 before
                    ' the day loop.
                    acvradd = acvradd + avgcalc
                    ' Columns 14 and 15 get the day's cleared-item lists built earlier.
                    myform.MSHFlexGrid1.set_TextMatrix(temp, 14, gridtext(24))
                    myform.MSHFlexGrid1.set_TextMatrix(temp, 15, gridtext(25))
                End If
                ' Moves to the next day; Date.AddDays crosses month and year ends correctly.
                cdt1 = cdt1.AddDays(1)
            Loop

            If JK_Modprogress.JK_ReSetProgressbar("Bank Reconcilliation...Preparing.... ", "Plz Wait...", 0, 0, "") = True Then
                Exit Function
            End If

            ' The TOTAL row has yellow cells: column 4 holds the sum of the Dr amounts printed,
            ' column 5 the sum of the Cr amounts and column 6 the closing book balance. Row and
            ' Col are set first because CellBackColor applies to that cell.
            temp = temp + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = temp
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(temp, 1, "TOTAL : ")
            myform.MSHFlexGrid1.row = temp
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(temp, 4, Format(acmrless, "########0.00"))
            myform.MSHFlexGrid1.row = temp
            myform.MSHFlexGrid1.col = 5

            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(temp, 5, Format(acmradd, "########0.00"))
            If PrvBal >= 0 Then
                myform.MSHFlexGrid1.row = temp
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal, "########0.00") & " Dr")
            ElseIf PrvBal < 0 Then
                myform.MSHFlexGrid1.row = temp
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(temp, 6, Format(PrvBal * (-1), "########0.00") & " Cr")
            End If

            If JK_Modprogress.JK_ReSetProgressbar("Bank Reconcilliation...Preparing.... ", "Plz Wait...", 0, 0, "") = True Then
                Exit Function
            End If
            ' A blank row separates this code's block from the next code's heading.
            temp = temp + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        Next k
        ' Moves the CITY column (index 16) to position 2, beside the name column, once all rows
        ' have been written.
        myform.MSHFlexGrid1.set_ColPosition(16, 2)
        If cConn.State = 1 Then cConn.Close()
        ' Logs the form title and at most the first 200 characters of the caption for
        ' LoginOperator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        JK_Modprogress.JK_CloseProgressbar()
        ' Setting myform to Nothing drops only this ByVal local reference; the caller's form and
        ' its filled grid remain.
        myform = Nothing
        If cConn.State = 1 Then cConn.Close()
        rs = Nothing
        bankr18 = Nothing
        bankr19 = Nothing
        bankr20 = Nothing
        bankr21 = Nothing
        bankr1 = Nothing
        bankr2 = Nothing
        bankr3 = Nothing
        bankr4 = Nothing
        bankr24 = Nothing
        bankr25 = Nothing
        bankr26 = Nothing
        bankr27 = Nothing
        bankr28 = Nothing
        bankr22 = Nothing
        BKR5 = Nothing
        bankr6 = Nothing
        bankr23 = Nothing
        bankr17 = Nothing
        Rset = Nothing
        bankr16 = Nothing
        bankr30 = Nothing
        bankr7 = Nothing
        bankr8 = Nothing
        bankr29 = Nothing


        ' Forces a garbage collection after the recordset references are dropped, so their
        ' wrappers can be collected promptly.
        GC.Collect()
    End Function

End Class
