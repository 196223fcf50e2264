' Computes a product's stock balance and runs the sales outstanding report. RG_ReturnPnoBal nets
' one product's opening stock, sales, transfers out, credit notes and purchases for a date range
' in one parameterised query. MR_Salesoutstanding settles the report period from its arguments,
' the company year or a date dialog. It then lets the user pick parties with amounts still due in
' that period, records the run in DispRecord and hands off to MR_Salesduereport. Each function
' opens its own connection from the connection string and closes it before it returns.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns the net quantity of product Pno1: opening stock, plus credits and purchases dated
    ''' frDt to toDt, minus sales and transfers out in that range. For example, opening 100, sales
    ''' 30, transfers 10, credits 5 and purchases 20 give 100-30-10+5+20 = 85. Because errors are
    ''' resumed, a failing step never raises to the caller.
    ''' </summary>
    Public Function RG_ReturnPnoBal(ByVal constring As Object, ByVal Pno1 As Object, ByVal frDt As Object, ByVal toDt As Object) As Double
        On Error Resume Next
        '===============
        Dim PnoRetVal As Double
        Dim CustomError As New clsPmsErrorLog
        '=================================
        Dim Conn As New ADODB.Connection
        Dim rsPnoBal As New ADODB.Recordset
        Dim sql As String
        Dim rsqty As String
        Dim rsqtydeb As String
        Dim rsqtydebTW As String
        Dim rsqtycre As String
        Dim rsqtycreTR As String
        Dim cmdPnoBal As ADODB.Command
        Dim k As Integer

        Conn.Open(constring)
        PnoRetVal = 0
        '===================
        rsqty = "select iif(isnull(sum(quantity)),0,sum(quantity))  as qty from prodstockopening where pno1=?"
        ' Sales and transfers out are negated inside their own branches, so the outer query can
        ' simply add all five rows.
        rsqtydeb = "select iif(isnull(sum(quantity)),0,sum(quantity)) * (-1) as qty from sale left join saledetail on sale.invno=saledetail.invno where invdate between ? AND ? and pno1=?"

        rsqtydebTW = "select iif(isnull(sum(quantity)),0,sum(quantity)) * (-1) as qty from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where postinginreport=true and  invdate between ? AND ? and pno1=?"
        rsqtycre = "select iif(isnull(sum(quantity)),0,sum(quantity)) as qty from credit left join creditdetail on credit.creditno=creditdetail.creditno where postinginaccount=true AND status='F' and creditdate between ? AND ? and pno1=?"

        ' Purchases are counted by qtybilled, not by quantity.
        rsqtycreTR = "select iif(isnull(sum(qtybilled)),0,sum(qtybilled)) as qty from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where sdate between ? AND ? and pno1=?"

        ' UNION ALL keeps equal rows from different branches. Plain UNION would drop duplicates,
        ' such as two branches both returning 0 or 20, and the sum would be wrong.
        sql = "select sum(qty) as qty from (" & rsqty & " union all " & rsqtydeb & " UNION ALL " & rsqtydebTW & " UNION ALL " & rsqtycre & " UNION ALL " & rsqtycreTR & ")"
        cmdPnoBal = New ADODB.Command
        cmdPnoBal.ActiveConnection = Conn
        cmdPnoBal.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmdPnoBal.CommandText = sql
        ' ADO binds the ? placeholders by position, not by name. pno0 fills the opening-stock
        ' query, then each loop pass fills the from date, to date and product of one dated branch,
        ' in the order they appear in sql. Reordering the branches or their conditions would bind
        ' the wrong values.
        cmdPnoBal.Parameters.Append(cmdPnoBal.CreateParameter("pno0", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, Pno1))
        For k = 1 To 4
            cmdPnoBal.Parameters.Append(cmdPnoBal.CreateParameter("frdt" & k, ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, frDt))
            cmdPnoBal.Parameters.Append(cmdPnoBal.CreateParameter("todt" & k, ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, toDt))
            cmdPnoBal.Parameters.Append(cmdPnoBal.CreateParameter("pno" & k, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, Pno1))
        Next
        rsPnoBal = Nothing
        rsPnoBal = New ADODB.Recordset
        ' A static cursor makes RecordCount available for the check below.
        rsPnoBal.Open(cmdPnoBal, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)
        If rsPnoBal.RecordCount > 0 Then
            PnoRetVal = rsPnoBal.Fields("qty").Value
        End If
        RG_ReturnPnoBal = PnoRetVal
        '================================================
        If Not IsNothing(rsPnoBal) Then
            If rsPnoBal.State = 1 Then rsPnoBal.Close()
            rsPnoBal = Nothing
        End If
        '===================== Close Connection =========
        If Conn.State = 1 Then Conn.Close()

    End Function
    ''' <summary>
    ''' Picks the period and parties for the sales outstanding report, then runs MR_Salesduereport.
    ''' It returns Nothing when the user cancels, rejects the selection or no party matches.
    ''' </summary>
    Public Function MR_Salesoutstanding(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        Dim d1 As String
        Dim d2 As String
        Dim culcolw, culcoln As String
        Dim i As Integer
        Dim it As Object
        '============================
        ' A connection that cannot open raises to the caller; a failing step after it (a missing
        ' company row) is skipped.
        On Error GoTo 0
        '=======================
        Dim CustomError As New clsPmsErrorLog
        '==========================
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        On Error Resume Next

        ' The grid and captions are cleared first, so an abandoned run leaves the form empty.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_cols(0)


        myform.Label3.Text = ""
        myform.Text = ""
        '=======================
        cdt1 = cddt1
        cdt2 = cddt2
        '============================
        If UseReportDateUniv = False Then
            '========================================================================================================================
            Dim sql1 As String
            '==================================================================
            Dim rsCompDet As New ADODB.Recordset
            sql1 = "SELECT yearfrom, yearto,prefix From company"
            rsCompDet.Open(sql1, conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A value that is not a date, or holds only midnight, counts as unset. In that case
            ' the period falls back to the company row's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCompDet.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompDet.Fields("yearto").Value
                cdt1.AddDays(+1)
                Dim cYearfrom As Date
                cYearfrom = rsCompDet.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsCompDet.Close()

            ' A dialog result of 5 abandons the report: the connection is closed and nothing is
            ' returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
            '=================================================================================================================
        Else
            ' When report dates are universal, the dialog is shown only if the given dates are
            ' unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If
        '=============================================
        Dim sql As String
        Dim Caption As String
        Dim optt, pcodelist As String
        ' Month-first dates with literal slashes suit the # date literals in the party query
        ' below.
        d1 = Format(cdt1, "MM\/dd\/yyyy")
        d2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' Lists, once each and by name, the parties with a type-2 sale that is due in the period
        ' and not cancelled, and whose whole-number outstanding int(gross-paid) is above zero. A
        ' remainder of 0.40 truncates to 0, so that sale is left out.
        sql = "select distinct party.pname,party.pcode from sale left join party on sale.pcode=party.pcode where sale.duedate between # " & d1 & "# and # " & d2 & " # and int(sale.gross-sale.paid)> 0 and sale.invoicetype=2 And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') order by party.pname"
        optt = "SUPPLIER,CODE"
        culcolw = "2500,800"
        culcoln = "1,1"
        Caption = "Select Supplier Wise Report"
        Sk_LoadCusparty(sql, 0, optt, culcolw, culcoln, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Caption, "", "", False)
        ' Rejecting the picker ends the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn.Close()
            Exit Function
        Else
            ' A grid with one row holds only its header, so no party matched the query.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                conn.Close()
                Exit Function
            Else
                ' Column 1 holds the tick flag and column 3 the party code. Ticked codes are
                ' joined with commas: A and C ticked with B unticked give "A,C".
                Dim tickcount As Integer
                tickcount = 0
                For it = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(it), 1) = 1 Then
                        If pcodelist = "" Then
                            pcodelist = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(it), 3)
                        Else
                            pcodelist = pcodelist & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(it), 3)
                        End If
                        i = i + 1
                        tickcount = tickcount + 1
                    End If
                Next
                ' With nothing ticked, every unticked row is taken, so leaving all boxes clear
                ' reports all listed parties.
                If tickcount = 0 Then
                    For it = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(it), 1) = 0 Then
                            If pcodelist = "" Then
                                pcodelist = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(it), 3)
                            Else
                                pcodelist = pcodelist & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(it), 3)
                            End If
                        End If
                    Next


                End If
                ' Without any code, the report query would have no parties, so the run stops here.
                If pcodelist = "" Then
                    MsgBox("Supplier Not Found... Exiting....!!!")
                    conn.Close()
                    Exit Function
                End If
            End If
        End If
        SK_FrmCusparty.Close()
        '======================================================================================
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Outstanding Report" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = d1
        DispRecord(DispStack, 4) = d2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = pcodelist

        ' The report is filled by MR_Salesduereport from the chosen codes and period, and the
        ' local connection is closed only after it returns.
        MR_Salesduereport(myform, constring, d1, d2, cdt1, cdt2, pcodelist, LoginOperator)
        ' The stack index and record table are added to retval11, which becomes the return value.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        conn.Close()
        '====================
        MR_Salesoutstanding = retval11
        '========================================
    End Function
End Class
