Option Strict Off
Option Explicit On
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Account ledger of the parties in CollString1 (comma list of pcodes): the group ledger of
    ''' their account groups, limited by the ADO filter CollString2 ("Party = 'A' Or ...") to
    ''' those parties. seconed = 5 adds the tax rows, ThingString is the daily/monthly choice.
    ''' </summary>
    Public Sub SK_AccountLedger(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal CollString1 As String, ByVal CollString2 As String, ByVal seconed As Object, ByVal ThingString As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim groups As String = ""
        rs.Open(LedgerCommand(cn, "select distinct accounttype from party where pcode in ({list})", CollString1), , ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rs.EOF
            groups = groups & IIf(groups = "", "", ",") & rs.Fields("accounttype").Value
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        SK_GroupLedger_NOV2009(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, groups, CollString2, seconed, ThingString, LoginOperator, RptMenuPath, RptLegend)
    End Sub

    ''' <summary>
    ''' A text command on cn whose ? marks take values in order: a Date is bound as a date, a
    ''' number as a number, and a String as a comma list of numbers, which replaces the next
    ''' "{list}" in sql by one ? per item (an empty list matches nothing).
    ''' </summary>
    Private Function LedgerCommand(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal ParamArray values() As Object) As ADODB.Command
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        For Each v As Object In values
            If TypeOf v Is String Then
                Dim marks As String = ""
                Dim items As String = NumericList(v)
                If items = "" Then items = "-1"
                For Each item As String In Split(items, ",")
                    cmd.Parameters.Append(cmd.CreateParameter("p" & cmd.Parameters.Count, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , Val(item)))
                    marks = marks & IIf(marks = "", "", ",") & "?"
                Next
                Dim at As Integer = InStr(sql, "{list}")
                sql = Left(sql, at - 1) & marks & Mid(sql, at + 6)
            ElseIf TypeOf v Is Date Then
                cmd.Parameters.Append(cmd.CreateParameter("p" & cmd.Parameters.Count, ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , v))
            Else
                cmd.Parameters.Append(cmd.CreateParameter("p" & cmd.Parameters.Count, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , v))
            End If
        Next
        cmd.CommandText = sql
        Return cmd
    End Function
End Class
