' Works out one party's balance for a date range by querying the database through ADODB and adding
' signed totals into a single Double. The party's accounttype picks a branch. Type 12 adds
' purchase and transfer-in line totals and subtracts debit totals. Type 13 subtracts sale,
' wholesale and transfer-out totals and adds credit totals. In both branches only lines whose tax
' name belongs to a tax plan posting to this party are counted. Header recordsets opened in the
' first branch block are later used only to check whether any documents exist, so that block must
' run before the totalling block. Finally, moneydetail, voucherdetail and journaldetail lines for
' the party add their DR amounts and subtract their CR amounts.
Imports ADODB
Imports ADODB.ObjectStateEnum
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports System.Math
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' PC is the party code, matched against pcode and taxplanaccount. cdtt and cdtt2 bound an
    ''' inclusive range, because every query uses SQL between. Each date is cut into pieces with Mid
    ''' at fixed character positions, so its default text form must have day at positions 1-2, month
    ''' at 4-5 and a four-digit year at 7-10.
    ''' </summary>
    Public Function MR_ReturnSalePurchaseBalance_17122019_ORIGINAL(ByVal constring As String, ByRef PC As Integer, ByRef cdtt As Date, ByRef cdtt2 As Date)
        ' Runtime errors are not raised to the caller. A failing statement, such as a query that
        ' cannot run, is skipped and execution carries on with the next one, so salebal keeps
        ' whatever it had reached, starting from zero.
        On Error Resume Next
        Dim Cons As ADODB.Connection
        Dim x As clsPmsErrorLog
        x = New clsPmsErrorLog
        Cons = New ADODB.Connection
        ' This one connection is shared by every recordset opened below and is closed only at the
        ' very end.
        Cons.Open(constring)
        Dim rs As ADODB.Recordset
        rs = New ADODB.Recordset
        Dim i As Integer
        Dim mmno, Rmno, tbn As String
        Dim j As Integer
        Dim RsDescOfMryHead As ADODB.Recordset
        RsDescOfMryHead = New ADODB.Recordset
        Dim RsMryDtl As ADODB.Recordset
        RsMryDtl = New ADODB.Recordset
        Dim RsJryDtl As ADODB.Recordset
        RsJryDtl = New ADODB.Recordset
        Dim RsFtrDtl As ADODB.Recordset
        RsFtrDtl = New ADODB.Recordset
        Dim RsMJryDtl As ADODB.Recordset
        RsMJryDtl = New ADODB.Recordset
        Dim RsSalePurchase As ADODB.Recordset
        Dim RsSalePurchaseDetail As ADODB.Recordset
        Dim acc, ActCaption, UrdTitle As String
        Dim tmDate As Date
        Dim Docclose, Doc As String
        Dim rsSplit, rsSplitActDtl, rssplact As ADODB.Recordset
        Dim Ptyp, PYNm, tLiab1, TAmtt, TLiab2, tgstper1, tgst1, tgstper2, tgst2, tact, actOpval, cpval As Double
        Dim uno, Retval
        Dim partycode, pop As Object
        Dim rsopis As ADODB.Recordset
        rsopis = New ADODB.Recordset
        Dim DocNo, bankName, nameOfParty, SqlToExecute As String
        Dim lcptyp, lcpcode As String
        Dim iObject As Boolean
        Dim sno, salep As Double
        Dim CmDiscount As Double = 0
        Dim chk As Double = 0
        Dim chkyn As Object
        Dim rst2 As ADODB.Recordset
        rst2 = New ADODB.Recordset
        Dim tb As Integer
        Dim rsPymtAdvDtl As ADODB.Recordset
        Dim rsFoodFeeAdvDtl As ADODB.Recordset
        Dim rsOtherAdvDtl As ADODB.Recordset
        Dim rsAddnKit As ADODB.Recordset
        Dim KitAddnAmt As Double
        Dim rsTaxDtl As ADODB.Recordset
        Dim rsTaxDtl2 As ADODB.Recordset
        Dim rsCrdrTotalDtl As ADODB.Recordset
        Dim TDrAmtt, TCrAmtt, NetOS As Double
        Dim tnet As Boolean
        Dim rSSale As ADODB.Recordset
        Dim rSTsale As ADODB.Recordset
        Dim rSPur As ADODB.Recordset
        rSPur = New ADODB.Recordset
        Dim rSTpur As ADODB.Recordset
        Dim rsDebit As ADODB.Recordset
        rsDebit = New ADODB.Recordset
        Dim rsDebit2 As ADODB.Recordset
        rsDebit2 = New ADODB.Recordset
        Dim rsCredit As ADODB.Recordset
        Dim rsCredit2 As ADODB.Recordset
        Dim TSale As String
        Dim TSale2 As String
        Dim lcRp As String
        Dim vno As String
        Dim rsTransferTax As ADODB.Recordset
        rsTransferTax = New ADODB.Recordset
        Dim rsSaleBalance As ADODB.Recordset
        rsSaleBalance = New ADODB.Recordset
        Dim blnOpCls As Boolean
        Dim rsPartyacctype As ADODB.Recordset
        Dim acctype As Object
        Dim rp, tdate As Date
        Dim rssalem As ADODB.Recordset
        rssalem = New ADODB.Recordset
        Dim rspurm As ADODB.Recordset
        rspurm = New ADODB.Recordset
        Dim rsdebitmST, rscreditmST As ADODB.Recordset
        Dim rsTRin As ADODB.Recordset
        rsTRin = New ADODB.Recordset
        Dim rsTRout As ADODB.Recordset
        Dim tend As Date
        Dim SumAmount, DiscRednAmt, ExciseAmt, saletaxamt, servtaxamt, surchargeamount5, surchargeamount2, surchargeamount1, cessamount, Totalamount, cstamount, VatAmount, KotAmount As Double
        Dim rs5 As ADODB.Recordset
        rs5 = New ADODB.Recordset

        If RsDescOfMryHead.State = adStateOpen Then
            RsDescOfMryHead.Close()
        End If
        If rsopis.State = adStateOpen Then
            rsopis.Close()
        End If
        SqlToExecute = "select * from parameter"

        RsDescOfMryHead = Nothing
        RsDescOfMryHead = New ADODB.Recordset
        RsDescOfMryHead.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
        ' Looks up the party row by its code. Its accounttype decides which document tables are
        ' totalled.
        SqlToExecute = "select * from party where pcode=" & PC
        rsopis = Nothing
        rsopis = New ADODB.Recordset
        rsopis.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
        ' Static cursors report a real RecordCount, so these counts can be trusted as emptiness
        ' tests here and below.
        If rsopis.RecordCount > 0 Then
            bankName = rsopis.Fields("pname").Value
            acctype = rsopis.Fields("accounttype").Value
        Else
            ' With no matching party the function leaves before any totalling, so it returns
            ' Nothing rather than zero.
            Exit Function
        End If

        ' Only account types 12 and 13 open document recordsets. Any other type skips both
        ' branches, and its balance then comes only from the moneydetail, voucherdetail and
        ' journaldetail lines.
        If acctype = 13 Then
            'Sale party balance
            If rssalem.State = adStateOpen Then
                rssalem.Close()
            End If

            rssalem = Nothing
            rssalem = New ADODB.Recordset
            ' The Mid pieces turn day/month/year text into month-day-year inside # delimiters. For
            ' example, 05/03/2019 becomes #03-05-2019#, which is 5 March. The same pattern builds
            ' every date literal below.
            rssalem.Open("select sale.* from  sale where invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# order by [invdate],autoinc", Cons, adOpenStatic, adLockUnspecified)
            ' MoveFirst is guarded because an empty recordset has no row to move to. These header
            ' recordsets are later checked only for State and RecordCount, not walked.
            If rssalem.RecordCount > 0 Then
                rssalem.MoveFirst()
            End If
            If rspurm.State = adStateOpen Then
                rspurm.Close()
            End If
            rspurm = Nothing
            rspurm = New ADODB.Recordset
            rspurm.Open("select wholesale.* from  wholesale where invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# order by [invdate],[invno]", Cons, adOpenStatic, adLockUnspecified)
            If rspurm.RecordCount > 0 Then
                rspurm.MoveFirst()
            End If
            If rsTransferTax.State = adStateOpen Then
                rsTransferTax.Close()
            End If
            rsTransferTax = Nothing
            rsTransferTax = New ADODB.Recordset
            ' Only transfer-out rows flagged postinginaccount are taken. Val(invno) sorts
            ' numerically, so invoice 10 comes after 9 rather than after 1.
            rsTransferTax.Open("select transferout.* from  transferout where invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true Order by [invdate],val(invno)", Cons, adOpenStatic, adLockUnspecified)
            If rsTransferTax.RecordCount > 0 Then
                rsTransferTax.MoveFirst()
            End If
            If rsDebit2.State = adStateOpen Then
                rsDebit2.Close()
            End If
            rsDebit2 = Nothing
            rsDebit2 = New ADODB.Recordset
            ' This sale-side branch opens the credit table, whose line totals are later added. The
            ' purchase branch opens the debit table instead, and those totals are subtracted.
            rsDebit2.Open("select credit.* from  credit where creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", Cons, adOpenStatic, adLockUnspecified)
            If rsDebit2.RecordCount > 0 Then
                rsDebit2.MoveFirst()
            End If
        ElseIf acctype = 12 Then
            'Purchase
            If rSPur.State = adStateOpen Then
                rSPur.Close()
            End If
            rSPur = Nothing
            rSPur = New ADODB.Recordset
            ' Purchase headers are filtered by date only, while the transfer-in and debit headers
            ' below also require postinginaccount = true.
            rSPur.Open("select purchase.* from  purchase where sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# order by [sdate]", Cons, adOpenStatic, adLockUnspecified)
            If rSPur.RecordCount > 0 Then
                rSPur.MoveFirst()
            End If
            ''transferin
            If rsTRin.State = adStateOpen Then
                rsTRin.Close()
            End If
            rsTRin = Nothing
            rsTRin = New ADODB.Recordset
            rsTRin.Open("select transferin.* from  transferin where sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true order by [sdate],val(sno)", Cons, adOpenStatic, adLockUnspecified)
            If rsTRin.RecordCount > 0 Then
                rsTRin.MoveFirst()
            End If
            If rsDebit.State = adStateOpen Then
                rsDebit.Close()
            End If
            rsDebit = Nothing
            rsDebit = New ADODB.Recordset
            rsDebit.Open("select debit.* from  debit where creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true order by [creditdate],val(creditno)", Cons, adOpenStatic, adLockUnspecified)
            If rsDebit.RecordCount > 0 Then
                rsDebit.MoveFirst()
            End If
        End If
        '1 created recordset of moneydetail and selecting the record
        SqlToExecute = "select moneydetail.* from  moneydetail where mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and pcode = " & LTrim(Str(PC)) & " order by [mdate],val(mno)"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        '2.
        SqlToExecute = "select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "#) order by [mdate],val(mno)"
        RsMryDtl = Nothing
        RsMryDtl = New ADODB.Recordset
        RsMryDtl.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
        If RsMryDtl.RecordCount > 0 Then
            RsMryDtl.MoveFirst()
        End If
        '3
        SqlToExecute = "select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "#) order by [mdate],val(mno)"
        RsJryDtl = Nothing
        RsJryDtl = New ADODB.Recordset
        RsJryDtl.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
        If RsJryDtl.RecordCount > 0 Then
            RsJryDtl.MoveFirst()
        End If
        '4
        RsFtrDtl = Nothing
        RsFtrDtl = New ADODB.Recordset
        ' Unlike the voucher and journal queries, this one tests the date and pcode on
        ' footerdetail itself, with no header table involved.
        RsFtrDtl.Open("select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Str(PC)) & " and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "#) order by [mdate],val(mno)", Cons, adOpenStatic, adLockUnspecified)
        If RsFtrDtl.RecordCount > 0 Then
            RsFtrDtl.MoveFirst()
        End If
        '5
        RsMJryDtl = Nothing
        RsMJryDtl = New ADODB.Recordset

        RsMJryDtl.Open("select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Str(PC)) & ") and  mdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "#) order by [mdate],val(mno)", Cons, adOpenStatic, adLockUnspecified)
        If RsMJryDtl.RecordCount > 0 Then
            RsMJryDtl.MoveFirst()
        End If


        tmDate = cdtt
        tb = 0
        Dim salebal As Double
        ' This second accounttype test relies on the recordsets opened in the first one. For a
        ' type that did not open them, their State is closed and every query builder below is
        ' skipped.
        If acctype = 12 Then
            'Calculate from party Purchase
            Dim x1, x2 As Object
            x1 = "" : x2 = ""
            ' x1 and x2 start as empty strings, so an empty string marks a query that is not
            ' needed. Each is built only when its header recordset found documents in range.
            If rSPur.State = adStateOpen Then
                If rSPur.RecordCount > 0 Then
                    ' Sums total + excisecstamt + kotamount - discountamount over purchase lines
                    ' whose taxper is a tax name of a plan posting to PC. For example, 1000 + 50 +
                    ' 0 - 20 gives 1030. Header rows with no lines get nulls from the left join,
                    ' and SUM ignores those.
                    x1 = "select sum(purchasedetail.total+purchasedetail.excisecstamt+purchasedetail.kotamount-purchasedetail.discountamount) as TSale from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join product on purchasedetail.pno1=product.pno1  where purchase.sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                End If
            End If
            If rsTRin.State = adStateOpen Then
                If rsTRin.RecordCount > 0 Then
                    ' Built only when posted transfer-in headers exist in range. It carries the
                    ' same postinginaccount and taxper filters into the total.
                    x2 = "select sum(purchasedetail.total+purchasedetail.excisecstamt+purchasedetail.kotamount-purchasedetail.discountamount) as TSale from (transferin left join transferindetail on transferin.sno=transferindetail.sno) left join product on transferindetail.pno1=product.pno1 where Transferin.sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                End If
            End If
            If rsSaleBalance.State = adStateOpen Then
                rsSaleBalance.Close()
            End If
            rsSaleBalance = Nothing
            rsSaleBalance = New ADODB.Recordset
            If x1 <> "" And x2 <> "" Then
                ' Each part returns one TSale row, and the outer SUM adds them. UNION ALL matters
                ' here: with totals of 500 and 500, plain UNION would keep only one row and give
                ' 500 instead of 1000.
                SqlToExecute = "select sum(TSale) as TSale2 from (" & x1 & ControlChars.Cr & " UNION ALL " & ControlChars.Cr & x2 & ") "
                rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                ' SUM over no matching lines yields Null. The IsDBNull check then leaves salebal
                ' unchanged rather than adding anything.
                If Not IsDBNull(rsSaleBalance.Fields("tsale2").Value) Then
                    ' Format rounds the total to two decimals and CDbl reads it back in the same
                    ' culture, so 1234.567 becomes "1234.57" and then 1234.57.
                    salebal = salebal + CDbl(Format(rsSaleBalance.Fields("tsale2").Value, "#########0.00"))
                End If
            Else
                ' With only one query needed it runs unwrapped, so its column is read as tsale,
                ' not tsale2.
                If x1 <> "" Then
                    SqlToExecute = x1
                    rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                    If Not IsDBNull(rsSaleBalance.Fields("tsale").Value) Then
                        salebal = salebal + CDbl(Format(rsSaleBalance.Fields("tsale").Value, "#########0.00"))
                    End If
                ElseIf x2 <> "" Then
                    SqlToExecute = x2
                    rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                    If Not IsDBNull(rsSaleBalance.Fields("tsale").Value) Then
                        salebal = salebal + CDbl(Format(rsSaleBalance.Fields("tsale").Value, "#########0.00"))
                    End If
                End If
            End If
            ' Closing here makes the matching State-guarded closes at the end pass over these
            ' recordsets.
            If rSPur.State = adStateOpen Then
                rSPur.Close()
            End If
            If rsTRin.State = adStateOpen Then
                rsTRin.Close()
            End If
            If rsSaleBalance.State = adStateOpen Then
                rsSaleBalance.Close()
            End If

            rsSaleBalance = Nothing
            rsSaleBalance = New ADODB.Recordset

            ''Credit
            If rsDebit.State = adStateOpen Then
                If rsDebit.RecordCount > 0 Then
                    ' Debit lines count amount minus discount and are matched on taxtype rather
                    ' than taxper. The result is subtracted, so a purchase total of 1030 with
                    ' debits of 200 leaves 830.
                    SqlToExecute = "Select sum(debitdetail.amount-debitdetail.discount) as TSale from (debit left join debitdetail on debit.creditno=debitdetail.creditno) LEFT join product on debitdetail.pno1=product.pno1 where debit.creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true and taxtype in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                    rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                    If Not IsDBNull(rsSaleBalance.Fields("tsale").Value) Then
                        salebal = salebal - CDbl(Format(rsSaleBalance.Fields("tsale").Value, "#########0.00"))
                    End If
                End If
            End If
            If rsDebit.State = adStateOpen Then
                rsDebit.Close()
            End If
            If rsSaleBalance.State = adStateOpen Then
                rsSaleBalance.Close()
            End If
        ElseIf acctype = 13 Then
            'Calculate from party Sale
            Dim x1, x2, x3, x4 As Object
            ' x1 holds the sale query, x2 the wholesale query and x4 the transfer-out query. x3
            ' becomes x1, x2 or their union, so the merging below only has to handle two slots.
            x3 = "" : x1 = "" : x2 = "" : x4 = ""
            If rssalem.State = adStateOpen Then
                If rssalem.RecordCount > 0 Then
                    ' Sale lines count amount minus discount, limited to taxper names from tax
                    ' plans posting to PC.
                    x1 = "Select sum(Saledetail.amount - Saledetail.discount) as TSale from sale left join Saledetail on sale.invno=saledetail.invno  where sale.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount =" & LTrim(Str(PC)) & ")"
                End If
            End If
            If rspurm.State = adStateOpen Then
                If rspurm.RecordCount > 0 Then
                    x2 = "Select sum(wholesaledetail.amount - wholesaledetail.discount) as TSale from wholesale left join wholesaledetail on wholesale.invno=wholesaledetail.invno  where wholesale.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount =" & LTrim(Str(PC)) & ")"
                End If
            End If
            If rsTransferTax.State = adStateOpen Then
                If rsTransferTax.RecordCount > 0 Then
                    x4 = "Select sum(transferoutdetail.amount - transferoutdetail.discount) as TSale from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true and taxper in (select distinct taxplan.taxname from  taxplan where taxplanaccount =" & LTrim(Str(PC)) & ")"
                End If
            End If
            If rsSaleBalance.State = adStateOpen Then
                rsSaleBalance.Close()
            End If
            rsSaleBalance = Nothing
            rsSaleBalance = New ADODB.Recordset
            ' Sale and wholesale are merged first. At most three single-row totals then meet in
            ' one outer SUM.
            If x1 <> "" And x2 <> "" Then
                x3 = x1 & ControlChars.Cr & " UNION ALL " & ControlChars.Cr & x2
            ElseIf x1 <> "" Then
                x3 = x1
            ElseIf x2 <> "" Then
                x3 = x2
            End If
            If x3 <> "" And x4 <> "" Then
                ' When x3 is already a union, this nests it inside a second UNION ALL. For
                ' example, sale 700, wholesale 300 and transfer-out 100 give 1100 in TSale2.
                SqlToExecute = "select sum(TSale) as TSale2 from (" & x3 & ControlChars.Cr & " UNION ALL " & ControlChars.Cr & x4 & ")"
                rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                If Not IsDBNull(rsSaleBalance.Fields("tsale2").Value) Then
                    ' Sale-side totals are subtracted, while credit totals further down are added.
                    ' The 1100 example therefore moves salebal from 0 to -1100.
                    salebal = salebal - CDbl(Format(rsSaleBalance.Fields("tsale2").Value, "#########0.00"))
                End If
            Else
                If x3 <> "" Then
                    ' Even on its own, x3 is wrapped in an outer SUM because it may be a two-row
                    ' union. Wrapping also means the column is always read as tsale2.
                    SqlToExecute = "select sum(TSale) as TSale2 from (" & x3 & ")"
                    rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                    If Not IsDBNull(rsSaleBalance.Fields("tsale2").Value) Then
                        salebal = salebal - CDbl(Format(rsSaleBalance.Fields("tsale2").Value, "#########0.00"))
                    End If
                ElseIf x4 <> "" Then
                    SqlToExecute = "select sum(TSale) as TSale2 from (" & x4 & ")"
                    rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                    If Not IsDBNull(rsSaleBalance.Fields("tsale2").Value) Then
                        salebal = salebal - CDbl(Format(rsSaleBalance.Fields("tsale2").Value, "#########0.00"))
                    End If
                End If
            End If

            If rssalem.State = adStateOpen Then
                rssalem.Close()
            End If
            If rspurm.State = adStateOpen Then
                rspurm.Close()
            End If
            If rsTransferTax.State = adStateOpen Then
                rsTransferTax.Close()
            End If
            If rsSaleBalance.State = adStateOpen Then
                rsSaleBalance.Close()
            End If

            rsSaleBalance = Nothing
            rsSaleBalance = New ADODB.Recordset
            ''Debit
            If rsDebit2.State = adStateOpen Then
                If rsDebit2.RecordCount > 0 Then
                    ' Credit lines count amount minus discount, matched on taxtype, and only for
                    ' headers flagged postinginaccount.
                    SqlToExecute = "Select sum(creditdetail.amount-creditdetail.discount) as TSale from credit left join creditdetail on credit.creditno=creditdetail.creditno where credit.creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(cdtt2, 4, 2) & "-" & Mid(cdtt2, 1, 2) & "-" & Mid(cdtt2, 7, 4) & "# and postinginaccount = true and taxtype in (select distinct taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                    rsSaleBalance.Open(SqlToExecute, Cons, adOpenStatic, adLockUnspecified)
                    If Not IsDBNull(rsSaleBalance.Fields("tsale").Value) Then
                        ' Continuing the example, -1100 plus credits of 150 gives -950.
                        salebal = salebal + CDbl(Format(rsSaleBalance.Fields("tsale").Value, "#########0.00"))
                    End If
                End If

            End If
            If rsDebit2.State = adStateOpen Then
                rsDebit2.Close()
            End If
            If rsSaleBalance.State = adStateOpen Then
                rsSaleBalance.Close()
            End If
        End If

        rst2 = Nothing
        rst2 = New ADODB.Recordset
        tbn = " "
        Rmno = " "
        ' Passes 1, 2 and 3 hand rst2 the moneydetail, voucherdetail and journaldetail recordsets,
        ' in that order.
        For i = 1 To 3
            If i = 1 Then
                If rst2.State = adStateOpen Then
                    rst2.Close()
                End If
                rst2 = Nothing
                rst2 = New ADODB.Recordset
                ' rst2 now refers to the same recordset object as rs. On the next pass, the State
                ' check and Close therefore close the recordset that was just walked. The fresh
                ' Recordset created just before is replaced at once.
                rst2 = rs
                tbn = "moneydetail"
                Rmno = "MRT-"
            ElseIf i = 2 Then
                If rst2.State = adStateOpen Then
                    rst2.Close()
                End If
                rst2 = Nothing
                rst2 = New ADODB.Recordset
                rst2 = RsMryDtl
                tbn = "voucherdetail"
                Rmno = "VHR-"
            ElseIf i = 3 Then
                If rst2.State = adStateOpen Then
                    rst2.Close()
                End If
                rst2 = Nothing
                rst2 = New ADODB.Recordset
                rst2 = RsJryDtl
                tbn = "journaldetail"
                Rmno = "JRL-"
            ElseIf i = 4 Then
                If rst2.State = adStateOpen Then
                    rst2.Close()
                End If
                rst2 = Nothing
                rst2 = New ADODB.Recordset
                rst2 = RsFtrDtl
                tbn = "footerdetail"
                Rmno = ""
            ElseIf i = 5 Then
                If rst2.State = adStateOpen Then
                    rst2.Close()
                End If
                rst2 = Nothing
                rst2 = New ADODB.Recordset
                rst2 = RsMJryDtl
                tbn = "mjournaldetail"
                Rmno = ""
            End If
            ' Rewinds to the first row so the whole recordset is walked, whatever position it was
            ' left at.
            If rst2.RecordCount > 0 Then
                rst2.MoveFirst()
            End If
            Do While Not rst2.EOF
                ' For moneydetail this test always holds, given its query. For voucher and journal
                ' lines it drops the other parties' lines that share a voucher or journal number
                ' with the party.
                If rst2.Fields("pcode").Value = PC Then
                    mmno = LTrim(rst2.Fields("mno").Value)
                    ' acctype is compared in upper case, so "dr" and "Dr" both match. A row with
                    ' any other value changes nothing.
                    If UCase(rst2.Fields("acctype").Value) = "DR" Then
                        ' DR lines add dramount and CR lines subtract cramount, each rounded to
                        ' two decimals. For example, 830 with a DR of 300 and a CR of 50 ends at
                        ' 1080.
                        salebal = salebal + CDbl(Format(rst2.Fields("dramount").Value, "#########0.00"))
                    ElseIf UCase(rst2.Fields("acctype").Value) = "CR" Then
                        salebal = salebal - CDbl(Format(rst2.Fields("cramount").Value, "#########0.00"))
                    End If
                End If
                rst2.MoveNext()
            Loop
        Next

        'Closing of recordset in case voucherdetail, journaldetail,footerdetail and mjournaldetail
        If rs.State = adStateOpen Then
            rs.Close()
        End If
        If RsMryDtl.State = adStateOpen Then
            RsMryDtl.Close()
        End If
        If RsJryDtl.State = adStateOpen Then
            RsJryDtl.Close()
        End If
        If RsFtrDtl.State = adStateOpen Then
            RsFtrDtl.Close()
        End If
        If RsMJryDtl.State = adStateOpen Then
            RsMJryDtl.Close()
        End If
        If rs.State = adStateOpen Then
            rs.Close()
        End If
        If RsMryDtl.State = adStateOpen Then
            RsMryDtl.Close()
        End If
        If rSPur.State = adStateOpen Then
            rSPur.Close()
        End If
        If rsDebit2.State = adStateOpen Then
            rsDebit2.Close()
        End If
        If rsTRin.State = adStateOpen Then
            rsTRin.Close()
        End If
        If rsSaleBalance.State = adStateOpen Then
            rsSaleBalance.Close()
        End If
        If rsDebit.State = adStateOpen Then
            rsDebit.Close()
        End If
        If rspurm.State = adStateOpen Then
            rspurm.Close()
        End If
        If rsTransferTax.State = adStateOpen Then
            rsTransferTax.Close()
        End If
        If rsopis.State = adStateOpen Then
            rsopis.Close()
        End If
        If RsDescOfMryHead.State = adStateOpen Then
            RsDescOfMryHead.Close()
        End If
        ' The connection is closed and released last, after every recordset that used it.
        If Cons.State = adStateOpen Then
            Cons.Close()
            Cons = Nothing
        End If
        ' The function declares no return type, so the Double is handed back as an Object. A party
        ' with no matching lines gets 0.
        MR_ReturnSalePurchaseBalance_17122019_ORIGINAL = salebal
    End Function
End Class
