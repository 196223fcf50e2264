' Prepares and launches an account-wise purchase register: it fixes the report period, runs the
' selection form twice, and passes the collected choices to PurchaseRegisterR_Org. The first pass
' picks the purchase or transfer-in source, the date field, a value option and purchase types. The
' second pass picks among the tax accounts that actually occur in that period. The shared fields
' cdt1 and cdt2 must hold the period before any query is built. Each grid of SK_FrmCusparty is
' read before the form is closed. Two helpers turn comma-separated key lists into DataTables of
' purchase header fields and summed discounts.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Security.Cryptography
Imports System.Collections.Specialized

Imports System.Math
Imports System.Drawing.Printing
Imports ADODB.CommandTypeEnum
Imports ADODB.ParameterAttributesEnum
Imports ADODB.LockTypeEnum
Imports ADODB.EventStatusEnum
Imports ADODB.EventReasonEnum


Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Returns one row per purchase sno found in snoList, each tagged 'PUR' and carrying header
    ''' fields such as challan, transport, order and vehicle details. snoList is pasted into the IN
    ''' clause as it stands, so it must already be valid SQL list text, e.g. "12,15,40". The adapter
    ''' built from a connection string opens and closes its own connection during Fill.
    ''' </summary>
    Private Function dmGetPurchaseDocumentInfoForPurcahseRegister(ByVal tp As Integer, ByVal snoList As String, ByVal TinSnoList As String, ByVal constr As String) As DataTable
        Dim DisTb As New DataTable("DIS")
        Dim strQuery As String = String.Empty
        Dim MyDataAdp As OleDb.OleDbDataAdapter
        strQuery = "select 'PUR' as TP, sno, challanno,challandate,transport, lrno, lrdate, noofcases, rdpermitno,  orderno, VehicleNo, TransModeNo, PartyDistanceInKM, RmDate, RmTime, orderdate, Intactcase, NonIntactcase,  privatemark, bank, SOrderBy from purchase where sno in(" & snoList & ") group by sno"
        MyDataAdp = New OleDb.OleDbDataAdapter(strQuery, constr)
        MyDataAdp.Fill(DisTb)
        Return DisTb
    End Function

    ''' <summary>
    ''' tp chooses the source: 1 sums the four discount amounts per invno from saledetail, 2 does
    ''' the same from transferoutdetail, and 3 joins both with UNION ALL. In case 3 the TP column
    ''' ('SALE' or 'TOUT') is the only way to tell the two sources apart when an invno appears in
    ''' both. Any other tp leaves strQuery empty.
    ''' </summary>
    Private Function dmGetSaleDiscountForSaleRegister(ByVal tp As Integer, ByVal invList As String, ByVal toutList As String, ByVal constr As String) As DataTable

        Dim DisTb As New DataTable("DIS")
        Dim strQuery As String = String.Empty
        Dim MyDataAdp As OleDb.OleDbDataAdapter

        If tp = 1 Then
            strQuery = "select 'SALE' as TP, invno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from saledetail where invno in(" & invList & ") group by invno"
        ElseIf tp = 2 Then
            strQuery = "select 'TOUT' as TP, invno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from transferoutdetail where invno in(" & toutList & ") group by invno"
        ElseIf tp = 3 Then
            strQuery = "select 'SALE' as TP, invno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from saledetail where invno in(" & invList & ") group by invno"
            strQuery = strQuery & " UNION ALL select 'TOUT' as TP, invno,sum(discount1Amt) as Dis1,sum(discount2Amt) as Dis2,sum(discount3Amt)  as Dis3,sum(discount4Amt) as Dis4 from transferoutdetail where invno in(" & toutList & ") group by invno"
        End If

        MyDataAdp = New OleDb.OleDbDataAdapter(strQuery, constr)
        MyDataAdp.Fill(DisTb)
        Return DisTb
    End Function

    Function PurchaseRegisterR_MAIN_Org(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' A connection that cannot open raises to the caller. After it On Error Resume Next lets every
        ' failing statement pass silently, so later steps run with whatever values the failed step
        ' left behind.
        On Error GoTo 0
        Dim i, RecPurSQL, RS, RecDebSQL, RecSexp, RecS1 As Object
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        On Error Resume Next
        Dim RecSampleCn As New ADODB.Recordset
        Dim RecSampleR2 As New ADODB.Recordset
        ' cdt1 and cdt2 are class-level fields, so the period chosen here stays visible to other
        ' members after this call returns.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim CallMSHFlexGrid4 As Boolean
        Dim CallMSHFlexGrid3 As Boolean
        Dim cmd As String
        Dim cdtppt As Date
        Dim BySortingCriteria, SK_FrmCuspartyGridState, SK_FrmCuspartyColWidth, SK_FrmCuspartyassignBlank, DateOptions, ccValue, SK_FrmCuspartyValueList, SK_TypeGridColWidth, SK_TypeGridAssignBlank, RecTypeSQL, SK_TypeGridCaption, cFromDate, cToDate As String
        Dim x3, x2 As Integer
        Dim PartyN, BySortingOption As String
        Dim SerialNo, cGridSelectedTotalCnt, cIsUsingZeroQty As Integer
        Dim ByCrystalAccount As Boolean
        Dim cRecSerApplied As Integer
        ' When UseReportDateUniv is False, the company year range fills any unset date, and the
        ' date dialog is then always shown. Otherwise the dialog appears only when a date is
        ' unset.
        If UseReportDateUniv = False Then
            Dim RecFromTo As New ADODB.Recordset
            cmd = "SELECT yearfrom, yearto,prefix From company"
            RecFromTo.Open(cmd, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
            ' Under Option Strict Off the string "12:00:00 AM" converts to the default Date value.
            ' A date passed in as the default Date therefore counts as unset and gets replaced.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = RecFromTo.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RecFromTo.Fields("yearto").Value
                cdt1.AddDays(1)
                ' cdtppt gets the financial-year start only on this path. Elsewhere it keeps the
                ' default Date, and that value is still passed on to the report.
                cdtppt = RecFromTo.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RecFromTo.Close()
            ' A return value of 5 from the date dialog ends the function without building a report
            ' and without closing cn.
            If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Exit Function
            End If
        End If
        ' These are month-first strings because they are placed between # delimiters as date
        ' literals in the SQL built further down.
        cFromDate = Format(cdt1, "MM/dd/yyyy")
        cToDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        cmd = "|SL|PURCHASE, TRANSFERIN"
        SK_FrmCuspartyGridState = "PURCHASE TYPE"
        SK_FrmCuspartyColWidth = "2000"
        SK_FrmCuspartyassignBlank = "1"
        DateOptions = "INV DATE,|SL|REC DATE"
        ccValue = "SELECT TYPE"
        SK_FrmCuspartyValueList = "|SL|PUR VAL,NET PUR, ON AMT"
        RecTypeSQL = "SELECT PurchaseType.PurchaseType,PurchaseType.Sno FROM PurchaseType ORDER BY PurchaseType.PurchaseType"
        SK_TypeGridCaption = "PURCHASE TYPE, SNO"
        SK_TypeGridColWidth = "3000,1000"
        SK_TypeGridAssignBlank = "1,1"
        RecSampleCn.Open(RecTypeSQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        If RecSampleCn.RecordCount > 0 Then
            Call Sk_LoadCusparty(cmd, 1, "SELECT TYPE", "3000", "1", 1, cn, 0, "", "DAY WISE TOTAL", DateOptions, 1, SK_FrmCuspartyGridState, SK_FrmCuspartyColWidth, "1", 2, cn, SK_FrmCuspartyValueList, 1, SK_FrmCuspartyGridState, SK_FrmCuspartyColWidth, SK_FrmCuspartyassignBlank, 2, cn, RecTypeSQL, 0, SK_TypeGridCaption, SK_TypeGridColWidth, SK_TypeGridAssignBlank, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        Else
            Call Sk_LoadCusparty(cmd, 1, "SELECT TYPE", "3000", "1", 1, cn, 0, "", "DAY WISE TOTAL", DateOptions, 1, SK_FrmCuspartyGridState, SK_FrmCuspartyColWidth, "1", 2, cn, SK_FrmCuspartyValueList, 1, SK_FrmCuspartyGridState, SK_FrmCuspartyColWidth, SK_FrmCuspartyassignBlank, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function
        End If
        ' A first grid holding only its header row means nothing can be chosen, so the form is
        ' closed and the report abandoned.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            Exit Function
        End If
        x2 = 1
        ' And binds tighter than Or. Both rows ticked or both unticked gives x2 = 3, which covers
        ' purchase and transfer-in. Only row 1 ticked gives 1, which is purchase, and only row 2
        ' ticked gives 2, which is transfer-in. Debit notes are included in every case.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            x2 = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            x2 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            x2 = 2
        End If

        ' BySortingCriteria is inserted as a column name of purchase or transferin in the date
        ' filter. It is Invdate when row 1 of grid 2 is ticked, and sdate otherwise.
        BySortingCriteria = "sdate"
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            BySortingCriteria = "Invdate"
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            BySortingCriteria = "sdate"
        End If

        ' x3 takes the first ticked row of grid 3 (1, 2 or 3) and falls back to 3 when none is
        ' ticked.
        x3 = 3
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            x3 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            x3 = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
            x3 = 3
        End If
        PartyN = ""
        If RecSampleCn.RecordCount > 0 Then
            SerialNo = 0
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then Exit Function
            ' PartyN collects column 3 of every ticked purchase-type row, e.g. "4,7". A count of 0
            ' in SerialNo means nothing was ticked, and then every row is taken instead.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                    If PartyN = "" Then PartyN = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3) Else PartyN = PartyN & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    cGridSelectedTotalCnt = cGridSelectedTotalCnt + 1 : SerialNo = SerialNo + 1
                End If
            Next
            If SerialNo = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    ' On the first pass PartyN becomes "0", so the all-rows list starts with 0.
                    ' Three rows with codes 2, 5 and 9 give "0,2,5,9".
                    If PartyN = "" Then PartyN = 0
                    If PartyN = "" Then PartyN = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3) Else PartyN = PartyN & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    cGridSelectedTotalCnt = cGridSelectedTotalCnt + 1
                Next
            End If
        End If
        ' With no purchase types, PartyN is "0" rather than empty, so later IN clauses built from
        ' it still have a value.
        If PartyN = "" Then PartyN = 0
        If SK_FrmCusparty.Check1.Checked = True Then
            ByCrystalAccount = True
        Else
            ByCrystalAccount = False
        End If
        SK_FrmCusparty.Close()
        If x2 = 3 Then
            ' The union is wrapped in an outer SELECT DISTINCT so that a tax account used by
            ' purchases, transfers-in and debit notes alike appears only once.
            RecPurSQL = " select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where purchase." & BySortingCriteria & " between #" & cFromDate & "# and #" & cToDate & "# "
            RS = " select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where transferin." & BySortingCriteria & " between #" & cFromDate & "# and #" & cToDate & "# "
            RecDebSQL = " select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where debit.creditdate between #" & cFromDate & "# and #" & cToDate & "# "
            RecSexp = "select distinct acc_cd from (" & RecPurSQL & " union all " & RS & " union all " & RecDebSQL & ")"
        ElseIf x2 = 1 Then
            RecSexp = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where purchase." & BySortingCriteria & " between #" & cFromDate & "# and #" & cToDate & "#  Union all select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where debit.creditdate between #" & cFromDate & "# and #" & cToDate & "# "
        ElseIf x2 = 2 Then
            RecSexp = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where transferin." & BySortingCriteria & " between #" & cFromDate & "# and #" & cToDate & "#  Union all select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where debit.creditdate between #" & cFromDate & "# and #" & cToDate & "# "
        End If
        RecSampleR2.Open(RecSexp, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        RecS1 = ""
        ' RecS1 becomes the comma-separated list of tax account codes used in the period, e.g.
        ' "101,105,230". It is put into an IN clause below and is also passed on to the report.
        Do Until RecSampleR2.EOF = True
            If RecS1 = "" Then
                RecS1 = CStr(RecSampleR2.Fields("acc_cd").Value)
            Else
                RecS1 = RecS1 & "," & CStr(RecSampleR2.Fields("acc_cd").Value)
            End If
            RecSampleR2.MoveNext()
        Loop
        ' With no tax account in the period, a message is shown and the function returns Nothing,
        ' so nothing is pushed onto DispRecord.
        If RecS1 = "" Then
            MsgBox("No Transaction Exist", 0, Nothing)
        Else
            ' Only parties with accounttype 20 whose code appears in RecS1 are offered in the
            ' second pass of the form.
            cmd = "SELECT party.pname,party.pcode FROM party  WHERE party.accounttype=20 AND PCODE IN (" & RecS1 & ") ORDER BY party.pname"
            Call Sk_LoadCusparty(cmd, 0, "TAX, Code", "3000,800", "1,1", 1, cn, 0, "", "Show Tax Wise Qty", _
            "|SL|TRANSACTED TAX ONLY,WITHOUT ZERO RATED TAX", 1, "Select", "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
            SerialNo = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
            ' This follows the same rule as PartyN: ticked codes from column 3, or every code when
            ' none is ticked. cGridSelectedTotalCnt keeps growing from the first pass.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If BySortingOption = "" Then BySortingOption = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) Else BySortingOption = BySortingOption & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    cGridSelectedTotalCnt = cGridSelectedTotalCnt + 1
                    SerialNo = SerialNo + 1
                End If
            Next
            If SerialNo = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If BySortingOption = "" Then BySortingOption = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) Else BySortingOption = BySortingOption & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    cGridSelectedTotalCnt = cGridSelectedTotalCnt + 1
                    SerialNo = SerialNo + 1
                Next
            End If
            ' cRecSerApplied holds how many tax accounts the report will use. When nothing was
            ' ticked, this is all rows.
            cRecSerApplied = SerialNo
            CallMSHFlexGrid4 = False
            CallMSHFlexGrid3 = False
            ' The two rows of grid 2 set independent flags, so both, either or neither may be
            ' True.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then CallMSHFlexGrid4 = True
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then CallMSHFlexGrid3 = True
            If SK_FrmCusparty.Check1.Checked = True Then
                cIsUsingZeroQty = 1
            Else
                cIsUsingZeroQty = 0
            End If
            SK_FrmCusparty.Close()
            ' cn closes here because the report routine receives only constring and none of the
            ' recordsets opened on cn.
            cn.Close()
            ' DispStack is passed ByVal, so the new depth reaches the caller only through
            ' retval11. DispRecord is an array, so the writes below land in the caller's array.
            ' The row must fit within its bounds.
            DispStack = DispStack + 1
            ' Columns 1 to 18 hold the same values, in the same order, that are passed to
            ' PurchaseRegisterR_Org. Column 0 holds a label joined to 5 by the "|PMS|" marker.
            DispRecord(DispStack, 0) = "PURCHASE REGISTER A/C" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cFromDate
            DispRecord(DispStack, 4) = cToDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(x2)
            DispRecord(DispStack, 8) = BySortingCriteria
            DispRecord(DispStack, 9) = CStr(x3)
            DispRecord(DispStack, 10) = PartyN
            DispRecord(DispStack, 11) = CStr(ByCrystalAccount)
            DispRecord(DispStack, 12) = CStr(cdtppt)
            DispRecord(DispStack, 13) = BySortingOption
            DispRecord(DispStack, 14) = CStr(cIsUsingZeroQty)
            DispRecord(DispStack, 15) = CStr(CallMSHFlexGrid4)
            DispRecord(DispStack, 16) = CStr(CallMSHFlexGrid3)
            DispRecord(DispStack, 17) = CStr(RecS1)
            DispRecord(DispStack, 18) = cRecSerApplied

            Call PurchaseRegisterR_Org(myform, constring, cFromDate, cToDate, cdt1, cdt2, x2, BySortingCriteria, x3, PartyN, ByCrystalAccount, cdtppt, BySortingOption, cIsUsingZeroQty, CallMSHFlexGrid4, CallMSHFlexGrid3, RecS1, cRecSerApplied, LoginOperator, False)

            ' The result carries the new stack depth under key "1" and the filled record array
            ' under key "2".
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

End Class
