' Computes a tax amount for an item line by walking the tax plan rows for a named tax and summing
' each row's tax where its account matches a listed tax account. RG_BuildAccountList turns the
' caller's comma-separated account codes into a SQL IN list. That list both picks the tax-type
' party records and restricts the tax plan rows. Each tax plan row, taken in orderby sequence,
' picks a base from rate, MRP or MRP with the tax backed out, and may compound it with tax built
' up by earlier rows. It then adds its own tax to running totals that later rows read, so the
' result depends on row order.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Each comma-separated item is trimmed. A value wrapped in single quotes is unwrapped and its
    ''' doubled quotes undone, blanks are dropped, numbers pass bare and anything else is re-quoted
    ''' with its quotes doubled. For example " 101, 'A''B' ,," gives 101,'A''B'.
    ''' </summary>
    Private Function RG_BuildAccountList(ByVal codes As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        If codes Is Nothing Then codes = ""
        For Each item As String In codes.Split(","c)
            Dim code As String = item.Trim()
            If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
                code = code.Substring(1, code.Length - 2).Replace("''", "'")
            ElseIf code.Length = 0 Then
                Continue For
            End If
            If Regex.IsMatch(code, "^-?[0-9]+(\.[0-9]+)?$") Then
                parts.Add(code)
            Else
                parts.Add("'" & code.Replace("'", "''") & "'")
            End If
        Next
        ' With no usable code the list is NULL, so an IN (NULL) clause matches no rows rather than
        ' leaving empty brackets.
        If parts.Count = 0 Then Return "NULL"
        Return String.Join(",", parts.ToArray())
    End Function

    Public Function RG_ReturnTaxValue(ByVal constring As String, ByVal Rate1 As Double, _
                                        ByVal Mrp1 As Double, ByVal Qty1 As Double, _
                                        ByVal Free1 As Double, ByVal Dis1 As Double, ByVal acc_name As String, _
                                        ByVal P_Tax As String) As Object

        ' A connection or tax query that cannot open raises to the caller. A failing step in the
        ' loop (a NULL field) is skipped, and the loop goes on.
        On Error GoTo 0
        Dim OK, V_Amount, TaxAmt, b_before, r1, value1, LessPer, frt, dis, surchg, surchgb
        Dim surchg1, checkflag, disper1, value2, disamt1, checkflag1, value21, bef1, mar1, V_Net, LoadingAmt
        Dim LoadingOnTotalAmt, Loading, V_EDU_TAX1, V_H_EDU_TAX1, aftbef, bef2, surchgAmt, surchg2

        Dim ll_err As clsPmsErrorLog = New clsPmsErrorLog

        'Added On 28/02/2013-To Attach Loading Amount To Taxable Amount If Checked.

        Dim conbd As ADODB.Connection = New ADODB.Connection
        conbd.Open(constring)

        Dim rsTax As ADODB.Recordset = New ADODB.Recordset
        Dim rsP_tax1 As ADODB.Recordset = New ADODB.Recordset
        Dim rsP_tax As ADODB.Recordset = New ADODB.Recordset

        If rsP_tax1.State = 1 Then rsP_tax1.Close()
        rsP_tax1 = Nothing
        rsP_tax1 = New ADODB.Recordset
        ' The unfiltered party table; later a Filter on pcode narrows it to the party behind each
        ' tax plan row so its pname can be compared.
        rsP_tax1.Open("select party.* from party ", conbd, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If rsP_tax.State = 1 Then rsP_tax.Close()
        rsP_tax = Nothing
        rsP_tax = New ADODB.Recordset


        Dim strP_tax As String
        Dim accountList As String = RG_BuildAccountList(P_Tax)
        ' Only party rows of account type 20 among the caller's codes; these are the accounts
        ' whose tax counts toward the result.
        strP_tax = "select party.* from party where accounttype=20  AND PCODE IN (" & accountList & ") order by pcode"
        rsP_tax.Open(strP_tax, conbd, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        TaxAmt = 0
        checkflag1 = 0
        OK = V_Amount
        TaxAmt = OK
        V_H_EDU_TAX1 = 0
        b_before = 0
        surchgAmt = 0
        value2 = 0
        disamt1 = 0
        bef1 = 0
        surchgb = 0
        LoadingAmt = 0
        V_Net = 0
        ' Tax plan rows for the named tax, limited to the same accounts; the orderby sequence
        ' matters because later rows read totals built by earlier ones.
        strP_tax = "select taxplan.* from taxplan where taxname = '" & Replace(acc_name, "'", "''") & "'" & " and account in (" & accountList & ") " & "order by orderby asc"

        rsTax.Open(strP_tax, conbd, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        On Error Resume Next
        Loading = 0

        If rsTax.State = 1 Then
            If rsTax.RecordCount > 0 Then rsTax.MoveFirst()
        End If

        Do Until rsTax.EOF = True

            surchg = rsTax("taxsur").Value
            aftbef = rsTax("afterbefore").Value
            disper1 = rsTax("taxonrate").Value
            frt = rsTax("taxonfree").Value
            LoadingOnTotalAmt = rsTax("calculateon").Value
            LessPer = rsTax("LessPerOnAmt").Value

            ' taxonrate chooses the base. 1 uses the rate, counting free quantity when taxonfree
            ' is true, with a discount of Dis1 percent rounded to two places. 2 uses MRP with no
            ' discount. 3 strips the row's own percent out of MRP, e.g. MRP 112.5 at 12.5 percent
            ' and qty 2 gives 100/112.5*112.5*2 = 200.
            If disper1 = 1 Then
                If frt = False Then
                    V_Amount = Rate1 * Qty1
                    r1 = Rate1 * Qty1
                Else
                    V_Amount = Rate1 * (Qty1 + Free1)
                    r1 = Rate1 * (Qty1 + Free1)
                End If
                If bef2 > 0 Then
                    dis = bef2
                Else
                    dis = Format(r1 * Dis1 / 100, "##########0.00")
                End If

                If mar1 > 0 Then
                    dis = dis + mar1
                End If
            ElseIf disper1 = 2 Then
                If frt = False Then
                    V_Amount = Mrp1 * Qty1
                Else
                    V_Amount = Mrp1 * (Qty1 + Free1)
                End If
                dis = 0
            ElseIf disper1 = 3 Then
                If frt = False Then
                    V_Amount = (100 / (100 + (Val(rsTax("percent").Value)))) * Mrp1 * Qty1
                Else
                    V_Amount = (100 / (100 + (Val(rsTax("percent").Value)))) * Mrp1 * (Qty1 + Free1)
                End If
                dis = 0
            End If

            ' calculateon 2 keeps the plain base. 3 adds LoadingAmt to the base or replaces it,
            ' depending on taxsur. Any other value adds surchgb, the tax from earlier rows, so a
            ' later tax is charged on tax.
            If LoadingOnTotalAmt = 2 Then
                V_Amount = V_Amount
            ElseIf LoadingOnTotalAmt = 3 And surchg = 1 Then
                V_Amount = V_Amount + LoadingAmt
            ElseIf LoadingOnTotalAmt = 3 And surchg = 2 Then
                V_Amount = LoadingAmt
            Else
                V_Amount = V_Amount + surchgb
            End If

            ' LessPerOnAmt abates the base by a percentage, e.g. 200 less 10 percent leaves 180 to
            ' tax.
            If LessPer <> 0 Then
                V_Amount = V_Amount - (V_Amount * LessPer / 100)
            End If
            If surchg1 <> 0 Then
                V_Amount = V_Amount + (surchg1 * Qty1)
            End If

            If V_EDU_TAX1 > 0 Then
                dis = dis - (dis * V_EDU_TAX1 / 100)
            End If

            OK = V_Amount
            TaxAmt = OK

            If Val(rsTax("percent").Value) >= 0 Then
                value2 = 0

                ' A taxsur 2 row ignores the base above and taxes an earlier total instead: bef1,
                ' LoadingAmt or b_before, chosen by calculateon.
                If rsTax("taxsur").Value = 2 Then
                    If LoadingOnTotalAmt = 2 Then
                        TaxAmt = bef1
                    ElseIf LoadingOnTotalAmt = 3 Then
                        TaxAmt = LoadingAmt
                    Else
                        TaxAmt = b_before
                    End If
                End If

                If rsTax("afterbefore").Value = 1 Then
                    value21 = TaxAmt - dis
                Else
                    value21 = TaxAmt
                End If

                ' afterbefore 1 charges tax on the amount after discount. taxsur 3 rows reduce OK
                ' and leave value2 at zero, so they add nothing to the result. Other rows add
                ' their tax to surchgb and b_before and set value2; e.g. rate 50, qty 4, Dis1 10
                ' at 5 percent gives (200-20)*5/100 = 9.
                If rsTax("afterbefore").Value = 1 Then
                    If rsTax("taxsur").Value = 3 Then
                        surchgAmt = b_before - surchgAmt + ((TaxAmt - dis) * rsTax("percent").Value / 100)
                        surchg2 = surchg2 + ((TaxAmt - dis) * rsTax("percent").Value / 100)
                        OK = OK - ((TaxAmt - dis) * rsTax("percent").Value / 100)
                    Else
                        b_before = b_before - surchgAmt + ((TaxAmt - dis) * rsTax("percent").Value / 100)
                        surchgb = surchgb + ((TaxAmt - dis) * rsTax("percent").Value / 100)
                        value2 = (TaxAmt - dis) * rsTax("percent").Value / 100
                        OK = OK + ((TaxAmt - dis) * rsTax("percent").Value / 100)
                    End If
                Else
                    If rsTax("taxsur").Value = 3 Then
                        surchgAmt = b_before - surchgAmt + ((TaxAmt - dis) * rsTax("percent").Value / 100)
                        surchg2 = surchg2 + ((TaxAmt - dis) * rsTax("percent").Value / 100)
                        OK = OK - ((TaxAmt - dis) * rsTax("percent").Value / 100)
                    Else
                        b_before = b_before - surchgAmt + ((TaxAmt) * rsTax("percent").Value / 100)
                        surchgb = surchgb + ((TaxAmt) * rsTax("percent").Value / 100)
                        value2 = (TaxAmt) * rsTax("percent").Value / 100
                        OK = OK + ((TaxAmt) * rsTax("percent").Value / 100)
                    End If
                End If
                ' bef1 keeps the first nonzero running tax so taxsur 2 rows can tax it later.
                ' LoadingAmt follows the running tax unless this row computes on the loading
                ' amount itself.
                If bef1 = 0 Then bef1 = surchgb
                If LoadingOnTotalAmt <> 3 Then LoadingAmt = surchgb
                If rsTax("taxsur").Value = 1 Then
                    TaxAmt = OK
                Else
                    If rsTax("taxsur").Value = 3 Then
                        TaxAmt = OK
                    End If
                End If

                ' The party row for this tax plan row's account is selected. value2, rounded to
                ' two decimals, is then added once for every selected tax party record with the
                ' same pname.
                rsP_tax1.Filter = "pcode=" & RG_BuildAccountList(rsTax("account").Value & "")
                checkflag = 0
                value1 = 1
                If rsP_tax.RecordCount > 0 Then rsP_tax.MoveFirst()

                Do Until rsP_tax.EOF = True
                    If rsP_tax1("pname").Value = rsP_tax("pname").Value Then
                        V_Net = Val(V_Net) + CDbl(Format(Val(value2), "#########0.00"))
                    End If
                    rsP_tax.MoveNext()
                Loop
            End If 'end of account related taxes

            ' The filter is cleared so the next row's account filter starts from the full party
            ' set.
            rsP_tax1.Filter = FilterGroupEnum.adFilterNone
            rsTax.MoveNext()
            disamt1 = value2

        Loop

        If conbd.State = 1 Then
            conbd.Close()
            conbd = Nothing
        End If

        ' The rounded total over all rows is returned boxed as Object; with no tax plan rows it
        ' stays 0.
        value2 = V_Net
        Return value2

    End Function

End Class
