' Runs the stock register report for a chosen date range, group set and product set, and hands
' back what is needed to replay it. It opens an ADODB connection and settles the two dates from
' the arguments, the company year range or a date dialog. It then shows the shared picker form
' twice: first over product groups, then over the products in the groups picked there. After each
' picker it reads the ticked grid rows, or every row when none is ticked, and only then closes the
' form, because the lists come from that form's grids. The dates, product lists and options go
' into a new DispRecord row and into the call to MR_STOCKRegister_g20062019, and retval11 carries
' the stack back to the caller.
Partial Public Class PmsRenrevia4

    Public Function MR_STOCKRegister_Main_g20062019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' A connection that cannot open stops the function: the handler at the end reports it and
        ' returns Nothing. Later failing statements are skipped, so a missing company row leaves
        ' the dates to the date dialog; the checks below on dates, grid rows and empty lists keep a
        ' bad state from reaching the report.
        On Error GoTo ErrHandler
        ' Nothing is the result on every exit except the one that runs the report, so callers can
        ' tell a cancelled or empty selection from a finished one.
        MR_STOCKRegister_Main_g20062019 = Nothing

        Dim cn As New ADODB.Connection

        cn.Open(constring)
        On Error Resume Next

        ' Clears the host form's grid, label and caption before any dialog opens, so an earlier
        ' report's output is not left showing while the user is choosing.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        myform.Label3.Text = ""

        myform.Text = ""
        ' show dialog only if the addin command is issued from WB if called from PAC cdt contains date already

        cdt1 = cddt1
        cdt2 = cddt2

        Dim ctdate, cffdate As String

        ' When the caller does not supply a report date, the company year range is loaded and the
        ' date dialog is always shown. Otherwise the dialog appears only if a passed date is
        ' missing.
        If UseReportDateUniv = False Then

            Dim rslocal As New ADODB.Recordset
            Dim cfsql As String
            Dim aFYfrom1 As Date

            ' Only the first row of the company table is read, so the year range comes from
            ' whichever row the query returns first.
            cfsql = "SELECT yearfrom, yearto,prefix From company"

            rslocal.Open(cfsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A value that is not a date, or that equals midnight with no day part, counts as
            ' unset. Both dates are then replaced together from the company year range, even if
            ' only one of them was unset.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rslocal.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rslocal.Fields("yearto").Value
                cdt1.AddDays(+1)
                aFYfrom1 = rslocal.Fields("yearfrom").Value

                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rslocal.Close()

            ' A dialog result of 5 ends the function with no report. The connection is closed
            ' first because this exit skips the handler.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If

        ' Both strings are month first with two digits for the month and day and four for the
        ' year. This text form, not the Date values, is what goes into DispRecord slots 3 and 4
        ' and into the report call.
        ctdate = Format$(cdt1, "MM/dd/yyyy")
        cffdate = Format$(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim cSelect As String
        Dim cColWidth As String
        Dim cColCap As String
        Dim cColAlign As String
        Dim cCaption As String

        Dim cgroups As String
        Dim cproducts As String
        Dim copt As String

        Dim crow As Integer

        Dim copselect As String
        Dim cocolwidth As String
        Dim cselect1 As String


        ' The left join lists every group name used by a product. A product whose group has no
        ' matching row still appears, with an empty number.
        cSelect = "Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname"
        cColCap = "Group,No."
        cColWidth = "3000,800"
        cColAlign = "1,1"
        cCaption = "Select Group "

        Sk_ModCusparty.SK_FrmCusparty.Text1.MaxLength = 5

        ' The picker form is modal shared state: its grid, its reject checkbox and its option
        ' controls are read after this call returns and before Close, so the reads must stay
        ' between these two points.
        Sk_ModCusparty.Sk_LoadCusparty(cSelect, 0,
                                cColCap, cColWidth, cColAlign, 1, cn, 0, "", "", "", 0, "", "", "", 0,
                                Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing,
                                "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        Else
            ' A grid with only its header row means there was nothing to pick, so the function
            ' ends without a message.
            If Not (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows <> 1) Then
                cn.Close()
                Exit Function
            End If
            'fetch the selected ranges and build the where clause...
            cgroups = ""
            crow = 0

            Dim ctickcount As Integer
            Dim cgridrow As Integer
            Dim cselected As String


            ctickcount = 0

            ' Column 1 holds the tick, and 1 means ticked. Column 3 is joined with commas, and
            ' column 2 is quoted with each apostrophe doubled so it can sit inside the SQL IN
            ' list. For example, ticked names A's and B give 'A''s','B'.
            For cgridrow = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 1) = 1 Then
                    If cgroups = "" Then
                        cgroups = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 3)
                    Else
                        cgroups = cgroups & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 3)
                    End If

                    If cselected = "" Then
                        cselected = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                    Else
                        cselected = cselected & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                    End If

                    crow = crow + 1

                    ctickcount = ctickcount + 1
                End If
            Next cgridrow

            ' ---selects all if nothing is choosen
            If ctickcount = 0 Then
                For cgridrow = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If cgroups = "" Then
                        cgroups = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 3)
                    Else
                        cgroups = cgroups & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 3)
                    End If

                    If cselected = "" Then

                        cselected = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                    Else
                        cselected = cselected & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                    End If

                    crow = crow + 1
                Next cgridrow
            End If


            Sk_ModCusparty.SK_FrmCusparty.Close()

            ' The list can still be empty here when the taken rows have blank column 3 values.
            If cgroups = "" Then
                MsgBox("No Group Found!!, Exiting")
                cn.Close()
                Exit Function
            End If

            ' The quoted group names from column 2 limit the products to the picked groups. An
            ' empty name list would make the IN clause invalid SQL.
            cProducts = "Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" + cselected + ")  order by product.pname "

            cColCap = "Product,Group,Pno,case"
            cColWidth = "3000,2000,800,800"
            cColAlign = "1,1,1,1"
            copt = "|SL|Transacted,All"
            copselect = "Select"
            cocolwidth = "2500"
            cselect1 = "1"

            cCaption = "Select Product "

            Sk_ModCusparty.SK_FrmCusparty.Text1.MaxLength = 5

            ' This call adds an option grid built from copt and a second grid source on the same
            ' connection. MSHFlexGrid2 and Check1 are read from that part further down.
            Sk_ModCusparty.Sk_LoadCusparty(cProducts, 0,
                                cColCap, cColWidth, cColAlign, 1, cn, 0, "", "Show Qty In Upper Limit", copt, 1, copselect, cocolwidth, cselect1, 2, cn,
                                 "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing,
                                "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            Else
                'fetch the selected ranges and build the where clause...

                If Not (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows <> 1) Then
                    cn.Close()
                    Exit Function
                End If

                Dim cselected1 As String
                Dim cselected3 As String
                Dim cno1 As String
                cselected1 = ""
                cselected3 = ""
                ctickcount = 0

                ' The same tick rule is used as for groups. Columns 4 and 5 are joined plainly
                ' into cselected1 and cselected3, and column 2 is quoted and escaped into cno1.
                ' The three lists stay position aligned because each one gets exactly one entry
                ' per taken row.
                For cgridrow = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 1) = 1 Then
                        If cselected1 = "" Then
                            cselected1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 4)
                        Else
                            cselected1 = cselected1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 4)
                        End If
                        If cselected3 = "" Then
                            cselected3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 5)
                        Else
                            cselected3 = cselected3 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 5)
                        End If
                        If cno1 = "" Then
                            cno1 = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                        Else
                            cno1 = cno1 & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                        End If

                        crow = crow + 1

                        ctickcount = ctickcount + 1

                    End If
                Next cgridrow

                '---selects all if nothing is choosen
                If ctickcount = 0 Then
                    For cgridrow = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If cselected1 = "" Then
                            cselected1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 4)
                        Else
                            cselected1 = cselected1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 4)
                        End If
                        If cselected3 = "" Then
                            cselected3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 5)
                        Else
                            cselected3 = cselected3 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 5)
                        End If

                        If cno1 = "" Then
                            cno1 = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                        Else
                            cno1 = cno1 & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cgridrow, 2), "'", "''") & "'"
                        End If

                        crow = crow + 1
                    Next cgridrow
                End If

                If cselected1 = "" Then
                    MsgBox("No Transaction Found!!, Exiting")
                    cn.Close()
                    Exit Function
                End If

                'getting option for cftot
                Dim ctot As Integer

                ' Only the first data row of the option grid decides ctot. A tick there gives 1,
                ' and anything else gives 0.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                    ctot = 1
                Else
                    ctot = 0
                End If

                Dim cSerial As Boolean

                cSerial = False
                If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
                    cSerial = True
                Else
                    cSerial = False
                End If


                ' The option grid and the checkbox have both been read, so the picker can close
                ' now. Reading them after Close would depend on the form still holding its values.
                Sk_ModCusparty.SK_FrmCusparty.Close()

                ' DispStack is raised by one, and slots 0 to 11 of the new DispRecord row record
                ' every value passed to the report call below, in the same order. Slot 0 tags the
                ' entry as the stock register.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Stock Register|PMS|" + CStr(5)
                DispRecord(DispStack, 1) = myform

                DispRecord(DispStack, 2) = constring

                DispRecord(DispStack, 3) = ctdate
                DispRecord(DispStack, 4) = cffdate

                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)

                DispRecord(DispStack, 7) = cselected1
                DispRecord(DispStack, 8) = cno1
                DispRecord(DispStack, 9) = CStr(ctot)
                DispRecord(DispStack, 10) = cSerial
                DispRecord(DispStack, 11) = cselected3
                MR_STOCKRegister_g20062019(myform, constring, ctdate, cffdate, cdt1, cdt2, cselected1, cno1, ctot, cSerial, cselected3, LoginOperator, RptMenuPath, RptLegend, letterformat)

                ' retval11 is emptied before the stack count and the record array are stored under
                ' "1" and "2". That way only this run's pair is returned.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                cn.Close()
                MR_STOCKRegister_Main_g20062019 = retval11
                Exit Function


            End If
            'end of products...

        End If

        ' Keeps a normal finish from falling into the handler below.
        Exit Function

' Errors come here only while the first handler is active, that is, while the connection is
' opening. The state check closes the connection only if it actually opened.
ErrHandler:
        MsgBox(Err.Description)
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        MR_STOCKRegister_Main_g20062019 = Nothing

    End Function

End Class
