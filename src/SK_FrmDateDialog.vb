''' <summary>
''' The date-range dialog that SK_ModGlobal.Sk_CallDateDialog shows: From/To boxes prefilled from
''' Module1.cdt1/cdt2. Cancel (or the close box) leaves AccessibleDescription = "1".
''' </summary>
Public Class SK_FrmDateDialog
    Inherits Form

    ''' <summary>
    ''' Passed unchanged as the second argument of Sk_MskDateValidate for both boxes, so a caller
    ''' must set it before showing the dialog.
    ''' </summary>
    Public CheckFinYearjk As Integer
    Public MaskedTextBox1 As New MaskedTextBox With {.Mask = "##/##/####", .Left = 90, .Top = 15, .Width = 100}
    Public MaskedTextBox2 As New MaskedTextBox With {.Mask = "##/##/####", .Left = 90, .Top = 45, .Width = 100}
    Public WithEvents OK As New Button With {.Text = "OK", .Left = 30, .Top = 85, .Width = 75}
    Public WithEvents Cancel As New Button With {.Text = "Cancel", .Left = 120, .Top = 85, .Width = 75}

    Public Sub New()
        Text = "Select The Date Range"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(230, 125)
        Controls.Add(New Label With {.Text = "From Date", .Left = 15, .Top = 18, .Width = 70})
        Controls.Add(New Label With {.Text = "To Date", .Left = 15, .Top = 48, .Width = 70})
        Controls.AddRange(New Control() {MaskedTextBox1, MaskedTextBox2, OK, Cancel})
        AcceptButton = OK
        CancelButton = Cancel
    End Sub

    Private Sub SK_FrmDateDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set on every load, before the boxes are filled, so that any way out other than a fully
        ' validated OK reports "1", even if an earlier OK had cleared it.
        AccessibleDescription = "1"
        MaskedTextBox1.Text = Format(cdt1, "dd/MM/yyyy")
        MaskedTextBox2.Text = Format(cdt2, "dd/MM/yyyy")
    End Sub

    Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
        ' From is checked before To. The first box that fails validation takes the focus and the
        ' dialog stays open, so To is not checked until From passes.
        For Each box In {MaskedTextBox1, MaskedTextBox2}
            Sk_Fulldate(box)
            If Not Sk_MskDateValidate(box, CheckFinYearjk) Then box.Focus() : Exit Sub
        Next
        ' This is cleared only after both boxes pass; it is the caller's sign of a confirmed
        ' range.
        AccessibleDescription = Nothing
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub
End Class
