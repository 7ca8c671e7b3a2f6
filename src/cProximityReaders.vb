''' <summary>
''' Puts several kinds of proximity card reader behind one object. OpenReader picks a reader wrapper
''' from the record's comms mode, creates the wrapper on first use and connects it. CloseReader
''' shuts down only the wrapper that matches the current mode. Each wrapper's card-data event drops
''' error or empty reads and passes the card text on as a single OnCardRead event. The mode and the
''' last connection result are held in fields shared by OpenReader, CloseReader and Flush, so Flush
''' and CloseReader act on whatever reader OpenReader last selected.
''' </summary>
Public Class cProximityReaders

#Region "Class data"

    ''' <summary>
    ''' Outcome of a connect attempt. When m_bError is True, OpenReader closes the reader but still
    ''' hands this object back, so the caller can read m_szError.
    ''' </summary>
    Public Class cConnectResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_szFirmWareVer As String
        Public m_szDLLVersion As String
    End Class

    ''' <summary>
    ''' Card data that a reader wrapper passes in its onCardData event. Every string getter returns
    ''' an empty string rather than Nothing, so callers can test Length without a null check.
    ''' </summary>
    Public Class cGetCardDataResult
        Public m_bError As Boolean
        Public m_szError As String

        Private m_szSerialNo As String
        Private m_szTagType As String
        Public m_arrBytes() As Byte

        Private m_szTrack1Data As String
        Private m_szTrack2Data As String
        Private m_szTrack3Data As String
        Private m_szTrack4Data As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' After this call, AllTrackData returns an empty string, the same as on a new object,
        ''' because the getters already map Nothing to empty.
        ''' </summary>
        Public Sub resetTrackData()
            m_szTrack1Data = String.Empty
            m_szTrack2Data = String.Empty
            m_szTrack3Data = String.Empty
            m_szTrack4Data = String.Empty
        End Sub

        ''' <summary>
        ''' Maps an unset tag type to an empty string.
        ''' </summary>
        Public Property TagType() As String
            Get
                If m_szTagType Is Nothing Then
                    TagType = String.Empty
                Else
                    TagType = m_szTagType
                End If
            End Get
            Set(ByVal Value As String)
                m_szTagType = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps an unset serial number to an empty string.
        ''' </summary>
        Public Property SerialNo() As String
            Get
                If m_szSerialNo Is Nothing Then
                    SerialNo = String.Empty
                Else
                    SerialNo = m_szSerialNo
                End If
            End Get
            Set(ByVal Value As String)
                m_szSerialNo = Value
            End Set
        End Property

        ''' <summary>
        ''' Joins tracks 1 to 4 through the default property, so unset tracks add nothing. For
        ''' example, track 1 "AB" and track 3 "12" with the others unset gives "AB12". The event
        ''' handlers raise OnCardRead only when this result is non-empty.
        ''' </summary>
        Public ReadOnly Property AllTrackData() As String
            Get
                Return Me(1) & Me(2) & Me(3) & Me(4)
            End Get
        End Property

        ''' <summary>
        ''' Default indexed property, so cardData(2) reads track 2. A read outside 1 to 4 returns an
        ''' empty string, and a write outside that range is silently ignored.
        ''' </summary>
        Default Public Property TrackData(ByVal iTrack As Integer) As String
            Get

                Select Case iTrack
                    Case 1
                        If m_szTrack1Data Is Nothing Then
                            TrackData = String.Empty
                        Else
                            TrackData = m_szTrack1Data
                        End If
                    Case 2
                        If m_szTrack2Data Is Nothing Then
                            TrackData = String.Empty
                        Else
                            TrackData = m_szTrack2Data
                        End If
                    Case 3
                        If m_szTrack3Data Is Nothing Then
                            TrackData = String.Empty
                        Else
                            TrackData = m_szTrack3Data
                        End If
                    Case 4
                        If m_szTrack4Data Is Nothing Then
                            TrackData = String.Empty
                        Else
                            TrackData = m_szTrack4Data
                        End If
                    Case Else
                        TrackData = String.Empty
                End Select
            End Get
            Set(ByVal Value As String)

                Select Case iTrack
                    Case 1
                        m_szTrack1Data = Value
                    Case 2
                        m_szTrack2Data = Value
                    Case 3
                        m_szTrack3Data = Value
                    Case 4
                        m_szTrack4Data = Value
                End Select
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Raised with the wrapper as sender, not this object. szData is never empty.
    ''' </summary>
    Public Event OnCardRead(ByVal sender As Object, ByVal szData As String)

    ''' <summary>
    ''' Decides which wrapper CloseReader and Flush act on. It keeps the enum's default value until
    ''' OpenReader assigns it.
    ''' </summary>
    Dim m_eReaderType As cExternalDevicesRec.eCommsMode
    ''' <summary>
    ''' Last connect result. CloseReader never clears it, so an OpenReader call that only closes
    ''' returns the previous result.
    ''' </summary>
    Dim m_objConnection As cProximityReaders.cConnectResult

