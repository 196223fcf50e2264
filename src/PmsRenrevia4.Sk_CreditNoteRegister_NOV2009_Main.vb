' Collects the options for a credit note register through a chain of selection dialogs, then runs
' the report with them. A date range is settled first: from the caller, from the company's
' financial year, or from a date dialog. SK_FrmCusparty is then shown for report kind, period,
' amount basis and returns, again for posted and adjusted filters, and for a party list when the
' party-wise kind is picked. Ticked grid rows are folded into small integer codes. The codes are
' written into the next DispRecord row and passed to Sk_CreditNoteRegister_NOV2009, and the stack
' position and record array go back through retval11.
Partial Public Class PmsRenrevia4
''' <summary>
''' Takes the requested date range and a display stack from the caller, and returns Nothing when a
''' dialog is rejected or left empty, otherwise retval11. DispRecord is an array, so the row written
''' below is seen by the caller even though it is passed ByVal. The incremented DispStack only
''' leaves through the return value.
''' </summary>
Function Sk_CreditNoteRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
    ' With this in effect, a statement that raises an error is skipped and the function goes on
    ' with the values it already holds, so a failed query or grid read leaves that variable at its
    ' default.
    On Error Resume Next
    Dim cnt As Object
    Dim ErrObj As New clsPmsErrorLog
    Dim cn1 As New ADODB.Connection
    cn1.Open(constring, "", "", -1)
    ' Clears the target form's grid, label and caption before any dialog appears, so a run that is
    ' cancelled leaves the form empty rather than showing an earlier report.
    myform.mshflexgrid1.rows = 0
    myform.mshflexgrid1.set_cols(0)
    myform.label3.text = ""
    myform.text = ""
    Dim RatHead As String
    Dim strsql As String
    Dim LblCaption As String
    Dim ccdt1 As String
    Dim ccdt2 As String
    Dim RatWidth As String
    Dim RatAlign As String
    Dim seleca As String
    Dim str As String
    Dim str1 As String
    Dim str2 As String
    Dim str3 As String
    Dim Ret3 As String
    Dim Mainstring3 As String
    Dim rptkindca As String
    Dim Mainstring As String
    Dim Mainstring1 As String
    Dim Mainstring2 As String
    Dim Ret As String
    Dim Ret1 As String
    Dim Ret2 As String
    Dim arpsetting As String
    Dim arpsetting1 As String
    Dim arpsetting2 As String
    Dim arpsetting3 As String
    Dim cntcus As Integer
    Dim rptorddate As Integer
    Dim finallvl As Integer
    Dim rptcreditval As Integer
    Dim rptgroup As Integer
    Dim rptkind As Integer
    Dim rptposted As Integer
    Dim chkhqr As Integer
    Dim rptreceiptdate As Integer
    Dim rptinvoicedate As Integer
    Dim rptoutval As Integer
    Dim rptinnoval As Date
    Dim rs1 As New ADODB.Recordset
    ' From here on, cdt1 and cdt2 are the working range, and the parameters are only their
    ' starting values.
    cdt1 = cddt1
    cdt2 = cddt2
    Dim rsCompany As ADODB.Recordset
    ' Without the shared report date, a missing date falls back to the company's financial year
    ' and the date dialog is always shown. With it, the dialog appears only when a date is
    ' missing.
    If Not UseReportDateUniv Then
        rsCompany = New ADODB.Recordset
        strsql = "SELECT yearfrom, yearto,prefix From company"
        rsCompany.Open(strsql, cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        ' A time of 12:00:00 AM with no day part is what an unset Date holds, so this test treats
        ' a default date like an invalid one. Either bad bound replaces both bounds.
        If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
            cdt1 = rsCompany.Fields("yearfrom").Value
            cdt1.AddDays(-1)
            cdt2 = rsCompany.Fields("yearto").Value
            cdt1.AddDays(1)
            ' rptinnoval gets the year start only on this fallback path, and otherwise reaches the
            ' report as an unset Date.
            rptinnoval = rsCompany.Fields("yearfrom").Value
            cdt1.AddDays(-1)
        Else
            cdt1 = cddt1
            cdt2 = cddt2
        End If
        rsCompany.Close()
        ' A return of 5 from the date dialog ends the run: the connection is closed and the
        ' function returns Nothing.
        If Sk_CallDateDialog(constring, 0) = 5 Then
            cn1.Close()
            Exit Function
        End If
    Else
        If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Function
            End If
        End If
    End If
    ' The escaped slash forces a literal '/' whatever the regional date separator is, so 5 March
    ' 2009 always becomes 03/05/2009.
    ccdt1 = Format(cdt1, "MM\/dd\/yyyy")
    ccdt2 = Format(cdt2, "MM\/dd\/yyyy")
    cddt1 = cdt1
    cddt2 = cdt2
    finallvl = 1
    ' First dialog: each of the four comma-separated option lists fills its own grid, MSHFlexGrid1
    ' to MSHFlexGrid4 in order. Afterwards row n of a grid stands for the nth option, and column 1
    ' holds 1 when that option is ticked. The readings below depend on this order, so reordering
    ' an option list changes the codes.
    str = "|SL|DATE WISE,BILL WISE,PARTY WISE"
    Mainstring = "SELECT"
    arpsetting = "3000"
    Ret = "1"
    str1 = "DAILY,|SL|MONTHLY"
    Mainstring1 = "SELECT"
    arpsetting1 = "3500"
    Ret1 = "1"
    str2 = "ON AMT,|SL|NET AMT,SALE AMT"
    Mainstring2 = "SELECT"
    arpsetting2 = "3500"
    Ret2 = "1"
    str3 = "INCLUDE SALES RETURN,INCLUDE TOUT RETURN"
    Mainstring3 = "SELECT"
    arpsetting3 = "3500"
    Ret3 = "1"
    LblCaption = "Select Invoice Type Daily/Monthly AMT"
    Sk_LoadCusparty(str, 1, Mainstring, arpsetting, Ret, 2, cn1, 0, "", "", str1, 1, Mainstring1, arpsetting1, Ret1, 2, cn1, str2, 1, Mainstring2, arpsetting2, Ret2, 2, cn1, str3, 1, Mainstring3, arpsetting3, Ret3, 1, cn1, "", 0, 0, 0, 0, 0, 0, 0, False, LblCaption, "", "", False)

    ' A ticked reject box, or a grid holding only its header row, ends the run with the connection
    ' closed and no return value.
    If SK_FrmCusparty.cbCheckReject.Checked Then
        cn1.Close()

    ElseIf SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
        SK_FrmCusparty.Close()
        cn1.Close()

    Else
        ' The checks run in row order, so when several rows are ticked the last one wins. Ticking
        ' DATE WISE and PARTY WISE gives rptkind 3, and ticking none leaves it at 0.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            rptkind = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            rptkind = 2
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            rptkind = 3
        End If

        ' DAILY maps to 1 and MONTHLY to 3, and no value 2 is produced here.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            rptcreditval = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            rptcreditval = 3
        End If

        ' seleca carries the label text of the chosen amount basis alongside its code, and follows
        ' the same last-ticked-wins rule.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            rptgroup = 1
            seleca = "ON AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            rptgroup = 2
            seleca = "NET AMT"
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
            rptgroup = 3
            seleca = "SALE AMT"
        End If

        ' The two return options are independent flags: rptposted becomes 1 and rptoutval becomes
        ' 2, and both can be set together.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            rptposted = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            rptoutval = 2
        End If

        ' Party-wise runs get a second dialog with four option pairs and then a party list. The
        ' other kinds get only the posted and adjusted pairs.
        If Val(rptkind) = 3 Then
            str = "REGISTERED,UNREGISTERED"
            Mainstring = "SELECT"
            arpsetting = "3000"
            Ret = "1"
            str1 = "|SL|SUMMARY,DETAIL"
            Mainstring1 = "SELECT"
            arpsetting1 = "3500"
            Ret1 = "1"
            str2 = "POSTED,UNPOSTED"
            Mainstring2 = "SELECT"
            arpsetting2 = "3500"
            Ret2 = "1"
            str3 = "ADJUSTED,UNADJUSTED"
            Mainstring3 = "SELECT"
            arpsetting3 = "3500"
            Ret3 = "1"
            LblCaption = "Select Invoice Type Report"
            Sk_LoadCusparty(str, 1, Mainstring, arpsetting, Ret, 1, cn1, 0, "", "", str1, 1, Mainstring1, arpsetting1, Ret1, 2, cn1, str2, 1, Mainstring2, arpsetting2, Ret2, 1, cn1, str3, 1, Mainstring3, arpsetting3, Ret3, 1, cn1, "", 0, 0, 0, 0, 0, 0, 0, False, LblCaption, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked Then
                cn1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If

            ' Each pair folds into one code: only the first option ticked gives 1, only the second
            ' gives 2, and both or neither give 3. The same rule sets rptinvoicedate and
            ' rptreceiptdate below.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    cntcus = 3
                Else
                    cntcus = 1
                End If

            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    cntcus = 2
                Else
                    cntcus = 3
                End If
            End If


            ' SUMMARY gives 1 and DETAIL gives 2. With both ticked DETAIL wins, and with neither
            ' ticked the value stays 0.
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                rptorddate = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                rptorddate = 2
            End If

            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    rptinvoicedate = 3
                Else
                    rptinvoicedate = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    rptinvoicedate = 2
                Else
                    rptinvoicedate = 3
                End If
            End If

            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                    rptreceiptdate = 3
                Else
                    rptreceiptdate = 1
                End If

            Else

                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
                    rptreceiptdate = 2
                Else
                    rptreceiptdate = 3
                End If

            End If

            ' The three queries differ only in the bstno test: code 1 keeps parties that have a
            ' bstno, 2 keeps those without one, and 3 keeps all. The District right outer join
            ' keeps each account type 1 party even when no district matches, and then HQtr and
            ' DISTRICT come back empty.
            If cntcus = 1 Then
                strsql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) And Party.bstno is not null Order By Party.Pname"
            End If
            If cntcus = 2 Then
                strsql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) And Party.bstno is null Order By Party.Pname"
            End If
            If cntcus = 3 Then
                strsql = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
            End If
            ' Headings, widths and alignments each hold 19 entries, one per column of the query
            ' above. A column added to the SELECT needs an entry in all three lists.
            RatHead = "P.CODE,PARTY NAME,HQtr,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
            RatWidth = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
            RatAlign = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
            LblCaption = "Select Party Wise Report"
            ' Here the dialog is filled from the query instead of from fixed option lists, giving
            ' one tickable row per party.
            Sk_LoadCusparty(strsql, 0, RatHead, RatWidth, RatAlign, 1, cn1, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, LblCaption, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked Then
                cn1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If

            ' chkhqr becomes 5 as soon as any party is ticked, which limits the collection below
            ' to ticked rows. A value of 0 means nothing was ticked, and then every listed party
            ' is taken.
            chkhqr = 0
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 1) = 1 Then
                    chkhqr = 5
                    Exit For
                End If
            Next
            ' Builds a quoted, comma-separated list from column 3 of the chosen rows. With rows
            ' holding A1, B2 and C3 and only B2 ticked, the result is 'B2'. With none ticked, it
            ' is 'A1','B2','C3'.
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (chkhqr = 0) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 1) = 1) Then
                    If rptkindca = "" Then
                        rptkindca = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 3) & "'"
                    Else
                        rptkindca = rptkindca & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 3) & "'"
                    End If
                End If
            Next
        Else
            ' On this path cntcus, rptorddate and rptkindca keep their defaults of 0, 0 and an
            ' empty string.
            str = "POSTED,UNPOSTED"
            Mainstring = "SELECT"
            arpsetting = "3500"
            Ret = "1"
            str1 = "ADJUSTED,UNADJUSTED"
            Mainstring1 = "SELECT"
            arpsetting1 = "3500"
            Ret1 = "1"
            LblCaption = "Select Invoice Type Report"
            Sk_LoadCusparty(str, 1, Mainstring, arpsetting, Ret, 1, cn1, 0, "", "", str1, 1, Mainstring1, arpsetting1, Ret1, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, LblCaption, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked Then
                cn1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If

            ' POSTED/UNPOSTED and ADJUSTED/UNADJUSTED fold into 1, 2 or 3 by the same pair rule as
            ' on the party-wise path.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    rptinvoicedate = 3
                Else
                    rptinvoicedate = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    rptinvoicedate = 2
                Else
                    rptinvoicedate = 3
                End If

            End If

            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    rptreceiptdate = 3
                Else
                    rptreceiptdate = 1
                End If

            Else

                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    rptreceiptdate = 2
                Else
                    rptreceiptdate = 3
                End If

            End If

            SK_FrmCusparty.Close()

        End If
        ' Reserves the next DispRecord row for this run. Column 0 holds the title tag, 1 and 2 the
        ' form and connection string, and 3 to 6 the formatted and raw dates. Columns 7 to 19 hold
        ' the options in the same order as the call below, so a change to that argument list must
        ' be matched here.
        DispStack += 1
        DispRecord((DispStack), 0) = "CREDIT NOTE REGISTER BILL WISE|PMS|" & 5
        DispRecord((DispStack), 1) = myform
        DispRecord((DispStack), 2) = constring
        DispRecord((DispStack), 3) = ccdt1
        DispRecord((DispStack), 4) = ccdt2
        DispRecord((DispStack), 5) = CStr(cdt1)
        DispRecord((DispStack), 6) = CStr(cdt2)
        DispRecord((DispStack), 7) = CStr(finallvl)
        DispRecord((DispStack), 8) = CStr(rptkind)
        DispRecord((DispStack), 9) = CStr(rptcreditval)
        DispRecord((DispStack), 10) = CStr(rptgroup)
        DispRecord((DispStack), 11) = seleca
        DispRecord((DispStack), 12) = CStr(rptposted)
        DispRecord((DispStack), 13) = CStr(rptoutval)
        DispRecord((DispStack), 14) = CStr(cntcus)
        DispRecord((DispStack), 15) = CStr(rptorddate)
        DispRecord((DispStack), 16) = CStr(rptinvoicedate)
        DispRecord((DispStack), 17) = CStr(rptreceiptdate)
        DispRecord((DispStack), 18) = rptkindca
        DispRecord((DispStack), 19) = CStr(rptinnoval)
        ' Runs the report with the gathered codes. Only the connection string is passed, not the
        ' connection opened here.
        Call Sk_CreditNoteRegister_NOV2009(myform, constring, ccdt1, ccdt2, cdt1, cdt2, finallvl, rptkind, rptcreditval, rptgroup, seleca, rptposted, rptoutval, cntcus, rptorddate, rptinvoicedate, rptreceiptdate, rptkindca, rptinnoval, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' The stack position and record array are handed back through retval11, which becomes the
        ' return value. The cancel paths above never reach this point and return Nothing.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn1.Close()
        Sk_CreditNoteRegister_NOV2009_Main = retval11
    End If

End Function
End Class
