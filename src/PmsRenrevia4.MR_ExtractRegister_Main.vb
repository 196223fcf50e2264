' Collects the filters for a warehouse stock register extract through two rounds of the shared
' selection form, then runs the report and records the chosen filters in a dispatch record. The
' date range comes first, either from the company table's yearfrom/yearto or from a date dialog.
' The first round picks groups and, when any godown row exists, godowns. Those choices narrow the
' product list offered in the second round, where the user picks products, the All/Transacted
' option and a check box. Each round turns the checked grid rows into comma lists and falls back
' to every row when none is checked; cancel, reject and empty paths return Nothing.
Imports ADODB
Imports System.Collections.Specialized

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Both DispStack and DispRecord are passed ByVal. The incremented stack index reaches the
    ''' caller only through the returned retval11. Writes into DispRecord are visible to the caller
    ''' when it holds an array, because an array is passed by reference value.
    ''' </summary>
    Function MR_ExtractRegister_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                          ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object


        ' A connection that cannot open raises to the caller. After it, any failing statement is
        ' skipped and execution continues with the next one, so a failed query leaves its recordset
        ' closed; the State checks further down rely on that.
        On Error GoTo 0
        Dim ccnt As Object
        Dim errlog As New clsPmsErrorLog

        Dim cn1 As New ADODB.Connection

        cn1.Open(constring)
        On Error Resume Next
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.Text = ""

        Dim cstring, cstring2, cqurystr As String
        Dim caps1, widths1, aligns1 As String
        Dim caps2, widths2, aligns2 As String
        Dim optlist, optcaps, optwidths, optaligns As String
        Dim cdatefrom, cdtto As String
        Dim Cproduct1, cpcProd As String
        Dim da As Date
        Dim i, ccnt1, ccnt18 As Integer
        Dim rs5 As New ADODB.Recordset
        Dim pProductnames, pNumbers, CgProdCode, cpc, cReclprod, cgname As String
        Dim cqury1, cqury2, cqury3, cqury4 As String

        ' cdt1 and cdt2 are not declared in this method, so they are shared state. The date
        ' dialog, the report call and DispRecord all read them after this point.
        cdt1 = cddt1
        cdt2 = cddt2

        ' UseReportDateUniv is an Object, so this comparison is late bound. Only a value equal to
        ' False takes the company-year branch.
        If UseReportDateUniv = False Then
            Dim rstdate As New ADODB.Recordset
            cqurystr = "SELECT yearfrom, yearto,prefix From company"
            rstdate.Open(cqurystr, cn1, CursorTypeEnum.adOpenStatic)

            ' An unset Date equals midnight of its default day, so a caller that passes no dates
            ' matches CDate("12:00:00 AM"). For example, cddt1 = Nothing makes cdt1 fall back to
            ' the company's yearfrom.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then

                ' The range falls back to the company table's yearfrom and yearto. The recordset
                ' must return at least one row for these reads to succeed.
                cdt1 = rstdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstdate.Fields("yearto").Value
                cdt1.AddDays(+1)

                da = rstdate.Fields("yearfrom").Value

                cdt1.AddDays(-1)
            Else

                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rstdate.Close()

            ' In this branch the date dialog is shown even when valid dates were passed in. A
            ' return of 5 ends the function with Nothing after closing the connection.
            If (Sk_CallDateDialog(constring, 0)) = 5 Then
                cn1.Close()
                Exit Function

            End If
        Else
            ' When UseReportDateUniv is not False, the dialog appears only if either date is
            ' unset. Otherwise the passed dates are used as they are.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If (Sk_CallDateDialog(constring, 0)) = 5 Then
                    cn1.Close()
                    Exit Function
                End If
            End If

        End If 'UseReportDateUniv is False

        ' The MM/dd/yyyy strings are stored in DispRecord and passed to the report alongside the
        ' raw dates. For example, 1 April 2023 becomes "04/01/2023".
        cdatefrom = Format(cdt1, "MM/dd/yyyy")
        cdtto = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        rs5 = Nothing
        rs5 = New ADODB.Recordset
        ' This query only counts godowns. ccnt decides whether the godown grid, the godown filter
        ' and the per-godown product queries are used at all.
        rs5.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", cn1, CursorTypeEnum.adOpenStatic)
        If rs5.RecordCount > 0 Then
            ccnt = 0
            ccnt = rs5.RecordCount
        Else
            ccnt = 0
        End If
        ' The State check matters under Resume Next: if the Open failed, the recordset is still
        ' closed and Close is skipped.
        If rs5.State = 1 Then
            rs5.Close()
        End If

        '*************************************************************************************************************
        cstring = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        caps1 = "Group,No."
        widths1 = "3000,800"
        aligns1 = "1,1"

        ' cstring2 is reused. Here it feeds the godown grid of the first dialog; later it holds
        ' the product query for the second dialog.
        cstring2 = "select GodownName,GodownNo from Godown ORDER BY GodownName"
        caps2 = "Godown,No"
        widths2 = "3000,800"
        aligns2 = "1,1"

        SK_FrmCusparty.Text1.MaxLength = 5
        If Val(ccnt) > 0 Then
            ' When godowns exist, the first dialog gets a second grid filled from cstring2.
            ' Without godowns that grid is left empty and only groups are offered.
            Sk_LoadCusparty(cstring, 0, caps1, widths1, aligns1, 1, cn1, 0, "", "", cstring2, 0, caps2, widths2, aligns2, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Else
            Sk_LoadCusparty(cstring, 0, caps1, widths1, aligns1, 1, cn1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        End If

        ' A checked reject box abandons the selection. It goes to last1, which closes the
        ' connection and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            GoTo last1
        End If


        '*************************************************************************************************************************************

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ' A grid with only its header row means no groups exist, so there is nothing to
            ' report.
            cn1.Close()
            Exit Function
        End If
        pProductnames = ""
        ccnt1 = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' A row counts as selected when column 1 reads 1. Column 2 values are quoted, with
            ' embedded apostrophes doubled, because they are compared below with
            ' product.groupname; column 3 values go unquoted into pProductnames.
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                If pProductnames = "" Then
                    pProductnames = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    pProductnames = pProductnames & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If

                If pNumbers = "" Then
                    pNumbers = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    pNumbers = pNumbers & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                End If
                ccnt18 = ccnt18 + 1
                ccnt1 = ccnt1 + 1
            End If
        Next

        'IF nothing selected as clicked by user, the we take all Product Names
        If ccnt1 = 0 Then
            ' With nothing checked, every group row is taken. For example, three unchecked rows
            ' give three entries in both lists.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If pProductnames = "" Then
                    pProductnames = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    pProductnames = pProductnames & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If

                If pNumbers = "" Then
                    pNumbers = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    pNumbers = pNumbers & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                End If
                ccnt18 = ccnt18 + 1
            Next
        End If


        '************** Godown 
        If Val(ccnt) > 0 Then
            CgProdCode = ""
            cpc = ""
            ccnt1 = 0
            ' The godown grid is read the same way. Quoted column 2 values go into cpc, which is
            ' matched below with saledetail and packdetail godownname; column 3 values go into
            ' CgProdCode.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                    If CgProdCode = "" Then
                        CgProdCode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        CgProdCode = CgProdCode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If

                    If cpc = "" Then
                        cpc = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        cpc = cpc & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    ccnt18 = ccnt18 + 1
                    ccnt1 = ccnt1 + 1
                End If
            Next

            'IF nothing selected as clicked by user, the we take all Godown Names
            If ccnt1 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If CgProdCode = "" Then
                        CgProdCode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        CgProdCode = CgProdCode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If

                    If cpc = "" Then
                        cpc = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        cpc = cpc & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    ccnt18 = ccnt18 + 1
                Next
            End If

        End If

        ' Both grids have been read by this point. The next Sk_LoadCusparty call fills the same
        ' form again.
        SK_FrmCusparty.Close()


        ' An empty list here means no usable group text was found even after the fall-back to all
        ' rows.
        If pProductnames = "" Then
            MsgBox("No Group Found!!, Exiting")
            cn1.Close()
            Exit Function
        End If


        cReclprod = ""

        If Val(ccnt) > 0 Then

            ' This collects products of the chosen groups that have sale or pack detail rows in
            ' the chosen godowns. Their pno1 values become an unquoted comma list in cReclprod.
            cqury1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from " & _
            " (product left join saledetail  on product.pno1=saledetail.pno1)" & _
             "left join godown on saledetail.godownname=godown.godownname " & _
            "where product.groupname in" & _
            "(" & pNumbers & ") and saledetail.godownname in(" & cpc & ")   "

            cqury2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from " & _
            " (product left join packdetail  on product.pno1=packdetail.pno1)" & _
            "left join godown on packdetail.godownname=godown.godownname " & _
            "where product.groupname in" & _
            "(" & pNumbers & ") and packdetail.godownname in(" & cpc & ")   "

            cstring2 = "Select distinct pname,groupname,pno1,noofcase from (" & cqury1 & " union all " & cqury2 & ") order by pname"

            rs5 = Nothing
            rs5 = New ADODB.Recordset

            rs5.Open(cstring2, cn1, CursorTypeEnum.adOpenStatic)

            ' If the union query failed, the recordset stays closed, cReclprod stays empty and the
            ' NOT IN clause below is omitted.
            If rs5.State = 1 Then
                If rs5.RecordCount > 0 Then
                    Do While rs5.EOF = False
                        If cReclprod = "" Then
                            cReclprod = CStr(rs5.Fields("pno1").Value)
                        Else
                            cReclprod = cReclprod & "," & CStr(rs5.Fields("pno1").Value)
                        End If

                        rs5.MoveNext()
                    Loop

                End If
            End If
        End If

        ''--------------------------------------------------------------------------------
        If Val(ccnt) > 0 Then

            cqury1 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from " & _
                       " (product left join saledetail  on product.pno1=saledetail.pno1)" & _
                        "left join godown on saledetail.godownname=godown.godownname " & _
                       "where product.groupname in" & _
                       "(" & pNumbers & ") and saledetail.godownname in(" & cpc & ")   "


            cqury2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from " & _
            " (product left join packdetail  on product.pno1=packdetail.pno1)" & _
            "left join godown on packdetail.godownname=godown.godownname " & _
            "where product.groupname in" & _
            "(" & pNumbers & ") and packdetail.godownname in(" & cpc & ")   "

            cqury3 = "Select distinct pname,groupname,pno1,noofcase from (" & cqury1 & " union all " & cqury2 & ") "

            ' cqury4 adds the group's products that are not already found in cReclprod. The
            ' distinct union with cqury3 therefore lists every product of the chosen groups once,
            ' ordered by pname.
            cqury4 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from product where product.groupname in" & _
            "(" & pNumbers & ")" & If(cReclprod = "", "", " and pno1 not in (" & cReclprod & ")")

            cstring2 = "Select distinct pname,groupname,pno1,noofcase from (" & cqury3 & " union all " & cqury4 & ") order by pname"

        Else
            ' Without godowns, the product list is simply every product in the chosen groups.
            cstring2 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in" & _
            "(" & pNumbers & ")  order by product.pname "

        End If

        ' caps2, widths2 and aligns2 are reused to describe the four product columns of the second
        ' dialog.
        caps2 = "Product,Group,Pno,NoofCase"
        widths2 = "3000,2000,800,800"
        aligns2 = "1,1,1,1"

        ''Set Grid of Cusparty at Runttime for Product Code
        optlist = "|SL|All,Transacted"
        ' These settings build the second grid from the option list in optlist. Its entries All and
        ' Transacted become rows 1 and 2, which row 2 is read against below.
        optcaps = "Select:"
        optwidths = "1200"
        optaligns = "1"

        ' The label "Show Qty In Upper Limit" belongs to the check box read later as Check1. The
        ' option grid is built from optlist.
        Sk_LoadCusparty(cstring2, 0, caps2, widths2, aligns2, 1, cn1, 0, "", "Show Qty In Upper Limit", optlist, 1, optcaps, optwidths, optaligns, 2, _
                                cn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, _
                                False, "Product Selection ", "", "", False)


        '**** FOR PRODUCTS
        '*******************************************************

        If SK_FrmCusparty.cbCheckReject.Checked Then
            GoTo last1
        End If

        cgname = ""
        ccnt1 = 0

        ' Checked product rows supply three lists: column 4 unquoted into Cproduct1, column 5 into
        ' cgname, and column 2 quoted into cpcProd. Cproduct1 and cpcProd start as Nothing, which
        ' compares equal to "".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                If Cproduct1 = "" Then
                    Cproduct1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                Else
                    Cproduct1 = Cproduct1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                End If
                '*******************
                If cgname = "" Then
                    cgname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                Else
                    cgname = cgname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                End If

                If cpcProd = "" Then
                    cpcProd = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    cpcProd = cpcProd & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                End If

                ccnt18 = ccnt18 + 1
                ccnt1 = ccnt1 + 1
            End If
        Next

        'IF nothing selected as clicked by user, the we take all Product Names
        If ccnt1 = 0 Then
            ' If no product is checked, all listed products are taken, mirroring the group
            ' fall-back.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Cproduct1 = "" Then
                    Cproduct1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                Else
                    Cproduct1 = Cproduct1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                End If
                '*******************
                If cgname = "" Then
                    cgname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                Else
                    cgname = cgname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                End If

                If cpcProd = "" Then
                    cpcProd = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    cpcProd = cpcProd & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                End If
                ccnt18 = ccnt18 + 1
            Next
        End If

        Dim WithTransction As Boolean
        Dim ClickResult As Boolean

        WithTransction = False
        ' Row 2 of the option grid is the Transacted entry. When its column 1 reads 1, the report
        ' is asked for transacted items only; otherwise All applies.
        If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1)) = 1 Then
            WithTransction = True
        End If

        ClickResult = False
        If SK_FrmCusparty.Check1.Checked = True Then

            ClickResult = True
        Else
            ClickResult = False
        End If
        ' The form is closed only after both grids and Check1 have been read, because those values
        ' come from its controls.
        SK_FrmCusparty.Close()

        ' DispStack moves to the next free slot before it is filled. Slot 0 carries the report
        ' title, the "PMS" tag and 5, joined by pipes.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "EXTRACT OF WAREHOUSE STOCK REGISTER" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdatefrom
        DispRecord(DispStack, 4) = cdtto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        ' Slots 7 to 14 hold the product, group and godown selections in the same order as the
        ' report arguments. cgname is passed to the report but not stored here.
        DispRecord(DispStack, 7) = Cproduct1
        DispRecord(DispStack, 8) = cpcProd
        DispRecord(DispStack, 9) = pProductnames
        DispRecord(DispStack, 10) = pNumbers
        DispRecord(DispStack, 11) = ClickResult
        DispRecord(DispStack, 12) = WithTransction
        DispRecord(DispStack, 13) = CgProdCode
        DispRecord(DispStack, 14) = cpc

        'Just Call Print Function Like This
        MR_ExtractRegister(myform, constring, cdatefrom, cdtto, cdt1, cdt2, Cproduct1, cpcProd, pProductnames, pNumbers, ClickResult, cgname, WithTransction, CgProdCode, cpc, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' retval11 is reused across calls and cleared first. Key "1" carries the new stack index
        ' and key "2" the record, so the caller can update its own copies.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn1.Close()
        Return retval11
' The reject paths land here, close the connection and end with no return value, so the caller
' receives Nothing.
last1:
        cn1.Close()

    End Function


End Class