#End Region

#Region "Shared"

    ''' <summary>
    ''' WithEvents fields, so setting one to Nothing also unhooks its onCardData handler. Each one
    ''' is created only by OpenReader for its own mode.
    ''' </summary>
    Private WithEvents m_objAPDUReader As EposDatabase.SimpleApduSender.SCardWrapper = Nothing
    Private WithEvents m_objACR120UReader As cACR120UReader = Nothing
    Private WithEvents m_objPhidgetsReader As cPhidgetsReader = Nothing
    Private WithEvents m_objSerialProximityReader As cSerialProximityReader = Nothing

    ''' <summary>
    ''' Closes the wrapper for the current mode and drops it, so the next OpenReader builds a new
    ''' one. Wrappers for other modes are left untouched.
    ''' </summary>
    Public Sub CloseReader()

        Select Case m_eReaderType
            Case cExternalDevicesRec.eCommsMode.eACR120ContactlessReader
                If m_objACR120UReader IsNot Nothing Then
                    m_objACR120UReader.CloseReader()
                    m_objACR120UReader = Nothing
                End If
            Case cExternalDevicesRec.eCommsMode.ePhidgetsReader
                If m_objPhidgetsReader IsNot Nothing Then
                    m_objPhidgetsReader.CloseReader()
                    m_objPhidgetsReader = Nothing
                End If
            Case cExternalDevicesRec.eCommsMode.ePCSC_APDU_Reader
                If m_objAPDUReader IsNot Nothing Then
                    m_objAPDUReader.Close()
                    m_objAPDUReader = Nothing
                End If
            Case cExternalDevicesRec.eCommsMode.eSerial
                If m_objSerialProximityReader IsNot Nothing Then
                    m_objSerialProximityReader.CloseReader()
                    m_objSerialProximityReader = Nothing
                End If
            ' This mode has no wrapper here, so there is nothing to close.
            Case cExternalDevicesRec.eCommsMode.eA8ProximityReader

            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Returns Nothing only if no connect has ever run. A Nothing record closes the current reader
    ''' and returns the stored result.
    ''' </summary>
    Public Function OpenReader(ByVal szAppPath As String, ByVal objExternalDeviceRec As cExternalDevicesRec) As cProximityReaders.cConnectResult

        If objExternalDeviceRec Is Nothing Then
            CloseReader()
        Else
            ' The close must come before m_eReaderType is overwritten. Otherwise CloseReader would
            ' look for the new mode's wrapper and leave the old reader open.
            If m_eReaderType <> objExternalDeviceRec.m_eCommsMode Then
                CloseReader()
            End If
            m_eReaderType = objExternalDeviceRec.m_eCommsMode

            Select Case m_eReaderType
                Case cExternalDevicesRec.eCommsMode.eACR120ContactlessReader
                    ' When the mode is unchanged, the existing wrapper is reused and only
                    ' reconnected.
                    If m_objACR120UReader Is Nothing Then
                        m_objACR120UReader = New cACR120UReader(szAppPath, False)
                    End If
                    m_objConnection = m_objACR120UReader.ConnectToReader(objExternalDeviceRec)
                Case cExternalDevicesRec.eCommsMode.ePhidgetsReader
                    If m_objPhidgetsReader Is Nothing Then
                        m_objPhidgetsReader = New cPhidgetsReader(szAppPath, False)
                    End If
                    m_objConnection = m_objPhidgetsReader.ConnectToReader(objExternalDeviceRec)
                Case cExternalDevicesRec.eCommsMode.ePCSC_APDU_Reader
                    If m_objAPDUReader Is Nothing Then
                        m_objAPDUReader = New EposDatabase.SimpleApduSender.SCardWrapper(szAppPath)
                    End If
                    ' Unlike the other wrappers, the PC/SC wrapper takes the scope, share mode,
                    ' protocol and the record's key, block, position, length and sector settings
                    ' as separate arguments rather than the whole record.
                    m_objConnection = m_objAPDUReader.Connect(True, EposDatabase.SimpleApduSender.SCardScopes.System, SimpleApduSender.SCardShareModes.Shared, SimpleApduSender.SCardProtocol.Any, objExternalDeviceRec.m_bCardTagAsHex, objExternalDeviceRec.m_iUSBPort, objExternalDeviceRec.AuthenticationKey, objExternalDeviceRec.m_eKeyType1, objExternalDeviceRec.m_iKeyNumber1, objExternalDeviceRec.m_iReadBlockNumber1, objExternalDeviceRec.m_iReadStartPosition, objExternalDeviceRec.m_iReadLength, objExternalDeviceRec.m_iReadSector1)
                ' eNONE and any other unhandled mode (such as the A8 reader) only close the
                ' reader, leaving m_objConnection as it was.
                Case cExternalDevicesRec.eCommsMode.eNONE
                    CloseReader()
                Case cExternalDevicesRec.eCommsMode.eSerial
                    If m_objSerialProximityReader Is Nothing Then
                        m_objSerialProximityReader = New cSerialProximityReader(szAppPath, False)
                    End If
                    m_objConnection = m_objSerialProximityReader.ConnectToReader(objExternalDeviceRec)
                Case Else
                    CloseReader()
            End Select

            ' A failed connect throws the wrapper away so the next OpenReader starts fresh. The
            ' failure itself still reaches the caller through the return value.
            If m_objConnection IsNot Nothing Then
                If m_objConnection.m_bError Then
                    CloseReader()
                End If
            End If
        End If

        Return m_objConnection
    End Function

    ''' <summary>
    ''' Only the serial reader is flushed. For every other mode this call does nothing.
    ''' </summary>
    Public Sub Flush()
        Select Case m_eReaderType
            Case cExternalDevicesRec.eCommsMode.eACR120ContactlessReader
            Case cExternalDevicesRec.eCommsMode.ePhidgetsReader
            Case cExternalDevicesRec.eCommsMode.ePCSC_APDU_Reader
            Case cExternalDevicesRec.eCommsMode.eSerial
                If m_objSerialProximityReader IsNot Nothing Then
                    m_objSerialProximityReader.Flush()
                End If
            Case Else

        End Select
    End Sub

#End Region

#Region "m_objAPDUReader Events"

    ''' <summary>
    ''' The PC/SC wrapper reports an RFIDTag, so its TagString is forwarded rather than track data.
    ''' Errors and empty tags are dropped.
    ''' </summary>
    Private Sub m_objAPDUReader_onCardData(ByVal sender As Object, ByVal cardData As cACR120UReader.RFIDTag) Handles m_objAPDUReader.onCardData
        If cardData.IsError = False Then
            If cardData.TagString.Length > 0 Then
                Dim szTrackData As String = cardData.TagString
                RaiseEvent OnCardRead(sender, szTrackData)
            End If
        End If
    End Sub

#End Region

#Region "m_objACR120UReader Events"

    ''' <summary>
    ''' Forwards the joined track data from the ACR120 reader and drops error or empty reads.
    ''' </summary>
    Private Sub m_objACR120UReader_onCardData(ByVal sender As Object, ByVal cardData As cProximityReaders.cGetCardDataResult) Handles m_objACR120UReader.onCardData
        If cardData.m_bError = False Then
            If cardData.AllTrackData.Length > 0 Then
                Dim szTrackData As String = cardData.AllTrackData
                RaiseEvent OnCardRead(sender, szTrackData)
            End If
        End If
    End Sub

#End Region

#Region "m_objPhidgetsReader Events"

    ''' <summary>
    ''' Same filtering as the ACR120 handler, applied to the Phidgets reader.
    ''' </summary>
    Private Sub m_objPhidgetsReader_onCardData(ByVal sender As Object, ByVal cardData As cProximityReaders.cGetCardDataResult) Handles m_objPhidgetsReader.onCardData
        If cardData.m_bError = False Then
            If cardData.AllTrackData.Length > 0 Then
                Dim szTrackData As String = cardData.AllTrackData
                RaiseEvent OnCardRead(sender, szTrackData)
            End If
        End If
    End Sub

#End Region

#Region "m_objSerialProximityReader Events"

    ''' <summary>
    ''' Same filtering, applied to the serial reader.
    ''' </summary>
    Private Sub m_objSerialProximityReader_onCardData(ByVal sender As Object, ByVal cardData As cProximityReaders.cGetCardDataResult) Handles m_objSerialProximityReader.onCardData
        If cardData.m_bError = False Then
            If cardData.AllTrackData.Length > 0 Then
                Dim szTrackData As String = cardData.AllTrackData
                RaiseEvent OnCardRead(sender, szTrackData)
            End If
        End If
    End Sub

#End Region

End Class
