' Packages one delegate taking zero to four Object parameters, together with its arguments, so it
' can run later with entry, exit and failure logged through the logger passed in. Each constructor
' fills one delegate field and the matching T fields. MethodInfo and InvokeTryCatch both pick the
' first non-null delegate in the order Method, MethodT1 to MethodT4. InvokeBackgroundThread hands
' the logger to a BackgroundWorker as its argument, and DoWork runs InvokeTryCatch with it, so the
' worker's Result is the same string that InvokeTryCatch would return inline.
Option Explicit On
Imports System.ComponentModel
Imports System.Reflection

Namespace xCore
Public Class MethodContainer
    ''' <summary>
    ''' Public and settable after the parameterless constructor; if several delegates are set, the
    ''' lowest arity wins everywhere.
    ''' </summary>
    Public Method As Action
    Public MethodT1 As Action(Of Object)
    Public MethodT2 As Action(Of Object, Object)
    Public MethodT3 As Action(Of Object, Object, Object)
    Public MethodT4 As Action(Of Object, Object, Object, Object)
    ''' <summary>
    ''' Passed by position to whichever delegate runs; those beyond that delegate's arity are never
    ''' passed.
    ''' </summary>
    Public T1 As Object
    Public T2 As Object
    Public T3 As Object
    Public T4 As Object

    Public Sub New()
    End Sub

    Public Sub New(method As Action)
        Me.Method = method
    End Sub

    Public Sub New(method As Action(Of Object), setT As Object)
        Me.MethodT1 = method
        Me.T1 = setT
    End Sub

    Public Sub New(method As Action(Of Object, Object), setT1 As Object, setT2 As Object)
        Me.MethodT2 = method
        Me.T1 = setT1
        Me.T2 = setT2
    End Sub

    Public Sub New(method As Action(Of Object, Object, Object), setT1 As Object, setT2 As Object, setT3 As Object)
        Me.MethodT3 = method
        Me.T1 = setT1
        Me.T2 = setT2
        Me.T3 = setT3
    End Sub

    Public Sub New(method As Action(Of Object, Object, Object, Object), setT1 As Object, setT2 As Object, setT3 As Object, setT4 As Object)
        Me.MethodT4 = method
        Me.T1 = setT1
        Me.T2 = setT2
        Me.T3 = setT3
        Me.T4 = setT4
    End Sub

    ''' <summary>
    ''' Read for its Name in the Enter_, Exit_ and exception log entries; it throws when no delegate
    ''' field is set.
    ''' </summary>
    Public ReadOnly Property MethodInfo As MethodInfo
        Get
            If Method IsNot Nothing Then Return Method.Method
            If MethodT1 IsNot Nothing Then Return MethodT1.Method
            If MethodT2 IsNot Nothing Then Return MethodT2.Method
            If MethodT3 IsNot Nothing Then Return MethodT3.Method
            If MethodT4 IsNot Nothing Then Return MethodT4.Method
            Throw New Exception("Method not found")
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when the delegate completes and the exception's message when it
    ''' throws, so callers test the result for "" instead of catching; the Finally writes Exit_ on
    ''' both paths.
    ''' </summary>
    Public Function InvokeTryCatch(logger As solvodexLogger, Optional showCustomMsgBoxOnError As Boolean = False) As String
        Try
            logger.Log("Enter_" & MethodInfo.Name)
            If Method IsNot Nothing Then
                Call Method.Invoke
                Return ""
            End If
            If MethodT1 IsNot Nothing Then
                Call MethodT1.Invoke(T1)
                Return ""
            End If
            If MethodT2 IsNot Nothing Then
                Call MethodT2.Invoke(T1, T2)
                Return ""
            End If
            If MethodT3 IsNot Nothing Then
                Call MethodT3.Invoke(T1, T2, T3)
                Return ""
            End If
            If MethodT4 IsNot Nothing Then
                Call MethodT4.Invoke(T1, T2, T3, T4)
                Return ""
            End If
            Throw New Exception("Method not found")
        Catch Ex As Exception
            logger.LogException(Ex, MethodInfo.Name)
            ' The exception is logged before any message box, and the box appears only when the
            ' caller asked for it.
            If showCustomMsgBoxOnError Then logger.MsgBox(Ex.Message)
            Return Ex.Message
        Finally
            logger.Log("Exit_" & MethodInfo.Name)
        End Try
    End Function

    ''' <summary>
    ''' Enter_ and Exit_ here bracket only the start of the worker, not the work itself; DoWork's
    ''' InvokeTryCatch logs its own pair on the worker thread.
    ''' </summary>
    Public Sub InvokeBackgroundThread(logger As solvodexLogger, Optional WorkCompletedMethod As RunWorkerCompletedEventHandler = Nothing)
        Try
            logger.Log("Enter_" & MethodInfo.Name)
            Dim backgroundWorker = New BackgroundWorker
            AddHandler backgroundWorker.DoWork, AddressOf DoWork
            If WorkCompletedMethod IsNot Nothing Then AddHandler backgroundWorker.RunWorkerCompleted, WorkCompletedMethod
            backgroundWorker.RunWorkerAsync(logger)
        Catch Ex As Exception
            logger.LogException(Ex, MethodInfo.Name)
        Finally
            logger.Log("Exit_" & MethodInfo.Name)
        End Try
    End Sub

    Private Sub DoWork(sender As Object, e As DoWorkEventArgs)
        ' InvokeTryCatch catches the delegate's exceptions, so a completed handler sees a failure
        ' as a non-empty e.Result rather than in e.Error.
        e.Result = InvokeTryCatch(DirectCast(e.Argument, solvodexLogger))
    End Sub

End Class
End Namespace
