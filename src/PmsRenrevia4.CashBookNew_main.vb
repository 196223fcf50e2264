' Computes tax amounts from an account's tax plan and runs the new cash book report after its
' dates and options have been chosen. RG_ReturnTaxValue_g01062019 opens its own connection and
' reads the taxplan rows for one account in orderby order. Each row builds on running totals left
' by earlier rows, and the function returns the tax from the last regular row. CashBookNew_main
' clears the form, settles the report range in the shared cdt1 and cdt2 values, and reads the
' options chosen in SK_FrmCusparty. It then records the run in DispRecord, calls CashBookNew, and
' returns retval11.
Imports PmsRenreviaNet.PmsRenrevia
Imports System.Math
Imports PmsRenreviaNet.Module1
Imports PmsRenreviaNet.ModGlobal
Imports PmsRenreviaNet.PmsRenrevia2
Imports PmsRenreviaNet.PmsRenrevia3


Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Under Resume Next a failing statement is skipped and its variables keep their earlier
    ''' values. If no rows are read, the result stays 0.
    ''' </summary>
    Public Function RG_ReturnTaxValue_g01062019(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Double, ByVal acc_name As String) As Object
        On Error Resume Next
        Dim taxOnAmt, tmpVal, runningAmt, grossAmt, otherAmt, taxAmt, surAmt, lastTax, prevTax, firstTax, totalTax, baseTax, counter As Object
        Dim taxSur, afterBefore, taxOnRate, taxOnFree, calculateOn, lessPerOnAmt, rateAmt, fixedDisc, discAmt, extraDisc, perUnitAmt, lessPerOnDisc, netAmt, totalSur As Object
        Dim con As New ADODB.Connection
        con.Open(constring)
        Dim rs As New ADODB.Recordset

        taxOnAmt = 0
        tmpVal = 0
        runningAmt = grossAmt
        taxOnAmt = runningAmt
        otherAmt = 0
        taxAmt = 0
        surAmt = 0
        lastTax = 0
        prevTax = 0
        firstTax = 0
        totalTax = 0
        baseTax = 0
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = con
        cmd.CommandText = "select taxplan.* from taxplan where account = ? order by orderby asc"
        ' Math.Max gives the parameter a size of at least 1, so an empty account name still builds
        ' a valid varchar parameter.
        cmd.Parameters.Append(cmd.CreateParameter("account", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(acc_name)), acc_name))
        rs.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        counter = 0
        rs.MoveFirst()
        ' Testing State first ends the loop at once if the recordset failed to open, because the
        ' error from MoveFirst was skipped.
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            taxSur = rs.Fields("taxsur").Value
            afterBefore = rs.Fields("afterbefore").Value
            taxOnRate = rs.Fields("taxonrate").Value
            taxOnFree = rs.Fields("taxonfree").Value
            calculateOn = rs.Fields("calculateon").Value
            lessPerOnAmt = rs.Fields("LessPerOnAmt").Value
            ' taxOnRate picks the base amount. 1 uses Rate1 and a discount, and 2 uses Mrp1 with
            ' no discount. 3 backs the row's percent out of Mrp1: Mrp1 105, percent 5 and Qty1 2
            ' give 100/105*105*2 = 200. When taxOnFree is true, free quantity counts in every
            ' case.
            If taxOnRate = 1 Then
                If taxOnFree = False Then
                    grossAmt = Rate1 * Qty1
                    rateAmt = Rate1 * Qty1
                Else
                    grossAmt = Rate1 * (Qty1 + Free1)
                    rateAmt = Rate1 * (Qty1 + Free1)
                End If
                If fixedDisc > 0 Then
                    discAmt = fixedDisc
                Else
                    ' The percentage discount is rounded to two decimals through Format. For
                    ' example, Rate1 10, Qty1 3 and Dis1 7.5 give 30*7.5/100 = 2.25.
                    discAmt = Format(rateAmt * Dis1 / 100, "##########0.00")
                End If
                If extraDisc > 0 Then
                    discAmt = discAmt + extraDisc
                End If
            ElseIf taxOnRate = 2 Then
                If taxOnFree = False Then
                    grossAmt = Mrp1 * Qty1
                Else
                    grossAmt = Mrp1 * (Qty1 + Free1)
                End If
                discAmt = 0
            ElseIf taxOnRate = 3 Then
                If taxOnFree = False Then
                    grossAmt = 100 / (100 + Val(rs.Fields("percent").Value)) * Mrp1 * Qty1
                Else
                    grossAmt = 100 / (100 + Val(rs.Fields("percent").Value)) * Mrp1 * (Qty1 + Free1)
                End If
                discAmt = 0
            End If

            ' calculateOn decides what earlier tax is added to the base. 2 adds nothing. 3 adds
            ' baseTax, or with taxSur 2 replaces the base with it. Any other value adds totalTax,
            ' so taxes compound: 5% then 2% on 100 gives 5, then 2% of 105 = 2.1.
            If calculateOn = 2 Then
                grossAmt = grossAmt
            ElseIf calculateOn = 3 And taxSur = 1 Then
                grossAmt = grossAmt + baseTax
            ElseIf calculateOn = 3 And taxSur = 2 Then
                grossAmt = baseTax
            Else
                grossAmt = grossAmt + totalTax
            End If

            ' LessPerOnAmt lowers the base by a percentage, so 10 on 200 leaves 180.
            If lessPerOnAmt <> 0 Then
                grossAmt = grossAmt - grossAmt * lessPerOnAmt / 100
            End If
            If perUnitAmt <> 0 Then
                grossAmt = grossAmt + perUnitAmt * Qty1
            End If
            If lessPerOnDisc > 0 Then
                discAmt = discAmt - discAmt * lessPerOnDisc / 100
            End If

            runningAmt = grossAmt
            taxOnAmt = runningAmt

            ' Rows whose percent reads as negative through Val add no tax but still advance the
            ' loop.
            If Val(rs.Fields("percent").Value) >= 0 Then
                ' taxsur 2 rows tax an earlier tax instead of the goods amount. calculateOn 2 uses
                ' firstTax, 3 uses baseTax, and other values use taxAmt. A 10% row on a tax of 5
                ' yields 0.5.
                If rs.Fields("taxsur").Value = 2 Then
                    If calculateOn = 2 Then
                        taxOnAmt = firstTax
                    ElseIf calculateOn = 3 Then
                        taxOnAmt = baseTax
                    Else
                        taxOnAmt = taxAmt
                    End If
                End If

                If rs.Fields("afterbefore").Value = 1 Then
                    netAmt = taxOnAmt - discAmt
                Else
                    netAmt = taxOnAmt
                End If

                ' With afterbefore 1 the percent applies to taxOnAmt less discAmt. Otherwise
                ' regular rows ignore the discount, but taxsur 3 rows still subtract it. taxsur 3
                ' rows lower runningAmt and add to totalSur, and other rows raise runningAmt and
                ' set lastTax. For example, 200 less 20 at 5% adds 9 to totalTax, sets lastTax to
                ' 9 and makes runningAmt 209.
                If rs.Fields("afterbefore").Value = 1 Then
                    If rs.Fields("taxsur").Value = 3 Then
                        surAmt = taxAmt - surAmt + (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                        totalSur = totalSur + (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                        runningAmt = runningAmt - (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                    Else
                        taxAmt = taxAmt - surAmt + (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                        totalTax = totalTax + (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                        lastTax = (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                        runningAmt = runningAmt + (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                    End If
                Else
                    If rs.Fields("taxsur").Value = 3 Then
                        surAmt = taxAmt - surAmt + (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                        totalSur = totalSur + (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                        runningAmt = runningAmt - (taxOnAmt - discAmt) * rs.Fields("percent").Value / 100
                    Else
                        taxAmt = taxAmt - surAmt + taxOnAmt * rs.Fields("percent").Value / 100
                        totalTax = totalTax + taxOnAmt * rs.Fields("percent").Value / 100
                        lastTax = taxOnAmt * rs.Fields("percent").Value / 100
                        runningAmt = runningAmt + taxOnAmt * rs.Fields("percent").Value / 100
                    End If
                End If

                ' firstTax keeps the first nonzero totalTax, which later calculateOn 2 surcharge
                ' rows tax.
                If firstTax = 0 Then
                    firstTax = totalTax
                End If
                ' baseTax follows totalTax except on calculateOn 3 rows, which leave it frozen for
                ' later rows that depend on it.
                If calculateOn <> 3 Then
                    baseTax = totalTax
                End If
                If rs.Fields("taxsur").Value = 1 Then
                    taxOnAmt = runningAmt
                ElseIf rs.Fields("taxsur").Value = 3 Then
                    taxOnAmt = runningAmt
                End If
            End If
            rs.MoveNext()
            prevTax = lastTax
        Loop
        rs.Close()
        con.Close()
        ' This is the tax of the last regular row with a non-negative percent, not the sum over
        ' all rows.
        Return lastTax
    End Function

    ''' <summary>
    ''' Column 0 of the DispRecord row tags the run, and columns 1 to 10 hold the form, the
    ''' connection string and every resolved argument passed to CashBookNew.
    ''' </summary>
    Function CashBookNew_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object,
                            ByVal DispRecord As Object(,), ByVal LoginOperator As String,
                            Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every early exit returns Nothing. Only the path that runs the report returns retval11.
        ' A connection or company query that cannot open, or an error the cash book raises, goes to
        ' the caller; other failing steps (a missing company row) are skipped.
        On Error GoTo 0
        Dim ErrorLog As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        con.Open(constring)
        On Error Resume Next

        ' The grid and captions are cleared before any dialog, so a cancelled run leaves an empty
        ' form.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.text = ""

        ' cdt1 and cdt2 are not locals. They are read again after the date dialog, and those
        ' values become the report range.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim selType, typeCode, typeFlag, detailFilter, drCrFilter, dialogTitle As String
        Dim dtm1 As String
        Dim dtm2 As String
        Dim saveselectedcash, savegrpflg, chkactivesp As Boolean
        Dim startdate As Date

        ' When UseReportDateUniv is false, a missing or midnight-only date falls back to the
        ' company year bounds, and the date dialog is always shown. When it is true, the dialog
        ' appears only if a date is missing. A dialog result of 5 ends the function.
        If UseReportDateUniv = False Then

            Dim AccessRecodset As New ADODB.Recordset
            Dim sql As String
            sql = "SELECT yearfrom, yearto,prefix From company"
            On Error GoTo 0
            AccessRecodset.Open(sql, con, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = AccessRecodset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = AccessRecodset.Fields("yearto").Value
                cdt1.AddDays(1)
                ' startdate is set only here. On every other path it keeps its default value but
                ' is still stored and passed to CashBookNew.
                startdate = AccessRecodset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            AccessRecodset.Close()


            If Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If

        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slashes force literal slash separators whatever the regional settings.
        dtm1 = Format(cdt1, "MM\/dd\/yyyy")
        dtm2 = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ''''''' for selecting  Group bill
        selType = "SELECT TYPE"
        ' These values drive the cash group selection dialog, whose choices are read back from
        ' SK_FrmCusparty's controls.
        typeCode = "3000"
        typeFlag = "1"
        detailFilter = "|SL|Detail"
        drCrFilter = "|SL|DR Detail,|SL|CR Detail"
        dialogTitle = "Select Invoice Type Cash Group Report"

        Sk_LoadCusparty(detailFilter, 1, selType, typeCode, typeFlag, 1, con, 1, "", "CASH GROUP", drCrFilter, 1, selType, typeCode, typeFlag, 1, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, True, dialogTitle, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
            Exit Function
        End If
        ' With only one row in the first grid, the form and connection are closed and the function
        ' reaches its end, so no report runs.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            con.Close()
        ElseIf SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            con.Close()
            Exit Function
        Else
            ' Grid2 cell (1,1) equal to 1 turns on selected cash, and cell (2,1) turns on the
            ' group flag. If grid2 has too few rows, the failed read is skipped and the flag stays
            ' False.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                saveselectedcash = True
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                savegrpflg = True
            End If
            If SK_FrmCusparty.Check1.Checked = True Then
                chkactivesp = True
            End If
            SK_FrmCusparty.Close()

            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            DispStack += 1
            ' DispRecord must have room for the new DispStack row and at least 11 columns. An
            ' index outside the array raises an error that Resume Next skips, leaving that cell
            ' unset.
            DispRecord(DispStack, 0) = "ACCOUNT CASHBOOK NEW|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dtm1
            DispRecord(DispStack, 4) = dtm2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(saveselectedcash)
            DispRecord(DispStack, 8) = CStr(savegrpflg)
            DispRecord(DispStack, 9) = CStr(chkactivesp)
            DispRecord(DispStack, 10) = CStr(startdate)

            On Error GoTo 0
            CashBookNew(myform, constring, dtm1, dtm2, cdt1, cdt2, saveselectedcash, savegrpflg, chkactivesp, startdate, LoginOperator, RptMenuPath, RptLegend, 0)
            On Error Resume Next
            ' Because DispStack is passed by value, the caller sees the new count only through the
            ' "1" entry of retval11. The "2" entry holds the record array.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            '''''''''''''''''''''''''''''''''''''''''''''''''''

            con.Close()

            Return retval11
        End If

    End Function


End Class
