Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.math

Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Builds an area-wise party ledger in the form's grid. One query collects every purchase,
    ''' transfer, note, sale and entry line in the date range. Then, for each selected area and each
    ''' party in that area's districts, the rows are filtered by party code and printed with
    ''' opening, running and closing balances, followed by area totals and a grand total.
    ''' p_Dt1/p_Dt2 are date text placed inside Jet # literals, cdt1/cdt2 feed the headings and the
    ''' opening balance, and P_TCOM is a comma list of area numbers.
    ''' </summary>
    Public Sub RG_LedgerAreaDetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller, as is the ledger
        ' query left malformed by a fixed account (party 2, 3, 6 or 7) missing from the party table;
        ' a failing step while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        Dim i As Object
        Dim srn, tot_rows, num, k_cols, Cols As Integer
        Dim add1 As Object
        Dim objErrLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' Every query below shares this one connection; it is closed both on the cancel exit
        ' inside the area loop and at the end.
        cn.Open(constring)
        On Error Resume Next
        Dim strTitles(), p_nm1, p_nm2, p_nm3, p_nm4, p_nm5, p_nm6, p_nm7, p_nm8, p_nm9, p_nm10, p_nm11, p_nm12, p_nm13 As String
        Dim p_nm14, p_nm15, p_nm16, p_nm17, p_nm18, p_nm19, p_nm20, p_nm21, strProcess As String
        Dim NewRS, NewRS1, rs1, newrs2 As New ADODB.Recordset
        Dim pty As Integer
        Dim nm As String
        Dim TStr_for_SubTotal_CR_Bal, TStr_for_SubTotal_DB_Bal, TStr_FOR_SubTotal_BalState As Double
        Dim TStr_for_SubTotal1 As Double
        Dim TStr_for_SubTotal_DB_Bal1 As Double
        Dim CR_Amt As Double
        Dim TSTR_FOR_GRAND_Total, TSTR_FOR_GRAND_Total_DB_Bal, TSTR_FOR_GRAND_Total_BalState As Double
        Dim areano As String
        TStr_for_SubTotal_CR_Bal = 0
        TStr_for_SubTotal_DB_Bal = 0
        myform.Show()

        ' Index 0 is left unused: the titles sit at 1 to 9, and the loop below shifts them into
        ' grid columns 0 to 8.
        ReDim strTitles(12)

        ' tot_rows holds the column count, nine columns with indices 0 to 8, not a row count.
        tot_rows = 9

        ' Row 0 is the fixed heading row and writing starts at row 2, because Cols begins at 2,
        ' which leaves row 1 blank. Each later row write is followed by Rows + 1, so a row always
        ' exists at the next write position.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.Cols = tot_rows

        myform.MSHFlexGrid1.Fixedrows = 1
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "|| Party Ledger Area Wise ||"
        ' The date range in this heading also goes into the user log at the end.
        myform.Label3.Text = "Party Ledger Area Wise (Detail) From : " & Format(cdt1, "dd/MM/yy") & " TO : " & Format(cdt2, "dd/MM/yy")

        strTitles(1) = "DATE"
        strTitles(2) = "PARTICULARS"
        strTitles(3) = "CITY NAME"
        strTitles(4) = "ADDRESS"
        strTitles(5) = "NO"
        strTitles(6) = "DEBIT AMT "
        strTitles(7) = "CREDIT AMT"
        strTitles(8) = "BALANCE"
        strTitles(9) = "NARRATION"
        ' The 1500 widths are placeholders; the explicit widths further down overwrite every
        ' column.
        For i = 0 To 8
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, strTitles(i + 1))
        Next i
        ' Alignment code 1 is used for the text columns (date, particulars, city, address, number,
        ' narration) and 7 for the three amount columns 5 to 7, for both normal and fixed cells.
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
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)

        myform.MSHFlexGrid1.set_ColWidth(0, 1100)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1200)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 2500)
        myform.MSHFlexGrid1.set_ColWidth(8, 2800)

        ' Cols is the next grid row to write, not a column count; it starts at 2 and only grows.
        Cols = 2
        k_cols = 0
        CR_Amt = 0
        TStr_for_SubTotal_DB_Bal = 0
        TStr_for_SubTotal_CR_Bal = 0
        TStr_for_SubTotal_DB_Bal1 = 0
        TStr_for_SubTotal1 = 0
        TStr_FOR_SubTotal_BalState = 0
        ' Any # is stripped because each query wraps these values in its own # date delimiters.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        ' The names of party codes 2, 6, 3 and 7 become quoted SQL literals ('By ...' or 'To
        ' ...'). They label purchase/transfer-in, debit, sale/transfer-out and credit rows.
        ' SqlText doubles any apostrophe so each name stays a single literal.
        p_nm1 = "SELECT PNAME FROM PARTY WHERE PCODE=2"
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs1.Fields("PNAME").Value) = False Then
            p_nm2 = "'By " & SqlText(rs1.Fields("PNAME").Value) & "'"
        End If
        ' Each lookup closes its recordset only when it is open (State 1) before releasing it, so
        ' rs1 can be reused for the next party code.
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If

        p_nm1 = "SELECT PNAME FROM PARTY WHERE PCODE=6"
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs1.Fields("PNAME").Value) = False Then
            p_nm3 = "'To " & SqlText(rs1.Fields("PNAME").Value) & "'"
        End If
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        p_nm1 = "SELECT PNAME FROM PARTY WHERE PCODE=3"
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs1.Fields("PNAME").Value) = False Then
            p_nm4 = "'To " & SqlText(rs1.Fields("PNAME").Value) & "'"
        End If
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        p_nm1 = "SELECT PNAME FROM PARTY WHERE PCODE=7"
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs1.Fields("PNAME").Value) = False Then
            p_nm5 = "'By " & SqlText(rs1.Fields("PNAME").Value) & "'"
        End If
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If


        ' Every SELECT yields the same nine columns: date, TYPE, label, debit amount, credit
        ' amount, prefixed document number, remarks, raw number and PCODE. TYPE 1 covers purchases
        ' and posted transfers-in, whose gross goes in the credit column.
        p_nm6 = "select PURCHASE.SDATE AS SDATE,1 AS TYPE ," & p_nm2 & " AS PNAME,0 AS DAMT,PURCHASE.GROSS AS CAMT,('PUR'& purchase.SNO) AS SNO1,PURCHASE.REMARKS AS REMARKS1,PURCHASE.SNO AS SN_NO,PCODE from purchase where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
        p_nm7 = "select TRANSFERIN.SDATE AS SDATE,1 AS TYPE ," & p_nm2 & " AS PNAME,0 AS DAMT,transferin.GROSS AS CAMT,('TIN-'& SNO) AS SNO1,REMARKS AS REMARKS1,TRANSFERIN.SNO AS SN_NO,PCODE from transferin where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true "
        ' TYPE 2 debit notes and TYPE 3 sales and transfers-out carry their gross as a debit
        ' amount. TYPE 4 credit notes carry theirs as a credit. Transfers and notes count only
        ' when postinginaccount is true.
        p_nm8 = "select DEBIT.CREDITDATE AS SDATE,2 AS TYPE ," & p_nm3 & " AS PNAME,DEBIT.GROSS AS DAMT,0 AS CAMT,('DBT-'& CREDITNO) AS SNO1,DEBIT.REMARKS AS REMARKS1,DEBIT.CREDITNO AS SN_NO,PCODE from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true "
        p_nm9 = "select SALE.INVDATE AS SDATE,3 AS TYPE ," & p_nm4 & " AS PNAME,sale.GROSS AS DAMT,0 AS CAMT, ('SALE-' & SALE.INVNO) AS SNO1,SALE.REMARKS AS REMARKS1,SALE.INVNO AS SN_NO,PCODE from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
        p_nm10 = "select TRANSFEROUT.INVDATE AS SDATE,3 AS TYPE ," & p_nm4 & " AS PNAME,transferout.GROSS AS DAMT,0 AS CAMT,('TOUT-'& transferout.INVNO) AS SNO1,transferout.REMARKS AS REMARKS1,TRANSFEROUT.INVNO AS SN_NO,PCODE from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true"
        p_nm11 = "select CREDIT.CREDITDATE AS SDATE,4 AS TYPE ," & p_nm5 & " AS PNAME,0 AS DAMT,credit.GROSS AS CAMT,('CDT-'& CREDITNO) AS SNO1,CREDIT.REMARKS AS REMARKS1,CREDIT.CREDITNO AS SN_NO,PCODE from credit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and postinginaccount = true "
        ' For the money, voucher, journal, MJOURNAL and footer detail tables, CR lines become TYPE
        ' 5 with a credit amount and DR lines become TYPE 6 with a debit amount. PNAME holds the
        ' detail table's own name so the grid loop can query that table for the other side of the
        ' same entry. The LEFT JOIN supplies the header narration, and a detail row without a
        ' header still appears with NULL remarks.
        p_nm12 = "select MONEYDETAIL.MDATE AS SDATE,5 AS TYPE,'MONEYDETAIL'AS PNAME ,0 AS DAMT,MONEYDETAIL.CRAMOUNT AS CAMT,('MRT-'& MONEYDETAIL.MNO) AS SNO1,MONEY.NARRATION AS REMARKS1,MONEY.MNO AS SN_NO,PCODE from (moneydetail LEFT JOIN [MONEY]ON [MONEY].MNO=MONEYDETAIL.MNO)  where MONEYDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        ' The CMAT alias here and in later SELECTs still lands in CAMT, because a UNION takes its
        ' column names from the first SELECT.
        p_nm13 = "select MONEYDETAIL.MDATE AS SDATE,6 AS TYPE,'MONEYDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('MRT-'& MONEYDETAIL.MNO) AS SNO1,MONEY.NARRATION AS REMARKS1,MONEY.MNO AS SN_NO,PCODE from (moneydetail LEFT JOIN  [MONEY]ON [MONEY].MNO=MONEYDETAIL.MNO)  where MONEYDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "
        p_nm14 = "select VOUCHERDETAIL.MDATE AS SDATE,5 AS TYPE,'VOUCHERDETAIL'AS PNAME ,0 AS DAMT,VOUCHERDETAIL.CRAMOUNT AS CMAT,('VHR-'& VOUCHERDETAIL.MNO) AS SNO1,VOUCHER.NARRATION AS REMARKS1,VOUCHER.MNO AS SN_NO,PCODE from (VOUCHERdetail LEFT JOIN [VOUCHER]ON [VOUCHER].MNO=VOUCHERDETAIL.MNO)  where VOUCHERDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        p_nm15 = "select VOUCHERDETAIL.MDATE AS SDATE,6 AS TYPE,'VOUCHERDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('VHR-'& VOUCHERDETAIL.MNO) AS SNO1,VOUCHER.NARRATION AS REMARKS1,VOUCHER.MNO AS SN_NO,PCODE from (VOUCHERdetail LEFT JOIN [VOUCHER]ON [VOUCHER].MNO=VOUCHERDETAIL.MNO)  where VOUCHERDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "
        p_nm16 = "select JOURNALDETAIL.MDATE AS SDATE,5 AS TYPE,'JOURNALDETAIL' AS PNAME ,0 AS DAMT,JOURNALDETAIL.CRAMOUNT AS CMAT,('JRL-'& JOURNALDETAIL.MNO) AS SNO1,JOURNAL.NARRATION AS REMARKS1,JOURNAL.MNO AS SN_NO,PCODE from (JOURNALdetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)  where JOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        p_nm17 = "select JOURNALDETAIL.MDATE AS SDATE,6 AS TYPE,'JOURNALDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('JRL-'& JOURNALDETAIL.MNO) AS SNO1,JOURNAL.NARRATION AS REMARKS1,JOURNAL.MNO AS SN_NO,PCODE from (JOURNALdetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)  where JOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "
        p_nm18 = "select MJOURNALDETAIL.MDATE AS SDATE,5 AS TYPE,'MJOURNALDETAIL' AS PNAME ,0 AS DAMT,MJOURNALDETAIL.CRAMOUNT AS CMAT,('MJRL-'& MJOURNALDETAIL.MNO) AS SNO1,MJOURNAL.NARRATION AS REMARKS1,MJOURNAL.MNO AS SN_NO,PCODE from (MJOURNALdetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)  where MJOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        p_nm19 = "select MJOURNALDETAIL.MDATE AS SDATE,6 AS TYPE,'MJOURNALDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('MJRL-'& MJOURNALDETAIL.MNO) AS SNO1,MJOURNAL.NARRATION AS REMARKS1,MJOURNAL.MNO AS SN_NO,PCODE from (MJOURNALdetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)  where MJOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR'"
        ' Footer lines have no header table: their remarks come from the detail row itself, and
        ' their number gets no prefix.
        p_nm20 = "select footerdetail.MDATE AS SDATE,5 AS TYPE,'footerdetail' AS PNAME ,0 AS DAMT,footerdetail.CRAMOUNT AS CMAT,(''& footerdetail.MNO) AS SNO1,footerdetail.REMARKS AS REMARKS1,FOOTERDETAIL.MNO AS SN_NO,PCODE from footerdetail   where footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        p_nm21 = "select footerdetail.MDATE AS SDATE,6 AS TYPE,'footerdetail' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,(''& footerdetail.MNO) AS SNO1,footerdetail.REMARKS AS REMARKS1,FOOTERDETAIL.MNO AS SN_NO,PCODE from footerdetail  where footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "

        ' UNION ALL keeps identical rows from different sources. The ORDER BY fixes how each
        ' party's running balance is built: by date, then TYPE 1 to 6 within a day, then SNO1 as
        ' text. Because SNO1 sorts as text, SALE-10 comes before SALE-9.
        p_nm1 = p_nm6 & " UNION ALL " & p_nm7 & " UNION ALL " & p_nm8 & " UNION ALL " & p_nm9 & " UNION ALL " & p_nm10 & " UNION ALL " & p_nm11 & " UNION ALL " & p_nm12 & " UNION ALL " & p_nm13 & " UNION ALL " & p_nm14 & " UNION ALL " & p_nm15 & " UNION ALL " & p_nm16 & " UNION ALL " & p_nm17 & " UNION ALL " & p_nm18 & " UNION ALL " & p_nm19 & " UNION ALL " & p_nm20 & " UNION ALL " & p_nm21 & " ORDER BY SDATE,TYPE,SNO1"

        NewRS = Nothing
        NewRS = New Recordset
        On Error GoTo 0
        ' The static cursor loads the whole period once; it is then filtered per party below
        ' rather than re-queried.
        NewRS.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        srn = NewRS.RecordCount
        Cols = 2
        ' SqlValueList turns the area list into an IN list; for example, 3, 'North', O'Neil
        ' becomes 3,'North','O''Neil'.
        p_nm1 = "SELECT areaname,areano FROM area WHERE areano IN (" & SqlValueList(P_TCOM) & ")"
        newrs2 = Nothing
        newrs2 = New Recordset
        newrs2.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        ' Without the progress window, num stays 0, and that 0 is what pmsProcessStatus and
        ' pmsCloseProcess receive below.
        If letterformat = 0 Then

            strProcess = "Ledger Area Wise " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
            num = pmsSetProcess("Processing!!! Please wait...", strProcess)
        End If
        Do While newrs2.EOF = False
            ' Checked once per area. A True result closes both recordsets, the progress window and
            ' the connection, then leaves with the grid partly filled, no grand total and no
            ' user-log entry.
            If pmsProcessStatus(num, "") = True Then
                If newrs2.State = 1 Then newrs2.Close()
                If NewRS.State = 1 Then NewRS.Close()
                pmsCloseProcess(num)
                Call cn.Close()
                NewRS = Nothing : NewRS1 = Nothing : rs1 = Nothing : newrs2 = Nothing
                Exit Sub
            End If
            areano = newrs2.Fields("areano").Value
            ' areano goes into the SQL unquoted, so the district subquery compares it as a number;
            ' the parties of the area come out sorted by name.
            p_nm1 = "select party.* from party where partydistrict IN (select districtno from district where areano=" & areano & ") order by [pname]"
            rs1 = Nothing
            rs1 = New Recordset
            On Error GoTo 0
            rs1.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            On Error Resume Next
            ' An area with no parties gets no heading and no total row. An area with parties but
            ' no transactions still gets its yellow heading and a D TOTAL row of zeros ending in
            ' 0.00 CR.
            If rs1.RecordCount > 0 Then
                ' Row and Col must point at a cell before CellBackColor or cellfontbold is set,
                ' because those properties act on the current cell only; every highlighted or bold
                ' cell below repeats this pair.
                myform.MSHFlexGrid1.Row = Cols
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, newrs2.Fields("areaname").Value)
                Cols = Cols + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Do While rs1.EOF = False
                    CR_Amt = 0
                    pty = rs1.Fields("PCODE").Value
                    ' Setting Filter moves to the first matching row of the full period result.
                    ' The inner loop can therefore walk this party's rows from the start, even
                    ' though the previous party left the recordset at EOF.
                    NewRS.Filter = "PCODE =" & pty & ""
                    ' A party with no rows in the period is skipped entirely: no name line, no
                    ' opening balance line and no closing line.
                    If NewRS.RecordCount > 0 Then

                        myform.MSHFlexGrid1.Row = Cols
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, rs1.Fields("PNAME").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 2, rs1.Fields("city").Value)
                        ' The three address fields are joined with commas and NULLs are skipped;
                        ' for example, 12 Main, NULL, Town gives 12 Main,Town.
                        add1 = ""
                        If Not IsDBNull(rs1.Fields("address1").Value) Then
                            If add1 = "" Then
                                add1 = rs1.Fields("address1").Value
                            Else
                                add1 = add1 & "," & rs1.Fields("address1").Value
                            End If
                        End If
                        If Not IsDBNull(rs1.Fields("address2").Value) Then
                            If add1 = "" Then
                                add1 = rs1.Fields("address2").Value
                            Else
                                add1 = add1 & "," & rs1.Fields("address2").Value
                            End If
                        End If
                        If Not IsDBNull(rs1.Fields("address3").Value) Then
                            If add1 = "" Then
                                add1 = rs1.Fields("address3").Value
                            Else
                                add1 = add1 & "," & rs1.Fields("address3").Value
                            End If
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 3, add1)
                        Cols = Cols + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        ' ReturnBalance's result for this party and cdt1 seeds the running
                        ' balance. Zero or above is shown as DR, and below zero as CR with the
                        ' sign removed. A zero opening therefore reads 0.00 DR, while a zero
                        ' running or closing balance further down reads CR because those tests use
                        ' > 0.
                        CR_Amt = ReturnBalance(pty, cdt1, constring)
                        myform.MSHFlexGrid1.row = Cols
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, "OP BALANCE: ")
                        If CR_Amt >= 0 Then
                            myform.MSHFlexGrid1.row = Cols
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(CR_Amt, "########0.00")) & " DR")
                        ElseIf CR_Amt < 0 Then
                            myform.MSHFlexGrid1.row = Cols
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(CR_Amt * -1, "########0.00")) & " CR")
                        End If
                        Cols = Cols + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If

                    ' Each row adds its debit to CR_Amt and subtracts its credit. Example: an
                    ' opening of -250 (250.00 CR) plus a sale of 1000 gives 750.00 DR; a later
                    ' entry line crediting 750 brings it to 0, shown as 0.00 CR.
                    Do While NewRS.EOF = False
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 0, Format(NewRS.Fields("SDATE").Value, "dd/MM/yy"))
                        ' For TYPE 5, the label column holds a detail table name. That table is
                        ' queried for the DR line of the same entry number (SN_NO) to name the
                        ' other party, and the first match is used. If nothing matches, the
                        ' particulars cell stays blank.
                        If NewRS.Fields("TYPE").Value = 5 Then
                            nm = NewRS.Fields("pname").Value
                            ' nm is spliced in as a table name. For TYPE 5 and 6 rows it can only
                            ' be one of the five literal names the union writes into PNAME.
                            p_nm1 = "SELECT PARTY.PNAME FROM PARTY RIGHT JOIN " & nm & " ON " & nm & ".PCODE=PARTY.PCODE WHERE " & nm & ".MNO IN('" & SqlText(NewRS.Fields("SN_NO").Value) & "') and UCASE(acctype)='DR'"
                            NewRS1 = Nothing
                            NewRS1 = New Recordset
                            NewRS1.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                            If NewRS1.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, "BY " & NewRS1.Fields("pname").Value & " " & Format(NewRS.Fields("CAMT").Value, "#########0.00"))
                            End If
                            If IsNothing(NewRS1) = False Then
                                If NewRS1.State = 1 Then NewRS1.Close()
                                NewRS1 = Nothing
                            End If
                        ElseIf NewRS.Fields("TYPE").Value = 6 Then
                            nm = NewRS.Fields("pname").Value
                            p_nm1 = "SELECT PARTY.PNAME FROM PARTY RIGHT JOIN " & nm & " ON " & nm & ".PCODE=PARTY.PCODE WHERE " & nm & ".MNO IN('" & SqlText(NewRS.Fields("SN_NO").Value) & "') and UCASE(acctype)='CR'"
                            NewRS1 = Nothing
                            NewRS1 = New Recordset
                            NewRS1.Open(p_nm1, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                            If NewRS1.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, "TO " & NewRS1.Fields("pname").Value & " (" & Format(NewRS.Fields("DAMT").Value, "#########0.00") & ")")
                            End If
                            If IsNothing(NewRS1) = False Then
                                If NewRS1.State = 1 Then NewRS1.Close()
                                NewRS1 = Nothing
                            End If
                        ElseIf NewRS.Fields("TYPE").Value = 1 Or NewRS.Fields("TYPE").Value = 4 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, NewRS.Fields("pname").Value & " " & Format(NewRS.Fields("CAMT").Value, "#########0.00"))
                        ElseIf NewRS.Fields("TYPE").Value = 2 Or NewRS.Fields("TYPE").Value = 3 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, NewRS.Fields("pname").Value & " (" & Format(NewRS.Fields("DAMT").Value, "#########0.00") & ")")
                        End If
                        ' Both amount columns are written for every row; the side that does not
                        ' apply holds 0 from the query and prints as 0.00.
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 4, NewRS.Fields("sno1").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 6, Format(NewRS.Fields("CAMT").Value, "########0.00"))
                        ' Party debit and credit subtotals accumulate here and are cleared only
                        ' after the party's closing line.
                        TStr_for_SubTotal_CR_Bal = TStr_for_SubTotal_CR_Bal + NewRS.Fields("CAMT").Value
                        CR_Amt = CR_Amt - NewRS.Fields("CAMT").Value
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 5, Format(NewRS.Fields("DAMT").Value, "########0.00"))
                        TStr_for_SubTotal_DB_Bal = TStr_for_SubTotal_DB_Bal + NewRS.Fields("DAMT").Value
                        CR_Amt = CR_Amt + NewRS.Fields("DAMT").Value
                        If CR_Amt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(CR_Amt, "########0.00")) & " DR")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(CR_Amt * -1, "########0.00")) & " CR")
                        End If
                        If Not IsDBNull(NewRS.Fields("remarks1").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 8, NewRS.Fields("remarks1").Value)
                        End If
                        Cols = Cols + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        NewRS.MoveNext()
                    Loop
                    ' The filter still holds this party's rows after the loop, so RecordCount
                    ' repeats the earlier test: a closing line appears only where an opening line
                    ' did.
                    If NewRS.RecordCount > 0 Then
                        myform.MSHFlexGrid1.row = Cols
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, "CL BALANCE: ")

                        myform.MSHFlexGrid1.row = Cols
                        myform.MSHFlexGrid1.col = 6
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 6, Format(TStr_for_SubTotal_CR_Bal, "########0.00"))

                        myform.MSHFlexGrid1.row = Cols
                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(Cols, 5, Format(TStr_for_SubTotal_DB_Bal, "########0.00"))

                        If CR_Amt > 0 Then
                            myform.MSHFlexGrid1.row = Cols
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(CR_Amt, "########0.00")) & " DR")

                        Else
                            myform.MSHFlexGrid1.row = Cols
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(CR_Amt * -1, "########0.00")) & " CR")

                        End If
                        Cols = Cols + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        ' The party's debit and credit subtotals and its closing balance roll into
                        ' the area accumulators, which are then zeroed for the next party.
                        TStr_for_SubTotal_DB_Bal1 = TStr_for_SubTotal_DB_Bal1 + TStr_for_SubTotal_DB_Bal
                        TStr_for_SubTotal1 = TStr_for_SubTotal1 + TStr_for_SubTotal_CR_Bal
                        TStr_FOR_SubTotal_BalState = TStr_FOR_SubTotal_BalState + CR_Amt
                        CR_Amt = 0
                        TStr_for_SubTotal_DB_Bal = 0
                        TStr_for_SubTotal_CR_Bal = 0
                    End If
                    rs1.MoveNext()
                Loop

                ' The area balance is the sum of the closing balances of the parties shown; for
                ' example, 750 DR and 300 CR give 450.00 DR.
                myform.MSHFlexGrid1.row = Cols
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, "D TOTAL : ")
                myform.MSHFlexGrid1.row = Cols
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(Cols, 6, Format(TStr_for_SubTotal1, "########0.00"))
                myform.MSHFlexGrid1.row = Cols
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(Cols, 5, Format(TStr_for_SubTotal_DB_Bal1, "########0.00"))

                If TStr_FOR_SubTotal_BalState > 0 Then
                    myform.MSHFlexGrid1.row = Cols
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(TStr_FOR_SubTotal_BalState, "########0.00")) & " DR")
                Else
                    myform.MSHFlexGrid1.row = Cols
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(TStr_FOR_SubTotal_BalState * -1, "########0.00")) & " CR")
                End If
                Cols = Cols + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ' Area totals roll into the grand totals, which start at zero from their
                ' declarations, and the area totals are then cleared for the next area.
                TSTR_FOR_GRAND_Total_DB_Bal = TSTR_FOR_GRAND_Total_DB_Bal + TStr_for_SubTotal_DB_Bal1
                TSTR_FOR_GRAND_Total = TSTR_FOR_GRAND_Total + TStr_for_SubTotal1
                TSTR_FOR_GRAND_Total_BalState = TSTR_FOR_GRAND_Total_BalState + TStr_FOR_SubTotal_BalState
                CR_Amt = 0
                TStr_for_SubTotal_DB_Bal1 = 0
                TStr_for_SubTotal1 = 0
                TStr_FOR_SubTotal_BalState = 0
            End If
            ' rs1 is released for every area, with or without parties, so the next area opens a
            ' fresh party query.
            If IsNothing(rs1) = False Then
                If rs1.State = 1 Then rs1.Close()
                rs1 = Nothing
            End If
            newrs2.MoveNext()
        Loop

        ' NewRS is closed only after all areas are read, since every party in every area filters
        ' it.
        If IsNothing(newrs2) = False Then
            If newrs2.State = 1 Then newrs2.Close()
            newrs2 = Nothing
        End If
        If IsNothing(NewRS) = False Then
            If NewRS.State = 1 Then NewRS.Close()
            NewRS = Nothing
        End If
        ' Advancing one row here leaves a blank line between the last area total and the grand
        ' total.
        Cols = Cols + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.Row = Cols
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Cols, 1, "GRAND TOTAL : ")

        myform.MSHFlexGrid1.Row = Cols
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Cols, 6, Format(TSTR_FOR_GRAND_Total, "########0.00"))

        myform.MSHFlexGrid1.Row = Cols
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Cols, 5, Format(TSTR_FOR_GRAND_Total_DB_Bal, "########0.00"))

        ' The grand balance sign follows the same rule as the area totals: above zero is DR, zero
        ' or below is CR.
        If TSTR_FOR_GRAND_Total_BalState > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(TSTR_FOR_GRAND_Total_BalState, "########0.00")) & " DR")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(Cols, 7, (Format(TSTR_FOR_GRAND_Total_BalState * -1, "########0.00")) & " CR")
        End If
        ' The balance cell is highlighted after its text is written; the order does not matter,
        ' since colour and text are separate cell properties.
        myform.MSHFlexGrid1.Row = Cols
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        Cols = Cols + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        pmsCloseProcess(num)

        ' The log receives the window title and at most the first 200 characters of the heading,
        ' which carries the date range.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call cn.Close()
        NewRS = Nothing : NewRS1 = Nothing : rs1 = Nothing : newrs2 = Nothing
        ' All recordset references are cleared before the collection, so the released ADO objects
        ' are no longer reachable from this method.
        GC.Collect()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Doubles apostrophes so a value can sit inside a single-quoted Jet literal. Nothing and
    ''' DBNull give an empty string, so the caller's surrounding quotes still form a valid ''.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(CStr(value), "'", "''")
    End Function

    ''' <summary>
    ''' Builds an IN list from comma-separated text. Numeric items pass unchanged, and every other
    ''' item is quoted with its inner apostrophes doubled.
    ''' </summary>
    Private Function SqlValueList(ByVal values As Object) As String
        ' An empty or Nothing input splits into one empty item, which becomes '', so the IN list
        ' is never empty.
        Dim items() As String = Split(CStr(values), ",")
        For n As Integer = 0 To items.Length - 1
            Dim item As String = Trim(items(n))
            If IsNumeric(item) Then
                items(n) = item
            Else
                ' An already wrapped item is unwrapped and its doubled quotes undone first, so
                ' 'O''Neil' becomes O'Neil and is then requoted as 'O''Neil'. That is the same
                ' result as for unwrapped input.
                If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                    item = item.Substring(1, item.Length - 2).Replace("''", "'")
                End If
                items(n) = "'" & item.Replace("'", "''") & "'"
            End If
        Next
        Return Join(items, ",")
    End Function

End Class
