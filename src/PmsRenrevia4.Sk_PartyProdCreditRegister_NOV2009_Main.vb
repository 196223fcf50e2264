' Prepares and launches a party/product credit register report by collecting a date range and user
' selections, then passing them to Sk_PartyProdCreditRegister_NOV2009. It opens an ADO connection,
' settles the class-level dates cdt1 and cdt2 from the company year or a date dialog, and builds
' two SQL lists that are handed to the SK_FrmCusparty selection form through Sk_LoadCusparty.
' After the form closes, ticked rows in its four grids become comma-separated code strings and two
' include flags. These parameters are also pushed onto the DispRecord stack, and DispStack and
' DispRecord are returned in the class-level retval11 collection.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    ''OCT 10 2014 Short List Products Wise
    Function Sk_PartyProdCreditRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution carries on, so a failed query or grid read
        ' leaves the affected variables at their defaults instead of stopping the method.
        On Error Resume Next
        Dim i As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Clears the caller's grid, label and caption before any report output is produced.
        myform.mshflexgrid1.Rows = 0 : myform.mshflexgrid1.Cols = 0
        myform.label3.Text = "" : myform.Text = ""
        cdt1 = cddt1 : cdt2 = cddt2
        Dim s As String
        Dim rctitle As String
        Dim companylist As String
        Dim cmdbut2 As String
        Dim cmd3 As String
        Dim prodstr As String
        Dim tramo As String
        Dim tempstr As String
        Dim type1str As String
        Dim type2str As String
        Dim cmd2 As String
        Dim cmd1 As String
        Dim selprompts As String
        Dim seltitles As String
        Dim tmst1 As String
        Dim tmst2 As String
        Dim gsyearDate As Date

        ' When the universal report date is not used, an empty or default date (the Date value
        ' that equals midnight with no date part) is replaced by the company's financial year
        ' bounds from the company table.
        If UseReportDateUniv = False Then
            Dim rsSt As New Recordset
            s = "SELECT yearfrom, yearto,prefix From company"
            rsSt.Open(s, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or (cdt2 = CDate("12:00:00 AM"))) Then
                cdt1 = rsSt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsSt.Fields("yearto").Value
                cdt1.AddDays(1)
                ' gsyearDate is set only on this branch; otherwise it stays at its default and is
                ' passed on that way.
                gsyearDate = rsSt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsSt.Close()
            ' The date dialog is always shown on this branch, even after the dates come from the
            ' company year; a return value of 5 ends the method without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
        Else
            ' With the universal date, the dialog is shown only when either date is still unset.
            If IsDate(cdt1) = False Or (cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or (cdt2 = CDate("12:00:00 AM"))) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
            End If
        End If

        ' Dates are formatted month-first so they fit between the # delimiters that the Jet/Access
        ' SQL strings below use for date literals.
        tmst1 = Format((cdt1), "MM/dd/yyyy")
        tmst2 = Format((cdt2), "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        selprompts = "EXPIRY, BREAKAGE,|SL|PRICEDIFF,SALES RETURN"
        cmd1 = "3000"
        cmd2 = "1"
        type1str = "Select Type"
        ' Party list: parties with credit notes dated in range, plus parties of account type 1
        ' with sales or transfer-outs in range, all merged by UNION and sorted by name.
        cmdbut2 = "Select Distinct Party.Pname As Party ,party.pcode From Credit INNER JOIN Party On Credit.Pcode = Party.Pcode where credit.creditdate between # " & tmst1 & "# and # " & tmst2 & "#  union select distinct (party.pname), party.pcode from party left join sale on sale.pcode=party.pcode where party.accounttype=1 and sale.invdate between # " & tmst1 & "# and # " & tmst2 & "# union select distinct (party.pname), party.pcode from party left join transferout on transferout.pcode=party.pcode where party.accounttype=1 and transferout.invdate between # " & tmst1 & "# and # " & tmst2 & "# Order By Party"
        ' Company list: account-type-2 parties that own products on credit details dated in range,
        ' plus any that own products on sales-return or TOUT-return details, which have no date
        ' filter.
        cmd3 = "select distinct(party.pname) as pname ,party.pcode as pcode from (((party right join product on product.company=party.pcode)right join creditdetail on creditdetail.pno1=product.pno1)left join credit on credit.creditno=creditdetail.creditno)where party.accounttype=2 and credit.creditdate between # " & tmst1 & "# and # " & tmst2 & "# UNION SELECT DISTINCT party.pname, party.pcode FROM (product INNER JOIN salesreturndetail ON product.pno1 = salesreturndetail.pno1) INNER JOIN party ON product.company = party.pcode UNION SELECT DISTINCT party.pname, party.pcode FROM (product INNER JOIN TOUTreturndetail ON product.pno1 = TOUTreturndetail.pno1) INNER JOIN party ON product.company = party.pcode order by pname"
        seltitles = "3500,1000"
        tramo = "1,1"
        prodstr = "Select Party"
        tempstr = "Select Company"
        type2str = "INCLUDEING SALE RETURN,INCLUDING TOUT RETURN"

        ' All four selection grids are cleared so ticks from an earlier run do not carry into this
        ' one.
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()
        rctitle = "Select Invoice Type Party Company Report"
        Sk_LoadCusparty(selprompts, 1, type1str, cmd1, cmd2, 1, cn, 0, "", "", cmdbut2, 0, prodstr, seltitles, tramo, 1, cn, cmd3, 0, tempstr, seltitles, tramo, 1, cn, type2str, 1, type1str, cmd1, cmd2, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, rctitle, "", "", False)
        ' A checked reject box means the user cancelled, so no report is produced.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If

        ' A grid holding only its header row has no choices to read.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            Exit Function
        End If
        Dim invoicestr As String = ""
        ' Rows 1 to 4 of the first grid map in order to invoice codes E, B, P and F; column 1
        ' holds 1 when a row is ticked.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            invoicestr = "'E'"
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            If invoicestr = "" Then
                invoicestr = "'B'"
            Else
                invoicestr = invoicestr & ",'B'"
            End If
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            If invoicestr = "" Then
                invoicestr = "'P'"
            Else
                invoicestr = invoicestr & ",'P'"
            End If
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
            If invoicestr = "" Then
                invoicestr = "'F'"
            Else
                invoicestr = invoicestr & ",'F'"
            End If
        End If
        ' No ticked invoice type means all four; for example, ticking only rows 2 and 4 gives
        ' 'B','F'.
        If invoicestr = "" Then
            invoicestr = "'E','B','P','F'"
        End If
        Dim ReportInvoiceType As String
        ReportInvoiceType = invoicestr

        Dim nodeselectedicount As Integer
        Dim licensestr As String
        Dim vpvalue As Integer
        nodeselectedicount = 0
        ' Parties come from column 3 of the second grid; a header-only grid ends the method.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Exit Function
        End If
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If licensestr = "" Then
                    licensestr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    licensestr = licensestr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                vpvalue = vpvalue + 1
                nodeselectedicount = nodeselectedicount + 1
            End If
        Next
        ' When no party is ticked, every row is taken instead, so an empty selection means all
        ' parties.
        If nodeselectedicount = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If licensestr = "" Then
                    licensestr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    licensestr = licensestr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                vpvalue = vpvalue + 1
            Next
        End If

        nodeselectedicount = 0
        ' Companies are gathered from the third grid by the same rule: ticked rows, or all rows
        ' when none is ticked.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            Exit Function
        End If
        ' For example, ticked rows whose column 3 holds C1 and C4 give companylist "C1,C4".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If companylist = "" Then
                    companylist = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    companylist = companylist & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                vpvalue = vpvalue + 1
                nodeselectedicount = nodeselectedicount + 1
            End If
        Next
        If nodeselectedicount = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If companylist = "" Then
                    companylist = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    companylist = companylist & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                vpvalue = vpvalue + 1
            Next
        End If
        ' An empty list here means the grid had rows with blank codes, and the report is skipped.
        If companylist = "" Then Exit Function

        Dim IncludeSRValue As Integer
        ' Rows 1 and 2 of the fourth grid become 1/0 flags for including sales returns and TOUT
        ' returns.
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            IncludeSRValue = 1
        Else
            IncludeSRValue = 0
        End If

        Dim IncludeTORValue As Integer
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
            IncludeTORValue = 1
        Else
            IncludeTORValue = 0
        End If

        ' The same empty-list guard is applied to parties once all flags are read.
        If licensestr = "" Then Exit Function

        cddt1 = cdt1 : cddt2 = cdt2
        ' A new DispRecord row stores the title and report parameters in fixed columns so the
        ' report can be rebuilt from the stack later.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Short List Products Minimum Qty Wise|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 2) = tmst1
        DispRecord(DispStack, 3) = tmst2
        DispRecord(DispStack, 4) = CStr(cdt1)
        DispRecord(DispStack, 5) = CStr(cdt2)
        DispRecord(DispStack, 6) = licensestr
        DispRecord(DispStack, 7) = companylist
        DispRecord(DispStack, 8) = ReportInvoiceType
        DispRecord(DispStack, 9) = CStr(IncludeSRValue)
        DispRecord(DispStack, 10) = CStr(IncludeTORValue)
        DispRecord(DispStack, 11) = CStr(gsyearDate)
        ' Runs the actual report with the collected parameters, the operator name and the optional
        ' menu path, legend and letter format.
        Sk_PartyProdCreditRegister_NOV2009(myform, constring, tmst1, tmst2, cdt1, cdt2, licensestr, companylist, ReportInvoiceType, IncludeSRValue, IncludeTORValue, gsyearDate, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' The stack position and the record array are returned together under keys "1" and "2" of
        ' retval11.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function

End Class
