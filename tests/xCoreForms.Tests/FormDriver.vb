' Answers the dialogs a test opens: a timer on the test's thread (it ticks inside ShowDialog's loop) hands each newly
' shown form to the next action; forms still open after 10 s are closed so that a failing test cannot hang.
Friend Module FormDriver

    Friend Function Answer(ParamArray Actions As Action(Of Form)()) As Timer
        Dim Pending As New Queue(Of Action(Of Form))(Actions)
        Dim Seen As New HashSet(Of Form)
        Dim Ticks As Integer = 0
        Dim T As New Timer With {.Interval = 100}
        AddHandler T.Tick,
            Sub()
                Ticks += 1
                For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
                    If Not F.Visible OrElse Seen.Contains(F) Then Continue For
                    If Ticks > 100 Then F.Close() : Continue For
                    If Pending.Count = 0 Then Continue For
                    Seen.Add(F)
                    Pending.Dequeue()(F)
                Next
                If Ticks > 100 OrElse (Pending.Count = 0 AndAlso Application.OpenForms.Count = 0) Then T.Stop()
            End Sub
        T.Start()
        Return T
    End Function

    Friend Function Find(Of T As Control)(Parent As Control, Optional Text As String = Nothing) As T
        For Each C As Control In Parent.Controls
            If TypeOf C Is T AndAlso (Text Is Nothing OrElse C.Text = Text) Then Return C
            Dim Inner = Find(Of T)(C, Text)
            If Inner IsNot Nothing Then Return Inner
        Next
        Return Nothing
    End Function

    ''' <summary>Types the text into the form's text box and presses the button.</summary>
    Friend Function Typing(Text As String, Optional ButtonText As String = "OK", Optional Seen As List(Of String) = Nothing) As Action(Of Form)
        Return Sub(F)
                   Seen?.Add(Find(Of Label)(F).Text)
                   Find(Of TextBox)(F).Text = Text
                   Find(Of Button)(F, ButtonText).PerformClick()
               End Sub
    End Function

End Module
