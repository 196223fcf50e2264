' Fills the temp1 work table, with a copy of expense bills in temp3, with dated rows for an income
' and expense report over a chosen date range, and returns crptdic holding that range and a name
' flag. The one function settles the dates through a date dialog, lets the user pick sale bill
' series and voucher types in the SK_FrmCusparty dialog, then writes its sections in a fixed
' order: sales per series, net sale, collections, outstanding, expense bills and payments, other
' and total expense, and the differences between them. Each row's dstring starts with a section
' number taken from crstr1, followed by its label. The later summary steps find earlier rows only
' by matching that exact text, so the sections and their numbering must stay in step. Most
' sections write a zero row when they find nothing, and a final update gives midnight-dated rows
' the first real date found in temp1.
Imports Microsoft.VisualBasic.Compatibility
Imports AxMSHierarchicalFlexGridLib
Imports System
Imports System.Data.OleDb
Imports ADODB
Imports System.Drawing.Printing
Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D


Partial Public Class PmsRenrevia4
#Region "Income & Expense Details"
    ''' <summary>
    ''' Returns crptdic once all report rows are written. It returns Nothing in four cases: the date
    ''' dialog gives 5, the user rejects the selection dialog, the series grid has no data rows, or
    ''' pmsProcessStatus reports True part way through. In the first three cases temp1 keeps its
    ''' earlier contents; in the last it is partly filled. constring opens the ADODB connection and
    ''' is also handed to the date dialog.
    ''' </summary>
    Function MR_IncomeExpenseDetail_G(ByVal constring As String)
        ' A connection that cannot open raises to the caller. After it, a query or insert that
        ' fails is passed over and the next statement runs. No later step reports a failure, so a
        ' broken step shows up only as missing or zero rows in temp1.
        On Error GoTo 0

        ' Most locals are late-bound Object values. So + adds when both sides hold numbers,
        ' comparing a grid cell with 1 or 0 converts the cell text, and a counter such as nparty
        ' or rcnt counts Nothing as 0 the first time it is incremented.
        Dim dt1, dt2, db As Object
        Dim fromcdt1, tocdt2 As Object
        Dim dr, nseries, selcount, rowno, nparty, ncol As Object
        Dim sercaption, serwidth, seralign, typecaption, typewidth, typealign, seltitle As Object
        Dim nstr, adjstr0, ncount, adjflag, adjcnt, saleprefix, toutprefix As Object
        Dim anual, ctr, rcnt, nstatus, strStr, drs, nval As Object
        ' [cstr] is in brackets because CStr is a Visual Basic conversion keyword; the brackets
        ' make it an ordinary local name.
        Dim rowselno, cbselno, openingno, gridcount, rcot, [cstr], cstr1 As Object
        Dim lsalestr1, lsalestr, ltoutstr1, rs20, invstr, dr1 As Object
        Dim drstr1, dramt, invdate, crstr1, showstr, drstr11, reccount As Object
        Dim drstr2, drstr3, drstr11dt1, ampmtr, drstr11dt2, drstr11dt3, drstr11dt4 As Object
        Dim dmopno, dmtop, pab, pbank, adjamt, adjstr, adjstr1 As Object
        Dim ctramt, vouchstr, dmop, dmopno1, vrno1, vrno2 As Object
        Dim voucherheading, nqry, outstring2, jrnstr, strSQL, outstring As String
        ' oparr1 holds one row per chosen sale series. Column 0 is the quoted code from grid
        ' column 3, ready for an SQL IN list, and column 1 is the text from grid column 2, used
        ' inside row labels.
        Dim oparr1(,) As String
        Dim singlename As Boolean
        Dim ethcnt As Integer
        ' ndat takes dates through their text. Set to Nothing it is the default DateTime, whose
        ' Visual Basic text is time only. That is how zero rows reach temp1 as midnight, which the
        ' closing update then matches.
        Dim ndat As DateTime
        ' adjdate is a Nullable date so the insert strings can write NULL. IIf tests adjdate Is
        ' Nothing, which is true while it holds no value.
        Dim adjdate As Nullable(Of DateTime)
        Dim adjttl As Integer


        '--------------
        'Open the Connection
        Dim objCon As ADODB.Connection = New ADODB.Connection
        objCon.Open(constring)
        On Error Resume Next
        '--------------



        '=================
        'Set The Recordset
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        Dim rs22 As ADODB.Recordset = New ADODB.Recordset
        Dim rs21 As ADODB.Recordset = New ADODB.Recordset
        Dim rs2 As ADODB.Recordset = New ADODB.Recordset
        Dim rs3 As ADODB.Recordset = New ADODB.Recordset
        Dim rs23 As ADODB.Recordset = New ADODB.Recordset
        Dim rs24 As ADODB.Recordset = New ADODB.Recordset
        '==================


        dt1 = cdt1
        dt2 = cdt2

        ' db is not assigned before this test, and an unset Object compared with False counts as
        ' equal, so this first branch is the one that runs.
        If db = False Then
            Dim rs1 As ADODB.Recordset = New ADODB.Recordset
            ' The company row supplies the financial year. When either end of the range is not a
            ' date or is only midnight text, cdt1 and cdt2 take that year's bounds and h_cdt1
            ' takes its start.
            strSQL = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = dt1
                cdt2 = dt2
            End If
            rs1.Close()
            ' Sk_CallDateDialog runs however the range was set. A result of 5 closes the
            ' connection and leaves with no return value, so the caller gets Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then objCon.Close() : Exit Function
        Else
            ' On this path the date dialog is shown only when the range is unusable, and a result
            ' of 5 likewise ends the function.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then objCon.Close() : Exit Function
            End If
        End If

        ' Every query below puts fromcdt1 and tocdt2 between # signs, and Jet reads such literals
        ' month first, hence the MM/dd/yyyy text.
        fromcdt1 = Format(cdt1, "MM/dd/yyyy")
        tocdt2 = Format(cdt2, "MM/dd/yyyy")
        ' dt1 and dt2 now follow whatever range the dialog left in cdt1 and cdt2.
        dt1 = cdt1
        dt2 = cdt2

        '--------------

        voucherheading = ""
        dr = 0

        ' rs2 lists the sale bill series that have a description. It stays open, and its row
        ' position also bounds the per-series loops further down, so it is rewound with MoveFirst
        ' before each later loop.
        outstring2 = "select seriesname,SeriesDese from billseries where BillType='SALE' and SeriesDese<>''"

        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(outstring2, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        nseries = 0

        ' nseries becomes the last index for oparr1, so 3 series give nseries 2. With no series
        ' the message shows, nseries stays 0, and the code still goes on to the dialog.
        If rs2.State = 1 Then
            If rs2.RecordCount > 0 Then
                nseries = rs2.RecordCount - 1
            Else
                MsgBox("Series Description Is Not Defined." & vbCrLf & "Plz Define And Try The Report Again!!")
            End If
        End If
        ' oparr1 gets a first size here and is sized again once the selection is known.
        ReDim oparr1(nseries, 1)
        ' nqry and the three ser values feed the selection dialog's first grid, which lists the
        ' series descriptions and names.
        nqry = "select SeriesDese,seriesname from billseries where BillType='SALE' and  SeriesDese<>''"
        sercaption = "Select SeriesName:"
        serwidth = "3600"
        seralign = "1"
        ' The distinct mjournal types used in the range, joined by commas, become the second
        ' grid's list. Journal is always appended as the last entry, and the grid code below
        ' treats that last row apart from the rest.
        outstring2 = "SELECT distinct mjournal.Type from mjournal where mjournal.mdate between #" & fromcdt1 & "# and # " & tocdt2 & " #"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(outstring2, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            Do While Not rs.EOF
                ' The first type starts the list and each later one adds a comma before itself, so
                ' the list never begins with a comma.
                If voucherheading = "" Then
                    voucherheading = rs.Fields("Type").Value.ToString
                Else
                    voucherheading = voucherheading & "," & rs.Fields("Type").Value.ToString
                End If
                rs.MoveNext()
            Loop
        End If
        If voucherheading <> "" Then
            outstring2 = voucherheading & ",Journal"
        Else
            outstring2 = "Journal"
        End If

        typecaption = "Type:"
        typewidth = "3000"
        typealign = "1"
        seltitle = "Select Voucher Type "

        ' Sk_LoadCusparty shows the dialog. Its results are read afterwards straight from
        ' SK_FrmCusparty, where column 1 of each grid holds 1 for a ticked row.
        Call Sk_LoadCusparty(nqry, 0, sercaption, serwidth, seralign, 1, objCon, 0, "", "", outstring2, 1, typecaption, typewidth, typealign, 1, objCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Rejecting closes the form, rs2 and the connection without an Exit Function. Control then
        ' falls to the end of the function, which returns Nothing and leaves temp1 as it was.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            rs2.Close()
            objCon.Close()
        Else
            selcount = 0
            ' Rows includes the header row, so 1 means the series grid has no data rows and the
            ' report stops here.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                rs2.Close()
                objCon.Close()
                Exit Function
            Else
                ' This first pass only counts ticked series so oparr1 can be sized. For example, 5
                ' rows with rows 2 and 4 ticked give selcount 2.
                For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 1) = 1 Then
                        nparty = nparty + 1
                        selcount = selcount + 1
                    End If
                Next
            End If
            ' Ticking no series is taken as choosing all of them: selcount becomes the number of
            ' data rows.
            If selcount = 0 Then
                For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    nparty = nparty + 1
                    selcount = selcount + 1
                Next
            End If
            ' oparr1 is sized to the chosen count and dr keeps its last index, which bounds the
            ' three series loops below; selcount 2 gives dr 1. selcount is reset so it can serve
            ' as the fill index.
            ReDim oparr1(selcount - 1, 1)
            dr = selcount - 1
            selcount = 0
            For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 1) = 1 Then
                    ' ncol is the length of the series code. It is overwritten for each chosen
                    ' row, so the last chosen code's length is what every Left(...,ncol) test
                    ' below uses. A 2-character code makes the queries compare the first 2
                    ' characters of each invoice number with the code.
                    ncol = Len(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3))
                    ' The code is passed through SqlText and wrapped in quotes so it drops
                    ' straight into IN lists. Column 1 keeps the plain grid text used in labels.
                    oparr1(selcount, 0) = "'" & SqlText(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3)) & "'"
                    oparr1(selcount, 1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 2)
                    nparty = nparty + 1
                    selcount = selcount + 1
                End If
            Next
            ' When nothing was ticked, the same fill runs over every row, matching the count taken
            ' above.
            If selcount = 0 Then
                For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ncol = Len(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3))
                    oparr1(selcount, 0) = "'" & SqlText(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3)) & "'"
                    oparr1(selcount, 1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 2)
                    nparty = nparty + 1
                    selcount = selcount + 1
                Next
            End If
            nstr = ""
            adjstr0 = ""
            ncount = 0
            adjflag = 0
            adjcnt = 0
            ethcnt = 0

            ' ncount is the type grid's data-row count. More than 1 means there is at least one
            ' voucher type besides the last Journal row, and the loop stops at Rows - 2 to leave
            ' that last row out.
            ncount = Val((SK_FrmCusparty.MSHFlexGrid2.Rows - 1))
            If ncount > 1 Then
                For rowno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 2
                    ' Each ticked type is trimmed and added to nstr as a quoted, comma-separated
                    ' item for the mjournal.type in (...) filters. adjcnt = 1 records that nstr is
                    ' not empty.
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 1) = 1 Then
                        adjcnt = 1
                        If nstr = "" Then
                            nstr = "'" & SqlText(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2)))) & "'"
                        Else
                            nstr = nstr & ",'" & SqlText(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2)))) & "'"
                        End If
                        nparty = nparty + 1
                        ethcnt = ethcnt + 1
                    End If
                Next

                ' No type is ticked here. The test looks at the Journal row on every pass, so
                ' either every type row goes into nstr or none does. When the Journal row is
                ' unticked, both flags are set and both mjournal and journal bills are used.
                If ethcnt = 0 Then
                    For rowno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 2
                        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(SK_FrmCusparty.MSHFlexGrid2.Rows - 1, 1) = 0 Then
                            If nstr = "" Then
                                nstr = "'" & SqlText(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2)))) & "'"
                            Else
                                nstr = nstr & ",'" & SqlText(LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2)))) & "'"
                            End If
                            nparty = nparty + 1
                        End If
                    Next
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(SK_FrmCusparty.MSHFlexGrid2.Rows - 1, 1) = 0 Then
                        adjcnt = 1
                        adjflag = 1
                    End If
                End If

            End If
            ' A ticked Journal row sets adjflag, which brings in the journal-side queries
            ' (adjstr1). Ticking only that row leaves adjcnt at 0, so the report uses journal
            ' bills alone. With no type listed, an unticked Journal row counts as all, as above.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(SK_FrmCusparty.MSHFlexGrid2.Rows - 1, 1) = 1 Or adjcnt = 0 Then
                adjflag = 1
            End If
            ' singlename goes back to the caller as entry 3 of crptdic and is False for this
            ' report.
            singlename = False
            SK_FrmCusparty.Close()
            ' The amounts go into the SQL and through Val as text, so the report runs with a decimal
            ' point whatever the culture writes, and the culture is set back at its end.
            Dim savedCulture As System.Globalization.CultureInfo = SK_SetDecimalPoint()
            ' temp1 and temp333 are emptied first, since every summary step below sums whatever
            ' temp1 holds under a given label.
            outstring = "delete from temp1"
            objCon.Execute(outstring)
            outstring = "delete from temp333"
            objCon.Execute(outstring)
            outstring = ""
            rs = Nothing
            rs = New ADODB.Recordset
            ' Only the first Parameter row is read. A SaleReportWord of S becomes the SQL text
            ' 'S-', so the queries show sale invoice 123 as S-123; an empty word gives '' and the
            ' bare number. ToutReportWord does the same for Transferout.
            rs.Open("Select * From Parameter", objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rs.Fields("SaleReportWord").Value.ToString <> "" Then
                saleprefix = "'" & SqlText(rs.Fields("SaleReportWord").Value) & "-'"
            Else
                saleprefix = "''"
            End If
            If rs.Fields("ToutReportWord").Value.ToString <> "" Then
                toutprefix = "'" & SqlText(rs.Fields("ToutReportWord").Value) & "-'"
            Else
                toutprefix = "''"
            End If

            ' The Parameter recordset is closed and released before rs is reused for the series
            ' queries.
            If IsNothing(rs) = False Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            anual = 1000
            ctr = ctr + 1
            ' rcnt starts as Nothing, so after one increment nstatus is 1 and the progress window
            ' always opens. drs is the handle later passed to pmsProcessStatus and
            ' pmsCloseProcess.
            rcnt = rcnt + 1
            nstatus = rcnt
            strStr = "Income And Expense Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(nstatus) = 1 Then
                drs = pmsSetProcess("Please Wait !!! Preparing Report.....", strStr)
            End If

            nval = "Gathering Information....."
            ' These fixed values decide which union at the invstr choice runs. rowselno = 1 with
            ' cbselno = 0 gives lsalestr1 UNION lsalestr. With openingno = 0 the opening-balance
            ' part is not added.
            rowselno = 1
            cbselno = 0
            openingno = 0
            gridcount = 1
            ' gridcount is the number of chosen series. The first summary label number is
            ' gridcount + 1, right after the numbers given to the per-series rows.
            gridcount = UBound(oparr1, 1) + 1
            rcot = 0
            [cstr] = ""
            cstr1 = ""
            ' The loop makes one pass per chosen series. It also stops when rs2 reaches its end,
            ' and rs2 steps once per pass, so it runs for the smaller of the chosen count and the
            ' billseries row count; with 3 chosen out of 5 rows it runs for rcot 0, 1 and 2.
            While rcot <= dr And rs2.EOF <> True
                ' With a code length, each query keeps only invoices whose first ncol characters
                ' match the current oparr1 entry. Without one, the series label is 'BLANK' and
                ' every invoice in the range is taken.
                If Val(ncol) > 0 Then
                    ' lsalestr1 takes the range's sales whose joined party code is 0, and lsalestr
                    ' takes all sales of the series. Both report Gross as the full invoice amount
                    ' in this sales section. ltoutstr1 reads Transferout in the same shape.
                    lsalestr1 = "SELECT Left(Sale.Invno," & ncol & ") As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Party.Pcode =0 And Left(Sale.Invno," & ncol & ") In (" & oparr1(rcot, 0) & ")"
                    lsalestr = "SELECT Left(Sale.Invno," & ncol & ") As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "#  And Left(Sale.Invno," & ncol & ") In (" & oparr1(rcot, 0) & ")"
                    ltoutstr1 = "SELECT Left(Transferout.Invno," & ncol & ") As BSeries,district.districtname As district, " & toutprefix & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,Transferout.Gross As Gross, Transferout.Paid As paid, Transferout.remarks As Remarks FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "#  And Left(Transferout.Invno," & ncol & ") In (" & oparr1(rcot, 0) & ")"

                Else
                    lsalestr1 = "SELECT 'BLANK' As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Party.Pcode =0 "
                    lsalestr = "SELECT 'BLANK' As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,sale.Gross As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "#  "
                    ltoutstr1 = "SELECT 'BLANK' As BSeries,district.districtname As district, " & toutprefix & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,Transferout.Gross As Gross, Transferout.Paid As paid, Transferout.remarks As Remarks FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# "

                End If

                ' jrnstr lists journal and mjournal debit lines in the range, with the same
                ' columns as the sale queries so it can join a UNION. It is added only when
                ' cbselno is 1.
                jrnstr = "select 'JRN' As BSeries,district.districtname,journal.mno as invno,LEN(journal.mno) as linv, journal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city,journal.mopdate AS DUEDATE,journaldetail.dramount as gross,journaldetail.paid as paid, journal.narration as remarks from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on party.pcode=journaldetail.pcode)left join district on district.districtno=party.partydistrict)where  journal.Mdate Between #" & fromcdt1 & "# And #" & tocdt2 & "#  " & _
                           " union select 'MJRN' As BSeries,district.districtname,mjournal.mno as invno,LEN(mjournal.mno) as linv, mjournal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city,mjournal.mopdate AS DUEDATE,mjournaldetail.dramount as gross,mjournaldetail.paid as paid, mjournal.narration as remarks from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on party.pcode=mjournaldetail.pcode)left join district on district.districtno=party.partydistrict)where  mjournal.Mdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# "

                If openingno = 1 Then
                    If Val(ncol) > 0 Then
                        strSQL = "Select SeriesName From openingbalance where SeriesName in(" & oparr1(rcot, 0) & ") "

                        rs20 = Nothing
                        rs20 = New ADODB.Recordset
                        rs20.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic)
                        If rs20.RecordCount > 0 Then
                            lsalestr1 = lsalestr1 & " UNION SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, Openingbalance.duedate AS duedate,Openingbalance.dramount As Gross, Openingbalance.paid AS Paid, Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))   And Openingbalance.Type = 'Distribution' AND OPENINGBALANCE.SERIESNAME IN(" & oparr1(rcot, 0) & ")"
                        End If
                    Else
                        lsalestr1 = lsalestr1 & " UNION SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, Openingbalance.duedate AS duedate,Openingbalance.dramount As Gross, Openingbalance.paid AS Paid, Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))   And Openingbalance.Type = 'Distribution'"
                    End If
                End If
                ' rs20 is opened only on the opening-balance path. Releasing it here keeps one
                ' series' recordset from carrying into the next.
                If Not IsNothing(rs20) = True Then
                    If rs20.State = 1 Then
                        rs20.Close()
                    End If
                    rs20 = Nothing
                End If

                ' UNION drops rows that repeat exactly. A sale matched by both lsalestr1 and
                ' lsalestr appears once.
                If rowselno = 1 Then
                    If cbselno = 1 Then
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " UNION " & jrnstr & " Order By BSeries,Invdate,Linv,Invno"
                    Else
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " Order By BSeries,Invdate,Linv,Invno"
                    End If
                ElseIf rowselno = 2 Then
                    If cbselno = 1 Then
                        invstr = "" & lsalestr1 & " UNION " & ltoutstr1 & " UNION " & jrnstr & " Order By BSeries,Invdate,Linv,Invno"
                    Else
                        invstr = "" & lsalestr1 & " UNION " & ltoutstr1 & " Order By BSeries,Invdate,Linv,Invno"
                    End If
                ElseIf rowselno = 3 Then
                    If cbselno = 1 Then
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " UNION " & ltoutstr1 & " UNION " & jrnstr & " Order By BSeries,Invdate,Linv,Invno"
                    Else
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " UNION " & ltoutstr1 & " Order By BSeries,Invdate,Linv,Invno"
                    End If
                End If

                rs = Nothing
                rs = New ADODB.Recordset
                ' A static cursor is used, so RecordCount gives the real row count that the checks
                ' below rely on.
                rs.Open(invstr, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                dr1 = rs.RecordCount

                ' A True from pmsProcessStatus ends the function here, with temp1 partly filled.
                If pmsProcessStatus(drs, "") = True Then
                    rs.Close()
                    rs2.Close()
                    Call pmsCloseProcess(drs)
                    objCon.Close()
                    System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                    Exit Function
                End If
                ' An entry with an empty code writes nothing and adds no label to cstr, so the
                ' summary steps leave that series out.
                If Not (oparr1(rcot, 0) = "") Then
                    ' Labels are built from '0', the series number rcot + 1 and the series name,
                    ' so a first series named Retail gets '01Retail'. cstr gathers these quoted
                    ' labels for the Total Sale and Total Receivable IN lists, and cstr1 gathers
                    ' the quoted names alone.
                    If rs.State = 1 Then
                        If rs.RecordCount > 0 Then
                            If [cstr] = "" Then
                                [cstr] = "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                                cstr1 = "'" & SqlText(oparr1(rcot, 1)) & "'"
                            Else
                                [cstr] = [cstr] & "," & "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                                cstr1 = cstr1 & "," & "'" & SqlText(oparr1(rcot, 1)) & "'"
                            End If
                            Do While Not rs.EOF
                                ' Each invoice becomes one temp1 row. dstring holds the label,
                                ' ddate1 the invoice date, dstring1 its three-letter month with a
                                ' two-digit year, and ddouble the Gross amount, written into the
                                ' SQL as text.
                                drstr1 = "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                                dramt = rs.Fields("Gross").Value.ToString
                                ndat = rs.Fields("Invdate").Value.ToString
                                invdate = Format(rs.Fields("Invdate").Value, "MMM yy")

                                outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values (" & drstr1 & ",'" & ndat & "','" & invdate & "'," & dramt & ")"

                                objCon.Execute(outstring)
                                rs.MoveNext()
                            Loop
                        Else
                            ' A series with no invoices still gets one row with amount 0, an empty
                            ' month and the default date, so it keeps its place in the report. The
                            ' closing update later gives that row a real date.
                            If [cstr] = "" Then
                                [cstr] = "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                                cstr1 = "'" & SqlText(oparr1(rcot, 1)) & "'"
                            Else
                                [cstr] = [cstr] & "," & "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                                cstr1 = cstr1 & "," & "'" & SqlText(oparr1(rcot, 1)) & "'"
                            End If
                            drstr1 = "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                            dramt = 0
                            ndat = Nothing
                            invdate = ""
                            outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values (" & drstr1 & ",'" & ndat & "','" & invdate & "'," & dramt & ")"
                            objCon.Execute(outstring)
                        End If
                    Else
                        ' When the query could not open, the same zero row is written, since
                        ' errors at this point are passed over.
                        If [cstr] = "" Then
                            [cstr] = "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                            cstr1 = "'" & SqlText(oparr1(rcot, 1)) & "'"
                        Else
                            [cstr] = [cstr] & "," & "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                            cstr1 = cstr1 & "," & "'" & SqlText(oparr1(rcot, 1)) & "'"
                        End If
                        drstr1 = "'0" & rcot + 1 & SqlText(oparr1(rcot, 1)) & "'"
                        dramt = 0
                        ndat = Nothing
                        invdate = ""
                        outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values (" & drstr1 & ",'" & ndat & "','" & invdate & "'," & dramt & ")"
                        objCon.Execute(outstring)
                    End If
                End If

                If rs.State = 1 Then
                    rs.Close()
                End If
                ' rcot and rs2 advance together, and every loop over the series keeps this
                ' pairing.
                rcot = rcot + 1
                rs2.MoveNext()
            End While

            'Total Sale  - Party Net Start -------

            crstr1 = gridcount + 1
            showstr = ""
            drstr11 = ""

            ' This builds the two-digit number. showstr opens an SQL string literal with it, and
            ' drstr11 is the bare number for labels built in code. crstr1 4 gives showstr '04 and
            ' drstr11 04; 12 gives '12 and 12.
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If
            ' Sums the sale rows written above, grouped by date and by series label, so one date
            ' with sales in two series yields two rows. Each is written back under the single
            ' label Total Sale (In Net), with the date in dd/MM/yy form.
            strSQL = "Select ddate1 as invdate," & showstr & "Total Sale (In Net)' as party,sum(ddouble) as Gross from temp1 where dstring in(" & [cstr] & ") group by ddate1,dstring"

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs.RecordCount
            If reccount > 0 Then
                Do While Not rs.EOF
                    drstr1 = rs.Fields("party").Value
                    dramt = rs.Fields("Gross").Value.ToString
                    ndat = rs.Fields("invdate").Value.ToString
                    invdate = Format(rs.Fields("Invdate").Value, "dd/MM/yy")
                    outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"

                    objCon.Execute(outstring)

                    rs.MoveNext()
                Loop
            Else
                ' With no sale rows at all, a single zero row keeps the Total Sale label present.
                drstr1 = drstr11 & "Total Sale (In Net)"
                dramt = 0
                ndat = Nothing
                invdate = ""
                outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"

                objCon.Execute(outstring)
            End If

            If rs.State = 1 Then
                rs.Close()
            End If
            ' The series loop left rs2 at its end; rewinding it lets the next loop's EOF test pass
            ' again.
            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
            End If
            ' Each series' collection gets its own number, starting right after Total Sale. With
            ' Total Sale at 04 and 3 series, the collections use 05, 06 and 07.
            crstr1 = crstr1 + 1
            rcot = 0
            While rcot <= dr And rs2.EOF <> True
                showstr = ""
                drstr11 = ""

                If Val(crstr1) <= 9 Then
                    showstr = "'0" & crstr1
                    drstr11 = "0" & crstr1
                Else
                    showstr = "'" & crstr1
                    drstr11 = crstr1
                End If


                ' Sums, per money date, the receipts credited in moneydetail that adjustvalue
                ' links, with type 11 or 15 and in either direction, to a sale of this series. The
                ' label carries the series name, so each series has its own rows.
                strSQL = "Select [money.mdate] as invdate," & showstr & "Collection from " & SqlText(oparr1(rcot, 1)) & "' as party,sum(adjustvalue.amount) as Gross from (([Money] left join moneydetail on [money].mno=moneydetail.mno)left join adjustvalue on (adjustvalue.tono=moneydetail.mno or adjustvalue.fromno=moneydetail.mno))left join sale on (adjustvalue.tono=sale.invno or adjustvalue.fromno=sale.invno)  where (adjustvalue.type=11 or adjustvalue.type=15) And Left(Sale.Invno," & ncol & ") In (" & oparr1(rcot, 0) & ") and moneydetail.acctype='Cr' and [money].mdate between #" & fromcdt1 & "# And #" & tocdt2 & "# group by [money.mdate] "

                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                dr1 = rs.RecordCount
                If dr1 > 0 Then
                    Do While Not rs.EOF
                        drstr1 = rs.Fields("party").Value.ToString
                        dramt = rs.Fields("Gross").Value.ToString
                        ndat = rs.Fields("invdate").Value.ToString
                        invdate = Format(rs.Fields("invdate").Value, "MMM yy")
                        outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & SqlText(drstr1) & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                        objCon.Execute(outstring)

                        rs.MoveNext()
                    Loop
                Else
                    ' A series with no matching receipts gets one zero row under its label.
                    drstr1 = drstr11 & "Collection from " & oparr1(rcot, 1)
                    dramt = 0
                    ndat = Nothing
                    invdate = ""
                    outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & SqlText(drstr1) & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                    objCon.Execute(outstring)
                End If


                If rs.State = 1 Then
                    rs.Close()
                End If
                crstr1 = crstr1 + 1
                rcot = rcot + 1
                rs2.MoveNext()
            End While
            ' After the loop crstr1 already points past the last series, and this step moves it on
            ' once more. So with collections ending at 07, Other Collection is numbered 09.
            crstr1 = crstr1 + 1
            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If
            ' Other Collection per money date is all credited receipt amounts (Gross1) less the
            ' part adjusted with type 11 or 15 (Gross2), for all series together. UNION ALL keeps
            ' both halves even when their values repeat, and the outer GROUP BY nets them, so
            ' receipts of 1000 with 600 adjusted give 400.
            nqry = "Select [money.mdate] as invdate," & showstr & "Other Collection' as party,sum(moneydetail.cramount) as Gross1,0 AS Gross2 from [Money] left join moneydetail on [money].mno=moneydetail.mno where moneydetail.acctype='Cr' and [money].mdate between #" & fromcdt1 & "# And #" & tocdt2 & "# group by [money.mdate] "
            outstring2 = "Select [money.mdate] as invdate," & showstr & "Other Collection' as party,0 AS Gross1,sum(adjustvalue.amount) as Gross2 from ([Money] left join moneydetail on [money].mno=moneydetail.mno)left join adjustvalue on (adjustvalue.tono=moneydetail.mno or adjustvalue.fromno=moneydetail.mno) where (adjustvalue.type=11 or adjustvalue.type=15) and moneydetail.acctype='Cr' and [money].mdate between #" & fromcdt1 & "# And #" & tocdt2 & "# group by [money.mdate] "
            strSQL = "Select invdate,party,sum(Gross1) as gross3,sum(Gross2) as gross4,sum(Gross1-Gross2) as gross from (" & nqry & " UNION ALL " & outstring2 & ") GROUP by invdate,party"

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            dr1 = rs.RecordCount
            If dr1 > 0 Then
                Do While Not rs.EOF
                    drstr1 = rs.Fields("party").Value.ToString
                    dramt = rs.Fields("Gross").Value.ToString
                    ndat = rs.Fields("invdate").Value.ToString
                    invdate = Format(rs.Fields("invdate").Value, "MMM yy")
                    outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"

                    objCon.Execute(outstring)

                    rs.MoveNext()
                Loop
            Else
                drstr1 = drstr11 & "Other Collection"
                dramt = 0
                ndat = Nothing
                invdate = ""
                outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                objCon.Execute(outstring)
            End If

            If rs.State = 1 Then
                rs.Close()
            End If

            crstr1 = crstr1 + 1
            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If
            ' drstr2 keeps this section's number so the collection-versus-expense step can find
            ' these rows by label.
            drstr2 = drstr11
            ' Collection (Net) is every credited receipt amount per money date, with no adjustment
            ' taken off.
            strSQL = "Select [money.mdate] as invdate," & showstr & "Collection (Net)' as party,sum(moneydetail.cramount) as Gross from [Money] left join moneydetail on [money].mno=moneydetail.mno where moneydetail.acctype='Cr' and [money].mdate between #" & fromcdt1 & "# And #" & tocdt2 & "# group by [money.mdate] "

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            dr1 = rs.RecordCount
            If dr1 > 0 Then
                Do While Not rs.EOF
                    drstr1 = rs.Fields("party").Value.ToString
                    dramt = rs.Fields("Gross").Value.ToString
                    ndat = rs.Fields("invdate").Value.ToString
                    invdate = Format(rs.Fields("invdate").Value, "MMM yy")
                    outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"

                    objCon.Execute(outstring)
                    rs.MoveNext()
                Loop
            Else
                drstr1 = drstr2 & "Collection (Net)"
                dramt = 0
                ndat = Nothing
                invdate = ""
                outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                objCon.Execute(outstring)
            End If

            If rs.State = 1 Then
                rs.Close()
            End If


            ' The next number is kept in drstr3 and becomes the first outstanding series' number.
            ' The loop below hands out one number per series from here.
            crstr1 = crstr1 + 1
            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If

            drstr3 = drstr11
            'Total Sale  - Party Net End -------
            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
            End If
            rcot = 0
            ' This loop has no EOF test on rs2, so it runs once for every chosen series, rcot 0 to
            ' dr. rs2 is still stepped to keep the pairing.
            While rcot <= dr
                showstr = ""
                drstr11 = ""
                If Val(crstr1) <= 9 Then
                    showstr = "'0" & crstr1
                    drstr11 = "0" & crstr1
                Else
                    showstr = "'" & crstr1
                    drstr11 = crstr1
                End If

                ' These are the same queries as the sales section, but each amount is Gross minus
                ' Paid. lsalestr and ltoutstr1 keep only invoices with Gross above Paid.
                ' lsalestr1, for party code 0, keeps every invoice, so a fully paid one there adds
                ' 0.
                If Val(ncol) > 0 Then
                    lsalestr1 = "SELECT Left(Sale.Invno," & ncol & ") As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Party.Pcode =0 And Left(Sale.Invno," & ncol & ") In (" & oparr1(rcot, 0) & ")"
                    lsalestr = "SELECT Left(Sale.Invno," & ncol & ") As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Sale.gross > sale.paid And Left(Sale.Invno," & ncol & ") In (" & oparr1(rcot, 0) & ")"
                    ltoutstr1 = "SELECT Left(Transferout.Invno," & ncol & ") As BSeries,district.districtname As district, " & toutprefix & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,(Transferout.Gross-Transferout.Paid) As Gross, Transferout.Paid As paid, Transferout.remarks As Remarks FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Transferout.gross > Transferout.Paid And Left(Transferout.Invno," & ncol & ") In (" & oparr1(rcot, 0) & ")"

                Else
                    lsalestr1 = "SELECT 'BLANK' As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Party.Pcode =0 "
                    lsalestr = "SELECT 'BLANK' As BSeries,district.districtname As district, " & saleprefix & " + sale.invno As Invno,len(Sale.Invno) As Linv, sale.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Sale.duedate As duedate,(sale.Gross- sale.Paid) As Gross, sale.Paid As paid, sale.remarks As Remarks FROM (sale LEFT JOIN party AS party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Sale.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Sale.gross > sale.paid "
                    ltoutstr1 = "SELECT 'BLANK' As BSeries,district.districtname As district, " & toutprefix & " + Transferout.invno As Invno,len(Transferout.Invno) As Linv, Transferout.invdate As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city,Transferout.duedate As duedate,(Transferout.Gross-Transferout.Paid) As Gross, Transferout.Paid As paid, Transferout.remarks As Remarks FROM (Transferout LEFT JOIN party AS party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where Transferout.Invdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# And Transferout.gross > Transferout.Paid"
                End If

                ' The journal parts likewise give debit less paid, and only where something is
                ' still unpaid.
                jrnstr = "select 'JRN' As BSeries,district.districtname,journal.mno as invno,LEN(journal.mno) as linv, journal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city,journal.mopdate AS DUEDATE,(journaldetail.dramount-journaldetail.paid) as gross,journaldetail.paid as paid, journal.narration as remarks from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on party.pcode=journaldetail.pcode)left join district on district.districtno=party.partydistrict)where journaldetail.dramount > journaldetail.paid and journal.Mdate Between #" & fromcdt1 & "# And #" & tocdt2 & "#  " & _
                           " union select 'MJRN' As BSeries,district.districtname,mjournal.mno as invno,LEN(mjournal.mno) as linv, mjournal.mdate as invdate, party.pname as party, party.address1 As Add1, party.address2 As Add2, party.city As city,mjournal.mopdate AS DUEDATE,(mjournaldetail.dramount-mjournaldetail.paid) as gross,mjournaldetail.paid as paid, mjournal.narration as remarks from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on party.pcode=mjournaldetail.pcode)left join district on district.districtno=party.partydistrict)where mjournaldetail.dramount > mjournaldetail.paid and mjournal.Mdate Between #" & fromcdt1 & "# And #" & tocdt2 & "# "

                If openingno = 1 Then
                    If Val(ncol) > 0 Then
                        strSQL = "Select SeriesName From openingbalance where SeriesName in(" & oparr1(rcot, 0) & ") "

                        rs20 = Nothing
                        rs20 = New ADODB.Recordset
                        rs20.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic)
                        If rs20.RecordCount > 0 Then
                            lsalestr1 = lsalestr1 & " UNION SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, Openingbalance.duedate AS duedate,(Openingbalance.dramount-Openingbalance.paid) As Gross, Openingbalance.paid AS Paid, Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))  And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution' AND OPENINGBALANCE.SERIESNAME IN(" & oparr1(rcot, 0) & ")"
                        End If
                    Else
                        lsalestr1 = lsalestr1 & " UNION SELECT 'OPENING' As BSeries,district.districtname As district,'O-DIST-' + Openingbalance.no1 AS Invno,Len(Openingbalance.no1) AS Linv, Openingbalance.date As Invdate, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As city, Openingbalance.duedate AS duedate,(Openingbalance.dramount-Openingbalance.paid) As Gross, Openingbalance.paid AS Paid, Openingbalance.narration As Remarks FROM ( Openingbalance LEFT JOIN party AS party ON Openingbalance.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE (((Openingbalance.dramount)>0))  And Openingbalance.dramount > Openingbalance.Paid And Openingbalance.Type = 'Distribution'"
                    End If
                End If

                If Not IsNothing(rs20) = True Then
                    If rs20.State = 1 Then
                        rs20.Close()
                    End If
                    rs20 = Nothing
                End If

                If rowselno = 1 Then
                    If cbselno = 1 Then
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " UNION " & jrnstr & " Order By BSeries,Invdate,Linv,Invno"
                    Else
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " Order By BSeries,Invdate,Linv,Invno"
                    End If
                ElseIf rowselno = 2 Then
                    If cbselno = 1 Then
                        invstr = "" & lsalestr1 & " UNION " & ltoutstr1 & " UNION " & jrnstr & " Order By BSeries,Invdate,Linv,Invno"
                    Else
                        invstr = "" & lsalestr1 & " UNION " & ltoutstr1 & " Order By BSeries,Invdate,Linv,Invno"
                    End If
                ElseIf rowselno = 3 Then
                    If cbselno = 1 Then
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " UNION " & ltoutstr1 & " UNION " & jrnstr & " Order By BSeries,Invdate,Linv,Invno"
                    Else
                        invstr = "" & lsalestr1 & " UNION " & lsalestr & " UNION " & ltoutstr1 & " Order By BSeries,Invdate,Linv,Invno"
                    End If
                End If


                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(invstr, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                dr1 = rs.RecordCount


                If Not (oparr1(rcot, 0) = "") Then
                    If dr1 > 0 Then
                        Do While Not rs.EOF
                            ' Every outstanding row carries its series label and section number,
                            ' so number 11 with series Retail gives the label 11Outstanding Of
                            ' Retail.
                            drstr1 = "" & drstr11 & "Outstanding Of " & oparr1(rcot, 1) & ""
                            dramt = rs.Fields("Gross").Value.ToString
                            ndat = rs.Fields("Invdate").Value.ToString
                            invdate = Format(rs.Fields("Invdate").Value, "MMM yy")
                            outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & SqlText(drstr1) & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                            objCon.Execute(outstring)
                            rs.MoveNext()
                        Loop
                    Else
                        ' A series with nothing outstanding still gets one zero row, which the
                        ' total step then sums as 0.
                        drstr1 = "" & drstr11 & "Outstanding Of " & oparr1(rcot, 1) & ""
                        dramt = 0
                        ndat = Nothing
                        invdate = ""
                        outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & SqlText(drstr1) & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                        objCon.Execute(outstring)
                    End If
                End If
                If rs.State = 1 Then
                    rs.Close()
                End If

                crstr1 = crstr1 + 1
                rcot = rcot + 1
                rs2.MoveNext()
            End While

            crstr1 = crstr1 + 1
            ' drstr11dt1 restarts at the first outstanding number so the next loop can rebuild
            ' each series' label and read its rows back.
            drstr11dt1 = drstr3


            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If

            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
            End If

            rcot = 0
            ampmtr = 0
            ' Each series' outstanding rows are summed per date and month and written again under
            ' one Total Outstanding Of Sale number. The sum is per series, so two series owing on
            ' one date give two total rows. ampmtr becomes 555 once anything is written.
            While rcot <= dr
                showstr = ""
                drstr11 = ""
                If Val(crstr1) <= 9 Then
                    showstr = "'0" & crstr1
                    drstr11 = "0" & crstr1
                Else
                    showstr = "'" & crstr1
                    drstr11 = crstr1
                End If

                strSQL = "Select dstring,ddate1,dstring1,sum(ddouble) as outstndamt from temp1 where dstring='" & drstr11dt1 & "Outstanding Of " & SqlText(oparr1(rcot, 1)) & "' group by dstring,ddate1,dstring1"

                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                dr1 = rs.RecordCount
                If dr1 > 0 Then
                    Do While Not rs.EOF
                        ampmtr = 555
                        drstr1 = "" & drstr11 & "Total Outstanding Of Sale"
                        dramt = rs.Fields("outstndamt").Value.ToString
                        ndat = rs.Fields("ddate1").Value.ToString
                        invdate = rs.Fields("dstring1").Value.ToString
                        outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                        objCon.Execute(outstring)
                        rs.MoveNext()
                    Loop
                End If
                ' The lookup number steps the way the writing loop did: from 11 to 12, then 13,
                ' with Format keeping two digits.
                drstr11dt1 = Format(Val(drstr11dt1) + 1, "00")
                rcot = rcot + 1
                rs2.MoveNext()
            End While

            ' A single zero row keeps the label present only when no total row was written.
            If (ampmtr = 0) Then
                drstr1 = "" & drstr11 & "Total Outstanding Of Sale"
                dramt = 0
                ndat = Nothing
                invdate = ""
                outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                objCon.Execute(outstring)
            End If
            If rs.State = 1 Then
                rs.Close()
            End If

            crstr1 = crstr1 + 1
            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If
            ' drstr11dt2 keeps the Bills For Expense number for the Total Payable step.
            drstr11dt2 = drstr11

            '---Bank-----------

            dramt = ""
            dmopno = 0
            invdate = ""
            dmtop = 0
            pab = ""
            pbank = ""
            adjamt = 0
            ' temp3 is emptied before this section writes its expense bills there.
            outstring = "delete from temp3"
            objCon.Execute(outstring)
            outstring = ""


            strSQL = "Select yearfrom,yearto from company"

            rs21 = Nothing
            rs21 = New ADODB.Recordset
            rs21.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            'Bill For Exepense

            adjstr = "Select '1' as type1, party.pcode,party.pname,mjournaldetail.mno,mjournaldetail.mdate as invdt,mjournal.narration ,Format(mjournaldetail.mdate,'MMM yy') as invdate,Format(mjournaldetail.mdate,' yy') as myear,iif(Format(mjournaldetail.mdate,'MMM')='Jan',1,iif(Format(mjournaldetail.mdate,'MMM')='Feb',2,iif(Format(mjournaldetail.mdate,'MMM')='Mar',3,iif(Format(mjournaldetail.mdate,'MMM')='Apr',4,iif(Format(mjournaldetail.mdate,'MMM')='May',5,iif(Format(mjournaldetail.mdate,'MMM')='Jun',6,iif(Format(mjournaldetail.mdate,'MMM')='Jul',7,iif(Format(mjournaldetail.mdate,'MMM')='Aug',8,iif(Format(mjournaldetail.mdate,'MMM')='Sep',9,iif(Format(mjournaldetail.mdate,'MMM')='Oct',10,iif(Format(mjournaldetail.mdate,'MMM')='Nov',11,iif(Format(mjournaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(mjournaldetail.cramount) as pamt from (mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode where mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & nstr & ") and mjournaldetail.mdate between #" & fromcdt1 & "# and #" & tocdt2 & "# group by party.pcode,party.pname,mjournaldetail.mno,mjournal.narration,mjournaldetail.mdate"
            ' These are the same bills from journal, with no type filter. type1 '1' or '2' marks
            ' which source a row came from.
            adjstr1 = "Select '2' as type1, party.pcode,party.pname,journaldetail.mno,journaldetail.mdate as invdt,journal.narration ,Format(journaldetail.mdate,'MMM yy') as invdate,Format(journaldetail.mdate,' yy') as myear,iif(Format(journaldetail.mdate,'MMM')='Jan',1,iif(Format(journaldetail.mdate,'MMM')='Feb',2,iif(Format(journaldetail.mdate,'MMM')='Mar',3,iif(Format(journaldetail.mdate,'MMM')='Apr',4,iif(Format(journaldetail.mdate,'MMM')='May',5,iif(Format(journaldetail.mdate,'MMM')='Jun',6,iif(Format(journaldetail.mdate,'MMM')='Jul',7,iif(Format(journaldetail.mdate,'MMM')='Aug',8,iif(Format(journaldetail.mdate,'MMM')='Sep',9,iif(Format(journaldetail.mdate,'MMM')='Oct',10,iif(Format(journaldetail.mdate,'MMM')='Nov',11,iif(Format(journaldetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(journaldetail.cramount) as pamt from (journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode where journaldetail.acctype='CR' and party.accounttype in (2,10,11)  and journaldetail.mdate between #" & fromcdt1 & "# and #" & tocdt2 & "# group by party.pcode,party.pname,journaldetail.mno,journal.narration,journaldetail.mdate"

            ' adjflag is set to 1 whenever adjcnt is 0, so one branch always runs. Both flags
            ' merge mjournal and journal bills by date, source and number; adjcnt alone takes
            ' mjournal bills, and adjflag alone takes journal bills.
            If adjflag = 1 And adjcnt = 1 Then
                invstr = "" & adjstr & " union all " & adjstr1 & " order by invdt,type1,mno"
            ElseIf adjcnt = 1 Then
                invstr = "" & adjstr & " order by mjournaldetail.mdate,mjournaldetail.mno"
            ElseIf adjflag = 1 Then
                invstr = "" & adjstr1 & " order by journaldetail.mdate,journaldetail.mno"
            End If

            ' Regrouping sums pamt into one row per party, source, bill number, date and
            ' narration, so a bill with several credit lines becomes one row.
            strSQL = "Select pcode,pname as party,type1,mno,invdt,narration,invdate,myear,mmonth,sum(pamt) as cramt from (" & invstr & ") group by pcode,pname,type1,mno,invdt,narration,invdate,myear,mmonth order by invdt,type1,mno"

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs.RecordCount
            adjdate = Nothing
            adjttl = 0
            If reccount > 0 Then
                Do While Not rs.EOF
                    ctramt = 0
                    ' For each bill, rs22 is opened with the payment vouchers adjusted to it by
                    ' type 4, in the same month and range and for the same party. The row written
                    ' below sets ctramt to 0 and leaves the mode fields empty.
                    vouchstr = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,voucher.mop,voucher.mopno,Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear,iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3,iif(Format(voucherdetail.mdate,'MMM')='Apr',4,iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6,iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8,iif(Format(voucherdetail.mdate,'MMM')='Sep',9,iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from ((((voucher left join voucherdetail on voucher.mno=voucherdetail.mno)left join adjustvalue on voucher.mno=adjustvalue.fromno)left join mjournal on adjustvalue.tono=mjournal.mno)left join journal on adjustvalue.tono=journal.mno) left join party on voucherdetail.pcode=party.pcode where voucherdetail.acctype='Dr' and adjustvalue.type=4 and (totype='MJournal' or totype='Journal') AND adjustvalue.tono='" & SqlText(rs.Fields("mno").Value) & "' and Format(voucherdetail.mdate,'MMM yy')='" & SqlText(rs.Fields("Invdate").Value) & "' and voucherdetail.mdate  between #" & fromcdt1 & "# and #" & tocdt2 & "#  and party.pcode =" & rs.Fields("pcode").Value & " group by party.pcode,party.pname,voucherdetail.mdate,voucher.mop,voucher.mopno order by party.pname"
                    strSQL = "Select pcode,pname,invdt,mop,mopno,invdate,myear,mmonth,sum(pamt) as dramt from (" & vouchstr & ") group by pcode,pname,invdt,mop,mopno,invdate,myear,mmonth order by pname,myear,mmonth"

                    rs22 = Nothing
                    rs22 = New ADODB.Recordset
                    rs22.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    drstr1 = "" & drstr11 & "Bills For Expense"
                    dramt = rs.Fields("cramt").Value.ToString
                    ' Journal bills get JRL- before their number so they stay apart from mjournal
                    ' numbers in the report. type1 is text, and the comparison with 2 converts it.
                    If rs.Fields("type1").Value = 2 Then

                        dmopno = "JRL-" & rs.Fields("mno").Value.ToString

                    Else
                        dmopno = rs.Fields("mno").Value.ToString
                    End If
                    ndat = rs.Fields("Invdt").Value.ToString
                    invdate = rs.Fields("Invdate").Value.ToString
                    ' At most the first 255 characters of the narration are kept.
                    dmtop = Mid(rs.Fields("narration").Value.ToString, 1, 255)

                    ctramt = 0
                    adjdate = Nothing
                    dmop = ""
                    dmopno1 = ""
                    ' adjdate was just cleared, so the IIf writes NULL into ddate2. The month text
                    ' and bill number pass through SqlText.
                    outstring = "insert into temp1(dstring,ddate1,ddate2,dstring1,ddouble,ddouble1,dstring3,dstring4,dstring5,dstring6) values ('" & drstr1 & "','" & ndat & "'," & IIf(adjdate Is Nothing, "NULL", "'" & adjdate & "'") & ",'" & SqlText(invdate) & "'," & dramt & "," & ctramt & ",'" & SqlText(dmopno) & "','" & SqlText(dmtop) & "','" & dmop & "','" & dmopno1 & "')"

                    objCon.Execute(outstring)

                    ' The same bill also goes to temp3, with its date, month, amount, number and
                    ' narration.
                    outstring = "insert into temp3(string1,AdjBillDate,string2,double1,string3,string4) values ('" & drstr1 & "','" & ndat & "','" & SqlText(invdate) & "'," & dramt & ",'" & SqlText(dmopno) & "','" & SqlText(dmtop) & "')"

                    objCon.Execute(outstring)
                    rs.MoveNext()
                    ' rs22 is closed after each bill, before the next bill opens it again.
                    If rs22.State = 1 Then
                        rs22.Close()
                    End If
                Loop
            Else
                ' With no bills, the zero row goes only to temp3. temp1 then has no Bills For
                ' Expense row, so Total Payable comes from Other Expense alone.
                drstr1 = "" & drstr11 & "Bills For Expense"
                dramt = 0
                dmopno = ""
                ndat = Nothing
                invdate = ""
                dmtop = ""
                outstring = "insert into temp3(string1,AdjBillDate,string2,double1,string3,string4) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ",'" & dmopno & "','" & dmtop & "')"
                objCon.Execute(outstring)
            End If


            If Not IsNothing(rs) = True Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            crstr1 = crstr1 + 1

            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If

            'Expense Paid Against Bill

            adjstr = "Select '1' as type1, party.pcode,party.pname,mjournaldetail.mno,voucher.mdate as invdt,mjournal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear,iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4,iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8,iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & nstr & ") and voucher.mdate between #" & fromcdt1 & "# and #" & tocdt2 & "# group by party.pcode,party.pname,mjournaldetail.mno,mjournal.narration,voucher.mdate"
            adjstr1 = "Select '2' as type1, party.pcode,party.pname,journaldetail.mno,voucher.mdate as invdt,journal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear,iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4,iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8,iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='Journal' and adjustvalue.type=4 and journaldetail.acctype='CR' and party.accounttype in (2,10,11)  and voucher.mdate between #" & fromcdt1 & "# and #" & tocdt2 & "# group by party.pcode,party.pname,journaldetail.mno,journal.narration,voucher.mdate"

            If adjflag = 1 And adjcnt = 1 Then
                invstr = "" & adjstr & " union all " & adjstr1 & " order by invdt,type1,mno"
            ElseIf adjcnt = 1 Then
                invstr = "" & adjstr & " order by voucher.mdate,mjournaldetail.mno"
            ElseIf adjflag = 1 Then
                invstr = "" & adjstr1 & " order by voucher.mdate,journaldetail.mno"
            End If
            ' Every bill payment row is kept, so equal payments of one type to one party on one
            ' day are each counted.
            strSQL = "Select type1,pcode,pname,invdt,invdate,pamt as dramt,mmonth,myear from (" & invstr & ") order by invdt,myear,mmonth"

            rs22 = Nothing
            rs22 = New ADODB.Recordset
            rs22.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs22.RecordCount
            If reccount > 0 Then
                Do While Not rs22.EOF
                    drstr1 = "" & drstr11 & "Expense Paid Against Bill"

                    dramt = rs22.Fields("dramt").Value.ToString
                    If rs22.State = 1 Then
                        If rs22.RecordCount > 0 Then
                            ctramt = Val(rs22.Fields("dramt").Value.ToString)
                        Else
                            ctramt = 0
                        End If
                    Else
                        ctramt = 0
                    End If

                    ' adjdate takes the voucher date when one is set; otherwise the insert writes
                    ' NULL.
                    If Not IsNothing(rs22.Fields("Invdt").Value) = True Then
                        adjdate = rs22.Fields("Invdt").Value
                    Else
                        adjdate = Nothing
                    End If

                    ' These rows fill only dstring, ddate1 and ddouble, so their month column
                    ' stays empty.
                    outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "'," & IIf(adjdate Is Nothing, "NULL", "'" & adjdate & "'") & "," & dramt & ")"
                    objCon.Execute(outstring)

                    rs22.MoveNext()
                Loop
            Else
                ' This zero row gets NULL as its date rather than the midnight default, so the
                ' closing update leaves its date empty.
                drstr1 = "" & drstr11 & "Expense Paid Against Bill"
                dramt = 0
                adjdate = Nothing

                outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "'," & IIf(adjdate Is Nothing, "NULL", "'" & adjdate & "'") & "," & dramt & ")"
                objCon.Execute(outstring)
            End If

            'Other Expense
            crstr1 = crstr1 + 1

            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If
            ' drstr11dt3 keeps the Other Expense number for Total Payable.
            drstr11dt3 = drstr11

            ' Other Expense: all voucher debit lines per party and voucher date (dramt1) less what
            ' was adjusted to bills (dramt2), with the bill side chosen by the same flags. UNION
            ' ALL keeps both parts and grouping by party and date nets them, so debits of 500 with
            ' 300 adjusted to bills give 200.
            adjstr = "Select '3' as type1, party.pcode,party.pname,voucherdetail.mno,voucher.mdate as invdt,voucher.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear,iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4,iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8,iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(voucherdetail.dramount) as pamt from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno) left join party on voucherdetail.pcode=party.pcode where  voucherdetail.acctype='Dr' and voucher.mdate between #" & fromcdt1 & "# and #" & tocdt2 & "# group by party.pcode,party.pname,voucherdetail.mno,voucher.narration,voucher.mdate"
            invstr = adjstr & " order by voucher.mdate,voucherdetail.mno"
            nqry = "Select type1,pcode,pname,invdt,invdate,pamt as dramt1,0 as dramt2,mmonth,myear from (" & invstr & ") order by invdt,myear,mmonth"
            adjstr = "Select '1' as type1, party.pcode,party.pname,mjournaldetail.mno,voucher.mdate as invdt,mjournal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear,iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4,iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8,iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from (((mjournal left join mjournaldetail on mjournal.mno=mjournaldetail.mno) left join party on mjournaldetail.pcode=party.pcode)left join adjustvalue on mjournal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='MJournal' and adjustvalue.type=4 and mjournaldetail.acctype='CR' and party.accounttype in (2,10,11) and mjournal.type in (" & nstr & ") and voucher.mdate between #" & fromcdt1 & "# and #" & tocdt2 & "# group by party.pcode,party.pname,mjournaldetail.mno,mjournal.narration,voucher.mdate"
            adjstr1 = "Select '2' as type1, party.pcode,party.pname,journaldetail.mno,voucher.mdate as invdt,journal.narration ,Format(voucher.mdate,'MMM yy') as invdate,Format(voucher.mdate,' yy') as myear,iif(Format(voucher.mdate,'MMM')='Jan',1,iif(Format(voucher.mdate,'MMM')='Feb',2,iif(Format(voucher.mdate,'MMM')='Mar',3,iif(Format(voucher.mdate,'MMM')='Apr',4,iif(Format(voucher.mdate,'MMM')='May',5,iif(Format(voucher.mdate,'MMM')='Jun',6,iif(Format(voucher.mdate,'MMM')='Jul',7,iif(Format(voucher.mdate,'MMM')='Aug',8,iif(Format(voucher.mdate,'MMM')='Sep',9,iif(Format(voucher.mdate,'MMM')='Oct',10,iif(Format(voucher.mdate,'MMM')='Nov',11,iif(Format(voucher.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(adjustvalue.amount) as pamt from (((journal left join journaldetail on journal.mno=journaldetail.mno) left join party on journaldetail.pcode=party.pcode)left join adjustvalue on journal.mno=adjustvalue.tono)left join voucher on adjustvalue.fromno=voucher.mno where adjustvalue.totype='Journal' and adjustvalue.type=4 and journaldetail.acctype='CR' and party.accounttype in (2,10,11)  and voucher.mdate between #" & fromcdt1 & "# and #" & tocdt2 & "# group by party.pcode,party.pname,journaldetail.mno,journal.narration,voucher.mdate"

            If adjflag = 1 And adjcnt = 1 Then
                invstr = "" & adjstr & " union all " & adjstr1 & " order by invdt,type1,mno"
            ElseIf adjcnt = 1 Then
                invstr = "" & adjstr & " order by voucher.mdate,mjournaldetail.mno"
            ElseIf adjflag = 1 Then
                invstr = "" & adjstr1 & " order by voucher.mdate,journaldetail.mno"
            End If
            outstring2 = "Select type1,pcode,pname,invdt,invdate,0 as dramt1,pamt as dramt2,mmonth,myear from (" & invstr & ") order by invdt,myear,mmonth"
            ' Grouping drops the voucher and bill numbers, so each party and date gives one net
            ' row.
            strSQL = "Select pcode,pname,invdt,invdate,sum(dramt1) as dramt3,sum(dramt2) as dramt4,sum(dramt1-dramt2) as dramt,mmonth,myear from (" & nqry & " union all " & outstring2 & ") group by pcode,pname,invdt,invdate,mmonth,myear order by invdt,myear,mmonth"

            rs22 = Nothing
            rs22 = New ADODB.Recordset
            rs22.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs22.RecordCount
            If reccount > 0 Then
                Do While Not rs22.EOF
                    drstr1 = "" & drstr11 & "Other Expense"
                    dramt = rs22.Fields("dramt").Value.ToString
                    If rs22.State = 1 Then
                        If rs22.RecordCount > 0 Then
                            ctramt = Val(rs22.Fields("dramt").Value.ToString)
                        Else
                            ctramt = 0
                        End If
                    Else
                        ctramt = 0
                    End If

                    If Not IsNothing(rs22.Fields("Invdt").Value) = True Then
                        adjdate = rs22.Fields("Invdt").Value
                    Else
                        adjdate = Nothing
                    End If

                    outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "'," & IIf(adjdate Is Nothing, "NULL", "'" & adjdate & "'") & "," & dramt & ")"
                    objCon.Execute(outstring)

                    rs22.MoveNext()
                Loop
            Else
                drstr1 = "" & drstr11 & "Other Expense"
                dramt = 0
                adjdate = Nothing

                outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "'," & IIf(adjdate Is Nothing, "NULL", "'" & adjdate & "'") & "," & dramt & ")"
                objCon.Execute(outstring)
            End If

            'Total Expense
            crstr1 = crstr1 + 1

            showstr = ""
            drstr11 = ""
            If Val(crstr1) <= 9 Then
                showstr = "'0" & crstr1
                drstr11 = "0" & crstr1
            Else
                showstr = "'" & crstr1
                drstr11 = crstr1
            End If
            ' drstr11dt4 keeps the Total Expense number for the difference step.
            drstr11dt4 = drstr11

            ' Total Expense is every voucher debit line in the range, grouped per party, date,
            ' voucher, mode and narration, with nothing taken off.
            vouchstr = "Select party.pcode,party.pname,voucherdetail.mdate as invdt,voucher.mno,voucher.mop,voucher.mopno,voucher.narration,Format(voucherdetail.mdate,'MMM yy') as invdate,Format(voucherdetail.mdate,' yy') as myear,iif(Format(voucherdetail.mdate,'MMM')='Jan',1,iif(Format(voucherdetail.mdate,'MMM')='Feb',2,iif(Format(voucherdetail.mdate,'MMM')='Mar',3,iif(Format(voucherdetail.mdate,'MMM')='Apr',4,iif(Format(voucherdetail.mdate,'MMM')='May',5,iif(Format(voucherdetail.mdate,'MMM')='Jun',6,iif(Format(voucherdetail.mdate,'MMM')='Jul',7,iif(Format(voucherdetail.mdate,'MMM')='Aug',8,iif(Format(voucherdetail.mdate,'MMM')='Sep',9,iif(Format(voucherdetail.mdate,'MMM')='Oct',10,iif(Format(voucherdetail.mdate,'MMM')='Nov',11,iif(Format(voucherdetail.mdate,'MMM')='Dec',12)))))))))))) as mmonth,sum(voucherdetail.dramount) as pamt from (voucher left join voucherdetail on voucher.mno=voucherdetail.mno) left join party on voucherdetail.pcode=party.pcode where voucherdetail.acctype='Dr' and voucherdetail.mdate  between #" & fromcdt1 & "# and #" & tocdt2 & "#  group by party.pcode,party.pname,voucherdetail.mdate,voucher.mno,voucher.mop,voucher.mopno,voucher.narration order by party.pname"
            strSQL = "Select pcode,pname,invdt,mno,mop,mopno,narration,invdate,myear,mmonth,sum(pamt) as dramt from (" & vouchstr & ") group by pcode,pname,invdt,mno,mop,mopno,narration,invdate,myear,mmonth order by pname,myear,mmonth"

            rs22 = Nothing
            rs22 = New ADODB.Recordset
            rs22.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs22.RecordCount
            If reccount > 0 Then
                Do While Not rs22.EOF
                    drstr1 = "" & drstr11 & "Total Expense"
                    dramt = rs22.Fields("dramt").Value.ToString
                    If rs22.State = 1 Then
                        If rs22.RecordCount > 0 Then
                            ctramt = Val(rs22.Fields("dramt").Value.ToString)
                        Else
                            ctramt = 0
                        End If
                    Else
                        ctramt = 0
                    End If

                    If Not IsNothing(rs22.Fields("Invdt").Value) = True Then
                        adjdate = rs22.Fields("Invdt").Value
                    Else
                        adjdate = Nothing
                    End If

                    outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "'," & IIf(adjdate Is Nothing, "NULL", "'" & adjdate & "'") & "," & dramt & ")"
                    objCon.Execute(outstring)

                    rs22.MoveNext()
                Loop
            Else
                drstr1 = "" & drstr11 & "Total Expense"
                dramt = 0
                adjdate = Nothing

                outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "'," & IIf(adjdate Is Nothing, "NULL", "'" & adjdate & "'") & "," & dramt & ")"
                objCon.Execute(outstring)
            End If

            ' The remaining sections put crstr1 into their labels as it stands, without the
            ' leading zero added below 10, so a value of 9 gives 9Diff. In Collection & Expense.
            crstr1 = crstr1 + 1
            'Difference in Collection & Expense Start ------
            nqry = "Select ddate1 as invdate,dstring as party,sum(ddouble) as Gross1,0 as Gross2 from temp1 where dstring='" & drstr2 & "Collection (Net)' group by ddate1,dstring"
            outstring2 = "Select ddate1 as invdate,dstring as party,0 as Gross1,sum(ddouble) as Gross2 from temp1 where dstring='" & drstr11dt4 & "Total Expense' group by ddate1,dstring"
            strSQL = "Select invdate,'" & crstr1 & "Diff. In Collection & Expense' as party,sum(Gross1-Gross2) as Gross from (" & nqry & " union all " & outstring2 & ") group by invdate"

            rs22 = Nothing
            rs22 = New ADODB.Recordset
            rs22.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs22.RecordCount
            If reccount > 0 Then
                Do While Not rs22.EOF
                    drstr1 = rs22.Fields("party").Value.ToString
                    dramt = rs22.Fields("gross").Value.ToString
                    ndat = rs22.Fields("Invdate").Value.ToString
                    outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "','" & ndat & "'," & dramt & ")"
                    objCon.Execute(outstring)

                    rs22.MoveNext()
                Loop
            Else
                drstr1 = crstr1 & "Diff. In Collection & Expense"
                dramt = 0
                ndat = Nothing
                outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "','" & ndat & "'," & dramt & ")"
                objCon.Execute(outstring)
            End If

            If rs22.State = 1 Then
                rs22.Close()
            End If

            crstr1 = crstr1 + 1
            ' vrno1 keeps this number for the final difference. Total Receivable sums the same
            ' cstr labels with the same grouping as Total Sale (In Net), so its amounts match
            ' those rows under another label.
            vrno1 = crstr1
            strSQL = "Select ddate1 as invdate,'" & crstr1 & "Total Receivable' as party,sum(ddouble) as Gross from temp1 where dstring in(" & [cstr] & ") group by ddate1,dstring"

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs.RecordCount
            If reccount > 0 Then
                Do While Not rs.EOF
                    drstr1 = rs.Fields("party").Value
                    dramt = rs.Fields("Gross").Value.ToString
                    ndat = rs.Fields("invdate").Value.ToString
                    invdate = Format(rs.Fields("Invdate").Value, "dd/MM/yy")
                    outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                    objCon.Execute(outstring)
                    rs.MoveNext()
                Loop
            Else
                drstr1 = crstr1 & "Total Receivable"
                dramt = 0
                ndat = Nothing
                invdate = ""
                outstring = "insert into temp1(dstring,ddate1,dstring1,ddouble) values ('" & drstr1 & "','" & ndat & "','" & invdate & "'," & dramt & ")"
                objCon.Execute(outstring)
            End If

            If rs.State = 1 Then
                rs.Close()
            End If

            crstr1 = crstr1 + 1

            ' vrno2 keeps the Total Payable number for the final difference.
            vrno2 = crstr1

            ' Total Payable per date adds the Bills For Expense and Other Expense rows, found
            ' through the numbers kept in drstr11dt2 and drstr11dt3.
            nqry = "Select ddate1 as invdate,dstring as party,sum(ddouble) as Gross1,0 as Gross2 from temp1 where dstring='" & drstr11dt2 & "Bills For Expense' group by ddate1,dstring"
            outstring2 = "Select ddate1 as invdate,dstring as party,0 as Gross1,sum(ddouble) as Gross2 from temp1 where dstring='" & drstr11dt3 & "Other Expense' group by ddate1,dstring"
            strSQL = "Select invdate,'" & crstr1 & "Total Payable' as party,sum(Gross1+Gross2) as Gross from (" & nqry & " union all " & outstring2 & ") group by invdate"

            rs22 = Nothing
            rs22 = New ADODB.Recordset
            rs22.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs22.RecordCount
            If reccount > 0 Then
                Do While Not rs22.EOF
                    drstr1 = rs22.Fields("party").Value.ToString
                    dramt = rs22.Fields("gross").Value.ToString
                    ndat = rs22.Fields("Invdate").Value.ToString
                    outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "','" & ndat & "'," & dramt & ")"
                    objCon.Execute(outstring)

                    rs22.MoveNext()
                Loop
            Else
                drstr1 = crstr1 & "Total Payable"
                dramt = 0
                ndat = Nothing
                outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "','" & ndat & "'," & dramt & ")"
                objCon.Execute(outstring)
            End If
            If rs22.State = 1 Then
                rs22.Close()
            End If
            crstr1 = crstr1 + 1
            ' Receivable less Payable per date, read back through the labels built from vrno1 and
            ' vrno2.
            nqry = "Select ddate1 as invdate,dstring as party,sum(ddouble) as Gross1,0 as Gross2 from temp1 where dstring='" & vrno1 & "Total Receivable' group by ddate1,dstring"
            outstring2 = "Select ddate1 as invdate,dstring as party,0 as Gross1,sum(ddouble) as Gross2 from temp1 where dstring='" & vrno2 & "Total Payable' group by ddate1,dstring"
            strSQL = "Select invdate,'" & crstr1 & "Difference in Receivable/Payable' as party,sum(Gross1-Gross2) as Gross from (" & nqry & " union all " & outstring2 & ") group by invdate"

            rs22 = Nothing
            rs22 = New ADODB.Recordset
            rs22.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            reccount = rs22.RecordCount
            If reccount > 0 Then
                Do While Not rs22.EOF
                    drstr1 = rs22.Fields("party").Value.ToString
                    dramt = rs22.Fields("gross").Value.ToString
                    ndat = rs22.Fields("Invdate").Value.ToString
                    outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "','" & ndat & "'," & dramt & ")"
                    objCon.Execute(outstring)

                    rs22.MoveNext()
                Loop
            Else
                drstr1 = crstr1 & "Difference in Receivable/Payable"
                dramt = 0
                ndat = Nothing
                outstring = "insert into temp1(dstring,ddate1,ddouble) values ('" & drstr1 & "','" & ndat & "'," & dramt & ")"
                objCon.Execute(outstring)
            End If
            If rs22.State = 1 Then
                rs22.Close()
            End If
            ' First returns one non-midnight, non-null date from temp1, in the order the rows are
            ' read, and it becomes ndat.
            strSQL = "select first(ddate1) as dt1  from temp1 where ddate1 <> #12:00:00 AM#"

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(strSQL, objCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            dr1 = rs.RecordCount
            If dr1 > 0 Then
                If rs.State = 1 Then
                    If rs.RecordCount > 0 Then
                        ndat = rs.Fields("dt1").Value
                    End If
                End If
            End If
            ' Zero rows written with the default date reach temp1 as midnight. Giving them the
            ' date found above lets the report place them among real rows. Rows written with NULL
            ' are not matched.
            strSQL = "update temp1 set ddate1='" & ndat & "' where ddate1=#12:00:00 AM#"
            objCon.Execute(strSQL)


            ' The progress window closes and the culture saved before the report is restored.
            Call pmsCloseProcess(drs)
            System.Threading.Thread.CurrentThread.CurrentCulture = savedCulture


            If rs22.State = 1 Then
                rs22.Close()
            End If
            ' The connection is closed only if it is still open.
            If objCon.State = 1 Then
                objCon.Close()
            End If
            ' crptdic is cleared and refilled for the caller: key 1 holds the start date, 2 the
            ' end date, and 3 singlename. The same dictionary is then returned.
            crptdic.Clear()
            crptdic.Add("1", cdt1)
            crptdic.Add("2", cdt2)
            crptdic.Add("3", singlename)
            Return crptdic
        End If
    End Function

#End Region

End Class
