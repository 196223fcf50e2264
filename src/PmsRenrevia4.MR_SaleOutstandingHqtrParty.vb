Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds the data for a monthly sale outstanding report by headquarters and party. It takes a
    ''' date range, then reads choices from two SK_FrmCusparty dialogs: invoice type, headquarters,
    ''' bill series and sale types first, then parties. It fills temp1 with one row per outstanding
    ''' document group and temp333 with the distinct document dates. It returns crptdic holding the
    ''' two report dates. Every early exit closes the connection and returns Nothing.
    ''' </summary>
    Public Function MR_SaleOutstandingHqtrParty(ByVal constring As String)

        ' A connection, report query or insert that fails raises to the caller. The dialogs are
        ' read as before, with a failing step skipped, and so is a Null date of a due row.
        On Error GoTo 0
        Dim BtnValue
        Dim lcDt1
        Dim lcDt2
        Dim SDate
        Dim EDate
        Dim partycaps
        Dim partywidths
        Dim partyaligns
        Dim hqcaps
        Dim hqwidths
        Dim hqaligns
        Dim R_RepName
        Dim R_RepTitle
        Dim R_RepCounter
        Dim SaleRepName
        Dim SaleRepTitle
        Dim SaleRepCounter
        Dim GetHqtr
        Dim I
        Dim cityphone
        Dim distno
        Dim invdatestr
        Dim mgross
        Dim mname
        Dim HQR
        Dim dueamt
        Dim creditlimit
        Dim TotalRec
        Dim count
        Dim PCnt
        Dim RptTitle
        Dim RC
        Dim txt
        Dim DStr
        Dim PartyLst
        Dim RepStr
        Dim AccStr
        Dim CLSTR11
        Dim PrtStr3
        Dim CLSTR1
        Dim CLSTR3
        Dim CLSTR2
        Dim CLSTR4
        Dim Rccount
        Dim accs
        Dim PrtStr2
        Dim mRcd
        Dim lpartyname
        Dim str3

        Dim pmsExceptions As New clsPmsErrorLog

        'DB Connection
        Dim pmsDB As New ADODB.Connection
        pmsDB.Open(constring)
        On Error Resume Next

        Dim ReportType As String
        Dim RptQry As String
        Dim mSql As String
        Dim SaleSQL As String
        Dim chkqry As String
        Dim counter1 As Integer
        Dim insertsql As String
        Dim invdate As Date

        'Recordset
        Dim MR_SaleOutstandingHqtrPartyRs As New ADODB.Recordset
        Dim pmsRs2 As New ADODB.Recordset
        Dim pmsRs As New ADODB.Recordset
        Dim hqrs As New ADODB.Recordset

        ' Keep the incoming shared dates cdt1 and cdt2, so the else branch below can put them back
        ' unchanged when they already hold a valid range.
        lcDt1 = cdt1
        lcDt2 = cdt2
        Dim Option2 As Integer
        Dim i1 As Integer
        Dim hqtrlist As String
        Dim parStr As String
        Dim partystr As String
        Dim pcodelist As String
        Dim mAccs As String
        Dim pFlag As String
        Dim PrtStr1 As String
        Dim SeriesStr As String
        Dim RCnt As Integer
        Dim pcRs As ADODB.Recordset

        ' In this branch the company row supplies a fallback range. When either shared date is not
        ' a date, or equals a bare midnight time (an unset Date value), the range becomes the
        ' company's yearfrom to yearto. Sk_CallDateDialog is then called in every case, and a
        ' return of 5 ends the report.
        If BtnValue = False Then
            pcRs = New ADODB.Recordset
            chkqry = "SELECT yearfrom, yearto,prefix From company"
            pcRs.Open(chkqry, pmsDB, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or ((Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM") Then
                ' h_cdt1 is set from yearfrom here as well as cdt1.
                cdt1 = pcRs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = pcRs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = pcRs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = lcDt1
                cdt2 = lcDt2
            End If
            pcRs.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If pmsDB.State = 1 Then pmsDB.Close()
                Exit Function
            End If
        Else
            ' In this branch the date dialog appears only when the current range is unset. The
            ' same return value of 5 stops the report.
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or ((Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If pmsDB.State = 1 Then pmsDB.Close()
                    Exit Function
                End If
            End If
        End If
        ' The backslash-escaped slashes keep a literal '/' whatever the culture's date separator.
        ' The month-first text is placed inside #...# date literals in the Jet/Access SQL below,
        ' so the order must stay MM/dd/yyyy.
        SDate = Format(cdt1, "MM\/dd\/yyyy")
        EDate = Format(cdt2, "MM\/dd\/yyyy")
        lcDt1 = cdt1
        lcDt2 = cdt2

        ' Pipe-separated entries for the first list of the dialog. Rows 1 and 2 of MSHFlexGrid1
        ' are read back below: Option2 1 builds the sale queries and 2 the transfer-out queries.
        ReportType = "|SL|SALE,|CURP|TRANSFEROUT"
        partycaps = "SELECT"
        partywidths = "3000"
        partyaligns = "1"
        ' Feeds the headquarters grid, MSHFlexGrid2. Column 2 (district name) becomes hqtrlist and
        ' column 3 (district number) becomes parStr.
        RptQry = "SELECT district.districtname As Name,district.districtno FROM district Order By districtname"
        hqcaps = "HQtr Name,Code"
        hqwidths = "3000,800"
        hqaligns = "1,1"

        ' Feeds MSHFlexGrid3. Its column 2 (series name) becomes mAccs, the bill-series filter.
        mSql = "Select SeriesName From BillSeries WHERE BillType='SALE' ORDER BY SeriesName"
        R_RepName = "BILL-SERIES"
        R_RepTitle = "3000"
        R_RepCounter = "1"

        ' Feeds MSHFlexGrid4. Its column 3 (the sno value) becomes pFlag, the sale-type filter on
        ' parties.
        SaleSQL = "Select Saletype,sno From Saletype  ORDER BY Saletype"
        SaleRepName = "SALE TYPE,SNO"
        SaleRepTitle = "3000,100"
        SaleRepCounter = "1,1"

        GetHqtr = "Select Invoice Type And HQtr "

        ' Shows the dialog with all four lists. The form stays loaded after this returns, so its
        ' grids and reject box can be read, and it is closed only after all four grids are read.
        Sk_LoadCusparty(ReportType, 1, partycaps, partywidths, partyaligns, 1, pmsDB, 0, "", "", RptQry, 0, hqcaps, hqwidths, hqaligns, 1, pmsDB, mSql, 0, R_RepName, R_RepTitle, R_RepCounter, 1, pmsDB, SaleSQL, 0, SaleRepName, SaleRepTitle, SaleRepCounter, 1, pmsDB, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' A ticked reject box, or any of the first three grids holding only its header row (Rows =
        ' 1), ends the report. MSHFlexGrid4 is not checked. With no sale-type rows, pFlag stays
        ' empty and the party query below drops its sale-type filter.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            If pmsDB.State = 1 Then pmsDB.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If pmsDB.State = 1 Then pmsDB.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                If pmsDB.State = 1 Then pmsDB.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                If pmsDB.State = 1 Then pmsDB.Close()
                Exit Function
            End If
        End If

        pFlag = String.Empty
        ' Column 1 of a row is 1 when ticked. Row 1 ticked alone gives 1 (sale only), and row 2
        ' alone gives 2 (transfer out only). Both ticked or neither gives 3 (both). For example,
        ' texts "1" and "0" give Option2 = 1. Option2 therefore always ends as 1, 2 or 3.
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                Option2 = 3
            Else
                Option2 = 1
            End If
        Else
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                Option2 = 2
            Else
                Option2 = 3
            End If
        End If

        ' hqtrlist is a quoted, trimmed list for SQL string IN clauses, with single quotes
        ' doubled. Names North and Hill's become 'North','Hill''s'. parStr is an unquoted list of
        ' district numbers for the numeric partydistrict IN clause. counter1 counts the ticked
        ' rows.
        hqtrlist = ""
        parStr = ""
        counter1 = 0
        For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 1)) = 1 Then
                If hqtrlist = "" Then
                    hqtrlist = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2))).Replace("'", "''") & "'"
                Else
                    hqtrlist = hqtrlist & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2))).Replace("'", "''") & "'"
                End If
                If parStr = "" Then
                    parStr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                Else
                    parStr = parStr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                End If
                i1 = i1 + 1
                counter1 = counter1 + 1
            End If
        Next
        ' With no headquarters ticked, every row is taken, so an empty selection means all
        ' headquarters.
        If counter1 = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If hqtrlist = "" Then
                    hqtrlist = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2))).Replace("'", "''") & "'"
                Else
                    hqtrlist = hqtrlist & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2))).Replace("'", "''") & "'"
                End If
                If parStr = "" Then
                    parStr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                Else
                    parStr = parStr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                End If
                i1 = i1 + 1
            Next
        End If


        'BILL CAPTION
        mAccs = ""
        ' Only ticked series go into mAccs, and there is no take-all fallback here. If nothing is
        ' ticked, mAccs stays empty, and PrtStr1 and SeriesStr below add no series condition.
        counter1 = 0
        For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 1)) = 1 Then
                If mAccs = "" Then
                    mAccs = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 2))).Replace("'", "''") & "'"
                Else
                    mAccs = mAccs & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 2))).Replace("'", "''") & "'"
                End If
                i1 = i1 + 1
                counter1 = counter1 + 1
            End If
        Next
        ' pFlag is an unquoted, comma-joined list of sale-type numbers. As with headquarters, no
        ' tick means every row is used.
        counter1 = 0
        For I = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(I, 1)) = 1 Then
                If pFlag = "" Then
                    pFlag = LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(I, 3))) & ""
                Else
                    pFlag = pFlag & "," & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(I, 3)))
                End If
                i1 = i1 + 1
                counter1 = counter1 + 1
            End If
        Next
        If counter1 = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If pFlag = "" Then
                    pFlag = LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(I, 3))) & ""
                Else
                    pFlag = pFlag & "," & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(I, 3)))
                End If
                i1 = i1 + 1
                counter1 = counter1 + 1
            Next
        End If

        ' Without a headquarters list, every IN (...) on district names below would be left empty.
        If hqtrlist = "" Then
            MsgBox("NO HQTR FOUND.!! PLEASE DEFINE THE HQTR AND AGAIN TRY THE REPORT.")
            If pmsDB.State = 1 Then pmsDB.Close()
            Exit Function
        End If
        ' The form must be closed here, because the next Sk_LoadCusparty call loads it again with
        ' the party list.
        SK_FrmCusparty.Close()

        'GET PARTIES
        If pFlag = String.Empty Then
            ' Lists parties whose partydistrict is one of the chosen district numbers. With sale
            ' types chosen, partydetail is joined and filtered on saletype. There is no DISTINCT,
            ' so a party with several matching partydetail rows can be listed more than once.
            ReportType = "Select party.pname,party.pcode from party where party.partydistrict in (" & parStr & ") order by party.pname"
        Else
            ReportType = "Select party.pname,party.pcode from party left join partydetail on party.pcode=PartyDetail.pcode where party.partydistrict in (" & parStr & ") and partydetail.saletype in (" & pFlag & ")  order by party.pname"
        End If

        partycaps = "PARTY,PCODE"
        partywidths = "3000,800"
        partyaligns = "1,1"

        GetHqtr = "Select Invoice Type And HQtr "
        ' This call passes only the party list. The other three lists are given empty queries and
        ' Nothing connections.
        Sk_LoadCusparty(ReportType, 0, partycaps, partywidths, partyaligns, 1, pmsDB, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then
            If pmsDB.State = 1 Then pmsDB.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If pmsDB.State = 1 Then pmsDB.Close()
                Exit Function
            End If
        End If

        ' pcodelist, an unquoted list of codes from column 3, feeds the pcode IN filters. partystr
        ' is used below only to test whether any party was gathered. With nothing ticked, every
        ' listed party is taken.
        partystr = ""
        pcodelist = ""
        counter1 = 0
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1)) = 1 Then
                If partystr = "" Then
                    partystr = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2))) & "'"
                Else
                    partystr = partystr & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2))) & "'"
                End If
                If pcodelist = "" Then
                    pcodelist = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    pcodelist = pcodelist & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                i1 = i1 + 1
                counter1 = counter1 + 1
            End If
        Next
        If counter1 = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partystr = "" Then
                    partystr = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2))) & "'"
                Else
                    partystr = partystr & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2))) & "'"
                End If
                If pcodelist = "" Then
                    pcodelist = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    pcodelist = pcodelist & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                i1 = i1 + 1
            Next
        End If
        If partystr = "" Then
            MsgBox("SORRY, NO PARTY FOUND.!!, EXITING")
            If pmsDB.State = 1 Then pmsDB.Close()
            Exit Function
        End If
        SK_FrmCusparty.Close()

        chkqry = "Select yearfrom,yearto from company"
        pmsRs = Nothing
        pmsRs = New ADODB.Recordset
        pmsRs.Open(chkqry, pmsDB, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        cityphone = ""
        distno = 0
        invdatestr = ""
        mgross = 0
        mname = ""
        HQR = ""
        dueamt = 0
        creditlimit = 1000
        ' TotalRec and count start as Nothing, which late-bound addition treats as zero. PCnt is
        ' therefore 1, and the progress window below is opened.
        TotalRec = TotalRec + 1
        count = count + 1
        PCnt = count

        RptTitle = "Monthly Sale Outstanding Party Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        If Val(PCnt) = 1 Then
            ' RC is the handle for the progress window. pmsProcessStatus checks it once the party
            ' query has run, and pmsCloseProcess closes it at the end or on an early stop.
            RC = pmsSetProcess("Please Wait !!! Preparing Report.....", RptTitle)
        End If
        txt = "Gathering Information....."

        PrtStr1 = String.Empty
        ' The series filter applies only where the Sale table is queried. Transfer-out-only runs
        ' (Option2 = 2) never filter on series. It begins with "And" so it can be appended
        ' straight after another condition.
        If Not Option2 = 2 Then
            If mAccs <> "" Then
                PrtStr1 = "And Sale.SeriesName In (" & mAccs & ")"
            End If
        End If

        ' Finds dormant debtors. These are parties with an unpaid, uncancelled sale bill dated
        ' before SDate and no uncancelled sale between SDate and EDate. They must also be in a
        ' chosen headquarters, in pcodelist, and have accounttype 1.
        If Option2 = 1 Then
            RptQry = "select distinct party.pname, sale.pcode from (party left join sale on party.pcode =sale.pcode)inner join district on party.partydistrict=district.districtno where sale.pcode not in (select distinct pcode from sale where invdate Between #" & SDate & "# And #" & EDate & "# And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y')) and sale.invdate < #" & SDate & "# and Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") And Party.pcode in (" & pcodelist & ") " & PrtStr1 & "  And Sale.Gross > Sale.Paid And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') And party.accounttype=1"

        ElseIf Option2 = 2 Then
            ' The same dormant-debtor test on Transferout, which has no cancel flag to check.
            RptQry = "select distinct party.pname, Transferout.pcode from (party left join Transferout on party.pcode =Transferout.pcode)inner join district on party.partydistrict=district.districtno where Transferout.pcode not in (select distinct pcode from Transferout where invdate Between #" & SDate & "# And #" & EDate & "#)and Transferout.invdate < #" & SDate & "# and Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") And Party.pcode in (" & pcodelist & ") And Transferout.Gross > Transferout.Paid and party.accounttype=1 "

        ElseIf Option2 = 3 Then
                ' Combines both dormant-debtor tests with UNION. The outer select returns one
                ' distinct pname/pcode list ordered by party name.
                DStr = "select distinct party.pname, sale.pcode from (party left join sale on party.pcode =sale.pcode)inner join district on party.partydistrict=district.districtno where sale.pcode not in (select distinct pcode from sale where invdate Between #" & SDate & "# And #" & EDate & "# And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y'))and sale.invdate < #" & SDate & "# and Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") And Party.pcode in (" & pcodelist & ") " & PrtStr1 & " And Sale.Gross > Sale.Paid And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') and party.accounttype=1  " & " union " & " select distinct party.pname, Transferout.pcode from (party left join Transferout on party.pcode =Transferout.pcode)inner join district on party.partydistrict=district.districtno where Transferout.pcode not in (select distinct pcode from Transferout where invdate Between #" & SDate & "# And #" & EDate & "#) and Transferout.invdate < #" & SDate & "# and Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") And Party.pcode in (" & pcodelist & ") And Transferout.Gross > Transferout.Paid and party.accounttype=1 "
                RptQry = " Select distinct pname,pcode from (" & DStr & ") order by pname"
        End If

        On Error GoTo 0
        pmsRs2 = Nothing
        pmsRs2 = New ADODB.Recordset
        ' The SQL text in RptQry is always one of the three queries above, because Option2 can
        ' only be 1, 2 or 3.
        pmsRs2.Open(RptQry, pmsDB, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' When pmsProcessStatus returns true for RC, the progress window and the connection are
        ' closed and nothing is written to the temp tables.
        If pmsProcessStatus(RC, "") Then
            Call pmsCloseProcess(RC)
            If pmsDB.State = 1 Then pmsDB.Close()
            Exit Function
        End If

        ' PartyLst is an unquoted, comma-joined list of the dormant debtors' pcodes. It stays
        ' empty when there are none, and the union parts for older documents below are then left
        ' out.
        While pmsRs2.State = 1 AndAlso Not pmsRs2.EOF
            If PartyLst = "" Then
                PartyLst = CStr(pmsRs2.Fields("pcode").Value)
            Else
                PartyLst = PartyLst & "," & CStr(pmsRs2.Fields("pcode").Value)
            End If
            pmsRs2.MoveNext()
        End While

        If pmsRs2.State = 1 Then pmsRs2.Close()

        'OPENING
        RepStr = "SELECT  '' As Area,'' As SeriesName,district.districtno ,district.districtname As [HQR], party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Openingbalance.date AS invdt, Format(Openingbalance.date,'MMM yy') As Invdate,Format(Openingbalance.date,'yy') as myear,iif(Format(Openingbalance.date,'MMM')='Jan',1,iif(Format(Openingbalance.date,'MMM')='Feb',2,iif(Format(Openingbalance.date,'MMM')='Mar',3,iif(Format(Openingbalance.date,'MMM')='Apr',4,iif(Format(Openingbalance.date,'MMM')='May',5,iif(Format(Openingbalance.date,'MMM')='Jun',6,iif(Format(Openingbalance.date,'MMM')='Jul',7,iif(Format(Openingbalance.date,'MMM')='Aug',8,iif(Format(Openingbalance.date,'MMM')='Sep',9,iif(Format(Openingbalance.date,'MMM')='Oct',10,iif(Format(Openingbalance.date,'MMM')='Nov',11,iif(Format(Openingbalance.date,'MMM')='Dec',12)))))))))))) as mmonth, Openingbalance.narration As Remarks, sum(Openingbalance.dramount) As Gross, sum(Openingbalance.paid) As Paid,sum((Openingbalance.dramount)-(Openingbalance.paid)) as Dueamt FROM (Openingbalance INNER JOIN party ON Openingbalance.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' group by district.districtno,district.districtname , party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Openingbalance.date , Openingbalance.narration"

        ' RepStr, just above, takes unpaid 'Distribution' opening balances. AccStr takes unpaid,
        ' uncancelled sale bills dated inside the range. Both are grouped per district, party,
        ' contact fields, date and remarks, and AccStr also per series. Invdate is a 'MMM yy'
        ' label, myear the two-digit year, and mmonth 1 to 12 from the nested iif on the month
        ' abbreviation. For example, gross 5000 and paid 1200 give Dueamt 3800.
        AccStr = "SELECT '' As Area,Sale.SeriesName,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Sale.invdate AS invdt, Format(Sale.Invdate,'MMM yy') As Invdate,Format(Sale.invdate,'yy') as myear,iif(Format(Sale.invdate,'MMM')='Jan',1,iif(Format(Sale.invdate,'MMM')='Feb',2,iif(Format(Sale.invdate,'MMM')='Mar',3,iif(Format(Sale.invdate,'MMM')='Apr',4,iif(Format(Sale.invdate,'MMM')='May',5,iif(Format(Sale.invdate,'MMM')='Jun',6,iif(Format(Sale.invdate,'MMM')='Jul',7,iif(Format(Sale.invdate,'MMM')='Aug',8,iif(Format(Sale.invdate,'MMM')='Sep',9,iif(Format(Sale.invdate,'MMM')='Oct',10,iif(Format(Sale.invdate,'MMM')='Nov',11,iif(Format(Sale.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Sale.remarks As Remarks,sum(Sale.gross) As gross,sum(Sale.Paid) As Paid,sum((Sale.gross)-(Sale.Paid)) as Dueamt FROM sale INNER JOIN (party INNER JOIN district On Party.Partydistrict = district.districtno) ON Sale.Pcode = party.pcode Where Sale.Invdate Between #" & SDate & "# And #" & EDate & "# And Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") " & PrtStr1 & " And Sale.Gross > Sale.Paid And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') group by Sale.SeriesName,district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Sale.Invdate ,Sale.remarks"

        ' The same sale columns, but for unpaid bills dated before SDate, and only for the dormant
        ' debtors in PartyLst.
        CLSTR11 = " SELECT '' As Area,Sale.SeriesName,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3v,Sale.invdate AS invdt, Format(Sale.Invdate,'MMM yy') As Invdate,Format(Sale.invdate,'yy') as myear,iif(Format(Sale.invdate,'MMM')='Jan',1,iif(Format(Sale.invdate,'MMM')='Feb',2,iif(Format(Sale.invdate,'MMM')='Mar',3,iif(Format(Sale.invdate,'MMM')='Apr',4,iif(Format(Sale.invdate,'MMM')='May',5,iif(Format(Sale.invdate,'MMM')='Jun',6,iif(Format(Sale.invdate,'MMM')='Jul',7,iif(Format(Sale.invdate,'MMM')='Aug',8,iif(Format(Sale.invdate,'MMM')='Sep',9,iif(Format(Sale.invdate,'MMM')='Oct',10,iif(Format(Sale.invdate,'MMM')='Nov',11,iif(Format(Sale.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Sale.remarks As Remarks,sum(Sale.gross) As gross,sum(Sale.Paid) As Paid,sum((Sale.gross)-(Sale.Paid)) as Dueamt FROM (party INNER JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN SALE ON party.pcode=Sale.Pcode Where SALE.PCODE IN(" & PartyLst & ") and Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") " & PrtStr1 & " and sale.invdate < #" & SDate & "# And Sale.Gross > Sale.Paid And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') group by Sale.SeriesName,district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Sale.Invdate ,Sale.remarks"

        ' The older-bill part is joined only when PartyLst has codes, since IN () with nothing
        ' inside is not valid SQL.
        If PartyLst <> "" Then
            PrtStr3 = AccStr & " union " & CLSTR11
        Else
            PrtStr3 = AccStr
        End If


        'TRANSFER OUT

        CLSTR1 = "SELECT '' As Area,'' As SeriesName,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Transferout.invdate AS invdt, Format(Transferout.Invdate,'MMM yy') As Invdate,Format(Transferout.invdate,'yy') as myear,iif(Format(Transferout.invdate,'MMM')='Jan',1,iif(Format(Transferout.invdate,'MMM')='Feb',2,iif(Format(Transferout.invdate,'MMM')='Mar',3,iif(Format(Transferout.invdate,'MMM')='Apr',4,iif(Format(Transferout.invdate,'MMM')='May',5,iif(Format(Transferout.invdate,'MMM')='Jun',6,iif(Format(Transferout.invdate,'MMM')='Jul',7,iif(Format(Transferout.invdate,'MMM')='Aug',8,iif(Format(Transferout.invdate,'MMM')='Sep',9,iif(Format(Transferout.invdate,'MMM')='Oct',10,iif(Format(Transferout.invdate,'MMM')='Nov',11,iif(Format(Transferout.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Transferout.remarks As Remarks,sum(Transferout.gross) As gross,sum(Transferout.Paid) As Paid,sum((Transferout.gross)-(Transferout.Paid)) as Dueamt FROM Transferout INNER JOIN (party INNER JOIN district On Party.Partydistrict = district.districtno) ON Transferout.Pcode = party.pcode Where Transferout.Invdate Between #" & SDate & "# And #" & EDate & "# And Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") And Transferout.Gross > Transferout.Paid group by district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2,Party.Phone3 , Transferout.Invdate ,Transferout.remarks "

        ' CLSTR1, just above, takes unpaid transfer-outs inside the range. CLSTR3 takes older
        ' unpaid transfer-outs for the dormant debtors only.
        CLSTR3 = " SELECT '' As Area,'' As SeriesName,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Transferout.invdate AS invdt, Format(Transferout.Invdate,'MMM yy') As Invdate,Format(Transferout.invdate,'yy') as myear,iif(Format(Transferout.invdate,'MMM')='Jan',1,iif(Format(Transferout.invdate,'MMM')='Feb',2,iif(Format(Transferout.invdate,'MMM')='Mar',3,iif(Format(Transferout.invdate,'MMM')='Apr',4,iif(Format(Transferout.invdate,'MMM')='May',5,iif(Format(Transferout.invdate,'MMM')='Jun',6,iif(Format(Transferout.invdate,'MMM')='Jul',7,iif(Format(Transferout.invdate,'MMM')='Aug',8,iif(Format(Transferout.invdate,'MMM')='Sep',9,iif(Format(Transferout.invdate,'MMM')='Oct',10,iif(Format(Transferout.invdate,'MMM')='Nov',11,iif(Format(Transferout.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Transferout.remarks As Remarks,sum(Transferout.gross) As gross,sum(Transferout.Paid) As Paid,sum((Transferout.gross)-(Transferout.Paid)) as Dueamt FROM (party INNER JOIN district On Party.Partydistrict = district.districtno) left join Transferout on party.pcode=Transferout.Pcode Where Transferout.PCODE IN(" & PartyLst & ")  And Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ") and Transferout.invdate < #" & SDate & "# And Transferout.Gross > Transferout.Paid group by district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2,Party.Phone3 , Transferout.Invdate ,Transferout.remarks "

        ' Guarded for the same reason: the older transfer-out part needs a non-empty PartyLst.
        If PartyLst <> "" Then
            CLSTR2 = CLSTR1 & " union " & CLSTR3
        Else
            CLSTR2 = CLSTR1
        End If

        'CREDIT NOTE
        CLSTR4 = "SELECT '' As Area,'' As SeriesName,district.districtno,district.districtname As [HQR],party.pcode,party.pname AS Party, Party.City AS City, Party.Phone1 AS Ph1, Party.Phone2 AS Ph2, Party.Phone3 AS Ph3,JOURNAL.mdate AS invdt, Format(JOURNAL.mdate,'MMM yy') AS Invdate,Format(JOURNAL.mdate,'yy') as myear,iif(Format(JOURNAL.mdate,'MMM')='Jan',1,iif(Format(JOURNAL.mdate,'MMM')='Feb',2,iif(Format(JOURNAL.mdate,'MMM')='Mar',3,iif(Format(JOURNAL.mdate,'MMM')='Apr',4,iif(Format(JOURNAL.mdate,'MMM')='May',5,iif(Format(JOURNAL.mdate,'MMM')='Jun',6,iif(Format(JOURNAL.mdate,'MMM')='Jul',7,iif(Format(JOURNAL.mdate,'MMM')='Aug',8,iif(Format(JOURNAL.mdate,'MMM')='Sep',9,iif(Format(JOURNAL.mdate,'MMM')='Oct',10,iif(Format(JOURNAL.mdate,'MMM')='Nov',11,iif(Format(JOURNAL.mdate,'MMM')='Dec',12)))))))))))) as mmonth, journal.narration AS Remarks, sum(journaldetail.dramount) AS gross, sum(journaldetail.paid) AS Paid,sum((journaldetail.dramount)-(journaldetail.paid)) as Dueamt FROM (((JOURNAL LEFT JOIN journaldetail ON journaldetail.mno=journal.mno) LEFT JOIN party ON journaldetail.Pcode = party.pcode) left join district on district.districtno=party.partydistrict) WHERE journaldetail.dramount >paid AND JOURNAL.MDATE Between #" & SDate & "# And #" & EDate & "# And Ltrim(Rtrim(district.districtname)) In (" & hqtrlist & ")  group by district.districtno,district.districtname ,party.pcode,party.pname , Party.City , Party.Phone1 , Party.Phone2 , Party.Phone3 , JOURNAL.mdate , journal.narration"

        ' With these fixed values, RepStr keeps the opening-balance query. The journal part CLSTR4
        ' (journal lines dated in the range with dramount above paid) is also joined into the
        ' option chosen below.
        Rccount = 1
        accs = 1

        If Val(Rccount) = 0 Then

            RepStr = "SELECT '' As Area,Sale.SeriesName,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Sale.invdate AS invdt, Format(Sale.Invdate,'MMM yy') As Invdate,Format(Sale.invdate,'yy') as myear,iif(Format(Sale.invdate,'MMM')='Jan',1,iif(Format(Sale.invdate,'MMM')='Feb',2,iif(Format(Sale.invdate,'MMM')='Mar',3,iif(Format(Sale.invdate,'MMM')='Apr',4,iif(Format(Sale.invdate,'MMM')='May',5,iif(Format(Sale.invdate,'MMM')='Jun',6,iif(Format(Sale.invdate,'MMM')='Jul',7,iif(Format(Sale.invdate,'MMM')='Aug',8,iif(Format(Sale.invdate,'MMM')='Sep',9,iif(Format(Sale.invdate,'MMM')='Oct',10,iif(Format(Sale.invdate,'MMM')='Nov',11,iif(Format(Sale.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Sale.remarks As Remarks,sum(Sale.gross) As gross,sum(Sale.Paid) As Paid,sum((Sale.gross)-(Sale.Paid)) as Dueamt FROM sale INNER JOIN (party INNER JOIN district On Party.Partydistrict = district.districtno) ON Sale.Pcode = party.pcode Where Sale.Gross = (0) And Sale.Pcode = (0) group by Sale.SeriesName,district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Sale.Invdate ,Sale.remarks"
        End If

        ' Each part yields the same 18 columns in the same order, which UNION needs. The order
        ' runs Area, SeriesName, districtno, HQR, pcode, Party, City, three phones, invdt,
        ' Invdate, myear, mmonth, Remarks, gross, Paid, Dueamt. Option 1 joins the opening, sale
        ' and journal parts. Option 2 swaps the sale part for the transfer-out part. Option 3
        ' joins all four.
        If Option2 = 1 Then
            If accs = 1 Then
                PrtStr2 = "" & RepStr & " UNION " & PrtStr3 & " UNION " & CLSTR4 & " Order By Area,HQR,Party, Invdate"
            Else
                PrtStr2 = "" & RepStr & " UNION " & PrtStr3 & " Order By Area,HQR,Party, Invdate"
            End If

        ElseIf Option2 = 2 Then
            If accs = 1 Then
                PrtStr2 = "" & RepStr & " UNION " & CLSTR2 & " UNION " & CLSTR4 & " Order By Area,HQR,Party, Invdate"
            Else
                PrtStr2 = "" & RepStr & " UNION " & CLSTR2 & " Order By Area,HQR,Party, Invdate"
            End If

        ElseIf Option2 = 3 Then
            If accs = 1 Then
                PrtStr2 = "" & RepStr & " UNION " & PrtStr3 & " UNION " & CLSTR2 & "  UNION " & CLSTR4 & " Order By Area,HQR,Party, Invdate"
            Else
                PrtStr2 = "" & RepStr & " UNION " & PrtStr3 & " UNION " & CLSTR2 & " Order By Area,HQR,Party, Invdate"
            End If
        End If
        pmsRs2 = Nothing
        pmsRs2 = New ADODB.Recordset

        ' Applied to the combined rows, so it reaches every part. SeriesName is '' in the opening,
        ' transfer-out and journal parts. Those rows therefore pass this filter only when no
        ' series is ticked.
        SeriesStr = String.Empty
        If Not Option2 = 2 Then
            If mAccs <> "" Then
                SeriesStr = "And SeriesName In (" & mAccs & ")"
            End If
        End If

        ' Regroups the combined rows on all descriptive columns, summing gross, paid and due into
        ' gross2, paid2 and Dueamt2. It then keeps only the chosen headquarters and parties. The
        ' outer ORDER BY lists each headquarters with the largest dues first, so a due of 3800
        ' comes before 500 within one HQR.
        chkqry = "SELECT * From(SELECT Area ,SeriesName ,districtno ,HQR ,pcode , Party,City ,Ph1 ,Ph2 ,Ph3,invdt ,Invdate , myear,mmonth,Remarks ,sum(gross) as gross2,sum(Paid) as paid2,sum(Dueamt) as Dueamt2 from (" & PrtStr2 & ") where Ltrim(Rtrim(HQR)) In (" & hqtrlist & ") And pcode in (" & pcodelist & ") " & SeriesStr & " group by Area,SeriesName,districtno ,HQR,pcode, Party,City,Ph1,Ph2,Ph3,invdt,Invdate,myear,mmonth,Remarks order by Area,HQR,Party,myear,mmonth) as A Order By HQR,Dueamt2 Desc"

        pmsRs2.Open(chkqry, pmsDB, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' RecordCount gives a usable count here because the recordset is opened with a static
        ' cursor.
        mRcd = pmsRs2.RecordCount
        RCnt = 0

        ' temp1 is cleared first, so it holds only this run's rows when the report reads it.
        pmsDB.Execute("delete from temp1")

        insertsql = ""
        If mRcd > 0 Then
            While Not pmsRs2.EOF
                ' Each text value has its quotes doubled, because it is placed inside a quoted SQL
                ' literal in the insert.
                lpartyname = pmsRs2.Fields("Party").Value.ToString().Replace("'", "''")


                ' City and Ph1 are joined as "City,Ph1" when Ph1 is not Null and not empty, for
                ' example X and 123 give "X,123". A Null City gives empty text, since
                ' DBNull.ToString returns an empty string.
                cityphone = pmsRs2.Fields("City").Value.ToString().Replace("'", "''")
                If Not IsDBNull(pmsRs2.Fields("Ph1").Value) Then
                    If Len(pmsRs2.Fields("Ph1").Value) > 0 Then
                        cityphone = cityphone & "," & pmsRs2.Fields("Ph1").Value.ToString().Replace("'", "''")
                    End If
                End If


                ' Val turns the district number text into a number. Text that does not start with
                ' digits gives 0.
                distno = Val(pmsRs2.Fields("districtno").Value.ToString())

                ' When Invdt is Null, the failing assignment is skipped. invdate then keeps the
                ' previous row's date, or the Date default on the first row.
                On Error Resume Next
                invdate = pmsRs2.Fields("Invdt").Value
                On Error GoTo 0
                invdatestr = pmsRs2.Fields("Invdate").Value.ToString()
                HQR = pmsRs2.Fields("HQR").Value.ToString().Replace("'", "''")
                ' Converting with the invariant culture writes the amount with a '.' decimal
                ' point, which Val reads. Str writes it back with '.' for the SQL, so 3800.5 stays
                ' 3800.5 whatever the current culture.
                dueamt = Val(Convert.ToString(pmsRs2.Fields("Dueamt2").Value, System.Globalization.CultureInfo.InvariantCulture))

                ' Every row stores the chosen series names without quotes. 'A','B' becomes A,B in
                ' dstring4.
                Dim tempacc As String = ""
                If mAccs <> "" Then
                    tempacc = mAccs.Replace("'", "")
                End If
                ' The columns map to party name, city/phone, district number, and the date as
                ' current-culture text. They continue with the 'MMM yy' label, HQR, the due
                ' amount, and the series list.
                insertsql = "insert into temp1(dstring,dstring1,dinteger,ddate1,dstring2,dstring3,ddouble,dstring4) values ('" & lpartyname & "','" & cityphone & "'," & distno & ",'" & invdate & "','" & invdatestr & "','" & HQR & "'," & Str(dueamt) & ",'" & tempacc & "')"


                ' Each row is inserted with its own Execute, with no enclosing transaction. Rows
                ' already written stay if a later insert raises.
                pmsDB.Execute(insertsql)
                str3 = pmsRs2.Fields("Party").Value.ToString
                pmsRs2.MoveNext()

            End While
        End If
        ' The recordset is closed and released before pmsRs2 is recreated for the date list.
        If Not IsNothing(pmsRs2) Then
            If pmsRs2.State = 1 Then pmsRs2.Close()
            pmsRs2 = Nothing
        End If

        ' temp333 is cleared first, like temp1, so it holds only this run's dates.
        pmsDB.Execute("delete from temp333")
        insertsql = ""
        RCnt = 0
        pmsRs2 = Nothing
        pmsRs2 = New ADODB.Recordset
        ' Lists each distinct document date with its year and month from the combined query,
        ' ordered by myear then mmonth. Unlike the temp1 query, this one is not limited to the
        ' chosen parties or series.
        chkqry = "Select distinct invdt,myear,mmonth from(SELECT Area ,SeriesName ,districtno  ,HQR ,pcode , Party,City ,Ph1 ,Ph2 ,Ph3,invdt ,Invdate , myear,mmonth,Remarks ,sum(gross) as gross2,sum(Paid) as paid2,sum(Dueamt) as Dueamt2 from (" & PrtStr2 & ") group by Area,SeriesName,districtno ,HQR,pcode, Party,City,Ph1,Ph2,Ph3,invdt,Invdate,myear,mmonth,Remarks order by Area,HQR,Party,myear,mmonth) order by myear,mmonth"


        pmsRs2.Open(chkqry, pmsDB, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        mRcd = pmsRs2.RecordCount
        While pmsRs2.State = 1 AndAlso Not pmsRs2.EOF
            ' HQR is reused here to hold the date, which is converted to text for the dstring
            ' column.
            HQR = pmsRs2.Fields("Invdt").Value
            insertsql = "insert into temp333(dstring) values ('" & HQR & "')"

            pmsDB.Execute(insertsql)
            pmsRs2.MoveNext()
        End While

        ' Closes the progress window opened with RC before the connection is closed.
        Call pmsCloseProcess(RC)

        If pmsDB.State = 1 Then pmsDB.Close()

        ' crptdic is shared and refilled on every call. Key "1" holds the start date and key "2"
        ' the end date that the caller uses for the report.
        crptdic.Clear()
        crptdic.Add("1", cdt1)
        crptdic.Add("2", cdt2)
        Return crptdic

    End Function

End Class
