' Builds the selections for a product-wise stock report and runs it. It settles a date range, then
' has the user pick product groups through SK_FrmCusparty, plus godowns when any exist, and then
' pick products drawn from those groups; each pick becomes a set of comma lists. The lists, dates
' and option flags go to MR_ProductWiseStock and are also pushed onto the DispStack/DispRecord
' stack, which is handed back in retval11. One ADODB connection opened from constring serves every
' query, and each exit path closes it. The date range is carried between steps by the non-local
' cdt1 and cdt2.
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform must expose mshflexgrid1, Label3 and Text, which are cleared before any query runs.
    ''' The caller's letterformat passes straight through to MR_ProductWiseStock and is kept apart
    ''' from letterformat1, which comes from the product picker.
    ''' </summary>
    Public Function MR_ProductWiseStock_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With errors resumed, a failing query or grid call does not stop the function: the next
        ' statement runs on whatever state was left, which is why recordset State is checked
        ' before rows are read.
        On Error Resume Next

        Dim cnt As Integer
        Dim selcnt As Integer
        Dim godowncnt
        Dim i As Integer
        Dim Cpstr70, cpstr77, cpstr44, cpstr45 As String
        Dim query1 As String
        Dim fieldname, fieldlength, numformat As String
        Dim Label2, GridWidth, Numeric
        Dim rsc1
        Dim TempGrpStr100, TempStr131
        Dim TempStr121 As String
        Dim godownnos
        Dim godownnames
        Dim yearstart As Date
        Dim letterformat1 As Integer

        Dim cnerr As New clsPmsErrorLog

        Dim PRODQRY As String
        Dim PRODQRY3p, PRODQRY3g
        Dim checkrejectqty As Boolean
        Dim NewStr45
        Dim newstr52 As String
        Dim newstr50, newstr13, newstr14

        Dim Conn As New ADODB.Connection

        Conn.Open(constring)

        With myform

            myform.mshflexgrid1.rows = 0

            myform.mshflexgrid1.cols = 0
            myform.Label3.Text = ""
            myform.Text = ""

        End With

        Dim rs123 As New ADODB.Recordset

        ' cdt1 and cdt2 are not declared here, so the values set below and by the date dialog are
        ' shared with code outside this function.
        cdt1 = cddt1
        cdt2 = cddt2
        ' When the report-date setting is off, an unset date falls back to the company's year and
        ' the date dialog is always shown. When it is on, the dialog appears only if a date is
        ' unset.
        If UseReportDateUniv = False Then
            Dim rs12 As New ADODB.Recordset
            Cpstr70 = "SELECT yearfrom, yearto,prefix From company"
            rs12.Open(Cpstr70, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date equal to bare midnight is treated as unset, the same as a value that is not a
            ' date at all.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                ' Both ends come from the first company row, and yearstart keeps that year's first
                ' day.
                cdt1 = rs12.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs12.Fields("yearto").Value
                cdt1.AddDays(1)
                yearstart = rs12.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs12.Close()

            ' A return of 5 from the date dialog ends the function with no report and nothing
            ' returned.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                Conn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Conn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The final range becomes month-first strings that are passed on as cpstr44 and cpstr45,
        ' and it is also written back into the ByVal date parameters.
        cpstr44 = Format(cdt1, "MM/dd/yyyy")
        cpstr45 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        rs123 = Nothing
        rs123 = New ADODB.Recordset

        ' Only the godown count is used. It decides whether the group picker gets a second godown
        ' grid and whether products are later filtered by godown.
        rs123.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs123.RecordCount > 0 Then
            godowncnt = 0
            godowncnt = rs123.RecordCount
        Else
            godowncnt = 0
        End If
        If rs123.State = 1 Then
            rs123.Close()
        End If

        ' Each group appears once however many products share it. fieldname, fieldlength and
        ' numformat are parallel comma lists with one entry per picker column.
        Cpstr70 = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        fieldname = "Group,No."
        fieldlength = "3000,800"
        numformat = "1,1"

        query1 = "select GodownName,GodownNo from Godown ORDER BY GodownName"
        Label2 = "Godown,No"
        GridWidth = "3000,800"
        Numeric = "1,1"

        cpstr77 = "Select Group "
        SK_FrmCusparty.Text1.MaxLength = 5
        If Val(godowncnt) > 0 Then

            ' The godown query and its labels are passed only when godowns exist, and that second
            ' grid is read back later as MSHFlexGrid2.
            Call Sk_LoadCusparty(Cpstr70, 0, fieldname, fieldlength, numformat, "1", Conn, 0, "", "", query1, 0, Label2, GridWidth, Numeric, "1", Conn, "", 0, "", "", "", 0, rsc1, "", 0, "", "", "", 0, rsc1, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Else
            Call Sk_LoadCusparty(Cpstr70, 0, fieldname, fieldlength, numformat, "1", Conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, rsc1, "", 0, "", "", "", 0, rsc1, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        End If

        ' A checked cbCheckReject after the group picker closes the connection and skips every
        ' later step, so no report runs and nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Conn.Close()
        Else
            ' A grid holding only its header row leaves nothing to pick, so the function ends.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Conn.Close()
                Exit Function
            End If
            TempGrpStr100 = ""
            cnt = 0
            ' A row counts as picked when column 1 holds 1. Column 3 goes into TempGrpStr100, and
            ' the column 2 name goes into TempStr131 in quotes with inner quotes doubled, ready
            ' for an SQL IN list. Example: picking rows holding 4/Oil and 9/Rock's gives "4,9" and
            ' "'Oil','Rock''s'".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If TempGrpStr100 = "" Then
                        TempGrpStr100 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        TempGrpStr100 = TempGrpStr100 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    If TempStr131 = "" Then
                        TempStr131 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        TempStr131 = TempStr131 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    selcnt = selcnt + 1
                    cnt = cnt + 1
                End If
            Next i

            ' With nothing ticked every row is taken, so an empty pick means all groups.
            If cnt = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If TempGrpStr100 = "" Then
                        TempGrpStr100 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        TempGrpStr100 = TempGrpStr100 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    If TempStr131 = "" Then
                        TempStr131 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        TempStr131 = TempStr131 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    selcnt = selcnt + 1
                Next i
            End If

            ' The godown grid follows the group grid's rules: godownnos collects column 3 and godownnames
            ' the quoted column 2 names.
            If Val(godowncnt) > 0 Then
                godownnos = ""
                godownnames = ""
                cnt = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                        If godownnos = "" Then
                            godownnos = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        Else
                            godownnos = godownnos & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        End If
                        If godownnames = "" Then
                            godownnames = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            godownnames = godownnames & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        End If
                        selcnt = selcnt + 1
                        cnt = cnt + 1
                    End If
                Next i

                If cnt = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If godownnos = "" Then
                            godownnos = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        Else
                            godownnos = godownnos & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                        End If
                        If godownnames = "" Then
                            godownnames = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            godownnames = godownnames & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                        End If
                        selcnt = selcnt + 1
                    Next i
                End If
            End If
            ' The picker is closed only after both of its grids have been read.
            SK_FrmCusparty.Close()

            ' An empty list here means the grid rows held no group values, so there is nothing to
            ' report on.
            If TempGrpStr100 = "" Then
                MsgBox("No Group Found!!, Exiting")
                Conn.Close()
                Exit Function
            End If
            ' NewStr45 collects the pno1 of every product in the chosen groups that has a
            ' saledetail or packdetail row in a chosen godown. The IN filter on the detail table's
            ' godownname drops the unmatched rows that the left joins would otherwise keep.
            NewStr45 = ""
            If Val(godowncnt) > 0 Then
                newstr13 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & TempStr131 & ") and saledetail.godownname in(" & godownnames & ")   "
                newstr14 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & TempStr131 & ") and packdetail.godownname in(" & godownnames & ")   "

                ' union all can list a product twice, and the outer distinct keeps one row for
                ' each.
                PRODQRY = "Select distinct pname,groupname,pno1,noofcase from (" & newstr13 & " union all " & newstr14 & ") order by pname"
                rs123 = Nothing
                rs123 = New ADODB.Recordset

                rs123.Open(PRODQRY, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' The list is built only if the query actually opened; after a failed Open under
                ' resumed errors the recordset stays closed.
                If rs123.State = 1 Then
                    If rs123.RecordCount > 0 Then

                        Do While rs123.EOF = False

                            If NewStr45 = "" Then
                                NewStr45 = CStr(rs123.Fields("pno1").Value)
                            Else
                                NewStr45 = NewStr45 & "," & CStr(rs123.Fields("pno1").Value)
                            End If
                            rs123.MoveNext()
                        Loop
                    End If

                End If
            End If
            ' With godowns, the product list is the godown-transacted products plus the rest of
            ' the chosen groups' products, kept apart by the not-in clause. When no product was
            ' transacted, that second part is simply every product in the groups. Without godowns,
            ' the list is all products in the chosen groups.
            If Val(godowncnt) > 0 Then
                newstr13 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join saledetail  on product.pno1=saledetail.pno1)left join godown on saledetail.godownname=godown.godownname where product.groupname in(" & TempStr131 & ") and saledetail.godownname in(" & godownnames & ")   "
                newstr14 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from  (product left join packdetail  on product.pno1=packdetail.pno1)left join godown on packdetail.godownname=godown.godownname where product.groupname in(" & TempStr131 & ") and packdetail.godownname in(" & godownnames & ")   "

                PRODQRY3p = "Select distinct pname,groupname,pno1,noofcase from (" & newstr13 & " union all " & newstr14 & ") "
                newstr13 = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from product where product.groupname in(" & TempStr131 & ")"
                If NewStr45 <> "" Then newstr13 = newstr13 & " and pno1 not in (" & NewStr45 & ")"
                PRODQRY3g = "Select distinct pname,groupname,pno1,noofcase from (" & PRODQRY3p & " union all " & newstr13 & ") order by pname"
            Else
                PRODQRY3g = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & TempStr131 & ")  order by product.pname "
            End If

            fieldname = "Product,Group,Pno"
            fieldlength = "3000,2000,800"
            numformat = "1,1,1"

            ' query1 here is pipe- and comma-separated text, not SQL, and is passed with the flag
            ' 1 for the picker's second grid. Row 1 of that grid is read back below as
            ' letterformat1.
            query1 = "|SL|Transacted,All"

            Label2 = "PARTY,PCODE"
            GridWidth = "2500,1200"
            Numeric = "1,1"

            cpstr77 = "Select PARTY "

            SK_FrmCusparty.Text1.MaxLength = 5

            Call Sk_LoadCusparty(PRODQRY3g, 0, fieldname, fieldlength, numformat, "1", Conn, 0, "", "Show Qty In Upper Limit", query1, 1, Label2, GridWidth, Numeric, 2, Conn, "", 0, "", "", "", 0, rsc1, "", 0, "", "", "", 0, rsc1, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            ' A checked cbCheckReject after the product picker ends the function without a report.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Conn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Conn.Close()
                Exit Function
            End If
            newstr50 = ""
            TempStr121 = ""

            cnt = 0
            ' The tick rule is the same as in the group grid. Column 4 builds TempStr121, column 5
            ' builds newstr50 and the quoted column 2 text builds newstr52, all in grid row order,
            ' so the three lists line up entry by entry.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If TempStr121 = "" Then
                        TempStr121 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                    Else
                        TempStr121 = TempStr121 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                    End If

                    If newstr50 = "" Then
                        newstr50 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                    Else
                        newstr50 = newstr50 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                    End If
                    If newstr52 = "" Then

                        newstr52 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"

                    Else
                        newstr52 = newstr52 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    selcnt = selcnt + 1
                    cnt = cnt + 1
                End If
            Next i
            ' With nothing ticked every product row is taken.
            If cnt = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If TempStr121 = "" Then
                        TempStr121 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                    Else
                        TempStr121 = TempStr121 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4)
                    End If

                    If newstr50 = "" Then
                        newstr50 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                    Else
                        newstr50 = newstr50 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 5)
                    End If
                    If newstr52 = "" Then

                        newstr52 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"

                    Else
                        newstr52 = newstr52 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    selcnt = selcnt + 1
                Next i
            End If

            ' An empty TempStr121 means the product grid yielded no values, so the report is
            ' abandoned.
            If TempStr121 = "" Then
                MsgBox("No Transaction Found!!, Exiting")
                Conn.Close()
                Exit Function
            End If

            ' letterformat1 is 1 only when row 1 of the second grid is ticked; any other value
            ' leaves it at 0.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                letterformat1 = 1
            Else
                letterformat1 = 0
            End If

            checkrejectqty = False
            ' Check1 sets checkrejectqty, which reaches MR_ProductWiseStock and is also stored in
            ' slot 14 of the stack entry.
            If SK_FrmCusparty.Check1.Checked = True Then
                checkrejectqty = True
            Else
                checkrejectqty = False
            End If

            SK_FrmCusparty.Close()

            ' The new stack entry holds a title string ending "|PMS|5" in slot 0 and every report
            ' input in slots 1 to 16, with TempStr121 stored in both slot 7 and slot 11.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "PRODUCT WISE DAY WISE STOCK REPORT|PMS|" & 5

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cpstr44
            DispRecord(DispStack, 4) = cpstr45
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = TempStr121
            DispRecord(DispStack, 8) = CStr(letterformat1)
            DispRecord(DispStack, 9) = CStr(TempGrpStr100)
            DispRecord(DispStack, 10) = CStr(TempStr131)
            DispRecord(DispStack, 11) = TempStr121
            DispRecord(DispStack, 12) = newstr52

            DispRecord(DispStack, 13) = CStr(newstr50)
            DispRecord(DispStack, 14) = checkrejectqty
            DispRecord(DispStack, 15) = CStr(godownnos)

            DispRecord(DispStack, 16) = CStr(godownnames)

            ' The report runs with the same values just stored on the stack, plus the caller's
            ' operator, menu path, legend and letterformat.
            Call MR_ProductWiseStock(myform, constring, cpstr44, cpstr45, cdt1, cdt2, letterformat1, TempGrpStr100, TempStr131, TempStr121, newstr52, newstr50, checkrejectqty, godownnos, godownnames, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' DispStack is passed ByVal, so its raised value leaves this function only through
            ' retval11. retval11 is cleared first so that entries from an earlier call are not
            ' carried over.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            ' The connection is closed only after the report call has finished using the open
            ' session.
            Conn.Close()

            Return retval11
        End If

    End Function
End Class
