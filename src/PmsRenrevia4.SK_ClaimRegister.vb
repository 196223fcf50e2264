' Fills the form's MSHFlexGrid with a claim register for the range cdt1 to cdt2, reading records
' from P_Rsource over a connection opened from constring. Grouping relies on records arriving
' ordered by Party and then by Claimno, because only a change from the previous record starts a
' new group. Each new party gets a yellow heading row, and each new claim gets a row with its
' number and date. Every record adds one line of invoice and product detail. Claim, party and
' grand totals are built by reading the amount cells just written back through Val, and they are
' emitted when the party or claim changes and once more after the loop. Progress is handled by
' pmsSetProcess, pmsProcessStatus and pmsCloseProcess, and WriteUserlog records the report on both
' the early-exit path and the normal path.
Partial Public Class PmsRenrevia4
    Public Sub SK_ClaimRegister(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Rsource As Object, ByVal P_TParty As Object, ByVal LoginOperator As String)

        ' Any runtime error moves execution on to the next statement, so a failing grid call,
        ' field read or database step does not stop the report; later lines still run with
        ' whatever values the variables hold.
        On Error Resume Next
        Dim clsErr As New clsPmsErrorLog

        ' The connection stays open for the whole report and is closed either on the early exit
        ' inside the loop or after the grid is finished.
        Dim clsConw As New ADODB.Connection
        clsConw.Open(constring)
        Dim clsRsw As New ADODB.Recordset

        Dim sString As String, ssql As String
        Dim iPending As Integer

        Dim sInvno As String, dInvdate As Date, sEndUser As String
        Dim sClaimno As String, dClaimDate As Date
        Dim sProcessName As String
        Dim sSNO As String, dSDATE As Date

        Dim sSupplier, sproduct, sSupplierOld, sproductOld As String
        Dim dRate As Double
        Dim dTotalQty As Double
        Dim dTotalQtyGT As Double
        Dim dTotalCTns As Double

        Dim TotalRowCtr As Integer, iHead As Integer, lCtr As Long

        Dim sRate As String, sCases As String, sQty As String

        Dim iMonthlyBinGT As Integer
        Dim iMonthlyBinSubTotal As Integer
        Dim iMonthlyBinCtr As Integer
        Dim iMonthlyBinDay As Integer
        Dim sMonthlyBinGT() As String
        Dim sMonthlyBinSubTotal() As String
        Dim sMonthlyBinCtr() As String
        Dim sMonthlyBinDay() As String
        Dim dTotalMonthlyGT As Double
        Dim dTotalMonthlyGTST As Double
        Dim dTotalMonthlyQty As Double

        Dim sCaseTotal, sQtyTotal, sAmtTotal, sParty1, spartyold As String
        Dim dPartyAmt, dPartyAmtTotal, dPartyAmtGT As Double

        Dim sChkCustomer, sCustomerOld As String
        Dim dCustTotalQty As Double
        Dim dCustTotalAmt As Double
        Dim sCustomer As String
        Dim spur As String
        Dim iTempRow As Integer
        Dim iVal As Integer

        Dim iSno As Integer
        Dim sSdate, sSdate1 As String, sPurDate As String, sInvno1, sSuppTemp, sSuppTemp1 As String, sAmt, sRC As String
        Dim sCmrate, sStockist As String, sPnumber, sPdate As String
        Dim dGrossAmt As Double, dCMAmount, dCMRateDiff As Double
        Dim dTotalGrossAmt As Double, dTotalCMAmt, dSupportedCMAmount, dTotalSupportedCM As Double
        Dim dTotaldisAmt, dDisAmount, dTotalExcessAmt As Double
        Dim sZCode As String, sCode As String

        Dim crClaimDate, crClaimNo, crInvoiceNo, crInvoiceDate, crSno, crSdate, crProductName, crClaimMatter As String
        Dim crSettledAmt, CrSettledDate, CrSettledRemarks As String
        Dim crClaimAmt As Double, CrTotalData As Integer, CrTotalInvCount As Integer, crPartyCount As Integer, CrTotalParty As Integer
        Dim crClaimNoOld As String
        Dim sCrSettleDate, sCrSettleRemarks As String


        Dim sCrPartyFirst, sCrPartyOld, crErrInfo, crSubProcessName, sCheck As String
        Dim dCRTotalClaimAmt, dCrSettledAmt As Double, dCrGrandClaimAmt, dCrTotalSettledAmt, dCrGrandSettledAmt As Double

        Dim iFormMode As Object
        Dim iTemp As Integer

        If iFormMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Text = "|| Claim Register (Other Report) ||"

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' Both dates are shown as day/month/two-digit year, and the first 200 characters of this
        ' label text are what WriteUserlog receives.
        myform.Label3.Text = "Claim Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            ' The grid is rebuilt from scratch with row 0 as the header, and Rows is set to 2,
            ' although the first party heading later resets Rows before adding its own row.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(13)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "SUPPLIER NAME / CLAIM NO")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            ' In the flex grid's alignment settings 1 is left-centre and 7 is right-centre; PUR
            ' INVNO and the amount columns 8 and 10 use 7.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "CLAIM DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1300)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "PUR INVNO")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "INV DATE")
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "PUR SNO")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "S DATE")
            .MSHFlexGrid1.set_ColWidth(5, 1100)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(6, 2500)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "CLAIM MATTER")
            .MSHFlexGrid1.set_ColWidth(7, 3000)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "CLAIM AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "CLAIM REMARKS")
            .MSHFlexGrid1.set_ColWidth(9, 3000)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "SETTLED AMT")
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 11, "SETTLED DATE")
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColAlignment(11, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 12, "SETTLED REMARKS")
            .MSHFlexGrid1.set_ColWidth(12, 3000)
            .MSHFlexGrid1.set_ColAlignment(12, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(12, 1)

            clsRsw = Nothing

            clsRsw = New ADODB.Recordset
            ' A static cursor makes RecordCount return the real number of rows and gives
            ' AbsolutePosition for the progress test, so the loop runs only when the count is
            ' above zero.
            clsRsw.Open(P_Rsource, clsConw, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            CrTotalInvCount = clsRsw.RecordCount
            If CrTotalInvCount > 0 Then
                Do While Not clsRsw.EOF

                    lCtr = clsRsw.AbsolutePosition
                    sProcessName = "Claim Register Other Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' AbsolutePosition is 1 on the first record, which opens the progress
                    ' window. On later records pmsProcessStatus is polled, and a True result
                    ' closes the recordset and connection, writes the log entry, closes the
                    ' progress window and leaves the method.
                    If Val(lCtr) = 1 Then
                        iTemp = pmsSetProcess("Please Wait !!! Preparing Report.....", sProcessName)
                    Else
                        If pmsProcessStatus(iTemp, "") Then
                            clsRsw.Close()
                            clsRsw = Nothing
                            clsConw.Close()
                            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
                            Call pmsCloseProcess(iTemp)
                            Exit Sub
                        End If
                    End If

                    crSubProcessName = "Gathering Information....."
                    sCrPartyFirst = clsRsw.Fields("Party").Value

                    ' sCrPartyOld starts empty, so the first record with a non-empty Party always
                    ' counts as a party change.
                    If sCrPartyFirst <> sCrPartyOld Then
                        ' Before the new party heading, the previous party's open claim is closed;
                        ' CrTotalData is that claim's number of detail lines. With one line,
                        ' TotalRowCtr still points at that line's row and the totals go there;
                        ' with more lines, they go on a fresh row at the grid's end. A row is
                        ' appended in both cases.
                        If CrTotalData > 0 Then

                            If CrTotalData > 1 Then
                                TotalRowCtr = .MSHFlexGrid1.Rows
                            End If
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                            .MSHFlexGrid1.row = TotalRowCtr
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            ' Only this party-change path labels the claim total row "TOTAL : " in
                            ' bold; for a single-line claim this text lands in column 0 of the
                            ' claim's own row, where the claim number was written.
                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 0, "TOTAL : ")

                            .MSHFlexGrid1.row = TotalRowCtr
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True

                            .MSHFlexGrid1.row = TotalRowCtr
                            .MSHFlexGrid1.col = 10
                            .MSHFlexGrid1.cellfontbold = True

                            ' Column 8 gets the claim's summed amount, and columns 9 to 12 get the
                            ' Remarks, settled amount, settled date and Stmatter values stored
                            ' when the claim started. The "########0.00" format has no digit
                            ' grouping (1234.5 becomes 1234.50), so Val can read the cell back in
                            ' full.
                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 8, Format(Val(dCRTotalClaimAmt), "########0.00"))
                            If Not IsDBNull(LTrim(RTrim(sSNO))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 9, sSNO)
                            End If
                            If Not IsDBNull(LTrim(RTrim(dRate))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 10, Format(Val(dRate), "########0.00"))
                            End If
                            If Not IsDBNull(LTrim(RTrim(sCrSettleDate))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 11, sCrSettleDate)
                            End If
                            If Not IsDBNull(LTrim(RTrim(sCrSettleRemarks))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 12, sCrSettleRemarks)
                            End If


                            ' Totals are taken from the grid text just written. dCrSettledAmt
                            ' gathers the party's claim amounts from column 8, and
                            ' dCrTotalSettledAmt gathers its settled amounts from column 10. The
                            ' two Grand variables run across all parties and are never reset.
                            dCrSettledAmt = Val(dCrSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 8))
                            dCrGrandClaimAmt = Val(dCrGrandClaimAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 8))

                            dCrTotalSettledAmt = Val(dCrTotalSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 10))
                            dCrGrandSettledAmt = Val(dCrGrandSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 10))

                        End If
                        ' A party total row appears only when the party had more than one claim,
                        ' because crPartyCount rises once per new claim number.
                        If crPartyCount > 1 Then

                            TotalRowCtr = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = TotalRowCtr + 1

                            .MSHFlexGrid1.Row = TotalRowCtr
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 0, "PARTY TOTAL : ")

                            .MSHFlexGrid1.Row = TotalRowCtr
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 8, Format(Val(dCrSettledAmt), "########0.00"))

                            .MSHFlexGrid1.Row = TotalRowCtr
                            .MSHFlexGrid1.Col = 10
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 10, Format(Val(dCrTotalSettledAmt), "########0.00"))

                        End If

                        ' For every party after the first, crPartyCount is above zero, so
                        ' TotalRowCtr moves to the grid's end and the next line leaves one blank
                        ' spacer row. For the first party TotalRowCtr is still 0, so Rows becomes
                        ' 1, leaving only the header before the party row is added at index 1.
                        If crPartyCount > 0 Then
                            TotalRowCtr = .MSHFlexGrid1.Rows
                        End If

                        .MSHFlexGrid1.Rows = TotalRowCtr + 1

                        TotalRowCtr = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = TotalRowCtr + 1

                        ' The party name goes in column 0 with a yellow background, and
                        ' CrTotalParty counts these headings for the grand-total test after the
                        ' loop.
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 0, clsRsw.Fields("Party").Value)
                        CrTotalParty = CrTotalParty + 1

                        .MSHFlexGrid1.Row = TotalRowCtr
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                        ' Per-party counters restart here. Clearing crClaimNoOld makes the party's
                        ' first claim count as new, unless its number evaluates to 0 through Val.
                        dCrSettledAmt = 0 : CrTotalData = 0 : crPartyCount = 0 : dCRTotalClaimAmt = 0 : dCrTotalSettledAmt = 0
                        crClaimNo = "" : crClaimNoOld = ""

                    End If

                    sCrPartyOld = clsRsw.Fields("Party").Value
                    crClaimNo = clsRsw.Fields("Claimno").Value

                    ' Claim numbers are compared through Val, so two numbers with the same leading
                    ' numeric value, such as "12" and "12A", are treated as one claim.
                    If Val(crClaimNo) <> Val(crClaimNoOld) Then
                        ' This closes the previous claim of the same party the same way as at a
                        ' party change, but without the "TOTAL : " label or bold cells.
                        If CrTotalData > 0 Then
                            If CrTotalData > 1 Then
                                TotalRowCtr = .MSHFlexGrid1.Rows
                            End If
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 8, Format(Val(dCRTotalClaimAmt), "########0.00"))
                            If Not IsDBNull(LTrim(RTrim(sSNO))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 9, sSNO)
                            End If
                            If Not IsDBNull(LTrim(RTrim(dRate))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 10, Format(Val(dRate), "########0.00"))
                            End If
                            If Not IsDBNull(LTrim(RTrim(sCrSettleDate))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 11, sCrSettleDate)
                            End If
                            If Not IsDBNull(LTrim(RTrim(sCrSettleRemarks))) Then
                                .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 12, sCrSettleRemarks)
                            End If


                            dCrSettledAmt = Val(dCrSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 8))
                            dCrGrandClaimAmt = Val(dCrGrandClaimAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 8))

                            dCrTotalSettledAmt = Val(dCrTotalSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 10))
                            dCrGrandSettledAmt = Val(dCrGrandSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 10))

                        End If

                        ' A new claim's first row holds the claim number and date in columns 0 and
                        ' 1, and the detail fields of this same record are written to the same row
                        ' further down.
                        TotalRowCtr = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = TotalRowCtr + 1

                        If Not IsDBNull(clsRsw.Fields("Claimno").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 0, clsRsw.Fields("Claimno").Value)
                        End If
                        If Not IsDBNull(clsRsw.Fields("Claimdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 1, Format(clsRsw.Fields("Claimdate").Value, "dd/MM/yy"))
                        End If

                        ' Remarks, settledamount, Settleddate and Stmatter are held in sSNO,
                        ' dRate, sCrSettleDate and sCrSettleRemarks until the claim closes, since
                        ' they appear on its total row; a DBNull becomes an empty string or 0.
                        If Not IsDBNull(clsRsw.Fields("Remarks").Value) Then
                            sSNO = clsRsw.Fields("Remarks").Value
                        Else
                            sSNO = ""
                        End If

                        If Not IsDBNull(clsRsw.Fields("settledamount").Value) Then
                            dRate = clsRsw.Fields("settledamount").Value
                        Else
                            dRate = 0
                        End If

                        If Not IsDBNull(clsRsw.Fields("Settleddate").Value) Then
                            sCrSettleDate = clsRsw.Fields("Settleddate").Value
                        Else
                            sCrSettleDate = ""
                        End If

                        If Not IsDBNull(clsRsw.Fields("Stmatter").Value) Then
                            sCrSettleRemarks = clsRsw.Fields("Stmatter").Value
                        Else
                            sCrSettleRemarks = ""
                        End If

                        ' The claim total and line count restart, and crPartyCount counts this
                        ' claim toward the party-total test.
                        dCRTotalClaimAmt = 0 : CrTotalData = 0
                        crPartyCount = crPartyCount + 1
                    Else
                        ' Each further line of the same claim gets its own new row, with columns 0
                        ' and 1 left empty.
                        TotalRowCtr = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = TotalRowCtr + 1
                    End If

                    ' This is stored after the comparison, so the next record is compared with
                    ' this one.
                    crClaimNoOld = clsRsw.Fields("Claimno").Value

                    ' Detail columns 2 to 8 are filled only for non-null fields, so a null field
                    ' leaves its cell empty.
                    If Not IsDBNull(clsRsw.Fields("Invno").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 2, clsRsw.Fields("Invno").Value)
                    End If
                    If Not IsDBNull(clsRsw.Fields("Invdate").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 3, Format(clsRsw.Fields("Invdate").Value, "dd/MM/yy"))
                    End If

                    If Not IsDBNull(clsRsw.Fields("Sno").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 4, clsRsw.Fields("Sno").Value)
                    End If
                    If Not IsDBNull(clsRsw.Fields("Sdate").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 5, Format(clsRsw.Fields("Sdate").Value, "dd/MM/yy"))
                    End If

                    If Not IsDBNull(clsRsw.Fields("Product").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 6, clsRsw.Fields("Product").Value)
                    End If

                    If Not IsDBNull(clsRsw.Fields("Matter").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 7, clsRsw.Fields("Matter").Value)
                    End If

                    If Not IsDBNull(clsRsw.Fields("Amount").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 8, Format(clsRsw.Fields("Amount").Value, "########0.00"))
                    End If

                    ' Example: a claim with lines of 100 and 50 ends with dCRTotalClaimAmt 150 and
                    ' CrTotalData 2, so 150.00 goes on a new row. A claim with a single line of
                    ' 100 has 100.00 written back into that line's own column 8.
                    dCRTotalClaimAmt = Val(dCRTotalClaimAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 8))

                    CrTotalData = CrTotalData + 1

                    crSubProcessName = sCrPartyFirst & "-" & crClaimNo

                    clsRsw.MoveNext()
                Loop

                ' After the last record, the open claim and party are closed exactly as in the
                ' claim-change branch and the party-total block, since no later change will
                ' trigger them.
                If CrTotalData > 0 Then
                    If CrTotalData > 1 Then
                        TotalRowCtr = .MSHFlexGrid1.Rows
                    End If

                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                    .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 8, Format(Val(dCRTotalClaimAmt), "########0.00"))
                    If Not IsDBNull(LTrim(RTrim(sSNO))) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 9, sSNO)
                    End If
                    If Not IsDBNull(LTrim(RTrim(dRate))) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 10, Format(Val(dRate), "########0.00"))
                    End If
                    If Not IsDBNull(LTrim(RTrim(sCrSettleDate))) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 11, sCrSettleDate)
                    End If
                    If Not IsDBNull(LTrim(RTrim(sCrSettleRemarks))) Then
                        .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 12, sCrSettleRemarks)
                    End If


                    dCrSettledAmt = Val(dCrSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 8))
                    dCrGrandClaimAmt = Val(dCrGrandClaimAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 8))

                    dCrTotalSettledAmt = Val(dCrTotalSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 10))
                    dCrGrandSettledAmt = Val(dCrGrandSettledAmt) + Val(.MSHFlexGrid1.get_TextMatrix(TotalRowCtr, 10))

                End If
                If crPartyCount > 1 Then

                    TotalRowCtr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = TotalRowCtr + 1

                    .MSHFlexGrid1.Row = TotalRowCtr
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 0, "PARTY TOTAL : ")

                    .MSHFlexGrid1.Row = TotalRowCtr
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 8, Format(Val(dCrSettledAmt), "########0.00"))

                    .MSHFlexGrid1.Row = TotalRowCtr
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 10, Format(Val(dCrTotalSettledAmt), "########0.00"))

                End If

                ' A grand total is shown only when more than one party heading was written, and
                ' one blank row comes before it.
                If CrTotalParty > 1 Then
                    TotalRowCtr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = TotalRowCtr + 1

                    TotalRowCtr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = TotalRowCtr + 1

                    .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 0, "GRAND TOTAL : ")

                    .MSHFlexGrid1.Row = TotalRowCtr
                    .MSHFlexGrid1.Col = 0
                    ' Each CellBackColor call colours the cell picked by the Row/Col pair set just
                    ' before it, so columns 0, 8 and 10 of the grand-total row turn yellow.
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 8, Format(Val(dCrGrandClaimAmt), "########0.00"))

                    .MSHFlexGrid1.Row = TotalRowCtr
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(TotalRowCtr, 10, Format(Val(dCrGrandSettledAmt), "########0.00"))

                    .MSHFlexGrid1.Row = TotalRowCtr
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                End If

            End If

            ' State 1 is adStateOpen, so the recordset is closed only if it is still open.
            If Not IsNothing(clsRsw) Then
                If clsRsw.State = 1 Then clsRsw.Close()
                clsRsw = Nothing
            End If

            ' The selection returns to the first data row, one trailing row is added, and row 0
            ' stays fixed as the header.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1

            ' The log entry uses the form caption and the first 200 characters of the range label,
            ' the same call as on the early exit.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' When there were no records, pmsSetProcess was never called and iTemp is still 0
            ' here.
            Call pmsCloseProcess(iTemp)
        End With
        clsConw.Close()
        clsRsw = Nothing
        ' Forcing a collection here lets the dropped ADO wrapper objects be finalized now rather
        ' than at some later collection.
        GC.Collect()
    End Sub
End Class
