' Builds a date-wise sales register and summarises single invoices. The main routine collects the
' period and filter choices through a chain of selection dialogs, reading company years and bill
' series over one ADODB connection. It writes those choices into the caller's display stack before
' handing them to the register builder. The other routine sums product quantities, or lists
' product names, for one sale or transfer-out invoice. Both run under On Error Resume Next, so a
' failing statement is skipped and the routine carries on.
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' QueryType picks the detail table (1 saledetail, 2 transferoutdetail) and ptype picks the
    ''' output: 1 gives a "primary-secondary" quantity total, 2 gives a comma-separated list of
    ''' product names. Any other QueryType or ptype leaves the query text empty.
    ''' </summary>
    Public Function RG_SaleRExtraInfo(ByVal ptype As Integer, ByVal invno As String, ByVal constring As String, ByVal QueryType As Integer)

        'QueryType=1 For Sale,2 For Transferout
        'ptype = 1 :=No of Case & Qty(Case,minqty)

        On Error Resume Next
        Dim s, qrystr, st As Object
        Dim errlog As New clsPmsErrorLog
        Dim mConn As New ADODB.Connection
        ' Running totals of the first and second parts of each CaseConv result; they start at
        ' zero.
        Dim fldpri, fldsec As Double

        mConn.Open(constring)


        Dim mrs As New ADODB.Recordset

        qrystr = ""

        If QueryType = 1 Then

            If ptype = 1 Then

                ' Single quotes in invno are doubled so the invoice number stays inside the SQL
                ' string literal. Rows are grouped per product and case size, so each product
                ' contributes one summed quantity.
                qrystr = "select product.pname,product.noofcase,sum(saledetail.quantity) as qty from saledetail left join product on saledetail.pno1=product.pno1 where saledetail.invno='" & Replace(invno, "'", "''") & "' group by product.pname,product.noofcase"

            ElseIf ptype = 2 Then
                qrystr = "select product.pname from saledetail left join product on saledetail.pno1=product.pno1 where saledetail.invno='" & Replace(invno, "'", "''") & "'"
            End If

        End If

        If QueryType = 2 Then
            If ptype = 1 Then
                qrystr = "select product.pname,product.noofcase,sum(transferoutdetail.quantity) as qty from transferoutdetail left join product on transferoutdetail.pno1=product.pno1 where transferoutdetail.invno='" & Replace(invno, "'", "''") & "' group by product.pname,product.noofcase"
            ElseIf ptype = 2 Then
                qrystr = "select product.pname from transferoutdetail left join product on transferoutdetail.pno1=product.pno1 where transferoutdetail.invno='" & Replace(invno, "'", "''") & "'"
            End If
        End If

        ' A static cursor is opened so that RecordCount below holds the real row count used to
        ' size the array.
        mrs.Open(qrystr, mConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        s = 0
        s = mrs.RecordCount
        ' VB array bounds are inclusive, so this gives RecordCount+1 slots; only the first
        ' RecordCount are filled, which is why the later loop stops at UBound-1.
        Dim retvalarr(s) As String
        Dim otherqtystr() As String
        Dim chk As String = ""

        st = 0
        Do While Not mrs.EOF

            If ptype = 1 Then

                ' Each product's summed quantity is passed to CaseConv together with its case
                ' size; only the "-"-separated shape of the result is relied on below.
                retvalarr(st) = CaseConv(Val(mrs.Fields("noofcase").Value), Val(mrs.Fields("qty").Value), 0)

                st += 1
            ElseIf ptype = 2 Then

                ' For ptype 2 the names are joined with commas, keeping duplicates and row order.
                If chk = "" Then
                    chk = mrs.Fields("pname").Value
                Else
                    chk = chk & "," & mrs.Fields("pname").Value
                End If

            End If

            mrs.MoveNext()
        Loop


        For st = 0 To UBound(retvalarr) - 1
            otherqtystr = Split(retvalarr(st), "-")

            ' Worked example: entries "2-5", "0-3" and "1" give fldpri 2 and fldsec 8. "2-5" adds
            ' both parts, "0-3" adds only its second part, and "1" has no second part, so it adds
            ' nothing.
            If CDbl(otherqtystr(0)) <> 0 Then
                If UBound(otherqtystr) <> 0 Then
                    fldpri = fldpri + Val(otherqtystr(0))
                    fldsec = fldsec + Val(otherqtystr(1))
                End If
            Else
                If UBound(otherqtystr) <> 0 Then
                    If CDbl(otherqtystr(1)) <> 0 Then

                        fldsec = fldsec + Val(otherqtystr(1))

                    End If
                End If
            End If

        Next

        ' For ptype 1 the list text is replaced by the two totals, for example "2-8"; for ptype 2
        ' the name list is returned as built.
        If ptype = 1 Then
            chk = fldpri & "-" & fldsec
        End If


        If mConn.State = 1 Then
            mConn.Close()
        End If

        Return chk

    End Function

    ''' <summary>
    ''' Drives the report setup: date range, invoice type and series, amount basis, and register
    ''' type. It returns retval11 once the register has been run. It ends without a value if the
    ''' first dialog has only its header row or the series grid is empty.
    ''' </summary>
    Public Function SalesRegisterDateWise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        On Error Resume Next

        Dim ab As Object
        Dim errlog As New clsPmsErrorLog
        Dim mConn As New ADODB.Connection
        mConn.Open(constring)
        ' The target form's grid, label and caption are cleared before any dialog is shown.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        ' cdt1 and cdt2 are the shared dates that the dialogs and the register use.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim prefquery, SKFormcaption, SkQuery As String, colAlignment, ColWidth As String
        Dim BYcap, BYcol, retstr As String
        Dim AllwUnReg As Boolean
        Dim mrs As New ADODB.Recordset
        Dim j, lns, fromtitle, AllwExtraInfo As Integer
        Dim ValFrom As Date

        If UseReportDateUniv = False Then
            '----------------------
            SkQuery = "SELECT yearfrom, yearto,prefix From company"
            mrs.Open(SkQuery, mConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date that is not valid, or that equals bare midnight, counts as unset and is
            ' replaced by the company's yearfrom and yearto. ValFrom then keeps yearfrom as the
            ' year start.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = mrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = mrs.Fields("yearto").Value
                cdt1.AddDays(1)
                ValFrom = mrs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            mrs.Close()
            ' The date dialog is shown in this branch whether or not dates were supplied; a result
            ' of 5 closes the connection and exits with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mConn.Close()
                Exit Function
            End If
        Else

            ' With the universal report date, the dialog appears only when a date is unset.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mConn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim dt1, dt2 As String
        ' The register receives these month/day/year strings as well as the Date values.
        dt1 = Format(cdt1, "MM/dd/yyyy")

        dt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        AllwUnReg = False
        Dim AllwSeries As Boolean = False
        Dim AllwSeriesRightNow As Integer

        SKFormcaption = "Select type" : prefquery = "2000" : colAlignment = "1"
        ColWidth = "|SL|Sale, Transferout"

        '''''''''***Series Wise Code
        Dim varn As String
        Dim ssq As String
        ' Only series of bill type SALE or TOUT count; if any exist, the first dialog gains a
        ' series grid and its later grids shift by one.
        ssq = "select billseries.SeriesName,billseries.SerialNo from billseries where billtype in ('SALE','TOUT') order by billseries.SeriesName"
        mrs = Nothing
        mrs = New ADODB.Recordset
        mrs.Open(ssq, mConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If mrs.RecordCount > 0 Then
            AllwSeries = True
            BYcap = "Series Name, Series No"
            varn = "2500,2000"
            BYcol = "1,1"

            SkQuery = "Select Invoice Type Series Wise Amt"
            Call Sk_LoadCusparty(ColWidth, 1, SKFormcaption, prefquery, colAlignment, 1, mConn, 0, "", "Including Free Quantity", ssq, 0, BYcap, varn, BYcol, 1, mConn, "|SL|Sale Amt, Net Sale, On Amt", 1, SKFormcaption, prefquery, colAlignment, 2, mConn, "|SL|Transacted Tax Only", 1, "Select", "2800", "1", 1, mConn, "", 0, 0, 0, 0, 0, 0, 0, 0, True, SkQuery, "", "", False)

            ' A ticked reject box means the user cancelled, so the connection is closed and
            ' nothing is returned.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mConn.Close()
                Exit Function
            End If

        Else
            AllwSeries = False

            SkQuery = "Select Invoice Type"
            Call Sk_LoadCusparty(ColWidth, 1, SKFormcaption, prefquery, colAlignment, 1, mConn, 1, "", "Including Free Quantity", "|SL|Sale Amt, Net Sale, On Amt", 1, SKFormcaption, prefquery, colAlignment, 2, mConn, "|SL|Transacted Tax Only", 1, "Select", "2800", "1", 1, mConn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, 0, True, SkQuery, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mConn.Close()
                Exit Function
            End If
            ' lns is set to 1 only when no sale or transfer-out series exist; otherwise it stays
            ' 0.
            lns = 1
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()

        Else

            If Not IsNothing(mrs) Then
                If mrs.State = 1 Then
                    mrs.Close()
                End If
                mrs = Nothing
            End If
            ' Row 1 is Sale and row 2 is Transferout. Both ticked or both clear gives 1, only Sale
            ' gives 2, and only Transferout gives 3.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                AllwSeriesRightNow = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                AllwSeriesRightNow = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                AllwSeriesRightNow = 3
            End If
            If SK_FrmCusparty.Check1.Checked = True Then
                AllwExtraInfo = 1
            Else
                AllwExtraInfo = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                Exit Function
            Else
                Dim rowcount As Integer = 0
                ' Column 2 of each ticked row is wrapped in quotes and joined, for example
                ' "'A','B'", ready for an SQL IN list. j counts the rows taken.
                For ab = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ab, 1) = 1 Then
                        If retstr = "" Then
                            retstr = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ab, 2) & "'"
                        Else
                            retstr = retstr & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ab, 2) & "'"
                        End If
                        j = j + 1
                        rowcount = rowcount + 1
                    End If
                Next

                ' If nothing is ticked, every row is taken, so an empty choice means all of them.
                If rowcount = 0 Then
                    For ab = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If retstr = "" Then
                            retstr = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ab, 2) & "'"
                        Else
                            retstr = retstr & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ab, 2) & "'"
                        End If
                        j = j + 1
                    Next
                End If

            End If

            ' fromtitle defaults to 3. With series present, the first ticked row of the third grid
            ' sets it to 1, 2 or 3, and the fourth grid's first row sets AllwUnReg.
            fromtitle = 3
            If AllwSeries = True Then
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                    fromtitle = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    fromtitle = 2
                ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                    fromtitle = 3
                End If

                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                    AllwUnReg = True
                End If
            Else
                ' Without series the grids shift, so the third grid's first row sets AllwUnReg
                ' instead.
                If AllwSeries = False Then
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                        AllwUnReg = True
                    End If
                End If
            End If

            SK_FrmCusparty.Close()

            ' A second dialog asks for ALL, Register or UnRegister; cancelling it also exits with
            ' no report.
            Call Sk_LoadCusparty("|SL|ALL,Register,UnRegister", 1, "RegisterType", "3000", "1", 2, mConn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mConn.Close()
                Exit Function
            End If

            Dim PrintTitle As String = String.Empty

            ' The first ticked row's text becomes the print title; with none ticked, the title
            ' stays empty.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                PrintTitle = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 2)
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                PrintTitle = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 2)
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                PrintTitle = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 2)
            End If

            SK_FrmCusparty.Close()

            ' A new stack entry records every parameter of this run under a fixed report title.
            ' DispStack is passed ByVal, so the new depth reaches the caller only through
            ' retval11.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "SALE REGISTER DATE WISE |PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dt1
            DispRecord(DispStack, 4) = dt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(AllwSeriesRightNow)
            DispRecord(DispStack, 8) = retstr
            DispRecord(DispStack, 9) = CStr(fromtitle)
            DispRecord(DispStack, 10) = CStr(lns)
            DispRecord(DispStack, 11) = CStr(ValFrom)
            DispRecord(DispStack, 12) = CStr(AllwUnReg)

            Call SalesRegisterDateWise(myform, constring, dt1, dt2, cdt1, cdt2, AllwSeriesRightNow, retstr, fromtitle, lns, ValFrom, AllwUnReg, LoginOperator, PrintTitle, RptMenuPath, RptLegend, letterformat)
            ' The stack depth and the record table are added to retval11 under "1" and "2" after
            ' the register has been built.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            mConn.Close()
            Return retval11
        End If

    End Function

End Class
