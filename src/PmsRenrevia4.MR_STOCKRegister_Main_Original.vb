' Lets the user settle a date range and pick products from the PHYSICAL group, then runs the stock
' register report for that choice. Dates come from the caller, from the company table's year
' bounds, or from a date dialog. The product choice is read back from a selection form's grid into
' two comma lists. The dates, lists and a direct flag are pushed as one entry onto the caller's
' display stack before the report routine runs. Under On Error Resume Next, a failing step does
' not stop the function; execution moves on to the next line.
Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    Function MR_STOCKRegister_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim txt1$
        Dim cCaption As String, cWidth As String, cAlign As String, cCritCaption As String, cTitle As String
        Dim cTitleCaption As String, cTitleWidth As String, cTitleAlign As String
        Dim sdt As String, d8 As String
        Dim ysdt As Date
        Dim direct As Integer
        Dim cn As New ADODB.Connection
        ' The same connection serves the company lookup and the product selection form, so each
        ' exit path closes it first.
        cn.Open(constring)
        ' The output form is blanked before any dialog appears, so a cancelled run leaves it
        ' empty.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""


        cdt1 = cddt1
        cdt2 = cddt2


        ' When the caller's report dates are not used, the company's yearfrom and yearto stand in
        ' for a missing or midnight-only date; the dialog is then shown either way.
        If UseReportDateUniv = False Then
            Dim rscompany As New ADODB.Recordset
            txt1$ = "SELECT yearfrom, yearto,prefix From company"
            rscompany.Open(txt1$, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscompany.Fields("yearto").Value
                cdt1.AddDays(1)
                ysdt = rscompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rscompany.Close()


            ' A dialog result of 5 ends the run with the connection closed, and the function
            ' returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function

            End If
        Else

            ' Here the dialog only appears when either date is missing or holds just midnight.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function

                End If

            End If


        End If

        ' Both dates are formatted month first, as the report call and the stack entry take them
        ' as text.
        sdt = Format(cdt1, "MM/dd/yyyy")
        d8 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        txt1$ = "Select product.pname,Product.pno1 from Product where ucase(ltrim(rtrim(Product.groupname)))='PHYSICAL' order by product.pname"

        cCaption = "Product,Pno"
        cWidth = "3000,800"
        cAlign = "1,1"
        ' Title settings for the selection form's second grid, whose first data cell later sets
        ' the direct flag.
        cTitle = "|SL|Transacted,All"
        cTitleCaption = "PARTY,PCODE"
        cTitleWidth = "2500,1200"
        cTitleAlign = "1,1"

        cCritCaption = "Select Product "
        SK_FrmCusparty.Text1.MaxLength = 5

        Call Sk_LoadCusparty(txt1$, 0, cCaption, cWidth, cAlign, 1, cn, 0, "", "", cTitle, 1, cTitleCaption, cTitleWidth, cTitleAlign, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Dim I As Integer
        Dim string1 As String
        Dim accodeStr As String

        Dim totbillno As Integer

        Dim notranssur As Integer

        ' When the reject box is ticked, nothing is added to the stack and Nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If


            notranssur = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            ' Rows whose column 1 holds 1 are chosen; column 3 values join unquoted and column 2
            ' values join quoted, so chosen values a/b and X/Y give "a,b" and "'X','Y'".
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1)) = 1 Then
                    If string1 = "" Then
                        string1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        string1 = string1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                    If accodeStr = "" Then
                        accodeStr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
                    Else
                        accodeStr = accodeStr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
                    End If
                    totbillno = totbillno + 1
                    notranssur = notranssur + 1
                End If
            Next

            ' With no row ticked, every product row is taken, so an empty selection means all
            ' products.
            If notranssur = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If string1 = "" Then
                        string1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        string1 = string1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                    If accodeStr = "" Then
                        accodeStr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
                    Else
                        accodeStr = accodeStr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
                    End If
                    totbillno = totbillno + 1
                Next
            End If

            ' A 1 in the first data cell of the second grid sets direct to 1; any other value
            ' gives 0.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                direct = 1
            Else
                direct = 0
            End If

            SK_FrmCusparty.Close()

            ' The entry goes into the next free slot; columns 0 to 9 hold a tag, the form, the
            ' connection string, both text dates, both dates and the two lists, then the flag.
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "LC REGISTER|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = sdt
            DispRecord(DispStack, 4) = d8
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = string1
            DispRecord(DispStack, 8) = accodeStr
            DispRecord(DispStack, 9) = CStr(direct)


            MR_STOCKRegister_g20062019(myform, constring, sdt, d8, cdt1, cdt2, string1, accodeStr, direct, False, "", LoginOperator, RptMenuPath, RptLegend, letterformat)


            ' The shared collection is cleared first so that it holds only the new stack depth and
            ' record array under keys "1" and "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)


            cn.Close()
            Return retval11
        End If

    End Function


End Class
