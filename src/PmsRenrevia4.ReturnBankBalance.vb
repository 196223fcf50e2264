' Works out a party's balance as at the start of a given date, from one ADO connection opened with
' the passed connection string. It first reads the financial year start from the company table and
' the party's opening debit and credit. If the date is not after the day before the year start, it
' returns the opening alone. Otherwise it sums the party's debit and credit amounts from five
' detail tables (moneydetail, voucherdetail, journaldetail, footerdetail and mjournaldetail).
' Those sums cover the day before the year start up to the day before the given date, and the
' result is the opening plus the debits minus the credits. cdt1 and cdt2 are not declared locally,
' so their values outlive each call.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' With no As clause the result is an Object. The early return gives text made by Format, while
    ''' the full path gives a Double, so callers get different types depending on the date.
    ''' </summary>
    Function ReturnBankBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal constring As String)

        ' A failing statement stops the function and its error reaches the caller.
        On Error GoTo 0
        Dim idate, idate1 As String
        Dim ctot, ctot1, ctot2 As Double
        Dim coarr, coacc, craccc, coaccc, craccC1, coaccC2, craccC3, coaccC4, craccC4, coaccC5, craccC5 As Object
        Dim juncT, openingD As Object
        Dim dCon1, dCon2 As Double
        Dim sqlstr As Object
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim mfrototrs As New ADODB.Recordset
        Dim mtotrs As New ADODB.Recordset
        Dim vfrototrs As New ADODB.Recordset
        Dim vtotrs As New ADODB.Recordset
        Dim jvfrototrs As New ADODB.Recordset
        Dim jtotrs As New ADODB.Recordset
        Dim ctrrs As New ADODB.Recordset
        Dim ctrrs1 As New ADODB.Recordset
        Dim ctrrs2 As New ADODB.Recordset
        Dim ctrrs3 As New ADODB.Recordset
        Dim ctrrs4 As New ADODB.Recordset
        Dim companyrs As New ADODB.Recordset
        sqlstr = "SELECT yearfrom, yearto,prefix From company"
        If companyrs.State = 1 Then companyrs.Close()
        companyrs = Nothing
        companyrs = New ADODB.Recordset
        ' Every recordset here is opened static, so RecordCount holds the real row count rather
        ' than -1, and the check on the party row depends on that.
        companyrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Only the first company row is read. cdt1 is one day before yearfrom and becomes the
        ' inclusive start of every date range below, so entries dated that day are counted too.
        cdt1 = CDate(companyrs.Fields("yearfrom").Value).AddDays(-1)
        cdt2 = CDate(companyrs.Fields("yearto").Value).AddDays(1)
        companyrs.Close()

        ' acc is numeric, so it goes into the SQL without quotes. If no Party row matches, the
        ' function takes the early exit below.
        sqlstr = "select * from Party where party.pcode = " & acc & ""
        If ctrrs1.State = 1 Then ctrrs1.Close()
        ctrrs1 = Nothing
        ctrrs1 = New ADODB.Recordset
        ctrrs1.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        dCon1 = 0
        dCon2 = 0
        ctot1 = 0
        ctot2 = 0
        ctot = 0
        openingD = 0
        ' With no matching party the connection is closed and the function ends without assigning
        ' a result.
        If ctrrs1.RecordCount < 1 Then cn.Close() : Exit Function
        coacc = ctrrs1.Fields("accounttype").Value
        ' The range ends on the day before cdtt, so the balance excludes cdtt itself. If cdtt is
        ' the 10th, entries up to and including the 9th count.
        idate = cdtt.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        idate1 = CDate(cdt1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        ' Debit is positive. For example, dropening 5000 and cropening 1200 give an opening of
        ' 3800.
        ' A NULL opening on either side leaves the opening at 0 and the balance is still worked out.
        On Error Resume Next
        ' Reading a NULL field and subtracting raises an error here, which Resume Next swallows,
        ' leaving openingD at the 0 set above.
        openingD = ctrrs1.Fields("dropening").Value - ctrrs1.Fields("cropening").Value
        On Error GoTo 0
        ' If cdtt is on or before the day before the year start, there is no period to sum and the
        ' opening is the whole balance.
        If CDate(cdt1) >= cdtt Then
            ctot = openingD
            ' This path returns a two-decimal string such as "3800.00", not a number.
            ReturnBankBalance = Format(ctot, "##########0.00")
            cn.Close()
            Exit Function
        End If

        ' Mid(4,2), Mid(1,2) and Mid(7,4) read the date's text in dd/mm/yyyy form and rebuild it
        ' as mm-dd-yyyy between # signs. The text is always built as dd/mm/yyyy, whatever the system short date.
        ' A money entry counts if its cleardate is in the period, or if mop is 'C' and its mdate
        ' is in the period.
        sqlstr = "select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from [money] where money.cleardate between #" & _
        VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "# or (money.mop ='C' and money.mdate between #" & VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#)) and moneydetail.pcode = " & LTrim(Str(acc))
        ' State 1 means open. Each recordset is reset and reopened so every query starts on a
        ' fresh object.
        If mfrototrs.State = 1 Then mfrototrs.Close()
        mfrototrs = Nothing
        mfrototrs = New ADODB.Recordset
        ' A SUM with no GROUP BY always returns one row, whose value is NULL when no detail rows
        ' match. That row is what the IsDBNull checks below rely on.
        mfrototrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' The debit query has the same filter as the credit query above. Only the summed column
        ' differs, so any change to the date rule must be made in both.
        sqlstr = "select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from [money] where money.cleardate between #" & _
      VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "# or (money.mop ='C' and money.mdate between #" & VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#)) and moneydetail.pcode = " & LTrim(Str(acc))
        If mtotrs.State = 1 Then mtotrs.Close()
        mtotrs = Nothing
        mtotrs = New ADODB.Recordset
        mtotrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Voucher totals use the same cleardate-or-cash rule as money totals. Because the filter
        ' is an IN subquery, a voucher matching both conditions is still counted once.
        sqlstr = "select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where voucher.cleardate between #" & _
           VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "# or (voucher.mop ='C' and voucher.mdate between #" & VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#)) and voucherdetail.pcode = " & LTrim(Str(acc))
        If vfrototrs.State = 1 Then vfrototrs.Close()
        vfrototrs = Nothing
        vfrototrs = New ADODB.Recordset
        vfrototrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        sqlstr = "select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where voucher.cleardate between #" & _
            VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "# or (voucher.mop ='C' and voucher.mdate between #" & VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#)) and voucherdetail.pcode = " & LTrim(Str(acc))
        If vtotrs.State = 1 Then vtotrs.Close()
        vtotrs = Nothing
        vtotrs = New ADODB.Recordset
        vtotrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)


        ' Journal entries are filtered by mdate alone, with no cleardate or mop test.
        sqlstr = "select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where journal.mdate between #" & _
              VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If jvfrototrs.State = 1 Then jvfrototrs.Close()
        jvfrototrs = Nothing
        jvfrototrs = New ADODB.Recordset
        jvfrototrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' The alias vtotot is reused across the journal, footer and mjournal debit queries. Each
        ' alias is read from its own recordset, so the repeated names do not clash.
        sqlstr = "select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where journal.mdate between #" & _
             VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        If jtotrs.State = 1 Then jtotrs.Close()
        jtotrs = Nothing
        jtotrs = New ADODB.Recordset
        jtotrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        juncT = jtotrs.RecordCount

        ' Unlike the others, the footer subquery selects mno from footerdetail itself. Every
        ' footerdetail row for this party whose mno has any row dated in range is summed.
        sqlstr = "select sum(footerdetail.cramount) as vfromtot from " & _
               "footerdetail where mno in (select footerdetail.mno from footerdetail " & _
               "where footerdetail.mdate between #" & _
        VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

        If ctrrs.State = 1 Then ctrrs.Close()
        ctrrs = Nothing
        ctrrs = New ADODB.Recordset
        ctrrs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        sqlstr = "select sum(footerdetail.dramount) as vtotot from footerdetail " & _
               "where mno in (select footerdetail.mno from footerdetail where " & _
               "footerdetail.mdate between #" & VB.Mid(idate1, 4, 2) & "-" & _
             VB.Mid(idate1, 1, 2) & "-" & _
             VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
             VB.Mid(idate, 1, 2) & "-" & _
              VB.Mid(idate, 7, 4) & "#) and pcode = " & LTrim(Str(acc))

        If ctrrs2.State = 1 Then ctrrs2.Close()
        ctrrs2 = Nothing
        ctrrs2 = New ADODB.Recordset
        ctrrs2.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' mjournal follows the money and voucher rule: cleared in the period, or mop 'C' with
        ' mdate in the period.
        sqlstr = "select sum(mjournaldetail.cramount) as vfromtot from " & _
             "mjournaldetail where mno in (select mjournal.mno from mjournal " & _
             "where mjournal.cleardate between #" & VB.Mid(idate1, 4, 2) & "-" & _
        VB.Mid(idate1, 1, 2) & "-" & _
        VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
        VB.Mid(idate, 1, 2) & "-" & _
        VB.Mid(idate, 7, 4) & "# or (mjournal.mop ='C' and mjournal.mdate between #" & VB.Mid(idate1, 4, 2) & "-" & _
        VB.Mid(idate1, 1, 2) & "-" & _
        VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
        VB.Mid(idate, 1, 2) & "-" & _
        VB.Mid(idate, 7, 4) & "#)) and pcode = " & LTrim(Str(acc))

        If ctrrs3.State = 1 Then ctrrs3.Close()
        ctrrs3 = Nothing
        ctrrs3 = New ADODB.Recordset
        ctrrs3.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        sqlstr = "select sum(mjournaldetail.dramount) as vtotot from mjournaldetail " & _
            "where mno in (select mjournal.mno from mjournal where mjournal.cleardate " & _
            "between #" & VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "# or (mjournal.mop ='C' and mjournal.mdate between #" & VB.Mid(idate1, 4, 2) & "-" & _
       VB.Mid(idate1, 1, 2) & "-" & _
       VB.Mid(idate1, 7, 4) & "# and #" & VB.Mid(idate, 4, 2) & "-" & _
       VB.Mid(idate, 1, 2) & "-" & _
       VB.Mid(idate, 7, 4) & "#)) and pcode = " & LTrim(Str(acc))

        If ctrrs4.State = 1 Then ctrrs4.Close()
        ctrrs4 = Nothing
        ctrrs4 = New ADODB.Recordset
        ctrrs4.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Each NULL sum becomes 0. Otherwise the total is formatted to two decimals, so each
        ' source total is rounded before being added to the balance.
        If IsDBNull(mfrototrs.Fields("mfromtot").Value) = True Then
            coarr = 0
        Else
            coarr = Format(mfrototrs.Fields("mfromtot").Value, "#########0.00")
        End If

        If IsDBNull(vfrototrs.Fields("vfromtot").Value) = True Then
            craccc = 0
        Else
            craccc = Format(vfrototrs.Fields("vfromtot").Value, "#########0.00")
        End If

        If IsDBNull(mtotrs.Fields("mtotot").Value) = True Then
            coaccc = 0
        Else
            coaccc = Format(mtotrs.Fields("mtotot").Value, "#########0.00")
        End If

        If IsDBNull(vtotrs.Fields("vtotot").Value) = True Then
            craccC1 = 0
        Else
            craccC1 = Format(vtotrs.Fields("vtotot").Value, "#########0.00")
        End If

        If IsDBNull(jvfrototrs.Fields("vfromtot").Value) = True Then
            coaccC2 = 0
        Else
            coaccC2 = Format(jvfrototrs.Fields("vfromtot").Value, "#########0.00")
        End If

        If IsDBNull(jtotrs.Fields("vtotot").Value) = True Then
            craccC3 = 0
        Else
            craccC3 = Format(jtotrs.Fields("vtotot").Value, "##########0.00")
        End If

        If IsDBNull(ctrrs.Fields("vfromtot").Value) = True Then
            coaccC4 = 0
        Else
            coaccC4 = Format(ctrrs.Fields("vfromtot").Value, "#########0.00")
        End If

        If IsDBNull(ctrrs2.Fields("vtotot").Value) = True Then
            craccC4 = 0
        Else
            craccC4 = Format(ctrrs2.Fields("vtotot").Value, "#########0.00")
        End If

        If IsDBNull(ctrrs3.Fields("vfromtot").Value) = True Then
            coaccC5 = 0
        Else
            coaccC5 = Format(ctrrs3.Fields("vfromtot").Value, "#########0.00")
        End If

        If IsDBNull(ctrrs4.Fields("vtotot").Value) = True Then
            craccC5 = 0
        Else
            craccC5 = Format(ctrrs4.Fields("vtotot").Value, "#########0.00")
        End If

        ' Debit sums (money, voucher, journal, footer and mjournal dramount) and the opening add,
        ' while the matching cramount sums subtract. For example, an opening of 3800 with debits
        ' of 1000 and credits of 300 gives 4500.
        ctot = CDbl(coaccc) + CDbl(craccC1) + CDbl(craccC3) + CDbl(craccC4) + CDbl(craccC5) + Val(openingD) - (CDbl(coarr) + CDbl(craccc) + CDbl(coaccC2) + CDbl(coaccC4) + CDbl(coaccC5))
        If cn.State = 1 Then cn.Close()
        ' This path returns the unrounded Double sum rather than formatted text.
        ReturnBankBalance = ctot
    End Function


End Class
