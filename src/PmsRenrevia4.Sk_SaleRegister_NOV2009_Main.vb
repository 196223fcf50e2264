' Gathers the options for a monthly sale register through a chain of prompts on the shared
' SK_FrmCusparty form, records them in a caller-owned history table, then runs
' Sk_SaleRegister_NOV2009 with them. The period comes from the supplied dates, the company's
' financial year or a date dialog, and is kept in Module1.cdt1 and cdt2. A first prompt sets the
' party, column and report-kind flags. A bill-wise or party-wise choice opens further prompts
' whose ticked rows become quoted comma lists. Each prompt's grids are read right after the call
' that shows it, a cancelled or empty prompt ends the function with the connection closed, and the
' finished values are pushed as one DispRecord row and returned with the raised DispStack through
' retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' myform is a late-bound host form whose grid, label3 and caption are reset; DispStack and
    ''' DispRecord carry the caller's history of report runs; RptMenuPath, RptLegend and
    ''' letterformat pass straight through to Sk_SaleRegister_NOV2009. The function's value is
    ''' retval11 on the normal path, while the early exits return no value.
    ''' </summary>
    Function Sk_SaleRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean,
                                ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object,
                                ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any runtime failure, such as a non-numeric grid cell given to CDbl or an out-of-range
        ' DispRecord index, moves on to the next statement. A failed step therefore leaves its
        ' variables at their defaults (0 for the Integer flags, Nothing for the strings) instead
        ' of stopping the report.
        On Error Resume Next
        Dim s As New clsPmsErrorLog
        ' One connection serves every query and every Sk_LoadCusparty call below; each Exit
        ' Function in this method closes it first, and any new exit path should do the same.
        Dim cn2 As New ADODB.Connection
        cn2.Open(constring)
        ' Late-bound calls on the host form, allowed by Option Strict Off, clear its grid to zero
        ' rows and columns and blank its label and caption before new options are gathered.
        myform.MSHFlexGrid1.rows = 0
        myform.MSHFlexGrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        ' In VB.NET the As clause types every name in the list, so these are all Strings starting
        ' as Nothing and the Integer lines below start at 0; Nothing compares equal to "" in the
        ' Report_where and Report_Name tests further down.
        Dim RepFieldStr, csqlstr2, cdt1Str, cdt2Str, Report_where, RepWidth, RepFlag, LstItemhead, Indent As String
        Dim LstItem, Lstquery, Lstquery3, Lstquery4, Report_Name, Report_Range1, strReportCondhead, LstDefault As String
        Dim codesel, Part, Lstquery2, LstDefault2, LstDefault3, Report_Range2, Lstwidth, Lstwidth2, Lstwidth3 As String
        Dim PartyType, RepCheck, PrintOpt, Party, Prevno, dailymonthly, RegiUnRegi, CrossTab, BillRep As Integer
        Dim FinYear, Item1, Item2, ItemAmt, OrderWise, SalRetCheck, SalCrNCheck, Daily, SerWise, AmtOption As Integer
        Dim dttime As Date
        Dim TmpBill As New ADODB.Recordset
        Dim CmpNo As Object
        'For OFFINE date report univ ..
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        'Prepare Report format variable
        If UseReportDateUniv = False Then
            Dim rs2 As New ADODB.Recordset
            'Get the Company Start and end dates..
            csqlstr2 = "SELECT yearfrom, yearto,prefix From company"
            rs2.Open(csqlstr2, cn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date that was never set holds the default value at midnight, which the comparison
            ' with "12:00:00 AM" catches, so either date left unset switches both to the
            ' financial-year bounds.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM") Then

                Module1.cdt1 = rs2.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)

                Module1.cdt2 = rs2.Fields("yearto").Value
                Module1.cdt1.AddDays(1)

                ' dttime gets the year start only on this path; on every other path it keeps the
                ' default Date and is still passed on and stored at index 26.
                dttime = rs2.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rs2.Close()
            ' On this path the date dialog is always shown, starting from whatever Module1 now
            ' holds; a return of 5 closes the connection and ends the function without a report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Function
        Else
            ' With the universal report dates the dialog appears only when one of them is unset,
            ' with the same 5-means-stop handling.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM") Then

                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Function
            End If

        End If

        ' The period becomes month-first strings (two-digit month and day, four-digit year) for
        ' the report call and the history row; the Date values travel alongside them.
        cdt1Str = Format(Module1.cdt1, "MM/dd/yyyy")
        cdt2Str = Format(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2
        'Get args for Cusparty...

        LstItem = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,INCLUDE SALES RETURN,INCLUDE CREDIT NOTE,ON AMT COL,|SL|NET AMT COL,SALE AMT COL"
        Report_Range1 = "SELECT"
        Report_Range2 = "3000"
        Part = "1"
        Lstquery = "|SL|DATE WISE,BILL WISE,PARTY WISE"
        strReportCondhead = "SELECT"
        Lstwidth = "3000"
        Lstquery2 = "1"
        Lstquery3 = "DAILY,|SL|MONTHLY"
        LstDefault = "SELECT"
        Lstwidth2 = "3000"
        LstDefault2 = "1"
        Lstquery4 = "ON AMOUNT,|SL|NET AMOUNT,SALE AMOUNT"
        codesel = "SELECT"
        Lstwidth3 = "3000"
        LstDefault3 = "1"
        LstItemhead = "Select Invoice Type Daily/Monthly Wise AMT"
        Call Sk_ModCusparty.Sk_LoadCusparty(LstItem, 1, Report_Range1, Report_Range2, Part, 1, cn2,
                        0, "", "", Lstquery, 1, strReportCondhead, Lstwidth,
                         Lstquery2, 2, cn2, Lstquery3, 1, LstDefault, Lstwidth, LstDefault2, 2, cn2, Lstquery4, 1,
                         codesel, Lstwidth3, LstDefault3, 2, cn2, "", 0, 0, 0, 0, 0, 0, 0, False, LstItemhead)

        ' A grid holding only its header row leaves nothing to choose, and a checked reject box
        ' means the prompt was refused; both end the function with the connection closed.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn2.Close() : Exit Function
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then cn2.Close() : Exit Function
        ' Rows 1 and 2 combine into PartyType. Only row 1 set gives 1, only row 2 set gives 2, and
        ' both or neither give 3; for example cells 1 and 0 give 1.
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1) Then
            If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1) Then
                PartyType = 3
            Else
                PartyType = 1
            End If
        Else
            If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1) Then
                PartyType = 2
            Else
                PartyType = 3
            End If
        End If
        ' Rows 3 to 7 each become a 0/1 flag, and any cell value other than 1 counts as 0.
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1)) = 1) Then
            Item1 = 1
        Else
            Item1 = 0
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1)) = 1) Then
            Item2 = 1
        Else
            Item2 = 0
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1)) = 1) Then
            ItemAmt = 1
        Else
            ItemAmt = 0
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(6, 1)) = 1) Then
            SalRetCheck = 1
        Else
            SalRetCheck = 0
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(7, 1)) = 1) Then
            SalCrNCheck = 1
        Else
            SalCrNCheck = 0
        End If
        ' PartyType can still be 0 here only if the reads above failed; OrderWise is 0 at this
        ' point, so the test reduces to PartyType = 0 and falls back to 3.
        If PartyType = 0 And OrderWise = 0 Then
            PartyType = 3
        End If
        ' The three report-kind rows are tested in order and a later set row overrides an earlier
        ' one. Daily therefore ends as the highest set row (1 to 3), or 0 when none is set, in
        ' which case neither follow-up prompt below runs.
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1)) = 1) Then
            Daily = 1
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1)) = 1) Then
            Daily = 2
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1)) = 1) Then
            Daily = 3
        End If
        ' SerWise can only be 1 or 3, never 2; only the value 3 adds the ordering list to the
        ' series prompt below.
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1)) = 1) Then
            SerWise = 1
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1) Then
            SerWise = 3
        End If
        ' Each set amount row sets AmtOption and the Indent label, and also forces one earlier
        ' flag even if its box was clear: row 1 forces ItemAmt, row 2 forces SalRetCheck and row 3
        ' forces SalCrNCheck. AmtOption and Indent follow the last set row, but every forced flag
        ' stays set.
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1)) = 1) Then
            AmtOption = 1
            Indent = "ON AMT"
            ItemAmt = 1
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1)) = 1) Then
            AmtOption = 2
            Indent = "NET AMT"
            SalRetCheck = 1
        End If
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1)) = 1) Then
            AmtOption = 3
            Indent = "SALE AMT"
            SalCrNCheck = 1
        End If

        ' CrossTab mirrors Check1 on the first prompt.
        If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
            CrossTab = 1
        Else
            CrossTab = 0

        End If

        'AmtOption = ** 1= On AMT;2=NetAMT;3 = saleAMT

        FinYear = 0

        ' For the bill-wise report, a second prompt lists the bill series, and it appears only
        ' when Billseries has rows. The static cursor makes RecordCount return the real row count.
        If Val(Daily) = 2 Then
            TmpBill = Nothing
            TmpBill = New ADODB.Recordset
            TmpBill.Open("Select * From Billseries", cn2, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            BillRep = TmpBill.RecordCount

            If BillRep > 0 Then
                LstItem = "Select SeriesName From Billseries Order By SeriesName"
                Report_Range1 = "BILL-SERIES"
                Report_Range2 = "3000"
                Part = "1"
                Lstquery = "|SL|MONTH/SERIES WISE,SERIES/MONTH WISE"
                strReportCondhead = "SELECT"
                Lstwidth = "3500"
                Lstquery2 = "1"

                ' When SerWise is 3, the prompt also offers the two ordering choices in
                ' MSHFlexGrid2; otherwise it carries only the series list.
                If SerWise = 3 Then
                    LstItemhead = "Select Series Wise Report"
                    Call Sk_ModCusparty.Sk_LoadCusparty(LstItem, 0, Report_Range1, Report_Range2,
                     Part, 1, cn2, 0, "", "", Lstquery, 1, strReportCondhead, Lstwidth, Lstquery2, 2, cn2, "", 0, "",
                     "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, LstItemhead)
                Else
                    LstItemhead = "Select Series Wise Report"
                    Call Sk_ModCusparty.Sk_LoadCusparty(LstItem, 0, Report_Range1, Report_Range2,
                     Part, 1, cn2, 0, "", "", "", 0, "", "",
                      "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, LstItemhead)

                End If

                ' These are the same cancel and empty checks as before, now applied to the series
                ' prompt.
                If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then cn2.Close() : Exit Function
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn2.Close() : Exit Function
                ' RepCheck becomes 5 as soon as one series row is ticked; if it stays 0, the next
                ' loop takes every row, so ticking nothing means all series.
                RepCheck = 0
                For CmpNo = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 1)) = 1) Then
                        RepCheck = 5
                        Exit For
                    End If
                Next
                ' FinYear is the character length of the first row's column-2 text, whether or not
                ' that row is ticked; a four-character entry gives 4. Report_where collects the
                ' column-2 text of the chosen rows as a quoted comma list, so rows A and B give
                ' 'A','B'.
                For CmpNo = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If CmpNo = 1 Then
                        FinYear = Len(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 2))
                    End If
                    If (RepCheck = 0) Or (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 1)) = 1) Then
                        If Report_where = "" Then
                            Report_where = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 2) & "'"
                        Else
                            Report_where = Report_where & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 2) & "'"
                        End If
                    End If
                Next
                ' MSHFlexGrid2 now holds this prompt's ordering list, so PrintOpt becomes 0 for
                ' the first choice and 1 for the second; it stays 0 whenever SerWise is not 3.
                If SerWise = 3 Then
                    If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1)) = 1) Then
                        PrintOpt = 0
                    End If
                    If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1)) = 1) Then
                        PrintOpt = 1
                    End If

                End If
            End If

            ' State 1 is the ADO open state. The recordset is closed and released whether or not
            ' the series prompt ran.
            If Not IsNothing(TmpBill) Then
                If TmpBill.State = 1 Then
                    TmpBill.Close()
                End If
                TmpBill = Nothing
            End If
        End If
        ' For the party-wise report, one prompt carries registered/unregistered options in
        ' MSHFlexGrid1, summary/detail in MSHFlexGrid2 and the bill-series list in MSHFlexGrid3. A
        ' party list prompt follows it.
        If Val(Daily) = 3 Then

            LstItem = "REGISTERED,UNREGISTERED,|SL|GROUP BY DATE/MONTH"
            Report_Range1 = "SELECT"
            Report_Range2 = "3000"
            Part = "1"
            Lstquery = "|SL|SUMMARY,DETAIL"
            strReportCondhead = "SELECT"
            Lstwidth = "3500"
            Lstquery2 = "1"
            Lstquery3 = "Select SeriesName From Billseries Order By SeriesName"
            LstDefault = "BILL-SERIES"
            Lstwidth2 = "3000"
            LstDefault2 = "1"
            LstItemhead = "Select Invoice Type Bill Series"
            Call Sk_ModCusparty.Sk_LoadCusparty(LstItem, 1, Report_Range1, Report_Range2,
            Part, 1, cn2, 0, "", "", Lstquery, 1, strReportCondhead, Lstwidth, Lstquery2, 2, cn2, Lstquery3, 0,
                                               LstDefault, Lstwidth2, LstDefault2, 1, cn2, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, LstItemhead)

            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then cn2.Close() : Exit Function
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn2.Close() : Exit Function
            ' Party uses the same rule as PartyType: only row 1 gives 1, only row 2 gives 2, and
            ' both or neither give 3.
            If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1) Then
                If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1) Then
                    Party = 3
                Else
                    Party = 1
                End If
            Else
                If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1) Then
                    Party = 2
                Else
                    Party = 3
                End If
            End If
            ' RegiUnRegi copies row 2 alone, so it is 1 both for unregistered only and for both
            ' rows set.
            If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1) Then
                RegiUnRegi = 1
            Else
                RegiUnRegi = 0
            End If
            ' dailymonthly becomes 1 or 2 from MSHFlexGrid2, with the later row winning, and stays
            ' 0 if neither row is set.
            If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1)) = 1) Then
                dailymonthly = 1
            End If
            If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1)) = 1) Then
                dailymonthly = 2
            End If
            ' The series choice is read from MSHFlexGrid3 under the same rules as the bill-wise
            ' branch: ticking none means all, FinYear comes from the first row's length, and
            ' Report_where is a quoted list.
            RepCheck = 0

            For CmpNo = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CmpNo, 1)) = 1) Then
                    RepCheck = 5
                    Exit For
                End If
            Next
            For CmpNo = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If CmpNo = 1 Then
                    FinYear = Len(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CmpNo, 2))
                End If
                If (RepCheck = 0) Or (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CmpNo, 1)) = 1) Then
                    If Report_where = "" Then
                        Report_where = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CmpNo, 2) & "'"
                    Else
                        Report_where = Report_where & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CmpNo, 2) & "'"
                    End If
                End If
            Next
            ' All three queries return accounttype 1 parties ordered by name and differ only in
            ' the bstno test. Party 1 keeps parties with a bstno, Party 2 those without one, and
            ' Party 3 keeps all of them.
            If Party = 1 Then
                csqlstr2 = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, " & _
                "Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ," & _
                "District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 ," & _
                " Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno," & _
                "Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson " & _
                "As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = " & _
                "groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) And " & _
                "Party.bstno is not null Order By Party.Pname"
            End If
            If Party = 2 Then
                csqlstr2 = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, " & _
                "Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ," & _
                "District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 ," & _
                " Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno," & _
                "Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson " & _
                "As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = " & _
                "groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) And " & _
                "Party.bstno is null Order By Party.Pname"
            End If
            If Party = 3 Then
                csqlstr2 = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, " & _
                "Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ," & _
                "District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 ," & _
                " Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno," & _
                "Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson " & _
                "As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = " & _
                "groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
            End If
            ' The 19 headings, 19 widths and 19 flags line up by position with the 19 query
            ' columns, so adding or removing a column means editing all four lists together.
            RepFieldStr = "P.CODE,PARTY NAME,HEAD QTR,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
            RepWidth = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
            RepFlag = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
            LstItemhead = "Select Party Wise Bill Series"
            ' The party list appears on the same form, and a cancelled or empty list ends the
            ' function as before.
            Call Sk_ModCusparty.Sk_LoadCusparty(csqlstr2, 0, RepFieldStr, RepWidth,
                                          RepFlag, 1, cn2, 1, "", "GROUP BY BILL-SERIES", "", 0, "", "",
                                           "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, LstItemhead)

            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then cn2.Close() : Exit Function
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn2.Close() : Exit Function
            ' Report_Name gathers the column-3 text of the ticked party rows, or of every row when
            ' none is ticked, into a quoted comma list built the same way as Report_where.
            RepCheck = 0
            For CmpNo = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 1)) = 1) Then
                    RepCheck = 5
                    Exit For
                End If
            Next
            For CmpNo = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (RepCheck = 0) Or (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 1)) = 1) Then
                    If Report_Name = "" Then
                        Report_Name = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 3) & "'"
                    Else
                        Report_Name = Report_Name & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CmpNo, 3) & "'"
                    End If
                End If
            Next
            ' Prevno mirrors Check1 on the party prompt.
            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
                Prevno = 1
            Else
                Prevno = 0
            End If


        End If

        ' The history row takes the next slot, and its DispRecord row gets 27 entries, indexes 0
        ' to 26. DispRecord is an array, so these writes change the caller's table, and it must
        ' have room for this row and these indexes.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALE REGISTER MONTHLY" & moduleone & PMSMODULE5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt1Str
        DispRecord(DispStack, 4) = cdt2Str
        DispRecord(DispStack, 5) = CStr(Module1.cdt1)
        DispRecord(DispStack, 6) = CStr(Module1.cdt2)
        ' From index 7 on, the entries follow the argument order of the Sk_SaleRegister_NOV2009
        ' call below, so keep both in step. Values from a branch that did not run are stored as
        ' defaults, such as "0" for Party outside the party-wise report.
        DispRecord(DispStack, 7) = CStr(PartyType)
        DispRecord(DispStack, 8) = CStr(Item1)
        DispRecord(DispStack, 9) = CStr(Item2)
        DispRecord(DispStack, 10) = CStr(ItemAmt)
        DispRecord(DispStack, 11) = CStr(SalRetCheck)
        DispRecord(DispStack, 12) = CStr(SalCrNCheck)
        DispRecord(DispStack, 13) = CStr(Daily)
        DispRecord(DispStack, 14) = CStr(SerWise)
        DispRecord(DispStack, 15) = CStr(AmtOption)
        DispRecord(DispStack, 16) = Indent
        DispRecord(DispStack, 17) = CStr(CrossTab)
        DispRecord(DispStack, 18) = CStr(FinYear)
        DispRecord(DispStack, 19) = Report_where
        DispRecord(DispStack, 20) = CStr(PrintOpt)
        DispRecord(DispStack, 21) = CStr(Party)
        DispRecord(DispStack, 22) = CStr(RegiUnRegi)
        DispRecord(DispStack, 23) = CStr(dailymonthly)
        DispRecord(DispStack, 24) = Report_Name
        DispRecord(DispStack, 25) = CStr(Prevno)
        DispRecord(DispStack, 26) = CStr(dttime)

        ' The report runs with the gathered options, taking Module1's dates as Date values
        ' alongside the formatted strings.
        Sk_SaleRegister_NOV2009(myform _
                , constring _
                , cdt1Str _
                , cdt2Str _
                , Module1.cdt1 _
                , Module1.cdt2 _
                , PartyType _
                , Item1 _
                , Item2 _
                , ItemAmt _
                , SalRetCheck _
                , SalCrNCheck _
                , Daily _
                , SerWise _
                , AmtOption _
                , Indent _
                , CrossTab _
                , FinYear _
                , Report_where _
                , PrintOpt _
                , Party _
                , RegiUnRegi _
                , dailymonthly _
                , Report_Name _
                , Prevno _
                , dttime _
                , LoginOperator _
                            , RptMenuPath _
                            , RptLegend _
                            , letterformat)


        ' DispStack was passed ByVal, so the raised count reaches the caller only through key "1";
        ' key "2" carries the updated record table.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn2.Close()
        Return retval11
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

End Class
