' Builds a monthly GST input and output report in a flex grid on a late-bound form. The report
' period comes from the arguments or from the company year. The grid has a name column, a rate
' column and one amount-and-tax column pair per month. It is filled first by a purchase (input)
' section and then by a sale (output) section, each listing parties from a distinct query with
' per-month sums taken from temp4, followed by group subtotals, a grand total and per-tax-type
' totals. RG_PrepareInputTax and RG_PrepareOutputTax each run before their section's temp4
' queries; cconn1 is closed right after each call and reopened before the next query. The closing
' rows add a running carried-forward balance to each month's sale tax minus purchase tax to give a
' net payable per month.
Imports System.Threading

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late bound, so it must expose MSHFlexGrid1, Label3, Text and Show at run time.
    ''' cddt1 and cddt2 give the requested range. When UseReportDateUniv is False, unset dates are
    ''' replaced by the company's year.
    ''' </summary>
    Public Sub RG_GstInputOutput_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")


        ' A database that cannot open raises to the caller. After that any failing statement is
        ' skipped and the next one runs, so a failed query or grid call leaves its cells as they were.
        On Error GoTo 0
        Dim str2 As Object
        Dim cconn1 As New ADODB.Connection
        ' cconn1 keeps this connection string, so the later argument-less Open calls reconnect to
        ' the same database.
        cconn1.Open(constring)
        On Error Resume Next

        Dim rsmf As ADODB.Recordset

        Dim rs3 As ADODB.Recordset

        ' cdt1 and cdt2 are class-level and carry the period that every later query and caption
        ' uses.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            rs3 = New ADODB.Recordset
            str2 = "SELECT yearfrom, yearto,prefix From company"
            rs3.Open(str2, cconn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' "12:00:00 AM" converts to a Date with no date part, the value an unset Date holds,
            ' so an unset or non-date bound falls back to the company year.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" _
            Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" _
            Then
                cdt1 = CDate(rs3.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs3.Fields("yearto").Value)
                cdt1.AddDays(1)
                h_cdt1 = CDate(rs3.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs3.Close()
            ' On this branch the dialog is called whether or not the dates were replaced. A return
            ' of 5 closes the connection and ends before the form is touched.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cconn1.Close()
                Exit Sub
            End If
        Else
            ' Here the dialog is called only when a bound is unset, with the same early exit on 5.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" _
            Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" _
            Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cconn1.Close()
                    Exit Sub
                End If
            End If

        End If
        Dim qdt1, qdt2

        ' The escaped slashes keep "/" as the separator under any culture, giving the month-first
        ' text that # date literals in Jet/Access SQL expect.
        qdt1 = Format(cdt1, "MM\/dd\/yyyy")
        qdt2 = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' Captions have room up to index 200. With two fixed columns plus two per month, at most
        ' 99 months fit.
        Dim flxcaption(200), itemselect(200) As String
        Dim i As Object
        i = 0
        flxcaption(i) = "A/C NAME"
        i = i + 1
        flxcaption(i) = "TAX%"
        i = i + 1

        Dim tq As Date

        ' The string "01/M/yyyy" is converted by the current culture, so it reads as the first of
        ' the month when the culture puts the day first. It uses the day after cdt1: if cdt1 is
        ' the last day of March the first column is April, and a cdt1 on the first of April also
        ' gives April.
        tq = "01" & "/" & Month(cdt1.AddDays(1)) & "/" & Year(cdt1.AddDays(1))


        Dim eq As Date
        ' eq is the first of cdt2's month, and the loop below includes it.
        eq = "01" & "/" & Month(cdt2) & "/" & Year(cdt2)
        Dim j As Object
        j = 0
        ' Each pass adds an amount and a tax caption, stores an "M/yyyy" key for later month and
        ' year filters, and moves on one month. For April to June this gives j = 3 and i = 2 + 3 ×
        ' 2 = 8 columns.
        Do While Not tq > eq

            flxcaption(i) = "ON AMT-" & UCase(Format(tq, "MMM yy"))
            i = i + 1
            flxcaption(i) = "TAX-" & UCase(Format(tq, "MMM yy"))
            i = i + 1

            itemselect(j) = Month(tq) & "/" & Year(tq)
            j = j + 1

            tq = DateAdd("M", 1, tq)
        Loop

        ' dc holds, per month index 0 to j-1, the carried-forward balance computed in the output
        ' section and reused in the closing rows.
        Dim dc(j) As Double
        ' i now equals the total column count, from the caption loop above.
        myform.MSHFlexGrid1.set_Cols(i)
        myform.MSHFlexGrid1.Rows = 3

        Dim pr As Object
        For pr = 0 To i - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, pr, flxcaption(pr))
            myform.MSHFlexGrid1.set_ColWidth(pr, 1700)
        Next pr

        ' These widths override the 1700 set above for the name and rate columns.
        myform.MSHFlexGrid1.set_ColWidth(0, 3400)
        myform.MSHFlexGrid1.set_ColWidth(1, 700)

        myform.Text = "MONTHLY GST INPUT AND OUTPUT"

        myform.Label3.Text = "MONTHLY GST INPUT AND OUTPUT" & " FROM " & UCase(Format(cdt1, "MMMM yyyy")) & " TO " & UCase(Format(cdt2, "MMMM yyyy"))
        myform.Show()


        ' i is reused as the row cursor. Row 0 holds captions, row 2 the carried-forward figures,
        ' row 4 the INPUT TAX heading, and party rows start at row 6.
        i = 2
        Dim cnt As Object

        cnt = 0
        ' Col and Row select the cell that CellFontBold and CellBackColor act on, so they must be
        ' set before those properties.
        myform.MSHFlexGrid1.Col = cnt
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(i, cnt, "INPUT TAX CARRIED FORWARD")

        ' Rows is grown ahead of every move of i, so TextMatrix writes always land inside the
        ' grid.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        i = i + 2

        cnt = 0
        myform.MSHFlexGrid1.Col = cnt
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, cnt, "INPUT TAX")

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        i = i + 2



        cnt = 0



        Dim ddt1

        ' ddt1 is the first of cdt1's month, month first. It is the lower bound of the purchase
        ' party query in place of qdt1, so parties with purchases anywhere in the start month are
        ' listed.
        ddt1 = cdt1.Month & "/" & "01" & "/" & cdt1.Year


        ' The query returns one row per distinct account, party, rate, structure and GSTTYPE. tt
        ' maps GSTTYPE 0, 2, 1, 3, 4 to sort keys 1 to 5, ordered with percent and pname. Groups
        ' below break on StructureName changes between consecutive rows, and the sort is not by
        ' StructureName, so one structure can head more than one group.
        str2 = "SELECT DISTINCT taxplan.account, party.pname,taxplan.percent,taxplanstructure.StructureName,GSTTYPE,iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))) as tt FROM (((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN taxplan ON purchasedetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo " & " WHERE sdate between #" & ddt1 & "# and #" & qdt2 & "# ORDER BY iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))),percent, pname"
        rsmf = New ADODB.Recordset
        ' This runs before any temp4 'P' query below, which reads temp4 through the reopened
        ' cconn1.
        RG_PrepareInputTax(constring, qdt1, qdt2)
        cconn1.Close()
        Dim rs2 As New ADODB.Recordset
        If rsmf.State = 1 Then rsmf.Close()

        ' An argument-less Open reuses the connection string from the first Open.
        cconn1.Open()
        rsmf.Open(str2, cconn1, ADODB.CursorTypeEnum.adOpenStatic)

        Dim xstructure2, xstructure3

        xstructure2 = ""
        xstructure3 = ""

        Dim xpc As Object
        xpc = 0


        Dim maxpc As Integer
        maxpc = 0

        ' maxpc = j gives the subtotal arrays one slot per month index.
        maxpc = j

        Dim fnaj As Object
        Dim itotax As Object
        Dim cstot As Object
        cstot = 0
        Dim sgstot As Object
        sgstot = 0
        Dim igstot As Object
        igstot = 0
        Dim ccstot As Object
        ccstot = 0

        Dim maintotonamount(maxpc), maintottaxamount(maxpc) As Double

        Dim ybi As Object
        Dim cnt1 As Object
        Dim strns2() As String
        Dim cmonth, cyear

        ' Each purchase party gets one grid row with its amount and tax for every month.
        Do While Not rsmf.EOF

            xstructure2 = rsmf.Fields("StructureName").Value

            ' A new StructureName closes the previous group with a subtotal row, writes a
            ' highlighted heading and clears the per-month subtotals.
            If xstructure2 <> xstructure3 Then

                ' After each party row's month loop, xpc equals j, and before the first record it
                ' is 0. So a subtotal is written only from the second group on and only when the
                ' report spans two or more months.
                If xpc > 1 Then
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, xstructure3 & " TOTAL : ")

                    ybi = 2
                    For xpc = 0 To j - 1
                        myform.MSHFlexGrid1.Col = ybi
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellFontBold = True

                        myform.MSHFlexGrid1.Col = ybi + 1
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellFontBold = True


                        myform.MSHFlexGrid1.set_TextMatrix(i, ybi, Format(maintotonamount(xpc), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, ybi + 1, Format(maintottaxamount(xpc), "########0.00"))


                        ybi = ybi + 2
                    Next xpc
                    i = i + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If


                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, rsmf.Fields("StructureName").Value)
                i = i + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' The per-month subtotals restart at zero for each group.
                xpc = 0
                For xpc = 0 To j - 1
                    maintotonamount(xpc) = 0
                    maintottaxamount(xpc) = 0
                Next xpc

            End If
            xpc = xpc + 1
            xstructure3 = rsmf.Fields("StructureName").Value

            ' Party name goes to column 0 and tax rate to column 1; the month pairs start at
            ' column 2 and step by 2.
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, rsmf.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, rsmf.Fields("percent").Value)
            cnt1 = 2

            For xpc = 0 To j - 1
                strns2 = Split(itemselect(xpc), "/")

                cmonth = CInt(strns2(0))
                cyear = CInt(strns2(1))

                If rs2.State = 1 Then rs2.Close()
                ' The pause runs before every per-party month query, so 20 parties over 12 months
                ' wait at least 20 × 12 × 0.5 = 120 seconds in the purchase section alone.
                Thread.Sleep(500)
                ' Sums purchase ('P') rows of temp4 for this party's name and one calendar month,
                ' where string3 is read as a date. Quotes in the name are doubled so the literal
                ' stays intact. double2 is taken as the amount and double3 as the tax.
                rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='P' AND string1='" & Replace(rsmf.Fields("pname").Value & "", "'", "''") & "' and month(cdate(string3))=" & cmonth & " and year(cdate(string3))=" & cyear, cconn1, ADODB.CursorTypeEnum.adOpenStatic)
                ' The aggregate returns one row even with no matches. In that case the sums are
                ' null, the cells show 0.00 and nothing is added to the totals.
                If rs2.RecordCount > 0 Then
                    If Not IsDBNull(rs2.Fields("onamt").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1, Format(rs2.Fields("onamt").Value, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))

                        maintotonamount(xpc) = maintotonamount(xpc) + Val(rs2.Fields("onamt").Value)
                        maintottaxamount(xpc) = maintottaxamount(xpc) + Val(rs2.Fields("taxamt").Value)
                        ' Tax is bucketed by GSTTYPE: 0 into sgstot, 2 into cstot, 1 into igstot
                        ' and 4 into ccstot. GSTTYPE 3 is shown in the grid but added to none of
                        ' these.
                        If (rsmf.Fields("GSTTYPE").Value) = 0 Then
                            sgstot = sgstot + Val(rs2.Fields("taxamt").Value)
                        End If
                        If (rsmf.Fields("GSTTYPE").Value) = 2 Then
                            cstot = cstot + Val(rs2.Fields("taxamt").Value)
                        End If
                        If (rsmf.Fields("GSTTYPE").Value) = 1 Then
                            igstot = igstot + Val(rs2.Fields("taxamt").Value)
                        End If
                        If (rsmf.Fields("GSTTYPE").Value) = 4 Then
                            ccstot = ccstot + Val(rs2.Fields("taxamt").Value)
                        End If

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1, "0.00")
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 + 1, "0.00")
                    End If
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, cnt1, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 + 1, "0.00")
                End If

                cnt1 = cnt1 + 2
            Next xpc

            i = i + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            rsmf.MoveNext()
        Loop

        ' Writes the last group's subtotal after the loop, under the same xpc condition as inside
        ' it.
        If xpc > 1 Then
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, xstructure3 & " TOTAL : ")

            ybi = 2
            For xpc = 0 To j - 1
                myform.MSHFlexGrid1.Col = ybi
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Col = ybi + 1
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(i, ybi, Format(maintotonamount(xpc), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, ybi + 1, Format(maintottaxamount(xpc), "########0.00"))

                ybi = ybi + 2
            Next xpc
            i = i + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        End If


        ' The connection is cycled before the grand-total queries.
        cconn1.Close()
        cconn1.Open()

        i = i + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "GRAND TOTAL ")

        ybi = 2
        For xpc = 0 To j - 1
            strns2 = Split(itemselect(xpc), "/")

            cmonth = CInt(strns2(0))
            cyear = CInt(strns2(1))

            If rs2.State = 1 Then rs2.Close()
            ' The grand total is summed directly from every 'P' row of temp4 for the month, not
            ' from the party rows above, so rows whose name matches no listed party still count.
            rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='P' and month(cdate(string3))=" & cmonth & " and year(cdate(string3))=" & cyear, cconn1, ADODB.CursorTypeEnum.adOpenStatic)

            myform.MSHFlexGrid1.Col = ybi
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.Col = ybi + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            If rs2.RecordCount > 0 Then
                If Not IsDBNull(rs2.Fields("onamt").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, ybi, Format(rs2.Fields("onamt").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(i, ybi + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, ybi, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(i, ybi + 1, "0.00")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, ybi, "0.00")
                myform.MSHFlexGrid1.set_TextMatrix(i, ybi + 1, "0.00")
            End If

            ybi = ybi + 2
        Next xpc

        i = i + 1

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' Each tax-type line is written on its own row and only when its total is positive.
        If sgstot > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "SGST TOTAL : " & Format(Val(sgstot), "########0.00"))

        End If

        If cstot > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "CGST TOTAL : " & Format(Val(cstot), "########0.00"))
        End If

        If igstot > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "IGST TOTAL : " & Format(Val(igstot), "########0.00"))
        End If

        If ccstot > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "CESS TOTAL : " & Format(Val(ccstot), "########0.00"))
        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        ' Two rows after the input totals, the OUTPUT TAX heading starts the sale section.
        i = i + 2
        cnt = 0
        myform.MSHFlexGrid1.Col = cnt
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, cnt, "OUTPUT TAX")

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        i = i + 2
        cnt = 0


        ' The accumulators are reused for sales under different labels: fnaj for SGST, itotax for
        ' CGST, cstot for IGST and sgstot for CESS.
        fnaj = 0
        itotax = 0
        cstot = 0
        sgstot = 0

        ' Same shape as the purchase query, but over sales filtered by invdate; str2 is run later,
        ' after the carried-forward rows are filled.
        str2 = "SELECT DISTINCT taxplan.account, party.pname,taxplan.percent, taxplanstructure.StructureName  ,GSTTYPE,iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))) as tt FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo  WHERE invdate between #" & ddt1 & "# and #" & qdt2 & "# order by iif(GSTTYPE=0,1,iif(GSTTYPE=2,2,iif(GSTTYPE=1,3 , iif(GSTTYPE=3,4, iif(GSTTYPE=4,5))))),percent, pname"
        ' RG_PrepareOutputTax runs before any temp4 'S' query; cconn1 stays closed until the sale
        ' party query is reopened below.
        RG_PrepareOutputTax(constring, qdt1, qdt2)
        cconn1.Close()


        Dim k As Object
        k = 2
        Dim irow As Object
        irow = 2

        ' A separate connection serves the carried-forward queries while cconn1 is closed.
        Dim cconn9 As New ADODB.Connection
        cconn9.Open(constring)

        Dim rs00 As ADODB.Recordset
        rs00 = New ADODB.Recordset

        Dim lastday, cfd
        Dim s1, s2, s3

        ' For each month column, the balance from qdt1 through the last day of the previous month
        ' is written into row 2.
        For xpc = 0 To j - 1
            strns2 = Split(itemselect(xpc), "/")

            cmonth = CInt(strns2(0))
            ' Steps back one month, wrapping January of year Y to December of year Y-1.
            cmonth = cmonth - 1
            cyear = CInt(strns2(1))
            If cmonth = 0 Then
                cmonth = 12
                cyear = cyear - 1
            End If

            If rs00.State = 1 Then rs00.Close()

            lastday = 0
            lastday = RG_DaysInMonth(Val(cmonth), Val(cyear))

            ' cfd is the previous month's last day in month-first form, used as a # literal below.
            cfd = cmonth & "/" & lastday & "/" & cyear


            Thread.Sleep(1000)

            ' s1 gives sale tax as outtax, s2 gives purchase tax as intax, and s3 sums outtax
            ' minus intax. If a month's range ends before qdt1, no row matches, the sum is null
            ' and 0.00 is shown. If the first month had sale tax 1000 and purchase tax 1500, the
            ' next month shows -500.00.
            s1 = "select 0 as intax,sum(double3) as outtax from temp4 where string2='S' and cdate(string3) between #" & qdt1 & "# and #" & cfd & "#"
            s2 = "select sum(double3) as intax,0 as outtax from temp4 where string2='P' and cdate(string3) between #" & qdt1 & "# and #" & cfd & "#"
            s3 = "select sum(outtax-intax) as tax from (" & s1 & " union all " & s2 & ") as xxx"

            rs00.Open(s3, cconn9, ADODB.CursorTypeEnum.adOpenStatic)

            ' irow is row 2, the INPUT TAX CARRIED FORWARD row. Only each month's tax column (k+1)
            ' is filled.
            myform.MSHFlexGrid1.Col = k + 1
            myform.MSHFlexGrid1.Row = irow

            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow


            If rs00.RecordCount > 0 Then

                If Not IsDBNull(rs00.Fields("tax").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(irow, k + 1, Format(rs00.Fields("tax").Value, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(irow, k + 1, "0.00")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(irow, k + 1, "0.00")
            End If
            ' dc takes the value back from the cell text, so it is rounded to two places. The
            ' format has no group separators, so Val reads the whole number, including a minus
            ' sign.
            dc(xpc) = Val(myform.MSHFlexGrid1.get_TextMatrix(irow, k + 1))
            k = k + 2
        Next xpc

        xstructure2 = ""
        xstructure3 = ""

        xpc = 0
        ' str2 now holds the sale query, run on the reopened cconn1.
        If rsmf.State = 1 Then rsmf.Close()

        cconn1.Open()
        rsmf.Open(str2, cconn1, ADODB.CursorTypeEnum.adOpenStatic)


        ' Mirrors the purchase loop against 'S' rows of temp4, with the same grouping, subtotal
        ' and xpc rules, but without the pause.
        Do Until rsmf.EOF

            xstructure2 = rsmf.Fields("StructureName").Value

            If xstructure2 <> xstructure3 Then

                If xpc > 1 Then
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, xstructure3 & " TOTAL : ")

                    ybi = 2
                    For xpc = 0 To j - 1
                        myform.MSHFlexGrid1.Col = ybi
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellFontBold = True

                        myform.MSHFlexGrid1.Col = ybi + 1
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.CellFontBold = True


                        myform.MSHFlexGrid1.set_TextMatrix(i, ybi, Format(maintotonamount(xpc), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, ybi + 1, Format(maintottaxamount(xpc), "########0.00"))


                        ybi = ybi + 2
                    Next xpc
                    i = i + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If


                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, rsmf.Fields("StructureName").Value)
                i = i + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                xpc = 0
                For xpc = 0 To j - 1
                    maintotonamount(xpc) = 0
                    maintottaxamount(xpc) = 0
                Next xpc
            End If
            xpc = xpc + 1
            xstructure3 = rsmf.Fields("StructureName").Value

            myform.MSHFlexGrid1.set_TextMatrix(i, 0, rsmf.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, rsmf.Fields("percent").Value)
            cnt1 = 2
            For xpc = 0 To j - 1
                strns2 = Split(itemselect(xpc), "/")

                cmonth = CInt(strns2(0))
                cyear = CInt(strns2(1))
                If rs2.State = 1 Then rs2.Close()

                rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='S' AND string1='" & Replace(rsmf.Fields("pname").Value & "", "'", "''") & "' and month(cdate(string3))=" & cmonth & " and year(cdate(string3))=" & cyear, cconn1, ADODB.CursorTypeEnum.adOpenStatic)
                If rs2.RecordCount > 0 Then
                    If Not IsDBNull(rs2.Fields("onamt").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1, Format(rs2.Fields("onamt").Value, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))

                        maintotonamount(xpc) = maintotonamount(xpc) + Val(rs2.Fields("onamt").Value)
                        maintottaxamount(xpc) = maintottaxamount(xpc) + Val(rs2.Fields("taxamt").Value)

                        ' Sale tax buckets by GSTTYPE: 0 into fnaj, 2 into itotax, 1 into cstot
                        ' and 4 into sgstot; GSTTYPE 3 is not totalled.
                        If (rsmf.Fields("GSTTYPE").Value) = 0 Then
                            fnaj = fnaj + Val(rs2.Fields("taxamt").Value)
                        End If
                        If (rsmf.Fields("GSTTYPE").Value) = 2 Then
                            itotax = itotax + Val(rs2.Fields("taxamt").Value)
                        End If
                        If (rsmf.Fields("GSTTYPE").Value) = 1 Then
                            cstot = cstot + Val(rs2.Fields("taxamt").Value)
                        End If
                        If (rsmf.Fields("GSTTYPE").Value) = 4 Then
                            sgstot = sgstot + Val(rs2.Fields("taxamt").Value)
                        End If
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1, "0.00")
                        myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 + 1, "0.00")
                    End If

                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, cnt1, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(i, cnt1 + 1, "0.00")
                End If
                cnt1 = cnt1 + 2
            Next xpc


            i = i + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            rsmf.MoveNext()


        Loop

        ' Closing subtotal for the last sale group, under the same condition as the purchase
        ' section.
        If xpc > 1 Then
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, xstructure3 & " TOTAL : ")

            ybi = 2
            For xpc = 0 To j - 1
                myform.MSHFlexGrid1.Col = ybi
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Col = ybi + 1
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.CellFontBold = True


                myform.MSHFlexGrid1.set_TextMatrix(i, ybi, Format(maintotonamount(xpc), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i, ybi + 1, Format(maintottaxamount(xpc), "########0.00"))


                ybi = ybi + 2
            Next xpc
            i = i + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        i = i + 1

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1



        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "GRAND TOTAL ")

        k = 2
        For xpc = 0 To j - 1
            strns2 = Split(itemselect(xpc), "/")

            cmonth = CInt(strns2(0))
            cyear = CInt(strns2(1))
            If rs2.State = 1 Then rs2.Close()
            ' The sale grand total per month comes straight from every 'S' row in temp4 for that
            ' month.
            rs2.Open("select sum(double2) as onamt, sum(double3) as taxamt  from temp4 where string2='S' and month(cdate(string3))=" & cmonth & " and year(cdate(string3))=" & cyear, cconn1, ADODB.CursorTypeEnum.adOpenStatic)
            myform.MSHFlexGrid1.Col = k
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Col = k + 1

            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellFontBold = True

            If rs2.RecordCount > 0 Then
                If Not IsDBNull(rs2.Fields("onamt").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, k, Format(rs2.Fields("onamt").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, Format(rs2.Fields("taxamt").Value, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, k, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, "0.00")
                End If
            Else

                myform.MSHFlexGrid1.set_TextMatrix(i, k, "0.00")
                myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, "0.00")
            End If

            k = k + 2
        Next xpc
        i = i + 1

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' As on the input side, each output tax-type total gets a row only when it is positive.
        If fnaj > 0 Then

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "SGST TOTAL : " & Format(Val(fnaj), "########0.00"))

        End If


        If itotax > 0 Then

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "CGST TOTAL : " & Format(Val(itotax), "########0.00"))

        End If

        If cstot > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "IGST TOTAL : " & Format(Val(cstot), "########0.00"))
        End If

        If sgstot > 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "CESS TOTAL : " & Format(Val(sgstot), "########0.00"))
        End If


        i = i + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellFontBold = True
        ' Repeats the carried-forward figures from dc under each month's tax column.
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "OPENING INPUT TAX")
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        k = 2
        For xpc = 0 To j - 1
            myform.MSHFlexGrid1.Col = k + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, Format(dc(xpc), "########0.00"))
            k = k + 2
        Next xpc
        i = i + 1

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "MONTHLY TAX PAYABLE ")
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        k = 2
        ' TAXX holds each month's sale tax minus purchase tax, which is added to dc in the last
        ' row.
        Dim TAXX(j) As Double
        For xpc = 0 To j - 1
            strns2 = Split(itemselect(xpc), "/")

            cmonth = CInt(strns2(0))
            cyear = CInt(strns2(1))
            If rs2.State = 1 Then rs2.Close()
            ' s1 carries sale sums in the first columns and s2 carries purchase sums in the
            ' second, so s3 gives sale minus purchase for one month. Sale tax 1200 and purchase
            ' tax 900 give 300.00; only the tax difference is written.
            s1 = "select sum(double2) as onamt,0 as onamt1, sum(double3) as taxamt,0 as taxamt1  from temp4 where string2='S' and month(cdate(string3))=" & cmonth & " and year(cdate(string3))=" & cyear
            s2 = "select 0 as onamt,sum(double2) as onamt1,0 as taxamt, sum(double3) as taxamt1  from temp4 where string2='P' and month(cdate(string3))=" & cmonth & " and year(cdate(string3))=" & cyear
            s3 = "select sum(onamt-onamt1) as amt,sum(taxamt-taxamt1) as tax from (" & s1 & " union all " & s2 & ")"
            rs2.Open(s3, cconn1, ADODB.CursorTypeEnum.adOpenStatic)

            myform.MSHFlexGrid1.Col = k + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            If rs2.RecordCount > 0 Then

                If Not IsDBNull(rs2.Fields("tax").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, Format(rs2.Fields("tax").Value, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, "0.00")

                End If

            Else

                myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, "0.00")

            End If
            ' As with dc, the value is read back from the two-decimal cell text.
            TAXX(xpc) = Val(myform.MSHFlexGrid1.get_TextMatrix(i, k + 1))
            k = k + 2
        Next xpc
        i = i + 1


        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "MONTHLY TAX PAYABLE (NET) : ")
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        k = 2

        For xpc = 0 To j - 1
            myform.MSHFlexGrid1.Col = k + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            ' Net payable is the carried-forward balance plus the month's difference, floored at
            ' zero. dc of -500 and TAXX of 300 give -200, shown as 0.00; TAXX of 800 gives 300.00.
            myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, Format(Val(dc(xpc) + TAXX(xpc)), "########0.00"))

            If Val(myform.MSHFlexGrid1.get_TextMatrix(i, k + 1)) < 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, k + 1, "0.00")

            End If
            k = k + 2
        Next xpc
        ' Both connections are open at this point: cconn9 since the carried-forward step, and
        ' cconn1 since the sale query.
        cconn9.Close()
        cconn1.Close()
    End Sub


End Class
