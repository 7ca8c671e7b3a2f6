Namespace SimpleApduSender
    ''' <summary>
    ''' A PC/SC contactless reader over the WinSCard calls. Connect finds the reader and, when asked
    ''' to, starts a monitor thread that raises onCardData each time a card is placed on it. A tag is
    ''' its UID, or, when a read length is set, bytes read from one card block after loading and
    ''' authenticating with the configured key (the PC/SC storage card commands).
    ''' </summary>
    Public Class SCardWrapper

        ''' <summary>
        ''' Raised on the monitor thread for each card placed on the reader.
        ''' </summary>
        Public Event onCardData(ByVal sender As Object, ByVal cardData As cACR120UReader.RFIDTag)

        Private Const SCARD_PCI_LENGTH As Integer = 8
        Private Const SW_OK As Integer = &H9000

        Private m_szAppPath As String = String.Empty
        Private m_eScope As SCardScopes = SCardScopes.System
        Private m_eShareMode As SCardShareModes = SCardShareModes.Shared
        Private m_eProtocol As SCardProtocol = SCardProtocol.Any
        Private m_hContext As IntPtr = IntPtr.Zero
        Private m_szReader As String = String.Empty

        ' what a card read returns (set by Connect)
        Private m_bTagAsHex As Boolean = True
        Private m_szKey As String = String.Empty
        Private m_szKeyType As String = "A"
        Private m_iKeyNumber As Integer
        Private m_iBlockNumber As Integer
        Private m_iStartPosition As Integer
        Private m_iReadLength As Integer

        Private m_objMonitorThread As Threading.Thread = Nothing
        Private m_bMonitorRunning As Boolean = False

        Public Sub New(ByVal szAppPath As String)
            m_szAppPath = szAppPath
        End Sub

        Public Sub New(ByVal eScope As SCardScopes, ByVal eShareMode As SCardShareModes, ByVal eProtocol As SCardProtocol)
            m_eScope = eScope
            m_eShareMode = eShareMode
            m_eProtocol = eProtocol
        End Sub

        Private Sub Log(ByVal szMessage As String)
            cLog.Log(m_szAppPath, cLog.eLogType.eSCardWrapper, szMessage)
        End Sub

        Private Function EstablishContext() As Boolean
            If m_hContext = IntPtr.Zero Then
                Dim iRet As Integer = WinSCard.SCardEstablishContext(CUInt(m_eScope), IntPtr.Zero, IntPtr.Zero, m_hContext)
                If iRet <> SCardReturnValues.SCARD_S_SUCCESS Then
                    Log("SCardEstablishContext Error: " & Hex(iRet))
                    m_hContext = IntPtr.Zero
                End If
            End If
            Return m_hContext <> IntPtr.Zero
        End Function

        ''' <summary>
        ''' The names of the attached readers, in the order PC/SC lists them.
        ''' </summary>
        Private Function ListReaders() As List(Of String)
            Dim arrReaders As New List(Of String)
            Dim iLength As UInteger = 0

            If EstablishContext() Then
                If WinSCard.SCardListReaders(m_hContext, Nothing, Nothing, iLength) = SCardReturnValues.SCARD_S_SUCCESS AndAlso iLength > 0 Then
                    Dim arrBuffer(CInt(iLength) - 1) As Byte
                    If WinSCard.SCardListReaders(m_hContext, Nothing, arrBuffer, iLength) = SCardReturnValues.SCARD_S_SUCCESS Then
                        For Each szName As String In Text.Encoding.ASCII.GetString(arrBuffer, 0, CInt(iLength)).Split(Chr(0))
                            If szName.Length > 0 Then
                                arrReaders.Add(szName)
                            End If
                        Next
                    End If
                End If
            End If
            Return arrReaders
        End Function

        ''' <summary>
        ''' The first reader attached, or an empty string when there is none.
        ''' </summary>
        Public ReadOnly Property DetectReader() As String
            Get
                Dim arrReaders As List(Of String) = ListReaders()
                If arrReaders.Count > 0 Then
                    Return arrReaders(0)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Uses szReader from now on; True when the reader answers. With bMonitor the card monitor
        ''' thread is started.
        ''' </summary>
        Public Function Connect(ByVal szReader As String, ByVal bMonitor As Boolean) As Boolean
            Dim objState As SCARD_READERSTATE = Nothing

            m_szReader = szReader
            If EstablishContext() = False Then
                Return False
            End If
            objState.RdrName = m_szReader
            objState.RdrCurrState = CARD_STATE.UNAWARE
            Dim iRet As Integer = WinSCard.SCardGetStatusChange(m_hContext, 0, objState, 1)
            If iRet <> SCardReturnValues.SCARD_S_SUCCESS AndAlso iRet <> SCardReturnValues.SCARD_E_TIMEOUT Then
                Log("Connect " & m_szReader & " Error: " & Hex(iRet))
                Return False
            End If
            If bMonitor Then
                StartMonitor()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Picks the reader (iUSBPort 1 for the first listed, 0 for the first found), keeps the card
        ''' read settings and connects. The block read is sector * 4 + block; no read length means the
        ''' tag is the card UID.
        ''' </summary>
        Public Function Connect(ByVal bMonitor As Boolean, ByVal eScope As SCardScopes, ByVal eShareMode As SCardShareModes, ByVal eProtocol As SCardProtocol,
                                ByVal bTagAsHex As Boolean, ByVal iUSBPort As Integer, ByVal szAuthenticationKey As String, ByVal eKeyType As cExternalDevicesRec.eKeyType,
                                ByVal iKeyNumber As Integer, ByVal iReadBlockNumber As Integer, ByVal iReadStartPosition As Integer, ByVal iReadLength As Integer,
                                ByVal iReadSector As Integer) As cProximityReaders.cConnectResult
            Dim objResult As New cProximityReaders.cConnectResult

            objResult.m_szError = String.Empty
            objResult.m_szFirmWareVer = String.Empty
            objResult.m_szDLLVersion = String.Empty
            m_eScope = eScope
            m_eShareMode = eShareMode
            m_eProtocol = eProtocol
            SetReadOptions(szAuthenticationKey, If(eKeyType = cExternalDevicesRec.eKeyType.eKeyB, "B", "A"), iKeyNumber, (iReadSector * 4) + iReadBlockNumber,
                           iReadStartPosition, iReadLength, bTagAsHex)
            Try
                Dim arrReaders As List(Of String) = ListReaders()
                Dim iIndex As Integer = Math.Max(iUSBPort - 1, 0)
                If arrReaders.Count = 0 Then
                    objResult.m_bError = True
                    objResult.m_szError = "No Readers Detected"
                ElseIf iIndex >= arrReaders.Count Then
                    objResult.m_bError = True
                    objResult.m_szError = "Reader " & CStr(iUSBPort) & " Not Found"
                ElseIf Connect(arrReaders(iIndex), bMonitor) = False Then
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Open Proximity Reader"
                End If
            Catch ex As Exception
                objResult.m_bError = True
                objResult.m_szError = ex.Message
            End Try
            Log("Connect Error=" & CStr(objResult.m_bError) & " " & objResult.m_szError)
            Return objResult
        End Function

        Private Sub SetReadOptions(ByVal szKey As String, ByVal szKeyType As String, ByVal iKeyNumber As Integer, ByVal iBlockNumber As Integer,
                                   ByVal iStartPosition As Integer, ByVal iLength As Integer, ByVal bTagAsHex As Boolean)
            m_szKey = If(szKey, String.Empty)
            m_szKeyType = If(szKeyType, "A")
            m_iKeyNumber = iKeyNumber
            m_iBlockNumber = iBlockNumber
            m_iStartPosition = iStartPosition
            m_iReadLength = iLength
            m_bTagAsHex = bTagAsHex
        End Sub

        ''' <summary>
        ''' True while a card is on the reader.
        ''' </summary>
        Public ReadOnly Property TagPresent() As Boolean
            Get
                Dim objState As SCARD_READERSTATE = Nothing
                If m_szReader.Length = 0 OrElse EstablishContext() = False Then
                    Return False
                End If
                objState.RdrName = m_szReader
                objState.RdrCurrState = CARD_STATE.UNAWARE
                If WinSCard.SCardGetStatusChange(m_hContext, 0, objState, 1) <> SCardReturnValues.SCARD_S_SUCCESS Then
                    Return False
                End If
                Return (objState.RdrEventState And CARD_STATE.PRESENT) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Reads the card now on the reader: iLength bytes from iStartPosition of block iBlockNumber
        ''' (iBlockSize bytes), after authenticating with szKey as key szKeyType in reader slot
        ''' iKeyNumber.
        ''' </summary>
        Public Function GetLastTag(ByVal szKey As String, ByVal szKeyType As String, ByVal iKeyNumber As Integer, ByVal iBlockNumber As Integer,
                                   ByVal iStartPosition As Integer, ByVal iLength As Integer, ByVal iBlockSize As Integer, ByVal bTagAsHex As Boolean) As cACR120UReader.RFIDTag
            SetReadOptions(szKey, szKeyType, iKeyNumber, iBlockNumber, iStartPosition, iLength, bTagAsHex)
            Return ReadTag(iBlockSize)
        End Function

        Private Function ReadTag(ByVal iBlockSize As Integer) As cACR120UReader.RFIDTag
            Dim objTag As New cACR120UReader.RFIDTag
            Dim hCard As IntPtr = IntPtr.Zero
            Dim pProtocol As IntPtr = IntPtr.Zero

            Try
                Dim iRet As Integer = WinSCard.SCardConnect(m_hContext, m_szReader, CUInt(m_eShareMode), CUInt(m_eProtocol), hCard, pProtocol)
                If iRet <> SCardReturnValues.SCARD_S_SUCCESS Then
                    Return TagError(objTag, "SCardConnect Error: " & Hex(iRet))
                End If
                Dim objRequest As SCARD_IO_REQUEST
                objRequest.dwProtocol = pProtocol.ToInt32
                objRequest.cbPciLength = SCARD_PCI_LENGTH
                objTag.Protocol = CType(objRequest.dwProtocol, SCardProtocol).ToString

                Dim arrData() As Byte
                If m_iReadLength <= 0 Then
                    ' GET DATA: the card UID
                    arrData = Transmit(hCard, objRequest, New Byte() {&HFF, &HCA, 0, 0, 0})
                    If arrData Is Nothing Then
                        Return TagError(objTag, "Failed To Read Card UID")
                    End If
                    objTag.RawData = BitConverter.ToString(arrData).Replace("-", String.Empty)
                    objTag.TagString = HexOrDecimal(objTag.RawData)
                Else
                    Dim arrKey() As Byte = HexToBytes(m_szKey)
                    If arrKey.Length > 0 Then
                        ' LOAD KEYS into the reader slot, then AUTHENTICATE the block with it
                        Dim arrLoad As New List(Of Byte)(New Byte() {&HFF, &H82, 0, CByte(m_iKeyNumber), CByte(arrKey.Length)})
                        arrLoad.AddRange(arrKey)
                        If Transmit(hCard, objRequest, arrLoad.ToArray) Is Nothing Then
                            Return TagError(objTag, "Failed To Load Key")
                        End If
                        Dim bKeyType As Byte = If(m_szKeyType.ToUpper = "B", CByte(&H61), CByte(&H60))
                        If Transmit(hCard, objRequest, New Byte() {&HFF, &H86, 0, 0, 5, 1, 0, CByte(m_iBlockNumber), bKeyType, CByte(m_iKeyNumber)}) Is Nothing Then
                            Return TagError(objTag, "Failed To Authenticate Block " & CStr(m_iBlockNumber))
                        End If
                    End If
                    ' READ BINARY of the whole block
                    arrData = Transmit(hCard, objRequest, New Byte() {&HFF, &HB0, 0, CByte(m_iBlockNumber), CByte(If(iBlockSize > 0, iBlockSize, 16))})
                    If arrData Is Nothing Then
                        Return TagError(objTag, "Failed To Read Block " & CStr(m_iBlockNumber))
                    End If
                    objTag.RawData = BitConverter.ToString(arrData).Replace("-", String.Empty)
                    Dim iStart As Integer = Math.Min(Math.Max(m_iStartPosition, 0), arrData.Length)
                    Dim iCount As Integer = Math.Min(m_iReadLength, arrData.Length - iStart)
                    Dim szText As String = Text.Encoding.ASCII.GetString(arrData, iStart, iCount).Trim(Chr(0), " "c)
                    objTag.TagString = HexOrDecimal(szText)
                End If
            Catch ex As Exception
                Return TagError(objTag, ex.Message)
            Finally
                If hCard <> IntPtr.Zero Then
                    WinSCard.SCardDisconnect(hCard, SCardReaderDisposition.Leave)
                End If
            End Try
            Return objTag
        End Function

        Private Function TagError(ByVal objTag As cACR120UReader.RFIDTag, ByVal szError As String) As cACR120UReader.RFIDTag
            Log(szError)
            objTag.IsError = True
            objTag.ErrorMsg = szError
            Return objTag
        End Function

        ''' <summary>
        ''' Hex as given when tags are read as hex, otherwise its decimal value (unchanged when it
        ''' is not hex).
        ''' </summary>
        Private Function HexOrDecimal(ByVal szHex As String) As String
            If m_bTagAsHex Then
                Return szHex
            End If
            Return cSerialReader.HexToDecimal(szHex)
        End Function

        Private Shared Function HexToBytes(ByVal szHex As String) As Byte()
            Dim arrBytes As New List(Of Byte)
            For i As Integer = 0 To szHex.Length - 2 Step 2
                arrBytes.Add(Convert.ToByte(szHex.Substring(i, 2), 16))
            Next
            Return arrBytes.ToArray
        End Function

        ''' <summary>
        ''' Sends one APDU; the response data without its status word, or Nothing unless it ends 90 00.
        ''' </summary>
        Private Function Transmit(ByVal hCard As IntPtr, ByVal objRequest As SCARD_IO_REQUEST, ByVal arrCommand() As Byte) As Byte()
            Dim arrReceive(257) As Byte
            Dim iReceived As Integer = arrReceive.Length
            Dim objRecvRequest As SCARD_IO_REQUEST = objRequest

            Dim iRet As Integer = WinSCard.SCardTransmit(hCard, objRequest, arrCommand, arrCommand.Length, objRecvRequest, arrReceive, iReceived)
            If iRet <> SCardReturnValues.SCARD_S_SUCCESS OrElse iReceived < 2 Then
                Log("SCardTransmit Error: " & Hex(iRet))
                Return Nothing
            End If
            If (CInt(arrReceive(iReceived - 2)) << 8 Or arrReceive(iReceived - 1)) <> SW_OK Then
                Return Nothing
            End If
            Dim arrData(iReceived - 3) As Byte
            Array.Copy(arrReceive, arrData, iReceived - 2)
            Return arrData
        End Function

        Private Sub StartMonitor()
            If m_objMonitorThread Is Nothing Then
                m_bMonitorRunning = True
                m_objMonitorThread = New Threading.Thread(AddressOf MonitorReader)
                m_objMonitorThread.IsBackground = True
                m_objMonitorThread.Name = "SCardWrapper.MonitorReader"
                m_objMonitorThread.Start()
            End If
        End Sub

        ''' <summary>
        ''' Waits for reader state changes and reads each card as it arrives.
        ''' </summary>
        Private Sub MonitorReader()
            Dim objState As SCARD_READERSTATE = Nothing
            Dim bPresent As Boolean = False

            Log("MonitorReader Start " & m_szReader)
            objState.RdrName = m_szReader
            objState.RdrCurrState = CARD_STATE.UNAWARE
            Try
                While m_bMonitorRunning
                    Dim iRet As Integer = WinSCard.SCardGetStatusChange(m_hContext, 250, objState, 1)
                    If iRet = SCardReturnValues.SCARD_S_SUCCESS Then
                        objState.RdrCurrState = objState.RdrEventState
                        Dim bNowPresent As Boolean = (objState.RdrEventState And CARD_STATE.PRESENT) <> 0
                        If bNowPresent AndAlso Not bPresent Then
                            Dim objTag As cACR120UReader.RFIDTag = ReadTag(16)
                            RaiseEvent onCardData(Me, objTag)
                        End If
                        bPresent = bNowPresent
                    ElseIf iRet <> SCardReturnValues.SCARD_E_TIMEOUT Then
                        Log("MonitorReader Error: " & Hex(iRet))
                        Threading.Thread.Sleep(1000)
                    End If
                End While
            Catch ex As Exception
                Log("MonitorReader Ex: " & ex.Message)
            End Try
            Log("MonitorReader End")
        End Sub

        Public Sub DisconnectReader()
            m_bMonitorRunning = False
            If m_objMonitorThread IsNot Nothing Then
                m_objMonitorThread.Join(1000)
                m_objMonitorThread = Nothing
            End If
            If m_hContext <> IntPtr.Zero Then
                Try
                    WinSCard.SCardReleaseContext(m_hContext)
                Catch ex As Exception
                End Try
                m_hContext = IntPtr.Zero
            End If
            m_szReader = String.Empty
        End Sub

        Public Sub Close()
            DisconnectReader()
        End Sub

    End Class
End Namespace
