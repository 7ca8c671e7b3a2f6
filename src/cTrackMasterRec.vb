''' <summary>
''' Holds the summary of one track (a clerk, tab or table sale) and moves it between a database row,
''' a live cTransaction, a .Bin file on disk and ChrW(31)-separated strings exchanged between ECRs.
''' InitFromDatabase, InitFromTrans, DecodeString and DecodeTrackInfoReply each fill the shared
''' fields from one source. ReplyString, RenvaDexReplyString and TrackInfoReply write those fields
''' out in fixed positional layouts, and each decoder must read positions in exactly the order its
''' matching writer emits them, so a new field has to be added at the same position on both sides.
''' GetTrackFolder and GetTrackPath turn the backup and local flags plus the file name into a disk
''' location, which DeleteTrack uses after the database row is removed. The string accessors map
''' Nothing to an empty string, and the PIN and user ID checks split comma-separated lists held in
''' those fields.
''' </summary>
Public Class cTrackMasterRec

    ''' <summary>
    ''' Track number within its type. TypeString appends it to the type name, and the value
    ''' 999999999 on a clerk track marks an engineer track in IsEngineerTrack and ValidOpenTrack.
    ''' </summary>
    Public m_Offset As Long
    ''' <summary>
    ''' Travels as the enum's integer value at position 0 of every string layout and starts as
    ''' eNone.
    ''' </summary>
    Public m_Type As cTransaction.eTrackType
    ''' <summary>
    ''' GUID string of the track. It names the .Bin file under the track folder, is returned by GUID
    ''' and FileName, and is parsed by LongGUID. It starts empty rather than Nothing.
    ''' </summary>
    Public m_szFileName As String = String.Empty
    ''' <summary>
    ''' InitFromTrans sets this to 0. The string layouts send the stored value at position 3, and
    ''' ReplyString carries the sending ECR separately at position 39.
    ''' </summary>
    Public m_iOnEcr As Integer
    ''' <summary>
    ''' All four time fields start at a fixed early date in the constructor, and the decoders
    ''' replace one only when a nonzero year arrives for it and the six parts form a valid time.
    ''' </summary>
    Public m_dtTimeOpened As System.DateTime
    Public m_dtTimeLastStored As System.DateTime
    Public m_dtTimeBillPrinted As System.DateTime
    Public m_dSubTotal As Double
    Public m_bSentFromMaster As Boolean ' when down to one ecr the master sends the master to itself
    Public m_lCovers As Long
    Public m_lBillNo As Long
    Public m_lLocation As Long ' A30166 S50 STORE LOCATIONS PER TRACK
    Public m_bSaleSuspend As Boolean
    Public m_bTraining As Boolean
    ''' <summary>
    ''' Within this class it is only set to Nothing in the constructor; none of the fill or encode
    ''' methods read or write it.
    ''' </summary>
    Public m_ObjTransaction As cTransaction
    Public m_lClerkLastUsed As Long
    ''' <summary>
    ''' Private count behind PLUCount. It is filled from the "ItemCount" column, from the
    ''' transaction's PluCount(True, False), or from position 11 or 14 depending on which message
    ''' layout is decoded.
    ''' </summary>
    Private m_lPLUCount As Long
    Private m_szTrackDesc As String = String.Empty
    Public m_szSeatsAssigned As String = String.Empty  ' CANCELLED SO INITIALISE TO String.Empty NOT NOTHING
    Public m_lClerkForNextPickup As Long
    ''' <summary>
    ''' Selects the Tracks folder in GetTrackFolder, unless m_bIsBackup is also set, because backup
    ''' is checked first.
    ''' </summary>
    Public m_bLocal As Boolean
    Public m_bIsBackup As Boolean
    Public m_lLockedToClerk As Long
    Public m_iEFTLockedByECR As Integer
    ''' <summary>
    ''' Only DecodeString sets this, from position 39, where ReplyString and RenvaDexReplyString
    ''' place their iThisEcr argument; TrackInfoReply has no such position.
    ''' </summary>
    Public m_iFromEcr As Integer
    ''' <summary>
    ''' DeleteTrack does nothing unless this is above zero, so a record with no database row is
    ''' never removed from disk by it.
    ''' </summary>
    Public m_lID As Long 'database ID field
    Public m_bEngineer As Boolean
    ''' <summary>
    ''' InitFromTrans stores the print group number of the transaction's course status record here,
    ''' or 0 when there is none.
    ''' </summary>
    Public m_iCourseStatus As Integer
    ''' <summary>
    ''' ValidOpenTrack treats a nonzero value as an open track even when the subtotal and PLU count
    ''' are both zero.
    ''' </summary>
    Public m_lTotalJournalItems As Long = 0
    ''' <summary>
    ''' InitFromTrans only overwrites this when its iLastEcrStored argument is above zero, so a zero
    ''' argument keeps the previous value.
    ''' </summary>
    Public m_iLastEcrStored As Integer
    ''' <summary>
    ''' Cleared by InitFromTrans and loaded by InitFromDatabase; none of the three string layouts
    ''' carry it, so decoding a message leaves it unchanged.
    ''' </summary>
    Public m_bFailedToStore As Boolean ' issue no. A30318  If there are problems storing the master for a track this bool is set to true to prevent further stores on this track, The Idea is to prevent a hacking saga.
    Public m_lFirstClerkSoldItem As Long 'A30322 Clerk Last used for Menu Widget
    Public m_dtOrderPrintDateTime As System.DateTime
    Public m_iOrderKPStatus As Integer
    ''' <summary>
    ''' Total tendered on the track. It is the last value in TrackInfoReply and sits at position 53
    ''' in ReplyString.
    ''' </summary>
    Public m_dMediaTotal As Decimal
    ''' <summary>
    ''' This and the pass phrase below hold comma-separated lists that HasPinCode matches without
    ''' regard to case.
    ''' </summary>
    Private m_szPassCode As String
    Private m_szPassPhrase As String
    Private m_szWebOrderName As String
    ''' <summary>
    ''' Comma-separated user IDs, split on commas by HasUserID and USERIDS.
    ''' </summary>
    Private m_szUserID As String
    Private m_szOrderID As String
    Private m_szPhoto As String
    ''' <summary>
    ''' Read-only from outside the class. InitFromTrans and DecodeString positions 64 and 65 are the
    ''' only places this and the next field are set.
    ''' </summary>
    Private m_dTrackSpendLimit As Decimal
    Private m_dTotalToPayWithoutPrePay As Decimal
    Private m_szCheckInName As String
    Private m_szResBookingRef As String
    Private m_szResCheckID As String
    ''' <summary>
    ''' This and the reservation type default to eNoStatus and eNone and travel as integers at
    ''' positions 59 and 60 of ReplyString.
    ''' </summary>
    Private m_eResStatus As cTransaction.eNumResStatus
    Private m_eResType As cTransaction.eNumResType

    ''' <summary>
    ''' The getter maps Nothing to an empty string, so callers can test Length without a null check
    ''' whatever a source stored.
    ''' </summary>
    Property TrackDescription() As String
        Get
            Return IIf(m_szTrackDesc Is Nothing, String.Empty, m_szTrackDesc)
        End Get
        Set(ByVal value As String)
            m_szTrackDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the given code equals, ignoring case, any non-empty entry of the
    ''' comma-separated PassCode list; if none matches, the PassPhrase list is tried the same way.
    ''' Nothing or an empty input is always False. Entries are compared untrimmed, so with PassCode
    ''' "1234, abcd" the input "1234" matches but "abcd" does not equal " abcd".
    ''' </summary>
    Public Function HasPinCode(ByVal szPinCode As String) As Boolean
        If (szPinCode IsNot Nothing) Then
            If (szPinCode.Length > 0) Then
                ' Splitting the property value rather than the field means a Nothing field arrives
                ' here as an empty string, which splits into one empty entry that the length test
                ' skips.
                Dim arrCheckPin() As String = PassCode.Split(",")
                For Each szPin In arrCheckPin
                    If szPin IsNot Nothing Then
                        If szPin.Length > 0 Then
                            If szPinCode.ToLower = szPin.ToLower Then
                                Return True
                            End If
                        End If
                    End If
                Next
                ' Reached only when no PIN entry matched, so a code listed in either list is
                ' accepted.
                Dim arrCheckPhrase() As String = PassPhrase.Split(",")
                For Each szPhrase In arrCheckPhrase
                    If szPhrase IsNot Nothing Then
                        If szPhrase.Length > 0 Then
                            If szPinCode.ToLower = szPhrase.ToLower Then
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Case-insensitive membership test against the comma-separated UserID list. Empty entries left
    ''' by doubled or trailing commas are skipped, and Nothing or empty input returns False.
    ''' </summary>
    Public Function HasUserID(ByVal szUserID As String) As Boolean
        If (szUserID IsNot Nothing) Then
            If (szUserID.Length > 0) Then
                Dim arrCheckUid() As String = UserID.Split(",")
                For Each szID In arrCheckUid
                    If szID IsNot Nothing Then
                        If szID.Length > 0 Then
                            If szUserID.ToLower = szID.ToLower Then
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the non-empty entries of UserID in their original order and case. When there are
    ''' none it returns Nothing rather than an empty list, so callers must test for Nothing before
    ''' iterating; for example "a,,b," gives a list of "a" and "b".
    ''' </summary>
    Public Function USERIDS() As ArrayList
        Dim arRet As ArrayList = Nothing
        Dim arrUids() As String = UserID.Split(",")
        For Each szUid In arrUids
            If szUid IsNot Nothing Then
                If szUid.Length > 0 Then
                    If (arRet Is Nothing) Then
                        arRet = New ArrayList
                    End If
                    arRet.Add(szUid)
                End If
            End If
        Next
        Return arRet
    End Function

    ''' <summary>
    ''' The getter never returns Nothing, which HasPinCode and HasPasscodeorPassphrase rely on when
    ''' they split it or read its Length.
    ''' </summary>
    Property PassCode() As String
        Get
            Return IIf(m_szPassCode Is Nothing, String.Empty, m_szPassCode)
        End Get
        Set(ByVal Value As String)
            m_szPassCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Same Nothing-to-empty mapping as the other string properties; DecodeString and InitFromTrans
    ''' assign through this setter rather than to the field.
    ''' </summary>
    Property WebOrderName() As String
        Get
            Return IIf(m_szWebOrderName Is Nothing, "", m_szWebOrderName)
        End Get
        Set(ByVal Value As String)
            m_szWebOrderName = Value
        End Set
    End Property
    Property PassPhrase() As String
        Get
            Return IIf(m_szPassPhrase Is Nothing, String.Empty, m_szPassPhrase)
        End Get
        Set(ByVal Value As String)
            m_szPassPhrase = Value
        End Set
    End Property
    ''' <summary>
    ''' Looks only at the raw length, so a list holding just "," counts as having a passcode even
    ''' though HasPinCode can never match it.
    ''' </summary>
    ReadOnly Property HasPasscodeorPassphrase() As Boolean
        Get
            If PassCode.Length > 0 Then
                Return True
            ElseIf PassPhrase.Length > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ReadOnly Property TrackSpendLimit() As Decimal
        Get
            Return m_dTrackSpendLimit
        End Get
    End Property

    ReadOnly Property TotalToPayWithoutPrePay() As Decimal
        Get
            Return m_dTotalToPayWithoutPrePay
        End Get
    End Property

    ''' <summary>
    ''' The value is a comma-separated list; HasUserID and USERIDS split this getter's result.
    ''' </summary>
    Property UserID() As String 'A30305 Pepper
        Get
            Return IIf(m_szUserID Is Nothing, String.Empty, m_szUserID)
        End Get
        Set(ByVal Value As String)
            m_szUserID = Value

        End Set
    End Property

    Property OrderID() As String 'A30305 Pepper
        Get
            Return IIf(m_szOrderID Is Nothing, String.Empty, m_szOrderID)
        End Get
        Set(ByVal Value As String)
            m_szOrderID = Value
        End Set
    End Property
    Property Photo() As String 'A30305 Pepper
        Get
            Return IIf(m_szPhoto Is Nothing, String.Empty, m_szPhoto)
        End Get
        Set(ByVal Value As String)
            m_szPhoto = Value
        End Set
    End Property

    Property ResCheckID() As String
        Get
            Return IIf(m_szResCheckID Is Nothing, String.Empty, m_szResCheckID)
        End Get
        Set(ByVal Value As String)
            m_szResCheckID = Value
        End Set
    End Property

    Property ResStatus() As cTransaction.eNumResStatus
        Get
            Return m_eResStatus
        End Get
        Set(ByVal Value As cTransaction.eNumResStatus)
            m_eResStatus = Value
        End Set
    End Property

    Property ResType() As cTransaction.eNumResType
        Get
            Return m_eResType
        End Get
        Set(ByVal Value As cTransaction.eNumResType)
            m_eResType = Value
        End Set
    End Property

    Property ResBookingRef() As String
        Get
            Return IIf(m_szResBookingRef Is Nothing, String.Empty, m_szResBookingRef)
        End Get
        Set(ByVal Value As String)
            m_szResBookingRef = Value
        End Set
    End Property

    Property CheckInName() As String
        Get
            Return IIf(m_szCheckInName Is Nothing, String.Empty, m_szCheckInName)
        End Get
        Set(ByVal Value As String)
            m_szCheckInName = Value
        End Set
    End Property
    ''' <summary>
    ''' Works only for records with a database ID. It deletes the row through cTrackingMaster first
    ''' and returns False if that fails or the ID is zero. If a .Bin file exists for the track, the
    ''' file is loaded, a track-complete message is sent for it with the given ECR, and the result
    ''' then depends on the file being deleted. When no file exists, the row deletion alone returns
    ''' True.
    ''' </summary>
    Public Function DeleteTrack(ByVal szAppPath As String, ByVal objThisEcr As cECRRec) As Boolean
        ' for dynamic versions, sort masters from the database, masters from disk, tracks on disk by TrackMaster.Txt (stored as start/end pairs
        Dim objTrackMaster As New cTrackingMaster
        If (m_lID > 0) Then 'new db system
            If objTrackMaster.DeleteTrack(m_lID) Then ' all tracks will come from db
                Dim szTrackPath As String = GetTrackPath(szAppPath)
                If szTrackPath.Length > 0 Then
                    ' The transaction is read before the file is deleted because the completion
                    ' message is built from it. If Deserialize returns Nothing, the message is
                    ' skipped but the file is still deleted.
                    Dim ObjTransTmp As cTransaction = cTransaction.Deserialize(szTrackPath, False, "")
                    If Not ObjTransTmp Is Nothing Then
                        cTrackingMaster.SendTrackCompleteMessage(szAppPath, ObjTransTmp, objThisEcr, 0)
                    End If
                    If cUtilities.DeleteFile(szTrackPath) Then
                        Return True
                    End If
                Else
                    ' GetTrackPath returns an empty string when no file exists, which counts as
                    ' nothing left to remove.
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same value as FileName: both return m_szFileName with Nothing mapped to an empty string.
    ''' </summary>
    ReadOnly Property GUID() As String
        Get
            Return IIf(m_szFileName Is Nothing, String.Empty, m_szFileName)
        End Get
    End Property

    ''' <summary>
    ''' Copies each column of the current cTrackingMaster row into the matching field by column
    ''' name. The pass code, pass phrase, check-in, reservation, user, order, photo, spend limit and
    ''' web order fields are not read here, so they keep whatever they held before, as do m_iFromEcr
    ''' and m_bSentFromMaster.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal objrec As cTrackingMaster)
        'start with database
        m_lID = objrec.LongValue("ID")
        m_Type = CType(objrec.LongValue("TrackType"), cTransaction.eTrackType)
        m_Offset = objrec.LongValue("Offset")
        m_szFileName = objrec.StringValue("TrackFileName")
        ' OnEcr and LastEcrStored are read through LongValue into Integer fields, so a stored
        ' value beyond the Integer range raises an overflow during the implicit narrowing.
        m_iOnEcr = objrec.LongValue("OnEcr")
        m_dtTimeOpened = objrec.DateValue("TimeCreated")
        m_dtTimeLastStored = objrec.DateValue("TimeLastStored")
        m_dtTimeBillPrinted = objrec.DateValue("TimeBillPrinted")
        m_dSubTotal = objrec.DoubleValue("SubTotal")
        m_lCovers = objrec.LongValue("Covers")
        m_lBillNo = objrec.LongValue("BillNo")
        m_lLocation = objrec.LongValue("Location")
        m_bSaleSuspend = objrec.BoolValue("SaleSuspend")
        m_bTraining = objrec.BoolValue("Training")
        m_lClerkLastUsed = objrec.LongValue("ClerkLastUsed")
        m_lPLUCount = objrec.LongValue("ItemCount")
        m_szTrackDesc = objrec.StringValue("TrackDesc")
        m_szSeatsAssigned = objrec.StringValue("SeatsAssigned")
        m_bLocal = objrec.BoolValue("LocalTrack")
        m_bIsBackup = objrec.BoolValue("IsBackup")
        m_lClerkForNextPickup = objrec.LongValue("ClerkForNextPickup")
        m_lLockedToClerk = objrec.LongValue("LockedToClerk")
        m_iEFTLockedByECR = objrec.IntValue("EFTLockedByEcr")
        m_bEngineer = objrec.BoolValue("Engineer")
        m_iCourseStatus = objrec.IntValue("CourseStatus")
        m_lTotalJournalItems = objrec.LongValue("TotalJournalItems")
        m_iLastEcrStored = objrec.LongValue("LastEcrStored")
        m_bFailedToStore = objrec.BoolValue("FailedToStore")
        m_lFirstClerkSoldItem = objrec.LongValue("FirstClerkSoldItem")
        m_dtOrderPrintDateTime = objrec.DateValue("OrderPrintTime")
        m_iOrderKPStatus = objrec.IntValue("OrderKPStatus")
        m_dMediaTotal = objrec.DecimalValue("MediaTotal")
    End Sub


    ''' <summary>
    ''' Parses FileName as a Guid and packs the first eight bytes of its byte array into an Int64
    ''' with BitConverter, giving a 64-bit number derived from the track GUID. An empty or malformed
    ''' file name makes the Guid constructor throw; the exception is caught and the result is 0. Two
    ''' GUIDs that share those eight bytes give the same number.
    ''' </summary>
    ReadOnly Property LongGUID() As Long
        Get

            Dim lRet As Long = 0
            Try
                lRet = BitConverter.ToInt64(New Guid(FileName).ToByteArray(), 0)
            Catch ex As Exception

            End Try

            Return lRet
        End Get
    End Property

    ''' <summary>
    ''' Public access to the private count; ValidOpenTrack reads the field directly.
    ''' </summary>
    Property PLUCount() As Long
        Get
            Return m_lPLUCount
        End Get
        Set(ByVal Value As Long)
            m_lPLUCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the compact layout written by TrackInfoReply, splitting on ChrW(31) and assigning by
    ''' position. Unlike DecodeString, this layout has no full date strings and no sending ECR. From
    ''' the subtotal onward, positions are therefore three lower than in ReplyString, and from the
    ''' engineer flag onward they are four lower. If a message has fewer positions, the later fields
    ''' keep their previous values.
    ''' </summary>
    Public Sub DecodeTrackInfoReply(ByVal szData As String)
        Dim arr As String() = Split(szData, ChrW(31))
        Dim lCtr As Integer = 0

        ' Date and time parts are collected into locals first because each DateTime can only be
        ' built once all six of its parts have been read.
        Dim iHour As Integer
        Dim iMinute As Integer
        Dim iSecond As Integer
        Dim iDay As Integer
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim iSDay As Integer
        Dim iSMonth As Integer
        Dim iSYear As Integer
        Dim iShours As Integer
        Dim iSminute As Integer
        Dim iSSecond As Integer
        Dim iBDay As Integer
        Dim iBMonth As Integer
        Dim iBYear As Integer
        Dim iBhours As Integer
        Dim iBminute As Integer
        Dim iBSecond As Integer
        Dim iODay As Integer
        Dim iOMonth As Integer
        Dim iOYear As Integer
        Dim iOhours As Integer
        Dim iOminute As Integer
        Dim iOSecond As Integer

        If arr IsNot Nothing Then
            For Each szItm In arr
                If szItm Is Nothing Then
                    szItm = String.Empty
                End If
                Select Case lCtr
                    Case 0
                        m_Type = CType(cUtilities.StringToInt(szItm), cTransaction.eTrackType)
                    Case 1
                        m_Offset = cUtilities.StringToLong(szItm)
                    Case 2
                        m_szFileName = cUtilities.StringtoString(szItm)
                    Case 3
                        m_iOnEcr = cUtilities.StringToInt(szItm)
                    Case 4
                        m_dSubTotal = cUtilities.StringToDouble(szItm)
                    Case 5
                        m_lCovers = cUtilities.StringToLong(szItm)
                    Case 6
                        m_lBillNo = cUtilities.StringToLong(szItm)
                    Case 7
                        m_lLocation = cUtilities.StringToLong(szItm)
                    Case 8
                        m_bSaleSuspend = cUtilities.StringToBool(szItm)
                    Case 9
                        m_bTraining = cUtilities.StringToBool(szItm)
                    Case 10
                        m_lClerkLastUsed = cUtilities.StringToLong(szItm)
                    Case 11
                        m_lPLUCount = cUtilities.StringToLong(szItm)
                    Case 12
                        m_szTrackDesc = cUtilities.StringtoString(szItm)
                    Case 13
                        m_szSeatsAssigned = cUtilities.StringtoString(szItm)
                    Case 14
                        m_lClerkForNextPickup = cUtilities.StringToLong(szItm)
                    Case 15
                        m_lLockedToClerk = cUtilities.StringToLong(szItm)
                    Case 16
                        m_iEFTLockedByECR = cUtilities.StringToInt(szItm)
                    ' Positions 17 to 34 are day, month, year, hour, minute and second for the
                    ' time opened, then the time last stored, then the time the bill was printed.
                    Case 17 'A30171
                        iDay = cUtilities.StringToInt(szItm)
                    Case 18 'A30171
                        iMonth = cUtilities.StringToInt(szItm)
                    Case 19 'A30171
                        iYear = cUtilities.StringToInt(szItm)
                    Case 20 'A30171
                        iHour = cUtilities.StringToInt(szItm)
                    Case 21 'A30171
                        iMinute = cUtilities.StringToInt(szItm)
                    Case 22 'A30171
                        iSecond = cUtilities.StringToInt(szItm)
                    Case 23 'A30171
                        iSDay = cUtilities.StringToInt(szItm)
                    Case 24 'A30171
                        iSMonth = cUtilities.StringToInt(szItm)
                    Case 25 'A30171
                        iSYear = cUtilities.StringToInt(szItm)
                    Case 26 'A30171
                        iShours = cUtilities.StringToInt(szItm)
                    Case 27 'A30171
                        iSminute = cUtilities.StringToInt(szItm)
                    Case 28 'A30171
                        iSSecond = cUtilities.StringToInt(szItm)
                    Case 29 'A30171
                        iBDay = cUtilities.StringToInt(szItm)
                    Case 30 'A30171
                        iBMonth = cUtilities.StringToInt(szItm)
                    Case 31 'A30171
                        iBYear = cUtilities.StringToInt(szItm)
                    Case 32 'A30171
                        iBhours = cUtilities.StringToInt(szItm)
                    Case 33 'A30171
                        iBminute = cUtilities.StringToInt(szItm)
                    Case 34 'A30171
                        iBSecond = cUtilities.StringToInt(szItm)
                    Case 35
                        m_bLocal = cUtilities.StringToBool(szItm)
                    Case 36
                        m_bEngineer = cUtilities.StringToBool(szItm)
                    Case 37
                        m_iCourseStatus = cUtilities.StringToInt(szItm)
                    Case 38
                        m_lTotalJournalItems = cUtilities.StringToLong(szItm)
                    Case 39
                        m_iLastEcrStored = cUtilities.StringToInt(szItm)
                    Case 40
                        m_lFirstClerkSoldItem = cUtilities.StringToLong(szItm)
                    ' Positions 41 to 46 are the order print time in the same day-first order.
                    ' Position 47 is the KP status, and position 48 is written empty and ignored
                    ' here.
                    Case 41
                        iODay = cUtilities.StringToInt(szItm)
                    Case 42
                        iOMonth = cUtilities.StringToInt(szItm)
                    Case 43
                        iOYear = cUtilities.StringToInt(szItm)
                    Case 44
                        iOhours = cUtilities.StringToInt(szItm)
                    Case 45
                        iOminute = cUtilities.StringToInt(szItm)
                    Case 46
                        iOSecond = cUtilities.StringToInt(szItm)
                    Case 47
                        m_iOrderKPStatus = cUtilities.StringToInt(szItm)
                    ' This is the final value in TrackInfoReply, so the piece handed to
                    ' StringToDecimal is the one followed by the line feed the writer appends.
                    Case 49
                        m_dMediaTotal = cUtilities.StringToDecimal(szItm)
                End Select
                ' The counter advances for every piece, including ignored ones, so position
                ' numbers stay aligned with the writer's order.
                lCtr += 1
            Next
            ' A year of 0 means the parts were absent or parsed to zero, so the existing time is
            ' kept. Impossible values, such as month 13 or day 31 in a 30-day month, make the
            ' DateTime constructor throw; that exception is caught and also keeps the existing
            ' time.
            If iYear > 0 Then
                Try
                    m_dtTimeOpened = New System.DateTime(iYear, iMonth, iDay, iHour, iMinute, iSecond)
                Catch ex As Exception

                End Try
            End If
            ' Each of the four times is rebuilt independently, so one bad date does not stop the
            ' others from being set.
            If iOYear > 0 Then
                Try
                    m_dtOrderPrintDateTime = New System.DateTime(iOYear, iOMonth, iODay, iOhours, iOminute, iOSecond)
                Catch ex As Exception

                End Try
            End If
            If iSYear > 0 Then
                Try
                    m_dtTimeLastStored = New System.DateTime(iSYear, iSMonth, iSDay, iShours, iSminute, iSSecond)
                Catch ex As Exception

                End Try
            End If
            If iBYear > 0 Then
                Try
                    m_dtTimeBillPrinted = New System.DateTime(iBYear, iBMonth, iBDay, iBhours, iBminute, iBSecond)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the full layout read back by DecodeString: 67 positions separated by ChrW(31) and
    ''' ending with a line feed. Positions 4 to 6 hold each time rendered as text by concatenation,
    ''' and DecodeString skips them. The times are sent again as numeric parts at 20 to 37 and 45 to
    ''' 50. Position 39 is iThisEcr, position 52 is always empty, and the pass code, reservation,
    ''' user, spend and web order values follow the media total at 54 to 66.
    ''' </summary>
    Public Function ReplyString(ByVal iThisEcr As Integer) As String 'm_iOnEcr is not ecr
        ' Booleans concatenate as True or False, which DecodeString reads back with CBool. Enum
        ' fields concatenate as their integer values, which DecodeString reads with Val.
        Dim szReqData As String = String.Empty & m_Type & ChrW(31) & _
                             m_Offset & ChrW(31) & _
                             m_szFileName & ChrW(31) & _
                             m_iOnEcr & ChrW(31) & _
                             m_dtTimeOpened & ChrW(31) & _
                             m_dtTimeLastStored & ChrW(31) & _
                             m_dtTimeBillPrinted & ChrW(31) & _
                              m_dSubTotal & ChrW(31) & _
                              m_lCovers & ChrW(31) & _
                              m_lBillNo & ChrW(31) & _
                              m_lLocation & ChrW(31) & _
                              m_bSaleSuspend & ChrW(31) & _
                              m_bTraining & ChrW(31) & _
                              m_lClerkLastUsed & ChrW(31) & _
                              m_lPLUCount & ChrW(31) & _
                              m_szTrackDesc & ChrW(31) & _
                              m_szSeatsAssigned & ChrW(31) & _
                              m_lClerkForNextPickup & ChrW(31) & _
                               m_lLockedToClerk & ChrW(31) & _
                               m_iEFTLockedByECR & ChrW(31) & _
                              m_dtTimeOpened.Day & ChrW(31) & _
                              m_dtTimeOpened.Month & ChrW(31) & _
                              m_dtTimeOpened.Year & ChrW(31) & _
                              m_dtTimeOpened.Hour & ChrW(31) & _
                              m_dtTimeOpened.Minute & ChrW(31) & _
                              m_dtTimeOpened.Second & ChrW(31) & _
                              m_dtTimeLastStored.Day & ChrW(31) & _
                              m_dtTimeLastStored.Month & ChrW(31) & _
                              m_dtTimeLastStored.Year & ChrW(31) & _
                              m_dtTimeLastStored.Hour & ChrW(31) & _
                              m_dtTimeLastStored.Minute & ChrW(31) & _
                               m_dtTimeLastStored.Second & ChrW(31) & _
                              m_dtTimeBillPrinted.Day & ChrW(31) & _
                              m_dtTimeBillPrinted.Month & ChrW(31) & _
                              m_dtTimeBillPrinted.Year & ChrW(31) & _
                              m_dtTimeBillPrinted.Hour & ChrW(31) & _
                              m_dtTimeBillPrinted.Minute & ChrW(31) & _
                               m_dtTimeBillPrinted.Second & ChrW(31) & _
                               m_bLocal & ChrW(31) & _
                               iThisEcr & ChrW(31) & _
                               m_bEngineer & ChrW(31) & _
                             m_iCourseStatus & ChrW(31) & _
                             m_lTotalJournalItems & ChrW(31) & _
                             m_iLastEcrStored & ChrW(31) & _
                             m_lFirstClerkSoldItem & ChrW(31) & _
                           m_dtOrderPrintDateTime.Day & ChrW(31) & _
                              m_dtOrderPrintDateTime.Month & ChrW(31) & _
                              m_dtOrderPrintDateTime.Year & ChrW(31) & _
                              m_dtOrderPrintDateTime.Hour & ChrW(31) & _
                              m_dtOrderPrintDateTime.Minute & ChrW(31) & _
                               m_dtOrderPrintDateTime.Second & ChrW(31) & _
                               m_iOrderKPStatus & ChrW(31) & _
                               ChrW(31) & _
                              m_dMediaTotal & ChrW(31) & _
                              PassCode & ChrW(31) & _
                              PassPhrase & ChrW(31) & _
                              CheckInName & ChrW(31) & _
                              ResCheckID & ChrW(31) & _
                              ResBookingRef & ChrW(31) & _
                              CInt(ResStatus) & ChrW(31) & _
                              CInt(ResType) & ChrW(31) & _
                              UserID & ChrW(31) & _
                              OrderID & ChrW(31) & _
                              Photo & ChrW(31) & _
                              TrackSpendLimit & ChrW(31) & _
                              TotalToPayWithoutPrePay & ChrW(31) & _
                              WebOrderName & _
                               vbLf


        Return szReqData

    End Function


    ''' <summary>
    ''' Shares positions 0 to 51 with ReplyString. It then writes bOpenTracksRealTime as a number
    ''' through cRecordset.BoolToInt at 52, an empty position at 53, the media total at 54, and the
    ''' day, month and year of dtFirstBusDate at 55 to 57. It ends with a separator instead of a
    ''' line feed and carries none of the pass code, reservation, user or web order values.
    ''' </summary>
    Public Function RenvaDexReplyString(ByVal iThisEcr As Integer, ByVal dtFirstBusDate As System.DateTime, ByVal bOpenTracksRealTime As Boolean) As String 'm_iOnEcr is not ecr
        Dim szReqData As String = String.Empty & m_Type & ChrW(31) & _
                               m_Offset & ChrW(31) & _
                               m_szFileName & ChrW(31) & _
                               m_iOnEcr & ChrW(31) & _
                               m_dtTimeOpened & ChrW(31) & _
                               m_dtTimeLastStored & ChrW(31) & _
                               m_dtTimeBillPrinted & ChrW(31) & _
                                m_dSubTotal & ChrW(31) & _
                                m_lCovers & ChrW(31) & _
                                m_lBillNo & ChrW(31) & _
                                m_lLocation & ChrW(31) & _
                                m_bSaleSuspend & ChrW(31) & _
                                m_bTraining & ChrW(31) & _
                                m_lClerkLastUsed & ChrW(31) & _
                                m_lPLUCount & ChrW(31) & _
                                m_szTrackDesc & ChrW(31) & _
                                m_szSeatsAssigned & ChrW(31) & _
                                m_lClerkForNextPickup & ChrW(31) & _
                              m_lLockedToClerk & ChrW(31) & _
                              m_iEFTLockedByECR & ChrW(31) & _
                                m_dtTimeOpened.Day & ChrW(31) & _
                                m_dtTimeOpened.Month & ChrW(31) & _
                                m_dtTimeOpened.Year & ChrW(31) & _
                                m_dtTimeOpened.Hour & ChrW(31) & _
                                m_dtTimeOpened.Minute & ChrW(31) & _
                                m_dtTimeOpened.Second & ChrW(31) & _
                                m_dtTimeLastStored.Day & ChrW(31) & _
                                m_dtTimeLastStored.Month & ChrW(31) & _
                                m_dtTimeLastStored.Year & ChrW(31) & _
                                m_dtTimeLastStored.Hour & ChrW(31) & _
                                m_dtTimeLastStored.Minute & ChrW(31) & _
                              m_dtTimeLastStored.Second & ChrW(31) & _
                                m_dtTimeBillPrinted.Day & ChrW(31) & _
                                m_dtTimeBillPrinted.Month & ChrW(31) & _
                                m_dtTimeBillPrinted.Year & ChrW(31) & _
                                m_dtTimeBillPrinted.Hour & ChrW(31) & _
                                m_dtTimeBillPrinted.Minute & ChrW(31) & _
                              m_dtTimeBillPrinted.Second & ChrW(31) & _
                              m_bLocal & ChrW(31) & _
                              iThisEcr & ChrW(31) & _
                                        m_bEngineer & ChrW(31) & _
                                       m_iCourseStatus & ChrW(31) & _
                                       m_lTotalJournalItems & ChrW(31) & _
                                       m_iLastEcrStored & ChrW(31) & _
                                      m_lFirstClerkSoldItem & ChrW(31) & _
                                  m_dtOrderPrintDateTime.Day & ChrW(31) & _
                              m_dtOrderPrintDateTime.Month & ChrW(31) & _
                              m_dtOrderPrintDateTime.Year & ChrW(31) & _
                              m_dtOrderPrintDateTime.Hour & ChrW(31) & _
                              m_dtOrderPrintDateTime.Minute & ChrW(31) & _
                               m_dtOrderPrintDateTime.Second & ChrW(31) & _
                               m_iOrderKPStatus & ChrW(31) & _
                              cRecordset.BoolToInt(bOpenTracksRealTime) & ChrW(31) & _
                              ChrW(31) & _
                                               m_dMediaTotal & ChrW(31) & _
                                               dtFirstBusDate.Day & ChrW(31) & _
                              dtFirstBusDate.Month & ChrW(31) & _
                              dtFirstBusDate.Year & ChrW(31)

        Return szReqData

    End Function

    ''' <summary>
    ''' Compact layout for DecodeTrackInfoReply. It has 50 positions from track type to media total
    ''' and ends with a line feed; there are no full date strings and no ECR argument, and position
    ''' 48 is always empty.
    ''' </summary>
    Public ReadOnly Property TrackInfoReply() As String
        Get
            Dim szReqData As String = String.Empty & m_Type & ChrW(31) & _
                              m_Offset & ChrW(31) & _
                              m_szFileName & ChrW(31) & _
                              m_iOnEcr & ChrW(31) & _
                              m_dSubTotal & ChrW(31) & _
                              m_lCovers & ChrW(31) & _
                              m_lBillNo & ChrW(31) & _
                              m_lLocation & ChrW(31) & _
                              m_bSaleSuspend & ChrW(31) & _
                              m_bTraining & ChrW(31) & _
                              m_lClerkLastUsed & ChrW(31) & _
                              m_lPLUCount & ChrW(31) & _
                              m_szTrackDesc & ChrW(31) & _
                               m_szSeatsAssigned & ChrW(31) & _
                             m_lClerkForNextPickup & ChrW(31) & _
                              m_lLockedToClerk & ChrW(31) & _
                              m_iEFTLockedByECR & ChrW(31) & _
                              m_dtTimeOpened.Day & ChrW(31) & _
                              m_dtTimeOpened.Month & ChrW(31) & _
                              m_dtTimeOpened.Year & ChrW(31) & _
                              m_dtTimeOpened.Hour & ChrW(31) & _
                              m_dtTimeOpened.Minute & ChrW(31) & _
                              m_dtTimeOpened.Second & ChrW(31) & _
                              m_dtTimeLastStored.Day & ChrW(31) & _
                              m_dtTimeLastStored.Month & ChrW(31) & _
                              m_dtTimeLastStored.Year & ChrW(31) & _
                              m_dtTimeLastStored.Hour & ChrW(31) & _
                              m_dtTimeLastStored.Minute & ChrW(31) & _
                              m_dtTimeLastStored.Second & ChrW(31) & _
                              m_dtTimeBillPrinted.Day & ChrW(31) & _
                              m_dtTimeBillPrinted.Month & ChrW(31) & _
                              m_dtTimeBillPrinted.Year & ChrW(31) & _
                              m_dtTimeBillPrinted.Hour & ChrW(31) & _
                              m_dtTimeBillPrinted.Minute & ChrW(31) & _
                               m_dtTimeBillPrinted.Second & ChrW(31) & _
                               m_bLocal & ChrW(31) & _
                                         m_bEngineer & ChrW(31) & _
                                        m_iCourseStatus & ChrW(31) & _
                                        m_lTotalJournalItems & ChrW(31) & _
                                        m_iLastEcrStored & ChrW(31) & _
                                       m_lFirstClerkSoldItem & ChrW(31) & _
                                   m_dtOrderPrintDateTime.Day & ChrW(31) & _
                              m_dtOrderPrintDateTime.Month & ChrW(31) & _
                              m_dtOrderPrintDateTime.Year & ChrW(31) & _
                              m_dtOrderPrintDateTime.Hour & ChrW(31) & _
                              m_dtOrderPrintDateTime.Minute & ChrW(31) & _
                               m_dtOrderPrintDateTime.Second & ChrW(31) & _
                               m_iOrderKPStatus & ChrW(31) & _
                               ChrW(31) & _
                               m_dMediaTotal & _
                               vbLf

            Return szReqData

        End Get
    End Property

    ''' <summary>
    ''' Default indexed property, so record(szAppPath) returns this folder. It adds a trailing
    ''' backslash when one is missing, then picks TrackMasterBackup when m_bIsBackup is set,
    ''' otherwise Tracks when m_bLocal is set, otherwise TrackMaster. For example, "C:\App" with
    ''' only m_bLocal set gives "C:\App\Tracks\". A Nothing szAppPath throws at EndsWith.
    ''' </summary>
    Default Public ReadOnly Property GetTrackFolder(ByVal szAppPath As String) As String
        Get
            Dim szDir As String = szAppPath
            If Not szDir.EndsWith("\") Then
                szDir += "\"
            End If
            If m_bIsBackup Then
                szDir += "TrackMasterBackup\"
            ElseIf m_bLocal Then
                szDir += "Tracks\"
            Else
                szDir += "TrackMaster\" ' seems to work for stockmaster too
            End If
            Return szDir
        End Get
    End Property

    ''' <summary>
    ''' Full path is the folder plus the file name plus ".Bin". It returns an empty string when that
    ''' file does not exist, so callers use the length to tell whether a track file is present.
    ''' </summary>
    ReadOnly Property GetTrackPath(ByVal szAppPath As String) As String
        Get
            Dim szrem As String = GetTrackFolder(szAppPath) & m_szFileName & ".Bin"
            If cUtilities.FileExists(szrem) Then
                Return szrem
            Else
                Return String.Empty
            End If

        End Get
    End Property


    ''' <summary>
    ''' Decided by type and offset alone, not by m_bEngineer: any clerk track at offset 999999999
    ''' counts, whatever that flag holds.
    ''' </summary>
    ReadOnly Property IsEngineerTrack() As Boolean
        Get
            If (m_Type = cTransaction.eTrackType.eClerk) AndAlso (m_Offset = 999999999) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type name followed by the offset; for example, a table at offset 12 gives "Table 12". Any
    ''' other type, including eNone, gives "Unknown" plus the offset.
    ''' </summary>
    ReadOnly Property TypeString() As String
        Get
            Select Case m_Type
                Case cTransaction.eTrackType.eClerk
                    Return "Clerk " & m_Offset
                Case cTransaction.eTrackType.eTab
                    Return "Tab " & m_Offset

                Case cTransaction.eTrackType.eTable
                    Return "Table " & m_Offset

                Case Else
                    Return "Unknown " & m_Offset
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same names as TypeString without the offset.
    ''' </summary>
    Public ReadOnly Property TrackTypeString() As String
        Get
            Select Case m_Type
                Case cTransaction.eTrackType.eClerk
                    Return "Clerk"
                Case cTransaction.eTrackType.eTab
                    Return "Tab"

                Case cTransaction.eTrackType.eTable
                    Return "Table"

                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

    ReadOnly Property FileName() As String
        Get
            Return IIf(m_szFileName Is Nothing, String.Empty, m_szFileName)
        End Get
    End Property

    ''' <summary>
    ''' Reverse of ReplyString: splits on ChrW(31) and assigns by position, ignoring positions 4 to
    ''' 6 and 52. Most numeric fields go through Val, which reads the leading number and gives 0 for
    ''' text, and are then narrowed with CLng or CInt; a value too big for the target throws, and
    ''' the catch stores 0. Booleans use CBool, so anything other than True, False or a numeric
    ''' string becomes False. In a shorter message, all later fields keep their previous values.
    ''' </summary>
    Public Sub DecodeString(ByVal szData As String)
        Dim arr As String() = Split(szData, ChrW(31))
        Dim szItm As String
        Dim lCtr As Integer = 0
        Dim iHour As Integer
        Dim iMinute As Integer
        Dim iSecond As Integer
        Dim iDay As Integer
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim iSDay As Integer
        Dim iSMonth As Integer
        Dim iSYear As Integer
        Dim iShours As Integer
        Dim iSminute As Integer
        Dim iSSecond As Integer
        Dim iBDay As Integer
        Dim iBMonth As Integer
        Dim iBYear As Integer
        Dim iBhours As Integer
        Dim iBminute As Integer
        Dim iBSecond As Integer
        Dim iODay As Integer
        Dim iOMonth As Integer
        Dim iOYear As Integer
        Dim iOhours As Integer
        Dim iOminute As Integer
        Dim iOSecond As Integer

        If arr IsNot Nothing Then
            For Each szItm In arr
                If szItm Is Nothing Then
                    szItm = String.Empty
                End If
                Select Case lCtr
                    Case 0
                        Try
                            m_Type = CType(Val(szItm), cTransaction.eTrackType)
                        Catch ex As Exception
                            m_Type = cTransaction.eTrackType.eNone
                        End Try
                    Case 1
                        Try
                            m_Offset = CLng(Val(szItm))
                        Catch ex As Exception
                            m_Offset = 0
                        End Try
                    Case 2
                        Try
                            m_szFileName = szItm
                        Catch ex As Exception
                            m_szFileName = String.Empty
                        End Try
                    Case 3 ' not yet known
                        Try
                            m_iOnEcr = CInt(Val(szItm))
                        Catch ex As Exception
                            m_iOnEcr = 0
                        End Try
                    Case 7
                        Try
                            m_dSubTotal = CDbl(Val(szItm))
                        Catch ex As Exception
                            m_dSubTotal = 0
                        End Try
                    Case 8
                        Try
                            m_lCovers = CLng(Val(szItm))
                        Catch ex As Exception
                            m_lCovers = 0
                        End Try
                    Case 9
                        Try
                            m_lBillNo = CLng(Val(szItm))
                        Catch ex As Exception
                            m_lBillNo = 0
                        End Try
                    Case 10
                        Try
                            m_lLocation = CLng(Val(szItm))
                        Catch ex As Exception
                            m_lLocation = 0
                        End Try
                    Case 11
                        Try
                            m_bSaleSuspend = CBool(szItm)
                        Catch ex As Exception
                            m_bSaleSuspend = False
                        End Try
                    Case 12
                        Try
                            m_bTraining = CBool(szItm)
                        Catch ex As Exception
                            m_bTraining = False
                        End Try
                    Case 13
                        Try
                            m_lClerkLastUsed = CLng(Val(szItm))
                        Catch ex As Exception
                            m_lClerkLastUsed = 0
                        End Try
                    Case 14
                        Try
                            m_lPLUCount = CLng(Val(szItm))
                        Catch ex As Exception
                            m_lPLUCount = 0
                        End Try
                    Case 15
                        Try
                            m_szTrackDesc = szItm

                        Catch ex As Exception
                            m_szTrackDesc = String.Empty
                        End Try
                    Case 16
                        Try
                            m_szSeatsAssigned = szItm
                        Catch ex As Exception
                            m_szSeatsAssigned = String.Empty
                        End Try
                    Case 17
                        Try
                            m_lClerkForNextPickup = CLng(Val(szItm))
                        Catch ex As Exception
                            m_lClerkForNextPickup = 0
                        End Try
                    Case 18
                        Try
                            m_lLockedToClerk = CLng(Val(szItm))
                        Catch ex As Exception
                            m_lLockedToClerk = 0
                        End Try
                    Case 19
                        Try
                            m_iEFTLockedByECR = CInt(Val(szItm))
                        Catch ex As Exception
                            m_iEFTLockedByECR = 0
                        End Try
                    Case 20
                        Try
                            iDay = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 21
                        Try
                            iMonth = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 22
                        Try
                            iYear = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 23
                        Try
                            iHour = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 24
                        Try
                            iMinute = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 25
                        Try
                            iSecond = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 26
                        Try
                            iSDay = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 27
                        Try
                            iSMonth = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 28
                        Try
                            iSYear = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 29
                        Try
                            iShours = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 30
                        Try
                            iSminute = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 31
                        Try
                            iSSecond = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 32
                        Try
                            iBDay = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 33
                        Try
                            iBMonth = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 34
                        Try
                            iBYear = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 35
                        Try
                            iBhours = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 36
                        Try
                            iBminute = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 37
                        Try
                            iBSecond = CInt(Val(szItm))
                        Catch ex As Exception

                        End Try
                    Case 38
                        Try
                            m_bLocal = CBool(szItm)
                        Catch ex As Exception
                            m_bLocal = False
                        End Try
                    Case 39
                        Try
                            ' Holds the sender's iThisEcr from ReplyString position 39, not the
                            ' ECR the track is on.
                            m_iFromEcr = CInt(Val(szItm))
                        Catch ex As Exception
                            m_iFromEcr = 0
                        End Try
                    Case 40
                        Try
                            m_bEngineer = CBool(szItm)
                        Catch ex As Exception
                            m_bEngineer = False
                        End Try
                    Case 41
                        Try
                            m_iCourseStatus = CInt(Val(szItm))
                        Catch ex As Exception
                            m_iCourseStatus = 0
                        End Try
                    ' Positions 42 to 44 and 51 use CLng or CInt on the raw text without Val, so
                    ' an empty or non-numeric piece throws and the field is set to 0, as it is
                    ' when the value is too large.
                    Case 42
                        Try
                            m_lTotalJournalItems = CLng(szItm)
                        Catch ex As Exception
                            m_lTotalJournalItems = 0
                        End Try
                    Case 43
                        Try
                            m_iLastEcrStored = CInt(CLng(szItm))
                        Catch ex As Exception
                            m_iLastEcrStored = 0
                        End Try
                    Case 44
                        Try
                            m_lFirstClerkSoldItem = CLng(szItm)
                        Catch ex As Exception
                            m_lFirstClerkSoldItem = 0
                        End Try
                    Case 45
                        Try
                            iODay = CInt(Val(szItm))
                        Catch ex As Exception
                            iODay = 0
                        End Try
                    Case 46
                        Try
                            iOMonth = CInt(Val(szItm))
                        Catch ex As Exception
                            iOMonth = 0
                        End Try
                    Case 47
                        Try
                            iOYear = CInt(Val(szItm))
                        Catch ex As Exception
                            iOYear = 0
                        End Try
                    Case 48
                        Try
                            iOhours = CInt(Val(szItm))
                        Catch ex As Exception
                            iOhours = 0
                        End Try
                    Case 49
                        Try
                            iOminute = CInt(Val(szItm))
                        Catch ex As Exception
                            iOminute = 0
                        End Try
                    Case 50
                        Try
                            iOSecond = CInt(Val(szItm))
                        Catch ex As Exception
                            iOSecond = 0
                        End Try
                    Case 51
                        Try
                            m_iOrderKPStatus = CInt(szItm)
                        Catch ex As Exception
                            m_iOrderKPStatus = 0
                        End Try
                    ' Media total is at 53 in this layout and at 49 in TrackInfoReply.
                    ' RenvaDexReplyString puts it at 54.
                    Case 53
                        ' From here on, the cUtilities converters are used without Try blocks, and
                        ' positions 54 to 66 exist only in the ReplyString layout.
                        m_dMediaTotal = cUtilities.StringToDecimal(szItm)
                    Case 54
                        m_szPassCode = cUtilities.StringtoString(szItm)
                    Case 55
                        m_szPassPhrase = cUtilities.StringtoString(szItm)
                    Case 56
                        m_szCheckInName = cUtilities.StringtoString(szItm)
                    Case 57
                        m_szResCheckID = cUtilities.StringtoString(szItm)
                    Case 58
                        m_szResBookingRef = cUtilities.StringtoString(szItm)
                    Case 59
                        m_eResStatus = CType(cUtilities.StringToInt(szItm), cTransaction.eNumResStatus)
                    Case 60
                        m_eResType = CType(cUtilities.StringToInt(szItm), cTransaction.eNumResType)
                    Case 61
                        m_szUserID = cUtilities.StringtoString(szItm)
                    Case 62
                        m_szOrderID = cUtilities.StringtoString(szItm)
                    Case 63
                        m_szPhoto = cUtilities.StringtoString(szItm)
                    Case 64
                        m_dTrackSpendLimit = cUtilities.StringToDecimal(szItm)
                    Case 65
                        m_dTotalToPayWithoutPrePay = cUtilities.StringToDecimal(szItm)
                    Case 66
                        ' Assigned through the property setter, which stores the value unchanged.
                        ' As the last position, this piece is the one followed by the writer's
                        ' line feed.
                        WebOrderName = cUtilities.StringtoString(szItm)

                End Select
                lCtr += 1
            Next
            ' Same rebuilding rule as DecodeTrackInfoReply: each time changes only when its year
            ' is above zero and its six parts form a valid DateTime.
            If iYear > 0 Then
                Try
                    m_dtTimeOpened = New System.DateTime(iYear, iMonth, iDay, iHour, iMinute, iSecond)
                Catch ex As Exception

                End Try
            End If
            If iOYear > 0 Then 'A30221
                Try
                    m_dtOrderPrintDateTime = New System.DateTime(iOYear, iOMonth, iODay, iOhours, iOminute, iOSecond)
                Catch ex As Exception

                End Try
            End If
            If iSYear > 0 Then
                Try
                    m_dtTimeLastStored = New System.DateTime(iSYear, iSMonth, iSDay, iShours, iSminute, iSSecond)
                Catch ex As Exception

                End Try
            End If
            If iBYear > 0 Then
                Try
                    m_dtTimeBillPrinted = New System.DateTime(iBYear, iBMonth, iBDay, iBhours, iBminute, iBSecond)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub


    ''' <summary>
    ''' Refreshes the summary from a live transaction. Totals, counts and tendered amounts are
    ''' computed by the transaction's methods at call time, m_szSeatsAssigned is cleared, and
    ''' m_bFailedToStore is reset to False. A Nothing transaction leaves every field unchanged. The
    ''' ByRef parameter is only read, never reassigned.
    ''' </summary>
    Public Sub InitFromTrans(ByRef objTrans As cTransaction, ByVal iLastEcrStored As Integer)
        If objTrans IsNot Nothing Then
            m_Type = objTrans.TrackType
            m_Offset = objTrans.Offset
            m_szFileName = objTrans.TransactionGUID
            m_iOnEcr = 0 'A30377  Mainly just for tab log
            m_dtTimeOpened = objTrans.TimeCreated
            m_dtTimeLastStored = objTrans.LastStoredTime
            m_dtTimeBillPrinted = objTrans.BillPrintTime
            ' The subtotal is a snapshot of TotalToPay at this moment and does not follow later
            ' changes to the transaction.
            m_dSubTotal = objTrans.TotalToPay()
            m_lCovers = objTrans.Covers(True)
            m_lBillNo = objTrans.BillNo
            m_lLocation = objTrans.Location
            m_bSaleSuspend = objTrans.SuspendedSale
            m_bTraining = objTrans.TrainingTrack
            m_lClerkLastUsed = objTrans.LastStoredClerk
            m_lPLUCount = objTrans.PluCount(True, False)
            m_szTrackDesc = objTrans.TrackName
            m_szSeatsAssigned = String.Empty
            m_bLocal = objTrans.LocalMode
            m_lClerkForNextPickup = objTrans.ClerkForNextPickup
            m_lLockedToClerk = objTrans.LockedToClerk
            m_iEFTLockedByECR = objTrans.EFTLockECR
            m_bEngineer = objTrans.EngineerTrack
            ' When the transaction has no course status record, the course status is 0.
            Dim objCourseStatusRec As cPrintGroupRec = objTrans.CourseStatusRec
            If objCourseStatusRec IsNot Nothing Then
                m_iCourseStatus = objCourseStatusRec.m_lPrintGroupNo
            Else
                m_iCourseStatus = 0
            End If
            m_lTotalJournalItems = objTrans.TotalItemsCount(True, False)
            If iLastEcrStored > 0 Then
                m_iLastEcrStored = iLastEcrStored
            End If
            m_bFailedToStore = False
            m_lFirstClerkSoldItem = objTrans.FirstClerkSoldItem
            m_dtOrderPrintDateTime = objTrans.PrintOrderToKPDateTime 'A30221
            m_iOrderKPStatus = objTrans.OrderKPStatus
            m_dMediaTotal = objTrans.TotalTendered(True, False) 'JIRA 280 Stop LoadStop: Send Back Totals To Stock Master Section 9.16 v2.442
            'A30305 PEPPER
            Dim objPepperDetails As cTransaction.cPepperDetails = objTrans.GetPepperDetails()
            ' One GetPepperDetails call supplies the pass codes, pass phrases, check-in names,
            ' user IDs, order ID and photo; the reservation values come straight from the
            ' transaction.
            m_szPassCode = objPepperDetails.m_szPassCodes
            m_szPassPhrase = objPepperDetails.m_szPassPhrases
            m_szCheckInName = objPepperDetails.m_szUserNames
            m_szResCheckID = objTrans.ResCheckID
            m_szResBookingRef = objTrans.ResBookingRef
            m_eResStatus = objTrans.ResStatus
            m_eResType = objTrans.ResType
            m_szUserID = objPepperDetails.m_szUserIDs
            m_szOrderID = objPepperDetails.m_szOrderID
            m_szPhoto = objPepperDetails.m_szPhoto
            ' The spend limit is the TotalValue of the transaction's maximum spend line, or 0 when
            ' it has none.
            Dim objTrackSpendLimitCign As cTransItem = objTrans.MaxTrackSpendLine
            If objTrackSpendLimitCign Is Nothing Then
                m_dTrackSpendLimit = 0
            Else
                m_dTrackSpendLimit = objTrackSpendLimitCign.TotalValue
            End If
            Dim iPayTest = objTrans.TotalToPayWithoutPrePay
            m_dTotalToPayWithoutPrePay = iPayTest

            ' Set through the property; ReplyString sends it as the last position before the line
            ' feed.
            WebOrderName = objTrans.WebOrderName
        End If
    End Sub

    ''' <summary>
    ''' True when the track has any money or items (a nonzero subtotal, PLU count or journal item
    ''' count). It is also True when any of the reservation check ID, pass code, check-in name, pass
    ''' phrase, user ID or order ID is non-empty; the photo, web order name and media total are not
    ''' checked. A clerk track at offset 999999999 is always False, even with sales on it. For
    ''' example, subtotal 0, no items and PassCode "1234" give True.
    ''' </summary>
    ReadOnly Property ValidOpenTrack() As Boolean
        Get
            Dim bTest = False
            If (m_dSubTotal <> 0) Or (m_lPLUCount <> 0) Then
                bTest = True
            ElseIf (m_lTotalJournalItems <> 0) Then
                bTest = True
            End If
            'JIRA 162 6.27
            If Not (m_szResCheckID Is Nothing OrElse m_szResCheckID.Length = 0) Then
                bTest = True
            End If
            If Not (m_szPassCode Is Nothing OrElse m_szPassCode.Length = 0) Then
                bTest = True
            End If
            If Not (m_szCheckInName Is Nothing OrElse m_szCheckInName.Length = 0) Then
                bTest = True
            End If
            If Not (m_szPassPhrase Is Nothing OrElse m_szPassPhrase.Length = 0) Then
                bTest = True
            End If
            If Not (m_szUserID Is Nothing OrElse m_szUserID.Length = 0) Then
                bTest = True
            End If
            If Not (m_szOrderID Is Nothing OrElse m_szOrderID.Length = 0) Then
                bTest = True
            End If
            If (bTest AndAlso (m_Type = cTransaction.eTrackType.eClerk) AndAlso (m_Offset = 999999999)) Then
                bTest = False
            End If
            Return bTest
        End Get
    End Property
    ''' <summary>
    ''' Sets every field to zero, empty, False or None, with the four times at the same fixed early
    ''' date. Because strings start empty rather than Nothing, the Nothing checks in the getters
    ''' only matter after a source assigns Nothing. Fields not listed here, such as m_lID and
    ''' m_iFromEcr, keep their type defaults.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_Offset = 0
        m_Type = cTransaction.eTrackType.eNone
        m_szFileName = String.Empty
        m_iOnEcr = 0
        m_dSubTotal = 0
        m_bSentFromMaster = False
        m_lCovers = 0
        m_lBillNo = 0
        m_lLocation = 0
        m_bSaleSuspend = False
        m_bTraining = False
        m_ObjTransaction = Nothing
        m_lClerkLastUsed = 0
        m_lPLUCount = 0
        m_szTrackDesc = String.Empty
        m_szSeatsAssigned = String.Empty
        m_lClerkForNextPickup = 0
        m_bLocal = False
        m_lLockedToClerk = 0
        m_iEFTLockedByECR = 0
        m_dtTimeBillPrinted = New System.DateTime(1900, 1, 1, 0, 0, 0)
        m_dtTimeLastStored = New System.DateTime(1900, 1, 1, 0, 0, 0)
        m_dtTimeOpened = New System.DateTime(1900, 1, 1, 0, 0, 0)
        m_dtOrderPrintDateTime = New System.DateTime(1900, 1, 1, 0, 0, 0)
        m_iOrderKPStatus = 0
        m_dMediaTotal = 0
        m_szPassCode = String.Empty
        m_szPassPhrase = String.Empty
        m_szUserID = String.Empty
        m_szOrderID = String.Empty
        m_szPhoto = String.Empty
        m_dTrackSpendLimit = 0
        m_dTotalToPayWithoutPrePay = 0
        m_szCheckInName = String.Empty
        m_bEngineer = False
        m_bFailedToStore = False
        m_szResCheckID = String.Empty
        m_szResBookingRef = String.Empty
        m_eResStatus = cTransaction.eNumResStatus.eNoStatus
        m_eResType = cTransaction.eNumResType.eNone
        m_szWebOrderName = ""

    End Sub

End Class
