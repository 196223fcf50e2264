' Builds a monthly outstanding-dues report by headquarters and party. It settles a date range,
' lets the user pick invoice types, headquarters and parties in the SK_FrmCusparty picker, then
' runs a Jet SQL union of opening balances, sale dues and transfer-out dues. Summed rows from that
' union go into temp1, and the union's distinct invoice dates go into temp333. Both tables are
' cleared first, so a report reading them sees only this run. Picker choices move forward only as
' comma lists spliced into later SQL text, so each query depends on the lists built before it. The
' range travels through the class fields cdt1 and cdt2 and comes back in crptdic.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns crptdic only after a full run. Every path that stops early closes db1 and returns
    ''' Nothing: a date dialog result of 5, a ticked reject box, a header-only grid, a stop from the
    ''' progress window, or a headquarters or party message.
    ''' </summary>
    Function MR_SaleOutstandingHqtrParty_G030821(ByVal constring As String) As Object
        ' A connection, report query or insert that fails raises to the caller, so no date
        ' dictionary is returned after it. The dialogs are read as before, with a failing step
        ' skipped, and so is a Null date of a due row.
        On Error GoTo 0
        Dim dtfrom As Object
        Dim dtto As Object
        Dim dateflage As Object
        Dim sdate1 As Object
        Dim Sdate As Object
        Dim colname As Object
        Dim colwidth As Object
        Dim colflag As Object
        Dim colname2 As Object
        Dim colwidth2 As Object
        Dim colflag2 As Object
        Dim headertext As Object
        Dim colname3 As Object
        Dim colwidth3 As Object
        Dim colflag3 As Object
        Dim i As Object
        Dim ptyphone As Object
        Dim distno As Object
        Dim invmonth As Object
        Dim totalamt As Object
        Dim narration As Object
        Dim hqrname As Object
        Dim dueamt As Object
        Dim maxlen As Object
        Dim pmsCounter As Object
        Dim rst_flag As Object
        Dim prgflg As Object
        Dim msg As Object
        Dim processno As Object
        Dim msg1 As Object
        Dim partypcode As Object
        Dim Opensql As Object
        Dim salesql As Object
        Dim salesql2 As Object
        Dim saleunion As Object
        Dim transql As Object
        Dim transql2 As Object
        Dim tranunion As Object
        Dim journalsql As Object
        Dim opnflag As Object
        Dim jnlflag As Object
        Dim unionsql As Object
        Dim reccount As Object
        Dim partyname As Object
        Dim lastparty As Object
        Dim ErrorLog As New clsPmsErrorLog
        Dim db1 As New ADODB.Connection
        db1.Open(constring)
        On Error Resume Next
        Dim record As String
        Dim strString As String
        Dim MainWhere As String
        Dim str As String
        Dim items As Integer
        Dim Recsql As String
        Dim invdt As Date
        Dim MRecord As New ADODB.Recordset
        Dim Mrecord2 As New ADODB.Recordset
        Dim MrecordCus As New ADODB.Recordset
        Dim MrecordSale As New ADODB.Recordset
        ' cdt1 and cdt2 are class fields. They start from dtfrom and dtto, are checked and
        ' possibly replaced below, and are then used for the SQL bounds and returned in crptdic.
        cdt1 = dtfrom
        cdt2 = dtto
        Dim invtype As Integer
        Dim counter As Integer
        Dim varhoparty As String
        Dim varsparty As String
        Dim varhoparty1 As String
        Dim varsparty1 As String
        Dim recid As Integer
        ' With the flag false, the company's year bounds serve as the fallback range and the date
        ' dialog always opens. Otherwise the dialog opens only when either bound is not a usable
        ' date.
        If dateflage = False Then
            Dim ryscompany As ADODB.Recordset
            ryscompany = New ADODB.Recordset
            str = "SELECT yearfrom, yearto,prefix From company"
            ryscompany.Open(str, db1, CursorTypeEnum.adOpenStatic)
            ' A bound counts as unset when it is not a date or reads as bare midnight. In that
            ' case both bounds come from the company row, and h_cdt1 also keeps the year start.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = ryscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = ryscompany.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = ryscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = dtfrom
                cdt2 = dtto
            End If
            ryscompany.Close()
            ' A dialog result of 5 ends the report. The connection is closed here because the
            ' early exit skips the closing code at the end.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                db1.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    db1.Close()
                    Exit Function
                End If
            End If
        End If
        ' The backslash-escaped slashes keep '/' literal whatever the locale's date separator is.
        ' This gives the month-first text that Jet reads between # signs, so day and month never
        ' swap on a day-first system.
        sdate1 = Format(cdt1, "MM\/dd\/yyyy")
        Sdate = Format(cdt2, "MM\/dd\/yyyy")
        ' dtfrom and dtto are locals, so only cdt1 and cdt2 carry the final range out of this
        ' function.
        dtfrom = cdt1
        dtto = cdt2

        ' First picker. The record string supplies the two invoice-type rows read back from grid
        ' 1, and strString supplies the headquarters list read back from grid 2. Each comes with
        ' its own column names, widths and flags.
        record = "|SL|SALE,|CURP|TRANSFEROUT"
        colname = "SELECT"
        colwidth = "3000"
        colflag = "1"
        strString = "SELECT district.districtname As Name,district.districtno FROM district Order By districtname"
        colname2 = "HQtr Name,Code"
        colwidth2 = "3000,800"
        colflag2 = "1,1"
        headertext = "Select Invoice Type And HQtr "
        Sk_LoadCusparty(record, 1, colname, colwidth, colflag, 1, db1, 0, "", "", strString, 0, colname2, colwidth2, colflag2, 1, db1, MainWhere, 0, colname3, colwidth3, colflag3, 1, db1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A ticked reject box skips all the work. Control falls to the closing code at the end,
        ' which shuts the connection and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then
        Else
            ' A grid holding only its header row offers nothing to choose, so the report stops.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                db1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                db1.Close()
                Exit Function
            End If
            ' Column 1 holds the tick as 1. Ticking only SALE gives invtype 1 and only TRANSFEROUT
            ' gives 2. Ticking both or neither gives 3, which reads both tables.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    invtype = 3
                Else
                    invtype = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    invtype = 2
                Else
                    invtype = 3
                End If
            End If
            ' Ticked headquarters are gathered into two lists. varhoparty holds each trimmed name
            ' quoted, with inner apostrophes doubled, for the district-name IN clauses. varsparty
            ' joins the bare codes for the party picker. For example, rows ' North ' code 3 and
            ' Hill's code 7 give 'North','Hill''s' and 3,7.
            varhoparty = ""
            varsparty = ""
            items = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If varhoparty = "" Then
                        varhoparty = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2))), "'", "''") & "'"
                    Else
                        varhoparty = varhoparty & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2))), "'", "''") & "'"
                    End If
                    If varsparty = "" Then
                        varsparty = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        varsparty = varsparty & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    counter = counter + 1
                    items = items + 1
                End If
            Next
            ' When no row is ticked, every listed headquarters is taken, so an empty selection
            ' means all of them.
            If items = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If varhoparty = "" Then
                        varhoparty = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2))), "'", "''") & "'"
                    Else
                        varhoparty = varhoparty & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2))), "'", "''") & "'"
                    End If
                    If varsparty = "" Then
                        varsparty = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        varsparty = varsparty & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    counter = counter + 1
                Next
            End If
            ' The message path shows its text and then falls through to the closing code at the
            ' end.
            If varhoparty = "" Then
                MsgBox("NO HQTR FOUND.!! PLEASE DEFINE THE HQTR AND AGAIN TRY THE REPORT.", MsgBoxStyle.OkOnly)
            Else
                SK_FrmCusparty.Close()
                ' Second picker. It offers the parties whose district code is in varsparty. Grid 1
                ' of the re-shown form then holds these parties, with the tick in column 1, the
                ' name in column 2 and the code in column 3.
                record = "Select party.pname,party.pcode from party where party.partydistrict in (" & varsparty & ") order by party.pname"
                colname = "PARTY,PCODE"
                colwidth = "3000,800"
                colflag = "1,1"
                headertext = "Select Invoice Type And HQtr "
                Sk_LoadCusparty(record, 0, colname, colwidth, colflag, 1, db1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
                ' Unlike the first picker, a reject or a header-only grid here closes the
                ' connection and leaves at once.
                If SK_FrmCusparty.cbCheckReject.Checked Then
                    db1.Close()
                    Exit Function
                End If
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    db1.Close()
                    Exit Function
                End If
                ' varhoparty1 collects quoted party names but is consulted only to see whether any
                ' party was taken. varsparty1 is the comma list of party codes that filters the
                ' report queries.
                varhoparty1 = ""
                varsparty1 = ""
                items = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                        If varhoparty1 = "" Then
                            varhoparty1 = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2))) & "'"
                        Else
                            varhoparty1 = varhoparty1 & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2))) & "'"
                        End If
                        If varsparty1 = "" Then
                            varsparty1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        Else
                            varsparty1 = varsparty1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        End If
                        counter = counter + 1
                        items = items + 1
                    End If
                Next
                ' As with headquarters, ticking no party takes every party listed.
                If items = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If varhoparty1 = "" Then
                            varhoparty1 = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2))) & "'"
                        Else
                            varhoparty1 = varhoparty1 & ",'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2))) & "'"
                        End If
                        If varsparty1 = "" Then
                            varsparty1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        Else
                            varsparty1 = varsparty1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        End If
                        counter = counter + 1
                    Next
                End If
                If varhoparty1 = "" Then
                    MsgBox("SORRY, NO PARTY FOUND.!!, EXITING", MsgBoxStyle.OkOnly)
                Else
                    SK_FrmCusparty.Close()
                    On Error GoTo 0
                    str = "Select yearfrom,yearto from company"
                    Mrecord2 = Nothing
                    Mrecord2 = New ADODB.Recordset
                    Mrecord2.Open(str, db1, CursorTypeEnum.adOpenStatic)
                    ptyphone = ""
                    distno = 0
                    invmonth = ""
                    totalamt = 0
                    narration = ""
                    hqrname = ""
                    dueamt = 0
                    maxlen = 1000
                    ' rst_flag has no value on entry to this function, so adding 1 makes it 1 and
                    ' the progress window always opens. processno identifies that window to the
                    ' later status and close calls.
                    pmsCounter = pmsCounter + 1
                    rst_flag = rst_flag + 1
                    prgflg = rst_flag
                    ' The title shows the range day-first for reading, while the SQL below uses
                    ' the month-first sdate1 and Sdate.
                    msg = "Monthly Sale Outstanding Party Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(prgflg) = 1 Then
                        processno = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
                    End If
                    msg1 = "Gathering Information....."
                    ' Finds parties whose dues come only from before the range. Each has an
                    ' invoice of the chosen kind before the start with gross above paid, no
                    ' invoice of that kind inside the range, account type 1, and belongs to the
                    ' chosen headquarters and parties. invtype 3 unions the sale and transfer-out
                    ' versions.
                    If invtype = 1 Then
                        strString = "select distinct party.pname, sale.pcode from (party left join sale on party.pcode =sale.pcode)inner join district on party.partydistrict=district.districtno where sale.pcode not in (select distinct pcode from sale where invdate Between #" & sdate1 & "# And #" & Sdate & "#) and sale.invdate < #" & sdate1 & "# and Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") And Party.pcode in (" & varsparty1 & ")  And Sale.Gross > Sale.Paid And party.accounttype=1"
                    Else
                        If invtype = 2 Then
                            strString = "select distinct party.pname, Transferout.pcode from (party left join Transferout on party.pcode =Transferout.pcode)inner join district on party.partydistrict=district.districtno where Transferout.pcode not in (select distinct pcode from Transferout where invdate Between #" & sdate1 & "# And #" & Sdate & "#)and Transferout.invdate < #" & sdate1 & "# and Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") And Party.pcode in (" & varsparty1 & ") And Transferout.Gross > Transferout.Paid and party.accounttype=1 "
                        Else
                            If invtype = 3 Then
                                strString = "select distinct party.pname, sale.pcode from (party left join sale on party.pcode =sale.pcode)inner join district on party.partydistrict=district.districtno where sale.pcode not in (select distinct pcode from sale where invdate Between #" & sdate1 & "# And #" & Sdate & "#)and sale.invdate < #" & sdate1 & "# and Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") And Party.pcode in (" & varsparty1 & ") And Sale.Gross > Sale.Paid and party.accounttype=1  " & " union " & " select distinct party.pname, Transferout.pcode from (party left join Transferout on party.pcode =Transferout.pcode)inner join district on party.partydistrict=district.districtno where Transferout.pcode not in (select distinct pcode from Transferout where invdate Between #" & sdate1 & "# And #" & Sdate & "#) and Transferout.invdate < #" & sdate1 & "# and Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") And Party.pcode in (" & varsparty1 & ") And Transferout.Gross > Transferout.Paid and party.accounttype=1 "
                            End If
                        End If
                    End If
                    MRecord = Nothing
                    MRecord = New ADODB.Recordset
                    MRecord.Open(strString, db1, CursorTypeEnum.adOpenStatic)
                    ' A true status from the progress window stops the report here, with the
                    ' connection closed.
                    If pmsProcessStatus(processno, "") Then
                        db1.Close()
                        Exit Function
                    End If
                    ' partypcode starts empty, so the first code goes in without a leading comma.
                    ' Codes are joined unquoted, so codes 12 and 40 give 12,40 for the IN lists
                    ' below.
                    While MRecord.State = 1 AndAlso Not MRecord.EOF
                        If partypcode = "" Then
                            partypcode = CStr(MRecord.Fields("pcode").Value)
                        Else
                            partypcode = partypcode & "," & CStr(MRecord.Fields("pcode").Value)
                        End If
                        MRecord.MoveNext()
                    End While
                    If MRecord.State = 1 Then
                        MRecord.Close()
                    End If
                    ' Opening-balance part: one row per party, date and narration for
                    ' Distribution-type balances not fully paid. Every part of the union returns
                    ' the same columns in the same order, including the blank Area, because UNION
                    ' matches columns by position. mmonth turns the short month name into 1 to 12
                    ' (Mar gives 3), and myear is the two-digit year. Sorting by myear then mmonth
                    ' is therefore in time order, where the Invdate text would sort
                    ' alphabetically.
                    Opensql = "SELECT  '' As Area,district.districtno ,district.districtname As [HQR], party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Openingbalance.date AS invdt, Format(Openingbalance.date,'MMM yy') As Invdate,Format(Openingbalance.date,'yy') as myear,iif(Format(Openingbalance.date,'MMM')='Jan',1,iif(Format(Openingbalance.date,'MMM')='Feb',2,iif(Format(Openingbalance.date,'MMM')='Mar',3,iif(Format(Openingbalance.date,'MMM')='Apr',4,iif(Format(Openingbalance.date,'MMM')='May',5,iif(Format(Openingbalance.date,'MMM')='Jun',6,iif(Format(Openingbalance.date,'MMM')='Jul',7,iif(Format(Openingbalance.date,'MMM')='Aug',8,iif(Format(Openingbalance.date,'MMM')='Sep',9,iif(Format(Openingbalance.date,'MMM')='Oct',10,iif(Format(Openingbalance.date,'MMM')='Nov',11,iif(Format(Openingbalance.date,'MMM')='Dec',12)))))))))))) as mmonth, Openingbalance.narration As Remarks, sum(Openingbalance.dramount) As Gross, sum(Openingbalance.paid) As Paid,sum((Openingbalance.dramount)-(Openingbalance.paid)) as Dueamt FROM (Openingbalance INNER JOIN party ON Openingbalance.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0)) And Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' group by district.districtno,district.districtname , party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Openingbalance.date , Openingbalance.narration"
                    ' In-range part: unpaid sale invoices dated between the two bounds, filtered
                    ' by headquarters only.
                    salesql = "SELECT '' As Area,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Sale.invdate AS invdt, Format(Sale.Invdate,'MMM yy') As Invdate,Format(Sale.invdate,'yy') as myear,iif(Format(Sale.invdate,'MMM')='Jan',1,iif(Format(Sale.invdate,'MMM')='Feb',2,iif(Format(Sale.invdate,'MMM')='Mar',3,iif(Format(Sale.invdate,'MMM')='Apr',4,iif(Format(Sale.invdate,'MMM')='May',5,iif(Format(Sale.invdate,'MMM')='Jun',6,iif(Format(Sale.invdate,'MMM')='Jul',7,iif(Format(Sale.invdate,'MMM')='Aug',8,iif(Format(Sale.invdate,'MMM')='Sep',9,iif(Format(Sale.invdate,'MMM')='Oct',10,iif(Format(Sale.invdate,'MMM')='Nov',11,iif(Format(Sale.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Sale.remarks As Remarks,sum(Sale.gross) As gross,sum(Sale.Paid) As Paid,sum((Sale.gross)-(Sale.Paid)) as Dueamt FROM sale INNER JOIN (party INNER JOIN district On Party.Partydistrict = district.districtno) ON Sale.Pcode = party.pcode Where Sale.Invdate Between #" & sdate1 & "# And #" & Sdate & "# And Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") And Sale.Gross > Sale.Paid group by district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Sale.Invdate ,Sale.remarks"
                    ' Older part: unpaid sale invoices dated before the start, limited to the
                    ' parties gathered in partypcode.
                    salesql2 = " SELECT '' As Area,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3v,Sale.invdate AS invdt, Format(Sale.Invdate,'MMM yy') As Invdate,Format(Sale.invdate,'yy') as myear,iif(Format(Sale.invdate,'MMM')='Jan',1,iif(Format(Sale.invdate,'MMM')='Feb',2,iif(Format(Sale.invdate,'MMM')='Mar',3,iif(Format(Sale.invdate,'MMM')='Apr',4,iif(Format(Sale.invdate,'MMM')='May',5,iif(Format(Sale.invdate,'MMM')='Jun',6,iif(Format(Sale.invdate,'MMM')='Jul',7,iif(Format(Sale.invdate,'MMM')='Aug',8,iif(Format(Sale.invdate,'MMM')='Sep',9,iif(Format(Sale.invdate,'MMM')='Oct',10,iif(Format(Sale.invdate,'MMM')='Nov',11,iif(Format(Sale.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Sale.remarks As Remarks,sum(Sale.gross) As gross,sum(Sale.Paid) As Paid,sum((Sale.gross)-(Sale.Paid)) as Dueamt FROM (party INNER JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN SALE ON party.pcode=Sale.Pcode Where SALE.PCODE IN(" & partypcode & ") and Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") and sale.invdate < #" & sdate1 & "# And Sale.Gross > Sale.Paid  group by district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Sale.Invdate ,Sale.remarks"
                    ' The older part joins only when partypcode has codes, because an empty IN ()
                    ' list would not be valid SQL.
                    If partypcode <> "" Then
                        saleunion = salesql & " union " & salesql2
                    Else
                        saleunion = salesql
                    End If
                    ' Transfer-out counterpart of the in-range sale part, with the same columns
                    ' and the same headquarters filter.
                    transql = "SELECT '' As Area,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Transferout.invdate AS invdt, Format(Transferout.Invdate,'MMM yy') As Invdate,Format(Transferout.invdate,'yy') as myear,iif(Format(Transferout.invdate,'MMM')='Jan',1,iif(Format(Transferout.invdate,'MMM')='Feb',2,iif(Format(Transferout.invdate,'MMM')='Mar',3,iif(Format(Transferout.invdate,'MMM')='Apr',4,iif(Format(Transferout.invdate,'MMM')='May',5,iif(Format(Transferout.invdate,'MMM')='Jun',6,iif(Format(Transferout.invdate,'MMM')='Jul',7,iif(Format(Transferout.invdate,'MMM')='Aug',8,iif(Format(Transferout.invdate,'MMM')='Sep',9,iif(Format(Transferout.invdate,'MMM')='Oct',10,iif(Format(Transferout.invdate,'MMM')='Nov',11,iif(Format(Transferout.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Transferout.remarks As Remarks,sum(Transferout.gross) As gross,sum(Transferout.Paid) As Paid,sum((Transferout.gross)-(Transferout.Paid)) as Dueamt FROM Transferout INNER JOIN (party INNER JOIN district On Party.Partydistrict = district.districtno) ON Transferout.Pcode = party.pcode Where Transferout.Invdate Between #" & sdate1 & "# And #" & Sdate & "# And Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") And Transferout.Gross > Transferout.Paid group by district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2,Party.Phone3 , Transferout.Invdate ,Transferout.remarks "
                    ' Transfer-out counterpart of the older sale part, again limited to
                    ' partypcode.
                    transql2 = " SELECT '' As Area,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Transferout.invdate AS invdt, Format(Transferout.Invdate,'MMM yy') As Invdate,Format(Transferout.invdate,'yy') as myear,iif(Format(Transferout.invdate,'MMM')='Jan',1,iif(Format(Transferout.invdate,'MMM')='Feb',2,iif(Format(Transferout.invdate,'MMM')='Mar',3,iif(Format(Transferout.invdate,'MMM')='Apr',4,iif(Format(Transferout.invdate,'MMM')='May',5,iif(Format(Transferout.invdate,'MMM')='Jun',6,iif(Format(Transferout.invdate,'MMM')='Jul',7,iif(Format(Transferout.invdate,'MMM')='Aug',8,iif(Format(Transferout.invdate,'MMM')='Sep',9,iif(Format(Transferout.invdate,'MMM')='Oct',10,iif(Format(Transferout.invdate,'MMM')='Nov',11,iif(Format(Transferout.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Transferout.remarks As Remarks,sum(Transferout.gross) As gross,sum(Transferout.Paid) As Paid,sum((Transferout.gross)-(Transferout.Paid)) as Dueamt FROM (party INNER JOIN district On Party.Partydistrict = district.districtno) left join Transferout on party.pcode=Transferout.Pcode Where Transferout.PCODE IN(" & partypcode & ")  And Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ") and Transferout.invdate < #" & sdate1 & "# And Transferout.Gross > Transferout.Paid group by district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2,Party.Phone3 , Transferout.Invdate ,Transferout.remarks "
                    ' Same rule as for sales: the older half is added only when partypcode is not
                    ' empty.
                    If partypcode <> "" Then
                        tranunion = transql & " union " & transql2
                    Else
                        tranunion = transql
                    End If
                    ' Journal part: journal detail debits above paid inside the range, reaching
                    ' party and district through left joins.
                    journalsql = "SELECT '' As Area,district.districtno,district.districtname As [HQR],party.pcode,party.pname AS Party, Party.City AS City, Party.Phone1 AS Ph1, Party.Phone2 AS Ph2, Party.Phone3 AS Ph3,JOURNAL.mdate AS invdt, Format(JOURNAL.mdate,'MMM yy') AS Invdate,Format(JOURNAL.mdate,'yy') as myear,iif(Format(JOURNAL.mdate,'MMM')='Jan',1,iif(Format(JOURNAL.mdate,'MMM')='Feb',2,iif(Format(JOURNAL.mdatee,'MMM')='Mar',3,iif(Format(JOURNAL.mdate,'MMM')='Apr',4,iif(Format(JOURNAL.mdate,'MMM')='May',5,iif(Format(JOURNAL.mdate,'MMM')='Jun',6,iif(Format(JOURNAL.mdate,'MMM')='Jul',7,iif(Format(JOURNAL.mdate,'MMM')='Aug',8,iif(Format(JOURNAL.mdate,'MMM')='Sep',9,iif(Format(JOURNAL.mdate,'MMM')='Oct',10,iif(Format(JOURNAL.mdate,'MMM')='Nov',11,iif(Format(JOURNAL.mdate,'MMM')='Dec',12)))))))))))) as mmonth, journal.narration AS Remarks, sum(journaldetail.dramount) AS gross, sum(journaldetail.paid) AS Paid,sum((journaldetail.dramount)-(journaldetail.paid)) as Dueamt FROM (((JOURNAL LEFT JOIN journaldetail ON journaldetail.mno=journal.mno) LEFT JOIN party ON journaldetail.Pcode = party.pcode) left join district on district.districtno=party.partydistrict) WHERE journaldetail.dramount >paid AND JOURNAL.MDATE Between #" & sdate1 & "# And #" & Sdate & "# And Ltrim(Rtrim(district.districtname)) In (" & varhoparty & ")  group by district.districtno,district.districtname ,party.pcode,party.pname , Party.City , Party.Phone1 , Party.Phone2 , Party.Phone3 , JOURNAL.mdate , journal.narration"
                    ' These flags choose which parts enter the union. As set, the opening-balance
                    ' part is kept and the journal part is left out. With opnflag at 0, the
                    ' opening part would be replaced by a sale select filtered on zero gross and
                    ' party code 0, which keeps the union's column layout.
                    opnflag = 1
                    jnlflag = 0
                    If Val(opnflag) = 0 Then
                        Opensql = "SELECT '' As Area,district.districtno ,district.districtname As [HQR],party.pcode,party.pname As Party,Party.City As City,Party.Phone1 As Ph1,Party.Phone2 As Ph2,Party.Phone3 As Ph3,Sale.invdate AS invdt, Format(Sale.Invdate,'MMM yy') As Invdate,Format(Sale.invdate,'yy') as myear,iif(Format(Sale.invdate,'MMM')='Jan',1,iif(Format(Sale.invdate,'MMM')='Feb',2,iif(Format(Sale.invdate,'MMM')='Mar',3,iif(Format(Sale.invdate,'MMM')='Apr',4,iif(Format(Sale.invdate,'MMM')='May',5,iif(Format(Sale.invdate,'MMM')='Jun',6,iif(Format(Sale.invdate,'MMM')='Jul',7,iif(Format(Sale.invdate,'MMM')='Aug',8,iif(Format(Sale.invdate,'MMM')='Sep',9,iif(Format(Sale.invdate,'MMM')='Oct',10,iif(Format(Sale.invdate,'MMM')='Nov',11,iif(Format(Sale.invdate,'MMM')='Dec',12)))))))))))) as mmonth,Sale.remarks As Remarks,sum(Sale.gross) As gross,sum(Sale.Paid) As Paid,sum((Sale.gross)-(Sale.Paid)) as Dueamt FROM sale INNER JOIN (party INNER JOIN district On Party.Partydistrict = district.districtno) ON Sale.Pcode = party.pcode Where Sale.Gross = (0) And Sale.Pcode = (0) group by district.districtno,district.districtname ,party.pcode,party.pname ,Party.City ,Party.Phone1 ,Party.Phone2 ,Party.Phone3 , Sale.Invdate ,Sale.remarks"
                    End If
                    ' invtype picks the dues sources: 1 is sales, 2 is transfer-outs, 3 is both.
                    ' UNION without ALL also drops rows that are exact duplicates across parts.
                    If invtype = 1 Then
                        If jnlflag = 1 Then
                            unionsql = "" & Opensql & " UNION " & saleunion & " UNION " & journalsql & " Order By Area,HQR,Party, Invdate"
                        Else
                            unionsql = "" & Opensql & " UNION " & saleunion & " Order By Area,HQR,Party, Invdate"
                        End If
                    Else
                        If invtype = 2 Then
                            If jnlflag = 1 Then
                                unionsql = "" & Opensql & " UNION " & tranunion & " UNION " & journalsql & " Order By Area,HQR,Party, Invdate"
                            Else
                                unionsql = "" & Opensql & " UNION " & tranunion & " Order By Area,HQR,Party, Invdate"
                            End If
                        Else
                            If invtype = 3 Then
                                If jnlflag = 1 Then
                                    unionsql = "" & Opensql & " UNION " & saleunion & " UNION " & tranunion & "  UNION " & journalsql & " Order By Area,HQR,Party, Invdate"
                                Else
                                    unionsql = "" & Opensql & " UNION " & saleunion & " UNION " & tranunion & " Order By Area,HQR,Party, Invdate"
                                End If
                            End If
                        End If
                    End If
                    MRecord = Nothing
                    MRecord = New ADODB.Recordset
                    ' The outer query sums gross, paid and due per party, date and remark across
                    ' all parts. It then applies the party-code filter, which the opening and
                    ' in-range parts do not apply themselves. Area is always blank, so the order
                    ' is headquarters, then party, then year and month.
                    str = "SELECT Area ,districtno ,HQR ,pcode , Party,City ,Ph1 ,Ph2 ,Ph3,invdt ,Invdate , myear,mmonth,Remarks ,sum(gross) as gross2,sum(Paid) as paid2,sum(Dueamt) as Dueamt2 from (" & unionsql & ") where Ltrim(Rtrim(HQR)) In (" & varhoparty & ") And pcode in (" & varsparty1 & ") group by Area,districtno ,HQR,pcode, Party,City,Ph1,Ph2,Ph3,invdt,Invdate,myear,mmonth,Remarks order by Area,HQR,Party,myear,mmonth "
                    MRecord.Open(str, db1, CursorTypeEnum.adOpenStatic)
                    ' With a static cursor, RecordCount gives the real row count, so a zero count
                    ' skips the insert loop.
                    reccount = MRecord.RecordCount
                    recid = 0
                    ' temp1 is emptied before filling so the report holds only this run's rows.
                    db1.Execute("delete from temp1")
                    Recsql = ""
                    If reccount > 0 Then
                        While Not MRecord.EOF
                            partyname = MRecord.Fields("Party").Value.ToString()
                            ptyphone = MRecord.Fields("Ph1").Value.ToString()
                            ' A Null value prints as empty text, and Val turns that into 0 for the
                            ' district number.
                            distno = Val(MRecord.Fields("districtno").Value.ToString())
                            On Error Resume Next
                            ' A Null or bad date makes CDate fail. The error is skipped, so invdt
                            ' keeps the previous row's date, or the default Date on the first row,
                            ' for this insert.
                            invdt = CDate(MRecord.Fields("Invdt").Value)
                            On Error GoTo 0
                            invmonth = MRecord.Fields("Invdate").Value.ToString()
                            hqrname = MRecord.Fields("HQR").Value.ToString()
                            ' The due amount is printed with invariant culture so its decimal
                            ' point is '.', which Val reads in any locale. VB.Str writes it back
                            ' with '.', so 1234.5 reaches the SQL as 1234.5.
                            dueamt = Val(Convert.ToString(MRecord.Fields("Dueamt2").Value, System.Globalization.CultureInfo.InvariantCulture))
                            ' Column mapping in temp1: party name to dstring, phone 1 to dstring1,
                            ' district number to dinteger, invoice date as text to ddate1, month
                            ' label to dstring2, headquarters to dstring3, due to ddouble. Text
                            ' values have their apostrophes doubled.
                            Recsql = "insert into temp1(dstring,dstring1,dinteger,ddate1,dstring2,dstring3,ddouble) values ('" & Replace(partyname, "'", "''") & "','" & Replace(ptyphone, "'", "''") & "'," & distno & ",'" & invdt & "','" & Replace(invmonth, "'", "''") & "','" & Replace(hqrname, "'", "''") & "'," & VB.Str(dueamt) & ")"
                            db1.Execute(Recsql)
                            lastparty = MRecord.Fields("Party").Value.ToString()
                            MRecord.MoveNext()
                        End While
                    End If
                    If Not IsNothing(MRecord) Then
                        If MRecord.State = 1 Then
                            MRecord.Close()
                        End If
                        MRecord = Nothing
                    End If
                    ' temp333 is emptied and then refilled with the report's invoice dates.
                    db1.Execute("delete from temp333")
                    Recsql = ""
                    recid = 0
                    MRecord = Nothing
                    MRecord = New ADODB.Recordset
                    ' Distinct invoice dates of the whole union, without the outer headquarters
                    ' and party-code filter, ordered by year and then month.
                    str = "Select distinct invdt,myear,mmonth from(SELECT Area ,districtno  ,HQR ,pcode , Party,City ,Ph1 ,Ph2 ,Ph3,invdt ,Invdate , myear,mmonth,Remarks ,sum(gross) as gross2,sum(Paid) as paid2,sum(Dueamt) as Dueamt2 from (" & unionsql & ") group by Area,districtno ,HQR,pcode, Party,City,Ph1,Ph2,Ph3,invdt,Invdate,myear,mmonth,Remarks order by Area,HQR,Party,myear,mmonth) order by myear,mmonth"
                    MRecord.Open(str, db1, CursorTypeEnum.adOpenStatic)
                    reccount = MRecord.RecordCount
                    While MRecord.State = 1 AndAlso Not MRecord.EOF
                        ' hqrname is reused here to hold the date, which is written into
                        ' temp333.dstring as text.
                        hqrname = MRecord.Fields("Invdt").Value
                        Recsql = "insert into temp333(dstring) values ('" & hqrname & "')"
                        db1.Execute(Recsql)
                        MRecord.MoveNext()
                    End While
                    ' The progress window is closed before the connection, ending the process
                    ' opened above.
                    pmsCloseProcess(processno)
                    If db1.State = 1 Then
                        db1.Close()
                    End If
                    ' crptdic is cleared on each run and holds the start bound under "1" and the
                    ' end bound under "2". It is the value the function returns.
                    crptdic.Clear()
                    crptdic.Add("1", cdt1)
                    crptdic.Add("2", cdt2)
                    Return crptdic
                End If
            End If
        End If
        ' Reached after the reject box in the first picker or the headquarters or party message.
        ' It closes the connection if still open, and the function returns Nothing.
        If db1.State = 1 Then db1.Close()
    End Function
End Class
