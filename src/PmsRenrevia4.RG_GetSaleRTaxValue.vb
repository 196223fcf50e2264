Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Rebuilds temp3 with one row per sale and/or transfer-out invoice dated p_Dt1 to p_Dt2. stype
    ''' = 1 picks sales and ttype = 1 picks transfers. Each row gets the invoice's tax accounts,
    ''' taxable amounts and taxes as Chr(13)-joined lists, their totals, its type in string1 and the
    ''' adjustvalue fromno in string2.
    ''' </summary>
    Public Sub RG_GetSaleRTaxValue(ByVal constring As Object, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal calon As Object, ByVal Series As Object, ByVal stype As Object, ByVal ttype As Object)
        On Error GoTo ErrHandler

        Dim cnconnection As ADODB.Connection
        Dim rstemp3 As ADODB.Recordset
        Dim rsiref As ADODB.Recordset
        Dim rsdsum As ADODB.Recordset
        Dim strsql As Object
        Dim stry As Object

        Dim taxonamt As Object
        Dim accname As Object
        Dim accnames As Object
        Dim taxamt As Object
        Dim ttaxamt As Object
        Dim ttaxonamt As Object

        Dim va As Object
        Dim Errlog As New clsPmsErrorLog
        Dim acconamts As Object
        Dim acctaxes As Object

        cnconnection = New ADODB.Connection
        cnconnection.Open(constring)
        rstemp3 = New ADODB.Recordset
        rsiref = New ADODB.Recordset
        rsdsum = New ADODB.Recordset

        ' Every run starts from an empty temp3, so the table holds only this run's invoices.
        cnconnection.Execute("delete * from temp3")
        ' Static cursor with lock type 2 so AddNew and Update can write rows below.
        rstemp3.Open("select * from temp3", cnconnection, 3, 2)

        If Series = "" Then
            If stype = 1 And ttype <> 1 Then
                strsql = "SELECT 'SALE' as ptype, invno from sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  ORDER BY invdate"
            ElseIf ttype = 1 And stype <> 1 Then
                strsql = "SELECT 'TOUT' as ptype, invno from Transferout where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# ORDER BY invdate"
            ElseIf stype = 1 And ttype = 1 Then
                ' Series, when given, is raw SQL condition text and filters only the sale half. In
                ' the union the ORDER BY sorts by ptype first, so all 'SALE' rows come before
                ' 'TOUT' rows.
                strsql = "SELECT 'SALE' as ptype, invno, invdate from sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  union " & _
                          "SELECT 'TOUT' as ptype, invno, invdate from Transferout where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  order by ptype,invdate"
            End If
        Else
            If stype = 1 And ttype <> 1 Then
                strsql = "SELECT 'SALE' as ptype, invno from sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and  (" & Series & ") ORDER BY invdate"
            ElseIf ttype = 1 And stype <> 1 Then
                strsql = "SELECT 'TOUT' as ptype, invno from Transferout where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# ORDER BY invdate"
            ElseIf stype = 1 And ttype = 1 Then
                strsql = "SELECT 'SALE' as ptype, invno, invdate from sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and (" & Series & ") union " & _
                         "SELECT 'TOUT' as ptype, invno, invdate from Transferout where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  order by ptype,invdate"
            End If
        End If
        ' Up to here any error jumps to ErrHandler and is raised to the caller.
        rsiref.Open(strsql, cnconnection, 3, ADODB.LockTypeEnum.adLockUnspecified)

        ' In the loop a field that cannot be read or compared (no adjustvalue row, a number tested
        ' against "") is skipped and the invoice's row is still written.
        On Error Resume Next
        Do While Not rsiref.EOF
            If rsiref("ptype").Value = "SALE" Then
                ' The type code passed here, 1 for a sale and 2 for a transfer out, is the same
                ' Type value the Invtaxdetail query below filters on.
                SK_InvTaxDetail(rsiref("invno").Value, constring, 1)
            ElseIf rsiref("ptype").Value = "TOUT" Then
                SK_InvTaxDetail(rsiref("invno").Value, constring, 2)
            End If
            If rsdsum.State = 1 Then rsdsum.Close()
            If rsiref("ptype").Value = "SALE" Then
                rsdsum.Open("Select * From Invtaxdetail Where Invno = '" & Replace(rsiref("invno").Value & "", "'", "''") & "' And Type = 1", cnconnection, 3)
            Else
                rsdsum.Open("Select * From Invtaxdetail Where Invno = '" & Replace(rsiref("invno").Value & "", "'", "''") & "' And Type = 2", cnconnection, 3)
            End If

            va = rsdsum.RecordCount
            ' The lists and totals are reset for each invoice, so nothing carries over between
            ' rows.
            accnames = ""
            acconamts = ""
            acctaxes = ""
            ttaxonamt = 0
            ttaxamt = 0
            Do While Not rsdsum.EOF
                If rsdsum.Fields("Accountname").Value <> "" Then
                    accname = rsdsum.Fields("Accountname").Value
                Else
                    accname = "BLANK"
                End If
                If rsdsum.Fields("TaxOnAmt").Value <> "" Then
                    ' The format gives plain two-decimal text with no separators. Example: 1234.5
                    ' becomes "1234.50", which Val reads back whole when the totals are summed.
                    taxonamt = Format(rsdsum.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    taxonamt = "0.00"
                End If
                If rsdsum.Fields("TaxAmt").Value <> "" Then
                    taxamt = Format(rsdsum.Fields("TaxAmt").Value, "########0.00")
                Else
                    taxamt = "0.00"
                End If
                ' Values join with Chr(13), so the three lists line up position by position.
                ' Example: rows A 100 18 and B 200 36 give "A\rB", "100.00\r200.00" and
                ' "18.00\r36.00", with totals 300 and 54.
                If accnames = "" Then
                    accnames = accname
                Else
                    accnames = accnames & Chr(13) & accname
                End If
                If acconamts = "" Then
                    acconamts = taxonamt
                Else
                    acconamts = acconamts & Chr(13) & taxonamt
                End If
                If acctaxes = "" Then
                    acctaxes = taxamt
                Else
                    acctaxes = acctaxes & Chr(13) & taxamt
                End If
                ' Totals add the rounded text of each row, not the raw field values.
                ttaxonamt = Val(ttaxonamt) + Val(taxonamt)
                ttaxamt = Val(ttaxamt) + Val(taxamt)
                rsdsum.MoveNext()
            Loop

            ' A row is added even when the invoice has no tax detail. In that case the lists are
            ' empty and both totals are 0.
            rstemp3.AddNew()
            rstemp3.Fields("InvNo").Value = rsiref.Fields("invno").Value
            rstemp3.Fields("AccName").Value = accnames
            rstemp3.Fields("AccOnAmt").Value = acconamts
            rstemp3.Fields("AccTax").Value = acctaxes
            rstemp3.Fields("TotalOnTaxAmt").Value = ttaxonamt
            rstemp3.Fields("TotalTaxAmt").Value = ttaxamt
            rstemp3.Fields("string1").Value = rsiref.Fields("ptype").Value

            If rsdsum.State = 1 Then rsdsum.Close()

            ' Sales are matched to adjustvalue rows with totype Distribution, and transfers to
            ' rows with totype TransferOut.
            If rsiref("ptype").Value = "SALE" Then stry = "Distribution" Else stry = "TransferOut"

            strsql = "SELECT fromno FROM adjustvalue where tono='" & Replace(rsiref("invno").Value & "", "'", "''") & "' and type=15 and totype='" & stry & "'"
            rsdsum.Open(strsql, cnconnection, 3)

            ' Only the first matching adjustvalue row's fromno is stored.
            rstemp3("string2").Value = rsdsum.Fields("fromno").Value

            rstemp3.Update()
            rsiref.MoveNext()
        Loop
        If cnconnection.State = 1 Then cnconnection.Close()
        Exit Sub
' Error details are copied before the connection is closed, so the close cannot overwrite them
' before they are raised again.
ErrHandler:
        Dim errNum As Integer = Err.Number
        Dim errSrc As String = Err.Source
        Dim errDesc As String = Err.Description
        If Not cnconnection Is Nothing Then
            If cnconnection.State = 1 Then cnconnection.Close()
        End If
        Err.Raise(errNum, errSrc, errDesc)
    End Sub

End Class
