' Works out one tax amount for an item line from the tax plan rows stored for an account. It reads
' the rows in `orderby` order. Each row rebuilds a taxable base from rate or MRP, quantity and
' free quantity. It then applies that row's percent, added or deducted, before or after the item
' discount. Running totals carry from row to row, so later rows can tax earlier tax (surcharges)
' and all of them depend on the plan order. The value returned is the amount from the last row
' that added tax, not the sum over all rows.
Imports ADODB

Partial Public Class PmsRenrevia4

    'after 01-06-2019
    Public Function RG_ReturnTaxValue_OriginalAfter01062019(constring As String, Rate1 As Double, Mrp1 As Double, Qty1 As Double, Free1 As Double, Dis1 As Double, acc_name As String)
        ' A connection or plan query that cannot open closes the connection and is raised to the
        ' caller. After that any runtime error moves on to the next statement, so an account with
        ' no plan rows (MoveFirst fails, EOF is true) returns 0.
        On Error GoTo TaxPlanErr

        Dim Ptr, taxamt, taxamt_on_dis, tax_amoun_on_sur, sbtot, Val_Base_Tax, Val_Taxat, sur_tax_on_sur_txt, dis_amt_afterbefore As Object
        Dim Val_Taxat_Notonbaseamt, Percent_one_Ok As Object
        Dim valuetax, TaxSur, AfterBefore, taxonrate As Object
        Dim taxonfree, calculateon, LessPerOnAmt As Object
        Dim less_taxamt_on_dis, first_tax_amoun_on_sur, dis_amt_fixed, dis_adjustment, less_adjustment As Object
        Dim Val_final_afterdistax_qty, dis_amt_afterbefore_percont As Object
        Dim CN As New Connection
        CN.Open(constring)
        Dim rs_access As New Recordset
        Val_Base_Tax = 0
        Ptr = 0
        valuetax = Val_Taxat
        Val_Base_Tax = valuetax
        taxamt = 0
        taxamt_on_dis = 0
        less_taxamt_on_dis = 0
        sbtot = 0
        Dim ddd As Object
        ddd = 0
        first_tax_amoun_on_sur = 0
        tax_amoun_on_sur = 0
        sur_tax_on_sur_txt = 0
        Dim cmd_access As New Command
        cmd_access.ActiveConnection = CN
        cmd_access.CommandText = "select taxplan.* from taxplan where account = ? order by orderby asc"
        ' The parameter size is kept at least 1, so an empty account name still gives the
        ' parameter a positive length.
        cmd_access.Parameters.Append(cmd_access.CreateParameter("account", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(acc_name)), acc_name))
        rs_access.Open(cmd_access, , ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next

        Dim adjustment As Object
        adjustment = 0

        rs_access.MoveFirst()
        While Not rs_access.EOF()
            TaxSur = rs_access.Fields("taxsur").Value
            AfterBefore = rs_access.Fields("afterbefore").Value
            taxonrate = rs_access.Fields("taxonrate").Value
            taxonfree = rs_access.Fields("taxonfree").Value
            calculateon = rs_access.Fields("calculateon").Value
            LessPerOnAmt = rs_access.Fields("LessPerOnAmt").Value
            ' With taxonrate 1 the base is rate times quantity. Free units are counted only when
            ' `taxonfree` is set. Only this branch works out an item discount; the MRP branches
            ' set it to zero.
            If taxonrate = 1 Then
                If taxonfree = False Then
                    Val_Taxat = Rate1 * Qty1
                    Percent_one_Ok = Rate1 * Qty1
                Else
                    Val_Taxat = Rate1 * (Qty1 + Free1)
                    Percent_one_Ok = Rate1 * (Qty1 + Free1)
                End If

                'IF BASE AMOUNT IS DISCIONTED THEN
                If dis_amt_fixed > 0 Then
                    dis_amt_afterbefore = dis_amt_fixed
                Else
                    ' The discount is Dis1 percent of the base, rounded to two decimals by Format.
                    ' For example, rate 100, qty 2 and Dis1 10 give a base of 200 and a discount
                    ' of 20.00.
                    dis_amt_afterbefore = Format((Percent_one_Ok * Dis1) / 100, "##########0.00")
                End If

                If dis_adjustment > 0 Then
                    dis_amt_afterbefore = dis_amt_afterbefore + dis_adjustment
                End If

            ElseIf taxonrate = 2 Then
                If taxonfree = False Then
                    Val_Taxat = Mrp1 * Qty1
                Else
                    Val_Taxat = Mrp1 * (Qty1 + Free1)
                End If
                dis_amt_afterbefore = 0
            ElseIf taxonrate = 3 Then
                If taxonfree = False Then
                    ' The MRP is treated as tax-inclusive and the row's own percent is taken back
                    ' out. For example, MRP 105 at 5 percent with qty 1 gives a base of 100.
                    Val_Taxat = (100 / (100 + Val(rs_access.Fields("percent").Value))) * Mrp1 * (Qty1)
                Else
                    Val_Taxat = (100 / (100 + Val(rs_access.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                End If
                dis_amt_afterbefore = 0
            End If
            ' `calculateon` 2 keeps the plain base. `calculateon` 3 adds the stored surcharge
            ' total, or with `taxsur` 2 uses that total alone. Any other value adds all tax added
            ' so far by earlier rows.
            If calculateon = 2 Then
                Val_Taxat = Val_Taxat
            ElseIf (calculateon = 3 And TaxSur = 1) Then
                Val_Taxat = Val_Taxat + sur_tax_on_sur_txt
            ElseIf (calculateon = 3 And TaxSur = 2) Then
                Val_Taxat = sur_tax_on_sur_txt 'OK
            Else
                Val_Taxat = Val_Taxat + tax_amoun_on_sur
            End If
            'less amount for item as discount
            If LessPerOnAmt <> 0 Then
                ' `LessPerOnAmt` takes a percent off the base before tax. For example, 10 on a
                ' base of 200 leaves 180.
                Val_Taxat = Val_Taxat - ((Val_Taxat * LessPerOnAmt) / 100)
            End If

            If Val_final_afterdistax_qty <> 0 Then
                Val_Taxat = Val_Taxat + (Val_final_afterdistax_qty * Qty1)
            End If

            If dis_amt_afterbefore_percont > 0 Then
                dis_amt_afterbefore = dis_amt_afterbefore - ((dis_amt_afterbefore * dis_amt_afterbefore_percont) / 100)
            End If

            valuetax = Val_Taxat
            Val_Base_Tax = valuetax

            If Val(rs_access.Fields("percent").Value) >= 0 Then
                ' With `taxsur` 2 the row is a surcharge, so its base becomes earlier tax instead
                ' of the item value. That is the first running total under `calculateon` 2, the
                ' stored surcharge total under 3, and the accumulated tax otherwise.
                If rs_access.Fields("taxsur").Value = 2 Then
                    If calculateon = 2 Then
                        Val_Base_Tax = first_tax_amoun_on_sur
                    ElseIf calculateon = 3 Then
                        Val_Base_Tax = sur_tax_on_sur_txt
                    Else
                        Val_Base_Tax = taxamt_on_dis
                    End If
                End If
                ' `afterbefore` 1 taxes the base after the discount is subtracted; other values
                ' tax the full base.
                If rs_access.Fields("afterbefore").Value = 1 Then
                    Val_Taxat_Notonbaseamt = Val_Base_Tax - dis_amt_afterbefore
                Else
                    Val_Taxat_Notonbaseamt = Val_Base_Tax
                End If

                If rs_access.Fields("afterbefore").Value = 1 Then
                    If rs_access.Fields("taxsur").Value = 3 Then
                        ' `taxsur` 3 rows deduct their amount from `valuetax` and leave `sbtot`
                        ' unchanged, so they never become the returned value.
                        less_taxamt_on_dis = taxamt_on_dis - less_taxamt_on_dis + ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                        less_adjustment = less_adjustment + ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                        valuetax = valuetax - ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                    Else
                        taxamt_on_dis = taxamt_on_dis - less_taxamt_on_dis + ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                        tax_amoun_on_sur = tax_amoun_on_sur + ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                        ' `sbtot` is overwritten, not summed, so it holds only this row's tax.
                        ' Continuing the example with percent 5, (200 - 20) * 5 / 100 = 9.
                        sbtot = ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                        valuetax = valuetax + ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                    End If
                Else
                    If rs_access.Fields("taxsur").Value = 3 Then
                        less_taxamt_on_dis = taxamt_on_dis - less_taxamt_on_dis + ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                        less_adjustment = less_adjustment + ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                        valuetax = valuetax - ((Val_Base_Tax - dis_amt_afterbefore) * rs_access.Fields("percent").Value) / 100
                    Else 'Case of ADD
                        ' With no discount, the tax is the base times the percent. If the earlier
                        ' row gave 9 and this is a `taxsur` 2 row at 10 percent, the base is 9 and
                        ' `sbtot` becomes 0.9.
                        taxamt_on_dis = taxamt_on_dis - less_taxamt_on_dis + ((Val_Base_Tax * rs_access.Fields("percent").Value) / 100)
                        tax_amoun_on_sur = tax_amoun_on_sur + ((Val_Base_Tax * rs_access.Fields("percent").Value) / 100)
                        sbtot = (Val_Base_Tax * rs_access.Fields("percent").Value) / 100
                        valuetax = valuetax + ((Val_Base_Tax * rs_access.Fields("percent").Value) / 100)
                    End If
                End If

                ' This keeps the first non-zero running total, which `calculateon` 2 surcharges
                ' use as their base on later rows.
                If first_tax_amoun_on_sur = 0 Then
                    first_tax_amoun_on_sur = tax_amoun_on_sur
                End If

                ' Under `calculateon` 3 the surcharge total is held at its last value, so rows of
                ' that kind keep using the same figure.
                If calculateon <> 3 Then
                    sur_tax_on_sur_txt = tax_amoun_on_sur
                End If

                If rs_access.Fields("taxsur").Value = 1 Then
                    Val_Base_Tax = valuetax
                ElseIf rs_access.Fields("taxsur").Value = 3 Then
                    Val_Base_Tax = valuetax
                End If
            End If
            rs_access.MoveNext()
            ddd = sbtot
        End While
        If CN.State = 1 Then CN.Close() : CN = Nothing
        ' The result is the tax of the last adding row in plan order. It is 0 when no row added
        ' tax.
        RG_ReturnTaxValue_OriginalAfter01062019 = sbtot
        Exit Function
TaxPlanErr:
        ' The connection is closed before the error is passed on, so a failed open or query does
        ' not leave it open.
        If CN.State = 1 Then CN.Close()
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

End Class
