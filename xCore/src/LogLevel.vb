' Log severity levels, ordered from Trace up to Fatal, with Off last.
Namespace xCore
    Public Enum LogLevel
        Trace
        Debug
        Info
        Warn
        [Error]
        Fatal
        Off
    End Enum
End Namespace
