' Collects the period, option codes and selection lists for a salesman, party and product report,
' then hands them to SK_SalemanPartyProdReport_250310_g210318. It settles the dates from the
' caller's values, the company table and a date dialog. It then shows SK_FrmCusparty through
' Sk_ModCusparty.Sk_LoadCusparty up to three times, and after each showing reads the ticks from
' its grids and closes the form. Those ticks become option codes and IN-list filter strings. The
' results are pushed onto the caller's DispRecord stack and passed to the report routine, and any
' dialog can end the method early, closing the connection first.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
	
	
	
	''' <summary>
	''' DispStack is ByRef and is incremented once, just before the push. DispRecord is an array, so
	''' writes to its elements are seen by the caller even though it is passed ByVal.
	''' </summary>
	Sub SK_SalemanPartyProdReport_250310_Main_g210318(  ByVal myform As Object,  ByVal constring As String,  ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date,  ByRef DispStack As Integer,  ByVal DispRecord(,) As Object,  ByVal LoginOperator As String,  Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' With this in force, any runtime error skips only the failing statement and execution
		' carries on, so a failed query or dialog read leaves its variables at their defaults
		' instead of stopping the method.
		On Error Resume Next
		Dim ccndate1 As String
		
		Dim ccndate2 As String
        Dim cSqlStr As String
		' This connection feeds the company query and every Sk_LoadCusparty call. Each exit path
		' closes it, and it is closed again before the report routine is called.
		Dim ccn250310 As New ADODB.Connection
		ccn250310.Open(constring)
		' The target grid on myform is emptied of rows and columns before any selection is made,
		' so an early exit leaves it blank.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		' cdt1 and cdt2 are not declared here, so they belong to the class. The format calls below
		' read them after the date dialog has run, not the raw parameters.
		cdt1 = cddt1
		cdt2 = cddt2
		' When UseReportDateUniv is False, the company's year range fills in missing dates and the
		' date dialog is always shown. Otherwise the dialog appears only when a date is missing.
		If UseReportDateUniv = False Then
			Dim rscompany As New Recordset
			cSqlStr = "SELECT yearfrom, yearto,prefix From company"
			rscompany.Open(cSqlStr, ccn250310, CursorTypeEnum.adOpenStatic)
			' A date equal to CDate("12:00:00 AM") is the default Date value and counts as unset.
			' If either end is unset, both ends are replaced, for example by yearfrom and yearto.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
				cdt1 = CDate(rscompany.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
				cdt2 = CDate(rscompany.Fields("yearto").Value)
				cdt1.AddDays(1)
				' h_cdt1 is another class-level field and keeps the company year start for code
				' outside this method.
				h_cdt1 = CDate(rscompany.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rscompany.Close()
			' A return value of 5 from the dialog ends the method, after the connection is closed.
			If Sk_CallDateDialog(constring, 0) = 5 Then ccn250310.Close() : Exit Sub
		Else
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
				If Sk_CallDateDialog(constring, 0) = 5 Then ccn250310.Close() : Exit Sub
			End If
		End If
		' The MM/dd/yyyy strings are what the report routine and DispRecord slots 3 and 4 receive.
		' The raw dates go into slots 5 and 6 as CStr text.
		ccndate1 = Format(cdt1, "MM/dd/yyyy")


		ccndate2 = Format(cdt2, "MM/dd/yyyy")


		cddt1 = cdt1
		cddt2 = cdt2

		Dim ccndispchoice As String
        Dim cselect1 As String
        Dim cwidth1 As String
        Dim calign1 As String
        Dim csalesmansql As String
        Dim cdistrictsql As String
        Dim cdispchoice4 As String
        Dim ccpartyselect As String
        Dim ciregionselect As String
        Dim csalearea As String
        Dim cwidth2 As String
        Dim calign2 As String
        Dim chqtr As String
        Dim cselect4 As String
        Dim cwidth4 As String
        Dim calign4 As String
        Dim ciproduct As String
        Dim iregionstr As String
        Dim ciprodselect As String
        Dim cprodstr As String
        Dim cparties As String
        Dim cn2cmbvar As Integer
        Dim cn3cmbvar As Integer
        Dim LastI As Integer


        Dim C_I As Integer
        Dim cprodselect As String
        Dim ciprdprtstr As String
        Dim cprodprtselect As String
        Dim ichqoptn As Integer
        Dim prtoption As Integer


        ccndispchoice = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        cselect1 = "SELECT"
        cwidth1 = "3000"
        calign1 = "1"
        csalesmansql = "Select Party.Pname From Party Where Party.accounttype = 30 Order By Party.Pname"
        csalearea = "SALESMAN"
        cwidth2 = "3500"
        calign2 = "1"
        'SALE AREA SELECT
        cdistrictsql = "Select Districtname From District Order By Districtname"
        chqtr = "HEAD QTR"
        ciprdprtstr = "3500"
        cprodprtselect = "1"
        cdispchoice4 = "|SL|PARTY WISE,PRODUCT WISE,HEAD QTR/PRODUCT WISE"
        cselect4 = "SELECT"
        cwidth4 = "3500"
        calign4 = "1"
        ' One call loads all four sections. The answers are read back below from MSHFlexGrid1 to
        ' MSHFlexGrid4 of SK_FrmCusparty, in column 1 (the tick, compared with 1) and column 2
        ' (the value).
        Sk_ModCusparty.Sk_LoadCusparty(ccndispchoice, 1, cselect1, cwidth1, calign1, 1, ccn250310, 0, "", "GROUP BY SALESMAN", csalesmansql, 0, csalearea, cwidth2, calign2, 1, ccn250310, cdistrictsql, 0, chqtr, ciprdprtstr, cprodprtselect, 1, ccn250310, cdispchoice4, 1, cselect4, cwidth4, calign4, 2, ccn250310, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Two early exits: the reject box, and a grid with only its header row, meaning nothing
        ' was listed. Both close the form and the connection. The same pair follows every later
        ' dialog.
        If SK_FrmCusparty.cbCheckReject.Checked Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
        'Check Option
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                cn2cmbvar = 3
            Else
                cn2cmbvar = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                cn2cmbvar = 2
            Else
                cn2cmbvar = 3
            End If
        End If
        'Salearea
        For C_I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(C_I, 1) = 1 Then
                If iregionstr = "" Then
                    iregionstr = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(C_I, 2) & "'"
                Else
                    iregionstr = iregionstr & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(C_I, 2) & "'"
                End If
            End If
        Next C_I
        'Party
        For C_I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(C_I, 1) = 1 Then
                If ciprodselect = "" Then
                    ciprodselect = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(C_I, 2) & "'"
                Else
                    ciprodselect = ciprodselect & ",'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(C_I, 2) & "'"
                End If
            End If
        Next C_I
        ' These checks run in order, so the last ticked row of rows 1 to 3 wins. Ticks on rows 1
        ' and 3 give 3. If none is ticked, cn3cmbvar stays 0, neither branch below runs, and
        ' ccpartyselect stays empty.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            cn3cmbvar = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            cn3cmbvar = 2
        End If
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then
            cn3cmbvar = 3
        End If
        'Product Print
        If SK_FrmCusparty.Check1.Checked = True Then
            ichqoptn = 1
        Else
            ichqoptn = 0
        End If
        SK_FrmCusparty.Close()

        ' Option 1 lists parties of account type 1 and turns the chosen Pcode values into a
        ' Party.Pcode IN filter.
        If cn3cmbvar = 1 Then
            cSqlStr = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
            cprodselect = "P.CODE,PARTY NAME,HEAD QTR,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
            ciproduct = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
            ciregionselect = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
            Sk_ModCusparty.Sk_LoadCusparty(cSqlStr, 0, cprodselect, ciproduct, ciregionselect, 1, ccn250310, 1, "", "PRODUCT SELECTION", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            ' LastI acts as a flag and is set to 5 if any row is ticked. In the next loop, LastI =
            ' 0 lets every row through, so choosing nothing means all listed codes are used.
            LastI = 0
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    LastI = 5
                    Exit For
                End If
            Next C_I
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If LastI = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    ' Codes are joined with commas and no quotes, for example 12,15,40, so they go
                    ' straight into the IN list.
                    If cprodstr = "" Then
                        cprodstr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    Else
                        cprodstr = cprodstr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    End If
                End If
            Next C_I
            If SK_FrmCusparty.Check1.Checked = True Then
                prtoption = 1
            End If
            SK_FrmCusparty.Close()
            ccpartyselect = "Party.Pcode In (" & cprodstr & ")"
        ElseIf cn3cmbvar = 2 Or cn3cmbvar = 3 Then
            cprodselect = "NO,PRODUCT NAME,PNO,PACKING,GROUP,COMPANY"
            ciproduct = "1000,3000,2000,1000,2000,3000,2000"
            ciregionselect = "1,1,1,7,1,1,1"
            cSqlStr = "SELECT Product.Pno1 As Pno1,Product.Pname As Product,Product.Pno As Pno,Str(Product.Pack1) + ' X ' + Str(Product.Pack2) As Packing,Product.Groupname As Groupname,Party.Pname As Company From Product LEFT JOIN Party On Product.Company = Party.Pcode Order By Product.Pname"
            Sk_ModCusparty.Sk_LoadCusparty(cSqlStr, 0, cprodselect, ciproduct, ciregionselect, 1, ccn250310, 1, "", "PARTY SELECTION", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            ' Same flag logic as in the first branch: no ticks means every listed Pno1 is
            ' included.
            LastI = 0
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    LastI = 5
                    Exit For
                End If
            Next C_I
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If LastI = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    If cparties = "" Then
                        cparties = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    Else
                        cparties = cparties & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    End If
                End If
            Next C_I
            If SK_FrmCusparty.Check1.Checked = True Then
                prtoption = 1
            End If
            SK_FrmCusparty.Close()
            ccpartyselect = "Product.Pno1 In (" & cparties & ")"
        End If

        ' When the narrowing box was ticked, the other list is shown as well. Party codes are
        ' added after a product choice, and product numbers after a party choice. Each result is
        ' appended with " And ", so both filters apply.
        If (cn3cmbvar = 2 And prtoption = 1) Or (cn3cmbvar = 3 And prtoption = 1) Then
            cSqlStr = "Select Party.Pcode As Pcode,Party.Pname As Party,District.districtname As HQR, Party.Address1 As Ad1 , Party.Address2 As Ad2, Party.city As City,Party.state As State ,District.Districtname As Dist,Party.Pincode As Pin,Party.Phone1 As Ph1,Party.Phone2 As Ph2 , Party.Phone3 As Ph3,Party.bstno as Bstno,Party.cstno As Cstno,Party.dlno As dlno,Party.faxno As fax,Party.email As Email,groupaccount.groupname As Acc , Party.contactperson As Cperson From District Right Outer Join (Party Left Outer Join groupaccount on Party.accounttype = groupaccount.groupaccno) on Party.Partydistrict = District.Districtno Where Party.accounttype = (1) Order By Party.Pname"
            cprodselect = "P.CODE,PARTY NAME,HEAD QTR,ADDRESS1,ADDRESS2,CITY,STATE,DISTRICT,PINCODE,PHONE1,PHONE2,PHONE3,LST NO,CST NO,DL NO,FAX NO,EMAIL,GROUP UNDER,CONTACT PERSON"
            ciproduct = "1000,3500,2500,3000,3000,2000,2000,2000,2000,1500,1500,1500,2000,2000,2000,2000,2000,2000,3000"
            ciregionselect = "1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1"
            Sk_ModCusparty.Sk_LoadCusparty(cSqlStr, 0, cprodselect, ciproduct, ciregionselect, 1, ccn250310, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            ' The selection is gathered the same way. cprodstr and cparties were still empty for
            ' the list being filled here, so the new IN list holds only this dialog's choices.
            LastI = 0
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    LastI = 5
                    Exit For
                End If
            Next C_I
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If LastI = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    If cprodstr = "" Then
                        cprodstr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    Else
                        cprodstr = cprodstr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    End If
                End If
            Next C_I
            If SK_FrmCusparty.Check1.Checked = True Then
                prtoption = 1
            End If
            SK_FrmCusparty.Close()
            ' The result looks like: Product.Pno1 In (3,7) And Party.Pcode In (12,15).
            ccpartyselect = ccpartyselect & " And Party.Pcode In (" & cprodstr & ")"
        ElseIf (cn3cmbvar = 1 And prtoption = 1) Then
            cprodselect = "NO,PRODUCT NAME,PNO,PACKING,GROUP,COMPANY"
            ciproduct = "1000,3000,2000,1000,2000,3000,2000"
            ciregionselect = "1,1,1,7,1,1,1"
            cSqlStr = "SELECT Product.Pno1 As Pno1,Product.Pname As Product,Product.Pno As Pno,Str(Product.Pack1) + ' X ' + Str(Product.Pack2) As Packing,Product.Groupname As Groupname,Party.Pname As Company From Product LEFT JOIN Party On Product.Company = Party.Pcode Order By Product.Pname"
            Sk_ModCusparty.Sk_LoadCusparty(cSqlStr, 0, cprodselect, ciproduct, ciregionselect, 1, ccn250310, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : ccn250310.Close() : Exit Sub
            LastI = 0
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    LastI = 5
                    Exit For
                End If
            Next C_I
            For C_I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If LastI = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 1) = 1 Then
                    If cparties = "" Then
                        cparties = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    Else
                        cparties = cparties & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(C_I, 2)
                    End If
                End If
            Next C_I
            If SK_FrmCusparty.Check1.Checked = True Then
                prtoption = 1
            End If
            SK_FrmCusparty.Close()
            ccpartyselect = ccpartyselect & " And Product.Pno1 In (" & cparties & ")"
        End If
        ' State 1 means the connection is open. It is closed here because no more dialogs follow.
        If ccn250310.State = 1 Then ccn250310.Close()
        ' The new frame takes the next stack slot. Slot 0 holds a label, and slots 1 to 13 hold
        ' everything needed to run the report again: the form, the connection string, the dates,
        ' the option codes and the filter strings.
        DispStack = DispStack + 1

        DispRecord(DispStack, 0) = "Salesman Party  product"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ccndate1
        DispRecord(DispStack, 4) = ccndate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(cn2cmbvar)
        DispRecord(DispStack, 8) = CStr(cn3cmbvar)
        DispRecord(DispStack, 9) = iregionstr
        DispRecord(DispStack, 10) = ciprodselect
        DispRecord(DispStack, 11) = cparties
        DispRecord(DispStack, 12) = ccpartyselect
        DispRecord(DispStack, 13) = CStr(ichqoptn)

        ' The report routine receives both option codes, all selection strings and the operator,
        ' and produces the output from them.
        Call SK_SalemanPartyProdReport_250310_g210318(myform, constring, ccndate1, ccndate2, cdt1, cdt2, cn2cmbvar, cn3cmbvar, iregionstr, ciprodselect, cprodstr, cparties, ccpartyselect, ichqoptn, LoginOperator)

    End Sub


End Class
