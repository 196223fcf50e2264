''' <summary>
''' Error log of the reports: CheckError writes the pending VB error, if any, as one line of
''' OPERATION\ErrorLog\PMSWNET_LOG.txt (through SK_ModGlobal.LogMessage) and clears it.
''' </summary>
Public Class clsPmsErrorLog
    Public Sub New()
    End Sub

    ''' <summary>The log is the one beside the program, whatever the server path and cloud connection.</summary>
    Public Sub New(ByVal path As String, ByVal constring As String)
    End Sub

    Public Sub CheckError(ByVal constring As String, ByVal procName As String)
        If Err.Number = 0 Then Exit Sub
        Dim message As String = Err.Number & " " & Err.Description
        Err.Clear()
        Try
            LogMessage(message, procName, "PmsRenrevia4", "PmsRenrevia")
        Catch ex As Exception
        End Try
    End Sub
End Class

Namespace PmsErrorLogNet
    ''' <summary>The same error log under the name some reports use.</summary>
    Public Class clsPmsErrorLog
        Inherits Global.PmsRenreviaNet.clsPmsErrorLog
    End Class
End Namespace

Namespace PmsErrorLog
    ''' <summary>The same error log under the name some reports use.</summary>
    Public Class clsPmsErrorLog
        Inherits Global.PmsRenreviaNet.clsPmsErrorLog
    End Class
End Namespace
