''' <summary>
''' Holds a snapshot of one track (bill) that is filled from a cTransaction and exchanged as a
''' single Chr(2)-delimited text record. InitFromTrans copies the transaction's values in,
''' SendString writes 41 positional fields, and DecodeReply reads the same positions back, so the
''' two must always change together. Dates are kept as six integer parts so each part travels as its
''' own field and can be rebuilt leniently on read. Some values, such as the reservation details,
''' spend limit, check-in name and pre-pay total, are filled only by InitFromTrans and never enter
''' the record, so after DecodeReply alone they keep their defaults.
''' </summary>
Public Class cTrackSendData

    ''' <summary>
    ''' Field separator for SendString and DecodeReply. Fields are matched by position only, so a
    ''' Chr(2) inside a text field (GUID, description, external tab ID, pass code) would move every
    ''' later field along by one.
    ''' </summary>
    Private Const TRACK_DELIM As String = Chr(2)

    ''' <summary>
    ''' Bill date split into parts so SendString can emit fields 18 to 23 and DecodeReply can fill
    ''' them one at a time. All zero on a new instance, which the BillDate getter reads as
    ''' 1900-01-01.
    ''' </summary>
    Private m_dtBillDate_Day As Integer
    Private m_dtBillDate_Month As Integer
    Private m_dtBillDate_Year As Integer
    Private m_dtBillDate_Hour As Integer
    Private m_dtBillDate_Min As Integer
    Private m_dtBillDate_Sec As Integer
    Private m_bLocalTrack As Boolean        ' Local track
    Private m_iOrderKPStatus As Integer
    Private m_szExternalTabID As String
    Private m_lClerkToRelease As Long            ' Clerk to release 
    ''' <summary>
    ''' Starts as eNone and is only changed by InitFromTrans, SetTrackType or DecodeReply. Its value
    ''' decides whether ClerkForNextPickup reads as zero.
    ''' </summary>
    Private m_eTrackType As cTransaction.eTrackType = cTransaction.eTrackType.eNone 'type of current track 
    Private m_lTrackOffset As Long               ' Offset into track file
    Private m_szTrackGUID As String = String.Empty          ' unique track reference
    Private m_lFileSize As Long                 ' File size
    Private m_dSubTotal As Double              ' Subtotal 
    Private m_lCurrentLocation As Long           ' Current Location
    Private m_lCurrentCovers As Long             ' Current Covers
    Private m_lCurrentBillNo As Long             ' Current Bill number for this Track
    Private m_bSuspendedSale As Boolean             ' Suspended Sale
    Private m_bTraining As Boolean            ' Training Mode
    Private m_lCurrentClerk As Long             ' Current Clerking Operator
    Private m_lPLUCount As Long              ' Number of unique PLU items in a Track
    Private m_szTrackDesc As String = String.Empty        ' Used to hold text description of stored Track.
    Private m_bBillRelease As Boolean            ' Release this bill.
    Private m_lClerkForNextPickup As Long        ' Clerk that is next to open a bill.
    Private m_iEFTLock As Integer             ' EFT lock variable
    Private m_bEngineer As Boolean         ' Set for an engineer track
    Private m_iCourseStatus As Integer                     ' course status
    Private m_lTotalJournalItems As Long         ' Total items in the rec file
    Private m_iLastEcrStored As Integer
    Private m_lFirstClerkSoldItem As Long                ' The Clerk who added the first item to the Bill
    Private m_bReleaseTrackLock As Boolean      ' If TRUE, field-set will release a TRACK lock
    ''' <summary>
    ''' Kitchen-print date parts, sent as fields 30 to 35. Rebuilt by PrintOrderToKPDateTime only
    ''' when the year is above 1900.
    ''' </summary>
    Private m_dtPrintOrderDateTime_Day As Integer
    Private m_dtPrintOrderDateTime_Month As Integer
    Private m_dtPrintOrderDateTime_Year As Integer
    Private m_dtPrintOrderDateTime_Hour As Integer
    Private m_dtPrintOrderDateTime_Min As Integer
    Private m_dtPrintOrderDateTime_Sec As Integer
    Private m_dMediaTotal As Decimal
    ''' <summary>
    ''' Filled from the transaction's pepper details. Of these, only the pass code is carried in
    ''' SendString.
    ''' </summary>
    Private m_szPassCode As String
    Private m_szPassPhrase As String
    Private m_szUserID As String
    Private m_szOrderID As String
    Private m_szPhoto As String

    ''' <summary>
    ''' Filled only by InitFromTrans and not part of the sent record.
    ''' </summary>
    Private m_dTrackSpendLimit As Decimal
    Private m_dTotalToPayWithoutPrePay As Decimal

    Private m_szCheckInName As String
    Private m_szResCheckID As String
    Private m_szResBookingRef As String
    Private m_eResStatus As cTransaction.eNumResStatus
    Private m_eResType As cTransaction.eNumResType
    Private m_szWebOrderName As String = ""
    '-------------------------------------------------------------------------------------------------
    Public Sub InitFromTrans(objTrans As cTransaction)
        ' With Nothing, every field keeps what it already had. Fields carried by SendString that
        ' are not set here (clerk to release, file size, location, suspended, training, current
        ' clerk, bill release, engineer, course status, external tab ID, release-lock flag) keep
        ' their earlier values. They must be set through the properties if the record should carry
        ' them.
        If (objTrans Is Nothing = False) Then
            Me.m_eTrackType = objTrans.TrackType
            Me.m_lTrackOffset = objTrans.Offset
            Me.m_szTrackGUID = objTrans.TransactionGUID
            ' The transaction's total to pay is narrowed to Double here, while the media total
            ' below stays Decimal. Each is sent using its own CStr form.
            Me.m_dSubTotal = CDbl(objTrans.TotalToPay(True))
            ' Goes through the BillDate setter, which splits the date into six integer parts and
            ' drops any milliseconds.
            Me.BillDate = objTrans.BillPrintTime
            Me.m_lCurrentCovers = objTrans.Covers(True)
            Me.m_lCurrentBillNo = objTrans.BillNo
            Me.m_lPLUCount = objTrans.PluCount(True, True)
            Me.m_szTrackDesc = objTrans.TrackName
            Me.m_lClerkForNextPickup = objTrans.ClerkForNextPickup
            Me.m_iEFTLock = objTrans.EFTLockECR
            Me.m_bLocalTrack = objTrans.LocalMode
            Me.m_lTotalJournalItems = objTrans.ItemsCount(True)
            Me.m_iLastEcrStored = objTrans.LastEcrStored
            Me.m_lFirstClerkSoldItem = objTrans.FirstClerkSoldItem
            ' Uses the setter for the same split. A date in year 1900 or earlier will later read
            ' back as 1900-01-01.
            Me.PrintOrderToKPDateTime = objTrans.PrintOrderToKPDateTime
            Me.m_iOrderKPStatus = objTrans.OrderKPStatus
            Me.m_dMediaTotal = objTrans.TotalTendered(True, False)
            ' Only the pass code from these details ever reaches SendString. The check-in name is
            ' exposed locally through CheckInName.
            Dim pepperdetails As cTransaction.cPepperDetails = objTrans.GetPepperDetails()
            Me.m_szPassCode = pepperdetails.m_szPassCodes
            Me.m_szPassPhrase = pepperdetails.m_szPassPhrases
            Me.m_szCheckInName = pepperdetails.m_szUserNames
            Me.m_szResCheckID = objTrans.ResCheckID
            Me.m_szResBookingRef = objTrans.ResBookingRef
            Me.m_eResStatus = objTrans.ResStatus
            Me.m_eResType = objTrans.ResType
            Me.m_szUserID = pepperdetails.m_szUserIDs
            Me.m_szOrderID = pepperdetails.m_szOrderID
            Me.m_szPhoto = pepperdetails.m_szPhoto
            ' The spend limit is the total value of the transaction's maximum track-spend line.
            ' When there is no such line, the limit falls back to 0.
            Dim objMaxLine As cTransItem = objTrans.MaxTrackSpendLine
            If (objMaxLine Is Nothing = False) Then
                Me.m_dTrackSpendLimit = CDec(objMaxLine.TotalValue)
            Else
                Me.m_dTrackSpendLimit = 0
            End If
            Me.m_dTotalToPayWithoutPrePay = CDec(objTrans.TotalToPayWithoutPrePay)
            m_szWebOrderName = objTrans.WebOrderName
        End If
    End Sub

    '----------------------------------------------------------------------------------------------
    Public ReadOnly Property TrackDescription() As String
        Get
            Return m_szTrackDesc
        End Get
    End Property
    Public ReadOnly Property PLUCount() As Long
        Get
            Return m_lPLUCount
        End Get
    End Property
    Public Property LocalTrack As Boolean
        Get
            Return m_bLocalTrack
        End Get
        Set(value As Boolean)
            m_bLocalTrack = value
        End Set
    End Property
    Public Property OrderKPStatus As Integer
        Get
            Return m_iOrderKPStatus
        End Get
        Set(value As Integer)
            m_iOrderKPStatus = value
        End Set
    End Property
    Public Property ExternalTabID As String
        Get
            ' An unset tab ID reads as an empty string, so SendString writes an empty field 37
            ' rather than relying on concatenating Nothing.
            If (m_szExternalTabID Is Nothing) Then
                Return String.Empty
            End If
            Return m_szExternalTabID
        End Get
        Set(value As String)
            m_szExternalTabID = value
        End Set
    End Property
    Public ReadOnly Property BillNumber As Long
        Get
            Return Me.m_lCurrentBillNo
        End Get
    End Property
    Public ReadOnly Property SubTotal As Double
        Get
            Return Me.m_dSubTotal
        End Get
    End Property
    Public ReadOnly Property Covers As Long
        Get
            Return Me.m_lCurrentCovers
        End Get
    End Property
    Public ReadOnly Property TrackGUID As String
        Get
            Return Me.m_szTrackGUID
        End Get
    End Property
    ''' <summary>
    ''' Besides InitFromTrans and DecodeReply, this is the only way to change the type. Switching to
    ''' eClerk makes the next ClerkForNextPickup read clear a stored pickup clerk.
    ''' </summary>
    Public Sub SetTrackType(eTrackType As cTransaction.eTrackType)
        Me.m_eTrackType = eTrackType
    End Sub
    Public ReadOnly Property TrackType As cTransaction.eTrackType
        Get
            Return Me.m_eTrackType
        End Get
    End Property
    Public ReadOnly Property TrackOffset As Long
        Get
            Return Me.m_lTrackOffset
        End Get
    End Property
    Public Property CurrentClerk As Long
        Get
            Return Me.m_lCurrentClerk
        End Get
        Set(value As Long)
            Me.m_lCurrentClerk = value
        End Set
    End Property
    Public Property Training As Boolean
        Get
            Return Me.m_bTraining
        End Get
        Set(value As Boolean)
            Me.m_bTraining = value
        End Set
    End Property
    Public Property Engineer As Boolean
        Get
            Return Me.m_bEngineer
        End Get
        Set(value As Boolean)
            Me.m_bEngineer = value
        End Set
    End Property
    Public Property CourseStatus As Integer
        Get
            Return Me.m_iCourseStatus
        End Get
        Set(value As Integer)
            Me.m_iCourseStatus = value
        End Set
    End Property

    Public Property TotalJournalItems As Long
        Get
            Return Me.m_lTotalJournalItems
        End Get
        Set(value As Long)
            Me.m_lTotalJournalItems = value
        End Set
    End Property
    Public Property FirstClerkSoldItem As Long
        Get
            Return Me.m_lFirstClerkSoldItem
        End Get
        Set(value As Long)
            Me.m_lFirstClerkSoldItem = value
        End Set
    End Property
    Public Property ReleaseTrackLock As Boolean
        Get
            Return Me.m_bReleaseTrackLock
        End Get
        Set(value As Boolean)
            Me.m_bReleaseTrackLock = value
        End Set
    End Property
    Public Property LastEcrStored As Integer
        Get
            Return Me.m_iLastEcrStored
        End Get
        Set(value As Integer)
            Me.m_iLastEcrStored = value
        End Set
    End Property
    Public Property SuspendedSale As Boolean
        Get
            Return Me.m_bSuspendedSale
        End Get
        Set(value As Boolean)
            Me.m_bSuspendedSale = value
        End Set
    End Property

    Public Property Location As Long
        Get
            Return Me.m_lCurrentLocation
        End Get
        Set(value As Long)
            Me.m_lCurrentLocation = value
        End Set
    End Property
    Public Property FileSize As Long
        Get
            Return Me.m_lFileSize
        End Get
        Set(value As Long)
            Me.m_lFileSize = value
        End Set
    End Property
    Public Property ClerkToRelease As Long
        Get
            Return Me.m_lClerkToRelease
        End Get
        Set(value As Long)
            Me.m_lClerkToRelease = value
        End Set
    End Property
    Public Property BillRelease As Boolean
        Get
            Return Me.m_bBillRelease
        End Get
        Set(value As Boolean)
            Me.m_bBillRelease = value
        End Set
    End Property
    Public Property ClerkForNextPickup As Long
        Get
            ' The getter changes state: on a clerk track, any positive pickup clerk is reset to 0
            ' before being returned. SendString reads through this property, so a clerk track
            ' always sends 0 in field 16 and loses the stored value. Example: type eClerk with a
            ' stored 5 returns 0 and leaves 0 behind.
            If ((m_lClerkForNextPickup > 0) AndAlso (Me.m_eTrackType = cTransaction.eTrackType.eClerk)) Then
                m_lClerkForNextPickup = 0
            End If
            Return Me.m_lClerkForNextPickup
        End Get
        Set(value As Long)
            Me.m_lClerkForNextPickup = value
        End Set
    End Property
    Public Property EFTLock As Integer
        Get
            Return Me.m_iEFTLock
        End Get
        Set(value As Integer)
            Me.m_iEFTLock = value
        End Set
    End Property
    Public Property MediaTotal As Decimal
        Get
            Return Me.m_dMediaTotal
        End Get
        Set(value As Decimal)
            Me.m_dMediaTotal = value
        End Set
    End Property
    Public Property PassCode As String
        Get
            ' A missing pass code is sent as an empty last field instead of Nothing.
            If (Me.m_szPassCode Is Nothing) Then
                Return String.Empty
            End If
            Return Me.m_szPassCode
        End Get
        Set(value As String)
            Me.m_szPassCode = value
        End Set
    End Property

    Public Property BillDate As Date
        Get
            ' 1900-01-01 is the fallback for both "no date" and "parts that do not form a valid
            ' date".
            Dim dtBillDate As Date = New Date(1900, 1, 1, 0, 0, 0)
            ' A year of 0 or 1 counts as unset. Example: setting Date.MinValue stores year 1, so
            ' the getter returns 1900-01-01, not the value that was set.
            If (m_dtBillDate_Year > 1) Then
                Try
                    ' Parts decoded from a record can be out of range, such as month 0 or day 31
                    ' in a 30-day month. The Date constructor then throws, the exception is
                    ' swallowed, and the 1900-01-01 fallback is returned.
                    dtBillDate = New Date(Me.m_dtBillDate_Year, Me.m_dtBillDate_Month, Me.m_dtBillDate_Day, Me.m_dtBillDate_Hour, Me.m_dtBillDate_Min, Me.m_dtBillDate_Sec)
                Catch ex As Exception

                End Try
            End If
            Return dtBillDate
        End Get
        Set(value As Date)
            Me.m_dtBillDate_Year = value.Year
            Me.m_dtBillDate_Month = value.Month
            Me.m_dtBillDate_Day = value.Day
            Me.m_dtBillDate_Hour = value.Hour
            Me.m_dtBillDate_Min = value.Minute
            Me.m_dtBillDate_Sec = value.Second
        End Set
    End Property
    Public Property PrintOrderToKPDateTime As Date
        Get
            Dim dtOrderDateTimePrint As Date = New Date(1900, 1, 1, 0, 0, 0)
            ' This threshold is stricter than BillDate's. Any year up to and including 1900
            ' returns the fallback without building a date.
            If (m_dtPrintOrderDateTime_Year > 1900) Then
                Try
                    ' Invalid parts throw and are swallowed here as well, leaving the 1900-01-01
                    ' fallback.
                    dtOrderDateTimePrint = New Date(Me.m_dtPrintOrderDateTime_Year, Me.m_dtPrintOrderDateTime_Month, Me.m_dtPrintOrderDateTime_Day, Me.m_dtPrintOrderDateTime_Hour, Me.m_dtPrintOrderDateTime_Min, Me.m_dtPrintOrderDateTime_Sec)
                Catch ex As Exception

                End Try
            End If
            Return dtOrderDateTimePrint
        End Get
        Set(value As Date)
            Me.m_dtPrintOrderDateTime_Year = value.Year
            Me.m_dtPrintOrderDateTime_Month = value.Month
            Me.m_dtPrintOrderDateTime_Day = value.Day
            Me.m_dtPrintOrderDateTime_Hour = value.Hour
            Me.m_dtPrintOrderDateTime_Min = value.Minute
            Me.m_dtPrintOrderDateTime_Sec = value.Second
        End Set
    End Property
    Public ReadOnly Property SendString() As String
        Get
            ' Builds fields 0 to 40 in the exact order DecodeReply expects. Field 6 is always
            ' empty and is skipped on decode. The enum is written as its numeric value and
            ' booleans as True/False text, which is why DecodeReply parses them with StringToInt
            ' and StringToBool. Numbers use CStr, so their text follows the current culture.
            Return String.Empty & CStr(Me.m_lClerkToRelease) & TRACK_DELIM & CStr(Me.m_eTrackType) & TRACK_DELIM & CStr(Me.m_lTrackOffset) & TRACK_DELIM & m_szTrackGUID & TRACK_DELIM & CStr(Me.m_lFileSize) & TRACK_DELIM & CStr(Me.m_dSubTotal) & TRACK_DELIM _
                & String.Empty & TRACK_DELIM & CStr(Me.m_lCurrentLocation) & TRACK_DELIM & CStr(Me.m_lCurrentCovers) & TRACK_DELIM & CStr(Me.m_lCurrentBillNo) & TRACK_DELIM & CStr(Me.m_bSuspendedSale) & TRACK_DELIM & CStr(Me.m_bTraining) & TRACK_DELIM & CStr(Me.m_lCurrentClerk) & TRACK_DELIM & CStr(Me.m_lPLUCount) & TRACK_DELIM _
                & m_szTrackDesc & TRACK_DELIM & CStr(Me.m_bBillRelease) & TRACK_DELIM & CStr(Me.ClerkForNextPickup) & TRACK_DELIM & CStr(Me.m_iEFTLock) & TRACK_DELIM _
                & CStr(Me.m_dtBillDate_Year) & TRACK_DELIM & CStr(Me.m_dtBillDate_Month) & TRACK_DELIM & CStr(Me.m_dtBillDate_Day) & TRACK_DELIM & CStr(Me.m_dtBillDate_Hour) & TRACK_DELIM & CStr(Me.m_dtBillDate_Min) & TRACK_DELIM & CStr(Me.m_dtBillDate_Sec) & TRACK_DELIM & CStr(Me.m_bLocalTrack) & TRACK_DELIM & CStr(Me.m_bEngineer) & TRACK_DELIM & CStr(Me.m_iCourseStatus) & TRACK_DELIM _
                & CStr(Me.m_lTotalJournalItems) & TRACK_DELIM & CStr(Me.m_iLastEcrStored) & TRACK_DELIM & CStr(Me.m_lFirstClerkSoldItem) & TRACK_DELIM _
                & CStr(Me.m_dtPrintOrderDateTime_Year) & TRACK_DELIM & CStr(Me.m_dtPrintOrderDateTime_Month) & TRACK_DELIM & CStr(Me.m_dtPrintOrderDateTime_Day) & TRACK_DELIM & CStr(Me.m_dtPrintOrderDateTime_Hour) & TRACK_DELIM & CStr(Me.m_dtPrintOrderDateTime_Min) & TRACK_DELIM & CStr(Me.m_dtPrintOrderDateTime_Sec) & TRACK_DELIM _
                & CStr(Me.m_iOrderKPStatus) & TRACK_DELIM & Me.ExternalTabID & TRACK_DELIM & CStr(Me.m_dMediaTotal) & TRACK_DELIM & CStr(Me.ReleaseTrackLock) & TRACK_DELIM & Me.PassCode

        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------
    Public Sub DecodeReply(szData As String)
        ' Nothing leaves the object unchanged. Decoding overwrites only the fields present in the
        ' record, and anything not carried (reservation data, spend limit, pre-pay total) keeps
        ' its value.
        If (szData Is Nothing = False) Then
            Dim szField As String
            Dim iTokenCount As Integer = 0
            ' Splitting on the single separator character yields one token per field. An empty
            ' record gives one empty token, which is decoded as field 0.
            Dim szTokens() As String = szData.Split(CChar(TRACK_DELIM))
            If (szTokens Is Nothing = False) Then
                ' The running token index picks the target field. A short record updates only its
                ' leading fields, and the rest keep their previous values.
                For Each szField In szTokens
                    If (szField Is Nothing) Then
                        szField = String.Empty
                    End If
                    ' Each case must match the same position in SendString. Inserting a field in
                    ' one without the other shifts every later value into the wrong member.
                    Select Case iTokenCount
                        Case 0 : Me.m_lClerkToRelease = cUtilities.StringToLong(szField)
                        Case 1 : Me.m_eTrackType = CType(cUtilities.StringToInt(szField), cTransaction.eTrackType)
                        Case 2 : Me.m_lTrackOffset = cUtilities.StringToLong(szField)
                        Case 3 : Me.m_szTrackGUID = cUtilities.StringtoString(szField)
                        Case 4 : Me.m_lFileSize = cUtilities.StringToLong(szField)
                        Case 5 : Me.m_dSubTotal = cUtilities.StringToDouble(szField)
                        ' Index 6 has no case because SendString always leaves that field empty.
                        Case 7 : Me.m_lCurrentLocation = cUtilities.StringToLong(szField)
                        Case 8 : Me.m_lCurrentCovers = cUtilities.StringToLong(szField)
                        Case 9 : Me.m_lCurrentBillNo = cUtilities.StringToLong(szField)
                        Case 10 : Me.m_bSuspendedSale = cUtilities.StringToBool(szField)
                        Case 11 : Me.m_bTraining = cUtilities.StringToBool(szField)
                        Case 12 : Me.m_lCurrentClerk = cUtilities.StringToLong(szField)
                        Case 13 : Me.m_lPLUCount = cUtilities.StringToLong(szField)
                        Case 14 : Me.m_szTrackDesc = cUtilities.StringtoString(szField)
                        Case 15 : Me.m_bBillRelease = cUtilities.StringToBool(szField)
                        ' Stored directly rather than through the property setter. A clerk track
                        ' still reads back as 0 because the ClerkForNextPickup getter clears it.
                        Case 16 : Me.m_lClerkForNextPickup = cUtilities.StringToLong(szField)
                        Case 17 : Me.m_iEFTLock = cUtilities.StringToInt(szField)
                        Case 18 : Me.m_dtBillDate_Year = cUtilities.StringToInt(szField)
                        Case 19 : Me.m_dtBillDate_Month = cUtilities.StringToInt(szField)
                        Case 20 : Me.m_dtBillDate_Day = cUtilities.StringToInt(szField)
                        Case 21 : Me.m_dtBillDate_Hour = cUtilities.StringToInt(szField)
                        Case 22 : Me.m_dtBillDate_Min = cUtilities.StringToInt(szField)
                        Case 23 : Me.m_dtBillDate_Sec = cUtilities.StringToInt(szField)
                        Case 24 : Me.m_bLocalTrack = cUtilities.StringToBool(szField)
                        Case 25 : Me.m_bEngineer = cUtilities.StringToBool(szField)
                        Case 26 : Me.m_iCourseStatus = cUtilities.StringToInt(szField)
                        Case 27 : Me.m_lTotalJournalItems = cUtilities.StringToLong(szField)
                        Case 28 : Me.m_iLastEcrStored = cUtilities.StringToInt(szField)
                        Case 29 : Me.m_lFirstClerkSoldItem = cUtilities.StringToLong(szField)
                        Case 30 : Me.m_dtPrintOrderDateTime_Year = cUtilities.StringToInt(szField)
                        Case 31 : Me.m_dtPrintOrderDateTime_Month = cUtilities.StringToInt(szField)
                        Case 32 : Me.m_dtPrintOrderDateTime_Day = cUtilities.StringToInt(szField)
                        Case 33 : Me.m_dtPrintOrderDateTime_Hour = cUtilities.StringToInt(szField)
                        Case 34 : Me.m_dtPrintOrderDateTime_Min = cUtilities.StringToInt(szField)
                        Case 35 : Me.m_dtPrintOrderDateTime_Sec = cUtilities.StringToInt(szField)
                        Case 36 : Me.m_iOrderKPStatus = cUtilities.StringToInt(szField)
                        ' Set through the property rather than the field, unlike most cases. A
                        ' later read of an empty value still gives String.Empty.
                        Case 37 : Me.ExternalTabID = cUtilities.StringtoString(szField)
                        Case 38 : Me.m_dMediaTotal = cUtilities.StringToDecimal(szField)
                        Case 39 : Me.ReleaseTrackLock = cUtilities.StringToBool(szField)
                        Case 40 : Me.PassCode = cUtilities.StringtoString(szField)
                        ' Tokens past index 40 are ignored, so a longer record from a newer layout
                        ' decodes its first 41 fields and drops the rest.
                        Case Else

                    End Select
                    ' Incremented for every token, including ones ignored by Case Else, so
                    ' positions stay aligned with SendString.
                    iTokenCount += 1
                Next
            End If
        End If
    End Sub
    Public ReadOnly Property TotalToPayWithoutPrePay As Decimal
        Get
            ' Set only by InitFromTrans. It is not transmitted, so it stays 0 on an object filled
            ' only by DecodeReply.
            Return Me.m_dTotalToPayWithoutPrePay
        End Get
    End Property

    Public ReadOnly Property CheckInName As String
        Get
            ' Comes from the pepper user names in InitFromTrans. It is Nothing until that runs,
            ' and DecodeReply never sets it.
            Return m_szCheckInName
        End Get
    End Property

    Public ReadOnly Property ResBookingRef As String
        Get
            ' This and the other reservation values below come only from InitFromTrans and are not
            ' part of the record.
            Return m_szResBookingRef
        End Get
    End Property
    Public ReadOnly Property ResCheckID As String
        Get
            Return m_szResCheckID
        End Get
    End Property
    Public ReadOnly Property ResStatus As cTransaction.eNumResStatus
        Get
            Return m_eResStatus
        End Get
    End Property
    Public ReadOnly Property ResType As cTransaction.eNumResType
        Get
            Return m_eResType
        End Get
    End Property
    Public ReadOnly Property TrackSpendLimit As Decimal
        Get
            ' Total value of the transaction's maximum track-spend line, or 0 when the transaction
            ' had none. Not carried by SendString.
            Return m_dTrackSpendLimit
        End Get
    End Property
    ''' <summary>
    ''' Leaves numeric fields at zero, the track type at eNone, and the GUID and description empty.
    ''' Other strings stay Nothing until InitFromTrans or DecodeReply fills them.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
