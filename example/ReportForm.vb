''' <summary>
''' The report form the caller hands to every report: the grid MSHFlexGrid1 and the heading label Label3.
''' </summary>
Public Class ReportForm
    Inherits Form

    Public MSHFlexGrid1 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public Label3 As New Label

    Public Sub New()
        Text = "Report"
        Width = 1000
        Height = 650
        Label3.Dock = DockStyle.Top
        Label3.Height = 40
        MSHFlexGrid1.Dock = DockStyle.Fill
        Controls.Add(MSHFlexGrid1)
        Controls.Add(Label3)
    End Sub
End Class
