Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Builds the supplier-wise purchase register in Form11's grid from the choices
    ''' PurchaseRegisterParty collects. p_Dt1 and p_Dt2 bound the date column named by choicedate,
    ''' and mr is the minimum gross a supplier needs to be listed. calon picks the basis of each
    ''' combined column, and P_Tax is the comma list of tax account codes. A row is written for each
    ''' supplier with matching bills, then a yellow totals row. Each chosen tax account gets a block
    ''' of five columns, filled by re-running every purchase line through its taxplan rows.
    ''' </summary>
    Public Sub PurchaseRegisterPartysub(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal mr As Object, ByVal choicedate As Object, ByVal calon As Object, ByVal P_Tax As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field, a missing parameter row) is skipped.
        On Error GoTo 0

        Dim mSql As Object
        Dim TaxStr As Object
        ' Colcount is five columns per chosen tax account plus four. It sizes the per-account
        ' arrays and, with some slack, the heading array.
        Dim Colcount As Object
        Dim Arr As Object
        ' Annx holds the column headings from index 1, and grid column j later shows Annx(j + 1).
        Dim Annx As Object
        ' Index first counts headings, so it ends equal to the column count. It is then reset to 1
        ' and used as the grid row being written.
        Dim Index As Object
        Dim ArrPName As Object
        ' The plain arrays (ArrTax, ArrOnAmt, ArrNet, ArrPur, ArrComb) hold one supplier's amounts
        ' and are cleared for each supplier. The Tot arrays collect the same amounts over every
        ' listed supplier for the totals row. Slot k belongs to the k-th tax account in rsParty's
        ' pcode order.
        Dim ArrTax As Object
        Dim ArrTaxTot As Object
        Dim ArrOnAmt As Object
        Dim ArrOnAmtTot As Object
        Dim ArrNet As Object
        Dim ArrNetTot As Object
        Dim ArrPur As Object
        Dim ArrPurTot As Object
        Dim ArrComb As Object
        Dim ArrCombTot As Object
        ' GrandTotal sums each supplier row's On Amt+Tax cell.
        Dim GrandTotal As Object
        Dim SNO As Object
        ' These Object locals are late bound, so a sum such as TOTAL + Format(...) converts the
        ' formatted text back to a number and adds it; it does not join strings.
        Dim TOTAL As Object
        Dim CSHDISC As Object
        Dim FRT As Object
        Dim LEVIES As Object
        Dim TAXAMT As Object
        Dim ROFF As Object
        Dim TotalFreeDis As Object
        Dim ti1 As Object
        ' HIDE_HEADER takes mr, the minimum summed gross a supplier needs to get a row.
        Dim HIDE_HEADER As Object
        Dim ColIt As Object
        Dim LASTPACK As Object
        ' LNGshede is the text shown in the Product Code column.
        Dim LNGshede As Object
        ' FF becomes 1 when the parameter row has a medicinecode, which turns off the per-supplier
        ' product lookup.
        Dim FF As Object
        Dim RR As Object
        Dim PP As Object
        Dim PDF1 As Object
        Dim PDF As Object
        Dim dates As Object
        Dim PartyCode1 As Object
        Dim SNO11 As Object
        Dim PartyCode2 As Object
        Dim PARTY_NAME As Object
        Dim Discamt As Object
        Dim item_TOTAMT As Object
        Dim LngTempDisc As Object
        Dim lcTaxTotal As Object
        Dim item_PERC As Object
        Dim item_BILLQTY As Object
        Dim item_TAXINQTY As Object
        Dim item_RATE As Object
        Dim item_DISC As Object
        Dim item_mrp As Object
        Dim excisecst As Object
        Dim TaxAcc As Object
        Dim CALC2 As Object
        Dim CALC3 As Object
        Dim lcAddTotAmt6 As Object
        Dim TaxPerOnGrossAmountTot As Object
        Dim lctaxableamt6 As Object
        Dim lcNone As Object
        Dim TaxAcode As Object
        Dim AfterBefore As Object
        Dim TAXONRATE As Object
        Dim TAXONFREE As Object
        Dim CALCUALTEON As Object
        Dim LESSPERONAMT As Object
        Dim LngDistAmt As Object
        Dim lcTaxDisAmt6 As Object
        Dim ftSur As Object
        Dim LngTempAddDisc As Object
        Dim strsur As Object
        Dim lctotamt6 As Object
        Dim TaxInValue As Object
        Dim AddTot As Object
        ' The ntax values hold one supplier's GST split and are zeroed after its row is written.
        ' The ttax values keep running for the totals row.
        Dim ntaxsgst As Object
        Dim ttaxsgst As Object
        Dim ntaxigst As Object
        Dim ttaxigst As Object
        Dim ntaxcgst As Object
        Dim ttaxcgst As Object
        Dim ntaxcess As Object
        Dim ttaxcess As Object
        Dim item_ROUND As Object
        Dim OTHERCH As Object
        Dim OTHERCH1 As Object
        Dim OTHERCH3 As Object
        Dim OTHERCH4 As Object
        Dim OTHERCH2 As Object
        Dim GAMT As Object
        Dim F1 As Object
        Dim QRY As Object
        Dim errlog As New clsPmsErrorLog
        Dim mCon As New ADODB.Connection
        mCon.Open(constring)
        Dim rsBill As New ADODB.Recordset
        Dim rsBill1 As New ADODB.Recordset
        Dim rsParty As New ADODB.Recordset
        Dim rstaxplan As New ADODB.Recordset
        Dim RsParty4 As New ADODB.Recordset
        Dim FFT As New ADODB.Recordset
        Dim prsBILL As New ADODB.Recordset
        Dim RsDist As New ADODB.Recordset
        Dim RsSupplier As New ADODB.Recordset
        Dim RsParameter As New ADODB.Recordset
        Dim SA As Double
        Dim Cashdiscountamount1 As Double
        Dim Freight1 As Double
        Dim Otheradj As Double
        Dim GrossTot As Double
        Dim allproddisc As Double
        Dim Colin As Integer
        Dim ONAMT As Double
        Dim LngTempAddSur As Double
        Dim i As Integer
        Dim j As Integer
        Dim dblOnAmt As Double
        Dim dblTaxAmt As Double
        Dim dblOnAmtTot As Double
        Dim dblTaxAmtTot As Double
        Dim LngTaxOnPur4NotForAcChecked As Double
        Dim blnCheckMrp As Boolean
        Dim dblBillamtCount As Double
        Dim dblConsRate As Double
        Dim RsGst As New ADODB.Recordset
        Dim RsProduct1 As New ADODB.Recordset
        Dim lngcount As Integer
        Dim Sur As Double

        ' RsGst's count of taxplanstructure rows is read inside the tax loop. A zero count turns
        ' off the CGST/SGST/IGST/CESS split, so those columns stay at zero.
        mSql = "select count(structurename) as mr from taxplanstructure"
        If RsGst.State = 1 Then
            RsGst.Close()
        End If
        RsGst.Open(mSql, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' RsParameter supplies the LocalTaxName and CentralTaxName headings and the medicinecode
        ' text.
        mSql = "Select * from parameter"
        RsParameter.Open(mSql, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' TaxStr is only a subquery text. It selects serials of purchases that have at least one
        ' detail line whose taxper names a taxplan row for a chosen account. The bill queries
        ' embed it in an IN clause, so a bill with any such line is taken whole, and its
        ' bill-level amounts cover all of its lines.
        TaxStr = "SELECT DISTINCT purchasedetail.sno FROM taxplan INNER JOIN purchasedetail ON taxplan.taxname = purchasedetail.taxper WHERE taxplan.account in (" & P_Tax & ")"

        rsParty.Open("select count(*) as qq from  party where accounttype=20 and pcode in (" & P_Tax & ") ", mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' For example, three chosen codes that are accounttype 20 parties give Colcount 3 * 5 + 4
        ' = 19. A code in P_Tax that is not such a party gets no column.
        Colcount = rsParty.Fields("qq").Value * 5 + 4
        ReDim Arr(CInt(Colcount + 8))
        ' Annx needs 25 + 5n headings from index 1 for n accounts: 11 fixed, 5 per account and 14
        ' trailing. Colcount + 23 gives an upper bound of 27 + 5n, which covers them.
        ReDim Annx(CInt(Colcount + 23))

        If rsParty.State = 1 Then
            rsParty.Close()
        End If
        ' The pcode order here fixes the order of the five-column blocks. The same recordset is
        ' walked again several times to map a tax account to its slot by matching pname, so every
        ' walk relies on this one order.
        rsParty.Open("select party.pname from  party where accounttype=20 and pcode in (" & P_Tax & ") order by pcode", mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsParty.RecordCount > 0 Then
            rsParty.MoveFirst()
        End If

        ' Every accounttype 2 party is visited in name order, and each yields at most one grid
        ' row.
        RsSupplier.Open("select party.* from  party where accounttype=2 order by pname", mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        If RsSupplier.RecordCount > 0 Then
            RsSupplier.MoveFirst()
        End If

        ' Column headings
        Index = 1
        ' Headings 1 to 11 map to grid columns 0 to 10. These are the party name and address
        ' fields, the bstno and cstno values under the parameter's two tax names, then the
        ' supplier's Purchase, Exs & Ot, Disc and Free Val totals.
        Annx(Index) = "Name"
        Index = Index + 1
        Annx(Index) = "Address1"
        Index = Index + 1
        Annx(Index) = "Address2"
        Index = Index + 1
        Annx(Index) = "City"
        Index = Index + 1
        Annx(Index) = "DL No"
        Index = Index + 1
        Annx(Index) = RsParameter.Fields("LocalTaxName").Value
        Index = Index + 1
        Annx(Index) = RsParameter.Fields("CentralTaxName").Value
        Index = Index + 1
        Annx(Index) = "Purchase"
        Index = Index + 1
        Annx(Index) = "Exs & Ot"
        Index = Index + 1
        Annx(Index) = "Disc"
        Index = Index + 1
        Annx(Index) = "Free Val"

        ' Each tax account adds five headings in a fixed order; with two accounts, the blocks take
        ' columns 11-15 and 16-20. The fifth heading follows calon: 1 gives Pur. Val+name, 2 gives
        ' Net Pur+name, and any other value gives On Amt+name, matching how ArrComb is summed
        ' below.
        If rsParty.RecordCount > 0 Then
            rsParty.MoveFirst()
            While Not rsParty.EOF
                Index = Index + 1
                Annx(Index) = "Pur Val"
                Index = Index + 1
                Annx(Index) = "Net Pur"
                Index = Index + 1
                Annx(Index) = "On Amt"
                Index = Index + 1
                Annx(Index) = rsParty.Fields("pname").Value
                Index = Index + 1
                If calon = 1 Then
                    Annx(Index) = "Pur. Val+" + rsParty.Fields("pname").Value
                Else
                    If calon = 2 Then
                        Annx(Index) = "Net Pur+" + rsParty.Fields("pname").Value
                    Else
                        Annx(Index) = "On Amt+" + rsParty.Fields("pname").Value
                    End If
                End If
                rsParty.MoveNext()
            End While
        End If

        ' Fourteen trailing headings close the row. After them Index equals 25 + 5n, which becomes
        ' the column count; with two accounts that is 35 columns, with CESS in column 34.
        Index = Index + 1
        Annx(Index) = "Cash Disc"
        Index = Index + 1
        Annx(Index) = "Freight"
        Index = Index + 1
        Annx(Index) = "Other Adj"
        Index = Index + 1
        Annx(Index) = "Round Off"
        Index = Index + 1
        Annx(Index) = "Gross Amt"
        Index = Index + 1
        Annx(Index) = "On Amt(T)"
        Index = Index + 1
        Annx(Index) = "Tax(T)"
        Index = Index + 1
        Annx(Index) = "On Amt+Tax"
        Index = Index + 1
        Annx(Index) = "No of Bills"
        Index = Index + 1
        Annx(Index) = "Product Code"
        Index = Index + 1
        Annx(Index) = "CGST"
        Index = Index + 1
        Annx(Index) = "SGST"
        Index = Index + 1
        Annx(Index) = "IGST"
        Index = Index + 1
        Annx(Index) = "CESS"

        ' For n accounts, slots 1 to n hold amounts, and the output loops also read slot n + 1.
        ' Colcount (5n + 4) leaves room for that slot.
        ReDim ArrPName(CInt(Colcount))
        ReDim ArrTax(CInt(Colcount))
        ReDim ArrTaxTot(CInt(Colcount))
        ReDim ArrOnAmt(CInt(Colcount))
        ReDim ArrOnAmtTot(CInt(Colcount))
        ReDim ArrNet(CInt(Colcount))
        ReDim ArrNetTot(CInt(Colcount))
        ReDim ArrPur(CInt(Colcount))
        ReDim ArrPurTot(CInt(Colcount))
        ReDim ArrComb(CInt(Colcount))
        ReDim ArrCombTot(CInt(Colcount))

        ' Row 0 is the fixed heading row, and supplier rows start at row 1. Rows grows by one for
        ' each written supplier, so the four starting rows leave room for the blank gap and the
        ' totals row added at the end.
        Form11.MSHFlexGrid1.Rows = 4
        Form11.MSHFlexGrid1.set_Cols(Index)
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

        ' In MSFlexGrid, alignment 1 is left-centre and 7 is right-centre. The text columns 0-6 go
        ' left and the amount columns 7-8 go right.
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

        ' Columns 9 up to the second-last get width 1500 and right alignment, which covers the tax
        ' blocks, the trailing amounts and Product Code. The last column is set left here, but the
        ' calls that follow for the last four columns set it back to right.
        For i = 9 To Index - 2
            Form11.MSHFlexGrid1.set_ColWidth(i, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(i, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentfixed(i, 7)
        Next i
        Form11.MSHFlexGrid1.set_ColWidth(Index - 1, 2000)
        Form11.MSHFlexGrid1.set_ColAlignment(Index - 1, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(Index - 1, 1)

        ' Grid column j shows Annx(j + 1), because the headings were stored from index 1.
        For j = 0 To Index - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, j, Annx(j + 1))
        Next

        ' The last four columns are CGST, SGST, IGST and CESS. Setting them after the loops above
        ' leaves all four right-aligned at width 1500.
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.get_Cols - 4, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.get_Cols - 3, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.get_Cols - 2, 1500)
        Form11.MSHFlexGrid1.set_ColWidth(Form11.MSHFlexGrid1.get_Cols - 1, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.get_Cols - 4, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.get_Cols - 4, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.get_Cols - 3, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.get_Cols - 3, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.get_Cols - 2, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.get_Cols - 2, 7)
        Form11.MSHFlexGrid1.set_ColAlignment(Form11.MSHFlexGrid1.get_Cols - 1, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Form11.MSHFlexGrid1.get_Cols - 1, 7)

        ' From here on, Index is the grid row for the next supplier written.
        Index = 1
        j = 0

        Form11.Label3.Font = New Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, FontStyle.Bold)
        Form11.Text = "|| Purchase Register (Supplier Wise) ||"

        ' The caption shows dates as dd/MM/yy, while the queries use the MM/dd/yyyy text in p_Dt1
        ' and p_Dt2.
        Form11.Label3.Text = "Purchase  Register (Supplier Wise) From : " & Format(cdt1, "dd/MM/yy") & " To:" & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Today, "dd/MM/yy")

        ' Report-wide totals start at zero. SA, OTHERCH2, allproddisc, ti1, GAMT, the OTHERCH
        ' values and the ttax values feed only the totals row. TOTAL, TAXAMT, Discamt, CSHDISC,
        ' FRT, LEVIES, ROFF and GrossTot are cleared after each supplier row.
        GrandTotal = 0
        SNO = 0
        TOTAL = 0
        GrossTot = 0
        SA = 0
        Cashdiscountamount1 = 0
        Freight1 = 0
        Otheradj = 0
        CSHDISC = 0
        FRT = 0
        LEVIES = 0
        allproddisc = 0
        Colin = 0
        TAXAMT = 0
        ROFF = 0
        TotalFreeDis = 0
        ti1 = 0
        lngcount = 0

        ' HIDE_HEADER comes from the "Having Gross Greater && Equal To" box, and 0 lists every
        ' supplier with bills. For example, mr 5000 drops a supplier whose bills sum to 4200
        ' gross, and that supplier then adds nothing to any total.
        HIDE_HEADER = mr
        ColIt = 1
        ' The whole-report arrays are zeroed once here, and ColIt ends one past the last account.
        If rsParty.RecordCount > 0 Then
            rsParty.MoveFirst()
            While Not rsParty.EOF
                ArrTaxTot(ColIt) = 0
                ArrOnAmtTot(ColIt) = 0
                ArrCombTot(ColIt) = 0
                ArrNetTot(ColIt) = 0
                ArrPurTot(ColIt) = 0
                ColIt = ColIt + 1
                rsParty.MoveNext()
            End While
        End If

        LASTPACK = ""
        LNGshede = ""
        FF = 0

        ' A non-empty medicinecode is shown in the Product Code column for every supplier, and FF
        ' = 1 skips the per-supplier product lookup.
        If Len(RsParameter.Fields("medicinecode").Value.ToString) > 0 Then
            LNGshede = LTrim(RTrim(RsParameter.Fields("medicinecode").Value))
            FF = 1
        End If

        While Not RsSupplier.EOF
            ' AbsolutePosition 1 marks the first supplier, which opens the progress window. For
            ' each later supplier, a True result from pmsProcessStatus closes the window and the
            ' connection and leaves before Form11.Show, with the rows written so far still in the
            ' grid.
            RR = RsSupplier.AbsolutePosition
            PP = RR

            PDF1 = "Purchase Register Supplier Report From :" & " " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(PP) = 1 Then
                PDF = pmsSetProcess("Please Wait !!! Preparing Report.....", PDF1)
            Else
                If pmsProcessStatus(PDF, "") Then
                    pmsCloseProcess(PDF)
                    If mCon.State = 1 Then
                        mCon.Close()
                    End If
                    Exit Sub
                End If
            End If

            dates = "Gathering Information....."

            PartyCode1 = RsSupplier.Fields("pcode").Value

            If rsBill.State = 1 Then
                rsBill.Close()
            End If
            On Error GoTo 0
            ' The # delimiters make p_Dt1 and p_Dt2 date literals, so they must be in MM/dd/yyyy
            ' order, as PurchaseRegisterParty formats them. choicedate names the filtered column
            ' (sdate or Invdate). Str puts a space before a positive number, which LTrim removes:
            ' Str(42) gives " 42", and the query uses 42.
            rsBill.Open("select purchase.* from  purchase where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and  Purchase.sno in (" & TaxStr & ") and pcode=" & LTrim(RTrim(Str(PartyCode1))) & ")", mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If prsBILL.State = 1 Then
                prsBILL.Close()
            End If
            ' This uses the same filter as rsBill. aa1 is the gross sum tested against
            ' HIDE_HEADER, and nobill fills the No of Bills column.
            prsBILL.Open("select sum(gross) as aa1, count(*) as nobill from  purchase where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and  Purchase.sno in (" & TaxStr & ") and pcode=" & LTrim(RTrim(Str(PartyCode1))) & ")", mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            On Error Resume Next

            If rsBill.RecordCount > 0 Then
                rsBill.MoveFirst()
            End If

            ' Each supplier starts with its per-account amounts cleared and the account names
            ' reloaded; ColIt again ends at n + 1.
            ColIt = 1
            If rsParty.RecordCount > 0 Then
                rsParty.MoveFirst()
                While Not rsParty.EOF
                    ArrPName(ColIt) = rsParty.Fields("pname").Value
                    ArrTax(ColIt) = 0
                    ArrOnAmt(ColIt) = 0
                    ArrNet(ColIt) = 0
                    ArrPur(ColIt) = 0
                    ArrComb(ColIt) = 0
                    ColIt = ColIt + 1
                    rsParty.MoveNext()
                End While
            End If

            ' A SUM over no rows is NULL, so a supplier without bills counts as 0 gross. With mr
            ' above zero that supplier is skipped, and with mr 0 its empty rsBill writes no row.
            dblBillamtCount = 0
            If prsBILL.RecordCount > 0 Then
                If Not IsDBNull(prsBILL.Fields("aa1").Value) Then
                    dblBillamtCount = Val(prsBILL.Fields("aa1").Value)
                End If
            End If

            If ((HIDE_HEADER > 0 And dblBillamtCount >= HIDE_HEADER) Or HIDE_HEADER = 0) Then

                Do Until rsBill.EOF

                    ' Every bill writes its party details into the same grid row, so the row keeps
                    ' the last bill's values.
                    SNO11 = rsBill.Fields("sno").Value
                    PartyCode2 = rsBill.Fields("pcode").Value

                    If RsParty4.State = 1 Then
                        RsParty4.Close()
                    End If
                    mSql = "select * from party where pcode=" & PartyCode2
                    RsParty4.Open(mSql, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    ' Column 0 is the party name followed by a comma and the city when the city is
                    ' not blank; a party A in city B shows "A, B".
                    If RsParty4.RecordCount > 0 Then
                        PARTY_NAME = ""
                        PARTY_NAME = PARTY_NAME + RsParty4.Fields("pname").Value
                        If Len(LTrim(RTrim(RsParty4.Fields("city").Value))) > 0 Then
                            PARTY_NAME = PARTY_NAME + ", " + RsParty4.Fields("city").Value
                        End If
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 0, PARTY_NAME)

                        If RsDist.State = 1 Then
                            RsDist.Close()
                        End If
                        ' The district name goes to column 3, but the city written just after
                        ' replaces it, so column 3 ends up showing the city.
                        mSql = "select * from district where districtno=" & RsParty4.Fields("partydistrict").Value
                        RsDist.Open(mSql, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        If RsDist.RecordCount > 0 Then
                            Form11.MSHFlexGrid1.set_TextMatrix(Index, 3, RsDist.Fields("districtname").Value)
                        End If

                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 1, RsParty4.Fields("address1").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 2, RsParty4.Fields("address2").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 3, RsParty4.Fields("city").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 4, RsParty4.Fields("dlno").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 5, RsParty4.Fields("bstno").Value)
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 6, RsParty4.Fields("cstno").Value)
                    Else
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 0, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 1, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 2, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 3, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 4, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 5, "  ")
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, 6, "  ")
                    End If

                    ' These bill-level amounts build this supplier's Disc (proddis), Purchase
                    ' (total plus kotamt, rounded to two decimals per bill) and Exs & Ot
                    ' (exciseamt) cells. allproddisc, SA and OTHERCH2 build the matching totals.
                    ' For example, total 1000.004 with kotamt 20 adds 1020.00.
                    Discamt = Discamt + rsBill.Fields("proddis").Value

                    TOTAL = TOTAL + Format(rsBill.Fields("total").Value + rsBill.Fields("kotamt").Value, "#########0.00")
                    allproddisc = allproddisc + rsBill.Fields("proddis").Value
                    SA = SA + Format(rsBill.Fields("total").Value + rsBill.Fields("kotamt").Value, "#########0.00")
                    TAXAMT = TAXAMT + rsBill.Fields("exciseamt").Value
                    ROFF = ROFF + rsBill.Fields("roundedoff").Value

                    i = 7
                    If rsBill1.State = 1 Then
                        rsBill1.Close()
                    End If
                    ' Detail lines are fetched by the bill's sno as text, with any quote doubled,
                    ' so O'1 becomes O''1.
                    rsBill1.Open("select purchasedetail.* from  purchasedetail  where sno ='" & Replace(LTrim(RTrim(SNO11)), "'", "''") & "'", mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If rsBill1.RecordCount > 0 Then
                        rsBill1.MoveFirst()
                    End If
                    ' Each detail line is run through its tax plan to rebuild its taxable amount
                    ' and tax, which are then credited to the chosen accounts' columns.
                    Do Until rsBill1.EOF
                        item_TOTAMT = rsBill1.Fields("total").Value
                        LngTempDisc = rsBill1.Fields("discountamount").Value
                        lcTaxTotal = 0
                        item_PERC = rsBill1.Fields("taxper").Value
                        item_BILLQTY = rsBill1.Fields("qtybilled").Value
                        item_TAXINQTY = rsBill1.Fields("qtyfree").Value
                        item_RATE = rsBill1.Fields("purchaserate").Value
                        item_DISC = rsBill1.Fields("discountper").Value
                        ' The consumer rate is orgmrp when nonzero, otherwise mrp; orgmrp 0 with
                        ' mrp 120 gives 120. blnCheckMrp starts False for every line so that the
                        ' line's On Amt enters On Amt(T) only once.
                        item_mrp = 0
                        item_mrp = rsBill1.Fields("orgmrp").Value

                        blnCheckMrp = False
                        If item_mrp <> 0 Then
                            dblConsRate = item_mrp
                        Else
                            dblConsRate = rsBill1.Fields("mrp").Value
                        End If

                        ' Excise and CST suffered form a per-unit amount, which is added for each
                        ' billed unit when a tax row's taxonrate is 1.
                        excisecst = rsBill1.Fields("Excise").Value + rsBill1.Fields("CstSuffered").Value

                        ' Free Val adds rate times free quantity for every line; rate 10 with 3
                        ' free adds 30, whatever the tax rows say.
                        TotalFreeDis = TotalFreeDis + item_RATE * item_TAXINQTY

                        ' All taxplan rows named by the line's taxper are fetched in orderby
                        ' order, because later rows can build on tax from earlier ones. The LEFT
                        ' JOIN keeps rows without a structure entry, leaving their GSTTYPE NULL.
                        mSql = "select distinct taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" + Replace(LTrim(RTrim(item_PERC)), "'", "''") + "' order by orderby"

                        If rstaxplan.State = 1 Then
                            rstaxplan.Close()
                        End If
                        rstaxplan.Open(mSql, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If rstaxplan.RecordCount > 0 Then
                            rstaxplan.MoveFirst()
                            TaxAcc = rstaxplan.Fields("account").Value
                        End If
                        ' Per-line accumulators start at zero. lcAddTotAmt6 and lcTaxTotal total
                        ' the tax of earlier rows, TaxPerOnGrossAmountTot keeps the first nonzero
                        ' such total, and ONAMT is the amount last taxed.
                        ONAMT = 0.0#
                        CALC2 = 0
                        CALC3 = 0
                        LngTempAddSur = 0.0#
                        lcAddTotAmt6 = 0
                        TaxPerOnGrossAmountTot = 0
                        lcTaxTotal = 0
                        lctaxableamt6 = 0
                        lcNone = 0
                        Sur = 0

                        Do While Not rstaxplan.EOF
                            lcNone = lcNone + lcAddTotAmt6
                            TaxAcode = rstaxplan.Fields("taxsur").Value
                            AfterBefore = rstaxplan.Fields("afterbefore").Value
                            TAXONRATE = rstaxplan.Fields("taxonrate").Value
                            TAXONFREE = rstaxplan.Fields("taxonfree").Value
                            CALCUALTEON = rstaxplan.Fields("calculateon").Value
                            LESSPERONAMT = rstaxplan.Fields("lessperonamt").Value

                            ' With taxonrate 1, the base is purchase rate times billed quantity,
                            ' plus free quantity when taxonfree is set. The discount is
                            ' lcTaxDisAmt6 when positive, otherwise discountper percent of rate
                            ' times billed quantity. For example, rate 10, 20 billed, 2 free,
                            ' taxonfree set and 5% give base 220 and discount 10.
                            If TAXONRATE = 1 Then
                                If TAXONFREE = False Then
                                    lctaxableamt6 = item_RATE * item_BILLQTY
                                    LngDistAmt = item_RATE * item_BILLQTY
                                Else
                                    lctaxableamt6 = item_RATE * (item_BILLQTY + item_TAXINQTY)
                                    LngDistAmt = item_RATE * item_BILLQTY
                                End If
                                If lcTaxDisAmt6 > 0 Then
                                    LngTempDisc = lcTaxDisAmt6
                                Else
                                    LngTempDisc = (LngDistAmt * item_DISC) / 100
                                End If
                            Else
                                ' Taxonrate 2 uses consumer rate times quantity, and 3 backs the
                                ' tax out of the consumer rate with 100/(100 + percent): 112 at
                                ' 12% gives 100 per unit, and 5 billed give 500. Both clear the
                                ' discount. Any other value keeps the base and discount left by
                                ' the previous row of this line.
                                If TAXONRATE = 2 Then
                                    If TAXONFREE = False Then
                                        lctaxableamt6 = dblConsRate * item_BILLQTY
                                    Else
                                        lctaxableamt6 = dblConsRate * (item_BILLQTY + item_TAXINQTY)
                                    End If
                                    LngTempDisc = 0
                                Else
                                    If TAXONRATE = 3 Then
                                        If TAXONFREE = False Then
                                            lctaxableamt6 = (100 / (100 + Val(rstaxplan.Fields("percent").Value)) * dblConsRate) * item_BILLQTY
                                        Else
                                            lctaxableamt6 = (100 / (100 + Val(rstaxplan.Fields("percent").Value)) * dblConsRate) * (item_BILLQTY + item_TAXINQTY)
                                        End If
                                        LngTempDisc = 0
                                    End If
                                End If
                            End If

                            ' Calculateon 2 taxes the base alone, while any other value adds the
                            ' tax of earlier rows. If a first row takes 5% of 1000 (50), a next
                            ' row with calculateon 1 works on 1050.
                            If CALCUALTEON = 2 Then
                                lctaxableamt6 = lctaxableamt6
                            Else
                                lctaxableamt6 = lctaxableamt6 + lcAddTotAmt6
                            End If

                            ' Lessperonamt cuts the base by that percent, so 1000 with 35 leaves
                            ' 650.
                            If LESSPERONAMT <> 0 Then
                                lctaxableamt6 = lctaxableamt6 - (lctaxableamt6 * LESSPERONAMT) / 100
                            End If

                            ' For purchase-rate bases, excise is added per billed unit; excisecst
                            ' 2 with 50 billed adds 100.
                            If TAXONRATE = 1 Then
                                If excisecst <> 0 Then
                                    lctaxableamt6 = lctaxableamt6 + excisecst * item_BILLQTY
                                End If
                            End If

                            If ftSur > 0 Then
                                LngTempDisc = LngTempDisc - ((LngTempDisc * ftSur) / 100)
                            End If

                            ' strsur becomes this row's tax, and it is the amount credited to the
                            ' account's Tax column and GST split.
                            strsur = 0
                            lctotamt6 = lctaxableamt6
                            LngTempAddSur = lctotamt6

                            ' Rows with a negative percent are skipped entirely. They give no tax
                            ' and no column credit, and ONAMT keeps its earlier value.
                            If Val(rstaxplan.Fields("percent").Value) >= 0 Then
                                ' A taxsur 2 row levies its percent on tax already computed rather
                                ' than on the amount. The base is TaxPerOnGrossAmountTot when
                                ' calculateon is 2, otherwise lcTaxTotal; 12% of 120 tax gives
                                ' 14.40.
                                If rstaxplan.Fields("taxsur").Value = 2 Then
                                    If CALCUALTEON = 2 Then
                                        LngTempAddSur = TaxPerOnGrossAmountTot
                                    Else
                                        LngTempAddSur = lcTaxTotal
                                    End If
                                End If
                                If rstaxplan.Fields("afterbefore").Value = 1 Then
                                    i = CInt(LngTempAddSur - LngTempDisc)
                                Else
                                    i = CInt(LngTempAddSur)
                                End If
                                ' Afterbefore 1 taxes the amount after discount, and other values
                                ' tax it before. With afterbefore 1, base 1000, discount 50 and
                                ' 12%, strsur is 114, ONAMT 950 and lctotamt6 1114.
                                If rstaxplan.Fields("afterbefore").Value = 1 Then
                                    ' A taxsur 3 row lowers lctotamt6 and collects into Sur and
                                    ' LngTempAddDisc, leaving strsur 0 and ONAMT unchanged. A
                                    ' matching account column therefore gets purchase and net
                                    ' amounts but no tax from that row.
                                    If rstaxplan.Fields("taxsur").Value = 3 Then
                                        Sur = lcTaxTotal - Sur + (((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100)
                                        LngTempAddDisc = LngTempAddDisc + ((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100
                                        lctotamt6 = lctotamt6 - ((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100
                                    Else
                                        ' lcTaxTotal subtracts the current Sur before adding this
                                        ' row's tax, while lcAddTotAmt6 adds the plain tax that
                                        ' later rows compound on.
                                        lcTaxTotal = lcTaxTotal - Sur + (((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100)
                                        lcAddTotAmt6 = lcAddTotAmt6 + ((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100
                                        strsur = ((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100
                                        lctotamt6 = lctotamt6 + ((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100
                                        ONAMT = LngTempAddSur - LngTempDisc
                                    End If
                                Else
                                    If rstaxplan.Fields("taxsur").Value = 3 Then
                                        Sur = lcTaxTotal - Sur + (((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100)
                                        LngTempAddDisc = LngTempAddDisc + ((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100
                                        lctotamt6 = lctotamt6 - ((LngTempAddSur - LngTempDisc) * rstaxplan.Fields("percent").Value) / 100
                                    Else
                                        lcTaxTotal = lcTaxTotal - Sur + ((LngTempAddSur * rstaxplan.Fields("percent").Value) / 100)
                                        lcAddTotAmt6 = lcAddTotAmt6 + ((LngTempAddSur * rstaxplan.Fields("percent").Value) / 100)
                                        strsur = ((LngTempAddSur * rstaxplan.Fields("percent").Value) / 100)
                                        lctotamt6 = lctotamt6 + ((LngTempAddSur * rstaxplan.Fields("percent").Value) / 100)
                                        ONAMT = LngTempAddSur
                                    End If
                                End If

                                ' TaxPerOnGrossAmountTot keeps the first nonzero lcAddTotAmt6 of
                                ' the line, so a later taxsur 2 row with calculateon 2 works on
                                ' that first tax only.
                                If TaxPerOnGrossAmountTot = 0 Then
                                    TaxPerOnGrossAmountTot = lcAddTotAmt6
                                End If
                                If rstaxplan.Fields("taxsur").Value = 1 Then
                                    LngTempAddSur = lctotamt6
                                Else
                                    If rstaxplan.Fields("taxsur").Value = 3 Then
                                        LngTempAddSur = lctotamt6
                                    End If
                                End If

                                TaxInValue = 0
                                ' A positive TAXINQTY makes the credited tax a per-unit amount
                                ' instead: 10 billed at 2.5 give 25. ONAMT and the running totals
                                ' keep the percentage figures.
                                TaxInValue = IIf(IsDBNull(rstaxplan.Fields("TAXINQTY").Value), 0, rstaxplan.Fields("TAXINQTY").Value)

                                If TaxInValue > 0 Then
                                    strsur = 0
                                    strsur = item_BILLQTY * rstaxplan.Fields("TAXINQTY").Value
                                End If

                                ' RsParty4, whose supplier details are already in the grid, is
                                ' reopened on the tax row's account to find that account's column.
                                If RsParty4.State = 1 Then
                                    RsParty4.Close()
                                End If
                                mSql = "select * from party where pcode=" & rstaxplan.Fields("account").Value
                                RsParty4.Open(mSql, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                AddTot = 0

                                ' The column slot is found by walking rsParty and matching pname,
                                ' with ColIt counting the position. An account not chosen gets no
                                ' credit, though its tax still feeds the running totals of later
                                ' rows.
                                ColIt = 1
                                If rsParty.RecordCount > 0 Then
                                    rsParty.MoveFirst()
                                End If

                                Do While Not rsParty.EOF
                                    If RsParty4.Fields("pname").Value = rsParty.Fields("pname").Value Then
                                        ' The GST split runs only when taxplanstructure has rows
                                        ' and GSTTYPE is set. GSTTYPE 0 goes to SGST, 1 to IGST, 2
                                        ' to CGST and 4 to CESS, and any other value to none of
                                        ' them. Each amount is rounded to two decimals before it
                                        ' is added.
                                        If RsGst.Fields("mr").Value > 0 Then
                                            If Not IsDBNull(rstaxplan.Fields("GSTTYPE").Value) Then
                                                If Val(rstaxplan.Fields("GSTTYPE").Value) = 0 Then
                                                    ntaxsgst = Val(ntaxsgst) + CDbl(Format(Val(strsur), "########0.00"))
                                                    ttaxsgst = Val(ttaxsgst) + CDbl(Format(Val(strsur), "########0.00"))
                                                ElseIf Val(rstaxplan.Fields("GSTTYPE").Value) = 1 Then
                                                    ntaxigst = Val(ntaxigst) + CDbl(Format(Val(strsur), "########0.00"))
                                                    ttaxigst = Val(ttaxigst) + CDbl(Format(Val(strsur), "########0.00"))
                                                ElseIf Val(rstaxplan.Fields("GSTTYPE").Value) = 2 Then
                                                    ntaxcgst = Val(ntaxcgst) + CDbl(Format(Val(strsur), "########0.00"))
                                                    ttaxcgst = Val(ttaxcgst) + CDbl(Format(Val(strsur), "########0.00"))
                                                ElseIf Val(rstaxplan.Fields("GSTTYPE").Value) = 4 Then
                                                    ntaxcess = Val(ntaxcess) + CDbl(Format(Val(strsur), "########0.00"))
                                                    ttaxcess = Val(ttaxcess) + CDbl(Format(Val(strsur), "########0.00"))
                                                End If
                                            End If
                                        End If
                                        ArrTax(ColIt) = ArrTax(ColIt) + Format(strsur, "########0.00")
                                        ArrTaxTot(ColIt) = ArrTaxTot(ColIt) + Format(strsur, "########0.00")

                                        ' Only the first matched tax row of a line adds ONAMT to
                                        ' On Amt(T). A line with a CGST row and an SGST row both
                                        ' on 1000 therefore adds 1000 once, not 2000.
                                        If Not blnCheckMrp Then
                                            LngTaxOnPur4NotForAcChecked = LngTaxOnPur4NotForAcChecked + Format(ONAMT, "#########0.00")
                                            blnCheckMrp = True
                                        End If

                                        ' On Amt, Pur Val (line total) and Net Pur (total +
                                        ' excisecstamt - discountamount) are credited for every
                                        ' matched tax row. A line under two chosen accounts adds
                                        ' its total to both accounts' Pur Val. Total 1000,
                                        ' excisecstamt 20 and discount 50 give Net Pur 970.
                                        ArrOnAmt(ColIt) = ArrOnAmt(ColIt) + Format(ONAMT, "#########0.00")
                                        ArrOnAmtTot(ColIt) = ArrOnAmtTot(ColIt) + Format(ONAMT, "#########0.00")
                                        ArrPur(ColIt) = ArrPur(ColIt) + Format(rsBill1.Fields("total").Value, "########0.00")
                                        ArrPurTot(ColIt) = ArrPurTot(ColIt) + Format(rsBill1.Fields("total").Value, "########0.00")
                                        ArrNet(ColIt) = ArrNet(ColIt) + Format(rsBill1.Fields("total").Value + rsBill1.Fields("excisecstamt").Value - rsBill1.Fields("discountamount").Value, "########0.00")
                                        ArrNetTot(ColIt) = ArrNetTot(ColIt) + Format(rsBill1.Fields("total").Value + rsBill1.Fields("excisecstamt").Value - rsBill1.Fields("discountamount").Value, "########0.00")

                                        ' The combined column adds the tax to the basis calon
                                        ' picks: 1 uses Pur Val, 2 uses Net Pur, and any other
                                        ' value uses On Amt. Net Pur 970 with tax 116.40 gives
                                        ' 1086.40.
                                        If calon = 1 Then
                                            ArrComb(ColIt) = ArrComb(ColIt) + Format((rsBill1.Fields("total").Value + strsur), "#########0.00")
                                            ArrCombTot(ColIt) = ArrCombTot(ColIt) + Format((rsBill1.Fields("total").Value + strsur), "#########0.00")
                                        Else
                                            If calon = 2 Then
                                                ArrComb(ColIt) = ArrComb(ColIt) + Format((rsBill1.Fields("total").Value + rsBill1.Fields("excisecstamt").Value - rsBill1.Fields("discountamount").Value + strsur), "#########0.00")
                                                ArrCombTot(ColIt) = ArrCombTot(ColIt) + Format((rsBill1.Fields("total").Value + rsBill1.Fields("excisecstamt").Value - rsBill1.Fields("discountamount").Value + strsur), "#########0.00")
                                            Else
                                                ArrComb(ColIt) = ArrComb(ColIt) + Format(ONAMT + strsur, "#########0.00")
                                                ArrCombTot(ColIt) = ArrCombTot(ColIt) + Format(ONAMT + strsur, "#########0.00")
                                            End If
                                        End If

                                    End If
                                    ColIt = ColIt + 1
                                    rsParty.MoveNext()
                                Loop

                            End If
                            rstaxplan.MoveNext()
                        Loop
                        rsBill1.MoveNext()

                    Loop

                    item_ROUND = item_ROUND + 1
                    ' Bill-level adjustments are read once per bill, not per line. CSHDISC, FRT,
                    ' LEVIES and GrossTot fill this supplier's Cash Disc, Freight, Other Adj and
                    ' Gross Amt cells, while the OTHERCH values and GAMT build the totals row.
                    CSHDISC = CSHDISC + rsBill.Fields("cashdiscountamount").Value
                    OTHERCH = OTHERCH + rsBill.Fields("cashdiscountamount").Value
                    FRT = FRT + rsBill.Fields("frieght").Value
                    OTHERCH1 = OTHERCH1 + rsBill.Fields("frieght").Value
                    LEVIES = LEVIES + rsBill.Fields("otheradj").Value
                    OTHERCH3 = OTHERCH3 + rsBill.Fields("otheradj").Value
                    OTHERCH4 = OTHERCH4 + rsBill.Fields("roundedoff").Value
                    OTHERCH2 = OTHERCH2 + rsBill.Fields("exciseamt").Value
                    GrossTot = GrossTot + rsBill.Fields("gross").Value
                    GAMT = GAMT + rsBill.Fields("gross").Value

                    rsBill.MoveNext()

                Loop

                ' Only a supplier with at least one bill gets a row; otherwise Index and Rows stay
                ' where they are.
                If (rsBill.RecordCount > 0) Then

                    Form11.MSHFlexGrid1.set_TextMatrix(Index, 7, Format(TOTAL, "########0.00"))
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, 8, Format(TAXAMT, "########0.00"))
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, 9, Format(Discamt, "########0.00"))
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, 10, Format(TotalFreeDis, "########0.00"))

                    ' ti1 carries the free value into the totals row before the per-supplier value
                    ' is cleared.
                    ti1 = ti1 + TotalFreeDis

                    TotalFreeDis = 0
                    TOTAL = 0
                    Discamt = 0
                    TAXAMT = 0

                    If rsParty.RecordCount > 0 Then
                        rsParty.MoveFirst()
                    End If

                    ' The block for account F1 starts at column 11 + 5(F1 - 1) and holds Pur Val,
                    ' Net Pur, On Amt, tax and combined. ColIt is n + 1 here, so the loop runs
                    ' once more than there are accounts. With two accounts it writes 11-15, 16-20
                    ' and an extra 21-25 from the spare slot.
                    i = 10
                    item_ROUND = 1
                    F1 = item_ROUND
                    Do While F1 <= ColIt
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ArrPur(F1)), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 1, Format(Val(ArrNet(F1)), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 2, Format(Val(ArrOnAmt(F1)), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 3, Format(Val(ArrTax(F1)), "########0.00"))
                        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 4, Format(Val(ArrComb(F1)), "########0.00"))
                        dblTaxAmt = dblTaxAmt + Val(ArrTax(F1))
                        F1 = F1 + 1
                        item_ROUND = item_ROUND + 5
                    Loop
                    ' Stepping back five puts Cash Disc on the extra block's first column, 11 +
                    ' 5n, so the trailing values overwrite that block and line up with their
                    ' headings; with two accounts, Cash Disc lands in column 21.
                    item_ROUND = item_ROUND - 5
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(CSHDISC, "########0.00"))
                    CSHDISC = 0
                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(FRT, "########0.00"))
                    FRT = 0
                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(LEVIES, "########0.00"))
                    LEVIES = 0
                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(ROFF, "########0.00"))
                    ROFF = 0
                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(GrossTot, "########0.00"))
                    GrossTot = 0
                    item_ROUND = item_ROUND + 1
                    ' On Amt(T) is the sum of each line's first-credited ONAMT, and Tax(T) sums
                    ' this row's account tax cells. On Amt+Tax adds the two and also feeds
                    ' GrandTotal.
                    dblOnAmt = LngTaxOnPur4NotForAcChecked
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(dblOnAmt, "########0.00"))
                    dblOnAmtTot = dblOnAmtTot + dblOnAmt
                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(dblTaxAmt, "########0.00"))
                    dblTaxAmtTot = dblTaxAmtTot + dblTaxAmt
                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(dblOnAmt + dblTaxAmt, "########0.00"))

                    GrandTotal = GrandTotal + Format(dblOnAmt + dblTaxAmt, "########0.00")

                    item_ROUND = item_ROUND + 1
                    ' No of Bills comes from prsBILL, which counts with the same date and tax
                    ' filter as the bills summed above.
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, prsBILL.Fields("nobill").Value)

                    ' Without a medicinecode, Product Code lists this supplier's product packs
                    ' from all its purchases, with no date or tax filter, in pno1 order. An empty
                    ' pack, or one equal to the previous pack, is skipped, so packs A, A, B, A
                    ' give "A,B,A".
                    If FF = 0 Then
                        LNGshede = ""
                        QRY = "SELECT DISTINCT purchasedetail.pno1, product.prodpack FROM (purchasedetail LEFT JOIN product ON purchasedetail.pno1=product.pno1) LEFT JOIN purchase ON purchasedetail.sno=purchase.sno Where purchase.Pcode= " & Str(PartyCode1) & " ORDER BY purchasedetail.pno1"

                        If FFT.State = 1 Then
                            FFT.Close()
                        End If
                        FFT.Open(QRY, mCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If FFT.RecordCount > 0 Then
                            FFT.MoveFirst()
                            LASTPACK = ""

                            Do While Not FFT.EOF
                                If LASTPACK <> FFT.Fields("PRODPACK").Value And FFT.Fields("PRODPACK").Value <> "" Then
                                    If LNGshede = "" Then
                                        LNGshede = LNGshede + FFT.Fields("PRODPACK").Value
                                    Else
                                        LNGshede = LNGshede + "," + FFT.Fields("PRODPACK").Value
                                    End If
                                    LASTPACK = ""
                                    LASTPACK = FFT.Fields("PRODPACK").Value
                                End If
                                FFT.MoveNext()
                            Loop
                        End If
                    End If
                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, LNGshede)

                    item_ROUND = item_ROUND + 1
                    ' The last four cells are this supplier's CGST, SGST, IGST and CESS, in the
                    ' same order as the headings.
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ntaxcgst), "########0.00"))

                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ntaxsgst), "########0.00"))

                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ntaxigst), "########0.00"))

                    item_ROUND = item_ROUND + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ntaxcess), "########0.00"))

                    ' The per-supplier GST, On Amt and tax values are cleared only after a row is
                    ' written, so the next supplier starts from zero.
                    ntaxcgst = 0
                    ntaxsgst = 0
                    ntaxigst = 0
                    ntaxcess = 0
                    dblOnAmt = 0
                    dblTaxAmt = 0
                    LngTaxOnPur4NotForAcChecked = 0

                    ' Each written supplier adds one row, which keeps Rows three ahead of Index.
                    Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
                    Index = Index + 1

                End If

            End If

            RsSupplier.MoveNext()
        End While

        ' The totals row goes two rows below the next free row. With 5 suppliers written, Index is
        ' 6 and the totals sit in row 8 labelled "TOTAL : 5", with Rows at 10 and rows 6 and 7
        ' blank.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        Index = Index + 2

        ' cellbackcolor colours only the current cell, so Row and Col are set before each cell is
        ' coloured.
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = 0
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, 0, "TOTAL : " & LTrim(RTrim(Str(Index - 3))))

        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = 7
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, 7, Format(SA, "########0.00"))

        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = 8
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, 8, Format(OTHERCH2, "########0.00"))

        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = 9
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, 9, Format(allproddisc, "########0.00"))

        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = 10
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, 10, Format(ti1, "########0.00"))

        If rsParty.RecordCount > 0 Then
            rsParty.MoveFirst()
        End If

        i = 10
        item_ROUND = 1
        F1 = item_ROUND

        ' The totals use the same block layout as the supplier rows, including the extra block
        ' that the trailing totals then overwrite.
        Do While F1 <= ColIt
            Form11.MSHFlexGrid1.Row = Index
            Form11.MSHFlexGrid1.Col = i + item_ROUND
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(ArrPurTot(F1), "########0.00"))

            Form11.MSHFlexGrid1.Row = Index
            Form11.MSHFlexGrid1.Col = i + item_ROUND + 1
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 1, Format(ArrNetTot(F1), "########0.00"))

            Form11.MSHFlexGrid1.Row = Index
            Form11.MSHFlexGrid1.Col = i + item_ROUND + 2
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 2, Format(ArrOnAmtTot(F1), "########0.00"))

            Form11.MSHFlexGrid1.Row = Index
            Form11.MSHFlexGrid1.Col = i + item_ROUND + 3
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 3, Format(ArrTaxTot(F1), "########0.00"))

            Form11.MSHFlexGrid1.Row = Index
            Form11.MSHFlexGrid1.Col = i + item_ROUND + 4
            Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
            Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND + 4, Format(ArrCombTot(F1), "########0.00"))

            F1 = F1 + 1
            item_ROUND = item_ROUND + 5
        Loop

        ' Stepping back five again aligns the trailing totals with Cash Disc at column 11 + 5n.
        item_ROUND = item_ROUND - 5
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(OTHERCH, "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(OTHERCH1, "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(OTHERCH3, "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(OTHERCH4, "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(GAMT, "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(dblOnAmtTot, "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(dblTaxAmtTot, "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(GrandTotal, "########0.00"))
        ' Adding 3 steps past No of Bills and Product Code, which stay blank in the totals row, to
        ' CGST. With two accounts the CGST total lands in column 31.
        item_ROUND = item_ROUND + 3
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ttaxcgst), "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ttaxsgst), "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ttaxigst), "########0.00"))
        item_ROUND = item_ROUND + 1
        Form11.MSHFlexGrid1.Row = Index
        Form11.MSHFlexGrid1.Col = i + item_ROUND
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.set_TextMatrix(Index, i + item_ROUND, Format(Val(ttaxcess), "########0.00"))

        ' The form is shown only after every supplier has been processed. The progress window and
        ' the connection are then closed.
        Form11.Show()
        pmsCloseProcess(PDF)
        If mCon.State = 1 Then
            mCon.Close()
        End If

    End Sub

End Class
