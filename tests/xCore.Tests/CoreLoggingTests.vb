Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports Xunit

' Logging: solvodexLogger + modLogger write a file through NLog from the queued writer thread; exceptions, TryCatch, BackgroundThread.
Public Class CoreLoggingTests
    Implements IDisposable

    Private ReadOnly OldLogger As solvodexLogger = modLogger.Logger
    Private ReadOnly OldConfig As NLog.Config.LoggingConfiguration = NLog.LogManager.Configuration
    Private ReadOnly LogFile As String = Path.Combine(Path.GetTempPath, "xcore-" & Guid.NewGuid.ToString("N") & ".log")
    Private ReadOnly Log As solvodexLogger

    Public Sub New()
        Log = New solvodexLogger(LogFile)
        modLogger.Logger = Log
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        modLogger.Logger = OldLogger
        NLog.LogManager.Configuration = OldConfig
        File.Delete(LogFile)
    End Sub

    Private Function Text() As String
        If Not File.Exists(LogFile) Then Return ""
        Using Reader As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return Reader.ReadToEnd
        End Using
    End Function

    Private Function LineWith(Marker As String) As String
        Dim Line As String = Nothing
        WaitFor(Function()
            Line = Text.Split(ChrW(10)).FirstOrDefault(Function(l) l.Contains(Marker))
            Return Line IsNot Nothing
        End Function)
        Return Line
    End Function

    <Fact>
    Public Sub Log_WritesMaskedLinesToTheFileFromTheWriterThread()
        Dim Writer As String = Nothing
        Log.AdditionalLogger = Sub(Level, Message) Writer = Thread.CurrentThread.Name
        Log.Log("hidden-debug", LogLevel.Debug)
        Log.Log("card 4111111111111111 paid" & vbCrLf & "end-of-x1")

        Assert.Contains(vbTab & "INFO" & vbTab, LineWith("card 411111xxxxxx1111 paid end-of-x1"))
        Assert.Contains("Session Begin", Text)
        Assert.DoesNotContain("hidden-debug", Text)
        Assert.Equal("modLogger", Writer)
    End Sub

    <Fact>
    Public Sub LogException_ErrorsGoToTheHandler_InfoExceptionsDoNot()
        Dim Handled As New List(Of String)
        Log.ExceptionHandler = Sub(Ex, User) Handled.Add(Ex.Message & "/" & User)
        Log.GetUsername = Function() "clerk7"

        Log.LogException(New Exception_Info("just-info"))
        Dim Boom As New InvalidOperationException("boom-x1")
        Assert.Same(Boom, Log.LogException("while paying", Boom))

        Assert.Contains(vbTab & "INFO" & vbTab, LineWith("just-info"))
        Assert.Contains(vbTab & "ERROR" & vbTab, LineWith("clerk7" & vbTab & vbTab & "Error Message: while paying, Exception Info: "))
        Assert.Equal({"boom-x1/clerk7"}, Handled)
    End Sub

    <Fact>
    Public Sub TryCatch_RunsTheMethod_OrReturnsItsErrorAndShowsIt()
        Dim Got As Object = Nothing, Shown As String = Nothing
        Assert.Equal("", Log.TryCatch(Sub(a, b) Got = a & b, "x", "y"))
        Assert.Equal("xy", Got)

        Log.TryCatch(Sub() Throw New Exception("no-box-x1"), True)
        Assert.Contains(vbTab & "ERROR" & vbTab, LineWith("MsgBox: no-box-x1"))
        Log.CustomMsgBox = Sub(Message) Shown = Message
        Assert.Equal("bad-x1", Log.TryCatch(Sub() Throw New Exception("bad-x1"), True))
        Assert.Equal("bad-x1", Shown)
    End Sub

    <Fact>
    Public Sub BackgroundThread_RunsOffTheCallerAndCatchesItsError()
        Dim Ran As Integer = -1, Result As Exception = New Exception("not completed")
        Dim Done As New ManualResetEventSlim
        Log.BackgroundThread(Sub(T)
            Ran = Thread.CurrentThread.ManagedThreadId
            Throw New Exception("bg-" & T)
        End Sub, "x1", Sub(s As Object, e As RunWorkerCompletedEventArgs)
            Result = e.Error
            Done.Set()
        End Sub)

        Assert.True(Done.Wait(10000))
        Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, Ran)
        Assert.Null(Result)
        Assert.Contains(vbTab & "ERROR" & vbTab, LineWith("bg-x1"))
    End Sub

    <Fact>
    Public Sub SolvodexException_JoinsItsTextWithTheInnerOnes()
        Assert.Equal("outer inner", New solvodexException("x", New solvodexException("y", "inner"), "outer").AdditionalTextToLog)
        Assert.Equal("other", New solvodexException("x", New Exception("y"), "other").AdditionalTextToLog)
    End Sub

End Class
