' Computes the tax for one bill line by walking the rows of a named tax plan in their orderby
' order, with each row's tax able to build on the taxes of earlier rows. A connection is opened
' from constring, and the parameter and taxplan recordsets are read over it. Running totals
' carried from row to row decide the base of later rows. The result is either the tax of the rows
' posted to one account, or the whole running tax when no account is given.
Partial Public Class PmsRenrevia4
    Public Function PmsTaxCal(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, ByVal acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, Optional ByVal Actualrate As Double = 0, Optional ByVal KotAmt As Double = 0, Optional ByVal jkonamt As Double = 0, Optional ByVal constring As String = "")
        ' A connection or plan query that cannot open raises to the caller instead of a tax of 0; a
        ' NULL field in a plan row or a missing parameter row is skipped.
        On Error GoTo 0
        Dim errlog As New clsPmsErrorLog
        Dim xtaxcon As New ADODB.Connection
        ' An empty or bad constring fails here; because errors are not suppressed yet, the failure
        ' goes to the caller.
        xtaxcon.Open(constring)
        Dim util As Double, xutilization As Double, xtaxtax1 As Double
        Dim xtaxrate As Double = 0, xtaxamt As Double = 0
        Dim xparameter As New ADODB.Recordset
        Dim xtaxplan As New ADODB.Recordset
        Dim ctax(3) As Double, xaccount As Double = 0
        Dim dd, ctran1, xtaxrate2 As Double
        Dim basep, basepp, per, xtaxonrate, xtaxonfree, xcalculateon, xLessPerOnAmt, xSph As Double
        Dim xutilizationp As Double = 0
        Dim xtaxtax2 As Double, xtaxtax3 As Double = 0
        Dim xLessPerAmt As Double
        Dim xlesstax1, xlesstax2, xlesstax3, xsphrate, xslesstax2 As Double
        Dim chkd As Boolean
        Dim tempqty As Double
        Dim xfinalrate As Double
        tempqty = 0 : xlesstax3 = 0 : xlesstax1 = 0 : xlesstax2 = 0

        If xparameter.State = 1 Then xparameter.Close()
        xparameter = Nothing
        xparameter = New ADODB.Recordset
        ' Only showkot is read from the parameter table, from its current row.
        xparameter.Open("select * from parameter", xtaxcon, 3)

        If xtaxplan.State = 1 Then xtaxplan.Close()
        xtaxplan = Nothing
        xtaxplan = New ADODB.Recordset
        ' Quotes in the plan name are doubled and surrounding spaces trimmed, so the name is
        ' matched as a literal; orderby fixes the sequence in which compounding taxes are applied.
        xtaxplan.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", xtaxcon, 3)
        On Error Resume Next

        ' An unknown plan returns the Double default of 0 without any calculation.
        If xtaxplan.RecordCount <= 0 Then
            If xtaxcon.State = 1 Then xtaxcon.Close()
            Exit Function
        End If
        ' When an account is requested but no row of the plan posts to it, 0 is returned before
        ' the rows are walked.
        If acname > 0 Then
            Dim acrows As Double = 0
            If xtaxplan.RecordCount > 0 Then
                xtaxplan.MoveFirst()
                Do While Not xtaxplan.EOF
                    If xtaxplan.Fields("account").Value = acname Then
                        acrows = acrows + 1
                    End If
                    xtaxplan.MoveNext()
                Loop
            End If
            If acrows <= 0 Then
                PmsTaxCal = 0
                If xtaxcon.State = 1 Then xtaxcon.Close()
                Exit Function
            End If
        End If
        ' Actualrate replaces Rate1 for every row as soon as any one row of the plan is
        ' scheme-wise; otherwise it is ignored.
        If Actualrate > 0 Then
            Dim xwhere As Boolean
            xtaxplan.MoveFirst()
            xwhere = False
            Do While Not xtaxplan.EOF
                If xtaxplan.Fields("schemewisetaxplan").Value > 0 Then
                    xwhere = True
                    Exit Do
                End If
                xtaxplan.MoveNext()
            Loop

            If xwhere = True Then
                Rate1 = Actualrate
            End If
        End If
        If xtaxplan.RecordCount > 0 Then xtaxplan.MoveFirst()
        Dim xdifrecord As Double = 0
        ' A nonzero TaxInQty makes the row a fixed amount per unit of Qty1 instead of a
        ' percentage.
        Do While Not xtaxplan.EOF
            xdifrecord = xtaxplan.Fields("TaxInQty").Value
            xfinalrate = 0
            xSph = xtaxplan.Fields("taxsur").Value
            xutilization = xtaxplan.Fields("afterbefore").Value
            xtaxonrate = xtaxplan.Fields("taxonrate").Value
            xtaxonfree = xtaxplan.Fields("taxonfree").Value
            xcalculateon = xtaxplan.Fields("calculateon").Value
            xLessPerOnAmt = xtaxplan.Fields("LessPerOnAmt").Value

            ' taxonrate picks the base: 1 is rate times quantity with a discount dd, 2 is MRP
            ' times quantity, and 3 is MRP with this row's percent taken back out. For example,
            ' MRP 105, percent 5 and quantity 1 give a base of 100. Free quantity counts only when
            ' taxonfree is nonzero.
            If xtaxonrate = 1 Then
                If xtaxonfree = 0 Then
                    basep = Rate1 * Qty1
                    basepp = Rate1 * Qty1
                Else
                    basep = Rate1 * (Qty1 + Free1)
                    basepp = Rate1 * (Qty1 + Free1)
                End If
                If ddd > 0 Then
                    dd = ddd
                Else
                    ' The percentage discount is rounded to two places through Format, so 19.999
                    ' becomes 20.00; a ready-made ddd takes priority, and RsDis is added on top of
                    ' either.
                    dd = CDbl(Format(basepp * Dis1 / 100, "#########0.00"))
                End If
                If RsDis > 0 Then
                    dd = dd + RsDis
                End If
            Else
                If xtaxonrate = 2 Then
                    If xtaxonfree = 0 Then
                        basep = Mrp1 * Qty1
                    Else
                        basep = Mrp1 * (Qty1 + Free1)
                    End If
                    dd = 0
                Else
                    If xtaxonrate = 3 Then
                        If xtaxonfree = 0 Then
                            basep = (100 / (100 + Val(xtaxplan.Fields("percent").Value))) * Mrp1 * Qty1
                        Else
                            basep = (100 / (100 + Val(xtaxplan.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                        End If
                        dd = 0
                    End If
                End If
            End If

            ' This adds the taxes of earlier rows to the base. With calculateon 2 the raw base is
            ' kept. With calculateon 3 the xlesstax2 total is used, added to the base or, for
            ' taxsur 2, used alone. Any other value adds the full running tax xlesstax1.
            If xcalculateon = 2 Then
                basep = basep
            Else
                If xcalculateon = 3 And xSph = 1 Then
                    basep = basep + xlesstax2
                ElseIf xcalculateon = 3 And xSph = 2 Then
                    basep = xlesstax2
                Else
                    basep = basep + xlesstax1
                End If
            End If
            ' LessPerOnAmt takes a percentage off the base after any earlier taxes have been added
            ' to it.
            If xLessPerOnAmt <> 0 Then
                basep = basep - ((basep * xLessPerOnAmt) / 100)
            End If

            ' Addl is a per-unit amount added to the base only for rate-based rows.
            If xtaxonrate = 1 Then
                If Addl <> 0 Then
                    basep = basep + (Addl * Qty1)
                End If
            End If

            If xLessPerAmt > 0 Then
                dd = dd - ((dd * xLessPerAmt) / 100)
            End If

            Dim xkt As Double = 0
            util = 0

            ' With showkot 2 the KotAmt is folded into the running amount used by taxsur 1 and 3
            ' rows.
            If xparameter.Fields("showkot").Value = 2 Then
                xslesstax2 = basep + KotAmt
                xtaxrate2 = xslesstax2
            Else
                xslesstax2 = basep
                xtaxrate2 = xslesstax2
            End If

            ' A taxsur 2 row is charged on earlier tax rather than on the amount. calculateon 2
            ' uses xlesstax3, the first nonzero running total. calculateon 3 uses xlesstax2, and
            ' any other value uses the running total xtaxrate.
            If xtaxplan.Fields("taxsur").Value = 2 Then
                If xcalculateon = 2 Then
                    xtaxrate2 = xlesstax3
                ElseIf xcalculateon = 3 Then
                    xtaxrate2 = xlesstax2
                Else
                    xtaxrate2 = xtaxrate
                End If
            End If


            ' afterbefore 1 charges the percent after subtracting the discount dd. For example,
            ' with a rate of 100, quantity 2 and 10% discount, the base is 200 and dd is 20. A
            ' first 5% row gives (200-20)*5/100 = 9. A second 2% row with calculateon 1 has a base
            ' of 209 and gives (209-20)*2/100 = 3.78.
            If xtaxplan.Fields("afterbefore").Value = 1 Then
                If xtaxplan.Fields("taxsur").Value = 3 Then
                    ' A taxsur 3 row is deducted from the running amount and kept in xaccount, not
                    ' in the tax totals; util stays 0, so it adds nothing to xtaxamt.
                    xkt = xkt + ((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value / 100)
                    xaccount = xaccount + ((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value) / 100
                    xslesstax2 = xslesstax2 - ((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value) / 100
                Else
                    If Val(xdifrecord) = 0 Then
                        xtaxrate = xtaxrate + ((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value / 100)
                        xlesstax1 = xlesstax1 + (((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value / 100))
                        util = (xtaxrate2 - dd) * xtaxplan.Fields("percent").Value / 100
                        xslesstax2 = xslesstax2 + (((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value / 100))
                    Else
                        xtaxrate = xtaxrate + ((Qty1) * (xtaxplan.Fields("TAXINQTY").Value))
                        xlesstax1 = xlesstax1 + ((Qty1) * (xtaxplan.Fields("TAXINQTY").Value))
                        util = ((Qty1) * (xtaxplan.Fields("TAXINQTY").Value))
                        xslesstax2 = xslesstax2 + ((Qty1) * (xtaxplan.Fields("TAXINQTY").Value))
                    End If
                End If
            Else
                ' afterbefore other than 1 charges the percent on the full amount, ignoring dd.
                If xtaxplan.Fields("taxsur").Value = 3 Then
                    xkt = xkt + ((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value / 100)
                    xaccount = xaccount + ((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value) / 100
                    xslesstax2 = xslesstax2 - (((xtaxrate2 - dd) * xtaxplan.Fields("percent").Value) / 100)
                Else
                    If Val(xdifrecord) = 0 Then
                        xtaxrate = xtaxrate + ((xtaxrate2) * xtaxplan.Fields("percent").Value / 100)
                        xlesstax1 = xlesstax1 + ((xtaxrate2) * xtaxplan.Fields("percent").Value / 100)
                        util = (xtaxrate2) * xtaxplan.Fields("percent").Value / 100
                        xslesstax2 = xslesstax2 + ((xtaxrate2) * xtaxplan.Fields("percent").Value / 100)
                    Else
                        xtaxrate = xtaxrate + (Qty1 * xtaxplan.Fields("TAXINQTY").Value)
                        xlesstax1 = xlesstax1 + ((Qty1) * (xtaxplan.Fields("TAXINQTY").Value))
                        util = ((Qty1) * (xtaxplan.Fields("TAXINQTY").Value))
                        xslesstax2 = xslesstax2 + ((Qty1) * (xtaxplan.Fields("TAXINQTY").Value))
                    End If
                End If
            End If

            ' xlesstax3 is set once, to the first nonzero running tax, and stays fixed for later
            ' taxsur 2 rows with calculateon 2.
            If xlesstax3 = 0 Then xlesstax3 = xlesstax1
            ' The xlesstax2 total stops following xlesstax1 on calculateon 3 rows, so such rows do
            ' not compound into later calculateon 3 bases.
            If xcalculateon <> 3 Then
                xlesstax2 = xlesstax1
            End If

            If xtaxplan.Fields("taxsur").Value = 1 Then
                xtaxrate2 = xslesstax2
            ElseIf xtaxplan.Fields("taxsur").Value = 3 Then
                xtaxrate2 = xslesstax2
            End If

            ' Only the row's own tax (util) is added for the matching account, not the running
            ' totals.
            If xtaxplan.Fields("account").Value = acname Then
                xtaxamt = xtaxamt + (util)
            End If
            xtaxplan.MoveNext()
        Loop
        If xtaxcon.State = 1 Then
            xtaxcon.Close()
            xtaxcon = Nothing
        End If
        ' With an account, the function returns the sum of that account's row taxes. Otherwise it
        ' returns the total of every percentage and per-quantity row, excluding taxsur 3
        ' deductions.
        If acname > 0 Then
            PmsTaxCal = Val(xtaxamt)
        Else
            PmsTaxCal = xlesstax1
        End If
    End Function

End Class
