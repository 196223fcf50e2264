' Holds three routines of the partial class: a level-wise product picker that returns
' comma-separated product numbers, a tax calculator that walks a tax plan's rows, and the entry
' point of a sales return and stock statement report. Each routine opens its own ADODB connection
' from a connection string and closes it on its main exit paths. The dialog-driven routines fill
' the shared SK_FrmCusparty form through Sk_LoadCusparty, then read that form's grids and check
' boxes, so the call must come first. Apart from opening the report's connection, run-time errors
' are passed over by On Error Resume Next, so a failed step leaves variables at their earlier
' values.
Imports System.Data.OleDb
Imports ADODB


Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Filled at the end of StockReconciliationAllBreakage_Main with the display stack position
    ''' under key "1" and the display record array under key "2". That routine returns this same
    ''' object, and it keeps its contents between calls because it is an instance field.
    ''' </summary>
    Public retval11 As System.Collections.Specialized.ListDictionary

    ''' <summary>
    ''' Shows a four-level picker over ProdLevel1 to ProdLevel4 and returns the Pno1 values mapped
    ''' to the chosen level numbers as one comma-separated string. The result is an empty string
    ''' when LevelProducts has no rows or Check1 is not ticked. The cancel and empty-grid exits
    ''' return before any value is assigned, so the result is unset there.
    ''' </summary>
    Public Function NK_CHECK_LEVEL_DIALOG(ByVal constring As String)
        On Error Resume Next
        Dim bb As New clsPmsErrorLog
        Dim NewSqlConn2 As New Connection

        NewSqlConn2.Open(constring)
        Dim cnt, cnt1, cnt3 As Integer
        Dim l2q, sqlstring, msname, myname1, myname2, myname3, myname4, mycap, mysize, Myform1, LNO1, LNO2, LNO3, LNO4, MTitle As String

        Dim plist As String
        Dim MyRecordset1, pnewrs As New Recordset
        plist = ""
        sqlstring = "SELECT * FROM LevelProducts"
        MyRecordset1 = Nothing
        MyRecordset1 = New Recordset
        ' A static cursor is used so that RecordCount gives the real row count instead of -1.
        MyRecordset1.Open(sqlstring, NewSqlConn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyRecordset1.RecordCount > 0 Then
            l2q = "SELECT  ProdLevel1.Sname,ProdLevel1.Sno"
            l2q = l2q + " FROM ProdLevel1"
            l2q = l2q + " ORDER BY ProdLevel1.Sname  "
            myname1 = "LEVEL1,SNO"
            mycap = "3000,1500"
            mysize = "1,1"
            myname2 = "SELECT ProdLevel2.Sname,ProdLevel2.Sno,ProdLevel2.LEVEL1NO" & _
          " FROM ProdLevel2" & _
          " ORDER BY ProdLevel2.Sname ::2=1"
            LNO1 = "LEVEL2,SNO"
            myname4 = "SELECT ProdLevel3.Sname,ProdLevel3.Sno,ProdLevel3.LEVEL2NO" & _
          " FROM ProdLevel3" & _
          " ORDER BY ProdLevel3.Sname ::2=1"
            LNO2 = "LEVEL3,SNO"
            myname3 = "SELECT ProdLevel4.Sname,ProdLevel4.Sno,ProdLevel4.LEVEL3NO" & _
          " FROM ProdLevel4" & _
          " ORDER BY ProdLevel4.Sname ::2=1"
            LNO3 = "LEVEL4,SNO"
            MTitle = "Select Level Wise Report"


            ' Each level gets a query, column names, captions and widths, and each lower-level
            ' query carries its parent-level number column in third place. SK_FrmCusparty's
            ' controls are only meaningful after this call returns.
            Sk_LoadCusparty(l2q, 0, myname1, mycap, mysize, 1, NewSqlConn2, 0, "", "USE LEVEL", myname2, 0, LNO1, mycap, mysize, 1, NewSqlConn2, myname4, 0, LNO2, mycap, mysize, 1, NewSqlConn2, myname3, 0, LNO3, mycap, mysize, 1, NewSqlConn2, "", 0, 0, 0, 0, 0, 0, 0, False, MTitle, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                If MyRecordset1.State = 1 Then MyRecordset1.Close()
                NewSqlConn2.Close()
                Exit Function
            End If
            Dim cnt7 As Integer
            Dim rejbillno As String
            cnt7 = 0
            ' A grid holding only its header row offers nothing to pick, so no list can be built.
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                If MyRecordset1.State = 1 Then MyRecordset1.Close()
                NewSqlConn2.Close()
                Exit Function
            End If
            ' Column 1 holds the tick (1 when selected) and column 3 the level number. Ticking
            ' rows that hold 4 and 9 gives "4,9".
            For i As Integer = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                    If rejbillno = "" Then
                        rejbillno = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    Else
                        rejbillno = rejbillno + "," + SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    End If
                    cnt3 = cnt3 + 1
                    cnt7 = cnt7 + 1
                End If
            Next

            ' When nothing is ticked, every listed level is taken, so an unmarked grid means all
            ' levels.
            If cnt7 = 0 Then
                For i As Integer = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If rejbillno = "" Then
                        rejbillno = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    Else
                        rejbillno = rejbillno + "," + SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    End If
                    cnt3 = cnt3 + 1
                Next
            End If
            If SK_FrmCusparty.Check1.Checked = True Then
                ' The joined numbers go into the IN clause as they stand. The list cannot be empty
                ' here, because the grid has at least one data row.
                sqlstring = "SELECT LevelProducts.Pno1, LevelProducts.Levelno FROM LevelProducts WHERE LevelProducts.Levelno IN (" + rejbillno + ") "
                pnewrs = Nothing
                pnewrs = New Recordset
                pnewrs.Open(sqlstring, NewSqlConn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If pnewrs.RecordCount > 0 Then
                    pnewrs.MoveFirst()
                    ' Product numbers are joined in recordset order, for example "12,15,30", and
                    ' duplicates across levels are kept.
                    Do While pnewrs.EOF = False
                        If plist = "" Then
                            plist = pnewrs("PNO1").Value
                        Else
                            plist = plist + "," & pnewrs("PNO1").Value
                        End If
                        pnewrs.MoveNext()
                    Loop
                End If
            End If
            If IsNothing(pnewrs) = False Then
                If pnewrs.State = 1 Then pnewrs.Close()
                pnewrs = Nothing
            End If
        End If

        If IsNothing(MyRecordset1) = False Then
            If MyRecordset1.State = 1 Then MyRecordset1.Close()
            MyRecordset1 = Nothing
        End If
        NK_CHECK_LEVEL_DIALOG = plist
        NewSqlConn2.Close()
        MyRecordset1 = Nothing
        pnewrs = Nothing

        GC.Collect()

    End Function

    ''' <summary>
    ''' Returns the tax on one item line under the named plan by walking the plan's rows in orderby
    ''' order, and each row can build on the tax of the rows before it. When acname is above zero,
    ''' only rows whose account equals acname count toward the result; otherwise the running total
    ''' gTax of all rows is returned. The result is 0 when acname is not used by the plan, and unset
    ''' when the plan has no rows.
    ''' </summary>
    Public Function TaxCal(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, Optional ByVal Actualrate As Double = 0, Optional ByVal KotAmt As Double = 0, Optional jkonamt As Double = 0, Optional ByVal constring As String = "")
        On Error Resume Next


        Dim bb As New clsPmsErrorLog
        Dim NewSqlConn2 As New ADODB.Connection

        ' An empty connection string falls back to the application-wide Module1.ADOStrcnn.
        If constring = "" Then constring = Module1.ADOStrcnn
        NewSqlConn2.Open(constring)

        Dim rate, sur, OnaMtpdrt1, OnaMtpdrt, Tax, TotTax, RTax, gTax, tax1, AppTo, Rateon, Freeon As Double
        Dim RateUsed, MRPUsed, FreeUsed, DiscPer, Taxper, PerRupCh, TaxInQty, afterbefore, taxsur, gtaxsur, TaxOnRateFree, PerOnAmt As Double
        Dim rs As New ADODB.Recordset
        Dim start, amtTax1, oldstart, oldtax, alltax, Disc1, ActualRate1, NewRate1 As Double
        Dim amtTax, RsOffTax As Double
        Dim parmrs As New Recordset
        Dim parmvatshow As Double

        amtTax = 0
        Disc1 = 0
        RsOffTax = 0
        alltax = 0
        ActualRate1 = 0
        NewRate1 = 0

        If parmrs.State = 1 Then parmrs.Close()
        parmrs = Nothing
        parmrs = New Recordset
        ' Only showkot is read from this recordset, from its current first row, inside the main
        ' loop.
        parmrs.Open("select * from parameter", NewSqlConn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        If rs.State = 1 Then rs.Close()
        rs = Nothing
        rs = New Recordset

        ' Trims the plan name and doubles single quotes so it fits inside the SQL literal. All the
        ' plan's rows are walked even when an account is given, for the tax on earlier tax; the loop
        ' keeps only that account's share.
        rs.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", NewSqlConn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' An unknown plan name ends the call here with the result left unset.
        If rs.RecordCount <= 0 Then
            If rs.State = 1 Then rs.Close()
            If parmrs.State = 1 Then parmrs.Close()
            If NewSqlConn2.State = 1 Then NewSqlConn2.Close()
            Exit Function
        End If

        ' This counting pass only decides whether acname appears in the plan at all; the amounts
        ' come from the main loop.
        If acname > 0 Then
            Dim acno As Double
            acno = 0
            If rs.RecordCount > 0 Then rs.MoveFirst()
            Do While rs.EOF = False
                If rs.Fields("account").Value = acname Then
                    acno = acno + 1
                End If
                rs.MoveNext()
            Loop

            If acno = 0 Then
                TaxCal = 0
                If rs.State = 1 Then rs.Close()
                If parmrs.State = 1 Then parmrs.Close()
                If NewSqlConn2.State = 1 Then NewSqlConn2.Close()
                Exit Function
            End If
        End If
        ' Actualrate replaces Rate1 only when at least one plan row has schemewisetaxplan above
        ' zero; otherwise it is ignored.
        If Actualrate > 0 Then
            rs.MoveFirst()
            Dim t7 As Boolean
            t7 = False
            Do While rs.EOF = False
                If rs.Fields("schemewisetaxplan").Value > 0 Then
                    t7 = True
                    Exit Do
                End If
                rs.MoveNext()
            Loop
            If t7 = True Then Rate1 = Actualrate
        End If

        If rs.RecordCount > 0 Then rs.MoveFirst()
        Dim taxinqty1 As Double = 0
        ' Each row first rebuilds the taxable base and then adds its tax to the running totals, or
        ' for taxsur 3 takes it off. gTax is the tax so far, RsOffTax is gTax as of the last row
        ' not computed with calculateon 3, and alltax is the first non-zero gTax.
        Do While rs.EOF = False
            taxinqty1 = rs.Fields("TaxInQty").Value
            taxsur = rs.Fields("taxsur").Value
            afterbefore = rs.Fields("afterbefore").Value
            TaxOnRateFree = rs.Fields("taxonrate").Value
            Freeon = rs.Fields("taxonfree").Value
            Rateon = rs.Fields("calculateon").Value
            PerOnAmt = rs.Fields("LessPerOnAmt").Value
            ' taxonrate 1 taxes the selling rate and works out the discount FreeUsed. A fixed ddd
            ' wins over the Dis1 percentage, which is rounded to two places, and RsDis is added on
            ' top. Rate 50, quantity 2 and Dis1 10 give a base of 100 and a discount of 10. A
            ' non-zero taxonfree widens the quantity to Qty1 + Free1.
            If TaxOnRateFree = 1 Then
                If Freeon = 0 Then
                    MRPUsed = Rate1 * Qty1
                    RateUsed = Rate1 * Qty1
                Else
                    MRPUsed = Rate1 * (Qty1 + Free1)
                    RateUsed = Rate1 * (Qty1 + Free1)
                End If

                If ddd > 0 Then
                    FreeUsed = ddd
                Else
                    FreeUsed = Format(RateUsed * Dis1 / 100, "#########0.00")
                End If
                If RsDis > 0 Then
                    FreeUsed = FreeUsed + RsDis
                End If

            ElseIf TaxOnRateFree = 2 Then
                If Freeon = 0 Then
                    MRPUsed = Mrp1 * Qty1
                Else
                    MRPUsed = Mrp1 * (Qty1 + Free1)
                End If
                FreeUsed = 0
            ElseIf TaxOnRateFree = 3 Then
                If Freeon = 0 Then
                    MRPUsed = (100 / (100 + Val(rs.Fields("percent").Value))) * (Mrp1) * Qty1
                Else
                    MRPUsed = (100 / (100 + Val(rs.Fields("percent").Value))) * (Mrp1) * (Qty1 + Free1)
                End If
                FreeUsed = 0
            End If
            ' calculateon decides what the base is combined with. A value of 2 leaves the base
            ' alone. A value of 3 adds RsOffTax (taxsur 1) or replaces the base with it (taxsur
            ' 2). Any other value adds gTax, giving tax on earlier tax: rows of 10 and 5 percent
            ' on 100 give 10, then 5 percent of 110 = 5.5, for a total of 15.5.
            If Rateon = 2 Then
                MRPUsed = MRPUsed
            ElseIf Rateon = 3 And taxsur = 1 Then
                MRPUsed = MRPUsed + RsOffTax
            ElseIf Rateon = 3 And taxsur = 2 Then
                MRPUsed = RsOffTax

            Else
                MRPUsed = MRPUsed + gTax
            End If
            ' LessPerOnAmt trims the base by a percentage, so 10 on 110 leaves 99.
            If PerOnAmt <> 0 Then
                MRPUsed = MRPUsed - (MRPUsed * PerOnAmt / 100)
            End If
            ' The per-unit Addl amount is added only for rate-based rows, for example Addl 2 on 3
            ' units adds 6.
            If TaxOnRateFree = 1 Then
                If Addl <> 0 Then
                    MRPUsed = MRPUsed + (Addl * Qty1)
                End If
            End If


            If DiscPer > 0 Then
                FreeUsed = FreeUsed - (FreeUsed * DiscPer / 100)
            End If

            Dim amt2 As Double

            Dim TaxOnBillAmt As Double = 0
            amtTax1 = 0

            ' A showkot parameter of 2 adds KotAmt to the amount being taxed.
            If parmrs.Fields("showkot").Value = 2 Then
                NewRate1 = MRPUsed + KotAmt
                amt2 = NewRate1
            Else
                NewRate1 = MRPUsed
                amt2 = NewRate1
            End If

            ' A taxsur 2 row taxes an earlier figure instead of the goods: alltax when calculateon
            ' is 2, RsOffTax when it is 3, and start otherwise.
            If rs.Fields("taxsur").Value = 2 Then
                If Rateon = 2 Then
                    amt2 = alltax
                ElseIf Rateon = 3 Then
                    amt2 = RsOffTax
                Else
                    amt2 = start
                End If
            End If

            ' afterbefore 1 applies the percentage after deducting FreeUsed, and any other value
            ' applies it before. A non-zero TaxInQty replaces the percentage with Qty1 times that
            ' fixed amount, so 2 units at 1.5 give 3.
            If rs.Fields("afterbefore").Value = 1 Then
                Dim prnt, prnt1 As Double
                prnt = rs.Fields("percent").Value
                prnt1 = rs.Fields("TAXINQTY").Value
                Dim px, pd, pm As Double
                px = ((amt2 - FreeUsed) * prnt / 100)
                pd = Qty1 * prnt1
                pm = amt2 * prnt / 100

                ' taxsur 3 rows reduce. Their amount goes to RTax and comes off NewRate1 without
                ' touching gTax, so they never change the returned total.
                If rs.Fields("taxsur").Value = 3 Then
                    TaxOnBillAmt = start - TaxOnBillAmt + px
                    RTax = RTax + px
                    NewRate1 = NewRate1 - px
                Else
                    If Val(taxinqty1) = 0 Then
                        start = start - TaxOnBillAmt + px
                        gTax = gTax + px
                        amtTax1 = px
                        NewRate1 = NewRate1 + px
                    Else
                        start = start - TaxOnBillAmt + pd
                        gTax = gTax + pd
                        amtTax1 = pd
                        NewRate1 = NewRate1 + pd
                    End If
                End If
            Else
                Dim prnt, prnt1 As Double
                prnt = rs.Fields("percent").Value
                prnt1 = rs.Fields("TAXINQTY").Value
                Dim px, pd, pm As Double
                px = ((amt2 - FreeUsed) * prnt / 100)
                pd = Qty1 * prnt1
                pm = amt2 * prnt / 100
                If rs.Fields("taxsur").Value = 3 Then
                    TaxOnBillAmt = start - TaxOnBillAmt + px
                    RTax = RTax + px
                    NewRate1 = NewRate1 - px
                Else
                    If Val(taxinqty1) = 0 Then
                        start = start - TaxOnBillAmt + pm
                        gTax = gTax + pm
                        amtTax1 = pm
                        NewRate1 = NewRate1 + pm
                    Else
                        start = start - TaxOnBillAmt + pd
                        gTax = gTax + pd
                        amtTax1 = pd
                        NewRate1 = NewRate1 + pd
                    End If
                End If
            End If

            ' alltax keeps the first non-zero running tax, which later taxsur 2 rows with
            ' calculateon 2 read.
            If alltax = 0 Then
                alltax = gTax
            End If
            If Rateon <> 3 Then
                RsOffTax = gTax
            End If
            If rs.Fields("taxsur").Value = 1 Then
                amt2 = NewRate1
            ElseIf rs.Fields("taxsur").Value = 3 Then
                amt2 = NewRate1
            End If

            ' Only rows booked to acname add to amtTax, while rows of other accounts still shape
            ' the base for the rows after them.
            If rs.Fields("account").Value = acname Then
                amtTax = amtTax + amtTax1
            End If
            rs.MoveNext()
        Loop

        If NewSqlConn2.State = 1 Then
            NewSqlConn2.Close()
            NewSqlConn2 = Nothing
        End If
        If acname > 0 Then
            TaxCal = Val(amtTax)
        Else
            TaxCal = gTax
        End If
    End Function

    ''' <summary>
    ''' Settles the report's date range, asks whether to break the report down by batch, records the
    ''' request on the display stack and runs either the batch or the plain report routine. It
    ''' returns retval11 after a run and nothing when a dialog is cancelled or the batch grid is
    ''' empty.
    ''' </summary>
    Function StockReconciliationAllBreakage_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection that cannot open raises to the caller; later failing statements are skipped.
        On Error GoTo 0
        Dim bb As New clsPmsErrorLog
        Dim NewSqlConn2 As New Connection
        NewSqlConn2.Open(constring)
        On Error Resume Next
        ' The caller's grid is emptied of rows and columns before either report routine fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        ' cdt1 and cdt2 are not locals; after the date dialog they are read back as the chosen
        ' range.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim retval As Boolean
        Dim sname, PStr, cch As String

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            cch = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(cch, NewSqlConn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A non-date, or a value equal to the midnight default string, counts as unset. Either
            ' one makes the company's yearfrom and yearto the starting range.
            If Not IsDate(Module1.cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value
                cdt1.AddDays(1)
                Module1.h_cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 abandons the report with nothing returned.
            If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                NewSqlConn2.Close()
                Exit Function
            End If
        Else

            ' When the universal report date is in use, the dialog appears only if the held range
            ' is unusable.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    NewSqlConn2.Close()
                    Exit Function
                End If
            End If

        End If
        Dim mname1, mname2, mname3 As String
        Dim myfrom, myto As String
        ' The backslash makes the slash literal, so these strings stay month/day/year whatever the
        ' culture's date separator.
        myfrom = Format(cdt1, "MM\/dd\/yyyy")
        myto = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        mname1 = "Batchwise"
        mname2 = "SELECT"
        mname3 = "1500"


        Dim MTitle1, frmTitle As String

        frmTitle = "Select The Range"
        ' Presents a single selectable "Batchwise" row; ticking it chooses the batch breakdown.
        Call Sk_LoadCusparty(mname1, 1, mname2, mname3, "1", 2, NewSqlConn2, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, frmTitle, "", "", False)

        Dim cnt6
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            NewSqlConn2.Close()
            Exit Function
        End If
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        Dim lang As Integer
        cnt6 = 0
        Dim use_batch As Boolean
        use_batch = False
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            NewSqlConn2.Close()
        Else
            ' Column 1 of row 1 holds that row's tick, and 1 means selected.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                use_batch = True
            Else
                use_batch = False
            End If
            NewSqlConn2.Close()
            ' DispStack is passed by value, so the raised position reaches the caller only through
            ' retval11. Writes into the DispRecord array are seen by the caller directly. Slot 0
            ' holds the report label, slots 1 to 6 hold the form, the connection string and the
            ' dates, and slot 7 holds the batch flag.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sales Return & Stock Statement Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = myfrom
            DispRecord(DispStack, 4) = myto
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = use_batch

            If use_batch = True Then
                ' Both report routines receive the dates twice, as month/day/year strings and as
                ' Date values.
                StockReconciliationAllBreakage_batch(myform, constring, myfrom, myto, cdt1, cdt2, use_batch, LoginOperator, RptMenuPath, RptLegend, letterformat)
            Else

                DispRecord(DispStack, 0) = "Sales Return & Stock Statement Report|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = myfrom
                DispRecord(DispStack, 4) = myto
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                StockReconciliationAllBreakage(myform, constring, myfrom, myto, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend, letterformat)

            End If

            ' The stack position goes under key "1" and the record array under key "2".
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class
