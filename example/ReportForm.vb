''' <summary>
''' The report form the caller hands to every report: the grid MSHFlexGrid1, the heading label Label3, and the
''' ledger's title labels Label1 and Label2.
''' </summary>
Public Class ReportForm
    Inherits Form

    Public MSHFlexGrid1 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public Label3 As New Label
    Public Label1 As New Label
    Public Label2 As New Label

    Public Sub New()
        Text = "Report"
        Width = 1000
        Height = 650
        Label3.Dock = DockStyle.Top
        Label3.Height = 40
        MSHFlexGrid1.Dock = DockStyle.Fill
        Controls.Add(MSHFlexGrid1)
        Controls.Add(Label3)
        Label1.Dock = DockStyle.Top
        Label2.Dock = DockStyle.Top
        Label1.AutoSize = True
        Label2.AutoSize = True
        Controls.Add(Label2)
        Controls.Add(Label1)
    End Sub
End Class
