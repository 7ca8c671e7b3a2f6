''' <summary>
''' Reports on the machine's current time zone. Each shared member passes straight through to
''' TimeZone.CurrentTimeZone, giving daylight-saving status and UTC offset for a given time, plus
''' the standard and daylight zone names.
''' </summary>
Public Class cTimeZoneInfo
    Public Shared Function IsDaylightSavingTime(ByVal time As DateTime) As Boolean
        Return TimeZone.CurrentTimeZone.IsDaylightSavingTime(time)
    End Function

    Public Shared ReadOnly Property DaylightName() As String
        Get
            Return TimeZone.CurrentTimeZone.DaylightName
        End Get
    End Property

    Public Shared Function GetUtcOffset(ByVal time As DateTime) As TimeSpan
        Return TimeZone.CurrentTimeZone.GetUtcOffset(time)
    End Function

    Public Shared ReadOnly Property StandardName() As String
        Get
            Return TimeZone.CurrentTimeZone.StandardName
        End Get
    End Property

End Class
