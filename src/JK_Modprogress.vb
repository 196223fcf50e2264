''' <summary>
''' The small progress window of the long reports. JK_ReSetProgressbar answers True once the user
''' has pressed Stop; without a window, or on any failure, it answers False.
''' </summary>
Module JK_Modprogress
    ''' <summary>
    ''' The three routines share this one window, its label and the Stop flag, so only one progress
    ''' window exists at a time.
    ''' </summary>
    Private ProgressForm As Form
    Private ProgressLabel As Label
    Private Stopped As Boolean

    Public Sub JK_ShowProgressbar(ByVal Title As String, ByVal Message As String, ByVal Owner As Object, ByVal Value As Object, ByVal Maximum As Object, ByVal Detail As Object)
        Try
            ' Closing first means a second show replaces the old window instead of leaving it
            ' open.
            JK_CloseProgressbar()
            Stopped = False
            ProgressForm = New Form With {.Text = Title, .FormBorderStyle = FormBorderStyle.FixedToolWindow, .ClientSize = New Size(340, 90), .StartPosition = FormStartPosition.CenterScreen, .ShowInTaskbar = False, .TopMost = True}
            ProgressLabel = New Label With {.Text = Message, .Left = 10, .Top = 10, .Width = 320}
            Dim bar As New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Left = 10, .Top = 45, .Width = 230, .Height = 20}
            Dim btnStop As New Button With {.Text = "Stop", .Left = 250, .Top = 42, .Width = 80}
            ' Stop only sets the flag; the report sees it on its next JK_ReSetProgressbar call,
            ' and the window stays until JK_CloseProgressbar.
            AddHandler btnStop.Click, Sub() Stopped = True
            ProgressForm.Controls.AddRange(New Control() {ProgressLabel, bar, btnStop})
            ProgressForm.Show()
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    Public Function JK_ReSetProgressbar(ByVal Title As String, ByVal Message As String, ByVal Value As Object, ByVal Maximum As Object, ByVal Detail As Object, Optional ByVal Advance As Object = True) As Boolean
        Try
            If ProgressForm Is Nothing OrElse ProgressForm.IsDisposed Then Return False
            ProgressForm.Text = Title
            ProgressLabel.Text = Message
            ' Pending clicks are handled here, so a Stop pressed while the report works on the UI
            ' thread reaches the flag before it is returned.
            Application.DoEvents()
            Return Stopped
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub JK_CloseProgressbar()
        Try
            ' Clearing the field makes a later JK_ReSetProgressbar find no window and answer
            ' False.
            If ProgressForm IsNot Nothing Then ProgressForm.Dispose()
            ProgressForm = Nothing
        Catch ex As Exception
        End Try
    End Sub
End Module
