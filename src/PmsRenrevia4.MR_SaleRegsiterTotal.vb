Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsRenrevia4

    Function MR_SaleRegsiterTotal(ByVal myform As Object, ByVal I As Integer, ByVal mrec As Object, ByVal P_AcName As Object, ByVal b_recct As Object, ByVal b_net1 As Object, ByVal b_net As Object, ByVal b_discount As Object, ByVal b_tidis1 As Object, ByVal b_tidis2 As Object, ByVal b_netdis As Object, ByVal b_totfreeval As Object, ByVal b_totfreeamount As Object, ByVal b_totfreetax As Object, ByVal b_totamtvalue As Object, ByVal b_totfreeval1 As Object, ByVal b_cashdis As Object, ByVal b_frg As Object, ByVal b_roundoff As Object, ByVal b_gross As Object, ByVal b_on3 As Object, ByVal b_on4 As Object, ByVal b_tontax As Double, ByVal b_salevaluetotalbefore As Object, ByVal b_salevalueTotalbefore_tax As Object, ByVal b_salevaluetotal As Object, ByVal b_salevaluetotal_tax As Object, ByVal b_onamounttotal As Object, ByVal b_totaltax As Object, ByVal b_t_onamounttotal As Object, ByVal mytemp2 As ADODB.Recordset, ByVal tQty As Object, ByVal SDISFR As Object, ByVal CashTot As Object, ByVal credittot As Object, ByVal sw_frprod As Boolean, ByVal b_OnFr_TaxFr As Object, ByVal b_freetax As Object, ByVal b_freeonamt As Object, ByVal b_freeonAmount As Double, ByVal sw_nocase As Boolean, ByVal sw_product As Boolean, ByVal Tp_cgst As Object, ByVal Tp_sgst As Object, ByVal Tp_igst As Object, ByVal Tp_cess As Object, ByVal fflag As Integer, ByVal regp As Integer, ByVal unregp As Integer, ByVal exvall As Object, Optional ByVal dctype As String = "") As Object
        ' With Resume Next, any failing statement is skipped and the rest still runs, so a bad
        ' array index or late-bound call leaves cells blank instead of stopping the block.
        On Error Resume Next
        Dim k, ik As Object
        Dim ls, m, s As Object
        Dim kk As Object
        Dim lk As New clsPmsErrorLog
        ' sign flips every figure written below, so credit-type and return documents (dctype "CDT"
        ' or "SRET") show as negative totals.
        Dim sign As Integer = 1
        If dctype = "CDT" Or dctype = "SRET" Then sign = -1
        If fflag <> 1 Then
            ' 10.2.09
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
            I = I + 1
            ' Str puts a leading space before a positive count, which the trims remove before it
            ' is joined to the label.
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, dctype & " TOTAL-" + LTrim(RTrim(Str((b_recct)))))
            ' Row I+1 holds the tax halves of the per-record groups written in the loop below.
            myform.MSHFlexGrid1.set_TextMatrix(I + 1, 0, "Value+Tax :")
            ' Setting Row and Col first selects the cell that CellBackColor then paints, here
            ' column 10 of the totals row.
            myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = 10 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(I, 9, Format(b_net1 * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 10, Format(b_net * sign, "########0.00"))

            myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = 11 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(I, 11, Format(b_discount * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 12, Format(b_tidis1 * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 13, Format(b_tidis2 * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 14, Format(b_netdis * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 15, Format(b_totfreeval * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 16, Format(b_freeonAmount * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 17, Format(b_totfreetax * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 18, Format(b_totamtvalue * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 19, Format(b_totfreeval1 * sign, "########0.00"))

            ' The cursor is rewound only when records exist, so an empty recordset skips the loop
            ' straight away.
            If mytemp2.RecordCount > 0 Then mytemp2.MoveFirst()
            'Start Added for Proper Sorting at Summary Purpose
            ls = 1
            m = 1
            s = 19

            ' The loop reads no field: the record count alone decides how many groups are written,
            ' and m picks the matching element of each array.
            Do While mytemp2.EOF = False
                'End Added for Proper Sorting at Summary Purpose
                myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = s + ls : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                ' With sw_frprod set each group takes 8 columns, adding the free on-amount, free
                ' tax and OnFr_TaxFr values; otherwise it takes 5.
                If sw_frprod = True Then 'sfr
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(Val(b_salevaluetotalbefore(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, s + ls, Format(Val(b_salevalueTotalbefore_tax(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 1, Format(Val(b_salevaluetotal(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, s + ls + 1, Format(Val(b_salevaluetotal_tax(m)) * sign, "########0.00"))

                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 2, Format(Val(b_onamounttotal(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 3, Format(Val(b_freeonamt(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 4, Format(Val(b_totaltax(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 5, Format(Val(b_freetax(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 6, Format(Val(b_t_onamounttotal(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 7, Format(Val(b_OnFr_TaxFr(m)) * sign, "########0.00"))
                    ls = ls + 8
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(Val(b_salevaluetotalbefore(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, s + ls, Format(Val(b_salevalueTotalbefore_tax(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 1, Format(Val(b_salevaluetotal(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, s + ls + 1, Format(Val(b_salevaluetotal_tax(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 2, Format(Val(b_onamounttotal(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 3, Format(Val(b_totaltax(m)) * sign, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, s + ls + 4, Format(Val(b_t_onamounttotal(m)) * sign, "########0.00"))
                    ls = ls + 5
                End If
                mytemp2.MoveNext()
                m = m + 1
            Loop

            ' Example: two records without sw_frprod fill columns 20-24 and 25-29, leaving ls at
            ' 11, so cash discount lands in column 30 and freight in 31.
            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(b_cashdis * sign, "########0.00"))
            ls = ls + 1
            myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = s + ls : myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(b_frg * sign, "########0.00"))
            ls = ls + 1

            ' One column is left blank for each element of P_AcName, but only when mrec is above
            ' zero; with three elements, round-off moves from column 32 to 35.
            If mrec > 0 Then
                For ik = LBound(P_AcName) To UBound(P_AcName)
                    ls = ls + 1
                Next
            End If

            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(b_roundoff * sign, "########0.00"))
            ls = ls + 1

            myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.Col = s + ls : myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(b_gross * sign, "########0.00"))
            ' Adding 2 leaves the column after gross blank.
            ls = ls + 2

            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(b_on3 * sign, "########0.00"))
            ls = ls + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(b_on4 * sign, "########0.00"))
            ls = ls + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(b_tontax * sign, "########0.00"))

            ls = ls + 1
            ' Quantity is written unformatted, unlike the other figures.
            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, tQty * sign)
            ' Adding 3 leaves two blank columns before SDISFR; in the example above SDISFR sits in
            ' column 41, CashTot in 42 and credittot in 43.
            ls = ls + 3
            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(SDISFR * sign, "########0.00"))

            ls = ls + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(CashTot * sign, "########0.00"))

            ls = ls + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, s + ls, Format(credittot * sign, "########0.00"))

            kk = 0
            'MULTI GST ON 11.08.2022 AS ON DEFINAL
            kk = s + ls
            If sw_nocase = True Then kk = kk + 1
            k = ""
            If sw_product = True Then kk = kk + 1
            ' The GST and cess totals are placed from the grid's column count, not from ls, so
            ' they always fill the fifth- to second-last columns, whatever came before.
            myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.get_cols - 5, Format(Tp_cgst * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.get_cols - 4, Format(Tp_sgst * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.get_cols - 3, Format(Tp_igst * sign, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.get_cols - 2, Format(Tp_cess * sign, "########0.00"))

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            I = I + 1
            MR_SaleRegsiterTotal = I + 2
        Else
            MR_SaleRegsiterTotal = I
        End If
    End Function


End Class
