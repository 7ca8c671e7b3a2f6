Partial Public Class cLog

    ''' <summary>
    ''' How serious a message sent to telemetry through IAppInsightLogger is, from tracing detail
    ''' up to a failure that stops the till.
    ''' </summary>
    Public Enum SeverityLevel
        Verbose = 0
        Information = 1
        Warning = 2
        [Error] = 3
        Critical = 4
    End Enum

End Class
