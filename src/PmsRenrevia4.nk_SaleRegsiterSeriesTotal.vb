' Writes one series-total block into the MSHFlexGrid1 grid of the passed form: a label row, plus a
' row below it for tax-inclusive values. Caller-built running totals go into fixed columns 9 to
' 19. After them comes a run of per-record columns, one group for each row of mytemp2, followed by
' charge, quantity, payment and GST columns. Amounts are negated for credit and return document
' types. The result is the row index the caller should continue from; when fflag is 1 nothing is
' written and only that index is returned.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient

Partial Public Class PmsRenrevia4
      
	''' <summary>
	''' The array arguments (b_salevaluetotalbefore through b_OnFr_TaxFr) are read from index 1
	''' upward, one element per record in mytemp2, so they need entries at indexes 1 through the
	''' record count.
	''' </summary>
	Public Function nk_SaleRegsiterSeriesTotal(ByVal myform As Object, ByVal I As Integer, ByVal mrec As Object, ByVal P_AcName As Object, ByVal b_recct As Object, ByVal b_net1 As Object, ByVal b_net As Object, ByVal b_discount As Object, ByVal b_tidis1 As Object, ByVal b_tidis2 As Object, ByVal b_netdis As Object, ByVal b_totfreeval As Object, ByVal b_totfreeamount As Object, ByVal b_totfreetax As Object, ByVal b_totamtvalue As Object, ByVal b_totfreeval1 As Object, ByVal b_cashdis As Object, ByVal b_frg As Object, ByVal b_roundoff As Object, ByVal b_gross As Object, ByVal b_on3 As Object, ByVal b_on4 As Object, ByVal b_tontax As Double, ByVal b_salevaluetotalbefore As Object, ByVal b_salevalueTotalbefore_tax As Object, ByVal b_salevaluetotal As Object, ByVal b_salevaluetotal_tax As Object, ByVal b_onamounttotal As Object, ByVal b_totaltax As Object, ByVal b_t_onamounttotal As Object, ByVal mytemp2 As ADODB.Recordset, ByVal tQty As Object, ByVal SDISFR As Object, ByVal CashTot As Object, ByVal credittot As Object, ByVal sw_frprod As Boolean, ByVal b_OnFr_TaxFr As Object, ByVal b_freetax As Object, ByVal b_freeonamt As Object, ByVal b_freeonAmount As Double, ByVal sw_nocase As Boolean, ByVal sw_product As Boolean, ByVal Tp_cgst As Object, ByVal Tp_sgst As Object, ByVal Tp_igst As Object, ByVal Tp_cess As Object, ByVal fflag As Integer, ByVal regp As Integer, ByVal unregp As Integer, ByVal exvall As Object, Optional ByVal dctype As String = "") As Object
		' Any failing statement, such as a missing array entry, an out-of-range column or
		' arithmetic on an empty value, is skipped and the rest still runs, so a partly filled
		' block can be left with no error reaching the caller.
		On Error Resume Next
		Dim k, k1, l As Object
		Dim l1 As Object
		Dim b_noproduct As Object
		Dim pp As New clsPmsErrorLog
		Dim pmultiply As Integer = 1
        ' Only CDT and SRET flip the sign of every written amount, e.g. a b_net of 250 shows as
        ' -250.00; any other dctype, including the default empty string, keeps the sign.
        If dctype = "CDT" Or dctype = "SRET" Then
            pmultiply = -1
        End If

        ' Skips all grid writes and goes straight to the return, which still advances the index by
        ' two.
        If fflag = 1 Then
            GoTo slnext
        End If
        ' Grows the grid before writing so that the label row I+1 and the Value+Tax row beneath it
        ' exist.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
        I = I + 1

        ' Str puts a leading space before a positive number and the trims remove it, so a b_recct
        ' of 12 gives "SERIES TOTAL-12".
        myform.MSHFlexGrid1.set_TextMatrix(I, 0, "SERIES TOTAL-" + LTrim(RTrim(Str(b_recct)))) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I + 1, 0, "Value+Tax :")
        ' Row and Col must be set first because CellBackColor colours only the current cell.
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The pattern forces two decimals and at least one integer digit with no separators, e.g.
        ' -1234.5 becomes "-1234.50" and 0 becomes "0.00".
        myform.MSHFlexGrid1.set_TextMatrix(I, 9, VB6.Format(b_net1 * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 10, VB6.Format(b_net * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 11
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(I, 11, VB6.Format(b_discount * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 12, VB6.Format(b_tidis1 * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 13, VB6.Format(b_tidis2 * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 14, VB6.Format(b_netdis * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 15, VB6.Format(b_totfreeval * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 16, VB6.Format(b_freeonAmount * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 17, VB6.Format(b_totfreetax * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 18, VB6.Format(b_totamtvalue * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, 19, VB6.Format(b_totfreeval1 * pmultiply, "########0.00")) : I = I
        ' Rewinds so the loop covers every record even if the caller left the cursor elsewhere;
        ' the guard avoids moving on an empty recordset, which then writes no per-record columns.
        If mytemp2.RecordCount > 0 Then
            mytemp2.MoveFirst()
        End If
        ' The column is l + k, so the first per-record column is 20; l1 is the 1-based array index
        ' that advances with each record.
        k = 1
        l1 = 1
        l = 19
        Do While Not mytemp2.EOF
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = l + k
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            ' Each record takes 8 columns when sw_frprod is set and 5 otherwise. With two records
            ' and no sw_frprod they fill columns 20-24 and 25-29 and k ends at 11; with sw_frprod
            ' they fill 20-27 and 28-35 and k ends at 17.
            If sw_frprod = True Then
                ' Val turns a non-numeric or empty entry into 0 before the sign is applied.
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(Val(b_salevaluetotalbefore(l1)) * pmultiply, "########0.00")) : I = I
                ' Tax-inclusive figures go one row down, under the "Value+Tax :" label, in the
                ' same column as their pre-tax figure.
                myform.MSHFlexGrid1.set_TextMatrix(I + 1, l + k, VB6.Format(Val(b_salevalueTotalbefore_tax(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 1, VB6.Format(Val(b_salevaluetotal(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I + 1, l + k + 1, VB6.Format(Val(b_salevaluetotal_tax(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 2, VB6.Format(Val(b_onamounttotal(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 3, VB6.Format(Val(b_freeonamt(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 4, VB6.Format(Val(b_totaltax(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 5, VB6.Format(Val(b_freetax(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 6, VB6.Format(Val(b_t_onamounttotal(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 7, VB6.Format(Val(b_OnFr_TaxFr(l1)) * pmultiply, "########0.00")) : I = I
                k = k + 8
            Else
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(Val(b_salevaluetotalbefore(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I + 1, l + k, VB6.Format(Val(b_salevalueTotalbefore_tax(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 1, VB6.Format(Val(b_salevaluetotal(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I + 1, l + k + 1, VB6.Format(Val(b_salevaluetotal_tax(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 2, VB6.Format(Val(b_onamounttotal(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 3, VB6.Format(Val(b_totaltax(l1)) * pmultiply, "########0.00")) : I = I
                myform.MSHFlexGrid1.set_TextMatrix(I, l + k + 4, VB6.Format(Val(b_t_onamounttotal(l1)) * pmultiply, "########0.00")) : I = I
                k = k + 5
            End If

            mytemp2.MoveNext()
            l1 = l1 + 1
        Loop


        ' Cash discount lands in the first column after the last per-record group, e.g. column 30
        ' in the two-record example without sw_frprod.
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(b_cashdis * pmultiply, "########0.00")) : I = I 'CashDiscount
        k = k + 1
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = l + k
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(b_frg * pmultiply, "########0.00")) : I = I
        k = k + 1
        'New Line
        If mrec > 0 Then
            ' When mrec is positive, one column is left blank for each element of P_AcName, from
            ' LBound to UBound, so every later column shifts right by that count.
            For k1 = LBound(P_AcName) To UBound(P_AcName)
                k = k + 1
            Next k1
        End If
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(b_roundoff * pmultiply, "########0.00")) : I = I 'RoundOff
        k = k + 1
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = l + k

        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(b_gross * pmultiply, "########0.00")) : I = I
        ' Adding 2 leaves one empty column between gross and b_on3.
        k = k + 2
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(b_on3 * pmultiply, "########0.00")) : I = I
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(b_on4 * pmultiply, "########0.00")) : I = I
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(b_tontax * pmultiply, "########0.00")) : I = I
        k = k + 1
        ' No pattern is given, so the quantity keeps its own decimals instead of being padded to
        ' two.
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(tQty * pmultiply)) : I = I
        ' Adding 3 leaves two empty columns before SDISFR.
        k = k + 3
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(SDISFR * pmultiply, "########0.00")) : I = I
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(CashTot * pmultiply, "########0.00")) : I = I
        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(I, l + k, VB6.Format(credittot * pmultiply, "########0.00")) : I = I
        k1 = 0
        k1 = l + k
        If sw_nocase = True Then
            k1 = k1 + 1
        End If
        b_noproduct = ""
        If sw_product = True Then
            k1 = k1 + 1
        End If
        ' GST columns are placed relative to the grid's right edge rather than to k, so their
        ' position depends only on the column count; the final column is not written here.
        myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.cols - 5, VB6.Format(Tp_cgst * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.cols - 4, VB6.Format(Tp_sgst * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.cols - 3, VB6.Format(Tp_igst * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.set_TextMatrix(I, myform.MSHFlexGrid1.cols - 2, VB6.Format(Tp_cess * pmultiply, "########0.00")) : I = I
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : I = I + 1
slnext:
        nk_SaleRegsiterSeriesTotal = I + 2
    End Function

End Class
