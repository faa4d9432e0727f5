' Wraps an NLog file logger and routes every Log, LogException and MsgBox overload into LogToFile,
' which builds one tab-separated line with the level, thread id, caller name, optional user name
' and masked message. On Lambda or GitHub Actions runs that line goes straight to the console and
' AdditionalLogger. Otherwise it is timestamped and handed to modLogger.AddToGlobalBC as a
' LogItem, whose DoTask passes it to modLogger.Logger.WriteLog for NLog and AdditionalLogger. The
' constructor sets the NLog configuration and MyLogger that WriteLog writes through. TryCatch and
' BackgroundThread wrap a delegate in a MethodContainer bound to this logger.
Option Compare Text
Option Explicit On
Imports System.Threading
Imports NLog
Imports System.ComponentModel
Imports System.Reflection

Namespace xCore
Public Class solvodexLogger

#Region "Props"

    Private MyLogger As NLog.Logger

    ''' <summary>
    ''' Receives the level and the fully formatted line, from LogToFile on console runs and from
    ''' WriteLog otherwise.
    ''' </summary>
    Public AdditionalLogger As Action(Of LogLevel, String)

    ''' <summary>
    ''' Called from LogException for every non-null exception except those whose exact type is
    ''' Exception_Info.
    ''' </summary>
    Public ExceptionHandler As ExceptionHandlerDelegate
    Delegate Sub ExceptionHandlerDelegate(ex As Exception, Username As String)

    ''' <summary>
    ''' When this is Nothing, MsgBox only logs the text at Error level.
    ''' </summary>
    Public CustomMsgBox As CustomMsgBoxDelegate
    Delegate Sub CustomMsgBoxDelegate(Message As String)

    ''' <summary>
    ''' Invoked for every line written and for every handled exception, so it must be cheap and must
    ''' not log through this logger.
    ''' </summary>
    Public GetUsername As GetUsernameDelegate
    Delegate Function GetUsernameDelegate() As String

    Delegate Sub DatabaseLoggerDelegate(DB As Object, LogLevel As LogLevel, Assembly As Assembly, MethodName As String, StackTrace As String, AdditionalDetails As solvodexDictionary)
#End Region

    ' STARTUP
    Public Sub New(fileName As String, Optional setAdditionalLogger As Action(Of LogLevel, String) = Nothing, Optional setExceptionHandler As ExceptionHandlerDelegate = Nothing, Optional setMsgBox As CustomMsgBoxDelegate = Nothing)
        Call xWeb.TryConfigureTls12()

        ' The hooks are stored before the first Log call below, so the session line already
        ' reaches AdditionalLogger.
        AdditionalLogger = setAdditionalLogger
        ExceptionHandler = setExceptionHandler
        CustomMsgBox = setMsgBox

        ' nlog setup

        ' Setup Targets
        Dim target As New NLog.Targets.FileTarget With {
            .FileName = fileName,
            .Layout = "${message}",
            .ArchiveAboveSize = 5000000,
            .MaxArchiveFiles = 50,
            .ConcurrentWrites = False
        }
        ' The layout is the bare message, so timestamp, level and thread id come only from the
        ' text that LogToFile builds; the file is archived above 5,000,000 bytes, with at most 50
        ' archives kept.
        Dim LoggingConfig As New NLog.Config.LoggingConfiguration
        LoggingConfig.AddTarget("file", target)

        Dim LoggingRule As NLog.Config.LoggingRule
        ' Each rule sends every logger ("*") at or above the converted level to the file target;
        ' Final stops rule evaluation at the first rule that matches a message.
        LoggingRule = New NLog.Config.LoggingRule("*", modLogger.ToNLogLevel(LogLevel.Info), target) With {.Final = True}
        LoggingConfig.LoggingRules.Add(LoggingRule)
        LoggingRule = New NLog.Config.LoggingRule("*", modLogger.ToNLogLevel(LogLevel.[Error]), target) With {.Final = True}
        LoggingConfig.LoggingRules.Add(LoggingRule)
        LoggingRule = New NLog.Config.LoggingRule("*", modLogger.ToNLogLevel(LogLevel.Off), target) With {.Final = True}
        LoggingConfig.LoggingRules.Add(LoggingRule)
        ' Each line is written at once, so nothing waits for NLog's flush at exit; under Mono that flush starts a timer
        ' thread during Environment.Exit, which can deadlock the exit.
        LogManager.AutoShutdown = False
        LogManager.Configuration = LoggingConfig

        ' The logger is named after the product name, and all file output goes through this one
        ' instance.
        MyLogger = LogManager.GetLogger(solvodexCore.ApplicationProductName)
        ' Goes through Log(String), so on a machine whose name contains "-BTCH-" even this session
        ' line is skipped.
        Log($"Session Begin | Version: {solvodexCore.ApplicationVersion} | xCore Version: 2.26.2106.0824 | Release: stable | Computer Name: {solvodexCore.ComputerName} | User Name: {solvodexCore.Username} | .NET Framework: {solvodexCore.Framework} | OS Version: {Environment.OSVersion.Version} ({Environment.OSVersion.VersionString}) | Commit: c4282670fcac1f7a3dda235dab2b806faf14db29")

    End Sub

#Region "Logging"
    ''' <summary>
    ''' Wraps a plain message as a one-entry dictionary under the key "Log Message".
    ''' </summary>
    Private Function MessageStringToKVP(message As String) As solvodexDictionary
        Return New solvodexDictionary From {
                {"Log Message", message}
        }
    End Function

    ''' <summary>
    ''' Builds "Key: Value" text for each entry in enumeration order, joining entries through
    ''' IIfNotNull with ", ".
    ''' </summary>
    Private Function MessageKVPsToString(MessageKVPs As solvodexDictionary) As String
        Dim RTN = ""
        For Each MessageKVP In MessageKVPs
            RTN = solvodexCore.IIfNotNull("", RTN, ", ") & MessageKVP.Key & ": " & MessageKVP.Value
        Next
        Return RTN
    End Function

    ' preferred method
    <DebuggerStepThrough>
    Public Sub Log(ByVal MessageKVPs As solvodexDictionary)
        ' Frame 1 of a fresh StackTrace is the method that called this overload, and StackTrace(1,
        ' True) starts the trace at that same caller.
        Log(MessageKVPs, LogLevel.Info, New StackTrace().GetFrame(1).GetMethod.Name, New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    ' use error only if you know it is
    <DebuggerStepThrough>
    Public Sub Log(ByVal MessageKVPs As solvodexDictionary, ByVal logLevel As LogLevel)
        Log(MessageKVPs, logLevel, New StackTrace().GetFrame(1).GetMethod.Name, New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Public Sub Log(ByVal MessageKVPs As solvodexDictionary, ByVal logLevel As LogLevel, callingMethod As String)
        Log(MessageKVPs, logLevel, callingMethod, New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Public Sub Log(ByVal MessageKVPs As solvodexDictionary, ByVal logLevel As LogLevel, callingMethod As String, StackTrace As String, CallingAssembly As Assembly)
        LogToFile(MessageKVPsToString(MessageKVPs), logLevel, callingMethod)
    End Sub

    <DebuggerStepThrough>
    Public Function GetKnownMethodName(ByVal frameIndex As Integer) As String
        Dim lambdaSteps = {"MoveNext"}
        Dim Frames As New List(Of String)
        Dim st = New StackTrace
        Do
            Frames.Add(st.GetFrame(frameIndex + 1 + Frames.Count).GetMethod.Name)
        Loop Until Frames.Last.NotIn(lambdaSteps)
        Frames.Reverse()
        Return Frames.ToJoin(":")
    End Function

    <DebuggerStepThrough>
    Public Sub LogBTCH(message As String)
        Call Log(message, LogLevel.Info, GetKnownMethodName(1), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Public Sub Log(ByVal message As String)
        ' String.Contains compares ordinally, so the match is case-sensitive whatever Option
        ' Compare says.
        If solvodexCore.ComputerName.Contains("-BTCH-") Then Exit Sub
        Log(message, LogLevel.Info, GetKnownMethodName(1), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Public Sub Log(ByVal message As String, ByVal logLevel As LogLevel)
        If solvodexCore.ComputerName.Contains("-BTCH-") Then Exit Sub
        Log(message, logLevel, GetKnownMethodName(1), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Public Sub Log(ByVal message As String, ByVal logLevel As LogLevel, ByVal caller As String)
        Log(message, logLevel, caller, New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Public Sub Log_Caller(ByVal message As String)
        Log(message, LogLevel.Info, GetKnownMethodName(2), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Public Sub Log(message As String, LogLevel As LogLevel, caller As String, StackTrace As String, CallingAssembly As Assembly)
        LogToFile(message, LogLevel, caller)
    End Sub

    <DebuggerStepThrough>
    Public Sub LogIfNotNull(prefix As String, message As String, Optional suffix As String = "")
        ' Under VB string comparison, Nothing also equals "", so a null message logs nothing.
        If message = "" Then Exit Sub
        Log(prefix & message & suffix, LogLevel.Info, GetKnownMethodName(1), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Sub

    <DebuggerStepThrough>
    Private Sub LogToFile(Message As String, LogLevel As LogLevel, CallingMethod As String)
        ' GetUsername is called once per line; a non-empty name gets two trailing tabs so the
        ' masked message stays in its own column.
        Dim Username = ""
        If GetUsername IsNot Nothing Then Username = GetUsername.Invoke
        If Username <> "" Then Username &= vbTab & vbTab
        Dim LogItem = New LogItem With {
            .LogLevel = LogLevel,
            .Message = LogLevel.ToString.ToUpperInvariant & vbTab & "[" & Thread.CurrentThread.ManagedThreadId & "]" & vbTab & CallingMethod & vbTab & vbTab & Username & solvodexCore.MaskSensitiveData(Message, True)
        }
        ' Replaces each vbCrLf pair with a space so one entry stays on one line.
        LogItem.Message = LogItem.Message.xReplace(vbCrLf, " ")
        If solvodexCore.IsLambdaInstance OrElse solvodexCore.IsGithubActions Then
            If solvodexCore.IsGithubActions Then
                ' GitHub Actions lines get a NowLambda timestamp, while Lambda-only lines carry no
                ' timestamp at all.
                LogItem.Message = solvodexCore.NowLambda.ToString("yyyy-MM-dd HH:mm:ss.ffff") & vbTab & LogItem.Message
            End If
            ' Console runs never create a LogItem, so AdditionalLogger is called here instead of
            ' in WriteLog.
            Console.WriteLine(LogItem.Message)
            If AdditionalLogger IsNot Nothing Then Call AdditionalLogger.Invoke(LogItem.LogLevel, LogItem.Message)
        Else
            ' The local time and the thread id are captured now, so the line keeps the originating
            ' thread and moment however late it is written.
            LogItem.Message = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff") & vbTab & LogItem.Message
            modLogger.AddToGlobalBC(LogItem)
        End If
    End Sub

    Public Sub LogException_MsgBox(Ex As Exception, Optional caller As String = "")
        ' StackTrace(1) skips this method, so frame 0 names whoever called LogException_MsgBox;
        ' MsgBox resolves to this class's MsgBox, which shows the innermost non-aggregate message.
        LogException("", Ex, If(caller = "", New StackTrace(1).GetFrame(0).GetMethod.Name, caller), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
        MsgBox(Ex.NonAggregateInnerException.Message)
    End Sub

    Public Function LogException_LogOnly(Ex As Exception, Optional caller As String = "") As Exception
        ' Source reads "LogOnly" only while the exception is logged and passed to
        ' ExceptionHandler; afterwards it is left as "", not restored to its earlier value.
        Ex.Source = "LogOnly"
        LogException("", Ex, If(caller = "", New StackTrace(1).GetFrame(0).GetMethod.Name, caller), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
        Ex.Source = ""
        Return Ex
    End Function

    Public Function LogException(Ex As Exception, Optional caller As String = "") As Exception
        Return LogException("", Ex, If(caller = "", New StackTrace(1).GetFrame(0).GetMethod.Name, caller), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Function

    Public Function LogException(message As String, Ex As Exception, Optional caller As String = "") As Exception
        Return LogException(message, Ex, If(caller = "", New StackTrace(1).GetFrame(0).GetMethod.Name, caller), New StackTrace(1, True).ToString, Assembly.GetCallingAssembly)
    End Function

    ''' <summary>
    ''' Returns Ex so callers can write Throw logger.LogException(ex). With a null Ex, only a
    ''' non-empty message is logged and ExceptionHandler is not called.
    ''' </summary>
    Public Function LogException(message As String, Ex As Exception, caller As String, StackTrace As String, CallingAssembly As Assembly) As Exception
        ' The check matches the exact type, so a subclass of Exception_Info takes the Error
        ' branch.
        If Ex IsNot Nothing AndAlso Ex.GetType Is GetType(Exception_Info) Then
            Call Log(Ex.Message, LogLevel.Info, caller)
        Else
            Dim MessageKVPs = New solvodexDictionary
            If message <> "" Then MessageKVPs.Add("Error Message", message)
            If Ex IsNot Nothing Then MessageKVPs.Add("Exception Info", solvodexCore.GetExceptionInfo(Ex))
            Call Log(MessageKVPs, LogLevel.Error, caller, StackTrace, CallingAssembly)
            If Ex IsNot Nothing AndAlso ExceptionHandler IsNot Nothing Then
                Call ExceptionHandler.Invoke(Ex, If(GetUsername IsNot Nothing, GetUsername.Invoke, ""))
            End If
        End If
        Return Ex
    End Function

#End Region

    ''' <summary>
    ''' The unit queued by LogToFile; DoTask is what finally writes the already formatted line.
    ''' </summary>
    Friend Class LogItem
        Implements modLogger.ITask
        Public LogLevel As LogLevel
        Public Message As String

        Public Sub DoTask() Implements modLogger.ITask.DoTask
            Call modLogger.Logger.WriteLog(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Only queued LogItems come here; console-mode lines never reach NLog.
    ''' </summary>
    Friend Sub WriteLog(Item As LogItem)
        MyLogger.Log(modLogger.ToNLogLevel(Item.LogLevel), Item.Message)
        If AdditionalLogger IsNot Nothing Then Call AdditionalLogger.Invoke(Item.LogLevel, Item.Message)
    End Sub

    ' "manual only" method to use instead of the global MsgBox() so that you can control it in one way, so some anonymizing process can be put through it
    Public Sub MsgBox(message As String)
        ' The fallback goes through Log(String, LogLevel), so on "-BTCH-" machines the text is
        ' dropped entirely.
        If CustomMsgBox Is Nothing Then
            Log("MsgBox: " & message, LogLevel.Error)
            Exit Sub
        End If
        Call CustomMsgBox.Invoke(message)
    End Sub

    ''' <summary>
    ''' Example: a delegate that throws "x" returns "x" after Enter_, the error entry and Exit_ are
    ''' logged; a delegate that completes returns "".
    ''' </summary>
    Public Function TryCatch(method As Action, Optional showCustomMsgBoxOnError As Boolean = False) As String
        Dim RTN As New MethodContainer(method)
        Return RTN.InvokeTryCatch(Me, showCustomMsgBoxOnError)
    End Function

    Public Function TryCatch(method As Action(Of Object), T As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
        Dim RTN As New MethodContainer(method, T)
        Return RTN.InvokeTryCatch(Me, showCustomMsgBoxOnError)
    End Function

    Public Function TryCatch(method As Action(Of Object, Object), T1 As Object, T2 As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
        Dim RTN As New MethodContainer(method, T1, T2)
        Return RTN.InvokeTryCatch(Me, showCustomMsgBoxOnError)
    End Function

    Public Function TryCatch(method As Action(Of Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
        Dim RTN As New MethodContainer(method, T1, T2, T3)
        Return RTN.InvokeTryCatch(Me, showCustomMsgBoxOnError)
    End Function

    Public Function TryCatch(method As Action(Of Object, Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, T4 As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
        Dim RTN As New MethodContainer(method, T1, T2, T3, T4)
        Return RTN.InvokeTryCatch(Me, showCustomMsgBoxOnError)
    End Function

    ''' <summary>
    ''' Returns as soon as the worker starts; WorkCompletedHandler receives "" or the exception
    ''' message in e.Result.
    ''' </summary>
    Public Sub BackgroundThread(method As Action, Optional WorkCompletedHandler As RunWorkerCompletedEventHandler = Nothing)
        Dim RTN As New MethodContainer(method)
        RTN.InvokeBackgroundThread(Me, WorkCompletedHandler)
    End Sub

    Public Sub BackgroundThread(method As Action(Of Object), T As Object, Optional WorkCompletedHandler As RunWorkerCompletedEventHandler = Nothing)
        Dim RTN As New MethodContainer(method, T)
        RTN.InvokeBackgroundThread(Me, WorkCompletedHandler)
    End Sub

    Public Sub BackgroundThread(method As Action(Of Object, Object), T1 As Object, T2 As Object, Optional WorkCompletedHandler As RunWorkerCompletedEventHandler = Nothing)
        Dim RTN As New MethodContainer(method, T1, T2)
        RTN.InvokeBackgroundThread(Me, WorkCompletedHandler)
    End Sub

    Public Sub BackgroundThread(method As Action(Of Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, Optional WorkCompletedHandler As RunWorkerCompletedEventHandler = Nothing)
        Dim RTN As New MethodContainer(method, T1, T2, T3)
        RTN.InvokeBackgroundThread(Me, WorkCompletedHandler)
    End Sub

    Public Sub BackgroundThread(method As Action(Of Object, Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, T4 As Object, Optional WorkCompletedHandler As RunWorkerCompletedEventHandler = Nothing)
        Dim RTN As New MethodContainer(method, T1, T2, T3, T4)
        RTN.InvokeBackgroundThread(Me, WorkCompletedHandler)
    End Sub

End Class
End Namespace
