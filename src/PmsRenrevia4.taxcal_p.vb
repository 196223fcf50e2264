' Works out the tax on one item line from a named tax plan, whose rows are read in their stored
' order from the taxplan table over ADO. Each row picks a base from rate, MRP or MRP with the
' rate's tax removed, and applies its percentage to that base. A row can build on totals left by
' earlier rows (the running total, the first total and a held snapshot), so row order matters. The
' result is the running total, or, when an account id is passed, only the amounts of rows posted
' to that account. Every path closes the recordset and the connection before returning.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports ADODB
Partial Public Class PmsRenrevia4

    Function taxcal_p(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String,
                   ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        On Error GoTo 0
        Dim ErrObj As New clsPmsErrorLog
        ' With a connection string, a new connection is opened here; otherwise the caller's Con is
        ' used, and because it is the same object it is closed on return as well.
        Dim con1 As New ADODB.Connection
        If constring <> "" Then
            con1.Open(constring)
        Else
            con1 = Con
        End If
        Dim FTotssL, FTotssR, FTotssP As Double
        Dim ExTot, discpercamount, discpercamt As Double
        Dim Lprg, Ldisc As Double
        Dim withdisc As Double
        Dim Sql1 As String
        Dim LRecordCount As Integer
        Dim Ls, lpostpttd, lsurpostpttd, prgcalcamt As String
        Dim lDiscount As String
        Dim LAddl As Double
        Dim Lcrate As String
        ' Totssr is the running sum of row amounts and the default result; Totssp keeps the first
        ' nonzero running total; ExTot holds a snapshot of Totssr for rows that use calculateon 3.
        Dim Totssr, Totssp, discpercent As Double
        Dim ADORs1 As New ADODB.Recordset
        Totssp = 0
        discpercamount = 0
        Totssr = 0
        ExTot = 0
        ' Single quotes in the plan name are doubled so the name stays inside the SQL literal;
        ' ordering by orderby fixes the sequence in which rows build on earlier totals.
        Sql1 = "select taxplan.* from  taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby"
        ADORs1 = Nothing
        ADORs1 = New ADODB.Recordset
        ADORs1.Open(Sql1, con1, CursorTypeEnum.adOpenStatic)
        ' A connection or plan query that cannot open is raised; a NULL in an optional plan column
        ' is skipped.
        On Error Resume Next
        ' An empty plan, or a recordset that did not open, returns 0 after cleanup.
        If ADORs1.RecordCount > 0 Then
            If ADORs1.State = ObjectStateEnum.adStateClosed Then
                If con1.State = ConnectionState.Open Then
                    con1.Close()
                    con1 = Nothing
                End If
                If Not IsNothing(ADORs1) Then
                    If ADORs1.State = ObjectStateEnum.adStateOpen Then
                        ADORs1.Close()
                    End If
                    ADORs1 = Nothing
                End If
                Return 0
            End If
        Else
            If con1.State = ConnectionState.Open Then
                con1.Close()
                con1 = Nothing
            End If
            If Not IsNothing(ADORs1) Then
                If ADORs1.State = ObjectStateEnum.adStateOpen Then
                    ADORs1.Close()
                End If
                ADORs1 = Nothing
            End If
            Return 0
        End If
        ' With an account id, a plan that has no row for that account returns 0 without any
        ' calculation.
        If acname > 0 Then

            LRecordCount = 0
            If ADORs1.RecordCount > 0 Then
                ADORs1.MoveFirst()
                While Not ADORs1.EOF
                    If ADORs1("account").Value = acname Then
                        LRecordCount = LRecordCount + 1
                    End If
                    ADORs1.MoveNext()
                End While
            End If
            If LRecordCount = 0 Then
                If con1.State = ConnectionState.Open Then
                    con1.Close()
                    con1 = Nothing
                End If
                If Not IsNothing(ADORs1) Then
                    If ADORs1.State = ObjectStateEnum.adStateOpen Then
                        ADORs1.Close()
                    End If
                    ADORs1 = Nothing
                End If
                Return 0
            End If
        End If

        If ADORs1.RecordCount > 0 Then
            ADORs1.MoveFirst()
        End If
        Do While Not ADORs1.EOF
            Ls = ADORs1("taxsur").Value
            lpostpttd = ADORs1("afterbefore").Value
            Lcrate = ADORs1("taxonrate").Value
            lsurpostpttd = ADORs1("taxonfree").Value
            prgcalcamt = ADORs1("calculateon").Value
            lDiscount = ADORs1("LessPerOnAmt").Value
            ' taxonrate picks the base: 1 is rate times quantity, 2 is MRP times quantity, 3 is
            ' MRP with this row's percent taken out; taxonfree adds the free quantity to the base.
            If Lcrate = 1 Then
                If lsurpostpttd = False Then
                    Ldisc = Rate1 * Qty1
                    withdisc = (Rate1 * Qty1)
                Else
                    Ldisc = Rate1 * (Qty1 + Free1)
                    withdisc = (Rate1 * (Qty1 + Free1))
                End If
                ' A positive ddd is used as the discount amount; otherwise it is Dis1 percent of
                ' the base. Rate 10, Qty 5, Dis1 10 gives 5.00, and RsDis 2 makes it 7.00.
                If ddd > 0 Then
                    Lprg = ddd

                Else
                    Lprg = Format((withdisc * Dis1 / 100), "#########0.00")
                End If
                If RsDis > 0 Then
                    Lprg = Lprg + RsDis
                End If
            ElseIf Lcrate = 2 Then

                If lsurpostpttd = False Then
                    Ldisc = Mrp1 * Qty1

                Else

                    Ldisc = Mrp1 * (Qty1 + Free1)

                End If
                Lprg = 0
            ElseIf Lcrate = 3 Then
                If lsurpostpttd = False Then

                    ' With percent 12 and MRP 112 for one unit, 100/112*112 gives a base of 100.
                    Ldisc = (100 / (100 + Val(ADORs1("percent").Value))) * Mrp1 * Qty1

                Else

                    Ldisc = (100 / (100 + Val(ADORs1("percent").Value))) * Mrp1 * (Qty1 + Free1)

                End If
                Lprg = 0
            End If
            ' calculateon 2 keeps the bare base; 3 with taxsur 1 adds ExTot; 3 with taxsur 2 uses
            ' ExTot alone; any other value compounds by adding the running total Totssr.
            If prgcalcamt = 2 Then
                Ldisc = Ldisc
            ElseIf prgcalcamt = 3 And Ls = 1 Then
                Ldisc = Ldisc + ExTot

            ElseIf prgcalcamt = 3 And Ls = 2 Then
                Ldisc = ExTot
            Else
                Ldisc = Ldisc + Totssr
            End If

            ' LessPerOnAmt cuts the base by that percent, so a base of 100 with 5 becomes 95.
            If lDiscount = 0 Then
            Else
                Ldisc = Ldisc - Ldisc * lDiscount / 100
            End If

            ' The per-unit additional amount applies only to a rate-based base.
            If Lcrate = 1 Then
                If Addl = 0 Then

                Else
                    Ldisc = Ldisc + Addl * Qty1
                End If
            End If


            If discpercent > 0 Then

                Lprg = Lprg - (Lprg * discpercent / 100)

            End If
            Dim TaxVal As Double = 0
            discpercamt = 0

            LAddl = Ldisc
            FTotssP = LAddl
            ' A row whose percent is zero or blank adds nothing to any total.
            If Val(ADORs1("percent").Value) = 0 Then
            Else


                ' For taxsur 2 the base is replaced by an earlier total rather than the item
                ' amount.
                If ADORs1("taxsur").Value = 2 Then
                    If prgcalcamt = 2 Then
                        FTotssP = Totssp
                    ElseIf prgcalcamt = 3 Then
                        FTotssP = ExTot
                    Else
                        FTotssP = FTotssR
                    End If
                End If
                ' afterbefore 1 takes the discount off before applying the percent. Rate 10, Qty
                ' 5, Dis1 10, percent 12 gives (50-5)*12/100 = 5.40; any other afterbefore value
                ' gives 50*12/100 = 6.00.
                If ADORs1("afterbefore").Value = 1 Then

                    ' A taxsur 3 amount is subtracted from LAddl and never reaches Totssr, so it
                    ' does not change the returned total.
                    If ADORs1("taxsur").Value = 3 Then

                        TaxVal = FTotssR - TaxVal + (((FTotssP - Lprg) * ADORs1("percent").Value) / 100)
                        FTotssL = FTotssL + (((FTotssP - Lprg) * ADORs1("percent").Value) / 100)
                        LAddl = LAddl - (((FTotssP - Lprg) * ADORs1("percent").Value) / 100)

                    Else

                        ' Format rounds through a string that Option Strict Off converts back to a
                        ' number. Totssr keeps two decimals, and the other values keep up to four.
                        FTotssR = FTotssR - TaxVal + Format((((FTotssP - Lprg) * ADORs1("percent").Value) / 100), "######0.00##")
                        Totssr = Totssr + Format((((FTotssP - Lprg) * ADORs1("percent").Value) / 100), "######0.00")
                        discpercamt = Format((((FTotssP - Lprg) * ADORs1("percent").Value) / 100), "########0.00##")
                        LAddl = LAddl + Format((((FTotssP - Lprg) * ADORs1("percent").Value) / 100), "#######0.00##")

                    End If
                Else


                    If ADORs1("taxsur").Value = 3 Then

                        TaxVal = FTotssR - TaxVal + (((FTotssP - Lprg) * ADORs1("percent").Value) / 100)
                        FTotssL = FTotssL + (((FTotssP - Lprg) * ADORs1("percent").Value) / 100)
                        LAddl = LAddl - (((FTotssP - Lprg) * ADORs1("percent").Value) / 100)

                    Else

                        FTotssR = Format(FTotssR - TaxVal + (FTotssP * ADORs1("percent").Value) / 100, "#######0.00##")
                        Totssr = Totssr + Format((FTotssP * ADORs1("percent").Value) / 100, "######0.00")
                        discpercamt = Format((FTotssP * ADORs1("percent").Value) / 100, "#######0.00##")
                        LAddl = LAddl + Format((FTotssP * ADORs1("percent").Value) / 100, "######0.00##")

                    End If


                End If
                ' Totssp is set once, from the first row that makes the running total nonzero.
                If Totssp = 0 Then
                    Totssp = Totssr
                End If
                ' ExTot follows the running total except on rows that are calculateon 3 or taxsur
                ' 2, which leave it unchanged.
                If Not prgcalcamt = 3 And Not Ls = 2 Then
                    ExTot = Totssr
                End If
                If ADORs1("taxsur").Value = 1 Then
                    FTotssP = LAddl
                ElseIf ADORs1("taxsur").Value = 3 Then
                    FTotssP = LAddl
                End If


                ' Only rows posted to the given account add to the per-account result; taxsur 3
                ' rows add 0 here.
                If ADORs1("account").Value = acname Then
                    discpercamount = discpercamount + discpercamt
                End If

            End If

            ADORs1.MoveNext()

        Loop

        If Not IsNothing(ADORs1) Then
            If ADORs1.State = ObjectStateEnum.adStateOpen Then
                ADORs1.Close()
            End If
            ADORs1 = Nothing
        End If
        If con1.State = ConnectionState.Open Then
            con1.Close()
            con1 = Nothing

        End If
        If Totssr = 0 Then
            Totssr = 0
        End If
        ' With an account id the per-account sum is returned; otherwise the whole running total is
        ' returned.
        If acname > 0 Then
            Debug.Print(discpercamount)
            Return Val(discpercamount)

        Else
            Debug.Print(Totssr)
            Return Totssr
        End If

    End Function
End Class
