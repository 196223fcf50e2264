Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Fills myform's grid with a party ledger grouped by district. One union query fetches every
    ''' transaction between p_Dt1 and p_Dt2. Then, for each district listed in P_TCOM and each party
    ''' in it, the transactions are filtered by party code and printed under an opening balance,
    ''' each row carrying a running balance, followed by a closing row. District total rows and a
    ''' final grand total row follow, and the run is written to the user log under LoginOperator.
    ''' </summary>
    Public Sub LedgerDistrict(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' A connection or report query that cannot open is raised to the caller, as is the ledger
        ' query left malformed by a fixed account (party 2, 3, 6 or 7) missing from the party table;
        ' a failing step while the grid is filled (a NULL field) is skipped.
        On Error GoTo 0
        Dim oclsPmsErrorLog As New clsPmsErrorLog

        Dim Cn_LedgerDistrict As New ADODB.Connection
        Cn_LedgerDistrict.Open(constring)
        ' Errors are skipped from here on. Raising is switched on again only while the report
        ' queries and each district's party query are opened.
        On Error Resume Next
        ' qstrc to qstrq each hold one branch of the union query built below, and all sixteen
        ' branches share one column layout.
        Dim qstrc As String
        Dim qstrd As String
        Dim qstre As String
        Dim qstrf As String
        Dim qstrg As String
        Dim qstrg1 As String
        Dim qstrh As String
        Dim qsti As String
        Dim qstrj As String
        Dim qstrk As String
        Dim qstrl As String
        Dim qstrm As String
        Dim qstrn As String
        Dim qstro As String
        Dim qstrp As String
        Dim qstrq As String
        Dim Addr1 As String = String.Empty
        Dim RCDT1 As New ADODB.Recordset
        Dim RCDT2 As New ADODB.Recordset
        Dim Rs_DistCode As New ADODB.Recordset
        ' D_Total1 and D_Total2 sum one party's credits and debits. They go back to zero after
        ' that party's closing row.
        Dim D_Total1 As Double = 0
        Dim D_Total2 As Double = 0
        Dim procCount As Integer
        Dim colCount As Integer

        myform.Show()

        Dim j As Object
        ' The headings fill rs1Arr from index 1, so heading k lands in grid column k-1 and index 0
        ' stays empty.
        Dim rs1Arr(12) As String
        Dim row1 As Integer
        Dim pcode As Integer
        Dim iRcdCount As Integer
        Dim sscaption As String
        Dim slt123 As String
        Dim PName As String
        Dim PName1 As String
        Dim PName2 As String
        Dim B5pname As String
        Dim SQL As String
        ' D_Total is the current party's running balance, with debits positive. G_Total, G_Total1
        ' and G_Total2 sum balances, credits and debits over one district. The GrandTotal trio
        ' sums them over the whole report.
        Dim D_Total As Double
        Dim G_Total As Double
        Dim G_Total1 As Double
        Dim G_Total2 As Double
        Dim GrandTotal As Double
        Dim GrandTotal1 As Double
        Dim GrandTotal2 As Double
        Dim DISTRICTNO As String

        colCount = 10
        ' Row 0 is the fixed heading row, row 1 is left blank, and writing starts at row 2. Each
        ' written row adds one more grid row, so there is always a spare row below the last one
        ' written.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(colCount)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "|| Analysis, Party Ledger HQtr Wise ||"
        ' The heading shows cdt1 and cdt2 day first, while rows are selected by the p_Dt1 and
        ' p_Dt2 strings. The heading matches the data only when the caller passes the same dates
        ' in both pairs.
        myform.Label3.Text = "HQtr Wise Party Ledger Report From : " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        rs1Arr(1) = "DATE"
        rs1Arr(2) = "PARTICULARS / PARTY / HQtr"
        rs1Arr(3) = "CITY NAME"
        rs1Arr(4) = "MOBILE NUMBER"
        rs1Arr(5) = "ADDRESS"
        rs1Arr(6) = "NO"
        rs1Arr(7) = "DEBIT AMT "
        rs1Arr(8) = "CREDIT AMT"
        rs1Arr(9) = "BALANCE"
        rs1Arr(10) = "NARRATION"
        ' These widths of 1100 are all replaced by the per-column widths set further down.
        For j = 0 To 9 Step 1
            myform.MSHFlexGrid1.set_ColWidth(j, 1100)
            myform.MSHFlexGrid1.set_TextMatrix(0, j, rs1Arr(j + 1))
        Next j
        ' Text columns get alignment 1, and the amount columns 6 to 8 get 7, in both normal and
        ' fixed cells. The narration column 9 goes back to 1.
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

        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)

        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 1100)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3500)
        myform.MSHFlexGrid1.set_ColWidth(4, 3700)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 2500)
        myform.MSHFlexGrid1.set_ColWidth(9, 2800)

        row1 = 2
        D_Total = 0
        D_Total2 = 0
        D_Total1 = 0
        G_Total2 = 0
        G_Total1 = 0
        G_Total = 0

        Dim Rs_PName As New ADODB.Recordset
        ' Each of the four lookups turns a fixed party's name into a quoted SQL literal with "By "
        ' or "To " in front and single quotes doubled, so a name A'B becomes 'By A''B'. Party 2
        ' names the purchase and transfer-in rows, 6 the debit notes, 3 the sales and transfers
        ' out, and 7 the credit notes.
        SQL = "SELECT PNAME FROM PARTY WHERE PCODE=2"
        Rs_PName = Nothing
        Rs_PName = New ADODB.Recordset
        Rs_PName.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rs_PName.Fields("PNAME").Value) = False Then
            PName = "'By " & Replace(Rs_PName.Fields("PNAME").Value, "'", "''") & "'"
        End If
        If IsNothing(Rs_PName) = False Then
            If Rs_PName.State = 1 Then Rs_PName.Close()
            Rs_PName = Nothing
        End If

        SQL = "SELECT PNAME FROM PARTY WHERE PCODE=6"
        Rs_PName = Nothing
        Rs_PName = New ADODB.Recordset
        Rs_PName.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rs_PName.Fields("PNAME").Value) = False Then
            PName1 = "'To " & Replace(Rs_PName.Fields("PNAME").Value, "'", "''") & "'"
        End If
        If IsNothing(Rs_PName) = False Then
            If Rs_PName.State = 1 Then Rs_PName.Close()
            Rs_PName = Nothing
        End If

        SQL = "SELECT PNAME FROM PARTY WHERE PCODE=3"
        Rs_PName = Nothing
        Rs_PName = New ADODB.Recordset
        Rs_PName.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rs_PName.Fields("PNAME").Value) = False Then
            PName2 = "'To " & Replace(Rs_PName.Fields("PNAME").Value, "'", "''") & "'"
        End If
        If IsNothing(Rs_PName) = False Then
            If Rs_PName.State = 1 Then Rs_PName.Close()
            Rs_PName = Nothing
        End If

        SQL = "SELECT PNAME FROM PARTY WHERE PCODE=7"
        Rs_PName = Nothing
        Rs_PName = New ADODB.Recordset
        Rs_PName.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rs_PName.Fields("PNAME").Value) = False Then
            B5pname = "'By " & Replace(Rs_PName.Fields("PNAME").Value, "'", "''") & "'"
        End If
        If IsNothing(Rs_PName) = False Then
            If Rs_PName.State = 1 Then Rs_PName.Close()
            Rs_PName = Nothing
        End If

        'Purchase
        qstrc = "select PURCHASE.SDATE AS SDATE,1 AS TYPE ," & PName & " AS PNAME,0 AS DAMT,PURCHASE.GROSS AS CAMT,('PUR'& purchase.SNO) AS SNO1,PURCHASE.REMARKS AS REMARKS1,PURCHASE.SNO AS SN_NO,PCODE from purchase where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

        'Transfer In
        qstrd = "select TRANSFERIN.SDATE AS SDATE,1 AS TYPE ," & PName & " AS PNAME,0 AS DAMT,transferin.GROSS AS CAMT,('TIN-'& SNO) AS SNO1,REMARKS AS REMARKS1,TRANSFERIN.SNO AS SN_NO,PCODE from transferin where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true "

        'Debit Note
        qstre = "select DEBIT.CREDITDATE AS SDATE,2 AS TYPE ," & PName1 & " AS PNAME,DEBIT.GROSS AS DAMT,0 AS CAMT,('DBT-'& CREDITNO) AS SNO1,DEBIT.REMARKS AS REMARKS1,DEBIT.CREDITNO AS SN_NO,PCODE from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true "

        'Sale
        qstrf = "select SALE.INVDATE AS SDATE,3 AS TYPE ," & PName2 & " AS PNAME,sale.GROSS AS DAMT,0 AS CAMT, ('SALE-' & SALE.INVNO) AS SNO1,SALE.REMARKS AS REMARKS1,SALE.INVNO AS SN_NO,PCODE from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "

        'Transfer Out
        qstrg = "select TRANSFEROUT.INVDATE AS SDATE,3 AS TYPE ," & PName2 & " AS PNAME,transferout.GROSS AS DAMT,0 AS CAMT,('TOUT-'& transferout.INVNO) AS SNO1,transferout.REMARKS AS REMARKS1,TRANSFEROUT.INVNO AS SN_NO,PCODE from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginaccount = true"
        'Credit Note
        qstrg1 = "select CREDIT.CREDITDATE AS SDATE,4 AS TYPE ," & B5pname & " AS PNAME,0 AS DAMT,credit.GROSS AS CAMT,('CDT-'& CREDITNO) AS SNO1,CREDIT.REMARKS AS REMARKS1,CREDIT.CREDITNO AS SN_NO,PCODE from credit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   and postinginaccount = true "

        'Money Receipt
        qstrh = "select MONEYDETAIL.MDATE AS SDATE,5 AS TYPE,'MONEYDETAIL'AS PNAME ,0 AS DAMT,MONEYDETAIL.CRAMOUNT AS CMAT,('MRT-'& MONEYDETAIL.MNO) AS SNO1,MONEY.NARRATION AS REMARKS1,MONEY.MNO AS SN_NO,PCODE from (moneydetail LEFT JOIN [MONEY]ON [MONEY].MNO=MONEYDETAIL.MNO)  where MONEYDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        'Money Payment
        qsti = "select MONEYDETAIL.MDATE AS SDATE,6 AS TYPE,'MONEYDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('MRT-'& MONEYDETAIL.MNO) AS SNO1,MONEY.NARRATION AS REMARKS1,MONEY.MNO AS SN_NO,PCODE from (moneydetail LEFT JOIN  [MONEY]ON [MONEY].MNO=MONEYDETAIL.MNO)  where MONEYDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "
        'Voucher Receipt
        qstrj = "select VOUCHERDETAIL.MDATE AS SDATE,5 AS TYPE,'VOUCHERDETAIL'AS PNAME ,0 AS DAMT,VOUCHERDETAIL.CRAMOUNT AS CMAT,('VHR-'& VOUCHERDETAIL.MNO) AS SNO1,VOUCHER.NARRATION AS REMARKS1,VOUCHER.MNO AS SN_NO,PCODE from (VOUCHERdetail LEFT JOIN [VOUCHER]ON [VOUCHER].MNO=VOUCHERDETAIL.MNO)  where VOUCHERDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        'Voucher Payment
        qstrk = "select VOUCHERDETAIL.MDATE AS SDATE,6 AS TYPE,'VOUCHERDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('VHR-'& VOUCHERDETAIL.MNO) AS SNO1,VOUCHER.NARRATION AS REMARKS1,VOUCHER.MNO AS SN_NO,PCODE from (VOUCHERdetail LEFT JOIN [VOUCHER]ON [VOUCHER].MNO=VOUCHERDETAIL.MNO)  where VOUCHERDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "
        'Journal
        qstrl = "select JOURNALDETAIL.MDATE AS SDATE,5 AS TYPE,'JOURNALDETAIL' AS PNAME ,0 AS DAMT,JOURNALDETAIL.CRAMOUNT AS CMAT,('JRL-'& JOURNALDETAIL.MNO) AS SNO1,JOURNAL.NARRATION AS REMARKS1,JOURNAL.MNO AS SN_NO,PCODE from (JOURNALdetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)  where JOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        'Journal
        qstrm = "select JOURNALDETAIL.MDATE AS SDATE,6 AS TYPE,'JOURNALDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('JRL-'& JOURNALDETAIL.MNO) AS SNO1,JOURNAL.NARRATION AS REMARKS1,JOURNAL.MNO AS SN_NO,PCODE from (JOURNALdetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)  where JOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "
        'Modified Journal
        qstrn = "select MJOURNALDETAIL.MDATE AS SDATE,5 AS TYPE,'MJOURNALDETAIL' AS PNAME ,0 AS DAMT,MJOURNALDETAIL.CRAMOUNT AS CMAT,('MJRL-'& MJOURNALDETAIL.MNO) AS SNO1,MJOURNAL.NARRATION AS REMARKS1,MJOURNAL.MNO AS SN_NO,PCODE from (MJOURNALdetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)  where MJOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        'Modified Journal
        qstro = "select MJOURNALDETAIL.MDATE AS SDATE,6 AS TYPE,'MJOURNALDETAIL' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,('MJRL-'& MJOURNALDETAIL.MNO) AS SNO1,MJOURNAL.NARRATION AS REMARKS1,MJOURNAL.MNO AS SN_NO,PCODE from (MJOURNALdetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)  where MJOURNALDETAIL.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR'"
        'Footer Detail
        qstrp = "select footerdetail.MDATE AS SDATE,5 AS TYPE,'footerdetail' AS PNAME ,0 AS DAMT,footerdetail.CRAMOUNT AS CMAT,(''& footerdetail.MNO) AS SNO1,footerdetail.REMARKS AS REMARKS1,FOOTERDETAIL.MNO AS SN_NO,PCODE from footerdetail   where footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='CR' "
        'Footer Detail
        qstrq = "select footerdetail.MDATE AS SDATE,6 AS TYPE,'footerdetail' AS PNAME ,DRAMOUNT AS DAMT,0 AS CMAT,(''& footerdetail.MNO) AS SNO1,footerdetail.REMARKS AS REMARKS1,FOOTERDETAIL.MNO AS SN_NO,PCODE from footerdetail  where footerdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and UCASE(acctype)='DR' "


        ' The branches join with UNION ALL, so column names come from the first branch. The CMAT
        ' alias used by the money, voucher, journal, modified-journal and footer branches lands in
        ' CAMT by position. p_Dt1 and p_Dt2 sit inside Jet # date literals, so they must be in a
        ' form Jet reads as a date. Purchases and sales are taken whatever their postinginaccount
        ' value; transfers and notes need it true.
        SQL = qstrc + " UNION ALL " + qstrd + " UNION ALL " + qstre + " UNION ALL " + qstrf + " UNION ALL " + qstrg + " UNION ALL " + qstrg1 + " UNION ALL " + qstrh + " UNION ALL " + qsti + " UNION ALL " + qstrj + " UNION ALL " + qstrk + " UNION ALL " + qstrl + " UNION ALL " + qstrm + " UNION ALL " + qstrn + " UNION ALL " + qstro + " UNION ALL " + qstrp + " UNION ALL " + qstrq + " ORDER BY SDATE,TYPE,SNO1"

        RCDT1 = Nothing
        RCDT1 = New ADODB.Recordset
        On Error GoTo 0
        ' Rows sort by date, then TYPE, then SNO1 as text, so within one day purchases come before
        ' debit notes, sales, credit notes and detail lines. This one recordset is reused for
        ' every party through its Filter.
        RCDT1.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
        iRcdCount = RCDT1.RecordCount
        row1 = 2
        ' P_TCOM is pasted as it stands into IN (...), so it must be a comma list of district
        ' numbers such as "3,5". There is no ORDER BY, so districts come in whatever order the
        ' database returns them.
        SQL = "SELECT DISTRICT.DISTRICTNAME,DISTRICTNO FROM DISTRICT WHERE DISTRICTNO IN (" & P_TCOM & ")"
        Rs_DistCode = Nothing
        Rs_DistCode = New ADODB.Recordset
        Rs_DistCode.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next

        ' A progress window opens only when letterformat is 0. Otherwise procCount keeps 0, and
        ' that value is still passed to the status and close calls.
        If letterformat = 0 Then
            sscaption = "Ledger HQtr Wise " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
            procCount = pmsSetProcess("Processing!!! Please wait...", sscaption)
        End If
        '------------------------------------------------------------------------------------------------

        Do While Rs_DistCode.EOF = False

            ' A True result ends the report at once. The recordsets and connection are closed and
            ' rows already written stay in the grid, but no totals or user-log entry are written.
            If pmsProcessStatus(procCount, "") = True Then
                SK_ModGlobal.pmsCloseProcess(procCount)
                If RCDT1.State = 1 Then RCDT1.Close()
                If Rs_DistCode.State = 1 Then Rs_DistCode.Close()
                Cn_LedgerDistrict.Close()
                Exit Sub
            End If

            DISTRICTNO = Rs_DistCode.Fields("DISTRICTNO").Value

            ' MOBNO joins the three phone fields with commas. For example, phone1 "111", phone2 ""
            ' and phone3 "333" give "111" + "" + "" + "," + "333" = "111,333". Parties are listed
            ' by name.
            SQL = "select party.*,party.phone1 +iif(len(trim(Party.phone2))=0 ,'', ',')+Party.Phone2 +iif(len(trim(Party.Phone1))=0 and len(trim(Party.Phone2))=0 ,'',',')+ Party.Phone3 as MOBNO from party where partydistrict IN (" & DISTRICTNO & ") order by [pname]"
            Rs_PName = Nothing
            Rs_PName = New ADODB.Recordset
            ' Opening the party query raises its error to the caller instead of skipping it.
            On Error GoTo 0
            Rs_PName.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            ' A district with no parties gets no heading and no total row. Otherwise its name is
            ' written in yellow on its own row.
            If Rs_PName.RecordCount > 0 Then
                myform.MSHFlexGrid1.Row = row1
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(row1, 1, Rs_DistCode.Fields("DISTRICTNAME").Value)
                row1 = row1 + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                Do While Rs_PName.EOF = False

                    D_Total = 0
                    pcode = Rs_PName.Fields("PCODE").Value
                    ' The filter narrows the shared transaction recordset to this party, for
                    ' example "PCODE =17". RecordCount and EOF then refer only to the filtered
                    ' rows, and the cursor starts at the first of them.
                    RCDT1.Filter = "PCODE =" & pcode
                    ' The result seeds the running balance. Zero or more is shown as DR, and a
                    ' negative value as CR with the sign dropped.
                    D_Total = ReturnBalance(pcode, cdt1, constring)
                    ' A party with no transactions and a zero opening balance gets no name,
                    ' opening or closing row, and the inner loop finds nothing for it.
                    If RCDT1.RecordCount > 0 Or D_Total <> 0 Then
                        myform.MSHFlexGrid1.Row = row1
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(row1, 1, Rs_PName.Fields("PNAME").Value)

                        myform.MSHFlexGrid1.set_TextMatrix(row1, 2, Rs_PName.Fields("city").Value)

                        myform.MSHFlexGrid1.set_TextMatrix(row1, 3, Rs_PName.Fields("MOBNO").Value)

                        ' Addr1 joins the address fields that are not null with commas. For
                        ' example, address1 "X", address2 null and address3 "Z" give "X,Z".
                        Addr1 = ""

                        If IsDBNull(Rs_PName.Fields("address1").Value) = False Then
                            If Addr1 = "" Then
                                Addr1 = Rs_PName.Fields("address1").Value
                            Else
                                Addr1 = Addr1 & "," & Rs_PName.Fields("address1").Value
                            End If
                        End If

                        If IsDBNull(Rs_PName.Fields("address2").Value) = False Then
                            If Addr1 = "" Then
                                Addr1 = Rs_PName.Fields("address2").Value
                            Else
                                Addr1 = Addr1 & "," & Rs_PName.Fields("address2").Value
                            End If
                        End If

                        If IsDBNull(Rs_PName.Fields("address3").Value) = False Then
                            If Addr1 = "" Then
                                Addr1 = Rs_PName.Fields("address3").Value
                            Else
                                Addr1 = Addr1 & "," & Rs_PName.Fields("address3").Value
                            End If
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(row1, 4, Addr1)
                        row1 = row1 + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        myform.MSHFlexGrid1.row = row1
                        myform.MSHFlexGrid1.col = 1

                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row1, 1, "OP BALANCE:")

                        ' The opening row tests with >=, so a zero opening shows "0.00 DR".
                        ' Transaction and closing rows test with >, so a zero there shows "0.00
                        ' CR".
                        If D_Total >= 0 Then
                            myform.MSHFlexGrid1.row = row1
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(D_Total, "########0.00") & " DR")
                        ElseIf D_Total < 0 Then
                            myform.MSHFlexGrid1.row = row1
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(D_Total * -1, "########0.00") & " CR")
                        End If
                        row1 = row1 + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If

                    ' Each filtered transaction becomes one row. Column 0 holds the date, 1 the
                    ' description, 5 the document number, 6 the debit, 7 the credit, 8 the running
                    ' balance and 9 the narration.
                    Do While RCDT1.EOF = False
                        myform.MSHFlexGrid1.set_TextMatrix(row1, 0, Format(RCDT1.Fields("SDATE").Value, "dd/MM/yy"))

                        ' For detail lines, the other side of the same voucher number is looked up
                        ' in the table named by PNAME. A CR line shows the DR-side party as "BY
                        ' name amount", and a DR line shows the CR-side party as "TO name
                        ' (amount)". Only the first match is used, and no match leaves the
                        ' description empty.
                        If RCDT1.Fields("TYPE").Value = 5 Then

                            slt123 = RCDT1.Fields("pname").Value

                            ' For example, PNAME "MONEYDETAIL" and SN_NO 12 give "... RIGHT JOIN
                            ' MONEYDETAIL ON MONEYDETAIL.PCODE=PARTY.PCODE WHERE MONEYDETAIL.MNO
                            ' IN('12') and UCASE(acctype)='DR'".
                            SQL = "SELECT PARTY.PNAME FROM PARTY RIGHT JOIN " & slt123 & " ON " & slt123 & ".PCODE=PARTY.PCODE WHERE " & slt123 & ".MNO IN('" & RCDT1.Fields("SN_NO").Value & "') and UCASE(acctype)='DR'"
                            RCDT2 = Nothing
                            RCDT2 = New ADODB.Recordset
                            RCDT2.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
                            If RCDT2.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row1, 1, "BY " & RCDT2.Fields("pname").Value & " " & Format(RCDT1.Fields("CAMT").Value, "#########0.00"))
                            End If
                            If IsNothing(RCDT2) = False Then
                                If RCDT2.State = 1 Then RCDT2.Close()
                                RCDT2 = Nothing
                            End If
                        ElseIf RCDT1.Fields("TYPE").Value = 6 Then
                            slt123 = RCDT1.Fields("pname").Value

                            SQL = "SELECT PARTY.PNAME FROM PARTY RIGHT JOIN " & slt123 & " ON " & slt123 & ".PCODE=PARTY.PCODE WHERE " & slt123 & ".MNO IN('" & RCDT1.Fields("SN_NO").Value & "') and UCASE(acctype)='CR'"
                            RCDT2 = Nothing
                            RCDT2 = New ADODB.Recordset
                            RCDT2.Open(SQL, Cn_LedgerDistrict, ADODB.CursorTypeEnum.adOpenStatic)
                            If RCDT2.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row1, 1, "TO " & RCDT2.Fields("pname").Value & " (" & Format(RCDT1.Fields("DAMT").Value, "#########0.00") & ")")
                            End If
                            If IsNothing(RCDT2) = False Then
                                If RCDT2.State = 1 Then RCDT2.Close()
                                RCDT2 = Nothing
                            End If
                        ElseIf ((RCDT1.Fields("TYPE").Value = 1) Or (RCDT1.Fields("TYPE").Value = 4)) Then
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 1, RCDT1.Fields("pname").Value & " " & Format(RCDT1.Fields("CAMT").Value, "#########0.00"))

                        ElseIf ((RCDT1.Fields("TYPE").Value = 2) Or (RCDT1.Fields("TYPE").Value = 3)) Then
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 1, RCDT1.Fields("pname").Value & " (" & Format(RCDT1.Fields("DAMT").Value, "#########0.00") & ")")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(row1, 5, RCDT1.Fields("sno1").Value)

                        myform.MSHFlexGrid1.set_TextMatrix(row1, 7, Format(RCDT1.Fields("CAMT").Value, "########0.00"))    'credit

                        ' Credits lower the balance and debits raise it. From an opening of 500, a
                        ' credit of 200 gives 300, shown "300.00 DR". A further credit of 400
                        ' gives -100, shown "100.00 CR".
                        D_Total1 = D_Total1 + RCDT1.Fields("CAMT").Value
                        D_Total = D_Total - RCDT1.Fields("CAMT").Value

                        myform.MSHFlexGrid1.set_TextMatrix(row1, 6, Format(RCDT1.Fields("DAMT").Value, "########0.00"))     'debit
                        D_Total2 = D_Total2 + RCDT1.Fields("DAMT").Value
                        D_Total = D_Total + RCDT1.Fields("DAMT").Value

                        If D_Total > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(D_Total, "########0.00") & " DR")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(D_Total * -1, "########0.00") & " CR")
                        End If

                        If IsDBNull(RCDT1.Fields("remarks1").Value) = False Then myform.MSHFlexGrid1.set_TextMatrix(row1, 9, RCDT1.Fields("remarks1").Value)
                        row1 = row1 + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        RCDT1.MoveNext()
                    Loop

                    ' This is the same test as for the opening row, because RecordCount is
                    ' unchanged and an empty party keeps its opening balance. So a party gets a
                    ' closing row exactly when it got a heading. The row shows the credit sum in
                    ' 7, the debit sum in 6 and the final balance in 8.
                    If RCDT1.RecordCount > 0 Or D_Total <> 0 Then

                        myform.MSHFlexGrid1.row = row1
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row1, 1, "CL BALANCE: ")
                        myform.MSHFlexGrid1.row = row1
                        myform.MSHFlexGrid1.col = 6
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row1, 7, Format(D_Total1, "########0.00"))
                        myform.MSHFlexGrid1.row = row1
                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row1, 6, Format(D_Total2, "########0.00"))

                        If D_Total > 0 Then
                            myform.MSHFlexGrid1.row = row1
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(D_Total, "########0.00") & " DR")
                        Else
                            myform.MSHFlexGrid1.row = row1
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(D_Total * -1, "########0.00") & " CR")
                        End If
                        row1 = row1 + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        ' The district balance sums the parties' closing balances. Parties closing
                        ' at 300 DR and 100 CR give G_Total 200, shown "200.00 DR". The party sums
                        ' are then cleared for the next party.
                        G_Total2 = G_Total2 + D_Total2
                        G_Total1 = G_Total1 + D_Total1
                        G_Total = G_Total + D_Total
                        D_Total = 0
                        D_Total2 = 0
                        D_Total1 = 0
                    End If

                    Rs_PName.MoveNext()
                Loop

                ' This total row is written for every district that has parties, even when none of
                ' them produced rows; in that case it shows zeros.
                myform.MSHFlexGrid1.row = row1
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row1, 1, "D TOTAL : ")
                myform.MSHFlexGrid1.row = row1
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row1, 7, Format(G_Total1, "########0.00"))
                myform.MSHFlexGrid1.row = row1
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row1, 6, Format(G_Total2, "########0.00"))
                If G_Total > 0 Then
                    myform.MSHFlexGrid1.row = row1
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(G_Total, "########0.00") & " DR")
                Else
                    myform.MSHFlexGrid1.row = row1
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(G_Total * -1, "########0.00") & " CR")
                End If

                row1 = row1 + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ' District totals are carried into the grand totals and then reset. D_Total is
                ' cleared too, although each party also resets it first.
                GrandTotal2 = GrandTotal2 + G_Total2
                GrandTotal1 = GrandTotal1 + G_Total1
                GrandTotal = GrandTotal + G_Total
                D_Total = 0
                G_Total2 = 0
                G_Total1 = 0
                G_Total = 0
            End If

            ' Each district's party recordset is closed before the next district reuses the
            ' variable.
            If IsNothing(Rs_PName) = False Then
                If Rs_PName.State = 1 Then Rs_PName.Close()
                Rs_PName = Nothing
            End If
            Rs_DistCode.MoveNext()
        Loop

        If IsNothing(Rs_DistCode) = False Then
            If Rs_DistCode.State = 1 Then Rs_DistCode.Close()
            Rs_DistCode = Nothing
        End If

        ' Moving down one row leaves a blank row between the last district total and the grand
        ' total.
        row1 = row1 + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.Row = row1
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(row1, 1, "GRAND TOTAL : ")
        myform.MSHFlexGrid1.Row = row1
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The grand total row puts credits in 7, debits in 6 and the net balance in 8, with the
        ' same DR and CR rule as the district rows.
        myform.MSHFlexGrid1.set_TextMatrix(row1, 7, Format(GrandTotal1, "########0.00"))
        myform.MSHFlexGrid1.Row = row1
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(row1, 6, Format(GrandTotal2, "########0.00"))

        If GrandTotal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(GrandTotal, "########0.00") & " DR")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(row1, 8, Format(GrandTotal * -1, "########0.00") & " CR")
        End If


        myform.MSHFlexGrid1.Row = row1
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        row1 = row1 + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' The progress window closes here when the report finishes normally.
        SK_ModGlobal.pmsCloseProcess(procCount)
        ' The log entry records the form title and the first 200 characters of the heading label.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Cn_LedgerDistrict.Close()
        RCDT1 = Nothing
        RCDT2 = Nothing
        Rs_DistCode = Nothing
        ' A full collection runs after the recordset references are dropped, so the released ADODB
        ' objects can be finalized.
        GC.Collect()
    End Sub


End Class
