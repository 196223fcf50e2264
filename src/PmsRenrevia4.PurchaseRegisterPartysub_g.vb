Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.DBNull
Imports ADODB
Imports System.Math

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds a supplier-wise purchase register in Form11.MSHFlexGrid1. Each supplier (party
    ''' accounttype 2, in name order) that has qualifying bills gets one row. The row holds address
    ''' data, purchase, excise, discount and free-goods values, five columns per selected tax
    ''' account, bill-level adjustments, product packs and GST splits, and a yellow grand-total row
    ''' follows. P_Tax is a comma-separated list of tax account pcodes placed straight into SQL IN
    ''' lists. p_Dt1 and p_Dt2 go between # delimiters, while cdt1 and cdt2 are used only for the
    ''' captions.
    ''' </summary>
    Public Sub PurchaseRegisterPartysub_g(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal mr As Object, ByVal choicedate As Object, ByVal calon As Object, ByVal P_Tax As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Any runtime error is skipped and execution carries on with the next statement, so a
        ' failed query, a missing field or a bad conversion does not stop the report; the affected
        ' assignment just does not happen and later steps work with whatever the variables already
        ' held.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' These Object variables become per-tax arrays after the ReDim below. Index k (from 1) is
        ' the position of a selected tax account in q11, which is ordered by pcode. The tot*
        ' arrays keep grand totals across all suppliers, while the others are cleared for each
        ' supplier.
        Dim pername, taxv, tottaxv, onamt, totonamt, netpur, totnetpur, purval, totpurval, onamttax, totonamttax As Object
        Dim filterrate, tax_on, v_d_m, gstfrm11, gstval, gstval2, gstval1, gstval3, gstfrm1, gstfrm13, ob_amtt, lll As Double
        Dim C_Tax_InQty, ballance, pvl_Dass_Tran, cstsuf, as_str, nrate, onfree, c_o, F_tax, based_on, cstsui1, ball_1 As Double
        Dim cstsuii, as_val1, ob_amt, bscost, tdisc, cstsui2, tgstval, t_rw, nobills, as_qty, PRODVALUE, mr1 As Double
        Dim tpurval, gstfrm12, orgbasic, T_OMR_TAX, outprice, purrate, qty3, QTYBILLED, mrp1, DISCOUNTAMOUNT, cstsui, tn1 As Double
        Dim totamt, tgcashdisc, tgfrieghtv, tround, tfrieght, tcashdisc, tgross, as_rate As Double
        Dim PNO, purchsno, itemtxt, prvvalue, descr, sql, sql2, wq, itval, pno11 As String
        Dim taxamt2, troundoff, tgstval1, tothadj, othadj, as_val3, totamt2, tadd As Double
        Dim process_check, abspos, pul_v_q, TDRR, maxrow, D_I, I, rows, taxrow, J, cent, k, medflag As Integer
        Dim pcode1, plantno, person1 As Long
        Dim ttaxamt, tonamt, taxamt5, taxamt4 As Double
        Dim tgpurval As Double
        Dim db As New ADODB.Recordset
        Dim qd1 As New ADODB.Recordset
        Dim q11 As New ADODB.Recordset
        Dim q1 As New ADODB.Recordset
        Dim dbc As New ADODB.Recordset
        Dim qpl As New ADODB.Recordset
        Dim dbt As New ADODB.Recordset
        Dim q4 As New ADODB.Recordset
        Dim q2 As New ADODB.Recordset
        Dim DIS_R As New ADODB.Recordset
        Dim LOP As New ADODB.Recordset
        Dim q3 As New ADODB.Recordset

        ' The count of taxplanstructure rows is read later; when it is zero, no GST type breakdown
        ' is accumulated at all.
        sql = "select count(structurename) as mr from taxplanstructure"
        LOP = Nothing
        LOP = New ADODB.Recordset
        LOP.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' The parameter row supplies the captions of columns 5 and 6 and the medicinecode setting
        ' that decides how the Product Code column is filled.
        sql = "Select * from parameter"
        DIS_R = Nothing
        DIS_R = New ADODB.Recordset
        DIS_R.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' wq is a subquery of bill numbers that have at least one detail line whose tax name
        ' belongs to one of the selected tax accounts; it restricts both per-supplier bill queries
        ' to those bills.
        wq = "SELECT DISTINCT purchasedetail.sno FROM taxplan INNER JOIN purchasedetail ON taxplan.taxname = purchasedetail.taxper WHERE taxplan.account in (" & P_Tax & ")"

        q11 = Nothing
        q11 = New ADODB.Recordset
        ' Only accounts of type 20 among the listed codes are counted, so a listed code that is
        ' not such an account gets no column group.
        q11.Open("select count(*) as qq from  party where accounttype=20 and pcode in (" & P_Tax & ") ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' maxrow sizes the per-tax arrays and header buffers with five slots per tax account plus
        ' spare. For 3 tax accounts maxrow is 19 and y1 has indexes up to 42, enough for the 40
        ' captions built below (11 fixed, 15 for taxes, 14 trailing, starting at index 1).
        maxrow = q11.Fields("qq").Value * 5 + 4
        Dim y(maxrow + 8), y1(maxrow + 23) As Object

        q11 = Nothing
        q11 = New ADODB.Recordset
        ' Ordering by pcode fixes the left-to-right order of the tax column groups and the meaning
        ' of taxrow everywhere below; the later lookup by pname must find these same names.
        q11.Open("select party.pname from  party where accounttype=20 and pcode in (" & P_Tax & ") order by pcode", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If q11.RecordCount > 0 Then
            q11.MoveFirst()
        End If

        q2 = Nothing
        q2 = New ADODB.Recordset
        ' The driving set is every supplier party, in name order; each one yields at most one
        ' report row.
        q2.Open("select party.* from  party where accounttype=2 order by pname", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If q2.RecordCount > 0 Then
            q2.MoveFirst()
        End If

        '--------------------
        rows = 1
        ' y1 collects header captions from index 1; header column c later shows y1(c + 1), so
        ' SUPPLIER NAME lands in column 0.
        y1(rows) = "SUPPLIER NAME"
        rows = rows + 1
        y1(rows) = "ADDRESS1"
        rows = rows + 1
        y1(rows) = "ADDRESS2"
        rows = rows + 1
        y1(rows) = "CITY"
        rows = rows + 1
        y1(rows) = "DL NO"
        rows = rows + 1
        ' Columns 5 and 6 show the supplier's bstno and cstno, captioned with the tax names held
        ' in the parameter table.
        y1(rows) = DIS_R.Fields("LocalTaxName").Value
        rows = rows + 1
        y1(rows) = DIS_R.Fields("CentralTaxName").Value
        rows = rows + 1
        y1(rows) = "PURCHASE"
        rows = rows + 1
        y1(rows) = "EXS & OT"
        rows = rows + 1
        y1(rows) = "DISC"
        rows = rows + 1
        y1(rows) = "FREE VAL"
        '-----------------------
        If q11.RecordCount > 0 Then
            q11.MoveFirst()
            While q11.EOF = False

                ' Each tax account adds five columns in a fixed order: line totals, net purchase,
                ' taxable amount, tax, and a combined value chosen by calon. The fourth caption is
                ' the tax account's own name.
                rows = rows + 1
                y1(rows) = "Pur Val"
                rows = rows + 1
                y1(rows) = "Net Pur"
                rows = rows + 1
                y1(rows) = "On Amt"
                rows = rows + 1
                y1(rows) = q11.Fields("pname").Value

                rows = rows + 1
                ' calon picks what the fifth column adds to the tax: 1 the line total, 2 the net
                ' purchase, any other value the taxable amount. The same test decides the
                ' arithmetic further down.
                If calon = 1 Then
                    y1(rows) = "Pur. Val+" + q11.Fields("pname").Value
                Else
                    If calon = 2 Then
                        y1(rows) = "Net Pur+" + q11.Fields("pname").Value
                    Else
                        y1(rows) = "On Amt+" + q11.Fields("pname").Value

                    End If
                End If
                q11.MoveNext()
            End While
        End If
        ' Fourteen trailing captions follow the tax groups. The data writes below reach them by
        ' counting on from the last tax group, so this order must match those writes.
        rows = rows + 1
        y1(rows) = "Cash Disc"
        rows = rows + 1
        y1(rows) = "Freight"
        rows = rows + 1
        y1(rows) = "Other Adj"
        rows = rows + 1
        y1(rows) = "Round Off"
        rows = rows + 1
        y1(rows) = "Gross Amt"
        rows = rows + 1
        y1(rows) = "On Amt(T)"
        rows = rows + 1
        y1(rows) = "Tax(T)"
        rows = rows + 1
        y1(rows) = "On Amt+Tax"
        rows = rows + 1
        y1(rows) = "No of Bills"
        rows = rows + 1
        y1(rows) = "Product Code"
        rows = rows + 1
        y1(rows) = "CGST"
        rows = rows + 1
        y1(rows) = "SGST"
        rows = rows + 1
        y1(rows) = "IGST"
        rows = rows + 1
        y1(rows) = "CESS"


        '-----------------------

        ReDim pername(maxrow), taxv(maxrow), tottaxv(maxrow), onamt(maxrow), totonamt(maxrow), netpur(maxrow), totnetpur(maxrow), purval(maxrow), totpurval(maxrow), onamttax(maxrow), totonamttax(maxrow)


        ' The grid starts with the header row plus three spare rows. One row is added for each
        ' supplier written and one before the total, so the total row index stays inside the grid.
        ' Example: 5 suppliers written give 10 rows and a total in row 8.
        Form11.MSHFlexGrid1.Rows = 4
        ' rows now equals the number of captions, 25 plus 5 per tax account, so the column count
        ' matches the headers exactly.
        Form11.MSHFlexGrid1.set_Cols(rows)
        Form11.MSHFlexGrid1.FixedCols = 1
        Form11.MSHFlexGrid1.Fixedrows = 1

        Form11.MSHFlexGrid1.set_ColWidth(0, 3000)

        Form11.MSHFlexGrid1.set_ColWidth(1, 2000)
        Form11.MSHFlexGrid1.set_ColWidth(2, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(3, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(4, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(5, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(6, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(7, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(8, 1500)

        ' In the flex grid, alignment 1 is left-centre and 7 is right-centre, so text columns 0 to
        ' 6 are left-aligned and amount columns from 7 onward are right-aligned.
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(2, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(3, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(4, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(5, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(6, 1)
        Form11.MSHFlexGrid1.set_ColAlignment(7, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(8, 7)

        Form11.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        ' Sets every amount column up to the second-to-last caption; the last column then gets
        ' separate settings.
        For J = 9 To rows - 2
            Form11.MSHFlexGrid1.set_ColWidth(J, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(J, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentfixed(J, 7)
        Next J

        Form11.MSHFlexGrid1.set_ColWidth(rows - 1, 2000)
        Form11.MSHFlexGrid1.set_ColAlignment(rows - 1, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(rows - 1, 1)

        ' Copies the captions into the fixed header row, shifting by one because y1 starts at
        ' index 1.
        For I = 0 To rows - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, I, y1(I + 1))
        Next

        ' The last four columns (the GST split columns) are set to width 1500 and right alignment,
        ' which replaces the wider left-aligned setting just given to the final column.
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.Cols - 4, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.Cols - 3, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.Cols - 2, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.Cols - 1, 1500)

        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.Cols - 4, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.Cols - 4, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.Cols - 3, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.Cols - 3, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.Cols - 2, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.Cols - 2, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.Cols - 1, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.Cols - 1, 7)
        ' From here on, rows is reused as the grid row being written, starting at the first row
        ' under the header.
        rows = 1
        I = 0
        Form11.Label3.Font = New System.Drawing.Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, FontStyle.Bold)
        Form11.Text = "|| Purchase Register (Supplier Wise) Report ||"
        ' Caption dates come from cdt1 and cdt2 in day/month/two-digit-year form, with today's
        ' date as the as-on date.
        Form11.Label3.Text = "Purchase  Register (Supplier Wise) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " AS ON : " & Format(Today, "dd/MM/yy")

        T_OMR_TAX = 0
        as_rate = 0
        tpurval = 0
        tgstval = 0
        tgpurval = 0
        t_rw = 0
        nobills = 0
        as_qty = 0
        tcashdisc = 0
        tfrieght = 0
        othadj = 0
        tdisc = 0
        D_I = 0
        tadd = 0
        tround = 0
        PRODVALUE = 0
        totamt2 = 0
        taxamt2 = 0
        ' mr arrives as Object; copying it to a Double makes the threshold comparison numeric. A
        ' value of 0 includes every supplier with bills, a positive value keeps only suppliers
        ' whose total gross reaches it, and a negative value satisfies neither test, so no
        ' supplier gets a row.
        mr1 = mr

        ' The grand per-tax totals must start as the number 0. The arrays are Object and the
        ' amounts added to them are strings from Format, so a numeric start makes + add the values
        ' rather than join text.
        taxrow = 1
        If q11.RecordCount > 0 Then
            q11.MoveFirst()
            While q11.EOF = False
                tottaxv(taxrow) = 0
                totonamt(taxrow) = 0
                totonamttax(taxrow) = 0
                totnetpur(taxrow) = 0
                totpurval(taxrow) = 0
                taxrow = taxrow + 1
                q11.MoveNext()
            End While
        End If

        itval = ""
        pno11 = ""
        medflag = 0

        ' A non-empty medicinecode is shown in the Product Code column of every supplier row
        ' instead of that supplier's own pack list.
        If Len(DIS_R.Fields("medicinecode").Value.ToString) > 0 Then
            pno11 = LTrim(RTrim(DIS_R.Fields("medicinecode").Value))
            medflag = 1
        End If

        Do While q2.EOF = False
            ' Position 1 identifies the first supplier, where the progress display is created. For
            ' every later supplier, pmsProcessStatus is polled, and a true result ends the method
            ' at once, before the grid is shown or the log is written.
            abspos = q2.AbsolutePosition
            plantno = abspos
            prvvalue = "Purchase Register Supplier Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            If Val(plantno) = 1 Then
                process_check = pmsSetProcess("Please Wait !!! Preparing Report.....", prvvalue)
            Else
                If pmsProcessStatus(process_check, "") Then
                    Exit Sub
                End If
            End If

            descr = "Gathering Information....."
            person1 = q2.Fields("pcode").Value

            If db.State = 1 Then db.Close()
            ' choicedate is pasted into the SQL as the date expression compared with the range, so
            ' it must name a purchase column. db lists the supplier's bills in range that pass the
            ' wq tax filter. dbt totals gross and counts the same bills for the threshold and the
            ' No of Bills column.
            db.Open("select purchase.* from  purchase where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and  Purchase.sno in (" & wq & (") and pcode=" & LTrim(RTrim(Str(person1))) & ")"), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If dbt.State = 1 Then dbt.Close()
            dbt.Open("select sum(gross) as aa1, count(*) as nobill from  purchase where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and  Purchase.sno in (" & wq & (") and pcode=" & LTrim(RTrim(Str(person1))) & ")"), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If db.RecordCount > 0 Then
                db.MoveFirst()
            End If

            ' Resets this supplier's per-tax values and stores each tax account name. After the
            ' loop, taxrow is one past the last tax account, which is the bound the output loop
            ' uses.
            taxrow = 1
            If q11.RecordCount > 0 Then
                q11.MoveFirst()
                Do While Not q11.EOF
                    pername(taxrow) = q11.Fields("pname").Value
                    taxv(taxrow) = 0
                    onamt(taxrow) = 0
                    netpur(taxrow) = 0
                    purval(taxrow) = 0
                    onamttax(taxrow) = 0
                    taxrow = taxrow + 1
                    q11.MoveNext()
                Loop
            End If

            '--------------

            If ((mr1 > 0 And dbt.Fields("aa1").Value >= mr1) Or mr1 = 0) Then

                ' This loop runs only when the supplier passed the mr threshold on total gross.
                ' Example: with mr 5000, a supplier whose bills total 4200 gross gets no row,
                ' while one at exactly 5000 does.
                Do While db.EOF = False
                    purchsno = db.Fields("sno").Value
                    pcode1 = db.Fields("pcode").Value
                    If dbc.State = 1 Then dbc.Close()
                    sql = "select * from party where pcode=" & pcode1
                    dbc.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    ' The supplier's own party row fills columns 0 to 6. The same values are
                    ' written again for each of the supplier's bills, so repeated writes leave the
                    ' row unchanged.
                    If dbc.RecordCount > 0 Then
                        itemtxt = ""
                        itemtxt = itemtxt + dbc.Fields("pname").Value
                        If Len(LTrim(RTrim(dbc.Fields("city").Value))) > 0 Then
                            itemtxt = itemtxt + ", " + dbc.Fields("city").Value
                        End If
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 0, itemtxt)


                        If q4.State = 1 Then q4.Close()
                        ' partydistrict looks up a district name into column 3, but column 3 is
                        ' written again with city a few lines below, so the city is what the row
                        ' ends up showing.
                        sql = "select * from district where districtno=" & dbc.Fields("partydistrict").Value
                        q4.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If q4.RecordCount > 0 Then
                            Form11.MSHFlexGrid1.set_TextMatrix(rows, 3, q4.Fields("districtname").Value)
                        End If


                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 1, dbc.Fields("address1").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 2, dbc.Fields("address2").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 3, dbc.Fields("city").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 4, dbc.Fields("dlno").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 5, dbc.Fields("bstno").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 6, dbc.Fields("cstno").Value)

                    Else
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 0, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 1, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 2, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 3, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 4, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 5, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, 6, "  ")
                    End If

                    ' Bill-level amounts: proddis feeds the DISC column, and total plus kotamt
                    ' feeds PURCHASE after rounding to two decimals through Format. exciseamt
                    ' feeds EXS & OT and roundedoff feeds Round Off. totamt, tpurval, tadd and
                    ' tround are cleared after each supplier row, while tdisc and tgpurval run on
                    ' as grand totals.
                    totamt = totamt + db.Fields("proddis").Value

                    tpurval = tpurval + Format(db.Fields("total").Value + db.Fields("kotamt").Value, "#########0.00")
                    tdisc = tdisc + db.Fields("proddis").Value


                    tgpurval = tgpurval + Format(db.Fields("total").Value + db.Fields("kotamt").Value, "#########0.00")

                    tadd = tadd + db.Fields("exciseamt").Value
                    tround = tround + db.Fields("roundedoff").Value
                    j = 7
                    If qd1.State = 1 Then qd1.Close()
                    ' Loads every detail line of the bill; the bill number is trimmed and its
                    ' quotes doubled before it goes into the string literal.
                    qd1.Open("select purchasedetail.* from  purchasedetail  where sno ='" & Replace(LTrim(RTrim(purchsno)), "'", "''") & "'", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If qd1.RecordCount > 0 Then
                        qd1.MoveFirst()
                    End If
                    Do While qd1.EOF = False
                        tn1 = qd1.Fields("total").Value
                        DISCOUNTAMOUNT = qd1.Fields("discountamount").Value
                        cstsui = 0
                        PNO = qd1.Fields("taxper").Value
                        QTYBILLED = qd1.Fields("qtybilled").Value
                        qty3 = qd1.Fields("qtyfree").Value
                        purrate = qd1.Fields("purchaserate").Value
                        outprice = qd1.Fields("discountper").Value
                        orgbasic = 0

                        ' A non-zero orgmrp overrides the line's mrp as the MRP used for MRP-based
                        ' tax bases.
                        orgbasic = qd1.Fields("orgmrp").Value
                        If orgbasic <> 0 Then
                            mrp1 = orgbasic
                        Else
                            mrp1 = qd1.Fields("mrp").Value
                        End If
                        ' cstsuf is a per-unit amount; it is multiplied by the billed quantity
                        ' when added to a rate-based tax base.
                        cstsuf = qd1.Fields("Excise").Value + qd1.Fields("CstSuffered").Value
                        ' Free-goods value is purchase rate times free quantity, summed for the
                        ' FREE VAL column. Example: rate 12.50 with 4 free units adds 50.00.
                        PRODVALUE = PRODVALUE + (purrate * qty3)

                        ' Fetches all tax components defined for the line's tax name, in orderby
                        ' order. The order matters because later components can be computed on the
                        ' base plus the tax of earlier ones. GSTTYPE comes from a left join, so it
                        ' is null where the account has no structure row.
                        sql = "select distinct taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(PNO)), "'", "''") & "' order by orderby"
                        If q1.State = 1 Then q1.Close()
                        q1.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If q1.RecordCount > 0 Then
                            q1.MoveFirst()
                            TDRR = q1.Fields("account").Value
                        End If
                        ' These running values are per line. ball_1 sums the tax of the components
                        ' processed so far, and cstsui1 keeps the first non-zero such sum. bscost
                        ' and based_on carry over between components of the same line.
                        bscost = 0
                        as_val1 = 0
                        cstsuii = 0
                        cstsui2 = 0
                        ball_1 = 0
                        cstsui1 = 0
                        cstsui = 0
                        based_on = 0
                        filterrate = 0
                        Do While q1.EOF = False

                            filterrate = filterrate + ball_1
                            tax_on = q1.Fields("taxsur").Value
                            as_str = q1.Fields("afterbefore").Value
                            nrate = q1.Fields("taxonrate").Value
                            onfree = q1.Fields("taxonfree").Value
                            c_o = q1.Fields("calculateon").Value
                            F_tax = q1.Fields("lessperonamt").Value

                            ' taxonrate chooses the base: 1 the purchase rate, 2 the MRP, 3 the
                            ' MRP with the component's own percent taken out. A non-zero taxonfree
                            ' includes free units in the quantity. Any other taxonrate leaves
                            ' based_on and DISCOUNTAMOUNT as the previous component left them; for
                            ' the first component that is 0 and the line's stored discountamount.
                            If nrate = 1 Then
                                If onfree = 0 Then
                                    based_on = purrate * QTYBILLED
                                    pvl_Dass_Tran = purrate * QTYBILLED
                                Else
                                    based_on = purrate * (QTYBILLED + qty3)
                                    pvl_Dass_Tran = purrate * QTYBILLED
                                End If

                                '-------------------- 21-NOV-17 GST ON MRP
                                If pul_v_q > 0 Then
                                    DISCOUNTAMOUNT = pul_v_q
                                Else
                                    ' Without a positive pul_v_q, the discount is a percentage of
                                    ' rate times billed quantity only, even when the base includes
                                    ' free units. Example: rate 10, 20 billed, 5 free, taxonfree
                                    ' set, 8%: based_on is 250 and the discount is 200 × 8 / 100 =
                                    ' 16.
                                    DISCOUNTAMOUNT = pvl_Dass_Tran * outprice / 100
                                End If
                                '-----------------------------------------------------
                            Else
                                If nrate = 2 Then
                                    If onfree = 0 Then
                                        based_on = mrp1 * QTYBILLED
                                    Else
                                        based_on = mrp1 * (QTYBILLED + qty3)
                                    End If
                                    DISCOUNTAMOUNT = 0
                                Else
                                    If nrate = 3 Then
                                        If onfree = 0 Then
                                            ' The MRP is treated as tax-inclusive here. Example:
                                            ' MRP 112, percent 12, 10 units gives 100 / 112 × 112
                                            ' × 10 = 1000.
                                            based_on = (100 / (100 + Val(q1.Fields("percent").Value))) * mrp1 * QTYBILLED
                                        Else
                                            based_on = (100 / (100 + Val(q1.Fields("percent").Value))) * mrp1 * (QTYBILLED + qty3)
                                        End If
                                        DISCOUNTAMOUNT = 0
                                    End If
                                End If
                            End If

                            ' Any calculateon other than 2 adds the tax of earlier components to
                            ' the base, so the tax compounds. Example: a first 5% component on
                            ' 1000 gives ball_1 = 50; a second 2% component then works on 1050 and
                            ' gives 21.
                            If c_o = 2 Then
                                based_on = based_on
                            Else
                                based_on = based_on + ball_1
                            End If


                            ' lessperonamt cuts the base by a percentage before tax: 10 on a base
                            ' of 1000 leaves 900.
                            If F_tax <> 0 Then
                                based_on = based_on - (based_on * F_tax / 100)
                            End If


                            '--------- 20-oct-2020 take on excise amount purchase
                            If nrate = 1 Then
                                ' For rate-based components, the per-unit excise and suffered CST
                                ' are added for the billed quantity. Example: cstsuf 2 on 20
                                ' billed units adds 40.
                                If cstsuf <> 0 Then
                                    based_on = based_on + (cstsuf * QTYBILLED)
                                End If
                            End If
                            ' When v_d_m is positive, it reduces the discount by that percentage
                            ' of itself.
                            If v_d_m > 0 Then
                                DISCOUNTAMOUNT = DISCOUNTAMOUNT - (DISCOUNTAMOUNT * v_d_m / 100)
                            End If
                            as_val3 = 0
                            ballance = based_on
                            cstsui2 = ballance
                            ' A component with a negative percent is skipped entirely: it adds no
                            ' tax and touches no column.
                            If Val(q1.Fields("percent").Value) >= 0 Then
                                ' taxsur 2 makes this a tax on tax. Its base is the line's first
                                ' tax amount (cstsui1) when calculateon is 2, otherwise the
                                ' running tax cstsui. Example: 5% on 1000 gives 50; a following
                                ' 10% component of this kind, with afterbefore not 1, then adds 5.
                                If q1.Fields("taxsur").Value = 2 Then
                                    If c_o = 2 Then
                                        cstsui2 = cstsui1
                                    Else
                                        cstsui2 = cstsui
                                    End If
                                End If

                                If q1.Fields("afterbefore").Value = 1 Then
                                    J = CInt(cstsui2 - DISCOUNTAMOUNT)
                                Else
                                    J = CInt(cstsui2)
                                End If

                                ' afterbefore 1 taxes the base after the discount; other values
                                ' tax the full base. Example: base 1000, discount 16, 5% after
                                ' discount gives 984 × 5 / 100 = 49.20, with bscost 984.
                                If q1.Fields("afterbefore").Value = 1 Then
                                    ' taxsur 3 amounts go to ob_amt and ob_amtt and are subtracted
                                    ' from ballance. They leave as_val3 at 0 (unless a
                                    ' per-quantity rate applies) and bscost as it was, so such a
                                    ' component adds no tax to its column group.
                                    If q1.Fields("taxsur").Value = 3 Then

                                        ob_amt = (cstsui - ob_amt) + ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)
                                        ob_amtt = ob_amtt + ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)
                                        ballance = ballance - ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)

                                    Else
                                        ' For other components, the tax is added to cstsui (less
                                        ' ob_amt), to ball_1 for later compounding, and to
                                        ' ballance. as_val3 holds this component's tax and bscost
                                        ' its base.
                                        cstsui = (cstsui - ob_amt) + ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)
                                        ball_1 = ball_1 + ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)
                                        as_val3 = (cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100
                                        ballance = ballance + ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)

                                        bscost = cstsui2 - DISCOUNTAMOUNT
                                    End If
                                Else
                                    ' Here too a taxsur 3 component subtracts the discount,
                                    ' whatever afterbefore says.
                                    If q1.Fields("taxsur").Value = 3 Then
                                        ob_amt = (cstsui - ob_amt) + ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)
                                        ob_amtt = ob_amtt + ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)
                                        ballance = ballance - ((cstsui2 - DISCOUNTAMOUNT) * q1.Fields("percent").Value / 100)
                                    Else
                                        cstsui = (cstsui - ob_amt) + ((cstsui2) * q1.Fields("percent").Value / 100)
                                        ball_1 = ball_1 + ((cstsui2) * q1.Fields("percent").Value / 100)
                                        as_val3 = (cstsui2) * q1.Fields("percent").Value / 100
                                        ballance = ballance + ((cstsui2) * q1.Fields("percent").Value / 100)
                                        bscost = cstsui2
                                    End If
                                End If
                                ' cstsui1 is fixed at the line's first non-zero cumulative tax and
                                ' then kept for later tax-on-tax components.
                                If cstsui1 = 0 Then
                                    cstsui1 = ball_1
                                End If
                                If q1.Fields("taxsur").Value = 1 Then
                                    cstsui2 = ballance
                                Else
                                    If q1.Fields("taxsur").Value = 3 Then
                                        cstsui2 = ballance
                                    End If
                                End If

                                C_Tax_InQty = 0
                                ' A positive TAXINQTY replaces the percentage tax with a fixed
                                ' amount per billed unit. Example: 20 units at 1.50 give a tax of
                                ' 30, whatever the percent produced.
                                C_Tax_InQty = IIf(IsDBNull(q1.Fields("TAXINQTY").Value), 0, q1.Fields("TAXINQTY").Value)
                                If C_Tax_InQty > 0 Then
                                    as_val3 = 0
                                    as_val3 = (QTYBILLED * q1.Fields("TAXINQTY").Value)
                                End If

                                ' dbc is reused to read the component's tax account, whose pname
                                ' picks the column group. The supplier data read earlier through
                                ' dbc is already in the grid, so reopening it here does not change
                                ' the row.
                                If dbc.State = 1 Then dbc.Close()
                                sql = "select * from party where pcode=" & q1.Fields("account").Value
                                dbc.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                lll = 0
                                taxrow = 1
                                If q11.RecordCount > 0 Then
                                    q11.MoveFirst()
                                End If
                                ' The match is by name, so a component counts toward every
                                ' selected tax account whose pname equals its account's pname.
                                ' Components of accounts outside the selection touch no column.
                                Do While q11.EOF = False

                                    If dbc.Fields("pname").Value = q11.Fields("pname").Value Then

                                        ' The GST split runs only when taxplanstructure has rows
                                        ' and the account has a GSTTYPE. Types 0, 1, 2 and 4 go to
                                        ' separate per-supplier and grand accumulators, each
                                        ' amount rounded to two decimals first. Any other type is
                                        ' left out of the split but still counted in the tax
                                        ' group.
                                        If LOP.Fields("mr").Value > 0 Then
                                            If Not IsDBNull(q1.Fields("GSTTYPE").Value) Then
                                                If Val(q1.Fields("GSTTYPE").Value) = 0 Then ''LOCAL GST
                                                    gstfrm11 = Val(gstfrm11) + CDbl(Format(Val(as_val3), "########0.00"))
                                                    gstval = Val(gstval) + CDbl(Format(Val(as_val3), "########0.00"))
                                                Else

                                                    If Val(q1.Fields("GSTTYPE").Value) = 1 Then ''CENTRAL GST
                                                        gstfrm1 = Val(gstfrm1) + CDbl(Format(Val(as_val3), "########0.00"))
                                                        gstval1 = Val(gstval1) + CDbl(Format(Val(as_val3), "########0.00"))
                                                    Else

                                                        If Val(q1.Fields("GSTTYPE").Value) = 2 Then ''IGST
                                                            gstfrm12 = Val(gstfrm12) + CDbl(Format(Val(as_val3), "########0.00"))
                                                            gstval2 = Val(gstval2) + CDbl(Format(Val(as_val3), "########0.00"))
                                                        Else
                                                            If Val(q1.Fields("GSTTYPE").Value) = 4 Then ''GSTCESS
                                                                gstfrm13 = Val(gstfrm13) + CDbl(Format(Val(as_val3), "########0.00"))
                                                                gstval3 = Val(gstval3) + CDbl(Format(Val(as_val3), "########0.00"))
                                                            End If

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        '--------------------------------------

                                        taxv(taxrow) = taxv(taxrow) + Format(as_val3, "########0.00")
                                        ' Each matching component adds its tax and base, and also
                                        ' the whole line total and net value, so those are added
                                        ' once per matching component rather than once per line.
                                        ' Format rounds each addition to two decimals before it is
                                        ' converted back to a number.
                                        tottaxv(taxrow) = tottaxv(taxrow) + Format(as_val3, "########0.00")

                                        onamt(taxrow) = onamt(taxrow) + Format(bscost, "#########0.00")
                                        totonamt(taxrow) = totonamt(taxrow) + Format(bscost, "#########0.00")
                                        purval(taxrow) = purval(taxrow) + Format(qd1.Fields("total").Value, "########0.00")
                                        totpurval(taxrow) = totpurval(taxrow) + Format(qd1.Fields("total").Value, "########0.00")
                                        ' Net purchase is line total plus excisecstamt minus
                                        ' discountamount. Example: 1000 + 40 − 16 = 1024.
                                        netpur(taxrow) = netpur(taxrow) + Format(qd1.Fields("total").Value + qd1.Fields("excisecstamt").Value - qd1.Fields("discountamount").Value, "########0.00")
                                        totnetpur(taxrow) = totnetpur(taxrow) + Format(qd1.Fields("total").Value + qd1.Fields("excisecstamt").Value - qd1.Fields("discountamount").Value, "########0.00")
                                        ' The combined column is the line total plus tax when
                                        ' calon is 1, the net purchase plus tax when calon is 2,
                                        ' and otherwise the taxable base plus tax. Example with
                                        ' calon 2, the figures above and 51.20 tax: 1075.20.
                                        If calon = 1 Then
                                            onamttax(taxrow) = onamttax(taxrow) + Format(qd1.Fields("total").Value + as_val3, "#########0.00")
                                            totonamttax(taxrow) = totonamttax(taxrow) + Format(qd1.Fields("total").Value + as_val3, "#########0.00")
                                        Else
                                            If calon = 2 Then
                                                onamttax(taxrow) = onamttax(taxrow) + Format(qd1.Fields("total").Value + qd1.Fields("excisecstamt").Value - qd1.Fields("discountamount").Value + as_val3, "#########0.00")
                                                totonamttax(taxrow) = totonamttax(taxrow) + Format(qd1.Fields("total").Value + qd1.Fields("excisecstamt").Value - qd1.Fields("discountamount").Value + as_val3, "#########0.00")
                                            Else
                                                onamttax(taxrow) = onamttax(taxrow) + Format(bscost + as_val3, "#########0.00")
                                                totonamttax(taxrow) = totonamttax(taxrow) + Format(bscost + as_val3, "#########0.00")
                                            End If
                                        End If
                                    End If
                                    taxrow = taxrow + 1
                                    q11.MoveNext()
                                Loop
                            End If
                            q1.MoveNext()
                        Loop


                        qd1.MoveNext()
                    Loop

                    ' Bill-level adjustments are kept twice: once in a per-supplier sum cleared
                    ' after the row is written, and once in a grand total for the last row.
                    ' tgstval holds the supplier's gross, not a tax amount.
                    cent = cent + 1
                    tcashdisc = tcashdisc + db.Fields("cashdiscountamount").Value
                    tgcashdisc = tgcashdisc + db.Fields("cashdiscountamount").Value
                    tfrieght = tfrieght + db.Fields("frieght").Value
                    tgfrieghtv = tgfrieghtv + db.Fields("frieght").Value
                    othadj = othadj + db.Fields("otheradj").Value
                    tothadj = tothadj + db.Fields("otheradj").Value
                    troundoff = troundoff + db.Fields("roundedoff").Value
                    tgstval1 = tgstval1 + db.Fields("exciseamt").Value
                    tgstval = tgstval + db.Fields("gross").Value
                    tgross = tgross + db.Fields("gross").Value
                    db.MoveNext()

                Loop
                '-------------------------
                If db.RecordCount > 0 Then

                    ' A row is written only for suppliers with at least one qualifying bill, so
                    ' suppliers dropped by the threshold or without bills leave no gap in the
                    ' grid.
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, 7, Format(tpurval, "########0.00"))
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, 8, Format(tadd, "########0.00"))

                    Form11.MSHFlexGrid1.set_TextMatrix(rows, 9, Format(totamt, "########0.00"))
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, 10, Format(PRODVALUE, "########0.00"))
                    ' The free-goods value joins the grand FREE VAL total before the per-supplier
                    ' sums are cleared for the next supplier.
                    totamt2 = totamt2 + PRODVALUE

                    PRODVALUE = 0
                    tpurval = 0
                    totamt = 0
                    tadd = 0
                    If q11.RecordCount > 0 Then
                        q11.MoveFirst()
                    End If
                    j = 10
                    cent = 1
                    k = cent
                    ' Writes five columns per tax group, starting at column 11 and moving five
                    ' columns per group. The loop runs up to taxrow, one past the last tax
                    ' account, so it also writes one extra group just after the real ones. Example
                    ' with 2 tax accounts: groups start at columns 11, 16 and 21.
                    Do Until k > taxrow
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(purval(k), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 1, Format(netpur(k), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 2, Format(onamt(k), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 3, Format(taxv(k), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 4, Format(onamttax(k), "########0.00"))

                        ' On Amt(T) and Tax(T) are the sums of the taxable amount and the tax over
                        ' the supplier's groups. Example: groups of 984 with 49.20 tax and 500
                        ' with 25 tax give 1484.00 and 74.20, and 1558.20 for On Amt+Tax.
                        taxamt4 = taxamt4 + Format(onamt(k), "########0.00")

                        taxamt5 = taxamt5 + Format(taxv(k), "########0.00")

                        k = k + 1
                        cent = cent + 5
                    Loop

                    ' Stepping back five lands on the first column after the real tax groups, so
                    ' Cash Disc and the next four values overwrite the extra group the loop wrote.
                    ' With 2 tax accounts, cent is 16 after the loop and 11 here, so Cash Disc
                    ' goes to column 21.
                    cent = cent - 5
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tcashdisc, "########0.00"))
                    tcashdisc = 0
                    cent = cent + 1

                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tfrieght, "########0.00"))
                    tfrieght = 0
                    cent = cent + 1

                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(othadj, "########0.00"))
                    othadj = 0
                    cent = cent + 1

                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tround, "########0.00"))
                    tround = 0
                    cent = cent + 1

                    ' Gross Amt shows the sum of the gross values of this supplier's bills.
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tgstval, "########0.00"))
                    tgstval = 0
                    cent = cent + 1

                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(taxamt4, "########0.00"))
                    tonamt = tonamt + taxamt4
                    cent = cent + 1

                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(taxamt5, "########0.00"))
                    ttaxamt = ttaxamt + taxamt5
                    cent = cent + 1

                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(taxamt4 + taxamt5, "########0.00"))
                    T_OMR_TAX = T_OMR_TAX + Format(taxamt4 + taxamt5, "########0.00")
                    cent = cent + 1

                    ' No of Bills comes from the dbt count, which uses the same date and tax
                    ' filters as the bill loop.
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, dbt.Fields("nobill").Value)


                    ' With no medicinecode, the Product Code column lists this supplier's prodpack
                    ' values. The query filters only on the supplier, not on the date range or the
                    ' taxes, so packs from all of the supplier's purchases appear.
                    If medflag = 0 Then
                        pno11 = ""
                        sql2 = "SELECT DISTINCT purchasedetail.pno1, product.prodpack FROM (purchasedetail LEFT JOIN product ON purchasedetail.pno1=product.pno1) LEFT JOIN purchase ON purchasedetail.sno=purchase.sno Where purchase.Pcode= " & Str(person1) & " ORDER BY purchasedetail.pno1"
                        If qpl.State = 1 Then qpl.Close()
                        qpl.Open(sql2, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        If qpl.RecordCount > 0 Then
                            qpl.MoveFirst()
                            itval = ""
                            Do While qpl.EOF = False

                                ' itval holds the last pack appended, so only repeats that sit
                                ' next to each other in pno1 order are dropped. Example: packs A,
                                ' A, B, A in that order give A,B,A. Empty packs are left out.
                                If itval <> qpl.Fields("PRODPACK").Value And qpl.Fields("PRODPACK").Value <> "" Then
                                    If pno11 = "" Then
                                        pno11 = pno11 + qpl.Fields("PRODPACK").Value
                                    Else
                                        pno11 = pno11 + "," + qpl.Fields("PRODPACK").Value
                                    End If
                                    itval = ""
                                    itval = qpl.Fields("PRODPACK").Value
                                End If
                                qpl.MoveNext()
                            Loop
                        End If
                    End If
                    cent = cent + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, pno11)
                    cent = cent + 1
                    ' The four split columns receive the GSTTYPE 2, 0, 1 and 4 amounts in that
                    ' order, under the CGST, SGST, IGST and CESS captions.
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstfrm12), "########0.00"))
                    cent = cent + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstfrm11), "########0.00"))
                    cent = cent + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstfrm1), "########0.00"))
                    cent = cent + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstfrm13), "########0.00"))

                    ' Only the per-supplier split and tax-group sums are cleared here; the gstval
                    ' values keep their grand totals for the last row.
                    gstfrm12 = 0
                    gstfrm11 = 0
                    gstfrm1 = 0
                    gstfrm13 = 0

                    taxamt4 = 0
                    taxamt5 = 0

                    ' Each written supplier adds one grid row, so a free row always stays below
                    ' the one just filled.
                    Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                    rows = rows + 1
                End If
            End If

            q2.MoveNext()
        Loop
        ' This extra row plus the jump of two below leaves two empty rows before the total row.
        ' Example: after 5 suppliers, rows is 6 and the total goes in row 8, labelled TOTAL : 5.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

        rows = rows + 2
        ' CellBackColor colours the current cell, so Row and Col are set before each total is
        ' coloured and written.
        Form11.MSHFlexGrid1.row = rows
        Form11.MSHFlexGrid1.col = 0
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' rows minus 3 is the number of supplier rows written, since data began at row 1 and two
        ' rows were skipped.
        Form11.MSHFlexGrid1.set_TextMatrix(rows, 0, "TOTAL : " & LTrim(RTrim(Str(rows - 3))))

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = 7
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, 7, Format(tgpurval, "########0.00"))

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = 8
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, 8, Format(tgstval1, "########0.00"))

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = 9
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, 9, Format(tdisc, "########0.00"))

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = 10
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, 10, Format(totamt2, "########0.00"))

        If q11.RecordCount > 0 Then
            q11.MoveFirst()
        End If

        ' The per-tax grand totals use the same layout as the supplier rows and also run to taxrow
        ' as the supplier loop last left it, so the extra group is again overwritten by the Cash
        ' Disc block that follows.
        j = 10
        cent = 1
        k = cent
        Do Until k > taxrow
            Form11.MSHFlexGrid1.Row = rows
            Form11.MSHFlexGrid1.Col = j + cent
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(totpurval(k), "########0.00"))
            Form11.MSHFlexGrid1.Row = rows
            Form11.MSHFlexGrid1.Col = j + cent + 1
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 1, Format(totnetpur(k), "########0.00"))
            Form11.MSHFlexGrid1.Row = rows
            Form11.MSHFlexGrid1.Col = j + cent + 2
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 2, Format(totonamt(k), "########0.00"))
            Form11.MSHFlexGrid1.Row = rows
            Form11.MSHFlexGrid1.Col = j + cent + 3
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 3, Format(tottaxv(k), "########0.00"))
            Form11.MSHFlexGrid1.Row = rows
            Form11.MSHFlexGrid1.Col = j + cent + 4
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent + 4, Format(totonamttax(k), "########0.00"))
            k = k + 1
            cent = cent + 5
        Loop

        ' Steps back onto the first column after the real tax groups, as in the supplier rows.
        cent = cent - 5

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tgcashdisc, "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tgfrieghtv, "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tothadj, "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(troundoff, "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tgross, "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(tonamt, "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(ttaxamt, "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(T_OMR_TAX, "########0.00"))
        ' Skips the No of Bills and Product Code columns, which have no grand total, to reach the
        ' first GST split column.
        cent = cent + 3

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' Grand split totals follow the same order as the supplier rows: GSTTYPE 2, 0, 1, then 4.
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstval2), "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstval), "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstval1), "########0.00"))
        cent = cent + 1

        Form11.MSHFlexGrid1.Row = rows
        Form11.MSHFlexGrid1.Col = j + cent
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(rows, j + cent, Format(Val(gstval3), "########0.00"))

        ' The form is shown only after the whole grid is built. The progress display is then
        ' closed, and a log entry records the title and at most the first 200 characters of the
        ' caption.
        Form11.Show()
        pmsCloseProcess(process_check)
        WriteUserlog(Form11.text, Mid(Form11.Label3.text, 1, 200), "", "")
        cn.Close()
        db = Nothing
        dbc = Nothing
        qd1 = Nothing
        q11 = Nothing
        q1 = Nothing
        q2 = Nothing
        qpl = Nothing
        GC.Collect()
    End Sub

End Class
