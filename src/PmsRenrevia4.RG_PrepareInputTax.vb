Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills temp4 with one row per tax component per party for each purchase, transfer-in, credit
    ''' and reverse-charge purchase line dated between P_Dt1 and P_Dt2. Each row holds the line's
    ''' taxable amount and its tax for that component.
    ''' </summary>
    Public Sub RG_PrepareInputTax(ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String)
        ' A connection or query that cannot open raises to the caller; a failing step while the
        ' rows are worked out (a NULL field) is skipped.
        On Error GoTo 0
        Dim myerr As New clsPmsErrorLog
        Dim db As New ADODB.Connection

        ' Any '#' is stripped because each date is wrapped in #...# in the SQL below. Appending ""
        ' turns a Nothing argument into an empty string before Replace runs.
        P_Dt1 = Replace(P_Dt1 & "", "#", "")
        P_Dt2 = Replace(P_Dt2 & "", "#", "")

        db.Open(constring)
        ' temp4 is emptied at the start, so after a run it holds only this call's rows, including
        ' a run that is stopped part way.
        db.Execute("delete from temp4")
        Dim rst2 As New ADODB.Recordset()
        Dim rstqty As New ADODB.Recordset()
        Dim rseg1 As New ADODB.Recordset()
        Dim WAccno As String = ""
        Dim rsTXP As New ADODB.Recordset()
        Dim rsstructcount As New ADODB.Recordset()


        ' Whenever the progress call returns True, the run jumps to CloseAll and stops there. Rows
        ' already inserted are kept.
        If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo CloseAll

        Dim SQLSTRING = "select count(structurename) as mr from taxplanstructure"
        If rsstructcount.State = 1 Then rsstructcount.Close()
        rsstructcount.Open(SQLSTRING, db, ADODB.CursorTypeEnum.adOpenStatic)

        ' The Where clause on taxplan.account drops purchase lines whose taxper matches no tax
        ' plan in the left join. Only purchase lines decide which tax accounts are listed here;
        ' transfer-ins and credits do not.
        SQLSTRING = "SELECT  distinct taxplan.account FROM (purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN taxplan ON purchasedetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        rsTXP.Open(SQLSTRING, db, ADODB.CursorTypeEnum.adOpenStatic)
        ' The distinct accounts are joined with commas as they come, for example 12 then 15 gives
        ' "12,15". This text goes into the IN (...) lists below.
        While Not rsTXP.EOF
            If WAccno = "" Then
                WAccno = rsTXP.Fields("account").Value
            Else
                WAccno = WAccno & "," & rsTXP.Fields("account").Value
            End If
            rsTXP.MoveNext()
        End While

        If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo CloseAll
        ' With no tax account there is nothing to report, and an empty IN () list would not be
        ' valid SQL.
        If WAccno = "" Then
            GoTo CloseAll
        End If
        SQLSTRING = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & WAccno & ")"
        rstqty.Open(SQLSTRING, db, ADODB.CursorTypeEnum.adOpenStatic)
        Dim cnts = rstqty.Fields("qq").Value
        If rstqty.State = 1 Then rstqty.Close()

        ' rstqty holds the account-type-20 parties among those accounts, ordered by pcode. It
        ' stays open and is rewound for every tax component of every line.
        rstqty.Open("select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & WAccno & ") order by pcode", db, ADODB.CursorTypeEnum.adOpenStatic)
        Dim strsql1 As Object
        Dim strsql2 As Object
        Dim strsql3 As Object
        Dim strsql4 As Object
        Dim stqry As Object


        ' All four selects return the same thirteen columns in the same order, which the union all
        ' needs. Credits and reverse-charge lines rename their own columns to match and give 0 for
        ' actualrate, Excise and CstSuffered.
        strsql1 = "SELECT sdate, actualrate,qtyfree,orgmrp, purchasedetail.qtybilled, purchasedetail.purchaserate, purchasedetail.mrp, Excise,CstSuffered,purchasedetail.discountper, purchasedetail.taxper,0 as discountrs,0 as DisForNet FROM purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        strsql2 = "SELECT sdate,actualrate,qtyfree,orgmrp, transferindetail.qtybilled, transferindetail.purchaserate, transferindetail.mrp, Excise,CstSuffered,transferindetail.discountper, transferindetail.taxper,0 as discountrs,0 as DisForNet FROM transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        strsql3 = "SELECT creditdate as sdate,0 AS actualrate,quantityfree AS qtyfree,orgmrp, creditdetail.quantity AS qtybilled, creditdetail.rate1 AS purchaserate, creditdetail.mrp, 0 AS Excise,0 AS CstSuffered,creditdetail.discountper, creditdetail.taxtype as taxper,0 as discountrs,0 as DisForNet FROM credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno Where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        ' Reverse-charge lines are counted only when the product has ITC = 1 and the invtype is
        ' 'PUR'. The inner joins drop detail rows with no matching purchase or product.
        strsql4 = "SELECT purchase.sdate,0 AS actualrate, purrevchargedetail.freequantity AS qtyfree, 0 AS OrgMrp, purrevchargedetail.quantity AS qtybilled, purrevchargedetail.purchaserate, purrevchargedetail.mrp, 0 AS Excise, 0 AS CstSuffered, purrevchargedetail.discountper, purrevchargedetail.taxplan AS taxper, 0 AS discountrs, 0 AS DisForNet FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) INNER JOIN product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# And ITC = 1 and purrevchargedetail.invtype='PUR'"

        stqry = strsql1 & " union all " & strsql2 & " union all " & strsql3 & " union all " & strsql4

        rst2.Open(stqry, db, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next

        If rst2.RecordCount = 0 Then GoTo CloseAll
        While Not rst2.EOF
            If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo CloseAll
            Dim taxp = rst2.Fields("taxper").Value
            Dim qty = rst2.Fields("qtybilled").Value
            Dim qtfree = rst2.Fields("qtyfree").Value
            Dim irate = rst2.Fields("purchaserate").Value
            Dim dis1 = rst2.Fields("discountper").Value

            Dim OrgMrp As Object = 0


            ' A nonzero orgmrp takes the place of mrp as the MRP used for taxonrate 2 and 3.
            OrgMrp = rst2.Fields("orgmrp").Value
            Dim Mrp As Object
            If OrgMrp <> 0 Then
                Mrp = OrgMrp
            Else
                Mrp = rst2.Fields("mrp").Value
            End If
            Dim rseg2 As Object
            Dim rseg3 As Object
            Dim xPer As Object
            Dim x3rate As Object
            Dim z1 As Object
            Dim per1 As Object
            Dim lessrate As Object
            Dim xEduAmt1 As Object
            Dim xHedAmt As Object
            Dim g1 As Object

            ' This is a per-unit amount. It is multiplied by qty and added to the base only when a
            ' component taxes on rate (taxonrate 1).
            Dim ExciseRate = rst2.Fields("Excise").Value + rst2.Fields("CstSuffered").Value

            If rseg1.State = 1 Then rseg1.Close()
            ' The components of the line's tax plan, named after trimming, with quotes doubled.
            ' Ordering by orderby matters because later components read tax amounts built up by
            ' earlier ones (xEduAmt, irate2, xCstAmt).
            rseg1.Open("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxp & "")), "'", "''") & "' order by orderby", db, ADODB.CursorTypeEnum.adOpenStatic)

            Dim ActualRate As Object = 0
            If Not IsDBNull(rst2.Fields("actualrate").Value) Then ActualRate = Val(rst2.Fields("actualrate").Value)
            ' The rate used for taxonrate 1 comes from RG_GetSaleRate, given the actual rate, the
            ' purchase rate and the component recordset. The recordset is rewound next so the loop
            ' starts at its first component.
            irate = RG_GetSaleRate(ActualRate, rst2.Fields("purchaserate").Value, rseg1)

            If rseg1.RecordCount > 0 Then rseg1.MoveFirst()
            ' These running totals start again for each document line but carry across the
            ' components of one tax plan.
            Dim xEdu As Object = 0
            Dim amt As Object = 0
            Dim xCstExcAmt As Object = 0
            Dim xEduAmt As Object = 0
            Dim xCstAmt As Object = 0
            Dim irate3 As Object = 0
            Dim irate2 As Object = 0
            Dim xAmt1 As Object = 0
            While Not rseg1.EOF
                If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo CloseAll


                xAmt1 = xAmt1 + xEduAmt

                Dim taxsur = rseg1.Fields("taxsur").Value
                Dim afterbefore = rseg1.Fields("afterbefore").Value
                Dim taxonrate = rseg1.Fields("taxonrate").Value
                Dim taxonfree = rseg1.Fields("taxonfree").Value
                Dim calc = rseg1.Fields("calculateon").Value
                Dim lessperon1 = rseg1.Fields("lessperonamt").Value

                ' taxonrate picks the base. For example, rate 50, qty 10 and discount 5 gives a
                ' base of 500 and a discount per1 of 25. Free quantity is added to qty when
                ' taxonfree is set.
                If taxonrate = 1 Then

                    If taxonfree = False Then

                        rseg2 = irate * qty
                        rseg3 = irate * qty

                    Else

                        rseg2 = irate * (qty + qtfree)
                        rseg3 = irate * (qty + qtfree)

                    End If

                    If lessrate > 0 Then
                        per1 = lessrate
                    Else
                        per1 = (((rseg3 * dis1) / 100))
                    End If

                ElseIf taxonrate = 2 Then
                    If taxonfree = False Then
                        rseg2 = Mrp * qty
                    Else
                        rseg2 = Mrp * (qty + qtfree)
                    End If
                    per1 = 0


                ElseIf taxonrate = 3 Then
                    If taxonfree = False Then
                        rseg2 = ((100 / (100 + Val(rseg1.Fields("percent").Value))) * Mrp) * qty
                    Else
                        rseg2 = ((100 / (100 + Val(rseg1.Fields("percent").Value))) * Mrp) * (qty + qtfree)
                    End If
                    per1 = 0


                End If
                ' When calc is not 2, tax already worked out by earlier components is added to the
                ' base, so this component is charged on base plus that tax.
                If calc = 2 Then
                    rseg2 = rseg2
                Else
                    rseg2 = rseg2 + xEduAmt
                End If

                ' lessperonamt takes a percent off the base, for example 500 at 10 becomes 450.
                If lessperon1 <> 0 Then
                    rseg2 = rseg2 - ((rseg2 * lessperon1) / 100)
                End If

                If taxonrate = 1 Then
                    If ExciseRate <> 0 Then
                        rseg2 = rseg2 + (ExciseRate * qty)
                    End If

                End If


                If xPer > 0 Then
                    per1 = per1 - ((per1 * xPer) / 100)
                End If

                xEdu = 0
                x3rate = rseg2
                irate3 = x3rate

                ' A component with a negative percent is skipped: no amount is worked out for it
                ' and no temp4 row is written.
                If (Val(rseg1.Fields("percent").Value) >= 0) Then
                    ' A taxsur 2 component is charged on tax rather than on the base. With calc 2
                    ' it uses the first component's tax held in xCstAmt; otherwise it uses the
                    ' running total in irate2.
                    If rseg1.Fields("taxsur").Value = 2 Then
                        If calc = 2 Then
                            irate3 = xCstAmt
                        Else
                            irate3 = irate2
                        End If
                    End If
                    ' afterbefore 1 charges the tax after taking off the discount per1. For
                    ' example, base 500, per1 25 and percent 6 gives amt 475 and xEdu 28.5; any
                    ' other value gives amt 500 and xEdu 30.
                    If rseg1.Fields("afterbefore").Value = 1 Then
                        z1 = irate3 - per1
                    Else
                        z1 = irate3
                    End If
                    If rseg1.Fields("afterbefore").Value = 1 Then
                        ' A taxsur 3 amount goes into xEduAmt1 and xHedAmt and is taken off
                        ' x3rate. It leaves amt as the previous component set it, and xEdu stays
                        ' at 0, so its temp4 row carries those values.
                        If rseg1.Fields("taxsur").Value = 3 Then
                            xEduAmt1 = (irate2 - xEduAmt1) + (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                            xHedAmt = xHedAmt + (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                            x3rate = x3rate - (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                        Else
                            irate2 = (irate2 - xEduAmt1) + (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                            xEduAmt = xEduAmt + (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                            xEdu = ((irate3 - per1) * rseg1.Fields("percent").Value) / 100
                            x3rate = x3rate + (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                            amt = (irate3 - per1)
                        End If
                    Else
                        If rseg1.Fields("taxsur").Value = 3 Then
                            xEduAmt1 = (irate2 - xEduAmt1) + (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                            xHedAmt = xHedAmt + (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                            x3rate = x3rate - (((irate3 - per1) * rseg1.Fields("percent").Value) / 100)
                        Else
                            irate2 = irate2 - xEduAmt1 + (((irate3) * rseg1.Fields("percent").Value) / 100)
                            xEduAmt = xEduAmt + (((irate3) * rseg1.Fields("percent").Value) / 100)
                            xEdu = ((irate3) * rseg1.Fields("percent").Value) / 100
                            x3rate = x3rate + (((irate3) * rseg1.Fields("percent").Value) / 100)
                            amt = irate3
                        End If

                    End If

                    ' xCstAmt keeps the first nonzero running tax total, which is normally the
                    ' first component's tax. Later taxsur 2 components with calc 2 read it.
                    If xCstAmt = 0 Then xCstAmt = xEduAmt
                    If rseg1.Fields("taxsur").Value = 1 Then 'Added/subtract
                        irate3 = x3rate
                    ElseIf rseg1.Fields("taxsur").Value = 3 Then 'Added/subtract
                        irate3 = x3rate
                    End If
                    Dim fff = 0
                    Dim STACKT = 1
                    If rstqty.RecordCount > 0 Then rstqty.MoveFirst()
                    ' Each party in rstqty is checked against the component's party name, and a
                    ' row is written only when they match.
                    While Not rstqty.EOF

                        If rseg1.Fields("tx").Value = rstqty.Fields("pname").Value Then
                            ' Row layout: string2 'P', string3 the line date, string1 the account
                            ' name with quotes doubled, double1 pcode, double2 the taxable amount,
                            ' double3 the tax rounded to two places (28.5 is written as 28.50),
                            ' and double4 the GSTTYPE. A null GSTTYPE gives "" from ToString and
                            ' so 0 from Val.
                            db.Execute("INSERT INTO temp4(string2,string3,string1,double1,double2,double3,double4)values('P','" & rst2.Fields("sdate").Value & "','" & Replace(rseg1.Fields("tx").Value & "", "'", "''") & "'," & rstqty.Fields("pcode").Value & "," & Format(Val(amt), "########0.00") & "," & Format(Val(xEdu), "########0.00") & "," & Val(rseg1.Fields("gsttype").Value.ToString) & ")")
                        End If
                        STACKT = STACKT + 1
                        rstqty.MoveNext()
                    End While
                End If

                rseg1.MoveNext()

            End While

            g1 = 0
            If JK_Modprogress.JK_ReSetProgressbar("MONTHLY GST INPUT AND OUTPUT ", "Preparing...", 0, 0, "", -1) Then GoTo CloseAll
            rst2.MoveNext()
        End While

' CloseAll is reached on a stopped run, when there are no tax accounts, when there are no lines,
' or after the last line. Each object is closed only if its State is 1 (open).
CloseAll:
        If rsstructcount.State = 1 Then rsstructcount.Close()
        If rst2.State = 1 Then rst2.Close()
        If rstqty.State = 1 Then rstqty.Close()
        If rseg1.State = 1 Then rseg1.Close()
        If rsTXP.State = 1 Then rsTXP.Close()
        If db.State = 1 Then db.Close()


    End Sub

End Class
