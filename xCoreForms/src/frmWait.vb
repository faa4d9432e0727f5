' Wait dialog that shows a message padded to a fixed number of line breaks, switches to the wait
' cursor when it loads, and can close itself on a timer. When AutoClose is set, Load starts the
' worker, whose DoWork sleeps for TimeToShow milliseconds on a background thread.
' RunWorkerCompleted then calls Close, and the Closed handler restores the default cursor.
Imports System.ComponentModel
Imports System.Threading

Partial Public Class frmWait

    Dim TimeToShow As Integer
    Dim AutoClose As Boolean = False
    Dim WithEvents MyCloseWorker As New BackgroundWorker
    Dim Message As String

    ''' <summary>
    ''' Shows a Wait form.
    ''' </summary>
    ''' <param name="Title">Title of the window.</param>
    ''' <param name="Message">Must be two lines. e.g. '"A" + System.Environment.NewLine + "B"'</param>
    ''' <param name="AutoClose">Automatically closes form after specified number of 'Ms' (Milliseconds) </param>
    ''' <param name="TimeToShow">Time to wait(in ms)</param>
    Public Sub New(ByVal Title As String, ByVal Message As String, Optional ByVal AutoClose As Boolean = False, Optional ByVal TimeToShow As Integer = 0)
        ' A leading line break is always added first, so the count below includes it; e.g. "Done"
        ' becomes NewLine+"Done" with one break, a second break is prepended, and the message ends
        ' with two.
        If Not Message.StartsWith(Environment.NewLine) Then
            Message = Environment.NewLine + Message
        End If

        Dim NLLen As Integer = Environment.NewLine.Length()
        Dim messageLen As Integer = Message.Length()
        Dim cleanStrLen As Integer = Message.Replace(Environment.NewLine, "").Length()
        ' Each removed NewLine shortens the text by NLLen characters, so the length difference
        ' divided by NLLen gives the number of breaks.
        Dim NewLineCount = (messageLen - cleanStrLen) \ NLLen
        If NewLineCount > 2 Then
            Throw New Exception("Invalid: Message cannot contain more than 2 lines")
        ElseIf NewLineCount < 2 Then
            Message = Environment.NewLine & Message
        End If
        InitializeComponent()
        Text = Title
        StartPosition = FormStartPosition.CenterScreen

        MessageLbl.Text = Message
        Me.Message = Message
        Me.TimeToShow = TimeToShow
        Me.AutoClose = AutoClose
    End Sub

    Private Sub WaitForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Cursor = Cursors.WaitCursor
            If AutoClose Then
                MyCloseWorker.RunWorkerAsync()
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
        End Try

    End Sub

    Private Sub CloseWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles MyCloseWorker.DoWork
        ' A TimeToShow of 0 returns at once, so the form closes almost as soon as it loads.
        Thread.Sleep(TimeToShow)
    End Sub

    Private Sub CloseWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles MyCloseWorker.RunWorkerCompleted
        Close()
    End Sub

    Private Sub WaitForm_Close(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        Cursor = Cursors.Default
    End Sub

End Class
