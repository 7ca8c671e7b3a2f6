''' <summary>
''' Describes one date restriction, with an optional from and to date, an enabled flag and a link
''' back to the category or event it applies to, loaded by InitFromDatabase from a database row.
''' DateValid tests a date against the window, and the string properties format its bounds as
''' day/month/year for display. A bound whose year is 1900 or earlier counts as unset in both the
''' range test and DateRangeString.
''' </summary>
Public Class cDateRestrictionsRec
    Public m_ID As Long
    Public m_eRestrictionType As eNumRestrictionTypes
    Public m_lTypeOffset As Long 'link back to category or event
    Public m_lLineNum As Long
    Public m_dtFromDate As Date
    Public m_dtToDate As Date
    Public m_Enabled As Boolean

    ''' <summary>
    ''' Gives "from - to" when both bounds are set, just the set bound when only one is, and an
    ''' empty string when neither is.
    ''' </summary>
    Public ReadOnly Property DateRangeString() As String
        Get
            Dim szRet As String = String.Empty
            If m_dtFromDate.Year > 1900 Then
                szRet &= StartDateString
            End If
            If m_dtToDate.Year > 1900 Then
                If szRet.Length > 0 Then
                    szRet &= " - "
                End If
                szRet &= EndDateString
            End If
            Return szRet
        End Get
    End Property

    Public ReadOnly Property StartDateString() As String
        Get
            Dim szRet As String = String.Empty
            ' Uses a looser test than DateRangeString, any year above 1, so a bound in year 1900
            ' is still formatted here, with day and month padded to two digits.
            If m_dtFromDate.Year > 1 Then
                szRet = m_dtFromDate.Day.ToString.PadLeft(2, "0"c) & "/" & m_dtFromDate.Month.ToString.PadLeft(2, "0"c) & "/" & m_dtFromDate.Year.ToString
            End If
            Return szRet
        End Get
    End Property

    Public ReadOnly Property EndDateString() As String
        Get
            Dim szRet As String = String.Empty
            If m_dtToDate.Year > 1 Then
                szRet = m_dtToDate.Day.ToString.PadLeft(2, "0"c) & "/" & m_dtToDate.Month.ToString.PadLeft(2, "0"c) & "/" & m_dtToDate.Year.ToString
            End If
            Return szRet
        End Get
    End Property

    ''' <summary>
    ''' A disabled record accepts every date, as does one with neither bound set; otherwise the set
    ''' bounds are inclusive. Only the day, month and year of the date passed in are given to
    ''' cUtilities.MakeDate before comparing.
    ''' </summary>
    Public Function DateValid(ByVal dtDate As Date) As Boolean
        If m_Enabled Then
            Dim dtReq As Date = cUtilities.MakeDate(dtDate.Day, dtDate.Month, dtDate.Year)
            'item return true if in range
            If m_dtFromDate.Year > 1900 Then
                If m_dtToDate.Year > 1900 Then
                    'both from and to set
                    If dtReq >= m_dtFromDate And dtReq <= m_dtToDate Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    'start only set
                    If dtReq >= m_dtFromDate Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            ElseIf m_dtToDate.Year > 1900 Then
                'end date only set
                If dtReq <= m_dtToDate Then
                    Return True
                Else
                    Return False
                End If
            Else
                'neither from nor to set
                Return True
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' RestrictionType is read as an integer and stored as the enum, so a stored value other than 1
    ''' or 2 is kept even though no member names it.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_ID = dbRec.LongValue("ID")
        m_eRestrictionType = dbRec.IntValue("RestrictionType")
        m_lTypeOffset = dbRec.LongValue("TypeOffset")
        m_lLineNum = dbRec.LongValue("LineNum")
        m_dtFromDate = dbRec.DateValue("DateFrom")
        m_dtToDate = dbRec.DateValue("DateTo")
        m_Enabled = dbRec.BoolValue("Enabled")

    End Sub

   
    Public Enum eNumRestrictionTypes
        eAdjustments = 1
        eRearImages = 2
    End Enum

End Class
