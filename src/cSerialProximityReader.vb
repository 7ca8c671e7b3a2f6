' Reads frames from a serial card reader on a background thread, decodes them into tag text and
' raises onCardData whenever the value changes. ConnectToReader opens the port and calls
' StartMonitor, which runs MonitorConnection on a new thread. That loop calls GetCardData, which
' drains the port into a byte buffer and passes it to DecodeData. DecodeData picks a frame layout
' from the first byte, strips the framing and may turn hex into decimal. CloseReader clears
' _MonitorRunning to end the loop and releases the port; the next ConnectToReader waits for the
' old thread and starts a new one.
Imports System.Data.SqlServerCe
Public Class cSerialProximityReader
    ''' <summary>
    ''' Created by the first ConnectToReader and reused until CloseReader disposes it and sets it to
    ''' Nothing; GetCardData and Flush treat Nothing as a closed port.
    ''' </summary>
    Private m_objSerialPort As cSerialPortEx = Nothing

    Private Enum eReaderType
        eUnknown = 0
        eSaltoROM14 = 1
        eSaltoTrackData = 2
        eSerialStandard = 3
        eJ2 = 4
    End Enum

    Private m_szAppPath As String = String.Empty
    ''' <summary>
    ''' Copied from the device record on each ConnectToReader; when True the tag text is returned
    ''' exactly as read, with no hex-to-decimal step.
    ''' </summary>
    Private m_bTagAsHex As Boolean = False

    ''' <summary>
    ''' Read and written by both the caller's thread and the monitor thread: CloseReader clears it
    ''' to stop the loop, MonitorConnection clears it on exit, and StartMonitor reads it to decide
    ''' whether to Join.
    ''' </summary>
    Dim _MonitorRunning As Boolean = False
    Dim _MonitorThread As System.Threading.Thread = Nothing

    Private m_bBeepOnRead As Boolean

    ''' <summary>
    ''' Raised on the monitor thread, not the thread that called ConnectToReader, so handlers that
    ''' touch the UI must marshal back to it themselves.
    ''' </summary>
    Public Event onCardData(ByVal sender As Object, ByVal cardData As cProximityReaders.cGetCardDataResult)

    Public Sub New(ByVal szAppPath As String, ByVal bBeepOnRead As Boolean)
        m_szAppPath = szAppPath
        m_bBeepOnRead = bBeepOnRead
    End Sub

    Public Function ConnectToReader(ByVal objExternalDeviceRec As cExternalDevicesRec) As cProximityReaders.cConnectResult
        Dim objRet As cProximityReaders.cConnectResult = New cProximityReaders.cConnectResult
        m_bTagAsHex = objExternalDeviceRec.m_bCardTagAsHex
        objRet.m_szError = String.Empty
        objRet.m_szFirmWareVer = String.Empty
        objRet.m_szDLLVersion = String.Empty
        ' The same port object is kept across reconnects and handed to the device record's
        ' InitSerialPort before every Open.
        If m_objSerialPort Is Nothing Then m_objSerialPort = New cSerialPortEx("cSerialReader.ConnectToReader", m_szAppPath)
        objExternalDeviceRec.InitSerialPort(m_objSerialPort)
        Try
            m_objSerialPort.Open()
        Catch ex As Exception
            objRet.m_szError = ex.Message
            objRet.m_bError = True
        End Try
        ' Polling starts only after a successful Open; on failure the caller gets the error text
        ' and nothing reads the port.
        If objRet.m_bError = False Then StartMonitor()
        Return objRet
    End Function

    ''' <summary>
    ''' Finds which bytes of m_arrBytes hold the tag and writes the tag text into slot 1 of the same
    ''' result, or sets m_bError on a checksum mismatch. Buffers of three bytes or fewer, and frames
    ''' that fail their header checks, leave both indexes at -1 and are converted whole.
    ''' </summary>
    Private Sub DecodeData(ByRef objRet As cProximityReaders.cGetCardDataResult)
        If objRet Is Nothing = False Then
            If objRet.m_arrBytes Is Nothing = False Then
                Dim eType As eReaderType = eReaderType.eUnknown
                Dim lStartIndex As Integer = -1
                Dim lEndIndex As Integer = -1
                If objRet.m_arrBytes.Length > 3 Then
                    Dim szData As String = String.Empty
                    ' Hex dump used only for the log, e.g. bytes 2, 48, 10 become "02 30 0A".
                    For Each b As Byte In objRet.m_arrBytes
                        If szData.Length > 0 Then szData = szData & " "
                        szData = szData & Hex(b).PadLeft(2, "0"c)
                    Next
                    cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "Got Serial Prox Data: " & szData)
                    Select Case objRet.m_arrBytes(0)
                        Case 1
                            If objRet.m_arrBytes.Length >= 8 Then
                                Dim i As Integer = objRet.m_arrBytes.Length - 2
                                If objRet.m_arrBytes(1) = &H73 AndAlso objRet.m_arrBytes(2) = &H30 AndAlso objRet.m_arrBytes(3) = &H31 AndAlso objRet.m_arrBytes(4) = &H41 AndAlso objRet.m_arrBytes(5) = &H30 AndAlso objRet.m_arrBytes(6) = &H2 AndAlso objRet.m_arrBytes(7) = &H4D AndAlso objRet.m_arrBytes(i) = &H3 Then
                                    Dim iCheckSum As Integer = objRet.m_arrBytes(objRet.m_arrBytes.Length - 1)
                                    ' arr holds every byte but the last (ReDim gives Length-1
                                    ' elements), so for a 20-byte frame bytes 0..18 are checked
                                    ' against byte 19, and byte 18 must be 3.
                                    Dim arr(objRet.m_arrBytes.Length - 2) As Byte
                                    Array.Copy(objRet.m_arrBytes, 0, arr, 0, arr.Length)
                                    Dim iCalcCheckSum As Integer = cUtilities.CalcBCC(arr)
                                    ' With bit 0x20 forced on, a computed value of 0x05 matches a
                                    ' received 0x25.
                                    iCalcCheckSum = iCalcCheckSum Or &H20S
                                    If iCheckSum = iCalcCheckSum Then
                                        eType = eReaderType.eJ2
                                        ' For a 20-byte J2 frame the tag is bytes 10..17, ending
                                        ' just before the 3 marker.
                                        lStartIndex = 10
                                        lEndIndex = objRet.m_arrBytes.Length - 3
                                    Else
                                        objRet.m_bError = True
                                        objRet.m_szError = "Invalid Checksum"
                                        cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "CheckSum Error " & iCheckSum & "<>" & iCalcCheckSum)
                                    End If
                                End If
                            End If
                        Case 2
                            'Get Salto ROM 14
                            If objRet.m_arrBytes(objRet.m_arrBytes.Length - 2) = &H3 Then
                                ' ROM14 also needs 0x25 as the second byte and 0x3F just before
                                ' the 3; a 20-byte frame then yields tag bytes 2..16.
                                If objRet.m_arrBytes(1) = &H25 AndAlso objRet.m_arrBytes(objRet.m_arrBytes.Length - 3) = &H3F Then
                                    eType = eReaderType.eSaltoROM14
                                    lStartIndex = 2
                                    lEndIndex = objRet.m_arrBytes.Length - 4
                                End If
                                ' Any other frame starting with 2 is read as track data: for 20
                                ' bytes the tag is bytes 1..17.
                                If eType = eReaderType.eUnknown Then
                                    eType = eReaderType.eSaltoTrackData
                                    lStartIndex = 1
                                    lEndIndex = objRet.m_arrBytes.Length - 3
                                End If
                            End If
                        Case Else
                            ' Drops only the first and last bytes, e.g. a 10-byte read keeps bytes
                            ' 1..8.
                            eType = eReaderType.eSerialStandard
                            lStartIndex = 1
                            lEndIndex = objRet.m_arrBytes.Length - 2
                    End Select
                End If
                If objRet.m_bError = False Then
                    If lStartIndex >= 0 And lEndIndex >= 0 Then
                        Dim arr() As Byte = Nothing
                        For i As Integer = 0 To objRet.m_arrBytes.Length - 1
                            If i >= lStartIndex AndAlso i <= lEndIndex Then
                                Dim l As Integer
                                If arr Is Nothing Then l = 0 Else l = arr.Length
                                ReDim Preserve arr(l)
                                arr(l) = objRet.m_arrBytes(i)
                            End If
                        Next
                        Dim szData As String = cUtilities.ConvertByteArrayToString(arr, cUtilities.EncodingFormat.eUTF8)
                        cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "Got Serial Prox Data Len " & szData.Length & " Data: " & szData)
                        ' Unless hex tags are kept, only ROM14 and J2 tags are turned into decimal
                        ' text; the other layouts pass through unchanged.
                        If m_bTagAsHex = True Then
                            objRet(1) = szData
                        Else
                            Select Case eType
                                Case eReaderType.eSaltoROM14
                                    objRet(1) = HexToDecimal(szData)
                                Case eReaderType.eJ2
                                    objRet(1) = HexToDecimal(szData)
                                Case Else
                                    objRet(1) = szData
                            End Select
                        End If
                    Else
                        objRet(1) = cUtilities.ConvertByteArrayToString(objRet.m_arrBytes, cUtilities.EncodingFormat.eUTF8)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Discards whatever is waiting by reading until BytesToRead reaches zero or throws; read
    ''' errors are ignored.
    ''' </summary>
    Public Sub Flush()
        Dim iCount As Integer
        Dim arr() As Byte = Nothing
        If m_objSerialPort Is Nothing = False Then
            If m_objSerialPort.IsOpen = True Then
                Try
                    iCount = m_objSerialPort.BytesToRead
                Catch ex As Exception
                    iCount = -1
                End Try
                If iCount > 0 Then
                    Do While iCount > 0
                        ReDim arr(iCount - 1)
                        Try
                            m_objSerialPort.Read(arr, 0, arr.Length)
                        Catch ex As Exception

                        End Try
                        Try
                            iCount = m_objSerialPort.BytesToRead
                        Catch ex As Exception
                            iCount = -1
                        End Try
                    Loop
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses szStr as hexadecimal into a Long and returns its decimal text, e.g. "1A2B" gives
    ''' "6699"; text that CLng rejects comes back unchanged.
    ''' </summary>
    Private Function HexToDecimal(ByVal szStr As String) As String
        Dim szRet As String

        szRet = szStr
        Try
            szRet = CStr(CLng("&H" & szStr))
        Catch ex As Exception

        End Try
        Return szRet
    End Function

    ''' <summary>
    ''' Drains everything waiting on the port into m_arrBytes and decodes it. With nothing waiting
    ''' it returns an empty result without an error; with no port or a closed one it returns "Port
    ''' Not Open".
    ''' </summary>
    Public Function GetCardData(bBeepOnRead As Boolean) As cProximityReaders.cGetCardDataResult
        Dim objRet As cProximityReaders.cGetCardDataResult = New cProximityReaders.cGetCardDataResult
        Dim iCount As Integer
        Dim iReadCount As Integer

        objRet.m_szError = String.Empty
        objRet.m_bError = False
        If Not (m_objSerialPort Is Nothing) Then
            If m_objSerialPort.IsOpen = True Then
                Try
                    iCount = m_objSerialPort.BytesToRead
                Catch ex As Exception
                    iCount = -1
                End Try
                If iCount > 0 Then
                    Dim arr() As Byte = Nothing
                    Do While iCount > 0
                        ReDim arr(iCount - 1)
                        Try
                            iReadCount = m_objSerialPort.Read(arr, 0, arr.Length)
                        Catch ex As Exception
                            iReadCount = 0
                        End Try
                        If iReadCount > 0 Then
                            If iReadCount < arr.Length Then ReDim Preserve arr(iReadCount - 1)
                            cUtilities.AddToArray(arr, objRet.m_arrBytes)
                            ' The 60 ms pause lets the rest of a frame arrive, so one card ends up
                            ' in one buffer instead of being split across two calls.
                            System.Threading.Thread.Sleep(60)
                        End If
                        Try
                            iCount = m_objSerialPort.BytesToRead
                        Catch ex As Exception
                            iCount = -1
                        End Try
                        If iCount > 0 Then
                            System.Threading.Thread.Sleep(1)
                        End If
                    Loop
                    If Not (objRet.m_arrBytes Is Nothing) Then
                        If objRet.m_arrBytes.Length > 0 Then
                            DecodeData(objRet)
                        End If
                    End If
                End If
            Else
                objRet.m_szError = "Port Not Open"
                objRet.m_bError = True
            End If
        Else
            objRet.m_szError = "Port Not Open"
            objRet.m_bError = True
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Polls GetCardData until _MonitorRunning is cleared or an exception ends the loop. The event
    ''' fires only when AllTrackData differs from the previous poll. An empty poll resets the
    ''' remembered value, so the same card raises the event again when it is presented later.
    ''' </summary>
    Public Sub MonitorConnection()
        _MonitorRunning = True

        Dim szLastData As String = ""

        cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "MonitorConnection Start")

        Try
            While _MonitorRunning
                Dim objCardData As cProximityReaders.cGetCardDataResult = GetCardData(m_bBeepOnRead)
                If objCardData.m_bError = False Then
                    If szLastData <> objCardData.AllTrackData Then
                        If objCardData.AllTrackData.Length > 0 Then
                            RaiseEvent onCardData(Me, objCardData)
                        End If
                        szLastData = objCardData.AllTrackData
                    End If
                End If
            End While
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "MonitorConnection Error " & ex.Message)
        Finally
            cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "MonitorConnection End")
            ' Clearing the flag here lets StartMonitor treat the thread as finished even when the
            ' loop ended on an exception.
            _MonitorRunning = False
        End Try

    End Sub

    Private Sub StartMonitor()
        ' A thread stopped by CloseReader is waited for and replaced; a running one is kept.
        If _MonitorThread IsNot Nothing AndAlso Not _MonitorRunning Then
            _MonitorThread.Join()
        End If
        If _MonitorThread Is Nothing OrElse Not _MonitorThread.IsAlive Then
            _MonitorThread = New System.Threading.Thread(AddressOf MonitorConnection)
            _MonitorRunning = True
            _MonitorThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Clears the flag first so the loop stops on its next pass, then closes and disposes the port,
    ''' ignoring errors. It does not wait for the thread; StartMonitor does that on the next
    ''' connect.
    ''' </summary>
    Public Sub CloseReader()
        _MonitorRunning = False
        If Not (m_objSerialPort Is Nothing) Then
            Try
                m_objSerialPort.Close()
            Catch ex As Exception

            End Try
            Try
                m_objSerialPort.Dispose()
            Catch ex As Exception

            End Try
            m_objSerialPort = Nothing
        End If
    End Sub

End Class
