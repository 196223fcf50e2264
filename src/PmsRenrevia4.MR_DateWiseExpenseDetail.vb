' Builds a date-wise, bill-wise expense listing in the temp1 table and returns the report's
' formula values. It takes a date range, then lets the user pick voucher types on the shared
' selection form. It reads credit entries for parties of account types 2, 10 and 11 from mjournal,
' journal or both, and for each bill it looks up the payment vouchers adjusted against it. Each
' bill gives one temp1 row per payment, or a single row when it has at most one payment, carrying
' a running balance. The steps run in a fixed order: open the connection, settle the dates, choose
' types, query, fill temp1, then close everything and fill crptdic.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4
	
	Public Function MR_DateWiseExpenseDetail(ByVal constring As String) As Object
		
		' A connection that cannot open raises to the caller. After it, any statement that raises
		' an error is skipped and execution carries on with the next one. That includes field
		' reads on an empty recordset.
		On Error GoTo 0
		
		Dim sstr As String
		Dim rate As Double
		Dim pamt As Double
		Dim prate As Double
		Dim salecustomer As String
		Dim salecode As String
		Dim addsname As String
		Dim TextMatrix As String
		Dim recdate As Object
		Dim fchallanno As Double
		Dim daterange As String
		Dim jj As Double
		Dim description11 As String
		
		
        Dim objPmsErrorLog As clsPmsErrorLog = New clsPmsErrorLog
        Dim dbName As New ADODB.Connection
        dbName.Open(constring)
        On Error Resume Next

        Dim companyname As String
		Dim companyadd1 As String
		Dim companyadd2 As String
		Dim companycity As String
		Dim revision As String
		Dim Companytin As String
		Dim Companyest As String
		Dim companyserviceno As String
		Dim companyimageurl As String
		Dim Compheadcontact As String
		Dim COMPFAXNO As String
		Dim REMARKS1 As String
		Dim REMARKS12 As String
		
		Dim selectstr As Object
		Dim newstr As String
		Dim allstr As Object
		Dim sstr1 As Object
		Dim bb3 As Double
		Dim rectobill As Double
		Dim allbillto As String
		Dim allbillcode As Double
		
		Dim rs5 As New ADODB.Recordset
		Dim rs6 As New ADODB.Recordset
		Dim rs7 As New ADODB.Recordset
		Dim rs8 As New ADODB.Recordset
		Dim rs9 As New ADODB.Recordset
		
		Dim dd As String
		
		Dim targetstr As String
		Dim j As Double
		Dim aa3 As Double
		Dim aa1 As Double
		Dim aa2 As Double
		Dim daysbalance As Double
		
		Dim classification As String
		Dim TRate As Double
		Dim totalamount1 As Object
		Dim ForMonth As Double
		Dim tempstr As String
		Dim i As Integer
		Dim bb1 As Double
		Dim assign As String
		Dim mainassign As String
		Dim addsno As Double
		Dim areastr As String
		Dim daypmonth_Renamed As Object
		Dim flag As Object
		Dim pType As Object
		Dim forcampcode As Object
		Dim agentcode As String
		Dim rsh As ADODB.Recordset
		Dim amt1 As Object
		Dim amt2 As Object
		Dim plcode As Object
		Dim rs1 As ADODB.Recordset
		Dim saless() As Double
		Dim rsc As ADODB.Recordset
		Dim billnoup As String
		Dim billnosum As Double
		Dim shortcut2 As String
		
		Dim invdt1 As Date
		Dim rs3 As ADODB.Recordset
		Dim rs4 As ADODB.Recordset
		Dim shortcut As String
		Dim addsearch As String
		Dim banquey As String
		Dim Citya As String
		Dim Cityb As String
		Dim Citya1 As String
		Dim Cityb1 As String
		Dim rs2 As ADODB.Recordset
		Dim p As Double
		Dim magentcode As String
		Dim tempad As String
		Dim rateinpercent As String
		Dim remamount As Double
		Dim remperc As Double
		Dim totalamount As Object
		Dim returnamt As Object
		Dim returnqty As Object
		Dim sales As Double
		Dim j1 As Double
		Dim total As Double
		Dim daysql1 As String
		Dim targetsql As String
		Dim sumtarget As String
		Dim sumtarget1 As String
		Dim sumtarget2 As String
		Dim sumtarget3 As String
		Dim sumtarget4 As String
		Dim sumtarget5 As String
		Dim sumtarget6 As String
		Dim sumtarget7 As String
		Dim sumtarget8 As String
		Dim sumtarget9 As String
		Dim sumtarget10 As String
		Dim sumtarget11 As String
		Dim sumtarget12 As String
		
		Dim daysql As Object
		Dim amtsql As String
		Dim totalsqlstr As String
		Dim totalstr As String
		
		Dim sumstr1 As String
		Dim sumstr2 As String
		Dim sumstr3 As String

        Dim bagentcode As String
		Dim monthto1 As String
		Dim monthto As String
		
		Dim daterange1 As String
		
		
		
		' variables for  Progress Bar
		Dim ctlProgFrm As Object
		Dim rsCount As String
		Dim msg As Object
		Dim gatherMsg As Object
		Dim mrow As Object
		Dim cntRow As Object
		Dim icnt As Object
		Dim cnt As Object
		Dim counter As Object
		Dim Cntr As Object
		Dim Cntr1 As Object
		
		Dim narration As Object
		Dim rsrecd As ADODB.Recordset
		Dim rs10 As ADODB.Recordset
		
		
		Dim fromdate1 As Object
		Dim todate1 As Object
		Dim tdate As Object
		
		Dim daypmonth As Object
		Dim areaname As String

        Dim rs11 As ADODB.Recordset
        Dim rs12 As ADODB.Recordset
        Dim rs13 As ADODB.Recordset
        Dim rs14 As ADODB.Recordset
        Dim rs15 As ADODB.Recordset

        ' cdt1 and cdt2 are not declared in this method, so the range they hold lives beyond this
        ' call and is overwritten here.
        cdt1 = CDate(fromdate1)
        cdt2 = CDate(todate1)


        Dim voucherbankname As String
		Dim voucherbankcode As Double
		
		Dim partyname As Object
        Dim partycode As Object
		Dim rccvdate As Object
		Dim purno As Object
		Dim purno1 As Object
		Dim cramount As Object
		Dim dramount As Object
		Dim cramount1 As Object
		Dim dramount1 As Object
		Dim partydate As Date?
		Dim particularsname As Object
		Dim particularsgstgentype As String
		Dim particularsgstgen As Object

        Dim mop As Object
		Dim mopno As Object
		Dim discount As String
		
		Dim invdate As String
		
		Dim balance As Object
		Dim recdbase As Object
		Dim balrec As Object
		Dim bal As Object
		Dim lastrecdt As Date?
		Dim drop1 As Double
		Dim typestr As String
		Dim typestr1 As String
		Dim lastrecdt1 As Date
        Dim bbname As String
		Dim sbname As String
        Dim type1 As Object
        Dim BillNo As String
		Dim bdate As Date
		Dim mmonth As String
		Dim myear As String
		Dim newmon As Integer
		Dim fbdate As Date
		Dim sortbdate As Date
		Dim sortpdate As Date
		
		Dim bcr As Object
		Dim prevdocno As String
		Dim strdrcr As String
		Dim newparty As Object
		Dim prevparty As Object
		Dim crdr As String
		Dim trantype As String
		Dim pcnt As Object
		Dim rcnt As Object
		Dim bcramount As Object

        Dim rscount2 As Object
		Dim tdate1 As String
		Dim tdate2 As String
		Dim ssum As Object

		' When flag is False, the range falls back to the company financial year if either date is
		' missing or holds only a midnight time, which is how an unset Date prints. Either way,
		' the date dialog still runs afterwards.
		If flag = False Then
			rs1 = New ADODB.Recordset
			sstr = "SELECT yearfrom, yearto,prefix From company"
			rs1.Open(sstr, dbName, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
				cdt1 = rs1.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs1.Fields("yearto").Value
				cdt1.AddDays(1)
				h_cdt1 = rs1.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = CDate(fromdate1)
				cdt2 = CDate(todate1)
			End If
			rs1.Close()
			' When the date dialog returns 5, the connection is closed and the function ends
			' without returning crptdic.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				dbName.Close()
				Exit Function
			End If
		Else
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					dbName.Close()
					Exit Function
				End If
			End If
		End If

		Dim fromdate As Object
		Dim todate As Object
		
		' The MM/dd/yyyy text is placed between # marks in the Access SQL below, which reads such
		' date literals month-first whatever the machine's culture.
		fromdate = Format(cdt1, "MM/dd/yyyy")
		todate = Format(cdt2, "MM/dd/yyyy")

        fromdate1 = CDate(cdt1)
        todate1 = CDate(cdt2)

        Dim vtype As String
        Dim nRec As Integer
        vtype = ""
        ' The distinct mjournal types are joined into a comma list for the selection form, and
        ' "Journal" is always added as the last entry so plain journal entries can be chosen as
        ' well.
        typestr = "SELECT distinct mjournal.Type from mjournal where mjournal.mdate "
        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(typestr, dbName, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs5.RecordCount > 0 Then
            Do While Not rs5.EOF
                If vtype = "" Then
                    vtype = rs5.Fields("Type").Value.ToString
                Else
                    vtype = vtype & "," & rs5.Fields("Type").Value.ToString
                End If
                rs5.MoveNext()
            Loop
        End If
        If vtype <> "" Then
            typestr = vtype & ",Journal"
        Else
            typestr = "Journal"
        End If

        Dim colCaption As Object
        Dim colWidth As Object
        Dim colNo As Object
        Dim cusFilter As String
        Dim selCaption As Object
        Dim selWidth As Object
        Dim selCol As Object
        Dim frmTitle As Object
        colCaption = "Type:"
        colWidth = "3000"
        colNo = "1"
        cusFilter = "|SL|All, Dues Only"
        selCaption = "Select:"
        selWidth = "1800"
        selCol = "1"
        frmTitle = "Select Voucher Type "
        ' The only meaningful inputs are the type list, the column caption, width and number, and
        ' the connection. The user's choices are read back afterwards from SK_FrmCusparty before
        ' that form is closed.
        Sk_LoadCusparty(typestr, 1, colCaption, colWidth, colNo, 1, dbName, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked reject box means the user cancelled, so the connection is released and nothing
        ' is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            rs5.Close()
            dbName.Close()
            Exit Function
        End If
        
		'NEW PARTY CODE CHECK
		Dim newPartStr As Object
		Dim newPartStr1 As Object
		Dim newactype1 As Object
		Dim newactype2 As Object
		Dim newtype2 As Object
		Dim intRes As Integer
		Dim partySelectedRow1 As Object
		Dim activeRow1 As Object
		Dim chkstr As Object
		newPartStr = ""
		newPartStr1 = ""
		partySelectedRow1 = 0
		newactype1 = 0
		newactype2 = 0
		intRes = 0
		' Grid row 0 is the header. Rows 1 to Rows-2 are the mjournal types, and the last row is
		' read on its own because it drives newactype1, the switch for the journal query. Column 1
		' holds 1 for a ticked row, and column 2 holds the type text, which is quoted and has its
		' quotes doubled for the IN list.
		partySelectedRow1 = Val(SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
		If partySelectedRow1 > 1 Then
			For activeRow1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 2
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(activeRow1, 1) = 1 Then
					newactype2 = 1
					If newPartStr = "" Then
						newPartStr = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(activeRow1, 2))), "'", "''") & "'"
					Else
						newPartStr = newPartStr & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(activeRow1, 2))), "'", "''") & "'"
					End If
					bcr = bcr + 1
					intRes = intRes + 1
				End If
			Next activeRow1
			' When no type row is ticked and the last row is also unticked, every type is taken
			' and both queries are enabled. Example: three types plus the last row, none ticked,
			' gives Rows = 5, so rows 1 to 3 all enter newPartStr and the report becomes a union
			' of both sources.
			If intRes = 0 Then
				For activeRow1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 2
					If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid1.Rows - 1), 1) = 0 Then
						If newPartStr = "" Then
							newPartStr = "'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(activeRow1, 2))), "'", "''") & "'"
						Else
							newPartStr = newPartStr & ",'" & Replace(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(activeRow1, 2))), "'", "''") & "'"
						End If
						bcr = bcr + 1
					End If
				Next activeRow1
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid1.Rows - 1), 1) = 0 Then
					newactype2 = 1
					newactype1 = 1
				End If
			End If
		End If
		' A ticked last row enables the journal query on its own. If no other row is ticked,
		' newPartStr stays empty and only journal bills are read.
		If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Val(SK_FrmCusparty.MSHFlexGrid1.Rows - 1), 1) = 1 Then
			newactype1 = 1
		End If

        nRec = 0

        SK_FrmCusparty.Close()

        cramount1 = ""
        partycode = 0
        recdate = ""
        particularsname = 0
        type1 = ""
        purno = ""
        purno1 = 0

        sstr = "Select yearfrom,yearto from company"
        rs7 = Nothing
        rs7 = New ADODB.Recordset
        rs7.Open(sstr, dbName, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        cnt = 1000
        counter = counter + 1
        Cntr = Cntr + 1
        Cntr1 = Cntr
        ' The progress window opens only when Cntr1 equals 1. The later status check and close
        ' calls receive whatever ctlProgFrm holds.
        msg = "Date Wise Bill Wise Expense Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If Val(Cntr1) = 1 Then
            ctlProgFrm = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
        End If
        gatherMsg = "Gathering Information....."

        ' Credit lines per party, bill and date from mjournal, tagged type1 '1'. The nested iif
        ' turns the three-letter month into 1–12, and the type filter uses the quoted list built
        ' from the grid. sstr1 below is the same query over journal, tagged '2', with no type
        ' filter.
        selectstr = "Select '1' as type1, party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate as invdt,mjournal.narration" & " ,Format(mjournaldetail.mdate,'MMM yy') as invdate,Format(mjournaldetail.mdate,' yy') as myear" & ",iif(Format(mjournaldetail.mdate,'MMM')='Jan',1,iif(Format(mjournaldetail.mdate,'MMM')='Feb',2,iif(Format(mjournaldetail.mdate,'MMM')='Mar',3" & ",iif(Format(mjournaldetail.mdate,'MMM')='Apr',4,iif(Format(mjournaldetail.mdate,'MMM')='May',5,iif(Format(mjournaldetail.mdate,'MMM')='Jun',6" & ",iif(Format(mjournaldetail.mdate,'MMM')='Jul',7,iif(Format(mjournaldetail.mdate,'MMM')='Aug',8,iif(Format(mjournaldetail.mdate,'MMM')='Sep',9" & ",iif(Format(mjournaldetail.mdate,'MMM')='Oct',10,iif(Format(mjournaldetail.mdate,'MMM')='Nov',11,iif(Format(mjournaldetail.mdate,'MMM')='Dec',12))))))))))))" & " as mmonth,sum(mjournaldetail.cramount) as pamt from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode" & " where mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & newPartStr & ") and mjournaldetail.mdate between #" & fromdate & "# and #" & todate & "# group by party.pcode,party.pname,mjournaldetail.mno,mjournal.narration,mjournaldetail.mdate"
        sstr1 = "Select '2' as type1, party.pcode,party.pname,journaldetail.mno,journaldetail.mdate as invdt,journal.narration" & " ,Format(journaldetail.mdate,'MMM yy') as invdate,Format(journaldetail.mdate,' yy') as myear" & ",iif(Format(journaldetail.mdate,'MMM')='Jan',1,iif(Format(journaldetail.mdate,'MMM')='Feb',2,iif(Format(journaldetail.mdate,'MMM')='Mar',3" & ",iif(Format(journaldetail.mdate,'MMM')='Apr',4,iif(Format(journaldetail.mdate,'MMM')='May',5,iif(Format(journaldetail.mdate,'MMM')='Jun',6" & ",iif(Format(journaldetail.mdate,'MMM')='Jul',7,iif(Format(journaldetail.mdate,'MMM')='Aug',8,iif(Format(journaldetail.mdate,'MMM')='Sep',9" & ",iif(Format(journaldetail.mdate,'MMM')='Oct',10,iif(Format(journaldetail.mdate,'MMM')='Nov',11,iif(Format(journaldetail.mdate,'MMM')='Dec',12))))))))))))" & " as mmonth,sum(journaldetail.cramount) as pamt from (journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode" & " where journaldetail.acctype='CR' and party.accounttype in (2,10,11) " & " and journaldetail.mdate between #" & fromdate & "# and #" & todate & "# group by party.pcode,party.pname,journaldetail.mno,journal.narration,journaldetail.mdate"
        ' Both switches give a union of the two sources. Otherwise only the source whose switch is
        ' set is used.
        If newactype1 = 1 And newactype2 = 1 Then
            allstr = selectstr & " union all " & sstr1 & " order by invdt,type1,mno"
        ElseIf newactype2 = 1 Then
            allstr = selectstr & " order by mjournaldetail.mdate,mjournaldetail.mno" 'Ref-09/09/2023
        ElseIf newactype1 = 1 Then
            allstr = sstr1 & " order by journaldetail.mdate,journaldetail.mno" 'Ref-09/09/2023
        End If
        ' The outer query sums pamt into cramt once more per bill. This merges lines that share
        ' party, bill, date and narration, and it orders the result by date, then source, then
        ' bill number.
        sstr = "Select pcode,pname as party,type1,mno,invdt,narration,invdate" & ",myear,mmonth,sum(pamt) as cramt from (" & allstr & ") group by pcode,pname,type1,mno,invdt,narration,invdate,myear,mmonth order by invdt,type1,mno" 'Ref-10/07/2024
        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(sstr, dbName, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        rscount2 = rs5.RecordCount

        ' A True result from the progress check stops the report: the open recordsets and the
        ' connection are closed and nothing is returned.
        If pmsProcessStatus(ctlProgFrm, "") = True Then
            rs5.Close()
            rs7.Close()
            dbName.Close()
            Exit Function
        End If

        partydate = Nothing
        lastrecdt = Nothing
        newmon = 0

        ' temp1 is emptied before filling, so rows from an earlier run never mix into this report.
        dbName.Execute("delete from temp1")

        newstr = ""
        newparty = ""
        prevparty = ""


        If (rscount2 > 0) Then
            Do While Not rs5.EOF

                ' Payments for the current bill are debit voucher lines that were adjusted against
                ' it. The adjustvalue row must be type 4, point to an MJournal or Journal entry
                ' with this bill's mno, and fall within the same dates and party. The outer query
                ' in sstr then sums them per voucher date and payment mode/number.
                daysql = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,voucher.mop,voucher.mopno" & ",Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear" & ",iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3" & ",iif(Format(voucherdetail.mdate,'MMM')='Apr',4,iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6" & ",iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8,iif(Format(voucherdetail.mdate,'MMM')='Sep',9" & ",iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12))))))))))))" & " as mmonth,sum(adjustvalue.amount) as pamt" & " from ((((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)" & "left join adjustvalue on voucher.mno=adjustvalue.fromno)" & "left join mjournal on adjustvalue.tono=mjournal.mno)" & "left join journal on adjustvalue.tono=journal.mno) left join party on voucherdetail.pcode=party.pcode" & " where voucherdetail.acctype='Dr' and adjustvalue.type=4 and (totype='MJournal' or totype='Journal')" & " AND adjustvalue.tono='" & Replace(rs5.Fields("mno").Value.ToString, "'", "''") & "' and voucherdetail.mdate  between #" & fromdate & "# and #" & todate & "# and party.pcode =" & rs5.Fields("pcode").Value.ToString & " group by party.pcode,party.pname,voucherdetail.mdate,voucher.mop,voucher.mopno order by party.pname"


                sstr = "Select pcode,pname,invdt,mop,mopno,invdate,myear,mmonth,sum(pamt) as dramt from (" & daysql & ") group by pcode,pname,invdt,mop,mopno,invdate,myear,mmonth order by pname,myear,mmonth" 'Ref-10/07/2024
                rs6 = Nothing
                rs6 = New ADODB.Recordset
                rs6.Open(sstr, dbName, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                Dim inv1 As Object
                Dim bal1 As Object

                balance = 0

                ' More than one payment gives one temp1 row per payment. Otherwise the else branch
                ' writes a single row that carries the only payment, or none.
                If rs6.RecordCount > 1 Then
                    balance = 0
                    ' Clearing prevparty for each bill makes the first payment row always carry
                    ' the bill's party, credit and number.
                    prevparty = ""
                    While Not rs6.EOF
                        ' The month comes from the bill's Invdate, not from the payment date, so
                        ' every payment row of one bill gets the same tag. Example: "Apr 24" gives
                        ' newmon 4 and type1 "Paid4".
                        If UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "JAN" Then
                            newmon = 1
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "FEB" Then
                            newmon = 2
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "MAR" Then
                            newmon = 3
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "APR" Then
                            newmon = 4
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "MAY" Then
                            newmon = 5
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "JUN" Then
                            newmon = 6
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "JUL" Then
                            newmon = 7
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "AUG" Then
                            newmon = 8
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "SEP" Then
                            newmon = 9
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "OCT" Then
                            newmon = 10
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "NOV" Then
                            newmon = 11
                        ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "DEC" Then
                            newmon = 12
                        End If
                        newparty = rs5.Fields("Party").Value.ToString
                        ' Within one bill, only the first row shows the party name, credit amount
                        ' and bill number. Repeat rows carry blanks and a zero credit, so the
                        ' report counts the bill's credit once. prevparty is updated only in this
                        ' many-payments branch.
                        If newparty <> prevparty Then
                            partyname = rs5.Fields("Party").Value.ToString
                            cramount1 = rs5.Fields("cramt").Value.ToString()
                            ' Journal-sourced bills (type1 2) get a "JRL-" prefix on their number,
                            ' so they stay apart from mjournal bills with the same mno. The
                            ' payment lookup still uses the bare mno.
                            If rs5.Fields("type1").Value = 2 Then
                                partycode = "JRL-" & rs5.Fields("mno").Value.ToString
                            Else
                                partycode = rs5.Fields("mno").Value.ToString
                            End If
                        Else
                            partyname = ""
                            cramount1 = 0
                            partycode = ""
                        End If
                        prevparty = rs5.Fields("Party").Value.ToString
                        partydate = rs5.Fields("Invdt").Value.ToString
                        recdate = rs5.Fields("Invdate").Value.ToString
                        ' Only the first 255 characters of the narration are kept for the temp1
                        ' text column.
                        particularsname = Mid(rs5.Fields("narration").Value.ToString, 1, 255)
                        type1 = "Paid" & Val(newmon)
                        If rs6.State = 1 Then
                            If rs6.RecordCount > 0 Then
                                dramount = Val(rs6.Fields("dramt").Value.ToString)
                            Else
                                dramount = 0
                            End If
                        Else
                            dramount = 0
                        End If
                        If Not IsNothing(rs6.Fields("Invdt").Value) = True Then
                            lastrecdt = rs6.Fields("Invdt").Value
                        Else
                            lastrecdt = Nothing
                        End If
                        If rs6.State = 1 Then
                            If rs6.RecordCount > 0 Then
                                mop = rs6.Fields("mop").Value.ToString
                                mopno = rs6.Fields("mopno").Value.ToString
                            End If
                        End If
                        ' The balance starts at the bill's credit less the first payment, and each
                        ' later payment is taken off it. Example: credit 1000 with payments 300
                        ' and 200 gives balances 700 and then 500.
                        If balance = 0 Then
                            balance = cramount1 - dramount
                        Else
                            balance = balance - dramount
                        End If

                        ' Numbers are written with "." as the decimal mark, so a culture that
                        ' prints 1234,5 still produces a valid SQL literal of 1234.5. Dates go in
                        ' quoted or as NULL. The columns take, in order: party, bill date, payment
                        ' date, month label, Paid tag, credit, paid amount, bill number,
                        ' narration, payment mode, mode number and balance.
                        newstr = "insert into temp1(dstring,ddate1,ddate2,dstring1,dstring2,ddouble,ddouble1,dstring3,dstring4,dstring5,dstring6,pdouble1) values ('" & Replace(partyname, "'", "''") & "'," & IIf(partydate Is Nothing, "NULL", "'" & partydate & "'") & "," & IIf(lastrecdt Is Nothing, "NULL", "'" & lastrecdt & "'") & ",'" & Replace(recdate, "'", "''") & "','" & type1 & "'," & Replace(CStr(cramount1), Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".") & "," & dramount & ",'" & Replace(partycode, "'", "''") & "','" & Replace(particularsname, "'", "''") & "','" & Replace(mop, "'", "''") & "','" & Replace(mopno, "'", "''") & "'," & Replace(CStr(balance), Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".") & ")"
                        dbName.Execute(newstr)

                        rs6.MoveNext()
                    End While
                Else
                    ' Since balance is reset here, the check below always passes. The single row's
                    ' balance is therefore the credit less the one payment, or the full credit
                    ' when no payment was found.
                    balance = 0
                    If UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "JAN" Then
                        newmon = 1
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "FEB" Then
                        newmon = 2
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "MAR" Then
                        newmon = 3
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "APR" Then
                        newmon = 4
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "MAY" Then
                        newmon = 5
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "JUN" Then
                        newmon = 6
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "JUL" Then
                        newmon = 7
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "AUG" Then
                        newmon = 8
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "SEP" Then
                        newmon = 9
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "OCT" Then
                        newmon = 10
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "NOV" Then
                        newmon = 11
                    ElseIf UCase(LTrim(RTrim(Mid(rs5.Fields("Invdate").Value.ToString, 1, 3)))) = "DEC" Then
                        newmon = 12
                    End If
                    partyname = rs5.Fields("Party").Value.ToString
                    cramount1 = rs5.Fields("cramt").Value.ToString()
                    If rs5.Fields("type1").Value = 2 Then
                        partycode = "JRL-" & rs5.Fields("mno").Value.ToString
                    Else
                        partycode = rs5.Fields("mno").Value.ToString
                    End If


                    partydate = rs5.Fields("Invdt").Value.ToString
                    recdate = rs5.Fields("Invdate").Value.ToString
                    particularsname = Mid(rs5.Fields("narration").Value.ToString, 1, 255)
                    type1 = "Paid" & Val(newmon)
                    If rs6.State = 1 Then
                        If rs6.RecordCount > 0 Then
                            dramount = Val(rs6.Fields("dramt").Value.ToString)
                        Else
                            dramount = 0
                        End If
                    Else
                        dramount = 0
                    End If
                    ' The RecordCount test comes first, so an unpaid bill gets a NULL payment date
                    ' instead of reading a field from an empty recordset.
                    If rs6.RecordCount > 0 AndAlso Not IsNothing(rs6.Fields("Invdt").Value) = True Then
                        lastrecdt = rs6.Fields("Invdt").Value
                    Else
                        lastrecdt = Nothing
                    End If
                    If rs6.State = 1 Then
                        If rs6.RecordCount > 0 Then
                            mop = rs6.Fields("mop").Value.ToString
                            mopno = rs6.Fields("mopno").Value.ToString
                        Else
                            mop = ""
                            mopno = ""
                        End If
                    End If
                    If balance = 0 Then
                        balance = cramount1 - dramount
                    End If
                    newstr = "insert into temp1(dstring,ddate1,ddate2,dstring1,dstring2,ddouble,ddouble1,dstring3,dstring4,dstring5,dstring6,pdouble1) values ('" & Replace(partyname, "'", "''") & "'," & IIf(partydate Is Nothing, "NULL", "'" & partydate & "'") & "," & IIf(lastrecdt Is Nothing, "NULL", "'" & lastrecdt & "'") & ",'" & Replace(recdate, "'", "''") & "','" & type1 & "'," & Replace(CStr(cramount1), Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".") & "," & dramount & ",'" & Replace(partycode, "'", "''") & "','" & Replace(particularsname, "'", "''") & "','" & Replace(mop, "'", "''") & "','" & Replace(mopno, "'", "''") & "'," & Replace(CStr(balance), Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".") & ")"
                    dbName.Execute(newstr)
                End If

                ' rs6 is closed after each bill so the next iteration can open it again for the
                ' next bill's payments.
                rs5.MoveNext()

                If rs6.State = 1 Then
                    rs6.Close()
                End If
            Loop
        End If

        If Not IsNothing(rs5) Then
            If rs5.State = 1 Then
                rs5.Close()
            End If
            rs5 = Nothing
        End If

        ' The progress window and connection are closed before the dictionary is filled, so the
        ' caller gets no open database handle.
        pmsCloseProcess(ctlProgFrm)
        If dbName.State = 1 Then dbName.Close()

        'Crystal Report Section
        ' crptdic is public dictionary used to pass formula
        ' while calling crystal report Do not clear it in any other
        Call crptdic.Clear()
        ' Keys "1" and "2" carry the chosen range and key "3" carries nRec, which this method
        ' never changes from 0. Clearing first drops values left by an earlier report.
        Call crptdic.Add("1", cdt1)
        Call crptdic.Add("2", cdt2)

        Call crptdic.Add("3", nRec)

        Return crptdic

	End Function
End Class
