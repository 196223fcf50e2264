' Gathers the choices for an LC register report through a shared selection form, then runs
' MR_LCRegister with them. It settles the date range first, from the arguments, the company year
' range or Sk_CallDateDialog. It then shows groups and godowns, then the products of the chosen
' groups next to the parties invoiced in that range. Each grid yields comma lists, with all rows
' used when none is ticked. The final selections are recorded in DispRecord, passed to
' MR_LCRegister, and returned through retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsRenrevia4
	
	''' <summary>
	''' Every exit closes db before leaving. The early exits return nothing, and only a completed
	''' run returns retval11.
	''' </summary>
	Public Function MR_LCRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Any runtime error moves on to the next statement, so a failed Open, query or grid read
		' leaves the variables involved at their earlier values instead of ending the method.
		On Error Resume Next
		Dim ctr As Object
		Dim Selectedgroups As Integer
		Dim groupsname As Object
		Dim retval As Object
		Dim RetvalSplit() As String
		Dim RetvalSplit2() As String
		Dim i As Integer
		Dim J As Integer
		Dim k As Integer
		Dim Tempar1() As Object
		Dim discstr As String
		Dim fdt As String
		Dim edt As String
		Dim SelectedExcludes As Object
		Dim seldis As Object
		Dim Selecteddis As Object
		Dim FieldName As String
		Dim FieldWidth As String
		Dim FieldAligns As String
		Dim FieldTypes As String
		Dim FieldCaption As String
		Dim SrcFieldName As String
		Dim SrcFieldWidth As Object
		Dim SrcFieldTypes As Object
		Dim SrcHead As Object
		Dim PrdHead As Object
		Dim PrdFieldWidth As Object
		Dim PrdFieldTypes As Object
		Dim ststr As String
		Dim stqur As ADODB.Recordset
		Dim squr As String
		Dim squrgod As String
		Dim sqreg As String
		Dim sqregno1 As String
		Dim Selectedpno1 As Object
		Dim Selectedproducts As Object
		Dim Selectedpname As Object
		Dim disordername As String
		Dim ordtype As Integer
		Dim orderQuery As String
		Dim CheckStateRej As String
		Dim CheckStateClean As String
		Dim crclean As Object
		Dim crdt1 As Object
		Dim crdt2 As Object
		Dim myStep1 As Object
		Dim crpno1 As String
		Dim ronflag As Object
		Dim dt1str As String
		Dim dt2str As String
		Dim cmd1 As Object
		Dim Selectedlabels As Object
		Dim SelectedLabelQuery As String
		Dim rs As ADODB.Recordset
		Dim MasterRec1 As Recordset
		Dim QueryMaster1 As String
		Dim MasterRec2 As Recordset
		Dim QueryMaster2 As String
		Dim MasterRec3 As Recordset
		Dim QueryMaster3 As String
		Dim q1 As String
		Dim MasterRec4 As Recordset
		Dim retrtc As String
		Dim RetFlag As Boolean
		Dim ParentGroupName As String
		Dim PNAME As String
		
		Dim Selectedgodown As Object
		Dim Selectedgodownno As Object
		Dim godownno As Object
		Dim godowncount As Object
		Dim oSelectedgodownno As Object
		Dim grouplist As Object
		Dim ctr1 As Object
		
		Dim ctri As Object
		Dim pnoin As Object
		Dim pnoin1 As Object
		Dim t3 As Object
		Dim t4 As Object
		Dim CComment As String
		Dim CComment1 As String
		Dim crun As Integer
		Dim po As Object
		Dim MasterRec5 As Recordset
		Dim QueryMaster5 As String
		Dim FinYrFrom As Date
        Dim Template As Object
        Dim db As ADODB.Connection
        Dim ct1 As Object
        Dim ct2 As Object
        Dim ct3 As Object
        Dim ct4 As Object
        Dim retval3 As Boolean
		Dim objerror As New clsPmsErrorLog
        db = New Connection()
		db.Open(constring)
		'##Clear the Grids in the Calling Form
		'##Flexgrid1 clear
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.Label3.Text = ""
		myform.Text = ""
		'#####################
		
        stqur = New ADODB.Recordset
		' cdt1 and cdt2 are not declared in this method, so they are class state. The date dialog
		' below gets no dates as arguments, and the report strings are built from these two fields
		' afterwards.
		cdt1 = cddt1
		cdt2 = cddt2
		
		' When UseReportDateUniv is False, the company record supplies the default range and the
		' date dialog is always shown. Otherwise the dialog opens only when a passed date is
		' unusable.
		If UseReportDateUniv = False Then
            MasterRec3 = New Recordset()
			squr = "SELECT yearfrom, yearto,prefix From company"
			MasterRec3.Open(squr, db, ADODB.CursorTypeEnum.adOpenStatic)
			' A date is treated as missing when it is not a date or reads as a bare midnight time.
			' In that case the company yearfrom and yearto are used instead of the arguments.
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = MasterRec3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = MasterRec3.Fields("yearto").Value
                cdt1.AddDays(1)
                '''''''''''''''''''
				'Year start date
				FinYrFrom = MasterRec3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
				'''''''''''''''''''
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			MasterRec3.Close()
			' A result of 5 from the date dialog ends the method before any query runs.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				db.Close()
				Exit Function
			End If
		Else
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					db.Close()
					Exit Function
				End If
			End If
		End If
		' The month-first text form is what the party query later places inside # delimiters as
		' date literals.
		dt1str = Format(cdt1, "MM/dd/yyyy")
		dt2str = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		stqur = Nothing
        stqur = New ADODB.Recordset
		' A static cursor is used so that RecordCount gives the real number of godowns rather than
		' an unknown count.
		stqur.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", db, ADODB.CursorTypeEnum.adOpenStatic)
		If stqur.RecordCount > 0 Then
			godowncount = 0
			' When godowncount is zero the godown grid, the godown lists and the godown-based
			' product queries are all skipped.
			godowncount = stqur.RecordCount
		Else
			godowncount = 0
		End If
		If stqur.State = 1 Then
			stqur.Close()
		End If
		
		'##################Load the Grids from Querystring on the Form
		q1 = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
		FieldName = "Group,No."
		FieldWidth = "3000,800"
		FieldAligns = "1,1"
		SrcFieldName = "select GodownName,GodownNo from Godown ORDER BY GodownName"
		SrcHead = "Godown,No"
		SrcFieldWidth = "3000,800"
		SrcFieldTypes = "1,1"
		retrtc = "Select Group "
		SK_FrmCusparty.Text1.MaxLength = 5
		
		If Val(godowncount) > 0 Then
			' With godowns present, the selection form gets a second grid filled from the godown
			' query. Without godowns, only the group grid is loaded.
			Sk_LoadCusparty(q1, 0, FieldName, FieldWidth, FieldAligns, 1, db, 0, "", "", SrcFieldName, 0, SrcHead, SrcFieldWidth, SrcFieldTypes, 1, db, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
		Else
			Sk_LoadCusparty(q1, 0, FieldName, FieldWidth, FieldAligns, 1, db, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
		End If
		'#######################
		
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			db.Close()
			Exit Function
		End If
		
		'********Main Group Selected
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			db.Close()
			Exit Function
		End If
		
        groupsname = ""
        j = 0
        ' Column 1 holds the tick (1 when ticked). Column 2 is the group name, quoted into grouplist
        ' for a SQL IN list, and column 3 goes unquoted into groupsname. For example, ticking
        ' Bolts and O'Ring gives grouplist = 'Bolts','O''Ring'.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If groupsname = "" Then
                    groupsname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    groupsname = groupsname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                ' grouplist starts as Nothing, which compares equal to "" here, so the first name is
                ' added without a leading comma.
                If grouplist = "" Then
                    grouplist = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    grouplist = grouplist & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
                Selectedgroups = Selectedgroups + 1
                j = j + 1
            End If
        Next i

        ' The fallback walks every row, so an untouched grid selects every group. Selectedgroups
        ' then counts all rows, not ticked ones.
        If j = 0 Then '''''' If not selected then taken all group by default
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If groupsname = "" Then
                    groupsname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    groupsname = groupsname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                If grouplist = "" Then
                    grouplist = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    grouplist = grouplist & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
                Selectedgroups = Selectedgroups + 1
            Next i
        End If
        
		' Godown choices follow the same pattern. Column 3 goes into Selectedgodown as plain text,
		' and column 2 is quoted into Selectedgodownno. For example, ticking godowns numbered 2
		' and 7 gives '2','7'.
		If Val(godowncount) > 0 Then
			Selectedgodown = ""
			Selectedgodownno = ""
			j = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If Selectedgodown = "" Then
                        Selectedgodown = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Selectedgodown = Selectedgodown & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    If Selectedgodownno = "" Then
                        Selectedgodownno = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        Selectedgodownno = Selectedgodownno & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    Selectedgroups = Selectedgroups + 1
                    j = j + 1
                End If
			Next i
            
			If j = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Selectedgodown = "" Then
                        Selectedgodown = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Selectedgodown = Selectedgodown & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    If Selectedgodownno = "" Then
                        Selectedgodownno = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        Selectedgodownno = Selectedgodownno & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    Selectedgroups = Selectedgroups + 1
				Next i
			End If
		End If
		
		' The form is closed once its grids are read. The next Sk_LoadCusparty call fills the same
		' form again with products and parties.
		SK_FrmCusparty.Close()
		
		'########################
        If groupsname = "" Then
            MsgBox("No Group Found!!, Exiting")
            db.Close()
            Exit Function
        End If

        Selectedpno1 = "" ''''' Updating selected products

        If Val(godowncount) > 0 Then
            ' Collects the product numbers of the chosen groups that appear in sale or pack detail
            ' rows for the chosen godowns. The union of both sources is reduced to distinct rows.
            ct1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & grouplist & ") and saledetail.godownname in(" & Selectedgodownno & ")   "
            ct2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & grouplist & ") and packdetail.godownname in(" & Selectedgodownno & ")   "
            SrcFieldName = "Select distinct pname,groupname,pno1,noofcase from (" & ct1 & " union all " & ct2 & ") order by pname"

            stqur = Nothing
            stqur = New ADODB.Recordset
            stqur.Open(SrcFieldName, db, ADODB.CursorTypeEnum.adOpenStatic)
            If stqur.State = 1 Then
                If stqur.RecordCount > 0 Then
                    Do While Not stqur.EOF
                        If Selectedpno1 = "" Then
                            Selectedpno1 = CStr(stqur.Fields("pno1").Value)
                        Else
                            Selectedpno1 = Selectedpno1 & "," & CStr(stqur.Fields("pno1").Value)
                        End If
                        stqur.MoveNext()
                    Loop
                End If
            End If
        End If

        ' With godowns, the product list is the godown-linked products plus every other product of
        ' the chosen groups. For example, if the groups hold products 1 to 5 and 2 and 4 were
        ' found in the godowns, ct4 adds 1, 3 and 5. Without godowns, the list is simply every
        ' product in the chosen groups.
        If Val(godowncount) > 0 Then
            ct1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & grouplist & ") and saledetail.godownname in(" & Selectedgodownno & ")   "
            ct2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & grouplist & ") and packdetail.godownname in(" & Selectedgodownno & ")   "
            ct3 = "Select distinct pname,groupname,pno1,noofcase from (" & ct1 & " union all " & ct2 & ") "
            ' Selectedpno1 is pasted in unquoted. When it is empty, the NOT IN filter is left out,
            ' so ct4 returns the whole group.
            ct4 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from product where product.groupname in(" & grouplist & ")" & If(Selectedpno1 = "", "", " and pno1 not in (" & Selectedpno1 & ")")
            ct1 = "Select distinct pname,groupname,pno1,noofcase from (" & ct3 & " union all " & ct4 & ") order by pname"
        Else
            ct1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & grouplist & ")  order by product.pname "
        End If
        PrdHead = "Product,Group,Pno,NoofCase"
        PrdFieldWidth = "3000,2000,800,800"
        PrdFieldTypes = "1,1,1,1"
        '#############################################
        '###Loading the Grids "Porg" and "Beneficiary"
        q1 = " select distinct party.pname,party.pcode from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)  left join sale on quotation.invno=sale.lrno) left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode where SALE.invdate between # " & dt1str & "# and # " & dt2str & "# order by party.pname"
        FieldName = "PARTY,PCODE" : FieldWidth = "2500,1200" : FieldAligns = "1,1"
        SrcFieldName = "|SL|Transacted,All" : SrcHead = "PARTY,PCODE" : SrcFieldWidth = "2500,1200" : SrcFieldTypes = "1,1"
        retrtc = "Select PARTY "
        SK_FrmCusparty.Text1.MaxLength = 5
        ' A single call loads the product grid from ct1 and the party grid from q1, plus a third
        ' option grid that is read later as MSHFlexGrid3.
        Sk_LoadCusparty(ct1, 0, PrdHead, PrdFieldWidth, PrdFieldTypes, 1, db, 0, "", "Show Qty In Upper Limit", q1, 0, FieldName, FieldWidth, FieldAligns, 1, db, SrcFieldName, 1, SrcHead, SrcFieldWidth, SrcFieldTypes, 2, db, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        '#### Ending the loading of the Grids "PORG" and "Beneficiary"
        '#######Selecting the Porg
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            db.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            db.Close()
            Exit Function
        End If

        Selectedproducts = ""
        Selectedlabels = ""

        ' For each ticked product, column 4 feeds Selectedproducts and column 5 feeds
        ' Selectedlabels. Column 2 is quoted into Selectedpname with embedded apostrophes doubled.
        j = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If Selectedproducts = "" Then
                    Selectedproducts = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                Else
                    Selectedproducts = Selectedproducts & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                End If
                If Selectedlabels = "" Then
                    Selectedlabels = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                Else
                    Selectedlabels = Selectedlabels & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                End If
                If Selectedpname = "" Then
                    Selectedpname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    Selectedpname = Selectedpname & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
                Selectedgroups = Selectedgroups + 1
                j = j + 1
            End If
        Next i
        ' As with groups, no tick means every product row is taken.
        If j = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Selectedproducts = "" Then
                    Selectedproducts = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                Else
                    Selectedproducts = Selectedproducts & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                End If
                If Selectedlabels = "" Then
                    Selectedlabels = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                Else
                    Selectedlabels = Selectedlabels & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 5)
                End If
                If Selectedpname = "" Then
                    Selectedpname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                Else
                    Selectedpname = Selectedpname & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                End If
                Selectedgroups = Selectedgroups + 1
            Next i
        End If
        ' After the fallback, this list is empty only if column 4 was blank on every row.
        If Selectedproducts = "" Then
            MsgBox("No Transaction Found!!, Exiting")
            db.Close()
            Exit Function
        End If
        '***************Beneficiary selection
        crpno1 = ""
        j = 0
        ' A party grid with only its header ends the method without a message, unlike the
        ' empty-list checks around it.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            db.Close()
            Exit Function
        End If
        ' Party codes come from column 3 unquoted, and all rows are used when none is ticked.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If crpno1 = "" Then
                    crpno1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    crpno1 = crpno1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                Selectedgroups = Selectedgroups + 1
                j = j + 1
            End If
        Next i
        If j = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If crpno1 = "" Then
                    crpno1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    crpno1 = crpno1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                Selectedgroups = Selectedgroups + 1
            Next i
        End If
        If crpno1 = "" Then
            MsgBox("No Party Found!!, Exiting")
            db.Close()
            Exit Function
        End If
        '********************End Selection
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then '''''''' GOING ON
            crun = 1
        Else
            crun = 0
        End If
        retval3 = False

        If SK_FrmCusparty.Check1.Checked = True Then
            retval3 = True
        Else
            retval3 = False
        End If

        SK_FrmCusparty.Close()
        '#####Load the values in the Call Fields and call the Calling Form 
        DispStack = DispStack + 1
        ' The row records the report tag, the form, the connection string, both date forms and
        ' every selection, in the same order as the arguments to MR_LCRegister. DispRecord holds
        ' an array reference, so the caller sees the new row.
        DispRecord(DispStack, 0) = "LC REGISTER" & "|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt1str
        DispRecord(DispStack, 4) = dt2str
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = crpno1
        DispRecord(DispStack, 8) = CStr(crun)
        DispRecord(DispStack, 9) = CStr(groupsname)
        DispRecord(DispStack, 10) = CStr(grouplist)
        DispRecord(DispStack, 11) = CStr(Selectedproducts)
        DispRecord(DispStack, 12) = CStr(Selectedpname)
        DispRecord(DispStack, 13) = CStr(Selectedlabels)
        DispRecord(DispStack, 14) = retval3
        DispRecord(DispStack, 15) = CStr(Selectedgodown)
        DispRecord(DispStack, 16) = CStr(Selectedgodownno)
        '##
        Call MR_LCRegister(myform, constring, dt1str, dt2str, cdt1, cdt2, crpno1, crun, groupsname, grouplist, Selectedproducts, Selectedpname, Selectedlabels, retval3, Selectedgodown, Selectedgodownno, LoginOperator, RptMenuPath, RptLegend, letterformat)
        '##
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The connection is closed here and before each early exit.
        db.Close()
        MR_LCRegister_Main = retval11
        Exit Function
	End Function
End Class
