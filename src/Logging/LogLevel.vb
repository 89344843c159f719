Namespace Logging
    ''' <summary>Severity of a log entry.</summary>
    Public Enum LogLevel
        ''' <summary>
        ''' Values rise with severity, Info lowest and Error highest.
        ''' </summary>
        Info = 0
        Warning = 1
        [Error] = 2
    End Enum
End Namespace
