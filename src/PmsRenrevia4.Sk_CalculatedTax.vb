' Computes the tax for one recordset row and returns it, passing related figures back through
' ByRef parameters. The TaxOnRate code chooses the taxable base. A percentage deduction then
' reduces that base, a trade discount may reduce it, and P_Ontax is added. P_Ontax is read as
' input and may be set to zero first, so callers set it before the call. Null fields count as
' zero.
Partial Public Class PmsRenrevia4
    Function Sk_CalculatedTax(ByVal Rsd As ADODB.Recordset, ByRef P_Ontax As Double, ByRef P_Amt As Double, ByRef P_FreeA As Double, ByRef P_NetA As Double, ByRef P_SValueA As Double) As Double
        On Error Resume Next
        Dim iErrLog As New clsPmsErrorLog
        Dim mtax As Double
        Dim mdiscont As Double
        Dim mdper As Double
        Dim mrate As Double
        Dim mdqty As Double
        Dim mqty As Double
        Dim mnamt As Double
        Dim mlessper As Double
        Dim mlessvalue As Double
        Dim mmrp As Double
        Dim mfree As Double
        Dim mDisper As Double
        Dim mDiscount As Double
        Dim mDisLessValue As Double
        Dim mNetfree As Double
        Dim mtaxp As Double
        mNetfree = 0
        mdiscont = 0
        If Not IsDBNull(Rsd.Fields("NAmt").Value) Then mnamt = Rsd.Fields("NAmt").Value Else mnamt = 0
        If Not IsDBNull(Rsd.Fields("Qty").Value) Then mqty = Rsd.Fields("Qty").Value Else mqty = 0
        ' mqty may later include free quantity, while mdqty keeps the billed quantity for the
        ' value outputs.
        If Not IsDBNull(Rsd.Fields("Qty").Value) Then mdqty = Rsd.Fields("Qty").Value Else mdqty = 0
        If Not IsDBNull(Rsd.Fields("Free").Value) Then mfree = Rsd.Fields("Free").Value Else mfree = 0
        If Not IsDBNull(Rsd.Fields("DisPer").Value) Then mDisper = Rsd.Fields("DisPer").Value Else mDisper = 0
        mdper = 0
        mNetfree = mdqty * mdper
        If Not IsDBNull(Rsd.Fields("Rate").Value) Then mrate = Rsd.Fields("Rate").Value Else mrate = 0
        ' With mdper at zero this is rate times billed quantity, e.g. 50 × 10 = 500.
        mdiscont = (mrate - mdper) * mdqty
        If Not IsDBNull(Rsd.Fields("Mrp").Value) Then mmrp = Rsd.Fields("Mrp").Value Else mmrp = 0
        If Not IsDBNull(Rsd.Fields("Percent").Value) Then mtaxp = Rsd.Fields("Percent").Value Else mtaxp = 0
        If Not IsDBNull(Rsd.Fields("LessPerOnAmt").Value) Then mlessper = Format(Rsd.Fields("LessPerOnAmt").Value, "########0.00") Else mlessper = 0
        ' When tax applies to free goods, free units join the taxed quantity, e.g. 10 billed + 2
        ' free taxes 12 units.
        If Rsd.Fields("TaxonFree").Value = True Then mqty = Val(mqty) + Val(mfree)
        ' Zeroing P_Ontax here stops it being added to the base further down.
        If (Rsd.Fields("CalculateOn").Value = "2" And Rsd.Fields("TaxSur").Value = "1") Then
            P_Ontax = 0
        End If
        If Rsd.Fields("TaxOnRate").Value = "1" Then
            If Rsd.Fields("Type2").Value = "CREDIT NOTE" Then
                P_Amt = Val(mnamt)
            Else
                P_Amt = Val(mqty) * Val(mrate)
            End If
        Else
            If Rsd.Fields("TaxOnRate").Value = "2" Then
                P_Amt = Val(mqty) * Val(mmrp)
            Else
                ' Code 3 treats MRP as tax-inclusive and backs the tax out: 10 × 118 at 18% gives
                ' 1180 / 118 × 100 = 1000.
                If Rsd.Fields("TaxOnRate").Value = "3" Then
                    P_Amt = Val(mqty) * Val(mmrp)
                    If Val(P_Amt) > 0 And Val(mtaxp) > 0 Then
                        P_Amt = (Val(mqty) * Val(mmrp)) / (100 + Val(mtaxp)) * 100
                    Else
                        mtax = 0
                    End If
                End If
            End If
        End If
        If Val(mdiscont) > 0 And Val(mDisper) > 0 Then
            ' e.g. 500 × 10 / 100 = 50.
            mDiscount = Val(mdiscont) * Val(mDisper) / 100
        Else
            mDiscount = 0
        End If
        mDiscount = Format(Val(mDiscount), "########0.00")
        mDisLessValue = Format(Val(mDiscount), "########0.00")
        If Val(mlessper) > 0 Then
            ' e.g. 2% of 1000 is 20, leaving a base of 980.
            mlessvalue = Val(P_Amt) * Val(mlessper) / 100
        End If
        mlessvalue = Format(Val(mlessvalue), "########0.00")
        P_Amt = Val(P_Amt) - Val(mlessvalue)
        ' The discount lowers the taxable base only when afterbefore is 1 and TaxOnRate is 1.
        ' Otherwise it affects only P_NetA.
        If Rsd.Fields("afterbefore").Value = 1 And Rsd.Fields("TaxOnRate").Value = "1" Then
            P_Amt = Val(P_Amt) - Val(mDiscount)
        End If
        P_Amt = Val(P_Amt) + Val(P_Ontax)
        ' With TaxSur 2, only P_Ontax is taxed and the goods amount is dropped.
        If Rsd.Fields("TaxSur").Value = 2 Then P_Amt = P_Ontax
        mtax = Val(P_Amt) * Val(mtaxp) / 100
        P_FreeA = Val(mfree) * Val(mrate)
        P_SValueA = Val(mdqty) * Val(mrate)
        ' The net value uses billed quantity, not the taxed quantity that may include free units.
        P_NetA = (Val(mdqty) * Val(mrate)) - Val(mDisLessValue)
        Sk_CalculatedTax = mtax
        Exit Function

    End Function
End Class
