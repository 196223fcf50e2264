' Builds an on-screen cash book for a date range in a grid on the passed form, using ADO
' recordsets over one connection. The cash party (pcode 1), and with ALL_AC also accounts of type
' 16, supply both the opening balance and the party codes that filter every detail query. Money,
' voucher, journal and posted mjournal detail lines for those codes are each read once for the
' whole range, ordered by date. A day loop then walks the four recordsets in step and consumes
' each one's rows for the current day. Each line is either shown with its opposite party or folded
' into a day total, and a running Dr/Cr balance is carried through. A grand total row and a user
' log entry end the report.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Object
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late-bound, so it must expose Show, Text, Label3 and MSHFlexGrid1 or the first
    ''' such use fails at run time. cdt1 and cdt2 bound the report inclusively, and cdt1 is a ByVal
    ''' copy that the day loop advances. DrDetail and Ca_CrDetail choose, for debits and for
    ''' credits, between one row per line and one total row per day. letterformat defaults to 0
    ''' (FALSE), which turns the progress messages on.
    ''' </summary>
    Public Sub CashBookNew(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal DrDetail As Object, ByVal Ca_CrDetail As Object, ByVal ALL_AC As Boolean, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = FALSE)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field, an entry without its opposite line) is skipped.
        On Error GoTo 0
        Dim objPmsErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' Every recordset below, including the per-line lookups inside the day loop, runs on this
        ' one connection.
        cn.Open(constring)
        Dim i As Object
        Dim TmpPcode As String
        Dim OPDrAmt As Double
        Dim msgno As Integer
        Dim pcno As Integer
        Dim pcount As Integer
        Dim sqlstr As String
        Dim ptable As String
        Dim Adjno1 As String
        Dim pcolumn As String
        Dim heading As String
        Dim Adjno2 As String
        Dim vTotCrBal As Double
        Dim TotCrBal As Double
        Dim CrTotalBal As Double
        Dim DrTotalBal As Double
        Dim TotBalance As Double
        Dim rowc As Integer
        Dim i1 As Integer
        Dim flag As Integer
        Dim repno As Long, Framount As Double
        Dim pcoun As Integer
        Dim vcoun As Integer
        Dim jcoun As Integer
        Dim fcoun As Integer
        Dim mjcoun As Integer
        Dim MnoTitle As String
        Dim sc As String
        Dim title(15) As String
        Dim rs As New ADODB.Recordset
        Dim mrs As New ADODB.Recordset
        Dim ptrs As New ADODB.Recordset
        Dim vrs As New ADODB.Recordset
        Dim jrs As New ADODB.Recordset
        Dim ftrrs As New ADODB.Recordset
        Dim mjrs As New ADODB.Recordset
        Dim drs1 As New ADODB.Recordset
        Dim adjrs3 As New ADODB.Recordset
        Dim drs As New ADODB.Recordset
        Dim mrs1 As New ADODB.Recordset
        Dim ptrs1 As New ADODB.Recordset

        Dim dtm1 As Date, dtm2 As Date

        dtm1 = cdt1
        dtm2 = cdt2

        If ALL_AC = True Then
            sqlstr = "select party.pname,party.pcode from party where party.pcode=1 or party.accounttype=16"

        Else
            sqlstr = "select party.pname,party.pcode from party where party.pcode=1 "

        End If
        ptrs1 = Nothing
        ptrs1 = New ADODB.Recordset
        ptrs1.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If ptrs1.RecordCount > 0 Then
            ptrs1.MoveFirst()
        End If
        ' Builds the comma list of party codes for the IN clauses and sums each party's balance as
        ' of dtm1 into OPDrAmt. For example, codes 1 and 7 give "1,7". A sum of zero or more is
        ' later shown as Dr and a negative sum as Cr.
        Do While ptrs1.EOF = False
            If TmpPcode = "" Then
                TmpPcode = ptrs1.Fields("PCODE").Value
            Else
                TmpPcode = TmpPcode & "," & ptrs1.Fields("PCODE").Value
            End If
            OPDrAmt += ReturnBalance(ptrs1.Fields("PCODE").Value, dtm1, constring)
            ptrs1.MoveNext()
        Loop
        sqlstr = ""

        myform.Show()
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        sqlstr = "SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN transferout ON transferout.invno=adjustvalue.tono WHERE transferout.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFEROUT'"
        adjrs3 = Nothing
        adjrs3 = New ADODB.Recordset
        adjrs3.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If adjrs3.RecordCount > 0 Then
            adjrs3.MoveFirst()
        End If
        ' Seeding the list with '0' keeps it non-empty, so NOT IN (...) stays valid SQL when no
        ' row matches. Each value is quoted with inner quotes doubled. With one match 12 and the
        ' union's 0 row, the list becomes '0','0','12'.
        Adjno1 = "'0'"
        Do While adjrs3.EOF = False
            If Adjno1 = "" Then
                Adjno1 = "'" & Replace(adjrs3.Fields("FROMNO").Value & "", "'", "''") & "'"
            Else
                Adjno1 = Adjno1 & ",'" & Replace(adjrs3.Fields("FROMNO").Value & "", "'", "''") & "'"
            End If
            adjrs3.MoveNext()
        Loop

        If IsNothing(adjrs3) = False Then
            If adjrs3.State = 1 Then adjrs3.Close()
            adjrs3 = Nothing
        End If

        sqlstr = " SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN TRANSFERIN ON TRANSFERIN.invno=adjustvalue.tono WHERE TRANSFERIN.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFERIN'"

        adjrs3 = Nothing
        adjrs3 = New ADODB.Recordset
        adjrs3.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If adjrs3.RecordCount > 0 Then
            adjrs3.MoveFirst()
        End If
        Adjno2 = "'0'"
        Do While adjrs3.EOF = False
            If Adjno2 = "" Then
                Adjno2 = "'" & Replace(adjrs3.Fields("FROMNO").Value & "", "'", "''") & "'"
            Else
                Adjno2 = Adjno2 & ",'" & Replace(adjrs3.Fields("FROMNO").Value & "", "'", "''") & "'"
            End If
            adjrs3.MoveNext()
        Loop

        If IsNothing(adjrs3) = False Then
            If adjrs3.State = 1 Then adjrs3.Close()
            adjrs3 = Nothing
        End If



        sqlstr = ""



        ' The Mid positions read the Date's text as dd/MM/yyyy and swap day and month into an
        ' Access #MM-dd-yyyy# literal, so 05/04/2024 becomes #04-05-2024#. Rows sort by date, then
        ' party, then numeric mno.
        sqlstr = "select moneydetail.* from moneydetail where pcode  IN(" & TmpPcode & ") and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) AND MNO NOT IN(" & Adjno1 & ") order by [mdate],[pcode],val(mno)"

        sqlstr = "select moneydetail.* from moneydetail where pcode  IN(" & TmpPcode & ") and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) AND MNO NOT IN(" & Adjno1 & ") order by [mdate],[pcode],val(mno)"

        mrs = Nothing
        mrs = New ADODB.Recordset
        ' This recordset stays open through the whole day loop, and its position carries over from
        ' one day to the next.
        mrs.Open(sqlstr, cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)

        sqlstr = "select voucherdetail.* from voucherdetail where pcode  IN(" & TmpPcode & ") and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)AND MNO NOT IN(" & Adjno2 & ") order by [mdate],[pcode],val(mno)"
        vrs = Nothing
        vrs = New ADODB.Recordset
        vrs.Open(sqlstr, cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)


        sqlstr = "select journaldetail.* from journaldetail where pcode  IN(" & TmpPcode & ") and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],[pcode],val(mno)"
        jrs = Nothing
        jrs = New ADODB.Recordset
        jrs.Open(sqlstr, cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)


        sqlstr = "select footerdetail.* from footerdetail where pcode  IN(" & TmpPcode & ") and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],[pcode],val(mno)"
        ftrrs = Nothing
        ftrrs = New ADODB.Recordset
        ftrrs.Open(sqlstr, cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)



        ' Only mjournal lines flagged postinginaccount are read, and they sort by mno as text
        ' rather than through val.
        sqlstr = "select mjournaldetail.* from mjournaldetail where pcode  IN(" & TmpPcode & ") and postinginaccount = true and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],[pcode],(mno)"

        sqlstr = "select mjournaldetail.* from mjournaldetail where pcode  IN(" & TmpPcode & ") and postinginaccount = true and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by [mdate],[pcode],(mno)"

        mjrs = Nothing
        mjrs = New ADODB.Recordset
        mjrs.Open(sqlstr, cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)
        ' From here on a failing statement is skipped and the next one runs. A failed assignment
        ' therefore leaves its variable or grid cell as it was.
        On Error Resume Next


        ' Each counting loop leaves its cursor at EOF. That is why the recordsets are moved back
        ' to their first row before the grid is filled.
        pcoun = 0
        pcoun = mrs.RecordCount
        If Val(pcoun) > 0 Then
            mrs.MoveFirst()
            pcoun = 0
            Do Until mrs.EOF = True
                pcoun = pcoun + 1
                mrs.MoveNext()
            Loop
        End If

        vcoun = 0
        If vrs.RecordCount > 0 Then
            vcoun = vrs.RecordCount
            vrs.MoveFirst()
            If Val(vcoun) > 0 Then
                Do Until vrs.EOF = True
                    vcoun = vcoun + 1
                    vrs.MoveNext()
                Loop
            End If

        End If

        jcoun = 0
        If jrs.RecordCount > 0 Then
            jcoun = jrs.RecordCount
            jrs.MoveFirst()
            If Val(jcoun) > 0 Then
                Do Until jrs.EOF = True
                    jcoun = jcoun + 1
                    jrs.MoveNext()
                Loop
            End If

        End If

        fcoun = 0
        fcoun = ftrrs.RecordCount
        If Val(fcoun) > 0 Then
            fcoun = 0
            Do Until ftrrs.EOF = True
                fcoun = fcoun + 1
                ftrrs.MoveNext()
            Loop
        End If

        mjcoun = 0
        mjcoun = mjrs.RecordCount
        If Val(mjcoun) > 0 Then
            mjcoun = 0
            Do Until mjrs.EOF = True
                mjcoun = mjcoun + 1
                mjrs.MoveNext()
            Loop
        End If

        ' Row 0 holds the headings and row 1 the opening balance. Rows is kept one ahead of rowc
        ' so the row being written already exists.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(9)
        myform.MSHFlexGrid1.Fixedrows = 1


        ' Only non-empty recordsets are rewound. An empty one stays at EOF, and the day loop skips
        ' it.
        If mrs.RecordCount > 0 Then
            mrs.MoveFirst()
        End If
        If vrs.RecordCount > 0 Then
            vrs.MoveFirst()
        End If

        If jrs.RecordCount > 0 Then
            jrs.MoveFirst()
        End If

        If ftrrs.RecordCount > 0 Then
            ftrrs.MoveFirst()
        End If

        If mjrs.RecordCount > 0 Then
            mjrs.MoveFirst()
        End If

        myform.Text = "|| CASH BOOK ||"
        ' Creates a new Font with the same name and size, because a Font's style cannot be changed
        ' in place.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "CASH BOOK FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "CASH BOOK FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        End If


        ' The title array is 1-based, and the loop writes title(i1 + 1) into column i1, so DATE
        ' lands in column 0.
        title(1) = "DATE"
        title(2) = "PARTICULARS"
        title(3) = "NO"
        title(4) = "NARRATION"
        title(5) = "DEBIT AMT "
        title(6) = "CREDIT AMT"
        title(7) = "BALANCE "
        title(8) = "ADDRESS"
        title(9) = "CITY "


        For i1 = 0 To 8
            myform.MSHFlexGrid1.set_ColWidth(i1, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, i1, title(i1 + 1))
        Next i1
        ' These widths override the uniform 1500 set in the loop above.
        myform.MSHFlexGrid1.set_ColWidth(0, 1100)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 2000)
        myform.MSHFlexGrid1.set_ColWidth(7, 2500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)

        ' Alignment 1 is left-centre for the text columns and 7 is right-centre for the debit,
        ' credit and balance columns 4 to 6. Each column is set for both the body and the fixed
        ' heading row.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)


        rowc = 1
        i1 = 0
        TotCrBal = 0
        DrTotalBal = 0
        CrTotalBal = 0
        rowc = 2
        ' cellfontbold and cellbackcolor act on the cell chosen by row and col, so those two are
        ' always set first.
        myform.MSHFlexGrid1.row = 1
        myform.MSHFlexGrid1.col = 1

        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "OP BALANCE : ")

        ' A negative balance is negated and marked Cr, so -250.5 is shown as "250.50 Cr".
        If OPDrAmt >= 0 Then
            myform.MSHFlexGrid1.row = 1
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(1, 6, Format(OPDrAmt, "########0.00") & " Dr")
        ElseIf OPDrAmt < 0 Then
            myform.MSHFlexGrid1.row = 1
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(1, 6, Format((OPDrAmt * -1), "########0.00") & " Cr")
        End If
        rowc = 2

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' Runs once per calendar day, including days with no entries. A range of 01/04 to 03/04
        ' makes three passes, and cdt1 ends one day past cdt2.
        Do Until cdt1 > dtm2
            ' The first pass opens a progress message. Later passes check its status, with a
            ' heading whose From date is the current day. A True result leaves the method at once,
            ' skipping the total row, the progress close and the user log.
            If letterformat = FALSE Then
                pcno = pcno + 1

                repno = pcno
                heading = "Cash Book New From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(repno) = 1 Then
                    msgno = pmsSetProcess("Please Wait !!! Preparing Report.....", heading)
                ElseIf pmsProcessStatus(msgno, heading) = True Then
                    Exit Sub
                End If


                If pmsProcessStatus(msgno, "") = True Then Exit Sub
            End If

            ' TotBalance collects the current day's debits and vTotCrBal its credits, for the day
            ' total rows.
            TotBalance = 0
            vTotCrBal = 0

            ptable = " "
            pcolumn = " "

            ' The four sources are read in a fixed order: money, voucher, journal, mjournal.
            ' Within a day, lines are therefore grouped by source, not merged by time. ptable
            ' names the table searched for the opposite line, pcolumn is the number prefix and
            ' MnoTitle is the header table that holds the narration.
            For i = 1 To 4
                rs = Nothing
                rs = New ADODB.Recordset
                Select Case i

                    Case 1
                        ' The assignment shares the recordset reference, so MoveNext on rs
                        ' advances mrs itself and the next day resumes where this day stopped.
                        rs = mrs
                        pcolumn = "MRT-"
                        ptable = "moneydetail"
                        MnoTitle = "[money]"
                    Case 2
                        rs = vrs
                        pcolumn = "VHR-"
                        ptable = "voucherdetail"
                        MnoTitle = "voucher"
                    Case 3
                        rs = jrs
                        pcolumn = "JRL-"
                        ptable = "journaldetail"
                        MnoTitle = "journal"

                    Case 4
                        If rs.State = 1 Then rs.Close()
                        rs = mjrs
                        pcolumn = ""
                        ptable = "mjournaldetail"
                        MnoTitle = "mjournal"

                End Select


                If rs.EOF = False Then
                    flag = 0
                    ' Each source is ordered by mdate and starts at the report's first day, so
                    ' rows with mdate <= cdt1 are exactly the current day's remaining rows. The
                    ' loop stops at the first row of a later day. With rows dated 01, 01 and 03,
                    ' day 01 takes two rows, day 02 none and day 03 one.
                    Do While rs.Fields("mdate").Value <= cdt1

                        flag = 1
                        ' The date is written before the line type is known. When the line is not
                        ' shown, rowc does not advance, and the next row or the day total
                        ' overwrites this cell.
                        myform.MSHFlexGrid1.set_TextMatrix(rowc, 0, Format(cdt1, "dd/MM/yy"))

                        repno = mrs.AbsolutePosition
                        sc = myform.MSHFlexGrid1.get_TextMatrix(rowc, 0)
                        ' A CR line on a cash party is money out. It goes in credit column 5 and
                        ' lowers the running balance.
                        If UCase(rs.Fields("acctype").Value) = "CR" Then
                            If drs1.State = 1 Then drs1.Close()
                            ' The opposite party is the first DR line with the same left-trimmed
                            ' mno in the same table, in autoinc order.
                            sqlstr = "select " & ptable & ".pcode from " & ptable & " where mno ='" & Replace(LTrim(rs.Fields("mno").Value), "'", "''") & "' and UCASE(acctype) = 'DR' order by autoinc"
                            drs1.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                            ' Totals and the running balance are updated whether or not the line
                            ' is displayed, so day totals and the grand total agree with the
                            ' balance column. A balance of 1000 Dr less a credit of 300 shows
                            ' 700.00 Dr.
                            TotCrBal = TotCrBal + rs.Fields("cramount").Value
                            vTotCrBal = vTotCrBal + rs.Fields("cramount").Value

                            OPDrAmt = OPDrAmt - rs.Fields("cramount").Value
                            If Ca_CrDetail = True Then

                                ' For example, "MRT-" plus mno 45 gives "MRT-45"; mjournal lines
                                ' carry no prefix.
                                myform.MSHFlexGrid1.set_TextMatrix(rowc, 2, pcolumn & LTrim(rs.Fields("mno").Value))

                                ' A NULL or missing narration leaves column 3 empty.
                                sqlstr = "select narration from " & MnoTitle & " where mno ='" & Replace(rs.Fields("mno").Value & "", "'", "''") & "'"
                                mrs1 = Nothing
                                mrs1 = New ADODB.Recordset
                                mrs1.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                If mrs1.RecordCount > 0 Then
                                    If IsDBNull(mrs1.Fields("narration").Value) = False Then
                                        myform.MSHFlexGrid1.set_TextMatrix(rowc, 3, mrs1.Fields("narration").Value)
                                    End If
                                End If
                                If IsNothing(mrs1) = False Then
                                    If mrs1.State = 1 Then mrs1.Close()
                                    mrs1 = Nothing
                                End If

                                ' Reads name, address and city of the opposite party from drs1's
                                ' first row. When no party matches, columns 1, 7 and 8 stay empty.
                                sqlstr = "SELECT PARTY.PNAME,address1,city " & " FROM PARTY WHERE PCODE IN (" & drs1.Fields("pcode").Value & ")"
                                drs = Nothing
                                drs = New ADODB.Recordset
                                drs.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                If drs.RecordCount > 0 Then

                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 1, drs.Fields("pname").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 7, drs.Fields("address1").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 8, drs.Fields("city").Value)


                                End If
                                If IsNothing(drs) = False Then
                                    If drs.State = 1 Then drs.Close()
                                    drs = Nothing
                                End If

                                ' The debit column is blanked because this row carries a credit.
                                myform.MSHFlexGrid1.set_TextMatrix(rowc, 4, " ")
                                myform.MSHFlexGrid1.set_TextMatrix(rowc, 5, Format(rs.Fields("cramount").Value, "########0.00"))

                                If OPDrAmt >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format(OPDrAmt, "########0.00") & " Dr.")
                                ElseIf OPDrAmt < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format((OPDrAmt * -1), "########0.00") & " Cr.")
                                End If

                                ' rowc and Rows advance together, which keeps a spare empty row
                                ' below the last written one.
                                rowc = rowc + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If


                        ElseIf UCase(rs.Fields("acctype").Value) = "DR" Then
                            ' A DR line is money in. Its opposite party is the first CR line with
                            ' the same mno, in autoinc order.
                            sqlstr = "select " & ptable & ".pcode from " & ptable & " where mno ='" & Replace(LTrim(rs.Fields("mno").Value), "'", "''") & "' and UCASE(acctype) = 'CR' order by autoinc"
                            drs1 = Nothing
                            drs1 = New ADODB.Recordset
                            drs1.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                            ' Debits raise the grand and day debit totals and the running balance,
                            ' whether or not the line is displayed.
                            DrTotalBal = DrTotalBal + rs.Fields("dramount").Value
                            TotBalance = TotBalance + rs.Fields("dramount").Value
                            OPDrAmt = OPDrAmt + rs.Fields("dramount").Value
                            If DrDetail = True Then

                                myform.MSHFlexGrid1.set_TextMatrix(rowc, 2, pcolumn & LTrim(rs.Fields("mno").Value))

                                sqlstr = "select narration from " & MnoTitle & " where mno ='" & Replace(rs.Fields("mno").Value & "", "'", "''") & "'"
                                mrs1 = Nothing
                                mrs1 = New ADODB.Recordset
                                mrs1.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                If mrs1.RecordCount > 0 Then
                                    If IsDBNull(mrs1.Fields("narration").Value) = False Then
                                        myform.MSHFlexGrid1.set_TextMatrix(rowc, 3, mrs1.Fields("narration").Value)
                                    End If
                                End If
                                If IsNothing(mrs1) = False Then
                                    If mrs1.State = 1 Then mrs1.Close()
                                    mrs1 = Nothing
                                End If

                                sqlstr = ""
                                sqlstr = "SELECT PARTY.PNAME,address1,city" & " FROM PARTY WHERE PCODE IN (" & drs1.Fields("pcode").Value & ")"

                                drs = Nothing
                                drs = New ADODB.Recordset
                                drs.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                If drs.RecordCount > 0 Then


                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 1, drs.Fields("pname").Value)


                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 7, drs.Fields("address1").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 8, drs.Fields("city").Value)


                                End If
                                If IsNothing(drs) = False Then
                                    If drs.State = 1 Then drs.Close()
                                    drs = Nothing
                                End If


                                ' The credit column is blanked because this row carries a debit.
                                myform.MSHFlexGrid1.set_TextMatrix(rowc, 5, " ")


                                myform.MSHFlexGrid1.set_TextMatrix(rowc, 4, Format(rs.Fields("dramount").Value, "########0.00"))

                                If OPDrAmt >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format(OPDrAmt, "########0.00") & " Dr.")
                                ElseIf OPDrAmt < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format((OPDrAmt * -1), "########0.00") & " Cr.")
                                End If
                                rowc = rowc + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If

                        End If
                        ' The loop condition reads mdate, which cannot be read at EOF, so the exit
                        ' check must come right after MoveNext.
                        rs.MoveNext()
                        If rs.EOF = True Then Exit Do

                    Loop
                End If
            Next

            ' With credit lines hidden, a day gets one credit row only when its credits are above
            ' zero. Credits of 100 and 50 give a single "Day Total" of 150.00 in column 5.
            If Ca_CrDetail = False And vTotCrBal > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(rowc, 0, Format(cdt1, "dd/MM/yy"))


                myform.MSHFlexGrid1.set_TextMatrix(rowc, 1, "Day Total ")

                myform.MSHFlexGrid1.set_TextMatrix(rowc, 5, Format(vTotCrBal, "########0.00"))
                If OPDrAmt >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format(OPDrAmt, "########0.00") & " Dr.")
                ElseIf OPDrAmt < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format((OPDrAmt * -1), "########0.00") & " Cr.")
                End If
                rowc = rowc + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If

            ' The debit day total follows the credit one on the same day when both apply. Each
            ' shows the same end-of-day balance, because all four sources have already been
            ' applied.
            If DrDetail = False And TotBalance > 0 Then

                myform.MSHFlexGrid1.set_TextMatrix(rowc, 0, Format(cdt1, "dd/MM/yy"))

                myform.MSHFlexGrid1.set_TextMatrix(rowc, 1, "Day Total ")

                myform.MSHFlexGrid1.set_TextMatrix(rowc, 4, Format(TotBalance, "########0.00"))
                If OPDrAmt >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format(OPDrAmt, "########0.00") & " Dr.")
                ElseIf OPDrAmt < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format((OPDrAmt * -1), "########0.00") & " Cr.")
                End If

                rowc = rowc + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If

            cdt1 = cdt1.AddDays(1)
        Loop


        ' Leaves one blank row between the last day and the TOTAL row.
        rowc = rowc + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.row = rowc
        myform.MSHFlexGrid1.col = 1

        ' The TOTAL row is highlighted cell by cell: column 1, the two totals and the closing
        ' balance.
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowc, 1, "TOTAL : ")


        myform.MSHFlexGrid1.row = rowc
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowc, 4, Format(DrTotalBal, "########0.00"))

        myform.MSHFlexGrid1.row = rowc
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowc, 5, Format(TotCrBal, "########0.00"))
        ' The closing balance is the opening balance plus all debits minus all credits. Opening
        ' 1000 Dr, with debits of 500 and credits of 1700, gives -200, shown as "200.00 Cr.".
        If OPDrAmt >= 0 Then
            myform.MSHFlexGrid1.row = rowc
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format(OPDrAmt, "########0.00") & " Dr.")
        ElseIf OPDrAmt < 0 Then
            myform.MSHFlexGrid1.row = rowc
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowc, 6, Format((OPDrAmt * -1), "########0.00") & " Cr.")
        End If

        rowc = rowc + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        pmsCloseProcess(msgno)
        ' Logs the form title and at most the first 200 characters of the report caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The connection closes only on this normal path. All recordset references are then
        ' dropped before a garbage collection is requested.
        cn.Close()
        rs = Nothing
        mrs = Nothing
        ptrs = Nothing
        vrs = Nothing
        jrs = Nothing
        ftrrs = Nothing
        mjrs = Nothing
        drs1 = Nothing
        adjrs3 = Nothing
        drs = Nothing
        mrs1 = Nothing
        ptrs1 = Nothing
        GC.Collect()

    End Sub

End Class
