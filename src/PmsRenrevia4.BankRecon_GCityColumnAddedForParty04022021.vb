' Builds a bank reconciliation grid on the passed form for each comma-separated party code in
' p_tprod, over the dates cdt1 to cdt2. For every party it prints the name and the book and bank
' opening balances, then walks the range one day at a time. Each day it sums the money, voucher
' and journal amounts cleared that day into a running bank balance, and lists that day's entries
' with their counterpart party and a running book balance. When check is 1 it also adds uncleared
' totals, and each party block ends with a yellow totals row. A single ADODB connection serves
' every query and is closed before the user log is written and the recordsets are released.
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' myform is late bound and must expose MSHFlexGrid1, Label3, Text, Show and Hide. p_tprod
    ''' holds the party codes and cdt1 and cdt2 bound the range. check set to 1 fills the uncleared
    ''' columns. A letterformat other than 0 hides the form and skips the pmsSetProcess call.
    ''' </summary>
    Public Function BankRecon_GCityColumnAddedForParty04022021(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal check As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in force every runtime error is skipped and the next statement runs. A failing
        ' query, a missing field or a bad code therefore leaves the affected cells unwritten
        ' instead of stopping the report, and a variable whose assignment failed keeps whatever it
        ' held before.
        On Error Resume Next

        Dim errlog As New clsPmsErrorLog

        Dim cnn As New ADODB.Connection
        ' The one connection opened here is passed to every Recordset.Open below and is only
        ' closed after all parties are processed.
        cnn.Open(constring)
        Dim optionsel As Byte
        Dim qry, qry1 As String
        Dim srno As Integer
        Dim partytype As String

        Dim mdate1 As String
        Dim mdate2 As String
        Dim mdate3, mdate4ds As String

        ' Reorders a dd/MM/yyyy string into MM/dd/yy by character position, so "05/03/2021"
        ' becomes "03/05/21"; input in another layout gives mixed-up parts with no error.
        mdate1 = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
        mdate2 = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)
        Dim filterstr As String

        Dim mcdate1, mcdate2 As Date
        mcdate1 = cdt1
        mcdate2 = cdt2
        Dim mopdate2 As Date
        Dim scols As Integer
        Dim mdate, mdate4 As String
        Dim mop As String
        Dim mdate5 As String
        Dim sumvalue As Double, amt As Double, mop1 As String
        Dim amt1 As Double
        Dim ch As Date
        Dim ScrProgress As Integer
        Dim p_Dt3 As String
        Dim p_Dt4 As String

        Dim firstdate As Date
        Dim p_tprodarray As Object
        Dim D As Object
        Dim j As Object
        Dim selstr As String
        Dim w As Long
        Dim endy As Integer
        Dim misdate As Boolean
        Dim mno1 As Long
        Dim sqlstring As String
        Dim mop2 As String
        Dim Field As String
        Dim pmscode As Integer
        Dim acctype1 As String
        Dim pthProgress As Integer
        Dim rstmoney As New ADODB.Recordset
        Dim rstvoucher As New ADODB.Recordset
        Dim rstjournal As New ADODB.Recordset
        Dim rstFooter As New ADODB.Recordset
        Dim mjrnlrstFooter As New ADODB.Recordset
        Dim rstmjournal As New ADODB.Recordset

        Dim rsttrn As New ADODB.Recordset
        Dim rstparty As New ADODB.Recordset
        Dim rstpartyname As New ADODB.Recordset
        Dim mopdate, mdatedif As String
        Dim mdatedif1 As Long
        Dim dramt As Double, cramt As Double, monamt As Double, intamt As Double, opamt As Double
        Dim rsttrn1 As New ADODB.Recordset, drcramt As Double
        Dim mdr As Double, vdr As Double, jdr As Double, mcr As Double, vcr As Double, jcr As Double
        Dim mrstamt As New ADODB.Recordset, vrstamt As New ADODB.Recordset, jrstamt As New ADODB.Recordset
        Dim jcrstamt As New ADODB.Recordset
        Dim mrstclrdt As New ADODB.Recordset, jrstclrdt As New ADODB.Recordset, vrstclrdt As New ADODB.Recordset
        Dim firsty As Boolean
        Dim clearstr As String
        Dim clearstr1, clearstr2 As String
        Dim apntno As String, jpntno As String
        Dim opamt1 As Double
        Dim addcr As Double
        Dim intrate As Double
        Dim PA1 As Double, PB1 As Double
        Dim daybs As Double
        Dim nettotdubs As Double
        Dim nrstdr As New ADODB.Recordset
        Dim nrstcr As New ADODB.Recordset
        Dim bankopdr As Double

        Dim brdstamt As New ADODB.Recordset
        Dim brvstamt As New ADODB.Recordset
        Dim brjstamt As New ADODB.Recordset
        Dim bropbk As Double
        Dim reconcheck As Integer
        Dim fld As Object
        Dim fld1 As ADODB.Field
        Dim fld2 As Object
        Dim fld3 As ADODB.Field
        Dim fld4 As ADODB.Field
        Dim rstcheck As New ADODB.Recordset
        Dim rstvoucher1 As New ADODB.Recordset
        Dim rstjournal1 As New ADODB.Recordset
        Dim prevtrn As String

        ' With letterformat 0 the grid is built on a visible form; otherwise the same grid is
        ' filled on the hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Row 0 is the fixed header row and row 1 stays blank. endy starts at 1, so the first
        ' party name lands on row 2, and every later row is added by raising Rows by one just
        ' before endy moves onto it.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(16)
        myform.MSHFlexGrid1.Fixedrows = 1


        myform.Text = "|| Bank Reconcilliation Accounts ||"



        ' Both branches set the same bold title, so h_cdt1 does not change the output.
        If h_cdt1 = cdt1 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "Bank Reconcilliation Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "Bank Reconcilliation Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        ' Header texts are stored from index 1, so grid column c shows cols(c + 1). Column 0 is
        ' DATE, 4 and 5 the book debit and credit, 6 the book balance, 9 to 11 the cleared amounts
        ' and bank balance, 12 and 13 the uncleared totals, and 14 and 15 the cleared reference
        ' lists.
        Dim cols(30) As String
        cols(1) = "DATE"
        cols(2) = "PARTICULLARS"
        cols(3) = "NO"
        cols(4) = "NARRATION"
        cols(5) = "DEBIT AMT "
        cols(6) = "CREDIT AMT"
        cols(7) = "BALANCE "
        cols(8) = "CLEAR DT"
        cols(9) = "CH NO"
        cols(10) = "CLEARED(DR)"
        cols(11) = "CLEARED(CR)"
        cols(12) = "BAL(BANK)"
        cols(13) = "UNCL(DR)"
        cols(14) = "UNCL(CR)"
        cols(15) = "CLEAR(DR) DETAIL"
        cols(16) = "CLEAR(CR) DETAIL"


        ' Gives every column a default width of 1500 and its header text before the individual
        ' overrides below.
        For scols = 0 To 15
            myform.MSHFlexGrid1.set_ColWidth(scols, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, scols, cols(scols + 1))
        Next

        ' These overrides run after the default loop, so they win; columns 14 and 15 are widest
        ' because they hold the reference lists.
        myform.MSHFlexGrid1.set_ColWidth(0, 1100)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)

        myform.MSHFlexGrid1.set_ColWidth(6, 1700)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColWidth(11, 1700)
        myform.MSHFlexGrid1.set_ColWidth(14, 3000)
        myform.MSHFlexGrid1.set_ColWidth(15, 3000)

        ' In the flex grid's alignment settings 1 is left-centred and 7 right-centred. The text
        ' columns 0 to 3 and 7 go left and the amount columns go right, with the fixed header
        ' cells matching.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(13, 7)


        ' The trailing comma makes UBound equal the number of codes, so the loop from 0 to w - 1
        ' visits each one. For example, "12,15" becomes "12,15,", splits into "12", "15" and "",
        ' and gives w = 2.
        p_tprod = p_tprod & ","
        p_tprodarray = Split(p_tprod, ",")
        w = UBound(p_tprodarray)
        endy = 1
        Dim pb As Long
        pb = w

        ' The progress window is only opened for a visible report; its handle is closed after all
        ' parties are done.
        If letterformat = 0 Then
            Dim gtext1 As Object
            Dim gtext2 As String
            gtext1 = "Bank Reconcilliation Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            pthProgress = pmsSetProcess("Please Wait !!! Preparing Report.....", gtext1)
        End If

        ' One pass per party code, each writing a name row, an opening row, a spacer row, the day
        ' rows, a totals row and a closing blank row.
        For D = 0 To w - 1
            ScrProgress = D
            ' The day loop below moves cdt1 forward, so it is reset to the saved start date for
            ' every account, before its entries and balances are read. Without this reset, each
            ' account after the first would be read from the day after cdt2 and show no entries.
            cdt1 = mcdate1

            ' The code text is converted to Integer on assignment and is then placed unquoted into
            ' every pcode filter.
            pmscode = p_tprodarray(D)
            qry = "select party.pname from Party where party.pcode = " & pmscode & ""

            rstparty = Nothing
            rstparty = New ADODB.Recordset
            rstparty.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

            ' The new row is added before Row is pointed at it, so CellBackColor colours the
            ' party-name cell in column 1.
            endy = endy + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = endy
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(endy, 1, rstparty.Fields("pname").Value)

            ' The name has already been copied into the grid, so the lookup recordset is closed
            ' and dropped here.
            If Not IsNothing(rstparty) Then
                If rstparty.State = ADODB.ObjectStateEnum.adStateOpen Then rstparty.Close()
                rstparty = Nothing
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ''''   ---------------- Transactions Detail

            qry = "select moneydetail.*,money.cleardate,money.narration,money.mopno as mopnum from (moneydetail left join [money] on money.mno=moneydetail.mno) " & " where moneydetail.pcode = " & LTrim(Str(pmscode)) & " and (moneydetail.mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " order by moneydetail.[mdate],moneydetail.[pcode],val(moneydetail.mno)"
            rstmoney = Nothing
            rstmoney = New ADODB.Recordset
            rstmoney.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rstvoucher.State = ADODB.ObjectStateEnum.adStateOpen Then rstvoucher.Close()
            ' Each date is cut from the Date's string form by position, assuming dd/MM/yyyy, and
            ' rebuilt as an Access #MM-dd-yyyy# literal, so 05/03/2021 gives #03-05-2021#. The
            ' voucher and journal queries mirror the money query: each is limited to this party's
            ' rows in cdt1..cdt2, ordered by date then mno, and joins in the header's narration,
            ' cleardate and mopno as mopnum.
            qry = "select voucherdetail.*,voucher.narration,voucher.cleardate,voucher.mopno as mopnum from(voucherdetail left join voucher on voucher.mno=voucherdetail.mno)" & " where voucherdetail.pcode = " & LTrim(Str(pmscode)) & " and (voucherdetail.mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " order by voucherdetail.[mdate],voucherdetail.[pcode],val(voucherdetail.mno)"
            rstvoucher = Nothing
            rstvoucher = New ADODB.Recordset
            rstvoucher.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If rstjournal.State = ADODB.ObjectStateEnum.adStateOpen Then rstjournal.Close()
            qry = "select journaldetail.*,journal.narration,journal.cleardate,journal.mopno as mopnum from(journaldetail left join journal on journal.mno=journaldetail.mno)" & " where journaldetail.pcode = " & LTrim(Str(pmscode)) & " and (journaldetail.mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " order by journaldetail.[mdate],journaldetail.[pcode],val(journaldetail.mno)"
            rstjournal = Nothing
            rstjournal = New ADODB.Recordset
            rstjournal.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Footer and mjournal detail rows for the same party and range are loaded alongside,
            ' with the same date literal form and ordering.
            If rstFooter.State = ADODB.ObjectStateEnum.adStateOpen Then rstFooter.Close()
            qry = "select footerdetail.* from footerdetail" & " where pcode = " & LTrim(Str(pmscode)) & " and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " order by [mdate],[pcode],val(mno)"
            rstFooter = Nothing
            rstFooter = New ADODB.Recordset
            rstFooter.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

            If mjrnlrstFooter.State = ADODB.ObjectStateEnum.adStateOpen Then mjrnlrstFooter.Close()
            qry = "select mjournaldetail.* from mjournaldetail" & " where pcode = " & LTrim(Str(pmscode)) & " and (mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#  and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " order by [mdate],[pcode],val(mno)"
            mjrnlrstFooter = Nothing
            mjrnlrstFooter = New ADODB.Recordset
            mjrnlrstFooter.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)


            ' MoveFirst is only called when rows exist, because moving on an empty recordset
            ' raises an error.
            If rstmoney.RecordCount > 0 Then rstmoney.MoveFirst()

            If rstvoucher.RecordCount > 0 Then rstvoucher.MoveFirst()
            If rstjournal.RecordCount > 0 Then rstjournal.MoveFirst()
            If rstFooter.RecordCount > 0 Then rstFooter.MoveFirst()
            If mjrnlrstFooter.RecordCount > 0 Then mjrnlrstFooter.MoveFirst()
            Dim jvno As Integer
            ' These per-party counters are reset here: sumdebit and sumagt collect the book debit
            ' and credit columns for the totals row, and srno is cleared.
            srno = 0
            Dim sumagt As Double = 0
            Dim sumdebit As Double = 0
            Dim sumcredit As Double = 0
            Dim ienewdate As String
            Dim ienewdate1 As String
            Dim drrefs As String
            Dim mdr1 As Double

            Dim crrefs As String

            ' ch keeps the party's start date for the whole day loop while cdt1 advances; the
            ' uncleared and interest queries use ch as their lower bound.
            ch = cdt1
            ' opamt is the book balance at the start date and is carried forward by every entry
            ' written. Positive values print as Dr and negative ones as Cr, so -250.5 shows as
            ' 250.50 Cr.
            opamt = ReturnBalance(pmscode, ch, constring)

            ' bankopdr starts from the bank-side balance at the same date and is moved only by
            ' amounts cleared on each day.
            bankopdr = ReturnBankBalance(pmscode, ch, constring)


            ' The opening row shows both starting balances, book in column 6 and bank in column
            ' 11.
            endy = endy + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(endy, 1, "OP BALANCE : ")
            If opamt >= 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt, "########0.00") & " Dr")
            ElseIf opamt < 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt * -1, "########0.00") & " Cr")

            End If

            If bankopdr >= 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(endy, 11, Format(bankopdr, "########0.00") & " Dr")
            ElseIf bankopdr < 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(endy, 11, Format(bankopdr * -1, "########0.00") & " Cr")

            End If

            ' A spacer row is added; the first day with any clearing moves onto a fresh row after
            ' it.
            endy = endy + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            ' nettotdubs accumulates the daily daybs value across this party's range.
            nettotdubs = 0
            ' cdt1 moves one day per pass, so the loop runs once per calendar day from the start
            ' date through cdt2 inclusive. If cdt1 is after cdt2, nothing is written between the
            ' opening and totals rows.
            Do While cdt1 <= cdt2
                ' reconcheck becomes 1 when any day query returns a non-null sum, and it decides
                ' whether a dated row and the summary columns are written for this day.
                reconcheck = 0

                If mrstclrdt.State = ADODB.ObjectStateEnum.adStateOpen Then mrstclrdt.Close()

                ' A money header counts as cleared on this day when its cleardate equals the day,
                ' or when its mop is 'C' and it was posted that day. The sum covers only this
                ' party's detail rows under such headers.
                qry = "select sum(dramount) as mdr" & " from moneydetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select money.mno from [money] where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) ) "
                mrstclrdt = Nothing
                mrstclrdt = New ADODB.Recordset
                mrstclrdt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                If vrstclrdt.State = ADODB.ObjectStateEnum.adStateOpen Then vrstclrdt.Close()

                ' The voucher side sums cramount while the money side sums dramount; both use the
                ' same clearing test.
                qry = "select sum (cramount) as vdr" & " from  voucherdetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select voucher.mno from  voucher" & " where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) "
                vrstclrdt = Nothing
                vrstclrdt = New ADODB.Recordset
                vrstclrdt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                If jrstclrdt.State = ADODB.ObjectStateEnum.adStateOpen Then jrstclrdt.Close()
                ' Journal headers are tested the same way, and their debit and credit sides are
                ' summed separately here and in the next query.
                qry = "select sum(dramount) as jdr" & " from  journaldetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select journal.mno from  journal" & " where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) ) "
                jrstclrdt = Nothing
                jrstclrdt = New ADODB.Recordset
                jrstclrdt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                If jcrstamt.State = ADODB.ObjectStateEnum.adStateOpen Then jcrstamt.Close()

                qry = "select sum (cramount) as jcr" & " from  journaldetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select journal.mno from  journal" & " where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) "
                jcrstamt = Nothing
                jcrstamt = New ADODB.Recordset
                jcrstamt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)


                If brvstamt.State = ADODB.ObjectStateEnum.adStateOpen Then brvstamt.Close()

                ' These four row queries repeat the clearing test but return each mno with its
                ' amount, so the day's cleared items can be listed by reference rather than only
                ' totalled.
                qry = "select moneydetail.mno,moneydetail.dramount" & " from  moneydetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select money.mno from [money] where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) ) "
                brvstamt = Nothing
                brvstamt = New ADODB.Recordset
                brvstamt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)


                If brdstamt.State = ADODB.ObjectStateEnum.adStateOpen Then brdstamt.Close()
                qry = "select voucherdetail.mno,voucherdetail.cramount" & " from  voucherdetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select voucher.mno from  voucher" & " where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) "
                brdstamt = Nothing
                brdstamt = New ADODB.Recordset
                brdstamt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                If brjstamt.State = ADODB.ObjectStateEnum.adStateOpen Then brjstamt.Close()
                ' Journal rows are split by acctype here and in the next query, so a Dr row is
                ' listed under the debit references and a Cr row under the credit ones.
                qry = "select journaldetail.mno,journaldetail.dramount" & " from  journaldetail" & " where pcode=" & LTrim(Str(pmscode)) & " and (mno in (select journal.mno from  journal" & " where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)or (mop ='C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) ) and acctype ='Dr') "
                brjstamt = Nothing
                brjstamt = New ADODB.Recordset
                brjstamt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                If mrstamt.State = ADODB.ObjectStateEnum.adStateOpen Then mrstamt.Close()

                qry = "select journaldetail.mno,journaldetail.cramount" & " from  journaldetail" & " where pcode=" & LTrim(Str(pmscode)) & " and (mno in (select journal.mno from  journal" & " where (cleardate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) or (mop = 'C' and mdate = #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#)) and acctype='Cr')"
                mrstamt = Nothing
                mrstamt = New ADODB.Recordset
                mrstamt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)


                ' Each cleared item is appended as prefix, mno and amount with a trailing comma;
                ' money mno 17 of 500, for example, adds "MRT-17(500), ". Money and journal debits
                ' make drrefs, and voucher and journal credits make crrefs.
                drrefs = ""

                If brvstamt.RecordCount > 0 Then
                    brvstamt.MoveFirst()
                    Do While Not brvstamt.EOF
                        'money
                        drrefs = drrefs & "MRT-" & LTrim(RTrim(brvstamt.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(brvstamt.Fields("dramount").Value))) & "), "

                        brvstamt.MoveNext()
                    Loop
                End If

                If brjstamt.RecordCount > 0 Then
                    brjstamt.MoveFirst()
                    Do While Not brjstamt.EOF
                        'Journal
                        drrefs = drrefs & "JRL-" & LTrim(RTrim(brjstamt.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(brjstamt.Fields("dramount").Value))) & "), "

                        brjstamt.MoveNext()
                    Loop
                End If

                crrefs = ""

                If brdstamt.RecordCount > 0 Then
                    brdstamt.MoveFirst()
                    Do While Not brdstamt.EOF
                        'voucher
                        crrefs = crrefs & "VHR-" & LTrim(RTrim(brdstamt.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(brdstamt.Fields("cramount").Value))) & "), "
                        brdstamt.MoveNext()
                    Loop
                End If


                If mrstamt.RecordCount > 0 Then
                    mrstamt.MoveFirst()
                    Do While Not mrstamt.EOF
                        'Journal
                        crrefs = crrefs & "JRL-" & LTrim(RTrim(mrstamt.Fields("mno").Value)) & "(" & LTrim(RTrim(Str(mrstamt.Fields("cramount").Value))) & "), "

                        mrstamt.MoveNext()
                    Loop
                End If

                ' Journal debit (jdr) is stored in mcr and journal credit (jcr) in vcr, so mdr +
                ' mcr is the day's cleared debit and vdr + vcr its cleared credit. All four are
                ' reset each day, so a day without clearing adds nothing.
                mdr = 0
                mcr = 0
                vdr = 0
                vcr = 0

                ' SUM over no rows returns Null, so each total is taken only when it is non-null,
                ' and any non-null total marks the day as having clearing.
                If IsDBNull(mrstclrdt.Fields("mdr").Value) = False Then
                    mdr = mrstclrdt.Fields("mdr").Value
                    reconcheck = 1
                End If
                If IsDBNull(vrstclrdt.Fields("vdr").Value) = False Then
                    vdr = vrstclrdt.Fields("vdr").Value
                    reconcheck = 1
                End If
                If IsDBNull(jrstclrdt.Fields("jdr").Value) = False Then
                    mcr = jrstclrdt.Fields("jdr").Value
                    reconcheck = 1
                End If
                If IsDBNull(jcrstamt.Fields("jcr").Value) = False Then
                    vcr = jcrstamt.Fields("jcr").Value
                    reconcheck = 1
                End If

                ' The bank balance moves by cleared debits less cleared credits. Starting from
                ' 5000 with mdr 1000, mcr 200, vdr 300 and vcr 0, it becomes 5900.
                bankopdr = bankopdr + (mdr + mcr) - (vdr + vcr)

                ' PA1 and PB1 are computed only when check = 1; otherwise they are never assigned
                ' and stay 0 in the summary columns and in the daybs formula.
                If check = 1 Then

                    'available closing balance start----------

                    'cheque issued added
                    If nrstdr.State = ADODB.ObjectStateEnum.adStateOpen Then nrstdr.Close()
                    nrstdr = Nothing
                    nrstdr = New ADODB.Recordset
                    ' PA1 gathers the debit amounts of headers whose mopdate is on or before this
                    ' day and which are still uncleared at its end (cleardate later or empty),
                    ' excluding mop 'C' headers, across money, voucher and journal.
                    qry = "select sum(moneydetail.dramount)as mdrtot from moneydetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select money.mno from [money] where money.mopdate <=#" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (money.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# or money.cleardate is null) and mop <>'C')"
                    nrstdr.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                    If vrstamt.State = ADODB.ObjectStateEnum.adStateOpen Then vrstamt.Close()
                    vrstamt = Nothing
                    vrstamt = New ADODB.Recordset
                    qry = "select sum(dramount)as vdrtot from voucherdetail where pcode=" & LTrim(Str(pmscode)) & " and mno in (select voucher.mno from voucher where voucher.mopdate <= #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (voucher.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# or voucher.cleardate is null) and mop <> 'C')"
                    vrstamt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                    If jrstamt.State = ADODB.ObjectStateEnum.adStateOpen Then jrstamt.Close()
                    jrstamt = Nothing
                    jrstamt = New ADODB.Recordset
                    qry = "select sum(journaldetail.dramount)as jdrtot from journaldetail where pcode=" & LTrim(Str(pmscode)) & " and mno in (select journal.mno from journal where journal.mopdate <= #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (journal.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# or journal.cleardate is null) and journal.mop <> 'C')"
                    jrstamt.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                    'cheque deposited added
                    PA1 = 0
                    ' The money total seeds PA1 and the voucher and journal totals are added on
                    ' top; a null total adds nothing.
                    If IsDBNull(nrstdr.Fields("mdrtot").Value) = False Then
                        PA1 = nrstdr.Fields("mdrtot").Value
                        reconcheck = 1
                    Else
                        PA1 = 0
                    End If
                    If IsDBNull(vrstamt.Fields("vdrtot").Value) = False Then
                        PA1 = PA1 + vrstamt.Fields("vdrtot").Value
                        reconcheck = 1
                    End If
                    If IsDBNull(jrstamt.Fields("jdrtot").Value) = False Then
                        PA1 = PA1 + jrstamt.Fields("jdrtot").Value
                        reconcheck = 1
                    End If
                    'cheque deposited only (less)
                    PB1 = 0
                    If nrstcr.State = ADODB.ObjectStateEnum.adStateOpen Then nrstcr.Close()
                    nrstcr = Nothing
                    nrstcr = New ADODB.Recordset
                    ' PB1 gathers the credit amounts of headers posted between ch and this day
                    ' whose cleardate falls after the day. Under SQL comparison rules, a header
                    ' with no cleardate fails the cleardate test and is left out.
                    qry = "select sum(moneydetail.cramount)as mdrtot from moneydetail" & " where pcode=" & LTrim(Str(pmscode)) & " and mno in (select money.mno from [money] where money.mdate between  #" & Mid(ch, 4, 2) & "-" & Mid(ch, 1, 2) & "-" & Mid(ch, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (money.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#))"
                    nrstcr.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                    If rstvoucher1.State = ADODB.ObjectStateEnum.adStateOpen Then rstvoucher1.Close()
                    rstvoucher1 = Nothing
                    rstvoucher1 = New ADODB.Recordset
                    qry = "select sum(voucherdetail.cramount)as vdrtot from voucherdetail where pcode=" & LTrim(Str(pmscode)) & " and mno in (select voucher.mno from voucher where voucher.mdate between  #" & Mid(ch, 4, 2) & "-" & Mid(ch, 1, 2) & "-" & Mid(ch, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (voucher.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#))"
                    rstvoucher1.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                    If rstjournal1.State = ADODB.ObjectStateEnum.adStateOpen Then rstjournal1.Close()
                    rstjournal1 = Nothing
                    rstjournal1 = New ADODB.Recordset
                    qry = "select sum(journaldetail.cramount)as jdrtot from journaldetail where pcode=" & LTrim(Str(pmscode)) & " and mno in (select journal.mno from journal where journal.mdate between  #" & Mid(ch, 4, 2) & "-" & Mid(ch, 1, 2) & "-" & Mid(ch, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and (journal.cleardate > #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#))"
                    rstjournal1.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                    'cheque deposited only (less)
                    If IsDBNull(nrstcr.Fields("mdrtot").Value) = False Then
                        ' PB1 follows the same pattern as PA1: money seeds it, and the voucher and
                        ' journal totals are added when they are non-null.
                        PB1 = nrstcr.Fields("mdrtot").Value
                        reconcheck = 1
                    Else
                        PB1 = 0
                    End If
                    If IsDBNull(rstvoucher1.Fields("vdrtot").Value) = False Then
                        PB1 = PB1 + rstvoucher1.Fields("vdrtot").Value
                        reconcheck = 1
                    End If
                    If IsDBNull(rstjournal1.Fields("jdrtot").Value) = False Then
                        PB1 = PB1 + rstjournal1.Fields("jdrtot").Value
                        reconcheck = 1
                    End If

                    'available closing balance end -------------

                End If


                ' A day with clearing or outstanding amounts gets its own dated row; the summary
                ' values are later written on whatever row endy points to after the entries.
                If reconcheck = 1 Then
                    endy = endy + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(endy, 0, Format(cdt1, "dd/MM/yy"))
                End If


                ' jpntno, Field and narration are set per source in the loop below: the reference
                ' prefix shown in column 2 and the detail table used for the counterpart party
                ' lookup.
                Dim narration As String
                Dim acctype As String
                Field = " "
                jpntno = " "
                narration = " "

                ' Pass 1 reads the money entries, pass 2 the voucher entries and pass 3 the
                ' journal entries, all loaded for this party before the day loop.
                For j = 1 To 3
                    If j = 1 Then
                        rstcheck = rstmoney
                        jpntno = "MRT-"
                        Field = "moneydetail"
                        narration = "money"
                    ElseIf j = 2 Then
                        rstcheck = rstvoucher
                        jpntno = "VHR-"
                        Field = "voucherdetail"
                        narration = "voucher"
                    ElseIf j = 3 Then
                        rstcheck = rstjournal
                        jpntno = "JRL-"
                        Field = "journaldetail"
                        narration = "journal"
                    End If

                    ' Each source is rewound and scanned in full on every day, and only rows dated
                    ' on the current day are written.
                    If rstcheck.RecordCount > 0 Then
                        rstcheck.MoveFirst()
                    End If
                    Do While Not rstcheck.EOF
                        If rstcheck.Fields("mdate").Value = cdt1 Then
                            ' If the current row already holds a day summary in column 9, the
                            ' entry moves onto a new row so that summary is kept.
                            If myform.MSHFlexGrid1.get_TextMatrix(endy, 9) <> "" Then
                                endy = endy + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                            ' fld carries the date last written into column 0 across entries,
                            ' sources and parties. The date is printed only when it differs, so
                            ' consecutive entries on the same day show it once.
                            fld2 = rstcheck.Fields("MDATE").Value
                            If fld2 <> fld Then
                                myform.MSHFlexGrid1.set_TextMatrix(endy, 0, Format(rstcheck.Fields("MDATE").Value, "dd/MM/yy"))
                            End If

                            fld = rstcheck.Fields("MDATE").Value
                            ' Column 2 shows the source prefix and the header number, such as
                            ' "VHR-42" for voucher mno 42.
                            myform.MSHFlexGrid1.set_TextMatrix(endy, 2, jpntno & LTrim(rstcheck.Fields("mno").Value))

                            myform.MSHFlexGrid1.set_TextMatrix(endy, 3, rstcheck.Fields("narration").Value.ToString)
                            ' An entry without a clear date leaves column 7 empty.
                            If IsDBNull(rstcheck.Fields("cleardate").Value) = False Then
                                myform.MSHFlexGrid1.set_TextMatrix(endy, 7, Format(rstcheck.Fields("cleardate").Value, "dd/MM/yy"))
                            End If
                            ' The header's mopno, aliased mopnum, goes into the CH NO column.
                            myform.MSHFlexGrid1.set_TextMatrix(endy, 8, LTrim(rstcheck.Fields("mopnum").Value.ToString))
                            'acctype ********************************************************************

                            If rstcheck.Fields("acctype").Value = "Cr" Then

                                ' For a Cr entry of this party, the other side is the Dr row of
                                ' the same mno in the same detail table. The first such row by
                                ' autoinc supplies the name shown in column 1.
                                If rstpartyname.State = ADODB.ObjectStateEnum.adStateOpen Then rstpartyname.Close()
                                rstpartyname = Nothing
                                rstpartyname = New ADODB.Recordset
                                ' The mno is trimmed and any single quote is doubled before it is
                                ' placed inside the quoted literal.
                                qry = "select " & Field & ".pcode,party.pname" & " from " & Field & " left join party on party.pcode=" & Field & ".pcode" & " where mno ='" & Replace(Trim(rstcheck.Fields("mno").Value), "'", "''") & "' and acctype = 'Dr' order by autoinc"
                                rstpartyname.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                                myform.MSHFlexGrid1.set_TextMatrix(endy, 1, rstpartyname.Fields("pname").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(endy, 4, " ")


                                ' The credit amount goes to column 5 and lowers the running book
                                ' balance; from 1000 Dr, a credit of 1500 leaves -500, printed as
                                ' 500.00 Cr.
                                myform.MSHFlexGrid1.set_TextMatrix(endy, 5, Format(rstcheck.Fields("cramount").Value, "########0.00"))

                                sumagt = sumagt + rstcheck.Fields("cramount").Value
                                opamt = opamt - rstcheck.Fields("cramount").Value
                                If opamt >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt, "########0.00") & " Dr")
                                ElseIf opamt < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt * -1, "########0.00") & " Cr")
                                End If

                                ' After each written entry, endy moves to a new empty row, which
                                ' is where the day summary lands if no further entry follows.
                                endy = endy + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            ElseIf rstcheck.Fields("acctype").Value = "Dr" Then
                                ' The Dr branch mirrors the Cr branch: the counterpart is the
                                ' first Cr row of the same mno, and dramount goes to column 4 and
                                ' raises the balance. An entry whose acctype is neither Cr nor Dr
                                ' gets its date, number and narration written but no amount, and
                                ' endy does not advance.
                                qry = "select " & Field & ".pcode,party.pname" & " from " & Field & " left join party on party.pcode=" & Field & ".pcode" & " where mno ='" & Replace(Trim(rstcheck.Fields("mno").Value), "'", "''") & "' and acctype = 'Cr' order by autoinc"

                                If rstpartyname.State = ADODB.ObjectStateEnum.adStateOpen Then rstpartyname.Close()
                                rstpartyname = Nothing
                                rstpartyname = New ADODB.Recordset
                                rstpartyname.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                                myform.MSHFlexGrid1.set_TextMatrix(endy, 1, rstpartyname.Fields("pname").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(endy, 5, " ")

                                myform.MSHFlexGrid1.set_TextMatrix(endy, 4, Format(rstcheck.Fields("dramount").Value, "########0.00"))


                                sumdebit = sumdebit + rstcheck.Fields("dramount").Value
                                opamt = opamt + rstcheck.Fields("dramount").Value
                                If opamt >= 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt, "########0.00") & " Dr")
                                ElseIf opamt < 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt * -1, "########0.00") & " Cr")
                                End If

                                endy = endy + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


                            End If

                        End If

                        ' The EOF check after MoveNext ends the scan at the last row, as the loop
                        ' condition would.
                        rstcheck.MoveNext()
                        If rstcheck.EOF = True Then
                            Exit Do
                        End If
                    Loop
                Next

                ' The day summary is written on the current row, with the cleared debit in column
                ' 9, the cleared credit in column 10 and the updated bank balance in column 11.
                If reconcheck = 1 Then

                    myform.MSHFlexGrid1.set_TextMatrix(endy, 9, Format(mdr + mcr, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(endy, 10, Format(vdr + vcr, "########0.00"))

                    If bankopdr >= 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(endy, 11, Format(bankopdr, "########0.00") & " Dr")
                    ElseIf bankopdr < 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(endy, 11, Format(bankopdr * -1, "########0.00") & " Cr")

                    End If

                    mdr1 = 0
                    ' The interest rate lookup compares ch and the current day against the
                    ' fdate–tdate range and is reopened on every summarised day.
                    qry = "select interestrate.rate" & " from interestrate" & " where #" & Mid(ch, 4, 2) & "-" & Mid(ch, 1, 2) & "-" & Mid(ch, 7, 4) & "# and #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# between fdate and tdate "
                    If rsttrn.State = ADODB.ObjectStateEnum.adStateOpen Then rsttrn.Close()
                    rsttrn = Nothing
                    rsttrn = New ADODB.Recordset
                    rsttrn.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                    ' Columns 12 and 13 show PA1 and PB1 for the day, which are 0 when check is
                    ' not 1.
                    myform.MSHFlexGrid1.set_TextMatrix(endy, 12, Format(PA1, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(endy, 13, Format(PB1, "########0.00"))

                    ' daybs takes the book balance without its sign, subtracts the net outstanding
                    ' amount PA1 - PB1, adds intamt and divides by 36500. With opamt 10000, PA1
                    ' 2000, PB1 500 and intamt 0, it is 8500 / 36500, about 0.2329. When opamt is
                    ' exactly 0 neither branch runs and daybs keeps the previous day's value.
                    If opamt > 0 Then
                        daybs = (opamt - (PA1 - PB1) + intamt) * 1 / 36500
                    ElseIf opamt < 0 Then
                        daybs = (opamt * -1 - (PA1 - PB1) + intamt) * 1 / 36500
                    End If

                    ' The value is added once per summarised day, so a day with opamt at 0 adds
                    ' the carried-over daybs again.
                    nettotdubs = nettotdubs + daybs

                    ' The reference lists built earlier go into columns 14 and 15 with their
                    ' trailing comma and space.
                    myform.MSHFlexGrid1.set_TextMatrix(endy, 14, drrefs)

                    myform.MSHFlexGrid1.set_TextMatrix(endy, 15, crrefs)

                End If


                ' Advancing cdt1 by one day is what ends the loop once it passes cdt2.
                cdt1 = cdt1.AddDays(1)
            Loop
            ' The totals row sums only the entries written, not the opening balance, while column
            ' 6 shows the closing book balance after all of them.
            endy = endy + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            ' Each yellow cell needs Row and Col set first, because CellBackColor applies to the
            ' current cell.
            myform.MSHFlexGrid1.row = endy
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(endy, 1, "TOTAL : ")

            myform.MSHFlexGrid1.row = endy
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(endy, 4, Format(sumdebit, "########0.00"))

            myform.MSHFlexGrid1.row = endy
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(endy, 5, Format(sumagt, "########0.00"))


            ' The closing book balance uses the same sign rule as the other balance cells: 0 or
            ' more prints as Dr, below 0 as its absolute value with Cr.
            If opamt >= 0 Then
                myform.MSHFlexGrid1.row = endy
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt, "########0.00") & " Dr")
            ElseIf opamt < 0 Then
                myform.MSHFlexGrid1.row = endy
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(endy, 6, Format(opamt * -1, "########0.00") & " Cr")
            End If


            ' A blank row separates this party from the next party's name row.
            endy = endy + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        Next
        ' The connection is closed once all parties are done, so the later state check finds it
        ' already closed.
        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.Close()
        ' The user log receives the form caption and at most the first 200 characters of the title
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(pthProgress)
        ' myform is passed ByVal, so this clears only the local reference; the caller's form is
        ' left as it is.
        myform = Nothing

        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.Close()

        rstcheck = Nothing
        rstmoney = Nothing
        rstvoucher = Nothing
        rstjournal = Nothing
        rstFooter = Nothing
        mjrnlrstFooter = Nothing
        rstmjournal = Nothing

        rsttrn = Nothing
        rsttrn1 = Nothing
        rstparty = Nothing
        rstpartyname = Nothing
        mrstamt = Nothing
        mrstclrdt = Nothing

        vrstamt = Nothing
        vrstclrdt = Nothing
        jrstamt = Nothing
        jcrstamt = Nothing
        jrstclrdt = Nothing
        nrstdr = Nothing
        nrstcr = Nothing
        brdstamt = Nothing
        brvstamt = Nothing
        brjstamt = Nothing
        rstvoucher1 = Nothing
        rstjournal1 = Nothing

        ' All recordset references are dropped above before a garbage collection is forced.
        GC.Collect()
    End Function

End Class
