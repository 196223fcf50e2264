' Builds a day-by-day cash book in a form's grid, reading an Access-style database through ADO. It
' first works out one combined opening balance for party code 1 and, when ALL_AC is set, for every
' party of account type 16. That balance is the stored openings plus all postings from the day
' before the financial year starts up to the day before the report starts. It then opens
' date-ordered detail recordsets for the report range, and a day loop walks the money, voucher,
' journal and mjournal rows in step with the date, raising the running balance by debits and
' lowering it by credits. ToAccessDateLiteral turns the caller's date strings into the
' month/day/year text that the detail queries place between # marks.
Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Collections.Generic
Imports System.Data.OleDb
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with the cash book. cdt1 and cdt2 drive both the cut-off for the
    ''' opening balance and the inclusive day loop, while p_Dt1 and p_Dt2 bound the detail queries.
    ''' DrDetail and Ca_CrDetail each choose between one grid row per entry and a single day-total
    ''' row for that side. When letterformat is 0, a progress display is driven each day. cdt1 is
    ''' ByVal, so advancing it in the loop does not change the caller's value.
    ''' </summary>
    Public Sub CashBookNew_g27092018_part2(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal DrDetail As Object, ByVal Ca_CrDetail As Object, ByVal ALL_AC As Boolean, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        'Code Originally Create in CashBookNew - start

        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' in the opening balance or while the grid is filled (a missing company row, a NULL field)
        ' is skipped.
        On Error GoTo 0

        Dim sql, sqlf, sqlv, sqlac, Mst, sqltmp1, Sqltmp2, Sqltmp3, sqltmp4, Sqltmp5, SqlTmp6, Sqltmp7, Sqltmp8, sqltmp9, SqlTmp10, SqlTmp11, SqlTmp12, sqlTmp13, sqlTmp14, sqlTmp15, sqlTmp16, sqlTmp17, sqlTmp18 As Object
        Dim mtp, ftp, wtp As Object
        Dim pcode As Long
        ' Starts as Nothing, which VB treats as equal to "", so the first party code is added to
        ' the list with no leading comma.
        Dim ypcode As String
        ' In VB.NET every name in this Dim is a Double starting at 0, so h_OpBal can be added to
        ' from the first party onward.
        Dim cdbtot, totcal, maddtot, mlesstot, cdbfromtot, ndbtot, nvintot, toofrom, bal, ncrtot, ncrfromtot, h_OpBal As Double
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim rsa As ADODB.Recordset
        Dim tp As Object
        Dim mtos, ntos As Date
        Dim rslc As ADODB.Recordset
        Dim rsac As ADODB.Recordset
        Dim cno As Object
        Dim mport As Object
        ' All of these are Object. V therefore starts as Nothing, and the first V + 1 in the day
        ' loop gives 1.
        Dim c, grandcr, granddr, c3, V, m, rvda, daydr, daycr, nms, ncm, si, drt As Object
        Dim fpresult As Integer
        Dim i As Integer
        'ADO Variables for New Table journaldetail & journal
        Dim rsjd, rsj As ADODB.Recordset
        Dim rscon, rsf, rsv, rsft, sqltp As ADODB.Recordset
        Dim cn_jd As ADODB.Connection
        Dim cdt3, cdt4 As Date
        Dim jd_yearfrom As Date
        Dim bdt As Date
        Dim q_Dt1 As String = ""
        Dim q_Dt2 As String = ""
        ' The detail queries embed these strings between # marks, so they must already be in
        ' month/day/year order whatever the caller's format is.
        q_Dt1 = ToAccessDateLiteral(p_Dt1)
        q_Dt2 = ToAccessDateLiteral(p_Dt2)



        cn = New ADODB.Connection
        cn.Open(constring)
        On Error Resume Next

        Dim rsc, rsm, rsff, rsmj, rsfe, rsnar As ADODB.Recordset
        rsc = New ADODB.Recordset
        ' Only the first company row is read. Its yearfrom sets the start of the window used for
        ' the opening balance.
        rsc.Open("SELECT yearfrom, yearto,prefix From company", cn, ADODB.CursorTypeEnum.adOpenStatic)
        jd_yearfrom = rsc("yearfrom").Value
        ' The window starts one day before the year start. For example, yearfrom 01/04/2018 gives
        ' bdt 31/03/2018.
        bdt = jd_yearfrom.AddDays(-1)
        rsc.Close()


        rs = New ADODB.Recordset
        rsj = New ADODB.Recordset
        cn_jd = New ADODB.Connection

        ' A second connection on the same connection string carries every aggregate and detail
        ' query. cn is used only for the company and party reads.
        cn_jd.Open(constring)
        ' Only indexes 1 to 9 are used, as the nine column headings.
        Dim acctp(15) As String
        rsac = New ADODB.Recordset
        rsm = New ADODB.Recordset
        rsff = New ADODB.Recordset
        rsmj = New ADODB.Recordset
        rsfe = New ADODB.Recordset
        rscon = New ADODB.Recordset
        rsnar = New ADODB.Recordset
        cdt3 = cdt1
        cdt4 = cdt2

        rslc = New ADODB.Recordset
        sqlac = "SELECT party.pcode,PARTY.PNAME,address1,city FROM PARTY order by pcode"
        ' Holds the name, address and city of every party. It is filtered by pcode later to fill
        ' the Particulars, Address and City columns of detail rows.
        rscon.Open(sqlac, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
        sqlac = "select * from Party order by pcode"
        ' Holds the full party table, including the stored opening debit and credit, and is
        ' filtered to one pcode per pass of the list loop.
        rs.Open(sqlac, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Chooses the parties whose balances make up the cash book: party code 1 always, and also
        ' account type 16 when ALL_AC is True.
        If ALL_AC = True Then
            sql = "select party.pname,party.pcode from party where party.pcode=1 or party.accounttype=16"
        Else
            sql = "select party.pname,party.pcode from party where party.pcode=1 "
        End If
        'execute list 1
        rslc.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
        ' MoveFirst is called only when rows exist, because moving on an empty recordset raises an
        ' error. With no rows the While below does not run at all.
        If rslc.RecordCount > 0 Then
            rslc.MoveFirst()
        End If
        ' Each pass adds this party's opening to h_OpBal and appends its code to ypcode, so three
        ' parties give a list like "1,25,31" for the IN clauses of the detail queries.
        While Not rslc.EOF
            If ypcode = "" Then
                ypcode = rslc("PCODE").Value
            Else
                ypcode = ypcode & "," & rslc("PCODE").Value
            End If

            pcode = rslc("PCODE").Value
            mlesstot = 0
            maddtot = 0
            ndbtot = 0
            nvintot = 0
            cdbtot = 0
            bal = 0
            cdbfromtot = 0
            ' Filtering a static recordset makes RecordCount the number of matching rows, so a
            ' party code with no party row adds nothing to the opening.
            rs.Filter = "pcode=" & pcode
            If rs.RecordCount < 1 Then
                h_OpBal = h_OpBal + 0
            Else
                tp = rs("accounttype").Value
                mtos = cdt1.AddDays(-1)
                ntos = bdt
                ' Starts from the stored opening, debit minus credit. For example, 5000 Dr and 0
                ' Cr gives 5000.
                cdbfromtot = rs("dropening").Value - rs("cropening").Value
                ' For party code 4 only, the value of the opening stock, (quantity + quantityfree)
                ' × purchaserate, is added. IsNumeric skips the Null that SUM gives for an empty
                ' table.
                If pcode = 4 Then
                    sqltp = New ADODB.Recordset
                    sql = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
                    sqltp.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
                    If IsNumeric(sqltp("ss2").Value) Then cdbfromtot = cdbfromtot + Format(sqltp("ss2").Value, "#########0.00")
                End If
                ' When the day before the year start is not earlier than the report start, no
                ' postings fall inside the window, so only the stored opening is used.
                If ntos >= cdt1 Then
                    cdbtot = cdbfromtot
                    h_OpBal = h_OpBal + cdbtot
                Else
                    ncrfromtot = 0
                    ncrtot = 0

                    ' The date text is rebuilt with Mid, taking characters 4–5, then 1–2, then
                    ' 7–10. This relies on CStr giving day/month/year text, so 31/03/2018 becomes
                    ' 03-31-2018.
                    mtp = "select sum(moneydetail.dramount) as mtotot from moneydetail left join [money] on moneydetail.mno = [money].mno " _
                        & " where ([money].mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and moneydetail.pcode = " & Trim(Str(pcode))
                    ftp = "select sum(voucherdetail.dramount) as mtotot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno" _
                        & " where (voucher.mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and voucherdetail.pcode = " & Trim(Str(pcode))
                    wtp = "select sum(journaldetail.dramount) as mtotot from journaldetail left join journal on journaldetail.mno = journal.mno" _
                        & " where (journal.mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and journaldetail.pcode = " & Trim(Str(pcode))
                    '***************************************************
                    sqltmp1 = "select sum(footerdetail.dramount) as mtotot from footerdetail" _
                         & " where (mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                         & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                         & "#) and footerdetail.pcode = " & Trim(Str(pcode))
                    ' Each debit-side subquery returns a single column named mtotot, so the outer
                    ' query can UNION ALL them and SUM the column.
                    Sqltmp2 = "select sum(mjournaldetail.dramount) as mtotot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno" _
                        & " where (mjournal.mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and mjournaldetail.pcode = " & Trim(Str(pcode))
                    ' Sale, transferout and debit rows count only for parties of account type 1 or
                    ' 2, and transferout and debit rows also need postinginaccount set.
                    Sqltmp3 = "select sum(sale.gross) as mtotot from sale left join party on sale.pcode=party.pcode" _
                        & " where (party.accounttype=1 or party.accounttype=2) and invdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and sale.pcode = " & Trim(Str(pcode))
                    sqltmp4 = "select sum(transferout.gross) as mtotot from transferout left join party on transferout.pcode=party.pcode" _
                        & " where (party.accounttype=1 or party.accounttype=2) and invdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and postinginaccount = true and transferout.pcode = " & Trim(Str(pcode))
                    Sqltmp5 = "select sum(debit.gross) as mtotot from debit left join party on debit.pcode=party.pcode" _
                        & " where (party.accounttype=1 or party.accounttype=2) and creditdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and postinginaccount = true and debit.pcode = " & Trim(Str(pcode))
                    ' The purchase, transferin and credit subqueries are filtered by the fixed
                    ' party codes 2 and 7 and not by the current pcode.
                    SqlTmp6 = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as mtotot from purchase left join party on purchase.pcode=party.pcode" _
                        & " where party.pcode=2 and sdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#"
                    Sqltmp7 = "select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as mtotot from transferin left join party on transferin.pcode=party.pcode" _
                        & " where party.pcode=2 and sdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and postinginaccount = true "
                    Sqltmp8 = "select sum(credit.amount - credit.lessdiscount) as mtotot from credit left join party on credit.pcode=party.pcode" _
                        & " where party.pcode=7 and creditdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and postinginaccount = true"
                    ' Adds up all eleven debit-side sums. SUM ignores subqueries that return Null,
                    ' and when everything is Null the result is Null, which becomes 0 below.
                    sqlv = "select sum(mtotot) as gross from ( " & mtp & " union all " & ftp & " union all " & wtp & " union all " _
                     & sqltmp1 & " union all " & Sqltmp2 & " union all " & Sqltmp3 & " union all " _
                     & sqltmp4 & " union all " & Sqltmp5 & " union all " & SqlTmp6 & " union all " & Sqltmp7 & " union all " & Sqltmp8 & ")"
                    'store function to a local variable

                    rsv = New ADODB.Recordset
                    rsv.Open(sqlv, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not rsv.EOF Then
                        If Not IsDBNull(rsv("gross").Value) Then
                            ' Format rounds the total to two decimals and returns text, which is
                            ' converted back when it is added to later.
                            totcal = Format(rsv("gross").Value, "#########0.00")
                        Else
                            totcal = 0
                        End If
                    Else
                        totcal = 0
                    End If

                    'end of Function code
                    sqltmp9 = "select sum(moneydetail.cramount) as mfromtot from moneydetail left join [money] on moneydetail.mno = [money].mno" _
                        & " where ([money].mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and moneydetail.pcode = " & Trim(Str(pcode))
                    SqlTmp10 = "select sum(voucherdetail.cramount) as mfromtot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno" _
                        & " where (voucher.mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and voucherdetail.pcode = " & Trim(Str(pcode))
                    SqlTmp11 = "select sum(journaldetail.cramount) as mfromtot from journaldetail left join journal on journaldetail.mno = journal.mno" _
                        & " where (journal.mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and journaldetail.pcode = " & Trim(Str(pcode))
                    SqlTmp12 = "select sum(footerdetail.cramount) as mfromtot from footerdetail" _
                         & " where (mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                         & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                         & "#) and footerdetail.pcode = " & Trim(Str(pcode))
                    sqlTmp13 = "select sum(mjournaldetail.cramount) as mfromtot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno" _
                        & " where (mjournal.mdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#) and mjournaldetail.pcode = " & Trim(Str(pcode))
                    sqlTmp14 = "select sum(purchase.invamt) as mfromtot from purchase left join party on purchase.pcode=party.pcode" _
                        & " where (party.accounttype=1 or party.accounttype=2) and sdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and purchase.pcode = " & Trim(Str(pcode))
                    sqlTmp15 = "select sum(transferin.invamt) as mfromtot from transferin left join party on transferin.pcode=party.pcode" _
                        & " where (party.accounttype=1 or party.accounttype=2) and sdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and postinginaccount = true and transferin.pcode = " & Trim(Str(pcode))
                    sqlTmp16 = "select sum(sale.total-sale.prodwisediscount) as mfromtot from sale left join party on sale.pcode=party.pcode" _
                        & " where party.pcode=3 and invdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "#"
                    sqlTmp17 = "select sum(transferout.total-prodwisediscount) as mfromtot from transferout left join party on transferout.pcode=party.pcode" _
                        & " where party.pcode=3 and invdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and postinginaccount = true "
                    sqlTmp18 = "select sum(credit.gross) as mfromtot from credit left join party on credit.pcode=party.pcode" _
                        & " where (party.accounttype=1 or party.accounttype=2) and creditdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and credit.pcode = " & Trim(Str(pcode)) & " and postinginaccount = true"
                    ' The ten credit-side sums are added and then negated, so adding the result to
                    ' totcal gives debits minus credits. For example, 1500 debit and 400 credit
                    ' give 1500 + (−400) = 1100.
                    sqlv = "select sum(mfromtot)*-1 as gross from ( " & sqltmp9 & " union all " & SqlTmp10 & " union all " & SqlTmp11 & " union all " _
                    & SqlTmp12 & " union all " & sqlTmp13 & " union all " & sqlTmp14 & " union all " _
                    & sqlTmp15 & " union all " & sqlTmp16 & " union all " & sqlTmp17 & " union all " & sqlTmp18 & ")"
                    'store function to a local variable

                    rsv = New ADODB.Recordset
                    rsv.Open(sqlv, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not rsv.EOF Then
                        If Not IsDBNull(rsv("gross").Value) Then
                            totcal = totcal + rsv("gross").Value
                        Else
                            totcal = totcal + 0
                        End If
                    Else
                        totcal = 0
                    End If

                    'end of Function code
                    rsft = New ADODB.Recordset

                    ' toofrom is set from the debit amounts, less discount, recorded against party
                    ' code 6 within the window.
                    sqlf = "select sum(debit.amount-debit.lessdiscount) as puractot from debit left join party on debit.pcode=party.pcode" _
                        & " where party.pcode=6 and creditdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# and postinginaccount = true "
                    rsft.Open(sqlf, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsft("puractot").Value) Then
                        toofrom = Format(rsft("puractot").Value, "#########0.00")
                    End If

                    ' A fresh recordset is created so that the second aggregate query opens on an
                    ' object that is not already open.
                    rsft = Nothing
                    rsft = New ADODB.Recordset
                    ' When the purchase other-adjustment sum is not Null, it replaces toofrom and
                    ' is always stored as a positive number.
                    sqlf = "select sum(purchase.otheradj) as puractot from purchase left join party on purchase.pcode=party.pcode" _
                        & " where party.pcode=6 and sdate between #" & Mid(CStr(ntos), 4, 2) & "-" & Mid(CStr(ntos), 1, 2) & "-" & Mid(CStr(ntos), 7, 4) _
                        & "# and #" & Mid(CStr(mtos), 4, 2) & "-" & Mid(CStr(mtos), 1, 2) & "-" & Mid(CStr(mtos), 7, 4) _
                        & "# "
                    rsft.Open(sqlf, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)

                    If Not IsDBNull(rsft("puractot").Value) Then
                        ' A negative sum is flipped, so both −200 and 200 become "200.00".
                        If rsft("puractot").Value > 0 Then
                            toofrom = Format(rsft("puractot").Value, "#########0.00")
                        Else
                            toofrom = Format(rsft("puractot").Value * -1, "#########0.00")
                        End If
                    End If

                    ' The party's balance at the report start is postings plus stored opening
                    ' minus toofrom. With totcal 1100, cdbfromtot 5000 and toofrom 200, this gives
                    ' 5900, which is added to the combined opening.
                    cdbtot = Val(totcal) + Val(cdbfromtot) - Val(toofrom)
                    h_OpBal = h_OpBal + cdbtot
                End If
            End If

            rslc.MoveNext()
        End While

        'end of list 1

        sql = ""
        ' The form is shown before it is filled, and the grid is made visible.
        myform.Show()
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        ' From here to the grid setup, errors are raised again, so a failing detail or exclusion
        ' query stops the method.
        On Error GoTo 0
        rsa = New ADODB.Recordset
        ' Lists the money numbers of adjustvalue rows that point at transferout invoices not
        ' posted to accounts. The union adds a 0 row, so the list is never empty.
        sql = "SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN transferout ON transferout.invno=adjustvalue.tono WHERE transferout.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFEROUT'"
        rsa.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)

        If rsa.RecordCount > 0 Then
            rsa.MoveFirst()

        End If

        ' cno starts as "'0'", so each row is appended after a comma with embedded quotes doubled.
        ' Rows 0 and 12 give "'0','0','12'".
        cno = "'0'"
        While Not rsa.EOF

            If cno = "" Then
                cno = "'" & Replace(rsa("FROMNO").Value & "", "'", "''") & "'"
            Else
                cno = cno & ",'" & Replace(rsa("FROMNO").Value & "", "'", "''") & "'"
            End If

            rsa.MoveNext()

        End While
        ' Closed so that the same recordset object can be reopened for the transferin exclusion
        ' list.
        rsa.Close()

        ' Same as the transferout list, but for unposted transferin invoices. The result goes into
        ' mport, which filters voucher details.
        sql = " SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN TRANSFERIN ON TRANSFERIN.invno=adjustvalue.tono WHERE TRANSFERIN.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFERIN'"
        rsa.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
        If rsa.RecordCount > 0 Then
            rsa.MoveFirst()

        End If

        mport = "'0'"
        While Not rsa.EOF

            If mport = "" Then
                mport = "'" & Replace(rsa("FROMNO").Value & "", "'", "''") & "'"
            Else
                mport = mport & ",'" & Replace(rsa("FROMNO").Value & "", "'", "''") & "'"
            End If

            rsa.MoveNext()

        End While
        rsa.Close()
        sql = ""
        ' Money details for the selected parties within the report dates, leaving out the numbers
        ' in cno. All detail sets are ordered by date first, which the day loop depends on.
        sql = "select moneydetail.* from moneydetail where pcode  IN(" & ypcode & ") and (mdate between # " & q_Dt1 & "# and # " & q_Dt2 & " #) AND MNO NOT IN(" & cno & ") order by [mdate],[pcode],val(mno)"
        sql = "select moneydetail.* from moneydetail where pcode  IN(" & ypcode & ") and (mdate between # " & q_Dt1 & "# and # " & q_Dt2 & " #) AND MNO NOT IN(" & cno & ") order by [mdate],[pcode],val(mno)"
        rsm.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenDynamic)

        ' Voucher details leave out the numbers collected from unposted transferin adjustments.
        sql = "select voucherdetail.* from voucherdetail where pcode  IN(" & ypcode & ") and (mdate between # " & q_Dt1 & "# and # " & q_Dt2 & " #)AND MNO NOT IN(" & mport & ") order by [mdate],[pcode],val(mno)"
        rsf = Nothing
        rsf = New ADODB.Recordset
        rsf.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenDynamic)

        sql = "select journaldetail.* from journaldetail where pcode  IN(" & ypcode & ") and (mdate between # " & q_Dt1 & "# and # " & q_Dt2 & " #) order by [mdate],[pcode],val(mno)"

        rsjd = Nothing
        rsjd = New ADODB.Recordset
        rsjd.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenDynamic)


        ' Footer details are opened and positioned like the others, but the day loop below walks
        ' only four sources and does not read this recordset.
        sql = "select footerdetail.* from footerdetail where pcode  IN(" & ypcode & ") and (mdate between # " & q_Dt1 & "# and # " & q_Dt2 & " #) order by [mdate],[pcode],val(mno)"

        rsff.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenDynamic)

        ' Only mjournal details with postinginaccount set are included, and they are ordered by
        ' mno as stored, not by its numeric value.
        sql = "select mjournaldetail.* from mjournaldetail where pcode  IN(" & ypcode & ") and postinginaccount = true and (mdate between # " & q_Dt1 & "# and # " & q_Dt2 & " #) order by [mdate],[pcode],(mno)"
        sql = "select mjournaldetail.* from mjournaldetail where pcode  IN(" & ypcode & ") and postinginaccount = true and (mdate between # " & q_Dt1 & "# and # " & q_Dt2 & " #) order by [mdate],[pcode],(mno)"

        rsmj.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenDynamic)
        On Error Resume Next

        ' Sets up nine columns, with row 0 as the fixed heading and row 1 for the opening balance.
        ' Extra rows are added as entries are written.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(9)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.Fixedrows = 1
        If rsm.RecordCount > 0 Then
            rsm.MoveFirst()
        End If

        If rsf.RecordCount > 0 Then
            rsf.MoveFirst()
        End If
        If rsjd.RecordCount > 0 Then
            rsjd.MoveFirst()
        End If
        If rsff.RecordCount > 0 Then
            rsff.MoveFirst()
        End If
        If rsmj.RecordCount > 0 Then
            rsmj.MoveFirst()
        End If

        myform.Text = "Cash Book"
        ' When cdt1 equals h_cdt1, the heading shows the period starting one day after cdt1.
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Cash Book From " & cdt1.AddDays(1) & " To " & cdt2
        Else
            myform.Label3.Text = "Cash Book From " & cdt1 & " To " & cdt2
        End If
        acctp(1) = "Date"
        acctp(2) = "Particulars"
        acctp(3) = "No."
        acctp(4) = "Narration"
        acctp(5) = "Debit Amt. "
        acctp(6) = "Credit Amt."
        acctp(7) = "Balance "
        acctp(8) = "Address"
        acctp(9) = "City "

        ' Headings acctp(1) to acctp(9) go into columns 0 to 8. Every column starts at width 1500,
        ' and a few are widened afterwards.
        For i = 0 To 8
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, acctp(i + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColWidth(6, 2000)
        ' Alignment 1 is left-centre and 7 is right-centre, so the debit, credit and balance
        ' columns (4 to 6) line up on the right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)

        myform.MSHFlexGrid1.set_ColWidth(7, 3000)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        c = 1
        i = 0
        grandcr = 0
        granddr = 0
        c3 = 0

        ' c is the next grid row to write. Row 1 holds the opening balance, so entries start at
        ' row 2.
        c = 2
        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Op. Bal.")
        ' A non-negative balance is shown as Dr and a negative one as Cr with the sign removed.
        ' For example, −250 shows as "250.00 Cr".
        If h_OpBal >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 6, Format(h_OpBal, "########0.00") & " Dr")
        ElseIf h_OpBal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(1, 6, Format((h_OpBal * -1), "########0.00") & " Cr")
        End If
        c = 2
        ' Rows is kept one ahead of c, so the row about to be written always exists.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' Runs once for each day from cdt1 to cdt2 inclusive. cdt1 itself is advanced at the end
        ' of each pass.
        Do While Not (cdt1 > cdt2)
            If letterformat = 0 Then
                ' On the first day V becomes 1 and the progress display is opened. On later days,
                ' if pmsProcessStatus returns True, the method exits straight away, so the totals
                ' row and the user log are skipped.
                V = V + 1
                m = V
                rvda = "Cash Book New From  " & cdt1 & " To " & cdt2

                If Val(m) = 1 Then
                    fpresult = pmsSetProcess("Please Wait !!! Preparing Report.....", rvda)
                Else
                    If (pmsProcessStatus(fpresult, rvda)) Then
                        Exit Sub
                    End If
                End If
                If pmsProcessStatus(fpresult, "") Then
                    Exit Sub
                End If
            End If
            daydr = 0
            daycr = 0
            nms = " "
            Mst = " "
            ' Walks four sources in turn. Mst is the prefix shown in the No. column, nms is the
            ' detail table searched for the other side of an entry, and ncm is the header table
            ' that holds the narration.
            For si = 1 To 4
                ' rsac ends up pointing at the shared detail recordset, so MoveNext advances that
                ' recordset's own cursor. Each day therefore resumes where the previous day
                ' stopped.
                rsac = Nothing
                rsac = New ADODB.Recordset
                If si = 1 Then
                    rsac = rsm
                    Mst = "MRT-"
                    nms = "moneydetail"
                    ncm = "[money]"
                ElseIf si = 2 Then
                    rsac = rsf
                    Mst = "VHR-"
                    nms = "voucherdetail"
                    ncm = "voucher"
                ElseIf si = 3 Then
                    rsac = rsjd
                    Mst = "JRL-"
                    nms = "journaldetail"
                    ncm = "journal"
                ElseIf si = 4 Then
                    If rsac.State = 1 Then rsac.Close()
                    rsac = rsmj
                    Mst = ""
                    nms = "mjournaldetail"
                    ncm = "mjournal"
                End If
                If rsac.EOF = True Then
                Else
                    ' Takes every remaining row dated on or before the current day. Because rows
                    ' are date-ordered, a row dated 05/04 is taken on the 05/04 pass and a 06/04
                    ' row waits for the next day. The date column always shows the loop day.
                    While rsac("mdate").Value <= cdt1
                        myform.MSHFlexGrid1.set_TextMatrix(c, 0, Format(cdt1, "dd/MM/yyyy"))
                        m = rsm.AbsolutePosition

                        drt = myform.MSHFlexGrid1.get_TextMatrix(c, 0)

                        ' acctype is compared in upper case. Rows with any other value add nothing
                        ' to the totals but are still moved past.
                        Select Case UCase(rsac("acctype").Value)
                            Case "CR"
                                If rsfe.State = 1 Then rsfe.Close()
                                ' For a credit line, the first DR line with the same mno in the
                                ' same table (by autoinc) names the other party shown on the grid
                                ' row.
                                sql = "select " & nms & ".pcode from " & nms & " where mno ='" & Replace(LTrim(rsac("mno").Value), "'", "''") & "' and UCASE(acctype) = 'DR' order by autoinc"
                                rsfe.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)

                                ' grandcr holds the grand credit total, daycr the credit total for the
                                ' day, and the running balance falls by the amount.
                                grandcr = grandcr + rsac("cramount").Value
                                daycr = daycr + rsac("cramount").Value
                                h_OpBal = h_OpBal - rsac("cramount").Value
                                ' Detail rows are written only when credit detail is requested.
                                ' The totals and the balance above are updated either way.
                                If Ca_CrDetail = True Then
                                    myform.MSHFlexGrid1.set_TextMatrix(c, 2, Mst & (LTrim(rsac("mno").Value)))
                                    ' The narration comes from the header table of the same entry
                                    ' number. Quotes are doubled so the number can sit inside the
                                    ' SQL literal.
                                    sql = "select narration from " & ncm & " where mno ='" & Replace(rsac("mno").Value & "", "'", "''") & "'"
                                    rsnar.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
                                    If rsnar.RecordCount > 0 Then
                                        If Not IsDBNull(rsnar("narration").Value) Then _
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 3, rsnar("narration").Value)

                                    End If
                                    rsnar.Close()
                                    ' Uses the first counterpart row's pcode to pick the name,
                                    ' address and city from the cached party list.
                                    rscon.Filter = "pcode=" & rsfe("pcode").Value
                                    If rscon.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 1, rscon("pname").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 7, rscon("address1").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 8, rscon("city").Value)
                                    End If
                                    ' The debit column is blanked and the amount goes in the
                                    ' credit column, followed by the running balance after this
                                    ' entry.
                                    myform.MSHFlexGrid1.set_TextMatrix(c, 4, " ")
                                    myform.MSHFlexGrid1.set_TextMatrix(c, 5, Format(rsac("cramount").Value, "########0.00"))
                                    If h_OpBal >= 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format(h_OpBal, "########0.00") & " Dr.")
                                    ElseIf h_OpBal < 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format((h_OpBal * -1), "########0.00") & " Cr.")
                                    End If
                                    c = c + 1
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                            Case "DR"
                                If rsfe.State = 1 Then rsfe.Close()
                                ' For a debit line, the first CR line of the same entry names the
                                ' other party.
                                sql = "select " & nms & ".pcode from " & nms & " where mno ='" & Replace(LTrim(rsac("mno").Value), "'", "''") & "' and UCASE(acctype) = 'CR' order by autoinc"
                                rsfe.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
                                ' granddr holds the grand debit total, daydr the debit total for the
                                ' day, and the running balance rises by the amount.
                                granddr = granddr + rsac("dramount").Value
                                daydr = daydr + rsac("dramount").Value
                                h_OpBal = h_OpBal + rsac("dramount").Value
                                ' Detail rows for debits are written only when DrDetail is True.
                                If DrDetail = True Then
                                    myform.MSHFlexGrid1.set_TextMatrix(c, 2, Mst & (LTrim(rsac("mno").Value)))
                                    sql = "select narration from " & ncm & " where mno ='" & Replace(rsac("mno").Value & "", "'", "''") & "'"
                                    rsnar.Open(sql, cn_jd, ADODB.CursorTypeEnum.adOpenStatic)
                                    If rsnar.RecordCount > 0 Then
                                        If Not IsDBNull(rsnar("narration").Value) Then _
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 3, rsnar("narration").Value)

                                    End If
                                    rsnar.Close()
                                    rscon.Filter = "pcode=" & rsfe("pcode").Value
                                    If rscon.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 1, rscon("pname").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 7, rscon("address1").Value)
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 8, rscon("city").Value)
                                    End If
                                    ' The credit column is blanked and the debit amount goes in
                                    ' column 4.
                                    myform.MSHFlexGrid1.set_TextMatrix(c, 5, " ")
                                    myform.MSHFlexGrid1.set_TextMatrix(c, 4, Format(rsac("dramount").Value, "########0.00"))
                                    If h_OpBal >= 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format(h_OpBal, "########0.00") & " Dr.")
                                    ElseIf h_OpBal < 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format((h_OpBal * -1), "########0.00") & " Cr.")
                                    End If
                                    c = c + 1
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                        End Select
                        ' The loop exits as soon as EOF is reached, so mdate is never read past
                        ' the last row.
                        rsac.MoveNext()
                        If rsac.EOF = True Then Exit While
                    End While
                End If
            Next


            ' With credit detail off, one row per day shows the day's credit total. It is written
            ' before the debit total row, and both show the balance after all of that day's
            ' entries.
            If Ca_CrDetail = False And daycr > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(c, 0, Format(cdt1, "dd/MM/yyyy"))
                myform.MSHFlexGrid1.set_TextMatrix(c, 1, "Day Total ")
                myform.MSHFlexGrid1.set_TextMatrix(c, 5, Format(daycr, "########0.00"))
                If h_OpBal >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format(h_OpBal, "########0.00") & " Dr.")
                ElseIf h_OpBal < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format((h_OpBal * -1), "########0.00") & " Cr.")
                End If
                c = c + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            ' Likewise, with debit detail off, the day's debit total gets its own row, but only
            ' when it is above zero.
            If DrDetail = False And daydr > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(c, 0, Format(cdt1, "dd/MM/yyyy"))
                myform.MSHFlexGrid1.set_TextMatrix(c, 1, "Day Total ")
                myform.MSHFlexGrid1.set_TextMatrix(c, 4, Format(daydr, "########0.00"))
                If h_OpBal >= 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format(h_OpBal, "########0.00") & " Dr.")
                ElseIf h_OpBal < 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format((h_OpBal * -1), "########0.00") & " Cr.")
                End If
                c = c + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            ' Moving to the next day lets the source loops take the next date's rows from where
            ' each cursor stopped.
            cdt1 = cdt1.AddDays(1)
        Loop
        ' Leaves one empty row between the last entry and the totals row.
        c = c + 1

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The totals row shows grand debits and grand credits for the whole range next to the
        ' final running balance.
        myform.MSHFlexGrid1.set_TextMatrix(c, 1, "Total :")
        ' Closing balance = opening + total debits (granddr) - total credits (grandcr).
        myform.MSHFlexGrid1.set_TextMatrix(c, 4, Format(granddr, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(c, 5, Format(grandcr, "########0.00"))
        If h_OpBal >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format(h_OpBal, "########0.00") & " Dr.")
        ElseIf h_OpBal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(c, 6, Format((h_OpBal * -1), "########0.00") & " Cr.")
        End If
        ' Closes the progress display opened on the first day and logs the form title with at most
        ' 200 characters of the heading.
        pmsCloseProcess(fpresult)
        WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")
        If cn_jd.State = 1 Then cn_jd.Close()
        'Code  Originally Create in  CashBookNew  - end
    End Sub

    ''' <summary>
    ''' Parses the text first with the invariant culture and, if that fails, with the current
    ''' culture, which raises an error for text that is not a date. The slashes are escaped so they
    ''' stay literal, and "2018-04-10" returns "04/10/2018".
    ''' </summary>
    Private Shared Function ToAccessDateLiteral(ByVal value As String) As String
        Dim d As Date
        If Not Date.TryParse(Trim(value), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
            d = Date.Parse(Trim(value))
        End If
        Return d.ToString("MM\/dd\/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
