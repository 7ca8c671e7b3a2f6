''' <summary>
''' Declares a logging contract whose implementers record a message with its log type and severity,
''' and hold company, location, terminal, version, application and connection settings.
''' </summary>
Public Interface IAppInsightLogger

    Sub LogAppInsight(ByVal szMessage As String, ByVal eLogFile As EposDatabase.cLog.eLogType, ByVal level As cLog.SeverityLevel)

    Property CompanyCode As String

    Property LocationCode As String

    Property TerminalNo As Integer

    Property VersionNo As String

    Property AppName As String

    Property ConnectionString As String

    Sub InitializeAppInsights()

End Interface
