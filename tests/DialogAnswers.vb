''' <summary>
''' Answers the library's dialogs as a user would. A test queues, before it calls a report, the
''' answers to the dialogs that report opens, in order; a timer on the test's thread finds each
''' dialog when it is open (the report's modal loop runs the timer), fills it and presses OK or
''' Cancel. A dialog with no answer queued, or another than the one expected, is cancelled and
''' named in Unanswered, so that a test fails instead of hanging; a message box is closed and its
''' text kept in Messages.
''' </summary>
Public Module DialogAnswers
    Public ReadOnly Unanswered As New List(Of String)
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly Answers As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))
    Private WithEvents Ticker As Timer
    Private TickerThread As Threading.Thread

    ''' <summary>Types the two dates (dd/MM/yyyy) into the date dialog and presses OK.</summary>
    Public Sub Dates(ByVal fromDate As String, ByVal toDate As String)
        Queue(Of SK_FrmDateDialog)(Sub(f)
                                       f.MaskedTextBox1.Text = fromDate
                                       f.MaskedTextBox2.Text = toDate
                                       f.OK.PerformClick()
                                   End Sub)
    End Sub

    ''' <summary>Presses Cancel on the date dialog.</summary>
    Public Sub CancelDates()
        Queue(Of SK_FrmDateDialog)(Sub(f) f.Cancel.PerformClick())
    End Sub

    ''' <summary>Ticks in grid 1 of the selection dialog exactly the rows showing one of the texts, and presses OK.</summary>
    Public Sub Pick(ParamArray texts() As String)
        PickGrids(texts)
    End Sub

    ''' <summary>
    ''' Like Pick, for all four grids and the option boxes, e.g.
    ''' PickGrids(grid2:={"DETAIL"}, check1:=True). A grid given Nothing keeps the ticks it opened with.
    ''' </summary>
    Public Sub PickGrids(Optional ByVal grid1 As String() = Nothing, Optional ByVal grid2 As String() = Nothing, Optional ByVal grid3 As String() = Nothing, Optional ByVal grid4 As String() = Nothing,
                         Optional ByVal check1 As Boolean = False, Optional ByVal text1 As String = Nothing)
        Queue(Of SK_FrmCusparty)(Sub(f)
                                     Tick(f.MSHFlexGrid1, grid1)
                                     Tick(f.MSHFlexGrid2, grid2)
                                     Tick(f.MSHFlexGrid3, grid3)
                                     Tick(f.MSHFlexGrid4, grid4)
                                     f.Check1.Checked = check1
                                     If text1 IsNot Nothing Then f.Text1.Text = text1
                                     f.OK.PerformClick()
                                 End Sub)
    End Sub

    ''' <summary>Presses Cancel on the selection dialog.</summary>
    Public Sub CancelPick()
        Queue(Of SK_FrmCusparty)(Sub(f) f.Cancel.PerformClick())
    End Sub

    ''' <summary>Forgets what is left of the previous test's answers, messages and unanswered dialogs.</summary>
    Public Sub Reset()
        StartTicker()
        Answers.Clear()
        Unanswered.Clear()
        Messages.Clear()
    End Sub

    Private Sub Tick(ByVal grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal texts As String())
        If texts Is Nothing OrElse texts.Length = 0 Then Exit Sub
        For r = 1 To grid.Rows - 1
            Dim wanted As Boolean = False
            For c = 2 To grid.Cols - 1
                If texts.Contains(Trim(grid.TextMatrix(r, c)), StringComparer.OrdinalIgnoreCase) Then wanted = True
            Next
            If wanted <> (grid.TextMatrix(r, 1) = "1") Then grid.PerformCellClick(r, 2)
        Next
    End Sub

    Private Sub Queue(Of T As Form)(ByVal answer As Action(Of T))
        Answers.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) answer(DirectCast(f, T))))
        StartTicker()
    End Sub

    Private Sub StartTicker()
        ' A WinForms timer ticks in the modal loop of the thread that started it: one per test thread.
        If TickerThread IsNot Threading.Thread.CurrentThread Then
            Ticker = New Timer With {.Interval = 100}
            TickerThread = Threading.Thread.CurrentThread
        End If
        Ticker.Start()
    End Sub

    Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible OrElse Not f.Modal Then Continue For
            If TypeOf f Is SK_FrmDateDialog OrElse TypeOf f Is SK_FrmCusparty Then
                If Answers.Count > 0 AndAlso Answers.Peek().Key Is f.GetType() Then
                    Answers.Dequeue().Value.Invoke(f)
                Else
                    Unanswered.Add(f.GetType().Name & ": " & f.Text)
                    f.Close()
                End If
            Else
                Messages.Add(f.Text & ": " & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                f.Close()
            End If
        Next
    End Sub
End Module
