' Wraps an ACR120 proximity card reader through native calls, picking the 64-bit or 32-bit entry
' point on each call from cLicenceInfo.Is64BitOperatingSystem. ConnectToReader turns the device
' record's hex key into six bytes and stores the key, key type, sector and block through SetKey.
' It then opens a USB port, reads the library and firmware versions, and on success starts a
' background thread running MonitorConnection. That thread calls GetCardData over and over with
' the stored handle and key fields, and raises onCardData when a non-empty card read differs from
' the previous one. CloseReader clears the running flag so the loop ends, then closes the handle.
Option Explicit On
Option Strict On

Imports EposDatabase.NativeMethods

Public Class cACR120UReader

    ''' <summary>
    ''' Negative codes that the native calls return in place of a handle or status. ErrDef turns
    ''' them into text. ERR_READER_NO_RESPONSE has no case there, so it falls to the generic
    ''' message.
    ''' </summary>
    Public Const ERR_READER_NO_RESPONSE As Integer = -5000
    Public Const ERR_ACR120_INTERNAL_UNEXPECTED As Integer = -1000
    Public Const ERR_ACR120_PORT_INVALID As Integer = -2000
    Public Const ERR_ACR120_PORT_OCCUPIED As Integer = -2010
    Public Const ERR_ACR120_HANDLE_INVALID As Integer = -2020
    Public Const ERR_ACR120_INCORRECT_PARAM As Integer = -2030
    Public Const ERR_ACR120_READER_NO_TAG As Integer = -3000
    Public Const ERR_ACR120_READER_READ_FAIL_AFTER_OP As Integer = -3010
    Public Const ERR_ACR120_READER_NO_VALUE_BLOCK As Integer = -3020
    Public Const ERR_ACR120_READER_OP_FAILURE As Integer = -3030
    Public Const ERR_ACR120_READER_UNKNOWN As Integer = -3040
    Public Const ERR_ACR120_READER_LOGIN_INVALID_STORED_KEY_FORMAT As Integer = -4010
    Public Const ERR_ACR120_READER_WRITE_READ_AFTER_WRITE_ERROR As Integer = -4020
    Public Const ERR_ACR120_READER_DEC_FAILURE_EMPTY As Integer = -4030
    Public Const ERR_READER_VALUE_INC_OVERFLOW As Integer = -4031
    Public Const ERR_READER_VALUE_OP_FAILURE As Integer = -4032
    Public Const ERR_READER_VALUE_INVALID_BLOCK As Integer = -4033
    Public Const ERR_READER_VALUE_ACCESS_FAILURE As Integer = -4034

    ''' <summary>
    ''' The login call takes these values as they are, so they must match the reader's key codes.
    ''' </summary>
    Enum KEYTYPES
        ' // Login using KEY A, this is default KEYTYPE_A of various block
        ACR120_LOGIN_KEYTYPE_A = &HAA

        ' // Login using KEY B
        ACR120_LOGIN_KEYTYPE_B = &HBB

        ' // Login Using Compatible KEY A
        ACR120_LOGIN_KEYTYPE_DEFAULT_A = &HAD

        ' // Login Using Compatible KEY B
        ACR120_LOGIN_KEYTYPE_DEFAULT_B = &HBD

        ' // Login Using Factory Initialized KEY A
        ACR120_LOGIN_KEYTYPE_DEFAULT_F = &HFD

        ' // Login Using Stored KEY A (in EEPROM)
        ACR120_LOGIN_KEYTYPE_STORED_A = &HAF

        ' // Login Using Stored KEY B
        ACR120_LOGIN_KEYTYPE_STORED_B = &HBF
    End Enum
    ''' <summary>
    ''' The members have no explicit values, so they run from 0 to 7. ConnectToReader casts its scan
    ''' index 0..7 and the one-based m_iUSBPort minus 1 to this enum, so USB port 1 becomes
    ''' ACR120_USB1.
    ''' </summary>
    Public Enum PORTS
        ACR120_USB1
        ACR120_USB2
        ACR120_USB3
        ACR120_USB4
        ACR120_USB5
        ACR120_USB6
        ACR120_USB7
        ACR120_USB8
    End Enum

    ''' <summary>
    ''' Holds the last GetCardData result that had no error. GetCardData returns this same object
    ''' again while the selected serial number matches it, and blanks its SerialNo when a select
    ''' fails.
    ''' </summary>
    Private m_objLastCardData As cProximityReaders.cGetCardDataResult = Nothing
    Private m_bCardTagAsHex As Boolean

    ''' <summary>
    ''' Handle from ACR120_Open. A value of 0 means no reader is open, and CloseReader returns early
    ''' on it. A negative value is an error code that ErrDef can describe.
    ''' </summary>
    Private m_iHandle As Short
    ''' <summary>
    ''' Six-byte login key filled by SetKey. The monitor loop passes it to GetCardData on each pass.
    ''' </summary>
    Private m_bKey(5) As Byte
    Private m_bBeepOnRead As Boolean
    Private m_eKey As KEYTYPES = KEYTYPES.ACR120_LOGIN_KEYTYPE_A
    ''' <summary>
    ''' Default sector and block, replaced by SetKey when ConnectToReader runs.
    ''' </summary>
    Private m_iSector As Byte = 1
    Private m_iBlockNo As Integer = 0

    Public Class RFIDTag
        Public TagString As String = String.Empty
        Public Protocol As String = String.Empty
        Public IsError As Boolean = False
        Public ErrorMsg As String = String.Empty
        Public RawData As String = String.Empty
    End Class


    '=========== Thread Vars
    Dim _MonitorRunning As Boolean = False
    ''' <summary>
    ''' The thread that runs MonitorConnection. StartMonitor checks it so that only one live monitor
    ''' thread exists at a time.
    ''' </summary>
    Dim _MonitorThread As Threading.Thread = Nothing
    Private _szAppPath As String = String.Empty         '==== this is set via calling classes as a cLog class must be instanciated

    '========== Events
    Public Event onCardData(sender As Object, cardData As cProximityReaders.cGetCardDataResult)

    ''' <summary>
    ''' The path is passed only to cLog.Log when the monitor thread starts and stops.
    ''' </summary>
    Public Sub New(szAppPath As String, bBeepOnRead As Boolean)
        _szAppPath = szAppPath
        m_bBeepOnRead = bBeepOnRead
    End Sub

    ''' <summary>
    ''' At most one thread is started while _MonitorThread holds a running thread.
    ''' </summary>
    Private Sub StartMonitor()
        ' // Starts the monitor thread
        If _MonitorThread IsNot Nothing AndAlso Not _MonitorRunning Then
            ' The thread object exists but the flag is cleared, as after CloseReader. Waiting for
            ' that thread to leave its loop keeps two monitor loops from polling the same handle
            ' at once.
            _MonitorThread.Join()
        End If
        If _MonitorThread Is Nothing OrElse Not _MonitorThread.IsAlive Then
            _MonitorThread = New Threading.Thread(AddressOf MonitorConnection)
            ' The flag is set before Start, so a later StartMonitor call that sees it set skips
            ' the Join while this thread runs.
            _MonitorRunning = True
            _MonitorThread.Start()
        End If

    End Sub

    ''' <summary>
    ''' Stores the key bytes, the login key type, the sector and the block that the monitor loop
    ''' will use. eKeyA and eNone both become key type A, and eKeyB becomes key type B. Any other
    ''' value leaves m_eKey as it was.
    ''' </summary>
    Private Sub SetKey(iSector As Byte, iKey1 As Byte, iKey2 As Byte, iKey3 As Byte, iKey4 As Byte, iKey5 As Byte, iKey6 As Byte, eKeyType As cExternalDevicesRec.eKeyType, _
                       iBlockNo As Integer)
        ' // set the login key for the reader
        m_bKey(0) = iKey1
        m_bKey(1) = iKey2
        m_bKey(2) = iKey3
        m_bKey(3) = iKey4
        m_bKey(4) = iKey5
        m_bKey(5) = iKey6
        Select Case eKeyType
            Case cExternalDevicesRec.eKeyType.eKeyA
                m_eKey = KEYTYPES.ACR120_LOGIN_KEYTYPE_A
            Case cExternalDevicesRec.eKeyType.eKeyB
                m_eKey = KEYTYPES.ACR120_LOGIN_KEYTYPE_B
            Case cExternalDevicesRec.eKeyType.eNone
                m_eKey = KEYTYPES.ACR120_LOGIN_KEYTYPE_A
        End Select

        m_iSector = iSector
        m_iBlockNo = iBlockNo
    End Sub

    ''' <summary>
    ''' Turns a native error code into display text that includes the code. An unlisted code such as
    ''' -5000 gives "( X ) Error : -5000".
    ''' </summary>
    Private Function ErrDef(ErrCode As Integer) As String
        ' // return a description of the reader error code
        Select Case ErrCode
            Case ERR_ACR120_INTERNAL_UNEXPECTED
                Return "( X ) Unexpected Internal Library Error : -1000"
            Case ERR_ACR120_PORT_INVALID
                Return "( X ) Invalid Port : -2000"
            Case ERR_ACR120_PORT_OCCUPIED
                Return "( X ) Port Occupied by Another Application : -2010"
            Case ERR_ACR120_HANDLE_INVALID
                Return "( X ) Invalid Handle : -2020"
            Case ERR_ACR120_INCORRECT_PARAM
                Return "( X ) Incorrect Parameter : -2030"
            Case ERR_ACR120_READER_NO_TAG
                Return "( X ) No TAG Selected or in Reachable Range : -3000"
            Case ERR_ACR120_READER_READ_FAIL_AFTER_OP
                Return "( X ) Read Failed after Operation : -3010"
            Case ERR_ACR120_READER_NO_VALUE_BLOCK
                Return "( X ) Block doesn't contain value : -3020"
            Case ERR_ACR120_READER_OP_FAILURE
                Return "( X ) Operation Failed : -3030"
            Case ERR_ACR120_READER_UNKNOWN
                Return "( X ) Unknown Reader Error : -3040"
            Case ERR_ACR120_READER_LOGIN_INVALID_STORED_KEY_FORMAT
                Return "( X ) Invalid stored key format in login process : -4010"
            Case ERR_ACR120_READER_WRITE_READ_AFTER_WRITE_ERROR
                Return "( X ) Reader can't read after write operation : -4020"
            Case ERR_ACR120_READER_DEC_FAILURE_EMPTY
                Return "( X ) Decrement Failure (Empty) : -4030"
            Case ERR_READER_VALUE_INC_OVERFLOW
                Return "( X ) Increment Overflow : -4031"
            Case ERR_READER_VALUE_OP_FAILURE
                Return "( X ) Value Operations failure : -4032"
            Case ERR_READER_VALUE_INVALID_BLOCK
                Return "( X ) Block doesn't contain value : -4033"
            Case ERR_READER_VALUE_ACCESS_FAILURE
                Return "( X ) Value Access failure : -4034"
            Case Else
                Return "( X ) Error : " & CStr(ErrCode)
        End Select
    End Function

    ''' <summary>
    ''' Clearing the flag lets the monitor loop end after its current GetCardData call. Exceptions
    ''' from the native close are ignored. The handle is then reset to 0, so calling this a second
    ''' time returns at once.
    ''' </summary>
    Public Sub CloseReader()
        _MonitorRunning = False

        ' // close reader
        If m_iHandle = 0 Then Exit Sub
        If cLicenceInfo.Is64BitOperatingSystem() Then
            Try
                ACR120U64.ACR120_Close(m_iHandle)
            Catch ex As Exception

            End Try
        Else
            Try
                ACR120U32.ACR120_Close(m_iHandle)
            Catch ex As Exception

            End Try
        End If
        m_iHandle = 0
    End Sub

    ''' <summary>
    ''' Parses the key, stores the login settings, opens the reader, and collects the DLL and
    ''' firmware version strings into the result. The monitor thread starts only when no step set
    ''' m_bError.
    ''' </summary>
    Public Overloads Function ConnectToReader(objExternalDeviceRec As EposDatabase.cExternalDevicesRec) As cProximityReaders.cConnectResult
        Dim bKey(5) As Byte
        Dim sTmpKey As String

        sTmpKey = objExternalDeviceRec.AuthenticationKey
        ' An empty key becomes twelve F characters, which parse to six bytes of 0xFF.
        If sTmpKey.Length = 0 Then
            sTmpKey = "FFFFFFFFFFFF"
        End If
        If sTmpKey.Length > 0 Then
            Dim buffer As Integer = 0
            Dim tmp As String = ""

            ' Reads the key two characters at a time. "A0B1C" gives bytes A0 and B1, drops the odd
            ' trailing C, and leaves bytes 2 to 5 at zero. Characters past the sixth pair are
            ' ignored, and a pair that will not parse becomes 0.
            For Each c In sTmpKey
                tmp = tmp + c
                If tmp.Length = 2 AndAlso buffer < bKey.Length Then
                    Try
                        bKey(buffer) = cUtilities.hextoByte("&H" & tmp)
                    Catch ex As Exception
                        bKey(buffer) = 0
                    End Try
                    buffer += 1
                    tmp = ""
                End If
            Next
        End If

        ' CByte throws if the record's sector is outside 0..255, and this line sits outside any
        ' Try.
        SetKey(CByte(objExternalDeviceRec.m_iReadSector1), bKey(0), bKey(1), bKey(2), bKey(3), bKey(4), bKey(5), objExternalDeviceRec.m_eKeyType1, objExternalDeviceRec.m_iReadBlockNumber1)

        Dim szMsg As New cProximityReaders.cConnectResult
        Dim bDLLVersion(40) As Byte
        Dim bDevFirmware(40) As Byte
        Dim bStatus As tReaderStatus

        Dim bSize As Byte
        Dim i As Integer

        szMsg.m_szError = String.Empty
        szMsg.m_szFirmWareVer = String.Empty
        szMsg.m_szDLLVersion = String.Empty

        m_bCardTagAsHex = objExternalDeviceRec.m_bCardTagAsHex

        ' Port 0 means scan USB1 to USB8 and keep the first handle above zero. An exception on one
        ' port sets the error, but a later port that opens clears it again.
        If objExternalDeviceRec.m_iUSBPort = 0 Then
            '// ACR120 we want to try to connect with 1-8
            For i = 0 To 7
                If cLicenceInfo.Is64BitOperatingSystem() Then
                    Try
                        m_iHandle = ACR120U64.ACR120_Open(CType(i, PORTS))
                    Catch ex As Exception
                        szMsg.m_bError = True
                        szMsg.m_szError = ex.Message
                    End Try
                Else
                    Try
                        m_iHandle = ACR120U32.ACR120_Open(CType(i, PORTS))
                    Catch ex As Exception
                        szMsg.m_bError = True
                        szMsg.m_szError = ex.Message
                    End Try
                End If
                If m_iHandle > 0 Then
                    szMsg.m_bError = False
                    szMsg.m_szError = ""
                    Exit For
                End If
            Next
        Else
            '// port specified
            If cLicenceInfo.Is64BitOperatingSystem() Then
                Try
                    ' m_iUSBPort is one-based. A value of 3 opens index 2, which is ACR120_USB3.
                    m_iHandle = ACR120U64.ACR120_Open(CType(objExternalDeviceRec.m_iUSBPort - 1, PORTS))
                Catch ex As Exception
                    szMsg.m_bError = True
                    szMsg.m_szError = ex.Message
                End Try
            Else
                Try
                    m_iHandle = ACR120U32.ACR120_Open(CType(objExternalDeviceRec.m_iUSBPort - 1, PORTS))
                Catch ex As Exception
                    szMsg.m_bError = True
                    szMsg.m_szError = ex.Message
                End Try
            End If
        End If
        If Not szMsg.m_bError Then
            ' Open returned an error code rather than a handle, so the code is turned into text
            ' with ErrDef.
            If m_iHandle < 0 Then
                szMsg.m_szError = ErrDef(m_iHandle)
                szMsg.m_bError = True
            Else
                If cLicenceInfo.Is64BitOperatingSystem() Then ' // get the dll version
                    Try
                        ACR120U64.ACR120_RequestDLLVersion(bSize, bDLLVersion(0))
                    Catch ex As Exception
                        szMsg.m_bError = True
                        szMsg.m_szError = ex.Message
                    End Try
                Else
                    Try
                        ACR120U32.ACR120_RequestDLLVersion(bSize, bDLLVersion(0))
                    Catch ex As Exception
                        szMsg.m_bError = True
                        szMsg.m_szError = ex.Message
                    End Try
                End If
                If Not szMsg.m_bError Then
                    ' bSize is the number of version bytes reported. A size of 0 runs no passes,
                    ' and the length check keeps a size above 41 from reading past the buffer.
                    For i = 0 To bSize - 1
                        If i < bDLLVersion.Length Then
                            szMsg.m_szDLLVersion = szMsg.m_szDLLVersion & CStr(Chr(bDLLVersion(i)))
                        End If
                    Next i

                    If cLicenceInfo.Is64BitOperatingSystem() Then
                        Try
                            ACR120U64.ACR120_Status(m_iHandle, bDevFirmware(0), bStatus)
                        Catch ex As Exception
                            szMsg.m_bError = True
                            szMsg.m_szError = ex.Message
                        End Try
                    Else
                        Try
                            ACR120U32.ACR120_Status(m_iHandle, bDevFirmware(0), bStatus)
                        Catch ex As Exception
                            szMsg.m_bError = True
                            szMsg.m_szError = ex.Message
                        End Try
                    End If
                    If Not szMsg.m_bError Then
                        ' All 41 firmware bytes are scanned. Bytes of 0 and 255 are left out, so
                        ' unused padding does not show in the version text.
                        For i = 0 To bDevFirmware.Length - 1
                            If i < bDevFirmware.Length Then
                                If Not bDevFirmware(i) = 0 And Not bDevFirmware(i) = 255 Then
                                    szMsg.m_szFirmWareVer = szMsg.m_szFirmWareVer & CStr(Chr(bDevFirmware(i)))
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If
        ' The monitor starts only after a clean connect, so it never polls a handle that failed to
        ' open.
        If Not szMsg.m_bError Then
            StartMonitor()
        End If
        Return szMsg
    End Function

    '======================================================================================================================================================
    ' monitors the connection via a thread
    Public Sub MonitorConnection()
        ' The flag is set here as well as in StartMonitor, so the loop runs even when this method
        ' is called directly.
        _MonitorRunning = True
        Dim szLastSerialnNo As String = ""
        cLog.Log(_szAppPath, cLog.eLogType.eProximityReader, "MonitorConnection Start")
        Try
            Do While _MonitorRunning
                ' The stored fields are read on every pass, so a later SetKey change takes effect
                ' on the next read.
                Dim objData As cProximityReaders.cGetCardDataResult = GetCardData(m_iHandle, m_iSector, CByte(m_iBlockNo), m_eKey, m_bKey, m_bBeepOnRead)
                ' A failed read clears szLastSerialnNo; a successful read with different data,
                ' even empty data, moves it on, and only non-empty data raises the event.
                If Not objData.m_bError Then
                    If Not szLastSerialnNo = objData.AllTrackData Then
                        If objData.AllTrackData.Length > 0 Then  '// check if we have a valid card
                            ' The event is raised on the monitor thread, so handlers run there and
                            ' not on the thread that called ConnectToReader.
                            RaiseEvent onCardData(Me, objData)
                        End If
                        szLastSerialnNo = objData.AllTrackData
                    End If
                Else
                    szLastSerialnNo = ""
                End If
            Loop
        Catch ex As Exception
        Finally
            ' Any exception ends the loop without a report. The end is logged, and the flag is
            ' cleared so that StartMonitor can later start a new thread.
            cLog.Log(_szAppPath, cLog.eLogType.eProximityReader, "MonitorConnection End")
            _MonitorRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Gives the last two hex digits with a leading zero. 10 gives "0A", 255 gives "FF", and 256
    ''' gives "00" because its "100" is cut down to the last two characters.
    ''' </summary>
    Private Function Format_Hex2(NUM As Integer) As String
        Dim TMP As String
        'Formats Num as a 2 digit Hex Number
        TMP = Microsoft.VisualBasic.Right("00" & Hex(NUM), 2)
        Format_Hex2 = TMP
    End Function

    Private Function GetTagType1(XTag As Byte) As String
        '// return the type of card
        Select Case XTag
            Case &H1
            Case &H2
            Case &H3
            Case &H4
            Case &H5
            Case &H6
            Case &H7
            Case &H8
        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' Selects a tag and builds its serial number from the tag ID. When the serial matches the
    ''' cached result, that cached result is returned. Otherwise it logs in to the sector and reads
    ''' up to three blocks in a row into track slots 1 to 3. A result with no error is cached.
    ''' </summary>
    Function GetCardData(iHandle As Short, iSector As Byte, iBlockNo As Byte, eKeyType As KEYTYPES, bKey() As Byte, bBeepOnRead As Boolean) As cProximityReaders.cGetCardDataResult
        Dim i As Integer
        Dim iReadNo As Integer
        Dim bTagType As Byte
        Dim bResult As Short
        Dim szResult As New cProximityReaders.cGetCardDataResult
        Dim bTagID(11) As Byte
        Dim bData(50) As Byte
        Dim bReadOK As Boolean
        Dim bBlockNo As Integer

        szResult.resetTrackData()
        szResult.m_szError = String.Empty
        ' Byte(16) makes 17 elements, indices 0 to 16, and each track string is built from all 17
        ' of them.
        szResult.m_arrBytes = New Byte(16) {}

        If cLicenceInfo.Is64BitOperatingSystem() Then
            Try
                bResult = ACR120U64.ACR120_Select(iHandle, bData(0), bTagType, bTagID(0))
            Catch ex As Exception
                szResult.m_szError = ex.Message
                szResult.m_bError = True
            End Try
        Else
            Try
                bResult = ACR120U32.ACR120_Select(iHandle, bData(0), bTagType, bTagID(0))
            Catch ex As Exception
                szResult.m_szError = ex.Message
                szResult.m_bError = True
            End Try
        End If
        If Not szResult.m_bError Then
            If bResult < 0 Then
                szResult.m_szError = ErrDef(bResult)
                szResult.m_bError = True
                ' The cached serial is blanked so that when the same card is next selected it is
                ' read again, not served from the cache.
                If Not m_objLastCardData Is Nothing Then
                    m_objLastCardData.SerialNo = String.Empty
                End If

            Else
                '==== got a new scan card
                If bData(0) = &H4 Or bData(0) = 5 Then
                    ' When the first data byte is 4 or 5, seven ID bytes are used whatever the tag
                    ' type says. Otherwise bTagType bytes are used, capped at the 12-byte buffer.
                    ' Four ID bytes 01 02 0A FF give "01020AFF".
                    For i = 0 To 6
                        If i < bTagID.Length Then
                            szResult.SerialNo &= Format_Hex2(bTagID(i))
                        End If
                    Next
                Else
                    For i = 0 To bTagType - 1
                        If i < bTagID.Length Then
                            szResult.SerialNo &= Format_Hex2(bTagID(i))
                        End If
                    Next
                End If
                szResult.TagType = GetTagType1(bData(0))
            End If

            If Not szResult.m_bError Then
                '==== if serial nos are the same as the last we are going to assume the same card is sitting in the reader
                If Not m_objLastCardData Is Nothing AndAlso m_objLastCardData.SerialNo = szResult.SerialNo Then
                    ' The same object returned earlier comes back with its old track data. The
                    ' monitor then sees no change and raises no event.
                    Return m_objLastCardData
                End If

                '=== write serial no
                If szResult.SerialNo.Length > 0 Then
                    ' With an empty serial number, login and reading are skipped and the result
                    ' returns without error and with no blocks read.
                    If cLicenceInfo.Is64BitOperatingSystem() Then
                        Try
                            ' The key type value is passed as it is, and the key goes in by its
                            ' first byte.
                            bResult = ACR120U64.ACR120_Login(iHandle, iSector, eKeyType, 0, bKey(0))
                        Catch ex As Exception
                            szResult.m_bError = True
                            szResult.m_szError = ex.Message
                        End Try
                    Else
                        Try
                            bResult = ACR120U32.ACR120_Login(iHandle, iSector, eKeyType, 0, bKey(0))
                        Catch ex As Exception
                            szResult.m_bError = True
                            szResult.m_szError = ex.Message
                        End Try
                    End If
                    If Not szResult.m_bError Then
                        If (bResult < 0) Then
                            szResult.m_szError = ErrDef(bResult)
                            szResult.m_bError = True
                        Else
                            ' // ------------------------------------
                            ' // Read the Data
                            ' // ------------------------------------
                            For iReadNo = 1 To 3
                                ' Sectors 0 to 31 hold four blocks each, so sector 1 block 0 is
                                ' block 4. Higher sectors hold sixteen blocks starting at 0x80, so
                                ' sector 33 block 2 is 16 + 128 + 2 = 146. The address is worked
                                ' out again on each pass because iBlockNo moves forward.
                                If iSector > 31 Then
                                    '=== first 32 sectors are a different size to the rest
                                    bBlockNo = (iSector - 32) * &H10 + &H80 + iBlockNo
                                Else
                                    bBlockNo = (iSector * 4) + iBlockNo
                                End If

                                If Not szResult.m_bError Then
                                    If cLicenceInfo.Is64BitOperatingSystem() Then
                                        Try
                                            ' CByte throws once the address passes 255. Sector 40
                                            ' block 0 gives 256, which lands in the Catch and is
                                            ' reported as an error.
                                            bResult = ACR120U64.ACR120_Read(iHandle, CByte(bBlockNo), szResult.m_arrBytes(0))
                                        Catch ex As Exception
                                            szResult.m_szError = ex.Message
                                            szResult.m_bError = True
                                        End Try
                                    Else
                                        Try
                                            bResult = ACR120U32.ACR120_Read(iHandle, CByte(bBlockNo), szResult.m_arrBytes(0))
                                        Catch ex As Exception
                                            szResult.m_szError = ex.Message
                                            szResult.m_bError = True
                                        End Try
                                    End If
                                    If szResult.m_bError Then Exit For
                                    ' Only a failure on the first block is an error. A failure on
                                    ' block 2 or 3 keeps the tracks already read and ends the loop
                                    ' at the nonzero check below.
                                    If (bResult < 0) Then
                                        If iReadNo = 1 Then
                                            szResult.m_szError = ErrDef(bResult)
                                            szResult.m_bError = True
                                        End If
                                    Else
                                        ' A block of all zero bytes leaves its track empty rather
                                        ' than filling it with 17 NUL characters.
                                        bReadOK = False
                                        For i = 0 To szResult.m_arrBytes.Length - 1
                                            ' // the block is valid if any byte is set
                                            If szResult.m_arrBytes(i) <> 0 Then
                                                bReadOK = True
                                                Exit For
                                            End If
                                        Next
                                        If bReadOK Then
                                            For i = 0 To szResult.m_arrBytes.Length - 1
                                                szResult(iReadNo) = szResult(iReadNo) & CStr(Chr(szResult.m_arrBytes(i)))
                                            Next
                                        Else
                                            szResult(iReadNo) = String.Empty
                                        End If
                                    End If
                                    ' Any nonzero result ends the reads, positive codes included.
                                    If bResult <> 0 Then Exit For
                                End If
                                ' iBlockNo is passed ByVal, so moving it on here does not change
                                ' the caller's m_iBlockNo.
                                iBlockNo = CByte(iBlockNo + 1)
                            Next
                        End If
                    End If
                End If
            End If
        End If
        ' Only a result without error replaces the cache, so a failed read leaves the earlier card
        ' data in place.
        If Not szResult.m_bError Then
            m_objLastCardData = szResult
        End If
        Return szResult
    End Function
End Class
