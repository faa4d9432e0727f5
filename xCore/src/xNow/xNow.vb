' Now and Today return whatever solvodexCore's NowLambda and TodayLambda supply, and
' DebuggerStepThrough keeps the debugger from stepping into them.
Option Explicit On
Option Infer Off

Namespace xCore.xNow
Public Module xNow
    <DebuggerStepThrough()>
    Public Function Now() As DateTime
        Return solvodexCore.NowLambda()
    End Function

    <DebuggerStepThrough()>
    Public Function Today() As DateTime
        Return solvodexCore.TodayLambda()
    End Function
End Module
End Namespace
