' Holds the settings for one external device: its device type, how it connects, the serial,
' TCP/IP, USB, cash drawer or OPOS port values, and the parameters for reading tags.
' InitFromDatabase fills a record from the current recordset row. UpdateDatabase writes it back to
' the row whose DeviceType matches, inserting that row if none exists. CopyFromRec and IsDifferent
' copy and compare the same set of fields. InitSerialPort applies the serial values to a
' cSerialPortEx, and PortKey builds a connection identifier from whichever fields matter for the
' current comms mode.
Imports CustomControl
Imports System.XML
Imports System.IO.Ports
Imports Newtonsoft.Json
Public Class cExternalDevicesRec

    ''' <summary>
    ''' UpdateDatabase uses this value to find the stored row. It looks up by DeviceType alone, so
    ''' each device type is saved as a single row.
    ''' </summary>
    Public m_eDeviceType As eDeviceType = eDeviceType.eNONE
    ''' <summary>
    ''' Decides which of the port fields below are meaningful. PortKey and InitSerialPort both
    ''' branch on it, and CopyFromRec sets it to eNONE when given Nothing.
    ''' </summary>
    Public m_eCommsMode As eCommsMode = eCommsMode.eNONE           'Comms port mode
    Public m_iComPort As Integer                           'if Com Port then Com Port Number
    Public m_iBaudRate As Integer                          'Baud Rate (if Com Port)
    Public m_eParity As eParity
    Public m_eStopBits As eStopBits
    Public m_eHandshake As eHandShake
    Public m_iDataBits As Integer
    ''' <summary>
    ''' Read it through IPAddress, which returns an empty string instead of Nothing. UpdateDatabase
    ''' and IsDifferent use the raw field.
    ''' </summary>
    Private m_szIPAddress As String                            'if TCP/IP then IP address
    Public m_iIPPort As Integer                            'if TCP/IP then IP port
    Public m_lLongData1 As Long                                     'called by layers to store long integer data (e.g. Timeins)
    Public m_lComboData1 As Long                                    'called by layers to store combination integerdata (e.g. ComPort:BaudRate)
    Public m_iUSBPort As Integer                           'USB Port Number
    Public m_iCDPort As Integer                            'Cash Drawer Port Number
    Public m_bDTREnable As Boolean
    Public m_bCardTagAsHex As Boolean
    Public m_bRTSEnable As Boolean
    ''' <summary>
    ''' Part of PortKey when the mode is eExecutableFile. The StringData1 property replaces Nothing
    ''' with an empty string.
    ''' </summary>
    Private m_szStringData1 As String = String.Empty                   'Stores USBKey ProgID for Comm32Ocx
    Private m_szOPOSPort As String = String.Empty                      'Port for OPOS device
    ''' <summary>
    ''' CopyFromRec does not copy it, IsDifferent does not compare it and UpdateDatabase does not
    ''' store it, so it exists only on the in-memory object.
    ''' </summary>
    Public m_bFound As Boolean                                  'TRUE=Device found
    ''' <summary>
    ''' The AuthenticationKey property trims this value on read. CopyFromRec, IsDifferent and
    ''' UpdateDatabase use the raw field, so surrounding spaces are kept when copying, comparing and
    ''' saving.
    ''' </summary>
    Private m_szAuthenticationKey As String                             'Security on devices (e.g. ACR120 end Proximity reader)
    Public m_eKeyType1 As eKeyType                                    'Key A / Key B for Mifare devices
    Public m_iKeyNumber1 As Integer
    Public m_iReadBlockNumber1 As Integer                               'Block number to read on tags
    Public m_iReadSector1 As Integer                               'Sector number to read on tags
    Public m_iReadStartPosition As Integer                               'Start posistion of data on tag to be ready
    Public m_iReadLength As Integer                               'Number of bytes to read on tags


    ''' <summary>
    ''' PortKey begins with the integer value, and the value is stored in the CommsMode column.
    ''' Renumbering members would change both the saved data and the generated keys.
    ''' </summary>
    Public Enum eCommsMode
        eNONE = 0
        eOneWireDriver = 1
        eSerial = 2
        eTCPIP = 3
        eKeyboard = 4
        eTextFile = 5
        eUSB = 6
        eReceiptPrinter = 7
        eOPOS = 8
        eCashDrawerPortDriver = 9
        eSharp_UPX500Driver = 10
        eSharp_UPV5500Driver = 11
        eDigitalPersonaDriverV1 = 12
        eHoneywellDriver = 13
        eDigitalPersonaDriverV2 = 14
        eACR120ContactlessReader = 15
        eVerifone = 16
        ePTCashDrawerDriver = 17
        eSharpDrawerXseries = 18
        eExecutableFile = 19
        eDatavanG615SDriver = 20
        eDigitalPersonaDriverV3 = 21
        eASRRockDriver = 22
        eZonali700Driver = 23
        eMicrosWS6 = 24
        ePhidgetsReader = 25
        ePCSC_APDU_Reader = 26     'Any Contactless reader that uses the PC/SC system. This is for tokens and access control
        eA8ProximityReader = 27
    End Enum

    ''' <summary>
    ''' The integer value goes into the Where clause of UpdateDatabase and into the eMicrosWS6
    ''' PortKey. The value 7 has no member.
    ''' </summary>
    Public Enum eDeviceType
        eNONE = 0
        eCCTV = 1
        eMSR = 2
        eScale = 3
        eDallasReader = 4
        eScanner1 = 5
        eRearDisplay = 6
        eCashDrawer1 = 8
        eCashDrawer2 = 9
        eROOMS = 10         'Hotel Stay/Rooms integration
        eBioMetrics = 11         'Digital Persona
        eLoyaltek = 12
        eProximityReader = 13
        eScanner2 = 14
    End Enum


    Public Enum eRoomsSystem
        eNONE = 0
        eMicros4700 = 1
        eFidelio = 2
        eWelcome = 3
    End Enum
    ''' <summary>
    ''' Stored in the KeyType1 column and read back with IntValue.
    ''' </summary>
    Public Enum eKeyType
        eNone = 0
        eKeyA = 1
        eKeyB = 2
    End Enum
    ''' <summary>
    ''' Numbered the same as System.IO.Ports.Parity, and assigned directly to the port's Parity in
    ''' InitSerialPort.
    ''' </summary>
    Public Enum eParity
        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4
    End Enum

    ''' <summary>
    ''' Numbered the same as System.IO.Ports.StopBits, including None = 0.
    ''' </summary>
    Public Enum eStopBits
        None = 0
        One = 1
        Two = 2
        OnePointFive = 3
    End Enum

    ''' <summary>
    ''' Numbered the same as System.IO.Ports.Handshake.
    ''' </summary>
    Public Enum eHandShake
        None = 0
        XOnXOff = 1
        RequestToSend = 2
        RequestToSendXOnXOff = 3
    End Enum
    ''' <summary>
    ''' Returns an empty string for Nothing and otherwise the trimmed value. The setter stores the
    ''' value exactly as given.
    ''' </summary>
    Public Property AuthenticationKey As String
        Get
            If m_szAuthenticationKey Is Nothing Then
                Return String.Empty
            End If
            Return Trim(m_szAuthenticationKey)
        End Get
        Set(value As String)
            m_szAuthenticationKey = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the port name from the number. For example, m_iComPort 3 gives "COM3", and an unset
    ''' value of 0 gives "COM0".
    ''' </summary>
    Public ReadOnly Property COMPortName As String
        Get
            Return "COM" & m_iComPort
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when the port object is Nothing or the comms mode is not eSerial. It only sets
    ''' properties on the object it is given and never reassigns the reference.
    ''' </summary>
    Public Sub InitSerialPort(ByRef objSerialPort As cSerialPortEx)
        If objSerialPort IsNot Nothing Then
            If m_eCommsMode = eCommsMode.eSerial Then
                ' Each setter is tried on its own. A value that a setter rejects, such as stop bits
                ' None, leaves that property as it was, and the settings after it are still applied.
                Try
                    objSerialPort.PortName = COMPortName
                Catch ex As Exception
                End Try
                Try
                    objSerialPort.BaudRate = m_iBaudRate
                Catch ex As Exception
                End Try
                Try
                    objSerialPort.Parity = m_eParity
                Catch ex As Exception
                End Try
                Try
                    objSerialPort.StopBits = m_eStopBits
                Catch ex As Exception
                End Try
                Try
                    objSerialPort.RtsEnable = m_bRTSEnable
                Catch ex As Exception
                End Try
                Try
                    objSerialPort.DtrEnable = m_bDTREnable
                Catch ex As Exception
                End Try
                Try
                    objSerialPort.Handshake = m_eHandshake
                Catch ex As Exception
                End Try
                Try
                    objSerialPort.DataBits = m_iDataBits
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records with the same mode and the same relevant port values produce equal keys. Serial with
    ''' COM port 3 and CD port 0 gives "2,3,0". USB port 1 with CD port 2 gives "6,1,2". Modes that
    ''' return only their number, such as keyboard ("4"), give one shared key for every record in
    ''' that mode. eNONE falls to Case Else and gives "0". The integer returns are converted
    ''' implicitly to String.
    ''' </summary>
    Public ReadOnly Property PortKey As String
        Get
            Select Case m_eCommsMode
                Case eCommsMode.eExecutableFile
                    Return CInt(m_eCommsMode) & "," & StringData1
                Case eCommsMode.ePTCashDrawerDriver
                    Return CInt(m_eCommsMode) & "," & OPOSPort
                Case eCommsMode.eSharpDrawerXseries
                    Return CInt(m_eCommsMode) & "," & m_iCDPort
                Case eCommsMode.eCashDrawerPortDriver
                    Return CInt(m_eCommsMode) & "," & m_iCDPort
                Case eCommsMode.eOPOS
                    Return CInt(m_eCommsMode) & "," & OPOSPort
                Case eCommsMode.eReceiptPrinter
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eSerial
                    ' The serial key also includes the cash drawer port, so two records on the
                    ' same COM port with different CDPort values produce different keys.
                    Return CInt(m_eCommsMode) & "," & m_iComPort & "," & m_iCDPort
                Case eCommsMode.eTCPIP
                    Return CInt(m_eCommsMode) & "," & IPAddress & "," & m_iIPPort
                Case eCommsMode.eUSB
                    Return CInt(m_eCommsMode) & "," & m_iUSBPort & "," & m_iCDPort
                Case eCommsMode.eSharp_UPV5500Driver
                    Return CInt(m_eCommsMode) & "," & m_iCDPort
                Case eCommsMode.eDatavanG615SDriver
                    Return CInt(m_eCommsMode) & "," & m_iCDPort
                Case eCommsMode.eDigitalPersonaDriverV1
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eDigitalPersonaDriverV2
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eDigitalPersonaDriverV3
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eHoneywellDriver
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eKeyboard
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eOneWireDriver
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eSharp_UPX500Driver
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eVerifone
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eZonali700Driver
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eASRRockDriver
                    Return CInt(m_eCommsMode)
                Case eCommsMode.eMicrosWS6
                    ' Uses a colon and the device type rather than a port. For example, eMicrosWS6
                    ' with eScanner1 gives "24:5", so each device type in this mode gets its own
                    ' key.
                    Return CInt(m_eCommsMode) & ":" & CInt(m_eDeviceType)
                Case Else
                    Return CInt(m_eCommsMode)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' When the field is Nothing, the getter writes an empty string back into it. After any read,
    ''' the field is never Nothing.
    ''' </summary>
    Public Property StringData1 As String
        Get
            If m_szStringData1 Is Nothing Then
                m_szStringData1 = String.Empty
            End If
            Return m_szStringData1
        End Get
        Set(value As String)
            m_szStringData1 = value
        End Set
    End Property


    Public Property OPOSPort As String
        Get
            If m_szOPOSPort Is Nothing Then
                m_szOPOSPort = String.Empty
            End If
            Return m_szOPOSPort
        End Get
        Set(value As String)
            m_szOPOSPort = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike StringData1, this getter returns an empty string without changing the field, so
    ''' m_szIPAddress can still be Nothing.
    ''' </summary>
    Public Property IPAddress As String
        Get
            If m_szIPAddress IsNot Nothing Then
                Return m_szIPAddress
            End If
            Return String.Empty
        End Get
        Set(value As String)
            m_szIPAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every field that is persisted or compared, but not m_bFound. Given Nothing, it resets
    ''' only the comms mode and leaves every other field unchanged. The IP address, StringData1 and
    ''' OPOSPort are read through their properties, so a Nothing in the source arrives here as an
    ''' empty string.
    ''' </summary>
    Public Sub CopyFromRec(objRec As cExternalDevicesRec)
        If objRec IsNot Nothing Then
            m_eDeviceType = objRec.m_eDeviceType
            m_eCommsMode = objRec.m_eCommsMode
            m_iComPort = objRec.m_iComPort
            m_iBaudRate = objRec.m_iBaudRate
            m_bDTREnable = objRec.m_bDTREnable
            m_bCardTagAsHex = objRec.m_bCardTagAsHex
            m_bRTSEnable = objRec.m_bRTSEnable
            m_eParity = objRec.m_eParity
            m_eStopBits = objRec.m_eStopBits
            m_eHandshake = objRec.m_eHandshake
            m_iDataBits = objRec.m_iDataBits
            m_szIPAddress = objRec.IPAddress
            m_iIPPort = objRec.m_iIPPort
            m_lLongData1 = objRec.m_lLongData1
            m_lComboData1 = objRec.m_lComboData1
            m_iUSBPort = objRec.m_iUSBPort
            m_iCDPort = objRec.m_iCDPort
            StringData1 = objRec.StringData1
            OPOSPort = objRec.OPOSPort
            ' Copies the raw key rather than the AuthenticationKey property, so the copy stays
            ' untrimmed and IsDifferent still sees the two records as equal.
            m_szAuthenticationKey = objRec.m_szAuthenticationKey
            m_eKeyType1 = objRec.m_eKeyType1
            m_iKeyNumber1 = objRec.m_iKeyNumber1
            m_iReadBlockNumber1 = objRec.m_iReadBlockNumber1
            m_iReadSector1 = objRec.m_iReadSector1
            m_iReadStartPosition = objRec.m_iReadStartPosition
            m_iReadLength = objRec.m_iReadLength
        Else
            m_eCommsMode = eCommsMode.eNONE
        End If
    End Sub

    ''' <summary>
    ''' Checks the fields one at a time and returns True at the first mismatch. A Nothing argument
    ''' also counts as different. It checks the same fields CopyFromRec copies, so a record compared
    ''' right after copying returns False.
    ''' </summary>
    Public Function IsDifferent(objRec As cExternalDevicesRec) As Boolean
        If objRec IsNot Nothing Then
            If m_eDeviceType <> objRec.m_eDeviceType Then Return True
            If m_eCommsMode <> objRec.m_eCommsMode Then Return True
            If m_iComPort <> objRec.m_iComPort Then Return True
            If m_iBaudRate <> objRec.m_iBaudRate Then Return True
            If m_bDTREnable <> objRec.m_bDTREnable Then Return True
            If m_bCardTagAsHex <> objRec.m_bCardTagAsHex Then Return True
            If m_bRTSEnable <> objRec.m_bRTSEnable Then Return True
            If m_eParity <> objRec.m_eParity Then Return True
            If m_eStopBits <> objRec.m_eStopBits Then Return True
            If m_eHandshake <> objRec.m_eHandshake Then Return True
            If m_iDataBits <> objRec.m_iDataBits Then Return True
            ' The VB string <> operator treats Nothing and an empty string as equal, so the raw
            ' field compared with the other record's normalised property does not report a
            ' difference in that case.
            If m_szIPAddress <> objRec.IPAddress Then Return True
            If m_iIPPort <> objRec.m_iIPPort Then Return True
            If m_lLongData1 <> objRec.m_lLongData1 Then Return True
            If m_lComboData1 <> objRec.m_lComboData1 Then Return True
            If m_iUSBPort <> objRec.m_iUSBPort Then Return True
            If m_iCDPort <> objRec.m_iCDPort Then Return True
            If StringData1 <> objRec.StringData1 Then Return True
            If OPOSPort <> objRec.OPOSPort Then Return True
            If m_szAuthenticationKey <> objRec.m_szAuthenticationKey Then Return True
            If m_eKeyType1 <> objRec.m_eKeyType1 Then Return True
            If m_iKeyNumber1 <> objRec.m_iKeyNumber1 Then Return True
            If m_iReadBlockNumber1 <> objRec.m_iReadBlockNumber1 Then Return True
            If m_iReadStartPosition <> objRec.m_iReadStartPosition Then Return True
            If m_iReadLength <> objRec.m_iReadLength Then Return True
            If m_iReadSector1 <> objRec.m_iReadSector1 Then Return True
        Else
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False when Open fails. Otherwise it returns the result of Update. Close is called on
    ''' both paths.
    ''' </summary>
    Public Function UpdateDatabase() As Boolean
        Dim objHardware As New cExternalDevices
        Dim bResult = False

        ' The query is built from the integer device type. For example, eScale gives "... Where
        ' DeviceType=3".
        If objHardware.Open("Select * From " & objHardware.TableName & " Where DeviceType=" & CInt(m_eDeviceType), False) Then
            ' EOF right after opening means no row exists for this device type. DeviceType is
            ' written only on insert, because an edited row already matched it.
            If objHardware.EOF Then
                objHardware.AddNew()
                objHardware.Fields("DeviceType") = m_eDeviceType
            Else
                objHardware.Edit()
            End If
            objHardware.Fields("CommsMode") = m_eCommsMode
            objHardware.Fields("ComPort") = m_iComPort
            objHardware.Fields("BaudRate") = m_iBaudRate
            objHardware.Fields("DTREnable") = m_bDTREnable
            objHardware.Fields("CardTagAsHex") = m_bCardTagAsHex
            objHardware.Fields("RTSEnable") = m_bRTSEnable
            objHardware.Fields("Parity") = m_eParity
            objHardware.Fields("StopBits") = m_eStopBits
            objHardware.Fields("HandShake") = m_eHandshake
            objHardware.Fields("DataBits") = m_iDataBits
            objHardware.Fields("IPAddress") = m_szIPAddress
            objHardware.Fields("IPPort") = m_iIPPort
            objHardware.Fields("LongData1") = m_lLongData1
            objHardware.Fields("StringData1") = StringData1
            objHardware.Fields("ComboData1") = m_lComboData1
            objHardware.Fields("USBPort") = m_iUSBPort
            objHardware.Fields("CDPort") = m_iCDPort
            objHardware.Fields("OPOSPort") = OPOSPort
            objHardware.Fields("CardTagAsHex") = m_bCardTagAsHex
            objHardware.Fields("AuthenticationKey") = m_szAuthenticationKey
            objHardware.Fields("KeyType1") = m_eKeyType1
            objHardware.Fields("KeyNumber1") = m_iKeyNumber1
            objHardware.Fields("ReadBlockNumber1") = m_iReadBlockNumber1
            objHardware.Fields("ReadStartPosition") = m_iReadStartPosition
            objHardware.Fields("ReadLength") = m_iReadLength
            objHardware.Fields("ReadSector1") = m_iReadSector1
            bResult = objHardware.Update()
        End If
        objHardware.Close()
        Return bResult
    End Function

    ''' <summary>
    ''' Reads the recordset's current row. The earlier fields come through Fields with implicit
    ''' conversion, and the later ones through the StringValue, LongValue, IntValue and BoolValue
    ''' helpers. objRec is used without a Nothing check.
    ''' </summary>
    Public Sub InitFromDatabase(objRec As cRecordset)
        m_eDeviceType = objRec.Fields("DeviceType")
        m_eCommsMode = objRec.Fields("CommsMode")
        m_iComPort = objRec.Fields("ComPort")
        m_iBaudRate = objRec.Fields("BaudRate")
        m_bDTREnable = objRec.Fields("DTREnable")
        m_bRTSEnable = objRec.Fields("RTSEnable")
        m_bCardTagAsHex = objRec.BoolValue("CardTagAsHex")
        m_eParity = objRec.Fields("Parity")
        m_eStopBits = objRec.Fields("StopBits")
        m_eHandshake = objRec.Fields("HandShake")
        m_iDataBits = objRec.Fields("DataBits")
        ' Assigned raw. Readers should go through IPAddress, which turns Nothing into an empty
        ' string.
        m_szIPAddress = objRec.Fields("IPAddress")
        m_iIPPort = objRec.Fields("IPPort")
        m_lLongData1 = objRec.Fields("LongData1")
        m_lComboData1 = objRec.Fields("ComboData1")
        ' StringData1 and OPOSPort are set through their properties. Their getters still return an
        ' empty string if the stored value is Nothing.
        StringData1 = objRec.StringValue("StringData1")
        m_iUSBPort = objRec.LongValue("USBPort")
        m_iCDPort = objRec.LongValue("CDPort")
        OPOSPort = objRec.StringValue("OPOSPort")
        m_bCardTagAsHex = objRec.BoolValue("CardTagAsHex")
        m_szAuthenticationKey = objRec.StringValue("AuthenticationKey")
        m_eKeyType1 = objRec.IntValue("KeyType1")
        m_iKeyNumber1 = objRec.IntValue("KeyNumber1")
        m_iReadBlockNumber1 = objRec.IntValue("ReadBlockNumber1")
        m_iReadStartPosition = objRec.IntValue("ReadStartPosition")
        m_iReadLength = objRec.IntValue("ReadLength")
        m_iReadSector1 = objRec.IntValue("ReadSector1")
    End Sub

End Class
