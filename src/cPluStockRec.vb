''' <summary>
''' Holds one PLU countdown stock entry: a countdown flag, a quantity, a no-sale-below-zero flag, an
''' entry type and a last-updated timestamp kept as six separate integers. InitFromDatabase fills it
''' from a database row, CopyFromRec from another entry, and DecodeFileString from a
''' Chr(31)-separated line. FileString writes the same eleven values back out in the order
''' DecodeFileString reads them. KEY combines the offset and the type, so one PLU number can have a
''' separate entry per type.
''' </summary>
Public Class cPluStockRec

    ' Fields
    Public m_lOffset As Long
    Public m_bEnablePluCountdown As Boolean
    Public m_dPluCountDownQty As Double
    Public m_bPhohibitSaleBelowZero As Boolean
    Public m_eType As eNumCountDownType
    Public m_dtExpire As Date


    Public Enum eNumCountDownType
        ePlu
        eGroup
        eAdjustment
    End Enum


    ''' <summary>
    ''' A new entry is stamped with its creation time. SetDate, InitFromDatabase, CopyFromRec and
    ''' DecodeFileString overwrite these parts.
    ''' </summary>
    Private m_dtCreated As Date = Date.Now
    Private m_iLastDay As Integer = m_dtCreated.Day
    Private m_iLastMonth As Integer = m_dtCreated.Month
    Private m_iLastYear As Integer = m_dtCreated.Year
    Private m_iLastHour As Integer = m_dtCreated.Hour
    Private m_iLastMin As Integer = m_dtCreated.Minute
    Private m_iLastSec As Integer = m_dtCreated.Second

    Public Sub SetDate(ByVal dtDate As Date)
        m_iLastDay = dtDate.Day
        m_iLastMonth = dtDate.Month
        m_iLastYear = dtDate.Year
        m_iLastHour = dtDate.Hour
        m_iLastMin = dtDate.Minute
        m_iLastSec = dtDate.Second
    End Sub

    ' Properties
    Public ReadOnly Property LastUpdatedDate() As Date
        Get
            ' When the day, month or year is zero or negative, MakeDate is not called and the
            ' property yields the default Date value.
            If m_iLastDay > 0 AndAlso m_iLastMonth > 0 AndAlso m_iLastYear > 0 Then
                Return cUtilities.MakeDate(m_iLastDay, m_iLastMonth, m_iLastYear, m_iLastHour, m_iLastMin, m_iLastSec)
            End If
        End Get
    End Property

    Public ReadOnly Property KEY() As String
        Get
            ' The type is appended as its underlying number, so offset 1234 with eGroup gives
            ' "1234:1".
            Return m_lOffset & ":" & m_eType
        End Get
    End Property

    ' Methods
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        ' The PluNo column fills m_lOffset. CountDownType is read as a long and cast to the enum.
        m_lOffset = dbRec.LongValue("PluNo")
        m_eType = CType(dbRec.LongValue("CountDownType"), cPluStockRec.eNumCountDownType)
        m_bEnablePluCountdown = dbRec.BoolValue("EnableCountdown")
        m_dPluCountDownQty = dbRec.DoubleValue("CountDownQty")
        m_bPhohibitSaleBelowZero = dbRec.BoolValue("NoSaleBelowZero")

        m_iLastDay = dbRec.IntValue("LastDay")
        m_iLastMonth = dbRec.IntValue("LastMonth")
        m_iLastYear = dbRec.IntValue("LastYear")
        m_iLastHour = dbRec.IntValue("LastHour")
        m_iLastMin = dbRec.IntValue("LastMin")
        m_iLastSec = dbRec.IntValue("LastSec")
    End Sub

    ''' <summary>
    ''' Copies the same fields that InitFromDatabase loads, field by field.
    ''' </summary>
    Public Sub CopyFromRec(ByVal objRec As cPluStockRec)
        m_lOffset = objRec.m_lOffset
        m_eType = objRec.m_eType
        m_bEnablePluCountdown = objRec.m_bEnablePluCountdown
        m_dPluCountDownQty = objRec.m_dPluCountDownQty
        m_bPhohibitSaleBelowZero = objRec.m_bPhohibitSaleBelowZero

        m_iLastDay = objRec.m_iLastDay
        m_iLastMonth = objRec.m_iLastMonth
        m_iLastYear = objRec.m_iLastYear
        m_iLastHour = objRec.m_iLastHour
        m_iLastMin = objRec.m_iLastMin
        m_iLastSec = objRec.m_iLastSec
    End Sub

    ''' <summary>
    ''' Separates the values in FileString and DecodeFileString. A value that itself contained this
    ''' character would split into extra parts on decode.
    ''' </summary>
    Const fileSep = Chr(31)


    ''' <summary>
    ''' Writes eleven values in a fixed order that matches the Case numbers in DecodeFileString.
    ''' Booleans are written through string concatenation, and the enum is written as its number.
    ''' </summary>
    Public Function FileString() As String
        Return m_lOffset & fileSep &
                m_bEnablePluCountdown & fileSep &
                m_dPluCountDownQty & fileSep &
                m_bPhohibitSaleBelowZero & fileSep &
                m_eType & fileSep &
                    m_iLastDay & fileSep &
                    m_iLastMonth & fileSep &
                    m_iLastYear & fileSep &
                    m_iLastHour & fileSep &
                    m_iLastMin & fileSep &
                    m_iLastSec

    End Function

    Public Sub DecodeFileString(ByVal szLine As String)
        Dim arrStrings() As String
        Dim i As Integer


        ' If szLine is Nothing, Split throws, and the catch leaves every field unchanged.
        Try
            arrStrings = szLine.Split(fileSep)
        Catch ex As Exception
            arrStrings = Nothing
        End Try

        If arrStrings IsNot Nothing Then
            ' Parts are assigned by position. A shorter line leaves the trailing fields at their
            ' current values, and any parts beyond index 10 are ignored.
            For i = 0 To arrStrings.Length - 1
                Select Case i
                    Case 0
                        m_lOffset = cUtilities.StringToLong(arrStrings(i))
                    Case 1
                        m_bEnablePluCountdown = cUtilities.StringToBool(arrStrings(i))
                    Case 2
                        m_dPluCountDownQty = cUtilities.StringToDouble(arrStrings(i))
                    Case 3
                        m_bPhohibitSaleBelowZero = cUtilities.StringToBool(arrStrings(i))
                    Case 4
                        m_eType = CType(cUtilities.StringToInt(arrStrings(i)), eNumCountDownType)
                    Case 5
                        m_iLastDay = cUtilities.StringToInt(arrStrings(i))
                    Case 6
                        m_iLastMonth = cUtilities.StringToInt(arrStrings(i))
                    Case 7
                        m_iLastYear = cUtilities.StringToInt(arrStrings(i))
                    Case 8
                        m_iLastHour = cUtilities.StringToInt(arrStrings(i))
                    Case 9
                        m_iLastMin = cUtilities.StringToInt(arrStrings(i))
                    Case 10
                        m_iLastSec = cUtilities.StringToInt(arrStrings(i))
                End Select
            Next
        End If


    End Sub

End Class
