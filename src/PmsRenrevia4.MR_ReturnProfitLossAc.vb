' Rebuilds the Balancesheet table from the groups whose account book is 'P' and returns one net
' figure taken from it. First each such group is copied into Balancesheet as a 'G' row. Those rows
' are then walked, and for each group other than code 20, every party whose account type equals
' the group's code gets its opening balance and its period debits and credits totalled. The totals
' come from helper functions, detail-table queries and the recordsets the caller passes in. Each
' party is written as an 'L' row, and the group's totals are written back onto its own row. A
' second pass visits the top-level groups of five fixed group codes and adds the size of each
' group's balance to one of two sums according to its sign, and the result is their difference; a
' progress callback can stop the work at many points.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' The result is returned as Object and holds clstk minus onstk formatted as text with two
    ''' decimals. The cdt1 to cdt2 range is the reporting period. yearfrom is where opening balances
    ''' start. openstock and closingstock are numeric stock figures. mrrec2, mrrcd3 and mrrcd4 must
    ''' already be open for their figures to count; each one is filtered here and its filter is
    ''' cleared again afterwards. myform must expose an MSHFlexGrid1 with a settable Rows property,
    ''' and it is reached by late binding.
    ''' </summary>
    Public Function MR_ReturnProfitLossAc(ByVal myform As Object, ByVal constring As String, ByVal yearfrom As Date,
                                          ByRef cdt1 As Date, ByRef cdt2 As Date,
                                          ByRef openstock As Object, ByRef closingstock As Object, ByVal mrrec2 As ADODB.Recordset,
                                          ByVal mrrcd3 As ADODB.Recordset, ByVal mrrcd4 As ADODB.Recordset) As Object

        ' Any failing statement is skipped and execution moves on to the next one. A query that
        ' fails to open leaves its recordset's State at 0, and the State checks further down then
        ' skip reading it.
        On Error Resume Next
        ' These six late-bound variables hold the SQL text that is assembled before each query; g
        ' also holds the final statement that gets opened.
        Dim g, o, s, ai, [as], by As Object
        ' This single connection serves every query and write in the method, and it is closed at
        ' the end only if the method runs to completion.
        Dim cc As New ADODB.Connection
        cc.Open(constring)
        Dim actbalance As Double
        Dim acgrp_agcode As Object
        Dim tmpref As Integer
        Dim grp As Integer
        Dim chk As Integer
        Dim j As Integer
        Dim onstk As Double
        Dim clstk As Double
        Dim lrow As Integer
        Dim chk1 As Integer
        Dim recb20a As New ADODB.Recordset
        Dim recb20b As New ADODB.Recordset
        Dim recb20c As New ADODB.Recordset
        Dim recb21 As New ADODB.Recordset
        Dim recb21a As New ADODB.Recordset
        Dim recb21b As New ADODB.Recordset
        Dim recb22a As New ADODB.Recordset
        Dim recb22b As New ADODB.Recordset
        Dim recb26 As New ADODB.Recordset
        Dim recb23 As New ADODB.Recordset
        Dim recb23a As New ADODB.Recordset
        Dim recb24 As New ADODB.Recordset
        Dim recb24a As New ADODB.Recordset
        Dim recb26a As New ADODB.Recordset
        Dim recb232 As New ADODB.Recordset
        Dim recc As New ADODB.Recordset
        Dim recb28 As New ADODB.Recordset
        Dim pname As String
        Dim ptype As Object
        Dim fname As String
        Dim cstock As Double
        Dim amt1, amt2 As Double
        Dim bslev As Integer
        ' These are per-group accumulators and are zeroed at the start of each group. bsclobpsq9
        ' is the signed net of party balances that ends up in the group's clbalance; obpp, obps,
        ' bsclobpp, bsclobps and bsclobppq9 are only accumulated here.
        Dim obpp, obps, bsclobpp, bsclobps, bsclobppq9, bsclobpsq9 As Double
        Dim grptype As Object
        Dim hName As String
        Dim grpcode As Object
        Dim cnt As Object
        Dim i As Object
        Dim strr As Object
        Dim openstk As Object
        ' pcru, pcrut, openp and openb are zeroed once before the group loop, not once per group,
        ' so they build running totals across all groups processed so far.
        Dim pcru, pcrut, openp, openb As Double
        Dim ldate As Date
        Dim cramt, dramt, amt3, sstkamt As Double
        Dim fdt As Date
        Dim tdt As Date
        Dim recb231 As New ADODB.Recordset
        Dim recb29 As New ADODB.Recordset
        Dim recb27 As New ADODB.Recordset
        Dim recb241 As New ADODB.Recordset
        Dim recparty As New ADODB.Recordset
        Dim recb242 As New ADODB.Recordset
        Dim recsgrp As New ADODB.Recordset
        Dim recbs As New ADODB.Recordset
        Dim recb19 As New ADODB.Recordset
        Dim recb18 As New ADODB.Recordset
        Dim rectrsearch As New ADODB.Recordset
        Dim recparty1 As New ADODB.Recordset
        Dim arrstr(10) As String
        Dim tmppcode As Integer

        ' recc holds every party and is used as an in-memory lookup: Filter narrows it to one
        ' pcode per party, and the filter is cleared straight after the lookup.
        g = "select * from party "
        If recc.State = 1 Then
            recc.Close()
        End If
        recc = Nothing
        recc = New ADODB.Recordset
        recc.Open(g, cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' rectrsearch (the parties sorted by name) and recparty1 (the company rows) are not read
        ' here; they are only handed to the round-off, discount, freight and balance helpers.
        g = "select * from party order by pname"
        rectrsearch = Nothing
        rectrsearch = New ADODB.Recordset
        rectrsearch.Open(g, cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        g = "select * from company"
        recparty1 = Nothing
        recparty1 = New ADODB.Recordset
        recparty1.Open(g, cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If recsgrp.State = 1 Then recsgrp.Close()
        recsgrp = Nothing
        recsgrp = New ADODB.Recordset
        ' Only groups whose account book is 'P' take part, and they are ordered by group name,
        ' which fixes the order in which rows are added to Balancesheet.
        recsgrp.Open("select groupaccount.* from  groupaccount where accountbook = 'P' order by groupname", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If recsgrp.RecordCount > 0 Then
            recsgrp.MoveFirst()
        End If

        openb = 0
        openp = 0
        pcru = 0
        pcrut = 0
        openstk = 0

        ' Every existing Balancesheet row is deleted first, so each call rebuilds the table from
        ' scratch, and any other reader of the table sees only this call's rows.
        strr = "delete * from Balancesheet"
        cc.Execute(strr)

        If recbs.State = 1 Then
            recbs.Close()
        End If
        recbs = Nothing
        recbs = New ADODB.Recordset
        ' The recordset is opened with a pessimistic lock so that AddNew and Update can insert the
        ' group rows.
        recbs.Open("select balancesheet.* from  balancesheet", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)

        If recbs.RecordCount > 0 Then
            recbs.MoveFirst()
        End If

        ' i ends as one more than the number of groups copied; for example, 3 groups leave i at 4,
        ' and that value is kept in cnt.
        i = 1
        If recsgrp.RecordCount > 0 Then
            recsgrp.MoveFirst()
            Do While recsgrp.EOF = False
                ' JK_ReSetProgressbar returning True stops the method at once, before any result
                ' is assigned, so the caller receives Nothing.
                If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                ' Each group is copied field by field as a 'G' row marked ShowRec. Its groupunder
                ' value is what the second pass uses to tell top-level groups from subgroups.
                recbs.AddNew()
                recbs.Fields("groupname").Value = recsgrp.Fields("groupname").Value
                recbs.Fields("groupaccno").Value = recsgrp.Fields("groupaccno").Value
                recbs.Fields("grouptype").Value = recsgrp.Fields("grouptype").Value
                recbs.Fields("groupunder").Value = recsgrp.Fields("groupunder").Value
                recbs.Fields("accountbook").Value = recsgrp.Fields("accountbook").Value
                recbs.Fields("ShowRec").Value = True
                recbs.Fields("Gtype").Value = "G"
                recbs.Update()

                i = i + 1

                recsgrp.MoveNext()
            Loop
            If recsgrp.RecordCount > 0 Then
                recsgrp.MoveFirst()
            End If
        Else
            ' With no 'P' groups the method exits before calculating, and the return value is left
            ' as Nothing.
            Exit Function
        End If

        cnt = i
        i = 1
        If recbs.State = 1 Then
            recbs.Close()
        End If
        recbs = Nothing
        recbs = New ADODB.Recordset
        ' The table is reopened so that the rows just added are visible. An optimistic lock lets
        ' each group row take its debit, credit and clbalance updates later on.
        recbs.Open("select balancesheet.* from  balancesheet", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

        If recbs.RecordCount > 0 Then
            recbs.MoveFirst()
        End If

        Do While recbs.EOF = False
            If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function

            ' grpcode is the key that links a group to its parties (party.accounttype) and to its
            ' child rows (balancesheet.groupunder).
            grpcode = recbs.Fields("groupaccno").Value
            hName = recbs.Fields("groupname").Value
            grptype = recbs.Fields("grouptype").Value

            ' Group code 20 is not matched against parties. Its path adds only zero amounts and
            ' whatever dramt, cramt, amt3 and cstock still hold from the last party of an earlier
            ' group, because those four are not zeroed here.
            If grpcode = 20 Then
                'purchase a/c
                obpp = 0
                obps = 0
                bsclobpp = 0
                bsclobps = 0
                bsclobppq9 = 0
                bsclobpsq9 = 0
                bslev = 1
                fdt = cdt1
                tdt = cdt2

                amt1 = 0
                amt2 = 0

                ' VB.Format returns text, and with Option Strict Off adding it to a Double
                ' converts it back. Each addend is therefore rounded to two decimals first; for
                ' example 1234.567 becomes "1234.57" and adds 1234.57.
                amt1 = amt1 + VB.Format(amt2, "#########0.00")
                dramt = dramt + VB.Format(amt1, "#########0.00")
                amt3 = amt3 + VB.Format(amt1, "#########0.00")
                sstkamt = sstkamt + VB.Format(amt1, "########0.00")

                amt1 = 0
                amt2 = 0

                amt1 = amt1 + VB.Format(amt2, "##########0.00")
                ' Multiplying by -1 and then subtracting keeps the credit path symmetric with the
                ' debit path. An amt1 of -50 adds 50 to cramt and takes 50 off amt3.
                cramt = cramt + VB.Format((amt1 * -1), "##########0.00")
                amt3 = amt3 - VB.Format((amt1 * -1), "#########0.00")
                sstkamt = sstkamt - VB.Format((amt1 * -1), "##########0.00")

                bsclobppq9 = bsclobppq9 + VB.Format(cstock, "#########0.00")
                openstk = openstk + VB.Format(cstock, "#########0.00")
                pcru = pcru + VB.Format(dramt, "##########0.00")
                pcrut = pcrut + VB.Format(cramt, "##########0.00")
                obpp = obpp + VB.Format(cramt, "#########0.00")
                obps = obps + VB.Format(dramt, "#########0.00")

                ' A positive net goes to openp and bsclobpp, and a zero or negative net goes to
                ' openb and bsclobps as its magnitude. bsclobpsq9 always takes the signed value,
                ' so it ends as the net balance of the group.
                If amt3 > 0 Then
                    openp = openp + VB.Format(amt3, "##########0.00")
                    bsclobpp = bsclobpp + VB.Format(amt3, "#########0.00")
                    bsclobpsq9 = bsclobpsq9 + VB.Format(amt3, "########0.00")
                Else
                    openb = openb + VB.Format((amt3 * -1), "#########0.00")
                    bsclobps = bsclobps + VB.Format((amt3 * -1), "#########0.00")
                    bsclobpsq9 = bsclobpsq9 - VB.Format((amt3 * -1), "#########0.00")
                End If
            Else

                If recparty.State = 1 Then recparty.Close()
                recparty = Nothing
                recparty = New ADODB.Recordset
                ' This fetches the parties whose accounttype equals the current group code, sorted
                ' by name; the code goes into the SQL as unquoted numeric text.
                recparty.Open("select party.* from  party where accounttype = " & LTrim(Str(grpcode)) & " order by pname", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                If recb19.State = 1 Then
                    recb19.Close()
                End If
                recb19 = Nothing
                recb19 = New ADODB.Recordset
                ' recb19 is the recordset that receives one new 'L' row per party. It is reopened
                ' for each group so that rows added under earlier groups are included.
                recb19.Open("select balancesheet.* from  balancesheet where gtype <> 'G'", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                obpp = 0
                obps = 0
                bsclobpp = 0
                bsclobps = 0
                bsclobppq9 = 0
                bsclobpsq9 = 0

                If recparty.RecordCount > 0 Then
                    recparty.MoveFirst()
                End If
                Do While recparty.EOF = False
                    If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function

                    ' The per-party amounts are zeroed here: debit, credit, net balance and the
                    ' bslev flag. A bslev left at 0 later lets the voucher-detail sums be added.
                    cramt = 0
                    dramt = 0
                    amt3 = 0
                    bslev = 0
                    tmppcode = recparty.Fields("pcode").Value

                    ' The filter stands in for a keyed lookup. If no party row matches,
                    ' RecordCount is 0 and the "party Not Found" branch runs.
                    recc.Filter = "pcode=" & tmppcode

                    fname = " "
                    If recc.RecordCount > 0 Then
                        ptype = recc.Fields("accounttype").Value
                        cstock = 0

                        ' This chain sets the opening net amt3 according to account type and party
                        ' code. Types 12 and 13 sum two calls to
                        ' MR_ReturnSalePurchaseBalance_17122019: one from yearfrom to the day
                        ' before cdt1, and one over cdt1 to cdt2. Codes 8, 9 and 10 leave amt3 at
                        ' 0 here, and code 4 takes closingstock.
                        If ptype = 20 Then
                        Else
                            If ptype = 12 Then
                                amt3 = MR_ReturnSalePurchaseBalance_17122019(constring, tmppcode, yearfrom, cdt1.AddDays(-1))
                                amt3 = amt3 + MR_ReturnSalePurchaseBalance_17122019(constring, tmppcode, cdt1, cdt2)
                            Else
                                If ptype = 13 Then
                                    amt3 = MR_ReturnSalePurchaseBalance_17122019(constring, tmppcode, yearfrom, cdt1.AddDays(-1))
                                    amt3 = amt3 + MR_ReturnSalePurchaseBalance_17122019(constring, tmppcode, cdt1, cdt2)
                                Else
                                    If tmppcode = 8 Then ' round off
                                    Else
                                        If tmppcode = 9 Then 'discount
                                        Else
                                            If tmppcode = 10 Then 'freight
                                            Else
                                                If tmppcode = 4 Then 'stock
                                                    ' The stock party starts from the closingstock
                                                    ' argument, rounded to two decimals, and no other
                                                    ' source is added to it later.
                                                    amt3 = VB.Format(closingstock, "#########0.00")
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' cstock keeps the rounded opening figure of this party. It is added to
                        ' bsclobppq9 and openstk after all the other sources.
                        cstock = VB.Format(amt3, "#########0.00")
                        pname = recc.Fields("pname").Value
                    Else
                        ' When the party is missing, ptype is not reassigned, so the account-type
                        ' branches below act on the previous party's type.
                        MsgBox("party Not Found")
                    End If
                    ' The filter is cleared so that the next party's lookup starts from the full
                    ' recordset.
                    recc.Filter = ADODB.FilterGroupEnum.adFilterNone

                    ' For account type 20, the debit side is the purchase figure plus the mrrcd4
                    ' total, and the credit side is the sale figure plus the mrrcd3 total. bslev
                    ' is set to 1, which keeps the voucher-detail sums out.
                    If ptype = 20 Then
                        bslev = 1
                        fdt = cdt1
                        tdt = cdt2

                        amt1 = 0
                        amt2 = 0
                        'From purchase
                        mrrec2.Filter = "accnt=" & tmppcode & " and doctype='P'"
                        If mrrec2.State = 1 Then
                            If mrrec2.RecordCount > 0 Then
                                ' If that column or row is missing, the failing read is skipped
                                ' and amt2 stays at the 0 set just before.
                                amt2 = mrrec2.Fields(tmppcode.ToString).Value
                            End If
                        End If
                        mrrec2.Filter = ADODB.FilterGroupEnum.adFilterNone
                        mrrcd4.Filter = ("pcode=" & LTrim(Str(tmppcode)))
                        If mrrcd4.State = 1 Then
                            If mrrcd4.RecordCount > 0 Then
                                ' Val of the value's text turns a DBNull total into 0, because a
                                ' DBNull value gives an empty string and Val of an empty string is
                                ' 0.
                                amt2 = amt2 + Val(mrrcd4.Fields("mtotot2").Value.ToString)
                            End If
                        End If
                        ' Each caller-supplied recordset has its filter cleared straight after
                        ' use, so the caller gets it back unfiltered.
                        mrrcd4.Filter = ADODB.FilterGroupEnum.adFilterNone
                        amt1 = amt1 + amt2
                        dramt = dramt + amt1
                        amt3 = amt3 + amt1
                        sstkamt = sstkamt + amt1

                        'From sale
                        amt1 = 0
                        amt2 = 0
                        ' The same column lookup is repeated for the sale rows; the result goes to
                        ' the credit side and is subtracted from amt3.
                        mrrec2.Filter = "accnt=" & tmppcode & " and doctype='S'"
                        If mrrec2.State = 1 Then
                            If mrrec2.RecordCount > 0 Then
                                amt2 = mrrec2.Fields(tmppcode.ToString).Value
                            End If
                        End If
                        mrrec2.Filter = ADODB.FilterGroupEnum.adFilterNone
                        mrrcd3.Filter = ("pcode=" & LTrim(Str(tmppcode)))
                        If mrrcd3.State = 1 Then
                            If mrrcd3.RecordCount > 0 Then
                                amt2 = amt2 + Val(mrrcd3.Fields("mfromtot2").Value.ToString)
                            End If
                        End If
                        mrrcd3.Filter = ADODB.FilterGroupEnum.adFilterNone

                        amt1 = amt1 + amt2
                        cramt = cramt + amt1
                        amt3 = amt3 - amt1
                        sstkamt = sstkamt - amt1
                    End If

                    ' The per-party result sets are closed before the next queries. This stops
                    ' recb231 and recb232 from the previous party being read again, because their
                    ' State is then 0 unless this party reopens them.
                    If recb231.State = 1 Then recb231.Close()
                    If recb232.State = 1 Then recb232.Close()
                    If recb24a.State = 1 Then recb24a.Close()
                    If recb24.State = 1 Then recb24.Close()
                    If recb23a.State = 1 Then recb23a.Close()
                    If recb23.State = 1 Then recb23.Close()
                    If recb26.State = 1 Then recb26.Close()
                    If recb22b.State = 1 Then recb22b.Close()
                    If recb22a.State = 1 Then recb22a.Close()
                    If recb27.State = 1 Then recb27.Close()
                    If recb21b.State = 1 Then recb21b.Close()
                    If recb241.State = 1 Then recb241.Close()
                    If recb21a.State = 1 Then recb21a.Close()

                    ' The stock party (code 4) runs no further period queries, and its net stays
                    ' at the closingstock-based amt3 plus any sale or purchase totals added below.
                    If tmppcode = 4 Then ' closing stock
                        If recb231.State = 1 Then recb231.Close()
                        If recb232.State = 1 Then recb232.Close()
                        If recb24a.State = 1 Then recb24a.Close()
                        If recb24.State = 1 Then recb24.Close()
                        If recb23a.State = 1 Then recb23a.Close()
                        If recb23.State = 1 Then recb23.Close()
                        If recb26.State = 1 Then recb26.Close()
                        If recb22b.State = 1 Then recb22b.Close()
                        If recb22a.State = 1 Then recb22a.Close()
                        If recb27.State = 1 Then recb27.Close()
                        If recb21b.State = 1 Then recb21b.Close()
                        If recb241.State = 1 Then recb241.Close()
                        If recb21a.State = 1 Then recb21a.Close()
                    Else
                        If tmppcode = 8 Then 'round off
                            ' For round off, the opening balance comes from MR_ReturnRoundBalance
                            ' over yearfrom to the day before cdt1. The period figures come from
                            ' MR_ReturnRound with mode 1 for the debit side and mode 2 for the
                            ' credit side.
                            amt3 = MR_ReturnRoundBalance(constring, tmppcode, yearfrom, cdt1.AddDays(-1), rectrsearch, recparty1)
                            If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                            bslev = 1
                            fdt = cdt1
                            tdt = cdt2

                            amt1 = 0
                            amt2 = MR_ReturnRound(constring, tmppcode, fdt, tdt, 1, rectrsearch, recparty1)
                            amt1 = amt1 + VB.Format(amt2, "#########0.00")
                            dramt = dramt + VB.Format(amt1, "##########0.00")
                            amt3 = amt3 + VB.Format(amt1, "#########0.00")
                            sstkamt = sstkamt + VB.Format(amt1, "#########0.00")

                            amt1 = 0
                            ' The mode-2 value is negated before it is used. A return of -50 adds
                            ' 50 to cramt and reduces amt3 by 50, while a positive return would
                            ' reduce cramt instead.
                            amt2 = MR_ReturnRound(constring, tmppcode, fdt, tdt, 2, rectrsearch, recparty1)
                            amt1 = amt1 + VB.Format(amt2, "#########0.00")
                            cramt = cramt + VB.Format((amt1 * -1), "#########0.00")
                            amt3 = amt3 - VB.Format((amt1 * -1), "#########0.00")
                            sstkamt = sstkamt - VB.Format((amt1 * -1), "#########0.00")

                        Else

                            If tmppcode = 9 Then 'discount
                                ' Discount follows the same pattern as round off, using
                                ' MR_ReturnDiscountBalance for the opening figure and
                                ' MR_ReturnDiscount modes 1 and 2 for the period.
                                amt3 = MR_ReturnDiscountBalance(constring, tmppcode, yearfrom, cdt1.AddDays(-1), rectrsearch, recparty1)
                                If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                                bslev = 1
                                fdt = cdt1
                                tdt = cdt2

                                amt1 = 0
                                amt2 = MR_ReturnDiscount(constring, tmppcode, fdt, tdt, 1, rectrsearch, recparty1)
                                amt1 = amt1 + VB.Format(amt2, "##########0.00")
                                dramt = dramt + VB.Format(amt1, "#########0.00")
                                amt3 = amt3 + VB.Format(amt1, "#########0.00")
                                sstkamt = sstkamt + VB.Format(amt1, "#########0.00")

                                amt1 = 0
                                amt2 = MR_ReturnDiscount(constring, tmppcode, fdt, tdt, 2, rectrsearch, recparty1)
                                amt1 = amt1 + VB.Format(amt2, "###########0.00")
                                cramt = cramt + VB.Format((amt1 * -1), "##########0.00")
                                amt3 = amt3 - VB.Format((amt1 * -1), "#########0.00")
                                sstkamt = sstkamt - VB.Format((amt1 * -1), "#########0.00")

                            Else

                                If tmppcode = 10 Then 'freight
                                    ' Freight follows the same pattern again, using
                                    ' MR_ReturnFreightBalance and MR_ReturnFreight modes 1 and 2.
                                    amt3 = MR_ReturnFreightBalance(constring, tmppcode, yearfrom, cdt1.AddDays(-1), rectrsearch, recparty1)
                                    If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                                    bslev = 1
                                    fdt = cdt1
                                    tdt = cdt2

                                    amt1 = 0
                                    amt2 = MR_ReturnFreight(constring, tmppcode, fdt, tdt, 1, rectrsearch, recparty1)
                                    amt1 = amt1 + VB.Format(amt2, "#########0.00")
                                    dramt = dramt + VB.Format(amt1, "#########0.00")
                                    amt3 = amt3 + VB.Format(amt1, "#########0.00")
                                    sstkamt = sstkamt + VB.Format(amt1, "#########0.00")

                                    amt1 = 0
                                    amt2 = MR_ReturnFreight(constring, tmppcode, fdt, tdt, 2, rectrsearch, recparty1)
                                    amt1 = amt1 + VB.Format(amt2, "##########0.00")
                                    cramt = cramt + VB.Format((amt1 * -1), "#########0.00")
                                    amt3 = amt3 - VB.Format((amt1 * -1), "#########0.00")
                                    sstkamt = sstkamt - VB.Format((amt1 * -1), "##########0.00")

                                Else
                                    ' Types 12 and 13 already took their balances from
                                    ' MR_ReturnSalePurchaseBalance_17122019, so they skip the
                                    ' voucher-detail queries; bslev stays 0, but recb231 and
                                    ' recb232 stay closed.
                                    If ptype = 12 Then
                                    Else
                                        If ptype = 13 Then
                                        Else
                                            'from other accounts
                                            If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                                            If recb231.State = 1 Then recb231.Close()
                                            If recb232.State = 1 Then recb232.Close()
                                            If recb24a.State = 1 Then recb24a.Close()
                                            If recb24.State = 1 Then recb24.Close()
                                            If recb23a.State = 1 Then recb23a.Close()
                                            If recb23.State = 1 Then recb23.Close()
                                            If recb21.State = 1 Then recb21.Close()
                                            If recb20c.State = 1 Then recb20c.Close()
                                            If recb20b.State = 1 Then recb20b.Close()
                                            If recb20a.State = 1 Then recb20a.Close()

                                            ' For all other accounts the opening net comes from
                                            ' MR_ReturnBalance with cdt1 and the two flag
                                            ' arguments 1 and 1. It replaces any amt3 set earlier
                                            ' for this party.
                                            amt3 = MR_ReturnBalance(constring, tmppcode, cdt1, 1, 1, rectrsearch, recparty1)

                                            ' The date text is rearranged into a #month-day-year#
                                            ' literal by taking characters 4-5, then 1-2, then
                                            ' 7-10. This works only when the date's text form is
                                            ' two-digit day, two-digit month and then a four-digit
                                            ' year.
                                            o = "select sum(moneydetail.cramount) as mtotfrom from  moneydetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(tmppcode))
                                            s = "Select sum(voucherdetail.cramount) As mtotfrom from  voucherdetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                                            ai = "Select sum(journaldetail.cramount) As mtotfrom from  journaldetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                                            [as] = "Select sum(mjournaldetail.cramount) As mtotfrom from  mjournaldetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                                            by = "Select sum(footerdetail.cramount) As mtotfrom from  footerdetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))

                                            ' The credit amounts for the period are summed per
                                            ' table across five detail tables, and the outer SUM
                                            ' adds the five results together. When no rows match
                                            ' anywhere, the total is Null, which the IsDBNull
                                            ' check below treats as nothing to add.
                                            g = "select sum(mtotfrom) as mtotfrom2 from (" & o & " union all " & s & " union all " & ai & " union all " & [as] & " union all " & by & ")"
                                            recb231.Open(g, cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                                            o = "Select sum(moneydetail.dramount) As mtotto from  moneydetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                                            s = "Select sum(voucherdetail.dramount) As mtotto from  voucherdetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                                            ai = "Select sum(journaldetail.dramount) As mtotto from  journaldetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                                            [as] = "Select sum(mjournaldetail.dramount) As mtotto from  mjournaldetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                                            by = "Select sum(footerdetail.dramount) As mtotto from  footerdetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))

                                            ' This statement does the same summing for the debit
                                            ' amounts. recb232 supplies the debit side and recb231
                                            ' the credit side when bslev is 0.
                                            g = "select sum(mtotto) as mtotto2 from (" & o & " union all " & s & " union all " & ai & " union all " & [as] & " union all " & by & ")"
                                            recb232.Open(g, cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If recb26.State = 1 Then recb26.Close()
                    If recb22b.State = 1 Then recb22b.Close()
                    If recb22a.State = 1 Then recb22a.Close()
                    If recb27.State = 1 Then recb27.Close()
                    If recb21b.State = 1 Then recb21b.Close()
                    If recb241.State = 1 Then recb241.Close()
                    If recb21a.State = 1 Then recb21a.Close()

                    'sale
                    o = "Select sum(sale.gross) As saletot from  sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                    s = "Select sum(wholesale.gross) As saletot from  wholesale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                    ai = "Select sum(transferout.gross) As saletot from  transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And postinginaccount = True And pcode = " & LTrim(Str(tmppcode))
                    [as] = "Select sum(debit.gross) As saletot from  debit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And postinginaccount = True And pcode = " & LTrim(Str(tmppcode))
                    ' The four per-table sums are added together as saletot2; the result goes to
                    ' debit and raises amt3.
                    g = "select sum(saletot) as saletot2 from (" & o & " union all " & s & " union all " & ai & " union all " & [as] & ")"
                    recb26.Open(g, cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    'purchase
                    o = "Select sum(purchase.invamt) As purtot from  purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode))
                    s = "Select sum(transferin.invamt) As purtot from  transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And postinginaccount = True And pcode = " & LTrim(Str(tmppcode))
                    ai = "Select sum(credit.gross) As purtot from  credit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# And #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# And pcode = " & LTrim(Str(tmppcode)) & " And postinginaccount = True"
                    g = "select sum(purtot) as purtot2 from (" & o & " union all " & s & " union all " & ai & ")"
                    recb27.Open(g, cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function

                    ' Only parties that did not take a special path (type 20, round off, discount
                    ' or freight) have the voucher-detail sums added.
                    If bslev = 0 Then

                        If recb232.State = 1 Then
                            If recb232.RecordCount > 0 Then
                                ' The IsDBNull check skips the Null that an empty SUM produces, so
                                ' a party with no vouchers adds nothing.
                                If IsDBNull(recb232.Fields("mtotto2").Value) = False Then
                                    dramt = dramt + VB.Format(recb232.Fields("mtotto2").Value, "#########0.00")
                                    amt3 = amt3 + VB.Format(recb232.Fields("mtotto2").Value, "##########0.00")
                                    sstkamt = sstkamt + VB.Format(recb232.Fields("mtotto2").Value, "#########0.00")
                                End If
                            End If
                        End If
                        If recb231.State = 1 Then
                            If recb231.RecordCount > 0 Then
                                If IsDBNull(recb231.Fields("mtotfrom2").Value) = False Then
                                    cramt = cramt + VB.Format(recb231.Fields("mtotfrom2").Value, "#########0.00")
                                    amt3 = amt3 - VB.Format(recb231.Fields("mtotfrom2").Value, "#########0.00")
                                    sstkamt = sstkamt - VB.Format(recb231.Fields("mtotfrom2").Value, "#########0.00")
                                End If
                            End If
                        End If

                    End If
                    If recb26.State = 1 Then
                        If recb26.RecordCount > 0 Then
                            If IsDBNull(recb26.Fields("saletot2").Value) = False Then
                                dramt = dramt + VB.Format(recb26.Fields("saletot2").Value, "#########0.00")
                                amt3 = amt3 + VB.Format(recb26.Fields("saletot2").Value, "##########0.00")
                                sstkamt = sstkamt + VB.Format(recb26.Fields("saletot2").Value, "#########0.00")
                            End If
                        End If
                    End If
                    If recb27.State = 1 Then
                        If recb27.RecordCount > 0 Then
                            If IsDBNull(recb27.Fields("purtot2").Value) = False Then
                                cramt = cramt + VB.Format(recb27.Fields("purtot2").Value, "##########0.00")
                                amt3 = amt3 - VB.Format(recb27.Fields("purtot2").Value, "#########0.00")
                                sstkamt = sstkamt - VB.Format(recb27.Fields("purtot2").Value, "#########0.00")
                            End If
                        End If
                    End If

                    ' The party's figures are added into the group and running totals. dramt feeds
                    ' pcru and obps, and cramt feeds pcrut and obpp.
                    bsclobppq9 = bsclobppq9 + VB.Format(cstock, "#########0.00")
                    openstk = openstk + VB.Format(cstock, "##########0.00")
                    pcru = pcru + VB.Format(dramt, "#########0.00")
                    pcrut = pcrut + VB.Format(cramt, "#########0.00")
                    obpp = obpp + VB.Format(cramt, "#########0.00")
                    obps = obps + VB.Format(dramt, "##########0.00")
                    ' An amt3 of 0 takes the else branch, which adds 0 to openb and bsclobps and
                    ' leaves bsclobpsq9 unchanged.
                    If amt3 > 0 Then
                        openp = openp + VB.Format(amt3, "#########0.00")
                        bsclobpp = bsclobpp + VB.Format(amt3, "#########0.00")
                        bsclobpsq9 = bsclobpsq9 + VB.Format(amt3, "#########0.00")
                    Else
                        openb = openb + VB.Format((amt3 * -1), "#########0.00")
                        bsclobps = bsclobps + VB.Format((amt3 * -1), "##########0.00")
                        bsclobpsq9 = bsclobpsq9 - VB.Format((amt3 * -1), "#########0.00")
                    End If

                    ' One 'L' row is written per party: groupaccno holds the party code and
                    ' groupname the party name, and debit, credit and clbalance are stored as
                    ' two-decimal text.
                    recb19.AddNew()
                    recb19.Fields("groupaccno").Value = recparty.Fields("pcode").Value
                    recb19.Fields("groupname").Value = recparty.Fields("pname").Value

                    recb19.Fields("debit").Value = VB.Format(dramt, "#########0.00")
                    recb19.Fields("credit").Value = VB.Format(cramt, "#########0.00")
                    recb19.Fields("clbalance").Value = VB.Format(amt3, "##########0.00")
                    ' groupunder links the party row to its group's code. The second pass uses
                    ' this link to find the ledger rows of a group.
                    recb19.Fields("groupunder").Value = recbs.Fields("groupaccno").Value
                    recb19.Fields("gtype").Value = "L"

                    ' showrec is set only when the group's showdetail is True; otherwise the field
                    ' keeps its default from the table.
                    If recbs.Fields("showdetail").Value = True Then
                        recb19.Fields("showrec").Value = True
                    End If

                    recb19.Update()
                    ldate = cdt1
                    chk1 = 0
                    If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                    recparty.MoveNext()
                Loop
            End If
            ' The group row gets the running pcru and pcrut, but clbalance gets this group's own
            ' signed net bsclobpsq9. For example, with parties netting 300 and -120, clbalance is
            ' 180.
            recbs.Fields("debit").Value = VB.Format(pcru, "#########0.00")
            recbs.Fields("credit").Value = VB.Format(pcrut, "#########0.00")
            recbs.Fields("clbalance").Value = bsclobpsq9
            recbs.Update()
            ' Update must run before MoveNext, or the group row's totals would not be saved before
            ' the cursor moves on.
            recbs.MoveNext()
            If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
        Loop
        lrow = 1
        clstk = 0
        onstk = 0

        If recsgrp.State = 1 Then recsgrp.Close()

        ' In the second pass, chk tracks grid rows on one side, j counts entries on the other, and
        ' lrow counts the lines that a group and its details would take.
        j = 1
        chk = 1
        grp = 1
        ' grp selects one group code per pass: 13, 12, 10, 11 and then 15. The loop condition grp
        ' < 6 gives exactly five passes.
        Do
            If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
            If grp = 1 Then

                If recbs.State = 1 Then
                    recbs.Close()
                End If
                recbs = Nothing
                recbs = New ADODB.Recordset
                recbs.Open("select balancesheet.* from  balancesheet where groupaccno = 13", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                j = j + 1

                ' On the first pass the openstock argument, rounded to two decimals, is added to
                ' onstk before any group balances.
                onstk = onstk + VB.Format(openstock, "##########0.00")
            ElseIf grp = 2 Then

                If recbs.State = 1 Then
                    recbs.Close()
                End If
                recbs = Nothing
                recbs = New ADODB.Recordset
                recbs.Open("select balancesheet.* from  balancesheet where groupaccno = 12", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' When chk reaches two less than the grid's row count, one row is added. For
                ' example, with Rows at 3 and chk at 1, Rows becomes 4.
                If chk = myform.MSHFlexGrid1.Rows - 2 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                ' On the second pass the closingstock argument is added to clstk before any group
                ' balances.
                clstk = clstk + VB.Format(closingstock, "##########0.00")
                chk = chk + 1
            ElseIf grp = 3 Then
                If recbs.State = 1 Then
                    recbs.Close()
                End If
                recbs = Nothing
                recbs = New ADODB.Recordset
                recbs.Open("select balancesheet.* from  balancesheet where groupaccno = 10", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ElseIf grp = 4 Then
                If recbs.State = 1 Then
                    recbs.Close()
                End If
                recbs = Nothing
                recbs = New ADODB.Recordset
                recbs.Open("select balancesheet.* from  balancesheet where groupaccno = 11", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ElseIf grp = 5 Then
                If recbs.State = 1 Then
                    recbs.Close()
                End If
                recbs = Nothing
                recbs = New ADODB.Recordset
                recbs.Open("select balancesheet.* from  balancesheet where groupaccno = 15", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            End If

            If recbs.RecordCount > 0 Then
                recbs.MoveFirst()
            End If

            Do While recbs.EOF = False
                If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function

                tmpref = 0

                ' Only top-level group rows count, meaning gtype 'G' with groupunder 0. Ledger
                ' rows and subgroups under the selected code are passed over.
                If recbs.Fields("groupunder").Value = 0 And recbs.Fields("gtype").Value = "G" Then
                    acgrp_agcode = recbs.Fields("groupaccno").Value
                    actbalance = 0
                    ' actbalance is BsheetVal for the group plus the group's stored clbalance,
                    ' each rounded to two decimals first.
                    actbalance = actbalance + VB.Format(BsheetVal(acgrp_agcode, constring), "##########0.00")
                    actbalance = actbalance + VB.Format(recbs.Fields("clbalance").Value, "#########0.00")

                    If recb19.State = 1 Then recb19.Close()
                    recb19 = Nothing
                    recb19 = New ADODB.Recordset
                    ' recb19 now holds this group's ledger rows whose balance is not zero; it is
                    ' used only to count detail lines.
                    recb19.Open("select balancesheet.* from  balancesheet where gtype = 'L' and groupunder = " & LTrim(Str(acgrp_agcode)) & " and clbalance <> 0 ", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    ' This test adds clbalance to actbalance, which already contains clbalance.
                    ' For example, with BsheetVal 300 and clbalance -200, actbalance is 100 and
                    ' the test value is -100.
                    If (actbalance + recbs.Fields("clbalance").Value) <> 0 Then
                        ' In the 'L' group type, a test value of zero or less adds the size of
                        ' actbalance to clstk and advances the grid counter. A positive value adds
                        ' it to onstk.
                        If recbs.Fields("grouptype").Value = "L" Then

                            If (actbalance + recbs.Fields("clbalance").Value) <= 0 Then

                                If chk = myform.MSHFlexGrid1.Rows - 2 Then
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                                tmpref = 1
                                ' Only the magnitude is added, so actbalance values of -100 and
                                ' 100 both add 100 to the chosen sum.
                                If actbalance >= 0 Then
                                    clstk = clstk + VB.Format(actbalance, "#########0.00")
                                Else
                                    clstk = clstk + VB.Format((actbalance * -1), "#########0.00")
                                End If
                                chk = chk + 1
                            Else
                                tmpref = 0
                                If actbalance >= 0 Then
                                    onstk = onstk + VB.Format(actbalance, "##########0.00")
                                Else
                                    onstk = onstk + VB.Format((actbalance * -1), "#########0.00")
                                End If

                                j = j + 1
                            End If
                            lrow = lrow + 1

                            ' Each ledger row under a group marked showdetail adds one line to
                            ' lrow.
                            If recbs.Fields("showdetail").Value = True Then
                                If recb19.RecordCount > 0 Then
                                    recb19.MoveFirst()
                                    Do While recb19.EOF = False
                                        lrow = lrow + 1
                                        recb19.MoveNext()
                                    Loop
                                End If
                            End If
                        Else

                            ' Other group types follow the same sign rule, clstk for zero or less
                            ' and onstk otherwise, but tmpref is set the opposite way and only j
                            ' is advanced.
                            If (actbalance + recbs.Fields("clbalance").Value) <= 0 Then
                                tmpref = 0
                                If actbalance >= 0 Then
                                    clstk = clstk + VB.Format(actbalance, "#########0.00")
                                Else
                                    clstk = clstk + VB.Format((actbalance * -1), "##########0.00")
                                End If
                            Else
                                tmpref = 1
                                If actbalance >= 0 Then
                                    onstk = onstk + VB.Format(actbalance, "#########0.00")
                                Else
                                    onstk = onstk + VB.Format((actbalance * -1), "##########0.00")
                                End If
                                j = j + 1
                            End If
                            ' For group code 4, the magnitude of closingstock is added to
                            ' actbalance after clstk and onstk have already taken this group's
                            ' figure, and actbalance is recomputed for the next group.
                            If recbs.Fields("groupaccno").Value = 4 Then
                                If closingstock >= 0 Then
                                    actbalance = actbalance + VB.Format(closingstock, "#########0.00")
                                Else
                                    actbalance = actbalance + VB.Format(closingstock * (-1), "##########0.00")
                                End If
                            End If

                            lrow = lrow + 1

                            If recbs.Fields("showdetail").Value = True Then
                                If recb19.RecordCount > 0 Then
                                    recb19.MoveFirst()
                                    Do While recb19.EOF = False
                                        lrow = lrow + 1
                                        recb19.MoveNext()
                                    Loop
                                End If
                            End If
                        End If
                        ' The direct subgroups of the top-level group are then visited, and those
                        ' with a non-zero balance add lines to lrow.
                        If recb18.State = 1 Then recb18.Close()
                        recb18 = Nothing
                        recb18 = New ADODB.Recordset

                        recb18.Open("select balancesheet.* from  balancesheet where gtype = 'G' and groupunder = " & LTrim(Str(acgrp_agcode)), cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If recb18.RecordCount > 0 Then
                            recb18.MoveFirst()
                            Do While recb18.EOF = False
                                If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                                If recb19.State = 1 Then recb19.Close()
                                recb19 = Nothing
                                recb19 = New ADODB.Recordset
                                ' For each subgroup, recb19 is reopened with that subgroup's
                                ' non-zero ledger rows so that its detail lines can be counted.
                                recb19.Open("select balancesheet.* from  balancesheet where gtype = 'L' and groupunder = " & LTrim(Str(recb18.Fields("groupaccno").Value)) & " and clbalance <> 0 ", cc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                                ' A subgroup of type 'L' or 'A' with a non-zero clbalance adds one
                                ' line to lrow, plus its ledger rows when showdetail is True;
                                ' other types add nothing.
                                If recb18.Fields("grouptype").Value = "L" And recb18.Fields("clbalance").Value <> 0 Then

                                    lrow = lrow + 1

                                    If recb18.Fields("showdetail").Value = True Then
                                        If recb19.RecordCount > 0 Then
                                            recb19.MoveFirst()
                                            Do While recb19.EOF = False
                                                lrow = lrow + 1
                                                recb19.MoveNext()
                                            Loop
                                        End If
                                    End If
                                ElseIf recb18.Fields("grouptype").Value = "A" And recb18.Fields("clbalance").Value <> 0 Then

                                    lrow = lrow + 1

                                    If recb18.Fields("showdetail").Value = True Then
                                        If recb19.RecordCount > 0 Then
                                            recb19.MoveFirst()
                                            Do While recb19.EOF = False
                                                lrow = lrow + 1
                                                recb19.MoveNext()
                                            Loop
                                        End If
                                    End If
                                End If

                                recb18.MoveNext()
                            Loop

                        End If

                    End If

                End If
                If JK_Modprogress.JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) = True Then Exit Function
                recbs.MoveNext()

            Loop

            ' grp is advanced at the end of each pass, so the next pass opens a different group
            ' code.
            grp = grp + 1
        Loop While grp < 6

        ' Cleanup runs only when the method reaches this point; each Close is guarded by State so
        ' that already closed recordsets are left alone.
        If recsgrp.State = 1 Then
            recsgrp.Close()
        End If
        If recparty.State = 1 Then
            recparty.Close()
        End If
        If recbs.State = 1 Then
            recbs.Close()
        End If
        If recb19.State = 1 Then
            recb19.Close()
        End If
        If cc.State = 1 Then
            cc.Close()
        End If

        ' Both branches return clstk minus onstk as two-decimal text. With clstk 1500 and onstk
        ' 1200 the result is "300.00", and with the values swapped it is "-300.00".
        If clstk > onstk Then
            MR_ReturnProfitLossAc = VB.Format(clstk - onstk, "##########0.00")
        Else
            MR_ReturnProfitLossAc = VB.Format(clstk - onstk, "##########0.00")
        End If

        ' The remaining recordsets are closed here, including the lookups opened at the start; the
        ' State guards make repeat closes harmless.
        If recb19.State = 1 Then recb19.Close()

        If recc.State = 1 Then recc.Close()

        If rectrsearch.State = 1 Then rectrsearch.Close()

        If recparty1.State = 1 Then recparty1.Close()

        If recb231.State = 1 Then recb231.Close()

        If recbs.State = 1 Then recbs.Close()

        If cc.State = 1 Then cc.Close()

    End Function
End Class
