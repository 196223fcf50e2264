' Gathers options for a sales register report through two selection dialogs and turns them into
' SQL filters. It then either returns a tax query or runs the register with the chosen settings.
' The date range comes first, from the arguments or from the company's year bounds. The first
' SK_FrmCusparty dialog picks transaction types, bill series and calculation and discount options,
' and the chosen types decide which tax accounts a UNION ALL query gathers. Those accounts become
' the party list of a second dialog, which picks display options. When that dialog's Check1 is
' ticked, the result is the string from RG_SaleRQuery. Otherwise every setting is written to a new
' DispRecord row, SalesRegisterR runs, and retval11 is returned with the row index and the array.
Partial Public Class PmsRenrevia4
    Public Function SalesRegisterR_Main(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution continues. A failed query or grid read
        ' therefore leaves variables at their earlier values instead of raising an error.
        On Error Resume Next

        Dim ssale As Object
        Dim stout As Object
        Dim scdt As Object
        Dim ssrt As Object
        Dim spur As Object
        Dim spurrt As Object
        Dim fdat As Object
        Dim tdat As Object
        Dim i_serrpt As Object
        Dim truncpty As Integer
        Dim TruncTran As Integer
        Dim TruncItem As Integer
        Dim sql As Object
        Dim getsale As Object
        Dim gettout As Object
        Dim getcdt As Object
        Dim getsrt As Object
        Dim getitem As Object
        Dim getcolumn As Object
        Dim getgroup As Object
        Dim getyear As Object
        Dim uquery As Object
        Dim unionquery As Object
        Dim showtaxdetail As Boolean
        Dim r As Object
        Dim calon As Object
        Dim multidisc As Object
        Dim sge As Object
        Dim no As Object
        Dim vat_acc As Object
        Dim tout_acc As Object
        Dim cdt_acc As Object
        Dim srt_acc As Object
        Dim pur_acc As Object
        Dim purrt_acc As Object
        Dim GetString As Object
        Dim Accname As Object
        Dim acc_cd As String
        Dim rgquery As String
        Dim errlog As clsPmsErrorLog = New clsPmsErrorLog
        Dim cn As ADODB.Connection = New ADODB.Connection
        Dim dtaTaxValue As System.Data.DataTable
        'OPEN DATABASE CONNECTION.
        cn.Open(constring)
        ' Empties the caller's grid of rows and columns before any options are gathered.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim AccQuery As String = ""
        cdt1 = cddt1
        cdt2 = cddt2

        ' An unset Date compares equal to CDate("12:00:00 AM"), so a blank or default argument is
        ' detected here. Such dates are replaced by the company table's yearfrom and yearto.
        If UseReportDateUniv = False Then
            Dim rstYear As New ADODB.Recordset
            'GET THE YEAR DATE IN PRESENT RECORD
            sql = _
                "SELECT yearfrom, yearto,prefix From company"

            rstYear.Open(sql, cn, 3)
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rstYear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstYear.Fields("yearto").Value
                cdt1.AddDays(1)
                ' h_cdt1 keeps the year start; it is passed on to SalesRegisterR and stored in
                ' record column 17.
                h_cdt1 = rstYear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rstYear.Close()
            ' A dialog result of 5 closes the connection and leaves without setting a return
            ' value. In this branch the dialog is shown every time; in the Else branch only when a
            ' date is blank.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The backslashes force literal slashes in month/day/year order, so the text fits between
        ' the # date delimiters used in the Access-style queries below, whatever the regional
        ' settings.
        fdat = Format(cdt1, "MM\/dd\/yyyy")
        tdat = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' Selection flags, where 1 means the type is included. ssrt, spur and spurrt are only ever
        ' set to 0 in this function but are still passed on.
        ssale = 0
        stout = 0
        scdt = 0
        ssrt = 0
        spur = 0
        spurrt = 0

        ' Argument lists for the first dialog. Its first grid's rows 1 to 3 are read back in this
        ' order as sale, transfer-out and credit return, and uquery fills the series grid with
        ' SALE and TOUT bill series.
        sql = "|SL|Sale, Transferout,Credit Return"
        getsale = "SELECT TYPE"
        gettout = "2000"
        getcdt = "1"
        uquery = _
            "SELECT BILLSERIES.SERIESNAME, BILLSERIES.SERIALNO FROM BILLSERIES " &
            "where BillType='SALE' OR BillType='TOUT' "

        getgroup = "SERIES NAME, SERIES NO"
        getcolumn = "3000,2000"
        getitem = "1,1"

        getyear = "|SL|SALE AMT, NET AMT, ON AMT"
        getsrt = "SELECT TYPE"

        Sk_LoadCusparty(sql, 1, "Select Type", "3000", "1", 1, cn, 0, "", "SHOW DAY TOTAL", uquery, 0, getgroup, getcolumn, getitem, 1, cn, getyear, 1, getsale, gettout, getcdt, 2, cn, "With Multi Discount,Hide SALE/TOUT/CDT Word", 1, "SELECT MULTI DISCOUNT", "5000", "1", 1, cn)

        ' A ticked reject box closes the connection and ends the function with no return value.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else
            If (SK_FrmCusparty.cbCheckReject.Checked) = True Then
                Exit Function
            End If

            ' A grid holding only its header row offers nothing to choose, so the form and
            ' connection are closed.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then ssale = 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then stout = 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then scdt = 1

            ssrt = 0
            spurrt = 0

            ' With no type ticked, all three types are treated as selected. After this at least
            ' one of ssale, stout and scdt is 1, so unionquery below always gets a value.
            If ssale = 0 And stout = 0 And scdt = 0 And ssrt = 0 And spurrt = 0 Then
                ssale = 1
                stout = 1
                scdt = 1
            End If

            ' i_serrpt counts ticked series rows, including ticked rows whose name is blank.
            i_serrpt = 0
            'if any one checked 

            For no = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                ' Each ticked, named series adds an OR'ed prefix match on both invoice number and
                ' series name. Ticking A and B gives " sale.INVNO LIKE 'A%' OR sale.INVNO LIKE
                ' 'B%' ". Apostrophes are doubled so the name stays a valid SQL literal.
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 1) = 1 Then
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2) <> "" Then
                        If acc_cd = "" Then
                            acc_cd = " sale.INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%'"
                        Else
                            acc_cd = acc_cd & " OR sale.INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%' "
                        End If
                        'appended on 13/02/2011
                        If GetString = "" Then
                            GetString = " sale.seriesname LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%'"
                        Else
                            GetString = GetString & " OR sale.seriesname LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%' "
                        End If
                    End If
                    i_serrpt = i_serrpt + 1
                End If
            Next

            ' With no series ticked, every named series is added, so the filter covers them all.
            If i_serrpt = 0 Then
                For no = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2) <> "" Then
                        If acc_cd = "" Then
                            acc_cd = " sale.INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%'"
                        Else
                            acc_cd = acc_cd & " OR sale.INVNO LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%' "
                        End If
                        'appended on 13/02/2011
                        If GetString = "" Then
                            GetString = " sale.seriesname LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%'"
                        Else
                            GetString = GetString & " OR sale.seriesname LIKE '" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(no, 2), "'", "''") & "%' "
                        End If
                    End If
                Next
            End If

            ' Only one calculation choice survives: row 1 wins over row 2, and 3 is used when
            ' neither is ticked.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                calon = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                calon = 2
            Else
                calon = 3
            End If

            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                multidisc = 1
            Else
                multidisc = 0
            End If

            Dim IsLASTBILL As Boolean  '20 FEB 2011
            IsLASTBILL = False

            ' Row 2 is read only when the grid has it, so a short option grid leaves IsLASTBILL
            ' False.
            If SK_FrmCusparty.MSHFlexGrid4.Rows > 2 Then
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then IsLASTBILL = True
            End If

            ' The tax-detail flag is captured here because the form is closed next and reloaded by
            ' the second dialog.
            If SK_FrmCusparty.Check1.Checked = True Then
                showtaxdetail = True
            Else
                showtaxdetail = False
            End If
            SK_FrmCusparty.Close()
            vat_acc = ""
            tout_acc = ""
            cdt_acc = ""
            srt_acc = ""
            pur_acc = ""
            purrt_acc = ""
            AccQuery = ""

            Dim sqlb As ADODB.Recordset

            sqlb = New ADODB.Recordset

            ' Each selected type adds a query for the distinct tax accounts that its detail lines
            ' used within the date range. Credit lines join on taxtype, while the others join on
            ' taxper.
            If (ssale = 1) Then

                vat_acc = "select distinct taxplan.account as acc_cd from " &
                          "(sale inner join saledetail on sale.invno=saledetail.invno) " &
                          "inner join taxplan on saledetail.taxper=taxplan.taxname " &
                          "where sale.invdate between #" & fdat & "# and #" & tdat & "# "

            End If

            If (stout = 1) Then

                tout_acc = "select distinct taxplan.account as acc_cd from " &
                          "(transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) " &
                          "inner join taxplan on transferoutdetail.taxper=taxplan.taxname " &
                          "where transferout.invdate between #" & fdat & "# and #" & tdat & "# "

            End If

            If (scdt = 1) Then

                cdt_acc = "select distinct taxplan.account as acc_cd from " &
                          "(credit inner join creditdetail on credit.creditno=creditdetail.creditno) " &
                          "inner join taxplan on creditdetail.taxtype=taxplan.taxname " &
                          "where credit.creditdate between #" & fdat & "# and #" & tdat & "# "

            End If

            ' Joins whichever sub-queries exist. For example, sale plus credit gives vat_acc union
            ' all cdt_acc, and a single type uses its query alone.
            If (ssale = 1 And stout = 1 And scdt = 1) Then
                unionquery =
                    vat_acc & " union all " & tout_acc & " union all " & cdt_acc
            Else
                If (ssale = 1 And stout = 1) Then
                    unionquery = vat_acc & " union all " & tout_acc
                Else
                    If (ssale = 1 And scdt = 1) Then
                        unionquery = vat_acc & " union all " & cdt_acc

                    Else
                        If (stout = 1 And scdt = 1) Then
                            unionquery = tout_acc & " union all " & cdt_acc
                        Else
                            If ssale = 1 Then
                                unionquery = vat_acc
                            Else
                                If stout = 1 Then
                                    unionquery = tout_acc
                                Else
                                    If scdt = 1 Then
                                        unionquery = cdt_acc
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' UNION ALL keeps an account once per type, so this outer DISTINCT reduces it to one
            ' row.
            AccQuery = "select distinct acc_cd from (" & unionquery & ")"
            Accname = ""

            dtaTaxValue = New System.Data.DataTable
            ' The OleDb adapter opens and closes its own connection during Fill, separate from the
            ' ADODB connection cn.
            Using sqlDataAdapter As Object = New System.Data.OleDb.OleDbDataAdapter(AccQuery, New System.Data.OleDb.OleDbConnection(constring.ToString()))
                'Filling the table.
                sqlDataAdapter.Fill(dtaTaxValue)
            End Using

            Dim nums As IEnumerable(Of Object) = dtaTaxValue.Rows.Cast(Of Object)()
            ' Account codes are joined with commas and later inserted unquoted into the PCODE IN
            ' list; codes 101 and 205 become "101,205".
            Dim alldata As Object = String.Join(",", nums.Select(Function(row) row.item("acc_cd")).ToArray())
            Accname = alldata.ToString()
            alldata = ""
            dtaTaxValue.Dispose()

            ' An empty list means no selected type had taxed lines in the range, so the user is
            ' told and the function stops.
            If Accname = "" Then
                MsgBox("No Transaction Exist")
                cn.Close()
                Exit Function
            End If

            ' The second dialog lists parties of account type 20 whose code is among the gathered
            ' accounts, ordered by name. The code column is read back as column 3 below.
            sql = "SELECT distinct party.pname,party.pcode FROM party " &
                         " WHERE party.accounttype=20 AND PCODE IN (" & Accname & ")" &
                         " ORDER BY party.pname"

            ' Option captions whose positions match grid rows 1 to 7, which are read below in this
            ' same order.
            uquery = "SHOW NO OF CASE,SHOW PRODUCT DETAIL,SHOW TAX WISE FREE PRODUCTS,|SL|TRANSACTED TAX ONLY,REGISTER PARTY,UNREGISTER PARTY,WITHOUT ZERO RATED TAX"
            Sk_LoadCusparty(sql, 0, "SELECT TAX,CODE", "3000,1000", "1,1", 1, cn, 1, "", "Window Preview", uquery, 1, "", "4000", "1", 1, cn)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            Dim showproductdetail As Boolean '5.9.09
            Dim showwithoutgst As Boolean '5.9.09 hiding zero rated gst
            Dim showtaxperiod As Boolean '5.9.09
            Dim showtaxacwise As Boolean '5.9.09
            Dim shownocase As Boolean '5.9.09

            shownocase = False
            TruncTran = 0
            truncpty = 0
            TruncItem = 0
            showwithoutgst = False

            If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1) Then showproductdetail = True
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then showtaxperiod = True
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then showtaxacwise = True
            ' Each of these two flags is reassigned right after its tick is read. showtaxacwise
            ' ends False and shownocase ends True whatever the user chose.
            showtaxacwise = False
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(4, 1) = 1 Then shownocase = True
            shownocase = True
            ' Rows 5 and 6 both set TruncTran. Row 5 adds truncpty and row 6 adds TruncItem, and
            ' both rows can be ticked together.
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(5, 1) = 1 Then
                TruncTran = 1
                truncpty = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(6, 1) = 1 Then
                TruncTran = 1
                TruncItem = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(7, 1) = 1 Then
                showwithoutgst = True
            End If
            i_serrpt = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' sge becomes the comma-joined codes of the ticked rows, such as "12,40", and i_serrpt
            ' is reused as their count. With none ticked, every listed code is taken.
            For no = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(no, 1) = 1 Then
                    If sge = "" Then
                        sge = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(no, 3)
                    Else
                        sge = sge & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(no, 3)
                    End If
                    i_serrpt = i_serrpt + 1
                End If
            Next
            If i_serrpt = 0 Then
                For no = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If sge = "" Then
                        sge = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(no, 3)
                    Else
                        sge = sge & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(no, 3)
                    End If
                    i_serrpt = i_serrpt + 1
                Next
            End If
            ' The ADODB connection is closed before reporting; the routines called below receive
            ' constring instead.
            cn.Close()

            ' Check1 of the second dialog chooses the tax-value path instead of the register.
            If SK_FrmCusparty.Check1.Checked = True Then
                RG_GetSaleRTaxValue(constring, fdat, tdat, calon, acc_cd, ssale, stout) '14.2.2011
            Else
                ' DispStack is passed by value, so the incremented index reaches the caller only
                ' through retval11. DispRecord is an array, so the writes below land in the
                ' caller's array. Columns 0 to 29 must keep this layout.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "SALES REGISTER|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = CStr(fdat)
                DispRecord(DispStack, 6) = CStr(tdat)
                DispRecord(DispStack, 7) = CStr(ssale)
                DispRecord(DispStack, 8) = CStr(stout)
                DispRecord(DispStack, 9) = CStr(scdt)
                DispRecord(DispStack, 10) = CStr(ssrt)
                DispRecord(DispStack, 11) = CStr(spur)
                DispRecord(DispStack, 12) = CStr(spurrt)
                DispRecord(DispStack, 13) = acc_cd
                DispRecord(DispStack, 14) = CStr(calon)
                DispRecord(DispStack, 15) = CStr(showtaxdetail)
                DispRecord(DispStack, 16) = CStr(multidisc)
                DispRecord(DispStack, 17) = CStr(h_cdt1)
                DispRecord(DispStack, 18) = CStr(sge)
                DispRecord(DispStack, 19) = CStr(showproductdetail)
                DispRecord(DispStack, 20) = CStr(showtaxperiod)
                DispRecord(DispStack, 21) = CStr(showtaxacwise)
                DispRecord(DispStack, 22) = CStr(shownocase)
                DispRecord(DispStack, 23) = CStr(TruncTran)
                DispRecord(DispStack, 24) = CStr(truncpty)
                DispRecord(DispStack, 25) = CStr(TruncItem)
                DispRecord(DispStack, 26) = CStr(showwithoutgst)
                DispRecord(DispStack, 27) = CStr(Accname)
                DispRecord(DispStack, 28) = i_serrpt
                DispRecord(DispStack, 29) = CStr(GetString) '14.2.2011

                ' The arguments follow the same order as the stored columns. The operator, menu
                ' path, legend and IsLASTBILL are added but are not kept in the record.
                SalesRegisterR(myform, constring, cdt1, cdt2, fdat, tdat, ssale, stout, scdt, ssrt, spur, spurrt,
                               acc_cd, calon, showtaxdetail, multidisc, h_cdt1, sge, showproductdetail, showtaxperiod,
                               showtaxacwise, shownocase, TruncTran, truncpty, TruncItem, showwithoutgst,
                               Accname, i_serrpt, GetString, LoginOperator, RptMenuPath, RptLegend,
                               IsLASTBILL)

            End If

            SK_FrmCusparty.Close()

            ' r encodes the types for RG_SaleRQuery: 3 for sale plus transfer-out, 1 for sale
            ' only, 2 for transfer-out only, and 0 otherwise. Credit is not counted, and this path
            ' returns the query text instead of retval11.
            If SK_FrmCusparty.Check1.Checked = True Then
                r = 0
                If ssale = 1 And stout = 1 Then
                    r = 3
                ElseIf ssale = 1 Then
                    r = 1
                ElseIf stout = 1 Then
                    r = 2
                End If

                rgquery = RG_SaleRQuery(constring, fdat, tdat, r, acc_cd)
                SalesRegisterR_Main = rgquery
                Exit Function

            End If

            ' retval11 is refilled under key "1" with the new stack index and key "2" with the
            ' updated record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            SalesRegisterR_Main = retval11
        End If
    End Function
End Class
