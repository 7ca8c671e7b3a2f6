''' <summary>
''' Extends the framework SerialPort with logging and a polling packet reader. Open, Close and
''' Dispose write to the serial log through cLog, tagged with the caller name given to the
''' constructor and the ID of the constructing thread. GetPacket waits until BytesToRead is nonzero,
''' reads the waiting bytes through Receive and feeds them into a cGetPacketResult. That object
''' joins the chunks and uses its start and end markers to decide when a packet is complete.
''' Connection loss, an expired wait and a completed packet each end the loop, with the outcome
''' recorded in m_eErrorCode.
''' </summary>
Public Class cSerialPortEx
    Inherits System.IO.Ports.SerialPort
    Private m_szFromProc As String
    Private m_bDisp As Boolean = False
    ''' <summary>
    ''' Set only by this class's Open and cleared by Close, so a close is logged only when the port
    ''' was opened through this wrapper.
    ''' </summary>
    Private m_bOpen As Boolean = False
    ''' <summary>
    ''' Thread ID captured in the constructor and repeated in each log entry this class writes, so
    ''' entries can be matched to the thread that created the port.
    ''' </summary>
    Private m_lConstructorThreadID As Long = 0
    Private m_szAppPath As String
    ''' <summary>
    ''' Cached read timeout in milliseconds; it starts at 10 independently of the base ReadTimeout.
    ''' </summary>
    Private m_iReceiveTimeout As Integer = 10

    Public Sub New(ByVal szFromProc As String, ByVal szAppPath As String)
        m_szAppPath = szAppPath
        m_lConstructorThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId
        m_szFromProc = szFromProc
        cLog.Log(szAppPath, cLog.eLogType.eSerialLog, "New SerialPort: " & szFromProc & " ID: " & m_lConstructorThreadID)
    End Sub
    ''' <summary>
    ''' Declared without Overrides, this hides the base Close, so a caller holding the object as a
    ''' plain SerialPort calls the base method and skips the logging and flag reset; Open behaves
    ''' the same way.
    ''' </summary>
    Public Sub Close()
        Dim l As Long = m_lConstructorThreadID
        Dim lID As Long = System.Threading.Thread.CurrentThread.ManagedThreadId
        If m_bOpen Then
            cLog.Log(m_szAppPath, cLog.eLogType.eSerialLog, "SerialPort Close: " & m_szFromProc & " ID: " & m_lConstructorThreadID)
        End If
        m_bOpen = False
        MyBase.Close()
    End Sub
    Public Sub Open()
        ' The flag is set only after the base Open succeeds; if Open throws, the exception reaches
        ' the caller and nothing is logged.
        MyBase.Open()
        m_bOpen = True
        cLog.Log(m_szAppPath, cLog.eLogType.eSerialLog, "SerialPort Open: " & m_szFromProc & " ID: " & m_lConstructorThreadID)

    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Logs before the base Dispose runs, so every dispose pass, including repeated ones,
        ' produces a log entry.
        cLog.Log(m_szAppPath, cLog.eLogType.eSerialLog, "Dispose SerialPort: " & m_szFromProc & " ID: " & m_lConstructorThreadID)
        MyBase.Dispose(disposing)
        Dim l As Long = m_lConstructorThreadID
        Dim lID As Long = System.Threading.Thread.CurrentThread.ManagedThreadId
        Dim b As Boolean = m_bOpen
        Dim bDisp As Boolean = m_bDisp
        m_bDisp = True
    End Sub
    Public ReadOnly Property Available As Integer
        Get
            Dim iRes As Integer = 0
            Try
                ' BytesToRead throws when the port is not open, which is reported here as 0 bytes
                ' waiting.
                iRes = Me.BytesToRead
            Catch ex As Exception
                iRes = 0
            End Try
            Return iRes
        End Get
    End Property
    ''' <summary>
    ''' Fills bytes from index 0 with up to its full length and returns the count read, or -1 when
    ''' Read throws, for example on a read timeout or a closed port.
    ''' </summary>
    Public Function Receive(ByRef bytes() As Byte) As Integer
        Dim iBytesRead As Integer
        Dim szTemp As String
        Try
            iBytesRead = Me.Read(bytes, 0, bytes.Length)
        Catch ex As Exception
            Return -1
        End Try

        If iBytesRead > 0 Then
            szTemp = Text.Encoding.Default.GetString(bytes, 0, iBytesRead)
        End If
        Return iBytesRead
    End Function
    Public Property ReceiveTimeOut As Integer
        Get
            Return m_iReceiveTimeout
        End Get

        Set(value As Integer)
            ' ReadTimeout is pushed to the base port only when the new value differs from the
            ' cached one; because the cache starts at 10, a first assignment of 10 leaves the base
            ' ReadTimeout as it was.
            If m_iReceiveTimeout <> value Then
                m_iReceiveTimeout = value
                Try
                    Me.ReadTimeout = m_iReceiveTimeout
                Catch ex As Exception

                End Try
            End If

        End Set
    End Property
    ''' <summary>
    ''' A start marker of 0 means Data begins at the first byte received. An end marker of 0 leaves
    ''' cGetPacketResult's default line feed (&amp;HA) in place, so GetPacket with both markers 0
    ''' returns once a line feed arrives, with Data holding the bytes before it.
    ''' </summary>
    Public Function GetPacket(ByVal iTimeOutSecs As Integer, ByVal bStartMarker As Byte, ByVal bEndMarker As Byte, ByVal eFormat As cUtilities.EncodingFormat) As cGetPacketResult

        Dim iBytesRead As Integer
        Dim GetPacketResult As New cGetPacketResult
        Dim bWaiting As Boolean = True
        Dim WaitTimer As New cWaitTimer(0)
        Dim iTotalBytesRead As Long = 0
        ' Declared with an upper bound of 1024, so each Receive can take up to 1025 bytes.
        Dim bytes(1024) As Byte
        If bStartMarker > 0 Then
            GetPacketResult.StartMarker = bStartMarker
        End If
        If bEndMarker > 0 Then
            GetPacketResult.EndMarker = bEndMarker
        End If
        GetPacketResult.Encoder = eFormat
        GetPacketResult.m_szData = String.Empty
        GetPacketResult.m_szRawData = String.Empty
        While True
            If Me.Connected = False Then
                GetPacketResult.m_eErrorCode = eErrorCode.eDisconnected
                Return GetPacketResult
            End If
            ' The timeout is reassigned on every pass of the outer loop, that is before each wait
            ' for a new chunk rather than once per packet.
            WaitTimer.TimeOutSeconds = iTimeOutSecs
            bytes.Initialize()
            iBytesRead = -1

            Me.ReceiveTimeOut = 10
            ' Polls Available every 10 ms instead of blocking in Read, checking the connection on
            ' each miss so that a closed port ends the wait with eDisconnected rather than a
            ' timeout.
            While iBytesRead < 1 AndAlso WaitTimer.TimerNowDue = False

                iBytesRead = Me.Available
                If iBytesRead >= 1 Then
                    Exit While
                Else
                    If Me.Connected = False Then
                        GetPacketResult.m_eErrorCode = eErrorCode.eDisconnected
                        Return GetPacketResult
                    End If
                    Threading.Thread.Sleep(10)
                End If
            End While


            ' On timeout, partial bytes are not exposed: Data and RawData stay empty because
            ' PacketComplete fills them only once a packet completes.
            If iBytesRead < 1 Then
                GetPacketResult.m_eErrorCode = eErrorCode.eTimeOut
                Return GetPacketResult
            End If
            bytes.Initialize()

            Try
                ' Receive already turns read exceptions into -1; in that case the chunk is skipped
                ' and the outer loop goes back to waiting instead of ending.
                iBytesRead = Me.Receive(bytes)
            Catch ex As Exception
                iBytesRead = -1
                GetPacketResult.m_eErrorCode = eErrorCode.eTimeOut
                Exit While
            End Try


            If iBytesRead <> -1 Then
                iTotalBytesRead += iBytesRead
                ' Each chunk is appended before the completeness check, so a marker split across
                ' two reads is still found once the second chunk arrives.
                GetPacketResult.AddData(bytes, iBytesRead)
                If GetPacketResult.PacketComplete Then
                    Exit While
                End If
            End If
        End While
        ' A completed packet leaves m_eErrorCode untouched, so it comes back with the enum default
        ' eNone.
        Return GetPacketResult
    End Function
    ''' <summary>
    ''' Accumulates received bytes and extracts the text between the markers. The start marker
    ''' position is cached once found and never rescanned, so each packet needs a new instance.
    ''' </summary>
    Public Class cGetPacketResult
        Public m_eErrorCode As eErrorCode
        Public m_szData As String
        Public m_szRawData As String
        Private m_arrBytes() As Byte
        ''' <summary>
        ''' Line feed is the default end marker; 0 means no end marker, in which case PacketComplete
        ''' never reports True.
        ''' </summary>
        Private m_iEndMarker As Byte = &HA
        ''' <summary>
        ''' 0 means no start marker, so the payload is taken from the first received byte.
        ''' </summary>
        Private m_iStartMarker As Byte = 0
        ''' <summary>
        ''' Index of the cached start marker in m_arrBytes, or -1 while it is not found or not in
        ''' use.
        ''' </summary>
        Private m_iStartMarkerPos As Integer = -1
        Private m_iEndMarkerPos As Integer = -1
        Private m_Encoder As cUtilities.EncodingFormat

        Public Property Encoder As cUtilities.EncodingFormat
            Get
                Return m_Encoder
            End Get
            Set(value As cUtilities.EncodingFormat)
                m_Encoder = value
            End Set
        End Property

        Public Property EndMarker As Byte
            Get
                Return m_iEndMarker
            End Get
            Set(value As Byte)
                m_iEndMarker = value
            End Set
        End Property
        Public Property StartMarker As Byte
            Get
                Return m_iStartMarker
            End Get
            Set(value As Byte)
                m_iStartMarker = value
            End Set
        End Property
        ''' <summary>
        ''' Default property that splits Data on character 4 and returns the 1-based field, or an
        ''' empty string when the index is out of range. For Data "12" &amp; ChrW(4) &amp; "AB",
        ''' field 2 is "AB", while field 0 or 3 gives an empty string.
        ''' </summary>
        Default Public ReadOnly Property ReplyString(ByVal iField As Integer) As String
            Get
                Dim szRep As String = String.Empty
                Dim arr() As String = Data.Split(ChrW(&H4))

                Try
                    szRep = arr(iField - 1)
                Catch ex As Exception
                    szRep = String.Empty
                End Try
                Return szRep
            End Get
        End Property
        Public ReadOnly Property ReplyDouble(ByVal iField As Integer) As Double
            Get
                Dim dValue As Double = 0
                Try
                    ' CDbl follows the current culture and throws on empty or non-numeric text;
                    ' that is turned into 0, so a missing field and a real zero look the same.
                    dValue = CDbl(ReplyString(iField))

                Catch ex As Exception
                    dValue = 0
                End Try
                Return dValue
            End Get
        End Property
        Public ReadOnly Property Data As String
            Get
                If m_szData IsNot Nothing Then
                    Return m_szData
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public ReadOnly Property RawData As String
            Get
                If m_szRawData IsNot Nothing Then
                    Return m_szRawData
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        ' Copy Array  
        Public Sub AddData(ByVal arrBytes() As Byte, ByVal lBytesToAdd As Integer)
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
        End Sub
        Public ReadOnly Property PacketComplete As Boolean
            Get

                ' Recomputed on every read: Data is cleared first and refilled only when a packet
                ' is found, which is why GetPacket checks this after each chunk.
                m_szData = String.Empty
                If Not m_arrBytes Is Nothing AndAlso m_arrBytes.Length > 0 Then


                    ' Get start marker
                    If m_iStartMarker > 0 Then
                        ' Need to find start marker
                        If m_iStartMarkerPos = -1 Then
                            ' The start search begins at byte 0, so the first occurrence anywhere
                            ' in the buffer is taken.
                            For I As Integer = 0 To Me.m_arrBytes.Length - 1
                                If (m_arrBytes(I) = m_iStartMarker) Then
                                    m_iStartMarkerPos = CInt(I)
                                    Exit For
                                End If
                            Next
                        End If

                    Else
                        ' With no start marker, Data starts at the first received byte.
                        m_iStartMarkerPos = -1
                    End If

                    ' Get end marker
                    If m_iEndMarker > 0 Then
                        ' Need to find end marker
                        If m_iEndMarkerPos <= m_iStartMarkerPos Then
                            ' Searched only after the start position, so the end follows the start.
                            m_iEndMarkerPos = -1
                            For I As Integer = m_iStartMarkerPos + 1 To Me.m_arrBytes.Length - 1
                                If (m_arrBytes(I) = m_iEndMarker) Then
                                    m_iEndMarkerPos = CInt(I)
                                    Exit For
                                End If
                            Next
                        End If

                    Else
                        m_iEndMarkerPos = 0
                    End If


                    If (m_iEndMarker > 0) Then
                        ' With a start marker, an end marker completes the packet only once the
                        ' start marker is found before it; an earlier one is searched again.
                        If m_iEndMarkerPos > m_iStartMarkerPos AndAlso (m_iStartMarkerPos >= 0 OrElse m_iStartMarker = 0) Then
                            Dim iLen As Integer
                            Dim arrBytes() As Byte
                            ' iLen is the upper bound of the payload array, two less than the
                            ' distance between the markers. A start marker at index 0 and an end
                            ' at 5 give iLen 3, so indices 1 to 4 are copied. With no start marker
                            ' the position is -1, so an end at 3 copies indices 0 to 2, and
                            ' adjacent markers give iLen -1 and an empty Data.
                            iLen = m_iEndMarkerPos - 1 - (m_iStartMarkerPos + 1)

                            ReDim arrBytes(iLen)
                            Array.Copy(m_arrBytes, m_iStartMarkerPos + 1, arrBytes, 0, iLen + 1)
                            m_szData = cUtilities.ConvertByteArrayToString(arrBytes, Me.Encoder)
                            ' RawData holds the whole buffer, including both markers and any bytes
                            ' received after the end marker.
                            m_szRawData = cUtilities.ConvertByteArrayToString(m_arrBytes, Me.Encoder)
                            Return True
                        End If
                    Else
                        ' Without an end marker, Data and RawData both hold everything received so
                        ' far, but the property still returns False.
                        m_szData = cUtilities.ConvertByteArrayToString(m_arrBytes, Me.Encoder)
                        m_szRawData = cUtilities.ConvertByteArrayToString(m_arrBytes, Me.Encoder)
                    End If

                End If
                Return False
            End Get
        End Property
        ' Copy Array 
        Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
            Dim lOldArrSize As Long 'All elements are numeric so initialized to zero
            If Not arrMain Is Nothing Then
                lOldArrSize = arrMain.Length
                ReDim Preserve arrMain((lOldArrSize + lBytesToAdd) - 1)
            Else
                ReDim arrMain(lBytesToAdd - 1)
            End If
            System.Array.Copy(arrToAdd, 0, arrMain, lOldArrSize, lBytesToAdd)
        End Sub
    End Class

    Public Enum eErrorCode
        eNone
        eTimeOut
        eDisconnected
    End Enum
    ''' <summary>
    ''' Mirrors IsOpen, so it reflects only whether this side has the port open, not whether a
    ''' device is attached.
    ''' </summary>
    Public ReadOnly Property Connected As Boolean
        Get
            Dim bConnected As Boolean = False
            Try
                bConnected = Me.IsOpen
            Catch ex As Exception
                bConnected = False
            End Try
            Return bConnected
        End Get
    End Property

End Class
