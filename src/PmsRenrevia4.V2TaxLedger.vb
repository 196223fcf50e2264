' Builds a day-by-day tax ledger for one account code PC in the form's flex grid. It starts from a
' brought-forward balance and carries a running Dr/Cr balance down every row. One date-ranged
' recordset is opened per source table up front. Then, for each day from cdt1 to cdt2, the code
' scans them in a fixed order: purchases and transfers in, sales, wholesale and transfers out,
' credit and debit notes, and finally money, journal, voucher, footer and mjournal detail rows.
' Stock documents post the summed TaxCal result of their detail lines, notes post only lines whose
' tax type belongs to a tax plan on account PC, and the other sources post their own debit or
' credit amounts. Debits raise the balance, credits lower it, and a last row shows the period's
' debit and credit totals with the closing balance.
Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' myform is late-bound and must expose Show, Text, Label3 and MSHFlexGrid1. cdt1 and cdt2
    ''' bound the report inclusively. PC is the account code matched against pcode and against
    ''' taxplan.account. xMytablep3 and xMytable11000 are only passed on to MR_ReturnTaxBalance.
    ''' </summary>
    Sub V2TaxLedger(ByVal myform As Object, ByVal Constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByRef PC As Integer, ByVal xMytablep3 As Recordset, ByVal xMytable11000 As Recordset)
        ' A connection or ledger query that cannot open raises to the caller. A missing company
        ' row is skipped, and so is a failing step while the grid is filled (a missing field or an
        ' empty lookup leaves cells blank or variables holding earlier values).
        On Error GoTo 0
        ' Every query in the routine runs on this one connection, which is closed on the normal
        ' path at the end.
        Dim MyConnection1 As New ADODB.Connection
        MyConnection1.Open(Constring)
        Dim MyDataSet As New ADODB.Recordset
        Dim MyDataSettax As New ADODB.Recordset
        Dim totalcd As Integer
        Dim cntr As Integer
        Dim cname As String
        Dim SQLS As String
        Dim totalrd As Integer
        Dim totalcd1 As Integer
        Dim partyno As String
        Dim MyDataSettax5 As New ADODB.Recordset
        Dim MyDataSettax4 As New ADODB.Recordset
        Dim cntp As Integer
        Dim MyDataSettax3 As New ADODB.Recordset
        Dim InvAmtp As Double
        Dim MyDataSettaxbp As New ADODB.Recordset
        Dim MyDataSettax2 As New ADODB.Recordset
        Dim InvAmts As Double
        Dim l_teles As Object
        Dim MyDataSettaxbs As New ADODB.Recordset
        Dim cntbs As Integer
        Dim MyDataSettax3s As New ADODB.Recordset
        Dim cntbo As Integer
        Dim MyDataSettaxbo As New ADODB.Recordset
        Dim MyDataSettax6 As New ADODB.Recordset
        Dim MyDataSettaxbm As New ADODB.Recordset
        Dim MyDataSettax3m As New ADODB.Recordset
        Dim MyDataSettaxbj As New ADODB.Recordset
        Dim cntbj As Integer
        Dim MyDataSettax3j As New ADODB.Recordset
        Dim cntfo As Integer
        Dim helpstr(7) As String
        Dim cntr1 As Integer
        Dim MyDataSet11 As New ADODB.Recordset
        Dim MyDataSetcomp As New ADODB.Recordset
        Dim MyDataSettaxplan As New ADODB.Recordset
        Dim MyDataSetpar As New ADODB.Recordset
        Dim MyDataSetmon As New ADODB.Recordset
        Dim MyDataSetvoc As New ADODB.Recordset
        Dim MyDataSetjor As New ADODB.Recordset
        Dim MyDataSetpara As New ADODB.Recordset
        Dim iTRD As New ADODB.Recordset
        Dim iTRDH As New ADODB.Recordset
        Dim xprat As New ADODB.Recordset
        Dim dt1 As Date
        Dim petax As Double
        Dim pepertax As Double
        Dim psubtotal As Double
        Dim MyDataSettax11 As New ADODB.Recordset
        Dim MyDataSettax12 As New ADODB.Recordset
        Dim strSql As String
        Dim totalrow As Integer
        Dim mno As String
        Dim tmps As String
        Dim cnt4 As Integer
        Dim tmp121 As Double
        Dim tmplen As Integer
        Dim tmpinstr As Integer
        Dim opr1 As String
        Dim mrp As Double
        Dim terms As Double
        Dim openingbalcr As Double
        Dim ct1 As Double
        Dim baseamount As Double
        Dim sp As Double
        Dim ct As Double
        Dim itemtotal As Double
        Dim cc As Double
        Dim tmp1 As Double
        Dim cy As Double
        Dim qty As Double
        Dim fq As Double
        Dim disp As Double
        Dim rate2 As Double
        Dim ex As Double
        Dim cst As Double
        Dim cfc As Double
        Dim oprsale1 As Double
        Dim oprsale2 As Double
        Dim tempstr As String
        ' Each recordset is reset with the same close, release and recreate pattern, so a fresh
        ' object is always opened on the shared connection; opening an ADO recordset that is
        ' already open would raise.
        If MyDataSetcomp.State = 1 Then MyDataSetcomp.Close()
        MyDataSetcomp = Nothing
        MyDataSetcomp = New ADODB.Recordset
        ' Whole tables are loaded once here. company supplies the year start, parameter supplies
        ' the report words for transfers, and money, journal and voucher are cloned per day in the
        ' ledger section. party is later replaced by single-party lookups.
        strSql = "select * from company"
        ' A static cursor is a snapshot with a reliable RecordCount, which the code tests
        ' throughout before calling MoveFirst.
        MyDataSetcomp.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettaxplan.State = 1 Then MyDataSettaxplan.Close()
        MyDataSettaxplan = Nothing
        MyDataSettaxplan = New ADODB.Recordset
        strSql = "select * from taxplan"
        MyDataSettaxplan.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSetpar.State = 1 Then MyDataSetpar.Close()
        MyDataSetpar = Nothing
        MyDataSetpar = New ADODB.Recordset
        strSql = "select * from party"
        MyDataSetpar.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSetmon.State = 1 Then MyDataSetmon.Close()
        MyDataSetmon = Nothing
        MyDataSetmon = New ADODB.Recordset
        strSql = "select * from [money]"
        MyDataSetmon.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSetvoc.State = 1 Then MyDataSetvoc.Close()
        MyDataSetvoc = Nothing
        MyDataSetvoc = New ADODB.Recordset
        strSql = "select * from voucher"
        MyDataSetvoc.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSetjor.State = 1 Then MyDataSetjor.Close()
        MyDataSetjor = Nothing
        MyDataSetjor = New ADODB.Recordset
        strSql = "select * from journal"
        MyDataSetjor.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSetpara.State = 1 Then MyDataSetpara.Close()
        MyDataSetpara = Nothing
        MyDataSetpara = New ADODB.Recordset
        strSql = "select * from parameter"
        MyDataSetpara.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)

        Dim cdt1or As Date
        Dim BalanceBroughtForward As Double

        InvAmts = 0
        InvAmtp = 0

        On Error Resume Next
        ' The first company row's yearfrom starts the span summed for the opening balance. If that
        ' field cannot be read, cdt1or keeps the default Date value.
        cdt1or = MyDataSetcomp.Fields("yearfrom").Value
        On Error GoTo 0

        ' The opening balance is whatever MR_ReturnTaxBalance returns for yearfrom through the day
        ' before cdt1, so cdt1 itself is left to the grid rows. Positive means Dr and negative
        ' means Cr throughout. Every posted row adjusts this same variable, so it ends as the
        ' closing balance.
        BalanceBroughtForward = MR_ReturnTaxBalance(PC, Constring, cdt1or, cdt1.AddDays(-1), xMytablep3, xMytable11000)

        ' Showing the form and then clearing the grid structure leaves an empty grid that is
        ' rebuilt below.
        myform.Show()
        myform.MSHFlexGrid1.ClearStructure()
        myform.MSHFlexGrid1.Rows = 0
        Dim totl As Object
        Dim totc As Object
        totl = 0
        totc = 1

        If iTRDH.State = 1 Then iTRDH.Close()
        iTRDH = Nothing
        iTRDH = New ADODB.Recordset
        Dim sdt1 As String = cdt1.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        Dim sdt2 As String = cdt2.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        ' The date literals are rebuilt by position from sdt1 and sdt2, the dd/MM/yyyy text of
        ' cdt1 and cdt2 whatever the system short date, taking characters 4-5, then 1-2, then
        ' 7-10. It turns dd/MM/yyyy into MM-dd-yyyy, the month-first form that # # literals are
        ' read in. Every range query below repeats this conversion. val(sno) sorts numbers
        ' stored as text by value, so 9 comes before 10.
        iTRDH.Open("select purchase.* from  purchase where sdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# order by [sdate],val(sno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If iTRDH.RecordCount > 0 Then
            iTRDH.MoveFirst()
            Do While iTRDH.EOF = False
                totc = totc + 1
                iTRDH.MoveNext()
            Loop
        End If
        If iTRDH.RecordCount > 0 Then iTRDH.MoveFirst()
        totalcd1 = 0

        If iTRD.State = 1 Then iTRD.Close()
        iTRD = Nothing
        iTRD = New ADODB.Recordset
        ' Transfers in, and below them transfers out, credit notes and debit notes, are taken only
        ' when postinginaccount is true. Purchases, sales and wholesale are taken without that
        ' test.
        iTRD.Open("select transferin.* from  transferin where sdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true Order by [sdate],val(sno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If iTRD.RecordCount > 0 Then
            iTRD.MoveFirst()
            Do While iTRD.EOF = False
                totl = totl + 1
                iTRD.MoveNext()
            Loop
        End If
        If iTRD.RecordCount > 0 Then iTRD.MoveFirst()

        If MyDataSettax3s.State = 1 Then MyDataSettax3s.Close()
        MyDataSettax3s = Nothing
        MyDataSettax3s = New ADODB.Recordset
        ' Within one day, sales keep autoinc order, wholesale keeps invno order as text, and
        ' transfers out keep the numeric value of invno. That query order becomes the row order
        ' inside each day in the grid.
        MyDataSettax3s.Open("select sale.* from  sale where invdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# order by [invdate],autoinc", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettax3s.RecordCount > 0 Then
            MyDataSettax3s.MoveFirst()
            Do While MyDataSettax3s.EOF = False
                totl = totl + 1
                MyDataSettax3s.MoveNext()
            Loop
        End If
        If MyDataSettax3s.RecordCount > 0 Then MyDataSettax3s.MoveFirst()
        totl = 0

        If MyDataSettax5.State = 1 Then MyDataSettax5.Close()
        MyDataSettax5 = Nothing
        MyDataSettax5 = New ADODB.Recordset
        MyDataSettax5.Open("select wholesale.* from  wholesale where invdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# order by [invdate],[invno]", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettax5.RecordCount > 0 Then
            MyDataSettax5.MoveFirst()
            Do While MyDataSettax5.EOF = False
                totl = totl + 1
                MyDataSettax5.MoveNext()
            Loop
        End If
        If MyDataSettax5.RecordCount > 0 Then MyDataSettax5.MoveFirst()
        totalrd = 0
        If MyDataSettax3.State = 1 Then MyDataSettax3.Close()
        MyDataSettax3 = Nothing
        MyDataSettax3 = New ADODB.Recordset
        MyDataSettax3.Open("select transferout.* from  transferout where invdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true Order by [invdate],val(invno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettax3.RecordCount > 0 Then
            MyDataSettax3.MoveFirst()
            Do While MyDataSettax3.EOF = False
                totl = totl + 1
                MyDataSettax3.MoveNext()
            Loop
        End If
        If MyDataSettax3.RecordCount > 0 Then MyDataSettax3.MoveFirst()
        l_teles = 0
        If MyDataSettaxbj.State = 1 Then MyDataSettaxbj.Close()
        MyDataSettaxbj = Nothing
        MyDataSettaxbj = New ADODB.Recordset
        MyDataSettaxbj.Open("select credit.* from  credit where creditdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettaxbj.RecordCount > 0 Then
            MyDataSettaxbj.MoveFirst()
            Do While MyDataSettaxbj.EOF = False
                l_teles = l_teles + 1
                MyDataSettaxbj.MoveNext()
            Loop
        End If
        If MyDataSettaxbj.RecordCount > 0 Then MyDataSettaxbj.MoveFirst()

        cntbj = 0
        If MyDataSettaxbo.State = 1 Then MyDataSettaxbo.Close()
        MyDataSettaxbo = Nothing
        MyDataSettaxbo = New ADODB.Recordset
        MyDataSettaxbo.Open("select debit.* from  debit where creditdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettaxbo.RecordCount > 0 Then
            MyDataSettaxbo.MoveFirst()
            Do While MyDataSettaxbo.EOF = False
                cntbj = cntbj + 1
                MyDataSettaxbo.MoveNext()
            Loop
        End If
        If MyDataSettaxbo.RecordCount > 0 Then MyDataSettaxbo.MoveFirst()

        totalcd = 0
        If xprat.State = 1 Then xprat.Close()
        xprat = Nothing
        xprat = New ADODB.Recordset
        ' Money receipts are filtered to PC in SQL. LTrim(Str(PC)) strips the leading space that
        ' Str gives positive numbers, so 25 becomes "25" and not " 25".
        xprat.Open("select moneydetail.* from  moneydetail where mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "# and pcode = " & LTrim(Str(PC)) & " order by [mdate],val(mno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If xprat.RecordCount > 0 Then
            xprat.MoveFirst()
            Do While xprat.EOF = False
                totalcd = totalcd + 1
                xprat.MoveNext()
            Loop
        End If
        If xprat.RecordCount > 0 Then xprat.MoveFirst()

        totalrow = 0
        If MyDataSettax3m.State = 1 Then MyDataSettax3m.Close()
        MyDataSettax3m = Nothing
        MyDataSettax3m = New ADODB.Recordset
        ' The voucher and journal detail queries fetch every line of each document that has at
        ' least one line for PC and whose header date is in range, not just PC's own lines. The
        ' day loop later keeps only the rows whose pcode equals PC.
        MyDataSettax3m.Open("select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettax3m.RecordCount > 0 Then
            MyDataSettax3m.MoveFirst()
            Do While MyDataSettax3m.EOF = False
                totalrow = totalrow + 1
                MyDataSettax3m.MoveNext()
            Loop
        End If
        If MyDataSettax3m.RecordCount > 0 Then MyDataSettax3m.MoveFirst()

        cntfo = 0
        If MyDataSettax3j.State = 1 Then MyDataSettax3j.Close()
        MyDataSettax3j = Nothing
        MyDataSettax3j = New ADODB.Recordset
        MyDataSettax3j.Open("select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettax3j.RecordCount > 0 Then
            MyDataSettax3j.MoveFirst()
            Do While MyDataSettax3j.EOF = False
                totalrow = totalrow + 1
                MyDataSettax3j.MoveNext()
            Loop
        End If
        If MyDataSettax3j.RecordCount > 0 Then MyDataSettax3j.MoveFirst()

        If MyDataSettax4.State = 1 Then MyDataSettax4.Close()
        MyDataSettax4 = Nothing
        MyDataSettax4 = New ADODB.Recordset
        ' Footer detail has no header table in this query, so documents are chosen by a PC line
        ' dated in range inside footerdetail itself.
        MyDataSettax4.Open("select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Str(PC)) & " and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettax4.RecordCount > 0 Then MyDataSettax4.MoveFirst()

        If MyDataSettaxbs.State = 1 Then MyDataSettaxbs.Close()
        MyDataSettaxbs = Nothing
        MyDataSettaxbs = New ADODB.Recordset
        MyDataSettaxbs.Open("select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(sdt1, 4, 2) & "-" & Mid(sdt1, 1, 2) & "-" & Mid(sdt1, 7, 4) & "# and #" & Mid(sdt2, 4, 2) & "-" & Mid(sdt2, 1, 2) & "-" & Mid(sdt2, 7, 4) & "#) order by [mdate],val(mno)", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        If MyDataSettaxbs.RecordCount > 0 Then MyDataSettaxbs.MoveFirst()

        ' Row 0 is the fixed header, row 1 holds the opening balance, and row 2 is the spare row
        ' the first entry fills. Each entry adds one row before writing at cntbs, so one blank row
        ' always trails the last entry.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1

        If MyDataSet11.State = 1 Then MyDataSet11.Close()
        MyDataSet11 = Nothing
        MyDataSet11 = New ADODB.Recordset
        ' This party query runs before On Error Resume Next, so a failing query still raises. A PC
        ' with no party row only leaves cname empty in the title.
        MyDataSet11.Open("select pname from party where pcode = " & LTrim(Str(Val(PC))), MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next
        cntr1 = 0
        cntr1 = MyDataSet11.RecordCount
        If cntr1 > 0 Then cname = MyDataSet11.Fields("pname").Value
        myform.Text = "LEDGER"
        ' The title uses the system long date style, while the grid's date cells use dd/MM/yyyy.
        myform.Label3.Text = "LEDGER -  " & LTrim(RTrim(cname)) & " From: " & Format(cdt1, "long date") & Space(5) & " To: " & Format(cdt2, "long date")
        helpstr(1) = "Date"
        helpstr(2) = "Particulars"

        helpstr(3) = "No."
        helpstr(4) = "Debit Amt."
        helpstr(5) = "Credit Amt."
        helpstr(6) = "Balance"
        helpstr(7) = "Narration"

        cntp = 0
        ' Header cells come from helpstr(1) to helpstr(7), shifted by one because grid columns
        ' start at 0.
        Do While cntp <= 6
            myform.MSHFlexGrid1.set_ColWidth(cntp, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, cntp, helpstr(cntp + 1))
            cntp = cntp + 1
        Loop

        ' In the flex grid's alignment settings 1 is left-centre and 7 is right-centre, so only
        ' the debit, credit and balance columns 3 to 5 are right-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)

        ' These widths replace the uniform 1500 set in the header loop.
        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 2000)
        myform.MSHFlexGrid1.set_ColWidth(6, 3000)
        dt1 = cdt1
        cntbo = 0
        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal. :")
        ' Here a zero balance shows as 0.00 Dr., and the total row does the same, because both
        ' test >= 0. The body rows test > 0, so a zero balance there shows as 0.00 Cr.
        If BalanceBroughtForward >= 0 Then myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(BalanceBroughtForward, "########0.00") & " Dr.") Else If BalanceBroughtForward < 0 Then myform.MSHFlexGrid1.set_TextMatrix(1, 5, Format(BalanceBroughtForward * -1, "########0.00") & " Cr.")
        ' cntbs is the grid row the next entry writes to. Inside the day loop it grows by exactly
        ' one per written entry.
        cntbs = 2
        ' Days run inclusive from cdt1 to cdt2. Each day rescans every source from its first row
        ' and keeps only rows whose stored date equals dt1 exactly, time of day included, so the
        ' work grows with days times rows.
        Do While dt1 <= cdt2
            ' MyDataSetpar is rewound here, but each posted row replaces it with a one-party
            ' query. After the first posting it therefore holds a single party.
            If MyDataSetpar.RecordCount > 0 Then MyDataSetpar.MoveFirst()
            If MyDataSettaxbp.State = 1 Then MyDataSettaxbp.Close()
            partyno = " "
            SQLS = " "
            cntr = 1
            ' Pass 1 reads purchases and pass 2 reads transfers in. partyno names the detail table
            ' and SQLS the prefix shown in the No. column; the transfer-in prefix comes from
            ' parameter.tinreportword.
            Do While cntr <= 2
                If cntr = 1 Then
                    ' Clone gives a separate cursor over rows already fetched, so the day scan
                    ' does not requery. Closing the clone after its pass leaves iTRDH open for the
                    ' next day.
                    MyDataSettaxbp = iTRDH.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "purchasedetail"
                    SQLS = "PUR-"
                ElseIf cntr = 2 Then
                    MyDataSettaxbp = iTRD.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "transferindetail"
                    SQLS = MyDataSetpara.Fields("tinreportword").Value + "-"
                End If
                petax = 0
                If MyDataSettaxbp.State = 1 Then
                    If MyDataSettaxbp.RecordCount > 0 Then MyDataSettaxbp.MoveFirst()
                    Do While MyDataSettaxbp.EOF = False
                        cc = 0
                        If CDate(MyDataSettaxbp.Fields("sdate").Value) = dt1 Then
                            If MyDataSet.State = 1 Then MyDataSet.Close()
                            MyDataSet = Nothing
                            MyDataSet = New ADODB.Recordset
                            ' Detail lines are found by the header's sno, trimmed on the left and
                            ' with single quotes doubled so the value stays one SQL string
                            ' literal.
                            MyDataSet.Open("select " & partyno & ".* from  " & partyno & " where sno ='" & Replace(LTrim(MyDataSettaxbp.Fields("sno").Value), "'", "''") & "'", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                            If MyDataSet.RecordCount > 0 Then
                                MyDataSet.MoveFirst()
                                Do While MyDataSet.EOF = False
                                    MyDataSettaxplan.Index = "taxplan1"
                                    itemtotal = MyDataSet.Fields("total").Value
                                    ct = MyDataSet.Fields("discountamount").Value
                                    sp = 0
                                    psubtotal = 0
                                    baseamount = itemtotal
                                    sp = baseamount
                                    petax = 0
                                    ct1 = 0
                                    openingbalcr = 0
                                    terms = 0
                                    mrp = 0
                                    mrp = MyDataSet.Fields("orgmrp").Value

                                    ' orgmrp is used when it is nonzero and mrp otherwise. Every
                                    ' detail loop below follows the same rule.
                                    If mrp <> 0 Then
                                        cy = mrp
                                    Else
                                        cy = Val(MyDataSet.Fields("mrp").Value)
                                    End If
                                    qty = 0
                                    fq = 0
                                    disp = 0
                                    rate2 = 0
                                    ex = 0
                                    cst = 0
                                    tempstr = ""
                                    qty = MyDataSet.Fields("qtybilled").Value
                                    fq = MyDataSet.Fields("qtyfree").Value
                                    disp = MyDataSet.Fields("purchaserate").Value
                                    rate2 = MyDataSet.Fields("discountper").Value
                                    ex = MyDataSet.Fields("excise").Value
                                    cst = MyDataSet.Fields("cstsuffered").Value
                                    tempstr = MyDataSet.Fields("taxper").Value
                                    ' Purchase-side tax passes purchaserate as the rate and excise
                                    ' plus cstsuffered as one combined amount in the seventh
                                    ' argument. The sale side below passes 0 there and sends its
                                    ' discounts in the tenth argument instead.
                                    petax = TaxCal(disp, cy, qty, fq, rate2, tempstr, ex + cst, PC, 0, 0, 0, 0, 0, "")
                                    ' Each line's tax is rounded to two decimals before it is
                                    ' added, so two lines of 1.234 give 2.46, not 2.47.
                                    cc = cc + CDbl(Format(petax, "#########0.00"))
                                    MyDataSet.MoveNext()
                                Loop
                            End If
                            ' Only a positive total makes a row. A document whose lines sum to
                            ' zero or negative tax is left out of both the grid and the totals.
                            If cc > 0 Then
                                ' The row is added before any cell is written, so cntbs, which
                                ' stays one below Rows, always points inside the grid.
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 0, Format(dt1, "dd/MM/yyyy"))
                                ' Replacing MyDataSetpar with a one-party query supplies the name
                                ' for the Particulars column. The pcode is concatenated unquoted,
                                ' so SQL reads it as a number.
                                strSql = "select * from party where pcode=" & MyDataSettaxbp.Fields("pcode").Value
                                If MyDataSetpar.State = 1 Then MyDataSetpar.Close()
                                MyDataSetpar = Nothing
                                MyDataSetpar = New ADODB.Recordset
                                MyDataSetpar.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                                ' By marks a debit entry. The bracketed figure is the header's
                                ' invamt, while the amount actually posted is the tax total cc.
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 1, "By - " & LTrim(RTrim(MyDataSetpar.Fields("pname").Value)) & " ( " & Format(MyDataSettaxbp.Fields("invamt").Value, "#########0.00") & " )")
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 2, SQLS & LTrim(RTrim(MyDataSettaxbp.Fields("sno").Value)))

                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 3, Format(cc, "########0.00"))
                                InvAmtp = InvAmtp + CDbl(Format(cc, "########0.00"))
                                ' Debit entries raise the running balance. With an opening 100.00
                                ' Dr. and a purchase tax of 18.00, this row shows 118.00 Dr.
                                BalanceBroughtForward = BalanceBroughtForward + CDbl(Format(cc, "########0.00"))
                                If BalanceBroughtForward > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward * -1, "########0.00") & " Cr.")
                                End If
                                ' The narration comes from the header row's remarks, not from the
                                ' detail lines.
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 6, MyDataSettaxbp.Fields("remarks").Value)
                                cntbs = cntbs + 1
                            End If
                        End If
                        MyDataSettaxbp.MoveNext()
                    Loop
                End If
                If MyDataSettaxbp.State = 1 Then MyDataSettaxbp.Close()
                partyno = " "
                SQLS = " "
                cntr = cntr + 1
            Loop


            If MyDataSettaxbp.State = 1 Then MyDataSettaxbp.Close()
            partyno = " "
            SQLS = " "
            cntr = 1
            Do While cntr <= 3
                If cntr = 1 Then
                    ' Passes 1 to 3 read sales, wholesale and transfers out, matched on invdate
                    ' and invno. The transfer-out prefix comes from parameter.toutreportword.
                    MyDataSettaxbp = MyDataSettax3s.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "saledetail"
                    SQLS = "SALE-"
                ElseIf cntr = 2 Then
                    MyDataSettaxbp = MyDataSettax5.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "wholesaledetail"
                    SQLS = "WHL-"
                ElseIf cntr = 3 Then
                    MyDataSettaxbp = MyDataSettax3.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "transferoutdetail"
                    SQLS = MyDataSetpara.Fields("toutreportword").Value + "-"
                End If
                If MyDataSettaxbp.State = 1 Then
                    If MyDataSettaxbp.RecordCount > 0 Then MyDataSettaxbp.MoveFirst()
                    Do While MyDataSettaxbp.EOF = False
                        cc = 0
                        If CDate(MyDataSettaxbp.Fields("invdate").Value) = dt1 Then
                            If MyDataSet.State = 1 Then MyDataSet.Close()
                            MyDataSet = Nothing
                            MyDataSet = New ADODB.Recordset
                            MyDataSet.Open("select " & partyno & ".* from  " & partyno & " where invno ='" & Replace(LTrim(MyDataSettaxbp.Fields("invno").Value), "'", "''") & "'", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                            If MyDataSet.RecordCount > 0 Then
                                MyDataSet.MoveFirst()
                                Do While MyDataSet.EOF = False
                                    mrp = 0
                                    mrp = MyDataSet.Fields("orgmrp").Value
                                    If mrp <> 0 Then
                                        cy = mrp
                                    Else
                                        cy = MyDataSet.Fields("mrp").Value
                                    End If

                                    qty = 0
                                    fq = 0
                                    disp = 0
                                    rate2 = 0
                                    ex = 0
                                    cst = 0
                                    tempstr = ""
                                    cfc = 0


                                    qty = MyDataSet.Fields("quantity").Value
                                    fq = MyDataSet.Fields("freequantity").Value
                                    disp = MyDataSet.Fields("rate").Value
                                    rate2 = MyDataSet.Fields("discountper").Value
                                    ex = MyDataSet.Fields("disfornet").Value
                                    cst = MyDataSet.Fields("discountrs").Value
                                    tempstr = MyDataSet.Fields("taxper").Value
                                    cfc = MyDataSet.Fields("orgrate").Value
                                    ' orgrate goes in as the eleventh argument alongside the sale
                                    ' rate, and disfornet plus discountrs as the tenth.
                                    petax = TaxCal(disp, cy, qty, fq, rate2, tempstr, 0, PC, 0, ex + cst, cfc, 0, 0, "")
                                    cc = cc + CDbl(Format(petax, "##########0.00"))
                                    MyDataSet.MoveNext()
                                Loop
                            End If
                            ' As on the purchase side, only a positive tax total posts. Here it
                            ' goes to the credit column and lowers the balance.
                            If cc > 0 Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 0, Format(dt1, "dd/MM/yyyy"))
                                If MyDataSetpar.State = 1 Then MyDataSetpar.Close()
                                MyDataSetpar = Nothing
                                MyDataSetpar = New ADODB.Recordset
                                strSql = "select * from party where pcode=" & MyDataSettaxbp.Fields("pcode").Value
                                MyDataSetpar.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                                ' To marks a credit entry, and the bracketed figure is the
                                ' header's gross.
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 1, "To - " & LTrim(RTrim(MyDataSetpar.Fields("pname").Value)) & " ( " & Format(MyDataSettaxbp.Fields("gross").Value, "#########0.00") & " )")
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 2, SQLS & LTrim(RTrim(MyDataSettaxbp.Fields("invno").Value)))

                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 4, Format(cc, "########0.00"))
                                InvAmts = InvAmts + CDbl(Format(cc, "########0.00"))

                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 3, "")
                                ' Continuing the example, a sale tax of 30.00 takes 118.00 Dr. to
                                ' 88.00 Dr.; a further 100.00 would show 12.00 Cr.
                                BalanceBroughtForward = BalanceBroughtForward - CDbl(Format(cc, "########0.00"))
                                If BalanceBroughtForward > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward * -1, "########0.00") & " Cr.")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 6, MyDataSettaxbp.Fields("remarks").Value)
                                cntbs = cntbs + 1
                            End If
                        End If
                        MyDataSettaxbp.MoveNext()
                    Loop
                End If
                If MyDataSettaxbp.State = 1 Then MyDataSettaxbp.Close()
                partyno = " "
                SQLS = " "
                cntr = cntr + 1
            Loop

            ' Credit notes are scanned on the original recordset rather than a clone, rewound to
            ' its first row each day.
            If MyDataSettaxbj.State = 1 Then
                If MyDataSettaxbj.RecordCount > 0 Then MyDataSettaxbj.MoveFirst()
                Do While MyDataSettaxbj.EOF = False
                    ' cc collects each note's tax afresh, and pepertax holds one line's tax.
                    If CDate(MyDataSettaxbj.Fields("creditdate").Value) = dt1 Then
                        cc = 0
                        pepertax = 0

                        If MyDataSet.State = 1 Then MyDataSet.Close()
                        MyDataSet = Nothing
                        MyDataSet = New ADODB.Recordset

                        ' Only note lines whose taxtype is the taxname of some taxplan row with
                        ' account equal to PC are read.
                        MyDataSet.Open("select creditdetail.* from  creditdetail where creditno ='" & Replace(LTrim(MyDataSettaxbj.Fields("creditno").Value), "'", "''") & "' and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(PC)) & " )", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                        If MyDataSet.RecordCount > 0 Then
                            MyDataSet.MoveFirst()
                            Do While MyDataSet.EOF = False
                                ' status decides the taxable unit price tmp1. F, B and E derive it
                                ' from rate1 and the scheme, P uses rate2 minus rate1, and any
                                ' other status leaves tmp1 at its previous value.
                                If MyDataSet.Fields("status").Value = "F" Or MyDataSet.Fields("status").Value = "B" Or MyDataSet.Fields("status").Value = "E" Then
                                    opr1 = MyDataSet.Fields("scheme").Value
                                    If opr1 = "" Then
                                        ' With no scheme, the line value is rate1 times quantity,
                                        ' so tmp1 below comes back to rate1.
                                        psubtotal = MyDataSet.Fields("rate1").Value * MyDataSet.Fields("quantity").Value
                                    Else
                                        ' A scheme such as 10+2 is split at the plus sign into
                                        ' oprsale1 = 10 and oprsale2 = 2, which scales rate1 by
                                        ' 10/12. With rate1 60 and quantity 12, psubtotal =
                                        ' 10*60/12*12 = 600 and tmp1 = 600/12 = 50.
                                        tmpinstr = InStr(opr1, "+")
                                        tmplen = Len(LTrim(RTrim(opr1)))
                                        oprsale1 = Val(Mid(opr1, 1, tmpinstr - 1))
                                        oprsale2 = Val(Mid(opr1, tmpinstr + 1, tmplen))
                                        tmp121 = oprsale1 + oprsale2
                                        ' A 0+0 scheme gives a zero sum, and psubtotal is set to 0
                                        ' rather than dividing by it.
                                        If tmp121 <> 0 Then
                                            psubtotal = oprsale1 * MyDataSet.Fields("rate1").Value / tmp121 * MyDataSet.Fields("quantity").Value
                                        Else
                                            psubtotal = 0
                                        End If
                                    End If
                                    tmp1 = psubtotal / MyDataSet.Fields("quantity").Value
                                ElseIf MyDataSet.Fields("status").Value = "P" Then
                                    ' P lines are taxed only on the difference, so rate2 75 and
                                    ' rate1 60 give 15 per unit.
                                    tmp1 = MyDataSet.Fields("rate2").Value - MyDataSet.Fields("rate1").Value
                                End If
                                mrp = 0
                                mrp = MyDataSet.Fields("orgmrp").Value
                                If mrp <> 0 Then
                                    cy = mrp
                                Else
                                    cy = MyDataSet.Fields("mrp").Value
                                End If

                                qty = 0
                                fq = 0
                                disp = 0
                                rate2 = 0
                                ex = 0
                                cst = 0
                                tempstr = ""
                                cfc = 0

                                qty = MyDataSet.Fields("quantity").Value
                                fq = MyDataSet.Fields("quantityfree").Value
                                rate2 = MyDataSet.Fields("discountper").Value
                                tempstr = MyDataSet.Fields("taxtype").Value

                                ' Notes pass no extra amounts to TaxCal: only tmp1 as the rate,
                                ' with the price, quantities, discount and tax type.
                                pepertax = TaxCal(tmp1, cy, qty, fq, rate2, tempstr, 0, PC, 0, 0, 0, 0, 0, "")
                                If pepertax <> 0 Then
                                    ' cnt4 counts lines whose tax is nonzero.
                                    cnt4 = cnt4 + 1
                                    cc = cc + CDbl(Format(pepertax, "#########0.00"))
                                End If
                                MyDataSet.MoveNext()
                            Loop
                        End If
                        ' Unlike stock documents, a note posts on any nonzero total, negative
                        ' included. A credit note goes to the debit column and raises the balance.
                        If cnt4 > 0 And cc <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 0, Format(dt1, "dd/MM/yyyy"))

                            If MyDataSetpar.State = 1 Then MyDataSetpar.Close()
                            MyDataSetpar = Nothing
                            MyDataSetpar = New ADODB.Recordset
                            strSql = "select * from party where pcode=" & MyDataSettaxbj.Fields("pcode").Value
                            MyDataSetpar.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 1, "By - " & LTrim(RTrim(MyDataSetpar.Fields("pname").Value)) & " ( " & Format(MyDataSettaxbj.Fields("gross").Value, "#########0.00") & " )")
                            ' The CDT - prefix here and DBT - below are fixed text, not read from
                            ' parameter.
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 2, "CDT - " & LTrim(RTrim(MyDataSettaxbj.Fields("creditno").Value)))
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 3, Format(cc, "########0.00"))
                            InvAmtp = InvAmtp + CDbl(Format(cc, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 4, "")
                            BalanceBroughtForward = BalanceBroughtForward + CDbl(Format(cc, "########0.00"))
                            If BalanceBroughtForward > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward * -1, "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 6, MyDataSettaxbj.Fields("remarks").Value)
                            cntbs = cntbs + 1
                        End If

                    End If
                    MyDataSettaxbj.MoveNext()
                Loop
            End If

            ' Debit notes follow the credit-note pass with three differences. Text fields are read
            ' through Val, cnt4 is reset for each note, and the total goes to the credit column
            ' and lowers the balance.
            If MyDataSettaxbo.State = 1 Then
                If MyDataSettaxbo.RecordCount > 0 Then MyDataSettaxbo.MoveFirst()
                Do While MyDataSettaxbo.EOF = False
                    If CDate(MyDataSettaxbo.Fields("creditdate").Value) = dt1 Then
                        cc = 0
                        pepertax = 0
                        cnt4 = 0

                        If MyDataSet.State = 1 Then MyDataSet.Close()
                        MyDataSet = Nothing
                        MyDataSet = New ADODB.Recordset

                        MyDataSet.Open("select debitdetail.* from  debitdetail where creditno ='" & Replace(LTrim(MyDataSettaxbo.Fields("creditno").Value), "'", "''") & "' and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(PC)) & " )", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                        If MyDataSet.RecordCount > 0 Then
                            MyDataSet.MoveFirst()
                            Do While MyDataSet.EOF = False
                                If MyDataSet.Fields("status").Value = "F" Or MyDataSet.Fields("status").Value = "B" Or MyDataSet.Fields("status").Value = "E" Then
                                    opr1 = MyDataSet.Fields("scheme").Value
                                    If opr1 = "" Then
                                        psubtotal = Val(MyDataSet.Fields("rate1").Value) * Val(MyDataSet.Fields("quantity").Value)
                                    Else
                                        tmpinstr = InStr(opr1, "+")
                                        tmplen = Len(LTrim(RTrim(opr1)))
                                        oprsale1 = Val(Mid(opr1, 1, tmpinstr - 1))
                                        oprsale2 = Val(Mid(opr1, tmpinstr + 1, tmplen))
                                        tmp121 = oprsale1 + oprsale2
                                        If tmp121 <> 0 Then
                                            psubtotal = oprsale1 * Val(MyDataSet.Fields("rate1").Value) / (tmp121) * Val(MyDataSet.Fields("quantity").Value)
                                        Else
                                            psubtotal = 0
                                        End If
                                    End If
                                    tmp1 = psubtotal / Val(MyDataSet.Fields("quantity").Value)
                                ElseIf MyDataSet.Fields("status").Value = "P" Then
                                    tmp1 = Val(MyDataSet.Fields("rate2").Value) - Val(MyDataSet.Fields("rate1").Value)
                                End If
                                mrp = 0
                                mrp = Val(MyDataSet.Fields("orgmrp").Value.ToString)
                                If mrp <> 0 Then
                                    cy = mrp
                                Else
                                    cy = MyDataSet.Fields("mrp").Value
                                End If

                                qty = 0
                                fq = 0
                                disp = 0
                                rate2 = 0
                                ex = 0
                                cst = 0
                                tempstr = ""
                                cfc = 0
                                qty = MyDataSet.Fields("quantity").Value
                                fq = MyDataSet.Fields("quantityfree").Value
                                rate2 = MyDataSet.Fields("discountper").Value
                                tempstr = MyDataSet.Fields("taxtype").Value

                                pepertax = TaxCal(tmp1, cy, qty, fq, rate2, tempstr, 0, PC, 0, 0, 0, 0, 0, "")

                                If pepertax <> 0 Then
                                    cnt4 = cnt4 + 1
                                    cc = cc + CDbl(Format(pepertax, "#########0.00"))
                                End If
                                MyDataSet.MoveNext()
                            Loop
                        End If
                        If cnt4 > 0 And cc <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 0, Format(dt1, "dd/MM/yyyy"))

                            If MyDataSetpar.State = 1 Then MyDataSetpar.Close()
                            MyDataSetpar = Nothing
                            MyDataSetpar = New ADODB.Recordset
                            strSql = "select * from party where pcode=" & MyDataSettaxbo.Fields("pcode").Value
                            MyDataSetpar.Open(strSql, MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 1, "To - " & LTrim(RTrim(MyDataSetpar.Fields("pname").Value)) & " ( " & Format(MyDataSettaxbo.Fields("gross").Value, "#########0.00") & " )")
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 2, "DBT - " & LTrim(RTrim(MyDataSettaxbo.Fields("creditno").Value)))
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 4, Format(cc, "########0.00"))
                            InvAmts = InvAmts + CDbl(Format(cc, "########0.00"))

                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 3, "")
                            BalanceBroughtForward = BalanceBroughtForward - CDbl(Format(cc, "########0.00"))
                            If BalanceBroughtForward > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward, "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward * -1, "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 6, MyDataSettaxbo.Fields("remarks").Value)
                            cntbs = cntbs + 1
                        End If

                    End If
                    MyDataSettaxbo.MoveNext()
                Loop
            End If

            If MyDataSettaxbp.State = 1 Then MyDataSettaxbp.Close()

            partyno = " "
            SQLS = " "
            tmps = " "
            cntr = 1

            ' The five passes read money receipts (MRT-), journal (JRL-), voucher (VHR-), footer
            ' detail with its own type as prefix, and mjournal with no prefix. tmps names the
            ' header table that holds the narration, and MyDataSettax6 holds a header clone for
            ' passes 1 to 3.
            Do While cntr <= 5
                If cntr = 1 Then
                    MyDataSettaxbp = xprat.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    MyDataSettax6 = MyDataSetmon.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "moneydetail"
                    tmps = "[Money]"
                    SQLS = "MRT-"
                ElseIf cntr = 2 Then
                    MyDataSettaxbp = MyDataSettax3j.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    MyDataSettax6 = MyDataSetjor.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "journaldetail"
                    tmps = "Journal"
                    SQLS = "JRL-"
                ElseIf cntr = 3 Then
                    MyDataSettaxbp = MyDataSettax3m.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    MyDataSettax6 = MyDataSetvoc.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    partyno = "voucherdetail"
                    tmps = "Voucher"
                    SQLS = "VHR-"
                ElseIf cntr = 4 Then
                    MyDataSettaxbp = MyDataSettax4.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    ' The footer and mjournal passes close MyDataSettax6. Their narration comes
                    ' from remarks or from the Mjournal table instead.
                    If MyDataSettax6.State = 1 Then MyDataSettax6.Close()
                    partyno = "footerdetail"
                    tmps = ""
                    SQLS = ""
                ElseIf cntr = 5 Then
                    MyDataSettaxbp = MyDataSettaxbs.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                    If MyDataSettax6.State = 1 Then MyDataSettax6.Close()
                    partyno = "mjournaldetail"
                    tmps = "Mjournal"
                    SQLS = ""
                End If
                If MyDataSettaxbp.State = 1 Then
                    If MyDataSettaxbp.RecordCount > 0 Then MyDataSettaxbp.MoveFirst()
                    Do While MyDataSettaxbp.EOF = False
                        If CDate(MyDataSettaxbp.Fields("mdate").Value) = dt1 Then
                            ' Only PC's own lines post. Other lines of the same mno only supply
                            ' the counterpart name.
                            If MyDataSettaxbp.Fields("pcode").Value = PC Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(cntbs, 0, Format(dt1, "dd/MM/yyyy"))
                                If cntr <> 4 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 2, SQLS & LTrim(MyDataSettaxbp.Fields("mno").Value))
                                Else
                                    ' Footer rows carry their own type, which is shown as
                                    ' type-mno.
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 2, MyDataSettaxbp.Fields("type").Value & "-" & LTrim(MyDataSettaxbp.Fields("mno").Value))
                                End If

                                mno = LTrim(MyDataSettaxbp.Fields("mno").Value)
                                ' A DR line posts dramount as a debit and names the first CR line
                                ' of the same document, prefixed To. A CR line posts cramount as a
                                ' credit and names the first DR line, prefixed By. Any other
                                ' acctype writes no amount, and the row shows the balance
                                ' unchanged.
                                If UCase(MyDataSettaxbp.Fields("acctype").Value) = "DR" Then

                                    If cntr <> 4 Then
                                        If MyDataSettax.State = 1 Then MyDataSettax.Close()
                                        MyDataSettax = Nothing
                                        MyDataSettax = New ADODB.Recordset
                                        ' Counterpart lookups join the detail table to party on
                                        ' pcode and order by autoinc, so the first counterpart
                                        ' line is the one whose name is shown.
                                        MyDataSettax.Open("select " & partyno & ".pcode,party.pname as p2str from  " & partyno & " inner join party on " & partyno & ".pcode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                                    Else
                                        If MyDataSettax.State = 1 Then MyDataSettax.Close()
                                        MyDataSettax = Nothing
                                        MyDataSettax = New ADODB.Recordset
                                        ' Footer detail is joined on partycode, and its
                                        ' counterpart is looked up on the same side, DR for DR and
                                        ' CR for CR, rather than the opposite one.
                                        MyDataSettax.Open("select " & partyno & ".partycode,party.pname as p2str from  " & partyno & " inner join party on " & partyno & ".partycode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                                    End If
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 1, ("To ") & MyDataSettax.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 4, "")
                                    ' Amounts are rounded to two decimals before being added to
                                    ' the period total and the balance, matching the cell shown.
                                    InvAmtp = InvAmtp + CDbl(Format(MyDataSettaxbp.Fields("dramount").Value, "#########0.00"))
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 3, Format(MyDataSettaxbp.Fields("dramount").Value, "########0.00"))
                                    BalanceBroughtForward = BalanceBroughtForward + CDbl(Format(MyDataSettaxbp.Fields("dramount").Value, "#########0.00"))
                                Else
                                    If UCase(MyDataSettaxbp.Fields("acctype").Value) = "CR" Then
                                        If cntr <> 4 Then
                                            If MyDataSettax.State = 1 Then MyDataSettax.Close()
                                            MyDataSettax = Nothing
                                            MyDataSettax = New ADODB.Recordset
                                            MyDataSettax.Open("select " & partyno & ".pcode,party.pname as p2str from  " & partyno & " inner join party on " & partyno & ".pcode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                                        Else
                                            If MyDataSettax.State = 1 Then MyDataSettax.Close()
                                            MyDataSettax = Nothing
                                            MyDataSettax = New ADODB.Recordset
                                            MyDataSettax.Open("select " & partyno & ".partycode,party.pname as p2str from  " & partyno & " inner join party on " & partyno & ".partycode = party.pcode where mno ='" & Replace(LTrim(mno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                                        End If
                                        myform.MSHFlexGrid1.set_TextMatrix(cntbs, 1, ("By ") & MyDataSettax.Fields("p2str").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(cntbs, 4, Format(MyDataSettaxbp.Fields("cramount").Value, "########0.00"))
                                        InvAmts = InvAmts + CDbl(Format(MyDataSettaxbp.Fields("cramount").Value, "#########0.00"))
                                        myform.MSHFlexGrid1.set_TextMatrix(cntbs, 3, "")
                                        BalanceBroughtForward = BalanceBroughtForward - CDbl(Format(MyDataSettaxbp.Fields("cramount").Value, "#########0.00"))
                                    End If
                                End If
                                ' Every posted row shows the balance after its own amount.
                                If BalanceBroughtForward > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward, "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward * -1, "########0.00") & " Cr.")
                                End If
                                ' For passes other than footer, the narration comes from the
                                ' header row in tmps with the same mno. A mop other than C appends
                                ' the mopno, mopdate, moppay, mopbank and cleardate values.
                                If cntr <> 4 Then
                                    If MyDataSettax2.State = 1 Then MyDataSettax2.Close()
                                    MyDataSettax2 = Nothing
                                    MyDataSettax2 = New ADODB.Recordset
                                    MyDataSettax2.Open("select " & tmps & ".* from  " & tmps & " where mno='" & Replace(LTrim(MyDataSettaxbp.Fields("mno").Value), "'", "''") & "'", MyConnection1, ADODB.CursorTypeEnum.adOpenStatic)
                                    If MyDataSettax2.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(cntbs, 6, MyDataSettax2.Fields("narration").Value)
                                        If MyDataSettax2.Fields("mop").Value <> "C" Then
                                            myform.MSHFlexGrid1.set_TextMatrix(cntbs, 6, MyDataSettax2.Fields("narration").Value & " No. " & LTrim(RTrim(MyDataSettax2.Fields("mopno").Value)) & " Dt." & Format(MyDataSettax2.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(MyDataSettax2.Fields("moppay").Value)) & ", " & LTrim(RTrim(MyDataSettax2.Fields("mopbank").Value)) & " C. Dt." & Format(MyDataSettax2.Fields("cleardate").Value, "dd/MM/yy"))
                                        End If

                                    End If
                                Else
                                    ' Footer rows use their own remarks as the narration.
                                    myform.MSHFlexGrid1.set_TextMatrix(cntbs, 6, MyDataSettaxbp.Fields("remarks").Value)
                                End If
                                cntbs = cntbs + 1
                            End If
                        End If

                        MyDataSettaxbp.MoveNext()
                    Loop
                End If

                cntr = cntr + 1
            Loop
            ' Advancing by whole days keeps dt1's time of day, so every date compared is cdt1 plus
            ' a whole number of days.
            dt1 = dt1.AddDays(1)
        Loop

        cntbs = cntbs + 2

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The total goes on a newly added last row, leaving the trailing spare row blank between
        ' the entries and the total. With three entries, Rows goes from 6 to 7: entries fill rows
        ' 2 to 4, row 5 stays blank with its first cell coloured blue, and the totals land on row
        ' 6.
        cntbs = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = cntbs - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.Row = cntbs
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cntbs, 1, "Total : ")

        myform.MSHFlexGrid1.Row = cntbs
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The debit and credit totals cover only rows posted in the period, not the opening
        ' balance. So closing = opening + debit total - credit total; in the example, 100.00 +
        ' 18.00 - 30.00 = 88.00 Dr.
        myform.MSHFlexGrid1.set_TextMatrix(cntbs, 4, Format(InvAmts, "########0.00"))

        myform.MSHFlexGrid1.Row = cntbs
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cntbs, 3, Format(InvAmtp, "########0.00"))

        myform.MSHFlexGrid1.Row = cntbs
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        If BalanceBroughtForward >= 0 Then myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward, "########0.00") & " Dr.") Else myform.MSHFlexGrid1.set_TextMatrix(cntbs, 5, Format(BalanceBroughtForward * -1, "########0.00") & " Cr.")

        If MyConnection1.State = 1 Then MyConnection1.Close()

        Exit Sub

    End Sub

End Class
