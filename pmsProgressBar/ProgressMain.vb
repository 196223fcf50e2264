' pmsProgressBar: the small progress window that SK_ModGlobal.pmsSetProcess starts with
' "pmsProgressBar.exe >>Title|PMS|Details". It shows the title and details; Stop sets the
' window title to "X", which pmsProcessStatus reads as "the user stopped the report".
Module ProgressMain
    Sub Main()
        Dim arg As String = Command().Trim(""""c)
        If arg.StartsWith(">>") Then arg = arg.Substring(2)
        Dim parts() As String = Split(arg, "|PMS|")
        Dim frm As New Form With {.Text = parts(0), .Width = 360, .Height = 140, .FormBorderStyle = FormBorderStyle.FixedDialog, .ControlBox = False}
        Dim lblTitle As New Label With {.Text = parts(0), .Left = 10, .Top = 8, .Width = 330, .Font = New Font(frm.Font, FontStyle.Bold)}
        Dim lbl As New Label With {.Text = If(parts.Length > 1, parts(1), ""), .Left = 10, .Top = 30, .Width = 330}
        Dim bar As New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Left = 10, .Top = 55, .Width = 240, .Height = 20}
        Dim btnStop As New Button With {.Text = "Stop", .Left = 260, .Top = 52, .Width = 80}
        AddHandler btnStop.Click, Sub() frm.Text = "X"
        frm.Controls.AddRange(New Control() {lblTitle, lbl, bar, btnStop})
        Application.Run(frm)
    End Sub
End Module
