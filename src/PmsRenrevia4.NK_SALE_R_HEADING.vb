' Builds the column headings of a sales register and sets up the grid on the passed form to show
' them. Fixed headings go into Head from index 1, and the two tax names among them come from the
' parameter table. Next comes one group of headings for each row of mytemp2, then one heading for
' each account in P_AcName when mrec is positive, and then closing totals and optional columns
' chosen by the switches. The counter cc ends equal to the number of headings and becomes the
' grid's column count. calon picks the wording of every calculated-amount heading.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System
Imports System.Data.SqlClient
Imports System.Security.Cryptography



Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic
Partial Public Class PmsRenrevia4
	
	''' <summary>
	''' Head is passed ByRef and filled from index 1, so the caller must size it for every heading
	''' the switches can add. W_MULTID only decides whether grid columns 12 and 13 are hidden.
	''' </summary>
	Sub NK_SALE_R_HEADING(ByVal constring As String, ByVal myform As Object, ByRef Head As Object, ByVal multidis As Object, ByVal W_MULTID As Object, ByVal mytemp2 As ADODB.Recordset, ByVal calon As Object, ByVal mrec As Object, ByVal P_AcName As Object, ByVal sw_nocase As Boolean, ByVal sw_product As Boolean, ByVal sw_FreeGoods As Boolean, ByVal gstcol As Boolean)
        ' A connection or parameter table that cannot open closes the connection and is raised
        ' to the caller. After that, any failure, such as a missing parameter field or a Head
        ' write past its bounds, is skipped and the next line runs.
        On Error GoTo HeadingErr
		Dim I As Object
		Dim J As Object
		Dim K As Object
		Dim a_Accname As Object
		Dim errlog As New clsPmsErrorLog
		Dim cnErr As New ADODB.Connection
		' This connection is used only to read the parameter table, and it is closed on both the
		' normal and the error exit.
		cnErr.Open(constring)
		Dim rsParameter As New ADODB.Recordset
		If rsParameter.State = 1 Then rsParameter.Close()
		rsParameter.Open("select * from parameter", cnErr, ADODB.CursorTypeEnum.adOpenStatic)
		On Error Resume Next
        ' cc is the index of the last heading written. After the fixed block it is 20, at "FREE *
        ' MRP".
        Dim cc As Integer = 1

        Head(cc) = "Inv. No."
        cc = cc + 1

        Head(cc) = "Inv. Date"
        cc = cc + 1

        Head(cc) = "Party Name"
        cc = cc + 1

        Head(cc) = "Address"
        cc = cc + 1

        Head(cc) = "City"
        cc = cc + 1

        Head(cc) = "Inv Type"
        cc = cc + 1

        Head(cc) = rsParameter.Fields("LocalTaxName").Value
        cc = cc + 1

        Head(cc) = rsParameter.Fields("CentralTaxName").Value
        cc = cc + 1

        Head(cc) = "DL No."
        cc = cc + 1

        Head(cc) = "Stock Trs."
        cc = cc + 1

        Head(cc) = "Sales"
        cc = cc + 1

        Head(cc) = "Discount"
        cc = cc + 1

        Head(cc) = "Disc 1"
        cc = cc + 1

        Head(cc) = "Disc 2"
        cc = cc + 1

        Head(cc) = "Total"
        cc = cc + 1

        Head(cc) = "Free Val."
        cc = cc + 1

        Head(cc) = "FreeTaxOnAmt"
        cc = cc + 1

        Head(cc) = "TaxOn Free"
        cc = cc + 1

        Head(cc) = "QTY * MRP"
        cc = cc + 1

        ' No increment follows this heading; every later heading increments cc first, so cc keeps
        ' pointing at the last entry written.
        Head(cc) = "FREE * MRP"

        ' Only a positive RecordCount enters the loop. MoveFirst rewinds the recordset whatever
        ' position the caller left it at.
        If mytemp2.RecordCount > 0 Then
            mytemp2.MoveFirst()
            Do While mytemp2.EOF = False
                ' Each product adds five headings, or eight when sw_FreeGoods is set. For example,
                ' two products without free goods take cc from 20 to 30.
                cc = cc + 1

                Head(cc) = "Sale Amt."
                cc = cc + 1

                Head(cc) = "Net Sale"
                cc = cc + 1

                Head(cc) = "On Amt.[" & mytemp2.Fields("pname").Value & "]"
                cc = cc + 1

                If sw_FreeGoods Then
                    Head(cc) = "On Amt.Fr.[" & mytemp2.Fields("pname").Value & "]"
                    cc = cc + 1
                End If

                Head(cc) = mytemp2.Fields("pname").Value
                cc = cc + 1
                If sw_FreeGoods Then
                    Head(cc) = mytemp2.Fields("pname").Value & " [Fr.]"
                    cc = cc + 1
                End If
                ' calon 1 labels the combined column with "Sale Amt.+", calon 2 with "Net Sale+",
                ' and any other value with "On Amt.+". The same rule picks the total headings
                ' further down.
                If calon = 1 Then
                    Head(cc) = "Sale Amt.+" + mytemp2.Fields("pname").Value
                    If sw_FreeGoods Then
                        cc = cc + 1
                        Head(cc) = "Sale Amt.+" + mytemp2.Fields("pname").Value & " [Fr.]"
                    End If
                Else
                    If calon = 2 Then
                        Head(cc) = "Net Sale+" + mytemp2.Fields("pname").Value
                        If sw_FreeGoods Then
                            cc = cc + 1
                            Head(cc) = "Net Sale+" + mytemp2.Fields("pname").Value & " [Fr.]"
                        End If
                    Else
                        Head(cc) = "On Amt.+" + mytemp2.Fields("pname").Value
                        If sw_FreeGoods Then
                            cc = cc + 1
                            Head(cc) = "On Amt.+" + mytemp2.Fields("pname").Value & " [Fr.]"
                        End If
                    End If
                End If
                mytemp2.MoveNext()
            Loop
        End If

        cc = cc + 1
        Head(cc) = "Cash Dis."

        cc = cc + 1
        Head(cc) = "Adj/Frt."

        ' P_AcName is read as a two-dimensional array. Each index of its first dimension adds one
        ' heading, taken from column 0, so rows 0 to 2 add three headings.
        If mrec > 0 Then
            For J = LBound(P_AcName) To UBound(P_AcName)
                cc = cc + 1
                a_Accname = P_AcName(J, 0)
                Head(cc) = a_Accname
            Next
        End If


        cc = cc + 1
        Head(cc) = "Round"

        cc = cc + 1
        Head(cc) = "Gross"

        cc = cc + 1
        Head(cc) = "Narration"

        cc = cc + 1
        If calon = 1 Then
            Head(cc) = "Sale Amt(T)"
        Else
            If calon = 2 Then
                Head(cc) = "Net Sale(T)"
            Else
                Head(cc) = "On Amt.(T)"
            End If
        End If

        cc = cc + 1
        Head(cc) = "Tax(T)"

        cc = cc + 1
        If calon = 1 Then
            Head(cc) = "Sale Amt+Tax"
        Else
            If calon = 2 Then
                Head(cc) = "NetSale+Tax"
            Else
                Head(cc) = "On Amt+Tax"
            End If
        End If

        cc = cc + 1
        Head(cc) = "Total Qty"

        cc = cc + 1
        Head(cc) = "Product Code"

        cc = cc + 1
        Head(cc) = "Lr no"

        cc = cc + 1
        Head(cc) = "Free+C.Dis"

        cc = cc + 1
        Head(cc) = "Cash Bill"

        cc = cc + 1
        Head(cc) = "Credit Bill"

        ' The optional columns come after the fixed totals, and "State Name-Code" is always
        ' written last.
        If sw_nocase Then
            cc = cc + 1
            Head(cc) = "NoOfCase"
        End If

        If sw_product Then
            cc = cc + 1
            Head(cc) = "Product Details"
        End If
        If gstcol Then
            cc = cc + 1
            Head(cc) = "CGST"

            cc = cc + 1
            Head(cc) = "SGST"

            cc = cc + 1
            Head(cc) = "IGST"

            cc = cc + 1
            Head(cc) = "CESS"

        End If


        cc = cc + 1
        Head(cc) = "State Name-Code"

        ' Rows 3 with one fixed row gives a heading row and two data rows. cc headings give
        ' columns 0 to cc-1.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(cc)
        myform.MSHFlexGrid1.fixedRows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 2400)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)

        myform.MSHFlexGrid1.set_ColWidth(5, 1300)
        myform.MSHFlexGrid1.set_ColWidth(6, 1800)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)

        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        ' Grid column n shows Head(n+1), so columns 12 and 13 hold "Disc 1" and "Disc 2". A zero
        ' width hides them when W_MULTID is 0.
        If W_MULTID = 0 Then

            myform.MSHFlexGrid1.set_ColWidth(12, 0)
            myform.MSHFlexGrid1.set_ColWidth(13, 0)
        End If


        ' Columns 0 to 8 get alignment code 1, which is also the code given later to the text
        ' columns. Columns 9 to 13 get code 7.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)

        myform.MSHFlexGrid1.set_ColAlignment(1, 1)

        myform.MSHFlexGrid1.set_ColAlignment(2, 1)

        myform.MSHFlexGrid1.set_ColAlignment(3, 1)


        myform.MSHFlexGrid1.set_ColAlignment(4, 1)


        myform.MSHFlexGrid1.set_ColAlignment(5, 1)


        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)


        myform.MSHFlexGrid1.set_ColAlignment(9, 7)

        myform.MSHFlexGrid1.set_ColAlignment(10, 7)


        myform.MSHFlexGrid1.set_ColAlignment(11, 7)


        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)

        ' These columns are counted from the end, so which headings they hit depends on the
        ' switches. With gstcol set, Cols-5 to Cols-2 are CGST, SGST, IGST and CESS. With no
        ' switch set, Cols-5 is "Lr no", and the loop below sets that column back to code 1.
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.Cols - 5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.Cols - 4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.Cols - 3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.Cols - 2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.Cols - 1, 1)

        ' The array is offset by one because Head starts at 1 while grid columns start at 0.
        For I = 0 To cc - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, I, Head(I + 1))
        Next

        ' Every column from 14 on first gets width 1500. Headings are then matched by their text,
        ' because their positions move with the number of products and accounts.
        For K = 14 To cc - 1
            myform.MSHFlexGrid1.set_ColWidth(K, 1500)

            If myform.MSHFlexGrid1.get_TextMatrix(0, K) = "Product Details" Or myform.MSHFlexGrid1.get_TextMatrix(0, K) = "NoOfCase" Or myform.MSHFlexGrid1.get_TextMatrix(0, K) = "Product Code" Or myform.MSHFlexGrid1.get_TextMatrix(0, K) = "Lr no" Or myform.MSHFlexGrid1.get_TextMatrix(0, K) = "Narration" Then
                myform.MSHFlexGrid1.set_ColAlignment(K, 1)
            End If

            If myform.MSHFlexGrid1.get_TextMatrix(0, K) = "Narration" Then
                myform.MSHFlexGrid1.set_ColWidth(K, 2500)
            Else
                If myform.MSHFlexGrid1.get_TextMatrix(0, K) = "Total Qty" Then
                    myform.MSHFlexGrid1.set_ColWidth(K, 1000)
                End If
            End If

        Next
        ' This runs after the loop so that the last column, "State Name-Code", ends at width 2000
        ' instead of the loop's 1500.
        myform.MSHFlexGrid1.set_ColWidth(myform.MSHFlexGrid1.Cols - 1, 2000)
        If cnErr.State = 1 Then cnErr.Close()
        Exit Sub
HeadingErr:
        ' Only failures before error handling switches to Resume Next reach this point. The
        ' connection is closed, and the error is raised again with its original number, source and
        ' description.
        If cnErr.State = 1 Then cnErr.Close()
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
End Class
