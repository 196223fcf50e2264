''' <summary>
''' Settings of the main program that the error log is opened with; empty when the caller sets none.
''' </summary>
Module General1
    Public MyServerPath As String = ""
    Public constringCloud As String = ""
End Module
