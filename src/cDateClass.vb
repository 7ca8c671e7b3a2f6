''' <summary>
''' A date and time held as separate parts, so a packet or record can set each part on its own
''' field. All parts start at 0; parts that do not form a valid date make 1 January 1900, the "no
''' date" value that the Year &gt; 1900 tests elsewhere read as unset.
''' </summary>
Public Class cDateClass

    Public Day As Integer
    Public Month As Integer
    Public Year As Integer
    Public Hour As Integer
    Public Minute As Integer
    Public Second As Integer

    Public Sub InitFromDate(ByVal dtDate As DateTime)
        Day = dtDate.Day
        Month = dtDate.Month
        Year = dtDate.Year
        Hour = dtDate.Hour
        Minute = dtDate.Minute
        Second = dtDate.Second
    End Sub

    Public ReadOnly Property MakeDate() As DateTime
        Get
            Return cUtilities.MakeDate(Day, Month, Year, Hour, Minute, Second)
        End Get
    End Property

    ''' <summary>
    ''' The date parts alone, at midnight.
    ''' </summary>
    Public ReadOnly Property MakeDateOnly() As DateTime
        Get
            Return cUtilities.MakeDate(Day, Month, Year)
        End Get
    End Property

End Class
